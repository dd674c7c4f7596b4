Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports System.Numerics
Imports System.Text
Imports MySqlConnector

''' <summary>Reads a TDS request body (little-endian unless said otherwise).</summary>
Friend Class TdsReader
    Public ReadOnly Data As Byte()
    Public Pos As Integer

    Public Sub New(Data As Byte())
        Me.Data = Data
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Pos >= Data.Length
        End Get
    End Property

    Public Function ReadByte() As Byte
        Pos += 1
        Return Data(Pos - 1)
    End Function

    Public Function ReadBytes(Count As Integer) As Byte()
        Dim b(Count - 1) As Byte
        Array.Copy(Data, Pos, b, 0, Count)
        Pos += Count
        Return b
    End Function

    Public Function ReadUInt16() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(Data, Pos - 2)
    End Function

    Public Function ReadInt32() As Integer
        Pos += 4
        Return BitConverter.ToInt32(Data, Pos - 4)
    End Function

    Public Function ReadInt64() As Long
        Pos += 8
        Return BitConverter.ToInt64(Data, Pos - 8)
    End Function

    Public Function ReadUnicode(Chars As Integer) As String
        Pos += Chars * 2
        Return Encoding.Unicode.GetString(Data, Pos - Chars * 2, Chars * 2)
    End Function

    Public Function ReadBVarchar() As String
        Return ReadUnicode(ReadByte())
    End Function

    ''' <summary>Skips the ALL_HEADERS block that starts SQL batch and RPC requests.</summary>
    Public Sub SkipAllHeaders()
        ' In this stub the whole ALL_HEADERS block is stepped over unread, so a transaction
        ' descriptor sent in it has no effect, unlike SQL Server, which binds the request to that
        ' transaction; a length below 4 or past the end of the data leaves Pos unchanged.
        Dim total = BitConverter.ToInt32(Data, Pos)
        If total >= 4 AndAlso total <= Data.Length - Pos Then Pos += total
    End Sub

    ''' <summary>A PLP (partially length-prefixed) value; Nothing for NULL.</summary>
    Public Function ReadPlp() As Byte()
        Dim total = ReadInt64()
        If total = -1 Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim chunk = ReadInt32()
            If chunk = 0 Then Exit Do
            ms.Write(Data, Pos, chunk)
            Pos += chunk
        Loop
        Return ms.ToArray()
    End Function
End Class

''' <summary>Buffers a TDS response and sends it in packets of the negotiated size.</summary>
Friend Class TdsWriter
    Private ReadOnly _Out As Stream
    Private _Buf As New MemoryStream
    Private _PacketId As Integer
    Public PacketSize As Integer = 4096
    Public Spid As Integer

    Public Sub New(Out As Stream)
        _Out = Out
    End Sub

    Public ReadOnly Property Length As Long
        Get
            Return _Buf.Length
        End Get
    End Property

    ''' <summary>Drops what was written after Mark (only within the current token).</summary>
    Public Sub Truncate(Mark As Long)
        _Buf.SetLength(Mark)
    End Sub

    Public Sub WriteByte(b As Byte)
        _Buf.WriteByte(b)
    End Sub

    Public Sub WriteBytes(b As Byte())
        _Buf.Write(b, 0, b.Length)
    End Sub

    Public Sub WriteUInt16(v As Integer)
        _Buf.WriteByte(CByte(v And &HFF))
        _Buf.WriteByte(CByte((v >> 8) And &HFF))
    End Sub

    Public Sub WriteUInt16BE(v As Integer)
        _Buf.WriteByte(CByte((v >> 8) And &HFF))
        _Buf.WriteByte(CByte(v And &HFF))
    End Sub

    Public Sub WriteInt32(v As Integer)
        WriteBytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub WriteInt64(v As Long)
        WriteBytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub WriteBVarchar(s As String)
        s = If(s, "")
        If s.Length > 255 Then s = s.Substring(0, 255)
        WriteByte(CByte(s.Length))
        WriteBytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub WriteUsVarchar(s As String)
        s = If(s, "")
        If s.Length > 32767 Then s = s.Substring(0, 32767)
        WriteUInt16(s.Length)
        WriteBytes(Encoding.Unicode.GetBytes(s))
    End Sub

    ''' <summary>Sends the full packets buffered so far, keeping the rest (call between tokens only).</summary>
    Public Sub FlushFull()
        Dim Payload = PacketSize - 8
        If _Buf.Length <= Payload * 4 Then Return
        Dim Data = _Buf.GetBuffer()
        Dim Total = CInt(_Buf.Length), Offset = 0
        While Total - Offset > Payload
            SendPacket(Data, Offset, Payload, False)
            Offset += Payload
        End While
        Dim Rest As New MemoryStream
        Rest.Write(Data, Offset, Total - Offset)
        _Buf = Rest
    End Sub

    ''' <summary>Sends everything buffered; the last packet carries EOM.</summary>
    Public Sub Finish(Optional PacketType As Byte = 4)
        Dim Payload = PacketSize - 8
        Dim Data = _Buf.GetBuffer()
        Dim Total = CInt(_Buf.Length), Offset = 0
        Do
            Dim n = Math.Min(Payload, Total - Offset)
            SendPacket(Data, Offset, n, Offset + n >= Total, PacketType)
            Offset += n
        Loop While Offset < Total
        _Out.Flush()
        _Buf = New MemoryStream
    End Sub

    Private Sub SendPacket(Data As Byte(), Offset As Integer, Count As Integer, Last As Boolean, Optional PacketType As Byte = 4)
        Dim p(Count + 7) As Byte
        p(0) = PacketType
        p(1) = If(Last, CByte(1), CByte(0))
        p(2) = CByte((Count + 8) >> 8)
        p(3) = CByte((Count + 8) And &HFF)
        p(4) = CByte((Spid >> 8) And &HFF)
        p(5) = CByte(Spid And &HFF)
        _PacketId = (_PacketId + 1) Mod 256
        p(6) = CByte(_PacketId)
        Array.Copy(Data, Offset, p, 8, Count)
        _Out.Write(p, 0, p.Length)
    End Sub
End Class

''' <summary>A TDS type (TYPE_INFO): decodes request values and encodes result values.</summary>
Friend Class TdsType
    Public Const INTN As Byte = &H26, BITN As Byte = &H68, DECIMALN As Byte = &H6A, NUMERICN As Byte = &H6C,
        FLTN As Byte = &H6D, MONEYN As Byte = &H6E, DATETIMN As Byte = &H6F, DATEN As Byte = &H28,
        TIMEN As Byte = &H29, DATETIME2N As Byte = &H2A, GUIDN As Byte = &H24, NVARCHAR As Byte = &HE7,
        NCHAR As Byte = &HEF, BIGVARCHAR As Byte = &HA7, BIGCHAR As Byte = &HAF, BIGVARBINARY As Byte = &HA5,
        BIGBINARY As Byte = &HAD
    ''' <summary>SQL_Latin1_General_CP1_CI_AS.</summary>
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly Day0 As New DateTime(1900, 1, 1)

    Public Code As Byte
    ''' <summary>Length in bytes; &amp;HFFFF for (MAX).</summary>
    Public MaxLen As Integer
    Public Precision As Byte
    Public Scale As Byte

    Public Sub New(Code As Byte, Optional MaxLen As Integer = 0, Optional Precision As Byte = 0, Optional Scale As Byte = 0)
        Me.Code = Code : Me.MaxLen = MaxLen : Me.Precision = Precision : Me.Scale = Scale
    End Sub

    Private ReadOnly Property IsText As Boolean
        Get
            Return Code = NVARCHAR OrElse Code = NCHAR OrElse Code = BIGVARCHAR OrElse Code = BIGCHAR
        End Get
    End Property

    Private ReadOnly Property IsLong As Boolean
        Get
            Return IsText OrElse Code = BIGVARBINARY OrElse Code = BIGBINARY
        End Get
    End Property

    Private Shared Function DecimalLen(Precision As Integer) As Integer
        Return If(Precision <= 9, 5, If(Precision <= 19, 9, If(Precision <= 28, 13, 17)))
    End Function

    Private Shared Function TimeLen(Scale As Integer) As Integer
        Return If(Scale <= 2, 3, If(Scale <= 4, 4, 5))
    End Function

    Public Shared Function Read(r As TdsReader) As TdsType
        Dim t As New TdsType(r.ReadByte())
        Select Case t.Code
            Case INTN, BITN, FLTN, MONEYN, DATETIMN, GUIDN
                t.MaxLen = r.ReadByte()
            Case DECIMALN, NUMERICN
                t.MaxLen = r.ReadByte() : t.Precision = r.ReadByte() : t.Scale = r.ReadByte()
            Case DATEN
            Case TIMEN, DATETIME2N
                t.Scale = r.ReadByte()
            Case NVARCHAR, NCHAR, BIGVARCHAR, BIGCHAR
                t.MaxLen = r.ReadUInt16()
                ' The five collation bytes are skipped unread, and ReadValue and WriteValue treat
                ' every non-Unicode text as Latin1, unlike SQL Server, which uses the code page of
                ' the collation; code page 1252 differs from Latin1 in bytes 0x80 to 0x9F.
                r.Pos += 5
            Case BIGVARBINARY, BIGBINARY
                t.MaxLen = r.ReadUInt16()
            Case Else
                ' Any other TYPE_INFO code, such as TEXT, NTEXT, IMAGE, XML or DATETIMEOFFSET,
                ' ends the read with NotSupportedException in this stub, while SQL Server accepts
                ' these types.
                Throw New NotSupportedException(String.Format("TDS type 0x{0:X2} is not supported by the stand-in", t.Code))
        End Select
        Return t
    End Function

    Public Sub WriteInfo(w As TdsWriter)
        w.WriteByte(Code)
        Select Case Code
            Case INTN, BITN, FLTN, MONEYN, DATETIMN, GUIDN
                w.WriteByte(CByte(MaxLen))
            Case DECIMALN, NUMERICN
                w.WriteByte(CByte(DecimalLen(Precision))) : w.WriteByte(Precision) : w.WriteByte(Scale)
            Case TIMEN, DATETIME2N
                w.WriteByte(Scale)
            Case NVARCHAR, NCHAR, BIGVARCHAR, BIGCHAR
                ' Every text column is described with this one fixed collation, whatever the
                ' source column uses; SQL Server sends each column's own collation.
                w.WriteUInt16(MaxLen) : w.WriteBytes(Collation)
            Case BIGVARBINARY, BIGBINARY
                w.WriteUInt16(MaxLen)
        End Select
    End Sub

    ''' <summary>Reads a value of this type; DBNull.Value for NULL.</summary>
    Public Function ReadValue(r As TdsReader) As Object
        Dim b As Byte()
        If IsLong Then
            If MaxLen = &HFFFF Then
                b = r.ReadPlp()
            Else
                Dim n = r.ReadUInt16()
                b = If(n = &HFFFF, Nothing, r.ReadBytes(n))
            End If
            If b Is Nothing Then Return DBNull.Value
            If Code = NVARCHAR OrElse Code = NCHAR Then Return Encoding.Unicode.GetString(b)
            If IsText Then Return Encoding.Latin1.GetString(b)
            Return b
        End If
        Dim Len As Integer = r.ReadByte()
        If Len = 0 Then Return DBNull.Value
        b = r.ReadBytes(Len)
        Select Case Code
            Case INTN
                Select Case Len
                    Case 1 : Return b(0)
                    Case 2 : Return BitConverter.ToInt16(b, 0)
                    Case 4 : Return BitConverter.ToInt32(b, 0)
                    Case Else : Return BitConverter.ToInt64(b, 0)
                End Select
            Case BITN
                Return b(0) <> 0
            Case FLTN
                Return If(Len = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
            Case MONEYN
                If Len = 4 Then Return BitConverter.ToInt32(b, 0) / 10000D
                Return ((CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4)) / 10000D
            Case DECIMALN, NUMERICN
                Dim m As New BigInteger(b.Skip(1).Concat(New Byte() {0}).ToArray())
                Dim s = m.ToString().PadLeft(Scale + 1, "0"c)
                Dim v = Decimal.Parse(s.Insert(s.Length - Scale, "."), CultureInfo.InvariantCulture)
                Return If(b(0) = 0, -v, v)
            Case DATETIMN
                If Len = 4 Then Return Day0.AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                Return Day0.AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Floor(BitConverter.ToUInt32(b, 4) / 0.3 + 0.5))
            Case DATEN
                Return DateTime.MinValue.AddDays(Int24(b, 0))
            Case TIMEN
                Return New TimeSpan(Units(b, 0, Len) * TickFactor())
            Case DATETIME2N
                Return DateTime.MinValue.AddDays(Int24(b, Len - 3)).AddTicks(Units(b, 0, Len - 3) * TickFactor())
            Case GUIDN
                Return New Guid(b)
        End Select
        Return DBNull.Value
    End Function

    Private Shared Function Int24(b As Byte(), Offset As Integer) As Integer
        Return b(Offset) Or (CInt(b(Offset + 1)) << 8) Or (CInt(b(Offset + 2)) << 16)
    End Function

    Private Shared Function Units(b As Byte(), Offset As Integer, Count As Integer) As Long
        Dim v As Long = 0
        For i = Count - 1 To 0 Step -1
            v = (v << 8) Or b(Offset + i)
        Next
        Return v
    End Function

    Private Function TickFactor() As Long
        Return CLng(Math.Pow(10, 7 - Scale))
    End Function

    Private Shared Function AsDate(v As Object) As DateTime
        If TypeOf v Is DateTime Then Return CType(v, DateTime)
        If TypeOf v Is DateOnly Then Return CType(v, DateOnly).ToDateTime(TimeOnly.MinValue)
        Return DateTime.Parse(v.ToString(), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Writes a value as this type (DBNull or Nothing for NULL).</summary>
    Public Sub WriteValue(w As TdsWriter, v As Object)
        Dim IsNull = v Is Nothing OrElse TypeOf v Is DBNull
        If IsLong Then
            Dim b As Byte() = Nothing
            If Not IsNull Then
                If Code = NVARCHAR OrElse Code = NCHAR Then
                    b = Encoding.Unicode.GetBytes(AsText(v))
                ElseIf IsText Then
                    b = Encoding.Latin1.GetBytes(AsText(v))
                ElseIf TypeOf v Is Byte() Then
                    b = CType(v, Byte())
                ElseIf TypeOf v Is Guid Then
                    b = CType(v, Guid).ToByteArray()
                Else
                    b = Encoding.UTF8.GetBytes(v.ToString())
                End If
            End If
            If MaxLen = &HFFFF Then
                If b Is Nothing Then w.WriteInt64(-1) : Return
                w.WriteInt64(b.Length)
                If b.Length > 0 Then w.WriteInt32(b.Length) : w.WriteBytes(b)
                w.WriteInt32(0)
            Else
                If b Is Nothing Then w.WriteUInt16(&HFFFF) : Return
                If b.Length > MaxLen Then Array.Resize(b, MaxLen)
                w.WriteUInt16(b.Length) : w.WriteBytes(b)
            End If
            Return
        End If
        If IsNull Then w.WriteByte(0) : Return
        Select Case Code
            Case INTN
                Dim n = Convert.ToInt64(v, CultureInfo.InvariantCulture)
                w.WriteByte(CByte(MaxLen))
                w.WriteBytes(BitConverter.GetBytes(n).Take(MaxLen).ToArray())
            Case BITN
                w.WriteByte(1)
                w.WriteByte(If(CBool(If(TypeOf v Is Byte(), CType(v, Byte())(0), v)), CByte(1), CByte(0)))
            Case FLTN
                w.WriteByte(CByte(MaxLen))
                If MaxLen = 4 Then w.WriteBytes(BitConverter.GetBytes(CSng(v))) Else w.WriteBytes(BitConverter.GetBytes(CDbl(v)))
            Case MONEYN
                Dim n = CLng(Math.Round(CDec(v) * 10000D))
                w.WriteByte(CByte(MaxLen))
                If MaxLen = 4 Then
                    w.WriteInt32(CInt(n))
                Else
                    w.WriteInt32(CInt(n >> 32)) : w.WriteInt32(CInt(n And &HFFFFFFFFL))
                End If
            Case DECIMALN, NUMERICN
                Dim d = CDec(v)
                Dim Bits = Decimal.GetBits(d)
                Dim m As New BigInteger(New Byte() {}.Concat(BitConverter.GetBytes(Bits(0))).Concat(BitConverter.GetBytes(Bits(1))).Concat(BitConverter.GetBytes(Bits(2))).Concat(New Byte() {0}).ToArray())
                Dim s = (Bits(3) >> 16) And &HFF
                If s < Scale Then m *= BigInteger.Pow(10, Scale - s)
                If s > Scale Then m = BigInteger.Divide(m + BigInteger.Pow(10, s - Scale) / 2, BigInteger.Pow(10, s - Scale))
                Dim Len = DecimalLen(Precision)
                If m >= BigInteger.Pow(256, Len - 1) Then Throw New OverflowException(String.Format("{0} does not fit decimal({1},{2})", d, Precision, Scale))
                Dim mb = m.ToByteArray()
                Dim Out(Len - 2) As Byte
                Array.Copy(mb, Out, Math.Min(mb.Length, Len - 1))
                w.WriteByte(CByte(Len))
                w.WriteByte(If(d < 0, CByte(0), CByte(1)))
                w.WriteBytes(Out)
            Case DATETIMN
                Dim d = AsDate(v)
                w.WriteByte(CByte(MaxLen))
                If MaxLen = 4 Then
                    w.WriteUInt16(CInt((d.Date - Day0).TotalDays)) : w.WriteUInt16(CInt(d.TimeOfDay.TotalMinutes))
                Else
                    w.WriteInt32(CInt((d.Date - Day0).TotalDays))
                    w.WriteInt32(CInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
                End If
            Case DATEN
                w.WriteByte(3)
                WriteUnits(w, CLng((AsDate(v).Date - DateTime.MinValue).TotalDays), 3)
            Case TIMEN
                Dim ts As TimeSpan = If(TypeOf v Is TimeSpan, CType(v, TimeSpan), TimeSpan.Parse(v.ToString(), CultureInfo.InvariantCulture))
                w.WriteByte(CByte(TimeLen(Scale)))
                WriteUnits(w, ts.Ticks \ TickFactor(), TimeLen(Scale))
            Case DATETIME2N
                Dim d = AsDate(v)
                w.WriteByte(CByte(TimeLen(Scale) + 3))
                WriteUnits(w, d.TimeOfDay.Ticks \ TickFactor(), TimeLen(Scale))
                WriteUnits(w, CLng((d.Date - DateTime.MinValue).TotalDays), 3)
            Case GUIDN
                Dim g As Guid = If(TypeOf v Is Guid, CType(v, Guid), If(TypeOf v Is Byte(), New Guid(CType(v, Byte())), Guid.Parse(v.ToString())))
                w.WriteByte(16) : w.WriteBytes(g.ToByteArray())
        End Select
    End Sub

    Private Shared Function AsText(v As Object) As String
        If TypeOf v Is Byte() Then Return Encoding.UTF8.GetString(CType(v, Byte()))
        If TypeOf v Is DateTime Then Return CType(v, DateTime).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF", CultureInfo.InvariantCulture).TrimEnd("."c)
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    Private Shared Sub WriteUnits(w As TdsWriter, v As Long, Count As Integer)
        For i = 0 To Count - 1
            w.WriteByte(CByte((v >> (8 * i)) And &HFF))
        Next
    End Sub

    ''' <summary>The TDS type a MariaDB result column is sent as.</summary>
    Public Shared Function FromColumn(c As DbColumn, IsBit As Boolean) As TdsType
        Dim t = If(c.DataType, GetType(String))
        Dim Provider = If(TypeOf c Is MySqlDbColumn, CType(c, MySqlDbColumn).ProviderType, MySqlDbType.VarChar)
        Dim Size = If(c.ColumnSize, 0)
        If t Is GetType(Boolean) OrElse (Provider = MySqlDbType.Bit AndAlso Size <= 1) Then Return New TdsType(BITN, 1)
        If IsBit AndAlso (t Is GetType(Integer) OrElse t Is GetType(Long) OrElse t Is GetType(Decimal)) Then Return New TdsType(BITN, 1)
        Select Case True
            Case t Is GetType(Byte) : Return New TdsType(INTN, 1)
            Case t Is GetType(SByte), t Is GetType(Short) : Return New TdsType(INTN, 2)
            Case t Is GetType(UShort), t Is GetType(Integer) : Return New TdsType(INTN, 4)
            Case t Is GetType(UInteger), t Is GetType(Long), t Is GetType(ULong) : Return New TdsType(INTN, 8)
            Case t Is GetType(Decimal)
                Dim s = CByte(Math.Min(38, Math.Max(0, If(c.NumericScale, 0))))
                Return New TdsType(DECIMALN, 17, CByte(Math.Max(s, Math.Min(38, Math.Max(1, If(c.NumericPrecision, 38))))), s)
            Case t Is GetType(Double) : Return New TdsType(FLTN, 8)
            Case t Is GetType(Single) : Return New TdsType(FLTN, 4)
            Case t Is GetType(DateTime), t Is GetType(DateOnly)
                If Provider = MySqlDbType.Date OrElse Provider = MySqlDbType.Newdate Then Return New TdsType(DATEN)
                Return New TdsType(DATETIME2N, 0, 0, 7)
            Case t Is GetType(TimeSpan) : Return New TdsType(TIMEN, 0, 0, 7)
            Case t Is GetType(Guid) : Return New TdsType(GUIDN, 16)
            Case t Is GetType(Byte())
                Return New TdsType(BIGVARBINARY, If(Size > 0 AndAlso Size <= 8000, Size, &HFFFF))
            Case Else
                Return New TdsType(NVARCHAR, If(Size > 0 AndAlso Size <= 4000, Size * 2, &HFFFF))
        End Select
    End Function
End Class
