' Stand-in for PackageFile of the maker's package library (VelmeNex.ZennoRia.IO.Compression): opens a meta-data
' package, a zip archive of a profile's files plus one entry holding the SHA-256 of the package password, checks
' the password and extracts the files. stubs/PackageExport writes such packages.
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text

Namespace Global.VelmeNex.ZennoRia.IO.Compression

    ' The maker's compression of a package; the zip's own serves for every value.
    Public Enum CompressionType
        None
        [Default]
        RC2_Compression
    End Enum

    ' What extraction does with a file already in the folder: both values overwrite it.
    Public Enum PackageExtractionType
        Overwrite
        OverwriteExistingFiles
    End Enum

    Public Class PackageFile
        Implements IDisposable

        ' The entry holding the lower-case hex SHA-256 of the password's UTF-8 bytes (PackageExport repeats it).
        Private Const PasswordEntryName As String = "password.sha256"

        Private _Stream As FileStream
        Private _Zip As ZipArchive
        ' The profile's entries, without the password entry; GetIndexesByFilename returns indexes into it.
        Private ReadOnly _Entries As New List(Of ZipArchiveEntry)

        Public Sub New()
        End Sub

        Public Sub New(ByVal fileName As String, ByVal openExisting As Boolean, ByVal createNew As Boolean, ByVal password As String, ByVal compression As CompressionType)
            Open(fileName, openExisting, createNew, password, compression)
        End Sub

        ' The access the package file is opened with.
        Public Property FileOpenAccess As FileAccess = FileAccess.Read

        ' False after opening with a wrong password; extracting then throws.
        Public ReadOnly Property IsPasswordVerified As Boolean

        ' Every caller opens an existing package (openExisting True, createNew False), the only thing this
        ' stand-in does. Throws when the file is not a package; a wrong password only clears IsPasswordVerified.
        Public Sub Open(ByVal fileName As String, ByVal openExisting As Boolean, ByVal createNew As Boolean, ByVal password As String, ByVal compression As CompressionType)
            Close()
            _Stream = New FileStream(fileName, FileMode.Open, FileOpenAccess, FileShare.Read)
            Try
                _Zip = New ZipArchive(_Stream, ZipArchiveMode.Read)
                Dim key As ZipArchiveEntry = _Zip.GetEntry(PasswordEntryName)
                If key Is Nothing Then Throw New InvalidDataException("The file is not a meta-data package.")
                Using reader As New StreamReader(key.Open())
                    _IsPasswordVerified = reader.ReadToEnd().Trim() = HashPassword(password)
                End Using
                For Each entry As ZipArchiveEntry In _Zip.Entries
                    If entry IsNot key Then _Entries.Add(entry)
                Next
            Catch
                Close()
                Throw
            End Try
        End Sub

        ' Indexes of the entries named fileName, ignoring case as Windows does.
        Public Function GetIndexesByFilename(ByVal fileName As String) As Integer()
            Dim indexes As New List(Of Integer)
            For i As Integer = 0 To _Entries.Count - 1
                If String.Equals(_Entries(i).FullName, fileName, StringComparison.OrdinalIgnoreCase) Then indexes.Add(i)
            Next
            Return indexes.ToArray()
        End Function

        ' Writes the entries at the indexes into folder, each under the name it is stored with (useStoredNames:
        ' every caller passes True and opens the files by those names).
        Public Sub ExtractFiles(ByVal indexes As Integer(), ByVal extractionType As PackageExtractionType, ByVal folder As String, ByVal useStoredNames As Boolean)
            If Not IsPasswordVerified Then Throw New UnauthorizedAccessException("The package password is not correct.")
            If Not (folder.EndsWith("\") OrElse folder.EndsWith("/")) Then folder &= Path.DirectorySeparatorChar
            For Each index As Integer In indexes
                Using source As Stream = _Entries(index).Open(), target As New FileStream(folder & _Entries(index).FullName, FileMode.Create)
                    source.CopyTo(target)
                End Using
            Next
        End Sub

        Public Sub ExtractAllFiles(ByVal extractionType As PackageExtractionType, ByVal folder As String, ByVal useStoredNames As Boolean)
            Dim indexes(_Entries.Count - 1) As Integer
            For i As Integer = 0 To indexes.Length - 1
                indexes(i) = i
            Next
            ExtractFiles(indexes, extractionType, folder, useStoredNames)
        End Sub

        Public Sub Close()
            _Entries.Clear()
            _IsPasswordVerified = False
            If _Zip IsNot Nothing Then _Zip.Dispose()
            If _Stream IsNot Nothing Then _Stream.Dispose()
            _Zip = Nothing
            _Stream = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        Private Shared Function HashPassword(ByVal password As String) As String
            Dim hex As New StringBuilder(64)
            Using sha As SHA256 = SHA256.Create()
                For Each b As Byte In sha.ComputeHash(Encoding.UTF8.GetBytes(password))
                    hex.Append(b.ToString("x2"))
                Next
            End Using
            Return hex.ToString()
        End Function
    End Class
End Namespace
