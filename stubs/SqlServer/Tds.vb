' TDS (Tabular Data Stream, [MS-TDS]) packets and tokens of the SQL Server stand-in (see
' Program.vb): reading request messages, and writing the reply tokens (LOGINACK, ENVCHANGE,
' COLMETADATA, ROW, DONE, ERROR...). Integers in tokens are little-endian; packet headers and
' PRELOGIN offsets are big-endian.
Imports System.IO
Imports System.Text

Public Module TdsTypes
    Public Const PacketBatch As Byte = 1
    Public Const PacketRpc As Byte = 3
    Public Const PacketReply As Byte = 4
    Public Const PacketAttention As Byte = 6
    Public Const PacketLogin7 As Byte = 16
    Public Const PacketPrelogin As Byte = 18

    Public Const TokenDone As Byte = &HFD
    Public Const TokenDoneProc As Byte = &HFE
    Public Const TokenDoneInProc As Byte = &HFF

    Public Const DoneMore As Integer = &H1
    Public Const DoneError As Integer = &H2
    Public Const DoneCount As Integer = &H10
    Public Const DoneAttention As Integer = &H20

    ' SQL_Latin1_General_CP1_CI_AS
    Public ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
End Module

Public Class TdsMessage
    Public Type As Byte
    Public Status As Byte
    Public Data As Byte()
End Class

' Packet input and output on one client connection.
Public Class TdsConnection
    Private ReadOnly stream As Stream
    Public PacketSize As Integer = 4096

    Public Sub New(stream As Stream)
        Me.stream = stream
    End Sub

    ' The next whole message (all its packets), or Nothing when the client has closed.
    Public Function ReadMessage() As TdsMessage
        Dim msg As TdsMessage = Nothing
        Dim data As New MemoryStream()
        Do
            Dim header As Byte() = ReadExact(8, msg Is Nothing)
            If header Is Nothing Then Return Nothing
            Dim length As Integer = header(2) * 256 + header(3)
            If length < 8 Then Throw New IOException("bad TDS packet length")
            If msg Is Nothing Then msg = New TdsMessage With {.Type = header(0), .Status = header(1)}
            Dim payload As Byte() = ReadExact(length - 8, False)
            data.Write(payload, 0, payload.Length)
            If (header(1) And 1) <> 0 Then Exit Do
        Loop
        msg.Data = data.ToArray()
        Return msg
    End Function

    Private Function ReadExact(count As Integer, eofAllowed As Boolean) As Byte()
        Dim buf(count - 1) As Byte
        Dim got As Integer = 0
        While got < count
            Dim n As Integer = stream.Read(buf, got, count - got)
            If n <= 0 Then
                If eofAllowed AndAlso got = 0 Then Return Nothing
                Throw New EndOfStreamException()
            End If
            got += n
        End While
        Return buf
    End Function

    ' Sends a message, split into packets of PacketSize bytes.
    Public Sub Send(type As Byte, data As Byte())
        Dim room As Integer = PacketSize - 8
        Dim offset As Integer = 0
        Dim id As Integer = 1
        Do
            Dim n As Integer = Math.Min(room, data.Length - offset)
            Dim last As Boolean = offset + n >= data.Length
            Dim packet(n + 7) As Byte
            packet(0) = type
            packet(1) = CByte(If(last, 1, 0))
            packet(2) = CByte((n + 8) >> 8)
            packet(3) = CByte((n + 8) And &HFF)
            packet(6) = CByte(id Mod 256)
            Buffer.BlockCopy(data, offset, packet, 8, n)
            stream.Write(packet, 0, packet.Length)
            offset += n
            id += 1
            If last Then Exit Do
        Loop
        stream.Flush()
    End Sub
End Class

' Reads little-endian values from a request payload.
Public Class PayloadReader
    Public ReadOnly Data As Byte()
    Public Pos As Integer

    Public Sub New(data As Byte())
        Me.Data = data
    End Sub

    Public Function U8() As Byte
        Pos += 1
        Return Data(Pos - 1)
    End Function

    Public Function U16() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(Data, Pos - 2)
    End Function

    Public Function U32() As UInteger
        Pos += 4
        Return BitConverter.ToUInt32(Data, Pos - 4)
    End Function

    Public Function U64() As ULong
        Pos += 8
        Return BitConverter.ToUInt64(Data, Pos - 8)
    End Function

    Public Function Bytes(count As Integer) As Byte()
        If count < 0 OrElse Pos + count > Data.Length Then Throw New TsqlException(50000, "Malformed TDS request.")
        Dim b(count - 1) As Byte
        Buffer.BlockCopy(Data, Pos, b, 0, count)
        Pos += count
        Return b
    End Function

    Public Function Ucs2(chars As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(chars * 2))
    End Function

    ' Skips the ALL_HEADERS block that starts SQL batch and RPC requests.
    Public Sub SkipAllHeaders()
        If Data.Length >= 4 Then Pos = CInt(BitConverter.ToUInt32(Data, 0))
    End Sub
