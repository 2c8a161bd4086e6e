' Stands in for SMO (Microsoft.SqlServer.Management.Smo): the object base classes and collections, the Server
' with its version and settings, data types, the enumerations the project reads and SmoApplication. Each
' SMO object keeps its own properties; Create, Alter, Drop and Rename carry them to the server's catalog
' (stubs/SqlServer/StandIn.vb) at once, Refresh reads them back.
Imports System.Linq
Imports Microsoft.SqlServer.Management.Common

Namespace Microsoft.SqlServer.Management.Smo

    ''' <summary>
    ''' This stub has only three of SMO's states. SMO also has Pending and ToBeDropped, so an object
    ''' here is never seen in either of those.
    ''' </summary>
    Public Enum SqlSmoState
        Creating = 1
        Existing = 2
        Dropped = 4
    End Enum

    Public Enum FileGrowthType
        KB = 0
        Percent = 1
        None = 99
    End Enum

    Public Enum IndexKeyType
        None = 0
        DriPrimaryKey = 1
        DriUniqueKey = 2
    End Enum

    ''' <summary>
    ''' Only Rebuild is here, unlike SMO's enumeration, which also has Reorganize and Disable.
    ''' </summary>
    Public Enum IndexOperation
        Rebuild = 0
    End Enum

    Public Enum ForeignKeyAction
        NoAction = 0
        Cascade = 1
        SetNull = 2
        SetDefault = 3
    End Enum

    Public Enum AssemblySecurityLevel
        Safe = 1
        External = 2
        Unrestricted = 3
    End Enum

    ''' <summary>
    ''' This is only part of SMO's SqlDataType: it lacks members such as None, VarCharMax,
    ''' NVarCharMax and UserDefinedDataType. These values are also numbered from zero in this order,
    ''' unlike SMO, where None is zero, so a stored or cast number does not carry over.
    ''' </summary>
    Public Enum SqlDataType
        BigInt
        Binary
        Bit
        [Char]
        [Date]
        DateTime
        DateTime2
        DateTimeOffset
        [Decimal]
        Float
        Image
        Int
        Money
        NChar
        NText
        NVarChar
        Real
        SmallDateTime
        SmallInt
        SmallMoney
        Text
        Time
        Timestamp
        TinyInt
        UniqueIdentifier
        VarBinary
        VarBinaryMax
        VarChar
        [Variant]
        Xml
    End Enum

    Public NotInheritable Class SmoApplication
        Private Sub New()
        End Sub

        ''' <summary>The servers that answer: this machine's.</summary>
        Public Shared Function EnumAvailableSqlServers(localOnly As Boolean) As DataTable
            ' The stub ignores localOnly and returns one row holding this machine's name in a Name
            ' column only. SMO searches for instances (only local ones when localOnly is True) and
            ' also fills the Server, Instance, IsClustered, Version and IsLocal columns.
            Dim t As New DataTable
            t.Columns.Add("Name", GetType(String))
            t.Rows.Add(Environment.MachineName)
            Return t
        End Function
    End Class

    Public MustInherit Class SmoObjectBase
    End Class

    Public MustInherit Class SqlSmoObject
        Inherits SmoObjectBase

        ''' <summary>The catalog node while the object exists on the server.</summary>
        Friend Node As Node
        ''' <summary>The object's properties, changed here and carried to the node by Create or Alter.</summary>
        Friend P As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Friend Owner As SqlSmoObject
        Friend ReadOnly Colls As New List(Of ISmoCollection)
        Friend Dropped As Boolean

        ''' <summary>The kind of catalog node the object stands for: its class name.</summary>
        Friend ReadOnly Property Kind As String
            Get
                Return Me.GetType().Name
            End Get
        End Property

        Friend Sub Init(owner As SqlSmoObject, n As Node, defaults As Object())
            Me.Owner = owner
            For i As Integer = 0 To defaults.Length - 1 Step 2
                P(CStr(defaults(i))) = defaults(i + 1)
            Next
            Node = n
            If n IsNot Nothing Then
                For Each kv As KeyValuePair(Of String, Object) In n.P
                    P(kv.Key) = kv.Value
                Next
            End If
        End Sub

        Friend Function Coll(Of T As NamedSmoObject)(kind As String, make As Func(Of Node, T)) As SmoCollection(Of T)
            Dim c As New SmoCollection(Of T)(Me, kind, make)
            Colls.Add(c)
            Return c
        End Function

        Friend Function CollFor(kind As String) As ISmoCollection
            Return Colls.FirstOrDefault(Function(c) c.Kind = kind)
        End Function

        Friend Shared Function Same(a As String, b As String) As Boolean
            Return Common.Node.Same(a, b)
        End Function

        Friend Function G(key As String) As Object
            Dim v As Object = Nothing
            P.TryGetValue(key, v)
            Return v
        End Function

        Friend Overridable ReadOnly Property Srv As Srv
            Get
                Return Owner.Srv
            End Get
        End Property

        Friend Overridable Function Path() As String
            Return ""
        End Function

        Public ReadOnly Property State As SqlSmoState
            Get
                If Dropped Then Return SqlSmoState.Dropped
                Return If(Node Is Nothing, SqlSmoState.Creating, SqlSmoState.Existing)
            End Get
        End Property

        Public ReadOnly Property Properties As PropertyCollection
            Get
                Return New PropertyCollection(Me)
            End Get
        End Property

        ''' <summary>Writes the properties to the node (making one, placed after prev, for a new object) and goes on with the children.</summary>
        Friend Sub PushAt(parent As Node, prev As Node)
            If Node Is Nothing Then
                Node = New Node(Kind)
                Dim at As Integer = If(prev Is Nothing, parent.Kids.FindIndex(Function(k) k.Kind = Kind), parent.Kids.IndexOf(prev) + 1)
                parent.Add(Node, at)
            End If
            For Each kv As KeyValuePair(Of String, Object) In P
                Node.P(kv.Key) = kv.Value
            Next
            For Each c As ISmoCollection In Colls
                c.Push(Node)
            Next
        End Sub
    End Class

    Public MustInherit Class NamedSmoObject
        Inherits SqlSmoObject

        Public Property Name As String
            Get
                Return CStr(G("Name"))
            End Get
            Set(value As String)
                P("Name") = value
            End Set
        End Property

        ''' <summary>The schema that names the object with its name, for tables and views.</summary>
        Friend Overridable ReadOnly Property SchemaKey As String
            Get
                Return Nothing
            End Get
        End Property

        Friend Overrides Function Path() As String
            Return If(TypeOf Owner Is Server, "", Owner.Path() & ".") & If(SchemaKey Is Nothing, "", "[" & SchemaKey & "].") & "[" & Name & "]"
        End Function

        Friend Function Failed(action As String, reason As String) As Exception
            Return Tsql.Fail(action & " failed for " & Kind & " '" & Path() & "'. " & reason)
        End Function

        Public Sub Refresh()
            If Node Is Nothing AndAlso Not Dropped AndAlso Owner IsNot Nothing AndAlso Owner.Node IsNot Nothing Then
                ' Made on the server by a statement since: take it up.
                Node = Owner.Node.Find(Kind, Name, SchemaKey)
                If Node IsNot Nothing AndAlso Owner.CollFor(Kind) IsNot Nothing Then Owner.CollFor(Kind).Adopt(Me)
            End If
            If Node IsNot Nothing Then
                P = New Dictionary(Of String, Object)(Node.P, StringComparer.OrdinalIgnoreCase)
            End If
            For Each c As ISmoCollection In Colls
                c.Reset()
            Next
        End Sub

        Friend Overridable Sub CheckCreate()
        End Sub

        Friend Overridable Sub CheckAlter()
        End Sub

        Friend Overridable Sub CheckDrop()
        End Sub

        Friend Overridable Sub Renamed(oldName As String)
        End Sub

        Friend Sub DoCreate()
            If Node IsNot Nothing Then Throw Failed("Create", "The object already exists.")
            If Owner.Node Is Nothing OrElse Not Owner.Node.Live() Then Throw Failed("Create", "Its parent does not exist on the server.")
            If Owner.Node.Find(Kind, Name, SchemaKey) IsNot Nothing Then Throw Failed("Create", "There is already an object named '" & Name & "'.")
            CheckCreate()
            Dim c As ISmoCollection = Owner.CollFor(Kind)
            c.Include(Me)
            PushAt(Owner.Node, c.PrevNode(Me))
            Srv.Save()
            Srv.Write("SMO Create " & Kind & " " & Path())
        End Sub

        Friend Sub DoAlter()
            If Node Is Nothing OrElse Not Node.Live() Then Throw Failed("Alter", "The object does not exist on the server.")
            CheckAlter()
            PushAt(Node.Up, Nothing)
            Srv.Save()
            Srv.Write("SMO Alter " & Kind & " " & Path())
        End Sub

        Friend Sub DoDrop()
            If Node Is Nothing OrElse Not Node.Live() Then Throw Failed("Drop", "The object does not exist on the server.")
            CheckDrop()
            Dim where As String = Path()
            Node.Up.Kids.Remove(Node)
            Node = Nothing
            Dropped = True
            If Owner.CollFor(Kind) IsNot Nothing Then Owner.CollFor(Kind).Forget(Me)
            Srv.Save()
            Srv.Write("SMO Drop " & Kind & " " & where)
        End Sub

        Friend Sub DoRename(newName As String)
            If Node Is Nothing OrElse Not Node.Live() Then Throw Failed("Rename", "The object does not exist on the server.")
            Dim other As Node = Node.Up.Find(Kind, newName, SchemaKey)
            If other IsNot Nothing AndAlso other IsNot Node Then Throw Failed("Rename", "There is already an object named '" & newName & "'.")
            Dim oldName As String = Name, where As String = Path()
            Node.P("Name") = newName
            P("Name") = newName
            Renamed(oldName)
            Srv.Save()
            Srv.Write("SMO Rename " & Kind & " " & where & " to [" & newName & "]")
        End Sub
    End Class

    Friend Interface ISmoCollection
        ReadOnly Property Kind As String
        Sub Push(parent As Node)
        Sub Reset()
        Sub Include(o As SqlSmoObject)
        Sub Adopt(o As SqlSmoObject)
        Sub Forget(o As SqlSmoObject)
        Function PrevNode(o As SqlSmoObject) As Node
    End Interface

    ''' <summary>A collection of SMO objects, read from the catalog on first use and kept until Refresh; names match ignoring case.</summary>
    Public Class SmoCollection(Of T As NamedSmoObject)
        Implements IEnumerable(Of T), ISmoCollection

        Private ReadOnly _Owner As SqlSmoObject
        Private ReadOnly _Kind As String
        Private ReadOnly _Make As Func(Of Node, T)
        Private _Items As List(Of T)
        Private ReadOnly _Removed As New List(Of Node)

        Friend Sub New(owner As SqlSmoObject, kind As String, make As Func(Of Node, T))
            _Owner = owner
            _Kind = kind
            _Make = make
        End Sub

        Private ReadOnly Property Items As List(Of T)
            Get
                If _Items Is Nothing Then
                    _Items = New List(Of T)
                    If _Owner.Node IsNot Nothing Then _Items.AddRange(_Owner.Node.Of(_Kind).Select(_Make))
                End If
                Return _Items
            End Get
        End Property

        Private Function Find(name As String, schema As String) As T
            Return Items.FirstOrDefault(Function(i) Node.Same(i.Name, name) AndAlso (schema Is Nothing OrElse Node.Same(i.SchemaKey, schema)))
        End Function

        Public Function Contains(name As String) As Boolean
            Return Find(name, Nothing) IsNot Nothing
        End Function

        Public Function Contains(name As String, schema As String) As Boolean
            Return Find(name, schema) IsNot Nothing
        End Function

        Default Public ReadOnly Property Item(name As String) As T
            Get
                Return Find(name, Nothing)
            End Get
        End Property

        Default Public ReadOnly Property Item(name As String, schema As String) As T
            Get
                Return Find(name, schema)
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As T
            Get
                Return Items(index)
            End Get
        End Property

        Public Sub Add(obj As T)
            Items.Add(obj)
        End Sub

        Public Sub Add(obj As T, index As Integer)
            Items.Insert(index, obj)
        End Sub

        Public Sub Remove(name As String)
            Dim obj As T = Find(name, Nothing)
            If obj Is Nothing Then Return
            Items.Remove(obj)
            If obj.Node IsNot Nothing Then _Removed.Add(obj.Node)
        End Sub

        Public Sub Refresh()
            Reset()
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return Items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Private ReadOnly Property Kind As String Implements ISmoCollection.Kind
            Get
                Return _Kind
            End Get
        End Property

        Private Sub Push(parent As Node) Implements ISmoCollection.Push
            For Each n As Node In _Removed
                parent.Kids.Remove(n)
            Next
            _Removed.Clear()
            If _Items Is Nothing Then Return
            Dim prev As Node = Nothing
            For Each i As T In _Items
                i.PushAt(parent, prev)
                prev = i.Node
            Next
        End Sub

        Private Sub Reset() Implements ISmoCollection.Reset
            _Items = Nothing
            _Removed.Clear()
        End Sub

        Private Sub Include(o As SqlSmoObject) Implements ISmoCollection.Include
            Items.RemoveAll(Function(i) i.Node IsNot Nothing AndAlso Not i.Node.Live())
            If Not Items.Contains(DirectCast(o, T)) Then Items.Add(DirectCast(o, T))
        End Sub

        Private Sub Adopt(o As SqlSmoObject) Implements ISmoCollection.Adopt
            If _Items IsNot Nothing AndAlso Not _Items.Contains(DirectCast(o, T)) Then _Items.Add(DirectCast(o, T))
        End Sub

        Private Sub Forget(o As SqlSmoObject) Implements ISmoCollection.Forget
            If _Items IsNot Nothing Then _Items.Remove(DirectCast(o, T))
        End Sub

        Private Function PrevNode(o As SqlSmoObject) As Node Implements ISmoCollection.PrevNode
            Dim i As Integer = Items.IndexOf(DirectCast(o, T))
            Return If(i > 0, Items(i - 1).Node, Nothing)
        End Function
    End Class

    ''' <summary>Access to an object's properties by name.</summary>
    Public Class PropertyCollection
        Private ReadOnly _Owner As SqlSmoObject

        Friend Sub New(owner As SqlSmoObject)
            _Owner = owner
        End Sub

        Default Public ReadOnly Property Item(name As String) As [Property]
            Get
                ' In this stub, a name the object does not have gives a Property whose Value is
                ' Nothing, and setting that Value adds the name to the object's properties. SMO
                ' throws for a property the object does not have.
                Return New [Property](_Owner, name)
            End Get
        End Property
    End Class

    Public Class [Property]
        Private ReadOnly _Owner As SqlSmoObject
        Private ReadOnly _Name As String

        Friend Sub New(owner As SqlSmoObject, name As String)
            _Owner = owner
            _Name = name
        End Sub

        Public Property Value As Object
            Get
                Return _Owner.G(_Name)
            End Get
            Set(value As Object)
                _Owner.P(_Name) = value
            End Set
        End Property
    End Class

    Public Class Server
        Inherits SqlSmoObject

        Private ReadOnly _Srv As Srv

        Public Sub New(serverConnection As ServerConnection)
            ConnectionContext = serverConnection
            _Srv = SqlServerStandIn.Open(serverConnection.ServerInstance, True)
            Init(Nothing, _Srv.Root, New Object() {})
            Databases = Coll("Database", Function(n) New Database(Me, n))
        End Sub

        Friend Overrides ReadOnly Property Srv As Srv
            Get
                Return _Srv
            End Get
        End Property

        Public ReadOnly Property ConnectionContext As ServerConnection
        Public ReadOnly Property Databases As SmoCollection(Of Database)

        Public ReadOnly Property Version As Version
            Get
                ' The version is fixed in this stub, whatever server it stands for. SMO reports
                ' the connected server's own version.
                Return New Version(15, 0, 2000, 5)
            End Get
        End Property

        Public ReadOnly Property Information As Information
            Get
                Return New Information(Version, _Srv.DataPath)
            End Get
        End Property

        Public ReadOnly Property Settings As New Settings()
    End Class

    Public Class Information
        Friend Sub New(version As Version, masterDBPath As String)
            Me.Version = version
            Me.MasterDBPath = masterDBPath
        End Sub

        Public ReadOnly Property Version As Version
        Public ReadOnly Property MasterDBPath As String
    End Class

    Public Class Settings
        Friend Sub New()
        End Sub

        ''' <summary>
        ''' DefaultFile is always empty in this stub. SMO reads the server's configured default data
        ''' folder.
        ''' </summary>
        Public ReadOnly Property DefaultFile As String = ""
    End Class

    ''' <summary>A column's data type; the one a column hands out writes its changes back to the column.</summary>
    Public Class DataType
        Private Shared ReadOnly Fixed As String() = ("BigInt bigint 8 19 0|Bit bit 1 1 0|Date date 3 10 0|DateTime datetime 8 23 3|Float float 8 53 0|Image image 16 0 0|Int int 4 10 0|" &
            "Money money 8 19 4|NText ntext 16 0 0|Real real 4 24 0|SmallDateTime smalldatetime 4 16 0|SmallInt smallint 2 5 0|SmallMoney smallmoney 4 10 4|Text text 16 0 0|" &
            "Timestamp timestamp 8 0 0|TinyInt tinyint 1 3 0|UniqueIdentifier uniqueidentifier 16 0 0|Variant sql_variant 8016 0 0|Xml xml -1 0 0").Split("|"c)

        Friend ReadOnly Length As Integer
        Private _Precision, _Scale As Integer
        Friend Owner As SqlSmoObject

        Friend Sub New(type As SqlDataType, length As Integer, precision As Integer, scale As Integer)
            SqlDataType = type
            Me.Length = length
            _Precision = precision
            _Scale = scale
        End Sub

        Private Shared Function Make(type As SqlDataType) As DataType
            Dim f As String() = Fixed.First(Function(x) x.StartsWith(type.ToString() & " ")).Split(" "c)
            Return New DataType(type, CInt(f(2)), CInt(f(3)), CInt(f(4)))
        End Function

        ''' <summary>The type's name as SQL Server spells it.</summary>
        Friend Shared Function SqlName(type As SqlDataType) As String
            Dim f As String = Fixed.FirstOrDefault(Function(x) x.StartsWith(type.ToString() & " "))
            If f IsNot Nothing Then Return f.Split(" "c)(1)
            Return type.ToString().ToLowerInvariant().Replace("max", "")
        End Function

        Public ReadOnly Property SqlDataType As SqlDataType

        Public Property NumericPrecision As Integer
            Get
                Return _Precision
            End Get
            Set(value As Integer)
                _Precision = value
                If Owner IsNot Nothing Then Owner.P("NumericPrecision") = value
            End Set
        End Property

        Public Property NumericScale As Integer
            Get
                Return _Scale
            End Get
            Set(value As Integer)
                _Scale = value
                If Owner IsNot Nothing Then Owner.P("NumericScale") = value
            End Set
        End Property

        ''' <summary>
        ''' Each of these is made once and shared in this stub, so a change through one (its
        ''' NumericPrecision or its Owner, say) shows on every later use of the same property. SMO
        ''' hands out a new DataType on each get.
        ''' </summary>
        Public Shared ReadOnly Property BigInt As DataType = Make(SqlDataType.BigInt)
        Public Shared ReadOnly Property Bit As DataType = Make(SqlDataType.Bit)
        Public Shared ReadOnly Property [Date] As DataType = Make(SqlDataType.Date)
        Public Shared ReadOnly Property DateTime As DataType = Make(SqlDataType.DateTime)
        Public Shared ReadOnly Property Float As DataType = Make(SqlDataType.Float)
        Public Shared ReadOnly Property Image As DataType = Make(SqlDataType.Image)
        Public Shared ReadOnly Property Int As DataType = Make(SqlDataType.Int)
        Public Shared ReadOnly Property Money As DataType = Make(SqlDataType.Money)
        Public Shared ReadOnly Property NText As DataType = Make(SqlDataType.NText)
        Public Shared ReadOnly Property Real As DataType = Make(SqlDataType.Real)
        Public Shared ReadOnly Property SmallDateTime As DataType = Make(SqlDataType.SmallDateTime)
        Public Shared ReadOnly Property SmallInt As DataType = Make(SqlDataType.SmallInt)
        Public Shared ReadOnly Property SmallMoney As DataType = Make(SqlDataType.SmallMoney)
        Public Shared ReadOnly Property Text As DataType = Make(SqlDataType.Text)
        Public Shared ReadOnly Property Timestamp As DataType = Make(SqlDataType.Timestamp)
        Public Shared ReadOnly Property TinyInt As DataType = Make(SqlDataType.TinyInt)
        Public Shared ReadOnly Property UniqueIdentifier As DataType = Make(SqlDataType.UniqueIdentifier)
        Public Shared ReadOnly Property [Variant] As DataType = Make(SqlDataType.Variant)
        Public Shared ReadOnly Property VarBinaryMax As New DataType(SqlDataType.VarBinaryMax, -1, 0, 0)

        Public Shared Function Binary(maxLength As Integer) As DataType
            Return New DataType(SqlDataType.Binary, maxLength, 0, 0)
        End Function

        Public Shared Function [Char](maxLength As Integer) As DataType
            Return New DataType(SqlDataType.Char, maxLength, 0, 0)
        End Function

        Public Shared Function NChar(maxLength As Integer) As DataType
            Return New DataType(SqlDataType.NChar, maxLength, 0, 0)
        End Function

        Public Shared Function NVarChar(maxLength As Integer) As DataType
            Return New DataType(SqlDataType.NVarChar, maxLength, 0, 0)
        End Function

        Public Shared Function VarBinary(maxLength As Integer) As DataType
            Return New DataType(SqlDataType.VarBinary, maxLength, 0, 0)
        End Function

        Public Shared Function VarChar(maxLength As Integer) As DataType
            Return New DataType(SqlDataType.VarChar, maxLength, 0, 0)
        End Function

        Public Shared Function [Decimal](scale As Integer, precision As Integer) As DataType
            Return New DataType(SqlDataType.Decimal, If(precision < 10, 5, If(precision < 20, 9, If(precision < 29, 13, 17))), precision, scale)
        End Function

        Public Shared Function Time(scale As Integer) As DataType
            Return New DataType(SqlDataType.Time, 5, 16, scale)
        End Function

        Public Shared Function DateTime2(scale As Integer) As DataType
            Return New DataType(SqlDataType.DateTime2, 8, 27, scale)
        End Function

        Public Shared Function DateTimeOffset(scale As Integer) As DataType
            Return New DataType(SqlDataType.DateTimeOffset, 10, 34, scale)
        End Function

        Public Shared Function Xml(schemaCollection As String) As DataType
            ' The schema collection name is ignored in this stub, so the type carries no link to
            ' it, unlike SMO, which keeps the name on the returned type.
            Return Make(SqlDataType.Xml)
        End Function
    End Class

End Namespace
