#Region "Imports"
Imports System.IO
Imports System.ComponentModel
Imports System.Windows.Forms
Imports Microsoft.Data.SqlClient
Imports Microsoft.SqlServer.Management
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo.Broker

#End Region

Namespace SQL
Partial Public Class DatabaseMigrator
    Implements IDisposable

#Region "Variables"
#End Region

#Region "Verify Methods"

    ''' <summary>
    ''' Only the default and read-only settings affect the return value. Data files that are added,
    ''' altered or dropped don't make it False.
    ''' </summary>
    Private Function VerifyFileGroup(ByVal Fg As Smo.FileGroup, ByVal FgInfo As FileGroupInfo, ByVal DbInfo As DatabaseInfo) As Boolean

        Dim fgVerified As Boolean = True
        Dim drDF As System.Data.DataRow
        Dim dfInfo As DataFileInfo
        Dim df As Smo.DataFile
        Dim isFg As Boolean = False
        Dim removeList As New Generic.List(Of Smo.DataFile)

#Region "Mark the filegroup as default, if neccessary."

        ' The filegroup is only ever made default here; a default flag is never cleared.
        If FgInfo.fg_default Then
            If Fg.IsDefault = False Then
                'Mark the filegroup as default.
                Fg.Parent.SetDefaultFileGroup(FgInfo.fg_name)
                fgVerified = False
            End If
        End If

#End Region

#Region "Mark the filegroup as read only, if neccessary."

        If Fg.ReadOnly <> FgInfo.fg_readonly Then
            'Mark the filegroup as readonly. SMO can put a filegroup into the read only state.
            Fg.ReadOnly = FgInfo.fg_readonly
            fgVerified = False
        End If
#End Region

#Region "Add or verify data files in the filegroup. "

        'Now let's iterate through the data files and add any missing ones.
        For Each drDF In _DataFilesDS.Tables(0).Select("fil_fg_pk=" & FgInfo.fg_pk.ToString())
            dfInfo = New DataFileInfo(drDF, DbInfo)

            If Fg.Files.Contains(dfInfo.fil_name) Then
                'The file exists. Verify its information.
                df = Fg.Files(dfInfo.fil_name)

                'If we're looking at SS2k8 and the filegroup is a filestream filegroup, don't do anything.
                If (IsSqlServer2008() AndAlso Fg.IsFileStream) Then
                    'Do nothing.
                Else
                    If Not VerifyDataFile(df, dfInfo) Then
                        'The data file information wasn't correct, so alter the data file.
                        AlterSmoObject(df, dfInfo.fil_name, DBEObjectType.DataFile)
                    End If
                End If

            Else
                'The file does not exist at all. We need to add it.
                df = CreateSmoDataFile(Fg, dfInfo)
                ' The new file is created on the server right after it is attached to the
                ' filegroup.
                CreateSmoObject(df, dfInfo.fil_name, DBEObjectType.DataFile)
            End If
        Next

        'Now, lets iterate through each of the data files, and find any data files that are still in the filegroup that should have
        'been removed from the filegroup.
        For Each df In Fg.Files
            'First, verify that the data file still exists in the dictionary.
            isFg = False
            ' The dictionary rows are selected again for every file on the server. The name match
            ' ignores case.
            For Each drDF In _DataFilesDS.Tables(0).Select("fil_fg_pk=" & FgInfo.fg_pk.ToString())
                dfInfo = New DataFileInfo(drDF, DbInfo)
                If df.Name.Equals(dfInfo.fil_name, StringComparison.OrdinalIgnoreCase) Then
                    'This data file indeed exists.
                    isFg = True
                End If
            Next
            If isFg = False Then
                'This data file needs to go away.
                removeList.Add(df)
            End If
        Next

        'Next remove each of the data files that was marked above.
        For Each df In removeList
            DropSmoObject(df, df.Name, DBEObjectType.DataFile)
        Next
#End Region

        Return fgVerified
    End Function

    Private Function VerifyColumn(ByVal Col As Smo.Column, ByVal ColInfo As FieldInfo, ByVal PropertiesRow As System.Data.DataRow) As Boolean

#Region "Declarations"
        Dim ct As SqlDbType
        Dim colVerified As Boolean = True

