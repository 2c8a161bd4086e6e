' Exposes one deployment-data row as typed properties. Each getter reads and converts its column
' from the wrapped DataRow on every call, so later edits to the row show through. A DBNull value
' makes the CInt, CStr, CBool or CDate conversion throw when the property is read. A column that
' is absent from the table also throws, except for dd_fld_IfExistsField, which checks the schema
' first.
Namespace SQL
  Public Class DeploymentDataInfo
    Inherits DataRowWrapper

    Public Sub New(ByVal Data As DataRow)
      MyBase.New(Data)
    End Sub

    Public ReadOnly Property dd_pk() As Integer
      Get
        Return CInt(Data.Item("dd_pk"))
      End Get
    End Property

    Public ReadOnly Property dd_dbe_pk() As Integer
      Get
        Return CInt(Data.Item("dd_dbe_pk"))
      End Get
    End Property

    Public ReadOnly Property dd_name() As String
      Get
        ' CStr on DBNull throws here, so a row with an empty name fails when the property is read
        ' and not earlier.
        Return CStr(Data.Item("dd_name"))
      End Get
    End Property

    Public ReadOnly Property dd_desc() As String
      Get
        Return CStr(Data.Item("dd_desc"))
      End Get
    End Property

    Public ReadOnly Property dd_type() As Integer
      Get
        Return CInt(Data.Item("dd_type"))
      End Get
    End Property

    Public ReadOnly Property dd_serverorfilename() As String
      Get
        Return CStr(Data.Item("dd_serverorfilename"))
      End Get
    End Property

    Public ReadOnly Property dd_windowsauth() As Boolean
      Get
        Return CBool(Data.Item("dd_windowsauth"))
      End Get
    End Property

    Public ReadOnly Property dd_username() As String
      Get
        Return CStr(Data.Item("dd_username"))
      End Get
    End Property

    Public ReadOnly Property dd_password() As String
      Get
        ' Returns the stored column text unchanged; no transformation is applied in this class.
        Return CStr(Data.Item("dd_password"))
      End Get
    End Property

    Public ReadOnly Property dd_database() As Integer
      Get
        Return CInt(Data.Item("dd_database"))
      End Get
    End Property

    Public ReadOnly Property dd_table() As Integer
      Get
        Return CInt(Data.Item("dd_table"))
      End Get
    End Property

    ''' <summary>
    ''' Returned as stored, with no parsing or validation in this class.
    ''' </summary>
    Public ReadOnly Property dd_selectioncriteria() As String
      Get
        Return CStr(Data.Item("dd_selectioncriteria"))
      End Get
    End Property

    Public ReadOnly Property dd_childlevels() As Integer
      Get
        Return CInt(Data.Item("dd_childlevels"))
      End Get
    End Property

    Public ReadOnly Property dd_mergetype() As Integer
      Get
        Return CInt(Data.Item("dd_mergetype"))
      End Get
    End Property

    Public ReadOnly Property dd_created() As Date
      Get
        Return CDate(Data.Item("dd_created"))
      End Get
    End Property

    Public ReadOnly Property dd_fld_IfExistsField() As Integer
      Get
        ' Checks the table schema so that rows loaded from data without this column read as 0
        ' instead of throwing ArgumentException. If the column exists but holds DBNull, CInt still
        ' throws.
        If Data.Table.Columns.Contains("dd_fld_IfExistsField") Then
          Return CInt(Data.Item("dd_fld_IfExistsField"))
        Else
          Return 0
        End If
      End Get
    End Property
  End Class
End Namespace
