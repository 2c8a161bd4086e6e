Namespace My

    ''' <summary>
    ''' The program starts on the wizard, given the package path and password as its first and
    ''' second command-line arguments.
    ''' </summary>
    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Dim args As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = Me.CommandLineArgs
            Me.MainForm = New Deployment.MDDeployMain(If(args.Count > 0, args(0), String.Empty), If(args.Count > 1, args(1), String.Empty))
        End Sub

        Private Sub MyApplication_UnhandledException(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
            Using errorDisplay As New Deployment.ApplicationErrorDisplay(e.Exception.Message, If(e.Exception.StackTrace, String.Empty))
                errorDisplay.ShowDialog()
            End Using
        End Sub
    End Class
End Namespace
