' Exposes one data-file row as read-only typed properties. Each getter reads its column from the
' wrapped DataRow on every access and converts it there. A DBNull or a value that cannot convert
' therefore fails when the property is read, not at construction. fil_name is the only value
' changed from what is stored: it uses the DatabaseInfo given to the constructor.
Namespace SQL
  Public Class DataFileInfo
    Inherits DataRowWrapper

    ''' <summary>
    ''' Kept so that fil_name can insert the database name each time it is read. A name that changes
    ''' after construction still shows up.
    ''' </summary>
    Private _DbInfo As DatabaseInfo

    Public Sub New(ByVal Data As DataRow, ByVal DbInfo As DatabaseInfo)
      MyBase.New(Data)
      _DbInfo = DbInfo
    End Sub

    Public ReadOnly Property fil_pk() As Integer
      Get
        Return CInt(Data.Item("fil_pk"))
      End Get
    End Property

    Public ReadOnly Property fil_fg_pk() As Integer
      Get
        Return CInt(Data.Item("fil_fg_pk"))
      End Get
    End Property

    Public ReadOnly Property fil_name() As String
      Get
        ' String.Replace is ordinal and case-sensitive. For example, "$DbName$_Data" with db_name
        ' "Sales" gives "Sales_Data", but "$dbname$_Data" is returned unchanged.
        Return CStr(Data.Item("fil_name")).Replace("$DbName$", _DbInfo.db_name)
      End Get
    End Property

    Public ReadOnly Property fil_growthtype() As DBESQLGrowthType
      Get
        Return CType(Data.Item("fil_growthtype"), DBESQLGrowthType)
      End Get
    End Property

    Public ReadOnly Property fil_growthamt() As Decimal
      Get
        Return CDec(Data.Item("fil_growthamt"))
      End Get
    End Property

    Public ReadOnly Property fil_maxfilesize() As Decimal
      Get
        Return CDec(Data.Item("fil_maxfilesize"))
      End Get
    End Property

    Public ReadOnly Property fil_initialfilesize() As Decimal
      Get
        Return CDec(Data.Item("fil_initialfilesize"))
      End Get
    End Property

    Public ReadOnly Property fil_created() As Date
      Get
        Return CDate(Data.Item("fil_created"))
      End Get
    End Property
  End Class
End Namespace
