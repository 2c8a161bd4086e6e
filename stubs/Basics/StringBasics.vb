' Stand-in for the maker's string helpers (VelmeNex.ZennoRia.Strings), which can't be had: only
' what the project calls.
Namespace Global.VelmeNex.ZennoRia.Strings
    Public NotInheritable Class StringBasics

        ''' <summary>
        ''' Adds a trailing backslash to a folder path that does not already end in a separator.
        ''' </summary>
        Public Shared Function AddBS(ByVal path As String) As String
            If path.EndsWith("\") OrElse path.EndsWith("/") Then Return path
            Return path & "\"
        End Function
    End Class
End Namespace
