' Exposes one profile row as typed properties, converting each column from the wrapped DataRow
' every time a property is read. The three version numbers are separate Integer columns with no
' ordering or relation enforced here. The package location, name and password are returned exactly
' as stored. A DBNull in any column makes its conversion throw when that property is read.
Namespace SQL
  Public Class ProfileInfo
    Inherits DataRowWrapper

    Public Sub New(ByVal Data As DataRow)
      MyBase.New(Data)
    End Sub

    Public ReadOnly Property dbe_pk() As Integer
      Get
        Return CInt(Data.Item("dbe_pk"))
      End Get
    End Property

    Public ReadOnly Property dbe_title() As String
      Get
        Return CStr(Data.Item("dbe_title"))
      End Get
    End Property

    Public ReadOnly Property dbe_desc() As String
      Get
        Return CStr(Data.Item("dbe_desc"))
      End Get
    End Property

    ''' <summary>
    ''' This and the next two versions are read independently; this class does not compare them.
    ''' </summary>
    Public ReadOnly Property dbe_profileversion() As Integer
      Get
        Return CInt(Data.Item("dbe_profileversion"))
      End Get
    End Property

    Public ReadOnly Property dbe_databaseversion() As Integer
      Get
        Return CInt(Data.Item("dbe_databaseversion"))
      End Get
    End Property

    Public ReadOnly Property dbe_tableversion() As Integer
      Get
        Return CInt(Data.Item("dbe_tableversion"))
      End Get
    End Property

    Public ReadOnly Property dbe_packagelocation() As String
      Get
        Return CStr(Data.Item("dbe_packagelocation"))
      End Get
    End Property

    Public ReadOnly Property dbe_packagename() As String
      Get
        Return CStr(Data.Item("dbe_packagename"))
      End Get
    End Property

    Public ReadOnly Property dbe_packagepassword() As String
      Get
        ' Returns the stored text unchanged; nothing in this class transforms it.
        Return CStr(Data.Item("dbe_packagepassword"))
      End Get
    End Property

    Public ReadOnly Property dbe_packagedata() As Integer
      Get
        ' Returned as a plain Integer, with no conversion to an enum here.
        Return CInt(Data.Item("dbe_packagedata"))
      End Get
    End Property

    Public ReadOnly Property dbe_timestamp() As Date
      Get
        Return CDate(Data.Item("dbe_timestamp"))
      End Get
    End Property
  End Class
End Namespace
