Imports VelmeNex.ZennoRia.Diagnostics.ErrorLogger
Imports VelmeNex.ZennoRia.Utilities
Imports VelmeNex.ZennoRia.Components
Imports VelmeNex.ZennoRia.Data
Imports VelmeNex.ZennoRia.DBEngine.SQL.MultiDBVersioning
Imports Microsoft.Data.SqlClient
Imports System.Configuration
Imports Microsoft.SqlServer.Management.Smo

Namespace SQL

  Partial Public Class DatabaseMigrator
    Implements IDisposable


#Region "Variables"
#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Loads one table from its binary export through a generated stored procedure chosen by
    ''' MergeType. Returns the record count from the file header, or 0 when an
    ''' InsertOnlyWhenTableIsEmpty table already has rows.
    ''' </summary>
    Private Function DeployDataSQLFromFile(ByVal FileName As String, ByVal TablePK As Integer, ByVal TableName As String, ByVal tableNameAndSchemaName As String, ByVal MergeType As DBEDeploymentMergeType, ByVal CurrentLevel As Integer, ByVal ifExistsFieldPk As Integer) As Integer

      Dim cmd As SqlCommand = Nothing
      Dim fields As New Generic.List(Of DBEFieldInfo)
      Dim field As DBEFieldInfo
      Dim relationsShipRows As DataRow()
      Dim relationShipRow As DataRow
      Dim fieldName As String
      Dim x As Integer
      Dim br As System.IO.BinaryReader
      Dim fs As System.IO.FileStream
      Dim recordCount As Long
      Dim currentRecordCount As Integer = 0
      Dim length As Integer
      Dim hasIdentity As Boolean = False
      Dim currentPrimaryKey As Object = Nothing
      Dim primaryKeyFieldname As String = String.Empty
      Dim sqlStrings() As String = Nothing
      Dim setPKsForFields As New Generic.Dictionary(Of String, Integer)
      Dim ticks As Long
      Dim doInsert As Boolean = True
      Dim ifExistsCommand As SqlCommand = Nothing
      Dim ifExistsField As New DBEFieldInfo()

      'if all we need to do is to put the data in only if the table is empty then do a quick check now
      If MergeType = DBEDeploymentMergeType.InsertOnlyWhenTableIsEmpty Then

        'check to see if there are come rows in the table
        Using countCmd As New SqlCommand("SELECT COUNT(*) FROM " & TableName, _Connection)

          ' A non-empty table loads nothing and reports 0 records.
          If CType(countCmd.ExecuteScalar, Integer) > 0 Then
            'table is not empty don't do anything
            Return 0
          End If
        End Using

      ElseIf MergeType = DBEDeploymentMergeType.InsertNotExists Then

        ' No connection is attached here. It is assigned for each row just before the check runs.
        ifExistsCommand = New SqlCommand("SELECT COUNT(*) FROM " + TableName + " WHERE ")
        ifExistsCommand.CommandTimeout = 0

        'get the if exists field
        Dim ifExistsFieldRow() As DataRow = _FieldsDS.Tables(0).Select("fld_pk=" & ifExistsFieldPk.ToString, "fld_rank")

        'if we got a field create the if exists clause on the command
        If ifExistsFieldRow.Length > 0 Then

          'store the if exists field
          ifExistsField = New DBEFieldInfo()
          With ifExistsField
            .Name = CType(ifExistsFieldRow(0)("fld_name"), String)
            .DataType = CType(ifExistsFieldRow(0)("fld_type"), SqlDbType)
            .Size = CType(ifExistsFieldRow(0)("fld_size"), Integer)
            .IsPrimaryKey = CType(ifExistsFieldRow(0)("fld_primarykey"), Boolean)
          End With

          'add the field to the sql
          ifExistsCommand.CommandText &= ifExistsField.Name & " = @ifExistsFieldValue"
          'and the parameter
          ifExistsCommand.Parameters.Add("@ifExistsFieldValue", ifExistsField.DataType)
        Else
          'we won't be able to do if exists statements so we can just do inserts
          ifExistsCommand.Dispose()
          ' With no if-exists field, the check is skipped and every row is inserted.
          ifExistsCommand = Nothing
        End If

      End If

      'if we are doing a merge by saving off the data primary keys first setup the storage variables
      If MergeType = DBEDeploymentMergeType.InsertMergeWithStoredPrimaryKeys Then

        'see if the table we are about to deploy needs to store off primary keys
        If Not _StoredOffPKs.ContainsKey(TablePK) Then
          ' The map for this table persists across calls, so tables deployed later can read it.
          _StoredOffPKs.Add(TablePK, New Generic.Dictionary(Of Object, Object))
        End If

        'go get all relationships where the current table is a foriegn key
        relationsShipRows = _RelationshipsDS.Tables(0).Select("rl_foreignkeytable=" & TablePK.ToString)

        'for each relationship we need to add how this table to set the primary key for
        For Each relationShipRow In relationsShipRows

          'get the field name
          fieldName = CType(_FieldsDS.Tables(0).Select("fld_pk=" & CType(relationShipRow("rl_foreignkeyfield"), Integer).ToString)(0)("fld_name"), String)

          'and store away in a list for later
          setPKsForFields.Add(fieldName, CType(relationShipRow("rl_primarykeytable"), Integer))
        Next

      End If

      'for each field in the table, store off the necessary information
      For Each dr As DataRow In _FieldsDS.Tables(0).Select("fld_tbl_pk=" & TablePK.ToString, "fld_rank")

        field = New DBEFieldInfo
        With field
          .Name = CType(dr("fld_name"), String)
          .DataType = CType(dr("fld_type"), SqlDbType)
          .Size = CType(dr("fld_size"), Integer)
          .Precision = CType(dr("fld_precision"), Integer)
          .Scale = CType(dr("fld_scale"), Integer)
          .IsPrimaryKey = CType(dr("fld_primarykey"), Boolean)
        End With

        ' If more than one field is flagged as primary key, the last one by rank is used.
        If field.IsPrimaryKey Then
          primaryKeyFieldname = field.Name
        End If

        'add the field
        fields.Add(field)
      Next

      'check to see if this table has an identity
      If _FieldsDS.Tables(0).Select("fld_tbl_pk=" & TablePK.ToString & " AND fld_identity=1").Length > 0 Then
        hasIdentity = True
      End If

      'based on the merge type create the sp and load from the string
      Select Case MergeType

        Case DBEDeploymentMergeType.InsertMergeWithStoredPrimaryKeys, DBEDeploymentMergeType.InsertNotExists
          ' The builder script is split on " GO". It must yield at least two batches: element 0
          ' and element 1 are executed in order.
          sqlStrings = BuildMergeSP(TableName, fields.ToArray).Split(New String() {" GO"}, StringSplitOptions.RemoveEmptyEntries)

        Case DBEDeploymentMergeType.InsertOnlyWhenTableIsEmpty, DBEDeploymentMergeType.OverwriteExisiting
          sqlStrings = BuildOverwriteSP(TableName, fields.ToArray, hasIdentity).Split(New String() {" GO"}, StringSplitOptions.RemoveEmptyEntries)

        Case DBEDeploymentMergeType.IgnoreExisiting
          sqlStrings = BuildIgnoreSP(TableName, fields.ToArray, hasIdentity).Split(New String() {" GO"}, StringSplitOptions.RemoveEmptyEntries)

        ' Returns before any stored procedure is created. BulkInsert works only through
        ' SqlBulkCopy.
        Case DBEDeploymentMergeType.BulkInsert

          'if this is a bulk insert then we can skip setting up the cmd and go directly to the bulk inserters
          Return DeployUsingBulkInserts(FileName, TableName, tableNameAndSchemaName, fields)

      End Select

      'create the sp
      cmd = New SqlCommand(sqlStrings(0), _Connection)
      cmd.ExecuteNonQuery()

      'load up the create sql
      cmd = New SqlCommand(sqlStrings(1), _Connection)
      cmd.ExecuteNonQuery()

      Select Case MergeType
        Case DBEDeploymentMergeType.IgnoreExisiting
          ' The procedure name is the table name plus a suffix. It has to match the procedure
          ' created by the script just executed.
          cmd = New SqlCommand(TableName & "InsertIgnore", _Connection)
        Case DBEDeploymentMergeType.InsertMergeWithStoredPrimaryKeys, DBEDeploymentMergeType.InsertNotExists
          cmd = New SqlCommand(TableName & "InsertMerge", _Connection)
        Case DBEDeploymentMergeType.OverwriteExisiting, DBEDeploymentMergeType.InsertOnlyWhenTableIsEmpty
          cmd = New SqlCommand(TableName & "InsertOverwrite", _Connection)
      End Select

      ' Parameters are added in field rank order, so cmd.Parameters(x) always matches fields(x).
      ' The read loop and the pk handling both index by that position.
      cmd.CommandType = CommandType.StoredProcedure
      cmd.CommandTimeout = 0
      'add the parameters
      For x = 0 To fields.Count - 1

        'add the parameter
        Select Case fields(x).DataType

          'any of the binary works as image
          Case SqlDbType.Binary, SqlDbType.VarBinary
            ' When IsSqlServer2005 returns False and a field's size is -1, the legacy Image, Text
            ' and NText types are used instead.
            If Not IsSqlServer2005() AndAlso fields(x).Size = -1 Then
              cmd.Parameters.Add("@" & fields(x).Name, SqlDbType.Image)
            Else
              cmd.Parameters.Add("@" & fields(x).Name, fields(x).DataType, fields(x).Size)
            End If

          Case SqlDbType.VarChar, SqlDbType.Char
            If Not IsSqlServer2005() AndAlso fields(x).Size = -1 Then
              cmd.Parameters.Add("@" & fields(x).Name, SqlDbType.Text)
            Else
              cmd.Parameters.Add("@" & fields(x).Name, fields(x).DataType, fields(x).Size)
            End If

          Case SqlDbType.NChar, SqlDbType.NVarChar
            If Not IsSqlServer2005() AndAlso fields(x).Size = -1 Then
              cmd.Parameters.Add("@" & fields(x).Name, SqlDbType.NText)
            Else
              cmd.Parameters.Add("@" & fields(x).Name, fields(x).DataType, fields(x).Size)
            End If

          Case Else
            cmd.Parameters.Add("@" & fields(x).Name, fields(x).DataType)
        End Select

        'add the direction on merges
        If MergeType = DBEDeploymentMergeType.InsertMergeWithStoredPrimaryKeys OrElse MergeType = DBEDeploymentMergeType.InsertNotExists Then
          If fields(x).IsPrimaryKey Then
            ' The stored procedure hands back the new key as its return value. The pk value is
            ' stored only for InsertMergeWithStoredPrimaryKeys, not for InsertNotExists.
            cmd.Parameters(x).Direction = ParameterDirection.ReturnValue
          End If
        End If

      Next

      'open the file
      fs = New System.IO.FileStream(FileName, System.IO.FileMode.Open)
      ' ReadString expects strings with a length prefix, encoded in UTF-32. Fields must appear in
      ' the file in fld_rank order with the same types, or every later value is read from the
      ' wrong offset.
      br = New System.IO.BinaryReader(fs, System.Text.Encoding.UTF32)

      Try
        'skip past first long for record count
        recordCount = br.ReadInt64

        DDInitialProgressReport(TableName, GetProgressPercent(False, 1))

        'read in the data and add it, reading ended at the record count because
        'that is used to determine when we are done
        Do Until br.BaseStream.Position >= br.BaseStream.Length

          ' Each Case reads the exact number of bytes that type was written with. Strings and byte
          ' arrays carry their own length.
          For x = 0 To fields.Count - 1

            'retrieve the parameter for efficiency sake
            With cmd.Parameters(x)

              'based on the type read in the correlating information type
              Select Case fields(x).DataType

                Case SqlDbType.BigInt
                  .Value = br.ReadInt64

                Case SqlDbType.Image, SqlDbType.Binary, SqlDbType.VarBinary, SqlDbType.Timestamp
                  'read in the length so we'll know how many bytes to grab
                  length = br.ReadInt32

                  'read in the byte array
                  .Value = br.ReadBytes(length)

                Case SqlDbType.Bit
                  .Value = br.ReadBoolean

                Case SqlDbType.Text, SqlDbType.VarChar, SqlDbType.Char
                  .Value = br.ReadString

                Case SqlDbType.NText, SqlDbType.NVarChar, SqlDbType.NChar
                  .Value = br.ReadString

                Case SqlDbType.DateTime, SqlDbType.SmallDateTime
                  'read in the ticks
                  Try
                    ticks = br.ReadInt64

                    ' Dates are stored as .NET ticks. An out-of-range value is rethrown with the
                    ' tick count so the bad record can be found.
                    .Value = New Date(ticks)
                  Catch ex As Exception
                    Throw New Exception("DateTime parsing error.  Ticks: " & ticks.ToString, ex)
                  End Try

                Case SqlDbType.Decimal, SqlDbType.Money, SqlDbType.SmallMoney
                  .Value = br.ReadDecimal

                Case SqlDbType.Int
                  .Value = br.ReadInt32

                Case SqlDbType.Float
                  .Value = br.ReadDouble

                Case SqlDbType.SmallInt
                  .Value = br.ReadInt16

                Case SqlDbType.TinyInt
                  .Value = br.ReadByte

                Case SqlDbType.Real
                  .Value = br.ReadSingle

                Case SqlDbType.UniqueIdentifier
                  'The long term solution here will be to put the guid directly on the disk
                  'but for how this is simply reading/writing out to a string.
                  .Value = New Guid(br.ReadString)

                ' Nothing is read from the stream for Variant fields, so the file can hold no bytes
                ' for them.
                Case SqlDbType.Variant
                  'NO COMPLEX DATA TYPES ARE CURRENTLY READ

              End Select

              ' Copies the value before a foreign key is remapped or the pk is set to Nothing, so
              ' the exists check uses the value exactly as it was read from the file.
              If MergeType = DBEDeploymentMergeType.InsertNotExists AndAlso Not ifExistsCommand Is Nothing AndAlso fields(x).Name.Equals(ifExistsField.Name) Then
                ifExistsCommand.Parameters(0).Value = .Value
              End If

              'if we are doing an import merge with stored off pks and this is not the first set of iterations then modify the pk and foreign keys stored off
              ' with the newly created keys
              If MergeType = DBEDeploymentMergeType.InsertMergeWithStoredPrimaryKeys AndAlso _
                 CurrentLevel > 0 AndAlso setPKsForFields.ContainsKey(fields(x).Name) Then

                'if we're changing the foreign key, change the associated value
                .Value = _StoredOffPKs(setPKsForFields(fields(x).Name)).Item(.Value)
              End If

              'if this field is a primary key and we're doing and insert merge with stores off pk's 
              ' set the value to null so the sproc will return newly created value
              If fields(x).IsPrimaryKey AndAlso MergeType = DBEDeploymentMergeType.InsertMergeWithStoredPrimaryKeys Then

                'store off the pk value so we know what it once was
                currentPrimaryKey = .Value

                'set the pk value to null so the sproc will return the newly created pk value
                .Value = Nothing
              End If

            End With

          Next

          'check to see if we are deploying or not on an insert_not_exists
          If MergeType = DBEDeploymentMergeType.InsertNotExists AndAlso Not ifExistsCommand Is Nothing Then

            'make sure the sql's are matched up
            ifExistsCommand.Connection = _Connection
            'check to see if we do in fact need to insert
            If CType(ifExistsCommand.ExecuteScalar, Integer) > 0 Then
              ' An existing match skips the insert, but the record is still counted for progress.
              doInsert = False
            Else
              doInsert = True
            End If

          Else
            'we always deploy if not doing inserts not exists
            doInsert = True
          End If

          If doInsert Then
            cmd.ExecuteNonQuery()
          End If

          'if we are saving off the primary key do that now
          If MergeType = DBEDeploymentMergeType.InsertMergeWithStoredPrimaryKeys Then
            ' Maps the row's old key to the new key the procedure returned through the ReturnValue
            ' parameter. Child tables read this map later to remap their foreign keys. A repeated
            ' old key makes Dictionary.Add throw.
            _StoredOffPKs.Item(TablePK).Add(currentPrimaryKey, cmd.Parameters("@" & primaryKeyFieldname).Value)
          End If

          currentRecordCount += 1
          _ProgressPointer += 1

          ' _ProgressPointer is counted across all tables, not per table. If it is at 250 when a
          ' table starts, the first report comes after 50 rows.
          If Me._ProgressPointer Mod 100 = 0 Then
            ' The header count is converted to Integer. A count above Integer.MaxValue throws
            ' OverflowException.
            DDProgressReport(TableName, currentRecordCount, CType(recordCount, Integer), GetProgressPercent(False, 1))
            Raise_ProgressChanged(GetProgressPercent(False, 1))
          End If

        Loop
      Finally
        'close the file handle
        br.Close()
      End Try

      ' Returns the count from the file header, not the number of rows actually inserted. Rows
      ' skipped by InsertNotExists are still counted.
      Return CType(recordCount, Integer)

    End Function

    ''' <summary>
    ''' Deploys data using bulk inserts in the process.  It deploys both inserts and merge/overwrite based on clearing
    ''' out the data in the table--whatever version of data is being deployed, it will be there.
    ''' </summary>
    ''' <param name="fileName">Used to specify the file to load data from.</param>
    ''' <param name="tableName">Used to setup to the delete sql.</param>
    ''' <param name="tableNameAndSchemaName">The table name and schema name is used to determine which schema to deploy the data to.</param>
    Private Function DeployUsingBulkInserts(ByVal fileName As String, ByVal tableName As String, ByVal tableNameAndSchemaName As String, ByVal fields As Generic.List(Of DBEFieldInfo)) As Integer

      Dim Data As System.IO.BinaryReader
      Dim fileStream As System.IO.FileStream
      Dim recordCount As Long
      Dim length As Integer
      Dim currentRecordCount As Integer = 0
      Dim bulkInserter As SqlBulkCopy
      Dim dataTable As New DataTable(tableName)
      Dim dr As DataRow
      Dim ticks As Long
      Dim rowsToInsert As New Generic.List(Of DataRow)

      'setup the bulk inserter
      bulkInserter = New SqlBulkCopy(_ConnectionString & If(_ConnectionString.EndsWith(";"), String.Empty, ";") & "database=" & _Connection.Database & ";", SqlBulkCopyOptions.KeepIdentity)

      'open the file
      fileStream = New System.IO.FileStream(fileName, System.IO.FileMode.Open)
      Data = New System.IO.BinaryReader(fileStream, System.Text.Encoding.UTF32)

      Try
        recordCount = Data.ReadInt64

        DDInitialProgressReport(tableName, GetProgressPercent(False, 1))

        For Each field As DBEFieldInfo In fields
          ' Columns follow field order, with CLR types converted from the SqlDbType. Each column
          ' maps by the same name to the destination table.
          dataTable.Columns.Add(New DataColumn(field.Name, DataBasics.ConvertSqlDbTypeToSystemType(field.DataType)))
        Next

        'delete the data that is currently there
        With New SqlCommand("DELETE FROM " & tableNameAndSchemaName)
          .Connection = _Connection
          .CommandTimeout = 0
          .ExecuteNonQuery()
        End With

        'setup the bulk inserter
        bulkInserter.BatchSize = 100
        bulkInserter.DestinationTableName = tableNameAndSchemaName
        bulkInserter.NotifyAfter = 100

        'setup the column mappings
        For Each dcColumn As DataColumn In dataTable.Columns
          bulkInserter.ColumnMappings.Add(dcColumn.ColumnName, dcColumn.ColumnName)
        Next

        'read in the data and add it, reading ended at the record count because
        'that is used to determine when we are done
        Do Until Data.BaseStream.Position >= Data.BaseStream.Length

          ' NewRow only creates the row. Rows are never added to dataTable; they are sent as an
          ' array instead.
          dr = dataTable.NewRow

          For index As Integer = 0 To fields.Count - 1

            Select Case fields(index).DataType

              Case SqlDbType.BigInt
                dr(fields(index).Name) = Data.ReadInt64

              Case SqlDbType.Image, SqlDbType.Binary, SqlDbType.VarBinary, SqlDbType.Timestamp
                'read in the length so we'll know how many bytes to grab
                length = Data.ReadInt32

                'read in the byte array
                dr(fields(index).Name) = Data.ReadBytes(length)

              Case SqlDbType.Bit
                dr(fields(index).Name) = Data.ReadBoolean

              Case SqlDbType.Text, SqlDbType.VarChar, SqlDbType.Char
                dr(fields(index).Name) = Data.ReadString

              Case SqlDbType.NText, SqlDbType.NVarChar, SqlDbType.NChar
                dr(fields(index).Name) = Data.ReadString

              Case SqlDbType.DateTime, SqlDbType.SmallDateTime
                'read in the ticks
                Try
                  ticks = Data.ReadInt64

                  dr(fields(index).Name) = New Date(ticks)
                Catch ex As Exception
                  Throw New Exception("DateTime parsing error.  Ticks: " & ticks.ToString, ex)
                End Try

              Case SqlDbType.Decimal, SqlDbType.Money, SqlDbType.SmallMoney
                dr(fields(index).Name) = Data.ReadDecimal

              Case SqlDbType.Int
                dr(fields(index).Name) = Data.ReadInt32

              Case SqlDbType.Float
                dr(fields(index).Name) = Data.ReadDouble

              Case SqlDbType.SmallInt
                dr(fields(index).Name) = Data.ReadInt16

              Case SqlDbType.TinyInt
                dr(fields(index).Name) = Data.ReadByte

              Case SqlDbType.Real
                dr(fields(index).Name) = Data.ReadSingle

              Case SqlDbType.UniqueIdentifier
                'The long term solution here will be to put the guid directly on the disk
                'but for how this is simply reading/writing out to a string.
                dr(fields(index).Name) = New Guid(Data.ReadString)

            End Select

          Next

          'increment the record count
          currentRecordCount += 1

          'increment the progress pointer
          _ProgressPointer += 1

          'only add a row when we are ready to write data
          rowsToInsert.Add(dr)

          'write the data and report progress every 100 times
          If Me._ProgressPointer Mod 100 = 0 Then

            DDProgressReport(tableName, currentRecordCount, CType(recordCount, Integer), GetProgressPercent(False, 1))

            bulkInserter.WriteToServer(rowsToInsert.ToArray)
            rowsToInsert.Clear()

            'Report the progress; the pointer already counts each record
            Raise_ProgressChanged(GetProgressPercent(False, 1))
          End If

        Loop

        'write out any remaining data
        If rowsToInsert.Count > 0 Then
          bulkInserter.WriteToServer(rowsToInsert.ToArray)
        End If
      Finally
        'close the file handle
        Data.Close()

        bulkInserter.Close()
      End Try

      dataTable.Dispose()

      Return CType(recordCount, Integer)

    End Function

    Private Sub DeployDataThread()

      Dim dataTableRow As DataRow
      Dim databases As New Generic.List(Of String)
      Dim deployDataInfo As DeploymentDataInfo
      Dim tableInfo As TableInfo
      Dim databaseInfo As DatabaseInfo
      Dim databaseName As String
      Dim pk As Integer

      ' Any exception goes straight to RaiseError. Foreign keys are turned back on either way, but
      ' DDComplete runs only when every table loads. The connection is closed either way.
      Try

        'open the connection
        _Connection.Open()

        'setup the max for a data deploy
        SetMaxForDataDeployment()

        'make a list of all of the databases we're deploying to
        For Each pk In _DeployDataPKs
          ' Select(...)(0) throws IndexOutOfRangeException when no matching deployment, table or
          ' database row exists.
          deployDataInfo = New DeploymentDataInfo(_DeployDataDS.Tables(0).Select("dd_pk=" & pk.ToString)(0))
          tableInfo = New TableInfo(_TablesDS.Tables(0).Select("tbl_pk=" & deployDataInfo.dd_table.ToString)(0))
          databaseInfo = New DatabaseInfo(_DatabasesDS.Tables(0).Select("db_pk=" & tableInfo.tbl_db_pk.ToString)(0), _DatabaseNames)

          ' Each database appears once, so its foreign keys are switched off and on exactly once.
          If Not databases.Contains(databaseInfo.db_name) Then
            databases.Add(databaseInfo.db_name)
          End If
        Next

        ' The keys are turned back on even when a table fails to load.
        Try
          'turn off the constraints
          For Each databaseName In databases
            TurnOffAllForeignKeys(databaseName)
          Next

          ' Tables load in _DeployDataPKs order. For InsertMergeWithStoredPrimaryKeys a parent table
          ' must come before its children, because a child looks up the parent's key map in
          ' _StoredOffPKs.
          For Each pk In _DeployDataPKs

            dataTableRow = _DeployDataDS.Tables(0).Select("dd_pk=" & pk.ToString)(0)

            'make a decision based on the type
            Select Case CType(dataTableRow("dd_type"), DBEDeploymentDataImportType)

              Case DBEDeploymentDataImportType.XML
                DeployDataXML(dataTableRow)

              Case DBEDeploymentDataImportType.SQL
                DeployDataSQL(dataTableRow)

            End Select

          Next
        Finally
          'turn on the constraints
          For Each databaseName In databases
            TurnOnAllForeignKeys(databaseName)
          Next
        End Try

        DDComplete()

      Catch ex As Exception
        RaiseError("Error Deploying Data", "An error occurred while deploying the data to the server.", GetProgressPercent(False, 1), DBEObjectType.Data, ex)
      Finally

        _Connection.Close()

      End Try

    End Sub

    ''' <summary>
    ''' Deploys all of the data for a specific row in the deployment info table
    ''' using the xml method.
    ''' </summary>
    ''' <param name="DeployDataRow">The current DeployDataRow from the DataSet</param>
    ''' <remarks></remarks>
    Private Sub DeployDataXML(ByVal DeployDataRow As DataRow)
      Dim ddInfo As New DeploymentDataInfo(DeployDataRow)
      Dim dbInfo As New DatabaseInfo(_DatabasesDS.Tables(0).Select("db_pk=" & ddInfo.dd_database.ToString)(0), _DatabaseNames)
      Dim rows As DataSet = Nothing
      Dim bulkInserter As SqlBulkCopy

      _Connection.ChangeDatabase(dbInfo.db_name)

      ' The set's table and its child levels are found as DeployDataSQL finds them. Each one's rows
      ' come as DataSet XML beside the data files, e.g. DD_7_Orders.xml.
      For Each cdi As DBEChildTableInfo In GetChildTablePKs(ddInfo.dd_table, 0, ddInfo.dd_childlevels, ddInfo.dd_fld_IfExistsField)
        CreateDataSetFromXML(rows, GetTemporaryFolder() & "DD_" & ddInfo.dd_pk.ToString & "_" & cdi.Name & ".xml")

        DDInitialProgressReport(cdi.Name, GetProgressPercent(False, 1))

        bulkInserter = New SqlBulkCopy(_ConnectionString & If(_ConnectionString.EndsWith(";"), String.Empty, ";") & "database=" & _Connection.Database & ";", SqlBulkCopyOptions.KeepIdentity)
        bulkInserter.DestinationTableName = cdi.NameAndSchema
        For Each dcColumn As DataColumn In rows.Tables(0).Columns
          bulkInserter.ColumnMappings.Add(dcColumn.ColumnName, dcColumn.ColumnName)
        Next
        bulkInserter.WriteToServer(rows.Tables(0).Select())
        bulkInserter.Close()

        DDTableComplete(cdi.Name, rows.Tables(0).Rows.Count, GetProgressPercent(True, rows.Tables(0).Rows.Count Mod 100))
      Next
    End Sub

    ''' <summary>
    ''' Failures are reported through RaiseError and are not rethrown to the caller.
    ''' </summary>
    Private Sub DeployMetaDataThread()

      Try

        _Connection.Open()

        'ensure the databases
        EnsureDatabases()

      Catch ex As Exception
        RaiseError("Error Deploying Meta-Data", "An error occurred while deploying the meta-data to the server.", GetProgressPercent(False, 1), DBEObjectType.Server, ex)
      Finally

        'close everything out
        Close()

      End Try

    End Sub

    ''' <summary>
    ''' Deplys all of the stored procedures of the given priority to the database.
    ''' </summary>
    ''' <param name="parent">The database object which the views shoudl be deployed to</param>
    ''' <param name="dbInfo">The dbInfo object which contains the information about the views that should be deplyoed.</param>
    ''' <param name="priority">The priority of the procedures to deploy.</param>
    ''' <remarks></remarks>
    Private Sub DeploySprocsOfPriority(ByVal parent As Database, ByVal dbInfo As DatabaseInfo, ByVal priority As Integer)

      Dim sprocInfo As StoredProcedureInfo

      'Go through each stored procedure in the infocollection
      For Each dr As DataRow In _StoredProceduresDS.Tables(0).Select("sp_db_pk=" & dbInfo.db_pk.ToString & " AND sp_priority=" & priority.ToString)

        'grab the sprocInfo object for easier access
        sprocInfo = New StoredProcedureInfo(dr)

        'check to see if the sproc we're looking deploying requires a particular version of sql.  If it
        'doesn't or there's no server object, just bypass the check and use step it up to the deployment
        'step.  Otherwise, test for the correct version of sql.
        If Not sprocInfo.sp_RequireVersion OrElse _SQLServer Is Nothing OrElse _SQLServer.Version.Major >= sprocInfo.sp_RequiredMajorVersion Then

          Try

            'if there's a pre-create step, execute it.
            If Not String.IsNullOrEmpty(sprocInfo.sp_precreate) Then
              ' The GO lines are removed, so the pre-create text runs as one batch.
              With New SqlCommand(String.Join(vbCrLf, SplitBatchOnGo(sprocInfo.sp_precreate)), _Connection)

                .ExecuteNonQuery()

              End With
            End If

            'create a command object with the full text of the sproc creation process inside
            With New SqlCommand(sprocInfo.ToCreateString(IsSqlServer2005), _Connection)

              .ExecuteNonQuery()

              SetPriorityOnObject(dbInfo.db_name, sprocInfo.sp_schema, "PROCEDURE", sprocInfo.sp_name, sprocInfo.sp_priority)
              CreateSucceeded(DBEObjectType.StoredProcedure, sprocInfo.sp_name, GetProgressPercent(False, 1), False)

              Me.IncrementProgress()

            End With

          Catch ex As Exception
            ' Errors are caught per procedure, so the rest of that priority still deploys.
            RaiseError("Error Creating Stored Procedure", "An error occurred while creating the stored procedure [" & sprocInfo.sp_schema & "].[" & sprocInfo.sp_name & "].", GetProgressPercent(False, 1), DBEObjectType.StoredProcedure, ex)
          End Try

        End If

      Next

    End Sub

    ''' <summary>
    ''' Deploys every function of one priority for the database. Unlike procedures, functions have
    ''' no version check.
    ''' </summary>
    Private Sub DeployUdfsOfPriority(ByVal parent As Database, ByVal dbInfo As DatabaseInfo, ByVal priority As Integer)

      Dim udfInfo As FunctionInfo

      'Go through each stored procedure in the infocollection
      For Each dr As DataRow In _UserDefinedFunctionsDS.Tables(0).Select("udf_db_pk=" & dbInfo.db_pk.ToString & " AND udf_priority=" & priority.ToString)

        'grab the sprocInfo object for easier access
        udfInfo = New FunctionInfo(dr)

        Try

          'if there's a pre-create step, execute it.
          If Not String.IsNullOrEmpty(udfInfo.udf_PreCreate) Then
            With New SqlCommand(String.Join(vbCrLf, SplitBatchOnGo(udfInfo.udf_PreCreate)), _Connection)

              .ExecuteNonQuery()

            End With
          End If

          'create a command object with the full text of the sproc creation process inside
          With New SqlCommand(udfInfo.ToCreateString(IsSqlServer2005), _Connection)

            .ExecuteNonQuery()

            SetPriorityOnObject(dbInfo.db_name, udfInfo.udf_Schema, "FUNCTION", udfInfo.udf_Name, udfInfo.udf_Priority)
            CreateSucceeded(DBEObjectType.[Function], udfInfo.udf_Name, GetProgressPercent(False, 1), False)

            Me.IncrementProgress()

          End With

        Catch ex As Exception
          RaiseError("Error Creating UDF", "An error occurred while creating the UDF [" & udfInfo.udf_Schema & "].[" & udfInfo.udf_Name & "].", GetProgressPercent(False, 1), DBEObjectType.Function, ex)
        End Try

      Next

    End Sub

    ''' <summary>
    ''' Deplys all of the view of the given priority to the database.
    ''' </summary>
    ''' <param name="parent">The database object which the views should be deployed to</param>
    ''' <param name="dbInfo">The dbInfo object which contains the information about the views that should be deplyoed.</param>
    ''' <param name="priority">The priority of the views to deploy.</param>
    ''' <remarks></remarks>
    Private Sub DeployViewsOfPriority(ByVal parent As Database, ByVal dbInfo As DatabaseInfo, ByVal priority As Integer)

      Dim viewInfo As ViewInfo
      Dim view As Microsoft.SqlServer.Management.Smo.View

      'Go through each stored procedure in the infocollection
      For Each dr As DataRow In _ViewsDS.Tables(0).Select("vw_db_pk=" & dbInfo.db_pk.ToString & " AND vw_priority=" & priority.ToString)

        'grab the sprocInfo object for easier access
        viewInfo = New ViewInfo(dr)

        'get the smo view
        view = CreateSmoView(parent, viewInfo)

        ' Views are created through SMO rather than a raw SQL command.
        CreateSmoObject(view, viewInfo.vw_name, DBEObjectType.View, True)

        SetPriorityOnObject(dbInfo.db_name, viewInfo.vw_schema, "VIEW", viewInfo.vw_name, viewInfo.vw_priority)

        Me.IncrementProgress()
      Next

    End Sub

    Private Sub DropAllDeployedViewsSprocsAndUdfs(ByVal dbInfo As DatabaseInfo)

      Dim objectType As String = String.Empty

      'set the dbase
      _Connection.ChangeDatabase(dbInfo.db_name)

      For Each dr As DataRow In GetListOfViewsSprocsAndUdfsToDrop(dbInfo).Rows

        'determine the type of object to drop
        Select Case CType(dr("Type"), String).Trim

          Case "P"
            objectType = "PROCEDURE"

          Case "FN", "IF", "TF"
            objectType = "FUNCTION"

          Case "V"
            objectType = "VIEW"

        End Select

        ' Doubling "]" escapes names inside the brackets. A name a]b becomes [a]]b].
        Dim cmd As New SqlCommand("DROP " & objectType & " [" & CType(dr("Schema"), String).Replace("]", "]]") & "].[" & CType(dr("Name"), String).Replace("]", "]]") & "]", _Connection)

        Try
          cmd.ExecuteNonQuery()

        Catch ex As Exception
          ' A failed drop is reported and the remaining objects are still dropped.
          RaiseError("Error Dropping Object", "An error occurred while dropping an object from the database.", GetProgressPercent(False, 1), DBEObjectType.StoredProcedure, ex)
        End Try

      Next

    End Sub

#End Region


  End Class


End Namespace
