' Wraps one trigger row and turns it into T-SQL text for a given Smo Table. ToCreateString passes
' CREATE to the private ToSqlString, which names the trigger and its table under the table's
' schema and appends tr_ProcedureCode. When the target is older than SQL Server 2005, three shared
' compiled regexes then rewrite the MAX string and binary types.
Imports Microsoft.SqlServer.Management.Smo
Imports System.Text.RegularExpressions

Namespace SQL
	Public Class TriggerInfo
		Inherits DataRowWrapper

		''' <summary>
		''' The lookbehind needs a space or a line start, and Multiline lets ^ match after each
		''' newline. The n of nvarchar(max) therefore keeps this pattern from matching inside it. A
		''' tab or an opening parenthesis just before the type also stops a match, so that
		''' occurrence stays unchanged.
		''' </summary>
		Private Shared ReadOnly _VarCharRegex As New Regex("(?<=( |^))(varchar\(max\)|\[varchar\]\(max\)|\[varchar\(max\)\])", RegexOptions.Compiled Or RegexOptions.IgnoreCase Or RegexOptions.Multiline)
		Private Shared ReadOnly _NVarCharRegex As New Regex("(?<=( |^))(nvarchar\(max\)|\[nvarchar\]\(max\)|\[nvarchar\(max\)\])", RegexOptions.Compiled Or RegexOptions.IgnoreCase Or RegexOptions.Multiline)
		Private Shared ReadOnly _VarBinaryRegex As New Regex("(?<=( |^))(varbinary\(max\)|\[varbinary\]\(max\)|\[varbinary\(max\)\])", RegexOptions.Compiled Or RegexOptions.IgnoreCase Or RegexOptions.Multiline)

		Public Sub New(Data As DataRow)
			MyBase.New(Data)
		End Sub

		Private Function ToSqlString(createOrAlter As String, parentTable As Table, isSqlServer2005 As Boolean) As String
			Dim result As String = String.Empty

			' For schema dbo, trigger AuditRow and table Orders the text begins "CREATE TRIGGER
			' [dbo].[AuditRow] ON [dbo].[Orders] ", followed by the stored code. The trigger takes
			' the table's schema; the row holds no schema of its own.
			result &= createOrAlter & " TRIGGER [" & parentTable.Schema & "].[" & Me.tr_Name & "] ON [" & parentTable.Schema & "].[" & parentTable.Name & "] " & Me.tr_ProcedureCode

			' With IgnoreCase, "@Notes VARCHAR(MAX)" becomes "@Notes Text" and "[nvarchar](max)"
			' becomes "NText".
			If isSqlServer2005 = False Then
				'We need to convert these to their "older" equivelant.  MAX is unsupported on this version
				' of MSSQL so we swap them for TEXT or NTEXT respectively.  VARBINARY(MAX) goes to IMAGE.
				result = _VarCharRegex.Replace(result, "Text")
				result = _NVarCharRegex.Replace(result, "NText")
				result = _VarBinaryRegex.Replace(result, "Image")
			End If

			Return result
		End Function

		Public ReadOnly Property tr_pk As Integer
			Get
				Return Data("tr_pk")
			End Get
		End Property

		Public ReadOnly Property tr_tbl_pk As Integer
			Get
				Return Data("tr_tbl_pk")
			End Get
		End Property

		Public ReadOnly Property tr_Priority As Integer
			Get
				Return Data("tr_Priority")
			End Get
		End Property

		Public ReadOnly Property tr_Name As String
			Get
				Return Data("tr_Name")
			End Get
		End Property

		Public ReadOnly Property tr_Description As String
			Get
				Return Data("tr_Description")
			End Get
		End Property

		Public ReadOnly Property tr_PreCreate As String
			Get
				Return Data("tr_PreCreate")
			End Get
		End Property

		Public ReadOnly Property tr_ProcedureCode As String
			Get
				Return Data("tr_ProcedureCode")
			End Get
		End Property

		Public ReadOnly Property tr_CreatedAt As Date
			Get
				Return Data("tr_CreatedAt")
			End Get
		End Property

		Public ReadOnly Property tr_Version As Integer
			Get
				Return Data("tr_Version")
			End Get
		End Property

		''' <summary>
		''' Only a CREATE form is exposed publicly.
		''' </summary>
		Public Function ToCreateString(parentTable As Table, isSqlServer2005 As Boolean) As String
			Return ToSqlString("CREATE", parentTable, isSqlServer2005)
		End Function

	End Class

End Namespace
