' SQL Server stand-in. No SQL Server runs on these machines, so this console program listens on
' 127.0.0.1 and speaks as much TDS (the SQL Server protocol) as System.Data.SqlClient uses:
' pre-login (encryption not supported), login, SQL batches, RPC sp_executesql with parameters,
' USE, and errors as error messages. Each database is one SQLite file, made at start from the
' given .sql files, and every statement runs in SQLite; only TOP n is rewritten (as LIMIT n).
' Start: SqlServer <port> <data folder> <NAME>=<file.sql>[,<file.sql>...] ...
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Module Program
    Private ReadOnly mDatabases As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly mCollation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Const cPacketSize As Integer = 4096

    Sub Main(args As String())
        Directory.CreateDirectory(args(1))
        For Each arg In args.Skip(2)
            Dim parts = arg.Split("="c)
            Dim path = IO.Path.Combine(args(1), parts(0) & ".db")
            ' Each start deletes every database file and builds it again from its scripts, so
            ' nothing written survives a restart, unlike SQL Server, whose databases persist.
            File.Delete(path)
            Using conn As New SqliteConnection("Data Source=" & path & ";Pooling=False")
                conn.Open()
                For Each file In parts(1).Split(","c)
                    Using cmd = conn.CreateCommand()
                        cmd.CommandText = IO.File.ReadAllText(file)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            End Using
            mDatabases(parts(0)) = path
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on port " & args(0))
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Threading.Thread(Sub() Serve(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Dim stream = client.GetStream()
        Dim db As SqliteConnection = Nothing
        Try
            Do
                Dim type As Byte
                Dim msg = ReadMessage(stream, type)
                Dim reply As New MemoryStream
                Dim w As New BinaryWriter(reply)
                Try
                    Select Case type
                        Case &H12
                            w.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                                                15, 0, 0, 0, 0, 0, 2, 0, 0})
                        Case &H10
                            db = Login(msg, w)
                        Case &H1
                            Dim start = BitConverter.ToInt32(msg, 0)
                            db = Execute(Encoding.Unicode.GetString(msg, start, msg.Length - start), Nothing, db, w)
                        Case &H3
                            db = Rpc(msg, db, w)
                        Case &H6
                            ' An attention (cancel) message gets a DONE with the attention bit at
                            ' once. Each request has already run to its end before the next
                            ' message is read, so nothing is stopped, whereas SQL Server halts the
                            ' running batch.
                            WriteDone(w, &H20, 0)
                    End Select
                Catch ex As Exception When Not TypeOf ex Is IOException
                    WriteError(w, 50000, ex.Message)
                    WriteDone(w, 2, 0)
                End Try
                Send(stream, reply.ToArray())
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is EndOfStreamException
        Finally
            If db IsNot Nothing Then db.Dispose()
            client.Close()
        End Try
    End Sub

    Private Function ReadMessage(s As Stream, ByRef type As Byte) As Byte()
        Dim data As New MemoryStream
        Dim header(7) As Byte
        Do
            s.ReadExactly(header, 0, 8)
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            s.ReadExactly(body, 0, body.Length)
            data.Write(body, 0, body.Length)
        Loop While (header(1) And 1) = 0
        Return data.ToArray()
    End Function

    Private Sub Send(s As Stream, data As Byte())
        Dim pos = 0
        Do
            Dim n = Math.Min(cPacketSize - 8, data.Length - pos)
            Dim status As Byte = If(pos + n >= data.Length, CByte(1), CByte(0))
            s.Write(New Byte() {4, status, CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, 1, 0}, 0, 8)
            s.Write(data, pos, n)
            pos += n
        Loop While pos < data.Length
    End Sub

    Private Function Login(msg As Byte(), w As BinaryWriter) As SqliteConnection
        ' Only the database name is read from the login record. User name and password are
        ' accepted unchecked, unlike SQL Server, which authenticates the login.
        Dim name = Encoding.Unicode.GetString(msg, BitConverter.ToUInt16(msg, 68), BitConverter.ToUInt16(msg, 70) * 2)
        Dim db = Use(name, w)
        If db Is Nothing Then
            WriteDone(w, 2, 0)
            Return Nothing
        End If
        WriteToken(w, &HE3, New Byte() {7, 5}.Concat(mCollation).Concat({CByte(0)}).ToArray())
        WriteToken(w, &HE3, {CByte(4)}.Concat(BVarChar(cPacketSize.ToString())).Concat(BVarChar(cPacketSize.ToString())).ToArray())
        WriteToken(w, &HAD, New Byte() {1, &H74, 0, 0, 4}.Concat(BVarChar("SQLite")).Concat({CByte(15), CByte(0), CByte(0), CByte(0)}).ToArray())
        WriteDone(w, 0, 0)
        Return db
    End Function

    ''' <summary>Opens the named database and tells the client so; Nothing, with an error, when it does not exist.</summary>
    Private Function Use(name As String, w As BinaryWriter) As SqliteConnection
        If Not mDatabases.ContainsKey(name) Then
            WriteError(w, 911, "Database '" & name & "' does not exist.")
            Return Nothing
        End If
        Dim db As New SqliteConnection("Data Source=" & mDatabases(name) & ";Pooling=False")
        db.Open()
        WriteToken(w, &HE3, {CByte(1)}.Concat(BVarChar(name)).Concat({CByte(0)}).ToArray())
        Return db
    End Function

    Private Function Rpc(msg As Byte(), db As SqliteConnection, w As BinaryWriter) As SqliteConnection
        Dim p = BitConverter.ToInt32(msg, 0)
        ' Whatever procedure the RPC names, by name or by id, runs as sp_executesql. The first
        ' parameter is taken as the SQL text and the second, the parameter declarations, is
        ' skipped, so declared types play no part; SQL Server runs the named procedure.
        If BitConverter.ToUInt16(msg, p) = &HFFFF Then p += 4 Else p += 2 + BitConverter.ToUInt16(msg, p) * 2
        p += 2
        Dim sql As String = Nothing
        Dim params As New List(Of SqliteParameter)
        Dim index = 0
        While p < msg.Length
            Dim name = Encoding.Unicode.GetString(msg, p + 1, msg(p) * 2)
            p += 2 + msg(p) * 2
            Dim value = ReadValue(msg, p)
            If index = 0 Then
                sql = CStr(value)
            ElseIf index > 1 Then
                params.Add(New SqliteParameter(name, If(value, DBNull.Value)))
            End If
            index += 1
        End While
        Return Execute(sql, params, db, w)
    End Function

    ''' <summary>Reads one RPC parameter value of the types SqlClient sends for Integer and String (up to 4000 characters).</summary>
    Private Function ReadValue(msg As Byte(), ByRef p As Integer) As Object
        Dim type = msg(p)
        Dim len As Integer
        Select Case type
            Case &H26
                len = msg(p + 2)
                p += 3 + len
                Select Case len
                    Case 0 : Return Nothing
                    Case 1 : Return CLng(msg(p - 1))
                    Case 2 : Return CLng(BitConverter.ToInt16(msg, p - 2))
                    Case 4 : Return CLng(BitConverter.ToInt32(msg, p - 4))
                    Case Else : Return BitConverter.ToInt64(msg, p - 8)
                End Select
            Case &HE7
                len = BitConverter.ToUInt16(msg, p + 8)
                p += 10
                If len = &HFFFF Then Return Nothing
            Case Else
                ' Only the integer (intn) and nvarchar types are read. Any other parameter type,
                ' such as a date or a decimal, fails the request, where SQL Server accepts it.
                Throw New NotSupportedException("Parameter type " & type & " is not supported.")
        End Select
        p += len
        Return Encoding.Unicode.GetString(msg, p - len, len)
    End Function

    Private Function Execute(sql As String, params As List(Of SqliteParameter), db As SqliteConnection, w As BinaryWriter) As SqliteConnection
        Dim m = Regex.Match(sql, "^\s*USE\s+\[?([^\]\s;]+)\]?\s*;?\s*$", RegexOptions.IgnoreCase)
        If m.Success Then
            Dim other = Use(m.Groups(1).Value, w)
            If other Is Nothing Then
                WriteDone(w, 2, 0)
                Return db
            End If
            db.Dispose()
            WriteDone(w, 0, 0)
            Return other
        End If
        m = Regex.Match(sql, "^\s*SELECT\s+TOP\s+(\d+)\s(.*?);?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If m.Success Then sql = "SELECT " & m.Groups(2).Value & " LIMIT " & m.Groups(1).Value
        Using cmd = db.CreateCommand()
            cmd.CommandText = sql
            If params IsNot Nothing Then cmd.Parameters.AddRange(params)
            Using reader = cmd.ExecuteReader()
                Do
                    If reader.FieldCount > 0 Then WriteResult(reader, w)
                Loop While reader.NextResult()
            End Using
        End Using
        ' This closing DONE carries no row count, so statements that change rows report none. SQL
        ' Server reports how many rows they touched.
        WriteDone(w, 0, 0)
        Return db
    End Function

    ''' <summary>Writes one result set: integers as int where they all fit, else bigint; reals as
    ''' float; text and the rest as nvarchar.</summary>
    Private Sub WriteResult(reader As SqliteDataReader, w As BinaryWriter)
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim values(reader.FieldCount - 1) As Object
            reader.GetValues(values)
            rows.Add(values)
        End While
        Dim types(reader.FieldCount - 1)() As Byte
        w.Write(CByte(&H81))
        w.Write(CUShort(types.Length))
        For c = 0 To types.Length - 1
            Dim col = c
            Dim values = rows.Select(Function(r) r(col)).Where(Function(v) Not IsDBNull(v)).ToList()
            ' Column types come from the values read, not from any declaration. A column with only
            ' NULLs, or with any value that is neither an integer nor a real, becomes nvarchar,
            ' whereas SQL Server sends each column's declared type.
            If values.Count = 0 OrElse values.Any(Function(v) Not (TypeOf v Is Long OrElse TypeOf v Is Double)) Then
                types(c) = New Byte() {&HE7, &H40, &H1F}.Concat(mCollation).ToArray()
            ElseIf values.Any(Function(v) TypeOf v Is Double) Then
                types(c) = {&H6D, 8}
            ElseIf values.All(Function(v) CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue) Then
                types(c) = {&H26, 4}
            Else
                types(c) = {&H26, 8}
            End If
            w.Write(0UI)
            w.Write(CUShort(1))
            w.Write(types(c))
            w.Write(BVarChar(reader.GetName(c)))
        Next
        For Each r In rows
            w.Write(CByte(&HD1))
            For c = 0 To types.Length - 1
                If types(c)(0) = &HE7 Then
                    If IsDBNull(r(c)) Then
                        w.Write(UShort.MaxValue)
                    Else
                        Dim text = Convert.ToString(r(c), Globalization.CultureInfo.InvariantCulture)
                        ' Text longer than 4000 characters is cut, where SQL Server sends an
                        ' nvarchar(max) value whole.
                        Dim bytes = Encoding.Unicode.GetBytes(text.Substring(0, Math.Min(text.Length, 4000)))
                        w.Write(CUShort(bytes.Length))
                        w.Write(bytes)
                    End If
                ElseIf IsDBNull(r(c)) Then
                    w.Write(CByte(0))
                ElseIf types(c)(0) = &H6D Then
                    w.Write(CByte(8))
                    w.Write(Convert.ToDouble(r(c)))
                ElseIf types(c)(1) = 4 Then
                    w.Write(CByte(4))
                    w.Write(CInt(r(c)))
                Else
                    w.Write(CByte(8))
                    w.Write(CLng(r(c)))
                End If
            Next
        Next
        w.Write(CByte(&HFD))
        w.Write(CUShort(&H11))
        w.Write(CUShort(&HC1))
        w.Write(CLng(rows.Count))
    End Sub

    Private Sub WriteError(w As BinaryWriter, number As Integer, message As String)
        Dim body As New MemoryStream
        Dim b As New BinaryWriter(body)
        b.Write(number)
        b.Write(New Byte() {1, 16})
        b.Write(CUShort(message.Length))
        b.Write(Encoding.Unicode.GetBytes(message))
        b.Write(New Byte() {0, 0})
        b.Write(1)
        WriteToken(w, &HAA, body.ToArray())
    End Sub

    Private Sub WriteDone(w As BinaryWriter, status As Integer, count As Long)
        w.Write(CByte(&HFD))
        w.Write(CUShort(status))
        w.Write(CUShort(0))
        w.Write(count)
    End Sub

    Private Sub WriteToken(w As BinaryWriter, token As Byte, body As Byte())
        w.Write(token)
        w.Write(CUShort(body.Length))
        w.Write(body)
    End Sub

    Private Function BVarChar(text As String) As Byte()
        Return {CByte(text.Length)}.Concat(Encoding.Unicode.GetBytes(text)).ToArray()
    End Function
End Module
