Imports VelmeNex.ZennoRia.DBEngine.SQL
Imports VelmeNex.ZennoRia.DBEngine.Deployment

''' <summary>The wizard checks a package on its first page, and DatabaseMigrator reads its names and data sets.</summary>
Public Class PackageTests

    ''' <summary>
    ''' Tests for the deployment wizard's first page and for DatabaseMigrator's package readers, all
    ''' run against packages that BuildPackage packs from the example profile with the password
    ''' "secret". A good package passes the check on Next, and the wizard moves on with its data
    ''' sets and database names filled in. Each bad package variant gives exactly one message and
    ''' leaves the wizard where it was. The library readers are checked against a package whose
    ''' profile was edited before packing.
    ''' </summary>
    <Fact>
    Public Sub NextOnAGoodPackageMovesOnAndListsItsDataSetsAndDatabases()
        Dim wizard As MDDeployMain = OpenWizard(BuildPackage())
        Try
            ' MessagesWhile records and closes every MessageForm that appears during the click, so
            ' an empty list proves the package check raised no dialog.
            Dim shown As List(Of String) = MessagesWhile(Sub() wizard.cmdNext.PerformClick())
            Assert.Empty(shown)
            Assert.Same(wizard.pnlSqlSettings, wizard.pmPanels.CurrentPage)
            Dim items As List(Of ListViewItem) = wizard.lstDeploy.Items.Cast(Of ListViewItem).ToList()
            ' Text is the data set name and SubItems(1) its merge type, expected in package order.
            Assert.Equal("Categories (IgnoreExisiting), Settings (OverwriteExisiting), Log sources (InsertOnlyWhenTableIsEmpty), " &
                         "Customers and orders (InsertMergeWithStoredPrimaryKeys), Products (InsertNotExists), Log entries (BulkInsert), Tags (BulkInsert)",
                         String.Join(", ", items.Select(Function(i) i.Text & " (" & i.SubItems(1).Text & ")")))
            ' SubItems(2) carries the data set's description.
            Assert.Equal("The standard categories; existing ones are kept (Ignore Existing).", items(0).SubItems(2).Text)
            ' Cells(0) is the name in the profile and Cells(1) the name on the server, and the two
            ' match for the unedited example profile.
            Assert.Equal("ExampleStore>ExampleStore, ExampleLog>ExampleLog",
                         String.Join(", ", wizard.DataGridView1.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells(0).Value & ">" & r.Cells(1).Value)))
        Finally
            ' Closed in Finally so a failed assertion leaves no form open for the tests that
            ' follow one at a time.
            wizard.Close()
        End Try
    End Sub

    ''' <summary>Each failing check of ValidatePackage shows its message and keeps the wizard on the package page.</summary>
    <Theory>
    <InlineData("missing", "1100", "The specified package file does not exist.")>
    <InlineData("not a package", "1103", "The package file could not be opened for the following reason:")>
    <InlineData("wrong password", "1102", "The package file could not be opened.  Make sure the password is correct and try again.")>
    <InlineData("Profile.xml", "1101", "The package file specified is not a valid meta-data package file.")>
    <InlineData("Tables.xml", "1101", "The package file specified is not a valid meta-data package file.")>
    <InlineData("Databases.xml", "1101", "The package file specified is not a valid meta-data package file.")>
    Public Sub NextOnABadPackageShowsItsErrorAndStays(fault As String, code As String, text As String)
        ' For "missing" nothing is ever written to this fresh path.
        Dim package As String = Path.Combine(NewFolder(), "example.pkg")
        If fault = "not a package" Then
            ' The file exists but is not a package; only the prefix before the variable reason is
            ' compared.
            File.WriteAllText(package, "This is not a package.")
        ElseIf fault.EndsWith(".xml") Then
            ' Removing one XML file before packing yields a package that opens but fails the
            ' validity check.
            package = BuildPackage(Sub(profile) File.Delete(Path.Combine(profile, fault)))
        ElseIf fault = "wrong password" Then
            ' A good package, opened below with "wrong" instead of "secret".
            package = BuildPackage()
        End If
        Dim wizard As MDDeployMain = OpenWizard(package, If(fault = "wrong password", "wrong", "secret"))
        Try
            Dim shown As List(Of String) = MessagesWhile(Sub() wizard.cmdNext.PerformClick())
            ' StartsWith and EndsWith together allow the 1103 message's trailing reason to vary.
            Assert.Equal(1, shown.Count)
            Assert.StartsWith("Package File Error | " & text, shown(0))
            Assert.EndsWith(" | Error code: " & code, shown(0))
            Assert.Same(wizard.pnlMdPkgPath, wizard.pmPanels.CurrentPage)
            Assert.False(wizard.cmdBack.Visible)
            ' No data sets are read from a rejected package.
            Assert.Equal(0, wizard.lstDeploy.Items.Count)
        Finally
            wizard.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ALibraryCallerReadsThePackagesDatabaseNamesAndDataSets()
        ' Changing row dd_pk=2's description proves the readers take it from the package itself.
        Dim package As String = BuildPackage(Sub(profile) EditRows(profile, "DeploymentData.xml", Sub(t) Row(t, "dd_pk=2")("dd_desc") = "Changed here."))
        Dim names As DatabaseTargetName() = DatabaseMigrator.EnumDatabaseNames(package, "secret")
        Assert.Equal(New String() {"ExampleStore=ExampleStore", "ExampleLog=ExampleLog"}, names.Select(Function(n) n.NameInProfile & "=" & n.NameOnServer))
        Dim sets As DeployDataInfo() = DatabaseMigrator.EnumDeploymentPackages(package, "secret")
        ' Seven data sets keyed 1 to 7, so sets(1) is the edited row.
        Assert.Equal(New Integer() {1, 2, 3, 4, 5, 6, 7}, sets.Select(Function(s) s.PrimaryKey))
        Assert.Equal("Settings|Changed here.|OverwriteExisiting", sets(1).Name & "|" & sets(1).Description & "|" & sets(1).MergeType.ToString())
    End Sub
End Class
