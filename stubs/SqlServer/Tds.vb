' Stand-in for SQL Server, used to run the program here (no SQL Server can be had on this machine).
' TDS 7.4 wire format (MS-TDS): packet framing, the tokens a server sends (ENVCHANGE, LOGINACK, COLMETADATA,
' ROW, DONE*, ERROR, RETURNSTATUS) and the parameter values a client sends in an RPC request.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

''' <summary>Messages over a TCP stream, split into packets of the negotiated size (EOM on the last).</summary>
Friend Class TdsStream
    Private ReadOnly s As NetworkStream
    Private packetId As Byte = 1
    Public PacketSize As Integer = 4096

    Public Sub New(s As NetworkStream)
        Me.s = s
    End Sub

    Private Function ReadExact(n As Integer) As Byte()
        Dim b(n - 1) As Byte, got = 0
        While got < n
            Dim k = s.Read(b, got, n - got)
            If k = 0 Then Return Nothing
            got += k
        End While
        Return b
    End Function

    ''' <summary>Reads one message (its packets up to EOM); Nothing when the client has closed.</summary>
    Public Function Read(ByRef type As Byte) As Byte()
        Dim ms As New MemoryStream()
        Do
            Dim h = ReadExact(8)
            If h Is Nothing Then Return Nothing
            type = h(0)
            Dim body = ReadExact((CInt(h(2)) << 8 Or h(3)) - 8)
            If body Is Nothing Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (h(1) And 1) <> 0 Then Return ms.ToArray()
        Loop
    End Function

    Public Sub Send(type As Byte, payload As Byte())
        Dim off = 0
        Do
            Dim n = Math.Min(PacketSize - 8, payload.Length - off)
            Dim last = off + n = payload.Length
            ' The SPID field of the header is always 0 here, while SQL Server puts the session's
            ' process id there.
            Dim h As Byte() = {type, If(last, 1, 0), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 0, packetId, 0}
            packetId = CByte((packetId + 1) Mod 256)
            s.Write(h, 0, 8)
            s.Write(payload, off, n)
            off += n
            If last Then Exit Do
        Loop
        s.Flush()
    End Sub
End Class

