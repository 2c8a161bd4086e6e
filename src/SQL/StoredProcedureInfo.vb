Imports System.Text.RegularExpressions

Namespace SQL
	Public Class StoredProcedureInfo
		Inherits DataRowWrapper

        ''' <summary>
        ''' The lookbehind needs white space, an opening parenthesis or a line start before the type.
        ''' This keeps the pattern from matching the "varchar(max)" inside "nvarchar(max)" or
        ''' "[nvarchar]", so the three replacements can run in any order.
        ''' </summary>
        Private Shared ReadOnly _VarCharRegex As New Regex("(?<=([\s(]|^))(varchar\(max\)|\[varchar\]\(max\)|\[varchar\(max\)\])", RegexOptions.Compiled Or RegexOptions.IgnoreCase Or RegexOptions.Multiline)
        Private Shared ReadOnly _NVarCharRegex As New Regex("(?<=([\s(]|^))(nvarchar\(max\)|\[nvarchar\]\(max\)|\[nvarchar\(max\)\])", RegexOptions.Compiled Or RegexOptions.IgnoreCase Or RegexOptions.Multiline)
        Private Shared ReadOnly _VarBinaryRegex As New Regex("(?<=([\s(]|^))(varbinary\(max\)|\[varbinary\]\(max\)|\[varbinary\(max\)\])", RegexOptions.Compiled Or RegexOptions.IgnoreCase Or RegexOptions.Multiline)

        Public Sub New(Data As DataRow)
			MyBase.New(Data)
		End Sub

        ''' <summary>
        ''' Builds "&lt;verb&gt; PROCEDURE [schema].[name] " and then appends sp_procedure, so
        ''' sp_procedure must begin after the name. Example: dbo, GetX and "AS SELECT 1" give
        ''' "CREATE PROCEDURE [dbo].[GetX] AS SELECT 1".
        ''' </summary>
        Private Function ToSqlString(createOrAlter As String, isSqlServer2005 As Boolean) As String
            Dim result As String = String.Empty

            result &= createOrAlter & " PROCEDURE [" & sp_schema & "].[" & sp_name & "] " & sp_procedure

            If isSqlServer2005 = False Then
                'We need to convert these to their "older" equivelant.  MAX is unsupported on this version
                ' of MSSQL so we swap them for TEXT or NTEXT respectively.  VARBINARY(MAX) goes to IMAGE.
                result = _VarCharRegex.Replace(result, "Text")
                ' Example: "@note nvarchar(max)" becomes "@note NText", and "@b [varbinary](max)"
                ' becomes "@b Image".
                result = _NVarCharRegex.Replace(result, "NText")
                result = _VarBinaryRegex.Replace(result, "Image")
            End If

            Return result
        End Function

        Public Function ToAlterString(isSqlServer2005 As Boolean) As String
            Return ToSqlString("ALTER", isSqlServer2005)
        End Function

        Public Function ToCreateString(isSqlServer2005 As Boolean) As String
            Return ToSqlString("CREATE", isSqlServer2005)
        End Function

        Public ReadOnly Property sp_pk As Integer
			Get
				Return Data("sp_pk")
			End Get
		End Property

		Public ReadOnly Property sp_db_pk As Integer
			Get
				Return Data("sp_db_pk")
			End Get
		End Property

		Public ReadOnly Property sp_name As String
			Get
				Return Data("sp_name")
			End Get
		End Property

		Public ReadOnly Property sp_desc As String
			Get
				Return Data("sp_desc")
			End Get
		End Property

		Public ReadOnly Property sp_precreate As String
			Get
				' For non-nullable fields in the database (that don't default to NULL,
				' the resulting DataRow has these columns as NULL.
				' The default value needs to be EMPTY instead of NULL (which can't
				' be serialized to the actual object), so the row will always have a value, even when empty.
				' We test for NULL and return EMPTY in that specific case.
				If Data.IsNull("sp_precreate") Then
					Return String.Empty
				Else
					Return Data("sp_precreate")
				End If
			End Get
		End Property

		Public ReadOnly Property sp_procedure As String
			Get
				Return Data("sp_procedure")
			End Get
		End Property

		Public ReadOnly Property sp_created As Date
			Get
				Return Data("sp_created")
			End Get
		End Property

		Public ReadOnly Property sp_schema As String
			Get
				Return Data("sp_schema")
			End Get
		End Property

		Public ReadOnly Property sp_priority As Integer
			Get
				Return Data("sp_priority")
			End Get
		End Property
		''' <summary>
		''' Indicates if the DBE Assembly version should be inserted into the "sp_AddDatabaseVersion" stored procedure.
		''' </summary>
		''' <value></value>
		''' <returns></returns>
		''' <remarks></remarks>
		Public ReadOnly Property sp_RequireVersion As Boolean
			Get
				Dim hasRequireVersionColumn As Boolean = False

				' Indexing a DataRow by a missing column name throws ArgumentException, so the
				' column is looked up first. The name match ignores case.
				For Each column As DataColumn In Me.Data.Table.Columns
					'Find a column named "sp_RequireVersion".  This can be missing
					If column.ColumnName.ToLower.Equals("sp_requireversion") Then
						hasRequireVersionColumn = True
						Exit For
					End If
				Next

				If hasRequireVersionColumn Then
					'Here we have the column, but still need to check for NULL (DBNull).
					If Data("sp_RequireVersion") Is DBNull.Value Then
						Return False
					Else
						Return Data("sp_RequireVersion")
					End If
				Else
					'No column means no version requirement
					Return False
				End If
			End Get
		End Property

		Public ReadOnly Property sp_RequiredMajorVersion As Integer
			Get
				'Check for NULL (DBNull).

				If Data("sp_RequiredMajorVersion") Is DBNull.Value Then
					Return 0
				Else
					Return Data("sp_RequiredMajorVersion")
				End If
			End Get
		End Property

	End Class

End Namespace
