Imports VelmeNex.ZennoRia.Base
Imports VelmeNex.ZennoRia.UI
Imports VelmeNex.ZennoRia.IO
Imports VelmeNex.ZennoRia.IO.Compression
Imports VelmeNex.ZennoRia.Presentation
Imports System.IO
Imports System.Threading
Imports System.Data.SqlDbType
Imports System.ComponentModel
Imports System.Xml

Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.Data.SqlClient


Namespace SQL

  ' Helper class to provide a convenient interface to accessing the application's original db names and the db names that are passed by the user.
  Public Class DatabaseTargetName : Private _NameInProfile As String : Private _NameOnServer As String

    ''' <summary>
    ''' NameOnServer starts equal to the profile name, so an entry that is never changed deploys
    ''' under the design's own name.
    ''' </summary>
    Public Sub New(ByVal NameInProfile As String)

      _NameInProfile = NameInProfile
      _NameOnServer = NameInProfile

    End Sub

    Public ReadOnly Property NameInProfile() As String
      Get
        Return _NameInProfile
      End Get
    End Property

    ''' <summary>
    ''' Only the server name can be changed. NameInProfile stays fixed as the name taken from the
    ''' design.
    ''' </summary>
    Public Property NameOnServer() As String
      Get
        Return _NameOnServer
      End Get
      Set(ByVal value As String)
        _NameOnServer = value
      End Set
    End Property
  End Class

  Partial Public Class DatabaseMigrator : Implements IDisposable

    'Added to incorporate deployment of data with Metadata pkg.

    ''' <summary>
    ''' Deploys meta data contained in the input MetaData package.
    ''' </summary>
    ''' <param name="MetaDataPkgPathAndFileName">Path and Name of meta data package.</param>
    ''' <param name="PkgPassword">Password of the meta data package.</param>
    Public Sub DeployMetaData(ByVal MetaDataPkgPathAndFileName As String, ByVal PkgPassword As String, ByVal DatabaseTargetNames As DatabaseTargetName(), ByVal sprocsViewsUdfsOnly As Boolean, ByVal tempExtractionFolder As String)
      ' Everything is loaded on the caller's thread and only the deployment runs on the new
      ' thread. Errors raised before Start reach the caller, while errors inside the thread are
      ' not thrown on the caller's stack.
      Try
        Dim MetaDataPkg As New PackageFile
        Dim extractionPath As String

        ' Stored before the thread starts so the worker reads the final value.
        _DeploySprocsViewsUdfsOnly = sprocsViewsUdfsOnly

        ' Generate the log file name and path based on the provided package path.
        GenerateLogFileName(MetaDataPkgPathAndFileName)

        ' File names below are appended with "+" and no separator, so the returned path must end
        ' with one.
        extractionPath = SetTemporaryFolder(tempExtractionFolder)

        ' Open MetaData package and load the meta data DataSets.
        MetaDataPkg.FileOpenAccess = System.IO.FileAccess.Read
        ' Read access only, so the package file is opened without write access.
        MetaDataPkg.Open(MetaDataPkgPathAndFileName, True, False, PkgPassword, CompressionType.RC2_Compression)
        Try
          ' Overwrites existing files, so XML left in the same folder by an earlier run is replaced
          ' rather than reused.
          MetaDataPkg.ExtractAllFiles(PackageExtractionType.OverwriteExistingFiles, extractionPath, True)

          CreateDataSetFromXML(_DatabasesDS, extractionPath + "Databases.xml")
          CreateDataSetFromXML(_TablesDS, extractionPath + "Tables.xml")
          CreateDataSetFromXML(_FieldsDS, extractionPath + "Fields.xml")
          CreateDataSetFromXML(_IndexesDS, extractionPath + "Indexes.xml")
          CreateDataSetFromXML(_IndexFieldsDS, extractionPath + "IndexFields.xml")
          CreateDataSetFromXML(_RelationshipsDS, extractionPath + "Relationships.xml")
          CreateDataSetFromXML(_HistoryDS, extractionPath + "History.xml")
          CreateDataSetFromXML(_FileGroupsDS, extractionPath + "FileGroups.xml")
          CreateDataSetFromXML(_DataFilesDS, extractionPath + "DataFiles.xml")

          CreateDataSetFromXML(_StoredProceduresDS, extractionPath + "StoredProcedures.xml")
          CreateDataSetFromXML(_ViewsDS, extractionPath + "Views.xml")
          CreateDataSetFromXML(_ViewIndexesDS, extractionPath + "ViewIndexes.xml")
          CreateDataSetFromXML(_ViewIndexFieldsDS, extractionPath + "ViewIndexFields.xml")
          CreateDataSetFromXML(_AssembliesDS, extractionPath + "Assemblies.xml")
          CreateDataSetFromXML(_UserDefinedFunctionsDS, extractionPath + "UserDefinedFunctions.xml")
          CreateDataSetFromXML(_ProfileScriptsDS, extractionPath + "ProfileScripts.xml")
          CreateDataSetFromXML(_TriggersDS, extractionPath + "triggers.xml")
        Finally
          MetaDataPkg.Close()
        End Try
        ' Create the Field Properties DataTable from the Database properties
        _FieldPropertiesDT = New DataTable

        ' DefaultView is shared by everyone using that table, so a filter or sort set on
        ' _FieldsView elsewhere affects every other reader of the view.
        _FieldsView = _FieldsDS.Tables(0).DefaultView

        ' The name mapping is built after Databases.xml is loaded and before the thread starts, so
        ' the worker sees the server names.
        CreateDatabaseNamesDictionary(DatabaseTargetNames, _DatabasesDS)
        ' Called only on this path. DeployData does not call it.
        SetMaxForMdDeployment()

        ' Instantiate the thread that will process this request.
        _MainThread = New Thread(AddressOf DeployMetaDataThread)

        ' Start thread passing it the deployment instructions.
        _MainThread.Start()
      Catch ex As Exception
        Throw ex
      End Try
    End Sub

    ''' <overloads>Deploys Deployment Data Records created in the selected profile.</overloads>
    Public Sub DeployData(ByVal MetaDataPkgPathAndFileName As String, ByVal PkgPassword As String, ByVal PrimaryKeys() As Integer)
      ' Chains to the full overload with no target names.
      DeployData(MetaDataPkgPathAndFileName, PkgPassword, PrimaryKeys, CType(Nothing, DatabaseTargetName()))
    End Sub

    ''' <overloads>Deploys Deployment Data Records created in the selected profile.</overloads>
    Public Sub DeployData(ByVal MetaDataPkgPathAndFileName As String, ByVal PkgPassword As String, ByVal PrimaryKeys() As Integer, ByVal DatabaseTargetNames() As DatabaseTargetName)
      ' Passes vbNullString as the folder, leaving the choice of location to SetTemporaryFolder.
      DeployData(MetaDataPkgPathAndFileName, PkgPassword, PrimaryKeys, DatabaseTargetNames, vbNullString)
    End Sub

    ''' <overloads>Deploys Deployment Data Records created in the selected profile.</overloads>
    Public Sub DeployData(ByVal MetaDataPkgPathAndFileName As String, ByVal PkgPassword As String, ByVal PrimaryKeys() As Integer, ByVal DatabaseTargetNames() As DatabaseTargetName, ByVal tempExtractionFolder As String)
      ' Same loading as DeployMetaData, but procedures, views, functions, assemblies, scripts and
      ' triggers are not loaded, and DeploymentData.xml is added. There is no Try block here, so
      ' errors reach the caller directly.
      Dim MetaDataPkg As New PackageFile

      ' Generate the log file name and path based on the provided package path.
      GenerateLogFileName(MetaDataPkgPathAndFileName)

      Dim extractionPath As String = SetTemporaryFolder(tempExtractionFolder)

      ' Open MetaData package and load the meta data DataSets.
      MetaDataPkg.FileOpenAccess = System.IO.FileAccess.Read
      MetaDataPkg.Open(MetaDataPkgPathAndFileName, True, False, PkgPassword, CompressionType.RC2_Compression)
      Try
        MetaDataPkg.ExtractAllFiles(PackageExtractionType.OverwriteExistingFiles, extractionPath, True)

        CreateDataSetFromXML(_DatabasesDS, extractionPath + "Databases.xml")
        CreateDataSetFromXML(_TablesDS, extractionPath + "Tables.xml")
        CreateDataSetFromXML(_FieldsDS, extractionPath + "Fields.xml")
        CreateDataSetFromXML(_IndexesDS, extractionPath + "Indexes.xml")
        CreateDataSetFromXML(_IndexFieldsDS, extractionPath + "IndexFields.xml")
        CreateDataSetFromXML(_RelationshipsDS, extractionPath + "Relationships.xml")
        CreateDataSetFromXML(_HistoryDS, extractionPath + "History.xml")
        CreateDataSetFromXML(_FileGroupsDS, extractionPath + "FileGroups.xml")
        CreateDataSetFromXML(_DataFilesDS, extractionPath + "DataFiles.xml")

        ' This being called from the DeployData() means that the user has selected to deploy only the deployment data records in the package.
        CreateDataSetFromXML(_DeployDataDS, extractionPath + "DeploymentData.xml")
      Finally
        MetaDataPkg.Close()
      End Try

      ' Create the Field Properties DataTable from the Database properties
      _FieldPropertiesDT = New DataTable

      CreateDatabaseNamesDictionary(DatabaseTargetNames, _DatabasesDS)

      ' Set the pks...
      _DeployDataPKs = PrimaryKeys

      ' Instantiate the thread that will process this request.
      _MainThread = New Thread(AddressOf DeployDataThread)

      ' Start thread passing it the deployment instructions.
      _MainThread.Start()
    End Sub

    ''' <summary>
    ''' Terminates the database migration thread.
    ''' </summary>
    Public Sub CancelConversionThread()
      Try
        ' If no deployment has started, _MainThread is Nothing, and the resulting
        ' NullReferenceException is swallowed by the Catch below.
        _MainThread.Abort()
      Catch ex As Exception
        ' We do not care if we can not abort it.
      End Try
    End Sub

    Public Property LogFilePathAndFileName() As String
      Get
        Return _LogFilePathAndFileName
      End Get
      Set(ByVal value As String)
        _LogFilePathAndFileName = value
      End Set
    End Property

    Public Property EnableLogging() As Boolean
      Get
        Return _EnableLogging
      End Get
      Set(ByVal value As Boolean)
        _EnableLogging = value
      End Set
    End Property

    Public Property SkipPreDeploymentScripts() As Boolean
      Get
        Return _SkipPreDeploymentScripts
      End Get
      Set(ByVal Value As Boolean)
        ' A write of the current value leaves the field untouched.
        If _SkipPreDeploymentScripts <> Value Then
          _SkipPreDeploymentScripts = Value
        Else
          Return
        End If
      End Set
    End Property

    Public Property SkipPostDeploymentScripts() As Boolean
      Get
        Return _SkipPostDeploymentScripts
      End Get
      Set(ByVal Value As Boolean)
        If _SkipPostDeploymentScripts <> Value Then
          _SkipPostDeploymentScripts = Value
        Else
          Return
        End If
      End Set
    End Property

    ' Flag to recognize object is already disposed.

    ''' <summary>
    ''' Only the log file is closed. A running deployment thread is not stopped by Dispose. The flag
    ''' makes CloseLogFile run at most once.
    ''' </summary>
    Private Sub Dispose(ByVal disposing As Boolean)
      ' Check to see if Dispose has already been called.
      If Not disposed Then
        If disposing Then
          CloseLogFile()
        End If
      End If
      disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub

#Region " Custom EventArguments "

#Region " Events "

    Public Delegate Sub BackupCompleteEventHandler(ByVal e As SQLManagerEventArgs)
    Public Delegate Sub BackupProgressEventHandler(ByVal e As SQLManagerEventArgs)
    Public Delegate Sub BuildCompleteEventHandler(ByVal e As SQLManagerEventArgs)
    Public Delegate Sub DeployDataCompleteEventHandler(ByVal e As SQLManagerEventArgs)
    Public Delegate Sub DeployDataInitialProgressEventHandler(ByVal e As SQLManagerEventArgs)
    Public Delegate Sub DeployDataProgressEventHandler(ByVal e As SQLManagerEventArgs)
    Public Delegate Sub DeployTableCompleteEventHandler(ByVal e As SQLManagerEventArgs)
    Public Delegate Sub ErrorReachedEventHandler(ByVal e As SQLManagerEventArgs)
    ''' <summary>
    ''' This is the only public delegate that takes a bare Integer instead of SQLManagerEventArgs.
    ''' Deleg_ProgressChanged matches it.
    ''' </summary>
    Public Delegate Sub ProgressChangedEventHandler(ByVal Progress As Integer)
    Public Delegate Sub ProgressUpdateEventHandler(ByVal e As SQLManagerEventArgs)
    Public Delegate Sub RestoreCompleteEventHandler(ByVal e As SQLManagerEventArgs)
    Public Delegate Sub RestoreProgressEventHandler(ByVal e As SQLManagerEventArgs)
    Public Delegate Sub TaskGenerationProgressEventHandler(ByVal e As SQLManagerEventArgs)
    Public Delegate Sub WarningReachedEventHandler(ByVal e As SQLManagerEventArgs)

#End Region

    Private Delegate Sub Deleg_ProgressChanged(ByVal Progress As Integer)
    Private Delegate Sub Deleg_RaiseEvent(ByVal e As SQLManagerEventArgs)

#End Region

  End Class
End Namespace
