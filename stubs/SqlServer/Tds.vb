' Stand-in for Microsoft SQL Server: TDS packets, tokens and the encoding of values.
Imports System.IO
Imports System.Numerics

''' <summary>
''' Imitates SQL Server's TDS wire format. ReadMessage joins incoming packets until one carries the
''' end-of-message status bit, and SendMessage splits outgoing data into PacketSize chunks.
''' TokenWriter builds response token streams: column metadata, row values, DONE, ENVCHANGE, and
''' info or error tokens. TdsReader walks a request payload with a moving position, and
''' RpcParam.Read uses it to decode RPC parameters one after another.
''' </summary>
Public Class TdsMessage
    Public Type As Byte
    Public Status As Byte
    Public Data As Byte()
End Class

''' <summary>A result column as sent in COLMETADATA.</summary>
Public Class TdsColumn
    Public Name As String
    Public Kind As String  ' int1 int2 int4 int8 bit float4 float8 decimal datetime nvarchar nvarcharmax varbinarymax
    Public Precision As Byte = 38
    Public Scale As Byte
    Public MaxChars As Integer
End Class

Public Class TdsIO
    Private ReadOnly s As Stream
    Public PacketSize As Integer = 4096
    Public Sub New(stream As Stream)
        s = stream
    End Sub

    Private Function ReadExact(buf As Byte(), off As Integer, n As Integer) As Boolean
        While n > 0
            Dim r = s.Read(buf, off, n)
            If r <= 0 Then Return False
            off += r : n -= r
        End While
        Return True
    End Function

    ''' <summary>Reads one message (all packets up to EOM); Nothing at end of stream.</summary>
    Public Function ReadMessage() As TdsMessage
        Dim ms As New MemoryStream
        Dim m As New TdsMessage
        Dim first = True
        Do
            Dim h(7) As Byte
            If Not ReadExact(h, 0, 8) Then Return Nothing
            Dim len = (CInt(h(2)) << 8) Or h(3)
            Dim body(len - 9) As Byte
            If len > 8 AndAlso Not ReadExact(body, 0, len - 8) Then Return Nothing
            If first Then
                m.Type = h(0) : m.Status = h(1) : first = False
            End If
            ms.Write(body, 0, Math.Max(0, len - 8))
            If (h(1) And 1) = 1 Then Exit Do
        Loop
        m.Data = ms.ToArray()
        Return m
    End Function

    Public Sub SendMessage(type As Byte, data As Byte())
        Dim max = PacketSize - 8
        Dim off = 0
        Dim pid As Byte = 1
        Do
            Dim n = Math.Min(max, data.Length - off)
            Dim last = off + n >= data.Length
            Dim pkt(n + 7) As Byte
            pkt(0) = type
            pkt(1) = CByte(If(last, 1, 0))
            pkt(2) = CByte((n + 8) >> 8)
            pkt(3) = CByte((n + 8) And &HFF)
            ' Bytes 4 and 5 are always written as zero in this stub, whereas SQL Server puts the
            ' session's process id into them.
            pkt(4) = 0 : pkt(5) = 0
            pkt(6) = pid : pkt(7) = 0
            Buffer.BlockCopy(data, off, pkt, 8, n)
            s.Write(pkt, 0, pkt.Length)
            pid = CByte((pid + 1) And &HFF)
            off += n
            If last Then Exit Do
        Loop
        s.Flush()
    End Sub
End Class

''' <summary>Builds a token stream.</summary>
Public Class TokenWriter
    Public ReadOnly Buf As New MemoryStream
    ''' <summary>
    ''' Every nvarchar and nvarchar(max) column is tagged with this one fixed collation, whereas SQL
    ''' Server sends each column's own collation.
    ''' </summary>
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Sub U8(b As Integer)
        Buf.WriteByte(CByte(b And &HFF))
    End Sub
    Public Sub U16(v As Integer)
        U8(v) : U8(v >> 8)
    End Sub
    Public Sub U32(v As Long)
        U8(CInt(v And &HFF)) : U8(CInt((v >> 8) And &HFF)) : U8(CInt((v >> 16) And &HFF)) : U8(CInt((v >> 24) And &HFF))
    End Sub
    Public Sub U64(v As Long)
        U32(v And &HFFFFFFFFL) : U32((v >> 32) And &HFFFFFFFFL)
    End Sub
    Public Sub Bytes(b As Byte())
        Buf.Write(b, 0, b.Length)
    End Sub
    Public Sub BVarchar(s As String)
        U8(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub UsVarchar(s As String)
        U16(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub EnvChange(type As Integer, newV As String, oldV As String)
        Dim nb = Encoding.Unicode.GetBytes(newV), ob = Encoding.Unicode.GetBytes(oldV)
        U8(&HE3) : U16(3 + nb.Length + ob.Length) : U8(type)
        U8(newV.Length) : Bytes(nb) : U8(oldV.Length) : Bytes(ob)
    End Sub
    Public Sub EnvChangeBin(type As Integer, newV As Byte(), oldV As Byte())
        U8(&HE3) : U16(3 + newV.Length + oldV.Length) : U8(type)
        U8(newV.Length) : Bytes(newV) : U8(oldV.Length) : Bytes(oldV)
    End Sub

    Public Sub Done(token As Integer, status As Integer, curCmd As Integer, count As Long)
        U8(token) : U16(status) : U16(curCmd) : U64(count)
    End Sub

    Public Sub InfoOrError(isError As Boolean, number As Integer, state As Integer, severity As Integer, msg As String, server As String, proc As String, line As Integer)
        Dim body As New TokenWriter
        body.U32(number) : body.U8(state) : body.U8(severity)
        body.UsVarchar(msg) : body.BVarchar(server) : body.BVarchar(proc) : body.U32(line)
        U8(If(isError, &HAA, &HAB)) : U16(CInt(body.Buf.Length)) : Bytes(body.Buf.ToArray())
    End Sub

    Public Sub TypeInfo(c As TdsColumn)
        Select Case c.Kind
            Case "int1" : U8(&H26) : U8(1)
            Case "int2" : U8(&H26) : U8(2)
            Case "int4" : U8(&H26) : U8(4)
            Case "int8" : U8(&H26) : U8(8)
            Case "bit" : U8(&H68) : U8(1)
            Case "float4" : U8(&H6D) : U8(4)
            Case "float8" : U8(&H6D) : U8(8)
            ' The decimal length is always 17 here, and Value always writes 17 bytes too, whereas
            ' SQL Server sends 5, 9, 13 or 17 depending on precision.
            Case "decimal" : U8(&H6A) : U8(17) : U8(c.Precision) : U8(c.Scale)
            Case "datetime" : U8(&H6F) : U8(8)
            Case "nvarchar" : U8(&HE7) : U16(Math.Max(1, c.MaxChars) * 2) : Bytes(Collation)
            Case "nvarcharmax" : U8(&HE7) : U16(&HFFFF) : Bytes(Collation)
            Case "varbinarymax" : U8(&HA5) : U16(&HFFFF)
            Case "guid" : U8(&H24) : U8(16)
        End Select
    End Sub

    Public Sub ColMetadata(cols As List(Of TdsColumn))
        U8(&H81) : U16(cols.Count)
        For Each c In cols
            U32(0) : U16(&H9) ' nullable, updateable unknown
            TypeInfo(c)
            BVarchar(c.Name)
        Next
    End Sub

    Public Sub Value(c As TdsColumn, v As Object)
        Dim isNull = v Is Nothing OrElse TypeOf v Is DBNull
        Select Case c.Kind
            Case "int1", "int2", "int4", "int8"
                If isNull Then U8(0) : Return
                Dim l = Convert.ToInt64(v)
                Select Case c.Kind
                    Case "int1" : U8(1) : U8(CInt(l))
                    Case "int2" : U8(2) : U16(CInt(l))
                    Case "int4" : U8(4) : U32(l)
                    Case Else : U8(8) : U64(l)
                End Select
            Case "bit"
                If isNull Then U8(0) : Return
                U8(1) : U8(If(Convert.ToBoolean(v), 1, 0))
            Case "float4"
                If isNull Then U8(0) : Return
                U8(4) : Bytes(BitConverter.GetBytes(Convert.ToSingle(v)))
            Case "float8"
                If isNull Then U8(0) : Return
                U8(8) : Bytes(BitConverter.GetBytes(Convert.ToDouble(v)))
            Case "decimal"
                If isNull Then U8(0) : Return
                Dim d = Convert.ToDecimal(v)
                Dim bi = DecimalToScaled(d, c.Scale)
                U8(17) : U8(If(bi.Sign < 0, 0, 1))
                Dim mag = BigInteger.Abs(bi).ToByteArray()
                Dim b16(15) As Byte
                Buffer.BlockCopy(mag, 0, b16, 0, Math.Min(16, mag.Length))
                Bytes(b16)
            Case "datetime"
                If isNull Then U8(0) : Return
                U8(8) : DateTimeBytes(ToDateTime(v))
            Case "guid"
                If isNull Then U8(0) : Return
                U8(16) : Bytes(CType(v, Guid).ToByteArray())
            Case "nvarchar"
                If isNull Then U16(&HFFFF) : Return
                Dim b = Encoding.Unicode.GetBytes(ToText(v))
                U16(b.Length) : Bytes(b)
            Case "nvarcharmax"
                If isNull Then U64(-1) : Return
                Plp(Encoding.Unicode.GetBytes(ToText(v)))
            Case "varbinarymax"
                If isNull Then U64(-1) : Return
                Plp(CType(v, Byte()))
        End Select
    End Sub

    Private Sub Plp(b As Byte())
        U64(b.Length)
        If b.Length > 0 Then
            U32(b.Length) : Bytes(b)
        End If
        U32(0)
    End Sub

    Public Sub DateTimeBytes(d As DateTime)
        Dim baseD As New DateTime(1900, 1, 1)
        Dim days = CInt(Math.Floor((d.Date - baseD).TotalDays))
        Dim ticks = CLng(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
        If ticks >= 25920000L Then days += 1 : ticks = 0
        U32(days) : U32(ticks)
    End Sub

    Public Shared Function ToDateTime(v As Object) As DateTime
        If TypeOf v Is DateTime Then Return CType(v, DateTime)
        If TypeOf v Is DateTimeOffset Then Return CType(v, DateTimeOffset).LocalDateTime
        If TypeOf v Is DateOnly Then Return CType(v, DateOnly).ToDateTime(TimeOnly.MinValue)
        Return DateTime.Parse(v.ToString(), Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Shared Function ToText(v As Object) As String
        If TypeOf v Is String Then Return CStr(v)
        If TypeOf v Is TimeSpan Then Return CType(v, TimeSpan).ToString("hh\:mm\:ss")
        If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
        If TypeOf v Is IFormattable Then Return CType(v, IFormattable).ToString(Nothing, Globalization.CultureInfo.InvariantCulture)
        Return v.ToString()
    End Function

    Public Shared Function DecimalToScaled(d As Decimal, scale As Integer) As BigInteger
        Dim r = Decimal.Round(d, Math.Min(28, scale), MidpointRounding.AwayFromZero)
        Dim bits = Decimal.GetBits(r)
        Dim mag = (New BigInteger(CUInt(bits(2))) << 64) + (New BigInteger(CUInt(bits(1))) << 32) + New BigInteger(CUInt(bits(0)))
        Dim curScale = (bits(3) >> 16) And &HFF
        If scale > curScale Then mag *= BigInteger.Pow(10, scale - curScale)
        If scale < curScale Then mag /= BigInteger.Pow(10, curScale - scale)
        If (bits(3) And &H80000000) <> 0 Then mag = -mag
        Return mag
    End Function
End Class

''' <summary>Reads the payload of a request.</summary>
Public Class TdsReader
    Public ReadOnly D As Byte()
    Public Pos As Integer
    Public Sub New(data As Byte())
        D = data
    End Sub
    Public Function U8() As Integer
        Pos += 1 : Return D(Pos - 1)
    End Function
    Public Function U16() As Integer
        Pos += 2 : Return D(Pos - 2) Or (CInt(D(Pos - 1)) << 8)
    End Function
    Public Function U32() As Long
        Pos += 4 : Return BitConverter.ToUInt32(D, Pos - 4)
    End Function
    Public Function I32() As Integer
        Pos += 4 : Return BitConverter.ToInt32(D, Pos - 4)
    End Function
    Public Function Take(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Buffer.BlockCopy(D, Pos, b, 0, n)
        Pos += n
        Return b
    End Function
    Public Function UStr(chars As Integer) As String
        Dim s = Encoding.Unicode.GetString(D, Pos, chars * 2)
        Pos += chars * 2
        Return s
    End Function
    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Pos >= D.Length
        End Get
    End Property
    Public Sub SkipAllHeaders()
        If D.Length >= 4 Then
            Dim total = BitConverter.ToInt32(D, 0)
            ' The headers are skipped without being read, so the transaction descriptor is
            ' ignored, whereas SQL Server validates ALL_HEADERS and applies that descriptor.
            If total >= 4 AndAlso total <= D.Length AndAlso total < 1024 Then Pos = total
        End If
    End Sub
End Class

''' <summary>A parameter of an RPC request: its TDS type and value.</summary>
Public Class RpcParam
    Public Name As String = ""
    Public IsOutput As Boolean
    Public TdsType As Integer
    Public MaxLen As Integer
    Public Precision As Integer
    Public Scale As Integer
    Public Value As Object = DBNull.Value

    Public Shared Function Read(r As TdsReader) As RpcParam
        Dim p As New RpcParam
        Dim nl = r.U8()
        p.Name = r.UStr(nl)
        Dim status = r.U8()
        p.IsOutput = (status And 1) = 1
        p.TdsType = r.U8()
        Dim t = p.TdsType
        Select Case t
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24
                p.MaxLen = r.U8()
                Dim l = r.U8()
                If l = 0 Then Return p
                p.Value = FixedValue(t, l, r)
            Case &H30, &H32, &H34, &H38, &H7F, &H3E, &H3B, &H3D, &H3A, &H3C, &H7A
                Dim l = Select_FixedLen(t)
                p.Value = FixedValue(t, l, r)
            Case &H1F
                p.Value = DBNull.Value
            Case &H6A, &H6C, &H37, &H3F
                p.MaxLen = r.U8() : p.Precision = r.U8() : p.Scale = r.U8()
                Dim l = r.U8()
                If l = 0 Then Return p
                Dim sign = r.U8()
                Dim mag = New BigInteger(r.Take(l - 1).Concat({CByte(0)}).ToArray())
                Dim d = CDec(mag) / CDec(Math.Pow(10, p.Scale))
                If p.Scale > 0 Then d = CDec(mag) / PowDec(p.Scale)
                p.Value = If(sign = 0, -d, d)
            Case &H28
                Dim l = r.U8()
                If l = 0 Then Return p
                Dim b = r.Take(3)
                p.Value = New DateTime(1, 1, 1).AddDays(b(0) Or (CInt(b(1)) << 8) Or (CInt(b(2)) << 16))
            Case &H29, &H2A, &H2B
                p.Scale = r.U8()
                Dim l = r.U8()
                If l = 0 Then Return p
                Dim b = r.Take(l)
                Dim tlen = If(p.Scale <= 2, 3, If(p.Scale <= 4, 4, 5))
                Dim units As Long = 0
                For k = tlen - 1 To 0 Step -1
                    units = (units << 8) Or b(k)
                Next
                Dim ts = TimeSpan.FromTicks(units * CLng(Math.Pow(10, 7 - p.Scale)))
                If t = &H29 Then
                    p.Value = ts
                Else
                    Dim days = b(tlen) Or (CInt(b(tlen + 1)) << 8) Or (CInt(b(tlen + 2)) << 16)
                    Dim dt = New DateTime(1, 1, 1).AddDays(days).Add(ts)
                    If t = &H2B Then
                        Dim off = CShort(b(tlen + 3) Or (CInt(b(tlen + 4)) << 8))
                        dt = dt.AddMinutes(off)
                    End If
                    p.Value = dt
                End If
            Case &HA7, &HAF, &HE7, &HEF, &HA5, &HAD
                p.MaxLen = r.U16()
                If t <> &HA5 AndAlso t <> &HAD Then r.Take(5)
                Dim raw As Byte()
                If p.MaxLen = &HFFFF Then
                    raw = ReadPlp(r)
                Else
                    Dim l = r.U16()
                    raw = If(l = &HFFFF, Nothing, r.Take(l))
                End If
                If raw Is Nothing Then Return p
                If t = &HE7 OrElse t = &HEF Then
                    p.Value = Encoding.Unicode.GetString(raw)
                ElseIf t = &HA7 OrElse t = &HAF Then
                    p.Value = Encoding.Latin1.GetString(raw)
                Else
                    p.Value = raw
                End If
            Case &H23, &H63, &H22
                p.MaxLen = CInt(r.U32())
                If t <> &H22 Then r.Take(5)
                Dim l = r.U32()
                If l = &HFFFFFFFFL Then Return p
                Dim raw = r.Take(CInt(l))
                p.Value = If(t = &H63, Encoding.Unicode.GetString(raw), If(t = &H23, Encoding.Latin1.GetString(raw), CObj(raw)))
            Case &HF1
                Dim schemaPresent = r.U8()
                If schemaPresent = 1 Then
                    r.Take(r.U8() * 2) : r.Take(r.U8() * 2) : r.Take(r.U16() * 2)
                End If
                Dim raw = ReadPlp(r)
                If raw IsNot Nothing Then p.Value = Encoding.Unicode.GetString(raw)
            Case Else
                ' Parameter types not matched above throw here, whereas SQL Server also accepts
                ' types such as sql_variant, user-defined types and table-valued parameters.
                Throw New NotSupportedException("RPC parameter type 0x" & t.ToString("X2") & " is not supported by the stand-in")
        End Select
        Return p
    End Function

    Private Shared Function PowDec(n As Integer) As Decimal
        Dim d As Decimal = 1
        For k = 1 To n
            d *= 10
        Next
        Return d
    End Function

    Private Shared Function Select_FixedLen(t As Integer) As Integer
        Select Case t
            Case &H30, &H32 : Return 1
            Case &H34 : Return 2
            Case &H38, &H3B, &H3A, &H7A : Return 4
            Case Else : Return 8
        End Select
    End Function

    Private Shared Function ReadPlp(r As TdsReader) As Byte()
        Dim lo = r.U32(), hi = r.U32()
        If lo = &HFFFFFFFFL AndAlso hi = &HFFFFFFFFL Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim cl = r.U32()
            If cl = 0 Then Exit Do
            ms.Write(r.Take(CInt(cl)), 0, CInt(cl))
        Loop
        Return ms.ToArray()
    End Function

    Private Shared Function FixedValue(t As Integer, l As Integer, r As TdsReader) As Object
        Dim b = r.Take(l)
        Select Case t
            Case &H26, &H30, &H34, &H38, &H7F
                Select Case l
                    Case 1 : Return CByte(b(0))
                    Case 2 : Return BitConverter.ToInt16(b, 0)
                    Case 4 : Return BitConverter.ToInt32(b, 0)
                    Case Else : Return BitConverter.ToInt64(b, 0)
                End Select
            Case &H68, &H32 : Return b(0) <> 0
            Case &H6D, &H3E, &H3B
                Return If(l = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
            Case &H6E, &H3C, &H7A
                If l = 4 Then Return CDec(BitConverter.ToInt32(b, 0)) / 10000D
                Dim v = (CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4)
                Return CDec(v) / 10000D
            Case &H6F, &H3D, &H3A
                If l = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) / 0.3))
            Case &H24 : Return New Guid(b)
        End Select
        Return Nothing
    End Function
End Class
