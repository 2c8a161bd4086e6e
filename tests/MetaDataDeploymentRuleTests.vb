Imports System.Reflection
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo
Imports VelmeNex.ZennoRia.DBEngine.SQL

' The rules the meta-data deployment rests on.
Partial Public Class MetaDataDeploymentTests

    ''' <summary>
    ''' Sixty extra views, each copied from view 3, give the deployment many more steps. The
    ''' percents that ProgressChanged raises are then checked for how they rise.
    ''' </summary>
    <Fact>
    Public Sub ProgressChangedRisesOnlyWhenTheWholePercentMoves()
        Dim percents As New List(Of Integer)
        ' Each copy gets its own key and name: 101 to 160 and vwLog1 to vwLog60. Without new keys
        ' the rows would clash with one another.
        Dim package As String = BuildPackage(Sub(p) EditRows(p, "Views.xml", Sub(t)
                                                                                 For i As Integer = 1 To 60
                                                                                     Add(t, "vw_pk=3", "vw_pk", 100 + i, "vw_name", "vwLog" & i)
                                                                                 Next
                                                                             End Sub))
        DeployMetaData(package, NewServer(), Sub(m) AddHandler m.ProgressChanged, Sub(p) percents.Add(p))
        ' The list equals the ascending run of values between 1 and 96 that it contains. So it
        ' must rise strictly, with no percent raised twice and none outside 1 to 96.
        Assert.Equal(Enumerable.Range(1, 96).Where(Function(p) percents.Contains(p)), percents)
        ' At most six whole percents between 1 and 96 may be passed over without an event.
        Assert.InRange(percents.Count, 90, 96)
    End Sub

    ''' <summary>
    ''' The private percent is set through reflection. The cases show its rule: an empty maximum (0,
    ''' 0) gives 100. A pointer past the maximum (5 of 3) is capped at 100. A pointer of 37 of 120
    ''' gives 31, since 37/120 ≈ 30.8 is rounded rather than cut to 30.
    ''' </summary>
    <Theory>
    <InlineData(0, 0, 100)>
    <InlineData(3, 5, 100)>
    <InlineData(120, 37, 31)>
    Public Sub ProgressPercentIsThePointerShareOfTheMaximumCappedAt100(max As Integer, pointer As Integer, percent As Integer)
        ' The migrator is only built, never deployed, so its fields hold just what this test
        ' writes.
        Dim migrator As DatabaseMigrator = NewMigrator(NewServer(), New List(Of String))
        ' The progress fields and method are private instance members, reachable only with these
        ' flags.
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        GetType(DatabaseMigrator).GetField("_ProgressMax", flags).SetValue(migrator, max)
        GetType(DatabaseMigrator).GetField("_ProgressPointer", flags).SetValue(migrator, pointer)
        Assert.Equal(percent, GetType(DatabaseMigrator).GetMethod("GetProgressPercent", flags).Invoke(migrator, New Object() {False, 1}))
    End Sub

    ''' <summary>
    ''' The first deployment has table 3 (or a table 91) as schema.name; the second has the given history rows
    ''' ("historytype,type,typepk,parentpk,oldname;..."): the old table is found and renamed or dropped, or kept.
    ''' </summary>
    <Theory>
    <InlineData(3, "dbo", "Client", "2,2,3,1,Client", False)>
    <InlineData(3, "sales", "Client", "2,2,3,1,sales.Client", False)>
    <InlineData(3, "dbo", "Buyer", "2,2,3,1,dbo.Client;2,2,3,1,dbo.Buyer", False)>
    <InlineData(3, "dbo", "Client", "2,2,3,2,dbo.Client", True)>
    <InlineData(91, "dbo", "Obsolete", "1,2,91,1,dbo.Gone;2,2,91,1,dbo.Obsolete", False)>
    Public Sub HistoryFindsRenamedAndDeletedTablesByTheirOldNames(pk As Integer, schema As String, name As String, history As String, kept As Boolean)
        ' The first deployment runs without history and places the table under schema.name. For
        ' key 91 that table is a copy of table 1, given one field copied from field 2 so it has a
        ' column.
        Dim server As String = NewServer()
        DeployMetaData(BuildPackage(Sub(p)
                                        EditRows(p, "History.xml", Sub(t) t.Rows.Clear())
                                        EditRows(p, "Tables.xml", Sub(t) Change(If(pk = 3, t, Add(t, "tbl_pk=1", "tbl_pk", 91).Table), "tbl_pk=" & pk, "tbl_schema", schema, "tbl_name", name))
                                        EditRows(p, "Fields.xml", Sub(t) Add(t, "fld_pk=2", "fld_pk", 93, "fld_tbl_pk", 91))
                                    End Sub), server)
        ' The second deployment deploys the example's own tables with only the given history. Each
        ' entry is a copy of history row 1 with its columns replaced.
        DeployMetaData(BuildPackage(Sub(p) EditRows(p, "History.xml", Sub(t)
                                                                          Dim first As Object() = Row(t, "dbh_pk=1").ItemArray
                                                                          t.Rows.Clear()
                                                                          ' Entries are split on ';' and their columns on ','.
                                                                          ' "2,2,3,1,Client" becomes historytype 2, type 2,
                                                                          ' typepk 3, parentpk 1, oldname Client.
                                                                          For Each entry As String In history.Split(";"c)
                                                                              Dim v As String() = entry.Split(","c)
                                                                              ' Rows.Add runs before t.Rows.Count is read, so the
                                                                              ' count already includes the new row. After the
                                                                              ' Clear the first entry gets key 2 and the next key
                                                                              ' 3.
                                                                              Assign(t.Rows.Add(first), "dbh_pk", t.Rows.Count + 1, "dbh_historytype", v(0), "dbh_type", v(1), "dbh_typepk", v(2), "dbh_typeparentpk", v(3), "dbh_oldname", v(4))
                                                                          Next
                                                                      End Sub)), server)
        Dim store As Database = OpenServer(server).Databases("ExampleStore")
        ' The old name survives only where the history does not lead to it. Here that is the entry
        ' whose parent key is 2 rather than 1.
        Assert.Equal(kept, store.Tables.Contains(name, schema))
        ' In every case the example's table 3 ends up as dbo.Customer.
        Assert.True(store.Tables.Contains("Customer", "dbo"))
    End Sub

    ''' <summary>One change to the example, deployed again: whether the object the message names counts as changed.</summary>
    <Theory>
    <InlineData("Fields.xml", "fld_pk=11", "fld_defaultvalue", "(0)", "table 'Product'", False)>
    <InlineData("Fields.xml", "fld_pk=11", "fld_defaultvalue", "00", "table 'Product'", False)>
    <InlineData("Fields.xml", "fld_pk=3", "fld_defaultvalue", "01", "table 'Category'", True)>
    <InlineData("Fields.xml", "fld_pk=2", "fld_desc", "What the category is called.", "table 'Category'", True)>
    <InlineData("Fields.xml", "fld_pk=10", "fld_size", 4, "table 'Product'", False)>
    <InlineData("Tables.xml", "tbl_pk=1", "tbl_desc", "Kinds of products.", "table 'Category'", True)>
    <InlineData("Indexes.xml", "idx_pk=4", "idx_fillfactor", 90, "index 'IX_Product_Name'", True)>
    <InlineData("Relationships.xml", "rl_pk=4", "rl_CascadeDeletes", 1, "foreignkey 'FK_LogEntry_LogSource'", True)>
    <InlineData("DataFiles.xml", "fil_pk=1", "fil_growthamt", 32, "datafile 'ExampleStore_Data'", True)>
    <InlineData("DataFiles.xml", "fil_pk=3", "fil_growthamt", 5, "datafile 'ExampleLog_Data'", False)>
    <InlineData("DataFiles.xml", "fil_pk=2", "fil_maxfilesize", 1024, "datafile 'ExampleStore_Archive'", True)>
    <InlineData("FileGroups.xml", "fg_pk=2", "fg_readonly", True, "databasebackgroundthread 'ARCHIVE'", True)>
    Public Sub WhatCountsAsChanged(file As String, filter As String, column As String, value As Object, named As String, changed As Boolean)
        Dim server As String = NewServer()
        ' The untouched example is deployed first, so the second deployment differs from it by
        ' exactly one value.
        DeployMetaData(BuildPackage(), server)
        ' The returned events are those of the second deployment alone.
        Dim events As List(Of String) = DeployMetaData(BuildPackage(Sub(p) EditRows(p, file, Sub(t) Change(t, filter, column, value))), server)
        ' The text matches messages of the form "The <kind> '<name>' was successfully ...". A "was
        ' created successfully" message would not match.
        Assert.Equal(changed, events.Any(Function(e) e.Contains("The " & named & " was successfully")))
    End Sub

    ''' <summary>A procedure's or function's script for a server before 2005 takes the older types for MAX wherever they stand, and a function's binding follows its RETURNS clause.</summary>
    <Fact>
    Public Sub ObjectScriptsTakeTheOlderTypesForMaxAndBindAfterReturns()
        ' The example's rows are read straight from their XML, so the script classes are tested
        ' without a server.
        Dim procedures As New DataSet(), functions As New DataSet()
        procedures.ReadXml(Path.Combine(ExampleFolder, "StoredProcedures.xml"))
        functions.ReadXml(Path.Combine(ExampleFolder, "UserDefinedFunctions.xml"))
        ' Tabs stand between the parameter and its type, and MAX types appear inside CONVERT and
        ' CAST as well.
        Dim procedure As DataRow = Change(procedures.Tables(0), "sp_pk=1", "sp_procedure", "@id int," & vbTab & "@note" & vbTab & "nvarchar(max) AS SELECT CONVERT(varchar(max), @note), CAST(@id AS varbinary(max))")
        ' nvarchar(max), varchar(max) and varbinary(max) become NText, Text and Image. The tabs
        ' and the rest of the text stay as written, behind the CREATE PROCEDURE header.
        Assert.Equal("CREATE PROCEDURE [dbo].[GetProduct] @id int," & vbTab & "@note" & vbTab & "NText AS SELECT CONVERT(Text, @note), CAST(@id AS Image)", New StoredProcedureInfo(procedure).ToCreateString(False))
        Dim udf As DataRow = Change(functions.Tables(0), "udf_pk=1", "udf_Procedure", "(@x" & vbTab & "varchar(max)) RETURNS nvarchar(max) AS BEGIN RETURN CONVERT(nvarchar(max),@x) END", "udf_BindToSchema", True)
        ' WITH SCHEMABINDING goes after the RETURNS type and before AS. The MAX types in the
        ' parameter list, the RETURNS clause and the body are all replaced.
        Assert.Equal("ALTER FUNCTION [dbo].[fnDouble] (@x" & vbTab & "Text) RETURNS NText WITH SCHEMABINDING AS BEGIN RETURN CONVERT(NText,@x) END", New FunctionInfo(udf).ToAlterString(False))
    End Sub

    ''' <summary>
    ''' Five profile scripts replace the example's own scripts. Between them they differ in type, in
    ''' the database they run on and in priority.
    ''' </summary>
    <Fact>
    Public Sub ProfileScriptsRunByTypeInPriorityOrderOnTheirDatabase()
        Dim server As String = NewServer()
        Dim package As String = BuildPackage(Sub(p) EditRows(p, "ProfileScripts.xml", Sub(t)
                                                                                          ' Each array holds type, database, priority and a
                                                                                          ' label, and the label is printed by the script's
                                                                                          ' SQL.
                                                                                          For Each s As String() In {({"0", "99", "0", "pre-master"}), ({"0", "2", "0", "pre-log"}), ({"2", "1", "0", "after-tables"}), ({"1", "1", "10", "post-10"}), ({"1", "2", "2", "post-2"})}
                                                                                              ' Keys come from 10 plus the current row count,
                                                                                              ' which keeps them at 10 or above. This keeps the
                                                                                              ' new rows out of the deletion below.
                                                                                              Add(t, "sc_pk=1", "sc_pk", 10 + t.Rows.Count, "sc_Type", s(0), "sc_db_ToExecuteOn", s(1), "sc_Priority", s(2), "sc_Sql", "PRINT '" & s(3) & "'")
                                                                                          Next
                                                                                          ' Select returns an array, so deleting rows inside
                                                                                          ' the loop does not disturb the enumeration.
                                                                                          For Each old As DataRow In t.Select("sc_pk < 10")
                                                                                              old.Delete()
                                                                                          Next
                                                                                      End Sub))
        DeployMetaData(package, server)
        Dim first As List(Of String) = SqlServerStandIn.Log(server).FindAll(Function(l) l.Contains(" PRINT '"))
        ' As the expected lines show, database 99 is master, 2 is ExampleLog and 1 is
        ' ExampleStore. The two type 1 scripts run in ascending priority, 2 before 10, although
        ' they were added the other way round.
        Assert.Equal({"SQL [master] PRINT 'pre-master'", "SQL [ExampleStore] PRINT 'after-tables'", "SQL [ExampleLog] PRINT 'pre-log'",
                      "SQL [ExampleLog] PRINT 'post-2'", "SQL [ExampleStore] PRINT 'post-10'"}, first)
        DeployMetaData(package, server)
        ' The log grows across both runs, so the first run's five PRINT lines are skipped. On the
        ' second run, ExampleLog's pre script comes before ExampleStore's after-tables script.
        Assert.Equal({first(0), first(2), first(1), first(3), first(4)}, SqlServerStandIn.Log(server).FindAll(Function(l) l.Contains(" PRINT '")).Skip(first.Count))
    End Sub
End Class
