Namespace SQL
Public Class DatabaseInfo
    Inherits DataRowWrapper


    Public Sub New(ByVal Data As DataRow)
        ' Passing Nothing means db_name always returns the stored name.
        Me.New(Data, Nothing)
    End Sub

    Public Sub New(ByVal Data As DataRow, ByVal DatabaseNames As Dictionary(Of String, String))
        MyBase.New(Data)
        _DatabaseNames = DatabaseNames
    End Sub


    Public ReadOnly Property db_collation() As String
        Get
            ' Rows whose table lacks this column return an empty string instead of failing on the
            ' column lookup.
            If (Me.Data.Table.Columns.Contains("db_collation")) Then
                Return Me.Data("db_collation")
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating the database primary key
    ''' </summary>
    Public ReadOnly Property db_pk() As Integer
        Get
            Return Me.Data("db_pk")
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating the dbe primary key
    ''' </summary>
    Public ReadOnly Property db_dbe_pk() As Integer
        Get
            Return Me.Data("db_dbe_pk")
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating the name of the database
    ''' </summary>
    Public ReadOnly Property db_name() As String
        Get
            ' A stored name found as a key in the map is returned as its mapped target name;
            ' otherwise the stored name is returned unchanged.
            If Not _DatabaseNames Is Nothing AndAlso _DatabaseNames.ContainsKey(Me.Data("db_name")) Then
                Return _DatabaseNames.Item(Me.Data("db_name"))
            End If

            Return Me.Data("db_name")
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating the description of the database
    ''' </summary>
    Public ReadOnly Property db_desc() As String
        Get
            Return Me.Data("db_desc")
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating the last time the database was updated
    ''' </summary>
    Public ReadOnly Property db_timestamp() As DateTime
        Get
            Return Me.Data("db_timestamp")
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating if the broker in th database should be enabled
    ''' </summary>
    Public ReadOnly Property db_enablebroker() As Boolean
        Get
            Return Me.Data("db_enablebroker")
        End Get
    End Property

    ''' <summary>
    ''' This is Nothing when the one-argument constructor is used, so db_name must check it before
    ''' the key lookup.
    ''' </summary>
    Private _DatabaseNames As Dictionary(Of String, String)
End Class
End Namespace
