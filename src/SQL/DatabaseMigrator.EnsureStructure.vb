' Brings the databases on a SQL Server instance into line with a profile held in in-memory
' DataSets, using SMO objects and the shared _Connection. EnsureDatabases drives the pass in a
' fixed order for each profile database: find or create it, then collation and broker, filegroups,
' tables, dropping leftover filegroups, indexes, foreign keys and triggers, then it drops and
' redeploys views, procedures and UDFs, assemblies and view indexes. Each Ensure step lists the
' profile rows for a parent, drops live objects the profile lacks, alters or recreates those that
' fail verification, and creates the missing ones. Deletion rows in the history table drive the
' removal of dropped tables and databases, and progress is reported through shared helpers
' throughout.
#Region "Namespaces..."

Option Explicit On
Option Strict On

Imports Microsoft.Data.SqlClient
Imports VelmeNex.ZennoRia.DBEngine.SQL
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Data
Imports System.IO
Imports System.Collections.Specialized
Imports System.Text
Imports VelmeNex.ZennoRia.DBEngine.SQL.DatabaseObjectInfo
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo.Broker
Imports Microsoft.SqlServer.Management.Smo.Extended
Imports Microsoft.SqlServer.Management.Smo.Mail

#End Region

Namespace SQL
    Partial Public Class DatabaseMigrator
        Implements IDisposable

#Region "Fields..."

#End Region

