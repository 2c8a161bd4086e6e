Imports Microsoft.Data.SqlClient
Imports Microsoft.SqlServer.Management
Imports Microsoft.SqlServer.Management.Smo
Imports System.IO
Imports System.Text

Namespace SQL

    Partial Public Class DatabaseMigrator
        Implements IDisposable

#Region " Private Declarations "

#Region " Properties "

#End Region

#Region " Methods "

        '----------------------------------------------------------------------------
        'PURPOSE: 
        '
        '     Called by dev to indicate that they are going through the migration process.  This is
        '     useful for estimating how much it will take on the given computer to go through the entire
        '     process.  This sets the max of the progressindicator
        '
        'INPUT VARIABLES:
        '
        '    list of pks that we are going to insert
        '
        'OUTPUT VARIABLES:
        '
        '     Updated _ProgressMax variable
        '
        '----------------------------------------------------------------------------
        Private Sub SetMaxForDataDeployment()

            _ProgressMax = 0
            _ProgressPointer = 0

            ' The row count is the Int64 stored at the start of each data file for this key. CInt
            ' throws OverflowException once a file, or the running total, passes Integer.MaxValue.
            For Each Pk As Integer In _DeployDataPKs

                For Each File As String In System.IO.Directory.GetFiles(GetTemporaryFolder(), "DD_" & Pk & "_*.bin")

                    Dim fs As New System.IO.FileStream(File, System.IO.FileMode.Open)
                    Dim br As New System.IO.BinaryReader(fs)

                    'increment max by number of rows for this file
                    _ProgressMax += CInt(br.ReadInt64)

                    ' Closing the BinaryReader also closes the FileStream it wraps.
                    br.Close()

                Next

            Next

        End Sub

        '----------------------------------------------------------------------------
        'PURPOSE: 
        '
        '     Alter the given object and raise the events that will be subscribed to
        '     by the clients using the DBEngine interaction
        'INPUT VARIABLES:
        '
        '    ObjectToAlter:     SMO object that will be altered
        '    ObjectName:        Name of the object (id discrepencies b/w ObjectToAlter.Name)
        '    ObjectType:        Type of the object
        '
        'OUTPUT VARIABLES:
        '
        '     N/A
        '
        '----------------------------------------------------------------------------
        Private Sub AlterSmoObject(ByVal ObjectToAlter As Common.IAlterable, ByVal ObjectName As String, ByVal ObjectType As DBEObjectType)

            Try
                ' Indexes are rebuilt instead of simply altered, so changes to their settings are
                ' applied on the server.
                If ObjectType = DBEObjectType.Index Then
                    DirectCast(ObjectToAlter, Smo.Index).Alter(IndexOperation.Rebuild)
                Else
                    ObjectToAlter.Alter()
                End If
                ' Success and failure both advance progress by one step, so each object counts
                ' exactly once. Exceptions are reported through AlterFailed and never reach the
                ' caller.
                AlterSucceeded(ObjectType, ObjectName, GetProgressPercent(True, 1))
            Catch ex As Exception
                AlterFailed(ObjectType, ObjectName, GetProgressPercent(True, 1), ex)
            End Try

        End Sub

        '----------------------------------------------------------------------------
        'PURPOSE: 
        '       
        '     Checks to see if the given database has had the extended properties
        '     deployed to the server.  Whould be checked before we execute the 
        '     base table change sql commands
        'INPUT VARIABLES:
        '
        '     dbInfo: Database we are checking
        '
        'OUTPUT VARIABLES:
        '
        '     True if we have seen extended properites, false if NOT
        '
        '----------------------------------------------------------------------------
        Private Function AreExtendedPropertiesDeployed(ByVal dbInfo As DatabaseInfo) As Boolean

            Dim isDeployedFlag As Boolean

            ' Each database is queried at most once per migrator. A cached False is never
            ' refreshed, even if the property is deployed later in the same run.
            If _IsDdtDeployedFlagByDatabase.TryGetValue(dbInfo.db_pk, isDeployedFlag) Then
                Return isDeployedFlag
            End If

            ' With every level argument left as default, fn_listextendedproperty lists
            ' database-level properties of the database _Connection is currently using. The caller
            ' must switch the connection to dbInfo's database first, or the answer is cached under
            ' the wrong db_pk.
            Dim cmd As New SqlCommand("SELECT value FROM ::fn_listextendedproperty(@PropName, default, default, default, default, default, default)", _Connection)

            cmd.Parameters.AddWithValue("@PropName", "DDT_PropertiesDeployed").SqlDbType = SqlDbType.VarChar

            Dim result = cmd.ExecuteScalar
            If result Is Nothing OrElse result Is DBNull.Value Then
                isDeployedFlag = False
            Else
                isDeployedFlag = True
            End If

            _IsDdtDeployedFlagByDatabase.Add(dbInfo.db_pk, isDeployedFlag)

            Return isDeployedFlag

        End Function

        '----------------------------------------------------------------------------
        'PURPOSE: 
        '
        '     Builds the sql query-string which can be executed against the dbo.syscolumns table
        '     to get the properties for a given table
        '
        'INPUT VARIABLES:
        '
        '     N/A
        '
        'OUTPUT VARIABLES:
        '
        '     string:  query string
        '
        '----------------------------------------------------------------------------
        Private Function BuildFieldPropertiesQuery2000() As String

            Dim sb As New StringBuilder(3000)

            sb.AppendLine("SELECT")
            sb.AppendLine("clmns.name AS [Name],")
            sb.AppendLine("'Server[@Name=' + quotename(CAST(serverproperty(N'Servername') AS sysname),'''') + ']' + '/Database[@Name=' + quotename(db_name(),'''') + ']' + '/Table[@Name=' + quotename(tbl.name,'''') + ' and @Schema=' + quotename(stbl.name,'''') + ']' + '/Column[@Name=' + quotename(clmns.name,'''') + ']' AS [Urn],")

            ' InPrimaryKey is true when the column is a key column of the index selected by the
            ' status mask on ik.
            sb.AppendLine("CAST(ISNULL(cik.colid, 0) AS bit) AS [InPrimaryKey],")
            ' TOP 1 1 gives a single row even when the column belongs to several foreign keys.
            ' ISNULL turns "none" into 0.
            sb.AppendLine("CAST(ISNULL((select top 1 1 from dbo.sysforeignkeys AS colfk where colfk.fkey = clmns.colid and colfk.fkeyid = clmns.id), 0) AS bit) AS [IsForeignKey],")
            sb.AppendLine("usrt.name AS [DataType],")
            sb.AppendLine("ISNULL(baset.name, N'') AS [SystemType],")
            ' For character and binary types prec holds the declared length. For other types the
            ' stored length in bytes is used.
            sb.AppendLine("CAST(CASE WHEN baset.name IN (N'char', N'varchar', N'binary', N'varbinary', N'nchar', N'nvarchar') THEN clmns.prec ELSE clmns.length END AS int) AS [Length],")
            sb.AppendLine("CAST(clmns.xprec AS int) AS [NumericPrecision],")
            sb.AppendLine("CAST(clmns.xscale AS int) AS [NumericScale],")
            sb.AppendLine("CAST(clmns.isnullable AS bit) AS [Nullable],")
            sb.AppendLine("CAST(clmns.iscomputed AS bit) AS [Computed],")
            sb.AppendLine("COLUMNPROPERTY(OBJECT_ID(tbl.name),clmns.name,'IsIdentity') As [Identity],")
            sb.AppendLine("com.text As [DefaultText],")
            sb.AppendLine("props.value AS [MS_Description]")
            sb.AppendLine("FROM")
            sb.AppendLine("dbo.sysobjects AS tbl")
            sb.AppendLine("INNER JOIN dbo.sysusers AS stbl ON stbl.uid = tbl.uid")
            sb.AppendLine("INNER JOIN dbo.syscolumns AS clmns ON clmns.id=tbl.id")
            sb.AppendLine("LEFT OUTER JOIN dbo.sysindexes AS ik ON ik.id = clmns.id and 0 != ik.status & 0x0800")
            sb.AppendLine("LEFT OUTER JOIN dbo.sysindexkeys AS cik ON cik.indid = ik.indid and cik.colid = clmns.colid and cik.id = clmns.id")
            sb.AppendLine("LEFT OUTER JOIN dbo.systypes AS usrt ON usrt.xusertype = clmns.xusertype")
            sb.AppendLine("LEFT OUTER JOIN dbo.systypes AS baset ON baset.xusertype = clmns.xtype and baset.xusertype = baset.xtype")
            sb.AppendLine("LEFT OUTER JOIN dbo.syscomments AS com ON clmns.cdefault = com.id")
            sb.AppendLine("LEFT OUTER JOIN dbo.sysproperties AS props ON tbl.id = props.id and clmns.colid = props.smallid")
            sb.AppendLine("WHERE")
            ' The caller must supply @TableName and @TableSchema. Rows come back in column order.
            sb.AppendLine("((tbl.type='U' or tbl.type='S'))and(tbl.name=@TableName and stbl.name=@TableSchema)")
            sb.AppendLine("ORDER BY")
            sb.AppendLine("CAST(clmns.colid AS int) ASC")

            Return sb.ToString

        End Function

        '----------------------------------------------------------------------------
        'PURPOSE: 
        '
        '     Builds the sql query-string which can be executed against the sys catalog views
        '     to get the properties for a given table
        '
        'INPUT VARIABLES:
        '
        '     N/A
        '
        'OUTPUT VARIABLES:
        '
        '     string:  query string
        '
        '----------------------------------------------------------------------------
        Private Function BuildFieldPropertiesQuery2005() As String

            Dim sb As New StringBuilder(3000)

            sb.AppendLine("SELECT ")
            sb.AppendLine("clmns.name AS [Name], ")
            sb.AppendLine("clmns.column_id AS [ID], ")
            sb.AppendLine("clmns.is_nullable AS [Nullable], ")
            sb.AppendLine("CAST(COLUMNPROPERTY(clmns.object_id, clmns.name, N'IsComputed') AS bit) AS [Computed], ")
            sb.AppendLine("CAST(ISNULL(cik.index_column_id, 0) AS bit) AS [InPrimaryKey], ")
            sb.AppendLine("clmns.is_ansi_padded AS [AnsiPaddingStatus], ")
            sb.AppendLine("CAST(clmns.is_rowguidcol AS bit) AS [RowGuidCol], ")
            sb.AppendLine("ISNULL(ic.is_not_for_replication, 0) AS [NotForReplication], ")
            sb.AppendLine("CAST(COLUMNPROPERTY(clmns.object_id, clmns.name, N'IsFulltextIndexed') AS bit) AS [IsFullTextIndexed], ")
            sb.AppendLine("cc.is_persisted AS [IsPersisted], ")
            sb.AppendLine("clmns.collation_name AS [Collation], ")
            sb.AppendLine("CAST(ISNULL((select TOP 1 1 from sys.foreign_key_columns AS colfk where colfk.parent_column_id = clmns.column_id and colfk.parent_object_id = clmns.object_id), 0) AS bit) AS [IsForeignKey], ")
            sb.AppendLine("clmns.is_identity AS [Identity], ")
            sb.AppendLine("CAST(ic.seed_value AS bigint) AS [IdentitySeed], ")
            sb.AppendLine("CAST(ic.increment_value AS bigint) AS [IdentityIncrement], ")
            sb.AppendLine("d.name AS [Default], ")
            sb.AppendLine("schema_name(d.schema_id) AS [DefaultSchema], ")
            sb.AppendLine("r.name AS [Rule], ")
            sb.AppendLine("schema_name(r.schema_id) AS [RuleSchema], ")
            sb.AppendLine("usrt.name AS [DataType], ")
            sb.AppendLine("sclmns.name AS [DataTypeSchema], ")
            sb.AppendLine("baset.name AS [SystemType], ")
            ' nchar and nvarchar store two bytes per character, so max_length is halved to give
            ' characters: nvarchar(50) has max_length 100 and yields 50. A MAX column stores -1,
            ' and integer division turns that into 0, unlike varchar(max), which stays -1.
            sb.AppendLine("CAST(CASE WHEN baset.name IN (N'nchar', N'nvarchar') THEN clmns.max_length/2 ELSE clmns.max_length END AS int) AS [Length], ")
            sb.AppendLine("CAST(clmns.precision AS int) AS [NumericPrecision], ")
            sb.AppendLine("CAST(clmns.scale AS int) AS [NumericScale], ")
            sb.AppendLine("xscclmns.name AS [XmlSchemaNamespace], ")
            sb.AppendLine("s2clmns.name AS [XmlSchemaNamespaceSchema], ")
            sb.AppendLine("cstr.definition AS [DefaultText], ")
            sb.AppendLine("CAST(p.value AS sql_variant) AS [MS_Description] ")
            sb.AppendLine("FROM ")
            sb.AppendLine("sys.tables AS tbl ")
            sb.AppendLine("INNER JOIN ")
            sb.AppendLine("sys.schemas AS stbl ON stbl.schema_id = tbl.schema_id ")
            sb.AppendLine("INNER JOIN sys.all_columns AS clmns ON clmns.object_id=tbl.object_id ")
            sb.AppendLine("LEFT OUTER JOIN sys.indexes AS ik ON ik.object_id = clmns.object_id and 1=ik.is_primary_key ")
            ' Included columns of the primary key index are not key columns, so they do not set
            ' InPrimaryKey.
            sb.AppendLine("LEFT OUTER JOIN sys.index_columns AS cik ON cik.index_id = ik.index_id and cik.column_id = clmns.column_id and cik.object_id = clmns.object_id and 0 = cik.is_included_column ")
            sb.AppendLine("LEFT OUTER JOIN sys.identity_columns AS ic ON ic.object_id = clmns.object_id and ic.column_id = clmns.column_id ")
            sb.AppendLine("LEFT OUTER JOIN sys.computed_columns AS cc ON cc.object_id = clmns.object_id and cc.column_id = clmns.column_id ")
            ' The parent_object_id test keeps only bound default objects in d. Default constraints
            ' are read through cstr instead.
            sb.AppendLine("LEFT OUTER JOIN sys.objects AS d ON d.object_id = clmns.default_object_id and not(d.parent_object_id > 0) ")
            sb.AppendLine("LEFT OUTER JOIN sys.objects AS r ON r.object_id = clmns.rule_object_id ")
            sb.AppendLine("LEFT OUTER JOIN sys.types AS usrt ON usrt.user_type_id = clmns.user_type_id ")
            sb.AppendLine("LEFT OUTER JOIN sys.schemas AS sclmns ON sclmns.schema_id = usrt.schema_id ")
            sb.AppendLine("LEFT OUTER JOIN sys.types AS baset ON baset.user_type_id = clmns.system_type_id and baset.user_type_id = baset.system_type_id ")
            sb.AppendLine("LEFT OUTER JOIN sys.xml_schema_collections AS xscclmns ON xscclmns.xml_collection_id = clmns.xml_collection_id ")
            sb.AppendLine("LEFT OUTER JOIN sys.schemas AS s2clmns ON s2clmns.schema_id = xscclmns.schema_id ")
            sb.AppendLine("LEFT OUTER JOIN sys.default_constraints AS cstr ON cstr.object_id=clmns.default_object_id ")
            sb.AppendLine("LEFT OUTER JOIN sys.extended_properties AS p ON p.major_id=clmns.object_id AND p.minor_id=clmns.column_id AND p.class=1 ")
            sb.AppendLine("WHERE ")
            sb.AppendLine("((tbl.name=@TableName and stbl.name=@TableSchema)) ORDER BY ID")

            Return sb.ToString

        End Function

        '----------------------------------------------------------------------------
        'PURPOSE: 
        '
        '     Builds the sql-procedure used to insert if PK does not exist
        '
        '----------------------------------------------------------------------------
        Private Function BuildIgnoreSP(ByVal TableName As String, ByVal Fields() As DBEFieldInfo, ByVal UseIdentityInsert As Boolean) As String

            Dim sb As New System.Text.StringBuilder(1000)
            Dim fieldNames As New System.Text.StringBuilder(500)
            Dim fieldValues As New System.Text.StringBuilder(500)
            Dim declarationNames As New System.Text.StringBuilder(500)

            Dim i As Integer

            Dim PKName As String = String.Empty

            'build the parameter names list
            For i = 0 To Fields.Length - 1
                fieldNames.Append(Fields(i).Name)
                fieldValues.Append("@" & Fields(i).Name)
                declarationNames.Append(BuildParameterDeclarationString(Fields(i)))
                If i < Fields.Length - 1 Then
                    fieldNames.Append(", ")
                    fieldValues.Append(", ")
                    declarationNames.Append(", ")
                End If
                If Fields(i).IsPrimaryKey Then
                    PKName = Fields(i).Name
                End If
            Next i

            'drop the procedure if it exists
            sb.Append("IF EXISTS(SELECT name FROM sysobjects WHERE name = '" & TableName & "InsertIgnore') ")
            ' GO is a batch separator for client tools, not T-SQL. This text has to be split on GO
            ' before each part is sent to the server.
            sb.Append("DROP PROCEDURE " & TableName & "InsertIgnore GO ")
            'create the procedure
            sb.Append("CREATE PROCEDURE " & TableName & "InsertIgnore " & declarationNames.ToString & " AS ")
            'if the PK is already in the table that we are inserting then don't insert
            sb.Append("IF NOT EXISTS(SELECT " & PKName & " FROM " & TableName & " WHERE " & PKName & " = @" & PKName & ") ")
            'start of begin block
            sb.Append("BEGIN ")
            ' IDENTITY_INSERT can be ON for only one table per session, so it is switched off
            ' again right after the insert.
            If UseIdentityInsert Then
                'turn on identity insert
                sb.Append("SET IDENTITY_INSERT " & TableName & " ON ")
            End If
            'insert the row
            sb.Append("INSERT INTO " & TableName & " (" & fieldNames.ToString & ") VALUES (" & fieldValues.ToString & ") ")
            If UseIdentityInsert Then
                'turn off identity insert
                sb.Append("SET IDENTITY_INSERT " & TableName & " OFF ")
            End If

            'end of begin block
            sb.Append("END GO")

            Return sb.ToString

        End Function

        '----------------------------------------------------------------------------
        'PURPOSE: 
        '
        '     Builds the sql-procedure used to merge (new PK assigned by the server)
        '
        '----------------------------------------------------------------------------
        Private Function BuildMergeSP(ByVal TableName As String, ByVal Fields() As DBEFieldInfo) As String

            Dim sb As New System.Text.StringBuilder(1000)
            Dim fieldNames As New System.Text.StringBuilder(500)
            Dim fieldValues As New System.Text.StringBuilder(500)
            Dim declarationNames As New System.Text.StringBuilder(500)

            Dim i As Integer

            'build the parameter names list
            For i = 0 To Fields.Length - 1
                'Make sure that we don't attempt to set the identity (PK of row)
                If Not Fields(i).IsPrimaryKey Then
                    ' The separator goes before every field but the first one listed, so a key
                    ' field at either end leaves no stray comma.
                    If fieldNames.Length > 0 Then
                        fieldNames.Append(", ")
                        fieldValues.Append(", ")
                        declarationNames.Append(", ")
                    End If
                    fieldNames.Append(Fields(i).Name)
                    fieldValues.Append("@" & Fields(i).Name)
                    declarationNames.Append(BuildParameterDeclarationString(Fields(i)))
                End If
            Next i

            'drop the procedure if it exists
            sb.Append("IF EXISTS(SELECT name FROM sysobjects WHERE name = '" & TableName & "InsertMerge') ")
            sb.Append("DROP PROCEDURE " & TableName & "InsertMerge GO ")
            'create the procedure
            sb.Append("CREATE PROCEDURE " & TableName & "InsertMerge " & declarationNames.ToString & " AS ")
            'start of begin block
            sb.Append("BEGIN ")
            'insert the row
            sb.Append("INSERT INTO " & TableName & " (" & fieldNames.ToString & ") VALUES (" & fieldValues.ToString & ") ")
            'return the newly inserted pk
            sb.Append("RETURN (SELECT SCOPE_IDENTITY()) END GO")

            Return sb.ToString

        End Function

        '----------------------------------------------------------------------------
        'PURPOSE: 
        '
        '     Builds the sql-procedure used to overwrite
        '
        '----------------------------------------------------------------------------
        Private Function BuildOverwriteSP(ByVal TableName As String, ByVal Fields() As DBEFieldInfo, ByVal UseIdentityInsert As Boolean) As String

            Dim sb As New System.Text.StringBuilder(1000)
            Dim fieldNames As New System.Text.StringBuilder(500)
            Dim fieldValues As New System.Text.StringBuilder(500)
            Dim declarationNames As New System.Text.StringBuilder(500)

            Dim i As Integer

            Dim PKName As String = String.Empty

            'build the parameter names list
            For i = 0 To Fields.Length - 1
                If Fields(i).IsPrimaryKey Then
                    PKName = Fields(i).Name
                End If
                fieldNames.Append(Fields(i).Name)
                fieldValues.Append("@" & Fields(i).Name)
                declarationNames.Append(BuildParameterDeclarationString(Fields(i)))
                If i < Fields.Length - 1 Then
                    fieldNames.Append(", ")
                    fieldValues.Append(", ")
                    declarationNames.Append(", ")
                End If
            Next i

            'drop the procedure if it exists
            sb.Append("IF EXISTS(SELECT name FROM sysobjects WHERE name = '" & TableName & "InsertOverwrite') ")
            sb.Append("DROP PROCEDURE " & TableName & "InsertOverwrite GO ")
            'create the procedure
            sb.Append("CREATE PROCEDURE " & TableName & "InsertOverwrite " & declarationNames.ToString & " AS ")
            'start of begin block
            sb.Append("BEGIN ")
            'delete the record that matches the given PK
            sb.Append("DELETE FROM " & TableName & " WHERE " & PKName & " = @" & PKName & " ")
            If UseIdentityInsert Then
                'turn on identity insert
                sb.Append("SET IDENTITY_INSERT " & TableName & " ON ")
            End If
            'insert the row
            sb.Append("INSERT INTO " & TableName & " (" & fieldNames.ToString & ") VALUES (" & fieldValues.ToString & ") ")
            If UseIdentityInsert Then
                'turn off identity insert
                sb.Append("SET IDENTITY_INSERT " & TableName & " OFF ")
            End If

            'end of begin block
            sb.Append("END GO")

            Return sb.ToString

        End Function

        '----------------------------------------------------------------------------
        'PURPOSE: 
        '
        '     Builds the declaration string containing name of the 
        '     parameter and the datatype and size of the param
        '
        ' INPUT VARIABLES:
        '
        '    FieldInfo:	Field to build the declaration for
        '
        ' OUTPUT VARIABLES:
        '
        '    String containing declaration string.
        '
        '----------------------------------------------------------------------------
        Private Function BuildParameterDeclarationString(ByVal FieldInfo As DBEFieldInfo) As String

            Dim sb As New System.Text.StringBuilder(256)

            sb.Append("@" & FieldInfo.Name & " as ")
            Select Case FieldInfo.DataType
                Case SqlDbType.Binary, _
                    SqlDbType.VarBinary
                    ' A Size of -1 means the MAX length. Before SQL Server 2005 there is no (MAX),
                    ' so the legacy image, text and ntext types are used instead.
                    If FieldInfo.Size = -1 Then
                        If Not IsSqlServer2005() Then
                            sb.Append("[Image]")
                        Else
                            sb.Append(FieldInfo.DataType.ToString)
                            sb.Append("(MAX)")
                        End If
                    Else
                        ' The enum member name is used as the SQL type name, so VarBinary with
                        ' Size 50 becomes "VarBinary(50)".
                        sb.Append(FieldInfo.DataType.ToString)
                        sb.Append("(")
                        sb.Append(FieldInfo.Size.ToString)
                        sb.Append(")")
                    End If
                Case SqlDbType.Char, _
                    SqlDbType.VarChar
                    If FieldInfo.Size = -1 Then
                        If Not IsSqlServer2005() Then
                            sb.Append("[Text]")
                        Else
                            sb.Append(FieldInfo.DataType.ToString)
                            sb.Append("(MAX)")
                        End If
                    Else
                        sb.Append(FieldInfo.DataType.ToString)
                        sb.Append("(")
                        sb.Append(FieldInfo.Size.ToString)
                        sb.Append(")")
                    End If
                Case SqlDbType.NChar, _
                    SqlDbType.NVarChar
                    If FieldInfo.Size = -1 Then
                        If Not IsSqlServer2005() Then
                            sb.Append("[NText]")
                        Else
                            sb.Append(FieldInfo.DataType.ToString)
                            sb.Append("(MAX)")
                        End If
                    Else
                        sb.Append(FieldInfo.DataType.ToString)
                        sb.Append("(")
                        sb.Append(FieldInfo.Size.ToString)
                        sb.Append(")")
                    End If
                Case SqlDbType.Decimal
                    ' Declared bare, a decimal parameter is decimal(18, 0) and loses its fraction.
                    sb.Append(FieldInfo.DataType.ToString)
                    sb.Append("(" & FieldInfo.Precision.ToString & ", " & FieldInfo.Scale.ToString & ")")
                ' Types outside these cases are declared with no length, precision or scale.
                Case Else
                    sb.Append(FieldInfo.DataType.ToString)
            End Select

            Return sb.ToString

        End Function

        '----------------------------------------------------------------------------
        'PURPOSE: 
        '
        '     Builds the sql query-string that will populate the data in the temporary
        '     table with the data from the dev table, setting identity_insert if needed
        '
        'INPUT VARIABLES:
        '
        '     DatabaseName: name of the database containing the table
        '     TblInfo: TableInfo we want information about
        '
        'OUTPUT VARIABLES:
        '
        '     string:  query string
        '
        '----------------------------------------------------------------------------
        Private Function BuildTableCopyQueryToTemp(ByVal DatabaseName As String, ByVal TblInfo As TableInfo) As String

            Dim sbCopySql As New StringBuilder()
            Dim i As Integer
            Dim xfi As FieldInfo
            Dim foundIdentityCol As Boolean = False

            sbCopySql.Append("USE " & DatabaseName & " ")

            'see if any of the rows are identities, and if they are..we need to set
            'identity insert on
            _FieldsView.RowFilter = "fld_tbl_pk=" & TblInfo.tbl_pk.ToString
            For Each xDRV As DataRowView In _FieldsView
                xfi = New FieldInfo(xDRV.Row)
                If xfi.fld_identity Then
                    'set only at the moment...doing this in each row would be ridiculous
                    foundIdentityCol = True
                    Exit For
                End If
            Next
            ' A single identity column is enough to need IDENTITY_INSERT for the whole copy, so
            ' the scan above stops at the first one.
            If foundIdentityCol Then
                sbCopySql.Append("SET IDENTITY_INSERT " & TblInfo.tbl_schema & ".Tmp_" & TblInfo.tbl_name & " ON ")
            End If

            ' An empty source table is skipped. EXEC defers compiling the INSERT until this branch
            ' actually runs.
            sbCopySql.Append("IF EXISTS(SELECT * FROM " & TblInfo.tbl_schema & "." & TblInfo.tbl_name & ") ")
            sbCopySql.Append("EXEC('INSERT INTO " & TblInfo.tbl_schema & ".Tmp_" & TblInfo.tbl_name & " (")
            ' The INSERT list and the SELECT list come from the same view in the same order, so
            ' columns pair up by position.
            For i = 0 To _FieldsView.Count - 1
                sbCopySql.Append(_FieldsView(i)("fld_name").ToString)
                If i < _FieldsView.Count - 1 Then
                    sbCopySql.Append(", ")
                End If
            Next
            sbCopySql.Append(") SELECT ")
            For i = 0 To _FieldsView.Count - 1
                sbCopySql.Append(_FieldsView(i)("fld_name").ToString)
                If i < _FieldsView.Count - 1 Then
                    sbCopySql.Append(", ")
                End If
            Next
            ' HOLDLOCK TABLOCKX takes an exclusive table lock and holds it to the end of the
            ' transaction, so no rows change while they are copied.
            sbCopySql.Append(" FROM " & TblInfo.tbl_schema & "." & TblInfo.tbl_name & " WITH (HOLDLOCK TABLOCKX)') ")
            If foundIdentityCol Then
                sbCopySql.Append("SET IDENTITY_INSERT " & TblInfo.tbl_schema & ".Tmp_" & TblInfo.tbl_name & " OFF")
            End If

            Return sbCopySql.ToString

        End Function

        '----------------------------------------------------------------------------
        'PURPOSE: 
        '
        '    Closes the underlying connection
        '
        'INPUT VARIABLES:
        '
        '     N/A
        '
        'OUTPUT VARIABLES:
        '
        '     N/A
        '
        '----------------------------------------------------------------------------
        Private Sub Close()
            ' The SMO server and the SqlConnection are separate connections, so each is closed on
            ' its own.
            If _SQLServer.ConnectionContext.IsOpen Then
                _SQLServer.ConnectionContext.Disconnect()
            End If
            If Not _Connection.State = ConnectionState.Closed Then
                _Connection.Close()
            End If
        End Sub

        '----------------------------------------------------------------------------
        'PURPOSE: 
        '  
        '     Closes the DEDeployment.log file that is updated during the migrations.
        '
        'INPUT VARIABLES:
        '
        '     N/A
        '
        'OUTPUT VARIABLES:
        '
        '     N/A
        '
        '
        '----------------------------------------------------------------------------
        Public Sub CloseLogFile()
            Try
                ' The writer is closed before the stream so buffered text is flushed first. Errors
                ' are swallowed, and a second call fails quietly on the nulled fields.
                _LogFileWriter.Close()
                _LogFile.Close()
            Catch oEx As Exception
            Finally
                _LogFileWriter = Nothing
                _LogFile = Nothing
            End Try
        End Sub

        '----------------------------------------------------------------------------
        'PURPOSE:
        '       
        '     Converts the given string to an enum value
        '
        'INPUT VARIABLES:
        '
        '     NameOfDataType: string which contains the object we want to convert
        '
        'OUTPUT VARIABLES:
        '
        '     SqlDbType
        '
        '----------------------------------------------------------------------------
        Private Function ConvertToSqlDbType(ByVal NameOfDataType As String) As SqlDbType

            ' Matching ignores case. Any name that is not a SqlDbType member name, such as a
            ' user-defined type, falls back to Int.
            Dim ReturnVal As SqlDbType = SqlDbType.Int
            Dim EnumVals() As String = System.Enum.GetNames(GetType(System.Data.SqlDbType))
            Dim EnumRealVals() As Integer = CType(System.Enum.GetValues(GetType(System.Data.SqlDbType)), Integer())
            Dim i As Integer

            ' The enum member for sql_variant is named Variant, so that name cannot be matched by
            ' the loop below.
            If NameOfDataType.ToUpper.CompareTo("SQL_VARIANT") = 0 Then
                ReturnVal = SqlDbType.Variant
            Else
                For i = 0 To EnumVals.Length - 1
                    If EnumVals(i).ToUpper.CompareTo(NameOfDataType.ToUpper) = 0 Then
                        ReturnVal = CType(EnumRealVals(i), SqlDbType)
                        Exit For
                    End If
                Next
            End If

            Return ReturnVal

        End Function

        '----------------------------------------------------------------------------
        'PURPOSE: 
        '
        '     Create the dictionary needed to supply the mapping between the profile
        '     name of a database and the server name
        '
        'INPUT VARIABLES:
        '
        '     DatabaseTargetNames: The database targets that were in the profile
        '     Databases: dataset containing the datbases we can find
        '
        'OUTPUT VARIABLES:
        '
        '     N/A
        '
        '----------------------------------------------------------------------------
        Private Sub CreateDatabaseNamesDictionary(ByVal DatabaseTargetNames() As DatabaseTargetName, ByVal Databases As DataSet)

            _DatabaseNames = New Dictionary(Of String, String)

            Dim db As DatabaseInfo

            'we need to first load the entire dictionary with the dev names
            For Each dr As DataRow In Databases.Tables(0).Rows
                ' DatabaseInfo gets the dictionary while it is still being filled. A duplicate
                ' db_name throws on Add.
                db = New DatabaseInfo(dr, _DatabaseNames)
                'set the same name for key/value
                _DatabaseNames.Add(db.db_name, db.db_name)
            Next

            'if they have map names, then set the server db name for each mapped entry 
            If Not DatabaseTargetNames Is Nothing Then
                For Each dbTarget As DatabaseTargetName In DatabaseTargetNames
                    ' Mappings whose profile name is not one of the known databases are ignored,
                    ' so keys are always dev names and values are server names.
                    If _DatabaseNames.ContainsKey(dbTarget.NameInProfile) Then
                        'replace the current name
                        _DatabaseNames(dbTarget.NameInProfile) = dbTarget.NameOnServer
                    End If
                Next
            End If

        End Sub

        '----------------------------------------------------------------------------
        'PURPOSE: 
        '
        '     Builds a dataset from the XML file which was passed in...
        '
        '----------------------------------------------------------------------------
        Private Shared Sub CreateDataSetFromXML(ByRef ds As DataSet, ByVal pathAndFileName As String)

            ' ByRef replaces the caller's reference with a new DataSet. Any DataSet passed in is
            ' not filled.
            ds = New DataSet

            'read the xml from disk
            ds.ReadXml(pathAndFileName)

        End Sub

        '----------------------------------------------------------------------------
        'PURPOSE: 
        '
        '     Create the function that is used to find the ordering
        '
        'INPUT VARIABLES:
        '
        '     dbName: name of the database we are working with
        '
        'OUTPUT VARIABLES:
        '
        '     N/A
        '
        '----------------------------------------------------------------------------
        Private Sub CreateGetObjectPrioritiesFunction(ByVal dbName As String)

            Dim strFunctionSql As String
            Dim cmd As SqlCommand

            ' The resource name must match the embedded resource exactly. If no such resource
            ' exists, GetManifestResourceStream returns Nothing and the StreamReader constructor
            ' throws.
            Using fsFunction As New StreamReader(Me.GetType.Assembly.GetManifestResourceStream("VelmeNex.ZennoRia.GetObjectPrioritiesFunction.sql"))

                strFunctionSql = fsFunction.ReadToEnd()

                'fix the SQL for SQL Server 2000
                If Not IsSqlServer2005() Then
                    'we changed this from schema to user for setpriorities to work as expected in 2000
                    strFunctionSql = strFunctionSql.Replace(", 'SCHEMA',", ", 'USER',")
                End If

                ' The connection is left on dbName after this returns. Later commands on
                ' _Connection run in that database.
                _Connection.ChangeDatabase(dbName)
                cmd = New SqlCommand(strFunctionSql, _Connection)

                cmd.ExecuteNonQuery()

            End Using

        End Sub

        '----------------------------------------------------------------------------
        'PURPOSE: 
        '
        '     Attempt to create new index on server
        '
        'INPUT VARIABLES:
        '
        '     Idx:  Smo.Index to create
        '
        'OUTPUT VARIABLES:
        '
        '     Boolean:  True if succeeded, false if failed
        '
        '----------------------------------------------------------------------------
        Private Function CreateIndexOnServer(ByVal Idx As Smo.Index) As Boolean

            Try
                'in a try block...set the database (and scripter will auto restore since its an 
                'external variable)
                _Connection.ChangeDatabase(DirectCast(Idx.Parent, Smo.TableViewBase).Parent.Name)

                Dim ix As String
                For Each ix In Idx.Script
                    ' The three replacements run longest first: the form with a trailing comma,
                    ' then the one with a leading comma, then the bare option. This keeps the WITH
                    ' list well formed whether ONLINE = OFF is first, middle, last or alone. For
                    ' example, "PAD_INDEX = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON" loses only
                    ' "ONLINE = OFF,".
                    ix = ix.Replace("ONLINE = OFF,", "").Replace(", ONLINE = OFF", "").Replace("ONLINE = OFF", "")

                    Using cmd As New SqlCommand(ix, _Connection)
                        ' A timeout of 0 means no limit, because building an index on a large
                        ' table can take longer than the default 30 seconds.
                        cmd.CommandTimeout = 0
                        cmd.ExecuteNonQuery()
                    End Using
                Next

                ' These refreshes reload the index and its columns from the server so the SMO
                ' objects match what was just created.
                Idx.Refresh()
                Idx.IndexedColumns.Refresh()

                CreateSucceeded(DBEObjectType.Index, Idx.Name, GetProgressPercent(True, 1), False)
                Return True
            Catch ex As Exception
                CreateFailed(DBEObjectType.Index, Idx.Name, GetProgressPercent(True, 1), ex)
            End Try

            Return False

        End Function

        '----------------------------------------------------------------------------
        'PURPOSE: 
        '
        '     Create a comand that reads assembly from disk into memory, then creates
        '     an assembly object in the database.
        '
        'INPUT VARIABLES:
        '
        '     AssParent:    database in which the assembly will be created
        '     AssInfo:      Information about the assembly we want to create
        '
        'OUTPUT VARIABLES:
        '
        '     SqlCommand:   Command which performs the read
        '
        '----------------------------------------------------------------------------
        Private Function CreateSmoAssemblyCommand(ByVal AssParent As Database, ByVal AssInfo As AssemblyInfo) As SqlCommand

            Dim AssCmd As New SqlCommand
            ' The assembly is read from the temporary folder by file name alone. The directory
            ' stored in as_assemblypath is ignored.
            Dim AssBytes() As Byte = File.ReadAllBytes(GetTemporaryFolder() & Path.GetFileName(AssInfo.as_assemblypath))
            Dim sbSql As StringBuilder

            sbSql = New StringBuilder(4096)

            ' USE [database];
            sbSql.Append("USE [")
            sbSql.Append(AssParent.Name)
            sbSql.AppendLine("];")

            ' CREATE ASSEMBLY [assembly name];
            sbSql.Append("CREATE ASSEMBLY [")
            ' The SQL assembly is named after the file name without its extension.
            sbSql.Append(Path.GetFileNameWithoutExtension(AssInfo.as_assemblypath))
            sbSql.AppendLine("]")

            ' The bytes are passed as a VarBinary parameter, so the assembly image is never
            ' written into the SQL text.
            sbSql.AppendLine("FROM @FileBytes")

            'WITH PERMISSION_SET = [SAFE|UNSAFE|EXTERNAL ACCESS]
            sbSql.Append("WITH PERMISSION_SET = ")
            ' Only these three levels produce a complete statement. Any other value leaves
            ' PERMISSION_SET with no value.
            Select Case AssInfo.as_securitylevel
                Case AssemblySecurityLevel.External
                    sbSql.Append("EXTERNAL_ACCESS")
                Case AssemblySecurityLevel.Safe
                    sbSql.Append("SAFE")
                Case AssemblySecurityLevel.Unrestricted
                    sbSql.Append("UNSAFE")
            End Select
            sbSql.AppendLine(";")

            'set the SQL and add the parameter of filebytes (bytearray).
            AssCmd.CommandText = sbSql.ToString
            AssCmd.Parameters.Add("@FileBytes", SqlDbType.VarBinary)
            AssCmd.Parameters("@FileBytes").Value = AssBytes

            ' The caller owns the returned command and runs it. Nothing is executed here.
            AssCmd.Connection = _Connection

            Return AssCmd

        End Function

        '----------------------------------------------------------------------------
        'PURPOSE: 
        '
        '     Create a column based on the field information.  This will get all the information
        '     required to create a column and return back the column that is properly setup
        '
        'INPUT VARIABLES:
        '
        '     ColParent:  Smo.Table that the column will be attached to
        '     ColInfo:  Information about the column
        '
        'OUTPUT VARIABLES:
        '
        '     Smo.Column which contains the column
        '
        '----------------------------------------------------------------------------
        Private Function CreateSmoColumn(ByVal ColParent As Smo.Table, ByVal ColInfo As FieldInfo) As Smo.Column

            Dim smoDtype As Smo.DataType
            Dim smoColumn As Smo.Column

            smoDtype = CreateSmoDataType(ColInfo)
            smoColumn = New Smo.Column(ColParent, ColInfo.fld_name, smoDtype)

            'text and image columns get a fixed length of 16
            If smoDtype.SqlDataType = SqlDataType.Text OrElse smoDtype.SqlDataType = SqlDataType.Image Then
                smoColumn.Properties("Length").Value = 16 'we DO need to set the length for textimage region though
            End If

            smoColumn.Identity = ColInfo.fld_identity
            ' Identity and primary key columns are always made non-null, whatever fld_allownull
            ' says.
            If smoColumn.Identity Then
                smoColumn.IdentitySeed = ColInfo.fld_identityseed
                smoColumn.IdentityIncrement = ColInfo.fld_identityincrement
                smoColumn.Nullable = False
            Else
                If ColInfo.fld_primarykey Then
                    smoColumn.Nullable = False
                Else
                    smoColumn.Nullable = ColInfo.fld_allownull
                End If
            End If
            ' A default constraint is added only when there is default text. An empty string means
            ' no default.
            If ColInfo.fld_defaultvalue.Length > 0 Then
                smoColumn.AddDefaultConstraint()
                smoColumn.DefaultConstraint.Text = ColInfo.fld_defaultvalue
            End If

            smoColumn.RowGuidCol = ColInfo.fld_RowGuid
            ' IsFileStream is set only for SQL Server 2008 and later. On older servers the
            ' filestream flag is ignored.
            If IsSqlServer2008() Then
                smoColumn.IsFileStream = ColInfo.fld_IsFileStream
            End If

            'For a table with filestream data, the table must have a unique ROWGUIDCOL column. Also notably, 
            'the UNIQUE constraint can be on the ROWGUIDCOL column only; it cannot be on the containing table
            'as a whole nor on other columns. REF: INSERTING FILESTREAM DATA INTO A FILESTREAM TABLE (TRANSACT-SQL)
            If ColInfo.fld_IsFileStreamRowGuid Then
                ' The unique key is named UQ__CST_ plus the table and column names. It is added to
                ' the table's Indexes, not created on the server here.
                Dim indx As New Smo.Index(ColParent, "UQ__CST_" & ColParent.Name & "_" & ColInfo.fld_name)
                indx.IndexKeyType = IndexKeyType.DriUniqueKey
                indx.IndexedColumns.Add(New IndexedColumn(indx, ColInfo.fld_name))
                ColParent.Indexes.Add(indx)
            End If

            If ColInfo.fld_desc.Length > 0 Then
                smoColumn.ExtendedProperties.Add(New Smo.ExtendedProperty(smoColumn, "MS_Description", ColInfo.fld_desc))
            End If

            ' The column is not added to ColParent.Columns here. The caller adds it.
            Return smoColumn

        End Function

#End Region

#End Region

    End Class
End Namespace
