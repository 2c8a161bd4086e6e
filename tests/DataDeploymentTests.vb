Imports System.Text
Imports Microsoft.SqlServer.Management.Common
Imports VelmeNex.ZennoRia.DBEngine.Deployment
Imports VelmeNex.ZennoRia.DBEngine.SQL

''' <summary>Deploying a package's data sets after the meta-data, or on their own.</summary>
Public Class DataDeploymentTests

    ''' <summary>Writes a data file as DeployDataSQLFromFile reads it: the record count, then each record's values in field order.</summary>
    Private Shared Sub WriteBin(target As String, ParamArray records As Object()())
        ' Each value is laid out as BinaryWriter writes it. The count comes first as an 8-byte
        ' Int64. Each string is a length prefix followed by its UTF-32 bytes, and every other
        ' value takes its own width. So the record {"Key", 5L, a date} becomes the prefix, 12
        ' bytes of text, 8 bytes for the Long and 8 bytes of ticks.
        Using w As New BinaryWriter(File.Create(target), Encoding.UTF32)
            w.Write(CLng(records.Length))
            For Each record As Object() In records
                For Each v As Object In record
                    If v Is Nothing Then Continue For ' a Variant field has no bytes
                    ' Write(Byte()) adds no length of its own, so the Int32 byte count goes first;
                    ' {1, 2, 255} becomes 3 followed by the three bytes.
                    If TypeOf v Is Byte() Then w.Write(CType(v, Byte()).Length)
                    ' A date goes out as its Ticks, an 8-byte Int64, not as text.
                    If TypeOf v Is Date Then v = CDate(v).Ticks
                    ' A Guid goes out as its string form, length-prefixed like any other text.
                    If TypeOf v Is Guid Then v = v.ToString()
                    ' v is typed Object, so the Write overload is picked at run time from the
                    ' value's actual type: an Integer takes 4 bytes, a Short 2, a Byte 1, a Single
                    ' 4, a Double 8, a Decimal 16 and a Boolean 1.
                    w.Write(v)
                Next
            Next
        End Using
    End Sub

    ''' <summary>A new server holding the example's meta-data.</summary>
    Private Shared Function ServerWithMetaData() As String
        Dim server As String = NewServer()
        ' The test fails here if the meta-data deployment reports any error, so data tests never
        ' start from a half-built schema.
        Assert.Empty(Errors(DeployMetaData(BuildPackage(), server)))
        Return server
    End Function

    ''' <summary>What reached the server while action ran, without the key switching and the procedure drops.</summary>
    Private Shared Function DataLines(server As String, action As Action) As List(Of String)
        ' Only lines appended after this count are returned, which holds as long as a server's log
        ' only grows.
        Dim before As Integer = SqlServerStandIn.Log(server).Count
        action()
        ' Key switching shows as lines starting "SMO ", and procedure drops show as the sysobjects
        ' existence checks. Both are dropped, so expectations list only data statements and
        ' procedure creation.
        Return SqlServerStandIn.Log(server).Skip(before).Where(Function(l) Not l.StartsWith("SMO ") AndAlso Not l.Contains("IF EXISTS(SELECT name FROM sysobjects")).ToList()
    End Function

    Private Shared Sub AssertStartsWith(expected As IEnumerable(Of String), lines As List(Of String))
        ' The counts are compared first because Zip stops at the shorter sequence; without this
        ' check, a missing or extra trailing line would pass.
        Assert.Equal(expected.Count, lines.Count)
        For Each pair In expected.Zip(lines, Function(e, l) New String() {e, l})
            ' Each expected string only needs to be a prefix of its line, so values left off the
            ' end of an expectation go unchecked.
            Assert.StartsWith(pair(0), pair(1))
        Next
    End Sub

    ''' <summary>Goes through the wizard's pages onto server, keeping the databases' own names, to the review page.</summary>
    Private Shared Sub ToReviewPage(wizard As MDDeployMain, server As String)
        ' The first Next leaves the opening page, and the server name is typed on the page it
        ' reaches before the second click.
        wizard.cmdNext.PerformClick()
        wizard.cboSQLServer.Text = server
        wizard.cmdNext.PerformClick()
        ' Column 1 takes column 0's value in every row, so each database is deployed under the
        ' name in the first column.
        For Each r As DataGridViewRow In wizard.DataGridView1.Rows
            r.Cells(1).Value = r.Cells(0).Value
        Next
        wizard.cmdNext.PerformClick()
        ' Every set on the list must start checked; the tests that use this helper rely on all
        ' sets being deployed.
        Assert.True(wizard.lstDeploy.Items.Cast(Of ListViewItem).All(Function(i) i.Checked))
        wizard.cmdNext.PerformClick()
        ' The review page is recognised by the Next button reading Finish.
        Assert.Equal("Finish", wizard.cmdNext.Text)
    End Sub

    ''' <summary>
    ''' These are the nine tables with their record counts, in the order their completion lines must
    ''' appear. The counts sum to 25. The six tables deployed through procedures give 3+2+2+3+3+3 =
    ''' 16 EXEC lines, and LogEntry, Tag and TagLink give 4+2+3 = 9 BULK lines.
    ''' </summary>
    Private Shared ReadOnly TableLines As String() = {"Category complete: 3", "Setting complete: 2", "LogSource complete: 2", "Customer complete: 3", "CustomerOrder complete: 3",
                                                      "Product complete: 3", "LogEntry complete: 4", "Tag complete: 2", "TagLink complete: 3"}

    <Fact>
    Public Sub WizardDeploysTheCheckedSetsAfterTheMetaDataBetweenKeysOffAndOn()
        ' The server starts empty, so this wizard run covers both the meta-data and the data.
        Dim server As String = NewServer()
        Dim wizard As MDDeployMain = OpenWizard(BuildPackage())
        Dim lines As List(Of String)
        Try
            ToReviewPage(wizard, server)
            lines = FinishAndWait(wizard, "Data Deployment has been completed")
        Finally
            wizard.Close()
        End Try
        ' Output before "Preparing for data deployment..." belongs to the meta-data step and is
        ' skipped. The table lines after it must come in exactly the order of TableLines.
        Dim data As List(Of String) = lines.SkipWhile(Function(l) l <> "Preparing for data deployment...").ToList()
        Assert.Equal(TableLines.Select(Function(t) "Deploying data for " & t & " records"), data.Where(Function(l) l.StartsWith("Deploying data for ")))
        Assert.Equal("Data Deployment has been completed", data.Last())

        Dim log As List(Of String) = SqlServerStandIn.Log(server)
        ' The first log line naming CategoryInsertIgnore marks the start of the data step.
        Dim first As Integer = log.FindIndex(Function(l) l.Contains("CategoryInsertIgnore"))
        Dim last As Integer = log.FindLastIndex(Function(l) l.StartsWith("EXEC ") OrElse l.StartsWith("BULK "))
        ' The four lines just before that point must each begin with "SMO Alter ForeignKey", which
        ' is exactly 20 characters, so the keys are switched before any data goes in.
        Assert.Equal(Enumerable.Repeat("SMO Alter ForeignKey", 4), log.Skip(first - 4).Take(4).Select(Function(l) l.Substring(0, 20)))
        ' Everything after the last EXEC or BULK line is exactly four such alters, so the keys are
        ' switched back only after every set is in.
        Assert.Equal(Enumerable.Repeat("SMO Alter ForeignKey", 4), log.Skip(last + 1).Select(Function(l) l.Substring(0, 20)))
        ' 16 and 9 are the EXEC and BULK totals worked out at TableLines.
        Assert.Equal(16, log.Skip(first).Where(Function(l) l.StartsWith("EXEC ")).Count())
        Assert.Equal(9, log.Skip(first).Where(Function(l) l.StartsWith("BULK ")).Count())
        ' The key ends enabled, so the second batch of alters turned it back on.
        Assert.True(OpenServer(server).Databases("ExampleStore").Tables("Product").ForeignKeys("FK_Product_Category").IsEnabled)
    End Sub

    ''' <summary>
    ''' Each of sets 1 to 6 goes a different way. Set 1 creates CategoryInsertIgnore and runs one
    ''' EXEC per record. Sets 2 and 3 use InsertOverwrite procedures, and only set 3 first counts
    ''' rows. Set 4 deploys Customer and then its child CustomerOrder. Set 5 counts Product rows
    ''' with the record's Code before each EXEC. Set 6 deletes the LogEntry rows and bulk-copies its
    ''' file.
    ''' </summary>
    <Theory>
    <InlineData(1, "SQL [ExampleStore]  CREATE PROCEDURE CategoryInsertIgnore @CategoryId as Int",
                "EXEC [ExampleStore] CategoryInsertIgnore @CategoryId=1, @Name=N'Books', @IsActive=1, @CreatedAt='2024-01-10T00:00:00.000'",
                "EXEC [ExampleStore] CategoryInsertIgnore @CategoryId=2, @Name=N'Music', @IsActive=1",
                "EXEC [ExampleStore] CategoryInsertIgnore @CategoryId=3, @Name=N'Games', @IsActive=0")>
    <InlineData(2, "SQL [ExampleStore]  CREATE PROCEDURE SettingInsertOverwrite @SettingKey",
                "EXEC [ExampleStore] SettingInsertOverwrite @SettingKey=N'SchemaVersion', @SettingValue=N'1', @UpdatedAt=",
                "EXEC [ExampleStore] SettingInsertOverwrite @SettingKey=N'SiteTitle', @SettingValue=N'Example Store', @UpdatedAt=")>
    <InlineData(3, "SQL [ExampleLog] SELECT COUNT(*) FROM LogSource", "SQL [ExampleLog]  CREATE PROCEDURE LogSourceInsertOverwrite @SourceId",
                "EXEC [ExampleLog] LogSourceInsertOverwrite @SourceId=1, @Name=N'Web', @Enabled=1",
                "EXEC [ExampleLog] LogSourceInsertOverwrite @SourceId=2, @Name=N'Batch', @Enabled=0")>
    <InlineData(4, "SQL [ExampleStore]  CREATE PROCEDURE CustomerInsertMerge @Name",
                "EXEC [ExampleStore] CustomerInsertMerge @Name=N'Alice Example', @Email=N'alice@example.com'",
                "EXEC [ExampleStore] CustomerInsertMerge @Name=N'Bob Example'", "EXEC [ExampleStore] CustomerInsertMerge @Name=N'Carol Example'",
                "SQL [ExampleStore]  CREATE PROCEDURE CustomerOrderInsertMerge @CustomerId",
                "EXEC [ExampleStore] CustomerOrderInsertMerge @CustomerId=1, @OrderDate='2024-01-13", "EXEC [ExampleStore] CustomerOrderInsertMerge @CustomerId=1, @OrderDate='2024-01-14",
                "EXEC [ExampleStore] CustomerOrderInsertMerge @CustomerId=3, @OrderDate='2024-01-15")>
    <InlineData(5, "SQL [ExampleStore]  CREATE PROCEDURE ProductInsertMerge @CategoryId",
                "SQL [ExampleStore] SELECT COUNT(*) FROM Product WHERE Code = @ifExistsFieldValue -- @ifExistsFieldValue=N'BK-001'", "EXEC [ExampleStore] ProductInsertMerge @CategoryId=1, @Code=N'BK-001'",
                "SQL [ExampleStore] SELECT COUNT(*) FROM Product WHERE Code = @ifExistsFieldValue -- @ifExistsFieldValue=N'MU-001'", "EXEC [ExampleStore] ProductInsertMerge @CategoryId=2, @Code=N'MU-001'",
                "SQL [ExampleStore] SELECT COUNT(*) FROM Product WHERE Code = @ifExistsFieldValue -- @ifExistsFieldValue=N'GM-001'", "EXEC [ExampleStore] ProductInsertMerge @CategoryId=3, @Code=N'GM-001'")>
    <InlineData(6, "SQL [ExampleLog] DELETE FROM [dbo].[LogEntry]",
                "BULK [ExampleLog] [dbo].[LogEntry] ([LogId], [SourceId], [LoggedAt], [Level], [Message], [Duration]) VALUES (1, 1, '2024-01-10T00:00:00.000', 1, N'Store started', 0.5)",
                "BULK [ExampleLog] [dbo].[LogEntry] ([LogId], [SourceId], [LoggedAt], [Level], [Message], [Duration]) VALUES (2, ",
                "BULK [ExampleLog] [dbo].[LogEntry] ([LogId], [SourceId], [LoggedAt], [Level], [Message], [Duration]) VALUES (3, ",
                "BULK [ExampleLog] [dbo].[LogEntry] ([LogId], [SourceId], [LoggedAt], [Level], [Message], [Duration]) VALUES (4, ")>
    Public Sub EachMergeTypeSendsTheRecordsOfItsFileAsItsBranchSays(dataSet As Integer, ParamArray expected As String())
        ' The meta-data is deployed first, so after filtering only the chosen set's own statements
        ' remain.
        Dim server As String = ServerWithMetaData()
        Dim package As String = BuildPackage()
        Dim events As List(Of String) = Nothing
        Dim lines As List(Of String) = DataLines(server, Sub() events = DeployData(package, server, dataSet))
        AssertStartsWith(expected, lines)
        ' The last event is the completion message even though only one set was deployed.
        Assert.Equal("DataComplete: Data Deployment has been completed", events.Last())
    End Sub

    <Fact>
    Public Sub XmlSetBulkCopiesTheRowsOfItsTableAndChildLevel()
        Dim server As String = ServerWithMetaData()
        Dim package As String = BuildPackage()
        Dim events As List(Of String) = Nothing
        ' Set 7 bulk-copies Tag and then its child level TagLink. The list is compared whole, so
        ' for this set no DELETE, count or procedure line reaches the server, unlike set 6.
        Dim lines As List(Of String) = DataLines(server, Sub() events = DeployData(package, server, 7))
        Assert.Equal({"BULK [ExampleStore] [dbo].[Tag] ([TagId], [Name]) VALUES (1, N'New')",
                      "BULK [ExampleStore] [dbo].[Tag] ([TagId], [Name]) VALUES (2, N'Sale')",
                      "BULK [ExampleStore] [dbo].[TagLink] ([TagLinkId], [TagId], [Label]) VALUES (1, 1, N'Front page')",
                      "BULK [ExampleStore] [dbo].[TagLink] ([TagLinkId], [TagId], [Label]) VALUES (2, 2, N'Banner')",
                      "BULK [ExampleStore] [dbo].[TagLink] ([TagLinkId], [TagId], [Label]) VALUES (3, 1, N'Newsletter')"}, lines)
        ' Each table raises its own DataStart and TableComplete, while the run as a whole raises a
        ' single DataComplete.
        Assert.Equal({"DataStart: Deploying data from Tag...", "TableComplete: Deploying data for Tag complete: 2 records",
                      "DataStart: Deploying data from TagLink...", "TableComplete: Deploying data for TagLink complete: 3 records",
                      "DataComplete: Data Deployment has been completed"}, events)
    End Sub

    <Fact>
    Public Sub DeployDataOnlyInALaterRunFillsTheDatabasesAnEarlierRunDeployed()
        Dim server As String = ServerWithMetaData()
        SqlServerStandIn.Forget()
        Dim wizard As MDDeployMain = OpenWizard(BuildPackage())
        Dim lines As List(Of String)
        Try
            ' Data only is chosen before leaving the first page.
            wizard.opgDataOnly.Checked = True
            ToReviewPage(wizard, server)
            lines = FinishAndWait(wizard, "Data Deployment has been completed")
        Finally
            wizard.Close()
        End Try
        ' Output opens with an empty line and then the data preparation line, with no meta-data
        ' lines before them.
        Assert.Equal({"", "Preparing for data deployment..."}, lines.Take(2))
        Assert.Equal(TableLines.Select(Function(t) "Deploying data for " & t & " records"), lines.Where(Function(l) l.StartsWith("Deploying data for ")))
        Dim log As List(Of String) = SqlServerStandIn.Log(server)
        ' No object is created on the server in this run.
        Assert.DoesNotContain(log, Function(l) l.StartsWith("SMO Create"))
        ' 25 is the TableLines total: every record of every set was sent exactly once.
        Assert.Equal(25, log.FindAll(Function(l) l.StartsWith("EXEC ") OrElse l.StartsWith("BULK ")).Count)
    End Sub

    <Fact>
    Public Sub SetOnADatabaseTheServerLacksEndsInErrorDeployingData()
        Dim server As String = ServerWithMetaData()
        ' ExampleStore is mapped to NoSuchStore, a database the server does not have.
        Dim target As New DatabaseTargetName("ExampleStore") With {.NameOnServer = "NoSuchStore"}
        Dim events As New List(Of String)
        Dim lines As List(Of String) = DataLines(server, Sub()
                                                             Using migrator As DatabaseMigrator = NewMigrator(server, events)
                                                                 migrator.DeployData(BuildPackage(), "secret", {1}, {target}, NewFolder())
                                                                 WaitFor(migrator)
                                                             End Using
                                                         End Sub)
        ' The single event splits on " | " into a title, a message and a detail that must not be
        ' empty.
        Dim parts As String() = Assert.Single(events).Split({" | "}, StringSplitOptions.None)
        Assert.Equal({"Error: Error Deploying Data", "An error occurred while deploying the data to the server."}, parts.Take(2))
        Assert.NotEmpty(parts(2))
        ' Not even a procedure creation reached the server before the failure.
        Assert.Empty(lines)
    End Sub

    <Fact>
    Public Sub ASetThatFailsAfterTheKeysWentOffStillTurnsThemBackOn()
        Dim server As String = ServerWithMetaData()
        ' Deleting set 2's data file makes that set fail; even so, the run must end with
        ' FK_Product_Category enabled.
        Dim package As String = BuildPackage(Sub(profile) File.Delete(Path.Combine(profile, "DD_2_Setting.bin")))
        Dim parts As String() = Assert.Single(DeployData(package, server, 2)).Split({" | "}, StringSplitOptions.None)
        Assert.Equal("Error: Error Deploying Data", parts(0))
        Assert.True(OpenServer(server).Databases("ExampleStore").Tables("Product").ForeignKeys("FK_Product_Category").IsEnabled)
    End Sub

    ''' <summary>The generated procedures: a merge whose key is the table's last field, and a decimal parameter.</summary>
    <Fact>
    Public Sub TheGeneratedProceduresListEachFieldOnceWithItsScaleAndReturnTheirOwnKey()
        Dim server As String = ServerWithMetaData()
        Dim package As String = BuildPackage(Sub(profile)
                                                 ' Rank 7 moves field 16 to the end of Customer's
                                                 ' field order. The record written below therefore
                                                 ' carries that field's value, 10, last.
                                                 EditRows(profile, "Fields.xml", Sub(t) Row(t, "fld_pk=16")("fld_rank") = 7)
                                                 ' Zero child levels keep CustomerOrder out of set 4.
                                                 EditRows(profile, "DeploymentData.xml", Sub(t) Row(t, "dd_pk=4")("dd_childlevels") = 0)
                                                 ' The values follow field order: Name, Email, Since,
                                                 ' Balance as a 16-byte Decimal, IsVip, and the moved
                                                 ' field as a 4-byte Integer.
                                                 WriteBin(Path.Combine(profile, "DD_4_Customer.bin"), {"Ann", "a@x", New Date(2024, 3, 1), 1D, True, 10})
                                             End Sub)
        Dim lines As List(Of String) = DataLines(server, Sub() Assert.Empty(Errors(DeployData(package, server, 4, 5))))
        ' The key field appears neither among the parameters nor in the column list, no field
        ' appears twice, and the procedure returns SCOPE_IDENTITY as the new key.
        Assert.Contains("SQL [ExampleStore]  CREATE PROCEDURE CustomerInsertMerge @Name as NVarChar(100), @Email as VarChar(100), @Since as DateTime, @Balance as Money, @IsVip as Bit AS " &
                        "BEGIN INSERT INTO Customer (Name, Email, Since, Balance, IsVip) VALUES (@Name, @Email, @Since, @Balance, @IsVip) RETURN (SELECT SCOPE_IDENTITY()) END", lines)
        ' A decimal parameter keeps its precision and scale.
        Assert.Contains(lines, Function(l) l.StartsWith("SQL [ExampleStore]  CREATE PROCEDURE ProductInsertMerge ") AndAlso l.Contains(" @Price as Decimal(10, 2), "))
    End Sub

    <Fact>
    Public Sub LibraryCallerDeploysThroughEachOverloadWithItsEvents()
        ' The meta-data goes in with ExampleStore named Shop on the server.
        Dim server As String = NewServer()
        Dim package As String = BuildPackage()
        Dim names As DatabaseTargetName() = {New DatabaseTargetName("ExampleStore") With {.NameOnServer = "Shop"}}
        Using migrator As DatabaseMigrator = NewMigrator(server, New List(Of String))
            migrator.DeployMetaData(package, "secret", names, False, NewFolder())
            WaitFor(migrator)
        End Using
        Dim events As New List(Of String)
        Dim keysOn As New List(Of Boolean)
        Using migrator As DatabaseMigrator = NewMigrator(server, events)
            ' The handler reads the key's state each time a run reports initial progress. It finds
            ' the key disabled during the set 1 run into Shop, and enabled during the set 6 run,
            ' which names no targets.
            AddHandler migrator.DeployDataInitialProgress, Sub(e) keysOn.Add(OpenServer(server).Databases("Shop").Tables("Product").ForeignKeys("FK_Product_Category").IsEnabled)
            migrator.DeployData(package, "secret", {1}, names)
            WaitFor(migrator)
            ' This overload passes no target names.
            migrator.DeployData(package, "secret", {6})
            WaitFor(migrator)
        End Using
        Assert.Equal({"DataStart: Deploying data from Category...", "TableComplete: Deploying data for Category complete: 3 records", "DataComplete: Data Deployment has been completed",
                      "DataStart: Deploying data from LogEntry...", "TableComplete: Deploying data for LogEntry complete: 4 records", "DataComplete: Data Deployment has been completed"}, events)
        Assert.Equal({False, True}, keysOn)
        ' Exactly three Category EXECs went to Shop, so the first run used the given names.
        Assert.Equal(3, SqlServerStandIn.Log(server).FindAll(Function(l) l.StartsWith("EXEC [Shop] CategoryInsertIgnore ")).Count)
        Assert.True(OpenServer(server).Databases("Shop").Tables("Product").ForeignKeys("FK_Product_Category").IsEnabled)
    End Sub

    ''' <summary>Setting.SettingValue made of the given type, in a set deployed record by record (2) and a copy of it bulk-copied (8).</summary>
    <Theory>
    <InlineData(SqlDbType.BigInt, 1234567890123L, "1234567890123")>
    <InlineData(SqlDbType.VarBinary, New Byte() {1, 2, 255}, "0x0102FF")>
    <InlineData(SqlDbType.Bit, True, "1")>
    <InlineData(SqlDbType.VarChar, "straße", "N'straße'")>
    <InlineData(SqlDbType.NText, "€ 5", "N'€ 5'")>
    <InlineData(SqlDbType.SmallDateTime, "2023-04-05T06:07:00", "'2023-04-05T06:07:00.000'")>
    <InlineData(SqlDbType.Money, "12.3456", "12.3456")>
    <InlineData(SqlDbType.Int, -42, "-42")>
    <InlineData(SqlDbType.Float, 2.75, "2.75")>
    <InlineData(SqlDbType.SmallInt, CShort(-7), "-7")>
    <InlineData(SqlDbType.TinyInt, CByte(200), "200")>
    <InlineData(SqlDbType.Real, 1.5F, "1.5")>
    <InlineData(SqlDbType.UniqueIdentifier, "6f9619ff-8b86-d011-b42d-00c04fc964ff", "N'6f9619ff-8b86-d011-b42d-00c04fc964ff'")>
    <InlineData(SqlDbType.Variant, Nothing, "NULL")>
    Public Sub EachFieldTypeIsReadWithItsOwnLayout(type As SqlDbType, value As Object, shown As String)
        ' Attribute arguments cannot be dates, decimals or Guids, so these three cases arrive as
        ' strings and are parsed here, dates and decimals in the invariant culture.
        If type = SqlDbType.SmallDateTime Then value = Date.Parse(value.ToString(), Globalization.CultureInfo.InvariantCulture)
        If type = SqlDbType.Money Then value = Decimal.Parse(value.ToString(), Globalization.CultureInfo.InvariantCulture)
        If type = SqlDbType.UniqueIdentifier Then value = New Guid(value.ToString())
        Dim server As String = ServerWithMetaData()
        Dim package As String = BuildPackage(Sub(profile)
                                                 ' Field 31 takes the case's type, so the reader must
                                                 ' take this value's bytes by that type's layout; for
                                                 ' example, a SmallInt is 2 bytes and a TinyInt 1.
                                                 EditRows(profile, "Fields.xml", Sub(t) Row(t, "fld_pk=31")("fld_type") = CInt(type))
                                                 EditRows(profile, "DeploymentData.xml", Sub(t)
                                                                                              ' Set 8 copies set 2 but with merge type 5, which
                                                                                              ' the expected lines show going through DELETE and
                                                                                              ' BULK instead of the procedure.
                                                                                              Dim copy As DataRow = t.NewRow()
                                                                                              copy.ItemArray = Row(t, "dd_pk=2").ItemArray
                                                                                              copy("dd_pk") = 8
                                                                                              copy("dd_mergetype") = 5
                                                                                              t.Rows.Add(copy)
                                                                                          End Sub)
                                                 For Each name As String In {"DD_2_Setting.bin", "DD_8_Setting.bin"}
                                                     ' Both files hold the same single record. A Nothing
                                                     ' value adds no bytes and is shown as NULL, and the
                                                     ' date's ticks come back as
                                                     ' '2024-02-03T04:05:06.000'.
                                                     WriteBin(Path.Combine(profile, name), {"Key", value, New Date(2024, 2, 3, 4, 5, 6)})
                                                 Next
                                             End Sub)
        Dim lines As List(Of String) = DataLines(server, Sub() Assert.Empty(Errors(DeployData(package, server, 2, 8))))
        ' The value must be shown the same way in the EXEC and in the BULK line; for example,
        ' 0x0102FF is the three bytes of the VarBinary case.
        AssertStartsWith({"SQL [ExampleStore]  CREATE PROCEDURE SettingInsertOverwrite @SettingKey",
                      "EXEC [ExampleStore] SettingInsertOverwrite @SettingKey=N'Key', @SettingValue=" & shown & ", @UpdatedAt='2024-02-03T04:05:06.000'",
                      "SQL [ExampleStore] DELETE FROM [dbo].[Setting]",
                      "BULK [ExampleStore] [dbo].[Setting] ([SettingKey], [SettingValue], [UpdatedAt]) VALUES (N'Key', " & shown & ", '2024-02-03T04:05:06.000')"}, lines)
    End Sub

    <Fact>
    Public Sub StoredKeysAreRemappedThroughEachChildLevel()
        Dim server As String = ServerWithMetaData()
        Dim d As New Date(2024, 3, 1)
        ' Customer -> CustomerOrder -> TagLink, the last through TagLink.TagId pointing at an order.
        Dim package As String = BuildPackage(Sub(profile)
                                                 EditRows(profile, "Relationships.xml", Sub(t)
                                                                                             Row(t, "rl_pk=3")("rl_PrimaryKeyTable") = 4
                                                                                             Row(t, "rl_pk=3")("rl_PrimaryKeyField") = 22
                                                                                         End Sub)
                                                 ' Two child levels take set 4 from Customer through
                                                 ' CustomerOrder to TagLink.
                                                 EditRows(profile, "DeploymentData.xml", Sub(t) Row(t, "dd_pk=4")("dd_childlevels") = 2)
                                                 ' The keys 10 and 20 exist only in the files; the
                                                 ' server assigns its own, so every later reference
                                                 ' to them must be translated.
                                                 WriteBin(Path.Combine(profile, "DD_4_Customer.bin"), {10, "Ann", "a@x", d, 1D, True}, {20, "Ben", "b@x", d, 2D, False})
                                                 ' Order 100 refers to customer 20, which got key 2,
                                                 ' and order 200 refers to customer 10, which got key
                                                 ' 1. The orders then get keys 3 and 4.
                                                 WriteBin(Path.Combine(profile, "DD_4_CustomerOrder.bin"), {100, 20, d, 3D, "of Ben"}, {200, 10, d, 4D, "of Ann"})
                                                 ' Link 7 refers to order 200, now 4, and link 8
                                                 ' refers to order 100, now 3, which gives @TagId=4
                                                 ' and then @TagId=3.
                                                 WriteBin(Path.Combine(profile, "DD_4_TagLink.bin"), {7, 200, "on 200"}, {8, 100, "on 100"})
                                             End Sub)
        Dim lines As List(Of String) = DataLines(server, Sub() Assert.Empty(Errors(DeployData(package, server, 4))))
        ' The server hands out keys 1, 2 (customers), 3, 4 (orders), 5, 6 (links).
        AssertStartsWith({"SQL [ExampleStore]  CREATE PROCEDURE CustomerInsertMerge", "EXEC [ExampleStore] CustomerInsertMerge @Name=N'Ann'", "EXEC [ExampleStore] CustomerInsertMerge @Name=N'Ben'",
                          "SQL [ExampleStore]  CREATE PROCEDURE CustomerOrderInsertMerge", "EXEC [ExampleStore] CustomerOrderInsertMerge @CustomerId=2, ", "EXEC [ExampleStore] CustomerOrderInsertMerge @CustomerId=1, ",
                          "SQL [ExampleStore]  CREATE PROCEDURE TagLinkInsertMerge", "EXEC [ExampleStore] TagLinkInsertMerge @TagId=4, @Label=N'on 200'", "EXEC [ExampleStore] TagLinkInsertMerge @TagId=3, @Label=N'on 100'"}, lines)
    End Sub

    <Fact>
    Public Sub ProgressCountsTheRecordsOfAllSetsEveryHundred()
        Dim server As String = ServerWithMetaData()
        ' There are 150 settings sent through procedures and 150 log entries sent by bulk copy,
        ' 300 records in all.
        Dim settings As Object()() = Enumerable.Range(1, 150).Select(Function(i) New Object() {"K" & i, "V", New Date(2024, 1, 1)}).ToArray()
        ' The values match LogEntry's field layout: Long, Integer, Date, Short, String and Single.
        Dim entries As Object()() = Enumerable.Range(1, 150).Select(Function(i) New Object() {CLng(i), 1, New Date(2024, 1, 1), 1S, "M", 0.5F}).ToArray()
        Dim package As String = BuildPackage(Sub(profile)
                                                 WriteBin(Path.Combine(profile, "DD_2_Setting.bin"), settings)
                                                 WriteBin(Path.Combine(profile, "DD_6_LogEntry.bin"), entries)
                                             End Sub)
        Dim events As New List(Of String)
        Dim lines As List(Of String) = DataLines(server, Sub()
                                                             Using migrator As DatabaseMigrator = NewMigrator(server, events)
                                                                 ' Progress fires each time the count over all sets
                                                                 ' reaches a multiple of 100. That happens after the
                                                                 ' 100th setting (100 of 300, 33 percent), after the
                                                                 ' 50th entry (200 of 300, 66.7 rounded to 67) and
                                                                 ' after the 150th entry (300 of 300, 100). The
                                                                 ' message gives the record's number within its own
                                                                 ' set.
                                                                 AddHandler migrator.DeployDataProgress, Sub(e) events.Add("Progress: " & e.Message)
                                                                 AddHandler migrator.ProgressChanged, Sub(p) events.Add("Percent: " & p)
                                                                 migrator.DeployData(package, "secret", {2, 6}, Nothing, NewFolder())
                                                                 WaitFor(migrator)
                                                             End Using
                                                         End Sub)
        Assert.Equal({"DataStart: Deploying data from Setting...", "Progress: Deploying data from Setting: record 100 of 150...", "Percent: 33",
                      "TableComplete: Deploying data for Setting complete: 150 records",
                      "DataStart: Deploying data from LogEntry...", "Progress: Deploying data from LogEntry: record 50 of 150...", "Percent: 67",
                      "Progress: Deploying data from LogEntry: record 150 of 150...", "Percent: 100",
                      "TableComplete: Deploying data for LogEntry complete: 150 records", "DataComplete: Data Deployment has been completed"}, events)
        ' Set 2's records each go as one EXEC and set 6's each as one BULK line.
        Assert.Equal(150, lines.Where(Function(l) l.StartsWith("EXEC ")).Count())
        Assert.Equal(150, lines.Where(Function(l) l.StartsWith("BULK ")).Count())
    End Sub
End Class
