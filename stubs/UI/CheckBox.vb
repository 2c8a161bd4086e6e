' Stand-in for CheckBox of the maker's UI library (VelmeNex.ZennoRia.UI.Windows.Forms): a Windows Forms
' CheckBox with the extra properties the designer sets; they have no visible effect.
Namespace VelmeNex.ZennoRia.UI.Windows.Forms

    Public Class CheckBox
        Inherits System.Windows.Forms.CheckBox

        Public Property BusinessObjectEvaluated As Boolean
        Public Property ParentContainer As ContainerControl

    End Class

End Namespace
