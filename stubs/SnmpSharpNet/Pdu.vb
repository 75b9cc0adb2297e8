' SnmpSharpNet replacement: protocol data units (RFC 3416): SnmpVersion, PduType, variable bindings
' (Vb, VbCollection), Pdu and the v3 ScopedPdu, with their BER coding.

Namespace SnmpSharpNet

    ''' <summary>Values are the msgVersion numbers on the wire.</summary>
    Public Enum SnmpVersion
        Ver1 = 0
        Ver2 = 1
        Ver3 = 3
    End Enum

    ''' <summary>Values are the PDU tags on the wire.</summary>
    Public Enum PduType
        [Get] = &HA0
        GetNext = &HA1
        Response = &HA2
        [Set] = &HA3
        Trap = &HA4
        GetBulk = &HA5
        Inform = &HA6
        V2Trap = &HA7
        Report = &HA8
    End Enum

    Public Class Vb
        Public Property Oid As Oid
        Public Property Value As AsnType

        Public Sub New()
            Oid = New Oid()
            Value = New Null()
        End Sub

        Public Sub New(oid As Oid)
            Me.New(oid, New Null())
        End Sub

        Public Sub New(oid As Oid, value As AsnType)
            Me.Oid = oid
            Me.Value = If(value, New Null())
        End Sub

        Public Overrides Function ToString() As String
            Return Oid.ToString() & " = " & Value.ToString()
        End Function

        Friend Function Encode() As Byte()
            Return Ber.Seq(Ber.TagSequence, Oid.Encode(), If(Value, New Null()).Encode())
        End Function
    End Class

    Public Class VbCollection
        Implements IEnumerable(Of Vb)

        Private ReadOnly _items As New List(Of Vb)

        Public Sub Add(vb As Vb)
            _items.Add(vb)
        End Sub

        Public Sub Add(oid As Oid)
            _items.Add(New Vb(oid))
        End Sub

        Public Sub Add(oid As String)
            _items.Add(New Vb(New Oid(oid)))
        End Sub

        Public Sub Add(oid As Oid, value As AsnType)
            _items.Add(New Vb(oid, value))
        End Sub

        Public Sub Clear()
            _items.Clear()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Vb
            Get
                Return _items(index)
            End Get
        End Property

        Friend Sub RemoveFrom(index As Integer)
            If index < _items.Count Then _items.RemoveRange(index, _items.Count - index)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of Vb) Implements IEnumerable(Of Vb).GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    Public Class Pdu
        Public Property Type As PduType
        Public Property RequestId As Integer
        ''' <summary>error-status; on a GetBulk request this field carries non-repeaters.</summary>
        Public Property ErrorStatus As Integer
        ''' <summary>error-index; on a GetBulk request this field carries max-repetitions.</summary>
        Public Property ErrorIndex As Integer
        Public ReadOnly Property VbList As New VbCollection

        Public Sub New()
            Me.New(PduType.Get)
        End Sub

        Public Sub New(type As PduType)
            Me.Type = type
            MaxRepetitions = 100
        End Sub

        Public Property NonRepeaters As Integer
            Get
                Return ErrorStatus
            End Get
            Set(value As Integer)
                ErrorStatus = value
            End Set
        End Property

        ''' <summary>Kept apart from ErrorIndex so that switching Type keeps the bulk setting.</summary>
        Public Property MaxRepetitions As Integer

        Friend Function Encode() As Byte()
            Dim vbs As New List(Of Byte())
            For Each v As Vb In VbList
                vbs.Add(v.Encode())
            Next
            Dim status As Integer = ErrorStatus
            Dim index As Integer = ErrorIndex
            If Type = PduType.GetBulk Then index = MaxRepetitions
            Return Ber.Seq(CByte(Type), Ber.EncodeInteger(RequestId), Ber.EncodeInteger(status), Ber.EncodeInteger(index),
                           Ber.Seq(Ber.TagSequence, vbs.ToArray()))
        End Function

        ''' <summary>Reads a PDU (tags 0xA0..0xA8, the v1 Trap excepted) into target.</summary>
        Friend Shared Sub DecodeInto(r As BerReader, target As Pdu)
            Dim tag As Byte
            Dim body As BerReader = r.Enter(0, tag)
            If tag < PduType.Get OrElse tag > PduType.Report OrElse tag = PduType.Trap Then Throw New SnmpException(String.Format("Unsupported PDU type 0x{0:X2}", tag))
            target.Type = CType(tag, PduType)
            target.RequestId = CInt(body.ReadInteger())
            target.ErrorStatus = CInt(body.ReadInteger())
            target.ErrorIndex = CInt(body.ReadInteger())
            If target.Type = PduType.GetBulk Then target.MaxRepetitions = target.ErrorIndex
            target.VbList.Clear()
            Dim list As BerReader = body.Enter(Ber.TagSequence)
            While Not list.AtEnd
                Dim item As BerReader = list.Enter(Ber.TagSequence)
                Dim t As Byte
                Dim len As Integer = item.ReadHeader(t)
                If t <> Ber.TagOid Then Throw New SnmpException("Variable binding without an OID")
                Dim oidBytes(len - 1) As Byte
                Buffer.BlockCopy(item.Data, item.Pos, oidBytes, 0, len)
                item.Pos += len
                target.VbList.Add(Oid.FromBer(oidBytes), item.ReadValue())
            End While
        End Sub

        Friend Shared Function Decode(r As BerReader) As Pdu
            Dim p As New Pdu()
            DecodeInto(r, p)
            Return p
        End Function
    End Class

    ''' <summary>The v3 scoped PDU: context engine ID and context name around a Pdu.</summary>
    Public Class ScopedPdu
        Inherits Pdu
        Public Property ContextEngineId As New OctetString()
        Public Property ContextName As New OctetString()

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(type As PduType)
            MyBase.New(type)
        End Sub

        Friend Function EncodeScoped() As Byte()
            Return Ber.Seq(Ber.TagSequence, Ber.EncodeOctets(ContextEngineId.ToArray()), Ber.EncodeOctets(ContextName.ToArray()), Encode())
        End Function

        Friend Shared Function DecodeScoped(r As BerReader) As ScopedPdu
            Dim s As BerReader = r.Enter(Ber.TagSequence)
            Dim sp As New ScopedPdu()
            sp.ContextEngineId = New OctetString(s.ReadOctets())
            sp.ContextName = New OctetString(s.ReadOctets())
            DecodeInto(s, sp)
            Return sp
        End Function
    End Class

End Namespace
