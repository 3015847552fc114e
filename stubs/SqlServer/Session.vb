' Part of the SQL Server stand-in (see Program.vb): one client connection, spoken to in TDS 7.4.
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Microsoft.Data.Sqlite

Class Session
    ' SQL_Latin1_General_CP1_CI_AS
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared lastTranId As Long
    Private Const DoneMore = 1, DoneError = 2, DoneCount = &H10, DoneAttn = &H20
    Private Const TokDone As Byte = &HFD, TokDoneProc As Byte = &HFE, TokDoneInProc As Byte = &HFF

    Private ReadOnly client As TcpClient, spid As Integer
    Private stream As NetworkStream
    Private ReadOnly buf As New MemoryStream()
    Private ReadOnly w As New BinaryWriter(buf)
    Private packetSize As Integer = 4096
    Private db As SqliteConnection
    Private tranId As Long

    Sub New(client As TcpClient, spid As Integer)
        Me.client = client
        Me.spid = spid
    End Sub

    Sub Run()
        Try
            stream = client.GetStream()
            Do
                Dim type As Integer
                Dim msg = ReadMessage(type)
                If msg Is Nothing Then Exit Do
                Try
                    Select Case type
                        Case 18 : Prelogin()
                        Case 16 : Login(msg)
                        Case 1 : RunSql(New Reader(msg, True).Str(), Nothing, False)
                        Case 3 : Rpc(New Reader(msg, True))
                        Case 14 : Transaction(New Reader(msg, True))
                        Case 6 : Done(TokDone, DoneAttn, 0, 0)
                        Case Else : Throw New NotSupportedException("TDS message type " & type & " is not supported")
                    End Select
                Catch ex As Exception When TypeOf ex IsNot IOException
                    SqlError(ex.Message)
                End Try
                Send()
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException
        Catch ex As Exception
            Console.Error.WriteLine("session " & spid & ": " & ex.ToString())
        Finally
            db?.Dispose()
            client.Dispose()
        End Try
    End Sub

    ' ---- packets: a message may come in several packets (the last has status bit 1, EOM)

    Private Function ReadMessage(ByRef type As Integer) As Byte()
        Dim body As New MemoryStream(), head(7) As Byte
        Do
            If Not ReadFull(head) Then Return Nothing
            type = head(0)
            Dim data(CInt(head(2)) * 256 + head(3) - 9) As Byte
            If Not ReadFull(data) Then Return Nothing
            body.Write(data, 0, data.Length)
        Loop Until (head(1) And 1) = 1
        Return body.ToArray()
    End Function

    Private Function ReadFull(b As Byte()) As Boolean
        Dim got = 0
        While got < b.Length
            Dim n = stream.Read(b, got, b.Length - got)
            If n = 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ' Sends what was written to buf as tabular-result packets of at most packetSize bytes.
    Private Sub Send()
        Dim data = buf.ToArray(), pos = 0, id = 1
        buf.SetLength(0)
        Do
            Dim n = Math.Min(packetSize - 8, data.Length - pos)
            Dim packet(n + 7) As Byte
            packet(0) = 4
            packet(1) = If(pos + n = data.Length, 1, 0)
            packet(2) = (n + 8) >> 8 : packet(3) = (n + 8) And 255
            packet(4) = spid >> 8 : packet(5) = spid And 255
            packet(6) = id And 255
            Array.Copy(data, pos, packet, 8, n)
            stream.Write(packet, 0, packet.Length)
            pos += n : id += 1
        Loop While pos < data.Length
    End Sub

    ' ---- requests

    Private Sub Prelogin()
        ' option number = index: VERSION, ENCRYPTION (2 = not supported), INSTOPT, THREADID (left out), MARS
        Dim options = {New Byte() {15, 0, 7, 208, 0, 0}, New Byte() {2}, New Byte() {0}, Nothing, New Byte() {0}}
        ' Encryption is answered as not supported, so the session stays unencrypted; a client that
        ' requires encryption cannot connect here, where SQL Server could offer it.
        Dim offset = 4 * 5 + 1
        For i = 0 To options.Length - 1
            If options(i) Is Nothing Then Continue For
            w.Write(CByte(i))
            w.Write(CByte(offset >> 8)) : w.Write(CByte(offset And 255))
            w.Write(CByte(0)) : w.Write(CByte(options(i).Length))
            offset += options(i).Length
        Next
        w.Write(CByte(&HFF))
        For Each o In options
            If o IsNot Nothing Then w.Write(o)
        Next
    End Sub

    Private Sub Login(msg As Byte())
        ' Only the packet size and database name are read from the login: unlike SQL Server, no
        ' user name or password is checked, and the database name is only echoed back, every
        ' session using the same SQLite file.
        packetSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(msg, 8)))
        Dim database = Encoding.Unicode.GetString(msg, BitConverter.ToUInt16(msg, 68), BitConverter.ToUInt16(msg, 70) * 2)
        db = OpenDb()
        EnvChange(1, If(database = "", "master", database), "")
        EnvChange(7, Collation, New Byte() {})
        Dim t = BeginToken(&HAD) ' LOGINACK
        w.Write(CByte(1)) : w.Write(New Byte() {&H74, 0, 0, 4}) ' TDS 7.4
        WriteBVarchar("SQL Server stand-in") : w.Write(New Byte() {15, 0, 7, 208})
        EndToken(t)
        EnvChange(4, packetSize.ToString(), "4096")
        Done(TokDone, 0, 0, 0)
    End Sub

    ' sp_executesql: statement, parameter declarations, then the parameters by name
    Private Sub Rpc(r As Reader)
        Dim nameLength = r.U16()
        Dim proc = If(nameLength = &HFFFF, r.U16().ToString(), r.Str(nameLength))
        r.U16() ' option flags
        Dim values As New List(Of Object), params As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        While r.Pos < r.B.Length AndAlso r.B(r.Pos) <> &H80 AndAlso r.B(r.Pos) <> &HFF
            Dim name = r.Str(r.U8())
            r.U8() ' status flags
            Dim value = ReadValue(r)
            If values.Count >= 2 Then params(name) = value
            values.Add(value)
        End While
        ' Only sp_executesql runs; SQL Server would run any stored procedure by name, but here any
        ' other name comes back as an error, and output parameters are never returned.
        If proc <> "10" AndAlso Not proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Throw New NotSupportedException("procedure " & proc & " is not supported")
        End If
        RunSql(CStr(values(0)), params, True)
    End Sub

    Private Sub Transaction(r As Reader)
        Dim request = r.U16()
        ' Only begin, commit and rollback are answered, and the requested isolation level is
        ' ignored. BEGIN IMMEDIATE takes SQLite's single write lock on the whole file, so a second
        ' session's transaction waits up to the busy timeout set in OpenDb rather than running
        ' alongside it as under SQL Server.
        Select Case request
            Case 5 ' begin
                Exec(db, "BEGIN IMMEDIATE")
                tranId = Interlocked.Increment(lastTranId)
                EnvChange(8, BitConverter.GetBytes(tranId), New Byte() {})
            Case 7, 8 ' commit, rollback
                Exec(db, If(request = 7, "COMMIT", "ROLLBACK"))
                EnvChange(If(request = 7, 9, 10), New Byte() {}, BitConverter.GetBytes(tranId))
                tranId = 0
            Case Else
                Throw New NotSupportedException("transaction request " & request & " is not supported")
        End Select
        Done(TokDone, 0, 0, 0)
    End Sub

    ' Runs each statement of the batch; a batch ends with DONE, an RPC with DONEINPROCs and DONEPROC.
    Private Sub RunSql(sql As String, params As Dictionary(Of String, Object), inProc As Boolean)
        Dim statements = TSql.Statements(sql)
        For i = 0 To statements.Count - 1
            Dim token = If(inProc, TokDoneInProc, TokDone)
            Dim more = If(inProc OrElse i < statements.Count - 1, DoneMore, 0)
            Using cmd = db.CreateCommand()
                cmd.CommandText = statements(i)
                For Each name In Regex.Matches(statements(i), "@\w+").Select(Function(m) m.Value).Distinct()
                    Dim value As Object = Nothing
                    If params IsNot Nothing AndAlso params.TryGetValue(name, value) Then cmd.Parameters.AddWithValue(name, value)
                Next
                Using rd = cmd.ExecuteReader()
                    If rd.FieldCount > 0 Then
                        Done(token, more Or DoneCount, &HC1, WriteResult(rd))
                    Else
                        Dim curCmd = Array.IndexOf({"INSERT", "DELETE", "UPDATE"}, statements(i).Split()(0).ToUpperInvariant())
                        If curCmd < 0 Then Done(token, more, 0, 0) Else Done(token, more Or DoneCount, &HC3 + curCmd, rd.RecordsAffected)
                    End If
                End Using
            End Using
        Next
        If inProc Then
            w.Write(CByte(&H79)) : w.Write(0) ' RETURNSTATUS 0
            Done(TokDoneProc, 0, 0, 0)
        ElseIf statements.Count = 0 Then
            Done(TokDone, 0, 0, 0)
        End If
    End Sub

    ' ---- results

    ' COLMETADATA and ROWs; a column is int (bigint when a value needs it), float or nvarchar by its
    ' declared type, or by its values when it has none (expressions).
    Private Function WriteResult(rd As SqliteDataReader) As Integer
        ' Result columns are only ever sent as int, bigint, float or nvarchar, so a date or
        ' decimal column reaches the client as text or float rather than the type SQL Server would
        ' send. A column widens to what its values need: an INT column holding 3000000000 is sent
        ' as bigint.
        Dim n = rd.FieldCount, kinds(n - 1) As Integer ' 0 int, 1 bigint, 2 float, 3 nvarchar
        For i = 0 To n - 1
            Dim decl = rd.GetDataTypeName(i).ToUpperInvariant()
            kinds(i) = If(decl = "BLOB", -1, If(decl.Contains("INT"), 0,
                       If(Regex.IsMatch(decl, "FLOAT|REAL|DOUBLE|DECIMAL|NUMERIC|MONEY"), 2, 3)))
        Next
        Dim rows As New List(Of Object())
        While rd.Read()
            Dim row(n - 1) As Object
            rd.GetValues(row)
            rows.Add(row)
            For i = 0 To n - 1
                Dim v = row(i)
                Dim kind = If(TypeOf v Is Long, If(v < Integer.MinValue OrElse v > Integer.MaxValue, 1, 0),
                           If(TypeOf v Is Double, 2, If(TypeOf v Is DBNull, -1, 3)))
                kinds(i) = Math.Max(kinds(i), kind)
            Next
        End While

        w.Write(CByte(&H81)) : w.Write(CUShort(n))
        For i = 0 To n - 1
            If kinds(i) < 0 Then kinds(i) = 3
            w.Write(0UI) : w.Write(CUShort(1)) ' user type, flags (nullable)
            Select Case kinds(i)
                Case 0 : w.Write(New Byte() {&H26, 4})
                Case 1 : w.Write(New Byte() {&H26, 8})
                Case 2 : w.Write(New Byte() {&H6D, 8})
                Case Else : w.Write(CByte(&HE7)) : w.Write(CUShort(8000)) : w.Write(Collation)
            End Select
            WriteBVarchar(rd.GetName(i))
        Next
        For Each row In rows
            w.Write(CByte(&HD1))
            For i = 0 To n - 1
                Dim v = row(i)
                If TypeOf v Is DBNull Then
                    If kinds(i) = 3 Then w.Write(UShort.MaxValue) Else w.Write(CByte(0))
                    Continue For
                End If
                Select Case kinds(i)
                    Case 0 : w.Write(CByte(4)) : w.Write(CInt(v))
                    Case 1 : w.Write(CByte(8)) : w.Write(CLng(v))
                    Case 2 : w.Write(CByte(8)) : w.Write(CDbl(v))
                    Case Else
                        Dim s = Encoding.Unicode.GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture))
                        w.Write(CUShort(s.Length)) : w.Write(s)
                End Select
            Next
        Next
        Return rows.Count
    End Function

    Private Sub Done(token As Byte, status As Integer, curCmd As Integer, count As Long)
        w.Write(token) : w.Write(CUShort(status)) : w.Write(CUShort(curCmd)) : w.Write(count)
    End Sub

    ' ERROR (number 50000, severity 16) and DONE with the error bit: the client raises a SqlException.
    Private Sub SqlError(message As String)
        ' Every failure is reported as error 50000 at severity 16, carrying the exception's
        ' message. SQL Server would send the error's own number, so a caller testing
        ' SqlException.Number sees only 50000 here.
        Dim t = BeginToken(&HAA)
        w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
        w.Write(CUShort(message.Length)) : w.Write(Encoding.Unicode.GetBytes(message))
        WriteBVarchar("stand-in") : WriteBVarchar("") : w.Write(1)
        EndToken(t)
        Done(TokDone, DoneError, 0, 0)
    End Sub

    ' ENVCHANGE; a value is a string (B_VARCHAR) or bytes (B_VARBYTE)
    Private Sub EnvChange(type As Byte, newValue As Object, oldValue As Object)
        Dim t = BeginToken(&HE3)
        w.Write(type)
        For Each v In {newValue, oldValue}
            If TypeOf v Is String Then
                WriteBVarchar(v)
            Else
                w.Write(CByte(v.Length)) : w.Write(v)
            End If
        Next
        EndToken(t)
    End Sub

    Private Function BeginToken(type As Byte) As Long
        w.Write(type) : w.Write(0US)
        Return buf.Position
    End Function

    Private Sub EndToken(start As Long)
        Dim pos = buf.Position
        buf.Position = start - 2
        w.Write(CUShort(pos - start))
        buf.Position = pos
    End Sub

    Private Sub WriteBVarchar(s As String)
        w.Write(CByte(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    ' ---- parameter values (TYPE_INFO and value)

    Private Function ReadValue(r As Reader) As Object
        Dim t = r.U8()
        Select Case t
            Case &H1F : Return DBNull.Value
            Case &H26, &H68, &H6D, &H6E, &H6F ' INTN, BITN, FLTN, MONEYN, DATETIMN
                r.U8()
                Return Fixed(t, r.Bytes(r.U8()))
            Case &H30, &H32 : Return Fixed(t, r.Bytes(1))
            Case &H34 : Return Fixed(t, r.Bytes(2))
            Case &H38, &H3A, &H3B, &H7A : Return Fixed(t, r.Bytes(4))
            Case &H3C, &H3D, &H3E, &H7F : Return Fixed(t, r.Bytes(8))
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                r.U8() : r.U8()
                ' Decimal and numeric parameters are rebuilt as a Double, so digits beyond a
                ' Double's precision are lost before SQLite sees them.
                Dim scale = r.U8(), b = r.Bytes(r.U8())
                If b.Length = 0 Then Return DBNull.Value
                Dim value = 0.0
                For i = b.Length - 1 To 1 Step -1
                    value = value * 256 + b(i)
                Next
                Return If(b(0) = 1, 1, -1) * value / 10 ^ scale
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' NVARCHAR, NCHAR, VARCHAR, CHAR, VARBINARY, BINARY
                Dim max = r.U16()
                If t <> &HA5 AndAlso t <> &HAD Then r.Bytes(5) ' collation
                Dim n = If(max = &HFFFF, 0, r.U16())
                Dim b = If(max = &HFFFF, r.Plp(), If(n = &HFFFF, Nothing, r.Bytes(n)))
                If b Is Nothing Then Return DBNull.Value
                If t = &HE7 OrElse t = &HEF Then Return Encoding.Unicode.GetString(b)
                If t = &HA7 OrElse t = &HAF Then Return Encoding.Latin1.GetString(b)
                Return b
            Case Else
                Throw New NotSupportedException($"parameter type 0x{t:X2} is not supported")
        End Select
    End Function

    Private Function Fixed(t As Integer, b As Byte()) As Object
        If b.Length = 0 Then Return DBNull.Value
        Select Case t
            Case &H68, &H32 : Return If(b(0) <> 0, 1, 0)
            Case &H6D, &H3B, &H3E : Return If(b.Length = 4, BitConverter.ToSingle(b, 0), BitConverter.ToDouble(b, 0))
            Case &H6E, &H3C, &H7A
                If b.Length = 4 Then Return BitConverter.ToInt32(b, 0) / 10000.0
                Return ((CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4)) / 10000.0
            Case &H6F, &H3D, &H3A
                If b.Length = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) * 10 / 3.0))
            Case Else
                Select Case b.Length
                    Case 1 : Return CInt(b(0))
                    Case 2 : Return CInt(BitConverter.ToInt16(b, 0))
                    Case 4 : Return BitConverter.ToInt32(b, 0)
                    Case Else : Return BitConverter.ToInt64(b, 0)
                End Select
        End Select
    End Function

    ' Reads a request's payload; the ALL_HEADERS block at its start is skipped.
    Private Class Reader
        Public ReadOnly B As Byte()
        Public Pos As Integer

        Sub New(b As Byte(), skipHeaders As Boolean)
            Me.B = b
            If skipHeaders Then Pos = BitConverter.ToInt32(b, 0)
        End Sub

        Function U8() As Integer
            Pos += 1
            Return B(Pos - 1)
        End Function

        Function U16() As Integer
            Pos += 2
            Return BitConverter.ToUInt16(B, Pos - 2)
        End Function

        Function Bytes(n As Integer) As Byte()
            Dim result(n - 1) As Byte
            Array.Copy(B, Pos, result, 0, n)
            Pos += n
            Return result
        End Function

        ' n characters of UCS-2, or the rest of the payload
        Function Str(Optional n As Integer = -1) As String
            If n < 0 Then n = (B.Length - Pos) \ 2
            Return Encoding.Unicode.GetString(Bytes(n * 2))
        End Function

        ' a PLP value: total length (all ones for null), then chunks up to a zero-length one
        Function Plp() As Byte()
            Dim total = BitConverter.ToUInt64(B, Pos)
            Pos += 8
            If total = ULong.MaxValue Then Return Nothing
            Dim ms As New MemoryStream()
            Do
                Dim n = BitConverter.ToInt32(B, Pos)
                Pos += 4
                If n = 0 Then Return ms.ToArray()
                ms.Write(Bytes(n), 0, n)
            Loop
        End Function
    End Class
End Class