#End Region

        'First let's get the column's SQL type.
        ct = ConvertToSqlDbType(PropertiesRow.Item("DataType").ToString())

        'Set or drop the default value, if necessary.
        If Not PropertiesRow.Item("DefaultText") Is DBNull.Value Then

            'There is a default set in the database. Check to see if there is one set.
            If ColInfo.fld_defaultvalue.Length = 0 Then
                'There is not one set in the dictionary, but there is one in the database. Drop it.
                Col.DefaultConstraint.Drop()
                ' The column is refreshed so the dropped constraint no longer shows on it.
                Col.Refresh()
            Else
                'Check to see if they're the same.
                If Not ColInfo.fld_defaultvalue.Equals(CType(PropertiesRow.Item("DefaultText"), String), StringComparison.OrdinalIgnoreCase) Then
                    'Sql adds parenthesi around strings and numbers. So lets try replacing them before the next comparison.
                    If Not ColInfo.fld_defaultvalue.Replace("(", "").Replace(")", "").Equals(CType(PropertiesRow.Item("DefaultText"), String).Replace("(", "").Replace(")", "")) Then
                        'If it is a numeric value then let's limit the comparison to the integer ranges without decimal points.
                        If ColInfo.fld_type = SqlDbType.Int OrElse ColInfo.fld_type = SqlDbType.BigInt OrElse ColInfo.fld_type = SqlDbType.SmallInt OrElse ColInfo.fld_type = SqlDbType.TinyInt Then
                            ' Both sides lose their parentheses and dots before parsing, so "(05)"
                            ' and "((5))" both become 5 and count as equal. Long.Parse throws when
                            ' either side is not an integer literal, and the caller's Try block
                            ' then skips the rest of this column.
                            If Long.Parse(ColInfo.fld_defaultvalue.Replace("(", "").Replace(")", "").Replace(".", "")) <> Long.Parse(CType(PropertiesRow.Item("DefaultText"), String).Replace("(", "").Replace(")", "").Replace(".", "")) Then
                                Col.DefaultConstraint.Drop()
                                Col.Refresh()
                                ' The new constraint starts in the Creating state, and its text is
                                ' set only after AddDefaultConstraint creates the object.
                                Col.AddDefaultConstraint()
                                Col.DefaultConstraint.Text = ColInfo.fld_defaultvalue
                                colVerified = False
                            End If
                        Else
                            'If those didn't match then let's just drop and recreate the default constraint.
                            Col.DefaultConstraint.Drop()
                            Col.Refresh()
                            Col.AddDefaultConstraint()
                            Col.DefaultConstraint.Text = ColInfo.fld_defaultvalue
                            colVerified = False
                        End If
                    End If
                End If
            End If
        Else
            'There is no default set in the database. Check to see if there is one set.
            If ColInfo.fld_defaultvalue.Length > 0 Then
                'There is not one set in the database, but there is one set in the dictionary.
                Col.AddDefaultConstraint()
                Col.DefaultConstraint.Text = ColInfo.fld_defaultvalue
                colVerified = False
            End If
        End If

        'Then check its data type.
        If ColInfo.fld_type <> ct Then
            'Data types are not the same. So let's change it.

            'Let's call SQL special casing here, but only if SQL Server is version 2000 or version 2008. It's not necessary
            'on version 2005.
            If IsSqlServer2005() Then
                'Can just alter the data type as normal.
                Col.DataType = CreateSmoDataType(ColInfo)

                'Set the flag to indicate that the table did not verify completely.
                colVerified = False
            Else
                'In this case, the user is converting from a text field to a varchar field, so the data type is left alone.
                If (ct = SqlDbType.Text AndAlso ColInfo.fld_type = SqlDbType.VarChar) OrElse (ct = SqlDbType.Image AndAlso ColInfo.fld_type = SqlDbType.VarBinary) OrElse (ct = SqlDbType.NText AndAlso ColInfo.fld_type = SqlDbType.NVarChar) Then
                    'Do nothing.
                Else
                    'Not one of those conversions, so alter the data type.
                    Col.DataType = CreateSmoDataType(ColInfo)

                    'Set the flag to indicate that the table did not verify completely.
                    colVerified = False
                End If
            End If
        End If

        'Now try to change its length. Only for certain data types is this possible.
        If ColInfo.fld_type = SqlDbType.Binary OrElse ColInfo.fld_type = SqlDbType.Char OrElse ColInfo.fld_type = SqlDbType.NChar OrElse ColInfo.fld_type = SqlDbType.NVarChar OrElse ColInfo.fld_type = SqlDbType.VarBinary OrElse ColInfo.fld_type = SqlDbType.VarChar Then

            'Skip the length check when the dictionary size is -1 and the database length is 0.
            If Not (ColInfo.fld_size = -1 AndAlso CInt(PropertiesRow.Item("Length")) = 0) Then

                'Check the lengths for a change as well.
                If ColInfo.fld_size <> CInt(PropertiesRow.Item("Length")) Then
                    'Let's call SQL special casing here, but only if SQL Server is version 2000 or version 2008. It's not necessary
                    'on version 2005.
                    If IsSqlServer2005() Then
                        'Can just alter the data type as normal.
                        Col.DataType = CreateSmoDataType(ColInfo)

                        'Set the flag to indicate that the table did not verify completely.
                        colVerified = False
                    Else
                        'In this case, the user is converting from a text field to a varchar field, so the data type is left alone.
                        If (ct = SqlDbType.Text AndAlso ColInfo.fld_type = SqlDbType.VarChar) OrElse (ct = SqlDbType.Image AndAlso ColInfo.fld_type = SqlDbType.VarBinary) OrElse (ct = SqlDbType.NText AndAlso ColInfo.fld_type = SqlDbType.NVarChar) Then
                            'Do nothing.
                        Else
                            'Not one of those conversions, so alter the data type.
                            Col.DataType = CreateSmoDataType(ColInfo)

                            'Set the flag to indicate that the table did not verify completely.
                            colVerified = False
                        End If
                    End If
                End If
            End If
        End If

        'Now try to change its numeric precision if it is decimal.
        If ColInfo.fld_type = SqlDbType.Decimal Then
            ' Precision and scale are only compared for decimal columns, and each one is set on
            ' the existing DataType.
            If ColInfo.fld_precision <> CInt(PropertiesRow.Item("NumericPrecision")) Then
                Col.DataType.NumericPrecision = ColInfo.fld_precision
                colVerified = False
            End If
            If ColInfo.fld_scale <> CInt(PropertiesRow.Item("NumericScale")) Then
                Col.DataType.NumericScale = ColInfo.fld_scale
                colVerified = False
            End If
        End If

        'You cannot set an identity flag on a column. If the identity flag is set differently in the dictionary,
        'then the column is dropped and re-created.
        If Not (ColInfo.fld_identity = CBool(PropertiesRow.Item("Identity"))) Then
            'Prepare the column to be altered.
            Me.PrepareColumnForAlter(Col, True)

            'Get information about the column ID.
            Dim myParentTable As Smo.Table = CType(Col.Parent, Table)
            ' The ordinal is read before the drop, because Col is replaced by a new object below.
            Dim colID As Integer = Col.ID

            'Drop the column and re-create it at the same position.
            DropSmoObject(Col, Col.Name, DBEObjectType.Column)
            Col = CreateSmoColumn(myParentTable, ColInfo)
            ' The ID is 1-based and the collection 0-based, so adding at colID - 1 puts the new column
            ' back at the position of the old one instead of appending it.
            myParentTable.Columns.Add(Col, colID - 1)
            CreateSmoObject(Col, Col.Name, DBEObjectType.Column)
            ' The rebuilt column comes straight from the dictionary, so it is reported as
            ' verified.
            colVerified = True
        Else
            'Now try to change its nullability.
            If Not (ColInfo.fld_allownull = CBool(PropertiesRow.Item("Nullable"))) Then
                Col.Nullable = ColInfo.fld_allownull
                colVerified = False
            End If

            'Now check its description.
            If Not PropertiesRow.Item("MS_Description") Is DBNull.Value Then
                If Not ColInfo.fld_desc.Equals(CType(PropertiesRow.Item("MS_Description"), String)) Then
                    'The column descriptions didn't match. Update the description.
                    Col.ExtendedProperties("MS_Description").Value = ColInfo.fld_desc

                    'Set the flag to indicate that the table did not verify completely.
                    colVerified = False
                End If
            Else
                'There is no description in the database. Check to see if we need one in the columns.
                If ColInfo.fld_desc.Length > 0 Then
                    Col.ExtendedProperties.Add(New Smo.ExtendedProperty(Col, "MS_Description", ColInfo.fld_desc))

                    'Set the flag to indicate that the table did not verify completely.
                    colVerified = False
                End If
            End If

            'If the column didn't verify and it has a default constraint that isn't being created, drop the constraint,
            'refresh the column and verify it again.
            If Not colVerified AndAlso Not Col.DefaultConstraint Is Nothing Then
                ' A constraint still in the Creating state was added earlier in this pass, so only
                ' a constraint that already existed on the server is dropped here.
                If Not Col.DefaultConstraint.State = SqlSmoState.Creating Then
                    Col.DefaultConstraint.Drop()
                    Col.Refresh()

                    ' The server's default is gone now, so the second pass adds the dictionary's
                    ' default again. Its result is not used; colVerified keeps the value from the
                    ' first pass.
                    PropertiesRow.Item("DefaultText") = DBNull.Value
                    VerifyColumn(Col, ColInfo, PropertiesRow)
                End If
            End If

            'If the column didn't verify and it is part of the primary key, prepare it to be altered.
            If Not colVerified AndAlso ColInfo.fld_primarykey Then
                ' A primary key column that changed is prepared for alteration after all its other
                ' changes are queued.
                Me.PrepareColumnForAlter(Col, True)
            End If
        End If

        'Return results.
        Return colVerified

    End Function
    Private Function VerifyColumns(ByVal Tbl As Smo.Table, ByVal TblInfo As TableInfo) As Boolean

