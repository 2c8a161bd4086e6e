' Stand-in for PanelManagerPage of the maker's UI library (VelmeNex.ZennoRia.UI.Windows.Forms): one page of a
' PanelManager, a Panel holding the page's controls.
Namespace VelmeNex.ZennoRia.UI.Windows.Forms

    Public Class PanelManagerPage
        Inherits Panel

        Public Property PageDescription As String = ""
        Public Property ThemeSupport As ApplicationThemeSupport

    End Class

End Namespace
