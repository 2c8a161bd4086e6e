' Stands in for SQL Server itself and for Microsoft.SqlServer.Management.Common (ServerConnection and the
' SMO action interfaces): the servers this machine answers as, each one's catalog (kept in a file per
' server) and the log of what reached it.
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Xml.Linq

Namespace Microsoft.SqlServer.Management.Common

    Public Interface ICreatable
        Sub Create()
    End Interface

    Public Interface IAlterable
        Sub Alter()
    End Interface

    Public Interface IDroppable
        Sub Drop()
    End Interface

    Public Interface IRenamable
        Sub Rename(newName As String)
    End Interface

    ''' <summary>The SMO connection to a server.</summary>
    Public Class ServerConnection
        Private _ConnectionString As String
        Private _IsOpen As Boolean
        Friend DatabaseName As String = "master"

        Public Sub New()
        End Sub

        Public Sub New(serverInstance As String)
            Me.ServerInstance = serverInstance
        End Sub

        Public Sub New(serverInstance As String, userName As String, password As String)
            Me.ServerInstance = serverInstance
        End Sub

        Public Property ServerInstance As String

        Public Property ConnectionString As String
            Get
                Return _ConnectionString
            End Get
            Set(value As String)
                _ConnectionString = value
                Tsql.ParseConnectionString(value, ServerInstance, DatabaseName)
            End Set
        End Property

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return _IsOpen
            End Get
        End Property

        Public Sub Connect()
            Dim srv As Srv = SqlServerStandIn.Open(ServerInstance, True)
            If srv.Root.Find("Database", DatabaseName) Is Nothing Then Throw Tsql.Fail("Cannot open database """ & DatabaseName & """ requested by the login. The login failed.")
            _IsOpen = True
        End Sub

        Public Sub Disconnect()
            _IsOpen = False
        End Sub

        Public Function ExecuteScalar(sqlCommand As String) As Object
            Return Tsql.Scalar(Tsql.Run(SqlServerStandIn.Open(ServerInstance, True), DatabaseName, sqlCommand, Nothing))
        End Function
    End Class

    ''' <summary>
    ''' The test hook of the stand-in: what reached a server in this process, and dropping the
    ''' in-memory servers so that the next connection reads the catalog files again, as a new run would.
    ''' The catalog and log files live in the folder named by SQLSERVER_STANDIN_DIR (by default
    ''' sqlserver-standin under the temporary folder): KEY.catalog.xml and KEY.log, KEY being the
    ''' instance name (MSSQLSERVER for the default instance).
    ''' </summary>
    Public NotInheritable Class SqlServerStandIn
        Private Shared ReadOnly _Servers As New Dictionary(Of String, Srv)(StringComparer.OrdinalIgnoreCase)

        Private Sub New()
        End Sub

        ''' <summary>Statements, procedure calls and bulk-copied rows that reached the server in this process, in order.</summary>
        Public Shared Function Log(serverName As String) As List(Of String)
            Dim srv As Srv = Open(serverName, False)
            If srv Is Nothing Then Return New List(Of String)
            SyncLock srv
                Return New List(Of String)(srv.Lines)
            End SyncLock
        End Function

        Public Shared Sub Forget()
            SyncLock _Servers
                _Servers.Clear()
            End SyncLock
        End Sub

        ''' <summary>The server a name reaches, loaded from its catalog file on first use; an unreachable name throws (or gives Nothing).</summary>
        Friend Shared Function Open(serverName As String, throwIfUnreachable As Boolean) As Srv
            Dim parts As String() = If(serverName, "").Trim.Split("\"c)
            Dim host As String = parts(0).Trim.ToLowerInvariant
            Dim local As Boolean = parts.Length <= 2 AndAlso (host = "localhost" OrElse host = "(local)" OrElse host = "." OrElse host = "127.0.0.1" OrElse host = Environment.MachineName.ToLowerInvariant)
            If Not local Then
                If Not throwIfUnreachable Then Return Nothing
                Throw New InvalidOperationException("Failed to connect to server " & serverName & ".", Tsql.Fail("A network-related or instance-specific error occurred while establishing a connection to SQL Server. The server was not found or was not accessible. (provider: Named Pipes Provider, error: 40 - Could not open a connection to SQL Server)"))
            End If
            Dim key As String = If(parts.Length = 2 AndAlso parts(1).Trim <> "", parts(1).Trim.ToUpperInvariant, "MSSQLSERVER")
            SyncLock _Servers
                Dim srv As Srv = Nothing
                If Not _Servers.TryGetValue(key, srv) Then
                    srv = New Srv(key)
                    _Servers.Add(key, srv)
                End If
                Return srv
            End SyncLock
        End Function
    End Class

    ''' <summary>One server: its catalog tree, its log and the files that keep them.</summary>
    Friend Class Srv
        Public Const DefaultCollation As String = "SQL_Latin1_General_CP1_CI_AS"
        Public ReadOnly Key As String
        Public ReadOnly Folder As String
        Public ReadOnly Lines As New List(Of String)
        Public Root As Node

        Public Sub New(key As String)
            Me.Key = key
            Folder = Environment.GetEnvironmentVariable("SQLSERVER_STANDIN_DIR")
            If String.IsNullOrEmpty(Folder) Then Folder = Path.Combine(Path.GetTempPath(), "sqlserver-standin")
            Directory.CreateDirectory(Folder)
            If File.Exists(CatalogFile) Then
                Root = Node.FromXml(XElement.Load(CatalogFile))
            Else
                Root = New Node("Server")
                Root.P("NextIdentity") = 1L
                Dim master As Node = Root.Add(New Node("Database", "master"))
                master.P("Collation") = DefaultCollation
                master.P("DefaultFileGroup") = "PRIMARY"
                master.Add(New Node("FileGroup", "PRIMARY")).Add(New Node("DataFile", "master")).P("FileName") = Path.Combine(DataPath, "master.mdf")
                master.Add(New Node("Schema", "dbo"))
                Save()
            End If
        End Sub

        Public ReadOnly Property CatalogFile As String
            Get
                Return Path.Combine(Folder, Key & ".catalog.xml")
            End Get
        End Property

        ''' <summary>The folder the server reports for its data files; nothing is written there.</summary>
        Public ReadOnly Property DataPath As String
            Get
                Return Path.Combine(Folder, Key & "_DATA")
            End Get
        End Property

        Public Sub Save()
            SyncLock Me
                Root.ToXml().Save(CatalogFile)
            End SyncLock
        End Sub

        Public Sub Write(line As String)
            SyncLock Me
                Lines.Add(line)
                File.AppendAllText(Path.Combine(Folder, Key & ".log"), line & Environment.NewLine)
            End SyncLock
        End Sub

        Public Function NextIdentity() As Integer
            SyncLock Me
                Dim id As Long = CLng(Root.Get("NextIdentity"))
                Root.P("NextIdentity") = id + 1
                Save()
                Return CInt(id)
            End SyncLock
        End Function
    End Class

    ''' <summary>A catalog object: its kind (Database, Table, Column ...), its properties and its children.</summary>
    Friend Class Node
        Public Kind As String
        Public P As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public Kids As New List(Of Node)
        Public Up As Node

        Public Sub New(kind As String, Optional name As String = Nothing)
            Me.Kind = kind
            If name IsNot Nothing Then P("Name") = name
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return CStr([Get]("Name"))
            End Get
        End Property

        Public Function [Get](key As String) As Object
            Dim v As Object = Nothing
            P.TryGetValue(key, v)
            Return v
        End Function

        Public Function [Of](kind As String) As List(Of Node)
            Return Kids.FindAll(Function(k) k.Kind = kind)
        End Function

        Public Function Find(kind As String, name As String, Optional schema As String = Nothing) As Node
            Return Kids.Find(Function(k) k.Kind = kind AndAlso Same(k.Name, name) AndAlso (schema Is Nothing OrElse Same(CStr(k.Get("Schema")), schema)))
        End Function

        Public Function Add(n As Node, Optional at As Integer = -1) As Node
            n.Up = Me
            If at < 0 Then Kids.Add(n) Else Kids.Insert(at, n)
            Return n
        End Function

        ''' <summary>True while the node hangs in a server's catalog.</summary>
        Public Function Live() As Boolean
            Dim n As Node = Me
            While n.Up IsNot Nothing
                n = n.Up
            End While
            Return n.Kind = "Server"
        End Function

        Public Shared Function Same(a As String, b As String) As Boolean
            Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Function ToXml() As XElement
            Return New XElement("n", New XAttribute("k", Kind),
                P.Where(Function(kv) kv.Value IsNot Nothing).Select(Function(kv) New XElement("p", New XAttribute("n", kv.Key),
                    New XAttribute("t", Type.GetTypeCode(kv.Value.GetType()).ToString()), New XAttribute("v", Convert.ToString(kv.Value, CultureInfo.InvariantCulture)))),
                Kids.Select(Function(k) k.ToXml()))
        End Function

        Public Shared Function FromXml(e As XElement) As Node
            Dim n As New Node(e.Attribute("k").Value)
            For Each p As XElement In e.Elements("p")
                Dim code As TypeCode = CType([Enum].Parse(GetType(TypeCode), p.Attribute("t").Value), TypeCode)
                n.P(p.Attribute("n").Value) = Convert.ChangeType(p.Attribute("v").Value, code, CultureInfo.InvariantCulture)
            Next
            For Each k As XElement In e.Elements("n")
                n.Add(FromXml(k))
            Next
            Return n
        End Function
    End Class

    ''' <summary>An error the server reports.</summary>
    Friend Class ServerError
        Inherits System.Data.Common.DbException

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
