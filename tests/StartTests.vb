Imports VelmeNex.ZennoRia.DBEngine.Deployment

''' <summary>The program starts on the wizard's package page.</summary>
Public Class StartTests

    ''' <summary>
    ''' Runs the application's startup in-process with a package path and password on the command
    ''' line. The test then checks that the wizard appears on its package page with both fields
    ''' filled.
    ''' </summary>
    <Fact>
    Public Sub StartOpensTheWizardOnThePackagePageWithTheCommandLineFilledIn()
        Dim app As New VelmeNex.ZennoRia.DBEngine.My.MyApplication()
        Dim seen As String = Nothing
        ' On the first idle moment with the wizard visible, this records its title, page, package
        ' and password, then closes it so that Run returns.
        Dim look As EventHandler = Sub()
                                       Dim wizard As MDDeployMain = Application.OpenForms.OfType(Of MDDeployMain).FirstOrDefault()
                                       If wizard IsNot Nothing AndAlso wizard.Visible AndAlso seen Is Nothing Then
                                           seen = String.Join("|", wizard.Text.Trim(), wizard.pmPanels.CurrentPage.Name, wizard.txtPackage.Text, wizard.txtPackagePassword.Text)
                                           wizard.Close()
                                       End If
                                   End Sub
        AddHandler Application.Idle, look
        Try
            app.Run(New String() {"/tmp/some.pkg", "pw"})
        Finally
            ' Removed so that later tests' idle events do not reach this handler.
            RemoveHandler Application.Idle, look
        End Try
        Assert.Equal("Database Deployment|pnlMdPkgPath|/tmp/some.pkg|pw", seen)
    End Sub
End Class
