' SnmpSharpNet replacement: BER (X.690) coding used by SNMP messages. Ber builds TLVs from their
' content; BerReader walks a received buffer, keeping absolute offsets (USM needs the offset of the
' authentication parameters inside the whole message).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("StandInPrinter")>

Namespace SnmpSharpNet

    Friend Module Ber
        Friend Const TagInteger As Byte = &H2
        Friend Const TagOctetString As Byte = &H4
        Friend Const TagNull As Byte = &H5
        Friend Const TagOid As Byte = &H6
        Friend Const TagSequence As Byte = &H30
        Friend Const TagIpAddress As Byte = &H40
        Friend Const TagCounter32 As Byte = &H41
        Friend Const TagGauge32 As Byte = &H42
        Friend Const TagTimeTicks As Byte = &H43
        Friend Const TagOpaque As Byte = &H44
        Friend Const TagCounter64 As Byte = &H46
        Friend Const TagNoSuchObject As Byte = &H80
        Friend Const TagNoSuchInstance As Byte = &H81
        Friend Const TagEndOfMibView As Byte = &H82

        ''' <summary>Bytes taken by the tag and length of a TLV whose content has this length.</summary>
        Friend Function HeaderLength(contentLength As Integer) As Integer
            If contentLength < &H80 Then Return 2
            If contentLength < &H100 Then Return 3
            If contentLength < &H10000 Then Return 4
            If contentLength < &H1000000 Then Return 5
            Return 6
        End Function

        Friend Function Tlv(tag As Byte, content As Byte()) As Byte()
            Dim len As Integer = content.Length
            Dim hl As Integer = HeaderLength(len)
            Dim out(hl + len - 1) As Byte
            out(0) = tag
            If len < &H80 Then
                out(1) = CByte(len)
            Else
                Dim n As Integer = hl - 2
                out(1) = CByte(&H80 Or n)
                For i As Integer = 0 To n - 1
                    out(2 + i) = CByte((len >> (8 * (n - 1 - i))) And &HFF)
                Next
            End If
            Buffer.BlockCopy(content, 0, out, hl, len)
            Return out
        End Function

        Friend Function Concat(ParamArray parts As Byte()()) As Byte()
            Dim total As Integer = 0
            For Each p As Byte() In parts
                total += p.Length
            Next
            Dim out(total - 1) As Byte
            Dim pos As Integer = 0
            For Each p As Byte() In parts
                Buffer.BlockCopy(p, 0, out, pos, p.Length)
                pos += p.Length
            Next
            Return out
        End Function

        Friend Function Seq(tag As Byte, ParamArray parts As Byte()()) As Byte()
            Return Tlv(tag, Concat(parts))
        End Function

        ''' <summary>Minimal two's complement content of a signed value.</summary>
        Friend Function SignedContent(value As Long) As Byte()
            Dim bytes As New List(Of Byte)
            Dim v As Long = value
            Do
                bytes.Insert(0, CByte(v And &HFF))
                v >>= 8
            Loop While Not ((v = 0 AndAlso (bytes(0) And &H80) = 0) OrElse (v = -1 AndAlso (bytes(0) And &H80) <> 0))
            Return bytes.ToArray()
        End Function

        ''' <summary>Minimal content of an unsigned value, with a leading zero when the top bit is set.</summary>
        Friend Function UnsignedContent(value As ULong) As Byte()
            Dim bytes As New List(Of Byte)
            Dim v As ULong = value
            Do
                bytes.Insert(0, CByte(v And &HFFUL))
                v >>= 8
            Loop While v <> 0UL
            If (bytes(0) And &H80) <> 0 Then bytes.Insert(0, 0)
            Return bytes.ToArray()
        End Function

        Friend Function EncodeInteger(value As Long) As Byte()
            Return Tlv(TagInteger, SignedContent(value))
        End Function

        Friend Function EncodeOctets(value As Byte()) As Byte()
            Return Tlv(TagOctetString, If(value, New Byte() {}))
        End Function
    End Module

    ''' <summary>Reads TLVs from Data between Pos and Limit; offsets are absolute in Data.</summary>
    Friend Class BerReader
        Friend ReadOnly Data As Byte()
        Friend Pos As Integer
        Friend ReadOnly Limit As Integer

        Friend Sub New(data As Byte(), start As Integer, limit As Integer)
            Me.Data = data
            Pos = start
            Me.Limit = limit
        End Sub

        Friend ReadOnly Property AtEnd As Boolean
            Get
                Return Pos >= Limit
            End Get
        End Property

        Friend Function PeekTag() As Byte
            If Pos >= Limit Then Throw New SnmpException("BER: unexpected end of data")
            Return Data(Pos)
        End Function

        ''' <summary>Reads a tag and length; Pos is left at the content, whose length is returned.</summary>
        Friend Function ReadHeader(ByRef tag As Byte) As Integer
            If Pos + 2 > Limit Then Throw New SnmpException("BER: truncated header")
            tag = Data(Pos)
            If (tag And &H1F) = &H1F Then Throw New SnmpException("BER: multi-byte tags are not used by SNMP")
            Dim first As Integer = Data(Pos + 1)
            Pos += 2
            Dim len As Integer
            If first < &H80 Then
                len = first
            Else
                Dim n As Integer = first And &H7F
                ' A length octet of 0x80 (the indefinite form) and long forms of more than four
                ' octets are rejected, though X.690 BER allows both; SNMP's encoding rules call
                ' only for definite lengths.
                If n = 0 OrElse n > 4 OrElse Pos + n > Limit Then Throw New SnmpException("BER: bad length")
                len = 0
                For i As Integer = 0 To n - 1
                    len = (len << 8) Or Data(Pos + i)
                Next
                Pos += n
                If len < 0 Then Throw New SnmpException("BER: bad length")
            End If
            If Pos + len > Limit Then Throw New SnmpException("BER: length beyond the end of data")
            Return len
        End Function

        ''' <summary>Reads a constructed TLV (of the given tag, or any tag when expected is 0) and
        ''' returns a reader over its content; this reader moves past it.</summary>
        Friend Function Enter(expected As Byte, Optional ByRef tag As Byte = 0) As BerReader
            Dim t As Byte
            Dim len As Integer = ReadHeader(t)
            If expected <> 0 AndAlso t <> expected Then Throw New SnmpException(String.Format("BER: expected tag 0x{0:X2}, found 0x{1:X2}", expected, t))
            tag = t
            Dim inner As New BerReader(Data, Pos, Pos + len)
            Pos += len
            Return inner
        End Function

        Private Function ReadContent(expected As Byte, ByRef start As Integer) As Integer
            Dim t As Byte
            Dim len As Integer = ReadHeader(t)
            If t <> expected Then Throw New SnmpException(String.Format("BER: expected tag 0x{0:X2}, found 0x{1:X2}", expected, t))
            start = Pos
            Pos += len
            Return len
        End Function

        Friend Function ReadInteger() As Long
            Dim start As Integer
            Dim len As Integer = ReadContent(TagInteger, start)
            Return SignedValue(start, len)
        End Function

        Friend Function ReadOctets() As Byte()
            Dim start As Integer
            Return ReadOctets(start)
        End Function

        ''' <summary>Reads an OCTET STRING; start receives the absolute offset of its content.</summary>
        Friend Function ReadOctets(ByRef start As Integer) As Byte()
            Dim len As Integer = ReadContent(TagOctetString, start)
            Dim out(len - 1) As Byte
            Buffer.BlockCopy(Data, start, out, 0, len)
            Return out
        End Function

        Friend Function SignedValue(start As Integer, len As Integer) As Long
            If len = 0 OrElse len > 8 Then Throw New SnmpException("BER: bad INTEGER length")
            Dim v As Long = If((Data(start) And &H80) <> 0, -1L, 0L)
            For i As Integer = 0 To len - 1
                v = (v << 8) Or Data(start + i)
            Next
            Return v
        End Function

        Friend Function UnsignedValue(start As Integer, len As Integer) As ULong
            If len = 0 OrElse len > 9 Then Throw New SnmpException("BER: bad unsigned length")
            Dim v As ULong = 0UL
            For i As Integer = 0 To len - 1
                v = (v << 8) Or CULng(Data(start + i))
            Next
            Return v
        End Function

        ''' <summary>Reads any SNMP value (the data of a variable binding).</summary>
        Friend Function ReadValue() As AsnType
            Dim t As Byte
            Dim len As Integer = ReadHeader(t)
            Dim start As Integer = Pos
            Pos += len
            Dim content(len - 1) As Byte
            Buffer.BlockCopy(Data, start, content, 0, len)
            Select Case t
                Case TagInteger
                    Dim v As Long = SignedValue(start, len)
                    If v < Integer.MinValue OrElse v > Integer.MaxValue Then Throw New SnmpException("BER: INTEGER out of range")
                    Return New Integer32(CInt(v))
                Case TagOctetString : Return New OctetString(content)
                Case TagNull : Return New Null()
                Case TagOid : Return Oid.FromBer(content)
                Case TagIpAddress : Return New IpAddressValue(content)
                Case TagCounter32 : Return New Counter32(CUInt(UnsignedValue(start, len) And &HFFFFFFFFUL))
                Case TagGauge32 : Return New Gauge32(CUInt(UnsignedValue(start, len) And &HFFFFFFFFUL))
                Case TagTimeTicks : Return New TimeTicks(CUInt(UnsignedValue(start, len) And &HFFFFFFFFUL))
                Case TagOpaque : Return New Opaque(content)
                Case TagCounter64 : Return New Counter64(UnsignedValue(start, len))
                Case TagNoSuchObject : Return New NoSuchObject()
                Case TagNoSuchInstance : Return New NoSuchInstance()
                Case TagEndOfMibView : Return New EndOfMibView()
                Case Else
                    Throw New SnmpException(String.Format("BER: unknown value type 0x{0:X2}", t))
            End Select
        End Function
    End Class

End Namespace