End Class

' Builds the token stream of one reply.
Public Class TokenWriter
    Private ReadOnly ms As New MemoryStream()

    Public Sub U8(v As Integer)
        ms.WriteByte(CByte(v And &HFF))
    End Sub

    Public Sub U16(v As Integer)
        U8(v) : U8(v >> 8)
    End Sub

    Public Sub I32(v As Integer)
        Raw(BitConverter.GetBytes(v))
    End Sub

    Public Sub I64(v As Long)
        Raw(BitConverter.GetBytes(v))
    End Sub

    Public Sub Raw(b As Byte())
        ms.Write(b, 0, b.Length)
    End Sub

    Public Sub BVarchar(s As String)
        U8(s.Length) : Raw(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub UsVarchar(s As String)
        U16(s.Length) : Raw(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Function ToArray() As Byte()
        Return ms.ToArray()
    End Function

    ' A token with a 2-byte length before its body.
    Private Sub WithLength(token As Integer, body As TokenWriter)
        Dim b As Byte() = body.ToArray()
        U8(token) : U16(b.Length) : Raw(b)
    End Sub

    ' ENVCHANGE with text values: 1 database, 2 language, 4 packet size.
    Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        Dim body As New TokenWriter()
        body.U8(type) : body.BVarchar(newValue) : body.BVarchar(oldValue)
        WithLength(&HE3, body)
    End Sub

    Public Sub EnvCollation()
        Dim body As New TokenWriter()
        body.U8(7) : body.U8(Collation.Length) : body.Raw(Collation) : body.U8(0)
        WithLength(&HE3, body)
    End Sub

    Public Sub LoginAck(tdsVersion As UInteger)
        Dim body As New TokenWriter()
        body.U8(1)
        body.U8(CInt(tdsVersion >> 24)) : body.U8(CInt((tdsVersion >> 16) And &HFF))
        body.U8(CInt((tdsVersion >> 8) And &HFF)) : body.U8(CInt(tdsVersion And &HFF))
        body.BVarchar("Microsoft SQL Server")
        body.U8(15) : body.U8(0) : body.U8(&H7) : body.U8(&HD0)   ' version 15.0.2000
        WithLength(&HAD, body)
    End Sub

    Public Sub Done(token As Byte, status As Integer, curCmd As Integer, count As Long)
        U8(token) : U16(status) : U16(curCmd) : I64(count)
    End Sub

    Public Sub ReturnStatus(value As Integer)
        U8(&H79) : I32(value)
    End Sub

    ' ERROR token (severity 11 and above makes SqlClient throw SqlException).
    Public Sub ErrorToken(number As Integer, state As Byte, severity As Byte, message As String)
        Dim body As New TokenWriter()
        body.I32(number) : body.U8(state) : body.U8(severity)
        body.UsVarchar(message)
        body.BVarchar(Environment.MachineName)
        ' The procedure name is always empty and the line number always 1, whereas SQL Server
        ' reports the procedure and the batch line where the error arose.
        body.BVarchar("")
        body.I32(1)
        WithLength(&HAA, body)
    End Sub

    ' ---- result sets --------------------------------------------------------------------------

    Private Shared ReadOnly StoredDate As New Text.RegularExpressions.Regex("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d\d\d$")

    Private Class ColumnPlan
        Public Kind As ValueKind
        Public Scale As Integer
        Public IsMax As Boolean
    End Class

    ' COLMETADATA and one ROW per row. Each column's TDS type comes from its declared type, or
    ' from its values when it has none; values that do not fit that type turn the column to text.
    Public Sub ResultSet(rs As ResultSet)
        Dim plans As New List(Of ColumnPlan)
        For c As Integer = 0 To rs.Names.Count - 1
            plans.Add(PlanColumn(rs, c))
        Next
        U8(&H81) : U16(plans.Count)
        For c As Integer = 0 To plans.Count - 1
            Dim p As ColumnPlan = plans(c)
            I32(0)          ' user type
            ' Every column is flagged nullable, whereas SQL Server sets this flag from each
            ' column's own nullability.
            U16(&H1)        ' flags: nullable
            Select Case p.Kind
                Case ValueKind.Int4 : U8(&H26) : U8(4)
                Case ValueKind.Int8 : U8(&H26) : U8(8)
                Case ValueKind.Float : U8(&H6D) : U8(8)
                Case ValueKind.Bit : U8(&H68) : U8(1)
                ' Decimals always go out with precision 38, whereas SQL Server sends the declared
                ' precision of the column.
                Case ValueKind.Dec : U8(&H6A) : U8(17) : U8(38) : U8(p.Scale)
                Case ValueKind.DateTime : U8(&H6F) : U8(8)
                ' Text columns are always described as nvarchar of 8000 bytes or max, whereas SQL
                ' Server sends varchar or nvarchar with the column's declared length.
                Case Else : U8(&HE7) : U16(If(p.IsMax, &HFFFF, 8000)) : Raw(Collation)
            End Select
            BVarchar(rs.Names(c))
        Next
        For Each row As Object() In rs.Rows
            U8(&HD1)
            For c As Integer = 0 To plans.Count - 1
                WriteValue(plans(c), row(c))
            Next
        Next
    End Sub

    Private Shared Function PlanColumn(rs As ResultSet, c As Integer) As ColumnPlan
        Dim decl As String = rs.DeclTypes(c)
        Dim p As New ColumnPlan With {.Kind = KindOfDeclType(decl)}
        If p.Kind = ValueKind.Runtime Then p.Kind = KindFromValues(rs, c)
        If p.Kind = ValueKind.Dec Then
            Dim precision As Integer
            DecimalSize(If(decl = "", "decimal(38,4)", decl), precision, p.Scale)
        End If
        Dim converted(rs.Rows.Count - 1) As Object
        For r As Integer = 0 To rs.Rows.Count - 1
            Dim v As Object = rs.Rows(r)(c)
            If v Is Nothing Then Continue For
            converted(r) = ConvertValue(v, p)
            If converted(r) Is Nothing Then
                p.Kind = ValueKind.Text
                r = -1   ' start again, as text
            End If
        Next
        For r As Integer = 0 To rs.Rows.Count - 1
            rs.Rows(r)(c) = converted(r)
            If p.Kind = ValueKind.Int4 AndAlso converted(r) IsNot Nothing AndAlso
               (CLng(converted(r)) > Integer.MaxValue OrElse CLng(converted(r)) < Integer.MinValue) Then p.Kind = ValueKind.Int8
            If p.Kind = ValueKind.Text AndAlso converted(r) IsNot Nothing AndAlso CStr(converted(r)).Length > 4000 Then p.IsMax = True
        Next
        Return p
    End Function

    ' Kind of an expression column. Text that is all in the stored datetime form
    ' ('yyyy-MM-dd HH:mm:ss.fff', as getdate() and datetime variables give) is a datetime.
    Private Shared Function KindFromValues(rs As ResultSet, c As Integer) As ValueKind
        Dim kind As ValueKind = ValueKind.Runtime
        For Each row As Object() In rs.Rows
            Dim v As Object = row(c)
            If v Is Nothing Then Continue For
            If TypeOf v Is String AndAlso StoredDate.IsMatch(CStr(v)) AndAlso (kind = ValueKind.Runtime OrElse kind = ValueKind.DateTime) Then
                kind = ValueKind.DateTime
                Continue For
            End If
            If TypeOf v Is String OrElse TypeOf v Is Byte() OrElse kind = ValueKind.DateTime Then Return ValueKind.Text
            If TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Decimal Then
                kind = ValueKind.Float
            ElseIf TypeOf v Is Date Then
                kind = ValueKind.DateTime
            ElseIf TypeOf v Is Boolean Then
                If kind = ValueKind.Runtime Then kind = ValueKind.Bit
            ElseIf kind = ValueKind.Runtime OrElse kind = ValueKind.Bit Then
                kind = ValueKind.Int4
            End If
        Next
        Return If(kind = ValueKind.Runtime, ValueKind.Text, kind)
    End Function

    ' The value as the column's kind (Long, Decimal, Double, Boolean, Date or String), or
    ' Nothing when it cannot be.
    Private Shared Function ConvertValue(v As Object, p As ColumnPlan) As Object
        Dim isNumber As Boolean = TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse
                                  TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Decimal OrElse TypeOf v Is Boolean
        Dim s As String = If(TypeOf v Is String, CStr(v).Trim(), Nothing)
        Try
            Select Case p.Kind
                Case ValueKind.Int4, ValueKind.Int8
                    Dim l As Long
                    If isNumber Then
                        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
                        Dim d As Double = Convert.ToDouble(v, Inv)
                        If d = Math.Floor(d) Then Return CLng(d)
                    ElseIf s IsNot Nothing AndAlso Long.TryParse(s, Globalization.NumberStyles.Integer, Inv, l) Then
                        Return l
                    End If
                Case ValueKind.Dec, ValueKind.Float
                    Dim d As Double
                    If isNumber Then
                        d = Convert.ToDouble(v, Inv)
                    ElseIf s Is Nothing OrElse Not Double.TryParse(s, Globalization.NumberStyles.Float, Inv, d) Then
                        Return Nothing
                    End If
                    ' 15 significant digits, so that sums of decimals stored as REAL come back
                    ' without binary noise (42.3, not 42.300000000000004).
                    If p.Kind = ValueKind.Float Then Return Double.Parse(d.ToString("G15", Inv), Inv)
                    Return Math.Round(CDec(d), p.Scale, MidpointRounding.AwayFromZero)
                Case ValueKind.Bit
                    If isNumber Then Return Convert.ToDouble(v, Inv) <> 0
                    ' Only the strings 0 and 1 convert to bit here; SQL Server also takes 'true'
                    ' and 'false', which here make the whole column text.
                    If s = "0" OrElse s = "1" Then Return s = "1"
                Case ValueKind.DateTime
                    Dim d As Date
                    If TypeOf v Is Date Then Return v
                    If s IsNot Nothing AndAlso TryParseDate(s, d) Then Return d
                Case Else
                    Return ToText(v)
            End Select
        Catch ex As OverflowException
        End Try
        Return Nothing
    End Function

    Private Sub WriteValue(p As ColumnPlan, v As Object)
        Select Case p.Kind
            Case ValueKind.Int4
                If v Is Nothing Then U8(0) Else U8(4) : I32(CInt(v))
            Case ValueKind.Int8
                If v Is Nothing Then U8(0) Else U8(8) : I64(CLng(v))
            Case ValueKind.Float
                If v Is Nothing Then U8(0) Else U8(8) : Raw(BitConverter.GetBytes(CDbl(v)))
            Case ValueKind.Bit
                If v Is Nothing Then U8(0) Else U8(1) : U8(If(CBool(v), 1, 0))
            Case ValueKind.Dec
                If v Is Nothing Then
                    U8(0)
                Else
                    Dim d As Decimal = CDec(v)
                    Dim unscaled As Decimal = Decimal.Truncate(Math.Abs(d) * CDec(Math.Pow(10, p.Scale)))
                    Dim bits As Integer() = Decimal.GetBits(unscaled)
                    U8(17) : U8(If(d < 0, 0, 1))
                    I32(bits(0)) : I32(bits(1)) : I32(bits(2)) : I32(0)
                End If
            Case ValueKind.DateTime
                If v Is Nothing Then
                    U8(0)
                Else
                    Dim d As Date = CDate(v)
                    Dim days As Integer = (d.Date - New Date(1900, 1, 1)).Days
                    Dim ticks As Long = CLng(Math.Round(d.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond))
                    ' The time is clamped to the last 1/300-second tick of the day, so
                    ' 23:59:59.999 stays on its own day here, while SQL Server rounds it up to
                    ' midnight of the next day.
                    If ticks >= 25920000 Then ticks = 25919999
                    U8(8) : I32(days) : I32(CInt(ticks))
                End If
            Case Else
                Dim b As Byte() = If(v Is Nothing, Nothing, Encoding.Unicode.GetBytes(CStr(v)))
                If p.IsMax Then
                    If b Is Nothing Then
                        I64(-1)
                    Else
                        I64(b.Length)
                        If b.Length > 0 Then I32(b.Length) : Raw(b)
                        I32(0)
                    End If
                ElseIf b Is Nothing Then
                    U16(&HFFFF)
                Else
                    U16(b.Length) : Raw(b)
                End If
        End Select
    End Sub
End Class
