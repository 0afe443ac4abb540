' Stand-in for Microsoft SQL Server: the TDS data types. Reads the TYPE_INFO and values of the
' parameters that SqlClient sends, and writes the column metadata and values of results, return
' values and output parameters in the types that SqlClient maps back to .NET types.
Imports System.Numerics
Imports System.Text

Namespace Calrevel.Stubs.SqlServer

    ''' <summary>
    ''' Maps TDS type bytes to readers and writers: ReadTypeInfo parses a parameter's TYPE_INFO, and
    ''' ReadValue uses it to turn the wire bytes into .NET values, with DBNull for NULL. On the way
    ''' back, TypeInfoFor or NullableForm picks a TYPE_INFO, WriteTypeInfo sends it, and WriteValue
    ''' fills it. Any type outside these lists throws NotSupportedException, UDT included, where SQL
    ''' Server accepts it. XML schema information is read and dropped. Character data always goes
    ''' through code page 1252 (or Latin-1), whatever collation the client sent, whereas SQL Server
    ''' uses the collation's own code page.
    ''' </summary>
    Public Module TdsTypeIds
        Public Const T_NULL As Byte = &H1F
        Public Const T_INT1 As Byte = &H30
        Public Const T_BIT As Byte = &H32
        Public Const T_INT2 As Byte = &H34
        Public Const T_INT4 As Byte = &H38
        Public Const T_DATETIM4 As Byte = &H3A
        Public Const T_FLT4 As Byte = &H3B
        Public Const T_MONEY As Byte = &H3C
        Public Const T_DATETIME As Byte = &H3D
        Public Const T_FLT8 As Byte = &H3E
        Public Const T_MONEY4 As Byte = &H7A
        Public Const T_INT8 As Byte = &H7F
        Public Const T_GUID As Byte = &H24
        Public Const T_INTN As Byte = &H26
        Public Const T_DECIMAL As Byte = &H37
        Public Const T_NUMERIC As Byte = &H3F
        Public Const T_BITN As Byte = &H68
        Public Const T_DECIMALN As Byte = &H6A
        Public Const T_NUMERICN As Byte = &H6C
        Public Const T_FLTN As Byte = &H6D
        Public Const T_MONEYN As Byte = &H6E
        Public Const T_DATETIMN As Byte = &H6F
        Public Const T_DATEN As Byte = &H28
        Public Const T_TIMEN As Byte = &H29
        Public Const T_DATETIME2N As Byte = &H2A
        Public Const T_DATETIMEOFFSETN As Byte = &H2B
        Public Const T_CHAR As Byte = &H2F
        Public Const T_VARCHAR As Byte = &H27
        Public Const T_BINARY As Byte = &H2D
        Public Const T_VARBINARY As Byte = &H25
        Public Const T_BIGVARBIN As Byte = &HA5
        Public Const T_BIGVARCHR As Byte = &HA7
        Public Const T_BIGBINARY As Byte = &HAD
        Public Const T_BIGCHAR As Byte = &HAF
        Public Const T_NVARCHAR As Byte = &HE7
        Public Const T_NCHAR As Byte = &HEF
        Public Const T_XML As Byte = &HF1
        Public Const T_UDT As Byte = &HF0
        Public Const T_TEXT As Byte = &H23
        Public Const T_IMAGE As Byte = &H22
        Public Const T_NTEXT As Byte = &H63
        Public Const T_SSVARIANT As Byte = &H62

        ''' <summary>Latin1_General_CI_AS (LCID 1033, code page 1252): the collation sent with every text column.</summary>
        Public ReadOnly DefaultCollation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

        Public ReadOnly BaseDate1900 As New DateTime(1900, 1, 1)
        Public ReadOnly BaseDate0001 As New DateTime(1, 1, 1)
    End Module

    ''' <summary>A TYPE_INFO as read from the client (or chosen for a result).</summary>
    Public Class TdsTypeInfo
        Public TypeId As Byte
        Public MaxLength As Integer   ' byte, ushort or long length of the type, where it has one
        Public Precision As Byte
        Public Scale As Byte
        Public Collation As Byte() = Nothing
        Public IsPlp As Boolean

        Public Function Clone() As TdsTypeInfo
            Return DirectCast(Me.MemberwiseClone(), TdsTypeInfo)
        End Function
    End Class

    Public Module TdsTypeCodec

        Private _ansi As Encoding

        ''' <summary>Code page 1252 where Mono has it, else Latin-1.</summary>
        Public Function Ansi() As Encoding
            If _ansi Is Nothing Then
                Try
                    _ansi = Encoding.GetEncoding(1252)
                Catch
                    _ansi = Encoding.GetEncoding(28591)
                End Try
            End If
            Return _ansi
        End Function

        Public Function FixedLength(typeId As Byte) As Integer
            Select Case typeId
                Case T_NULL : Return 0
                Case T_INT1, T_BIT : Return 1
                Case T_INT2 : Return 2
                Case T_INT4, T_DATETIM4, T_FLT4, T_MONEY4 : Return 4
                Case T_MONEY, T_DATETIME, T_FLT8, T_INT8 : Return 8
                Case Else : Return -1
            End Select
        End Function

        ''' <summary>Reads a TYPE_INFO of a parameter (RPC) or of a variant's base type.</summary>
        Public Function ReadTypeInfo(r As TdsReader) As TdsTypeInfo
            Dim ti As New TdsTypeInfo With {.TypeId = r.ReadByte()}
            Select Case ti.TypeId
                Case T_NULL, T_INT1, T_BIT, T_INT2, T_INT4, T_DATETIM4, T_FLT4, T_MONEY, T_DATETIME, T_FLT8, T_MONEY4, T_INT8
                    ti.MaxLength = FixedLength(ti.TypeId)
                Case T_GUID, T_INTN, T_BITN, T_FLTN, T_MONEYN, T_DATETIMN, T_CHAR, T_VARCHAR, T_BINARY, T_VARBINARY
                    ti.MaxLength = r.ReadByte()
                Case T_DECIMAL, T_NUMERIC, T_DECIMALN, T_NUMERICN
                    ti.MaxLength = r.ReadByte()
                    ti.Precision = r.ReadByte()
                    ti.Scale = r.ReadByte()
                Case T_DATEN
                    ti.MaxLength = 3
                Case T_TIMEN, T_DATETIME2N, T_DATETIMEOFFSETN
                    ti.Scale = r.ReadByte()
                Case T_BIGVARBIN, T_BIGBINARY
                    ti.MaxLength = r.ReadUInt16()
                    ti.IsPlp = (ti.MaxLength = &HFFFF)
                Case T_BIGVARCHR, T_BIGCHAR, T_NVARCHAR, T_NCHAR
                    ti.MaxLength = r.ReadUInt16()
                    ti.Collation = r.ReadBytes(5)
                    ti.IsPlp = (ti.MaxLength = &HFFFF)
                Case T_TEXT, T_NTEXT
                    ti.MaxLength = r.ReadInt32()
                    ti.Collation = r.ReadBytes(5)
                Case T_IMAGE
                    ti.MaxLength = r.ReadInt32()
                Case T_XML
                    Dim schemaPresent = r.ReadByte()
                    If schemaPresent <> 0 Then
                        r.ReadBVarChar()
                        r.ReadBVarChar()
                        r.ReadUSVarChar()
                    End If
                    ti.IsPlp = True
                Case T_SSVARIANT
                    ti.MaxLength = r.ReadInt32()
                Case Else
                    Throw New NotSupportedException("parameter data type 0x" & ti.TypeId.ToString("X2") & " is not supported by the stand-in")
            End Select
            Return ti
        End Function

        Private Function ReadPlp(r As TdsReader) As Byte()
            Dim total = r.ReadUInt64()
            If total = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
            Dim ms As New IO.MemoryStream()
            Do
                Dim chunk = r.ReadUInt32()
                If chunk = 0 Then Exit Do
                Dim b = r.ReadBytes(CInt(chunk))
                ms.Write(b, 0, b.Length)
            Loop
            Return ms.ToArray()
        End Function

        ''' <summary>Reads one value of the given type; returns DBNull.Value for NULL.</summary>
        Public Function ReadValue(r As TdsReader, ti As TdsTypeInfo) As Object
            Select Case ti.TypeId
                Case T_NULL
                    Return DBNull.Value
                Case T_INT1, T_BIT, T_INT2, T_INT4, T_DATETIM4, T_FLT4, T_MONEY, T_DATETIME, T_FLT8, T_MONEY4, T_INT8
                    Return DecodeFixed(ti.TypeId, r.ReadBytes(FixedLength(ti.TypeId)), ti)
                Case T_INTN, T_BITN, T_FLTN, T_MONEYN, T_DATETIMN, T_GUID, T_DECIMAL, T_NUMERIC, T_DECIMALN, T_NUMERICN,
                     T_DATEN, T_TIMEN, T_DATETIME2N, T_DATETIMEOFFSETN, T_CHAR, T_VARCHAR, T_BINARY, T_VARBINARY
                    Dim len = r.ReadByte()
                    If len = 0 Then
                        If ti.TypeId = T_CHAR OrElse ti.TypeId = T_VARCHAR Then Return DBNull.Value
                        Return DBNull.Value
                    End If
                    Return DecodeFixed(ti.TypeId, r.ReadBytes(len), ti)
                Case T_BIGVARBIN, T_BIGBINARY, T_BIGVARCHR, T_BIGCHAR, T_NVARCHAR, T_NCHAR, T_XML
                    Dim bytes As Byte()
                    If ti.IsPlp Then
                        bytes = ReadPlp(r)
                    Else
                        Dim len = r.ReadUInt16()
                        bytes = If(len = &HFFFF, Nothing, r.ReadBytes(len))
                    End If
                    If bytes Is Nothing Then Return DBNull.Value
                    Return DecodeBytes(ti.TypeId, bytes)
                Case T_TEXT, T_NTEXT, T_IMAGE
                    Dim len = r.ReadInt32()
                    If len < 0 Then Return DBNull.Value
                    Return DecodeBytes(ti.TypeId, r.ReadBytes(len))
                Case T_SSVARIANT
                    Dim len = r.ReadInt32()
                    If len <= 0 Then Return DBNull.Value
                    Dim endPos = r.Position + len
                    Dim baseType = r.ReadByte()
                    Dim propBytes = r.ReadByte()
                    Dim inner As New TdsTypeInfo With {.TypeId = baseType}
                    Dim value As Object
                    Select Case baseType
                        Case T_DECIMALN, T_NUMERICN
                            inner.Precision = r.ReadByte()
                            inner.Scale = r.ReadByte()
                            value = DecodeFixed(baseType, r.ReadBytes(endPos - r.Position), inner)
                        Case T_TIMEN, T_DATETIME2N, T_DATETIMEOFFSETN
                            inner.Scale = r.ReadByte()
                            value = DecodeFixed(baseType, r.ReadBytes(endPos - r.Position), inner)
                        Case T_BIGVARCHR, T_BIGCHAR, T_NVARCHAR, T_NCHAR
                            r.Skip(5)
                            r.ReadUInt16()
                            value = DecodeBytes(baseType, r.ReadBytes(endPos - r.Position))
                        Case T_BIGVARBIN, T_BIGBINARY
                            r.ReadUInt16()
                            value = r.ReadBytes(endPos - r.Position)
                        Case Else
                            r.Skip(propBytes)
                            value = DecodeFixed(baseType, r.ReadBytes(endPos - r.Position), inner)
                    End Select
                    r.Position = endPos
                    Return value
            End Select
            Throw New NotSupportedException("value of type 0x" & ti.TypeId.ToString("X2"))
        End Function

        Private Function DecodeBytes(typeId As Byte, b As Byte()) As Object
            Select Case typeId
                Case T_NVARCHAR, T_NCHAR, T_NTEXT, T_XML
                    Return Encoding.Unicode.GetString(b)
                Case T_BIGVARCHR, T_BIGCHAR, T_TEXT, T_CHAR, T_VARCHAR
                    Return Ansi().GetString(b)
                Case Else
                    Return b
            End Select
        End Function

        Private Function DecodeFixed(typeId As Byte, b As Byte(), ti As TdsTypeInfo) As Object
            Select Case typeId
                Case T_INT1 : Return CInt(b(0))
                Case T_BIT, T_BITN : Return b(0) <> 0
                Case T_INT2 : Return CInt(BitConverter.ToInt16(b, 0))
                Case T_INT4 : Return BitConverter.ToInt32(b, 0)
                Case T_INT8 : Return BitConverter.ToInt64(b, 0)
                Case T_INTN
                    Select Case b.Length
                        Case 1 : Return CInt(b(0))
                        Case 2 : Return CInt(BitConverter.ToInt16(b, 0))
                        Case 4 : Return BitConverter.ToInt32(b, 0)
                        Case Else : Return BitConverter.ToInt64(b, 0)
                    End Select
                Case T_FLT4 : Return CDbl(BitConverter.ToSingle(b, 0))
                Case T_FLT8 : Return BitConverter.ToDouble(b, 0)
                Case T_FLTN
                    If b.Length = 4 Then Return CDbl(BitConverter.ToSingle(b, 0))
                    Return BitConverter.ToDouble(b, 0)
                Case T_MONEY4 : Return CDec(BitConverter.ToInt32(b, 0)) / 10000D
                Case T_MONEY, T_MONEYN
                    If b.Length = 4 Then Return CDec(BitConverter.ToInt32(b, 0)) / 10000D
                    Dim hi = CLng(BitConverter.ToInt32(b, 0))
                    Dim lo = CLng(BitConverter.ToUInt32(b, 4))
                    Return CDec((hi << 32) Or lo) / 10000D
                Case T_DATETIME : Return DecodeDateTime(b)
                Case T_DATETIM4 : Return DecodeSmallDateTime(b)
                Case T_DATETIMN
                    If b.Length = 4 Then Return DecodeSmallDateTime(b)
                    Return DecodeDateTime(b)
                Case T_GUID : Return New Guid(b).ToString()
                Case T_DECIMAL, T_NUMERIC, T_DECIMALN, T_NUMERICN
                    Dim positive = (b(0) = 1)
                    Dim mag(b.Length - 1) As Byte   ' one byte more than the magnitude, kept 0 so the number is positive
                    Buffer.BlockCopy(b, 1, mag, 0, b.Length - 1)
                    Return ScaledToDecimal(New BigInteger(mag), ti.Scale, Not positive)
                Case T_DATEN
                    Return BaseDate0001.AddDays(ReadUInt24(b, 0))
                Case T_TIMEN
                    Return New TimeSpan(TimeTicks(b, 0, b.Length, ti.Scale))
                Case T_DATETIME2N
                    Dim tlen = b.Length - 3
                    Return BaseDate0001.AddDays(ReadUInt24(b, tlen)).AddTicks(TimeTicks(b, 0, tlen, ti.Scale))
                ' The offset is added to the UTC time and then discarded, so the caller gets a
                ' plain DateTime in the sender's local time. SQL Server keeps datetimeoffset
                ' values together with their offset.
                Case T_DATETIMEOFFSETN
                    Dim tlen = b.Length - 5
                    Dim utc = BaseDate0001.AddDays(ReadUInt24(b, tlen)).AddTicks(TimeTicks(b, 0, tlen, ti.Scale))
                    Dim offsetMin = BitConverter.ToInt16(b, tlen + 3)
                    Return utc.AddMinutes(offsetMin)
                Case T_CHAR, T_VARCHAR
                    Return Ansi().GetString(b)
                Case T_BINARY, T_VARBINARY
                    Return b
            End Select
            Throw New NotSupportedException("value of type 0x" & typeId.ToString("X2"))
        End Function

        ''' <summary>|d| * 10^scale as a whole number (d already rounded to scale places).</summary>
        Public Function DecimalToScaled(d As Decimal, scale As Integer) As BigInteger
            Dim bits = Decimal.GetBits(d)
            Dim lo = New BigInteger(CUInt(bits(0)))
            Dim mid = New BigInteger(CUInt(bits(1)))
            Dim hi = New BigInteger(CUInt(bits(2)))
            Dim mant = lo + (mid << 32) + (hi << 64)
            Dim sc = (bits(3) >> 16) And &HFF
            If sc < scale Then mant *= BigInteger.Pow(10, scale - sc)
            If sc > scale Then mant /= BigInteger.Pow(10, sc - scale)
            Return mant
        End Function

        ''' <summary>
        ''' A value with a scale above 28 or a magnitude of 96 bits or more is cut one decimal digit
        ''' at a time until it fits a .NET Decimal, so low digits are dropped. SQL Server keeps all
        ''' 38 digits of a numeric exactly.
        ''' </summary>
        Public Function ScaledToDecimal(mant As BigInteger, scale As Integer, negative As Boolean) As Decimal
            While scale > 28 OrElse mant >= (BigInteger.One << 96)
                If scale = 0 Then Throw New OverflowException("decimal value too large")
                mant /= 10
                scale -= 1
            End While
            Dim bytes(12) As Byte
            Dim raw = mant.ToByteArray()
            Buffer.BlockCopy(raw, 0, bytes, 0, Math.Min(12, raw.Length))
            Return New Decimal(BitConverter.ToInt32(bytes, 0), BitConverter.ToInt32(bytes, 4), BitConverter.ToInt32(bytes, 8), negative, CByte(scale))
        End Function

        Private Function ReadUInt24(b As Byte(), offset As Integer) As Integer
            Return CInt(b(offset)) Or (CInt(b(offset + 1)) << 8) Or (CInt(b(offset + 2)) << 16)
        End Function

        Private Function TimeTicks(b As Byte(), offset As Integer, len As Integer, scale As Integer) As Long
            Dim v As Long = 0
            For i = len - 1 To 0 Step -1
                v = (v << 8) Or b(offset + i)
            Next
            For i = scale To 6
                v *= 10
            Next
            Return v
        End Function

        Private Function DecodeDateTime(b As Byte()) As DateTime
            Dim days = BitConverter.ToInt32(b, 0)
            Dim ticks300 = BitConverter.ToUInt32(b, 4)
            Return BaseDate1900.AddDays(days).AddTicks(CLng(Math.Round(ticks300 * (10000000.0 / 300.0))))
        End Function

        Private Function DecodeSmallDateTime(b As Byte()) As DateTime
            Dim days = BitConverter.ToUInt16(b, 0)
            Dim mins = BitConverter.ToUInt16(b, 2)
            Return BaseDate1900.AddDays(days).AddMinutes(mins)
        End Function

        ' ------------------------------------------------------------------ writing

        ''' <summary>The TYPE_INFO that a result column of the given .NET type is sent in.</summary>
        Public Function TypeInfoFor(t As Type, Optional scale As Integer = 0, Optional plp As Boolean = False) As TdsTypeInfo
            If t Is GetType(Integer) Then Return New TdsTypeInfo With {.TypeId = T_INTN, .MaxLength = 4}
            If t Is GetType(Long) Then Return New TdsTypeInfo With {.TypeId = T_INTN, .MaxLength = 8}
            If t Is GetType(Short) Then Return New TdsTypeInfo With {.TypeId = T_INTN, .MaxLength = 2}
            If t Is GetType(Byte) Then Return New TdsTypeInfo With {.TypeId = T_INTN, .MaxLength = 1}
            If t Is GetType(Boolean) Then Return New TdsTypeInfo With {.TypeId = T_BITN, .MaxLength = 1}
            If t Is GetType(Double) Then Return New TdsTypeInfo With {.TypeId = T_FLTN, .MaxLength = 8}
            If t Is GetType(Single) Then Return New TdsTypeInfo With {.TypeId = T_FLTN, .MaxLength = 4}
            If t Is GetType(Decimal) Then Return New TdsTypeInfo With {.TypeId = T_DECIMALN, .MaxLength = 17, .Precision = 38, .Scale = CByte(Math.Max(0, Math.Min(28, scale)))}
            If t Is GetType(DateTime) Then Return New TdsTypeInfo With {.TypeId = T_DATETIMN, .MaxLength = 8}
            If t Is GetType(TimeSpan) Then Return New TdsTypeInfo With {.TypeId = T_TIMEN, .Scale = 7, .MaxLength = 5}
            If t Is GetType(Guid) Then Return New TdsTypeInfo With {.TypeId = T_GUID, .MaxLength = 16}
            If t Is GetType(Byte()) Then Return New TdsTypeInfo With {.TypeId = T_BIGVARBIN, .MaxLength = If(plp, &HFFFF, 8000), .IsPlp = plp}
            Return New TdsTypeInfo With {.TypeId = T_NVARCHAR, .MaxLength = If(plp, &HFFFF, 8000), .IsPlp = plp, .Collation = DefaultCollation}
        End Function

        ''' <summary>Writes a TYPE_INFO (as in COLMETADATA and RETURNVALUE).</summary>
        Public Sub WriteTypeInfo(w As TdsWriter, ti As TdsTypeInfo)
            w.WriteByte(ti.TypeId)
            Select Case ti.TypeId
                Case T_INTN, T_BITN, T_FLTN, T_MONEYN, T_DATETIMN, T_GUID
                    w.WriteByte(ti.MaxLength)
                Case T_DECIMALN, T_NUMERICN
                    w.WriteByte(ti.MaxLength)
                    w.WriteByte(ti.Precision)
                    w.WriteByte(ti.Scale)
                Case T_DATEN
                Case T_TIMEN, T_DATETIME2N, T_DATETIMEOFFSETN
                    w.WriteByte(ti.Scale)
                Case T_BIGVARBIN, T_BIGBINARY
                    w.WriteUInt16(ti.MaxLength)
                Case T_BIGVARCHR, T_BIGCHAR, T_NVARCHAR, T_NCHAR
                    w.WriteUInt16(ti.MaxLength)
                    w.WriteBytes(If(ti.Collation, DefaultCollation))
                Case T_XML
                    w.WriteByte(0)
                Case Else
                    Throw New NotSupportedException("cannot send type 0x" & ti.TypeId.ToString("X2"))
            End Select
        End Sub

        ''' <summary>The send type for a parameter type of the client (fixed-length types become their nullable forms).</summary>
        Public Function NullableForm(ti As TdsTypeInfo) As TdsTypeInfo
            Dim n = ti.Clone()
            Select Case ti.TypeId
                Case T_INT1 : n.TypeId = T_INTN : n.MaxLength = 1
                Case T_INT2 : n.TypeId = T_INTN : n.MaxLength = 2
                Case T_INT4 : n.TypeId = T_INTN : n.MaxLength = 4
                Case T_INT8 : n.TypeId = T_INTN : n.MaxLength = 8
                Case T_BIT : n.TypeId = T_BITN : n.MaxLength = 1
                Case T_FLT4 : n.TypeId = T_FLTN : n.MaxLength = 4
                Case T_FLT8 : n.TypeId = T_FLTN : n.MaxLength = 8
                Case T_MONEY : n.TypeId = T_MONEYN : n.MaxLength = 8
                Case T_MONEY4 : n.TypeId = T_MONEYN : n.MaxLength = 4
                Case T_DATETIME : n.TypeId = T_DATETIMN : n.MaxLength = 8
                Case T_DATETIM4 : n.TypeId = T_DATETIMN : n.MaxLength = 4
                Case T_DECIMAL : n.TypeId = T_DECIMALN
                Case T_NUMERIC : n.TypeId = T_NUMERICN
                Case T_TEXT : n.TypeId = T_BIGVARCHR : n.MaxLength = &HFFFF : n.IsPlp = True
                Case T_NTEXT : n.TypeId = T_NVARCHAR : n.MaxLength = &HFFFF : n.IsPlp = True
                Case T_IMAGE : n.TypeId = T_BIGVARBIN : n.MaxLength = &HFFFF : n.IsPlp = True
                Case T_CHAR : n.TypeId = T_BIGCHAR : n.Collation = DefaultCollation
                Case T_VARCHAR : n.TypeId = T_BIGVARCHR : n.Collation = DefaultCollation
                Case T_BINARY : n.TypeId = T_BIGBINARY
                Case T_VARBINARY : n.TypeId = T_BIGVARBIN
                ' sql_variant and NULL-typed parameters are answered as nvarchar(max). SQL Server
                ' returns an output parameter in its declared type.
                Case T_SSVARIANT, T_NULL : n = TypeInfoFor(GetType(String), 0, True)
                Case T_NVARCHAR, T_NCHAR, T_BIGVARCHR, T_BIGCHAR
                    If n.Collation Is Nothing Then n.Collation = DefaultCollation
            End Select
            Return n
        End Function

        Private Sub WritePlp(w As TdsWriter, b As Byte())
            If b Is Nothing Then
                w.WriteUInt64(&HFFFFFFFFFFFFFFFFUL)
                Return
            End If
            w.WriteUInt64(CULng(b.Length))
            If b.Length > 0 Then
                w.WriteUInt32(CUInt(b.Length))
                w.WriteBytes(b)
            End If
            w.WriteUInt32(0)
        End Sub

        ''' <summary>Writes one value in the given (nullable-form) type, converting it as needed.</summary>
        Public Sub WriteValue(w As TdsWriter, ti As TdsTypeInfo, value As Object)
            Dim isNull = (value Is Nothing OrElse TypeOf value Is DBNull)
            Select Case ti.TypeId
                Case T_INTN
                    If isNull Then w.WriteByte(0) : Return
                    w.WriteByte(ti.MaxLength)
                    Select Case ti.MaxLength
                        Case 1 : w.WriteByte(CInt(Convert.ToInt64(value)) And &HFF)
                        Case 2 : w.WriteInt16(Convert.ToInt16(value))
                        Case 4 : w.WriteInt32(Convert.ToInt32(value))
                        Case Else : w.WriteInt64(Convert.ToInt64(value))
                    End Select
                Case T_BITN
                    If isNull Then w.WriteByte(0) : Return
                    w.WriteByte(1)
                    w.WriteByte(If(ToBool(value), 1, 0))
                Case T_FLTN
                    If isNull Then w.WriteByte(0) : Return
                    If ti.MaxLength = 4 Then
                        w.WriteByte(4)
                        w.WriteBytes(BitConverter.GetBytes(Convert.ToSingle(value)))
                    Else
                        w.WriteByte(8)
                        w.WriteBytes(BitConverter.GetBytes(Convert.ToDouble(value)))
                    End If
                Case T_MONEYN
                    If isNull Then w.WriteByte(0) : Return
                    Dim scaled = CLng(Math.Round(Convert.ToDecimal(value) * 10000D))
                    If ti.MaxLength = 4 Then
                        w.WriteByte(4)
                        w.WriteInt32(CInt(scaled))
                    Else
                        w.WriteByte(8)
                        w.WriteInt32(CInt(scaled >> 32))
                        w.WriteUInt32(CUInt(scaled And &HFFFFFFFFL))
                    End If
                Case T_DATETIMN
                    If isNull Then w.WriteByte(0) : Return
                    Dim dt = ToDate(value)
                    If ti.MaxLength = 4 Then
                        w.WriteByte(4)
                        w.WriteUInt16(CInt((dt.Date - BaseDate1900).TotalDays))
                        w.WriteUInt16(CInt(dt.TimeOfDay.TotalMinutes))
                    Else
                        Dim days = CInt(Math.Floor((dt.Date - BaseDate1900).TotalDays))
                        Dim t300 = CLng(Math.Round(dt.TimeOfDay.Ticks * 300.0 / 10000000.0))
                        If t300 >= 25920000L Then
                            days += 1
                            t300 -= 25920000L
                        End If
                        w.WriteByte(8)
                        w.WriteInt32(days)
                        w.WriteUInt32(CUInt(t300))
                    End If
                Case T_GUID
                    If isNull Then w.WriteByte(0) : Return
                    Dim g As Guid
                    If TypeOf value Is Guid Then
                        g = DirectCast(value, Guid)
                    ElseIf Not Guid.TryParse(Convert.ToString(value), g) Then
                        ' Text that does not parse as a GUID is sent as the all-zero GUID here.
                        ' SQL Server raises a conversion error for such text.
                        g = Guid.Empty
                    End If
                    w.WriteByte(16)
                    w.WriteBytes(g.ToByteArray())
                Case T_DECIMALN, T_NUMERICN
                    If isNull Then w.WriteByte(0) : Return
                    Dim d = Decimal.Round(Convert.ToDecimal(value), ti.Scale, MidpointRounding.AwayFromZero)
                    Dim positive = d >= 0
                    Dim raw = DecimalToScaled(d, ti.Scale).ToByteArray()
                    Dim outLen = ti.MaxLength - 1
                    If outLen <= 0 Then outLen = 16
                    Dim bytes(outLen - 1) As Byte
                    Buffer.BlockCopy(raw, 0, bytes, 0, Math.Min(raw.Length, outLen))
                    w.WriteByte(outLen + 1)
                    w.WriteByte(If(positive, 1, 0))
                    w.WriteBytes(bytes)
                Case T_DATEN
                    If isNull Then w.WriteByte(0) : Return
                    Dim days = CInt((ToDate(value).Date - BaseDate0001).TotalDays)
                    w.WriteByte(3)
                    w.WriteByte(days And &HFF) : w.WriteByte((days >> 8) And &HFF) : w.WriteByte((days >> 16) And &HFF)
                Case T_TIMEN, T_DATETIME2N, T_DATETIMEOFFSETN
                    If isNull Then w.WriteByte(0) : Return
                    Dim timeTicks As Long
                    Dim dt As DateTime
                    If TypeOf value Is TimeSpan Then
                        timeTicks = DirectCast(value, TimeSpan).Ticks
                        dt = BaseDate1900
                    Else
                        dt = ToDate(value)
                        timeTicks = dt.TimeOfDay.Ticks
                    End If
                    Dim units = timeTicks
                    For i = ti.Scale To 6
                        units \= 10
                    Next
                    Dim tlen = If(ti.Scale <= 2, 3, If(ti.Scale <= 4, 4, 5))
                    Dim total = tlen
                    If ti.TypeId = T_DATETIME2N Then total += 3
                    If ti.TypeId = T_DATETIMEOFFSETN Then total += 5
                    w.WriteByte(total)
                    For i = 0 To tlen - 1
                        w.WriteByte(CInt((units >> (8 * i)) And &HFF))
                    Next
                    If ti.TypeId <> T_TIMEN Then
                        Dim days = CInt((dt.Date - BaseDate0001).TotalDays)
                        w.WriteByte(days And &HFF) : w.WriteByte((days >> 8) And &HFF) : w.WriteByte((days >> 16) And &HFF)
                        ' The offset is always written as zero, so every datetimeoffset result
                        ' carries a +00:00 offset. SQL Server sends the offset stored with the
                        ' value.
                        If ti.TypeId = T_DATETIMEOFFSETN Then w.WriteInt16(0)
                    End If
                Case T_NVARCHAR, T_NCHAR, T_BIGVARCHR, T_BIGCHAR, T_XML
                    Dim bytes As Byte() = Nothing
                    If Not isNull Then
                        Dim s = ToText(value)
                        Dim unicode = (ti.TypeId = T_NVARCHAR OrElse ti.TypeId = T_NCHAR OrElse ti.TypeId = T_XML)
                        If Not ti.IsPlp Then
                            Dim maxChars = If(unicode, ti.MaxLength \ 2, ti.MaxLength)
                            If s.Length > maxChars Then s = s.Substring(0, maxChars)
                        End If
                        bytes = If(unicode, Encoding.Unicode.GetBytes(s), Ansi().GetBytes(s))
                    End If
                    If ti.IsPlp Then
                        WritePlp(w, bytes)
                    ElseIf bytes Is Nothing Then
                        w.WriteUInt16(&HFFFF)
                    Else
                        w.WriteUInt16(bytes.Length)
                        w.WriteBytes(bytes)
                    End If
                Case T_BIGVARBIN, T_BIGBINARY
                    Dim bytes As Byte() = Nothing
                    If Not isNull Then
                        If TypeOf value Is Byte() Then
                            bytes = DirectCast(value, Byte())
                        Else
                            bytes = Encoding.UTF8.GetBytes(ToText(value))
                        End If
                        If Not ti.IsPlp AndAlso bytes.Length > ti.MaxLength Then ReDim Preserve bytes(ti.MaxLength - 1)
                    End If
                    If ti.IsPlp Then
                        WritePlp(w, bytes)
                    ElseIf bytes Is Nothing Then
                        w.WriteUInt16(&HFFFF)
                    Else
                        w.WriteUInt16(bytes.Length)
                        w.WriteBytes(bytes)
                    End If
                Case Else
                    Throw New NotSupportedException("cannot send a value of type 0x" & ti.TypeId.ToString("X2"))
            End Select
        End Sub

        Public Function ToBool(value As Object) As Boolean
            If TypeOf value Is Boolean Then Return DirectCast(value, Boolean)
            If TypeOf value Is String Then
                Dim s = DirectCast(value, String).Trim()
                If s.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return True
                If s.Equals("false", StringComparison.OrdinalIgnoreCase) OrElse s = "" Then Return False
                Dim d As Double
                If Double.TryParse(s, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, d) Then Return d <> 0
                ' Text that is neither true, false, empty nor a number gives False in this stub.
                ' SQL Server raises a conversion error when such text is converted to bit.
                Return False
            End If
            Return Convert.ToDouble(value) <> 0
        End Function

        Public Function ToDate(value As Object) As DateTime
            If TypeOf value Is DateTime Then Return DirectCast(value, DateTime)
            If TypeOf value Is DateTimeOffset Then Return DirectCast(value, DateTimeOffset).DateTime
            Dim s = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
            Dim dt As DateTime
            If DateTime.TryParse(s, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dt) Then Return dt
            If DateTime.TryParse(s, dt) Then Return dt
            ' Text that parses in neither the invariant nor the current culture becomes 1900-01-01
            ' here. SQL Server raises a conversion error instead.
            Return BaseDate1900
        End Function

        Public Function ToText(value As Object) As String
            If TypeOf value Is String Then Return DirectCast(value, String)
            If TypeOf value Is DateTime Then Return DirectCast(value, DateTime).ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture)
            If TypeOf value Is Byte() Then Return Encoding.UTF8.GetString(DirectCast(value, Byte()))
            If TypeOf value Is Boolean Then Return If(DirectCast(value, Boolean), "1", "0")
            Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        End Function

    End Module

End Namespace
