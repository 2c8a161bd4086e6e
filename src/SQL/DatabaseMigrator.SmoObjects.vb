' Builds in-memory SMO objects (database, filegroups, data files, column types, tables, views,
' indexes and foreign keys) from rows held in the migrator's DataSets, and creates objects,
' triggers and deployment data on the server. Construction nests: CreateSmoDatabase builds
' filegroups from _FileGroupsDS rows filtered by database key, and each filegroup gets its data
' files from _DataFilesDS filtered by filegroup key. Lookups use DataTable.Select with the key
' joined into the filter text and take element (0), so a key with no row throws
' IndexOutOfRangeException unless a Try catches it. Creation results are reported through
' CreateSucceeded, CreateFailed or RaiseError with a GetProgressPercent step. Trigger creation and
' data deployment first call ChangeDatabase on _Connection so their commands run in the target
' database.
Imports System.Collections.Generic
Imports Microsoft.Data.SqlClient
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo

Namespace SQL

Partial Public Class DatabaseMigrator
    Implements IDisposable

    'Private Declarations

    Private Function CreateSmoDatabase(ByVal DbInfo As DatabaseInfo) As Database
        ' The Database is bound to _SQLServer but exists only in memory until created; collation
        ' is assigned only when one is stored, so an empty value leaves the server default in
        ' place.
        Dim returnDB As New Database(_SQLServer, DbInfo.db_name)

        If Not String.IsNullOrEmpty(DbInfo.db_collation) Then
            returnDB.Collation = DbInfo.db_collation
        End If

        ' Each filegroup returned already holds its data files, so adding it here completes the
        ' file layout of the database.
        For Each tmpFileGroup As FileGroup In CreateSmoFileGroups(returnDB, DbInfo)
            returnDB.FileGroups.Add(tmpFileGroup)
        Next

        Return returnDB
    End Function

    Private Function CreateSmoDataFile(ByVal FileParent As FileGroup, ByVal DfInfo As DataFileInfo) As DataFile
        Dim returnDF As DataFile
        ' FILESTREAM handling needs both a server for which IsSqlServer2008 is true and a
        ' filegroup already flagged IsFileStream; otherwise the file is treated as a regular data
        ' file.
        Dim isFileStream As Boolean = IsSqlServer2008() AndAlso FileParent.IsFileStream
        'For FILESTREAM files the user should specify just the container name
        If isFileStream Then
            ' A FILESTREAM container keeps the bare name with no extension, e.g. fil_name "Docs"
            ' becomes the data path followed by "Docs".
            returnDF = New DataFile(FileParent, DfInfo.fil_name, GetDataFilePath() & DfInfo.fil_name)
        Else
            ' Every non-FILESTREAM file gets ".mdf" appended, e.g. fil_name "Data2" becomes the
            ' data path followed by "Data2.mdf", whatever its position in the database.
            returnDF = New DataFile(FileParent, DfInfo.fil_name, GetDataFilePath() & DfInfo.fil_name & ".mdf")
        End If

        ' For FILESTREAM data containers, skip file-level growth/size properties
        If Not isFileStream Then
            ' Stored megabyte growth is converted to SMO kilobytes, e.g. fil_growthamt 10 gives
            ' GrowthType KB and Growth 10240; percent growth is copied unchanged; any other stored
            ' type leaves the SMO defaults.
            Select Case DfInfo.fil_growthtype
                Case DBESQLGrowthType.Megabytes
                    returnDF.GrowthType = FileGrowthType.KB
                    returnDF.Growth = Convert.ToDouble(DfInfo.fil_growthamt * 1024)

                Case DBESQLGrowthType.Percent
                    returnDF.GrowthType = FileGrowthType.Percent
                    returnDF.Growth = Convert.ToDouble(DfInfo.fil_growthamt)

                Case DBESQLGrowthType.None
                    returnDF.GrowthType = FileGrowthType.None
            End Select

            ' A zero or negative stored maximum maps to -1, SMO's value for unrestricted growth.
            If DfInfo.fil_maxfilesize <= 0 Then
                returnDF.MaxSize = -1
            Else
                ' A stored maximum in megabytes becomes kilobytes, e.g. 500 gives 512000.
                returnDF.MaxSize = Convert.ToDouble(DfInfo.fil_maxfilesize * 1024)
            End If

            ' The initial size also goes from megabytes to kilobytes, e.g. 100 gives 102400.
            returnDF.Size = Convert.ToDouble(DfInfo.fil_initialfilesize * 1024)
        End If

        Return returnDF
    End Function

    Private Function CreateSmoDataFiles(ByVal FileParent As FileGroup, ByVal FgInfo As FileGroupInfo, ByVal DbInfo As DatabaseInfo) As DataFile()
        Dim returnFiles As New List(Of DataFile)
        Dim tmpDfInfo As DataFileInfo
        Dim tmpDR As DataRow
        Dim tmpDF As DataFile

        ' Only rows whose fil_fg_pk equals the filegroup's key are used; with none, an empty array
        ' is returned and the filegroup gets no files.
        For Each tmpDR In _DataFilesDS.Tables(0).Select("fil_fg_pk=" & FgInfo.fg_pk.ToString)
            tmpDfInfo = New DataFileInfo(tmpDR, DbInfo)
            tmpDF = CreateSmoDataFile(FileParent, tmpDfInfo)
            returnFiles.Add(tmpDF)
        Next tmpDR

        Return returnFiles.ToArray
    End Function

    ''' <summary>
    ''' Any SqlDbType not listed falls to Int, so an unsupported stored type yields an int column
    ''' instead of an error.
    ''' </summary>
    Private Function CreateSmoDataType(ByVal ColInfo As FieldInfo) As DataType
        Dim tmpSmoDataType As DataType

        'Set the Field Type specifics
        Select Case ColInfo.fld_type
            Case SqlDbType.BigInt
                tmpSmoDataType = DataType.BigInt

            Case SqlDbType.Binary
                tmpSmoDataType = DataType.Binary(ColInfo.fld_size)

            Case SqlDbType.Bit
                tmpSmoDataType = DataType.Bit

            Case SqlDbType.Char
                tmpSmoDataType = DataType.Char(ColInfo.fld_size)

            Case SqlDbType.DateTime
                tmpSmoDataType = DataType.DateTime

            Case SqlDbType.DateTime2
                tmpSmoDataType = DataType.DateTime2(ColInfo.fld_size)

            Case SqlDbType.DateTimeOffset
                tmpSmoDataType = DataType.DateTimeOffset(ColInfo.fld_size)

            Case SqlDbType.Date
                tmpSmoDataType = DataType.Date

            Case SqlDbType.Time
                tmpSmoDataType = DataType.Time(ColInfo.fld_size)

            Case SqlDbType.Decimal
                ' SMO's Decimal factory takes scale first and precision second, which is the order
                ' used here.
                tmpSmoDataType = DataType.Decimal(ColInfo.fld_scale, ColInfo.fld_precision)

            Case SqlDbType.Float
                tmpSmoDataType = DataType.Float

            Case SqlDbType.Image
                tmpSmoDataType = DataType.Image

            Case SqlDbType.Int
                tmpSmoDataType = DataType.Int

            Case SqlDbType.Money
                tmpSmoDataType = DataType.Money

            Case SqlDbType.NChar
                tmpSmoDataType = DataType.NChar(ColInfo.fld_size)

            Case SqlDbType.NText
                tmpSmoDataType = DataType.NText

            Case SqlDbType.NVarChar
                ' A size of -1 marks a max-length column; when IsSqlServer2005 returns False it
                ' becomes NText, otherwise NVarChar(-1).
                If Not IsSqlServer2005() AndAlso ColInfo.fld_size = -1 Then
                    tmpSmoDataType = DataType.NText
                Else
                    tmpSmoDataType = DataType.NVarChar(ColInfo.fld_size)
                End If

            Case SqlDbType.Real
                tmpSmoDataType = DataType.Real : ' Field Size is 4

            Case SqlDbType.SmallDateTime
                tmpSmoDataType = DataType.SmallDateTime : ' Field Size is 4

            Case SqlDbType.SmallInt
                tmpSmoDataType = DataType.SmallInt : ' Field Size is 2

            Case SqlDbType.SmallMoney
                tmpSmoDataType = DataType.SmallMoney : ' Field Size is 4

            Case SqlDbType.Text
                tmpSmoDataType = DataType.Text

            Case SqlDbType.Timestamp
                tmpSmoDataType = DataType.Timestamp

            Case SqlDbType.TinyInt
                tmpSmoDataType = DataType.TinyInt : ' Field Size is 1

            Case SqlDbType.UniqueIdentifier
                tmpSmoDataType = DataType.UniqueIdentifier : ' Field Size is 16

            Case SqlDbType.VarBinary
                ' The order of tests matters: the server-version test runs first, so on a server
                ' where IsSqlServer2005 is False even a FILESTREAM column becomes Image; a
                ' non-FILESTREAM column with -1 on a newer server goes to VarBinary(-1).
                If Not IsSqlServer2005() AndAlso ColInfo.fld_size = -1 Then
                    tmpSmoDataType = DataType.Image
                ElseIf ColInfo.fld_IsFileStream AndAlso ColInfo.fld_size = -1 Then
                    tmpSmoDataType = DataType.VarBinaryMax
                Else
                    tmpSmoDataType = DataType.VarBinary(ColInfo.fld_size)
                End If

            Case SqlDbType.VarChar
                ' Same rule as NVarChar: -1 becomes Text when IsSqlServer2005 returns False.
                If Not IsSqlServer2005() AndAlso ColInfo.fld_size = -1 Then
                    tmpSmoDataType = DataType.Text
                Else
                    tmpSmoDataType = DataType.VarChar(ColInfo.fld_size)
                End If

            Case SqlDbType.Variant
                tmpSmoDataType = DataType.Variant : ' Field Size is 1 - 8016 (This is probably when created, but not later)

            Case SqlDbType.Xml
                tmpSmoDataType = DataType.Xml("") 'XML Schema Collection not currently implemented

            ' E.g. SqlDbType.Structured or SqlDbType.Udt lands here and is created as int.
            Case Else 'Default is Integer
                tmpSmoDataType = DataType.Int
        End Select

        Return tmpSmoDataType
    End Function

    Private Function CreateSmoFileGroup(ByVal FgParent As Database, ByVal FgInfo As FileGroupInfo, ByVal DbInfo As DatabaseInfo) As FileGroup
        Dim returnFG As New FileGroup(FgParent, FgInfo.fg_name)
        returnFG.ReadOnly = FgInfo.fg_readonly

        ' Set FILESTREAM attribute before adding files
        If IsSqlServer2008() Then
            ' IsFileStream must be set before the files are built, because CreateSmoDataFile reads
            ' FileParent.IsFileStream to pick the file name and skip size settings; reversing the
            ' order would give FILESTREAM containers ".mdf" names and sizes.
            returnFG.IsFileStream = FgInfo.fg_IsFileStream
        End If

        For Each tmpDF As DataFile In CreateSmoDataFiles(returnFG, FgInfo, DbInfo)
            returnFG.Files.Add(tmpDF)
        Next

        Return returnFG
    End Function

    Private Function CreateSmoFileGroups(ByVal FgParent As Database, ByVal DbInfo As DatabaseInfo) As FileGroup()
        Dim returnFGs As New List(Of FileGroup)
        Dim tmpFgInfo As FileGroupInfo
        Dim tmpDR As DataRow

        ' Each filegroup row whose fg_db_pk matches the database key yields one filegroup, built
        ' with its files before being returned.
        For Each tmpDR In _FileGroupsDS.Tables(0).Select("fg_db_pk=" & DbInfo.db_pk.ToString)
            tmpFgInfo = New FileGroupInfo(tmpDR)
            returnFGs.Add(CreateSmoFileGroup(FgParent, tmpFgInfo, DbInfo))
        Next tmpDR

        Return returnFGs.ToArray
    End Function

    Private Function CreateSmoForeignKey(ByVal KeyParent As Table, ByVal KeyInfo As RelationshipInfo) As ForeignKey
        Dim newFK As ForeignKey
        ' The referenced table and both column names are resolved by key; no Try surrounds these
        ' lookups, so a missing row throws to the caller.
        Dim tmpTableInfo As New TableInfo(_TablesDS.Tables(0).Select("tbl_pk=" & KeyInfo.rl_PrimaryKeyTable.ToString)(0))
        Dim tmpIndexColInfo As FieldInfo = _
        New FieldInfo(_FieldsDS.Tables(0).Select("fld_pk=" & KeyInfo.rl_PrimaryKeyField.ToString)(0))
        ' The same variable is reused: first it holds the referenced column, then the referencing
        ' column.
        Dim pkCol As String = tmpIndexColInfo.fld_name, fkCol As String
        tmpIndexColInfo = New FieldInfo(_FieldsDS.Tables(0).Select("fld_pk=" & KeyInfo.rl_ForeignKeyField.ToString)(0))
        fkCol = tmpIndexColInfo.fld_name
        newFK = New ForeignKey(KeyParent, KeyInfo.rl_name)
        newFK.ReferencedTable = tmpTableInfo.tbl_name
        newFK.ReferencedTableSchema = tmpTableInfo.tbl_schema

        ' One ForeignKeyColumn maps the local column to the referenced one, so each relationship
        ' row produces a single-column key.
        Dim newMap As New ForeignKeyColumn(newFK, fkCol, pkCol)
        newFK.Columns.Add(newMap)

        ' New reference options
        newFK.NotForReplication = Not KeyInfo.rl_enforcereplication
        newFK.IsChecked = KeyInfo.rl_checkexistingdata
        newFK.IsEnabled = KeyInfo.rl_EnforceInsertsUpdates
        ' When the key is not enforced, stored cascade settings are ignored and both actions reset
        ' to NoAction; when enforced, the stored values are assigned as ForeignKeyAction values
        ' directly.
        If newFK.IsEnabled Then
            newFK.DeleteAction = KeyInfo.rl_CascadeDeletes
            newFK.UpdateAction = KeyInfo.rl_CascadeUpdates
        Else
            newFK.DeleteAction = ForeignKeyAction.NoAction
            newFK.UpdateAction = ForeignKeyAction.NoAction
        End If


        Return newFK
    End Function

    Private Sub CreateTrigger(ByVal triggerParent As Table, ByVal info As TriggerInfo)
        Try
            ' Run the Trigger Pre-Create Script if needed.
            _Connection.ChangeDatabase(triggerParent.Parent.Name)
            If Not String.IsNullOrEmpty(info.tr_PreCreate) Then
                ' GO is a client batch separator that SqlCommand cannot run, so its lines are
                ' removed and the whole pre-create script runs as one batch.
                Dim pcCmd As New SqlCommand(String.Join(vbCrLf, SplitBatchOnGo(info.tr_PreCreate)), _Connection)
                pcCmd.ExecuteNonQuery()
            End If

            ' Now Create the Trigger
            Dim insCmd As New SqlCommand(info.ToCreateString(triggerParent, IsSqlServer2005()), _Connection)
            insCmd.ExecuteNonQuery()
            CreateSucceeded(DBEObjectType.Trigger, info.tr_Name, GetProgressPercent(True, 1), False)

        Catch ex As Exception
            ' A failure in either the pre-create script or the trigger is reported here and not
            ' rethrown, so the caller goes on to the next object.
            RaiseError("Error Creating Trigger", "An error occurred while creating the Trigger [" & info.tr_Name & "].", GetProgressPercent(False, 1), _
             DBEObjectType.Trigger, ex)
        End Try
    End Sub

    Private Function CreateSmoIndex(ByVal IdxParent As Table, ByVal IdxInfo As IndexInfo) As Index
        Dim newIdx As New Index(IdxParent, IdxInfo.idx_name)

        ' Key columns are attached before the key type is chosen.
        For Each tmpIC As IndexedColumn In CreateSmoIndexedColumns(newIdx, IdxInfo)
            newIdx.IndexedColumns.Add(tmpIC)
        Next

        'This is the closest I can come to interpreting my type enumeration
        'for keys. Its not exactly correct, as SMO doesn't have a Composite Key
        Select Case IdxInfo.idx_type
            ' idx_type codes per the branches: 0 primary key, 1 alternate key, any other value a
            ' plain non-unique index.
            Case 0 'Primary Key
                newIdx.IndexKeyType = IndexKeyType.DriPrimaryKey
                newIdx.IsUnique = True

            Case 1 'Alternate Key
                ' An alternate key with idx_uniquetype 0 becomes a unique constraint; any other
                ' value gives a unique index with no constraint, e.g. type 1 with uniquetype 2
                ' yields IndexKeyType None and IsUnique True.
                If IdxInfo.idx_uniquetype = 0 Then
                    newIdx.IndexKeyType = IndexKeyType.DriUniqueKey
                Else
                    newIdx.IndexKeyType = IndexKeyType.None
                End If
                newIdx.IsUnique = True

            Case Else 'Index
                newIdx.IndexKeyType = IndexKeyType.None
                newIdx.IsUnique = False
        End Select

        'Clustered or Not (this is not set by key type, or uniqueness)
        newIdx.IsClustered = IdxInfo.idx_clustered

        'FillFactor if it's not zero
        If IdxInfo.idx_fillfactor > 0 Then
            ' CByte throws OverflowException above 255; PadIndex is only applied together with a
            ' positive fill factor, so a zero fill factor leaves both at SMO defaults.
            newIdx.FillFactor = CByte(IdxInfo.idx_fillfactor)
            newIdx.PadIndex = IdxInfo.idx_padindex
        End If

        'Return the completed Index object
        Return newIdx
    End Function

    Private Function CreateSmoIndexedColumns(ByVal Idx As Index, ByVal IdxInfo As IndexInfo) As IndexedColumn()
        Dim returnCols As New List(Of IndexedColumn)
        Dim tmpIdxFldInfo As IndexFieldInfo
        Dim tmpFldInfo As FieldInfo
        Dim tmpDR As DataRow
        Dim tmpIdxCol As IndexedColumn

        ' Each index-field row is resolved to a column name through _FieldsDS by field key; a
        ' missing field row throws.
        For Each tmpDR In _IndexFieldsDS.Tables(0).Select("idf_idx_pk=" & IdxInfo.idx_pk.ToString)
            tmpIdxFldInfo = New IndexFieldInfo(tmpDR)
            tmpFldInfo = New FieldInfo(_FieldsDS.Tables(0).Select("fld_pk=" & tmpIdxFldInfo.idf_fieldpk.ToString)(0))
            ' The third argument is True only for a descending column.
            tmpIdxCol = New IndexedColumn(Idx, tmpFldInfo.fld_name, tmpIdxFldInfo.idf_direction = IndexOrder.Descending)
            returnCols.Add(tmpIdxCol)
        Next

        Return returnCols.ToArray
    End Function

    Private Function CreateSmoObject(ByVal ObjectToCreate As ICreatable, ByVal ObjectName As String, ByVal ObjectType As DBEObjectType) As Boolean
        ' Defaults verboseLogging to False.
        Return CreateSmoObject(ObjectToCreate, ObjectName, ObjectType, False)
    End Function

    Private Function CreateSmoObject(ByVal ObjectToCreate As ICreatable, ByVal ObjectName As String, ByVal ObjectType As DBEObjectType, ByVal verboseLogging As Boolean) As Boolean
        Try
            ' Indexes skip Create and go through CreateIndexOnServer, whose result is returned as
            ' is, so CreateSucceeded is not called here for them; an exception from the cast or
            ' that call still reaches the Catch.
            If ObjectType = DBEObjectType.Index Then
                Return CreateIndexOnServer(CType(ObjectToCreate, Index))
            End If

            ObjectToCreate.Create()
            CreateSucceeded(ObjectType, ObjectName, GetProgressPercent(True, 1), verboseLogging)
            Return True
        Catch ex As Exception
            ' A failure passes True to GetProgressPercent just like success, is reported through
            ' CreateFailed, and the function then returns False.
            CreateFailed(ObjectType, ObjectName, GetProgressPercent(True, 1), ex)
        End Try

        Return False
    End Function

    Private Function CreateSmoTable(ByVal TblParent As Database, ByVal TblInfo As TableInfo, ByVal TempTable As Boolean) As Table
        Dim newSmoTable As Table
        If TempTable Then
            ' A temporary copy gets the "Tmp_" prefix, e.g. "Orders" becomes "Tmp_Orders", in the
            ' same schema.
            newSmoTable = New Table(TblParent, "Tmp_" & TblInfo.tbl_name)
        Else
            newSmoTable = New Table(TblParent, TblInfo.tbl_name)
        End If
        ' Columns are added in fld_rank order, which sets their order in the created table.
        For Each lupRow As DataRow In _FieldsDS.Tables(0).Select("fld_tbl_pk=" & TblInfo.tbl_pk.ToString, "fld_rank")
            'get lookup and insert data
            Dim fiInfo As New FieldInfo(lupRow)
            Dim newSmoColumn As Column = CreateSmoColumn(newSmoTable, fiInfo)
            newSmoTable.Columns.Add(newSmoColumn)
        Next lupRow

        newSmoTable.Schema = TblInfo.tbl_schema

        ' The description is stored as the MS_Description extended property only when non-empty.
        If TblInfo.tbl_desc.Length > 0 Then
            newSmoTable.ExtendedProperties.Add(New ExtendedProperty(newSmoTable, "MS_Description", TblInfo.tbl_desc))
        End If

        Try
            'Set the FileGroup
            Dim fgRow As DataRow = _
            _FileGroupsDS.Tables(0).Select("fg_pk=" & TblInfo.tbl_filegroup)(0)
            Dim fgInfo As FileGroupInfo = New FileGroupInfo(fgRow)
            newSmoTable.FileGroup = fgInfo.fg_name
        Catch fgex As Exception
            'Do nothing, as the FG might not be set
        End Try

        Return newSmoTable
    End Function

    Private Function CreateSmoView(ByVal VwParent As Database, ByVal VwInfo As ViewInfo) As View
        Dim newSmoView As New View(VwParent, VwInfo.vw_name)

        newSmoView.Schema = VwInfo.vw_schema
        newSmoView.TextBody = VwInfo.vw_sqltext
        ' With TextMode False, SMO builds the CREATE VIEW header from the object's properties and
        ' TextBody holds only the view's query.
        newSmoView.TextMode = False

        newSmoView.IsSchemaBound = VwInfo.vw_bindtoschema

        Return newSmoView
    End Function

    Private Function CreateSmoViewIndex(ByVal IdxParent As View, ByVal VidxInfo As ViewIndexInfo) As Index
        ' Unlike CreateSmoIndex, type 1 here always becomes a unique key, with no uniqueness
        ' subtype check.
        Dim newIdx As New Index(IdxParent, VidxInfo.vidx_name)

        For Each tmpIC As IndexedColumn In CreateSmoViewIndexedColumns(newIdx, VidxInfo)
            newIdx.IndexedColumns.Add(tmpIC)
        Next

        'This is the closest I can come to interpreting my type enumeration
        'for keys. Its not exactly correct, as SMO doesn't have a Composite Key
        Select Case VidxInfo.vidx_indextype
            Case 0 'Primary Key
                newIdx.IndexKeyType = IndexKeyType.DriPrimaryKey
                newIdx.IsUnique = True

            Case 1 'Alternate Key
                newIdx.IndexKeyType = IndexKeyType.DriUniqueKey
                newIdx.IsUnique = True

            Case Else 'Index
                newIdx.IndexKeyType = IndexKeyType.None
                newIdx.IsUnique = False
        End Select

        'Clustered or Not (this is not set by key type, or uniqueness)
        newIdx.IsClustered = VidxInfo.vidx_clustered

        'FillFactor if it's not zero
        If VidxInfo.vidx_fillfactor > 0 Then
            ' Same range rule as table indexes: CByte throws above 255, and PadIndex applies only
            ' with a positive fill factor.
            newIdx.FillFactor = CByte(VidxInfo.vidx_fillfactor)
            newIdx.PadIndex = VidxInfo.vidx_padindex
        End If

        'Return the completed Index object
        Return newIdx
    End Function

    Private Function CreateSmoViewIndexedColumns(ByVal Idx As Index, ByVal VidxInfo As ViewIndexInfo) As IndexedColumn()
        Dim returnCols As New List(Of IndexedColumn)
        Dim tmpVidxFldInfo As ViewIndexFieldInfo
        Dim tmpDR As DataRow
        Dim tmpIdxCol As IndexedColumn

        For Each tmpDR In _ViewIndexFieldsDS.Tables(0).Select("idf_vidx_pk=" & VidxInfo.vidx_pk.ToString)
            tmpVidxFldInfo = New ViewIndexFieldInfo(tmpDR)
            ' Column names come straight from idf_fieldname, with no lookup in _FieldsDS.
            tmpIdxCol = New IndexedColumn(Idx, tmpVidxFldInfo.idf_fieldname, (tmpVidxFldInfo.idf_direction = IndexOrder.Descending))
            returnCols.Add(tmpIdxCol)
        Next

        Return returnCols.ToArray
    End Function

    ''' <summary>
    ''' Deploys stored data for one deployment row: it resolves the target database, switches the
    ''' connection to it, then loads each table in the child hierarchy from its own data file.
    ''' </summary>
    Private Sub DeployDataSQL(ByVal ddRow As DataRow)
        Dim ddInfo As New DeploymentDataInfo(ddRow)
        Dim dbInfo As New DatabaseInfo( _
            _DatabasesDS.Tables(0). _
            Select("db_pk=" & ddInfo.dd_database.ToString)(0), _
            _DatabaseNames)

        ' Every insert made by DeployDataSQLFromFile runs against this database.
        _Connection.ChangeDatabase(dbInfo.db_name)

        'Get All the pkCol's We Need To Deploy Data For
        Dim allCDI As DBEChildTableInfo() = GetChildTablePKs(ddInfo.dd_table, _
         0, ddInfo.dd_childlevels, ddInfo.dd_fld_IfExistsField)
        For Each cdi As DBEChildTableInfo In allCDI
            ' One file per deployment row and table, e.g. dd_pk 7 and table "Orders" give the
            ' temporary folder followed by "DD_7_Orders.bin".
            Dim dataFile As String = GetTemporaryFolder() & "DD_" & ddInfo.dd_pk.ToString _
            & "_" & cdi.Name & ".bin"

            'Do All Rows in Table
            Dim allRC As Integer = DeployDataSQLFromFile(dataFile, cdi.PrimaryKey, _
             cdi.Name, cdi.NameAndSchema, CType(ddInfo.dd_mergetype, DBEDeploymentMergeType), cdi.ChildLevel, cdi.IfExistsFieldPk)

            'Complete Table Data
            DDTableComplete(cdi.Name, allRC, GetProgressPercent(True, allRC Mod 100))
        Next cdi
    End Sub

End Class

End Namespace
