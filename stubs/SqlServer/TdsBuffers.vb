' Stand-in for Microsoft SQL Server: byte readers and writers for the TDS protocol (little-endian
' numbers, UCS-2 strings with byte or ushort length prefixes, and the 8-byte packet header).
Imports System.IO
Imports System.Text

Namespace Calrevel.Stubs.SqlServer

    ''' <summary>Reads the payload of one request message.</summary>
    Public Class TdsReader
        Private ReadOnly _data As Byte()
        Private _pos As Integer

        Public Sub New(data As Byte())
            _data = data
            _pos = 0
        End Sub

        Public Property Position As Integer
            Get
                Return _pos
            End Get
            Set(value As Integer)
                _pos = value
            End Set
        End Property

        Public ReadOnly Property Length As Integer
            Get
                Return _data.Length
            End Get
        End Property

        Public ReadOnly Property Remaining As Integer
            Get
                Return _data.Length - _pos
            End Get
        End Property

        Private Sub Need(n As Integer)
            If n < 0 OrElse _pos + n > _data.Length Then
                Throw New InvalidDataException("TDS message ends early (need " & n & " bytes at " & _pos & " of " & _data.Length & ")")
            End If
        End Sub

        Public Function ReadByte() As Byte
            Need(1)
            Dim b = _data(_pos)
            _pos += 1
            Return b
        End Function

        Public Function ReadBytes(n As Integer) As Byte()
            Need(n)
            Dim b(n - 1) As Byte
            Buffer.BlockCopy(_data, _pos, b, 0, n)
            _pos += n
            Return b
        End Function

        Public Function ReadUInt16() As Integer
            Need(2)
            Dim v = CInt(_data(_pos)) Or (CInt(_data(_pos + 1)) << 8)
            _pos += 2
            Return v
        End Function

        Public Function ReadInt16() As Short
            Need(2)
            Dim v = BitConverter.ToInt16(_data, _pos)
            _pos += 2
            Return v
        End Function

        Public Function ReadInt32() As Integer
            Need(4)
            Dim v = BitConverter.ToInt32(_data, _pos)
            _pos += 4
            Return v
        End Function

        Public Function ReadUInt32() As UInteger
            Need(4)
            Dim v = BitConverter.ToUInt32(_data, _pos)
            _pos += 4
            Return v
        End Function

        Public Function ReadInt64() As Long
            Need(8)
            Dim v = BitConverter.ToInt64(_data, _pos)
            _pos += 8
            Return v
        End Function

        Public Function ReadUInt64() As ULong
            Need(8)
            Dim v = BitConverter.ToUInt64(_data, _pos)
            _pos += 8
            Return v
        End Function

        ''' <summary>UCS-2 text of a given number of characters.</summary>
        Public Function ReadUnicode(chars As Integer) As String
            Need(chars * 2)
            Dim s = Encoding.Unicode.GetString(_data, _pos, chars * 2)
            _pos += chars * 2
            Return s
        End Function

        ''' <summary>B_VARCHAR: a byte with the character count, then UCS-2.</summary>
        Public Function ReadBVarChar() As String
            Return ReadUnicode(ReadByte())
        End Function

        ''' <summary>US_VARCHAR: a ushort with the character count, then UCS-2.</summary>
        Public Function ReadUSVarChar() As String
            Return ReadUnicode(ReadUInt16())
        End Function

        Public Sub Skip(n As Integer)
            Need(n)
            _pos += n
        End Sub
    End Class

    ''' <summary>Builds the payload of a response (a token stream) in memory.</summary>
    Public Class TdsWriter
        Private ReadOnly _ms As New MemoryStream()

        Public ReadOnly Property Length As Integer
            Get
                Return CInt(_ms.Length)
            End Get
        End Property

        Public Function ToArray() As Byte()
            Return _ms.ToArray()
        End Function

        Public Sub WriteByte(b As Integer)
            _ms.WriteByte(CByte(b And &HFF))
        End Sub

        Public Sub WriteBytes(b As Byte())
            _ms.Write(b, 0, b.Length)
        End Sub

        Public Sub WriteUInt16(v As Integer)
            _ms.WriteByte(CByte(v And &HFF))
            _ms.WriteByte(CByte((v >> 8) And &HFF))
        End Sub

        Public Sub WriteUInt16BE(v As Integer)
            _ms.WriteByte(CByte((v >> 8) And &HFF))
            _ms.WriteByte(CByte(v And &HFF))
        End Sub

        Public Sub WriteInt16(v As Short)
            WriteBytes(BitConverter.GetBytes(v))
        End Sub

        Public Sub WriteInt32(v As Integer)
            WriteBytes(BitConverter.GetBytes(v))
        End Sub

        Public Sub WriteUInt32(v As UInteger)
            WriteBytes(BitConverter.GetBytes(v))
        End Sub

        Public Sub WriteInt64(v As Long)
            WriteBytes(BitConverter.GetBytes(v))
        End Sub

        Public Sub WriteUInt64(v As ULong)
            WriteBytes(BitConverter.GetBytes(v))
        End Sub

        Public Sub WriteUnicode(s As String)
            WriteBytes(Encoding.Unicode.GetBytes(If(s, "")))
        End Sub

        ''' <summary>B_VARCHAR (at most 255 characters; longer text is cut).</summary>
        Public Sub WriteBVarChar(s As String)
            s = If(s, "")
            If s.Length > 255 Then s = s.Substring(0, 255)
            WriteByte(s.Length)
            WriteUnicode(s)
        End Sub

        ''' <summary>US_VARCHAR (at most 65535 characters; longer text is cut).</summary>
        Public Sub WriteUSVarChar(s As String)
            s = If(s, "")
            If s.Length > 65535 Then s = s.Substring(0, 65535)
            WriteUInt16(s.Length)
            WriteUnicode(s)
        End Sub
    End Class

    ''' <summary>The TDS packet layer: messages split into packets with an 8-byte header.</summary>
    Public Module TdsPackets
        Public Const PKT_SQLBATCH As Byte = 1
        Public Const PKT_RPC As Byte = 3
        Public Const PKT_REPLY As Byte = 4
        Public Const PKT_ATTENTION As Byte = 6
        Public Const PKT_BULK As Byte = 7
        Public Const PKT_TRANSMGR As Byte = 14
        Public Const PKT_LOGIN7 As Byte = 16
        Public Const PKT_SSPI As Byte = 17
        Public Const PKT_PRELOGIN As Byte = 18

        Public Const STATUS_EOM As Byte = &H1
        Public Const STATUS_RESETCONNECTION As Byte = &H8
        Public Const STATUS_RESETCONNECTIONSKIPTRAN As Byte = &H10

        ''' <summary>One whole request: its packet type, the status of its first packet and the joined payload.</summary>
        Public Class TdsMessage
            Public PacketType As Byte
            Public FirstStatus As Byte
            Public Payload As Byte()
        End Class

        Private Function ReadExactly(s As Stream, buf As Byte(), count As Integer) As Boolean
            Dim got = 0
            While got < count
                Dim n = s.Read(buf, got, count - got)
                If n <= 0 Then Return False
                got += n
            End While
            Return True
        End Function

        ''' <summary>Reads packets up to the end-of-message bit; Nothing when the client closed.</summary>
        Public Function ReadMessage(s As Stream) As TdsMessage
            Dim header(7) As Byte
            Dim body As New MemoryStream()
            Dim msg As TdsMessage = Nothing
            Do
                If Not ReadExactly(s, header, 8) Then Return Nothing
                Dim len = (CInt(header(2)) << 8) Or header(3)
                If len < 8 Then Throw New InvalidDataException("bad TDS packet length " & len)
                Dim payload(len - 9) As Byte
                If len > 8 AndAlso Not ReadExactly(s, payload, len - 8) Then Return Nothing
                If msg Is Nothing Then
                    msg = New TdsMessage With {.PacketType = header(0), .FirstStatus = header(1)}
                End If
                body.Write(payload, 0, len - 8)
                If (header(1) And STATUS_EOM) <> 0 Then Exit Do
            Loop
            msg.Payload = body.ToArray()
            Return msg
        End Function

        ''' <summary>Sends a whole message split into packets of at most packetSize bytes.</summary>
        Public Sub WriteMessage(s As Stream, packetType As Byte, payload As Byte(), packetSize As Integer, Optional spid As Integer = 51)
            Dim maxBody = Math.Max(512, packetSize) - 8
            Dim offset = 0
            Dim packetId = 1
            Dim out As New MemoryStream()
            Do
                Dim n = Math.Min(maxBody, payload.Length - offset)
                Dim last = (offset + n >= payload.Length)
                Dim total = n + 8
                out.WriteByte(packetType)
                out.WriteByte(If(last, STATUS_EOM, CByte(0)))
                out.WriteByte(CByte((total >> 8) And &HFF))
                out.WriteByte(CByte(total And &HFF))
                ' The header's SPID field carries 51 unless a spid is passed, whereas SQL Server
                ' puts the id of the session itself there.
                out.WriteByte(CByte((spid >> 8) And &HFF))
                out.WriteByte(CByte(spid And &HFF))
                out.WriteByte(CByte(packetId And &HFF))
                out.WriteByte(0)
                out.Write(payload, offset, n)
                offset += n
                packetId += 1
                If last Then Exit Do
            Loop
            Dim bytes = out.ToArray()
            s.Write(bytes, 0, bytes.Length)
            s.Flush()
        End Sub
    End Module

End Namespace