#Region "Smo Object Management Methods..."

        ''' <summary>
        ''' Drops any droppable SMO object and reports the result through DropSucceeded or
        ''' DropFailed with GetProgressPercent(True, 1). An exception is reported and then
        ''' swallowed, so callers looping over many objects go on with the next one.
        ''' </summary>
        Private Sub DropSmoObject(ByVal ObjectToDrop As IDroppable, ByVal ObjectName As String, ByVal ObjectType As DBEObjectType)
            Try
                'Special case to ignore Constraint-based unique constraints within
                'table indexes. They will be dropped automatically when the
                'Constraint is dropped.
                If ObjectType = DBEObjectType.Index AndAlso CType(ObjectToDrop, Index).Name.StartsWith("UQ__CST_", StringComparison.OrdinalIgnoreCase) Then
                    ' Leaves without calling DropSucceeded, so a skipped UQ__CST_ index produces
                    ' no progress report at all.
                    Exit Sub
                End If

                ObjectToDrop.Drop()
                ' Reached only when Drop returned without throwing.
                DropSucceeded(ObjectType, ObjectName, GetProgressPercent(True, 1))
            Catch ex As Exception
                DropFailed(ObjectType, ObjectName, GetProgressPercent(True, 1), ex)
            End Try
        End Sub

#End Region

#Region "CLR Methods..."

        ''' <summary>
        ''' Drops every filegroup on the database that has no profile row for this database. The
        ''' first loop only collects, so the drops in the second loop do not change
        ''' FgParent.FileGroups while it is being enumerated. EnsureDatabases calls this after
        ''' EnsureTables, which first moves each profiled existing table onto its profile filegroup.
        ''' </summary>
        Private Sub DropUnneededFileGroups(ByVal FgParent As Database, ByVal DbInfo As DatabaseInfo)
            Dim FgToRemove As New List(Of FileGroup)

            For Each fileGroup As FileGroup In FgParent.FileGroups
                ' For db_pk 3 and a live filegroup named DATA2 the filter reads fg_db_pk=3 AND
                ' fg_name='DATA2'; zero matching rows marks DATA2 for removal.
                If _FileGroupsDS.Tables(0).Select("fg_db_pk=" & DbInfo.db_pk.ToString & " AND fg_name='" & fileGroup.Name & "'").Length = 0 Then
                    FgToRemove.Add(fileGroup)
                End If
            Next

            For Each fileGroup As FileGroup In FgToRemove
                DropSmoObject(fileGroup, fileGroup.Name, DBEObjectType.FileGroup)
            Next
        End Sub

#End Region

#Region "Assembly Methods..."

        ''' <summary>
        ''' Builds a single batch that drops every CLR wrapper object GetClrWrappersForAssembly
        ''' returns for the assembly and runs it on the shared connection. A failure is passed to
        ''' RaiseError and not rethrown, so EnsureAssemblies still goes on to drop the assembly
        ''' itself.
        ''' </summary>
        Private Sub DropClrWrappersForAssembly(ByVal dbName As String, ByVal assemblyName As String)
            Dim sb As New StringBuilder(4096)
            Dim wrappers As DataTable
            Dim cmd As New SqlCommand()

            wrappers = GetClrWrappersForAssembly(dbName, assemblyName)

            sb.Append("USE [")
            ' A Nothing name becomes an empty string, and each ] is doubled so the name stays
            ' inside its brackets; a database named a]b is written as [a]]b].
            sb.Append(If(dbName, String.Empty).Replace("]", "]]"))
            sb.Append("] ")

            For Each row As DataRow In wrappers.Rows
                ' The codes are the sys.objects types of CLR objects: AF aggregate, PC procedure,
                ' FS and FT scalar and table-valued functions, TA trigger; TY selects DROP TYPE.
                Select Case CStr(row("Type"))
                    Case "AF"
                        sb.Append("DROP AGGREGATE [")
                    Case "PC"
                        sb.Append("DROP PROCEDURE [")
                    Case "FS", "FT"
                        sb.Append("DROP FUNCTION [")
                    Case "TA"
                        sb.Append("DROP TRIGGER [")
                    Case "TY"
                        sb.Append("DROP TYPE [")
                End Select

                ' For schema dbo and name Concat on an AF row the batch gains DROP AGGREGATE
                ' [dbo].[Concat]; with both parts bracket-escaped like the database name.
                sb.Append(CStr(row("SchemaName")).Replace("]", "]]"))
                sb.Append("].[")
                sb.Append(CStr(row("Name")).Replace("]", "]]"))
                sb.Append("];")
            Next

            ' A USE inside a batch changes the session's database, so ending with master leaves
            ' the shared connection in master for the commands that follow.
            sb.Append("USE [master]")

            cmd.CommandText = sb.ToString()
            cmd.Connection = _Connection

            Try
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                RaiseError("Error CLR Wrappers", "An error occurred while dropping CLR wrappers procedures while verifying assemblies.", GetProgressPercent(False, 1), DBEObjectType.UserDefinedFunction, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Switches the shared connection to dbName before the unqualified DROP FUNCTION, so the
        ''' connection stays in that database afterwards. Nothing is caught here, so a failure
        ''' reaches the caller.
        ''' </summary>
        Private Sub DropGetObjectPrioritiesFunction(ByVal dbName As String)
            _Connection.ChangeDatabase(dbName)
            Dim cmd As New SqlCommand("DROP FUNCTION GetObjectPriorities", _Connection)

            cmd.ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' Works in two passes over this database's assembly rows. The first pass, in descending
        ''' as_Rank, drops each assembly already on the server after its CLR wrappers; the second,
        ''' in ascending rank, creates every profiled assembly and runs its post-deploy batches.
        ''' Drops therefore run in the reverse of the creation order.
        ''' </summary>
        Private Sub EnsureAssemblies(ByVal Db As Database, ByVal DbInfo As DatabaseInfo)
            Dim dv As DataView = _AssembliesDS.Tables(0).DefaultView
            ' RowFilter and Sort are set on the table's shared DefaultView, so they remain set on
            ' _AssembliesDS.Tables(0) after this method returns.
            dv.RowFilter = "as_db_pk=" & DbInfo.db_pk.ToString
            dv.Sort = "as_Rank DESC"

            For Each drv As DataRowView In dv
                Dim ai As New AssemblyInfo(drv.Row)
                ' The SMO assembly name is the file name of as_assemblypath without its extension;
                ' lib\Foo.Utils.dll gives Foo.Utils.
                Dim assemblyName As String = System.IO.Path.GetFileNameWithoutExtension(ai.as_assemblypath)

                ' Drop the existing assembly and its dependents, if present...
                If Db.Assemblies.Contains(assemblyName) Then
                    Dim sqlAssembly As SqlAssembly = Db.Assemblies(assemblyName)

                    ' SQL Server refuses to drop an assembly that objects still reference, so its
                    ' wrappers go first.
                    DropClrWrappersForAssembly(DbInfo.db_name, assemblyName)

                    DropSmoObject(sqlAssembly, assemblyName, DBEObjectType.Assembly)
                End If
            Next

            dv.Sort = "as_Rank"

            ' (Re)create the assembly and any post-deployment aggregates...
            For Each drv As DataRowView In dv
                Dim ai As New AssemblyInfo(drv.Row)
                ' The same SqlCommand object is reused below for each post-deploy batch, so those
                ' batches run on the connection this command carries.
                Dim sqlCommand As SqlCommand = CreateSmoAssemblyCommand(Db, ai)
                sqlCommand.ExecuteNonQuery()

                Dim postDeployScript() As String
                postDeployScript = SplitBatchOnGo(ai.as_PostDeployScript)
                For Each ppCommand As String In postDeployScript
                    ' Each GO-separated batch is sent on its own after a USE of its own, so it runs
                    ' in this database whatever the connection's current database is, and a CREATE
                    ' PROCEDURE, FUNCTION or TRIGGER stays first in its batch.
                    sqlCommand.CommandText = "USE [" & Db.Name.Replace("]", "]]") & "];"
                    sqlCommand.ExecuteNonQuery()
                    sqlCommand.CommandText = ppCommand
                    sqlCommand.ExecuteNonQuery()
                Next

                ' Progress moves once per assembly, however many post-deploy batches it has.
                IncrementProgress()
            Next
        End Sub