''' <summary>Builds a token stream (little-endian).</summary>
Friend Class TokenWriter
    Inherits BinaryWriter
    ' Japanese_CI_AS: LCID 0x411 with IgnoreCase, IgnoreKana and IgnoreWidth.
    Public Shared ReadOnly Collation As Byte() = {&H11, &H4, &HD0, 0, 0}
    Public Const DoneMore As UShort = 1, DoneError As UShort = 2, DoneCount As UShort = &H10, DoneAttn As UShort = &H20

    Public Sub New()
        MyBase.New(New MemoryStream())
    End Sub

    Public Function ToArray() As Byte()
        Return DirectCast(BaseStream, MemoryStream).ToArray()
    End Function

    Private Sub Chars(s As String)
        Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub BVarChar(s As String)
        Write(CByte(s.Length))
        Chars(s)
    End Sub

    Public Sub EnvChange(type As Byte, newValue As String, oldValue As String)
        Write(CByte(&HE3))
        Write(CUShort(3 + 2 * (newValue.Length + oldValue.Length)))
        Write(type)
        BVarChar(newValue)
        BVarChar(oldValue)
    End Sub

    Public Sub EnvChange(type As Byte, newValue As Byte(), oldValue As Byte())
        Write(CByte(&HE3))
        Write(CUShort(3 + newValue.Length + oldValue.Length))
        Write(type)
        Write(CByte(newValue.Length))
        Write(newValue)
        Write(CByte(oldValue.Length))
        Write(oldValue)
    End Sub

    Public Sub LoginAck(progName As String)
        Write(CByte(&HAD))
        Write(CUShort(10 + 2 * progName.Length))
        Write(CByte(1))
        ' The reply always claims TDS 7.4 and one fixed server version, while SQL Server answers
        ' with the TDS version agreed from the client's LOGIN7 and its own build.
        Write(New Byte() {&H74, 0, 0, 4})    ' TDS 7.4
        BVarChar(progName)
        Write(New Byte() {15, 0, 7, &HD0})   ' 15.0.2000
    End Sub

    ''' <summary>DONE (0xFD), DONEPROC (0xFE) or DONEINPROC (0xFF).</summary>
    Public Sub Done(token As Byte, status As UShort, curCmd As Integer, count As Long)
        Write(token)
        Write(status)
        Write(CUShort(curCmd))
        Write(count)
    End Sub

    Public Sub ErrorToken(e As SqlError)
        Dim server = "127.0.0.1"
        Write(CByte(&HAA))
        Write(CUShort(4 + 1 + 1 + 2 + 2 * e.Message.Length + 1 + 2 * server.Length + 1 + 4))
        Write(e.Number)
        Write(CByte(1))     ' state
        Write(CByte(16))    ' class: user error
        Write(CUShort(e.Message.Length))
        Chars(e.Message)
        BVarChar(server)
        BVarChar("")        ' procedure
        Write(1)            ' line
    End Sub

    Public Sub ReturnStatus(value As Integer)
        Write(CByte(&H79))
        Write(value)
    End Sub

    Public Sub ColMetadata(cols As List(Of ColInfo))
        Write(CByte(&H81))
        Write(CUShort(cols.Count))
        For Each c In cols
            Write(0)                ' user type
            ' Every column is flagged nullable here, unlike SQL Server, which sends each column's
            ' real nullability and its other column flags.
            Write(CUShort(1))       ' flags: nullable
            Select Case Base(c.Type)
                Case "int", "bigint", "smallint", "tinyint"
                    Write(New Byte() {&H26, CByte(Array.IndexOf({"", "tinyint", "smallint", "", "int", "", "", "", "bigint"}, c.Type))})
                Case "bit" : Write(New Byte() {&H68, 1})
                Case "float" : Write(New Byte() {&H6D, 8})
                Case "real" : Write(New Byte() {&H6D, 4})
                Case "datetime" : Write(New Byte() {&H6F, 8})
                Case "decimal"
                    Dim p, s As Integer
                    DecimalParts(c.Type, p, s)
                    Write(New Byte() {&H6A, 17, CByte(p), CByte(s)})
                Case "varbinary"
                    Write(CByte(&HA5))
                    ' Binary columns are always described as varbinary(8000), never as a PLP
                    ' varbinary(max), and Row cuts longer values to 8000 bytes. SQL Server sends
                    ' such values whole.
                    Write(CUShort(8000))
                Case Else
                    Write(CByte(&HE7))
                    ' Every other column type goes out as nvarchar(4000), or nvarchar(max), with
                    ' the one Japanese collation. SQL Server instead sends the column's declared
                    ' type, length and collation.
                    Write(If(c.Type = "nvarchar(max)", UShort.MaxValue, CUShort(8000)))
                    Write(Collation)
            End Select
            BVarChar(If(c.Name.Length > 128, c.Name.Substring(0, 128), c.Name))
        Next
    End Sub

    Public Sub Row(cols As List(Of ColInfo), values As Object())
        Write(CByte(&HD1))
        For i = 0 To cols.Count - 1
            Dim v = values(i), t = Base(cols(i).Type)
            If TypeOf v Is DBNull Then
                If cols(i).Type = "nvarchar(max)" Then
                    Write(ULong.MaxValue)
                ElseIf t = "nvarchar" OrElse t = "varbinary" Then
                    Write(UShort.MaxValue)
                Else
                    Write(CByte(0))
                End If
                Continue For
            End If
            Select Case t
                Case "int" : Write(CByte(4)) : Write(CInt(v))
                Case "bigint" : Write(CByte(8)) : Write(CLng(v))
                Case "smallint" : Write(CByte(2)) : Write(CShort(v))
                Case "tinyint", "bit" : Write(CByte(1)) : Write(If(t = "bit", If(CBool(v), CByte(1), CByte(0)), CByte(v)))
                Case "float" : Write(CByte(8)) : Write(CDbl(v))
                Case "real" : Write(CByte(4)) : Write(CSng(v))
                Case "datetime"
                    Dim d = CDate(v)
                    Dim days = (d.Date - Day0).Days
                    Dim ticks = CLng(Math.Round(d.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond))
                    If ticks >= 25920000 Then days += 1 : ticks = 0
                    Write(CByte(8)) : Write(days) : Write(CUInt(ticks))
                Case "decimal"
                    Dim p, s As Integer
                    DecimalParts(cols(i).Type, p, s)
                    Dim d = CDec(v)
                    Dim bits = Decimal.GetBits(Decimal.Truncate(Math.Abs(d) * CDec(Math.Pow(10, s))))
                    Write(CByte(17)) : Write(If(d >= 0, CByte(1), CByte(0)))
                    Write(bits(0)) : Write(bits(1)) : Write(bits(2)) : Write(0)
                Case "varbinary"
                    Dim b = DirectCast(v, Byte())
                    Dim n = Math.Min(b.Length, 8000)
                    Write(CUShort(n)) : Write(b, 0, n)
                Case Else
                    Dim s = CStr(v)
                    If cols(i).Type = "nvarchar(max)" Then   ' PLP: total length, one chunk, terminator
                        Write(CLng(2 * s.Length))
                        If s.Length > 0 Then Write(2 * s.Length) : Chars(s)
                        Write(0)
                    Else
                        Write(CUShort(2 * s.Length)) : Chars(s)
                    End If
            End Select
        Next
    End Sub
