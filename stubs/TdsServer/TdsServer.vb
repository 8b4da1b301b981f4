' Stand-in for the SQL Server databases the full sync reads (update server, hardware manager, scanner,
' monitor): a small TDS server for Mono's System.Data.SqlClient (the managed client, TDS 7.4 without
' encryption). It answers PRELOGIN, checks the LOGIN7 user and password against its own settings and
' runs each SQL batch against a PostgreSQL database, returning the rows (COLMETADATA/ROW/DONE) with
' their types, or an ERROR token that the client raises as SqlException.
' Settings (environment variables):
'   TDS_PORT      port on 127.0.0.1 (default 1433)
'   TDS_USER      login user the clients must give (default sync)
'   TDS_PASSWORD  its password (default sync)
'   TDS_PG        Npgsql connection string without Database (default Host=localhost;Port=5432;Username=sync;Password=sync)
' The database named by the client (Database= / Initial Catalog) is the PostgreSQL database of the same
' name in lower case; its search path is dbo, public, so dbo.devices and Scan both resolve there.
Imports Npgsql

Module TdsServer

    Private User As String = Setting("TDS_USER", "sync")
    Private Password As String = Setting("TDS_PASSWORD", "sync")
    Private PgString As String = Setting("TDS_PG", "Host=localhost;Port=5432;Username=sync;Password=sync")

    Private Function Setting(ByVal name As String, ByVal fallback As String) As String
        Dim value As String = Environment.GetEnvironmentVariable(name)
        If String.IsNullOrEmpty(value) Then Return fallback
        Return value
    End Function

    Sub Main()
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(Setting("TDS_PORT", "1433")))
        listener.Start()
        Console.WriteLine("TDS stand-in listening on " & listener.LocalEndpoint.ToString())
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Thread(AddressOf Serve)
            t.IsBackground = True
            t.Start(client)
        Loop
    End Sub

    ' One client connection: PRELOGIN, LOGIN7, then SQL batches until the client closes.
    Private Sub Serve(ByVal state As Object)
        Dim client As TcpClient = state
        Dim s As New Session
        s.Stream = client.GetStream()
        Try
            Dim msgtype As Integer
            Dim payload As Byte() = ReadMessage(s.Stream, msgtype)
            Do While payload IsNot Nothing
                Select Case msgtype
                    Case &H12 : s.Send(PreloginReply())
                    Case &H10 : If Not Login(s, payload) Then Exit Do
                    Case &H1 : s.Send(RunBatch(s, payload))
                    Case &H6 : s.Send(Done(&H20, 0, 0))
                    ' Any other message type, such as an RPC request (type 3), gets an error and
                    ' ends the connection. SQL Server answers RPC requests, and SqlClient sends
                    ' commands that have parameters as RPC, so such commands fail here.
                    Case Else : s.Send(Cat(ErrorToken(0, 20, "Unsupported TDS message type " & msgtype), Done(2, 0, 0))) : Exit Do
                End Select
                payload = ReadMessage(s.Stream, msgtype)
            Loop
        Catch ex As Exception
            Console.WriteLine("connection ended: " & ex.Message)
        End Try
        If s.Pg IsNot Nothing Then s.Pg.Dispose()
        client.Close()
    End Sub

    Private Class Session
        Public Stream As NetworkStream
        Public Pg As NpgsqlConnection
        Public PacketSize As Integer = 4096
        Public Version As Byte() = {&H74, 0, 0, 4}

        ' Sends a token stream as type 4 (tabular result) packets of at most PacketSize bytes.
        Public Sub Send(ByVal data As MemoryStream)
            Dim bytes As Byte() = data.ToArray()
            Dim pos As Integer = 0
            Dim id As Integer = 1
            Do
                Dim n As Integer = Math.Min(PacketSize - 8, bytes.Length - pos)
                Dim last As Boolean = (pos + n >= bytes.Length)
                Dim header As Byte() = {4, If(last, 1, 0), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, CByte(id And 255), 0}
                Stream.Write(header, 0, 8)
                Stream.Write(bytes, pos, n)
                pos += n
                id += 1
                If last Then Exit Do
            Loop
            Stream.Flush()
        End Sub
    End Class

    ' Reads the packets of one message; returns its payload (Nothing when the client has closed).
    Private Function ReadMessage(ByVal stream As NetworkStream, ByRef msgtype As Integer) As Byte()
        Dim message As New MemoryStream
        Do
            Dim header As Byte() = ReadExactly(stream, 8)
            If header Is Nothing Then Return Nothing
            msgtype = header(0)
            Dim length As Integer = (CInt(header(2)) << 8) Or header(3)
            Dim body As Byte() = ReadExactly(stream, length - 8)
            If body Is Nothing Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadExactly(ByVal stream As NetworkStream, ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim got As Integer = 0
        While got < count
            Dim n As Integer = stream.Read(buffer, got, count - got)
            If n <= 0 Then Return Nothing
            got += n
        End While
        Return buffer
    End Function

    ' PRELOGIN answer: version 11.0, encryption not supported, default instance, no MARS.
    Private Function PreloginReply() As MemoryStream
        Dim m As New MemoryStream
        Dim options As Byte()() = {New Byte() {11, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0}}
        Dim tokens As Byte() = {0, 1, 2, 4}
        Dim offset As Integer = tokens.Length * 5 + 1
        For i As Integer = 0 To tokens.Length - 1
            m.Write(New Byte() {tokens(i), 0, CByte(offset), 0, CByte(options(i).Length)}, 0, 5)
            offset += options(i).Length
        Next
        m.WriteByte(&HFF)
        For Each o As Byte() In options
            m.Write(o, 0, o.Length)
        Next
        Return m
    End Function

    ' LOGIN7: checks user and password, opens the PostgreSQL database named by the client.
    Private Function Login(ByVal s As Session, ByVal p As Byte()) As Boolean
        s.Version = New Byte() {p(7), p(6), p(5), p(4)}
        s.PacketSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(p, 8)))
        Dim username As String = LoginString(p, 40)
        Dim pwbytes As Byte() = New Byte(BitConverter.ToUInt16(p, 46) * 2 - 1) {}
        Array.Copy(p, BitConverter.ToUInt16(p, 44), pwbytes, 0, pwbytes.Length)
        For i As Integer = 0 To pwbytes.Length - 1
            Dim b As Integer = pwbytes(i) Xor &HA5
            pwbytes(i) = CByte(((b << 4) And &HF0) Or (b >> 4))
        Next
        Dim database As String = LoginString(p, 68)
        If username <> User Or Encoding.Unicode.GetString(pwbytes) <> Password Then
            s.Send(Cat(ErrorToken(18456, 14, "Login failed for user '" & username & "'."), Done(2, 0, 0)))
            Return False
        End If
        Try
            s.Pg = New NpgsqlConnection(PgString & ";Database=" & database.ToLower() & ";Search Path=dbo,public;Pooling=false")
            s.Pg.Open()
        Catch ex As Exception
            s.Send(Cat(ErrorToken(4060, 11, "Cannot open database """ & database & """ requested by the login. " & ex.Message), Done(2, 0, 0)))
            Return False
        End Try
        Dim m As New MemoryStream
        EnvChange(m, 1, BVarchar(database))
        EnvChange(m, 7, New Byte() {5, 9, 4, &HD0, 0, &H34})
        Dim ack As New MemoryStream
        ack.WriteByte(1)
        ack.Write(s.Version, 0, 4)
        Dim name As Byte() = BVarchar("TdsServer")
        ack.Write(name, 0, name.Length)
        ack.Write(New Byte() {11, 0, 0, 0}, 0, 4)
        m.WriteByte(&HAD)
        WriteUShort(m, ack.Length)
        ack.WriteTo(m)
        EnvChange(m, 4, BVarchar(s.PacketSize.ToString()))
        Cat(m, Done(0, 0, 0))
        s.Send(m)
        Return True
    End Function

    Private Function LoginString(ByVal p As Byte(), ByVal at As Integer) As String
        Return Encoding.Unicode.GetString(p, BitConverter.ToUInt16(p, at), BitConverter.ToUInt16(p, at + 2) * 2)
    End Function

    ' SQL batch: skips ALL_HEADERS, runs the text on PostgreSQL, returns every result set.
    Private Function RunBatch(ByVal s As Session, ByVal p As Byte()) As MemoryStream
        Dim start As Integer = BitConverter.ToInt32(p, 0)
        If start < 4 Or start > p.Length Then start = 0
        ' The batch text goes to PostgreSQL unchanged, with no translation from T-SQL, so only
        ' statements PostgreSQL accepts will run, where SQL Server runs T-SQL.
        Dim sql As String = Encoding.Unicode.GetString(p, start, p.Length - start)
        Dim m As New MemoryStream
        Try
            Using cmd As New NpgsqlCommand(sql, s.Pg)
                Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                    Dim more As Boolean = True
                    Do While more
                        Dim count As Long = 0
                        If reader.FieldCount > 0 Then
                            count = WriteResult(m, reader)
                        Else
                            count = Math.Max(reader.RecordsAffected, 0)
                        End If
                        more = reader.NextResult()
                        Cat(m, Done(If(more, &H11, &H10), &HC1, count))
                    Loop
                End Using
            End Using
        Catch ex As Exception
            ' Any PostgreSQL failure becomes error 50000 at severity 16 and replaces the result
            ' sets already built in m, whereas SQL Server reports its own error number.
            m = Cat(ErrorToken(50000, 16, ex.Message), Done(2, &HC1, 0))
        End Try
        Return m
    End Function

    ' COLMETADATA and ROW tokens of one result set; returns the row count.
    Private Function WriteResult(ByVal m As MemoryStream, ByVal reader As NpgsqlDataReader) As Long
        Dim n As Integer = reader.FieldCount
        Dim types(n - 1) As Type
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim row(n - 1) As Object
            reader.GetValues(row)
            rows.Add(row)
        End While
        Dim longtext(n - 1) As Boolean
        For i As Integer = 0 To n - 1
            types(i) = reader.GetFieldType(i)
            For Each row As Object() In rows
                If Not IsDBNull(row(i)) AndAlso Text(row(i)).Length > 4000 Then longtext(i) = True
            Next
        Next
        m.WriteByte(&H81)
        WriteUShort(m, n)
        For i As Integer = 0 To n - 1
            ' Every column is declared nullable (flags 1) with user type 0, whatever PostgreSQL
            ' knows of it, while SQL Server reports each column's real nullability.
            m.Write(New Byte() {0, 0, 0, 0, 1, 0}, 0, 6)
            Select Case Type.GetTypeCode(types(i))
                Case TypeCode.Boolean : m.Write(New Byte() {&H68, 1}, 0, 2)
                Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64
                    m.Write(New Byte() {&H26, IntSize(types(i))}, 0, 2)
                ' Single, Double and Decimal all go out as an 8-byte float, so decimal values keep
                ' no scale and can lose precision, unlike SQL Server's decimal type.
                Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal : m.Write(New Byte() {&H6D, 8}, 0, 2)
                Case TypeCode.DateTime : m.Write(New Byte() {&H6F, 8}, 0, 2)
                Case Else
                    ' Every other type, including GUIDs and arrays, is sent as nvarchar holding
                    ' its invariant text, with arrays joined by commas, where SQL Server would
                    ' send uniqueidentifier or its other native types.
                    m.WriteByte(&HE7)
                    WriteUShort(m, If(longtext(i), &HFFFF, 8000))
                    m.Write(New Byte() {9, 4, &HD0, 0, &H34}, 0, 5)
            End Select
            Dim name As Byte() = BVarchar(reader.GetName(i))
            m.Write(name, 0, name.Length)
        Next
        For Each row As Object() In rows
            m.WriteByte(&HD1)
            For i As Integer = 0 To n - 1
                WriteValue(m, types(i), row(i), longtext(i))
            Next
        Next
        Return rows.Count
    End Function

    Private Function IntSize(ByVal t As Type) As Byte
        Select Case Type.GetTypeCode(t)
            Case TypeCode.Byte : Return 1
            Case TypeCode.Int16 : Return 2
            Case TypeCode.Int32 : Return 4
        End Select
        Return 8
    End Function

    Private Function Text(ByVal value As Object) As String
        If TypeOf value Is Array AndAlso Not TypeOf value Is Byte() Then Return String.Join(",", CType(value, Array).Cast(Of Object)())
        Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
    End Function

    ' One value in the form its COLMETADATA type gives it (length-prefixed; length 0 / FFFF for NULL).
    Private Sub WriteValue(ByVal m As MemoryStream, ByVal t As Type, ByVal value As Object, ByVal longtext As Boolean)
        Dim isnull As Boolean = IsDBNull(value)
        Dim bytes As Byte()
        Select Case Type.GetTypeCode(t)
            Case TypeCode.Boolean
                bytes = If(isnull, New Byte() {}, New Byte() {If(CBool(value), 1, 0)})
            Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64
                bytes = If(isnull, New Byte() {}, BitConverter.GetBytes(CLng(value)).Take(IntSize(t)).ToArray())
            Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                bytes = If(isnull, New Byte() {}, BitConverter.GetBytes(CDbl(value)))
            Case TypeCode.DateTime
                If isnull Then
                    bytes = New Byte() {}
                Else
                    Dim d As DateTime = value
                    Dim ticks As Long = Math.Min(CLng(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)), 25919999)
                    bytes = BitConverter.GetBytes(CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays)).Concat(BitConverter.GetBytes(CInt(ticks))).ToArray()
                End If
            Case Else
                If longtext Then
                    ' PLP: total length, one chunk, terminator
                    If isnull Then
                        m.Write(BitConverter.GetBytes(-1L), 0, 8)
                        Return
                    End If
                    bytes = Encoding.Unicode.GetBytes(Text(value))
                    m.Write(BitConverter.GetBytes(CLng(bytes.Length)), 0, 8)
                    If bytes.Length > 0 Then
                        m.Write(BitConverter.GetBytes(bytes.Length), 0, 4)
                        m.Write(bytes, 0, bytes.Length)
                    End If
                    m.Write(BitConverter.GetBytes(0), 0, 4)
                    Return
                End If
                If isnull Then
                    WriteUShort(m, &HFFFF)
                    Return
                End If
                bytes = Encoding.Unicode.GetBytes(Text(value))
                WriteUShort(m, bytes.Length)
                m.Write(bytes, 0, bytes.Length)
                Return
        End Select
        m.WriteByte(CByte(bytes.Length))
        m.Write(bytes, 0, bytes.Length)
    End Sub

    Private Function ErrorToken(ByVal number As Integer, ByVal severity As Byte, ByVal message As String) As MemoryStream
        Dim body As New MemoryStream
        body.Write(BitConverter.GetBytes(number), 0, 4)
        body.WriteByte(1)
        body.WriteByte(severity)
        Dim msg As Byte() = Encoding.Unicode.GetBytes(message)
        WriteUShort(body, message.Length)
        body.Write(msg, 0, msg.Length)
        Dim server As Byte() = BVarchar("TdsServer")
        body.Write(server, 0, server.Length)
        body.WriteByte(0)
        body.Write(BitConverter.GetBytes(1), 0, 4)
        Dim m As New MemoryStream
        m.WriteByte(&HAA)
        WriteUShort(m, body.Length)
        body.WriteTo(m)
        Return m
    End Function

    Private Function Done(ByVal status As Integer, ByVal curcmd As Integer, ByVal count As Long) As MemoryStream
        Dim m As New MemoryStream
        m.WriteByte(&HFD)
        WriteUShort(m, status)
        WriteUShort(m, curcmd)
        m.Write(BitConverter.GetBytes(count), 0, 8)
        Return m
    End Function

    Private Sub EnvChange(ByVal m As MemoryStream, ByVal kind As Byte, ByVal newvalue As Byte())
        m.WriteByte(&HE3)
        WriteUShort(m, newvalue.Length + 2)
        m.WriteByte(kind)
        m.Write(newvalue, 0, newvalue.Length)
        m.WriteByte(0)
    End Sub

    Private Function BVarchar(ByVal value As String) As Byte()
        Return New Byte() {CByte(value.Length)}.Concat(Encoding.Unicode.GetBytes(value)).ToArray()
    End Function

    Private Sub WriteUShort(ByVal m As MemoryStream, ByVal value As Integer)
        m.WriteByte(CByte(value And 255))
        m.WriteByte(CByte((value >> 8) And 255))
    End Sub

    Private Function Cat(ByVal m As MemoryStream, ByVal more As MemoryStream) As MemoryStream
        more.WriteTo(m)
        Return m
    End Function

End Module