#End Region

#Region "Database Methods..."

        ''' <summary>
        ''' Compares the profile collation with the current one from GetDatabaseCollation, ignoring
        ''' case. Only when the current collation is known and differs does it run the three
        ''' resource scripts, in order: one in the database, the ALTER DATABASE from master, then
        ''' one back in the database. For profile Latin1_General_CI_AS against current
        ''' SQL_Latin1_General_CP1_CI_AS all three run; an empty current collation skips them.
        ''' </summary>
        Private Sub EnsureDatabaseCollation(ByVal db As Database, ByVal dbInfo As DatabaseInfo)
            Dim dbCollation As String = GetDatabaseCollation(dbInfo)

            If Not String.IsNullOrEmpty(dbCollation) AndAlso Not dbInfo.db_collation.Equals(dbCollation, StringComparison.OrdinalIgnoreCase) Then
                ExecuteResourceScript("ChangeCollation_DropObjects.sql", dbInfo.db_name, New String() {})
                ' The string array alternates placeholder and value, so $dbName$ is replaced by
                ' the database name and $collation$ by the profile collation.
                ExecuteResourceScript("ChangeCollation_AlterDatabase.sql", "master", New String() {"$dbName$", dbInfo.db_name, "$collation$", dbInfo.db_collation})
                ExecuteResourceScript("ChangeCollation_AlterTables.sql", dbInfo.db_name, New String() {})
            End If
        End Sub

        ''' <summary>
        ''' Runs the whole structure pass: pre-profile scripts on master, one deployment per profile
        ''' database row, removal of databases recorded as deleted, post-profile scripts, and
        ''' finally RaiseBuildComplete.
        ''' </summary>
        Private Sub EnsureDatabases()
            'Execute the pre-profile scripts on the master database
            If Not _SkipPreDeploymentScripts Then
                ExecutePreProfileScripts()
            End If

            'Ensure the databases
            For Each row As DataRow In _DatabasesDS.Tables(0).Rows
                Dim createdDatabase As Boolean = False
                Dim dbInfo As New DatabaseInfo(row, _DatabaseNames)

                ProgressReport(DBEObjectType.Database, "Deploying Meta-Data Structure", "Deploying meta-data for database '" & dbInfo.db_name & "'", GetProgressPercent(False, 1))
                ' The database is looked up by its profile key, not by name, so a database renamed
                ' on the server is still found and renamed back to the profile name below.
                Dim db As Database = FindDatabase(dbInfo.db_pk)

                If db IsNot Nothing Then
                    db.Refresh()

                    ' String.Equals with no comparison argument is ordinal, so a name differing
                    ' only in case also triggers a rename.
                    If Not db.Name.Equals(dbInfo.db_name) Then
                        RenameSmoObject(db, dbInfo.db_name, db.Name, dbInfo.db_pk, DBEObjectType.Database)
                    End If
                Else
                    'Database was not found, so it must be created
                    db = CreateSmoDatabase(dbInfo)
                    CreateSmoObject(db, dbInfo.db_name, DBEObjectType.Database)
                    createdDatabase = True
                End If

                ' The block runs only when SMO reports the database as Existing. If creation did
                ' not take effect, every step for this database is skipped, but IncrementProgress
                ' below still runs.
                If db.State = SqlSmoState.Existing Then
                    ' With _DeploySprocsViewsUdfsOnly set, collation, broker, filegroups, tables,
                    ' indexes, foreign keys and triggers are left alone; views, procedures, UDFs,
                    ' assemblies and view indexes are still redeployed.
                    If Not _DeploySprocsViewsUdfsOnly Then
                        'Need to fix the Database Collation
                        If Not String.IsNullOrEmpty(dbInfo.db_collation) Then
                            ProgressReport(DBEObjectType.Database, "Ensuring database collation", "Ensuring database collation is set to '" & dbInfo.db_collation & "'", GetProgressPercent(False, 1))
                            EnsureDatabaseCollation(db, dbInfo)
                            ProgressReport(DBEObjectType.DatabaseBackgroundThread, "Ensuring database collation complete", "Database collation set", GetProgressPercent(False, 1))
                        End If

                        'Enable the broker if necessary
                        If dbInfo.db_enablebroker Then
                            Try
                                ' The name is bracket-escaped as elsewhere; a failure is reported
                                ' and deployment of the database continues.
                                db.ExecuteNonQuery("ALTER DATABASE [" & db.Name.Replace("]", "]]") & "] SET ENABLE_BROKER")
                            Catch ex As Exception
                                RaiseError("Error Deploying", "The broker service could not be enabled.", GetProgressPercent(False, 1), DBEObjectType.Database, ex)
                            End Try
                        End If

                        ProgressReport(DBEObjectType.DatabaseBackgroundThread, "Ensuring Filegroups for '" & dbInfo.db_name & "'", "Ensuring Filegroups exist on database '" & dbInfo.db_name & "'", GetProgressPercent(False, 1))
                        ' Filegroups come before tables so that tables can be created on or moved
                        ' to them.
                        EnsureFileGroups(db, dbInfo)
                        ProgressReport(DBEObjectType.DatabaseBackgroundThread, "Ensuring Filegroups Complete", "Filegroup verification complete.", GetProgressPercent(True, 1))

                        ProgressReport(DBEObjectType.Table, "Ensuring Tables for '" & dbInfo.db_name & "'", "Ensuring Tables exist on database '" & dbInfo.db_name & "'", GetProgressPercent(False, 1))
                        EnsureTables(db, dbInfo)
                        ProgressReport(DBEObjectType.Table, "Ensuring Tables Complete", "Table verification complete.", GetProgressPercent(True, 1))

                        ProgressReport(DBEObjectType.DatabaseBackgroundThread, "Dropping unneeded filegroups for '" & dbInfo.db_name & "'", "Dropping unneeded filegroups for '" & dbInfo.db_name & "'", GetProgressPercent(False, 1))
                        DropUnneededFileGroups(db, dbInfo)
                        ProgressReport(DBEObjectType.DatabaseBackgroundThread, "Filegroups dropped", "Unneeded filegroups dropped on database '" & dbInfo.db_name & "'", GetProgressPercent(True, 1))

                        ProgressReport(DBEObjectType.Index, "Ensuring Indexes for '" & dbInfo.db_name & "'", "Ensuring Indexes exist on database '" & dbInfo.db_name & "'", GetProgressPercent(False, 1))
                        ' Indexes are ensured after tables exist under their profile names, since
                        ' EnsureIndexes looks tables up by name and schema.
                        EnsureIndexes(db, dbInfo)
                        ProgressReport(DBEObjectType.Index, "Ensuring Indexes Complete", "Index verification complete.", GetProgressPercent(True, 1))

                        ProgressReport(DBEObjectType.ForeignKey, "Ensuring Foreign Keys for '" & dbInfo.db_name & "'", "Ensuring Foreign Keys exist on database '" & dbInfo.db_name & "'", GetProgressPercent(False, 1))
                        ' Foreign keys come after indexes because a foreign key needs a primary
                        ' key or unique index on the referenced columns to exist.
                        EnsureRelationships(db, dbInfo)
                        ProgressReport(DBEObjectType.ForeignKey, "Ensuring Foreign Keys Complete", "Foreign Key verification complete.", GetProgressPercent(True, 1))

                        ProgressReport(DBEObjectType.Trigger, "Ensuring Triggers for '" & dbInfo.db_name & "'", "Ensuring Triggers exist on database '" & dbInfo.db_name & "'", GetProgressPercent(False, 1))
                        EnsureTriggers(db, dbInfo)
                        ProgressReport(DBEObjectType.Trigger, "Ensuring Triggers Complete", "Trigger verification complete.", GetProgressPercent(True, 1))

                        If createdDatabase AndAlso Not _SkipPreDeploymentScripts Then
                            ' Per-database pre-profile scripts run only for a database created in
                            ' this pass, after its structure exists, unless they are skipped.
                            ExecutePreProfileScripts(dbInfo)
                        End If
                    End If

                    ProgressReport(DBEObjectType.View, "Cleaning Views, Stored Procedures, and UDFs for '" & dbInfo.db_name & "'", "Cleaning Views, Stored Procedures, and UDFs for '" & dbInfo.db_name & "'", GetProgressPercent(False, 1))
                    ' Deployed views, procedures and UDFs are dropped before assemblies are
                    ' dropped and recreated, and are only redeployed afterwards; view indexes
                    ' follow last because they need the views.
                    DropAllDeployedViewsSprocsAndUdfs(dbInfo)
                    ExecuteAfterTableDeployProfileScripts(dbInfo)

                    ' Assemblies are handled only when IsSqlServer2005 returns True.
                    If IsSqlServer2005() Then
                        ProgressReport(DBEObjectType.Assembly, "Ensuring Assemblies for '" & dbInfo.db_name & "'", "Ensuring Assemblies exist on database '" & dbInfo.db_name & "'", GetProgressPercent(False, 1))
                        EnsureAssemblies(db, dbInfo)
                        ProgressReport(DBEObjectType.Assembly, "Ensuring Assemblies Complete", "Assembly verification complete.", GetProgressPercent(True, 1))
                    End If

                    ProgressReport(DBEObjectType.View, "Ensuring Views, Stored Procedures, and UDFs for '" & dbInfo.db_name & "'", "Ensuring Views, Stored Procedures, and UDFs exist on database '" & dbInfo.db_name & "'", GetProgressPercent(False, 1))
                    EnsureViewsSprocsUdfs(db, dbInfo)
                    ProgressReport(DBEObjectType.View, "Ensuring Views, Stored Procedures, and UDFs Complete", "View, Stored Procedure, and UDF verification complete.", GetProgressPercent(True, 1))

                    ProgressReport(DBEObjectType.Index, "Ensuring View Indexes for '" & dbInfo.db_name & "'", "Ensuring Indexes exist on database '" & dbInfo.db_name & "'", GetProgressPercent(False, 1))
                    EnsureViewIndexes(db, dbInfo)
                    ProgressReport(DBEObjectType.Index, "Ensuring View Indexes Complete", "Index verification complete.", GetProgressPercent(True, 1))

                    'Set deployed flag for db.
                    If Not AreExtendedPropertiesDeployed(dbInfo) Then
                        SetPropertiesDeployedFlagOnDatabase(dbInfo.db_name)
                    End If
                End If

                ' Progress moves once per database row, whether or not its block above ran.
                IncrementProgress()
            Next

            'Remove any databases deleted.
            Dim deletedDatabases() As DataRow = _HistoryDS.Tables(0).Select("dbh_historytype=" & CInt(DBEHistoryType.Deletion).ToString & " AND dbh_type=" & CInt(DBEObjectType.Database).ToString)
            For Each drHistory As DataRow In deletedDatabases
                Dim hiHistory As New HistoryInfo(drHistory)

                Dim objDB As Database = FindDatabase(hiHistory.dbh_typepk)
                If objDB IsNot Nothing Then
                    DropSmoObject(objDB, objDB.Name, DBEObjectType.Database)
                End If
            Next

            ' 100 percent is reported before the post-profile scripts run and before
            ' RaiseBuildComplete.
            ProgressReport(DBEObjectType.Database, "Database Deployment Complete", "Finished verifying databases on server.", 100)

            'Execute the post-profile scripts on the master database
            If Not _SkipPostDeploymentScripts Then
                ExecutePostProfileScripts()
            End If

            RaiseBuildComplete()
        End Sub

