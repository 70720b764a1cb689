' SQL Server stand-in (SQL Server can't be had here): a small TDS server on 127.0.0.1 for the tests
' and the example. It accepts any login and hands each statement it receives to SQLite.
'   SqlServerStandIn <port> <SQLite database file> <schema file>
' A database file that does not exist yet is made from the schema file (T-SQL), with each IDENTITY key
' turned into SQLite's INTEGER PRIMARY KEY. SQL batches and sp_executesql calls are run as they come;
' SQLite takes the @Name parameters as they are.
Module Program

    Private Const PacketSize As Integer = 4096
    ' Latin1_General_CI_AS (code page 1252): SqlClient needs a collation before it sends a varchar.
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    ' One connection to SQLite serves every client, one statement at a time.
    Private Database As SqliteConnection

    Sub Main(args As String())
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim isNew As Boolean = Not File.Exists(args(1))
        Database = New SqliteConnection("Data Source=" & args(1))
        Database.Open()
        If isNew Then
            Using command As SqliteCommand = Database.CreateCommand()
                command.CommandText = Regex.Replace(File.ReadAllText(args(2)), "\w+\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)(\s+NOT\s+NULL)?\s+PRIMARY\s+KEY", "INTEGER PRIMARY KEY", RegexOptions.IgnoreCase)
                command.ExecuteNonQuery()
            End Using
        End If

        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Console.WriteLine("Listening on 127.0.0.1:" & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim message As Byte() = ReadMessage(stream, type)
                    Select Case type
                        Case &H12
                            Send(stream, Prelogin())
                        Case &H10
                            Send(stream, Login())
                        Case &H1
                            ' SQL batch: ALL_HEADERS, whose first DWORD is its own length, then the text.
                            Dim headers As Integer = BitConverter.ToInt32(message, 0)
                            Dim sql As String = Encoding.Unicode.GetString(message, headers, message.Length - headers)
                            Send(stream, Reply(False, Function(w) Execute(w, sql, New List(Of SqliteParameter), False)))
                        Case &H3
                            Send(stream, Reply(True, Function(w) Rpc(w, message)))
                    End Select
                Loop
            Catch ex As IOException
                ' The client has gone.
            End Try
        End Using
    End Sub

    ' A message may span several packets; the last one has bit 0x01 of its status set.
    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            stream.ReadExactly(header)
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            stream.ReadExactly(body)
            message.Write(body)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Sub Send(stream As Stream, payload As Byte())
        Dim offset As Integer = 0
        Dim packetId As Integer = 1
        Do
            Dim size As Integer = Math.Min(PacketSize - 8, payload.Length - offset)
            Dim last As Boolean = offset + size = payload.Length
            stream.Write(New Byte() {4, If(last, 1, 0), (size + 8) >> 8, (size + 8) And &HFF, 0, 0, packetId And &HFF, 0})
            stream.Write(payload, offset, size)
            offset += size
            packetId += 1
        Loop Until offset = payload.Length
    End Sub

    ' Options VERSION, ENCRYPTION (2: not supported, so the login comes in the clear), INSTOPT,
    ' THREADID and MARS, each as token, offset and length, then their data.
    Private Function Prelogin() As Byte()
        Dim data As Byte()() = {New Byte() {15, 0, 7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim output As New MemoryStream()
        Dim offset As Integer = data.Length * 5 + 1
        For i = 0 To data.Length - 1
            output.Write(New Byte() {i, 0, offset, 0, data(i).Length})
            offset += data(i).Length
        Next
        output.WriteByte(&HFF)
        For Each item As Byte() In data
            output.Write(item)
        Next
        Return output.ToArray()
    End Function

    Private Function Login() As Byte()
        Dim output As New MemoryStream()
        Dim w As New BinaryWriter(output)
        WriteToken(w, &HE3, Sub(b)
                                b.Write(CByte(1))
                                WriteBVarChar(b, "contacts")
                                WriteBVarChar(b, "master")
                            End Sub)
        WriteToken(w, &HE3, Sub(b)
                                b.Write(CByte(7))
                                b.Write(CByte(Collation.Length))
                                b.Write(Collation)
                                b.Write(CByte(0))
                            End Sub)
        WriteToken(w, &HAD, Sub(b)
                                b.Write(CByte(1))
                                b.Write(New Byte() {&H74, 0, 0, 4})
                                WriteBVarChar(b, "SqlServerStandIn")
                                b.Write(New Byte() {15, 0, 7, &HD0})
                            End Sub)
        WriteToken(w, &HE3, Sub(b)
                                b.Write(CByte(4))
                                WriteBVarChar(b, PacketSize.ToString())
                                WriteBVarChar(b, PacketSize.ToString())
                            End Sub)
        WriteDone(w, &HFD, 0, 0)
        Return output.ToArray()
    End Function

    ' RPC: ALL_HEADERS, proc id 10 (sp_executesql), option flags, then the parameters: the statement,
    ' its declarations, then the values.
    Private Function Rpc(w As BinaryWriter, message As Byte()) As Integer
        Dim r As New BinaryReader(New MemoryStream(message))
        r.BaseStream.Position = r.ReadInt32()
        If r.ReadUInt16() <> &HFFFF OrElse r.ReadUInt16() <> 10 Then
            Throw New NotSupportedException("This stand-in runs sp_executesql only.")
        End If
        r.ReadUInt16()

        Dim statement As String = Nothing
        Dim parameters As New List(Of SqliteParameter)
        Dim index As Integer = 0
        While r.BaseStream.Position < message.Length
            Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte()
            Dim value As Object = ReadValue(r)
            If index = 0 Then
                statement = value
            ElseIf index >= 2 Then
                parameters.Add(New SqliteParameter(name, If(value, DBNull.Value)))
            End If
            index += 1
        End While
        Return Execute(w, statement, parameters, True)
    End Function

    ' One parameter's TYPE_INFO and value; Nothing stands for NULL.
    Private Function ReadValue(r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &HE7, &HA7
                Dim maxLength As Integer = r.ReadUInt16()
                r.ReadBytes(Collation.Length)
                Dim bytes As Byte()
                If maxLength = &HFFFF Then
                    ' PLP: the total length (all ones for NULL), then chunks until one of length 0.
                    If r.ReadUInt64() = ULong.MaxValue Then Return Nothing
                    Dim data As New MemoryStream()
                    Dim chunk As Integer = r.ReadInt32()
                    While chunk > 0
                        data.Write(r.ReadBytes(chunk))
                        chunk = r.ReadInt32()
                    End While
                    bytes = data.ToArray()
                Else
                    Dim length As Integer = r.ReadUInt16()
                    If length = &HFFFF Then Return Nothing
                    bytes = r.ReadBytes(length)
                End If
                Return If(type = &HE7, Encoding.Unicode, Encoding.GetEncoding(1252)).GetString(bytes)
            Case &H68, &H26, &H6F
                r.ReadByte()
                Dim length As Integer = r.ReadByte()
                If length = 0 Then Return Nothing
                Dim bytes As Byte() = r.ReadBytes(length)
                If type = &H6F Then
                    ' Days since 1900-01-01, then the time of day in 1/300 s.
                    Dim time As DateTime = New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(bytes, 0)).AddMilliseconds(BitConverter.ToUInt32(bytes, 4) * 10.0 / 3)
                    Return time.ToString("yyyy-MM-dd HH:mm:ss.fff")
                End If
                Select Case length
                    Case 8
                        Return BitConverter.ToInt64(bytes, 0)
                    Case 4
                        Return BitConverter.ToInt32(bytes, 0)
                    Case 2
                        Return BitConverter.ToInt16(bytes, 0)
                    Case Else
                        Return bytes(0)
                End Select
        End Select
        Throw New NotSupportedException("This stand-in takes no parameter of type 0x" & type.ToString("X2") & ".")
    End Function

    ' Runs the statements on SQLite and writes each result set; returns the rows that they changed,
    ' or -1 when none changes any.
    Private Function Execute(w As BinaryWriter, sql As String, parameters As List(Of SqliteParameter), rpc As Boolean) As Integer
        SyncLock Database
            Using command As SqliteCommand = Database.CreateCommand()
                command.CommandText = sql
                command.Parameters.AddRange(parameters)
                Using reader As SqliteDataReader = command.ExecuteReader()
                    Do
                        If reader.FieldCount > 0 Then
                            WriteDone(w, If(rpc, &HFF, &HFD), &H11, WriteResult(w, reader))
                        End If
                    Loop While reader.NextResult()
                    Return reader.RecordsAffected
                End Using
            End Using
        End SyncLock
    End Function

    ' Ends a batch with DONE, or an RPC with DONEINPROC, RETURNSTATUS and DONEPROC. A failure goes
    ' back as an ERROR token, so that SqlClient throws a SqlException.
    Private Function Reply(rpc As Boolean, run As Func(Of BinaryWriter, Integer)) As Byte()
        Dim output As New MemoryStream()
        Dim w As New BinaryWriter(output)
        Dim affected As Integer = -1
        Dim failure As String = Nothing
        Try
            affected = run(w)
        Catch ex As Exception
            failure = ex.Message
            WriteToken(w, &HAA, Sub(b)
                                    b.Write(50000)
                                    b.Write(CByte(1))
                                    b.Write(CByte(16))
                                    b.Write(CUShort(failure.Length))
                                    b.Write(Encoding.Unicode.GetBytes(failure))
                                    WriteBVarChar(b, "SqlServerStandIn")
                                    WriteBVarChar(b, "")
                                    b.Write(1)
                                End Sub)
        End Try

        Dim status As Integer = If(failure IsNot Nothing, &H2, If(affected >= 0, &H10, 0))
        If rpc Then
            If affected >= 0 Then WriteDone(w, &HFF, &H11, affected)
            w.Write(CByte(&H79))
            w.Write(0)
            WriteDone(w, &HFE, status And &H2, 0)
        Else
            WriteDone(w, &HFD, status, Math.Max(affected, 0))
        End If
        Return output.ToArray()
    End Function

    ' COLMETADATA and a ROW for each row. A column whose values are all whole numbers goes as INTN,
    ' all reals as FLTN, and anything else as NVARCHAR(MAX). Returns the number of rows.
    Private Function WriteResult(w As BinaryWriter, reader As SqliteDataReader) As Integer
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim values(reader.FieldCount - 1) As Object
            reader.GetValues(values)
            rows.Add(values)
        End While

        Dim types(reader.FieldCount - 1) As Byte
        w.Write(CByte(&H81))
        w.Write(CUShort(reader.FieldCount))
        For i = 0 To reader.FieldCount - 1
            Dim column As Integer = i
            Dim values = rows.Select(Function(row) row(column)).Where(Function(value) value IsNot DBNull.Value).ToList()
            types(i) = &HE7
            If values.Count > 0 AndAlso values.All(Function(value) TypeOf value Is Long) Then types(i) = &H26
            If values.Count > 0 AndAlso values.All(Function(value) TypeOf value Is Double) Then types(i) = &H6D
            w.Write(0)
            w.Write(CUShort(1))
            w.Write(types(i))
            If types(i) = &HE7 Then
                w.Write(CUShort(&HFFFF))
                w.Write(Collation)
            Else
                w.Write(CByte(8))
            End If
            WriteBVarChar(w, reader.GetName(i))
        Next

        For Each row As Object() In rows
            w.Write(CByte(&HD1))
            For i = 0 To row.Length - 1
                If types(i) = &HE7 Then
                    If row(i) Is DBNull.Value Then
                        w.Write(ULong.MaxValue)
                    Else
                        Dim text As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(row(i), Globalization.CultureInfo.InvariantCulture))
                        w.Write(CULng(text.Length))
                        If text.Length > 0 Then
                            w.Write(text.Length)
                            w.Write(text)
                        End If
                        w.Write(0)
                    End If
                ElseIf row(i) Is DBNull.Value Then
                    w.Write(CByte(0))
                Else
                    w.Write(CByte(8))
                    If types(i) = &H26 Then w.Write(CLng(row(i))) Else w.Write(CDbl(row(i)))
                End If
            Next
        Next
        Return rows.Count
    End Function

    Private Sub WriteDone(w As BinaryWriter, token As Byte, status As Integer, count As Long)
        w.Write(token)
        w.Write(CUShort(status))
        w.Write(CUShort(0))
        w.Write(CULng(count))
    End Sub

    ' A token whose body comes after its own length in two bytes.
    Private Sub WriteToken(w As BinaryWriter, token As Byte, body As Action(Of BinaryWriter))
        Dim inner As New MemoryStream()
        body(New BinaryWriter(inner))
        w.Write(token)
        w.Write(CUShort(inner.Length))
        w.Write(inner.ToArray())
    End Sub

    ' B_VARCHAR: the length in characters in one byte, then UTF-16.
    Private Sub WriteBVarChar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

End Module
