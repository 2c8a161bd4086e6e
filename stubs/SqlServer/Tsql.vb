' Stands in for SQL Server's T-SQL processing, as far as the catalog goes: every batch, procedure call and
' bulk-copied row is logged; the statements whose effect shows in the catalog are applied to it, and the
' project's own catalog queries are answered from it. Everything else is only recorded.
Imports System.Data.Common
Imports System.Globalization
Imports System.Linq
Imports System.Text.RegularExpressions
Imports Microsoft.Data.SqlClient

Namespace Microsoft.SqlServer.Management.Common

    Friend NotInheritable Class Tsql
        ''' <summary>One name part, bracketed or plain, and a name with an optional schema.</summary>
        Private Const NP As String = "(?:\[(?:[^\]]|\]\])+\]|[\w@#$]+)"
        Private Const QN As String = NP & "(?:\s*\.\s*" & NP & ")?"

        Private Shared ReadOnly Statement As New Regex(
            "\bUSE\s+(?<use>" & NP & ")" &
            "|\bCREATE\s+(?<ck>PROCEDURE|PROC|FUNCTION|TRIGGER|VIEW)\s+(?<cn>" & QN & ")(?:\s+ON\s+(?<ct>" & QN & "))?" &
            "|\bDROP\s+(?<dk>PROCEDURE|PROC|FUNCTION|VIEW|TRIGGER)\s+(?<dn>" & QN & ")" &
            "|\bCREATE\s+(?<uq>UNIQUE\s+)?(?:(?<cl>(?:NON)?CLUSTERED)\s+)?INDEX\s+(?<ix>" & NP & ")\s+ON\s+(?<it>" & QN & ")\s*\((?<cols>[^)]*)\)(?:\s*WITH\s*\((?<with>[^)]*)\))?" &
            "|\bALTER\s+TABLE\s+(?<it>" & QN & ")\s+ADD\s+CONSTRAINT\s+(?<ix>" & NP & ")\s+(?<kt>PRIMARY\s+KEY|UNIQUE)\s+(?:(?<cl>(?:NON)?CLUSTERED)\s*)?\((?<cols>[^)]*)\)(?:\s*WITH\s*\((?<with>[^)]*)\))?" &
            "|\bALTER\s+DATABASE\s+(?<adb>" & NP & ")\s+COLLATE\s+(?<coll>\w+)" &
            "|\bCREATE\s+ASSEMBLY\s+(?<asm>" & NP & ")", RegexOptions.IgnoreCase)

        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        Private Sub New()
        End Sub

        Friend Shared Function Fail(message As String) As Exception
            Return New ServerError(message)
        End Function

        ''' <summary>Reads the server and the starting database (master when none) from a connection string.</summary>
        Friend Shared Sub ParseConnectionString(connectionString As String, ByRef server As String, ByRef database As String)
            Dim b As New DbConnectionStringBuilder()
            b.ConnectionString = connectionString
            ' A connection string without a database starts in master here. SQL Server itself
            ' starts in the login's default database, which need not be master.
            database = "master"
            For Each key As String In b.Keys
                Select Case key.ToLowerInvariant
                    Case "server", "data source", "address", "addr", "network address"
                        server = CStr(b(key))
                    Case "database", "initial catalog"
                        database = CStr(b(key))
                End Select
            Next
        End Sub

        ''' <summary>Runs a batch in database db (which USE changes) and gives the rows of a catalog query, or Nothing.</summary>
        Friend Shared Function Run(srv As Srv, ByRef db As String, sql As String, pars As SqlParameterCollection) As DataTable
            Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Dim line As String = "SQL [" & db & "] " & sql
            If pars IsNot Nothing AndAlso pars.Count > 0 Then
                For Each p As SqlParameter In pars
                    values(p.ParameterName) = p.Value
                Next
                line &= " -- " & String.Join(", ", From p As SqlParameter In pars Select p.ParameterName & "=" & Fmt(p.Value))
            End If
            srv.Write(line)

            Dim changed As Boolean = False
            Try
                ' Statements are found by pattern anywhere in the text, even inside comments or
                ' string literals, and only these forms change the catalog. SQL Server parses the
                ' whole batch and carries out everything else too, such as CREATE TABLE or INSERT.
                For Each m As Match In Statement.Matches(sql)
                    If m.Groups("use").Success Then
                        db = Need(srv, Unq(m.Groups("use").Value)).Name
                        Continue For
                    End If
                    changed = True
                    Dim d As Node = Need(srv, db)
                    If m.Groups("ck").Success Then
                        ' The module takes the rest of the batch wherever its CREATE stands. SQL
                        ' Server rejects a batch in which CREATE PROCEDURE, FUNCTION, VIEW or
                        ' TRIGGER is not the first statement.
                        CreateModule(d, m, sql)
                        Exit For
                    ElseIf m.Groups("dk").Success Then
                        Dim name As String() = Parts(m.Groups("dn").Value)
                        Dim kind As String = KindOf(m.Groups("dk").Value)
                        Dim found As Node = FindObject(d, name(0), name(1))
                        ' A plain DROP of an object that does not exist, or is of another kind, is
                        ' ignored here, while SQL Server raises an error for it.
                        If found IsNot Nothing AndAlso found.Kind = kind Then found.Up.Kids.Remove(found)
                    ElseIf m.Groups("ix").Success Then
                        AddIndex(d, m)
                    ElseIf m.Groups("adb").Success Then
                        ' Any word is taken as the collation name here, while SQL Server refuses a
                        ' name that is not a valid collation.
                        Need(srv, Unq(m.Groups("adb").Value)).P("Collation") = m.Groups("coll").Value
                    Else
                        Dim asm As String = Unq(m.Groups("asm").Value)
                        If d.Find("SqlAssembly", asm) IsNot Nothing Then Throw Fail("Assembly '" & asm & "' already exists in database '" & d.Name & "'.")
                        d.Add(New Node("SqlAssembly", asm))
                    End If
                Next
            Finally
                If changed Then srv.Save()
            End Try
            Return Answer(srv, db, sql, values)
        End Function

        ''' <summary>Calls a stored procedure: logs it with its parameter values and hands out the next identity as its return value.</summary>
        Friend Shared Sub [Call](srv As Srv, db As String, name As String, pars As SqlParameterCollection)
            srv.Write(("EXEC [" & db & "] " & name & " " & String.Join(", ", From p As SqlParameter In pars Where p.Direction <> ParameterDirection.ReturnValue Select p.ParameterName & "=" & Fmt(p.Value))).TrimEnd())
            Dim q As String() = Parts(name)
            ' Procedures whose names start with sp_ are accepted without lookup, so an unknown one
            ' does not fail as it would on SQL Server.
            If Not q(1).StartsWith("sp_", StringComparison.OrdinalIgnoreCase) Then
                Dim found As Node = FindObject(Need(srv, db), q(0), q(1))
                If found Is Nothing OrElse found.Kind <> "Procedure" Then Throw Fail("Could not find stored procedure '" & name & "'.")
            End If
            For Each p As SqlParameter In pars
                ' The return value is the next number from the server's stored counter. It is not
                ' the value the procedure itself returns, as SQL Server would give it.
                If p.Direction = ParameterDirection.ReturnValue Then p.Value = srv.NextIdentity()
            Next
        End Sub

        Friend Shared Function Scalar(t As DataTable) As Object
            If t Is Nothing OrElse t.Rows.Count = 0 OrElse t.Columns.Count = 0 Then Return Nothing
            Return t.Rows(0)(0)
        End Function

        Friend Shared Function Need(srv As Srv, db As String) As Node
            Dim d As Node = srv.Root.Find("Database", db)
            If d Is Nothing Then Throw Fail("Database '" & db & "' does not exist. Make sure that the name is entered correctly.")
            Return d
        End Function

        ''' <summary>The table, view, procedure, function or trigger of a database so named.</summary>
        Friend Shared Function FindObject(d As Node, schema As String, name As String) As Node
            For Each k As Node In d.Kids.Concat(d.Of("Table").SelectMany(Function(t) t.Of("Trigger")))
                If (k.Kind = "Table" OrElse k.Kind = "View" OrElse k.Kind = "Procedure" OrElse k.Kind = "Function" OrElse k.Kind = "Trigger") AndAlso
                    Node.Same(k.Name, name) AndAlso Node.Same(CStr(k.Get("Schema")), schema) Then Return k
            Next
            Return Nothing
        End Function

        ''' <summary>Splits a one- or two-part name into schema (dbo when absent) and name.</summary>
        Friend Shared Function Parts(name As String) As String()
            Dim names As String() = (From m As Match In Regex.Matches(name, NP) Select Unq(m.Value)).ToArray()
            If names.Length > 1 Then Return New String() {names(names.Length - 2), names(names.Length - 1)}
            Return New String() {"dbo", names(0)}
        End Function

        Friend Shared Function Unq(name As String) As String
            If name.StartsWith("[") Then Return name.Substring(1, name.Length - 2).Replace("]]", "]")
            Return name
        End Function

        Friend Shared Function Fmt(v As Object) As String
            If v Is Nothing OrElse v Is DBNull.Value Then Return "NULL"
            If TypeOf v Is String OrElse TypeOf v Is Guid Then Return "N'" & v.ToString.Replace("'", "''") & "'"
            If TypeOf v Is Date Then Return "'" & CDate(v).ToString("yyyy-MM-ddTHH:mm:ss.fff", Inv) & "'"
            If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
            If TypeOf v Is Byte() Then
                Dim b As Byte() = CType(v, Byte())
                Return If(b.Length > 64, "<" & b.Length & " bytes>", "0x" & BitConverter.ToString(b).Replace("-", ""))
            End If
            Return Convert.ToString(v, Inv)
        End Function

        Private Shared Function KindOf(word As String) As String
            Select Case word.ToUpperInvariant
                Case "PROCEDURE", "PROC" : Return "Procedure"
                Case "FUNCTION" : Return "Function"
                Case "VIEW" : Return "View"
                Case Else : Return "Trigger"
            End Select
        End Function

        ''' <summary>CREATE PROCEDURE, FUNCTION, VIEW or TRIGGER: the module's text runs to the end of the batch.</summary>
        Private Shared Sub CreateModule(d As Node, m As Match, sql As String)
            Dim name As String() = Parts(m.Groups("cn").Value)
            If d.Find("Schema", name(0)) Is Nothing Then Throw Fail("The specified schema name """ & name(0) & """ either does not exist or you do not have permission to use it.")
            If FindObject(d, name(0), name(1)) IsNot Nothing Then Throw Fail("There is already an object named '" & name(1) & "' in the database.")
            Dim n As New Node(KindOf(m.Groups("ck").Value), name(1))
            n.P("Schema") = name(0)
            Dim text As String = sql.Substring(m.Index)
            If n.Kind = "Trigger" Then
                If Not m.Groups("ct").Success Then Throw Fail("Incorrect syntax near '" & name(1) & "'.")
                Dim t As String() = Parts(m.Groups("ct").Value)
                Dim table As Node = d.Find("Table", t(1), t(0))
                If table Is Nothing Then Throw Fail("Invalid object name '" & t(0) & "." & t(1) & "'.")
                Dim header As Integer = m.Groups("ct").Index + m.Groups("ct").Length - m.Index
                n.P("TextHeader") = text.Substring(0, header)
                n.P("TextBody") = If(text.Length > header AndAlso text(header) = " "c, text.Substring(header + 1), text.Substring(header))
                table.Add(n)
            Else
                n.P("TextBody") = text
                d.Add(n)
            End If
        End Sub

        ''' <summary>The forms Index.Script writes: CREATE ... INDEX and ALTER TABLE ... ADD CONSTRAINT ... PRIMARY KEY or UNIQUE.</summary>
        Private Shared Sub AddIndex(d As Node, m As Match)
            Dim t As String() = Parts(m.Groups("it").Value)
            Dim table As Node = If(d.Find("Table", t(1), t(0)), d.Find("View", t(1), t(0)))
            If table Is Nothing Then Throw Fail("Cannot find the object """ & t(0) & "." & t(1) & """ because it does not exist or you do not have permissions.")
            Dim n As New Node("Index", Unq(m.Groups("ix").Value))
            If table.Find("Index", n.Name) IsNot Nothing Then Throw Fail("The operation failed because an index or statistics with name '" & n.Name & "' already exists on table '" & t(0) & "." & t(1) & "'.")
            Dim key As String = m.Groups("kt").Value.ToUpperInvariant
            n.P("IndexKeyType") = If(key = "", 0, If(key.StartsWith("PRIMARY"), 1, 2))
            If key.StartsWith("PRIMARY") AndAlso table.Of("Index").Any(Function(i) CInt(i.Get("IndexKeyType")) = 1) Then Throw Fail("Table '" & t(1) & "' already has a primary key defined on it.")
            n.P("IsUnique") = key <> "" OrElse m.Groups("uq").Success
            ' A primary key without CLUSTERED or NONCLUSTERED is always made clustered, and a
            ' second clustered index is not refused. SQL Server makes such a key nonclustered when
            ' the table already has a clustered index, and allows only one clustered index.
            n.P("IsClustered") = m.Groups("cl").Value.ToUpperInvariant = "CLUSTERED" OrElse (key.StartsWith("PRIMARY") AndAlso Not m.Groups("cl").Success)
            Dim opts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each o As Match In Regex.Matches(m.Groups("with").Value, "(\w+)\s*=\s*(\w+)")
                opts(o.Groups(1).Value) = o.Groups(2).Value.ToUpperInvariant
            Next
            n.P("PadIndex") = opts.ContainsKey("PAD_INDEX") AndAlso opts("PAD_INDEX") = "ON"
            n.P("IgnoreDuplicateKeys") = opts.ContainsKey("IGNORE_DUP_KEY") AndAlso opts("IGNORE_DUP_KEY") = "ON"
            n.P("FillFactor") = If(opts.ContainsKey("FILLFACTOR"), Byte.Parse(opts("FILLFACTOR"), Inv), CByte(0))
            For Each part As String In m.Groups("cols").Value.Split(","c)
                Dim c As Match = Regex.Match(part.Trim, "^(" & NP & ")\s*(ASC|DESC)?$", RegexOptions.IgnoreCase)
                Dim col As String = Unq(c.Groups(1).Value)
                ' Columns of an index on a view are not checked, unlike SQL Server, which rejects
                ' a column the view lacks.
                If table.Kind = "Table" Then
                    Dim cn As Node = table.Find("Column", col)
                    If cn Is Nothing Then Throw Fail("Column name '" & col & "' does not exist in the target table or view.")
                    col = cn.Name
                End If
                n.Add(New Node("IndexedColumn", col)).P("Descending") = c.Groups(2).Value.ToUpperInvariant = "DESC"
            Next
            table.Add(n)
        End Sub

        ''' <summary>The project's own catalog queries, recognised by a fragment of their text.</summary>
        Private Shared Function Answer(srv As Srv, db As String, sql As String, par As Dictionary(Of String, Object)) As DataTable
            Dim d As Node = srv.Root.Find("Database", db)
            If sql.Contains("AS clmns") AndAlso par.ContainsKey("@TableName") Then
                Dim t As DataTable = Columns("Name ID DataType Length NumericPrecision NumericScale Identity Nullable DefaultText MS_Description")
                Dim table As Node = If(d Is Nothing, Nothing, d.Find("Table", CStr(par("@TableName")), CStr(par("@TableSchema"))))
                If table IsNot Nothing Then
                    Dim id As Integer = 0
                    For Each c As Node In table.Of("Column")
                        id += 1
                        Dim type As String = Smo.DataType.SqlName(CType(CInt(c.Get("SqlDataType")), Smo.SqlDataType))
                        Dim length As Integer = CInt(c.Get("Length"))
                        If (type = "nvarchar" OrElse type = "nchar") AndAlso length = -1 Then length = 0
                        Dim def As Node = c.Of("DefaultConstraint").FirstOrDefault()
                        Dim desc As Node = c.Find("ExtendedProperty", "MS_Description")
                        t.Rows.Add(c.Name, id, type, length, CInt(c.Get("NumericPrecision")), CInt(c.Get("NumericScale")), CBool(c.Get("Identity")), CBool(c.Get("Nullable")),
                                   If(def Is Nothing, CObj(DBNull.Value), DefaultText(CStr(def.Get("Text")))), If(desc Is Nothing, DBNull.Value, desc.Get("Value")))
                    Next
                End If
                Return t
            ElseIf sql.Contains("O.[xtype]") Then
                Dim t As DataTable = Columns("Schema Name xtype Type Priority")
                If d IsNot Nothing Then
                    For Each k As Node In d.Kids
                        Dim type As String = If(k.Kind = "Procedure", "P", If(k.Kind = "Function", "FN", If(k.Kind = "View", "V", Nothing)))
                        If type IsNot Nothing AndAlso Not Node.Same(CStr(k.Get("Schema")), "sys") Then t.Rows.Add(k.Get("Schema"), k.Name, type, type, 0)
                    Next
                End If
                Return t
            ElseIf sql.Contains("collation_name FROM sys.databases") Then
                Dim t As DataTable = Columns("collation_name")
                Dim named As Node = srv.Root.Find("Database", CStr(par("@dbName")))
                If named IsNot Nothing Then t.Rows.Add(named.Get("Collation"))
                Return t
            ElseIf sql.Contains("FROM syscolumns INNER JOIN sysobjects") Then
                Dim m As Match = Regex.Match(sql, "syscolumns\.\[name\] LIKE N'((?:[^']|'')*)' AND sysobjects\.\[name\] like N'((?:[^']|'')*)'", RegexOptions.IgnoreCase)
                Dim t As DataTable = Columns("name")
                For Each database As Node In srv.Root.Of("Database").OrderBy(Function(x) If(x Is d, 0, 1))
                    For Each table As Node In database.Of("Table")
                        Dim c As Node = table.Find("Column", m.Groups(1).Value.Replace("''", "'"))
                        If c IsNot Nothing AndAlso Node.Same(table.Name, m.Groups(2).Value.Replace("''", "'")) Then
                            t.Rows.Add(c.Name)
                            Return t
                        End If
                    Next
                Next
                Return t
            End If
            Return Nothing
        End Function

        Private Shared Function Columns(names As String) As DataTable
            Dim t As New DataTable
            For Each c As String In names.Split(" "c)
                t.Columns.Add(c, GetType(Object))
            Next
            Return t
        End Function

        ''' <summary>A default's text as SQL Server stores it: in parentheses, a number in two.</summary>
        Private Shared Function DefaultText(text As String) As String
            Dim s As String = text.Trim
            Do While s.Length > 1 AndAlso s.StartsWith("(") AndAlso s.EndsWith(")")
                Dim depth As Integer = 0, ok As Boolean = True
                For Each ch As Char In s.Substring(1, s.Length - 2)
                    depth += If(ch = "("c, 1, If(ch = ")"c, -1, 0))
                    If depth < 0 Then ok = False
                Next
                If Not ok OrElse depth <> 0 Then Exit Do
                s = s.Substring(1, s.Length - 2).Trim
            Loop
            Return If(Regex.IsMatch(s, "^[-+]?\d+(\.\d+)?$"), "((" & s & "))", "(" & s & ")")
        End Function
    End Class

End Namespace
