' Exposes one index row as typed properties. Each getter converts its column from the wrapped
' DataRow on every read, so a DBNull or missing column throws only when that property is used. The
' type and unique-type codes stay plain Integers, not enums. The flags and fill factor are
' returned as stored, without checks against one another.
Namespace SQL
  Public Class IndexInfo
    Inherits DataRowWrapper

    Public Sub New(ByVal Data As DataRow)
      MyBase.New(Data)
    End Sub

    Public ReadOnly Property idx_pk() As Integer
      Get
        Return CInt(Data.Item("idx_pk"))
      End Get
    End Property

    Public ReadOnly Property idx_tbl_pk() As Integer
      Get
        Return CInt(Data.Item("idx_tbl_pk"))
      End Get
    End Property

    Public ReadOnly Property idx_name() As String
      Get
        Return CStr(Data.Item("idx_name"))
      End Get
    End Property

    Public ReadOnly Property idx_desc() As String
      Get
        Return CStr(Data.Item("idx_desc"))
      End Get
    End Property

    Public ReadOnly Property idx_type() As Integer
      Get
        ' Returned as a raw Integer; unlike idf_direction in IndexFieldInfo, it is not cast to an
        ' enum.
        Return CInt(Data.Item("idx_type"))
      End Get
    End Property

    Public ReadOnly Property idx_unique() As Boolean
      Get
        Return CBool(Data.Item("idx_unique"))
      End Get
    End Property

    Public ReadOnly Property idx_uniquetype() As Integer
      Get
        ' Also a raw Integer. It is read whether or not idx_unique is True.
        Return CInt(Data.Item("idx_uniquetype"))
      End Get
    End Property

    Public ReadOnly Property idx_clustered() As Boolean
      Get
        Return CBool(Data.Item("idx_clustered"))
      End Get
    End Property

    Public ReadOnly Property idx_ignoreduplicatekey() As Boolean
      Get
        Return CBool(Data.Item("idx_ignoreduplicatekey"))
      End Get
    End Property

    Public ReadOnly Property idx_fillfactor() As Integer
      Get
        ' Returned as stored, with no range check in this class.
        Return CInt(Data.Item("idx_fillfactor"))
      End Get
    End Property

    Public ReadOnly Property idx_padindex() As Boolean
      Get
        Return CBool(Data.Item("idx_padindex"))
      End Get
    End Property

    Public ReadOnly Property idx_timestamp() As Date
      Get
        Return CDate(Data.Item("idx_timestamp"))
      End Get
    End Property
  End Class
End Namespace