#Region "Declarations"
        Dim drField As System.Data.DataRow
        Dim drPropertiesRow As System.Data.DataRow
        Dim drHistory As System.Data.DataRow
        Dim Col As Smo.Column
        Dim fldInfo As FieldInfo
        Dim histInfo As HistoryInfo
        Dim verifyTable As Boolean = True

#End Region

        'Get column property information about this column to get its data type.
        Dim colPropDS As System.Data.DataTable = Me.GetFieldProperties(Tbl.Parent.Name, Tbl.Name, Tbl.Schema)

        ' Fields are walked in fld_rank order, so missing columns are appended in that order.
        For Each drField In _FieldsDS.Tables(0).Select("fld_tbl_pk=" & TblInfo.tbl_pk, "fld_rank")

            'Get the column's information.
            fldInfo = New FieldInfo(drField)

            'Check to see if the column exists. If it doesn't add it.
            Col = FindColumn(fldInfo.fld_pk, Tbl)
            If Not Col Is Nothing Then
                'Column exists. Check to see if the objects name has changed.
                If Not Col.Name.Equals(fldInfo.fld_name) OrElse Not Col.Name.Equals(Me.GetRealColumnName(Col)) Then
                    'Need to do a rename.
                    RenameSmoObject(Col, fldInfo.fld_name, Col.Name, fldInfo.fld_pk, DBEObjectType.Column)
                End If
            Else
                'Column does not exist. Create it.
                Col = CreateSmoColumn(Tbl, fldInfo)
                verifyTable = False
                Tbl.Columns.Add(Col)
            End If
        Next

        'Now verify the column information.
        For Each drPropertiesRow In colPropDS.Rows

            ' Columns are looked up by the names returned from the server query above.
            Col = Tbl.Columns.Item(CType(drPropertiesRow.Item("Name"), String))

            Try
                'Get the column's information.
                fldInfo = New FieldInfo(_FieldsDS.Tables(0).Select("fld_tbl_pk=" & TblInfo.tbl_pk & " AND fld_name='" & Col.Name.Replace("'", "''") & "'")(0))

                'Call verify column to verify the column, and get information it may need to be altered.
                If Not VerifyColumn(Col, fldInfo, drPropertiesRow) Then
                    verifyTable = False
                End If
            Catch

                'Should never hit this, but didn't want the program to fail if a column was named a certain way.
            End Try
        Next

        'Now, lets iterate through the deleted columns in the history, and find any columns still on the table that should have
        'been removed from the table.
        For Each drHistory In _HistoryDS.Tables(0).Select("dbh_historytype=" & CInt(DBEHistoryType.Deletion).ToString() & " AND dbh_type=" & CInt(DBEObjectType.Column).ToString() & " AND dbh_typeparentpk=" & TblInfo.tbl_pk)
            'Get the information in the history record.
            histInfo = New HistoryInfo(drHistory)

            'Find the column that the history record points to.
            Col = FindColumn(histInfo.dbh_typepk)

            'Drop the column.
            If Not Col Is Nothing Then
                ' The table and the column are both prepared before the drop is issued.
                Me.PrepareTableForAlter(CType(Col.Parent, Table))
                Me.PrepareColumnForAlter(Col, True)
                DropSmoObject(Col, Col.Name, DBEObjectType.Column)
            End If
        Next

        'Return results.
        Return verifyTable
    End Function

    Private Function VerifyIndex(ByVal Idx As Smo.Index, ByVal idxParent As Smo.Table, ByVal IdxInfo As IndexInfo) As Boolean

