' Turns migration outcomes such as creates, alters, renames, drops and data deployment steps into
' SQLManagerEventArgs and raises them as events on the thread that owns _SyncObj. Each reporting
' helper fills a new args object and passes it to a Raise_ method. That method usually logs the
' message through WriteNewLogEntry. It then raises the event directly, or, when InvokeRequired,
' marshals the matching Invoke_ method through _SyncObj.Invoke. Percentages shared across calls
' come from _ProgressPointer and _ProgressMax: SetMaxForMdDeployment sizes and resets them, and
' IncrementProgress advances the pointer, raising ProgressChanged only when the rounded percent
' moves.
Imports System.ComponentModel

Imports Microsoft.Data.SqlClient
Imports Microsoft.SqlServer.Management.Smo

Imports VelmeNex.ZennoRia.DBEngine.DBProfile
Imports VelmeNex.ZennoRia.Messaging
Imports VelmeNex.ZennoRia.Tools
Imports VelmeNex.ZennoRia.Exceptions
Imports VelmeNex.ZennoRia.DBEngine.Serialization

Namespace SQL

    Partial Public Class DatabaseMigrator
        Implements IDisposable

        ''' <summary>
        ''' RestoreProgress and RestoreComplete are raised with SQLManagerEventArgs, while
        ''' ProgressChanged is raised with only the integer percentage that GetProgressPercent
        ''' computes.
        ''' </summary>
        Public Event RestoreProgress As RestoreProgressEventHandler
        Public Event RestoreComplete As RestoreCompleteEventHandler
        Public Event ProgressChanged As ProgressChangedEventHandler
#Region "Event Invocation Methods"

        ''' <summary>
        ''' The Invoke_ methods are the targets that the Raise_ methods hand to _SyncObj.Invoke;
        ''' once running on the owning thread they only raise their event, and any logging stays in
        ''' the Raise_ caller so it is never repeated here.
        ''' </summary>
        Private Sub Invoke_ErrorReached(ByVal e As SQLManagerEventArgs)

            RaiseEvent ErrorReached(e)

        End Sub

        Private Sub Invoke_WarningReached(ByVal e As SQLManagerEventArgs)

            RaiseEvent WarningReached(e)

        End Sub

        Private Sub Invoke_ProgressUpdate(ByVal e As SQLManagerEventArgs)

            RaiseEvent ProgressUpdate(e)

        End Sub

        Private Sub Invoke_BuildComplete(ByVal e As SQLManagerEventArgs)

            RaiseEvent BuildComplete(e)

        End Sub

        Private Sub Invoke_TaskGenerationProgress(ByVal e As SQLManagerEventArgs)

            RaiseEvent TaskGenerationProgress(e)

        End Sub

        Private Sub Invoke_DeployDataInitialProgress(ByVal e As SQLManagerEventArgs)

            RaiseEvent DeployDataInitialProgress(e)

        End Sub

        Private Sub Invoke_DeployDataProgress(ByVal e As SQLManagerEventArgs)

            RaiseEvent DeployDataProgress(e)

        End Sub

        Private Sub Invoke_DeployTableComplete(ByVal e As SQLManagerEventArgs)

            RaiseEvent DeployTableComplete(e)

        End Sub

        Private Sub Invoke_DeployDataComplete(ByVal e As SQLManagerEventArgs)

            RaiseEvent DeployDataComplete(e)

        End Sub

        Private Sub Invoke_BackupProgress(ByVal e As SQLManagerEventArgs)

            RaiseEvent BackupProgress(e)

        End Sub

        Private Sub Invoke_BackupComplete(ByVal e As SQLManagerEventArgs)

            RaiseEvent BackupComplete(e)

        End Sub

        Private Sub Invoke_RestoreProgress(ByVal e As SQLManagerEventArgs)

            RaiseEvent RestoreProgress(e)

        End Sub

        Private Sub Invoke_RestoreComplete(ByVal e As SQLManagerEventArgs)

            RaiseEvent RestoreComplete(e)

        End Sub
        ''' <summary>
        ''' Takes a bare Integer rather than SQLManagerEventArgs, so it is wrapped in
        ''' Deleg_ProgressChanged instead of Deleg_RaiseEvent when marshalled.
        ''' </summary>
        Private Sub Invoke_ProgressChanged(ByVal Progress As Integer)
            RaiseEvent ProgressChanged(Progress)
        End Sub

