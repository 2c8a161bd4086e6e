Imports System.Data
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Threading

Imports Microsoft.SqlServer
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.Data.SqlClient

Imports System.IO

Namespace SQL
	Partial Public Class DatabaseMigrator
		Implements IDisposable

#Region " Events "

		Public Event PostDeployScriptExecutionStarted As EventHandler
		Public Event PostDeployScriptExecutionCompleted As EventHandler

		Public Event PreDeployScriptExecutionStarted As EventHandler
		Public Event PreAfterTableDeployScriptExecutionStarted As EventHandler
		Public Event PostAfterTableDeployScriptExecutionStarted As EventHandler
		Public Event PreDeployScriptExecutionCompleted As EventHandler

		''' --------------------------------------------------------------------------------
		''' <summary>
		''' Fires when an error is reached during the build
		''' </summary>
		''' --------------------------------------------------------------------------------
		Public Event ErrorReached As ErrorReachedEventHandler
		Public Event WarningReached As WarningReachedEventHandler

		''' --------------------------------------------------------------------------------
		''' <summary>
		''' Fires when the progress increments
		''' </summary>
		''' --------------------------------------------------------------------------------
		Public Event ProgressUpdate As ProgressUpdateEventHandler
		Public Event BuildComplete As BuildCompleteEventHandler
		Public Event TaskGenerationProgress As TaskGenerationProgressEventHandler
		Public Event DeployDataInitialProgress As DeployDataInitialProgressEventHandler
		Public Event DeployDataProgress As DeployDataProgressEventHandler

		Public Event DeployTableComplete As DeployTableCompleteEventHandler
		Public Event DeployDataComplete As DeployDataCompleteEventHandler

		' Database Backup related events
		Public Event BackupProgress As BackupProgressEventHandler
		Public Event BackupComplete As BackupCompleteEventHandler