#Region "Declarations"
        Dim IdxCol As Smo.IndexedColumn
        Dim dbIndexDesc As Boolean
        Dim indexChanged As Boolean = False
        Dim idx_fieldlist As New Generic.List(Of String)
        Dim removeList As New Generic.List(Of String)

#End Region

        'First set the idx as clustered or not clustered depending on its db setting.
        Idx.Refresh()
        Idx.IndexedColumns.Refresh()
        ' The return inverts indexChanged, so True means the index already matched.
        If Idx.IsClustered <> IdxInfo.idx_clustered Then
            Idx.IsClustered = IdxInfo.idx_clustered
            indexChanged = True
        End If


        'Check to see if idx is marked as ignore duplicate keys.
        If Idx.IgnoreDuplicateKeys <> IdxInfo.idx_ignoreduplicatekey Then
            Idx.IgnoreDuplicateKeys = IdxInfo.idx_ignoreduplicatekey
            indexChanged = True
        End If

        'Check to see if idx is unique.
        If Idx.IsUnique <> IdxInfo.idx_unique Then
            Idx.IsUnique = IdxInfo.idx_unique
            indexChanged = True
        End If

        'Check the fill factor and the pad index factor.
        If Not Idx.FillFactor = IdxInfo.idx_fillfactor Then
            ' Convert.ToByte throws OverflowException for a fill factor outside 0 to 255. The pad
            ' index is set together with it, and the separate check below still runs.
            Idx.FillFactor = Convert.ToByte(IdxInfo.idx_fillfactor)
            Idx.PadIndex = IdxInfo.idx_padindex
            indexChanged = True
        End If
        If Not Idx.PadIndex = IdxInfo.idx_padindex Then
            Idx.PadIndex = IdxInfo.idx_padindex
            indexChanged = True
        End If

        'Then iterate through each of the fields in the index dataset, set the descending properties and add the
        'fields that are missing.
        Dim fieldName As String
        Dim idxField As IndexFieldInfo
        Dim drIndexField As System.Data.DataRow
        Dim fldInfo As FieldInfo
        Dim drField As System.Data.DataRow
        Dim idf_fields As System.Data.DataRow()
        idf_fields = Me._IndexFieldsDS.Tables(0).Select("idf_idx_pk=" & IdxInfo.idx_pk.ToString())
        For Each drIndexField In idf_fields

            'Get the information for the passed in index.
            idxField = New IndexFieldInfo(drIndexField)

            'Get information about the field.
            drField = _FieldsDS.Tables(0).Select("fld_pk=" & idxField.idf_fieldpk.ToString())(0)
            fldInfo = New FieldInfo(drField)
            fieldName = fldInfo.fld_name

            'Add the column to the list of columns that belong in the index.
            idx_fieldlist.Add(fieldName)

            'Setup the index field's descending state.
            If idxField.idf_direction = IndexOrder.Descending Then
                dbIndexDesc = True
            Else
                dbIndexDesc = False
            End If

            'Check to see if the column is already there, if it is, then check its sort order and see if it needs an update.
            If Idx.IndexedColumns.Contains(fldInfo.fld_name) Then
                'Check its current direction, and change it if needed.
                IdxCol = Idx.IndexedColumns(fldInfo.fld_name)
                If IdxCol.Descending <> dbIndexDesc Then
                    IdxCol.Descending = dbIndexDesc
                    indexChanged = True
                End If
            Else
                'Column doesn't exist in the index. Need to add it to the index after setting its ascending/descending flag.
                IdxCol = New Smo.IndexedColumn(Idx, fldInfo.fld_name, dbIndexDesc)
                Idx.IndexedColumns.Add(IdxCol)
                indexChanged = True
            End If

        Next

        'Next find each of the columns in the index that don't belong there.
        For Each IdxCol In Idx.IndexedColumns
            ' List.Contains is case sensitive, so a column whose name differs only in case is
            ' counted as one that doesn't belong.
            If Not idx_fieldlist.Contains(IdxCol.Name) Then
                removeList.Add(IdxCol.Name)
            End If
        Next

        'If there are columns to remove, drop the index and recreate it.
        If removeList.Count > 0 Then
            Me.DropSmoObject(Idx, Idx.Name, DBEObjectType.Index)
            Dim newIdx As Smo.Index = Me.CreateSmoIndex(idxParent, IdxInfo)
            CreateSmoObject(newIdx, newIdx.Name, DBEObjectType.Index)
        End If

        'Return the value.
        Return indexChanged = False
    End Function

    Private Function VerifyRelationship(ByVal Key As Smo.ForeignKey, ByVal KeyInfo As RelationshipInfo) As Boolean

