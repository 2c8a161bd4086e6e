' Exposes one file-group row as typed properties. Each getter converts its column from the wrapped
' DataRow on every read, so a DBNull or missing column throws only when that property is used. The
' read-only, FileStream and default flags are independent Boolean columns, with no rule here tying
' them together.
Namespace SQL
  Public Class FileGroupInfo
    Inherits DataRowWrapper

    Public Sub New(ByVal Data As DataRow)
      MyBase.New(Data)
    End Sub

    Public ReadOnly Property fg_pk() As Integer
      Get
        Return CInt(Data.Item("fg_pk"))
      End Get
    End Property

    Public ReadOnly Property fg_db_pk() As Integer
      Get
        Return CInt(Data.Item("fg_db_pk"))
      End Get
    End Property

    Public ReadOnly Property fg_name() As String
      Get
        Return CStr(Data.Item("fg_name"))
      End Get
    End Property

    Public ReadOnly Property fg_readonly() As Boolean
      Get
        Return CBool(Data.Item("fg_readonly"))
      End Get
    End Property

    Public ReadOnly Property fg_IsFileStream() As Boolean
      Get
        Return CBool(Data.Item("fg_IsFileStream"))
      End Get
    End Property

    ''' <summary>
    ''' Returned as stored; nothing here checks how many rows have this flag set.
    ''' </summary>
    Public ReadOnly Property fg_default() As Boolean
      Get
        Return CBool(Data.Item("fg_default"))
      End Get
    End Property

    Public ReadOnly Property fg_created() As Date
      Get
        ' If the column holds text, CDate parses it using the current culture's date format.
        Return CDate(Data.Item("fg_created"))
      End Get
    End Property
  End Class
End Namespace