#End Region

		Private _SyncObj As System.ComponentModel.ISynchronizeInvoke
		Private _SQLServer As Microsoft.SqlServer.Management.Smo.Server

		Private _ProgressMax As Integer = 1
		Private _ProgressPointer As Integer = 0

		Private _MainThread As Thread

		Private _Script As List(Of DBEScriptItem)

		Private _HistoryView As DataView
		Private _FieldsView As DataView
		Private _FileGroupsView As DataView
		Private _DataFilesView As DataView

		''' <summary>
		''' The list of databases.
		''' </summary>
		Private _DatabasesDS As DataSet

		''' <summary>
		''' The list of Tables in this project, corresponding to this DDT- DB deployer. Contains(TABLESID, PROJECTID, DDT_DB_ID, NAME)
		''' </summary>
		Private _TablesDS As DataSet

		''' <summary>
		''' The Field definitions for each Table from _TablesDS.
		''' </summary>
		Private _FieldsDS As DataSet

		''' <summary>
		''' The list of Indexes, coordinated with the Fields
		''' </summary>
		Private _IndexesDS As DataSet

		Private _IndexFieldsDS As DataSet

		''' <summary>
		''' A set of Relationships pertaining to the Tables in the project.
		''' </summary>
		Private _RelationshipsDS As DataSet

		''' <summary>
		''' A set of History pertaining to the Different Revisions.
		''' </summary>
		Private _HistoryDS As DataSet

		Private _FieldPropertiesDT As DataTable

		''' <summary>
		''' The list of FileGroups in this project, corresponding to this DDT- DB deployer. Contains(FILEGROUPSID, PROJECTID, DDT_DB_ID, NAME)
		''' </summary>
		Private _FileGroupsDS As DataSet

		''' <summary>
		''' The list of DataFiles in this project, corresponding to this DDT- DB deployer. Contains(DATAFILESID, PROJECTID, DDT_DB_ID ,NAME)
		''' </summary>
		Private _DataFilesDS As DataSet

		''' <summary>
		''' The list of DataFiles in this project, corresponding to this DDT- DB DeployData.
		''' </summary>
		Private _DeployDataDS As DataSet

		Private _ProfileScriptsDS As DataSet

		Private _StoredProceduresDS As DataSet

		Private _TriggersDS As DataSet

		Private _ViewsDS As DataSet
		Private _ViewIndexesDS As DataSet
		Private _ViewIndexFieldsDS As DataSet

		Private _UserDefinedFunctionsDS As DataSet

		Private _AssembliesDS As DataSet

		Private _PreppedTables As New List(Of Table)

		Private _ScriptsToExecute As New StringCollection

		''' <summary>
		''' General Adapter for using in conjunction with the Datasets for the Databases, Tables, Fields, etc.
		''' </summary>
		Private _Adapter As SqlDataAdapter

		''' <summary>
		''' General Connection for using in conjunction with the Adapters.
		''' </summary>
		Private _Connection As SqlConnection
		Private _ConnectionString As String = String.Empty

		''' <summary>
		''' Only the Required Database(s) Info.
		''' </summary>
		''' <remarks></remarks>
		Private _DeployDataPKs As Integer()
		Private _StoredOffPKs As New Dictionary(Of Integer, Dictionary(Of Object, Object))
		Private _DatabaseNames As Dictionary(Of String, String)

		Private _EnableLogging As Boolean = False
		Private _LogFile As System.IO.FileStream
		Private _LogFileWriter As StreamWriter
		Private _LogFilePathAndFileName As String = ""

		''' <summary>
		''' Dictionary keyed by Database.ID containing a boolean that indicates if its the first time deploying the DDB in the specified database
		''' </summary>
		Private _IsDdtDeployedFlagByDatabase As Dictionary(Of Int64, Boolean) = New Dictionary(Of Long, Boolean)

		Private _DeploySprocsViewsUdfsOnly As Boolean

		''' <summary>
		''' Indicates that PreDeployment scripts will NOT be executed
		''' </summary>
		''' <remarks></remarks>
		Private _SkipPreDeploymentScripts As Boolean = False

		''' <summary>
		''' Indicates that PostDeployment scripts will NOT be executed
		''' </summary>
		''' <remarks></remarks>
		Private _SkipPostDeploymentScripts As Boolean = False

		''' <summary>
		''' This field is shared, so every instance reads and writes the same folder path.
		''' </summary>
		Private Shared _tempFolder As String

		Private disposed As Boolean = False

#Region " Constructor "
		''' --------------------------------------------------------------------------------
		''' <summary>
		''' The default / required constructor method.
		''' </summary>
		''' <param name="ConnectionString">The String to use to connect to the server AND database </param>
		''' <param name="SyncObj">The object to synchronize events against.</param>
		''' <remarks></remarks>
		''' --------------------------------------------------------------------------------
		Public Sub New(ByVal ConnectionString As String, ByVal SyncObj As ISynchronizeInvoke)
			_SyncObj = SyncObj

			' The SMO connection takes the whole connection string, so a database named in it
			' becomes that session's database.
			Dim serverConnection As Microsoft.SqlServer.Management.Common.ServerConnection = New Microsoft.SqlServer.Management.Common.ServerConnection()

			serverConnection.ConnectionString = ConnectionString

			' Created here but not opened. SqlClient work on this connection runs in its own
			' session, apart from the SMO connection.
			_Connection = New SqlConnection(ConnectionString)
			_ConnectionString = ConnectionString

			' Connect runs inside the constructor. An unreachable server or a rejected login
			' throws here, and no migrator is returned.
			serverConnection.Connect()

			_SQLServer = New Server(serverConnection)
		End Sub

		''' <summary>
		''' An alternate constructor, for forcing a Server/Instance based connection.
		''' </summary>
		''' <param name="ServerAndInstanceName">ALMOST always WorkSpace.ServerAndInstanceName</param>
		''' <param name="UseWindowsAuth">ALMOST always WorkSpace.UseWindowsAuth</param>
		''' <param name="SyncObj">The thread to use for updating progress.</param>
		''' <param name="Username">Username - Only used if UseWindowsAuth = False</param>
		''' <param name="Password">Password - Only used if UseWindowsAuth = False</param>
		Public Sub New(ByVal ServerAndInstanceName As String, ByVal UseWindowsAuth As Boolean, ByVal SyncObj As ISynchronizeInvoke, Optional ByVal Username As String = "", Optional ByVal Password As String = "")
			_SyncObj = SyncObj

			Dim serverConnection As ServerConnection

			' With Windows authentication, Username and Password are ignored for both the SMO
			' connection and the SqlClient string.
			If UseWindowsAuth Then
				serverConnection = New Microsoft.SqlServer.Management.Common.ServerConnection(ServerAndInstanceName)

				' No database is named, so SqlClient sessions open in the login's default
				' database.
				_ConnectionString = "Server=" & ServerAndInstanceName & ";Integrated Security=SSPI;"
				_Connection = New SqlConnection(_ConnectionString)
			Else

				serverConnection = New Microsoft.SqlServer.Management.Common.ServerConnection(ServerAndInstanceName, Username, Password)

				' This is the same login that SMO uses, kept as text for the SqlClient connection.
				_ConnectionString = "Server=" & ServerAndInstanceName & ";User ID=" & Username & ";Password=" & Password & ";"
				_Connection = New SqlConnection(_ConnectionString)
			End If

			' As in the other constructor, failing to connect throws before _SQLServer is set.
			serverConnection.Connect()

			_SQLServer = New Server(serverConnection)

		End Sub

#End Region

	End Class

End Namespace