#Region "Declarations"
        Dim RelChanged As Boolean = False
        Dim tblInfo As TableInfo
        Dim fldInfo As FieldInfo
        Dim dbPrimaryTable As String
        Dim dbPrimaryField As String
        Dim dbForeignField As String

#End Region

        ' Each lookup takes row (0) and throws when the dictionary has no row for that pk.
        tblInfo = New TableInfo(Me._TablesDS.Tables(0).Select("tbl_pk=" & KeyInfo.rl_PrimaryKeyTable.ToString())(0))
        dbPrimaryTable = tblInfo.tbl_name
        fldInfo = New FieldInfo(Me._FieldsDS.Tables(0).Select("fld_pk=" & KeyInfo.rl_PrimaryKeyField.ToString())(0))
        dbPrimaryField = fldInfo.fld_name
        fldInfo = New FieldInfo(Me._FieldsDS.Tables(0).Select("fld_pk=" & KeyInfo.rl_ForeignKeyField.ToString())(0))
        dbForeignField = fldInfo.fld_name

        'First verify the table and field for the foreign key do not need to be changed. These checks are
        'done with string comparisons and the whole string needs to equal.
        If Not Key.ReferencedTable.Equals(dbPrimaryTable, StringComparison.OrdinalIgnoreCase) Then
            Key.ReferencedTable = dbPrimaryTable
            RelChanged = True
        End If
        ' Only the first key column is compared, so on a multi-column key the other columns are
        ' never checked.
        Dim kCol As Smo.ForeignKeyColumn = Key.Columns.Item(0)
        If Not kCol.ReferencedColumn.Equals(dbPrimaryField, StringComparison.OrdinalIgnoreCase) Then
            kCol.ReferencedColumn = dbPrimaryField
            RelChanged = True
        End If
        If Not kCol.Name.Equals(dbForeignField, StringComparison.OrdinalIgnoreCase) Then
            kCol.Name = dbForeignField
            RelChanged = True
        End If
        kCol = Nothing

        'Then check the replication state.
        If Key.NotForReplication = KeyInfo.rl_enforcereplication Then
            Key.NotForReplication = Not KeyInfo.rl_enforcereplication
            RelChanged = True
        End If

        'then check to see if it's enabled
        If Not Key.IsEnabled = KeyInfo.rl_EnforceInsertsUpdates Then
            Key.IsEnabled = KeyInfo.rl_EnforceInsertsUpdates
            RelChanged = True
        End If

        'Then check the cascade delete flag
        If Not Key.DeleteAction = KeyInfo.rl_CascadeDeletes Then
            Key.DeleteAction = KeyInfo.rl_CascadeDeletes
            RelChanged = True
        End If

        'Finally compare the cascade update flag.
        If Not Key.UpdateAction = KeyInfo.rl_CascadeUpdates Then
            Key.UpdateAction = KeyInfo.rl_CascadeUpdates
            RelChanged = True
        End If

        ' The return inverts RelChanged, so True means the key already matched.
        Return Not RelChanged
    End Function

    ''' <summary>
    ''' The trigger is only compared, never altered. The result is False when the header or the body
    ''' differs, ignoring case. Whitespace differences still count.
    ''' </summary>
    Private Function VerifyTrigger(ByVal triggerItem As Smo.Trigger, ByVal info As TriggerInfo) As Boolean

        Dim trChanged As Boolean = False

        'Compare the trigger's header and body with the dictionary. The comparisons ignore case.
        If Not triggerItem.TextHeader.Equals(info.tr_PreCreate, StringComparison.OrdinalIgnoreCase) Then
            trChanged = True
        End If
        If Not triggerItem.TextBody.Equals(info.tr_ProcedureCode, StringComparison.OrdinalIgnoreCase) Then
            trChanged = True
        End If

        Return Not trChanged
    End Function

    Private Function VerifyTable(ByVal Tbl As Smo.Table, ByVal TblInfo As TableInfo) As Boolean

