Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo
Imports VelmeNex.ZennoRia.DBEngine.SQL
Imports VelmeNex.ZennoRia.DBEngine.Deployment

''' <summary>Deploying a package's meta-data, first and again.</summary>
Public Class MetaDataDeploymentTests

    ''' <summary>
    ''' This is the final line of a finished deployment. Finished looks for it as the last line of
    ''' the progress list, and the tests also seek it in the log file and the event list.
    ''' </summary>
    Private Const Done As String = "The meta data conversion to the SQL Server has been completed."

    <Fact>
    Public Sub FirstDeploymentThroughTheWizardListsLogsAndCreatesEveryObject()
        Dim server As String = NewServer()
        Dim package As String = BuildPackage()
        Dim wizard As MDDeployMain = OpenWizard(package)
        wizard.cmdNext.PerformClick()
        wizard.opgWindows.Checked = True
        wizard.cboSQLServer.Text = server
        wizard.cmdNext.PerformClick()
        ' Each row is bound to a DatabaseTargetName. Copying its profile name to its server name
        ' makes the databases appear as ExampleStore and ExampleLog.
        For Each name As DataGridViewRow In wizard.DataGridView1.Rows
            Dim target As DatabaseTargetName = CType(name.DataBoundItem, DatabaseTargetName)
            target.NameOnServer = target.NameInProfile
        Next
        wizard.cmdNext.PerformClick()
        wizard.cmdSelectNone.PerformClick()
        wizard.cmdNext.PerformClick()
        Dim lines As List(Of String)
        ' Should the window hang, the watchdog ends the wait after about a minute, so a failing
        ' test does not block the run.
        Using Watchdog()
            lines = FinishAndWait(wizard, Done)
        End Using
        wizard.cmdCancel.PerformClick()
        wizard.Close()

        For Each created As String In {"database 'ExampleStore'", "database 'ExampleLog'", "schema 'sales'", "table 'Category'", "table 'Region'", "table 'LogEntry'",
                                       "index 'PK_Product'", "index 'IX_CustomerOrder_Customer'", "foreignkey 'FK_LogEntry_LogSource'", "trigger 'trProduct_Modified'", "index 'IX_vwProductCodes'",
                                       "storedprocedure 'GetActiveProducts'", "function 'fnLevelName'"}
            ' Every kind of object, from databases to functions, is reported with the same
            ' sentence form.
            Assert.Contains("The " & created & " was created successfully.", lines)
        Next
        For Each script As String In {"Create the reader role", "Record the schema version", "Let everyone read the recent log", "Let readers list active products"}
            ' A script is listed as "Executing: " followed by its description.
            Assert.Contains("Executing: " & script, lines)
        Next
        ' The log is written beside the package. Each line there carries a "-> " prefix.
        Dim logFile As String = Path.Combine(Path.GetDirectoryName(package), "example_results.log")
        Dim logged As String = File.ReadAllText(logFile)
        ' Every line the window listed is in the log, and so is the view's message.
        For Each line As String In lines.Concat({"The view 'vwProductCodes' was created successfully."})
            Assert.Contains("-> " & line, logged)
        Next

        Dim store As Database = OpenServer(server).Databases("ExampleStore")
        Assert.Equal("ExampleStore_Archive", store.FileGroups("ARCHIVE").Files(0).Name)
        Assert.Equal("ARCHIVE", store.Tables("CustomerOrder", "dbo").FileGroup)
        Assert.True(store.Tables("Region", "sales").Indexes("PK_Region").IsClustered)
        Assert.Equal("ProductId", store.Views("vwProductCodes", "dbo").Indexes("IX_vwProductCodes").IndexedColumns(0).Name)
        Assert.Equal(2, store.Tables("CustomerOrder", "dbo").Indexes("IX_CustomerOrder_Customer").IndexedColumns.Count())
        Assert.Equal("Category", store.Tables("Product", "dbo").ForeignKeys("FK_Product_Category").ReferencedTable)
        Dim log As List(Of String) = SqlServerStandIn.Log(server)
        ' These two log lines set extended properties, one on a procedure with value 0 and one on
        ' a view with value 1.
        Dim priority0 As Integer = log.FindIndex(Function(l) l.Contains("@value=0, @level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'GetProduct'"))
        Dim priority1 As Integer = log.FindIndex(Function(l) l.Contains("@value=1, @level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'VIEW', @level1name=N'vwProductCodes'"))
        ' The range is satisfied only if the procedure's line is found (index 0 or more) and comes
        ' before the view's line.
        Assert.InRange(priority0, 0, priority1 - 1)
        ' The function is created on ExampleLog through a plain SQL statement rather than through
        ' SMO.
        Assert.Contains(log, Function(l) l.StartsWith("SQL [ExampleLog] CREATE FUNCTION [dbo].[fnLevelName]"))

        ' A second deployment through the library with logging on writes example_results1.log,
        ' while the first run's file is still in the folder.
        DeployMetaData(package, server, Sub(m) m.EnableLogging = True)
        Assert.Contains("-> " & Done, File.ReadAllText(Path.Combine(Path.GetDirectoryName(package), "example_results1.log")))
    End Sub

    ''' <summary>
    ''' First deploys the example as it stood before: old names, objects since removed, and no
    ''' history. Then it deploys the changed profile and checks that each change reached the server
    ''' by rename, drop, alter or move.
    ''' </summary>
    <Fact>
    Public Sub DeployingAChangedProfileRenamesDropsAltersAndMovesWhatChanged()
        Dim server As String = NewServer()
        DeployMetaData(BuildPackage(Sub(p) Changes(p, False)), server)
        SqlServerStandIn.Forget()
        Dim events As List(Of String) = DeployMetaData(BuildPackage(Sub(p) Changes(p, True)), server)
        Assert.Empty(Errors(events))

        Dim srv As Server = OpenServer(server)
        ' ExampleLogOld and ExampleRetired from the first run are gone, and ExampleLog stands in
        ' their place.
        Assert.Equal({"master", "ExampleStore", "ExampleLog"}, srv.Databases.Select(Function(d) d.Name))
        Dim store As Database = srv.Databases("ExampleStore")
        ' Client is now Customer and ObsoleteItem has been dropped. Names are sorted, so the order
        ' does not depend on how the server lists them.
        Assert.Equal({"Category", "Customer", "CustomerOrder", "Product", "Region", "Setting", "Tag", "TagLink"}, store.Tables.Select(Function(t) t.Name).OrderBy(Function(n) n))
        Dim customer As Table = store.Tables("Customer", "dbo")
        ' EmailAddress is back to Email and the Fax column added earlier is gone. The index
        ' IX_Customer_Name is dropped as well.
        Assert.Equal({"CustomerId", "Name", "Email", "Since", "Balance", "IsVip"}, customer.Columns.Select(Function(c) c.Name))
        Assert.Equal({"PK_Customer"}, customer.Indexes.Select(Function(i) i.Name))
        Dim product As Table = store.Tables("Product", "dbo")
        ' Discontinued was given rank 12, so it is the twelfth column, at index 11.
        Assert.Equal("Discontinued", product.Columns(11).Name)
        Assert.Equal(150, product.Columns("Name").Properties("Length").Value)
        Assert.Equal(SqlDataType.Int, product.Columns("Stock").DataType.SqlDataType)
        Assert.Equal("Product code.", product.Columns("Code").ExtendedProperties("MS_Description").Value)
        Assert.Equal(CByte(90), product.Indexes("IX_Product_Name").FillFactor)
        Assert.Equal("AFTER INSERT, UPDATE AS SET NOCOUNT ON", product.Triggers("trProduct_Modified").TextBody)
        Assert.True(store.Tables("Category", "dbo").Columns("Name").Nullable)
        Assert.Equal("0", store.Tables("Category", "dbo").Columns("IsActive").DefaultConstraint.Text)
        Assert.True(store.Tables("Tag", "dbo").Columns("Position").Identity)
        Assert.Equal(ForeignKeyAction.Cascade, srv.Databases("ExampleLog").Tables("LogEntry", "dbo").ForeignKeys("FK_LogEntry_LogSource").DeleteAction)
        Assert.Equal({"PRIMARY", "ARCHIVE"}, store.FileGroups.Select(Function(f) f.Name))
        Assert.Equal("ARCHIVE", store.DefaultFileGroup)
        ' Growth type 2 with an amount of 8 reads back as 8192, that is 8 × 1024.
        Assert.Equal(8192.0, store.FileGroups("ARCHIVE").Files("ExampleStore_Archive").Growth)
        ' Tables 6 and 5 moved to filegroup 2. Setting keeps its primary key after the move.
        Assert.Equal("ARCHIVE", store.Tables("Setting", "dbo").FileGroup)
        Assert.True(store.Tables("Setting", "dbo").Indexes.Contains("PK_Setting"))
        Assert.Equal("ARCHIVE", store.Tables("Region", "sales").FileGroup)
        ' Making Enabled nullable leaves its default in place.
        Assert.Equal("1", srv.Databases("ExampleLog").Tables("LogSource", "dbo").Columns("Enabled").DefaultConstraint.Text)
        Assert.Equal("Latin1_General_CS_AS", store.Collation)
        Dim log As List(Of String) = SqlServerStandIn.Log(server)
        ' Both lines must be found, and the changed procedure is dropped before it is created
        ' again.
        Assert.InRange(log.IndexOf("SQL [ExampleStore] DROP PROCEDURE [dbo].[GetProduct]"), 0, log.IndexOf("SQL [ExampleStore] CREATE PROCEDURE [dbo].[GetProduct] @id int AS SELECT 1") - 1)
        ' Sales.Region is rebuilt by copying its rows into Tmp_Region, and the copied rows are
        ' then counted.
        Assert.Contains(log, Function(l) l.Contains("EXEC('INSERT INTO sales.Tmp_Region (RegionId, Name, Code) SELECT RegionId, Name, Code FROM sales.Region WITH"))
        Assert.Contains("SQL [ExampleStore] SELECT COUNT(*) FROM [ExampleStore].[sales].[Tmp_Region]", log)
    End Sub

    ''' <summary>
    ''' Deploys the changed profile with the last argument True over an example already deployed.
    ''' Only the lines logged after the first deployment are checked.
    ''' </summary>
    <Fact>
    Public Sub ProceduresViewsAndFunctionsOnlyLeavesTablesFileGroupsIndexesKeysAndTriggersAlone()
        Dim server As String = NewServer()
        DeployMetaData(BuildPackage(), server)
        Dim before As Integer = SqlServerStandIn.Log(server).Count
        Using migrator As DatabaseMigrator = NewMigrator(server, New List(Of String))
            ' The fourth argument, True, selects the mode the test name describes: only
            ' procedures, views and functions.
            migrator.DeployMetaData(BuildPackage(Sub(p) Changes(p, True)), "secret", Nothing, True)
            WaitFor(migrator)
        End Using
        Dim log As List(Of String) = SqlServerStandIn.Log(server).Skip(before).ToList()
        ' SMO lines are allowed only for Create View. No trigger, table alteration, collation or
        ' broker statement may appear.
        Assert.DoesNotContain(log, Function(l) Regex.IsMatch(l, "^SMO (?!Create View)|CREATE TRIGGER|ALTER TABLE|COLLATE|ENABLE_BROKER"))
        Assert.Contains("SQL [ExampleStore] CREATE PROCEDURE [dbo].[GetProduct] @id int AS SELECT 1", log)
        Assert.Contains(log, Function(l) l.StartsWith("SQL [ExampleStore] CREATE UNIQUE CLUSTERED INDEX [IX_vwProductCodes]"))
    End Sub

    ''' <summary>Pre-create scripts lose only their GO lines; an assembly's post-deployment batches each start with their own statement.</summary>
    <Fact>
    Public Sub ObjectScriptsReachTheServerWithTheirOwnTextBatchByBatch()
        ' Each script holds two statements with a GO line between them. For n = 1 the expected
        ' text is "UPDATE dbo.Category SET Name = 'GOLD' WHERE 1 = 0", CRLF, "PRINT 'CATEGORY 1'".
        ' The statements stay in one batch with only the GO line removed.
        Dim server As String = NewServer()
        Dim preCreate As Func(Of Integer, String) = Function(n) "UPDATE dbo.Category SET Name = 'GOLD' WHERE 1 = 0" & vbCrLf & "GO" & vbCrLf & "PRINT 'CATEGORY " & n & "'"
        DeployMetaData(BuildPackage(Sub(p)
                                        EditRows(p, "triggers.xml", Sub(t) Change(t, "tr_pk=1", "tr_PreCreate", preCreate(1)))
                                        EditRows(p, "StoredProcedures.xml", Sub(t) Change(t, "sp_pk=1", "sp_precreate", preCreate(2)))
                                        EditRows(p, "UserDefinedFunctions.xml", Sub(t) Change(t, "udf_pk=1", "udf_PreCreate", preCreate(3)))
                                        ' The new assembly row carries a path and post-deployment
                                        ' text of two batches split by GO.
                                        EditRows(p, "Assemblies.xml", Sub(t) t.Rows.Add(1, 1, 1, 1, "C:\clr\ExampleClr.dll", False, 0, New Date(2024, 1, 15),
                                                                                         "CREATE PROCEDURE dbo.ClrHello AS EXTERNAL NAME ExampleClr.Procs.Hello" & vbCrLf & "GO" & vbCrLf &
                                                                                         "CREATE FUNCTION dbo.ClrTwice(@x int) RETURNS int AS EXTERNAL NAME ExampleClr.Funcs.Twice"))
                                        ' The file gives the assembly its bytes in the package
                                        ' folder under the name from the row's path.
                                        File.WriteAllBytes(Path.Combine(p, "ExampleClr.dll"), {77, 90})
                                    End Sub), server)
        Dim log As List(Of String) = SqlServerStandIn.Log(server)
        For n As Integer = 1 To 3
            Assert.Contains("SQL [ExampleStore] " & preCreate(n).Replace(vbCrLf & "GO", ""), log)
        Next
        ' Each batch is logged with the assembly's bytes, which its command still carries.
        Dim clr As Integer = log.FindIndex(Function(l) l.Contains("CREATE ASSEMBLY [ExampleClr]"))
        ' "SQL [ExampleStore] " is 19 characters, so the substring holds just the statement. Each
        ' batch is preceded by its own USE [ExampleStore]; line.
        Assert.Equal({"USE [ExampleStore];", "CREATE PROCEDURE dbo.ClrHello AS EXTERNAL NAME ExampleClr.Procs.Hello", "USE [ExampleStore];", "CREATE FUNCTION dbo.ClrTwice(@x int) RETURNS int AS EXTERNAL NAME ExampleClr.Funcs.Twice"},
                     log.Skip(clr + 1).Take(4).Select(Function(l) l.Substring(19, l.IndexOf(" -- @FileBytes") - 19)))
    End Sub

    ''' <summary>
    ''' Each case skips one kind of script. The reader role comes from a pre script, the grant from
    ''' a post script, and the Setting insert runs either way.
    ''' </summary>
    <Theory>
    <InlineData(True, False)>
    <InlineData(False, True)>
    Public Sub SkippedPreOrPostDeploymentScriptsAreLeftOut(skipPre As Boolean, skipPost As Boolean)
        Dim server As String = NewServer()
        DeployMetaData(BuildPackage(), server, Sub(m)
                                                   m.SkipPreDeploymentScripts = skipPre
                                                   m.SkipPostDeploymentScripts = skipPost
                                               End Sub)
        Dim log As List(Of String) = SqlServerStandIn.Log(server)
        Assert.Equal(Not skipPre, log.Contains("SQL [ExampleStore] IF DATABASE_PRINCIPAL_ID(N'ExampleReader') IS NULL CREATE ROLE ExampleReader"))
        Assert.Equal(Not skipPost, log.Contains("SQL [ExampleLog] GRANT SELECT ON dbo.vwRecentLog TO public"))
        Assert.Contains(log, Function(l) l.Contains("INSERT INTO dbo.Setting"))
    End Sub

    <Fact>
    Public Sub AnObjectTheServerRefusesIsListedWithItsDetailAndTheDeploymentGoesOn()
        Dim server As String = NewServer()
        ' A view named Tag, created before the deployment, makes creating table Tag fail.
        Dim store As New Database(OpenServer(server), "ExampleStore")
        store.Create()
        store.ExecuteNonQuery("CREATE VIEW [dbo].[Tag] AS SELECT 1 AS TagId")
        Dim lines As New List(Of String)
        ' A form whose handle exists runs the migrator's events on this thread, as a window does.
        Dim sync As New Form(), handle As IntPtr = sync.Handle
        ' The window is built straight on a migrator instead of being reached through the wizard.
        Dim window As New MDDeployProgress(New DatabaseMigrator(server, True, sync), BuildPackage(), "secret", New Integer() {}, Nothing)
        Using Watchdog()
            WhileShowing(Of MDDeployProgress)(Sub() window.ShowDialog(), Function(w) Finished(w, lines))
        End Using
        Dim failed As Integer = lines.IndexOf("Creating table 'Tag' failed.")
        ' The line right after the failure gives the server's own reason.
        Assert.Equal("Create failed for Table '[ExampleStore].[dbo].[Tag]'. There is already an object named 'Tag' in the database.", lines(failed + 1))
        ' Tables after the failed one are still created, and the list still ends with Done.
        Assert.Contains("The table 'TagLink' was created successfully.", lines.Skip(failed))
        Assert.Equal(Done, lines.Last())
    End Sub

    ''' <summary>
    ''' The user closes the progress window during a deployment and answers the confirmation. Yes
    ''' stops the deployment and leaves ExampleLog uncreated. No lets it finish.
    ''' </summary>
    <Theory>
    <InlineData("Yes")>
    <InlineData("No")>
    Public Sub ClosingTheProgressWindowDuringADeploymentAsksFirst(answer As String)
        Dim server As String = NewServer()
        Dim package As String = BuildPackage()
        Dim wizard As MDDeployMain = OpenWizard(package)
        ' This reaches the database names step as the first wizard test does, then moves on and
        ' starts the deployment.
        NextToDatabaseNames(wizard, server)
        wizard.cmdNext.PerformClick()
        wizard.cmdSelectNone.PerformClick()
        wizard.cmdNext.PerformClick()
        Dim migrator As DatabaseMigrator = Nothing, window As MDDeployProgress = Nothing, events As New List(Of String)
        Dim answered As Boolean, lines As New List(Of String)
        Using Watchdog()
            ' The callback runs for each form shown. It answers the confirmation once, and the
            ' first time the progress window appears it takes the migrator.
            WhileShowing(Of Form)(Sub() wizard.cmdNext.PerformClick(),
                                  Function(f)
                                      If f.Text = "Cancel Deployment" AndAlso Not answered Then
                                          f.Controls.OfType(Of Button).First(Function(b) b.Text = answer).PerformClick()
                                          answered = True
                                          Return True
                                      ElseIf TypeOf f IsNot MDDeployProgress Then
                                          Return False
                                      ElseIf migrator Is Nothing Then
                                          ' The user closes the window while the deployment waits on the wizard to show a step.
                                          window = CType(f, MDDeployProgress)
                                          ' The wizard keeps its migrator in a private property,
                                          ' read here through reflection.
                                          migrator = CType(GetType(MDDeployMain).GetProperty("_Migrator", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(wizard), DatabaseMigrator)
                                          Record(migrator, events)
                                          ' Every ProgressUpdate closes the window until the user
                                          ' has answered, so the request comes while the
                                          ' deployment is running.
                                          AddHandler migrator.ProgressUpdate, Sub(e)
                                                                                  If Not answered Then f.Close()
                                                                              End Sub
                                      End If
                                      ' The wait ends only after the answer, once the window lists
                                      ' Done. Finished then collects its lines.
                                      Return answered AndAlso Finished(CType(f, MDDeployProgress), lines)
                                  End Function)
        End Using
        ' The deployment runs on the migrator's private thread, so the test waits on that thread
        ' directly.
        Dim worker As Thread = CType(GetType(DatabaseMigrator).GetField("_MainThread", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(migrator), Thread)
        Dim until As Date = Date.Now.AddMinutes(1)
        While worker.IsAlive AndAlso Date.Now < until
            ' Messages keep being pumped so the worker's calls onto this thread can complete.
            ' Without that it could wait forever, so the wait is cut off after a minute.
            Application.DoEvents()
            Thread.Sleep(10)
        End While
        Assert.False(worker.IsAlive)
        Assert.True(answered)
        Assert.True(wizard.Visible)
        ' The wizard stays open and shows its completed step whichever answer was given.
        Assert.Equal("Deployment Complete", wizard.grpDeploy.Text)
        wizard.cmdCancel.PerformClick()
        ' With No the deployment runs to its end, so Done is reported and ExampleLog is created.
        ' With Yes neither happens.
        Assert.Equal(answer = "No", events.Contains("BuildComplete: " & Done))
        Assert.Equal(answer = "No", OpenServer(server).Databases.Contains("ExampleLog"))
        ' Once closed, the window lists none of what the migrator reports after it.
        Assert.DoesNotContain("An error occurred while deploying the meta-data to the server.", window.lvStatus.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
        ' Only Yes is sure to stop the deployment: closing at its end (after No) may still abort the thread's last steps.
        If answer = "Yes" Then Assert.Contains("Thread was being aborted.", File.ReadAllText(Path.Combine(Path.GetDirectoryName(package), "example_results.log")))
    End Sub

    ''' <summary>
    ''' Uses the migrator without any window. It checks the target name, the log path chosen by the
    ''' caller, the script events, and that the log file stays locked until Dispose.
    ''' </summary>
    <Fact>
    Public Sub ALibraryCallerDeploysUnderTargetNamesLogsWhereToldAndDisposeClosesTheLog()
        Dim server As String = NewServer()
        Dim logFile As String = Path.Combine(NewFolder(), "deploy.log")
        Dim events As New List(Of String), scripts As New List(Of String)
        Dim migrator As DatabaseMigrator = NewMigrator(server, events)
        migrator.EnableLogging = True
        migrator.LogFilePathAndFileName = logFile
        AddHandler migrator.PreDeployScriptExecutionStarted, Sub(s, e) scripts.Add("pre")
        AddHandler migrator.PostDeployScriptExecutionCompleted, Sub(s, e) scripts.Add("post")
        ' ExampleLog is deployed under the name AuditLog, and its post script runs there.
        migrator.DeployMetaData(BuildPackage(), "secret", {New DatabaseTargetName("ExampleLog") With {.NameOnServer = "AuditLog"}})
        WaitFor(migrator)
        ' Opening the log for exclusive use fails while the migrator still holds the file.
        Assert.Throws(Of IOException)(Sub() File.Open(logFile, FileMode.Open, FileAccess.ReadWrite, FileShare.None))
        migrator.Dispose()
        ' After Dispose the same exclusive open succeeds.
        File.Open(logFile, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Close()

        Assert.Equal({"master", "ExampleStore", "AuditLog"}, OpenServer(server).Databases.Select(Function(d) d.Name))
        Assert.Contains("SQL [AuditLog] GRANT SELECT ON dbo.vwRecentLog TO public", SqlServerStandIn.Log(server))
        Assert.Equal("BuildComplete: " & Done, events.Last())
        ' Each event produced exactly one line in the log file.
        Assert.Equal(events.Count, File.ReadAllLines(logFile).Length)
        ' The first script event comes from a pre script and the last from a post script.
        Assert.Equal({"pre", "post"}, {scripts.First(), scripts.Last()})
    End Sub

    ''' <summary>Ends a window test that waits too long: after a minute, answers Yes when asked, else closes the progress windows.</summary>
    Private Shared Function Watchdog() As IDisposable
        ' The first tick comes after a minute and later ones every 500 ms. As a Forms timer it
        ' ticks only while this thread pumps messages, as ShowDialog does. Disposing the returned
        ' timer ends the watch.
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 60000}
        AddHandler timer.Tick, Sub()
                                   timer.Interval = 500
                                   Dim open As List(Of Form) = Application.OpenForms.Cast(Of Form).ToList()
                                   Dim box As Form = open.Find(Function(f) f.Text = "Cancel Deployment")
                                   If box IsNot Nothing Then
                                       box.Controls.OfType(Of Button).First(Function(b) b.Text = "Yes").PerformClick()
                                   Else
                                       ' The progress windows are closed through BeginInvoke, so
                                       ' each close runs later on the window's own message loop.
                                       open.FindAll(Function(f) TypeOf f Is MDDeployProgress).ForEach(Sub(f) f.BeginInvoke(New MethodInvoker(AddressOf f.Close)))
                                   End If
                               End Sub
        timer.Start()
        Return timer
    End Function

    ''' <summary>True (taking its lines and closing it) once the window lists the end of the deployment.</summary>
    Private Shared Function Finished(window As MDDeployProgress, lines As List(Of String)) As Boolean
        ' Done counts only as the last item. Before that, the window is left open and nothing is
        ' collected.
        Dim items As List(Of String) = window.lvStatus.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToList()
        If items.Count = 0 OrElse items.Last() <> Done Then Return False
        lines.AddRange(items)
        window.Close()
        Return True
    End Function

    ''' <summary>The example as deployed before (changed False: old names, objects since deleted, no history) or after its changes.</summary>
    Private Shared Sub Changes(profile As String, changed As Boolean)
        ' Field 95, a copy of field 36, is added to table 7 in both states. Its identity flag
        ' depends on the state, so the second deployment has to switch identity on.
        EditRows(profile, "Fields.xml", Sub(t)
                                             Add(t, "fld_pk=36", "fld_pk", 95, "fld_tbl_pk", 7, "fld_name", "Position", "fld_rank", 3, "fld_identity", changed)
                                             If changed Then
                                                 ' Discontinued is a copy of field 21, placed on
                                                 ' table 2 at rank 12.
                                                 Add(t, "fld_pk=21", "fld_pk", 94, "fld_tbl_pk", 2, "fld_name", "Discontinued", "fld_rank", 12)
                                                 Change(t, "fld_pk=8", "fld_size", 150)
                                                 Change(t, "fld_pk=11", "fld_type", SqlDbType.Int, "fld_size", 4)
                                                 Change(t, "fld_pk=2", "fld_allownull", True)
                                                 Change(t, "fld_pk=3", "fld_defaultvalue", "0")
                                                 Change(t, "fld_pk=7", "fld_desc", "Product code.")
                                                 Change(t, "fld_pk=40", "fld_allownull", True)
                                             Else
                                                 ' The old state renames field 18 and adds Fax to
                                                 ' table 3 and Item to table 91. The second
                                                 ' deployment has to undo or drop these.
                                                 Change(t, "fld_pk=18", "fld_name", "EmailAddress")
                                                 Add(t, "fld_pk=2", "fld_pk", 92, "fld_tbl_pk", 3, "fld_name", "Fax", "fld_rank", 7)
                                                 Add(t, "fld_pk=2", "fld_pk", 93, "fld_tbl_pk", 91, "fld_name", "Item")
                                             End If
                                         End Sub)
        If changed Then
            EditRows(profile, "Relationships.xml", Sub(t) Change(t, "rl_pk=4", "rl_CascadeDeletes", 1))
            EditRows(profile, "Indexes.xml", Sub(t) Change(t, "idx_pk=4", "idx_fillfactor", 90))
            EditRows(profile, "triggers.xml", Sub(t) Change(t, "tr_pk=1", "tr_ProcedureCode", "AFTER INSERT, UPDATE AS SET NOCOUNT ON"))
            ' Change returns the row, whose Table leads to a second change in the same table. The
            ' default moves from filegroup 1 to filegroup 2.
            EditRows(profile, "FileGroups.xml", Sub(t) Change(Change(t, "fg_pk=1", "fg_default", False).Table, "fg_pk=2", "fg_default", True))
            EditRows(profile, "DataFiles.xml", Sub(t) Change(t, "fil_pk=2", "fil_growthtype", 2, "fil_growthamt", 8))
            EditRows(profile, "Tables.xml", Sub(t) Change(Change(t, "tbl_pk=6", "tbl_filegroup", 2).Table, "tbl_pk=5", "tbl_filegroup", 2))
            EditRows(profile, "Databases.xml", Sub(t) Change(t, "db_pk=1", "db_collation", "Latin1_General_CS_AS"))
            EditRows(profile, "StoredProcedures.xml", Sub(t) Change(t, "sp_pk=1", "sp_procedure", "@id int AS SELECT 1"))
        Else
            ' Database 2 takes an old name, and a copy keyed 90 adds a database the changed
            ' profile no longer has.
            EditRows(profile, "Databases.xml", Sub(t) Add(Change(t, "db_pk=2", "db_name", "ExampleLogOld").Table, "db_pk=2", "db_pk", 90, "db_name", "ExampleRetired"))
            EditRows(profile, "Tables.xml", Sub(t) Add(Change(t, "tbl_pk=3", "tbl_name", "Client").Table, "tbl_pk=1", "tbl_pk", 91, "tbl_name", "ObsoleteItem"))
            EditRows(profile, "Indexes.xml", Sub(t) Add(t, "idx_pk=4", "idx_pk", 15, "idx_tbl_pk", 3, "idx_name", "IX_Customer_Name"))
            ' The extra index 15 on table 3 gets one field, a copy of index field 4 pointing at
            ' field 17.
            EditRows(profile, "IndexFields.xml", Sub(t) Add(t, "idf_pk=4", "idf_pk", 16, "idf_idx_pk", 15, "idf_fieldpk", 17))
            EditRows(profile, "FileGroups.xml", Sub(t) Add(t, "fg_pk=2", "fg_pk", 5, "fg_name", "SPARE"))
            ' The added file belongs to the SPARE filegroup, and its name uses the $DbName$
            ' placeholder as the example's names do.
            EditRows(profile, "DataFiles.xml", Sub(t) Add(t, "fil_pk=2", "fil_pk", 5, "fil_fg_pk", 5, "fil_name", "$DbName$_Spare"))
            ' With no history the first deployment renames nothing. The changed profile supplies
            ' the example's own history.
            EditRows(profile, "History.xml", Sub(t) t.Rows.Clear())
        End If
    End Sub

    ''' <summary>Sets columns of the row the filter finds: name, value, name, value ...</summary>
    Private Shared Function Change(t As DataTable, filter As String, ParamArray values As Object()) As DataRow
        ' Returns the changed row, so callers can go on to another row through its Table.
        Return Assign(Row(t, filter), values)
    End Function

    ''' <summary>Adds a copy of the row the filter finds, with the given columns changed.</summary>
    Private Shared Function Add(t As DataTable, filter As String, ParamArray values As Object()) As DataRow
        ' The copy keeps every value of the found row, its key included, unless a pair replaces
        ' it.
        Return Assign(t.Rows.Add(Row(t, filter).ItemArray), values)
    End Function

    Private Shared Function Assign(r As DataRow, ParamArray values As Object()) As DataRow
        ' Values are read in name and value pairs, so i steps by two and i + 1 is the value for
        ' name i.
        For i As Integer = 0 To values.Length - 1 Step 2
            r(CStr(values(i))) = values(i + 1)
        Next
        Return r
    End Function
End Class
