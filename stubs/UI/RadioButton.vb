' Stand-in for RadioButton of the maker's UI library (VelmeNex.ZennoRia.UI.Windows.Forms): a Windows Forms
' RadioButton with the extra properties the designer sets; they have no visible effect.
Namespace VelmeNex.ZennoRia.UI.Windows.Forms

    Public Class RadioButton
        Inherits System.Windows.Forms.RadioButton

        Public Property MyValue As Integer
        Public Property MyValueInitialized As Boolean
        Public Property ParentContainer As ContainerControl

    End Class

End Namespace
