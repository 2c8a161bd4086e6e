Imports Microsoft.SqlServer.Management.Common

Public Class Scratch
    <Fact>
    Public Sub Again()
        Dim server As String = NewServer()
        Dim pkg = BuildPackage()
        DeployMetaData(pkg, server)
        Dim n = SqlServerStandIn.Log(server).Count
        Dim events = DeployMetaData(pkg, server)
        Console.WriteLine("=== second")
        For Each e In events : Console.WriteLine(e) : Next
        For Each l In SqlServerStandIn.Log(server).Skip(n) : Console.WriteLine(l) : Next
        n = SqlServerStandIn.Log(server).Count
        events = DeployData(pkg, server, 1, 2, 3, 4, 5, 6, 7)
        Console.WriteLine("=== data")
        For Each e In events : Console.WriteLine(e) : Next
        For Each l In SqlServerStandIn.Log(server).Skip(n) : Console.WriteLine(l) : Next
    End Sub
End Class
