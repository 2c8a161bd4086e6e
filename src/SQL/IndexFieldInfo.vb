' Exposes one index-field row as typed properties, converting each column from the wrapped DataRow
' whenever it is read. The sort direction is cast to IndexOrder.
Namespace SQL
  Public Class IndexFieldInfo
    Inherits DataRowWrapper

    Public Sub New(ByVal Data As DataRow)
      MyBase.New(Data)
    End Sub

    Public ReadOnly Property idf_pk() As Integer
      Get
        Return CInt(Data.Item("idf_pk"))
      End Get
    End Property

    Public ReadOnly Property idf_idx_pk() As Integer
      Get
        Return CInt(Data.Item("idf_idx_pk"))
      End Get
    End Property

    Public ReadOnly Property idf_fieldpk() As Integer
      Get
        Return CInt(Data.Item("idf_fieldpk"))
      End Get
    End Property

    Public ReadOnly Property idf_direction() As IndexOrder
      Get
        ' The cast to IndexOrder is unchecked, so a number with no matching member converts
        ' without error.
        Return CType(Data.Item("idf_direction"), IndexOrder)
      End Get
    End Property

    Public ReadOnly Property idf_timestamp() As Date
      Get
        Return CDate(Data.Item("idf_timestamp"))
      End Get
    End Property
  End Class
End Namespace