End Class

''' <summary>Reads a client message: fixed-size integers, strings and RPC parameters.</summary>
Friend Class TdsReader
    Private ReadOnly b As Byte()
    Public Pos As Integer

    Public Sub New(b As Byte())
        Me.b = b
    End Sub

    Public ReadOnly Property Remaining As Integer
        Get
            Return b.Length - Pos
        End Get
    End Property

    Public Function Bytes(n As Integer) As Byte()
        Dim r(n - 1) As Byte
        Array.Copy(b, Pos, r, 0, n)
        Pos += n
        Return r
    End Function

    Public Function U8() As Byte
        Pos += 1
        Return b(Pos - 1)
    End Function

    Public Function U16() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(b, Pos - 2)
    End Function

    Public Function I32() As Integer
        Pos += 4
        Return BitConverter.ToInt32(b, Pos - 4)
    End Function

    Public Function Chars(count As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(2 * count))
    End Function

    ''' <summary>An unsigned little-endian integer of n bytes.</summary>
    Private Function UInt(n As Integer) As Long
        Dim v = 0L
        For i = n - 1 To 0 Step -1
            v = v << 8 Or b(Pos + i)
        Next
        Pos += n
        Return v
    End Function

    ''' <summary>A USHORT-length value or, for MAX types, a PLP value; Nothing for NULL.</summary>
    Private Function VarBytes(max As Integer) As Byte()
        If max <> &HFFFF Then
            Dim n = U16()
            Return If(n = &HFFFF, Nothing, Bytes(n))
        End If
        If BitConverter.ToInt64(b, Pos) = -1 Then
            Pos += 8
            Return Nothing
        End If
        Pos += 8
        Dim ms As New MemoryStream()
        Do
            Dim n = I32()
            If n = 0 Then Return ms.ToArray()
            ms.Write(b, Pos, n)
            Pos += n
        Loop
    End Function

    ''' <summary>One RPC parameter: name, status, TYPE_INFO and value, as a canonical type and .NET value.</summary>
    Public Function Param() As Param
        Dim prm As New Param With {.Name = Chars(U8())}
        Dim isDefault = (U8() And 2) <> 0    ' status: a parameter whose value is Nothing is sent as "default"
        Dim ty = U8()
        Dim v As Object = Nothing
        Select Case ty
            Case &H26     ' INTN
                prm.Type = {"", "tinyint", "smallint", "", "int", "", "", "", "bigint"}(U8())
                Select Case U8()
                    Case 1 : v = CLng(U8())
                    Case 2 : v = CLng(BitConverter.ToInt16(Bytes(2), 0))
                    Case 4 : v = CLng(I32())
                    Case 8 : v = BitConverter.ToInt64(Bytes(8), 0)
                End Select
            Case &H68     ' BITN
                U8()
                prm.Type = "bit"
                If U8() > 0 Then v = U8() <> 0
            Case &H6D     ' FLTN
                prm.Type = If(U8() = 4, "real", "float")
                Dim n = U8()
                If n = 4 Then v = CDbl(BitConverter.ToSingle(Bytes(4), 0))
                If n = 8 Then v = BitConverter.ToDouble(Bytes(8), 0)
            Case &H6A, &H6C   ' DECIMALN, NUMERICN
                U8()
                Dim precision = U8(), scale = U8()
                prm.Type = $"decimal({precision},{scale})"
                Dim n = U8()
                If n > 0 Then
                    Dim positive = U8() = 1
                    Dim mag(15) As Byte
                    Array.Copy(Bytes(n - 1), mag, n - 1)
                    v = New Decimal(BitConverter.ToInt32(mag, 0), BitConverter.ToInt32(mag, 4), BitConverter.ToInt32(mag, 8), Not positive, scale)
                End If
            Case &H6E     ' MONEYN
                U8()
                prm.Type = "decimal(19,4)"
                Dim n = U8()
                If n = 4 Then v = I32() / 10000D
                If n = 8 Then v = ((CLng(I32()) << 32) Or (CLng(I32()) And &HFFFFFFFFL)) / 10000D
            Case &H6F     ' DATETIMN
                U8()
                prm.Type = "datetime"
                Dim n = U8()
                If n = 4 Then v = Day0.AddDays(U16()).AddMinutes(U16())
                If n = 8 Then v = Day0.AddDays(I32()).AddTicks(CLng(Math.Round((CLng(I32()) And &HFFFFFFFFL) * TimeSpan.TicksPerSecond / 300.0)))
            Case &H28, &H29, &H2A, &H2B    ' DATEN, TIMEN, DATETIME2N, DATETIMEOFFSETN
                Dim scale = If(ty = &H28, 0, U8())
                prm.Type = "datetime"
                Dim n = U8()
                If n > 0 Then
                    Dim timeLen = n - If(ty = &H28, n, If(ty = &H29, 0, If(ty = &H2A, 3, 5)))
                    Dim time = TimeSpan.FromTicks(UInt(timeLen) * CLng(Math.Pow(10, 7 - scale)))
                    Dim d = If(ty = &H29, Day0, DateTime.MinValue.AddDays(UInt(3))).Add(time)
                    If ty = &H2B Then d = d.AddMinutes(BitConverter.ToInt16(Bytes(2), 0))
                    v = d
                End If
            Case &HE7, &HEF, &HA7, &HAF   ' NVARCHAR, NCHAR, VARCHAR, CHAR
                Dim max = U16()
                Dim coll = Bytes(5)
                prm.Type = "nvarchar"
                Dim raw = VarBytes(max)
                If raw IsNot Nothing Then v = If(ty = &HE7 OrElse ty = &HEF, Encoding.Unicode, CodePage(coll)).GetString(raw)
            Case &HA5, &HAD   ' VARBINARY, BINARY
                prm.Type = "varbinary"
                v = VarBytes(U16())
            Case &H24     ' GUID
                U8()
                prm.Type = "nvarchar"
                If U8() = 16 Then v = New Guid(Bytes(16)).ToString().ToUpperInvariant()
            Case Else
                ' Parameters of other types, such as xml, sql_variant or table-valued ones, are
                ' refused here with this error, while SQL Server accepts them.
                Throw New SqlError(8016, $"The incoming RPC has a parameter of a type not supported here (0x{ty:X2}).")
        End Select
        prm.Value = If(v, DBNull.Value)
        If isDefault Then prm.Type = Nothing
        Return prm
    End Function

    Private Shared Function CodePage(coll As Byte()) As Encoding
        If (coll(3) And 4) <> 0 Then Return Encoding.UTF8
        Try
            Return Encoding.GetEncoding(New Globalization.CultureInfo(BitConverter.ToInt32(coll, 0) And &HFFFFF).TextInfo.ANSICodePage)
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException
            Return Encoding.GetEncoding(1252)
        End Try
    End Function
End Class