#Region "Declarations"
        Dim tblverified As Boolean = True

#End Region

#Region "Verify the table's description."

        ' Item returns Nothing when the table has no description property.
        If Not Tbl.ExtendedProperties.Item("MS_Description") Is Nothing Then
            'There is a description in the database. Check to see if it's up to date.
            If Not TblInfo.tbl_desc.Equals(Tbl.ExtendedProperties.Item("MS_Description").Value) Then
                'The table descriptions didn't match. Update the description.
                Tbl.ExtendedProperties.Item("MS_Description").Value = TblInfo.tbl_desc

                'Set the flag to indicate that the table did not verify completely.
                tblverified = False
            End If
        Else
            'There is no description in the database. Check to see if we need one in the properties.
            If TblInfo.tbl_desc.Length > 0 Then
                Tbl.ExtendedProperties.Add(New Smo.ExtendedProperty(Tbl, "MS_Description", TblInfo.tbl_desc))

                'Set the flag to indicate that the table did not verify completely.
                tblverified = False
            End If
        End If

#End Region

#Region "Verify the tables schema/owner."

        'Make sure the table belongs to the schema set in the dictionary.
        If Not Tbl.Schema.Equals(TblInfo.tbl_schema) Then
            Tbl.Schema = TblInfo.tbl_schema
            tblverified = False
        End If

