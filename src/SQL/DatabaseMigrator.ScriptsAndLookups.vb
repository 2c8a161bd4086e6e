' Reconciles the live server, through SMO, with the deployment metadata held in the class's
' DataSets (_TablesDS, _TriggersDS, _ViewsDS, _ViewIndexesDS, _ProfileScriptsDS, _FieldsDS,
' _DatabasesDS, _HistoryDS). It drops, recreates, alters or creates triggers and view indexes,
' deploys views, procedures and functions by priority level, and runs profile and
' embedded-resource SQL on the shared _Connection. The shared Enum methods extract a single XML
' file from a package into the temporary folder and read it back as a DataSet. The Find methods
' turn metadata primary keys into live SMO objects, and they call each other. When an object's
' current name is not on the server, they try its rename history, and when its metadata row is
' gone, they try its deletion history.
Imports System.IO
Imports System.Reflection
Imports VelmeNex.ZennoRia.IO.Compression
Imports Microsoft.Data.SqlClient
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo
Imports VelmeNex.ZennoRia

Namespace SQL

  Partial Public Class DatabaseMigrator
    Implements IDisposable

#Region " Private Methods "

    ''' <summary>
    ''' For each table that the metadata assigns to this database, looks up the live table by name
    ''' and schema and reconciles its triggers. A table that is missing from the server is reported
    ''' through RaiseError instead of being reconciled.
    ''' </summary>
    Private Sub EnsureTriggers(Db As Database, DbInfo As DatabaseInfo)
      Dim tblInfo As TableInfo
      Dim tblParent As Table

      ' The filter is built by concatenating the integer key, so a db_pk of 7 produces
      ' "tbl_db_pk=7".
      For Each tblRow As DataRow In _TablesDS.Tables(0).Select("tbl_db_pk=" & DbInfo.db_pk.ToString)
        tblInfo = New TableInfo(tblRow)

        tblParent = Db.Tables(tblInfo.tbl_name, tblInfo.tbl_schema)
        If tblParent IsNot Nothing Then
          EnsureTriggers(tblParent, tblInfo)
        Else
          RaiseError("Table Not Found", "Triggers for table '" & tblInfo.tbl_name & "' could not be verified because the table could not be found on database '" & DbInfo.db_name & "'", GetProgressPercent(False, 1), DBEObjectType.Trigger, Nothing)
        End If
      Next

    End Sub

    ''' <summary>
    ''' Works in three phases: collect the expected trigger names, drop every live trigger not among
    ''' them, then bring each expected trigger into line. A trigger that differs from its metadata
    ''' is dropped and recreated, never altered in place.
    ''' </summary>
    Private Sub EnsureTriggers(triggerParent As Table, tblInfo As TableInfo)
      Dim triggerInfo As TriggerInfo
      Dim RelatedTriggerNames As List(Of String) = New List(Of String)
      ' Unwanted triggers are gathered here first and dropped in a separate loop, because dropping
      ' them while enumerating triggerParent.Triggers would change the collection being iterated.
      Dim TriggersToDelete As List(Of Trigger) = New List(Of Trigger)
      Dim TriggerToAlter As Trigger
      Dim DeleteTrigger As Trigger

      'Build a list of all triggers that should be on this table
      For Each triggerRow As DataRow In _TriggersDS.Tables(0).Select("tr_tbl_pk=" & tblInfo.tbl_pk.ToString)
        triggerInfo = New TriggerInfo(triggerRow)
        RelatedTriggerNames.Add(triggerInfo.tr_Name)
      Next

      'Iterate over all triggers on the table. Verify each trigger is in the list of triggers it should have. If not, delete it.
      For Each currentTrigger As Trigger In triggerParent.Triggers
        ' List(Of String).Contains compares ordinally and is case-sensitive, so a live trigger
        ' whose name differs from the metadata only in letter case counts as unknown and is
        ' dropped.
        If RelatedTriggerNames.Contains(currentTrigger.Name) = False Then
          TriggersToDelete.Add(currentTrigger)
        End If
      Next

      'Delete the unknown triggers
      For Each DeleteTrigger In TriggersToDelete
        DropSmoObject(DeleteTrigger, DeleteTrigger.Name, DBEObjectType.Trigger)
      Next

      'All extra triggers are out of the way. Now we can modify or add all known triggers.
      For Each triggerRow As DataRow In _TriggersDS.Tables(0).Select("tr_tbl_pk=" & tblInfo.tbl_pk.ToString)
        triggerInfo = New TriggerInfo(triggerRow)

        ' The metadata rows are queried again rather than reusing the names from the first loop,
        ' because full TriggerInfo objects are needed here for VerifyTrigger and CreateTrigger.
        If triggerParent.Triggers.Contains(triggerInfo.tr_Name) = True Then
          'Trigger exists -> compare with what it should be and modify if it's not what it should be
          TriggerToAlter = triggerParent.Triggers(triggerInfo.tr_Name)

          If VerifyTrigger(TriggerToAlter, triggerInfo) = False Then
            DropSmoObject(TriggerToAlter, triggerInfo.tr_Name, DBEObjectType.Trigger)
            CreateTrigger(triggerParent, triggerInfo)
          End If
        Else
          'Trigger does not exist -> create it
          CreateTrigger(triggerParent, triggerInfo)
        End If

        ' Progress advances once for each expected trigger, whether it was left alone, recreated
        ' or newly created. Dropped extra triggers do not advance it.
        IncrementProgress()
      Next

    End Sub

    ''' <summary>
    ''' Mirrors the table/trigger walk for views: each metadata view of this database is found by
    ''' name and schema, and a view missing from the server is reported instead of having its
    ''' indexes checked.
    ''' </summary>
    Private Sub EnsureViewIndexes(Db As Database, DbInfo As DatabaseInfo)
      Dim viewInfo As ViewInfo
      Dim vwParent As View

      For Each vwRow As DataRow In _ViewsDS.Tables(0).Select("vw_db_pk=" & DbInfo.db_pk.ToString)
        viewInfo = New ViewInfo(vwRow)

        vwParent = Db.Views(viewInfo.vw_name, viewInfo.vw_schema)
        If vwParent IsNot Nothing Then
          EnsureViewIndexes(vwParent, viewInfo)
        Else
          RaiseError("View Not Found", "Indexes for view '" & viewInfo.vw_name & "' could not be verified because the view could not be found on database '" & DbInfo.db_name & "'", GetProgressPercent(False, 1), DBEObjectType.View, Nothing)
        End If
      Next

    End Sub

    ''' <summary>
    ''' Uses the same three-phase reconcile as the trigger version, with two differences. An
    ''' existing index that fails VerifyViewIndex is passed to AlterSmoObject instead of being
    ''' dropped and recreated. A missing index is first built as an SMO object and then created.
    ''' </summary>
    Private Sub EnsureViewIndexes(IdxParent As View, VwInfo As ViewInfo)
      Dim vidxInfo As ViewIndexInfo
      Dim RelatedIndexNames As List(Of String) = New List(Of String)
      ' Deletions are buffered here, as with triggers, so that IdxParent.Indexes is not modified
      ' while it is being enumerated.
      Dim IndexesToDelete As List(Of Index) = New List(Of Index)
      Dim IndexToAlter As Index
      Dim DeleteIndex As Index
      Dim NewIndex As Index

      'Build a list of all indexes that should be on this view
      For Each idxRow As DataRow In _ViewIndexesDS.Tables(0).Select("vidx_vw_pk=" & VwInfo.vw_pk.ToString)
        vidxInfo = New ViewIndexInfo(idxRow)
        RelatedIndexNames.Add(vidxInfo.vidx_name)
      Next

      'Iterate over all indexes on the view. Verify each index is in the list of indexes it should have. If not, delete it.
      For Each currentIndex As Index In IdxParent.Indexes
        If RelatedIndexNames.Contains(currentIndex.Name) = False Then
          IndexesToDelete.Add(currentIndex)
        End If
      Next

      'Delete the unknown indexes
      For Each DeleteIndex In IndexesToDelete
        DropSmoObject(DeleteIndex, DeleteIndex.Name, DBEObjectType.Index)
      Next

      'All extra indexes are out of the way. Now we can modify or add all known indexes.
      For Each idxRow As DataRow In _ViewIndexesDS.Tables(0).Select("vidx_vw_pk=" & VwInfo.vw_pk.ToString)
        vidxInfo = New ViewIndexInfo(idxRow)

        If IdxParent.Indexes.Contains(vidxInfo.vidx_name) = True Then
          'Index exists -> compare with what it should be and modify if it's not what it should be
          IndexToAlter = IdxParent.Indexes(vidxInfo.vidx_name)

          If VerifyViewIndex(IndexToAlter, vidxInfo) = False Then
            AlterSmoObject(IndexToAlter, vidxInfo.vidx_name, DBEObjectType.Index)
          End If
        Else
          'Index does not exist -> create it
          NewIndex = CreateSmoViewIndex(IdxParent, vidxInfo)
          CreateSmoObject(NewIndex, vidxInfo.vidx_name, DBEObjectType.Index)
        End If

        ' One progress step for each expected index, matching the trigger loop.
        IncrementProgress()
      Next

    End Sub

    ''' <summary>
    ''' Runs 101 passes, for levels 0 through 100 inclusive. Within each level, views are deployed
    ''' before procedures and procedures before functions. As a result, everything at a lower level,
    ''' of all three kinds, is handled before anything at a higher level.
    ''' </summary>
    Private Sub EnsureViewsSprocsUdfs(parent As Database, dbInfo As DatabaseInfo)

      For Level As Integer = 0 To 100
        DeployViewsOfPriority(parent, dbInfo, Level)
        DeploySprocsOfPriority(parent, dbInfo, Level)
        DeployUdfsOfPriority(parent, dbInfo, Level)
      Next

    End Sub

#End Region

#Region " Public Shared Methods "

    ''' <summary>
    ''' Extracts only Databases.xml from the package into the temporary folder, overwriting any
    ''' earlier copy. It then loads that file and returns one DatabaseTargetName for each row of its
    ''' first table, in row order.
    ''' </summary>
    Public Shared Function EnumDatabaseNames(PkgPath As String, PkgPassword As String) As DatabaseTargetName()
      Dim DbNames As List(Of DatabaseTargetName) = New List(Of DatabaseTargetName)
      Dim Pkg As PackageFile = New PackageFile(PkgPath, True, False, PkgPassword, CompressionType.Default)
      Dim DatabasesDS As DataSet = Nothing

      Try
        Pkg.ExtractFiles(Pkg.GetIndexesByFilename("Databases.xml"), PackageExtractionType.Overwrite, GetTemporaryFolder(), True)
      Finally
        ' The Finally block closes the package even if extraction throws. The extracted file is
        ' read only after the package is closed.
        Pkg.Close()
      End Try

      ' DatabasesDS is Nothing before this call, so the loop below depends on CreateDataSetFromXML
      ' assigning it. The path is a plain concatenation, so the temporary folder string must
      ' already end with a separator.
      CreateDataSetFromXML(DatabasesDS, GetTemporaryFolder() & "Databases.xml")

      For Each dbRow As DataRow In DatabasesDS.Tables(0).Rows
        ' CStr throws InvalidCastException on DBNull, so a row without a db_name stops the whole
        ' enumeration.
        DbNames.Add(New DatabaseTargetName(CStr(dbRow("db_name"))))
      Next

      Return DbNames.ToArray()
    End Function

    ''' <summary>
    ''' Same extract-then-read pattern as EnumDatabaseNames, but applied to DeploymentData.xml. The
    ''' package is opened explicitly with read-only file access.
    ''' </summary>
    Public Shared Function EnumDeploymentPackages(MetaDataPkgPathAndFileName As String, PkgPassword As String) As DeployDataInfo()
      Dim Packages As List(Of DeployDataInfo) = New List(Of DeployDataInfo)
      Dim Pkg As PackageFile = New PackageFile()
      Dim ddRow As DataRow
      Dim ddInfo As DeployDataInfo
      Dim DeployDS As DataSet = Nothing

      Pkg.FileOpenAccess = FileAccess.Read
      Pkg.Open(MetaDataPkgPathAndFileName, True, False, PkgPassword, CompressionType.Default)
      Try
        Pkg.ExtractFiles(Pkg.GetIndexesByFilename("DeploymentData.xml"), PackageExtractionType.Overwrite, GetTemporaryFolder(), True)
      Finally
        Pkg.Close()
      End Try

      CreateDataSetFromXML(DeployDS, GetTemporaryFolder() & "DeploymentData.xml")

      For Each ddRow In DeployDS.Tables(0).Rows
        ddInfo = New DeployDataInfo()
        ddInfo.Name = CStr(ddRow("dd_name"))
        ddInfo.Description = CStr(ddRow("dd_desc"))
        ddInfo.PrimaryKey = CInt(ddRow("dd_pk"))
        ' CType does not validate against the enum, so an unexpected dd_mergetype integer passes
        ' through as an undefined DBEDeploymentMergeType value.
        ddInfo.MergeType = CType(CInt(ddRow("dd_mergetype")), DBEDeploymentMergeType)
        Packages.Add(ddInfo)
      Next

      Return Packages.ToArray()
    End Function

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Runs every PostDb script, with no database filter. The started and completed events are
    ''' raised even when there are no scripts, but the progress reports appear only when at least
    ''' one script matches.
    ''' </summary>
    Private Sub ExecutePostProfileScripts()
      Dim ScriptsView As DataView

      OnPostDeployScriptExecutionStarted(Me, EventArgs.Empty)

      ' DefaultView is a single view per table, so setting RowFilter and Sort here overwrites
      ' whatever filter the previous script method left. That is why every script method sets both
      ' before use.
      ScriptsView = _ProfileScriptsDS.Tables(0).DefaultView
      ScriptsView.RowFilter = "sc_Type=" & CInt(DBEScriptType.PostDb).ToString
      ' Sorting is ascending, so scripts with sc_Priority values 10, 2 and 5 run in the order 2,
      ' 5, 10.
      ScriptsView.Sort = "sc_Priority"

      If ScriptsView.Count > 0 Then
        ProgressReport(DBEObjectType.ExecuteScripts, "Executing Post-Deployment Scripts", "Executing Post-Deployment Scripts", GetProgressPercent(True, 1))
        ExecuteProfileScripts(ScriptsView)
        ProgressReport(DBEObjectType.ExecuteScripts, "Executing Post-Deployment Scripts", "Executing Post-Deployment Scripts - Complete", GetProgressPercent(True, 1))
      End If

      OnPostDeployScriptExecutionCompleted(Me, EventArgs.Empty)
    End Sub

    Private Sub ExecutePreProfileScripts()
      Dim ScriptsView As DataView

      OnPreDeployScriptExecutionStarted(Me, EventArgs.Empty)

      ScriptsView = _ProfileScriptsDS.Tables(0).DefaultView
      ScriptsView.RowFilter = "sc_Type=" & CInt(DBEScriptType.PreDb).ToString
      ScriptsView.Sort = "sc_Priority"

      If ScriptsView.Count > 0 Then
        ProgressReport(DBEObjectType.ExecuteScripts, "Executing Pre-Deployment Scripts", "Executing Pre-Deployment Scripts", GetProgressPercent(True, 1))
        ExecuteProfileScripts(ScriptsView)
        ProgressReport(DBEObjectType.ExecuteScripts, "Executing Pre-Deployment Scripts", "Executing Pre-Deployment Scripts - Complete", GetProgressPercent(True, 1))
      End If

      OnPreDeployScriptExecutionCompleted(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Runs the PostTable scripts aimed at one database. It raises
    ''' OnPreAfterTableDeployScriptExecutionStarted before the scripts and
    ''' OnPostAfterTableDeployScriptExecutionStarted after them.
    ''' </summary>
    Private Sub ExecuteAfterTableDeployProfileScripts(dbInfo As DatabaseInfo)
      Dim ScriptsView As DataView

      OnPreAfterTableDeployScriptExecutionStarted(Me, EventArgs.Empty)

      ScriptsView = _ProfileScriptsDS.Tables(0).DefaultView
      ' Both conditions must hold. With a db_pk of 3, only PostTable rows whose sc_db_ToExecuteOn
      ' is 3 are kept.
      ScriptsView.RowFilter = "sc_Type=" & CInt(DBEScriptType.PostTable).ToString & " AND sc_db_ToExecuteOn=" & dbInfo.db_pk.ToString
      ScriptsView.Sort = "sc_Priority"

      If ScriptsView.Count > 0 Then
        ProgressReport(DBEObjectType.ExecuteScripts, "Executing Post Table Deployment Scripts", "Executing Post Table Deployment Scripts", GetProgressPercent(True, 1))
        ExecuteProfileScripts(ScriptsView)
        ProgressReport(DBEObjectType.ExecuteScripts, "Executing Post Table Deployment Scripts", "Executing Post Table Deployment Scripts - Complete", GetProgressPercent(True, 1))
      End If

      OnPostAfterTableDeployScriptExecutionStarted(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Overload of the parameterless pre-script runner that keeps only the PreDb scripts targeting
    ''' this database and names the database in the progress text.
    ''' </summary>
    Private Sub ExecutePreProfileScripts(dbInfo As DatabaseInfo)
      Dim ScriptsView As DataView

      OnPreDeployScriptExecutionStarted(Me, EventArgs.Empty)

      ScriptsView = _ProfileScriptsDS.Tables(0).DefaultView
      ScriptsView.RowFilter = "sc_Type=" & CInt(DBEScriptType.PreDb).ToString & " AND sc_db_ToExecuteOn=" & dbInfo.db_pk.ToString
      ScriptsView.Sort = "sc_Priority"

      If ScriptsView.Count > 0 Then
        ProgressReport(DBEObjectType.ExecuteScripts, "Executing Pre-Deployment Scripts on database [" & dbInfo.db_name & "]", "Executing Pre-Deployment Scripts", GetProgressPercent(True, 1))
        ExecuteProfileScripts(ScriptsView)
        ProgressReport(DBEObjectType.ExecuteScripts, "Executing Pre-Deployment Scripts on database [" & dbInfo.db_name & "]", "Executing Pre-Deployment Scripts - Complete", GetProgressPercent(True, 1))
      End If

      OnPreDeployScriptExecutionCompleted(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Runs the rows of the view in its current sort order. Each script's target database name is
    ''' resolved from its key, and the script is skipped without any report if the server has no
    ''' database with that name. Exceptions from each script are caught inside the loop and reported
    ''' through RaiseError with the script's description.
    ''' </summary>
    Private Sub ExecuteProfileScripts(scriptsToExecute As DataView)
      Dim scriptInfo As ScriptInfo

      For Each scriptRowView As DataRowView In scriptsToExecute
        scriptInfo = New ScriptInfo(scriptRowView.Row)
        Try
          Dim databaseName As String = FindDatabaseName(scriptInfo.sc_db_ToExecuteOn)
          If _SQLServer.Databases.Contains(databaseName) = True Then
            ' ChangeDatabase switches the shared connection's current database, and the switch
            ' persists after this method returns. Later commands on _Connection therefore run in
            ' whichever database the last script used.
            _Connection.ChangeDatabase(databaseName)
            Using sprocComm As SqlCommand = New SqlCommand(scriptInfo.sc_Sql, _Connection)
              ProgressReport(DBEObjectType.ExecuteScripts, "Executing Post-Deployment Scripts", "Executing: " & scriptInfo.sc_Description, GetProgressPercent(True, 1))
              ' In SqlClient, a CommandTimeout of 0 means no time limit, so a long script is never
              ' cut off by the client.
              sprocComm.CommandTimeout = 0
              sprocComm.ExecuteNonQuery()
            End Using
          End If
        Catch ex As Exception
          RaiseError("Error Executing Script", "An error occurred while executing the script '" & scriptInfo.sc_Description & "'", GetProgressPercent(False, 1), DBEObjectType.ExecuteScripts, ex)
        End Try
      Next

    End Sub

    Private Sub ExecuteResourceScript(resourceName As String, databaseName As String, ParamArray replacements() As String)
      Using resourceStream As Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream("VelmeNex.ZennoRia." & resourceName)
        Using reader As StreamReader = New StreamReader(resourceStream)
          Dim sql As String = reader.ReadToEnd
          For i As Integer = 0 To replacements.Length - 1 Step 2
            ' String.Replace is ordinal, case-sensitive and replaces every occurrence. Pairs are
            ' applied in sequence, so a later pair also sees text inserted by an earlier one.
            sql = sql.Replace(replacements(i), replacements(i + 1))
          Next

          _Connection.ChangeDatabase(databaseName)
          Using comm As SqlCommand = New SqlCommand(sql, _Connection)
            comm.CommandTimeout = 0
            ' The script is sent as a single batch on the shared connection, after it has been
            ' switched to databaseName, and runs with no timeout.
            comm.ExecuteNonQuery()
          End Using
        End Using
      End Using
    End Sub

    ''' <summary>
    ''' Finds the column's metadata row to learn its table, resolves that table by key, and then
    ''' delegates to the overload that takes a Table. A column with no metadata row is looked for
    ''' through its deletion history instead.
    ''' </summary>
    Private Function FindColumn(ColumnPK As Integer) As Column
      Dim TableParent As Table
      Dim ColumnData() As DataRow

      ColumnData = _FieldsDS.Tables(0).Select("fld_pk=" & ColumnPK.ToString)

      If ColumnData.Length > 0 Then
        Dim ColumnInfo As FieldInfo = New FieldInfo(ColumnData(0))
        TableParent = FindTable(ColumnInfo.fld_tbl_pk)
      Else
        Return FindDeletedObject(ColumnPK, DBEObjectType.Column)
      End If

      Return FindColumn(ColumnPK, TableParent)
    End Function

    ''' <summary>
    ''' Convenience overload: resolves the table from its key, which may pass through rename or
    ''' deletion history, before searching it for the column.
    ''' </summary>
    Private Function FindColumn(ColumnPK As Integer, TablePK As Integer) As Column
      Dim TableParent As Table = FindTable(TablePK)

      Return FindColumn(ColumnPK, TableParent)
    End Function

    ''' <summary>
    ''' Returns Nothing when the parent table could not be resolved. Otherwise it matches the column
    ''' by its current metadata name and falls back to rename history, or to deletion history when
    ''' the column has no metadata row.
    ''' </summary>
    Private Function FindColumn(ColumnPK As Integer, ColumnParent As Table) As Column
      Dim ColumnData() As DataRow
      Dim ColumnInfo As FieldInfo

      If ColumnParent Is Nothing Then
        Return Nothing
      End If

      ColumnData = _FieldsDS.Tables(0).Select("fld_pk=" & ColumnPK.ToString)

      If ColumnData.Length > 0 Then
        ColumnInfo = New FieldInfo(ColumnData(0))

        'If the column was renamed. Find it under it's original name as specified in the database deployment metadata
        If ColumnParent.Columns.Contains(ColumnInfo.fld_name) = True Then
          Return ColumnParent.Columns(ColumnInfo.fld_name)
        Else
          ' The rename lookup is given fld_tbl_pk from the metadata rather than ColumnParent, so
          ' it resolves the table again from its key.
          Return FindRenamedObject(ColumnPK, ColumnInfo.fld_tbl_pk, DBEObjectType.Column)
        End If
      End If

      Return FindDeletedObject(ColumnPK, DBEObjectType.Column)
    End Function

    ''' <summary>
    ''' Matches the database metadata row, maps its name through _DatabaseNames via the DatabaseInfo
    ''' constructor, and returns the live database with that name. It falls back to rename history
    ''' when that name is not on the server, and to deletion history when there is no metadata row.
    ''' </summary>
    Private Function FindDatabase(DatabasePK As Integer) As Database
      Dim DatabaseDataRows() As DataRow
      Dim DatabaseInfo As DatabaseInfo
      Dim Parent As Database = Nothing

      DatabaseDataRows = _DatabasesDS.Tables(0).Select("db_pk=" & DatabasePK.ToString)

      If DatabaseDataRows.Length > 0 Then
        DatabaseInfo = New DatabaseInfo(DatabaseDataRows(0), _DatabaseNames)

        If _SQLServer.Databases.Contains(DatabaseInfo.db_name) = True Then
          Parent = _SQLServer.Databases(DatabaseInfo.db_name)
        Else
          'Database may have been renamed
          Return FindRenamedObject(DatabasePK, 0, DBEObjectType.Database)
        End If
      Else
        Return FindDeletedObject(DatabasePK, DBEObjectType.Database)
      End If

      Return Parent
    End Function


    ''' <summary>
    ''' Linear scan of the database metadata. It returns the mapped name from _DatabaseNames for the
    ''' first row whose key matches. With no match it returns "master", so a script with an unknown
    ''' target key runs in master.
    ''' </summary>
    Private Function FindDatabaseName(dbPk As Integer) As String
      Dim dbInfo As DatabaseInfo

      For Each dbRow As DataRow In _DatabasesDS.Tables(0).Rows
        dbInfo = New DatabaseInfo(dbRow)
        If dbInfo.db_pk = dbPk Then
          Return _DatabaseNames(dbInfo.db_name)
        End If
      Next

      Return "master"
    End Function

    ''' <summary>
    ''' Uses only the first Deletion history row for this key and type, and looks the object up by
    ''' its recorded old name. Only tables, databases and columns are handled; any other type
    ''' returns Nothing.
    ''' </summary>
    Private Function FindDeletedObject(ObjectPK As Integer, ObjectType As DBEObjectType) As NamedSmoObject
      Dim histInfo As HistoryInfo
      Dim Dbh As Database
      Dim ObjName As String
      Dim SchemaName As String
      Dim DotParts() As String
      Dim Table As Table
      Dim data() As DataRow

      data = _HistoryDS.Tables(0).Select("dbh_typepk=" & ObjectPK.ToString & " AND dbh_historytype=" & CInt(DBEHistoryType.Deletion).ToString & " AND dbh_type=" & CInt(ObjectType).ToString)

      If data.Length > 0 Then
        histInfo = New HistoryInfo(data(0))

        Select Case ObjectType
          Case DBEObjectType.Table
            Dbh = FindDatabase(histInfo.dbh_typeparentpk)
            If Dbh Is Nothing Then
              Return Nothing
            End If

            ' The old name can be qualified by a schema. "sales.Orders" gives schema sales and
            ' table Orders, while "Orders" alone defaults to dbo.Orders. Any part after the second
            ' dot is ignored.
            DotParts = histInfo.dbh_oldname.Split(New Char() {"."c}, StringSplitOptions.RemoveEmptyEntries)
            If DotParts.Length > 1 Then
              SchemaName = DotParts(0)
              ObjName = DotParts(1)
            Else
              SchemaName = "dbo"
              ObjName = DotParts(0)
            End If

            If Dbh.Tables.Contains(ObjName, SchemaName) = True Then
              Return Dbh.Tables(ObjName, SchemaName)
            Else
              'Table may have been renamed
              Return FindRenamedObject(histInfo.dbh_typepk, histInfo.dbh_typeparentpk, DBEObjectType.Table)
            End If

          Case DBEObjectType.Database
            If _SQLServer.Databases.Contains(histInfo.dbh_oldname) = True Then
              Return _SQLServer.Databases(histInfo.dbh_oldname)
            Else
              'Database may have been renamed
              Return FindRenamedObject(histInfo.dbh_typepk, histInfo.dbh_typeparentpk, DBEObjectType.Database)
            End If

          Case DBEObjectType.Column
            ' The parent table is resolved by key, which may itself go through history, and a
            ' missing table yields Nothing.
            Table = FindTable(histInfo.dbh_typeparentpk)
            If Table IsNot Nothing Then
              If Table.Columns.Contains(histInfo.dbh_oldname) = True Then
                Return Table.Columns(histInfo.dbh_oldname)
              Else
                'Column may have been renamed
                Return FindRenamedObject(histInfo.dbh_typepk, histInfo.dbh_typeparentpk, DBEObjectType.Column)
              End If
            End If

        End Select
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' For the given key, tries every Rename history row's old name in row order and returns the
    ''' first one that exists on the server, or Nothing. Table and column lookups are also
    ''' restricted to history rows with the given parent key, while database lookups ignore
    ''' ParentPK.
    ''' </summary>
    Private Function FindRenamedObject(ObjectPK As Integer, ParentPK As Integer, ObjectType As DBEObjectType) As NamedSmoObject
      Dim data() As DataRow
      Dim histInfo As HistoryInfo
      Dim Dbh As Database
      Dim Table As Table
      Dim DotParts() As String
      Dim SchemaName As String
      Dim TblName As String

      Select Case ObjectType
        Case DBEObjectType.Database
          data = _HistoryDS.Tables(0).Select("dbh_typepk=" & ObjectPK.ToString & " AND dbh_historytype=" & CInt(DBEHistoryType.Rename).ToString & " AND dbh_type=" & CInt(DBEObjectType.Database).ToString)

          For Each dataRow As DataRow In data
            histInfo = New HistoryInfo(dataRow)
            If _SQLServer.Databases.Contains(histInfo.dbh_oldname) = True Then
              Return _SQLServer.Databases(histInfo.dbh_oldname)
            End If
          Next

        Case DBEObjectType.Table
          ' The owning database is resolved first. If it cannot be found, the table's rename
          ' history is never consulted.
          Dbh = FindDatabase(ParentPK)
          If Dbh IsNot Nothing Then
            data = _HistoryDS.Tables(0).Select("dbh_typepk=" & ObjectPK.ToString & " AND dbh_historytype=" & CInt(DBEHistoryType.Rename).ToString & " AND dbh_type=" & CInt(DBEObjectType.Table).ToString & " AND dbh_typeparentpk=" & ParentPK.ToString)

            For Each dataRow As DataRow In data
              histInfo = New HistoryInfo(dataRow)

              ' Splits an old name such as "sales.Orders" the same way as the deletion lookup,
              ' with dbo as the default schema.
              DotParts = histInfo.dbh_oldname.Split(New Char() {"."c}, StringSplitOptions.RemoveEmptyEntries)
              If DotParts.Length > 1 Then
                SchemaName = DotParts(0)
                TblName = DotParts(1)
              Else
                SchemaName = "dbo"
                TblName = DotParts(0)
              End If

              If Dbh.Tables.Contains(TblName, SchemaName) = True Then
                Return Dbh.Tables(TblName, SchemaName)
              End If
            Next
          End If


        Case DBEObjectType.Column
          Table = FindTable(ParentPK)
          If Table IsNot Nothing Then
            data = _HistoryDS.Tables(0).Select("dbh_typepk=" & ObjectPK.ToString & " AND dbh_historytype=" & CInt(DBEHistoryType.Rename).ToString & " AND dbh_type=" & CInt(DBEObjectType.Column).ToString & " AND dbh_typeparentpk=" & ParentPK.ToString)

            For Each dataRow As DataRow In data
              histInfo = New HistoryInfo(dataRow)

              If Table.Columns.Contains(histInfo.dbh_oldname) = True Then
                Return Table.Columns(histInfo.dbh_oldname)
              End If
            Next
          End If

      End Select

      Return Nothing
    End Function

    ''' <summary>
    ''' A table with a metadata row is resolved through its owning database key by the two-argument
    ''' overload. A table without one is searched for in its deletion history.
    ''' </summary>
    Private Function FindTable(TablePK As Integer) As Table
      Dim tblData() As DataRow
      Dim tblInfo As TableInfo

      tblData = _TablesDS.Tables(0).Select("tbl_pk=" & TablePK.ToString)

      If tblData.Length > 0 Then
        tblInfo = New TableInfo(tblData(0))
        Return FindTable(TablePK, tblInfo.tbl_db_pk)
      Else
        Return FindDeletedObject(TablePK, DBEObjectType.Table)
      End If

    End Function

#End Region

  End Class

End Namespace