#End Region

#Region "CLR Methods..."

        ''' <summary>
        ''' For each profile filegroup of this database it creates a missing filegroup or refreshes
        ''' the existing one and alters it when VerifyFileGroup returns False, then makes it the
        ''' default filegroup if the profile asks for that.
        ''' </summary>
        Private Sub EnsureFileGroups(ByVal FgParent As Database, ByVal DbInfo As DatabaseInfo)
            For Each FgRow As DataRow In _FileGroupsDS.Tables(0).Select("fg_db_pk=" & DbInfo.db_pk)
                Dim fileGroup As Microsoft.SqlServer.Management.Smo.FileGroup
                Dim fgInfo As New FileGroupInfo(FgRow)

                If Not FgParent.FileGroups.Contains(fgInfo.fg_name) Then
                    fileGroup = CreateSmoFileGroup(FgParent, fgInfo, DbInfo)
                    CreateSmoObject(fileGroup, fgInfo.fg_name, DBEObjectType.DatabaseBackgroundThread)
                Else
                    fileGroup = FgParent.FileGroups(fgInfo.fg_name)
                    fileGroup.Refresh()

                    If Not VerifyFileGroup(fileGroup, fgInfo, DbInfo) Then

                        AlterSmoObject(fileGroup, fgInfo.fg_name, DBEObjectType.DatabaseBackgroundThread)
                    End If
                End If

                ' The comparison ignores case, so with fg_default set and a current default of
                ' primary, a profile name PRIMARY does not call SetDefaultFileGroup while DATA2
                ' does.
                If fgInfo.fg_default AndAlso Not FgParent.DefaultFileGroup.Equals(fgInfo.fg_name, StringComparison.OrdinalIgnoreCase) Then
                    FgParent.SetDefaultFileGroup(fgInfo.fg_name)
                End If

                IncrementProgress()
            Next
        End Sub

        ''' <summary>
        ''' Looks up each profile table by name and schema and hands it to the per-table overload; a
        ''' table that cannot be found is reported through RaiseError and the remaining tables are
        ''' still processed.
        ''' </summary>
        Private Sub EnsureIndexes(ByVal Db As Database, ByVal DbInfo As DatabaseInfo)
            'Go through and verify the tables in the db
            For Each dr As DataRow In _TablesDS.Tables(0).Select("tbl_db_pk=" & DbInfo.db_pk.ToString)
                Dim tbl As Table
                Dim ti As New TableInfo(dr)

                tbl = Db.Tables(ti.tbl_name, ti.tbl_schema)
                If tbl IsNot Nothing Then
                    tbl.Refresh()
                    EnsureIndexes(tbl, ti)
                Else
                    RaiseError("Table Not Found", "Indexes for table '" & ti.tbl_name & "' could not be verified because the table could not be found on database '" & DbInfo.db_name & "'", GetProgressPercent(False, 1), DBEObjectType.Table, Nothing)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Works in three steps: collect the profile index names for this table, drop every live
        ''' index whose name is not among them, then verify or create each profile index.
        ''' List.Contains is ordinal, so a live index named pk_Orders is dropped when the profile
        ''' holds PK_Orders, and PK_Orders is then created.
        ''' </summary>
        Private Sub EnsureIndexes(ByVal IdxParent As Table, ByVal TblInfo As TableInfo)
            Dim idx As Index
            Dim idxInfo As IndexInfo

            'Create a comparable list of index names
            Dim indexes As New List(Of String)
            Dim indexesToDrop As New List(Of Index)

            'Verify indexes are up to date and re-create as necessary
            IdxParent.Indexes.Refresh()

            'Create a comparable list of index names
            For Each dr As DataRow In _IndexesDS.Tables(0).Select("idx_tbl_pk=" & TblInfo.tbl_pk.ToString)
                Dim ii As New IndexInfo(dr)

                indexes.Add(ii.idx_name)
            Next

            'Find out which indexes need to be dropped
            For Each idx In IdxParent.Indexes
                If Not indexes.Contains(idx.Name) Then
                    indexesToDrop.Add(idx)
                End If
            Next

            'Drop all indexes not on the profile
            For Each idx In indexesToDrop
                ' DropSmoObject returns without dropping any index whose name starts with
                ' UQ__CST_, so those stay even when the profile does not list them.
                DropSmoObject(idx, idx.Name, DBEObjectType.Index)
            Next

            For Each dr As DataRow In _IndexesDS.Tables(0).Select("idx_tbl_pk=" & TblInfo.tbl_pk.ToString)
                idxInfo = New IndexInfo(dr)

                If IdxParent.Indexes.Contains(idxInfo.idx_name) Then
                    idx = IdxParent.Indexes(idxInfo.idx_name)

                    ' AlterSmoObject is asked to apply the index only when VerifyIndex reports a
                    ' mismatch.
                    If Not VerifyIndex(idx, IdxParent, idxInfo) Then
                        AlterSmoObject(idx, idxInfo.idx_name, DBEObjectType.Index)
                    End If
                Else
                    'Create the index
                    idx = CreateSmoIndex(IdxParent, idxInfo)
                    CreateSmoObject(idx, idxInfo.idx_name, DBEObjectType.Index)
                End If

                IncrementProgress()
            Next
        End Sub

