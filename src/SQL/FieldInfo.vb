' Presents one field row as typed properties. Each getter reads and converts its column from the
' wrapped DataRow on every access, so a DBNull or unconvertible value throws only when that
' property is read. fld_type casts the stored value directly to SqlDbType. The size, precision,
' scale, identity and key values are returned separately, with no cross-checks between them.
Imports System.Data.SqlDbType

Namespace SQL
  Public Class FieldInfo
    Inherits DataRowWrapper

    Public Sub New(ByVal Data As DataRow)
      MyBase.New(Data)
    End Sub

    Public ReadOnly Property fld_pk() As Integer
      Get
        Return CInt(Data.Item("fld_pk"))
      End Get
    End Property

    Public ReadOnly Property fld_tbl_pk() As Integer
      Get
        Return CInt(Data.Item("fld_tbl_pk"))
      End Get
    End Property

    Public ReadOnly Property fld_name() As String
      Get
        Return CStr(Data.Item("fld_name"))
      End Get
    End Property

    Public ReadOnly Property fld_desc() As String
      Get
        Return CStr(Data.Item("fld_desc"))
      End Get
    End Property

    Public ReadOnly Property fld_comment() As String
      Get
        Return CStr(Data.Item("fld_comment"))
      End Get
    End Property

    Public ReadOnly Property fld_type() As SqlDbType
      Get
        ' CType to an enum does no range check. A numeric value that matches no named SqlDbType
        ' member still converts, giving an unnamed enum value rather than an error.
        Return CType(Data.Item("fld_type"), SqlDbType)
      End Get
    End Property

    Public ReadOnly Property fld_size() As Integer
      Get
        ' Returned as stored; it is not validated against fld_type.
        Return CInt(Data.Item("fld_size"))
      End Get
    End Property

    Public ReadOnly Property fld_precision() As Integer
      Get
        Return CInt(Data.Item("fld_precision"))
      End Get
    End Property

    Public ReadOnly Property fld_scale() As Integer
      Get
        Return CInt(Data.Item("fld_scale"))
      End Get
    End Property

    Public ReadOnly Property fld_identity() As Boolean
      Get
        Return CBool(Data.Item("fld_identity"))
      End Get
    End Property

    ''' <summary>
    ''' Read whether or not fld_identity is True; nothing in this class links the seed and increment
    ''' to that flag.
    ''' </summary>
    Public ReadOnly Property fld_identityseed() As Integer
      Get
        Return CInt(Data.Item("fld_identityseed"))
      End Get
    End Property

    Public ReadOnly Property fld_identityincrement() As Integer
      Get
        Return CInt(Data.Item("fld_identityincrement"))
      End Get
    End Property

    Public ReadOnly Property fld_primarykey() As Boolean
      Get
        Return CBool(Data.Item("fld_primarykey"))
      End Get
    End Property

    Public ReadOnly Property fld_allownull() As Boolean
      Get
        Return CBool(Data.Item("fld_allownull"))
      End Get
    End Property

    Public ReadOnly Property fld_rank() As Integer
      Get
        Return CInt(Data.Item("fld_rank"))
      End Get
    End Property

    Public ReadOnly Property fld_defaultvalue() As String
      Get
        ' Unlike udf_PreCreate in FunctionInfo, this getter does not map DBNull to an empty
        ' string, so a null default makes CStr throw.
        Return CStr(Data.Item("fld_defaultvalue"))
      End Get
    End Property

    Public ReadOnly Property fld_RowGuid() As Boolean
      Get
        Return CBool(Data.Item("fld_RowGuid"))
      End Get
    End Property

    Public ReadOnly Property fld_IsFileStream() As Boolean
      Get
        Return CBool(Data.Item("fld_IsFileStream"))
      End Get
    End Property

    Public ReadOnly Property fld_IsFileStreamRowGuid() As Boolean
      Get
        ' A separate column from fld_RowGuid and fld_IsFileStream; the three flags are read
        ' independently.
        Return CBool(Data.Item("fld_IsFileStreamRowGuid"))
      End Get
    End Property

    Public ReadOnly Property fld_timestamp() As Date
      Get
        ' If the column holds text rather than a Date, CDate parses it with the current culture's
        ' settings.
        Return CDate(Data.Item("fld_timestamp"))
      End Get
    End Property
  End Class
End Namespace
