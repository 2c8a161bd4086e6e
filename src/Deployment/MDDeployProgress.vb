' A progress window that runs a database deployment through the migrator and shows the migrator's
' events as status lines, icons and a progress bar. On load a one-shot timer starts the metadata
' build, unless only data was chosen. When the build-complete event fires and data items were
' chosen, a second one-shot timer starts the data deployment. If only data was chosen, that second
' timer starts right away. Each handler updates the header title and either appends a row to the
' status list or rewrites its last row. The _AskForClose flag decides whether closing the window
' first asks the user to confirm cancelling the deployment.
Namespace Deployment
Public Class MDDeployProgress


#Region " Class Level Declarations "

    ''' <summary>
    ''' Declared WithEvents so that the handlers below are attached to this instance; setting it to
    ''' Nothing detaches them.
    ''' </summary>
    Private WithEvents _SQLManager As DBEngine.SQL.DatabaseMigrator
    Private _Package As String
    Private _PackagePassword As String
    ''' <summary>
    ''' Stays True while work is running; only the data-complete handler and a build completing with
    ''' no data items set it to False.
    ''' </summary>
    Private _AskForClose As Boolean = True

    ''' <summary>
    ''' Selected data items; an empty array means metadata only, and HandleComplete then ends the
    ''' run without a data phase.
    ''' </summary>
    Private _DeploymentDataItems As Integer()
    Private _DatabaseNames As DBEngine.SQL.DatabaseTargetName()
    Private _SprocsViewsUdfsOnly As Boolean
    Private _DataOnly As Boolean = False

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Runs the full deployment: both the metadata-only and data-only flags are False.
    ''' </summary>
    Public Sub New(ByVal SQLManagerObject As DBEngine.SQL.DatabaseMigrator, ByVal PackageLocation As String, ByVal PackagePassword As String, ByVal DeploymentDataItems As Integer(), ByVal DatabaseNames As DBEngine.SQL.DatabaseTargetName())
        Me.New(SQLManagerObject, PackageLocation, PackagePassword, DeploymentDataItems, DatabaseNames, False, False)
    End Sub


    Public Sub New(ByVal SQLManagerObject As DBEngine.SQL.DatabaseMigrator, ByVal PackageLocation As String, ByVal PackagePassword As String, ByVal DeploymentDataItems As Integer(), ByVal DatabaseNames As DBEngine.SQL.DatabaseTargetName(), ByVal sprocsViewsUdfsOnly As Boolean, ByVal dataOnly As Boolean)

        _SQLManager = SQLManagerObject
        ' Copies into a new array of the same length, so later changes to the caller's array don't
        ' reach the deployment. An empty input gives an empty array, because ReDim with upper
        ' bound -1 makes zero elements.
        ReDim _DeploymentDataItems(DeploymentDataItems.Length - 1)
        Array.Copy(DeploymentDataItems, _DeploymentDataItems, DeploymentDataItems.Length)
        _DatabaseNames = DatabaseNames
        _Package = PackageLocation
        _PackagePassword = PackagePassword
        _SprocsViewsUdfsOnly = sprocsViewsUdfsOnly
        _DataOnly = dataOnly

        ' This call is required by the Windows Form Designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _SQLManager.EnableLogging = True

    End Sub

#End Region


#Region "Start Data Build"

    Private Sub StartMetaDataBuild()
        Try
            ' Data-only mode skips the metadata build and goes straight to the same data path that
            ' HandleComplete uses.
            If _DataOnly = False Then
                _SQLManager.DeployMetaData(_Package, _PackagePassword, _DatabaseNames, _SprocsViewsUdfsOnly)
            Else
                SetPrepareForDataDeploy()
                tmStartData.Enabled = True
            End If
        Catch ex As Exception
            ' Builds event arguments by hand so that a synchronous failure is shown like an
            ' ErrorReached event from the migrator.
            Dim args As DBEngine.SQL.SQLManagerEventArgs
            args.Title = "Exception Reached"
            args.Message = ex.Message
            args.ObjectType = DBEngine.SQL.DBEObjectType.ExceptionReached
            args.ProgressPercent = 100
            Me.HandleError(args)
        End Try
    End Sub

    Private Sub _SQLManager_DeployDataComplete(ByVal e As DBEngine.SQL.SQLManagerEventArgs) Handles _SQLManager.DeployDataComplete
        Me.prgOverall.Value = 100
        Me.GradHeader.Title = e.Message

        'Updates the listview status window
        Dim lvitem As New ListViewItem(e.Message)
        lvitem.ImageKey = "check.ico"
        Me.lvStatus.Items.Add(lvitem)
        Me.lvStatus.EnsureVisible(Me.lvStatus.Items.Count - 1)
        ' Deployment has finished, so the form may now close without asking.
        Me._AskForClose = False
    End Sub

    Private Sub _SQLManager_DeployDataInitialProgress(ByVal e As DBEngine.SQL.SQLManagerEventArgs) Handles _SQLManager.DeployDataInitialProgress
        Me.GradHeader.Title = e.Message

        'Updates the listview status window
        Dim lvitem As New ListViewItem(e.Message)
        lvitem.ImageKey = "cube_green.ico"
        Me.lvStatus.Items.Add(lvitem)
        Me.lvStatus.EnsureVisible(Me.lvStatus.Items.Count - 1)
    End Sub

    ''' <summary>
    ''' Rewrites the last status row in place instead of adding rows. This needs at least one row
    ''' already in the list, normally the one added by DeployDataInitialProgress.
    ''' </summary>
    Private Sub _SQLManager_DeployDataProgress(ByVal e As DBEngine.SQL.SQLManagerEventArgs) Handles _SQLManager.DeployDataProgress
        Me.GradHeader.Title = e.Message
        Me.lvStatus.Items(Me.lvStatus.Items.Count - 1).Text = e.Message
    End Sub

    Private Sub _SQLManager_DeployTableComplete(ByVal e As DBEngine.SQL.SQLManagerEventArgs) Handles _SQLManager.DeployTableComplete
        Me.GradHeader.Title = e.Message
        Me.lvStatus.Items(Me.lvStatus.Items.Count - 1).Text = e.Message
    End Sub


    Private Sub HandleError(ByVal e As DBEngine.SQL.SQLManagerEventArgs) Handles _SQLManager.ErrorReached
        Me.GradHeader.Title = e.Message

        'Updates the listview status window
        Dim lvItem As New ListViewItem(e.Message)
        lvItem.ImageKey = "error.ico"
        Me.lvStatus.Items.Add(lvItem)

        If Not e.Detail Is Nothing Then
            ' Splits the detail text on CR and then strips any leftover CR or LF. For example, "a"
            ' CR LF "b" gives "a" and LF "b", which becomes "b".
            For Each s As String In e.Detail.Split(vbCr)
                s = s.Replace(vbCr, "")
                s = s.Replace(vbLf, "")
                lvItem = New ListViewItem(s)
                Me.lvStatus.Items.Add(lvItem)
            Next
        End If
        Me.lvStatus.EnsureVisible(Me.lvStatus.Items.Count - 1)
    End Sub

    Private Sub HandleWarning(ByVal e As DBEngine.SQL.SQLManagerEventArgs) Handles _SQLManager.WarningReached

        Me.GradHeader.Title = e.Message

        'Updates the listview status window
        Dim lvItem As New ListViewItem(e.Message)
        lvItem.ImageKey = "warning.ico"
        Me.lvStatus.Items.Add(lvItem)
        Me.lvStatus.EnsureVisible(Me.lvStatus.Items.Count - 1)

    End Sub

    ''' <summary>
    ''' Picks an icon from the object type; both Element and StoredProcedure share one icon, and any
    ''' unlisted type falls back to the generic check icon.
    ''' </summary>
    Private Sub HandleProgress(ByVal e As DBEngine.SQL.SQLManagerEventArgs) Handles _SQLManager.ProgressUpdate
        Me.GradHeader.Title = e.Message

        'Updates the listview status window
        Dim lvItem As New ListViewItem(e.Message)
        Select Case e.ObjectType
            Case DBEngine.SQL.DBEObjectType.Data
                lvItem.ImageKey = "data_ok.ico"
            Case DBEngine.SQL.DBEObjectType.Index
                lvItem.ImageKey = "index_ok.ico"
            Case DBEngine.SQL.DBEObjectType.Table
                lvItem.ImageKey = "table_sql_check.ico"
            Case DBEngine.SQL.DBEObjectType.Element, DBEngine.SQL.DBEObjectType.StoredProcedure
                lvItem.ImageKey = "element_ok.ico"
            Case DBEngine.SQL.DBEObjectType.Help
                lvItem.ImageKey = "document_ok_16.ico"
            Case DBEngine.SQL.DBEObjectType.Domain
                lvItem.ImageKey = "book_ok_16.ico"
            Case DBEngine.SQL.DBEObjectType.PreDeployScript
                lvItem.ImageKey = "script.png"
            Case DBEngine.SQL.DBEObjectType.Trigger
                lvItem.ImageKey = "trigger"
            Case Else
                lvItem.ImageKey = "check2.ico"
        End Select

        ' Verbose messages still update the header title but add no row to the list.
        If e.IsVerbose = False Then
            Me.lvStatus.Items.Add(lvItem)
            Me.lvStatus.EnsureVisible(Me.lvStatus.Items.Count - 1)
        End If
    End Sub


    ''' <summary>
    ''' Raised when the metadata build ends, and decides whether a data phase follows.
    ''' </summary>
    Private Sub HandleComplete(ByVal e As DBEngine.SQL.SQLManagerEventArgs) Handles _SQLManager.BuildComplete

        Me.prgOverall.Value = 100
        Me.GradHeader.Title = e.Message

        'Updates the listview status window
        Dim lvitem As New ListViewItem(e.Message)
        lvitem.ImageKey = "check.ico"
        Me.lvStatus.Items.Add(lvitem)
        Me.lvStatus.EnsureVisible(Me.lvStatus.Items.Count - 1)

        ' No data items means the deployment is over, so closing no longer asks for confirmation.
        If Me._DeploymentDataItems.Length = 0 Then
            'Allows close if user selected only metadata creation
            Me._AskForClose = False
        Else
            SetPrepareForDataDeploy()
            Me.tmStartData.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Resets the progress bar to 0 for the data phase and adds a blank row to separate it from the
    ''' metadata output.
    ''' </summary>
    Private Sub SetPrepareForDataDeploy()
        Me.GradHeader.Title = "Preparing for data deployment..."
        Me.prgOverall.Value = 0
        Me.lvStatus.Items.Add("")
        Dim lvItem As New ListViewItem("Preparing for data deployment...")
        lvItem.ImageKey = "cubes_green.ico"
        Me.lvStatus.Items.Add(lvItem)
        Me.lvStatus.EnsureVisible(Me.lvStatus.Items.Count - 1)
    End Sub

    ''' <summary>
    ''' The first message adds a row; later messages reuse that last row, changing its text and
    ''' icon, so task generation shows as one updating line.
    ''' </summary>
    Private Sub _SQLManager_TaskGenerationProgress(ByVal e As DBEngine.SQL.SQLManagerEventArgs) Handles _SQLManager.TaskGenerationProgress
        'Updates the listview status window
        Me.GradHeader.Title = e.Message
        If Me.lvStatus.Items.Count = 0 Then
            Dim lvitem As New ListViewItem(e.Message)
            lvitem.ImageKey = "find.ico"
            Me.lvStatus.Items.Add(lvitem)
            Me.lvStatus.EnsureVisible(Me.lvStatus.Items.Count - 1)
        Else

            ' Reuses whatever row is currently last, which may be a row added by an earlier
            ' handler.
            Dim lvItem As ListViewItem = Me.lvStatus.Items(Me.lvStatus.Items.Count - 1)
            lvItem.ImageKey = "find.ico"
            lvItem.Text = e.Message
        End If
    End Sub

    ''' <summary>
    ''' Takes the migrator's value as is and passes it straight to the progress bar.
    ''' </summary>
    Private Sub _SQLManager_ProgressChanged(ByVal Progress As Integer) Handles _SQLManager.ProgressChanged
        Me.prgOverall.Value = Progress
    End Sub

    ''' <summary>
    ''' Pre- and post-deploy scripts show a marquee while they run, and the style returns to
    ''' Continuous when they complete.
    ''' </summary>
    Private Sub _SQLManager_PreDeployScriptExecutionStarted(sender As Object, e As System.EventArgs) Handles _SQLManager.PreDeployScriptExecutionStarted
        Me.prgOverall.Style = ProgressBarStyle.Marquee
    End Sub

    Private Sub _SQLManager_PreDeployScriptExecutionCompleted(sender As Object, e As System.EventArgs) Handles _SQLManager.PreDeployScriptExecutionCompleted
        Me.prgOverall.Style = ProgressBarStyle.Continuous
    End Sub

    Private Sub _SQLManager_PostDeployScriptExecutionStarted(sender As Object, e As System.EventArgs) Handles _SQLManager.PostDeployScriptExecutionStarted
        Me.prgOverall.Style = ProgressBarStyle.Marquee
    End Sub

    Private Sub _SQLManager_PostDeployScriptExecutionCompleted(sender As Object, e As System.EventArgs) Handles _SQLManager.PostDeployScriptExecutionCompleted
        Me.prgOverall.Style = ProgressBarStyle.Continuous
    End Sub

    ''' <summary>
    ''' Disables itself first so that DeployData is called only once per enable.
    ''' </summary>
    Private Sub tmStartData_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmStartData.Tick
        Me.tmStartData.Enabled = False
        _SQLManager.DeployData(_Package, _PackagePassword, _DeploymentDataItems, _DatabaseNames)
    End Sub
