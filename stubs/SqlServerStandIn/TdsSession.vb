' A stand-in for Microsoft SQL Server, not the real server: one client's TDS session. It answers
' pre-login without encryption, takes any login, runs SQL batches and sp_executesql calls on the
' session's TSqlEngine and sends back COLMETADATA/ROW/DONE and ERROR tokens.

Friend Class TdsSession

    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly server As StandInServer
    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private packetSize As Integer = 4096
    Private loginDb As String = "master"
    Private engine As TSqlEngine

    Public Sub New(server As StandInServer, client As TcpClient)
        Me.server = server
        Me.client = client
        stream = client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Dim type, status As Byte
            Do
                Dim msg As Byte() = ReadMessage(type, status)
                If msg Is Nothing Then Exit Do
                ' Status 0x08 or 0x10 asks for the connection to be reset, as the pool does.
                If (status And &H18) <> 0 AndAlso engine IsNot Nothing Then engine.Open(loginDb)
                Try
                    Select Case type
                        Case &H12 : SendPreLogin()
                        Case &H10 : Login(msg)
                        Case 1
                            Dim skip As Integer = BitConverter.ToInt32(msg, 0)
                            RunBatch(Encoding.Unicode.GetString(msg, skip, msg.Length - skip), Nothing, False)
                        Case 3 : RunRpc(msg)
                        Case 6
                            ' Attention: the request it cancels has already been answered.
                            Dim w As New TokenWriter
                            w.Done(&HFD, &H20, -1)
                            Send(w.ToArray())
                        Case Else : Throw New TSqlError(50000, "The stand-in does not take TDS messages of type " & type & ".")
                    End Select
                Catch ex As TSqlError
                    Dim w As New TokenWriter
                    w.ErrorToken(ex)
                    w.Done(&HFD, 2, -1)
                    Send(w.ToArray())
                End Try
            Loop
        Catch ex As Exception
            ' The client went away, or the server stopped: the session ends.
        Finally
            engine?.Dispose()
            client.Close()
            SyncLock server.Clients
                server.Clients.Remove(client)
            End SyncLock
        End Try
    End Sub

    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim body As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFull(header) Then Return Nothing
            type = header(0)
            status = If(body.Length = 0, header(1), status)
            Dim data((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadFull(data) Then Return Nothing
            body.Write(data, 0, data.Length)
            If (header(1) And 1) = 1 Then Return body.ToArray()
        Loop
    End Function

    Private Function ReadFull(buf As Byte()) As Boolean
        Dim got As Integer = 0
        While got < buf.Length
            Dim n As Integer = stream.Read(buf, got, buf.Length - got)
            If n = 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ''' <summary>Sends a reply split into packets of the negotiated size.</summary>
    Private Sub Send(data As Byte())
        Dim packetId As Byte = 1
        Dim pos As Integer = 0
        Do
            Dim len As Integer = Math.Min(packetSize - 8, data.Length - pos)
            Dim last As Boolean = pos + len >= data.Length
            Dim header As Byte() = {4, CByte(If(last, 1, 0)), CByte((len + 8) >> 8), CByte((len + 8) And 255), 0, 0, packetId, 0}
            stream.Write(header, 0, 8)
            stream.Write(data, pos, len)
            pos += len
            packetId = CByte((packetId + 1) And 255)
            If last Then Exit Do
        Loop
    End Sub

    Private Sub SendPreLogin()
        ' VERSION, ENCRYPTION (2: not supported), INSTOPT, THREADID (empty), MARS, terminator.
        Dim options As Byte() = {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF}
        Send(options.Concat(VersionBytes()).Concat(New Byte() {0, 0, 2, 0, 0}).ToArray())
    End Sub

    ''' <summary>Major, minor and build (two bytes) of the --version setting.</summary>
    Private Function VersionBytes() As Byte()
        Dim v As String() = (server.Version & ".0.0.0").Split("."c)
        Dim build As Integer = CInt(Val(v(2)))
        Return {CByte(Val(v(0))), CByte(Val(v(1))), CByte(build >> 8), CByte(build And 255)}
    End Function

    Private Sub Login(msg As Byte())
        ' Any login is accepted here: the user name and password in the LOGIN7 message are never
        ' read. SQL Server checks them and answers a failed login with error 18456.
        packetSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(msg, 8)))
        Dim dbOffset As Integer = BitConverter.ToUInt16(msg, 68), dbLength As Integer = BitConverter.ToUInt16(msg, 70)
        If dbLength > 0 Then loginDb = Encoding.Unicode.GetString(msg, dbOffset, dbLength * 2)
        engine = New TSqlEngine(server, loginDb)
        Dim w As New TokenWriter
        w.EnvChange(1, loginDb, "master")
        w.Put8(&HE3) : w.Put16(8) : w.Put8(7) : w.Put8(5) : w.PutBytes(Collation) : w.Put8(0)
        w.EnvChange(4, packetSize.ToString(), "4096")
        Dim name As String = "Microsoft SQL Server"
        ' The LOGINACK always claims TDS 7.4 and interface 1, whatever TDS version the client
        ' asked for. SQL Server answers with the version it negotiated with that client.
        w.Put8(&HAD) : w.Put16(10 + name.Length * 2) : w.Put8(1) : w.PutBytes({&H74, 0, 0, 4}) : w.BVarChar(name)
        w.PutBytes(VersionBytes())
        w.Done(&HFD, 0, -1)
        Send(w.ToArray())
    End Sub

    ''' <summary>An RPC request: sp_executesql with its statement, its declarations and its values.</summary>
    Private Sub RunRpc(msg As Byte())
        Dim r As New BinaryReader(New MemoryStream(msg), Encoding.Unicode)
        r.ReadBytes(r.ReadInt32() - 4)
        Dim nameLen As Integer = r.ReadUInt16()
        Dim proc As String = If(nameLen = &HFFFF, If(r.ReadUInt16() = 10, "sp_executesql", "?"), New String(r.ReadChars(nameLen)))
        r.ReadUInt16()
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While r.BaseStream.Position < r.BaseStream.Length
            Dim pname As String = New String(r.ReadChars(r.ReadByte()))
            r.ReadByte()
            values.Add(New KeyValuePair(Of String, Object)(pname.TrimStart("@"c), ReadValue(r)))
        End While
        If Not proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse values.Count = 0 Then
            Throw New TSqlError(2812, "Could not find stored procedure '" & proc & "'.")
        End If
        Dim params As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each kv In values.Skip(2)
            params(kv.Key) = kv.Value
        Next
        RunBatch(CStr(values(0).Value), params, True)
    End Sub

    Private Shared Function ReadValue(r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &HE7, &HA7, &HEF, &HAF ' nvarchar, varchar, nchar, char
                Dim maxLen As Integer = r.ReadUInt16()
                r.ReadBytes(5)
                Dim data As Byte()
                If maxLen = &HFFFF Then
                    Dim total As ULong = r.ReadUInt64()
                    If total = ULong.MaxValue Then Return Nothing
                    Dim buf As New MemoryStream
                    Do
                        Dim chunk As Integer = r.ReadInt32()
                        If chunk = 0 Then Exit Do
                        buf.Write(r.ReadBytes(chunk), 0, chunk)
                    Loop
                    data = buf.ToArray()
                Else
                    Dim len As Integer = r.ReadUInt16()
                    If len = &HFFFF Then Return Nothing
                    data = r.ReadBytes(len)
                End If
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode.GetString(data), Encoding.Latin1.GetString(data))
            Case &H26, &H68, &H6D ' int, bit, float
                r.ReadByte()
                Dim len As Integer = r.ReadByte()
                If len = 0 Then Return Nothing
                Dim data As Byte() = r.ReadBytes(len)
                If type = &H6D Then Return If(len = 4, CDbl(BitConverter.ToSingle(data, 0)), BitConverter.ToDouble(data, 0))
                Select Case len
                    Case 1 : Return CLng(data(0))
                    Case 2 : Return CLng(BitConverter.ToInt16(data, 0))
                    Case 4 : Return CLng(BitConverter.ToInt32(data, 0))
                    Case Else : Return BitConverter.ToInt64(data, 0)
                End Select
            Case Else
                ' Only character types, int, bit and float parameters are read here. SQL Server
                ' also takes parameter types such as datetime, decimal or varbinary, which this
                ' throws on.
                Throw New TSqlError(8016, "The stand-in does not take parameters of TDS type 0x" & type.ToString("X2") & ".")
        End Select
    End Function

    Private Sub RunBatch(sql As String, params As Dictionary(Of String, Object), rpc As Boolean)
        Console.WriteLine("-- batch on " & engine.Database & ":" & Environment.NewLine & sql)
        Dim oldDb As String = engine.Database
        Dim failure As TSqlError = Nothing
        Try
            engine.RunBatch(sql, params)
        Catch ex As TSqlError
            failure = ex
        Catch ex As Exception
            failure = New TSqlError(50000, ex.Message)
        End Try
        Dim w As New TokenWriter
        For Each rs In engine.Results
            If rs.Names.Count > 0 Then w.Rows(rs)
            w.Done(If(rpc, &HFF, &HFD), 1, rs.Count)
        Next
        If engine.Database <> oldDb Then w.EnvChange(1, engine.Database, oldDb)
        If failure IsNot Nothing Then w.ErrorToken(failure)
        If rpc Then w.Put8(&H79) : w.Put32(0)
        w.Done(If(rpc, &HFE, &HFD), If(failure Is Nothing, 0, 2), -1)
        Send(w.ToArray())
    End Sub

    ''' <summary>Writes TDS tokens, little-endian.</summary>
    Private Class TokenWriter
        Private ReadOnly ms As New MemoryStream
        Private ReadOnly w As New BinaryWriter(ms)

        Public Sub Put8(b As Integer)
            w.Write(CByte(b))
        End Sub
        Public Sub Put16(v As Integer)
            w.Write(CUShort(v))
        End Sub
        Public Sub Put32(v As Integer)
            w.Write(v)
        End Sub
        Public Sub PutBytes(b As Byte())
            w.Write(b)
        End Sub
        Public Sub BVarChar(s As String)
            w.Write(CByte(s.Length))
            w.Write(Encoding.Unicode.GetBytes(s))
        End Sub
        Public Function ToArray() As Byte()
            Return ms.ToArray()
        End Function

        Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
            Put8(&HE3) : Put16(3 + 2 * (newValue.Length + oldValue.Length)) : Put8(type) : BVarChar(newValue) : BVarChar(oldValue)
        End Sub

        ''' <summary>DONE, DONEPROC or DONEINPROC; a count of 0 or more sets DONE_COUNT.</summary>
        Public Sub Done(token As Integer, status As Integer, count As Long)
            Put8(token) : Put16(status Or If(count >= 0, &H10, 0)) : Put16(0) : w.Write(CULng(Math.Max(count, 0)))
        End Sub

        Public Sub ErrorToken(e As TSqlError)
            Dim srv As String = Environment.MachineName
            Put8(&HAA) : Put16(4 + 1 + 1 + 2 + e.Message.Length * 2 + 1 + srv.Length * 2 + 1 + 4)
            ' State is always 1, class always 16 and the line number always 1, with an empty
            ' procedure name. SQL Server reports the actual severity, state, procedure and line of
            ' the failing statement.
            Put32(e.Number) : Put8(1) : Put8(16)
            Put16(e.Message.Length) : w.Write(Encoding.Unicode.GetBytes(e.Message))
            BVarChar(srv) : BVarChar("") : Put32(1)
        End Sub

        ''' <summary>
        ''' COLMETADATA and ROW tokens. Each column's type comes from its values: text as
        ''' nvarchar(max), whole numbers as int or bigint, other numbers as float, bytes as
        ''' varbinary(max); a column of NULLs only is nvarchar(max).
        ''' </summary>
        Public Sub Rows(rs As ResultSet)
            Dim kinds(rs.Names.Count - 1) As Integer
            For c As Integer = 0 To kinds.Length - 1
                Dim col As Integer = c
                Dim vals = rs.Rows.Select(Function(r) r(col)).Where(Function(v) Not IsDBNull(v) AndAlso v IsNot Nothing).ToList()
                If vals.Count = 0 OrElse vals.Any(Function(v) TypeOf v Is String) Then
                    kinds(c) = 0
                ElseIf vals.Any(Function(v) TypeOf v Is Byte()) Then
                    kinds(c) = 4
                ElseIf vals.Any(Function(v) TypeOf v Is Double) Then
                    kinds(c) = 3
                Else
                    kinds(c) = If(vals.All(Function(v) CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue), 1, 2)
                End If
            Next
            Put8(&H81) : Put16(kinds.Length)
            For c As Integer = 0 To kinds.Length - 1
                Put32(0) : Put16(1)
                Select Case kinds(c)
                    Case 0 : Put8(&HE7) : Put16(&HFFFF) : PutBytes(Collation)
                    Case 1 : Put8(&H26) : Put8(4)
                    Case 2 : Put8(&H26) : Put8(8)
                    Case 3 : Put8(&H6D) : Put8(8)
                    Case 4 : Put8(&HA5) : Put16(&HFFFF)
                End Select
                BVarChar(rs.Names(c))
            Next
            For Each row In rs.Rows
                Put8(&HD1)
                For c As Integer = 0 To kinds.Length - 1
                    Dim v As Object = row(c)
                    Dim isNull As Boolean = IsDBNull(v) OrElse v Is Nothing
                    Select Case kinds(c)
                        Case 0, 4
                            If isNull Then
                                w.Write(ULong.MaxValue)
                            Else
                                Dim data As Byte() = If(kinds(c) = 4, CType(v, Byte()), Encoding.Unicode.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))
                                w.Write(CULng(data.Length))
                                If data.Length > 0 Then Put32(data.Length) : PutBytes(data)
                                Put32(0)
                            End If
                        Case 1 : If isNull Then Put8(0) Else Put8(4) : Put32(CInt(v))
                        Case 2 : If isNull Then Put8(0) Else Put8(8) : w.Write(CLng(v))
                        Case 3 : If isNull Then Put8(0) Else Put8(8) : w.Write(CDbl(v))
                    End Select
                Next
            Next
        End Sub
    End Class

End Class
