Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.SqlClient
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports System.IO

Namespace SQL
    Partial Public Class DatabaseMigrator
        Implements IDisposable

#Region "PRIVATE MEMBER VARIABLES"

#End Region

#Region "PRIVATE METHODS"
        ''' <summary>
        ''' Finds a table.
        ''' </summary>
        ''' <param name="TablePK">The system primary key of the table to find.</param>
        ''' <param name="TableParent">The parent database the table belongs to.</param>
        ''' <returns>An SMO table object.</returns>
        Private Function FindTable(ByVal TablePK As Integer, ByVal TableParent As Database) As Table
            Dim ReturnTable As Table = Nothing

            If TableParent IsNot Nothing Then
                'Try to find the table by it's PK.
                Dim TabRows As DataRow() = _TablesDS.Tables(0).Select("tbl_pk=" & TablePK.ToString)

                'If the table exists, simply return it.
                If TabRows.Length > 0 Then
                    Dim TempTableInfo As New TableInfo(TabRows(0))
                    If TableParent.Tables.Contains(TempTableInfo.tbl_name, TempTableInfo.tbl_schema) Then
                        ReturnTable = TableParent.Tables(TempTableInfo.tbl_name, TempTableInfo.tbl_schema)
                    Else
                        'If the table was renamed, attempt to find it.
                        ReturnTable = CType(FindRenamedObject(TablePK, TempTableInfo.tbl_db_pk, DBEObjectType.Table), Table)
                    End If
                Else
                    'If the table was deleted, we must attempt to find it.
                    ReturnTable = CType(FindDeletedObject(TablePK, DBEObjectType.Table), Table)
                End If
            End If

            'Pass back the found table.
            Return ReturnTable
        End Function

        ''' <summary>
        ''' Finds a table.
        ''' </summary>
        ''' <param name="TablePK">The system primary key of the table to find.</param>
        ''' <param name="DbPK">The system primary key of the database to look in.</param>
        ''' <returns>An SMO table object.</returns>
        Private Function FindTable(ByVal TablePK As Integer, ByVal DbPK As Integer) As Table
            Return FindTable(TablePK, FindDatabase(DbPK))
        End Function

        Private Sub GenerateLogFileName(ByVal PackagePathAndFileName As String)
            'Only change log filename if it hasn't yet been created.
            If _LogFilePathAndFileName.Length <= 0 Then
                'Log file should be in the same folder as the package script.
                Dim LogFilePath As String = Path.GetDirectoryName(PackagePathAndFileName) & "\"

                'Strip off the path and give the extension .log
                Dim LogFileOnly As String = Path.GetFileNameWithoutExtension(PackagePathAndFileName) & "_results.log"

                'If it already exists, let's rename it so that the next time it runs
                'we don't step on our previous log file.
                Dim CurFileCount As Integer
                ' Example: for C:\pkgs\Sales.pkg the log is C:\pkgs\Sales_results.log; if that
                ' file exists, the first free name among Sales_results1.log through
                ' Sales_results10000.log is used.
                If File.Exists(LogFilePath & LogFileOnly) Then
                    For CurFileCount = 1 To 10000
                        LogFileOnly = Path.GetFileNameWithoutExtension(PackagePathAndFileName) & "_results" & CurFileCount.ToString & ".log"
                        If Not File.Exists(LogFilePath & LogFileOnly) Then Exit For
                    Next
                End If
                _LogFilePathAndFileName = LogFilePath & LogFileOnly
            End If
        End Sub

        Private Function GetChildTablePKs(ByVal TablePK As Integer, ByVal CurrentLevel As Integer, ByVal ChildLevels As Integer, ByVal ifExistsFieldPk As Integer) As DBEChildTableInfo()
            Dim ReturnTableList As New List(Of DBEChildTableInfo)
            Dim ChildRels() As DataRow
            Dim ChildTable As DataRow
            Dim ParentTblInfo As DBEChildTableInfo

            'Derive the first level info and add it to the list of child table infos.
            ParentTblInfo = New DBEChildTableInfo
            ParentTblInfo.ChildLevel = CurrentLevel

            ' Throws if tbl_pk is not in _TablesDS, because no table row exists to index.
            Dim ChildTblRow As DataRow = _TablesDS.Tables(0).Select("tbl_pk=" & TablePK.ToString)(0)
            ParentTblInfo.Name = CStr(ChildTblRow("tbl_name"))
            ParentTblInfo.NameAndSchema = "[" & CStr(ChildTblRow("tbl_schema")) & "].[" & CStr(ChildTblRow("tbl_name")) & "]"
            ParentTblInfo.IfExistsFieldPk = ifExistsFieldPk
            ParentTblInfo.PrimaryKey = TablePK
            ' ParentPK is 0 for every entry built here, including child entries.
            ParentTblInfo.ParentPK = 0

            ReturnTableList.Add(ParentTblInfo)

            ChildRels = _RelationshipsDS.Tables(0).Select("rl_primarykeytable=" & TablePK.ToString)

            'If we haven't gotten to the deepest level yet, let's get some more information on child tables.
            If CurrentLevel < ChildLevels Then
                For Each ChildTable In ChildRels
                    ' A table reached through two relationships is listed once per path;
                    ' duplicates are not removed.
                    ReturnTableList.AddRange(GetChildTablePKs(CInt(ChildTable("rl_foreignkeytable")), CurrentLevel + 1, ChildLevels, ifExistsFieldPk))
                Next ChildTable
            End If

            Return ReturnTableList.ToArray
        End Function

        Private Function GetClrWrappersForAssembly(ByVal dbName As String, ByVal assemblyName As String) As DataTable
            Dim ReturnTable As New DataTable
            ' The closing bracket is doubled so the bracket-quoted name stays intact. The USE
            ' leaves the connection on this database after the fill.
            Dim SelectCmd As New SqlDataAdapter("USE [" & dbName.Replace("]", "]]") & "]; SELECT O.[name] [Name], SCHEMA_NAME(O.schema_id) [SchemaName], O.[type] Type, 0 Sort FROM sys.all_objects O INNER JOIN sys.module_assembly_usages MAU ON O.object_id = MAU.object_id INNER JOIN sys.assemblies A ON MAU.assembly_id = A.assembly_id " & _
                                                "WHERE A.[name] = @AssemblyName " & _
                                                "UNION SELECT T.[name] [Name], SCHEMA_NAME(T.schema_id) [SchemaName], 'TY' Type, 1 Sort FROM sys.types T INNER JOIN sys.type_assembly_usages TAU ON T.user_type_id = TAU.user_type_id INNER JOIN sys.assemblies A ON TAU.assembly_id = A.assembly_id " & _
                                                "WHERE A.[name] = @AssemblyName " & _
                                                "ORDER BY Sort", _Connection)
            SelectCmd.SelectCommand.Parameters.AddWithValue("@AssemblyName", assemblyName).SqlDbType = SqlDbType.VarChar
            SelectCmd.Fill(ReturnTable)
            Return ReturnTable
        End Function

        Private Function GetDatabaseCollation(ByVal dbInfo As DatabaseInfo) As String
            Using SelectCmd As New SqlCommand("SELECT collation_name FROM sys.databases WHERE name = @dbName", _Connection)
                SelectCmd.Parameters.Add("@dbName", SqlDbType.VarChar).Value = dbInfo.db_name

                Dim ScalarVal As Object = SelectCmd.ExecuteScalar
                ' ExecuteScalar returns Nothing when no database has this name, and DBNull when
                ' the collation is null; both give an empty string.
                If ScalarVal Is Nothing OrElse ScalarVal Is DBNull.Value Then
                    Return String.Empty
                Else
                    Return CStr(ScalarVal)
                End If
            End Using
        End Function

        Private Function GetDataFilePath() As String
            'Attempt to get the default path to use as a default for any created table spaces.
            Dim FilePath As String = String.Empty
            ' An empty DefaultFile means no server default data path is set, so the master
            ' database's folder is used instead.
            If _SQLServer.Settings.DefaultFile.Length > 0 Then
                FilePath = _SQLServer.Settings.DefaultFile
            Else
                FilePath = _SQLServer.Information.MasterDBPath
            End If

            'Pass back the path with a trailing backslash.
            Return ZennoRia.Strings.StringBasics.AddBS(FilePath)
        End Function


        Private Function GetFieldProperties(ByVal DatabaseName As String, ByVal TableName As String, _
                                            ByVal TableSchema As String) As DataTable
            Dim ReturnTable As New DataTable

            'Do we have SQL 2005?  Use the matching field properties query.
            If IsSqlServer2005() Then
                ' Major version 9 or above uses the 2005 query. The adapter field is replaced on
                ' every call.
                _Adapter = New SqlDataAdapter(BuildFieldPropertiesQuery2005, _Connection)
            Else
                _Adapter = New SqlDataAdapter(BuildFieldPropertiesQuery2000, _Connection)
            End If

            _Adapter.SelectCommand.Parameters.Add("@TableName", SqlDbType.NVarChar, 256)
            _Adapter.SelectCommand.Parameters.Add("@TableSchema", SqlDbType.NVarChar, 256)
            _Adapter.SelectCommand.Parameters("@TableName").Value = TableName
            _Adapter.SelectCommand.Parameters("@TableSchema").Value = TableSchema
            ' The query runs in the table's database, and the connection stays there after the
            ' fill.
            _Connection.ChangeDatabase(DatabaseName)
            _Adapter.Fill(ReturnTable)

            Return ReturnTable
        End Function

        Private Function GetListOfViewsSprocsAndUdfsToDrop(ByVal dbInfo As DatabaseInfo) As DataTable
            Dim ReturnTable As New DataTable
            ' The 2005+ branches do not switch databases, so their queries run against whatever
            ' database the connection is currently using.
            If IsSqlServer2005() Then
                'Check if the extended properties are deployed...
                If AreExtendedPropertiesDeployed(dbInfo) Then
                    ' Only objects that carry a DDT_Priority property are returned; objects
                    ' without one are excluded by the final WHERE.
                    Dim DropFns As New SqlDataAdapter("WITH Objects(sname, oname, xtype) AS (SELECT S.[name], O.[name], O.[xtype] FROM sys.sysobjects AS O INNER JOIN sys.schemas AS S ON O.uid = S.schema_id " & _
                                                      "WHERE O.xtype IN ('P', 'FN', 'V', 'IF', 'TF') AND S.[name] != 'sys') " & _
                                                      "SELECT sname AS [Schema], oname AS [Name], xtype AS [Type], [value] AS [Priority] FROM Objects OUTER APPLY ::FN_LISTEXTENDEDPROPERTY('DDT_Priority', 'SCHEMA', sname, Case xtype " & _
                                                      "WHEN 'P' THEN 'PROCEDURE' " & _
                                                      "WHEN 'FN' THEN 'FUNCTION' " & _
                                                      "WHEN 'V' THEN 'VIEW' " & _
                                                      "WHEN 'IF' THEN 'FUNCTION' " & _
                                                      "WHEN 'TF' THEN 'FUNCTION' " & _
                                                      "END, oname, DEFAULT, DEFAULT)  WHERE [value] IS NOT NULL", _Connection)
                    DropFns.Fill(ReturnTable)

                    'Sort by priority DESC
                    ReturnTable.DefaultView.RowFilter = "Priority IS NOT NULL"
                    ' Higher priorities come first, so objects are dropped in descending priority
                    ' order.
                    ReturnTable.DefaultView.Sort = "Priority DESC"

                    'Sort the table, this will allow us to sort objects by priority.
                    ReturnTable = ReturnTable.DefaultView.ToTable
                Else
                    'If we can load up any udfs and sprocs to drop.
                    Dim DropFns As New SqlDataAdapter("SELECT S.[name] As [Schema], O.[name] As [Name], O.[xtype], O.[xtype] AS [Type] FROM sys.sysobjects AS O INNER JOIN sys.schemas AS S ON O.uid = S.schema_id WHERE O.xtype IN ('P', 'FN', 'V', 'IF', 'TF') AND S.[name] != 'sys'", _Connection)
                    DropFns.Fill(ReturnTable)
                End If
            Else
                'If we can load up any udfs and sprocs to drop.
                _Connection.ChangeDatabase(dbInfo.db_name)
                Dim DropFns As New SqlDataAdapter("SELECT S.[name] AS [Schema], O.[name] AS [Name], O.[xtype] AS [Type] FROM sysobjects AS O " & _
                                                "INNER JOIN sysusers AS S ON O.uid = S.uid " & _
                                                "WHERE (O.xtype = 'P' " & _
                                                "OR O.xtype = 'FN' " & _
                                                "OR O.xtype = 'V' " & _
                                                "OR O.xtype = 'IF' " & _
                                                "OR O.xtype = 'TF') " & _
                                                "AND S.[name] != 'sys' AND O.[name] != 'syssegments' AND O.[name] != 'sysconstraints'", _Connection)
                DropFns.Fill(ReturnTable)
            End If

            'Pass back the table.
            Return ReturnTable
        End Function


        Private Function GetRealColumnName(ByVal Col As Column) As String
            Return CStr(_SQLServer.ConnectionContext.ExecuteScalar("SELECT syscolumns.[name] FROM syscolumns INNER JOIN sysobjects ON syscolumns.id = sysobjects.id WHERE syscolumns.[name] LIKE N'" & Col.Name.Replace("'", "''") & "' AND sysobjects.[name] like N'" & CType(Col.Parent, Table).Name.Replace("'", "''") & "'"))
        End Function

        Private Shared Function GetTemporaryFolder() As String
            ' The folder is cached in a shared field and created on first use, so all instances
            ' share it until SetTemporaryFolder changes it.
            If String.IsNullOrEmpty(_tempFolder) Then
                'Ensure that the temp folder currently exists... if it doesn't, create it.
                _tempFolder = Path.GetTempPath & "VelmeNex\Metadata\"
                If Not Directory.Exists(_tempFolder) Then Directory.CreateDirectory(_tempFolder)
            End If
            Return _tempFolder
        End Function

        Private Shared Function SetTemporaryFolder(ByVal tempDirectory As String) As String
            ' A null or empty argument resets the folder to the default location under the system
            ' temp path.
            If Not String.IsNullOrEmpty(tempDirectory) Then
                _tempFolder = ZennoRia.Strings.StringBasics.AddBS(tempDirectory)
            Else
                'Fall back to the default temporary folder.
                _tempFolder = Path.GetTempPath & "VelmeNex\Metadata\"
            End If
            'Make sure that the temporary folder exists...
            If Not Directory.Exists(_tempFolder) Then Directory.CreateDirectory(_tempFolder)
            Return _tempFolder
        End Function

        ''' <summary>
        ''' Gets the list of views in a database.
        ''' </summary>
        ''' <param name="DatabaseName">The name of the database to look in for views.</param>
        ''' <returns>A list of view names.</returns>
        Private Function GetViewsOnDatabase(ByVal DatabaseName As String) As List(Of String)
            'Allocate an SQL Command.
            Dim SelectStatement As New StringBuilder(2048)
            Dim SchemaViewCmd As SqlCommand

            'Do we have SQL 2005 or better.
            If IsSqlServer2005() Then
                ' The batch ends with USE master, so the connection is back on master after the
                ' reader runs.
                SchemaViewCmd = New SqlCommand("Use [" & DatabaseName.Replace("]", "]]") & "] SELECT SCHEMA_NAME(v.schema_id) AS [Schema], v.name AS [Name]" & _
                                                   " FROM sys.all_views AS v" & _
                                                   " WHERE (v.type = 'V') AND (SCHEMA_NAME(v.schema_id) != 'sys') AND (SCHEMA_NAME(v.schema_id) != 'INFORMATION_SCHEMA') ORDER BY [Schema] ASC,[Name] ASC USE master", _Connection)

            Else
                'Build the view query for SQL Server 2000.
                SelectStatement.AppendLine("SELECT")
                ' Only the Schema and Name columns are read below; the other columns go unused.
                SelectStatement.AppendLine("'Server[@Name=' + quotename(CAST(serverproperty(N'Servername') AS sysname),'''') + ']' + '/Database[@Name=' + quotename(db_name(),'''') + ']' + '/View[@Name=' + quotename(v.name,'''') + ' and @Schema=' + quotename(sv.name,'''') + ']' AS [Urn],")
                SelectStatement.AppendLine("v.name AS [Name],")
                SelectStatement.AppendLine("sv.name AS [Schema],")
                SelectStatement.AppendLine("CAST((SELECT TOP 1 encrypted FROM dbo.syscomments p WHERE v.id = p.id AND p.colid=1 and p.number < 2) AS bit) AS [IsEncrypted],")
                SelectStatement.AppendLine("v.crdate AS [CreateDate]")
                SelectStatement.AppendLine("FROM")
                SelectStatement.AppendLine("dbo.sysobjects AS v")
                SelectStatement.AppendLine("INNER JOIN sysusers AS sv ON sv.uid = v.uid")
                SelectStatement.AppendLine("WHERE")
                SelectStatement.AppendLine("(v.type = 'V')and(CAST(")
                SelectStatement.AppendLine("CASE WHEN (OBJECTPROPERTY(v.id, N'IsMSShipped')=1) THEN 1 WHEN 1 = OBJECTPROPERTY(v.id, N'IsSystemTable') THEN 1 ELSE 0 END")
                SelectStatement.AppendLine("AS bit)=0)")
                SelectStatement.AppendLine("ORDER BY")
                SelectStatement.AppendLine("[Schema] ASC, [Name] Asc")
                SchemaViewCmd = New SqlCommand("Use [" & DatabaseName.Replace("]", "]]") & "] " & SelectStatement.ToString & " Use Master", _Connection)
            End If


            'Proces the data reader.
            Dim reader As SqlDataReader = SchemaViewCmd.ExecuteReader
            Dim ReturnList As New List(Of String)
            While reader.Read
                'Retrieve the name of every view.
                ReturnList.Add(CStr(reader("Schema")) & "." & CStr(reader("Name")))
            End While
            ' The open reader keeps the shared connection busy until it is closed.
            reader.Close()

            'Pass back the list.
            Return ReturnList
        End Function

        Private Function IsSqlServer2005() As Boolean
            ' Major version 9 is SQL Server 2005 and 10 is 2008, so these checks mean "that
            ' version or later".
            Return (_SQLServer.Information.Version.Major >= 9)
        End Function

        Private Function IsSqlServer2008() As Boolean
            Return (_SQLServer.Information.Version.Major >= 10)
        End Function

        Private Sub MoveTableToFileGroup(ByVal TableOwner As Database, ByVal TblInfo As TableInfo, ByVal FileGroupName As String)
            Dim MoveTblQuery As String
            Dim TempCnt As Long
            Dim TblCnt As Long
            Dim CopySuccessful As Boolean = True

            Dim TableName As String = TblInfo.tbl_name
            Dim NewTableName As String = "Tmp_" & TblInfo.tbl_name

            'First we have to create a new table with the same structure on the 
            'new file group.
            ProgressReport(DBEObjectType.Table, "Moving table to Different File Group", "Moving table '" & TableName & "' to file group '" & FileGroupName & "'", GetProgressPercent(False, 1))

            'See if the temp created table already exists.  If it does, drop it.
            If TableOwner.Tables.Contains("Tmp_" & TblInfo.tbl_name) Then
                DropSmoObject(TableOwner.Tables("Tmp_" & TblInfo.tbl_name), "Tmp_" & TblInfo.tbl_name, DBEObjectType.Table)
            End If

            CreateSmoTable(TableOwner, TblInfo, True).Create()


            'Now we copy over the data.
            ProgressReport(DBEObjectType.Table, "Moving Data to New Table", "Moving data from old table '" & TableName & "' to temporary table '" & NewTableName & "'", GetProgressPercent(False, 1))

            'Build our data table copy script.
            MoveTblQuery = BuildTableCopyQueryToTemp(TableOwner.Name, TblInfo)
            Dim MoveTblCmd As New SqlCommand(MoveTblQuery, _Connection)
            ' 3600 seconds, which is one hour, so large tables can finish copying. Both count
            ' queries below use the same limit.
            MoveTblCmd.CommandTimeout = 3600

            'Run our copy script.
            MoveTblCmd.ExecuteNonQuery()

            'Ensure that the copy actually worked.
            Dim TblCntCmd As New SqlCommand("SELECT COUNT(*) FROM [" & TableOwner.Name.Replace("]", "]]") & "].[" & TblInfo.tbl_schema.Replace("]", "]]") & "].[" & TableName.Replace("]", "]]") & "]", _Connection)
            TblCntCmd.CommandTimeout = 3600
            TblCnt = CLng(TblCntCmd.ExecuteScalar)

            'Get the table count of the temp table.
            Dim TempCntCmd As New SqlCommand("SELECT COUNT(*) FROM [" & TableOwner.Name.Replace("]", "]]") & "].[" & TblInfo.tbl_schema.Replace("]", "]]") & "].[" & NewTableName.Replace("]", "]]") & "]", _Connection)
            TempCntCmd.CommandTimeout = 3600
            TempCnt = CLng(TempCntCmd.ExecuteScalar)

            'Compare them, if they don't match just throw an exception.  We cannot risk losing data!
            If TblCnt <> TempCnt Then
                ' On a count mismatch the original table is left untouched and the Tmp_ table
                ' keeps its partial copy; the next move of this table drops that leftover before
                ' starting.
                CopySuccessful = False
                RaiseError("Table Not Successfully Copied", "The table '" & TableName & "' was not successfully copied to tempory table '" & NewTableName & "'... Moving table to file group failed.", GetProgressPercent(False, 1), DBEObjectType.Table, New Exception("Table Not Moved to New File Group"))
            End If

            'If the copy worked, let's finally delete the old table and rename the temporary table to the old name.
            If CopySuccessful Then
                'Now we must drop all the foreign keys and make sure all the other necessary things have been taken care of.
                PrepareTableForAlter(TableOwner.Tables(TableName, TblInfo.tbl_schema))

                'Now we drop the old table.
                ProgressReport(DBEObjectType.Table, "All Foreign Keys Dropped", "All foreign keys on table '" & TableName & "' dropped", GetProgressPercent(False, 1))

                'Drop the old table.
                DropSmoObject(TableOwner.Tables(TableName, TblInfo.tbl_schema), TableName, DBEObjectType.Table)

                'Finally rename the new table.
                RenameSmoObject(TableOwner.Tables(NewTableName, TblInfo.tbl_schema), TableName, NewTableName, TblInfo.tbl_pk, DBEObjectType.Table)
            End If
        End Sub

        Private Sub OpenLogFile()
            ' The log opens only once per migrator, and GenerateLogFileName must have set a path
            ' first.
            If _LogFile Is Nothing Then
                'Open the log file for appending.
                _LogFile = New FileStream(_LogFilePathAndFileName, FileMode.Append, FileAccess.Write)
                _LogFileWriter = New StreamWriter(_LogFile)
            End If
        End Sub

        ''' <summary>
        ''' Prepares a column for Altering.
        ''' </summary>
        ''' <param name="Col">An SMO column that is to be altered.</param>
        ''' <param name="DropAllDependencies">If true, will drop all dependencies on the column.</param>
        Private Sub PrepareColumnForAlter(ByVal Col As Column, ByVal DropAllDependencies As Boolean)
            If DropAllDependencies Then
                'Delete all foreign keys that depend upon the table we are about to modify.
                PrepareTableForAlter(CType(Col.Parent, Table))

                'Drop all dependencies with the column.
                'Start with Foreign Keys.
                Dim ColumnForeignKeys As New List(Of ForeignKey)
                ' The keys are copied into a list first so that dropping them does not change the
                ' collection while it is being enumerated.
                For Each ColumnForeignKey As ForeignKey In CType(Col.Parent, Table).ForeignKeys
                    ColumnForeignKeys.Add(ColumnForeignKey)
                Next ColumnForeignKey

                'Delete all foreign keys that are found.
                For Each ColumnForeignKey As ForeignKey In ColumnForeignKeys
                    ' Only the keys this table owns that include the column are dropped. Keys in
                    ' other tables that point at this table were already dropped by
                    ' PrepareTableForAlter above.
                    If ColumnForeignKey.Columns.Contains(Col.Name) Then
                        DropSmoObject(ColumnForeignKey, ColumnForeignKey.Name, DBEObjectType.ForeignKey)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Call this method before an Alter is performed on the table.
        ''' </summary>
        ''' <param name="Tbl">The table to prepare for modifications.</param>
        Private Sub PrepareTableForAlter(ByVal Tbl As Table)
            Dim TableIndexes As New List(Of Index)
            Dim FkDs As DataTable
            Dim FkRow As DataRow
            Dim CurFk As ForeignKey

            'As a precaution, we should not prep the table twice for alter.
            If Not _PreppedTables.Contains(Tbl) Then
                ProgressReport(DBEObjectType.Table, "Preparing Table for Modifications", "The table '" & Tbl.Name & "' is being prepared to be modified.", GetProgressPercent(False, 1))

                'Let's get a datatable of foreign key constraints
                'that point to the found dependent table
                '(the table that has the foreign key constraint on it).
                FkDs = Tbl.EnumForeignKeys()
                For Each FkRow In FkDs.Rows
                    'Find the smo foreign key object and drop the constraint.
                    CurFk = Tbl.Parent.Tables(FkRow("Table_Name").ToString(), FkRow("Table_Schema").ToString()).ForeignKeys(FkRow("Name").ToString())
                    DropSmoObject(CurFk, CurFk.Name, DBEObjectType.ForeignKey)
                Next

                'Add this table to our collection of prepped tables.
                _PreppedTables.Add(Tbl)
            End If
        End Sub

        ''' <summary>
        ''' Renames a given smo object.
        ''' </summary>
        ''' <param name="ObjectToRename">The object to rename.</param>
        ''' <param name="NewName">The new name of our object.</param>
        ''' <param name="OldName">The old name of the object to rename, this is for log files only and has no real effect.
        ''' This must be the full name of the object, with the parent names in front (such as TableName.ColumnName).</param>
        ''' <param name="ObjectPK">The primary key of the object in the system.</param>
        ''' <param name="ObjectType">The type of object that will be renamed.</param>
        Private Sub RenameSmoObject(ByVal ObjectToRename As IRenamable, ByVal NewName As String, ByVal OldName As String, ByVal ObjectPK As Integer, ByVal ObjectType As DBEObjectType)
            ' Any exception is reported through RenameFailed and then swallowed, so the caller
            ' carries on as if the rename had been attempted.
            Try
                'Rename our object.
                ObjectToRename.Rename(NewName)
                RenameSucceeded(ObjectType, NewName, OldName, GetProgressPercent(True, 1))
            Catch SQLEx As Exception
                RenameFailed(ObjectType, NewName, OldName, GetProgressPercent(True, 1), SQLEx)
            End Try
        End Sub

        Private Sub SetPriorityOnObject(ByVal databaseName As String, ByVal schemaName As String, ByVal objectType As String, ByVal objectName As String, ByVal priority As Integer)
            ' sp_addextendedproperty fails if DDT_Priority already exists on the object, so this
            ' must run only once per object.
            Dim ExtFuncCmd As New SqlCommand("sp_addextendedproperty", _Connection)
            ExtFuncCmd.CommandType = CommandType.StoredProcedure
            ExtFuncCmd.Parameters.AddWithValue("@name", "DDT_Priority").SqlDbType = SqlDbType.VarChar
            ExtFuncCmd.Parameters.AddWithValue("@value", priority).SqlDbType = SqlDbType.Variant
            ' From SQL Server 2005 the level 0 owner is a schema; on 2000 it is a user.
            If IsSqlServer2005() Then
                ExtFuncCmd.Parameters.AddWithValue("@level0type", "SCHEMA").SqlDbType = SqlDbType.VarChar
            Else
                ExtFuncCmd.Parameters.AddWithValue("@level0type", "USER").SqlDbType = SqlDbType.VarChar
            End If
            ExtFuncCmd.Parameters.AddWithValue("@level0name", schemaName).SqlDbType = SqlDbType.VarChar
            ExtFuncCmd.Parameters.AddWithValue("@level1type", objectType).SqlDbType = SqlDbType.VarChar
            ExtFuncCmd.Parameters.AddWithValue("@level1name", objectName).SqlDbType = SqlDbType.VarChar
            ' Extended properties live in each database, so the connection is switched before the
            ' call, and it stays on that database afterwards.
            _Connection.ChangeDatabase(databaseName)
            ExtFuncCmd.ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' Set the extended properties deployed flag to indicate that extended properties are present.  If extended properties
        ''' are found elsewhere in the system, ONLY apply them if this flag is set.
        ''' </summary>
        ''' <param name="databaseName">Database to set flag on.</param>
        ''' <remarks>We are just adding a simple flag so that later deployments of the database are aware that Microsoft SQL
        ''' extended properties are on the database.</remarks>
        Private Sub SetPropertiesDeployedFlagOnDatabase(ByVal databaseName As String)
            ' With no level types given, the property is placed on the database itself. Like the
            ' priority property, adding it a second time fails.
            Dim ExtFuncCmd As New SqlCommand("sp_addextendedproperty", _Connection)
            ExtFuncCmd.CommandType = CommandType.StoredProcedure
            ExtFuncCmd.Parameters.AddWithValue("@name", "DDT_PropertiesDeployed").SqlDbType = SqlDbType.VarChar
            ExtFuncCmd.Parameters.AddWithValue("@value", "True").SqlDbType = SqlDbType.Variant
            _Connection.ChangeDatabase(databaseName)
            ExtFuncCmd.ExecuteNonQuery()
        End Sub


        ''' <summary>
        ''' Splits a batch file script into individual runnable scripts.
        ''' </summary>
        ''' <param name="batchScript">The batch file text.</param>
        ''' <returns>An array of individual scripts.</returns>
        ''' <remarks>Uses GO statements to separate the individual SQL commands.</remarks>
        Private Function SplitBatchOnGo(ByVal batchScript As String) As String()
            'Split the batch script into well ...batches.
            Dim batchedScripts() As String = Regex.Split(batchScript, "^GO\r{0,1}$", RegexOptions.IgnoreCase Or RegexOptions.Multiline)

            Dim scriptsToRun As New List(Of String)
            'Let us make sure these batches are good.
            For Each scriptText As String In batchedScripts
                'Strip out all the leading and trailing spaces.
                scriptText = scriptText.Trim

                'As long as this is not a blank line... then we want the text.
                If scriptText.Length > 0 Then
                    scriptsToRun.Add(scriptText)
                End If
            Next

            'Now let us pass back the list of batches to run.
            'We won't run them here, let the other methods worry about the error
            'handling and the method chosen to run this information.
            'Pass back the array of batched script files.
            Return scriptsToRun.ToArray
        End Function


        ''' <summary>
        ''' Turns off all foreign keys on the server.
        ''' </summary>
        ''' <param name="DatabaseName">The database to disable all keys for.</param>
        Private Sub TurnOffAllForeignKeys(ByVal DatabaseName As String)
            'We must turn off all foreign keys now.
            For Each CurTable As Table In _SQLServer.Databases(DatabaseName).Tables
                For Each CurFK As ForeignKey In CurTable.ForeignKeys
                    CurFK.IsEnabled = False
                    CurFK.Alter()
                Next CurFK
            Next CurTable
        End Sub

        ''' <summary>
        ''' Turns on all foreign keys on the server.
        ''' </summary>
        ''' <param name="DatabaseName">The database to enable all keys for.</param>
        Private Sub TurnOnAllForeignKeys(ByVal DatabaseName As String)
            'We must turn on all foreign keys now.
            For Each CurTable As Table In _SQLServer.Databases(DatabaseName).Tables
                For Each CurFK As ForeignKey In CurTable.ForeignKeys
                    CurFK.IsEnabled = True
                    CurFK.Alter()
                Next CurFK
            Next CurTable
        End Sub

        Private Sub CurrentDomain_UnhandledException(ByVal sender As Object, ByVal e As System.UnhandledExceptionEventArgs)
            ' Progress 0 and the Database object type are used because no specific object is known
            ' at this point.
            RaiseError("Error Deploying to Server", CType(e.ExceptionObject, Exception).Message, 0, DBEObjectType.Database, CType(e.ExceptionObject, Exception))
        End Sub

        Private Function VerifyDataFile(ByVal Df As DataFile, ByVal DfInfo As DataFileInfo) As Boolean
            'Verify the file is the correct size.  Pass back everything that is correct.
            Dim FileVerified As Boolean = True

            'Now let's check if our properties here are accurate and pass back false if this is different than the current values.
            Select Case DfInfo.fil_growthtype
                Case DBESQLGrowthType.Megabytes
                    ' Megabyte growth is compared and stored in kilobytes; for example, 10 MB
                    ' becomes 10240 KB.
                    If Df.GrowthType <> FileGrowthType.KB OrElse Df.Growth <> CDbl(DfInfo.fil_growthamt * 1024D) Then
                        Df.GrowthType = FileGrowthType.KB
                        Df.Growth = CDbl(DfInfo.fil_growthamt * 1024D)
                        FileVerified = False
                    End If
                Case DBESQLGrowthType.Percent
                    If Df.GrowthType <> FileGrowthType.Percent OrElse Df.Growth <> CDbl(DfInfo.fil_growthamt) Then
                        Df.GrowthType = FileGrowthType.Percent
                        Df.Growth = CDbl(DfInfo.fil_growthamt)
                        FileVerified = False
                    End If
                Case DBESQLGrowthType.None
                    ' For None, only the growth type is compared; the stored growth amount is not
                    ' checked.
                    If Df.GrowthType <> FileGrowthType.None Then
                        Df.GrowthType = FileGrowthType.None
                        Df.Growth = 0
                        FileVerified = False
                    End If
            End Select

            'Now let's check if the max size is correct, again pass false if it's different.
            If Df.MaxSize < 0 AndAlso DfInfo.fil_maxfilesize > 0 Then
                Df.MaxSize = CDbl(DfInfo.fil_maxfilesize * 1024D)
                FileVerified = False
            ElseIf Df.MaxSize > 0 AndAlso DfInfo.fil_maxfilesize > 0 AndAlso Df.MaxSize <> CDbl(DfInfo.fil_maxfilesize * 1024D) Then
                Df.MaxSize = CDbl(DfInfo.fil_maxfilesize * 1024D)
                FileVerified = False
            ElseIf Df.MaxSize > 0 AndAlso DfInfo.fil_maxfilesize <= 0 Then
                Df.MaxSize = -1
                FileVerified = False
            End If

            ' Df is changed in memory only. False tells the caller that the file differs and needs
            ' an Alter.
            Return FileVerified
        End Function
#End Region
    End Class
End Namespace
