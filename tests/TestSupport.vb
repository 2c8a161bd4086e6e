Imports System.ComponentModel
Imports System.Reflection
Imports System.Threading
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo
Imports VelmeNex.ZennoRia.DBEngine.SQL
Imports VelmeNex.ZennoRia.DBEngine.Deployment
Imports VelmeNex.ZennoRia.Messaging

' The deployments share DatabaseMigrator's temporary folder, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: packages built from the example profile, stand-in servers of their own,
''' and migrators run to their end with their events recorded.
''' </summary>
Public Module TestSupport

    Public ReadOnly ExampleFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "example")

    Public Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "dbengine-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>Each instance of the stand-in is a server with a catalog of its own.</summary>
    Public Function NewServer() As String
        Return "localhost\T" & Guid.NewGuid().ToString("N").Substring(0, 12)
    End Function

    ''' <summary>The example profile, changed by edit, packed with the password "secret".</summary>
    Public Function BuildPackage(Optional edit As Action(Of String) = Nothing) As String
        Dim folder As String = NewFolder()
        Dim profile As String = Path.Combine(folder, "profile")
        Directory.CreateDirectory(profile)
        For Each f As String In Directory.GetFiles(ExampleFolder)
            File.Copy(f, Path.Combine(profile, Path.GetFileName(f)))
        Next
        If edit IsNot Nothing Then edit(profile)
        Dim package As String = Path.Combine(folder, "example.pkg")
        PackageExport.Pack(profile, package, "secret")
        Return package
    End Function

    ''' <summary>Changes the rows of one profile file and writes it back with its schema.</summary>
    Public Sub EditRows(profile As String, fileName As String, change As Action(Of DataTable))
        Dim ds As New DataSet()
        Dim file As String = Path.Combine(profile, fileName)
        ds.ReadXml(file)
        change(ds.Tables(0))
        ds.AcceptChanges()
        ds.WriteXml(file, XmlWriteMode.WriteSchema)
    End Sub

    Public Function Row(table As DataTable, filter As String) As DataRow
        Return table.Select(filter)(0)
    End Function

    ''' <summary>A migrator on the server whose events run on the deploying thread.</summary>
    Public Function NewMigrator(server As String, events As List(Of String)) As DatabaseMigrator
        Dim migrator As New DatabaseMigrator(server, True, New InlineSync())
        Record(migrator, events)
        Return migrator
    End Function

    ''' <summary>Records every event as "Kind: title | message", detail lines after errors.</summary>
    Public Sub Record(migrator As DatabaseMigrator, events As List(Of String))
        AddHandler migrator.ProgressUpdate, Sub(e) events.Add("Progress: " & e.Title & " | " & e.Message)
        AddHandler migrator.ErrorReached, Sub(e) events.Add("Error: " & e.Title & " | " & e.Message & " | " & e.Detail)
        AddHandler migrator.BuildComplete, Sub(e) events.Add("BuildComplete: " & e.Message)
        AddHandler migrator.DeployDataInitialProgress, Sub(e) events.Add("DataStart: " & e.Message)
        AddHandler migrator.DeployTableComplete, Sub(e) events.Add("TableComplete: " & e.Message)
        AddHandler migrator.DeployDataComplete, Sub(e) events.Add("DataComplete: " & e.Message)
    End Sub

    ''' <summary>Waits for the migrator's deployment thread to end.</summary>
    Public Sub WaitFor(migrator As DatabaseMigrator)
        Dim worker As Thread = CType(GetType(DatabaseMigrator).GetField("_MainThread", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(migrator), Thread)
        Assert.True(worker.Join(120000), "the deployment did not end")
    End Sub

    ''' <summary>Deploys the package's meta-data to the server and waits for the end.</summary>
    Public Function DeployMetaData(package As String, server As String, Optional configure As Action(Of DatabaseMigrator) = Nothing) As List(Of String)
        Dim events As New List(Of String)
        Using migrator As DatabaseMigrator = NewMigrator(server, events)
            If configure IsNot Nothing Then configure(migrator)
            migrator.DeployMetaData(package, "secret", Nothing, False, NewFolder())
            WaitFor(migrator)
        End Using
        Return events
    End Function

    ''' <summary>Deploys data sets of the package to the server and waits for the end.</summary>
    Public Function DeployData(package As String, server As String, ParamArray sets As Integer()) As List(Of String)
        Dim events As New List(Of String)
        Using migrator As DatabaseMigrator = NewMigrator(server, events)
            migrator.DeployData(package, "secret", sets, Nothing, NewFolder())
            WaitFor(migrator)
        End Using
        Return events
    End Function

    Public Function Errors(events As List(Of String)) As List(Of String)
        Return events.FindAll(Function(e) e.StartsWith("Error: "))
    End Function

    ''' <summary>The stand-in server as SMO shows it.</summary>
    Public Function OpenServer(server As String) As Server
        Dim connection As New ServerConnection(server)
        connection.Connect()
        Return New Server(connection)
    End Function
