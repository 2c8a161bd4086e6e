Imports Microsoft.SqlServer.Management.Smo

Namespace SQL
Public Class AssemblyInfo
    Inherits DataRowWrapper

    Public Sub New(ByVal Data As DataRow)
        MyBase.New(Data)
    End Sub

    Public ReadOnly Property as_pk() As Integer
        Get
            Return Me.Data("as_pk")
        End Get
    End Property

    Public ReadOnly Property as_db_pk() As Integer
        Get
            Return Me.Data("as_db_pk")
        End Get
    End Property

    Public ReadOnly Property as_Rank() As Integer
        Get
            Return Me.Data("as_Rank")
        End Get
    End Property

    Public ReadOnly Property as_securitylevel() As AssemblySecurityLevel
        Get
            Return Me.Data("as_securitylevel")
        End Get
    End Property

    Public ReadOnly Property as_assemblypath() As String
        Get
            Return Me.Data("as_assemblypath")
        End Get
    End Property

    Public ReadOnly Property as_createsps() As Boolean
        Get
            Return Me.Data("as_createsps")
        End Get
    End Property

    Public ReadOnly Property as_spnametype() As AssemblyProcedureNameType
        Get
            Return Me.Data("as_spnametype")
        End Get
    End Property
    Public ReadOnly Property as_created() As DateTime
        Get
            Return Me.Data("as_created")
        End Get
    End Property

    Public ReadOnly Property as_PostDeployScript() As String
        Get
            If (Me.Data.Table.Columns.Contains("as_PostDeployScript")) Then
                Return Me.Data("as_PostDeployScript")
            Else
                Return String.Empty
            End If
        End Get
    End Property
End Class
End Namespace
