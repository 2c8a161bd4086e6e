' Stand-in for StandardForm of the maker's UI library (VelmeNex.ZennoRia.UI.Windows.Forms): the base form
' of the deployment wizard. The wizard uses nothing beyond a plain Windows Forms Form.
Namespace VelmeNex.ZennoRia.UI.Windows.Forms

    Public Class StandardForm
        Inherits System.Windows.Forms.Form
    End Class

End Namespace
