' Stands in for Microsoft.Data.SqlClient: connections, commands and their parameters, the data adapter and
' reader, and bulk copy, all reaching the stand-in SQL Server (stubs/SqlServer/StandIn.vb).
Imports System.Linq
Imports Microsoft.SqlServer.Management.Common

Namespace Microsoft.Data.SqlClient

    Public Enum SqlBulkCopyOptions
        [Default] = 0
        KeepIdentity = 1
    End Enum

    Public NotInheritable Class SqlConnection

        Private ReadOnly _Server As String
        Private ReadOnly _Initial As String
        Private _Database As String
        Private _State As ConnectionState = ConnectionState.Closed
        Friend Srv As Srv

        Public Sub New(connectionString As String)
            Tsql.ParseConnectionString(connectionString, _Server, _Initial)
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return _State
            End Get
        End Property

        Public ReadOnly Property Database As String
            Get
                Return If(_State = ConnectionState.Open, _Database, _Initial)
            End Get
        End Property

        Public Sub Open()
            If _State = ConnectionState.Open Then Throw New InvalidOperationException("The connection was not closed. The connection's current state is open.")
            Srv = SqlServerStandIn.Open(_Server, True)
            Dim d As Node = Srv.Root.Find("Database", _Initial)
            If d Is Nothing Then Throw Tsql.Fail("Cannot open database """ & _Initial & """ requested by the login. The login failed.")
            _Database = d.Name
            _State = ConnectionState.Open
        End Sub

        Public Sub Close()
            _State = ConnectionState.Closed
        End Sub

        Public Sub ChangeDatabase(database As String)
            If _State <> ConnectionState.Open Then Throw New InvalidOperationException("Invalid operation. The connection is closed.")
            _Database = Tsql.Need(Srv, database).Name
        End Sub

        Friend Function Run(sql As String, pars As SqlParameterCollection) As DataTable
            Return Tsql.Run(Srv, _Database, sql, pars)
        End Function

        Friend Sub [Call](name As String, pars As SqlParameterCollection)
            Tsql.Call(Srv, _Database, name, pars)
        End Sub
    End Class

    Public NotInheritable Class SqlCommand
        Implements IDisposable

        Public Sub New()
        End Sub

        Public Sub New(cmdText As String)
            CommandText = cmdText
        End Sub

        Public Sub New(cmdText As String, connection As SqlConnection)
            CommandText = cmdText
            Me.Connection = connection
        End Sub

        Public Property CommandText As String
        Public Property Connection As SqlConnection
        Public Property CommandType As CommandType = CommandType.Text
        ''' <summary>
        ''' The timeout is stored but never applied. Commands here never stop after it, while
        ''' SqlClient cancels a command that runs longer and throws.
        ''' </summary>
        Public Property CommandTimeout As Integer = 30

        Public ReadOnly Property Parameters As New SqlParameterCollection

        Private Function Execute(what As String) As DataTable
            If Connection Is Nothing OrElse Connection.State <> ConnectionState.Open Then
                Throw New InvalidOperationException(what & " requires an open and available Connection. The connection's current state is closed.")
            End If
            If CommandType = CommandType.StoredProcedure Then
                ' A stored procedure call gives no rows here. ExecuteScalar then gives Nothing and
                ' ExecuteReader an empty reader, whatever the procedure would return on a real
                ' server.
                Connection.Call(CommandText, Parameters)
                Return Nothing
            End If
            Return Connection.Run(CommandText, Parameters)
        End Function

        Public Function ExecuteNonQuery() As Integer
            Execute("ExecuteNonQuery")
            ' This is always -1, even for INSERT, UPDATE or DELETE, for which SqlCommand gives the
            ' number of rows affected.
            Return -1
        End Function

        Public Function ExecuteScalar() As Object
            Return Tsql.Scalar(Execute("ExecuteScalar"))
        End Function

        Public Function ExecuteReader() As SqlDataReader
            Return New SqlDataReader(Execute("ExecuteReader"))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public NotInheritable Class SqlParameter
        Public Property ParameterName As String
        Public Property SqlDbType As SqlDbType
        Public Property Size As Integer
        Public Property Value As Object
        Public Property Direction As ParameterDirection = ParameterDirection.Input
    End Class

    Public NotInheritable Class SqlParameterCollection
        Implements IEnumerable(Of SqlParameter)

        Private ReadOnly _Items As New List(Of SqlParameter)

        Public Function Add(parameterName As String, sqlDbType As SqlDbType) As SqlParameter
            Return Add(parameterName, sqlDbType, 0)
        End Function

        Public Function Add(parameterName As String, sqlDbType As SqlDbType, size As Integer) As SqlParameter
            Dim p As New SqlParameter With {.ParameterName = parameterName, .SqlDbType = sqlDbType, .Size = size}
            _Items.Add(p)
            Return p
        End Function

        Public Function AddWithValue(parameterName As String, value As Object) As SqlParameter
            Dim p As New SqlParameter With {.ParameterName = parameterName, .Value = value}
            _Items.Add(p)
            Return p
        End Function

        Default Public ReadOnly Property Item(index As Integer) As SqlParameter
            Get
                Return _Items(index)
            End Get
        End Property

        Default Public ReadOnly Property Item(parameterName As String) As SqlParameter
            Get
                Dim p As SqlParameter = _Items.Find(Function(x) String.Equals(x.ParameterName, parameterName, StringComparison.OrdinalIgnoreCase))
                If p Is Nothing Then Throw New IndexOutOfRangeException("An SqlParameter with ParameterName '" & parameterName & "' is not contained by this SqlParameterCollection.")
                Return p
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _Items.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of SqlParameter) Implements IEnumerable(Of SqlParameter).GetEnumerator
            Return _Items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public NotInheritable Class SqlDataAdapter
        Public Sub New(selectCommandText As String, selectConnection As SqlConnection)
            SelectCommand = New SqlCommand(selectCommandText, selectConnection)
        End Sub

        Public ReadOnly Property SelectCommand As SqlCommand

        ''' <summary>Adds the rows of the query to dataTable, opening the connection for the time of the query if it is closed.</summary>
        Public Function Fill(dataTable As DataTable) As Integer
            Dim connection As SqlConnection = SelectCommand.Connection
            Dim wasClosed As Boolean = connection.State = ConnectionState.Closed
            If wasClosed Then connection.Open()
            Try
                Dim result As DataTable = connection.Run(SelectCommand.CommandText, SelectCommand.Parameters)
                If result Is Nothing Then Return 0
                For Each c As DataColumn In result.Columns
                    If Not dataTable.Columns.Contains(c.ColumnName) Then dataTable.Columns.Add(c.ColumnName, c.DataType)
                Next
                For Each r As DataRow In result.Rows
                    Dim row As DataRow = dataTable.NewRow()
                    For Each c As DataColumn In result.Columns
                        row(c.ColumnName) = r(c)
                    Next
                    dataTable.Rows.Add(row)
                Next
                Return result.Rows.Count
            Finally
                If wasClosed Then connection.Close()
            End Try
        End Function
    End Class

    Public NotInheritable Class SqlDataReader

        Private ReadOnly _Result As DataTable
        Private _Row As Integer = -1

        Friend Sub New(result As DataTable)
            _Result = If(result, New DataTable)
        End Sub

        Public Function Read() As Boolean
            _Row += 1
            Return _Row < _Result.Rows.Count
        End Function

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Return _Result.Rows(_Row)(name)
            End Get
        End Property

        ''' <summary>The rows were read in full when the command ran, so nothing stays open on the connection.</summary>
        Public Sub Close()
        End Sub
    End Class

    Public NotInheritable Class SqlBulkCopy

        Private ReadOnly _Server As String
        Private ReadOnly _Database As String

        Public Sub New(connectionString As String, copyOptions As SqlBulkCopyOptions)
            ' copyOptions is ignored, so KeepIdentity has no effect here, while SqlBulkCopy keeps
            ' the source identity values with it.
            Tsql.ParseConnectionString(connectionString, _Server, _Database)
        End Sub

        Public Property BatchSize As Integer
        Public Property DestinationTableName As String
        ''' <summary>
        ''' BatchSize and NotifyAfter are stored but unused. No batching takes place and no
        ''' SqlRowsCopied event is raised, as SqlBulkCopy would do.
        ''' </summary>
        Public Property NotifyAfter As Integer

        Public ReadOnly Property ColumnMappings As New SqlBulkCopyColumnMappingCollection

        ''' <summary>Sends the rows to the destination table, which must exist: each row goes to the log.</summary>
        Public Sub WriteToServer(rows As DataRow())
            Dim srv As Srv = SqlServerStandIn.Open(_Server, True)
            Dim name As String() = Tsql.Parts(DestinationTableName)
            Dim table As Node = Tsql.Need(srv, _Database).Find("Table", name(1), name(0))
            If table Is Nothing Then Throw Tsql.Fail("Cannot access destination table '" & DestinationTableName & "'.")
            Dim pairs As List(Of String()) = ColumnMappings.Pairs
            ' Without mappings, source and destination columns are paired by name here, whereas
            ' SqlBulkCopy pairs them by ordinal position.
            If pairs.Count = 0 AndAlso rows.Length > 0 Then pairs = (From c As DataColumn In rows(0).Table.Columns Select New String() {c.ColumnName, c.ColumnName}).ToList()
            For Each pair As String() In pairs
                If table.Find("Column", pair(1)) Is Nothing Then Throw New InvalidOperationException("The given ColumnMapping does not match up with any column in the source or destination.")
            Next
            Dim columns As String = String.Join(", ", From pair In pairs Select "[" & pair(1) & "]")
            For Each r As DataRow In rows
                ' Each row is only written to the server's log as one line and nothing is
                ' inserted, unlike a real bulk copy.
                srv.Write("BULK [" & _Database & "] " & DestinationTableName & " (" & columns & ") VALUES (" & String.Join(", ", From pair In pairs Select Tsql.Fmt(r(pair(0)))) & ")")
            Next
        End Sub

        Public Sub Close()
        End Sub
    End Class

    Public NotInheritable Class SqlBulkCopyColumnMappingCollection
        Friend ReadOnly Pairs As New List(Of String())

        Friend Sub New()
        End Sub

        Public Sub Add(sourceColumn As String, destinationColumn As String)
            Pairs.Add(New String() {sourceColumn, destinationColumn})
        End Sub
    End Class

End Namespace