#End Region

#Region "Deployment Methods..."

#Region "CLR Methods..."

        ''' <summary>
        ''' Same walk as the database-level EnsureIndexes, but foreign keys are checked without
        ''' refreshing the table first.
        ''' </summary>
        Private Sub EnsureRelationships(ByVal Db As Database, ByVal DbInfo As DatabaseInfo)
            'Go through and verify the tables in the db
            For Each dr As DataRow In _TablesDS.Tables(0).Select("tbl_db_pk=" & DbInfo.db_pk.ToString)
                Dim tbl As Table
                Dim ti As New TableInfo(dr)

                tbl = Db.Tables(ti.tbl_name, ti.tbl_schema)
                If tbl IsNot Nothing Then
                    EnsureRelationships(tbl, ti)
                Else
                    RaiseError("Table Not Found", "Foreign Keys for table '" & ti.tbl_name & "' could not be verified because the table could not be found on database '" & DbInfo.db_name & "'", GetProgressPercent(False, 1), DBEObjectType.ForeignKey, Nothing)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Takes the relationship rows whose rl_foreignkeytable is this table, so only keys owned
        ''' by this table are compared. Live keys missing from the profile are dropped first; a key
        ''' that fails VerifyRelationship is dropped and created again from its profile row rather
        ''' than altered; a missing key is created.
        ''' </summary>
        Private Sub EnsureRelationships(ByVal KeyParent As Table, ByVal TblInfo As TableInfo)
            Dim fk As ForeignKey
            Dim ri As RelationshipInfo

            'Create a comparable list of foreign key names
            Dim keys As New List(Of String)
            Dim keysToDrop As New List(Of ForeignKey)

            'Create a comparable list of foreign key names
            For Each dr As DataRow In _RelationshipsDS.Tables(0).Select("rl_foreignkeytable=" & TblInfo.tbl_pk.ToString)
                Dim keyInfo As New RelationshipInfo(dr)

                keys.Add(keyInfo.rl_name)
            Next

            'Find out which foreign keys need to be dropped
            For Each fk In KeyParent.ForeignKeys
                If Not keys.Contains(fk.Name) Then
                    keysToDrop.Add(fk)
                End If
            Next

            'Drop all foreign keys not on the profile
            For Each fk In keysToDrop
                DropSmoObject(fk, fk.Name, DBEObjectType.ForeignKey)
            Next

            'Go through and verify the foreign keys
            For Each dr As DataRow In _RelationshipsDS.Tables(0).Select("rl_foreignkeytable=" & TblInfo.tbl_pk.ToString)
                ri = New RelationshipInfo(dr)

                If KeyParent.ForeignKeys.Contains(ri.rl_name) Then
                    fk = KeyParent.ForeignKeys(ri.rl_name)

                    If Not VerifyRelationship(fk, ri) Then
                        DropSmoObject(fk, ri.rl_name, DBEObjectType.ForeignKey)
                        CreateSmoObject(CreateSmoForeignKey(KeyParent, ri), ri.rl_name, DBEObjectType.ForeignKey)
                    End If
                Else
                    fk = CreateSmoForeignKey(KeyParent, ri)
                    CreateSmoObject(fk, ri.rl_name, DBEObjectType.ForeignKey)
                End If

                IncrementProgress()
            Next
        End Sub

        ''' <summary>
        ''' Finds each profile table by key through FindTable, so renamed tables are still matched.
        ''' Missing tables are created, with their schema first; existing ones are renamed to the
        ''' profile name, verified, altered along with any queued scripts, and moved to their
        ''' profile filegroup. Tables recorded as deleted for this database are dropped at the end.
        ''' </summary>
        Private Sub EnsureTables(ByVal TblParent As Database, ByVal DbInfo As DatabaseInfo)
            'Go through and verify the tables in the db
            For Each dr As DataRow In _TablesDS.Tables(0).Select("tbl_db_pk=" & DbInfo.db_pk.ToString)
                Dim ti As New TableInfo(dr)
                Dim tbl As Table = FindTable(ti.tbl_pk, TblParent)

                If tbl Is Nothing Then
                    'Table was not found, so it must be created
                    'Ensure that the schema exists first
                    If IsSqlServer2005() AndAlso Not TblParent.Schemas.Contains(ti.tbl_schema) Then
                        Dim schema As New Schema(TblParent, ti.tbl_schema)
                        CreateSmoObject(schema, ti.tbl_schema, DBEObjectType.Schema)
                    End If

                    tbl = CreateSmoTable(TblParent, ti, False)
                    CreateSmoObject(tbl, ti.tbl_name, DBEObjectType.Table)
                Else
                    tbl.Refresh()

                    'Check for a table rename.
                    If Not tbl.Name.Equals(ti.tbl_name) Then
                        RenameSmoObject(tbl, ti.tbl_name, tbl.Name, ti.tbl_pk, DBEObjectType.Table)
                    End If

                    ' Checked again because RenameSmoObject may not have renamed the table; the
                    ' error is reported and verification continues with the table under its
                    ' current name.
                    If Not tbl.Name.Equals(ti.tbl_name) Then
                        RaiseError("Table Not Renamed", "Verification for table '" & ti.tbl_name & "' could not be completed because renaming the object failed.", GetProgressPercent(False, 1), DBEObjectType.Table, Nothing)
                    End If

                    'Clear the script collection
                    _ScriptsToExecute.Clear()

                    ' _ScriptsToExecute is shared by the class and was cleared just above, so the
                    ' loop below runs only scripts queued from this point on for this table.
                    If Not VerifyTable(tbl, ti) Then
                        'Table is not correct, so it must be fixed
                        PrepareTableForAlter(tbl)
                        AlterSmoObject(tbl, ti.tbl_name, DBEObjectType.Table)

                        'Execute the extra table scripts after the initial deployment
                        Dim sc As StringEnumerator
                        Dim script As String
                        sc = _ScriptsToExecute.GetEnumerator()
                        ' Each queued script runs against the table's database on its own, and an
                        ' exception from one is reported but does not stop the rest.
                        While sc.MoveNext()
                            script = sc.Current
                            Try
                                tbl.Parent.ExecuteNonQuery(script)
                            Catch ex As Exception
                                AlterFailed(DBEObjectType.Table, ti.tbl_name, GetProgressPercent(False, 1), ex)
                            End Try
                        End While
                    End If

                    ' The table's filegroup row is found by its key; if no row matches
                    ' tbl_filegroup, indexing the empty result with (0) throws.
                    Dim fgInfo As New FileGroupInfo(_FileGroupsDS.Tables(0).Select("fg_pk=" & ti.tbl_filegroup.ToString)(0))

                    ' The comparison is ordinal, so a table on Data whose profile says DATA is
                    ' moved as well.
                    If Not tbl.FileGroup.Equals(fgInfo.fg_name) Then
                        PrepareTableForAlter(tbl)
                        MoveTableToFileGroup(TblParent, ti, fgInfo.fg_name)
                    End If
                End If

                IncrementProgress()
            Next

            'Remove any tables deleted.
            Dim deletedTables() As DataRow = _HistoryDS.Tables(0).Select("dbh_historytype=" & CInt(DBEHistoryType.Deletion).ToString & " AND dbh_typeparentpk=" & DbInfo.db_pk & " AND dbh_type=" & CInt(DBEObjectType.Table).ToString)
            For Each drHistory As DataRow In deletedTables
                Dim hiHistory As New HistoryInfo(drHistory)

                Dim tblTable As Table = FindTable(hiHistory.dbh_typepk)
                If tblTable IsNot Nothing Then
                    ' PrepareTableForAlter is called on the table before it is dropped, as it is
                    ' before each alter and move above.
                    PrepareTableForAlter(tblTable)
                    DropSmoObject(tblTable, tblTable.Name, DBEObjectType.Table)
                End If
            Next
        End Sub

#End Region

#End Region
    End Class
End Namespace
