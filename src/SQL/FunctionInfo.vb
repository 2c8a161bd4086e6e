' Wraps one user-defined-function row and builds its CREATE or ALTER statement. ToSqlString writes
' the keyword and the bracketed schema and name, then appends the stored udf_Procedure text. If
' udf_BindToSchema is set, it inserts WITH SCHEMABINDING at the end of the first RETURNS clause.
' If isSqlServer2005 is False, it then rewrites varchar(max), nvarchar(max) and varbinary(max) to
' Text, NText and Image. The regexes are shared, compiled fields, built once for the type.
Imports System.Text.RegularExpressions

Namespace SQL
  Public Class FunctionInfo
    Inherits DataRowWrapper
    ''' <summary>
    ''' Matches varchar(max) written plainly, with only the type bracketed, or wholly bracketed. It
    ''' matches only after white space, an opening parenthesis or at a line start, so the
    ''' "varchar(max)" inside "nvarchar(max)" is not replaced.
    ''' </summary>
    Private Shared ReadOnly _VarCharRegex As _
       New Regex("(?<=([\s(]|^))(varchar\(max\)|\[varchar\]\(max\)|\[varchar\(max\)\])", _
           RegexOptions.IgnoreCase Or RegexOptions.Compiled Or RegexOptions.Multiline)

    ''' <summary>
    ''' Has the same lookbehind as the varchar pattern, so it matches only when nvarchar follows
    ''' white space, an opening parenthesis or a line start.
    ''' </summary>
    Private Shared ReadOnly _NVarCharRegex As _
       New Regex("(?<=([\s(]|^))(nvarchar\(max\)|\[nvarchar\]\(max\)|\[nvarchar\(max\)\])", _
           RegexOptions.IgnoreCase Or RegexOptions.Compiled Or RegexOptions.Multiline)

    ''' <summary>
    ''' Covers the same three bracket forms for varbinary(max).
    ''' </summary>
    Private Shared ReadOnly _VarBinaryRegex As _
       New Regex("(?<=([\s(]|^))(varbinary\(max\)|\[varbinary\]\(max\)|\[varbinary\(max\)\])", _
           RegexOptions.IgnoreCase Or RegexOptions.Compiled Or RegexOptions.Multiline)

    ''' <summary>
    ''' The text from RETURNS up to the AS that ends the RETURNS clause, where WITH SCHEMABINDING
    ''' belongs.
    ''' </summary>
    Private Shared ReadOnly _ReturnsClauseRegex As _
       New Regex("\bRETURNS\b[\s\S]*?(?=\bAS\b)", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    Public Sub New(ByVal Data As DataRow)
      MyBase.New(Data)
    End Sub

    ''' <summary>
    ''' The stored udf_Procedure text is appended right after "[schema].[name] ", so it must hold
    ''' everything that follows the function name in the statement.
    ''' </summary>
    Private Function ToSqlString(ByVal createOrAlter As String, ByVal isSqlServer2005 As Boolean) As String
      Dim sql As String = String.Empty

      sql &= createOrAlter & " FUNCTION [" & udf_Schema & "].[" & udf_Name & "] "
      sql &= udf_Procedure
      ' Count 1 limits the insert to the first RETURNS match, and $0 keeps the matched text. For
      ' example, "RETURNS int AS BEGIN" matches "RETURNS int " (the lazy match stops before AS),
      ' giving "RETURNS int WITH SCHEMABINDING AS BEGIN". If nothing matches, sql is unchanged.
      If udf_BindToSchema Then sql = _ReturnsClauseRegex.Replace(sql, "$0WITH SCHEMABINDING ", 1)

      'SQL2000 support - can't have MAX data type.
      If Not isSqlServer2005 Then
        ' The three replacements do not overlap: the lookbehind stops the varchar pattern from
        ' matching inside "nvarchar(max)". For example, "(@a varchar(max), @b nvarchar(max))"
        ' becomes "(@a Text, @b NText)".
        sql = _VarCharRegex.Replace(sql, "Text")
        sql = _NVarCharRegex.Replace(sql, "NText")
        sql = _VarBinaryRegex.Replace(sql, "Image")
      End If

      Return sql
    End Function

    Public Function ToAlterString(ByVal isSqlServer2005 As Boolean) As String
      Return ToSqlString("ALTER", isSqlServer2005)
    End Function

    Public Function ToCreateString(ByVal isSqlServer2005 As Boolean) As String
      Return ToSqlString("CREATE", isSqlServer2005)
    End Function

    Public ReadOnly Property udf_pk() As Integer
      Get
        Return CInt(Data.Item("udf_pk"))
      End Get
    End Property

    Public ReadOnly Property udf_db_pk() As Integer
      Get
        Return CInt(Data.Item("udf_db_pk"))
      End Get
    End Property

    Public ReadOnly Property udf_Priority() As Integer
      Get
        Return CInt(Data.Item("udf_Priority"))
      End Get
    End Property

    Public ReadOnly Property udf_Schema() As String
      Get
        Return CStr(Data.Item("udf_Schema"))
      End Get
    End Property

    Public ReadOnly Property udf_Name() As String
      Get
        Return CStr(Data.Item("udf_Name"))
      End Get
    End Property

    Public ReadOnly Property udf_Description() As String
      Get
        Return CStr(Data.Item("udf_Description"))
      End Get
    End Property

    Public ReadOnly Property udf_PreCreate() As String
      Get
        ' DBNull is mapped to an empty string here, so callers get a value even when the column is
        ' null.
        If Data.IsNull("udf_PreCreate") Then
          Return String.Empty
        Else
          Return CStr(Data.Item("udf_PreCreate"))
        End If
      End Get
    End Property

    Public ReadOnly Property udf_Procedure() As String
      Get
        ' Unlike udf_PreCreate, this getter has no DBNull check, so a null body makes CStr throw
        ' inside ToSqlString.
        Return CStr(Data.Item("udf_Procedure"))
      End Get
    End Property

    Public ReadOnly Property udf_BindToSchema() As Boolean
      Get
        Return CBool(Data.Item("udf_BindToSchema"))
      End Get
    End Property

    Public ReadOnly Property udf_CreatedAt() As Date
      Get
        Return CDate(Data.Item("udf_CreatedAt"))
      End Get
    End Property
  End Class
End Namespace
