Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo

Namespace SQL
    ''' <summary>
    ''' Finds SQL Servers and checks a login against one, through SMO.
    ''' </summary>
    Public Class SQLServerSchema
        Private _Server As Server

        ''' <summary>
        ''' The names of the SQL Servers that answer on the network.
        ''' </summary>
        Public Function LoadSQLServerList() As List(Of String)
            Dim servers As New List(Of String)
            For Each row As DataRow In SmoApplication.EnumAvailableSqlServers(False).Rows
                servers.Add(CStr(row("Name")))
            Next
            Return servers
        End Function

        ''' <summary>
        ''' Connects with Windows authentication when UserName is empty, else with the SQL Server
        ''' login. Returns False when the server does not answer or refuses the login, or throws
        ''' then when ThrowOnError is True.
        ''' </summary>
        Public Function Connect(ByVal ServerName As String, ByVal UserName As String, ByVal Password As String, ByVal ThrowOnError As Boolean) As Boolean
            Dim connection As ServerConnection
            If String.IsNullOrEmpty(UserName) Then
                connection = New ServerConnection(ServerName)
            Else
                connection = New ServerConnection(ServerName, UserName, Password)
            End If
            Try
                connection.Connect()
            Catch ex As Exception
                If ThrowOnError Then Throw
                Return False
            End Try
            _Server = New Server(connection)
            Return True
        End Function

        Public Sub Disconnect()
            If _Server IsNot Nothing AndAlso _Server.ConnectionContext.IsOpen Then
                _Server.ConnectionContext.Disconnect()
            End If
            _Server = Nothing
        End Sub
    End Class
End Namespace