End Module

''' <summary>Runs handlers on the calling thread, as for a library caller without a UI thread.</summary>
Public Class InlineSync
    Implements ISynchronizeInvoke

    Public ReadOnly Property InvokeRequired As Boolean Implements ISynchronizeInvoke.InvokeRequired
        Get
            Return False
        End Get
    End Property

    Public Function BeginInvoke(method As [Delegate], args() As Object) As IAsyncResult Implements ISynchronizeInvoke.BeginInvoke
        Throw New NotSupportedException()
    End Function

    Public Function EndInvoke(result As IAsyncResult) As Object Implements ISynchronizeInvoke.EndInvoke
        Throw New NotSupportedException()
    End Function

    Public Function Invoke(method As [Delegate], args() As Object) As Object Implements ISynchronizeInvoke.Invoke
        Return method.DynamicInvoke(args)
    End Function
End Class

''' <summary>
''' Drives the wizard as a user would. Dialogs the wizard shows modally are handled by a timer,
''' which runs inside their message loop.
''' </summary>
Public Module WizardSupport

    ''' <summary>The wizard on the package, shown on its first page.</summary>
    Public Function OpenWizard(package As String, Optional password As String = "secret") As MDDeployMain
        Dim wizard As New MDDeployMain(package, password)
        wizard.Show()
        Application.DoEvents()
        Return wizard
    End Function

    ''' <summary>
    ''' Runs action; every open form of type T that shows up meanwhile is handed to handle, which
    ''' returns True once it is done with that form (the handler closes it when it should go).
    ''' </summary>
    Public Sub WhileShowing(Of T As Form)(action As Action, handle As Func(Of T, Boolean))
        Dim handled As New List(Of Form)
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each open As Form In Application.OpenForms.Cast(Of Form).ToList()
                                       If TypeOf open Is T AndAlso Not handled.Contains(open) AndAlso open.Visible Then
                                           If handle(CType(open, T)) Then handled.Add(open)
                                       End If
                                   Next
                               End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Stop()
            timer.Dispose()
        End Try
    End Sub

    ''' <summary>Runs action and returns the title, text and error code of each message shown meanwhile, closing each.</summary>
    Public Function MessagesWhile(action As Action) As List(Of String)
        Dim shown As New List(Of String)
        WhileShowing(Of MessageForm)(action, Function(message)
                                                  shown.Add(message.Text & " | " & message.Controls("lblText").Text & " | " & message.Controls("lblErrorCode").Text)
                                                  message.Close()
                                                  Return True
                                              End Function)
        Return shown
    End Function

    ''' <summary>
    ''' Clicks Finish and lets the progress window run until its list ends with the given line, then
    ''' closes it; returns the lines the progress window listed.
    ''' </summary>
    Public Function FinishAndWait(wizard As MDDeployMain, lastLine As String) As List(Of String)
        Dim lines As New List(Of String)
        WhileShowing(Of MDDeployProgress)(Sub() wizard.cmdNext.PerformClick(),
                                          Function(progress)
                                              Dim items As ListView.ListViewItemCollection = progress.lvStatus.Items
                                              If items.Count = 0 OrElse items(items.Count - 1).Text <> lastLine Then Return False
                                              lines.AddRange(items.Cast(Of ListViewItem).Select(Function(item) item.Text))
                                              progress.Close()
                                              Return True
                                          End Function)
        Return lines
    End Function
End Module
