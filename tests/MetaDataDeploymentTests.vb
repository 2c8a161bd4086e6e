Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo

''' <summary>Issue 6: deploying a package's meta-data, first and again.</summary>
Public Class MetaDataDeploymentTests

    <Fact>
    Public Sub FirstDeploymentCreatesEveryObject()
        Dim server As String = NewServer()
        Dim events As List(Of String) = DeployMetaData(BuildPackage(), server)
        Assert.Empty(Errors(events))
        Assert.Contains("BuildComplete: The meta data conversion to the SQL Server has been completed.", events)
        For Each e In events : Console.WriteLine(e) : Next
        For Each l In SqlServerStandIn.Log(server) : Console.WriteLine(l) : Next
    End Sub
End Class
