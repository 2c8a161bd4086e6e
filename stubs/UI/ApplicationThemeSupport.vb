' Stand-in for ApplicationThemeSupport of the maker's UI library (VelmeNex.ZennoRia.UI.Windows.Forms): how a
' control follows the application's theme. Only the members the designer files set.
Namespace VelmeNex.ZennoRia.UI.Windows.Forms

    Public Enum ApplicationThemeSupport
        None = 0
        Inherit = 1
    End Enum

End Namespace