#End Region

    ''' <summary>
    ''' Starting from a timer tick instead of from Load lets the form show before the build begins;
    ''' the timer disables itself so the build runs only once.
    ''' </summary>
    Private Sub tmStart_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmStart.Tick
        Me.tmStart.Enabled = False
        StartMetaDataBuild()
    End Sub

    Private Sub MDDeployProgress_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            Dim msgstring As String = "This will terminate the deployment process and could possibly cause" & vbCr & "errors to occur on the databases being updated." & vbCr & vbCr & "Cancel deployment anyway?"
            ' Asks only while _AskForClose is True; answering No cancels the close and leaves the
            ' deployment running.
            If Me._AskForClose = True AndAlso MsgBox(msgstring, MsgBoxStyle.YesNo Or MsgBoxStyle.Critical Or MsgBoxStyle.Question, "Cancel Deployment") = MsgBoxResult.No Then
                e.Cancel = True
            Else
                ' Reached when no confirmation is needed or the user agrees. Any exception here is
                ' swallowed, so the form still closes.
                _SQLManager.CancelConversionThread()
                ' Once closed, the window no longer handles the migrator's events.
                _SQLManager = Nothing
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Enabling tmStart is all Load does; the deployment begins on the timer's first tick.
    ''' </summary>
    Private Sub MDDeployProgress_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.tmStart.Enabled = True
    End Sub
End Class
End Namespace
