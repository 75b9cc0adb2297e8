' SnmpSharpNet replacement: SNMP messages. v1/v2c community messages (RFC 1157, 1901) and the v3
' message (RFC 3412) with its USM security parameters (RFC 3414): encoding with authentication and
' privacy, decoding, digest check and decryption. SnmpV3Packet is what UdpTarget.Request returns.

Namespace SnmpSharpNet

    Public Class MsgFlags
        Public Property Authentication As Boolean
        Public Property Privacy As Boolean
        Public Property Reportable As Boolean

        Public Sub New()
        End Sub

        Friend Sub New(authentication As Boolean, privacy As Boolean, reportable As Boolean)
            Me.Authentication = authentication
            Me.Privacy = privacy
            Me.Reportable = reportable
        End Sub

        Friend Function ToByte() As Byte
            Return CByte(If(Authentication, 1, 0) Or If(Privacy, 2, 0) Or If(Reportable, 4, 0))
        End Function

        Friend Shared Function FromByte(b As Byte) As MsgFlags
            Return New MsgFlags((b And 1) <> 0, (b And 2) <> 0, (b And 4) <> 0)
        End Function

        Public Overrides Function ToString() As String
            Return If(Authentication, If(Privacy, "authPriv", "authNoPriv"), "noAuthNoPriv") & If(Reportable, ",reportable", "")
        End Function
    End Class

    ''' <summary>A decoded (or to be encoded) SNMPv3 message.</summary>
    Public Class SnmpV3Packet
        Public Property MsgFlags As New MsgFlags()
        Public Property ScopedPdu As ScopedPdu

        Friend MessageId As Integer
        Friend MaxMessageSize As Integer
        Friend SecurityModel As Integer
        Friend EngineId As Byte() = New Byte() {}
        Friend EngineBoots As Integer
        Friend EngineTime As Integer
        Friend UserName As Byte() = New Byte() {}
        Friend AuthParams As Byte() = New Byte() {}
        Friend AuthOffset As Integer
        Friend PrivParams As Byte() = New Byte() {}
        Friend EncryptedPdu As Byte()
        Friend Raw As Byte()
    End Class

    ''' <summary>Any decoded message: Community and Pdu for v1/v2c, V3 for v3.</summary>
    Friend Class SnmpMessage
        Friend Version As Integer
        Friend Community As Byte()
        Friend Pdu As Pdu
        Friend V3 As SnmpV3Packet
    End Class

    Friend Module SnmpCodec
        Friend Const UsmStats As String = "1.3.6.1.6.3.15.1.1"
        Friend ReadOnly UsmStatsUnsupportedSecLevels As New Oid(UsmStats & ".1.0")
        Friend ReadOnly UsmStatsNotInTimeWindows As New Oid(UsmStats & ".2.0")
        Friend ReadOnly UsmStatsUnknownUserNames As New Oid(UsmStats & ".3.0")
        Friend ReadOnly UsmStatsUnknownEngineIDs As New Oid(UsmStats & ".4.0")
        Friend ReadOnly UsmStatsWrongDigests As New Oid(UsmStats & ".5.0")
        Friend ReadOnly UsmStatsDecryptionErrors As New Oid(UsmStats & ".6.0")

        Friend Function EncodeCommunity(version As Integer, community As Byte(), pdu As Pdu) As Byte()
            Return Ber.Seq(Ber.TagSequence, Ber.EncodeInteger(version), Ber.EncodeOctets(community), pdu.Encode())
        End Function

        ''' <summary>Builds a v3 message. sec may be Nothing for noAuthNoPriv; boots and time are the
        ''' authoritative engine's.</summary>
        Friend Function EncodeV3(msgId As Integer, maxSize As Integer, flags As MsgFlags, engineId As Byte(), boots As Integer, time As Integer,
                                 userName As Byte(), sec As UsmSecurity, scoped As ScopedPdu) As Byte()
            Dim plain As Byte() = scoped.EncodeScoped()
            Dim privParams As Byte() = New Byte() {}
            Dim msgData As Byte() = plain
            If flags.Privacy Then msgData = Ber.EncodeOctets(UsmCrypto.Encrypt(sec, boots, time, plain, privParams))
            Dim authParams As Byte() = If(flags.Authentication, New Byte(11) {}, New Byte() {})
            Dim pre As Byte() = Ber.Concat(Ber.EncodeOctets(engineId), Ber.EncodeInteger(boots), Ber.EncodeInteger(time), Ber.EncodeOctets(userName))
            Dim usmContent As Byte() = Ber.Concat(pre, Ber.EncodeOctets(authParams), Ber.EncodeOctets(privParams))
            Dim usmSeq As Byte() = Ber.Tlv(Ber.TagSequence, usmContent)
            Dim version As Byte() = Ber.EncodeInteger(SnmpVersion.Ver3)
            Dim globalData As Byte() = Ber.Seq(Ber.TagSequence, Ber.EncodeInteger(msgId), Ber.EncodeInteger(maxSize),
                                               Ber.EncodeOctets(New Byte() {flags.ToByte()}), Ber.EncodeInteger(3))
            Dim body As Byte() = Ber.Concat(version, globalData, Ber.Tlv(Ber.TagOctetString, usmSeq), msgData)
            Dim msg As Byte() = Ber.Tlv(Ber.TagSequence, body)
            If flags.Authentication Then
                Dim offset As Integer = Ber.HeaderLength(body.Length) + version.Length + globalData.Length +
                                        Ber.HeaderLength(usmSeq.Length) + Ber.HeaderLength(usmContent.Length) + pre.Length + 2
                Buffer.BlockCopy(UsmCrypto.Hmac96(sec.Auth, sec.AuthKey, msg), 0, msg, offset, 12)
            End If
            Return msg
        End Function

        ''' <summary>Decodes a message of any version. A v3 message with privacy keeps its PDU encrypted
        ''' until DecryptPdu.</summary>
        Friend Function Decode(data As Byte(), length As Integer) As SnmpMessage
            Dim r As New BerReader(data, 0, length)
            Dim msg As BerReader = r.Enter(Ber.TagSequence)
            Dim m As New SnmpMessage With {.Version = CInt(msg.ReadInteger())}
            Select Case m.Version
                Case SnmpVersion.Ver1, SnmpVersion.Ver2
                    m.Community = msg.ReadOctets()
                    m.Pdu = Pdu.Decode(msg)
                Case SnmpVersion.Ver3
                    Dim p As New SnmpV3Packet()
                    Dim g As BerReader = msg.Enter(Ber.TagSequence)
                    p.MessageId = CInt(g.ReadInteger())
                    p.MaxMessageSize = CInt(g.ReadInteger())
                    Dim flags As Byte() = g.ReadOctets()
                    If flags.Length < 1 Then Throw New SnmpException("v3: empty msgFlags")
                    p.MsgFlags = MsgFlags.FromByte(flags(0))
                    p.SecurityModel = CInt(g.ReadInteger())
                    Dim secStart As Integer
                    Dim sec As Byte() = msg.ReadOctets(secStart)
                    If p.SecurityModel = 3 Then
                        Dim u As BerReader = New BerReader(data, secStart, secStart + sec.Length).Enter(Ber.TagSequence)
                        p.EngineId = u.ReadOctets()
                        p.EngineBoots = CInt(u.ReadInteger())
                        p.EngineTime = CInt(u.ReadInteger())
                        p.UserName = u.ReadOctets()
                        p.AuthParams = u.ReadOctets(p.AuthOffset)
                        p.PrivParams = u.ReadOctets()
                    End If
                    If p.MsgFlags.Privacy Then
                        p.EncryptedPdu = msg.ReadOctets()
                    Else
                        p.ScopedPdu = ScopedPdu.DecodeScoped(msg)
                    End If
                    p.Raw = New Byte(r.Pos - 1) {}
                    Buffer.BlockCopy(data, 0, p.Raw, 0, r.Pos)
                    m.V3 = p
                Case Else
                    Throw New SnmpException("Unknown SNMP version " & m.Version.ToString())
            End Select
            Return m
        End Function

        ''' <summary>Checks the message's HMAC-96 against the user's localized key.</summary>
        Friend Function VerifyDigest(p As SnmpV3Packet, sec As UsmSecurity) As Boolean
            If sec Is Nothing OrElse sec.Auth = AuthenticationDigests.None Then Return False
            If p.AuthParams Is Nothing OrElse p.AuthParams.Length <> 12 Then Return False
            Dim copy As Byte() = CType(p.Raw.Clone(), Byte())
            Array.Clear(copy, p.AuthOffset, 12)
            Return UsmCrypto.Hmac96(sec.Auth, sec.AuthKey, copy).SequenceEqual(p.AuthParams)
        End Function

        Friend Sub DecryptPdu(p As SnmpV3Packet, sec As UsmSecurity)
            Dim plain As Byte() = UsmCrypto.Decrypt(sec, p.EngineBoots, p.EngineTime, p.PrivParams, p.EncryptedPdu)
            p.ScopedPdu = ScopedPdu.DecodeScoped(New BerReader(plain, 0, plain.Length))
        End Sub
    End Module

End Namespace