#End Region

#Region "Verify/add the columns."
        ' Columns are checked after the table's description and schema.
        If Not VerifyColumns(Tbl, TblInfo) Then
            tblverified = False
        End If

#End Region

        Return tblverified
    End Function
    Private Function VerifyViewIndex(ByVal Idx As Smo.Index, ByVal VidxInfo As ViewIndexInfo) As Boolean

#Region "Declarations"
        Dim IdxCol As Smo.IndexedColumn
        Dim dbIndexDesc As Boolean
        Dim indexChanged As Boolean = False
        Dim idx_fieldlist As New Generic.List(Of String)
        Dim removeList As New Generic.List(Of String)

#End Region

        'First set the idx as clustered or not clustered depending on its db setting.
        If Not Idx.IsClustered = VidxInfo.vidx_clustered Then
            Idx.IsClustered = VidxInfo.vidx_clustered
            indexChanged = True
        End If

        'Check to see if idx is unique.
        If Not Idx.IsUnique = VidxInfo.vidx_unique Then
            Idx.IsUnique = VidxInfo.vidx_unique
            indexChanged = True
        End If

        'Check the fill factor and the pad index factor.
        If Not Idx.FillFactor = VidxInfo.vidx_fillfactor Then
            Idx.FillFactor = Convert.ToByte(VidxInfo.vidx_fillfactor)
            Idx.PadIndex = VidxInfo.vidx_padindex
            indexChanged = True
        End If
        If Not Idx.PadIndex = VidxInfo.vidx_padindex Then
            Idx.PadIndex = VidxInfo.vidx_padindex
            indexChanged = True
        End If

        'Then iterate through each of the fields in the index dataset, set the descending properties and add the
        'fields that are missing.
        Dim fieldName As String
        Dim idxField As ViewIndexFieldInfo
        Dim drIndexField As System.Data.DataRow
        Dim idf_fields As System.Data.DataRow()
        idf_fields = Me._ViewIndexFieldsDS.Tables(0).Select("idf_vidx_pk=" & VidxInfo.vidx_pk.ToString())
        For Each drIndexField In idf_fields

            'Get the information for the passed in index.
            idxField = New ViewIndexFieldInfo(drIndexField)

            'Get information about the field.
            fieldName = idxField.idf_fieldname

            'Add the column to the list of columns that belong in the index.
            idx_fieldlist.Add(fieldName)

            'Setup the index field's descending state.
            If idxField.idf_direction = IndexOrder.Descending Then
                dbIndexDesc = True
            Else
                dbIndexDesc = False
            End If

            'Check to see if the column is already there, if it is, then check its sort order and see if it needs an update.
            If Idx.IndexedColumns.Contains(idxField.idf_fieldname) Then
                'Check its current direction, and change it if needed.
                IdxCol = Idx.IndexedColumns(idxField.idf_fieldname)
                If IdxCol.Descending <> dbIndexDesc Then
                    IdxCol.Descending = dbIndexDesc
                    indexChanged = True
                End If
            Else
                'Column doesn't exist in the index. Need to add it to the index after setting its ascending/descending flag.
                IdxCol = New Smo.IndexedColumn(Idx, idxField.idf_fieldname, dbIndexDesc)
                Idx.IndexedColumns.Add(IdxCol)
                indexChanged = True
            End If

        Next

        'Next find each of the columns in the index that don't belong there and remove them from the index.
        For Each IdxCol In Idx.IndexedColumns
            If Not idx_fieldlist.Contains(IdxCol.Name) Then
                removeList.Add(IdxCol.Name)
            End If
        Next
        ' Removals are collected first and applied after the loop so IndexedColumns is not changed
        ' while it is being enumerated. View indexes remove columns in place instead of being
        ' rebuilt.
        For Each fieldName In removeList
            Idx.IndexedColumns.Remove(fieldName)
            indexChanged = True
        Next

        'All the basic things of the index are done. Return the value of index verified.
        Return Not indexChanged
    End Function
    Private Sub WriteNewLogEntry(ByVal TextToWrite As String, ByVal IsError As Boolean)

        Dim logStr As String

        'Only write out the log entry if logging is on.
        If _EnableLogging Then

            'Make sure the log file is open.
            OpenLogFile()

            'Create the log prefix.
            If IsError Then
                logStr = "X "
            Else
                logStr = "• "
            End If

            'Put the short date of creation in that string.
            logStr &= DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString()

            ' Write errors are ignored so a logging failure never stops the migration.
            Try
                'Write out the entry.
                _LogFileWriter.WriteLine(logStr & vbTab & "-> " & TextToWrite)
                ' Flushing after each entry keeps written lines on disk even if the process ends
                ' early.
                _LogFileWriter.Flush()
            Catch ex As Exception

            End Try
        End If

    End Sub