#End Region

        ''' <summary>
        ''' Reports a failed create as an error: the title keeps the enum name as-is, the message
        ''' lowercases it and trims the object name, so Table with ' Orders ' gives "Creating table
        ''' 'Orders' failed.". DBObjectName must not be Nothing, since Trim is called on it.
        ''' </summary>
        Private Sub CreateFailed(ByVal ObjectType As DBEObjectType, ByVal DBObjectName As String, ByVal ProgressPercent As Integer, ByVal ex As Exception)

            Dim e As New SQLManagerEventArgs

            e.Title = ObjectType.ToString & " Creation Failed"
            e.Detail = CreateExceptionDetails(ex)
            e.Message = String.Concat("Creating ", ObjectType.ToString.ToLower, " '", DBObjectName.Trim, "' failed.")
            e.ProgressPercent = ProgressPercent
            e.ObjectType = ObjectType
            e.IsVerbose = False

            Raise_ErrorReached(e)

        End Sub
        ''' <summary>
        ''' Success notices go to ProgressUpdate rather than ErrorReached and carry no Detail; the
        ''' wording mirrors CreateFailed, e.g. "The table 'Orders' was created successfully.".
        ''' </summary>
        Private Sub CreateSucceeded(ByVal ObjectType As DBEObjectType, ByVal DBObjectName As String, ByVal ProgressPercent As Integer, ByVal isVerbose As Boolean)

            Dim e As New SQLManagerEventArgs
            e.Title = ObjectType.ToString & " Created"
            e.Message = String.Concat("The ", ObjectType.ToString.ToLower, " '", DBObjectName.Trim, "' was created successfully.")
            e.ProgressPercent = ProgressPercent
            e.ObjectType = ObjectType

            ' System constraints are always marked verbose whatever isVerbose says; for other
            ' types the flag is set only when isVerbose is True and otherwise keeps the value the
            ' new args object started with.
            If ObjectType = DBEObjectType.SystemConstraint Then
                e.IsVerbose = True

            ElseIf isVerbose = True Then
                e.IsVerbose = True
            End If

            Raise_ProgressUpdate(e)

        End Sub
        ''' <summary>
        ''' Same shape as CreateFailed with alter wording; going through Raise_ErrorReached means
        ''' the exception chain in Detail is also written to the log line by line.
        ''' </summary>
        Private Sub AlterFailed(ByVal ObjectType As DBEObjectType, ByVal DBObjectName As String, ByVal ProgressPercent As Integer, ByVal ex As Exception)

            Dim e As New SQLManagerEventArgs

            e.Title = ObjectType.ToString & " Alter Failed"
            e.Message = String.Concat("Altering ", ObjectType.ToString.ToLower, " '", DBObjectName.Trim, "' failed.")
            e.Detail = CreateExceptionDetails(ex)
            e.ProgressPercent = ProgressPercent
            e.ObjectType = ObjectType
            e.IsVerbose = False

            Raise_ErrorReached(e)

        End Sub
        ''' <summary>
        ''' Unlike CreateSucceeded, an alter is never marked verbose for any object type.
        ''' </summary>
        Private Sub AlterSucceeded(ByVal ObjectType As DBEObjectType, ByVal DBObjectName As String, ByVal ProgressPercent As Integer)

            Dim e As New SQLManagerEventArgs
            e.Title = ObjectType.ToString & " Successfully Altered"
            e.Message = String.Concat("The ", ObjectType.ToString.ToLower, " '", DBObjectName.Trim, "' was successfully altered.")
            e.ProgressPercent = ProgressPercent
            e.ObjectType = ObjectType
            e.IsVerbose = False

            Raise_ProgressUpdate(e)

        End Sub
        ''' <summary>
        ''' General progress message with caller-supplied title and text, logged and raised through
        ''' the same ProgressUpdate path as the object-specific helpers.
        ''' </summary>
        Private Sub ProgressReport(ByVal ObjectType As DBEObjectType, ByVal Title As String, ByVal Message As String, ByVal ProgressPercent As Integer)

            Dim e As New SQLManagerEventArgs
            e.Title = Title
            e.Message = Message
            e.ProgressPercent = ProgressPercent
            e.ObjectType = ObjectType
            e.IsVerbose = False
            Raise_ProgressUpdate(e)

        End Sub
        ''' <summary>
        ''' Signals the end of the metadata build at a fixed 100 percent with ObjectType Data,
        ''' without consulting _ProgressPointer or _ProgressMax.
        ''' </summary>
        Private Sub RaiseBuildComplete()

            Dim e As New SQLManagerEventArgs
            e.Title = "Build Complete"
            e.Message = "The meta data conversion to the SQL Server has been completed."
            e.ProgressPercent = 100
            e.ObjectType = DBEObjectType.Data
            e.IsVerbose = False

            Raise_BuildComplete(e)

        End Sub
        ''' <summary>
        ''' Error report with caller-supplied title and message, for failures that do not fit the
        ''' create, alter, rename or drop wording.
        ''' </summary>
        Private Sub RaiseError(ByVal Title As String, ByVal Message As String, ByVal ProgressPercent As Integer, ByVal ObjectType As DBEObjectType, ByVal ex As Exception)

            Dim e As SQLManagerEventArgs
            e.Title = Title
            e.Message = Message
            ' With no exception Detail becomes an empty string rather than Nothing, so
            ' Raise_ErrorReached still splits it and logs one line holding only the padding.
            If ex IsNot Nothing Then
                e.Detail = CreateExceptionDetails(ex)
            Else
                e.Detail = String.Empty

            End If

            e.ProgressPercent = ProgressPercent
            e.ObjectType = ObjectType
            e.IsVerbose = False

            Raise_ErrorReached(e)
        End Sub
        ''' <summary>
        ''' Found and not-modified notices are always marked verbose, since neither reports a change
        ''' made by this code.
        ''' </summary>
        Private Sub ObjectFound(ByVal ObjectType As DBEObjectType, ByVal DBObjectName As String, ByVal ProgressPercent As Integer)

            Dim e As New SQLManagerEventArgs
            e.Title = ObjectType.ToString & " Found"
            e.Message = String.Concat("The ", ObjectType.ToString.ToLower, " '", DBObjectName.Trim, "' was found on the server.")
            e.ProgressPercent = ProgressPercent
            e.ObjectType = ObjectType
            e.IsVerbose = True

            Raise_ProgressUpdate(e)

        End Sub
        Private Sub ObjectNotModified(ByVal ObjectType As DBEObjectType, ByVal DBObjectName As String, ByVal ProgressPercent As Integer)

            Dim e As New SQLManagerEventArgs
            e.Title = ObjectType.ToString & " Not Modified"
            e.Message = String.Concat("The ", ObjectType.ToString.ToLower, " '", DBObjectName.Trim, "' is up-to-date.")
            e.ProgressPercent = ProgressPercent
            e.ObjectType = ObjectType
            e.IsVerbose = True

            Raise_ProgressUpdate(e)

        End Sub
        ''' <summary>
        ''' NewName is inserted as given while DBObjectName is trimmed, giving e.g. "The rename of
        ''' table 'Old' -&gt; 'New' completed successfully."; note that NewName comes before
        ''' DBObjectName in the parameter list.
        ''' </summary>
        Private Sub RenameSucceeded(ByVal ObjectType As DBEObjectType, ByVal NewName As String, ByVal DBObjectName As String, ByVal ProgressPercent As Integer)

            Dim e As New SQLManagerEventArgs
            e.Title = ObjectType.ToString & " Successfully Renamed"
            e.Message = String.Concat("The rename of ", ObjectType.ToString.ToLower, " '", DBObjectName.Trim, "' -> '", NewName, "' completed successfully.")
            e.ProgressPercent = ProgressPercent
            e.ObjectType = ObjectType
            e.IsVerbose = False

            Raise_ProgressUpdate(e)

        End Sub
        ''' <summary>
        ''' Failure counterpart of RenameSucceeded with the same argument order; the exception chain
        ''' goes into Detail and from there into the error log.
        ''' </summary>
        Private Sub RenameFailed(ByVal ObjectType As DBEObjectType, ByVal NewName As String, ByVal DBObjectName As String, ByVal ProgressPercent As Integer, ByVal ex As Exception)

            Dim e As New SQLManagerEventArgs

            e.Title = ObjectType.ToString & " Rename Failed"
            e.Message = String.Concat("Renaming ", ObjectType.ToString.ToLower, " '", DBObjectName.Trim, "' -> '", NewName, "' failed.")
            e.Detail = CreateExceptionDetails(ex)
            e.ProgressPercent = ProgressPercent
            e.ObjectType = ObjectType
            e.IsVerbose = False

            Raise_ErrorReached(e)

        End Sub
        ''' <summary>
        ''' Drops follow the alter pattern: success goes to ProgressUpdate at normal level, while
        ''' DropFailed sends the exception chain to ErrorReached.
        ''' </summary>
        Private Sub DropSucceeded(ByVal ObjectType As DBEObjectType, ByVal DBObjectName As String, ByVal ProgressPercent As Integer)

            Dim e As New SQLManagerEventArgs
            e.Title = ObjectType.ToString & " Successfully Dropped"
            e.Message = String.Concat("The ", ObjectType.ToString.ToLower, " '", DBObjectName.Trim, "' was successfully dropped.")
            e.ProgressPercent = ProgressPercent
            e.ObjectType = ObjectType
            e.IsVerbose = False

            Raise_ProgressUpdate(e)

        End Sub
        Private Sub DropFailed(ByVal ObjectType As DBEObjectType, ByVal DBObjectName As String, ByVal ProgressPercent As Integer, ByVal ex As Exception)

            Dim e As New SQLManagerEventArgs

            e.Title = ObjectType.ToString & " Drop Failed"
            e.Message = String.Concat("Dropping ", ObjectType.ToString.ToLower, " '", DBObjectName.Trim, "' failed.")
            e.Detail = CreateExceptionDetails(ex)
            e.ProgressPercent = ProgressPercent
            e.ObjectType = ObjectType
            e.IsVerbose = False

            Raise_ErrorReached(e)

        End Sub
        ''' <summary>
        ''' Announces an index rebuild for one table; the name is used untrimmed and the object type
        ''' is fixed to Table.
        ''' </summary>
        Private Sub RebuildIndexesStart(ByVal TableName As String, ByVal ProgressPercent As Integer)

            Dim e As New SQLManagerEventArgs

            e.Title = "Rebuilding Indexes"
            e.Message = "Rebuilding Indexes for Table '" & TableName & "'."
            e.ProgressPercent = ProgressPercent
            e.ObjectType = DBEObjectType.Table
            e.IsVerbose = False

            Raise_ProgressUpdate(e)

        End Sub
        ''' <summary>
        ''' The DD helpers report reference data deployment, each on its own event rather than
        ''' ProgressUpdate, so listeners can follow data loading apart from schema work; all of them
        ''' except DDComplete are marked verbose.
        ''' </summary>
        Private Sub DDInitialProgressReport(ByVal TableName As String, ByVal ProgressPercent As Integer)

            Dim e As New SQLManagerEventArgs

            e.Title = "Deploying Data"
            e.Message = "Deploying data from " & TableName & "..."
            e.ProgressPercent = ProgressPercent
            e.ObjectType = DBEObjectType.ReferenceData
            e.IsVerbose = True

            Raise_DeployDataInitialProgress(e)

        End Sub
        ''' <summary>
        ''' Builds a per-record message such as "Deploying data from Orders: record 3 of 10...";
        ''' Counter and NumberOfRecords are shown exactly as passed, so the caller decides whether
        ''' counting starts at 0 or 1.
        ''' </summary>
        Private Sub DDProgressReport(ByVal TableName As String, ByVal Counter As Integer, ByVal NumberOfRecords As Integer, ByVal ProgressPercent As Integer)

            Dim e As New SQLManagerEventArgs

            e.Title = "Deploying Data"
            e.Message = "Deploying data from " & TableName & ": record " & Counter.ToString & " of " & NumberOfRecords.ToString & "..."
            e.ProgressPercent = ProgressPercent
            e.ObjectType = DBEObjectType.ReferenceData
            e.IsVerbose = True

            Raise_DeployDataProgress(e)

        End Sub
        ''' <summary>
        ''' Per-table summary such as "Deploying data for Orders complete: 10 records", logged and
        ''' raised on DeployTableComplete.
        ''' </summary>
        Private Sub DDTableComplete(ByVal TableName As String, ByVal NumberOfRecords As Integer, ByVal ProgressPercent As Integer)

            Dim e As New SQLManagerEventArgs

            e.Title = "Deploying Data"
            e.Message = "Deploying data for " & TableName & " complete: " & NumberOfRecords.ToString & " records"
            e.ProgressPercent = ProgressPercent
            e.ObjectType = DBEObjectType.ReferenceData
            e.IsVerbose = True

            Raise_DeployTableComplete(e)

        End Sub
        ''' <summary>
        ''' Final data deployment notice at a fixed 100 percent and not marked verbose.
        ''' </summary>
        Private Sub DDComplete()

            Dim e As New SQLManagerEventArgs

            e.Title = "Data Deployment Complete"
            e.Message = "Data Deployment has been completed"
            e.ProgressPercent = 100
            e.ObjectType = DBEObjectType.ReferenceData
            e.IsVerbose = False

            Raise_DeployDataComplete(e)

        End Sub
        ''' <summary>
        ''' Walks the InnerException chain from the outermost exception inward, appending each
        ''' Message and separating them with a carriage return; an outer "A" wrapping "B" gives "A"
        ''' + Cr + "B". A Nothing exception yields an empty string because the loop never runs.
        ''' </summary>
        Private Function CreateExceptionDetails(ByVal ex As Exception) As String

            Dim sb As New Text.StringBuilder(500)
            Dim innerEx As Exception = ex
            While innerEx IsNot Nothing
                If sb.Length > 0 Then
                    sb.Append(ControlChars.Cr)
                End If
                sb.Append(innerEx.Message)
                innerEx = innerEx.InnerException

            End While
            Return sb.ToString
        End Function
        ''' <summary>
        ''' Each On...ScriptExecution method re-calls itself through _SyncObj.Invoke when used off
        ''' the owning thread and then returns, so the event is raised once and on the owning
        ''' thread; Invoke blocks the caller until handlers finish, and an override that skips the
        ''' base call suppresses the event.
        ''' </summary>
        Protected Overridable Sub OnPostDeployScriptExecutionStarted(ByVal sender As Object, ByVal e As EventArgs)
            If _SyncObj.InvokeRequired Then
                _SyncObj.Invoke(New EventHandler(AddressOf OnPostDeployScriptExecutionStarted), New Object() {sender, e})
                Return
            End If
            RaiseEvent PostDeployScriptExecutionStarted(sender, e)
        End Sub
        Protected Overridable Sub OnPostDeployScriptExecutionCompleted(ByVal sender As Object, ByVal e As EventArgs)
            If _SyncObj.InvokeRequired Then
                _SyncObj.Invoke(New EventHandler(AddressOf OnPostDeployScriptExecutionCompleted), New Object() {sender, e})
                Return
            End If
            RaiseEvent PostDeployScriptExecutionCompleted(sender, e)
        End Sub

        Protected Overridable Sub OnPreDeployScriptExecutionStarted(ByVal sender As Object, ByVal e As EventArgs)
            If _SyncObj.InvokeRequired Then
                _SyncObj.Invoke(New EventHandler(AddressOf OnPreDeployScriptExecutionStarted), New Object() {sender, e})
                Return
            End If
            RaiseEvent PreDeployScriptExecutionStarted(sender, e)
        End Sub
        Protected Overridable Sub OnPreAfterTableDeployScriptExecutionStarted(ByVal sender As Object, ByVal e As EventArgs)
            If _SyncObj.InvokeRequired Then
                _SyncObj.Invoke(New EventHandler(AddressOf OnPreAfterTableDeployScriptExecutionStarted), New Object() {sender, e})
                Return
            End If
            RaiseEvent PreAfterTableDeployScriptExecutionStarted(sender, e)
        End Sub
        Protected Overridable Sub OnPostAfterTableDeployScriptExecutionStarted(ByVal sender As Object, ByVal e As EventArgs)
            If _SyncObj.InvokeRequired Then
                _SyncObj.Invoke(New EventHandler(AddressOf OnPostAfterTableDeployScriptExecutionStarted), New Object() {sender, e})
                Return
            End If
            RaiseEvent PostAfterTableDeployScriptExecutionStarted(sender, e)
        End Sub

        Protected Overridable Sub OnPreDeployScriptExecutionCompleted(ByVal sender As Object, ByVal e As EventArgs)
            If _SyncObj.InvokeRequired Then
                _SyncObj.Invoke(New EventHandler(AddressOf OnPreDeployScriptExecutionCompleted), New Object() {sender, e})
                Return
            End If
            RaiseEvent PreDeployScriptExecutionCompleted(sender, e)
        End Sub

        ''' <summary>
        ''' Writes the message and then every line of Detail to the log, all with the flag True that
        ''' the progress paths do not use; lines are split on Cr, stripped of any Cr or Lf, and
        ''' given eight trailing spaces, so "A" + Cr + "B" adds two entries.
        ''' </summary>
        Private Sub Raise_ErrorReached(ByVal e As SQLManagerEventArgs)
            WriteNewLogEntry(e.Message, True)

            If e.Detail IsNot Nothing Then
                Dim arr As String() = e.Detail.Split(ControlChars.Cr)
                For Each value As String In arr
                    value = value.Replace(ControlChars.Cr, "")
                    value = value.Replace(ControlChars.Lf, "")
                    value &= "        "
                    WriteNewLogEntry(value, True)

                Next
            End If
            ' From a worker thread the event is marshalled through _SyncObj and raised by
            ' Invoke_ErrorReached on the owning thread; otherwise it is raised here directly.
            If _SyncObj.InvokeRequired Then
                Dim d As Deleg_RaiseEvent = New Deleg_RaiseEvent(AddressOf Invoke_ErrorReached)
                _SyncObj.Invoke(d, New Object() {e})
            Else
                RaiseEvent ErrorReached(e)
            End If
        End Sub

        ''' <summary>
        ''' Warnings are logged with the same True flag as errors, but any Detail is not written.
        ''' </summary>
        Private Sub Raise_WarningReached(ByVal e As SQLManagerEventArgs)
            WriteNewLogEntry(e.Message, True)
            If _SyncObj.InvokeRequired Then
                Dim d As Deleg_RaiseEvent = New Deleg_RaiseEvent(AddressOf Invoke_WarningReached)
                _SyncObj.Invoke(d, New Object() {e})
            Else
                RaiseEvent WarningReached(e)
            End If
        End Sub
        ''' <summary>
        ''' Logged with the flag False; the success, found, not-modified, rename, drop and general
        ''' progress helpers all funnel through here.
        ''' </summary>
        Private Sub Raise_ProgressUpdate(ByVal e As SQLManagerEventArgs)
            WriteNewLogEntry(e.Message, False)
            If _SyncObj.InvokeRequired Then
                Dim d As Deleg_RaiseEvent = New Deleg_RaiseEvent(AddressOf Invoke_ProgressUpdate)
                _SyncObj.Invoke(d, New Object() {e})
            Else
                RaiseEvent ProgressUpdate(e)
            End If

        End Sub
        Private Sub Raise_BuildComplete(ByVal e As SQLManagerEventArgs)
            WriteNewLogEntry(e.Message, False)
            If _SyncObj.InvokeRequired Then
                Dim d As Deleg_RaiseEvent = New Deleg_RaiseEvent(AddressOf Invoke_BuildComplete)
                _SyncObj.Invoke(d, New Object() {e})
            Else
                RaiseEvent BuildComplete(e)
            End If


        End Sub
        ''' <summary>
        ''' Logs with False and raises TaskGenerationProgress for args the caller has already
        ''' filled.
        ''' </summary>
        Private Sub Raise_TaskGenerationProgress(ByVal e As SQLManagerEventArgs)
            WriteNewLogEntry(e.Message, False)
            If _SyncObj.InvokeRequired Then
                Dim d As Deleg_RaiseEvent = New Deleg_RaiseEvent(AddressOf Invoke_TaskGenerationProgress)
                _SyncObj.Invoke(d, New Object() {e})
            Else
                RaiseEvent TaskGenerationProgress(e)
            End If
        End Sub
        Private Sub Raise_DeployDataInitialProgress(ByVal e As SQLManagerEventArgs)
            WriteNewLogEntry(e.Message, False)
            If _SyncObj.InvokeRequired Then
                Dim d As Deleg_RaiseEvent = New Deleg_RaiseEvent(AddressOf Invoke_DeployDataInitialProgress)
                _SyncObj.Invoke(d, New Object() {e})
            Else
                RaiseEvent DeployDataInitialProgress(e)
            End If

        End Sub
        ''' <summary>
        ''' Writes no log entry, unlike the initial-progress and table-complete paths, so per-record
        ''' messages reach only event subscribers.
        ''' </summary>
        Private Sub Raise_DeployDataProgress(ByVal e As SQLManagerEventArgs)
            If _SyncObj.InvokeRequired Then
                Dim d As Deleg_RaiseEvent = New Deleg_RaiseEvent(AddressOf Invoke_DeployDataProgress)
                _SyncObj.Invoke(d, New Object() {e})
            Else
                RaiseEvent DeployDataProgress(e)
            End If
        End Sub
        Private Sub Raise_DeployTableComplete(ByVal e As SQLManagerEventArgs)
            WriteNewLogEntry(e.Message, False)
            If _SyncObj.InvokeRequired Then
                Dim d As Deleg_RaiseEvent = New Deleg_RaiseEvent(AddressOf Invoke_DeployTableComplete)
                _SyncObj.Invoke(d, New Object() {e})
            Else
                RaiseEvent DeployTableComplete(e)
            End If
        End Sub
        Private Sub Raise_DeployDataComplete(ByVal e As SQLManagerEventArgs)
            WriteNewLogEntry(e.Message, False)
            If _SyncObj.InvokeRequired Then
                Dim d As Deleg_RaiseEvent = New Deleg_RaiseEvent(AddressOf Invoke_DeployDataComplete)
                _SyncObj.Invoke(d, New Object() {e})
            Else
                RaiseEvent DeployDataComplete(e)
            End If
        End Sub
        ''' <summary>
        ''' The backup and restore raisers below write nothing to the log and only forward the args,
        ''' marshalling through _SyncObj when needed.
        ''' </summary>
        Private Sub Raise_BackupProgress(ByVal e As SQLManagerEventArgs)

            If _SyncObj.InvokeRequired Then
                Dim d As Deleg_RaiseEvent = New Deleg_RaiseEvent(AddressOf Invoke_BackupProgress)
                _SyncObj.Invoke(d, New Object() {e})
            Else
                RaiseEvent BackupProgress(e)
            End If

        End Sub
        Private Sub Raise_BackupComplete(ByVal e As SQLManagerEventArgs)

            If _SyncObj.InvokeRequired Then
                Dim d As Deleg_RaiseEvent = New Deleg_RaiseEvent(AddressOf Invoke_BackupComplete)
                _SyncObj.Invoke(d, New Object() {e})
            Else
                RaiseEvent BackupComplete(e)
            End If

        End Sub
        Private Sub Raise_RestoreProgress(ByVal e As SQLManagerEventArgs)

            If _SyncObj.InvokeRequired Then
                Dim d As Deleg_RaiseEvent = New Deleg_RaiseEvent(AddressOf Invoke_RestoreProgress)
                _SyncObj.Invoke(d, New Object() {e})
            Else
                RaiseEvent RestoreProgress(e)
            End If

        End Sub
        Private Sub Raise_RestoreComplete(ByVal e As SQLManagerEventArgs)

            If _SyncObj.InvokeRequired Then
                Dim d As Deleg_RaiseEvent = New Deleg_RaiseEvent(AddressOf Invoke_RestoreComplete)
                _SyncObj.Invoke(d, New Object() {e})
            Else
                RaiseEvent RestoreComplete(e)
            End If

        End Sub
        ''' <summary>
        ''' Only this raiser checks _SyncObj for Nothing; without one, or when already on the owning
        ''' thread, it raises ProgressChanged on the calling thread.
        ''' </summary>
        Private Sub Raise_ProgressChanged(ByVal progress As Integer)
            If _SyncObj IsNot Nothing AndAlso _SyncObj.InvokeRequired Then
                Dim d As Deleg_ProgressChanged = New Deleg_ProgressChanged(AddressOf Invoke_ProgressChanged)
                _SyncObj.Invoke(d, New Object() {progress})
            Else
                Invoke_ProgressChanged(progress)
            End If
        End Sub

        ''' <summary>
        ''' Compares the rounded percentage before and after advancing _ProgressPointer and raises
        ''' ProgressChanged only on a change; with _ProgressMax 400, steps 1 and 2 stay at 0 percent
        ''' and step 3 (0.75) rounds to 1, so only step 3 fires. With _ProgressMax 0 both readings
        ''' are 100 and nothing fires.
        ''' </summary>
        Private Sub IncrementProgress()
            Dim oldProgress As Integer = GetProgressPercent(False, 1)
            _ProgressPointer += 1
            Dim newProgress As Integer = GetProgressPercent(False, 1)
            If oldProgress <> newProgress Then
                Raise_ProgressChanged(newProgress)
            End If
        End Sub
        ''' <summary>
        ''' The result is _ProgressPointer over _ProgressMax times 100, converted with
        ''' Convert.ToInt32, which rounds halves to even: 1 of 8 gives 12.5 → 12, 3 of 8 gives 37.5
        ''' → 38. Values above 100 are capped, and a zero _ProgressMax reports 100 directly without
        ''' dividing.
        ''' </summary>
        Private Function GetProgressPercent(Optional ByVal IncProgress As Boolean = False, Optional ByVal IncAmount As Integer = 1) As Integer
            Dim x As Integer = 0
            If _ProgressMax = 0 Then
                x = 100
            Else
                x = Convert.ToInt32((_ProgressPointer / _ProgressMax) * 100.0)
                If x > 100 Then
                    x = 100
                End If
            End If
            Return x
        End Function
        ''' <summary>
        ''' Sizes progress as one step per row in the first table of each metadata dataset and
        ''' resets _ProgressPointer, so it must run before deployment starts calling
        ''' IncrementProgress. Every dataset must be loaded and hold at least one table, or the
        ''' Tables(0) access throws; if all are empty, _ProgressMax stays 0 and progress reads 100
        ''' throughout.
        ''' </summary>
        Private Sub SetMaxForMdDeployment()
            _ProgressMax = 0
            _ProgressPointer = 0
            _ProgressMax = _DatabasesDS.Tables(0).Rows.Count

            _ProgressMax += _TablesDS.Tables(0).Rows.Count
            _ProgressMax += _ViewsDS.Tables(0).Rows.Count
            _ProgressMax += _FileGroupsDS.Tables(0).Rows.Count
            _ProgressMax += _IndexesDS.Tables(0).Rows.Count
            _ProgressMax += _RelationshipsDS.Tables(0).Rows.Count
            _ProgressMax += _ViewIndexesDS.Tables(0).Rows.Count
            _ProgressMax += _AssembliesDS.Tables(0).Rows.Count
            _ProgressMax += _StoredProceduresDS.Tables(0).Rows.Count
            _ProgressMax += _UserDefinedFunctionsDS.Tables(0).Rows.Count
            _ProgressMax += _ProfileScriptsDS.Tables(0).Rows.Count
            _ProgressMax += _TriggersDS.Tables(0).Rows.Count

        End Sub

    End Class

End Namespace
