' SnmpSharpNet replacement: the SNMP value types (SMIv2 / RFC 2578 on the wire). AsnType is the base;
' ToString gives the value as text (OctetString: the text, or "00 1A 2B" hex when not printable).

Namespace SnmpSharpNet

    Public MustInherit Class AsnType
        Private ReadOnly _type As Byte

        Protected Sub New(type As Byte)
            _type = type
        End Sub

        ''' <summary>The BER tag of the value.</summary>
        Public ReadOnly Property Type As Byte
            Get
                Return _type
            End Get
        End Property

        ''' <summary>The value's content octets (without tag and length).</summary>
        Friend MustOverride Function Content() As Byte()

        ''' <summary>The whole TLV.</summary>
        Friend Function Encode() As Byte()
            ' Encoding is Friend here, so only this assembly and the one named by
            ' InternalsVisibleTo in Ber.vb can reach it, where SnmpSharpNet gives its value types
            ' public encode and decode methods.
            Return Ber.Tlv(_type, Content())
        End Function
    End Class

    Public Class Integer32
        Inherits AsnType
        Public Property Value As Integer

        Public Sub New()
            MyBase.New(Ber.TagInteger)
        End Sub

        Public Sub New(value As Integer)
            MyBase.New(Ber.TagInteger)
            Me.Value = value
        End Sub

        Friend Overrides Function Content() As Byte()
            Return Ber.SignedContent(Value)
        End Function

        Public Overrides Function ToString() As String
            Return Value.ToString(Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>Base of the 32-bit unsigned types (Counter32, Gauge32, TimeTicks).</summary>
    Public MustInherit Class UInteger32
        Inherits AsnType
        Public Property Value As UInteger

        Protected Sub New(type As Byte, value As UInteger)
            MyBase.New(type)
            Me.Value = value
        End Sub

        Friend Overrides Function Content() As Byte()
            Return Ber.UnsignedContent(Value)
        End Function

        Public Overrides Function ToString() As String
            Return Value.ToString(Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class Counter32
        Inherits UInteger32
        Public Sub New(Optional value As UInteger = 0UI)
            MyBase.New(Ber.TagCounter32, value)
        End Sub
    End Class

    Public Class Gauge32
        Inherits UInteger32
        Public Sub New(Optional value As UInteger = 0UI)
            MyBase.New(Ber.TagGauge32, value)
        End Sub
    End Class

    ''' <summary>Hundredths of a second; ToString gives the plain number so a recorded walk reads back.</summary>
    Public Class TimeTicks
        Inherits UInteger32
        Public Sub New(Optional value As UInteger = 0UI)
            MyBase.New(Ber.TagTimeTicks, value)
        End Sub
    End Class

    Public Class Counter64
        Inherits AsnType
        Public Property Value As ULong

        Public Sub New(Optional value As ULong = 0UL)
            MyBase.New(Ber.TagCounter64)
            Me.Value = value
        End Sub

        Friend Overrides Function Content() As Byte()
            Return Ber.UnsignedContent(Value)
        End Function

        Public Overrides Function ToString() As String
            Return Value.ToString(Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>The SMI IpAddress type. Named IpAddressValue because callers import both System.Net and
    ''' SnmpSharpNet and write IPAddress (VB names ignore case), which must stay System.Net's.</summary>
    Public Class IpAddressValue
        Inherits AsnType
        Private ReadOnly _bytes As Byte()

        Public Sub New(bytes As Byte())
            MyBase.New(Ber.TagIpAddress)
            If bytes Is Nothing OrElse bytes.Length <> 4 Then Throw New SnmpException("IpAddressValue needs 4 octets")
            _bytes = CType(bytes.Clone(), Byte())
        End Sub

        Public Sub New(address As System.Net.IPAddress)
            Me.New(address.GetAddressBytes())
        End Sub

        Friend Overrides Function Content() As Byte()
            Return CType(_bytes.Clone(), Byte())
        End Function

        Public Overrides Function ToString() As String
            Return String.Join(".", _bytes.Select(Function(b) b.ToString()))
        End Function
    End Class

    Public Class Null
        Inherits AsnType
        Public Sub New()
            MyBase.New(Ber.TagNull)
        End Sub

        Protected Sub New(type As Byte)
            MyBase.New(type)
        End Sub

        Friend Overrides Function Content() As Byte()
            Return New Byte() {}
        End Function

        Public Overrides Function ToString() As String
            Return "Null"
        End Function
    End Class

    ''' <summary>v2c/v3 exception value: no such object at this OID.</summary>
    Public Class NoSuchObject
        Inherits Null
        Public Sub New()
            MyBase.New(Ber.TagNoSuchObject)
        End Sub

        Public Overrides Function ToString() As String
            Return "noSuchObject"
        End Function
    End Class

    ''' <summary>v2c/v3 exception value: the object exists but not this instance.</summary>
    Public Class NoSuchInstance
        Inherits Null
        Public Sub New()
            MyBase.New(Ber.TagNoSuchInstance)
        End Sub

        Public Overrides Function ToString() As String
            Return "noSuchInstance"
        End Function
    End Class

    ''' <summary>v2c/v3 exception value: nothing follows in the agent's MIB view.</summary>
    Public Class EndOfMibView
        Inherits Null
        Public Sub New()
            MyBase.New(Ber.TagEndOfMibView)
        End Sub

        Public Overrides Function ToString() As String
            Return "endOfMibView"
        End Function
    End Class

    Public Class OctetString
        Inherits AsnType
        Private _data As Byte()

        Public Sub New()
            MyBase.New(Ber.TagOctetString)
            _data = New Byte() {}
        End Sub

        Public Sub New(value As String)
            Me.New()
            [Set](value)
        End Sub

        Public Sub New(value As Byte())
            Me.New()
            [Set](value)
        End Sub

        Protected Sub New(type As Byte, value As Byte())
            MyBase.New(type)
            [Set](value)
        End Sub

        ''' <summary>Sets the value to the UTF-8 bytes of the text (Nothing gives an empty string).</summary>
        Public Sub [Set](value As String)
            _data = Encoding.UTF8.GetBytes(If(value, ""))
        End Sub

        Public Sub [Set](value As Byte())
            _data = If(value Is Nothing, New Byte() {}, CType(value.Clone(), Byte()))
        End Sub

        Public Sub Clear()
            _data = New Byte() {}
        End Sub

        Public ReadOnly Property Length As Integer
            Get
                Return _data.Length
            End Get
        End Property

        Public Function ToArray() As Byte()
            Return CType(_data.Clone(), Byte())
        End Function

        Friend Overrides Function Content() As Byte()
            Return CType(_data.Clone(), Byte())
        End Function

        ''' <summary>The octets as upper-case hex pairs separated by spaces.</summary>
        Public Function ToHexString() As String
            Return String.Join(" ", _data.Select(Function(b) b.ToString("X2")))
        End Function

        ''' <summary>The text when every octet is printable (NULs allowed, UTF-8 accepted), else hex.</summary>
        Public Overrides Function ToString() As String
            If IsText(_data) Then Return Encoding.UTF8.GetString(_data)
            Return ToHexString()
        End Function

        Private Shared Function IsText(data As Byte()) As Boolean
            Dim highBytes As Boolean = False
            For Each b As Byte In data
                If b >= &H80 Then
                    highBytes = True
                ElseIf b < &H20 AndAlso b <> 0 AndAlso b <> 9 AndAlso b <> 10 AndAlso b <> 13 Then
                    Return False
                ElseIf b = &H7F Then
                    Return False
                End If
            Next
            If Not highBytes Then Return True
            Try
                Dim strict As New UTF8Encoding(False, True)
                Dim text As String = strict.GetString(data)
                Return Not text.Any(Function(c) Char.IsControl(c) AndAlso c <> ChrW(0) AndAlso c <> vbTab AndAlso c <> vbCr AndAlso c <> vbLf)
            Catch ex As ArgumentException
                Return False
            End Try
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other As OctetString = TryCast(obj, OctetString)
            Return other IsNot Nothing AndAlso other.Type = Type AndAlso other._data.SequenceEqual(_data)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Dim h As Long = 17
            For Each b As Byte In _data
                h = (h * 31 + b) Mod 2147483647L
            Next
            Return CInt(h)
        End Function
    End Class

    Public Class Opaque
        Inherits OctetString
        Public Sub New(value As Byte())
            MyBase.New(Ber.TagOpaque, value)
        End Sub
    End Class

End Namespace
