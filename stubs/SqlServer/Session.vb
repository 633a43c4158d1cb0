' One client connection of the SQL Server stand-in (see Program.vb): PRELOGIN (encryption not
' supported, so the client stays in plain TCP), LOGIN7, then SQL batches, RPC sp_executesql
' calls and ATTENTION signals until the client closes the connection.
Imports System.Net.Sockets
Imports System.Text

Public Class Session
    Private ReadOnly client As TcpClient
    Private ReadOnly tds As TdsConnection
    Private ReadOnly peer As String
    Private engine As Engine

    Public Sub New(client As TcpClient)
        Me.client = client
        Me.tds = New TdsConnection(client.GetStream())
        Me.peer = client.Client.RemoteEndPoint.ToString()
    End Sub

    Public Sub Run()
        Try
            Dim msg As TdsMessage = tds.ReadMessage()
            If msg IsNot Nothing AndAlso msg.Type = PacketPrelogin Then
                tds.Send(PacketReply, PreloginReply())
                msg = tds.ReadMessage()
            End If
            If msg Is Nothing Then Return
            If msg.Type <> PacketLogin7 Then
                Program.Log(peer & ": expected LOGIN7, got packet type " & msg.Type & " (TLS or an unknown client?)")
                Return
            End If
            If Not Login(msg.Data) Then Return
            Do
                msg = tds.ReadMessage()
                If msg Is Nothing Then Exit Do
                ' A RESETCONNECTION flag (status 0x08/0x10, sent when a pooled connection is reused)
                ' needs nothing here: variables live only for one batch and USE is not supported.
                Select Case msg.Type
                    Case PacketBatch
                        Dim r As New PayloadReader(msg.Data)
                        r.SkipAllHeaders()
                        Execute(Encoding.Unicode.GetString(msg.Data, r.Pos, msg.Data.Length - r.Pos), Nothing, False)
                    Case PacketRpc
                        Rpc(msg.Data)
                    Case PacketAttention
                        Dim w As New TokenWriter()
                        w.Done(TokenDone, DoneAttention, 0, 0)
                        tds.Send(PacketReply, w.ToArray())
                    ' Bulk load and transaction manager requests also end up here with error
                    ' 50000, while SQL Server handles both request types.
                    Case Else
                        Dim w As New TokenWriter()
                        w.ErrorToken(50000, 1, 16, "Request type " & msg.Type & " is not supported by the SQL Server stand-in.")
                        w.Done(TokenDone, DoneError, 0, 0)
                        tds.Send(PacketReply, w.ToArray())
                End Select
            Loop
        Catch ex As IO.IOException
            ' client went away
        Catch ex As Exception
            Program.Log(peer & ": " & ex.ToString())
        Finally
            If engine IsNot Nothing Then engine.Conn.Dispose()
            client.Close()
        End Try
    End Sub

    ' PRELOGIN reply: version 15.0.2000, ENCRYPT_NOT_SUP, instance OK, no thread id, no MARS.
    Private Shared Function PreloginReply() As Byte()
        Dim options As New List(Of KeyValuePair(Of Integer, Byte())) From {
            New KeyValuePair(Of Integer, Byte())(0, New Byte() {15, 0, &H7, &HD0, 0, 0}),
            New KeyValuePair(Of Integer, Byte())(1, New Byte() {2}),
            New KeyValuePair(Of Integer, Byte())(2, New Byte() {0}),
            New KeyValuePair(Of Integer, Byte())(3, New Byte() {}),
            New KeyValuePair(Of Integer, Byte())(4, New Byte() {0})}
        Dim w As New TokenWriter()
        Dim offset As Integer = options.Count * 5 + 1
        For Each o As KeyValuePair(Of Integer, Byte()) In options
            w.U8(o.Key)
            w.U8(offset >> 8) : w.U8(offset)
            w.U8(o.Value.Length >> 8) : w.U8(o.Value.Length)
            offset += o.Value.Length
        Next
        w.U8(&HFF)
        For Each o As KeyValuePair(Of Integer, Byte()) In options
            w.Raw(o.Value)
        Next
        Return w.ToArray()
    End Function

    ' LOGIN7: checks the user and password and opens the database named in the login
    ' ("master" when none is named).
    Private Function Login(data As Byte()) As Boolean
        Dim tdsVersion As UInteger = BitConverter.ToUInt32(data, 4)
        Dim packetSize As Integer = BitConverter.ToInt32(data, 8)
        Dim user As String = LoginText(data, 40)
        Dim password As String = LoginPassword(data, 44)
        Dim database As String = LoginText(data, 68)
        Dim w As New TokenWriter()
        If Not (String.Equals(user, Program.User, StringComparison.OrdinalIgnoreCase) AndAlso password = Program.Password) Then
            Program.Log(peer & ": login failed for user '" & user & "'")
            w.ErrorToken(18456, 1, 14, "Login failed for user '" & user & "'.")
            w.Done(TokenDone, DoneError, 0, 0)
            tds.Send(PacketReply, w.ToArray())
            Return False
        End If
        Dim dbName As String = If(database = "", "master", Store.FindDatabase(database))
        If dbName Is Nothing Then
            Program.Log(peer & ": login by '" & user & "' to unknown database '" & database & "'")
            w.ErrorToken(4060, 1, 11, "Cannot open database """ & database & """ requested by the login. The login failed.")
            w.ErrorToken(18456, 1, 14, "Login failed for user '" & user & "'.")
            w.Done(TokenDone, DoneError, 0, 0)
            tds.Send(PacketReply, w.ToArray())
            Return False
        End If
        engine = New Engine(dbName)
        If packetSize < 512 OrElse packetSize > 32767 Then packetSize = 4096
        ' The client asks for TDS 7.2-7.4 (Mono 6.8's SqlClient: 7.4); the reply echoes it.
        If tdsVersion > &H74000004UI Then tdsVersion = &H74000004UI
        w.EnvChange(1, dbName, "master")
        w.EnvCollation()
        w.LoginAck(tdsVersion)
        w.EnvChange(4, packetSize.ToString(), packetSize.ToString())
        w.Done(TokenDone, 0, 0, 0)
        tds.Send(PacketReply, w.ToArray())
        tds.PacketSize = packetSize
        Program.Log(peer & ": login '" & user & "' database " & dbName & " (TDS " & tdsVersion.ToString("X8") & ")")
        Return True
    End Function

    ' A text field of LOGIN7: offset and length (in characters) at position at.
    Private Shared Function LoginText(data As Byte(), at As Integer) As String
        Dim offset As Integer = BitConverter.ToUInt16(data, at)
        Dim length As Integer = BitConverter.ToUInt16(data, at + 2)
        Return Encoding.Unicode.GetString(data, offset, length * 2)
    End Function

    ' The password is sent with each byte's nibbles swapped and then XOR 0xA5.
    Private Shared Function LoginPassword(data As Byte(), at As Integer) As String
        Dim offset As Integer = BitConverter.ToUInt16(data, at)
        Dim length As Integer = BitConverter.ToUInt16(data, at + 2) * 2
        Dim b(length - 1) As Byte
        For i As Integer = 0 To length - 1
            Dim x As Integer = data(offset + i) Xor &HA5
            b(i) = CByte(((x << 4) And &HF0) Or (x >> 4))
        Next
        Return Encoding.Unicode.GetString(b)
    End Function

    ' RPC request: only sp_executesql (by name or as procedure id 10), whose parameters are the
    ' statement text, the parameter declarations, and then the parameters themselves.
    Private Sub Rpc(data As Byte())
        Dim r As New PayloadReader(data)
        Dim params As New List(Of Variable)
        Dim name As String
        Try
            r.SkipAllHeaders()
            Dim nameLength As Integer = r.U16()
            If nameLength = &HFFFF Then
                Dim procId As Integer = r.U16()
                name = If(procId = 10, "sp_executesql", "procedure id " & procId)
            Else
                name = r.Ucs2(nameLength)
            End If
            r.U16()   ' option flags
            While r.Pos < data.Length AndAlso data(r.Pos) <> &HFF AndAlso data(r.Pos) <> &H80
                Dim paramName As String = r.Ucs2(r.U8())
                ' The status flags are read and dropped, so a parameter marked for output gets no
                ' RETURNVALUE token back, unlike SQL Server, which returns output parameter values
                ' after the statement runs.
                r.U8()   ' status flags
                params.Add(ReadParameter(r, paramName))
            End While
        Catch ex As TsqlException
            SendError(ex, True)
            Return
        End Try
        ' Any other procedure fails with error 2812, including the system procedures that SQL
        ' Server accepts by id, such as sp_prepare (11) and sp_execute (12).
        If Not name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse params.Count = 0 Then
            SendError(New TsqlException(2812, "Could not find stored procedure '" & name & "'."), True)
            Return
        End If
        ' The declaration string in the second parameter is skipped, so parameter names and types
        ' come only from each parameter's own TYPE_INFO; SQL Server parses that declaration and
        ' rejects parameters it does not list.
        Execute(Convert.ToString(params(0).Value), params.Skip(2), True)
    End Sub

    ' One RPC parameter: TYPE_INFO then the value. The program sends only NVARCHAR (PLP for
    ' nvarchar(max)); integers, floats, bits, decimals and datetimes are read too.
    Private Shared Function ReadParameter(r As PayloadReader, name As String) As Variable
        Dim type As Integer = r.U8()
        Select Case type
            Case &HE7, &HEF, &HA7, &HAF
                Dim maxLength As Integer = r.U16()
                r.Bytes(5)   ' collation
                Dim b As Byte()
                If maxLength = &HFFFF Then
                    b = ReadPlp(r)
                Else
                    Dim length As Integer = r.U16()
                    b = If(length = &HFFFF, Nothing, r.Bytes(length))
                End If
                Dim enc As Encoding = If(type = &HE7 OrElse type = &HEF, Encoding.Unicode, Encoding.GetEncoding(28591))
                Return New Variable(name, "nvarchar", 0, If(b Is Nothing, Nothing, enc.GetString(b)))
            Case &H26, &H68, &H6D, &H6F
                r.U8()   ' max length
                Dim length As Integer = r.U8()
                If length = 0 Then Return New Variable(name, If(type = &H6D, "float", If(type = &H6F, "datetime", "bigint")))
                Dim b As Byte() = r.Bytes(length)
                Select Case type
                    Case &H68 : Return New Variable(name, "bit", 0, CLng(If(b(0) <> 0, 1, 0)))
                    Case &H6D : Return New Variable(name, "float", 0, If(length = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0)))
                    Case &H6F
                        Dim d As Date = New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0))
                        If length = 8 Then d = d.AddTicks(CLng(BitConverter.ToInt32(b, 4) * (TimeSpan.TicksPerSecond / 300.0)))
                        Return New Variable(name, "datetime", 0, d.ToString("yyyy-MM-dd HH:mm:ss.fff", Values.Inv))
                End Select
                Dim l As Long = If(length = 1, b(0), If(length = 2, BitConverter.ToInt16(b, 0), If(length = 4, BitConverter.ToInt32(b, 0), BitConverter.ToInt64(b, 0))))
                Return New Variable(name, "bigint", 0, l)
            Case &H6A, &H6C
                r.U8()
                r.U8()
                Dim scale As Integer = r.U8()
                Dim length As Integer = r.U8()
                If length = 0 Then Return New Variable(name, "decimal", scale)
                Dim positive As Boolean = r.U8() = 1
                Dim b As Byte() = r.Bytes(length - 1)
                Dim m(15) As Byte
                Buffer.BlockCopy(b, 0, m, 0, Math.Min(16, b.Length))
                Dim d As New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), Not positive, CByte(scale))
                Return New Variable(name, "decimal", scale, CDbl(d))
        End Select
        ' Other parameter types, such as varbinary or uniqueidentifier, fail here with error
        ' 50000, while SQL Server accepts them in an RPC.
        Throw New TsqlException(50000, "Parameter type 0x" & type.ToString("X2") & " is not supported by the SQL Server stand-in.")
    End Function

    ' A PLP value: total length, then chunks (4-byte length + data) up to a zero-length chunk.
    Private Shared Function ReadPlp(r As PayloadReader) As Byte()
        If r.U64() = ULong.MaxValue Then Return Nothing
        Dim ms As New IO.MemoryStream()
        Do
            Dim chunk As Integer = CInt(r.U32())
            If chunk = 0 Then Exit Do
            Dim b As Byte() = r.Bytes(chunk)
            ms.Write(b, 0, b.Length)
        Loop
        Return ms.ToArray()
    End Function

    ' Runs a batch and sends its results: per statement COLMETADATA/ROW and DONE (DONEINPROC
    ' inside an RPC), then an ERROR token if it failed, and a final DONE (RETURNSTATUS and
    ' DONEPROC for an RPC).
    Private Sub Execute(sql As String, params As IEnumerable(Of Variable), isRpc As Boolean)
        Dim output As New List(Of Object)
        Dim failure As TsqlException = Nothing
        If Program.Verbose Then Program.Log(peer & ": " & If(isRpc, "rpc ", "batch ") & sql.Trim())
        Try
            engine.Run(sql, params, output)
        Catch ex As TsqlException
            failure = ex
        Catch ex As Exception
            Program.Log(peer & ": " & ex.ToString())
            failure = New TsqlException(50000, "SQL Server stand-in: " & ex.Message)
        End Try
        Dim w As New TokenWriter()
        Dim doneToken As Byte = If(isRpc, TokenDoneInProc, TokenDone)
        For Each o As Object In output
            If TypeOf o Is ResultSet Then
                w.ResultSet(CType(o, ResultSet))
            Else
                Dim d As DoneInfo = CType(o, DoneInfo)
                w.Done(doneToken, DoneMore Or DoneCount, d.CurCmd, d.Count)
            End If
        Next
        If failure IsNot Nothing Then
            Program.Log(peer & ": error " & failure.Number & ": " & failure.Message & " in: " & OneLine(sql))
            w.ErrorToken(failure.Number, failure.State, failure.Severity, failure.Message)
        End If
        FinishReply(w, failure IsNot Nothing, isRpc)
    End Sub

    Private Sub SendError(ex As TsqlException, isRpc As Boolean)
        Program.Log(peer & ": error " & ex.Number & ": " & ex.Message)
        Dim w As New TokenWriter()
        w.ErrorToken(ex.Number, ex.State, ex.Severity, ex.Message)
        FinishReply(w, True, isRpc)
    End Sub

    Private Sub FinishReply(w As TokenWriter, failed As Boolean, isRpc As Boolean)
        If isRpc Then
            w.ReturnStatus(If(failed, -6, 0))
            w.Done(TokenDoneProc, If(failed, DoneError, 0), 0, 0)
        Else
            w.Done(TokenDone, If(failed, DoneError, 0), 0, 0)
        End If
        tds.Send(PacketReply, w.ToArray())
    End Sub

    Private Shared Function OneLine(sql As String) As String
        Dim s As String = String.Join(" ", sql.Split(New Char() {" "c, ChrW(9), ChrW(13), ChrW(10)}, StringSplitOptions.RemoveEmptyEntries))
        Return If(s.Length > 300, s.Substring(0, 300) & "...", s)
    End Function
End Class
