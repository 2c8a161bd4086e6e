' A wizard form that deploys a meta-data package to a SQL server. It steps through pages for the
' package file, the SQL connection, the database name mapping, the deployment data choice and a
' review page, then hands everything to a modal progress form. ValidatePackage must succeed before
' the later pages have data, because it loads the deployment list and the database names, both
' cached per package path. Connection settings and name mappings are kept in the current user's
' registry, with the password encrypted through DPAPI. The SQL server list is searched once, on a
' background worker.
Imports VelmeNex.ZennoRia.IO.Compression
Imports VelmeNex.ZennoRia.DBEngine.SQL
Imports VelmeNex.ZennoRia.Messaging
Imports System.ComponentModel
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

Namespace Deployment
Public Class MDDeployMain
    Inherits UI.Windows.Forms.StandardForm

    ''' <summary>
    ''' Chains to the parameterless constructor so the designer controls exist before the path and
    ''' password are filled in; nothing is validated until Next is clicked.
    ''' </summary>
    Public Sub New(ByVal PackageFilePath As String, ByVal PackagePassword As String)

        ' This call is required by the designer.
        Call Me.New()

        ' Add any initialization after the InitializeComponent() call.
        Me.txtPackagePassword.Text = PackagePassword
        Me.txtPackage.Text = PackageFilePath

    End Sub

    ''' <summary>
    ''' Database name mappings for the current package, filled by SetDatabaseNamesList and bound to
    ''' the grid; they are saved to the registry and passed to the progress form.
    ''' </summary>
    Private _DatabaseNames() As DatabaseTargetName

    ''' <summary>
    ''' Stays Nothing until Finish starts the deployment, which is why the cancel handler wraps its
    ''' use in a Try.
    ''' </summary>
    Private WithEvents _Migrator As DatabaseMigrator
    ''' <summary>
    ''' Set on the first drop-down, so the network search runs once per form even if it finds no
    ''' servers.
    ''' </summary>
    Private _ServersLoaded As Boolean = False
    ''' <summary>
    ''' Filled on the worker thread and read on the UI thread only after progress 2 is reported, by
    ''' which time AddRange has finished.
    ''' </summary>
    Private _SQLServers As New List(Of String)
    ''' <summary>
    ''' Builds the review summary from the current control values and never includes either
    ''' password. Each checked item is listed as its name followed by its merge type in brackets.
    ''' </summary>
    Private Sub BuildReviewText()
        Dim SelectedText As String = ""
        Dim LVI As ListViewItem
        Dim stmp As String

        'Set the review text
        stmp = ("The package is now ready to be deployed.  Review the deployment options below before continuing.  If you would like to make changes, click the '< Back' button.")
        stmp += vbCrLf & vbCrLf
        stmp += "Package: " & System.IO.Path.GetFileName(txtPackage.Text.Trim) & vbCrLf
        stmp += "SQL Server: " & cboSQLServer.Text.Trim & vbCrLf
        stmp += "SQL Authentication: " & CStr(IIf(opgWindows.Checked, "Windows Integrated Security", "SQL Server Security")) & vbCrLf
        ' The username line ends without a line break because each later section starts with its
        ' own vbCrLf.
        If opgSQL.Checked = True Then
            stmp += "SQL Username: " & txtUsername.Text.Trim
        End If

        If chkSkipPreDeployment.Checked = True Then
            stmp += vbCrLf & "Pre-deployment profile scripts will be " & _
                    "skipped"
        End If

        If chkSkipPostDeployment.Checked = True Then
            stmp += vbCrLf & "Post-deployment profile scripts will be " & _
                    "skipped"
        End If

        stmp += vbCrLf & "Deployment Data Includes: "
        For Each LVI In lstDeploy.Items
            If LVI.Checked = True Then
                SelectedText += vbCrLf & LVI.Text & " (" & LVI.SubItems(1).Text.Trim & ")"
            End If
        Next LVI

        ' Trimmed because every selected item adds a leading vbCrLf, so an empty selection still
        ' leaves a string of zero length.
        If SelectedText.Trim.Length = 0 Then
            stmp += "None"
        Else
            stmp += SelectedText
        End If

        stmp += vbCrLf & vbCrLf & _
                "Note: Password information omitted " & _
                "intentionally."

        txtReview.Text = stmp

    End Sub

    Private Function GetDeploymentDataInfo() As DeployDataInfo()

        ' This is cached for the package path it was read from, so it is read again only when
        ' another package is chosen.
        Static _DataInfo() As DeployDataInfo
        Static _DataInfoPackage As String = Nothing

        ' Only the trimmed path is the cache key, so changing just the password reuses the earlier
        ' result.
        If _DataInfoPackage <> txtPackage.Text.Trim Then
            _DataInfo = DatabaseMigrator.EnumDeploymentPackages _
                        (txtPackage.Text.Trim, txtPackagePassword.Text.Trim)
            _DataInfoPackage = txtPackage.Text.Trim
        End If

        Return _DataInfo

    End Function
    ''' <summary>
    ''' Rebuilds the list after each successful validation with every item checked. Each Tag holds
    ''' the primary key that StartMetaDataBuild collects. BuildReviewText and the selection handler
    ''' depend on the subitem order of name, merge type and description.
    ''' </summary>
    Private Sub LoadDeploymentData()

        Dim DDI As DeployDataInfo
        Dim LVI As ListViewItem

        lstDeploy.Items.Clear()
        txtDeployDesc.Text = ""

        For Each DDI In GetDeploymentDataInfo()
            LVI = New ListViewItem(DDI.Name)
            LVI.SubItems.Add(DDI.MergeType.ToString)
            LVI.SubItems.Add(DDI.Description)
            LVI.ImageKey = "cube_green.ico"
            LVI.Tag = DDI.PrimaryKey
            LVI.Checked = True
            lstDeploy.Items.Add(LVI)
        Next DDI

    End Sub
    ''' <summary>
    ''' Runs on the worker thread and touches no controls. ReportProgress values 1 and 2 are step
    ''' markers, not percentages, and sqlWorker_ProgressChanged handles them on the UI thread.
    ''' </summary>
    Private Sub LoadSQLServers()

        Dim SSS As New SQLServerSchema

        sqlWorker.ReportProgress(1)
        _SQLServers.AddRange(SSS.LoadSQLServerList.ToArray)
        sqlWorker.ReportProgress(2)

    End Sub
    ''' <summary>
    ''' Page state machine. Forward runs package, SQL settings, database names, deployment data,
    ''' review, then starts the deployment. The deployment data page is skipped when the package has
    ''' none, and Back mirrors that skip. The first two pages advance only if validation passes.
    ''' </summary>
    Private Sub ManageNextAndBack(ByVal MoveNext As Boolean)

        If MoveNext = True Then
            If pmPanels.CurrentPage Is pnlMdPkgPath Then
                If ValidatePackage() = True Then
                    cmdBack.Visible = True
                    pmPanels.CurrentPage = pnlSqlSettings
                    ' Runs after every successful forward step from the package page, so saved
                    ' registry values replace anything typed on the SQL page earlier.
                    SetSqlPanelSettings()
                End If
            ElseIf pmPanels.CurrentPage Is pnlSqlSettings Then
                If ValidateServerInformation() = True Then
                    MyWaitWindow.HideWaitWindow()
                    ' Settings are written only after a connection succeeds, so a failed attempt
                    ' never overwrites the stored values.
                    SaveSqlPanelSettings()
                    pmPanels.CurrentPage = pnlDatabaseNames
                End If
            ElseIf pmPanels.CurrentPage Is pnlDatabaseNames Then
                'Save Database Information here
                SaveDatabasePanelSettings()
                ' Uses the cached array; a package with no deployment data goes straight to the
                ' review page.
                If GetDeploymentDataInfo.Length > 0 Then
                    pmPanels.CurrentPage = pnlDeployData
                Else
                    pmPanels.CurrentPage = pnlSelectedOptions
                    BuildReviewText()
                    cmdNext.Text = "Finish"
                End If
            ElseIf pmPanels.CurrentPage Is pnlDeployData Then
                pmPanels.CurrentPage = pnlSelectedOptions
                BuildReviewText()
                cmdNext.Text = "Finish"
            ElseIf pmPanels.CurrentPage Is pnlSelectedOptions Then
                ' Navigation is hidden before the modal progress run, so afterwards the wizard can
                ' only be left through cmdCancel, which is relabelled "Done".
                cmdNext.Visible = False
                cmdBack.Visible = False
                StartMetaDataBuild()
            End If
        Else
            ' Any Back step restores the "Finish" label to "Next >".
            cmdNext.Text = "Next >"
            If pmPanels.CurrentPage Is pnlSqlSettings Then
                cmdBack.Visible = False
                pmPanels.CurrentPage = pnlMdPkgPath
            ElseIf pmPanels.CurrentPage Is pnlDatabaseNames Then
                pmPanels.CurrentPage = pnlSqlSettings
            ElseIf pmPanels.CurrentPage Is pnlDeployData Then
                pmPanels.CurrentPage = pnlDatabaseNames
            ElseIf pmPanels.CurrentPage Is pnlSelectedOptions Then
                If GetDeploymentDataInfo.Length > 0 Then
                    pmPanels.CurrentPage = pnlDeployData
                Else
                    pmPanels.CurrentPage = pnlDatabaseNames
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Boolean.Parse accepts only "True" or "False" (case-insensitive) and throws on anything else.
    ''' Values written by WriteRegistryBoolean come from Boolean.ToString, so they read back
    ''' cleanly.
    ''' </summary>
    Private Function ReadRegistryBoolean(ByVal valueName As String, ByVal defaultValue As Boolean) As Boolean

        Return Boolean.Parse(ReadRegistryValue(valueName, defaultValue.ToString))

    End Function
    ''' <summary>
    ''' Opens the per-user settings key read-only and creates it if it is missing; a missing value
    ''' yields defaultValue. The read calls on the SQL and database pages run before any write, so
    ''' the key exists when WriteRegistryString opens it.
    ''' </summary>
    Private Function ReadRegistryValue(ByVal valueName As String, ByVal defaultValue As String) As String

        Dim rk As RegistryKey

        rk = Registry.CurrentUser.OpenSubKey _
             ("Software\VelmeNex\ZennoRia\DBEngine", False)
        If rk Is Nothing Then _
            rk = Registry.CurrentUser.CreateSubKey _
                 ("Software\VelmeNex\ZennoRia\DBEngine")

        Try
            Return CStr(rk.GetValue(valueName, defaultValue))
        Finally
            rk.Close()
        End Try

    End Function
    ''' <summary>
    ''' Each mapping is stored under "NameOnServer_" plus the profile name; a profile name of Sales
    ''' gives the value "NameOnServer_Sales". SetDatabaseNamesList reads the same names back.
    ''' </summary>
    Private Sub SaveDatabasePanelSettings()

        For Each DBTN In _DatabaseNames
            WriteRegistryString("NameOnServer_" & DBTN.NameInProfile, DBTN.NameOnServer)
        Next DBTN

    End Sub
    ''' <summary>
    ''' With Windows authentication the username and password are empty, because
    ''' opgWindows_CheckedChanged clears them, so empty values are stored.
    ''' </summary>
    Private Sub SaveSqlPanelSettings()
        WriteRegistryString("SqlServer", cboSQLServer.Text)
        WriteRegistryBoolean("UseWindowsAuth", opgWindows.Checked)
        WriteRegistryString("Username", txtUsername.Text)
        WriteRegistryString("Password", ProtectRegistryString(txtPassword.Text))
    End Sub
    ''' <summary>
    ''' Uses DPAPI with CurrentUser scope and no extra entropy, so only the same Windows user can
    ''' decrypt the stored text. An empty input returns empty, so a blank password is stored as an
    ''' empty string, not as an encrypted blob.
    ''' </summary>
    Private Shared Function ProtectRegistryString(ByVal value As String) As String

        If String.IsNullOrEmpty(value) Then Return String.Empty
        Return Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(value), _
                                      Nothing, DataProtectionScope.CurrentUser))

    End Function
    ''' <summary>
    ''' The inverse of ProtectRegistryString. If the stored text is not valid Base64 or cannot be
    ''' decrypted, the text is returned unchanged instead of raising an error.
    ''' </summary>
    Private Shared Function UnprotectRegistryString(ByVal value As String) As String

        If String.IsNullOrEmpty(value) Then Return String.Empty
        Try
            Return Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(value), _
                                           Nothing, DataProtectionScope.CurrentUser))
        Catch ex As FormatException
            Return value
        Catch ex As CryptographicException
            Return value
        End Try

    End Function
    Private Sub SetDatabaseNamesList()

        ' Runs once per package, like the deployment data cache, so another package reloads the
        ' names and rebinds the grid.
        Static _DbnPackage As String = Nothing

        If _DbnPackage <> txtPackage.Text.Trim Then
            _DatabaseNames = DatabaseMigrator.EnumDatabaseNames(txtPackage.Text.Trim, txtPackagePassword.Text.Trim)
            For Each DBTN In _DatabaseNames
                ' A database with no saved mapping defaults to its profile name.
                DBTN.NameOnServer = ReadRegistryValue("NameOnServer_" & DBTN.NameInProfile, DBTN.NameInProfile)
            Next DBTN
            ' Columns are bound by property name, and the grid binds to the same array that
            ' SaveDatabasePanelSettings and the progress form read.
            DataGridView1.Columns(0).DataPropertyName = "NameInProfile"
            DataGridView1.Columns(1).DataPropertyName = "NameOnServer"
            DataGridView1.DataSource = _DatabaseNames
            _DbnPackage = txtPackage.Text.Trim
        End If

    End Sub
    ''' <summary>
    ''' The radio buttons are set before the credentials. Checking opgWindows raises its handler,
    ''' which clears the username and password, so loading the credentials first would lose them.
    ''' </summary>
    Private Sub SetSqlPanelSettings()
        cboSQLServer.Text = ReadRegistryValue("SqlServer", String.Empty)
        opgSQL.Checked = Not ReadRegistryBoolean("UseWindowsAuth", True)
        opgWindows.Checked = ReadRegistryBoolean("UseWindowsAuth", True)
        txtUsername.Text = ReadRegistryValue("Username", String.Empty)
        txtPassword.Text = UnprotectRegistryString(ReadRegistryValue("Password", String.Empty))

    End Sub
    ''' <summary>
    ''' Collects the keys of the checked items, builds the migrator from the current connection
    ''' fields and passes the package, the ids, the name mappings and the two option flags to the
    ''' modal progress form. The review text switches to the completion message however the run
    ''' ended. Unlike ValidateServerInformation, the server text and password are passed untrimmed.
    ''' </summary>
    Private Sub StartMetaDataBuild()

        Dim DeployIds As New List(Of Integer)
        Dim LVI As ListViewItem

        'Grab a list of deployment Ids here
        For Each LVI In lstDeploy.Items
            If LVI.Checked = True Then
                DeployIds.Add(CInt(LVI.Tag))
            End If
        Next LVI

        'Start the conversion
        _Migrator = New DatabaseMigrator _
                   (cboSQLServer.Text, opgWindows.Checked, Me, _
                    txtUsername.Text, txtPassword.Text)
        _Migrator.SkipPostDeploymentScripts = chkSkipPostDeployment.Checked
        _Migrator.SkipPreDeploymentScripts = chkSkipPreDeployment.Checked

        Dim fmDeploy As New MDDeployProgress(_Migrator, txtPackage.Text.Trim, _
                                             txtPackagePassword.Text.Trim, _
                                             DeployIds.ToArray, _DatabaseNames, opgSprocs.Checked, _
                                             opgDataOnly.Checked)
        ' ShowDialog blocks until the progress form closes. A form shown modally is not disposed
        ' when it closes, so it is disposed explicitly.
        fmDeploy.ShowDialog()
        fmDeploy.Close()
        fmDeploy.Dispose()

        grpDeploy.Text = "Deployment Complete"
        txtReview.Text = "The package has been deployed to the specified " & _
                         "server.  Review the log to determine if there " & _
                         "were any errors during the deployment."
        cmdCancel.Text = "Done"

    End Sub
    ''' <summary>
    ''' Checks run in order: the file exists (1100), it opens (1103), the password is verified
    ''' (1102), and it holds profile.xml, tables.xml and databases.xml (1101). The first failure
    ''' skips later checks, so only one message appears. On success it loads the deployment list and
    ''' the database names.
    ''' </summary>
    Private Function ValidatePackage() As Boolean

        Dim GoodPackage As Boolean = True
        Dim ErrorMessage As String = ""
        Dim ErrorCode As String = ""
        Dim PkgFile As PackageFile = Nothing

        If Not File.Exists(txtPackage.Text) Then
            GoodPackage = False
            ErrorCode = "1100"
            ErrorMessage = "The specified package file does not exist.  " & _
                           "Please select a valid package file before moving forward."
        End If
        If GoodPackage = True Then
            Try
                PkgFile = New PackageFile(txtPackage.Text.Trim, True, _
                                          False, txtPackagePassword.Text, CompressionType.None)
            Catch ex As Exception
                GoodPackage = False
                ErrorMessage = "The package file could not be opened for " & _
                               "the following reason:" & vbCrLf & vbCrLf & _
                               ex.Message
                ErrorCode = "1103"
            End Try
            If GoodPackage = True Then
                If PkgFile.IsPasswordVerified = False Then
                    ErrorMessage = "The package file could not be opened.  Make sure the password is correct and try again."
                    ErrorCode = "1102"
                    GoodPackage = False
                End If
            End If
            If GoodPackage = True Then
                'Make sure the mandatory files are present
                If PkgFile.GetIndexesByFilename("profile.xml").Length <= 0 Then GoodPackage = False
                If PkgFile.GetIndexesByFilename("tables.xml").Length <= 0 Then GoodPackage = False
                If PkgFile.GetIndexesByFilename("databases.xml").Length <= 0 Then GoodPackage = False
                If GoodPackage = False Then
                    ErrorMessage = "The package file specified is not a " & _
                                   "valid meta-data package file.  " & _
                                   "Please select a valid meta-data " & _
                                   "package file and try again."
                    ErrorCode = "1101"
                End If
            End If
            ' Dispose errors are ignored so cleanup cannot turn a valid package into a failure.
            ' This also covers the case where the constructor threw and PkgFile is still Nothing.
            Try
                PkgFile.Dispose()
            Catch ex As Exception
            End Try
        End If

        If Not GoodPackage = True Then
            MessageForm.ShowMessage("Package File Error", ErrorMessage, ErrorCode, _
                                    MessageFunction.OKOnly, MessagingIcon.Error, _
                                    MessagingSounds.Error)
        Else
            LoadDeploymentData()
            SetDatabaseNamesList()
        End If

        Return GoodPackage

    End Function
    ''' <summary>
    ''' Makes a test connection with trimmed values, passing empty credentials for Windows
    ''' authentication. Any exception counts as failure. Disconnect is always tried, and its errors
    ''' are ignored.
    ''' </summary>
    Private Function ValidateServerInformation() As Boolean

        Dim SSS As New SQLServerSchema
        Dim SrvAccess As Boolean = True

        'Check for connection here
        MyWaitWindow.ShowWaitWindow("Validating SQL Connection...", "Attempting to connect to " & cboSQLServer.Text.Trim & "...")

        Try
            If opgWindows.Checked = True Then
                SrvAccess = SSS.Connect _
                    (cboSQLServer.Text.Trim, "", "", False)
            Else
                SrvAccess = SSS.Connect _
                    (cboSQLServer.Text.Trim, txtUsername.Text.Trim, _
                    txtPassword.Text.Trim, False)
            End If
        Catch ex As Exception
            SrvAccess = False
        End Try
        Try
            SSS.Disconnect()
        Catch ex As Exception
        End Try

        ' Hidden before the error message so the message is not covered by the wait window.
        MyWaitWindow.HideWaitWindow()
        If SrvAccess = False Then
            MessageForm.ShowMessage("Connection Failed", "A connection to the specified SQL server could not be established.  Please adjust settings and try again.", "1104", MessageFunction.OKOnly, MessagingIcon.Error, MessagingSounds.Error)
        End If

        Return SrvAccess

    End Function
    Private Sub WriteRegistryBoolean(ByVal valueName As String, ByVal value As Boolean)

        WriteRegistryString(valueName, value.ToString)

    End Sub
    ''' <summary>
    ''' Opens the key for writing and expects it to exist; ReadRegistryValue creates it on the
    ''' earlier pages. Close runs inside the Using block, which also disposes the key.
    ''' </summary>
    Private Sub WriteRegistryString(ByVal valueName As String, ByVal value As String)

        Using rk As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\VelmeNex\ZennoRia\DBEngine", True)
            Try
                rk.SetValue(valueName, value)
            Finally
                rk.Close()
            End Try
        End Using

    End Sub
    ''' <summary>
    ''' Unchecking every item leaves the review page showing "None", and no ids are passed at
    ''' Finish.
    ''' </summary>
    Private Sub cmdSelectNone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSelectNone.Click

        Dim LVI As ListViewItem

        For Each LVI In lstDeploy.Items
            LVI.Checked = False
        Next LVI

    End Sub
    Private Sub cmdSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSelectAll.Click

        Dim LVI As ListViewItem

        For Each LVI In lstDeploy.Items
            LVI.Checked = True
        Next LVI

    End Sub
    ''' <summary>
    ''' Shows the description from the third subitem of the first selected item; the list can be
    ''' empty while it is reloading, and any error is ignored.
    ''' </summary>
    Private Sub lstDeploy_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstDeploy.SelectedIndexChanged

        Try
            If lstDeploy.SelectedIndices.Count > 0 Then
                txtDeployDesc.Text = lstDeploy.SelectedItems(0).SubItems(2).Text.Trim
            Else
                txtDeployDesc.Text = ""
            End If
        Catch ex As Exception
        End Try

    End Sub
    Private Sub cmdBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBack.Click
        ManageNextAndBack(False)
    End Sub
    Private Sub cmdNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNext.Click
        ManageNextAndBack(True)
    End Sub
    ''' <summary>
    ''' _Migrator is Nothing before Finish, so the cancel and dispose calls can throw; they sit in a
    ''' Try whose errors are ignored.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        'Cancel the migration
        cmdCancel.Enabled = False
        Try
            _Migrator.CancelConversionThread()
            _Migrator.Dispose()
        Catch ex As Exception
        End Try
        DialogResult = DialogResult.Cancel
        ' DialogResult closes only a form shown modally; the wizard runs as the main form.
        Close()
    End Sub
    ''' <summary>
    ''' Only sets the path; the package is checked when Next is clicked.
    ''' </summary>
    Private Sub cmdPackage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPackage.Click

        If brwPackage.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtPackage.Text = brwPackage.FileName.Trim
        End If

    End Sub
    ''' <summary>
    ''' Credentials are cleared whenever Windows authentication is chosen, and the login group is
    ''' disabled until SQL authentication is picked again.
    ''' </summary>
    Private Sub opgWindows_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles opgWindows.CheckedChanged
        If opgWindows.Checked = True Then
            txtUsername.Text = ""
            txtPassword.Text = ""
            grpLogin.Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' Only enables the login group; fields cleared by the Windows handler stay empty.
    ''' </summary>
    Private Sub opgSQL_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles opgSQL.CheckedChanged
        If opgSQL.Checked = True Then
            grpLogin.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' The first drop-down starts the background search. Later drop-downs show whatever the search
    ''' has found so far.
    ''' </summary>
    Private Sub cboSQLServer_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboSQLServer.DropDown

        If _ServersLoaded = False Then
            _ServersLoaded = True
            sqlWorker.RunWorkerAsync()
        End If

    End Sub
    Private Sub sqlWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles sqlWorker.DoWork

        LoadSQLServers()

    End Sub
    ''' <summary>
    ''' Progress 1 shows the wait window. Progress 2 replaces the combo items with the found servers
    ''' and selects the first one, which overwrites any typed or saved server name when at least one
    ''' is found.
    ''' </summary>
    Private Sub sqlWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles sqlWorker.ProgressChanged

        If e.ProgressPercentage = 1 Then
            MyWaitWindow.ShowWaitWindow("Searching...", "Looking for available SQL servers, please wait...")
        ElseIf e.ProgressPercentage = 2 Then
            cboSQLServer.Items.Clear()
            For Each SrvName In _SQLServers
                cboSQLServer.Items.Add(SrvName)
            Next SrvName
            If cboSQLServer.Items.Count > 0 Then _
                cboSQLServer.SelectedIndex = 0

        End If

    End Sub
    ''' <summary>
    ''' Hides the wait window when the search ends, whether or not it succeeded.
    ''' </summary>
    Private Sub sqlWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles sqlWorker.RunWorkerCompleted

        MyWaitWindow.HideWaitWindow()

    End Sub
    ''' <summary>
    ''' The wizard always opens on the package page, whatever page the designer left current.
    ''' </summary>
    Private Sub MDDeployMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        pmPanels.CurrentPage = pnlMdPkgPath

    End Sub

End Class
End Namespace