#End Region

#Region "Verification Method"

    ''' <summary>
    ''' Shorter overloads pass defaults down the chain: Nothing for the target databases, False for
    ''' sprocsViewsUdfsOnly, then vbNullString for the target name.
    ''' </summary>
    Public Sub DeployMetaData(ByVal MetaDataPkgPathAndFileName As String, ByVal PkgPassword As String)
        'This method calls the main synchronize method with the datbases to target parameter set to nothing.
        Me.DeployMetaData(MetaDataPkgPathAndFileName, PkgPassword, Nothing)
    End Sub
    Public Sub DeployMetaData(ByVal MetaDataPkgPathAndFileName As String, ByVal PkgPassword As String, ByVal DatabaseTargetNames As DatabaseTargetName())
        'This method calls the main synchronize method with sprocsViewsUdfsOnly set to false
        Me.DeployMetaData(MetaDataPkgPathAndFileName, PkgPassword, DatabaseTargetNames, False)
    End Sub
    Public Sub DeployMetaData(ByVal MetaDataPkgPathAndFileName As String, ByVal PkgPassword As String, ByVal DatabaseTargetNames As DatabaseTargetName(), ByVal sprocsViewsUdfsOnly As Boolean)
        'This method calls the main synchronize method with targetName set to nothing
        Me.DeployMetaData(MetaDataPkgPathAndFileName, PkgPassword, DatabaseTargetNames, sprocsViewsUdfsOnly, vbNullString)
    End Sub

#End Region

End Class

End Namespace
