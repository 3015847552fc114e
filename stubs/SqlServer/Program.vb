' STAND-IN FOR SQL SERVER, used only so that the project's real SqlClient code can run here:
' SQL Server cannot be had on this machine and Mono's SqlClient speaks only TDS over TCP.
' It answers the part of TDS 7.4 that Mono's System.Data.SqlClient uses, on 127.0.0.1, and keeps
' the data in one SQLite file (a new file gets the schema). It is no database server of its own.
' Usage: dotnet run --project stubs/SqlServer -- <port> <sqlite-file> <schema.sql>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Microsoft.Data.Sqlite

Module Program
    Private connectionString As String

    Sub Main(args As String())
        If args.Length <> 3 Then
            Console.Error.WriteLine("usage: SqlServer <port> <sqlite-file> <schema.sql>")
            Environment.Exit(2)
        End If
        Dim port = Integer.Parse(args(0)), dbFile = Path.GetFullPath(args(1))
        Dim isNew = Not File.Exists(dbFile)
        connectionString = New SqliteConnectionStringBuilder With {.DataSource = dbFile, .Pooling = False}.ToString()
        Try
            Using cn = OpenDb()
                Exec(cn, "PRAGMA journal_mode=WAL")
                If isNew Then
                    For Each stmt In TSql.Statements(File.ReadAllText(args(2)))
                        Exec(cn, stmt)
                    Next
                End If
            End Using
        Catch When isNew
            For Each f In {dbFile, dbFile & "-wal", dbFile & "-shm"}
                File.Delete(f)
            Next
            Throw
        End Try

        Dim listener = New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("listening on " & port)
        Dim spid = 50
        Do
            Dim client = listener.AcceptTcpClient()
            spid += 1
            Dim session = New Session(client, spid)
            Call New Thread(AddressOf session.Run) With {.IsBackground = True}.Start()
        Loop
    End Sub

    ' A new SQLite connection; each client connection has its own.
    Function OpenDb() As SqliteConnection
        Dim cn = New SqliteConnection(connectionString)
        cn.Open()
        Exec(cn, "PRAGMA busy_timeout=10000")
        Return cn
    End Function

    Sub Exec(cn As SqliteConnection, sql As String)
        Using cmd = cn.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Module

' The T-SQL forms the project uses that SQLite lacks, rewritten as text; string literals are left alone.
Module TSql
    ' Splits a batch into statements (at ';' and GO lines), rewritten; SET statements are dropped.
    Function Statements(sql As String) As List(Of String)
        Dim literals As New List(Of String)
        Dim code = Regex.Replace(sql, "(?:(?<!\w)N)?'(?:[^']|'')*'|--[^\n]*|/\*.*?\*/",
            Function(m)
                If m.Value.StartsWith("--") OrElse m.Value.StartsWith("/*") Then Return " "
                literals.Add(If(m.Value.StartsWith("N"), m.Value.Substring(1), m.Value))
                Return "'" & ChrW(1) & (literals.Count - 1) & "'"
            End Function, RegexOptions.Singleline)

        code = Regex.Replace(code, "\bisnull\s*\(", "ifnull(", RegexOptions.IgnoreCase)
        code = ReplaceCalls(code, "\bconvert\s*\(\s*(\w+)\s*(?:\(\s*\w+\s*\))?\s*,",
                            Function(m, args) $"CAST({args(0)} AS {SqliteType(m.Groups(1).Value)})")
        code = ReplaceCalls(code, "\bstr\s*\(", Function(m, args) $"CAST({args(0)} AS TEXT)")
        ' + beside a string literal (or a CAST to text) joins strings
        code = Regex.Replace(code, "('[^']*'|AS TEXT\))\s*\+", "$1 ||")
        code = Regex.Replace(code, "\+\s*'", "|| '")

        Dim result As New List(Of String)
        For Each part In Regex.Split(code, ";|^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            Dim stmt = Regex.Replace(part.Trim(), "^DELETE\s+(?!FROM\b)", "DELETE FROM ", RegexOptions.IgnoreCase)
            If stmt = "" OrElse Regex.IsMatch(stmt, "^SET\b", RegexOptions.IgnoreCase) Then Continue For
            result.Add(Regex.Replace(stmt, "'\x01(\d+)'", Function(m) literals(CInt(m.Groups(1).Value))))
        Next
        Return result
    End Function

    ' Replaces each call that pattern finds (the pattern ends just inside its parenthesis) by make(match, arguments).
    Private Function ReplaceCalls(code As String, pattern As String, make As Func(Of Match, List(Of String), String)) As String
        Dim m = Regex.Match(code, pattern, RegexOptions.IgnoreCase)
        While m.Success
            Dim args As New List(Of String), depth = 0, i = m.Index + m.Length, from = i
            Do
                Select Case code(i)
                    Case "("c : depth += 1
                    Case ")"c : depth -= 1
                    Case ","c : If depth = 0 Then args.Add(code.Substring(from, i - from).Trim()) : from = i + 1
                End Select
                If depth < 0 Then Exit Do
                i += 1
            Loop
            args.Add(code.Substring(from, i - from).Trim())
            code = code.Substring(0, m.Index) & make(m, args) & code.Substring(i + 1)
            m = Regex.Match(code, pattern, RegexOptions.IgnoreCase)
        End While
        Return code
    End Function

    Private Function SqliteType(typeName As String) As String
        Dim t = typeName.ToLowerInvariant()
        If t.Contains("int") OrElse t = "bit" Then Return "INTEGER"
        If {"float", "real", "decimal", "numeric", "money"}.Contains(t) Then Return "REAL"
        Return "TEXT"
    End Function
End Module
