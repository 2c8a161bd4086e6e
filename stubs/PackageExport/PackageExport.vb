' Stand-in for the package export of the maker's designer: packs a profile folder into a meta-data package, a zip
' archive of the folder's files plus one entry holding the SHA-256 of the password, as PackageFile (stubs/IO) reads it.
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text

Public Module PackageExport

    ' The same entry name as PackageFile's PasswordEntryName.
    Private Const PasswordEntryName As String = "password.sha256"

    ' PackageExport <profile folder> <package .pkg path> <password>
    Public Sub Main(ByVal args As String())
        If args.Length <> 3 Then
            Console.Error.WriteLine("Usage: PackageExport <profile folder> <package .pkg path> <password>")
            Environment.ExitCode = 1
            Return
        End If
        Pack(args(0), args(1), args(2))
    End Sub

    ' Writes packagePath (replacing it) with every file of folder, under its own name, and the password hash.
    Public Sub Pack(ByVal folder As String, ByVal packagePath As String, ByVal password As String)
        Dim files As String() = Directory.GetFiles(folder)
        Array.Sort(files, StringComparer.Ordinal)
        Using zip As New ZipArchive(New FileStream(packagePath, FileMode.Create), ZipArchiveMode.Create)
            For Each file As String In files
                Using source As New FileStream(file, FileMode.Open, FileAccess.Read), target As Stream = zip.CreateEntry(Path.GetFileName(file)).Open()
                    source.CopyTo(target)
                End Using
            Next
            Dim hex As New StringBuilder(64)
            Using sha As SHA256 = SHA256.Create()
                For Each b As Byte In sha.ComputeHash(Encoding.UTF8.GetBytes(password))
                    hex.Append(b.ToString("x2"))
                Next
            End Using
            Using writer As New StreamWriter(zip.CreateEntry(PasswordEntryName).Open())
                writer.Write(hex.ToString())
            End Using
        End Using
    End Sub
End Module
