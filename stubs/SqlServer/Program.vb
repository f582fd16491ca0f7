' Stands in for SQL Server, which can't be had here. Listens on 127.0.0.1 on the port it is given,
' creates a fresh database from the schema file, speaks the part of SQL Server's wire protocol
' (TDS 7.4) that the SqlClient of Mono uses, and runs each statement on SQLite.
' Usage: SqlServer.exe PORT SCHEMA.sql
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Microsoft.Data.Sqlite

Module Program
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private db As SqliteConnection

    Sub Main(ByVal args() As String)
        ' The database exists only in memory: each start has just the schema's empty tables, and
        ' nothing outlasts the process, unlike SQL Server, which keeps its data.
        db = New SqliteConnection("Data Source=:memory:")
        db.Open()
        Using cmd = db.CreateCommand()
            cmd.CommandText = Translate(File.ReadAllText(args(1)))
            cmd.ExecuteNonQuery()
        End Using
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    ' Only what the project's own SQL needs: no [dbo]. prefix, and the numbered column.
    Function Translate(ByVal sql As String) As String
        sql = Regex.Replace(sql, "\[dbo\]\.", "", RegexOptions.IgnoreCase)
        Return Regex.Replace(sql, "\bint\s+IDENTITY\s*\(\s*1\s*,\s*1\s*\)\s+PRIMARY\s+KEY", "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase)
    End Function

    Sub Serve(ByVal client As TcpClient)
        Using client
            Dim s As NetworkStream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim msg As Byte() = ReadMessage(s, type)
                    If msg Is Nothing Then Exit Do
                    Select Case type
                        Case &H12 : Send(s, PreLoginReply())
                        ' Any login gets a success reply whatever its user name and password,
                        ' unlike SQL Server, which checks them.
                        Case &H10 : Send(s, LoginReply())
                        Case &H1 : Send(s, Run(Encoding.Unicode.GetString(msg, SkipHeaders(msg), msg.Length - SkipHeaders(msg)), New List(Of SqliteParameter), False))
                        ' Other message types, such as an attention sent to cancel a request, get
                        ' no reply, unlike SQL Server, which answers an attention.
                        Case &H3 : Send(s, RunRpc(msg))
                    End Select
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ' A message may span packets: read until the status has bit 0x01 (last packet).
    Function ReadMessage(ByVal s As Stream, ByRef type As Byte) As Byte()
        Dim payload As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFull(s, header, 8) Then Return Nothing
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFull(s, body, body.Length) Then Return Nothing
            payload.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return payload.ToArray()
    End Function

    Function ReadFull(ByVal s As Stream, ByVal buf() As Byte, ByVal count As Integer) As Boolean
        Dim got As Integer = 0
        While got < count
            Dim n As Integer = s.Read(buf, got, count - got)
            If n = 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ' Replies are split into packets of 4,096 bytes, header included.
    Sub Send(ByVal s As Stream, ByVal data() As Byte)
        Dim pos As Integer = 0
        Dim id As Byte = 1
        Do
            Dim n As Integer = Math.Min(4088, data.Length - pos)
            Dim last As Boolean = pos + n = data.Length
            Dim header() As Byte = {4, If(last, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, id, 0}
            s.Write(header, 0, 8)
            s.Write(data, pos, n)
            pos += n
            id = (id + 1) And 255
            If last Then Exit Do
        Loop
    End Sub

    ' ALL_HEADERS starts with its own total length.
    Function SkipHeaders(ByVal msg() As Byte) As Integer
        Return BitConverter.ToInt32(msg, 0)
    End Function

    Function PreLoginReply() As Byte()
        ' VERSION at 26 (6 bytes), ENCRYPTION at 32 (not supported), INSTOPT at 33, THREADID at 34
        ' (empty), MARS at 34.
        Return New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF,
                           16, 0, 0, 0, 0, 0, 2, 0, 0}
    End Function

    Function LoginReply() As Byte()
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        Dim env As Byte() = Concat({1}, BVarchar("LordeNix"), BVarchar("master"))
        w.Write(CByte(&HE3)) : w.Write(CShort(env.Length)) : w.Write(env)
        env = Concat({7, 5}, Collation, {0})
        w.Write(CByte(&HE3)) : w.Write(CShort(env.Length)) : w.Write(env)
        Dim ack As Byte() = Concat({1, &H74, 0, 0, 4}, BVarchar("SqlServer stand-in"), {1, 0, 0, 0})
        w.Write(CByte(&HAD)) : w.Write(CShort(ack.Length)) : w.Write(ack)
        WriteDone(w, &HFD, 0, 0)
        Return ms.ToArray()
    End Function

    ' sp_executesql: the statement, the declarations, then each named value.
    Function RunRpc(ByVal msg() As Byte) As Byte()
        Dim r As New BinaryReader(New MemoryStream(msg))
        r.BaseStream.Position = SkipHeaders(msg)
        Dim nameLength As Integer = r.ReadUInt16()
        ' The procedure name or id is skipped and the first parameter is run as SQL, so every RPC
        ' is treated as sp_executesql, unlike SQL Server, which runs the named procedure.
        If nameLength = &HFFFF Then r.ReadUInt16() Else r.ReadBytes(nameLength * 2)
        r.ReadUInt16()
        Dim values As New List(Of Object)
        Dim params As New List(Of SqliteParameter)
        While r.BaseStream.Position < msg.Length
            Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte()
            Dim value As Object = ReadValue(r)
            If values.Count >= 2 Then params.Add(New SqliteParameter(name, value))
            values.Add(value)
        End While
        Return Run(values(0), params, True)
    End Function

    Function ReadValue(ByVal r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &H26
                r.ReadByte()
                Select Case r.ReadByte()
                    Case 0 : Return DBNull.Value
                    Case 1 : Return CLng(r.ReadByte())
                    Case 2 : Return CLng(r.ReadInt16())
                    Case 4 : Return CLng(r.ReadInt32())
                    Case Else : Return r.ReadInt64()
                End Select
            Case &HE7
                Dim maxLength As Integer = r.ReadUInt16()
                r.ReadBytes(5)
                If maxLength <> &HFFFF Then
                    Dim n As Integer = r.ReadUInt16()
                    If n = &HFFFF Then Return DBNull.Value
                    Return Encoding.Unicode.GetString(r.ReadBytes(n))
                End If
                If r.ReadUInt64() = ULong.MaxValue Then Return DBNull.Value
                Dim text As New MemoryStream
                Do
                    Dim chunk As Integer = r.ReadInt32()
                    If chunk = 0 Then Exit Do
                    text.Write(r.ReadBytes(chunk), 0, chunk)
                Loop
                Return Encoding.Unicode.GetString(text.ToArray())
            Case Else
                ' Only INTN and NVARCHAR parameters are read here. Other types, which SQL Server
                ' accepts, throw.
                Throw New NotSupportedException("parameter type 0x" & Hex(type))
        End Select
    End Function

    ' Runs the statements to their end and buffers every row before replying.
    Function Run(ByVal sql As String, ByVal params As List(Of SqliteParameter), ByVal inRpc As Boolean) As Byte()
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        Dim doneToken As Byte = If(inRpc, &HFF, &HFD)
        Dim more As Short = If(inRpc, 1, 0)
        Try
            Dim results As New List(Of (Tokens As Byte(), Rows As Integer))
            Dim affected As Integer
            ' Statements from all connections run one at a time on the single shared connection,
            ' whereas SQL Server runs sessions concurrently.
            SyncLock db
                Using cmd = db.CreateCommand()
                    cmd.CommandText = Translate(sql)
                    cmd.Parameters.AddRange(params)
                    Using reader = cmd.ExecuteReader()
                        Do
                            If reader.FieldCount > 0 Then results.Add(ResultSet(reader))
                        Loop While reader.NextResult()
                        affected = reader.RecordsAffected
                    End Using
                End Using
            End SyncLock
            For i As Integer = 0 To results.Count - 1
                w.Write(results(i).Tokens)
                WriteDone(w, doneToken, &H10 Or If(i < results.Count - 1, 1, more), results(i).Rows)
            Next
            If results.Count = 0 Then WriteDone(w, doneToken, &H10 Or more, Math.Max(affected, 0))
        Catch ex As Exception
            Dim msgText As String = ex.Message
            ' Every failure is reported with the fixed error number 50000 and SQLite's message,
            ' not the number SQL Server would give for that error.
            Dim err As Byte() = Concat(BitConverter.GetBytes(50000), {1, 16}, BitConverter.GetBytes(CShort(msgText.Length)),
                                       Encoding.Unicode.GetBytes(msgText), BVarchar("SqlServer stand-in"), BVarchar(""), BitConverter.GetBytes(1))
            w.Write(CByte(&HAA)) : w.Write(CShort(err.Length)) : w.Write(err)
            WriteDone(w, doneToken, 2 Or more, 0)
        End Try
        If inRpc Then
            w.Write(CByte(&H79)) : w.Write(0)
            WriteDone(w, &HFE, 0, 0)
        End If
        Return ms.ToArray()
    End Function

    ' Column types come from the values (integers that fit in int, other integers, floats, text);
    ' a column with no value takes its declared type, else int.
    Function ResultSet(ByVal reader As SqliteDataReader) As (Tokens As Byte(), Rows As Integer)
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim row(reader.FieldCount - 1) As Object
            reader.GetValues(row)
            rows.Add(row)
        End While
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        w.Write(CByte(&H81)) : w.Write(CShort(reader.FieldCount))
        Dim kinds(reader.FieldCount - 1) As Char
        For c As Integer = 0 To reader.FieldCount - 1
            kinds(c) = ColumnKind(reader, rows, c)
            w.Write(0) : w.Write(CShort(9))
            Select Case kinds(c)
                Case "I"c : w.Write(New Byte() {&H26, 4})
                Case "L"c : w.Write(New Byte() {&H26, 8})
                Case "F"c : w.Write(New Byte() {&H6D, 8})
                Case Else : w.Write(New Byte() {&HE7, &HFF, &HFF}) : w.Write(Collation)
            End Select
            w.Write(BVarchar(reader.GetName(c)))
        Next
        For Each row As Object() In rows
            w.Write(CByte(&HD1))
            For c As Integer = 0 To row.Length - 1
                WriteValue(w, kinds(c), row(c))
            Next
        Next
        Return (ms.ToArray(), rows.Count)
    End Function

    Function ColumnKind(ByVal reader As SqliteDataReader, ByVal rows As List(Of Object()), ByVal c As Integer) As Char
        Dim kind As Char = Nothing
        For Each row As Object() In rows
            Dim v As Object = row(c)
            If IsDBNull(v) Then Continue For
            Dim k As Char = If(TypeOf v Is Long, If(CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue, "I"c, "L"c), If(TypeOf v Is Double, "F"c, "S"c))
            If kind = Nothing OrElse kind = k Then
                kind = k
            ElseIf "IL".Contains(kind) AndAlso "IL".Contains(k) Then
                kind = "L"c
            Else
                kind = "S"c
            End If
        Next
        If kind <> Nothing Then Return kind
        Dim declared As String = ""
        Try
            declared = reader.GetDataTypeName(c).ToUpperInvariant()
        Catch ex As Exception
        End Try
        If declared.Contains("CHAR") OrElse declared.Contains("TEXT") Then Return "S"c
        If declared.Contains("REAL") OrElse declared.Contains("FLOA") OrElse declared.Contains("DOUB") Then Return "F"c
        Return "I"c
    End Function

    Sub WriteValue(ByVal w As BinaryWriter, ByVal kind As Char, ByVal v As Object)
        If IsDBNull(v) Then
            If kind = "S"c Then w.Write(ULong.MaxValue) Else w.Write(CByte(0))
            Return
        End If
        Select Case kind
            Case "I"c : w.Write(CByte(4)) : w.Write(CInt(v))
            Case "L"c : w.Write(CByte(8)) : w.Write(CLng(v))
            Case "F"c : w.Write(CByte(8)) : w.Write(CDbl(v))
            Case Else
                Dim bytes As Byte() = Encoding.Unicode.GetBytes(v.ToString)
                w.Write(CULng(bytes.Length))
                If bytes.Length > 0 Then w.Write(bytes.Length) : w.Write(bytes)
                w.Write(0)
        End Select
    End Sub

    Sub WriteDone(ByVal w As BinaryWriter, ByVal token As Byte, ByVal status As Short, ByVal count As Long)
        w.Write(token) : w.Write(status) : w.Write(CShort(0)) : w.Write(count)
    End Sub

    Function BVarchar(ByVal s As String) As Byte()
        Return Concat({CByte(s.Length)}, Encoding.Unicode.GetBytes(s))
    End Function

    Function Concat(ByVal ParamArray parts()() As Byte) As Byte()
        Return parts.SelectMany(Function(p) p).ToArray()
    End Function
End Module
