' Exposes one history row as typed properties, converting each column from the wrapped DataRow on
' every read. The two type codes are cast to the DBEHistoryType and DBEObjectType enums. The
' parent key and the old name are returned as stored. A DBNull value in any column throws when its
' property is read.
Imports VelmeNex.ZennoRia.Presentation

Namespace SQL
  Public Class HistoryInfo
    Inherits DataRowWrapper

    Public Sub New(ByVal Data As DataRow)
      MyBase.New(Data)
    End Sub

    Public ReadOnly Property dbh_pk() As Integer
      Get
        Return CInt(Data.Item("dbh_pk"))
      End Get
    End Property

    Public ReadOnly Property dbh_dbe_pk() As Integer
      Get
        Return CInt(Data.Item("dbh_dbe_pk"))
      End Get
    End Property

    Public ReadOnly Property dbh_historytype() As DBEHistoryType
      Get
        ' CType to an enum does not check the range, so a stored number with no named member still
        ' converts without error.
        Return CType(Data.Item("dbh_historytype"), DBEHistoryType)
      End Get
    End Property

    Public ReadOnly Property dbh_type() As DBEObjectType
      Get
        ' Same unchecked enum cast as dbh_historytype.
        Return CType(Data.Item("dbh_type"), DBEObjectType)
      End Get
    End Property

    Public ReadOnly Property dbh_typepk() As Integer
      Get
        Return CInt(Data.Item("dbh_typepk"))
      End Get
    End Property

    Public ReadOnly Property dbh_typeparentpk() As Integer
      Get
        Return CInt(Data.Item("dbh_typeparentpk"))
      End Get
    End Property

    Public ReadOnly Property dbh_oldname() As String
      Get
        Return CStr(Data.Item("dbh_oldname"))
      End Get
    End Property

    Public ReadOnly Property dbh_timestamp() As DateTime
      Get
        ' CDate returns a Date, which is the same type as DateTime, so no further conversion is
        ' needed.
        Return CDate(Data.Item("dbh_timestamp"))
      End Get
    End Property
  End Class
End Namespace
