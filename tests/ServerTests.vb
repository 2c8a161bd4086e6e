Imports Microsoft.SqlServer.Management.Common
Imports VelmeNex.ZennoRia.DBEngine.SQL
Imports VelmeNex.ZennoRia.DBEngine.Deployment

''' <summary>Finding and reaching a SQL Server, from the wizard and from DatabaseMigrator.</summary>
Public Class ServerTests

    ''' <summary>The search runs once, under the wait window, and selects the first server found.</summary>
    <Fact>
    Public Sub TheServerDropDownListsThisMachinesServerOnce()
        ' Tests for the wizard's SQL server page and for DatabaseMigrator's constructors. The
        ' drop-down is driven by pumping messages while sqlWorker runs, and the Next check is
        ' shown to block on an unreachable host and pass on a reachable one. Migrators get an
        ' InlineSync so their events are raised on the deploying thread, and WaitFor joins that
        ' thread before the results are checked. The last test checks that a second deployment
        ' finds the database made by the first.
        Dim wizard As MDDeployMain = OpenWizard(BuildPackage())
        Try
            ' Next moves from the package page to the page holding cboSQLServer.
            wizard.cmdNext.PerformClick()
            ' A name the search cannot return, so the assertion below shows it was replaced by the
            ' first server found.
            wizard.cboSQLServer.Text = "restored\FROMREGISTRY"
            Dim waitShown As New List(Of String)
            ' Each progress report records the titles of visible WaitWindow forms, proving the
            ' wait window is up while the worker runs.
            AddHandler wizard.sqlWorker.ProgressChanged, Sub(sender, e) waitShown.AddRange(Application.OpenForms.Cast(Of Form).Where(Function(f) f.Name = "WaitWindow" AndAlso f.Visible).Select(Function(f) e.ProgressPercentage & " " & f.Text))
            ' Opening the drop-down twice checks that the second opening neither searches again
            ' nor adds duplicates.
            For i As Integer = 1 To 2
                wizard.cboSQLServer.DroppedDown = True
                ' BackgroundWorker raises its events through the UI message queue, so messages
                ' must be pumped until it is done.
                Do
                    Application.DoEvents()
                Loop While wizard.sqlWorker.IsBusy
                Application.DoEvents()
                wizard.cboSQLServer.DroppedDown = False
            Next
            Assert.Equal(New String() {Environment.MachineName}, wizard.cboSQLServer.Items.Cast(Of String))
            Assert.Equal(Environment.MachineName, wizard.cboSQLServer.Text)
            ' Exactly two reports, both from one search.
            Assert.Equal(New String() {"1 Searching...", "2 Searching..."}, waitShown)
            ' The wait window is closed, not just hidden.
            Assert.DoesNotContain(Application.OpenForms.Cast(Of Form), Function(f) f.Name = "WaitWindow")
        Finally
            wizard.Close()
        End Try
    End Sub

    <Fact>
    Public Sub NextChecksTheServerShowing1104WhenItCannotBeReached()
        Dim wizard As MDDeployMain = OpenWizard(BuildPackage())
        Try
            wizard.cmdNext.PerformClick()
            ' Windows authentication is used, so no SQL login is involved in the check.
            wizard.opgWindows.Checked = True
            wizard.cboSQLServer.Text = "nosuchhost\SQLEXPRESS"
            Assert.Equal(New String() {"Connection Failed | A connection to the specified SQL server could not be established.  Please adjust settings and try again. | Error code: 1104"},
                         MessagesWhile(Sub() wizard.cmdNext.PerformClick()))
            Assert.Same(wizard.pnlSqlSettings, wizard.pmPanels.CurrentPage)
            ' After the failure the wizard stays on the same page, and a retry with a reachable
            ' server succeeds.
            wizard.cboSQLServer.Text = NewServer()
            Assert.Empty(MessagesWhile(Sub() wizard.cmdNext.PerformClick()))
            Assert.Same(wizard.pnlDatabaseNames, wizard.pmPanels.CurrentPage)
        Finally
            wizard.Close()
        End Try
    End Sub

    ''' <summary>Each way of making a migrator deploys to the server it names.</summary>
    <Theory>
    <InlineData("connection string")>
    <InlineData("Windows login")>
    <InlineData("SQL Server login")>
    Public Sub AMigratorConnectsToTheServerItNames(way As String)
        Dim server As String = NewServer()
        Dim migrator As DatabaseMigrator
        If way = "connection string" Then
            migrator = New DatabaseMigrator("Server=" & server & ";Integrated Security=SSPI;", New InlineSync())
        Else
            ' The Boolean is True only for "Windows login"; "sa" and "pw" serve the SQL Server
            ' login case.
            migrator = New DatabaseMigrator(server, way = "Windows login", New InlineSync(), "sa", "pw")
        End If
        Dim events As New List(Of String)
        Using migrator
            Record(migrator, events)
            ' DeployMetaData returns at once while a thread deploys; WaitFor joins it before Using
            ' disposes the migrator.
            migrator.DeployMetaData(BuildPackage(), "secret", Nothing, False, NewFolder())
            WaitFor(migrator)
        End Using
        Assert.Empty(Errors(events))
        ' A separate SMO connection confirms the database exists.
        Assert.NotNull(OpenServer(server).Databases("ExampleStore"))
    End Sub

    <Fact>
    Public Sub AMigratorForAnUnreachableServerThrows()
        ' Each constructor connects at once, so an unreachable host fails during construction.
        Assert.ThrowsAny(Of Exception)(Function() New DatabaseMigrator("Server=nosuchhost;Integrated Security=SSPI;", New InlineSync()))
        Assert.ThrowsAny(Of Exception)(Function() New DatabaseMigrator("nosuchhost", True, New InlineSync()))
        Assert.ThrowsAny(Of Exception)(Function() New DatabaseMigrator("nosuchhost", False, New InlineSync(), "sa", "pw"))
    End Sub

    <Fact>
    Public Sub ADatabaseDeployedInOneRunIsThereInTheNext()
        Dim server As String = NewServer()
        Dim package As String = BuildPackage()
        Dim created As String = "Progress: Database Created | The database 'ExampleStore' was created successfully."
        Assert.Contains(created, DeployMetaData(package, server))
        SqlServerStandIn.Forget()
        Assert.NotNull(OpenServer(server).Databases("ExampleStore"))
        Dim events As List(Of String) = DeployMetaData(package, server)
        Assert.Empty(Errors(events))
        ' The second run raises no errors and does not create the database again.
        Assert.DoesNotContain(created, events)
    End Sub
End Class
