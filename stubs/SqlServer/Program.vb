' A STAND-IN FOR MICROSOFT SQL SERVER, which can't be had on this machine. It answers the managed
' SqlClient on 127.0.0.1 in TDS 7.4 (PRELOGIN without encryption, LOGIN7, SQL batches and RPC
' sp_executesql) and hands the SQL to SQLite (Database.vb), which does the real work.
' Usage: SqlServer <database file> <port> [T-SQL script ...]; the scripts run first, in order.

Module Program

    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private db As Database

    Sub Main(args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: SqlServer <database file> <port> [script.sql ...]")
            Environment.Exit(2)
        End If
        db = New Database(args(0))
        For Each script In args.Skip(2)
            db.RunScript(File.ReadAllText(script))
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(1)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(1))
        While True
            Dim client = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            worker.Start()
        End While
    End Sub

    Private Sub Serve(client As TcpClient)
        Dim packetSize = 4096
        Using client
            Dim stream = client.GetStream()
            Try
                While True
                    Dim type As Byte
                    Dim message = ReadMessage(stream, type)
                    If message Is Nothing Then Exit While
                    Dim reply As New MemoryStream
                    Select Case type
                        Case &H12
                            WritePrelogin(reply)
                        Case &H10
                            ' Any login is accepted here because neither the user name nor the
                            ' password is checked, whereas SQL Server refuses bad credentials.
                            Dim asked = BitConverter.ToInt32(message, 8)
                            If asked >= 512 Then packetSize = asked
                            WriteLogin(reply, packetSize)
                        Case &H1
                            Dim headers = BitConverter.ToInt32(message, 0)
                            Dim sql = Encoding.Unicode.GetString(message, headers, message.Length - headers)
                            Run(reply, sql, Nothing, False)
                        Case &H3
                            Dim sql As String = Nothing
                            Dim parameters = ReadRpc(message, sql)
                            Run(reply, sql, parameters, True)
                        Case Else
                            ' Message types other than those above, such as a transaction manager
                            ' request, get only a DONE token and change nothing, so no transaction
                            ' is begun, unlike on SQL Server.
                            WriteDone(reply, &HFD, If(type = &H6, &H20, 0), 0, 0)
                    End Select
                    Send(stream, reply.ToArray(), packetSize)
                End While
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ' ---- packets ----

    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim body As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadExactly(stream, header, 8) Then Return Nothing
            type = header(0)
            Dim length = header(2) * 256 + header(3)
            Dim data(length - 9) As Byte
            If Not ReadExactly(stream, data, length - 8) Then Return Nothing
            body.Write(data, 0, data.Length)
        Loop While (header(1) And 1) = 0
        Return body.ToArray()
    End Function

    Private Function ReadExactly(stream As Stream, buffer As Byte(), count As Integer) As Boolean
        Dim done = 0
        While done < count
            Dim n = stream.Read(buffer, done, count - done)
            If n <= 0 Then Return False
            done += n
        End While
        Return True
    End Function

    Private Sub Send(stream As Stream, payload As Byte(), packetSize As Integer)
        Dim offset = 0
        Dim id As Byte = 1
        Do
            Dim size = Math.Min(packetSize - 8, payload.Length - offset)
            Dim last = offset + size >= payload.Length
            Dim packet(size + 7) As Byte
            packet(0) = &H4
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And &HFF)
            packet(6) = id
            Array.Copy(payload, offset, packet, 8, size)
            stream.Write(packet, 0, packet.Length)
            offset += size
            id = CByte((id + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub

    ' ---- login ----

    Private Sub WritePrelogin(w As MemoryStream)
        ' Options VERSION, ENCRYPTION (2: not supported), INSTOPT, THREADID and MARS, then 0xFF.
        Dim data As Byte()() = {New Byte() {15, 0, 7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim offset = data.Length * 5 + 1
        For i = 0 To data.Length - 1
            w.WriteByte(CByte(i))
            w.WriteByte(CByte(offset >> 8)) : w.WriteByte(CByte(offset And &HFF))
            w.WriteByte(0) : w.WriteByte(CByte(data(i).Length))
            offset += data(i).Length
        Next
        w.WriteByte(&HFF)
        For Each d In data
            w.Write(d, 0, d.Length)
        Next
    End Sub

    Private Sub WriteLogin(w As MemoryStream, packetSize As Integer)
        ' The session always reports master as its database, whatever database the login asked
        ' for, where SQL Server would switch to the requested one or fail the login.
        WriteEnvChange(w, 1, BVarChar("master"), BVarChar("master"))
        WriteEnvChange(w, 7, New Byte() {5}.Concat(Collation).ToArray(), New Byte() {0})
        WriteEnvChange(w, 4, BVarChar(packetSize.ToString()), BVarChar("4096"))
        Dim ack As New MemoryStream
        ack.WriteByte(1)
        ack.Write(New Byte() {&H74, 0, 0, &H4}, 0, 4)
        Dim name = BVarChar("Microsoft SQL Server")
        ack.Write(name, 0, name.Length)
        ack.Write(New Byte() {15, 0, 7, &HD0}, 0, 4)
        w.WriteByte(&HAD)
        WriteUInt16(w, CInt(ack.Length))
        ack.WriteTo(w)
        WriteDone(w, &HFD, 0, 0, 0)
    End Sub

    Private Sub WriteEnvChange(w As MemoryStream, type As Byte, newValue As Byte(), oldValue As Byte())
        w.WriteByte(&HE3)
        WriteUInt16(w, 1 + newValue.Length + oldValue.Length)
        w.WriteByte(type)
        w.Write(newValue, 0, newValue.Length)
        w.Write(oldValue, 0, oldValue.Length)
    End Sub

    Private Function BVarChar(text As String) As Byte()
        Return New Byte() {CByte(text.Length)}.Concat(Encoding.Unicode.GetBytes(text)).ToArray()
    End Function

    ' ---- requests ----

    ''' <summary>Reads an RPC call of sp_executesql: its statement, then its named values.</summary>
    Private Function ReadRpc(message As Byte(), ByRef sql As String) As Dictionary(Of String, Object)
        Dim r As New BinaryReader(New MemoryStream(message), Encoding.Unicode)
        r.ReadBytes(r.ReadInt32() - 4)
        Dim nameLength = r.ReadUInt16()
        Dim procedure As String
        If nameLength = &HFFFF Then
            procedure = If(r.ReadUInt16() = 10, "sp_executesql", "?")
        Else
            procedure = New String(r.ReadChars(nameLength))
        End If
        ' Only sp_executesql is run, whereas SQL Server would run any stored procedure by name.
        If Not procedure.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then Throw New NotSupportedException("Could not find stored procedure '" & procedure & "'.")
        r.ReadUInt16()
        Dim parameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim position = 0
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name = New String(r.ReadChars(r.ReadByte()))
            Dim status = r.ReadByte()
            Dim value = ReadValue(r)
            ' The declaration list at position 1 is skipped, so values keep the type the client
            ' sent instead of being converted to the declared types as SQL Server does.
            If position = 0 Then
                sql = CStr(value)
            ElseIf position > 1 AndAlso (status And 2) = 0 Then
                ' A value sent as "default" (SqlClient does so for Nothing) is left out, so the
                ' statement fails as SQL Server's does: the parameter was not supplied.
                parameters(name) = value
            End If
            position += 1
        End While
        Return parameters
    End Function

    ''' <summary>One parameter value with its TYPE_INFO: nvarchar, int, decimal, bit, float.</summary>
    Private Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case &HE7, &HEF, &HA7, &HAF
                Dim max = r.ReadUInt16()
                r.ReadBytes(5)
                Dim bytes = If(max = &HFFFF, ReadPlp(r), ReadShortBytes(r))
                If bytes Is Nothing Then Return Nothing
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode.GetString(bytes), Encoding.Latin1.GetString(bytes))
            Case &HA5, &HAD
                Dim max = r.ReadUInt16()
                Return If(max = &HFFFF, ReadPlp(r), ReadShortBytes(r))
            Case &H26
                r.ReadByte()
                Select Case r.ReadByte()
                    Case 0 : Return Nothing
                    Case 1 : Return CLng(r.ReadByte())
                    Case 2 : Return CLng(r.ReadInt16())
                    Case 4 : Return CLng(r.ReadInt32())
                    Case Else : Return r.ReadInt64()
                End Select
            Case &H6A, &H6C
                r.ReadByte()
                r.ReadByte()
                Dim scale = r.ReadByte()
                Dim length = r.ReadByte()
                If length = 0 Then Return Nothing
                Dim positive = r.ReadByte() = 1
                Dim magnitude = r.ReadBytes(length - 1).Concat(New Byte(15) {}).Take(16).ToArray()
                Dim value As New Decimal(BitConverter.ToInt32(magnitude, 0), BitConverter.ToInt32(magnitude, 4), BitConverter.ToInt32(magnitude, 8), Not positive, scale)
                Return value
            Case &H68
                r.ReadByte()
                If r.ReadByte() = 0 Then Return Nothing
                Return r.ReadByte() <> 0
            Case &H6D
                r.ReadByte()
                Select Case r.ReadByte()
                    Case 0 : Return Nothing
                    Case 4 : Return CDbl(r.ReadSingle())
                    Case Else : Return r.ReadDouble()
                End Select
            Case Else
                ' Parameters of any other type, such as datetime or uniqueidentifier, throw here,
                ' though SQL Server accepts them.
                Throw New NotSupportedException("Parameter type 0x" & type.ToString("X2") & " is not supported.")
        End Select
    End Function

    Private Function ReadShortBytes(r As BinaryReader) As Byte()
        Dim length = r.ReadUInt16()
        If length = &HFFFF Then Return Nothing
        Return r.ReadBytes(length)
    End Function

    Private Function ReadPlp(r As BinaryReader) As Byte()
        If r.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim data As New MemoryStream
        Do
            Dim chunk = r.ReadInt32()
            If chunk = 0 Then Exit Do
            data.Write(r.ReadBytes(chunk), 0, chunk)
        Loop
        Return data.ToArray()
    End Function

    ' ---- results ----

    Private Sub Run(w As MemoryStream, sql As String, parameters As Dictionary(Of String, Object), rpc As Boolean)
        Dim results As List(Of StatementResult)
        Try
            results = db.Execute(sql, parameters)
        Catch ex As Exception
            Console.Error.WriteLine("error: " & ex.Message & " in: " & sql)
            WriteError(w, ex.Message)
            WriteDone(w, If(rpc, &HFE, &HFD), 2, 0, 0)
            Return
        End Try
        For Each result In results
            If result.Columns.Count > 0 Then
                WriteColumns(w, result.Columns)
                For Each row In result.Rows
                    w.WriteByte(&HD1)
                    For i = 0 To row.Length - 1
                        WriteCell(w, result.Columns(i), row(i))
                    Next
                Next
            End If
            WriteDone(w, If(rpc, &HFF, &HFD), &H11, If(result.Columns.Count > 0, &HC1, 0), result.RowCount)
        Next
        If rpc Then
            w.WriteByte(&H79)
            w.Write(BitConverter.GetBytes(0), 0, 4)
            WriteDone(w, &HFE, 0, 0, 0)
        Else
            WriteDone(w, &HFD, 0, 0, 0)
        End If
    End Sub

    Private Sub WriteError(w As MemoryStream, text As String)
        Dim body As New MemoryStream
        ' Every error goes out with number 50000, state 1 and severity 16, where SQL Server sends
        ' the specific number and severity of each error.
        body.Write(BitConverter.GetBytes(50000), 0, 4)
        body.WriteByte(1)
        body.WriteByte(16)
        WriteUInt16(body, text.Length)
        Dim message = Encoding.Unicode.GetBytes(text)
        body.Write(message, 0, message.Length)
        Dim server = BVarChar("127.0.0.1")
        body.Write(server, 0, server.Length)
        body.WriteByte(0)
        body.Write(BitConverter.GetBytes(1), 0, 4)
        w.WriteByte(&HAA)
        WriteUInt16(w, CInt(body.Length))
        body.WriteTo(w)
    End Sub

    Private Sub WriteDone(w As MemoryStream, token As Byte, status As Integer, command As Integer, count As Long)
        w.WriteByte(token)
        WriteUInt16(w, status)
        WriteUInt16(w, command)
        w.Write(BitConverter.GetBytes(count), 0, 8)
    End Sub

    Private Sub WriteColumns(w As MemoryStream, columns As List(Of ResultColumn))
        w.WriteByte(&H81)
        WriteUInt16(w, columns.Count)
        For Each c In columns
            w.Write(New Byte() {0, 0, 0, 0, &H9, 0}, 0, 6)
            Select Case c.Kind
                Case "nvarchar"
                    ' Every text column is announced as nvarchar(4000) whatever its declared
                    ' length, and WriteCell cuts values to 4000 characters, so longer
                    ' nvarchar(max) values come back shortened, unlike on SQL Server.
                    w.WriteByte(&HE7) : WriteUInt16(w, 8000) : w.Write(Collation, 0, 5)
                Case "varbinary"
                    w.WriteByte(&HA5) : WriteUInt16(w, &HFFFF)
                Case "decimal"
                    w.WriteByte(&H6A) : w.WriteByte(17) : w.WriteByte(c.Precision) : w.WriteByte(c.Scale)
                Case "int"
                    w.WriteByte(&H26) : w.WriteByte(4)
                Case "bigint"
                    w.WriteByte(&H26) : w.WriteByte(8)
                Case "bit"
                    w.WriteByte(&H68) : w.WriteByte(1)
                Case "float"
                    w.WriteByte(&H6D) : w.WriteByte(8)
                Case "date"
                    w.WriteByte(&H28)
            End Select
            Dim name = BVarChar(c.Name)
            w.Write(name, 0, name.Length)
        Next
    End Sub

    Private Sub WriteCell(w As MemoryStream, c As ResultColumn, value As Object)
        Dim isNull = value Is Nothing OrElse IsDBNull(value)
        Select Case c.Kind
            Case "nvarchar"
                If isNull Then WriteUInt16(w, &HFFFF) : Return
                Dim text = If(TypeOf value Is Byte(), Encoding.UTF8.GetString(CType(value, Byte())), Convert.ToString(value, CultureInfo.InvariantCulture))
                Dim bytes = Encoding.Unicode.GetBytes(Left(text, 4000))
                WriteUInt16(w, bytes.Length)
                w.Write(bytes, 0, bytes.Length)
            Case "varbinary"
                If isNull Then w.Write(BitConverter.GetBytes(&HFFFFFFFFFFFFFFFFUL), 0, 8) : Return
                Dim bytes = If(TypeOf value Is Byte(), CType(value, Byte()), Encoding.UTF8.GetBytes(CStr(value)))
                w.Write(BitConverter.GetBytes(CLng(bytes.Length)), 0, 8)
                If bytes.Length > 0 Then
                    w.Write(BitConverter.GetBytes(bytes.Length), 0, 4)
                    w.Write(bytes, 0, bytes.Length)
                End If
                w.Write(BitConverter.GetBytes(0), 0, 4)
            Case "decimal"
                If isNull Then w.WriteByte(0) : Return
                ' Math.Round rounds half to even, so 2.345 at scale 2 gives 2.34 here, whereas SQL
                ' Server's conversion rounds half away from zero to 2.35.
                Dim d = Math.Round(Convert.ToDecimal(value, CultureInfo.InvariantCulture), c.Scale)
                Dim scaled = Decimal.Truncate(Math.Abs(d) * CDec(Math.Pow(10, c.Scale)))
                Dim bits = Decimal.GetBits(scaled)
                w.WriteByte(17)
                w.WriteByte(If(d < 0, CByte(0), CByte(1)))
                For i = 0 To 2
                    w.Write(BitConverter.GetBytes(bits(i)), 0, 4)
                Next
                w.Write(BitConverter.GetBytes(0), 0, 4)
            Case "int"
                If isNull Then w.WriteByte(0) : Return
                w.WriteByte(4) : w.Write(BitConverter.GetBytes(CInt(value)), 0, 4)
            Case "bigint"
                If isNull Then w.WriteByte(0) : Return
                w.WriteByte(8) : w.Write(BitConverter.GetBytes(CLng(value)), 0, 8)
            Case "bit"
                If isNull Then w.WriteByte(0) : Return
                w.WriteByte(1) : w.WriteByte(If(Convert.ToDecimal(value, CultureInfo.InvariantCulture) <> 0, CByte(1), CByte(0)))
            Case "float"
                If isNull Then w.WriteByte(0) : Return
                w.WriteByte(8) : w.Write(BitConverter.GetBytes(CDbl(value)), 0, 8)
            Case "date"
                If isNull Then w.WriteByte(0) : Return
                Dim days = CInt((Date.ParseExact(CStr(value), "yyyy-MM-dd", CultureInfo.InvariantCulture) - New Date(1, 1, 1)).TotalDays)
                w.WriteByte(3) : w.Write(BitConverter.GetBytes(days), 0, 3)
        End Select
    End Sub

    Private Sub WriteUInt16(w As Stream, value As Integer)
        w.WriteByte(CByte(value And &HFF))
        w.WriteByte(CByte((value >> 8) And &HFF))
    End Sub

End Module
