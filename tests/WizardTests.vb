Imports Microsoft.Win32
Imports VelmeNex.ZennoRia.DBEngine.Deployment

''' <summary>The deployment wizard page by page, its settings in the registry, and the error dialog.</summary>
Public Class WizardTests

    <Fact>
    Public Sub SqlSettingsComeBackInTheNextRunWithThePasswordEncrypted()
        ' A fresh GUID in the password makes each run's value unique, so a Password value left by
        ' an earlier run cannot satisfy the equality checks below.
        Dim package As String = BuildPackage(), server As String = NewServer(), password As String = "pw " & Guid.NewGuid().ToString("N")
        Dim first As MDDeployMain = OpenWizard(package)
        Try
            ' The first Next leaves the package page for the SQL settings page, where the server
            ' and login controls live.
            first.cmdNext.PerformClick()
            first.cboSQLServer.Text = server
            first.opgSQL.Checked = True
            Assert.True(first.grpLogin.Enabled)
            first.txtUsername.Text = "deployer"
            first.txtPassword.Text = password
            first.cmdNext.PerformClick()
            ' Reaching the database names page shows the SQL settings page accepted its input, so
            ' the registry is read only after the wizard has gone past it.
            Assert.Same(first.pnlDatabaseNames, first.pmPanels.CurrentPage)
        Finally
            first.Close()
        End Try
        Dim stored As String = CStr(Setting("Password"))
        Assert.NotEqual(password, stored)
        ' Convert.FromBase64String throws on text that is not Base64, so a password stored as
        ' plain text fails here as well as an empty one.
        Assert.NotEmpty(Convert.FromBase64String(stored))
        Dim second As MDDeployMain = OpenWizard(package)
        Try
            second.cmdNext.PerformClick()
            ' The five values are joined into one string so a failure shows them all at once; the
            ' expected text is the server, Windows off, login group enabled, the user name and the
            ' password as typed.
            Assert.Equal(server & "|False|True|deployer|" & password, String.Join("|", second.cboSQLServer.Text, second.opgWindows.Checked, second.grpLogin.Enabled, second.txtUsername.Text, second.txtPassword.Text))
            second.opgWindows.Checked = True
            ' Choosing Windows authentication disables the login group and clears both user name
            ' and password, as the expected text shows.
            Assert.Equal("False||", String.Join("|", second.grpLogin.Enabled, second.txtUsername.Text, second.txtPassword.Text))
            second.cmdNext.PerformClick()
            ' Setting returns Nothing for a missing value and String.Join renders Nothing as
            ' empty, so this passes whether Username and Password were stored empty or removed.
            Assert.Equal(server & "|True||", String.Join("|", Setting("SqlServer"), Setting("UseWindowsAuth"), Setting("Username"), Setting("Password")))
        Finally
            second.Close()
            ' Removing the whole key in Finally keeps these values from reaching tests that expect
            ' a first run.
            ForgetSettings()
        End Try
    End Sub

    <Fact>
    Public Sub ServerNamesOfDatabasesAreEditableAndKeptPerProfileName()
        Dim names As String() = {"Store" & Guid.NewGuid().ToString("N"), "Log" & Guid.NewGuid().ToString("N")}
        ' The edit sets db_name on the first two rows of Databases.xml, so the package's
        ' Databases.xml must hold at least two rows; the GUIDs keep the NameOnServer_ values apart
        ' from other tests and runs.
        Dim package As String = BuildPackage(Sub(profile) EditRows(profile, "Databases.xml", Sub(t)
                                                                                                 t.Rows(0)("db_name") = names(0)
                                                                                                 t.Rows(1)("db_name") = names(1)
                                                                                             End Sub))
        Try
            Dim first As MDDeployMain = OpenWizard(package)
            Try
                NextToDatabaseNames(first, NewServer())
                ' Column 1 of DataGridView1 holds the name on the server and must be editable;
                ' column 0 holds the profile's database name.
                Assert.False(first.colServerName.ReadOnly)
                first.DataGridView1.Rows(0).Cells(1).Value = "Renamed"
                first.cmdNext.PerformClick()
            Finally
                first.Close()
            End Try
            Dim second As MDDeployMain = OpenWizard(package)
            Try
                NextToDatabaseNames(second, NewServer())
                ' Only row 0 was edited, so row 0 comes back as its stored name and row 1 falls
                ' back to its own database name, giving for example "StoreA>Renamed, LogB>LogB".
                Assert.Equal(names(0) & ">Renamed, " & names(1) & ">" & names(1), String.Join(", ", second.DataGridView1.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells(0).Value & ">" & r.Cells(1).Value)))
            Finally
                second.Close()
            End Try
        Finally
            ' Passing Nothing deletes the value, and doing it in Finally clears both names even
            ' when an assertion fails.
            SetSetting("NameOnServer_" & names(0), Nothing)
            SetSetting("NameOnServer_" & names(1), Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub AnotherPackageChosenAfterGoingBackBringsItsOwnNamesAndDataSets()
        Dim names As String() = {"Other" & Guid.NewGuid().ToString("N"), "OtherLog" & Guid.NewGuid().ToString("N")}
        Dim other As String = BuildPackage(Sub(profile)
                                               EditRows(profile, "Databases.xml", Sub(t)
                                                                                      t.Rows(0)("db_name") = names(0)
                                                                                      t.Rows(1)("db_name") = names(1)
                                                                                  End Sub)
                                               ' The first data set gets a distinctive dd_name so
                                               ' the data page's first item shows which package was
                                               ' loaded.
                                               EditRows(profile, "DeploymentData.xml", Sub(t) t.Rows(0)("dd_name") = "Other categories")
                                           End Sub)
        Dim wizard As MDDeployMain = OpenWizard(BuildPackage())
        Try
            NextToDatabaseNames(wizard, NewServer())
            ' Two Back clicks go from the database names page through the SQL settings page to the
            ' package page, the order the Back test confirms.
            wizard.cmdBack.PerformClick()
            wizard.cmdBack.PerformClick()
            wizard.txtPackage.Text = other
            NextToDatabaseNames(wizard, NewServer())
            Assert.Equal(names, wizard.DataGridView1.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(0).Value)))
            wizard.cmdNext.PerformClick()
            ' The data page's item text comes from dd_name, so seeing the edited name proves the
            ' data sets were reloaded along with the database names.
            Assert.Equal("Other categories", wizard.lstDeploy.Items(0).Text)
        Finally
            wizard.Close()
            SetSetting("NameOnServer_" & names(0), Nothing)
            SetSetting("NameOnServer_" & names(1), Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub TheDataPageChecksEverySetAndShowsTheSelectedDescription()
        Dim wizard As MDDeployMain = OpenWizard(BuildPackage())
        Try
            NextToDatabaseNames(wizard, NewServer())
            wizard.cmdNext.PerformClick()
            Assert.Same(wizard.pnlDeployData, wizard.pmPanels.CurrentPage)
            ' One character per item in list order, "x" for checked and "-" for unchecked, so
            ' seven characters means the package holds seven data sets.
            Dim checks As Func(Of String) = Function() String.Concat(wizard.lstDeploy.Items.Cast(Of ListViewItem).Select(Function(i) If(i.Checked, "x", "-")))
            Assert.Equal("xxxxxxx", checks())
            wizard.cmdSelectNone.PerformClick()
            Assert.Equal("-------", checks())
            wizard.cmdSelectAll.PerformClick()
            Assert.Equal("xxxxxxx", checks())
            wizard.lstDeploy.Items(1).Selected = True
            ' Selecting an item fills the description box from that data set; deselecting it
            ' leaves no selection and empties the box.
            Assert.Equal("Store settings; existing ones are replaced (Overwrite Existing).", wizard.txtDeployDesc.Text)
            wizard.lstDeploy.Items(1).Selected = False
            Assert.Equal("", wizard.txtDeployDesc.Text)
        Finally
            wizard.Close()
        End Try
    End Sub

    <Fact>
    Public Sub FinishDeploysWhatTheReviewPageSums()
        Dim server As String = NewServer()
        Dim wizard As MDDeployMain = OpenWizard(BuildPackage())
        Try
            wizard.cmdNext.PerformClick()
            wizard.cboSQLServer.Text = server
            wizard.opgSQL.Checked = True
            wizard.txtUsername.Text = "deployer"
            wizard.txtPassword.Text = "pw"
            ' Both skip options are set so the log must lack the pre- and post-deployment script
            ' lines checked after Finish.
            wizard.chkSkipPreDeployment.Checked = True
            wizard.chkSkipPostDeployment.Checked = True
            wizard.cmdNext.PerformClick()
            ' The second Next goes from the database names page, left unchanged, to the data page.
            wizard.cmdNext.PerformClick()
            wizard.cmdSelectNone.PerformClick()
            ' With everything unchecked and only item 1 checked again, the review lists that
            ' single data set and the deployment must touch only it.
            wizard.lstDeploy.Items(1).Checked = True
            wizard.cmdNext.PerformClick()
            ' On the review page the Next button becomes Finish; the review text names the
            ' package, server, authentication and user and omits the password.
            Assert.Equal("Finish", wizard.cmdNext.Text)
            Assert.Equal("The package is now ready to be deployed.  Review the deployment options below before continuing.  If you would like to make changes, click the '< Back' button." & vbCrLf & vbCrLf &
                         "Package: example.pkg" & vbCrLf & "SQL Server: " & server & vbCrLf & "SQL Authentication: SQL Server Security" & vbCrLf & "SQL Username: deployer" & vbCrLf &
                         "Pre-deployment profile scripts will be skipped" & vbCrLf & "Post-deployment profile scripts will be skipped" & vbCrLf & "Deployment Data Includes: " & vbCrLf & "Settings (OverwriteExisiting)" & vbCrLf & vbCrLf &
                         "Note: Password information omitted intentionally.", wizard.txtReview.Text)
            ' The completion message is handed to FinishAndWait, and the lines it returns are the
            ' deployment log checked below.
            Dim lines As List(Of String) = FinishAndWait(wizard, "Data Deployment has been completed")
            Assert.False(wizard.cmdNext.Visible OrElse wizard.cmdBack.Visible)
            Assert.Equal("Deployment Complete|Done", wizard.grpDeploy.Text & "|" & wizard.cmdCancel.Text)
            ' The default package deploys a database named ExampleStore to the server chosen on
            ' the SQL settings page.
            Assert.NotNull(OpenServer(server).Databases("ExampleStore"))
            Assert.DoesNotContain("Executing Pre-Deployment Scripts", lines)
            Assert.DoesNotContain("Executing Post-Deployment Scripts", lines)
            Assert.Contains("Deploying data for Setting complete: 2 records", lines)
            ' The predicate overload rejects any line starting with that text, whatever record
            ' count follows it.
            Assert.DoesNotContain(lines, Function(l) l.StartsWith("Deploying data for Category"))
        Finally
            wizard.Close()
            ForgetSettings()
        End Try
    End Sub

    <Fact>
    Public Sub BackReturnsPageByPageAndCancelClosesTheWizard()
        Dim wizard As MDDeployMain = OpenWizard(BuildPackage())
        Try
            ' After the database names page, two more Next clicks reach the review page, so four
            ' Back clicks should walk back to the package page.
            NextToDatabaseNames(wizard, NewServer())
            wizard.cmdNext.PerformClick()
            wizard.cmdNext.PerformClick()
            Dim pages As New List(Of String)
            For i As Integer = 1 To 4
                wizard.cmdBack.PerformClick()
                ' " (hidden)" is appended so a page that became current without being shown stands
                ' out in the list.
                pages.Add(wizard.pmPanels.CurrentPage.Name & If(wizard.pmPanels.CurrentPage.Visible, "", " (hidden)"))
            Next
            Assert.Equal(New String() {"pnlDeployData", "pnlDatabaseNames", "pnlSqlSettings", "pnlMdPkgPath"}, pages)
            Assert.Equal("Next >", wizard.cmdNext.Text)
            ' On the package page Back is hidden and Next reads "Next >" again.
            Assert.False(wizard.cmdBack.Visible)
            wizard.cmdCancel.PerformClick()
            ' DoEvents lets the messages queued by Cancel run before OpenForms is checked.
            Application.DoEvents()
            Assert.DoesNotContain(wizard, Application.OpenForms.Cast(Of Form))
        Finally
            wizard.Close()
        End Try
    End Sub

    ''' <summary>The application framework routes an exception that escapes the wizard's message loop (here from Application.Idle) to UnhandledException.</summary>
    <Fact>
    Public Sub AnUnhandledExceptionShowsTheErrorDialogWithMessageAndStackTrace()
        ' A new application framework instance; Run below starts it with an empty argument list,
        ' showing the wizard as its main form.
        Dim app As New VelmeNex.ZennoRia.DBEngine.My.MyApplication()
        Dim raised As Boolean = False, shown As String = Nothing, thrown As Exception = Nothing
        ' The handler keeps the exception so the dialog's title and text can be compared with it
        ' afterwards.
        AddHandler app.UnhandledException, Sub(sender, e) thrown = e.Exception
        Dim fail As EventHandler = Sub()
                                       ' Application.Idle fires again and again, so the raised
                                       ' flag makes it throw only once, and only after a wizard is
                                       ' visible, so the exception escapes the wizard's message
                                       ' loop.
                                       If Not raised AndAlso Application.OpenForms.OfType(Of MDDeployMain).Any(Function(w) w.Visible) Then
                                           raised = True
                                           Throw New InvalidOperationException("Unexpected failure")
                                       End If
                                   End Sub
        AddHandler Application.Idle, fail
        Try
            ' The function records the dialog's title and text, then closes the dialog and every
            ' open wizard so that Run can return.
            WhileShowing(Of ApplicationErrorDisplay)(Sub() app.Run(New String() {}),
                                                     Function(dialog)
                                                         shown = dialog.GradHeader.Title & "|" & dialog.txtError.Text
                                                         dialog.Close()
                                                         For Each wizard As MDDeployMain In Application.OpenForms.OfType(Of MDDeployMain).ToList()
                                                             wizard.Close()
                                                         Next
                                                         Return True
                                                     End Function)
        Finally
            ' Application.Idle is a shared event, so the handler is removed even on failure to
            ' keep it from throwing in later tests.
            RemoveHandler Application.Idle, fail
        End Try
        Assert.NotNull(thrown)
        Assert.Equal("Unexpected failure", thrown.Message)
        ' The exception is thrown in a lambda defined in this class, so its stack trace names
        ' WizardTests.
        Assert.Contains("WizardTests", thrown.StackTrace)
        ' The dialog's title is the message, and its text is the message, a blank line and the
        ' trimmed stack trace.
        Assert.Equal(thrown.Message & "|" & thrown.Message & vbCrLf & vbCrLf & thrown.StackTrace.Trim(), shown)
    End Sub

    <Fact>
    Public Sub APackageWithoutDataSetsSkipsTheDataPageBothWays()
        ' Clearing every row of DeploymentData.xml leaves the package with no data sets.
        Dim wizard As MDDeployMain = OpenWizard(BuildPackage(Sub(profile) EditRows(profile, "DeploymentData.xml", Sub(t) t.Rows.Clear())))
        Try
            NextToDatabaseNames(wizard, NewServer())
            ' Without data sets, Next from the database names page goes straight to the review
            ' page, and Back returns straight to the names page.
            wizard.cmdNext.PerformClick()
            Assert.Same(wizard.pnlSelectedOptions, wizard.pmPanels.CurrentPage)
            Assert.Equal("Finish", wizard.cmdNext.Text)
            Assert.Contains("Deployment Data Includes: None", wizard.txtReview.Text)
            wizard.cmdBack.PerformClick()
            Assert.Same(wizard.pnlDatabaseNames, wizard.pmPanels.CurrentPage)
            Assert.Equal("Next >", wizard.cmdNext.Text)
        Finally
            wizard.Close()
        End Try
    End Sub

    <Fact>
    Public Sub AFirstRunStartsFromDefaultsAndKeepsItsSettings()
        ' Settings are removed first so the wizard starts as on a machine where it never ran.
        ForgetSettings()
        Dim server As String = NewServer()
        Dim wizard As MDDeployMain = OpenWizard(BuildPackage())
        Try
            wizard.cmdNext.PerformClick()
            ' The defaults are an empty server, Windows authentication chosen, SQL authentication
            ' not, and empty user name and password.
            Assert.Equal("|True|False||", String.Join("|", wizard.cboSQLServer.Text, wizard.opgWindows.Checked, wizard.opgSQL.Checked, wizard.txtUsername.Text, wizard.txtPassword.Text))
            wizard.cboSQLServer.Text = server
            wizard.cmdNext.PerformClick()
            Assert.Same(wizard.pnlDatabaseNames, wizard.pmPanels.CurrentPage)
            ' Windows authentication is stored as the text "True" once the SQL settings page is
            ' passed.
            Assert.Equal(server & "|True", Setting("SqlServer") & "|" & Setting("UseWindowsAuth"))
        Finally
            wizard.Close()
            ForgetSettings()
        End Try
    End Sub

    ''' <summary>A stored password that is not Base64, or that this user cannot decrypt, is given back as stored.</summary>
    <Theory>
    <InlineData("typed in by hand")>
    <InlineData("c2VjcmV0IGJ1dCBub3QgZW5jcnlwdGVk")>
    Public Sub AStoredPasswordThatCannotBeDecryptedIsGivenBackAsStored(stored As String)
        ' The settings are written before the wizard opens, so the SQL settings page reads them on
        ' the first Next.
        SetSetting("UseWindowsAuth", "False")
        SetSetting("Username", "deployer")
        SetSetting("Password", stored)
        Dim wizard As MDDeployMain = OpenWizard(BuildPackage())
        Try
            wizard.cmdNext.PerformClick()
            ' The password box shows the stored value unchanged, for both text that is not Base64
            ' and Base64 text that cannot be decrypted.
            Assert.Equal("deployer|" & stored, wizard.txtUsername.Text & "|" & wizard.txtPassword.Text)
        Finally
            wizard.Close()
            ForgetSettings()
        End Try
    End Sub
End Class

''' <summary>What the wizard tests share: the wizard's settings in the registry, and the way to its database names page.</summary>
Public Module WizardSteps

    ''' <summary>
    ''' The path is relative to Registry.CurrentUser, so the settings belong to the current Windows
    ''' user.
    ''' </summary>
    Public Const SettingsKey As String = "Software\VelmeNex\ZennoRia\DBEngine"

    ''' <summary>
    ''' Returns Nothing when the key does not exist or the value is absent; otherwise the value
    ''' comes back as the registry stores it.
    ''' </summary>
    Public Function Setting(name As String) As Object
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(SettingsKey)
            Return If(key Is Nothing, Nothing, key.GetValue(name))
        End Using
    End Function

    ''' <summary>Removes the wizard's settings, as on a machine where it never ran.</summary>
    Public Sub ForgetSettings()
        ' Deletes the key and all its subkeys; False means no exception when the key is already
        ' gone.
        Registry.CurrentUser.DeleteSubKeyTree(SettingsKey, False)
    End Sub

    ''' <summary>Stores a setting as the wizard does; Nothing removes it.</summary>
    Public Sub SetSetting(name As String, value As String)
        ' CreateSubKey opens the key for writing or creates it; DeleteValue with False does not
        ' throw when the value is absent.
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(SettingsKey)
            If value Is Nothing Then key.DeleteValue(name, False) Else key.SetValue(name, value)
        End Using
    End Sub

    ''' <summary>From the package page to the database names page, with Windows authentication on the server.</summary>
    Public Sub NextToDatabaseNames(wizard As MDDeployMain, server As String)
        ' The first Next goes from the package page to the SQL settings page, and the second
        ' leaves it with Windows authentication chosen.
        wizard.cmdNext.PerformClick()
        wizard.cboSQLServer.Text = server
        wizard.opgWindows.Checked = True
        wizard.cmdNext.PerformClick()
        ' Fails at once if the wizard did not reach the database names page, so callers can count
        ' on it.
        Assert.Same(wizard.pnlDatabaseNames, wizard.pmPanels.CurrentPage)
    End Sub
End Module
