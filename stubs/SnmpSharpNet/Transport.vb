' SnmpSharpNet replacement: the client side over UDP. SimpleSnmp (v1/v2c Get, GetNext, Walk),
' UdpTarget (v3: engine discovery and USM requests) and the exceptions they raise.

Namespace SnmpSharpNet

    Public Class SnmpException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>A v3 security failure: wrong digest, unknown user, decryption error, bad security level.</summary>
    Public Class SnmpAuthenticationException
        Inherits SnmpException
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>The agent answered with a non-zero error-status.</summary>
    Public Class SnmpErrorStatusException
        Inherits SnmpException
        Public ReadOnly Property ErrorStatus As Integer
        Public ReadOnly Property ErrorIndex As Integer

        Public Sub New(errorStatus As Integer, errorIndex As Integer)
            MyBase.New(String.Format("Agent returned error-status {0} ({1}) at index {2}", errorStatus, ErrorName(errorStatus), errorIndex))
            Me.ErrorStatus = errorStatus
            Me.ErrorIndex = errorIndex
        End Sub

        Friend Shared Function ErrorName(status As Integer) As String
            Dim names As String() = {"noError", "tooBig", "noSuchName", "badValue", "readOnly", "genErr", "noAccess", "wrongType",
                "wrongLength", "wrongEncoding", "wrongValue", "noCreation", "inconsistentValue", "resourceUnavailable",
                "commitFailed", "undoFailed", "authorizationError", "notWritable", "inconsistentName"}
            Return If(status >= 0 AndAlso status < names.Length, names(status), "unknown")
        End Function
    End Class

    ''' <summary>Sends a datagram and waits for a matching answer, resending Retry times.</summary>
    Friend Module UdpExchange
        ''' <summary>match returns the decoded answer, or Nothing for a datagram that does not belong.</summary>
        Friend Function Exchange(Of T As Class)(sock As Socket, peer As IPEndPoint, request As Byte(), timeout As Integer, retry As Integer,
                                                match As Func(Of Byte(), Integer, T)) As T
            If timeout <= 0 Then timeout = 2000
            Dim buffer(65535) As Byte
            For attempt As Integer = 0 To Math.Max(0, retry)
                sock.SendTo(request, peer)
                Dim deadline As DateTime = DateTime.UtcNow.AddMilliseconds(timeout)
                Do
                    Dim remaining As Double = (deadline - DateTime.UtcNow).TotalMilliseconds
                    If remaining <= 0 Then Exit Do
                    If Not sock.Poll(CInt(Math.Min(remaining * 1000, Integer.MaxValue)), SelectMode.SelectRead) Then Continue Do
                    Dim from As EndPoint = New IPEndPoint(If(peer.AddressFamily = AddressFamily.InterNetworkV6, IPAddress.IPv6Any, IPAddress.Any), 0)
                    Dim n As Integer
                    Try
                        n = sock.ReceiveFrom(buffer, from)
                    Catch ex As SocketException
                        Threading.Thread.Sleep(10)
                        Continue Do
                    End Try
                    Dim source As IPEndPoint = CType(from, IPEndPoint)
                    If Not source.Address.Equals(peer.Address) OrElse source.Port <> peer.Port Then Continue Do
                    Dim answer As T = Nothing
                    Try
                        answer = match(buffer, n)
                    Catch ex As SnmpException
                        answer = Nothing
                    End Try
                    If answer IsNot Nothing Then Return answer
                Loop
            Next
            Return Nothing
        End Function

        Friend Function NewSocket(address As IPAddress) As Socket
            Dim s As New Socket(address.AddressFamily, SocketType.Dgram, ProtocolType.Udp)
            s.Bind(New IPEndPoint(If(address.AddressFamily = AddressFamily.InterNetworkV6, IPAddress.IPv6Any, IPAddress.Any), 0))
            Return s
        End Function

        Friend Function Resolve(host As String) As IPAddress
            Dim ip As IPAddress = Nothing
            If IPAddress.TryParse(host, ip) Then Return ip
            Dim all As IPAddress() = Dns.GetHostAddresses(host)
            Dim v4 As IPAddress = all.FirstOrDefault(Function(a) a.AddressFamily = AddressFamily.InterNetwork)
            Return If(v4, all.FirstOrDefault())
        End Function
    End Module

    ''' <summary>v1/v2c requests by community; results come back as Dictionary(Of Oid, AsnType).
    ''' With SuppressExceptions a timeout or an error-status gives Nothing instead of an exception.</summary>
    Public Class SimpleSnmp
        Public Property PeerIP As IPAddress
        Public Property PeerPort As Integer = 161
        Public Property Community As String = "public"
        ''' <summary>Milliseconds to wait for each attempt.</summary>
        Public Property Timeout As Integer = 2000
        ''' <summary>Number of resends after the first attempt.</summary>
        Public Property Retry As Integer = 2
        Public Property SuppressExceptions As Boolean = True
        ''' <summary>max-repetitions used by Walk over v2c.</summary>
        Public Property MaxRepetitions As Integer = 20

        Public Sub New()
        End Sub

        Public Sub New(host As String)
            Try
                PeerIP = UdpExchange.Resolve(host)
            Catch ex As Exception
                PeerIP = Nothing
            End Try
        End Sub

        Public Sub New(host As String, community As String)
            Me.New(host)
            Me.Community = community
        End Sub

        Public ReadOnly Property Valid As Boolean
            Get
                Return PeerIP IsNot Nothing AndAlso Community IsNot Nothing
            End Get
        End Property

        Public Function [Get](version As SnmpVersion, oidList As String()) As Dictionary(Of Oid, AsnType)
            Return OneRequest(version, PduType.Get, oidList)
        End Function

        Public Function GetNext(version As SnmpVersion, oidList As String()) As Dictionary(Of Oid, AsnType)
            Return OneRequest(version, PduType.GetNext, oidList)
        End Function

        ''' <summary>Everything below rootOid, in order: GetNext over v1, GetBulk over v2c.</summary>
        Public Function Walk(version As SnmpVersion, rootOid As String) As Dictionary(Of Oid, AsnType)
            Dim root As New Oid(rootOid)
            If root.IsNull Then Return Failed("Walk needs a root OID")
            Dim result As New Dictionary(Of Oid, AsnType)
            Dim last As Oid = root
            Do
                Dim pdu As New Pdu(If(version = SnmpVersion.Ver1, PduType.GetNext, PduType.GetBulk))
                pdu.NonRepeaters = 0
                pdu.MaxRepetitions = Math.Max(1, MaxRepetitions)
                pdu.VbList.Add(last)
                Dim answer As Pdu = Nothing
                Dim problem As String = Send(version, pdu, answer)
                If problem IsNot Nothing Then Return Failed(problem)
                If answer.ErrorStatus <> 0 Then
                    If version = SnmpVersion.Ver1 AndAlso answer.ErrorStatus = 2 Then Exit Do ' noSuchName: end of the MIB view
                    Return StatusFailure(answer)
                End If
                If answer.VbList.Count = 0 Then Exit Do
                For Each v As Vb In answer.VbList
                    If TypeOf v.Value Is EndOfMibView OrElse Not root.IsRootOf(v.Oid) OrElse v.Oid.CompareTo(last) <= 0 Then Return result
                    result(v.Oid) = v.Value
                    last = v.Oid
                Next
            Loop
            Return result
        End Function

        Private Function OneRequest(version As SnmpVersion, type As PduType, oidList As String()) As Dictionary(Of Oid, AsnType)
            Dim pdu As New Pdu(type)
            For Each o As String In If(oidList, New String() {})
                Dim oid As New Oid(o)
                If oid.IsNull Then Return Failed("Invalid OID: " & o)
                pdu.VbList.Add(oid)
            Next
            Dim answer As Pdu = Nothing
            Dim problem As String = Send(version, pdu, answer)
            If problem IsNot Nothing Then Return Failed(problem)
            If answer.ErrorStatus <> 0 Then Return StatusFailure(answer)
            Dim result As New Dictionary(Of Oid, AsnType)
            For Each v As Vb In answer.VbList
                result(v.Oid) = v.Value
            Next
            Return result
        End Function

        ''' <summary>Returns Nothing on success (answer set), else the reason.</summary>
        Private Function Send(version As SnmpVersion, pdu As Pdu, ByRef answer As Pdu) As String
            If version = SnmpVersion.Ver3 Then Return "SimpleSnmp does v1 and v2c only; use UdpTarget for v3"
            If Not Valid Then Return "No valid agent address"
            pdu.RequestId = UsmCrypto.RandomInt()
            Dim request As Byte() = SnmpCodec.EncodeCommunity(CInt(version), Encoding.UTF8.GetBytes(Community), pdu)
            Dim peer As New IPEndPoint(PeerIP, PeerPort)
            Dim id As Integer = pdu.RequestId
            Using sock As Socket = UdpExchange.NewSocket(PeerIP)
                answer = UdpExchange.Exchange(sock, peer, request, Timeout, Retry,
                    Function(data As Byte(), length As Integer) As Pdu
                        Dim m As SnmpMessage = SnmpCodec.Decode(data, length)
                        If m.Version <> CInt(version) OrElse m.Pdu Is Nothing OrElse m.Pdu.Type <> PduType.Response OrElse m.Pdu.RequestId <> id Then Return Nothing
                        Return m.Pdu
                    End Function)
            End Using
            If answer Is Nothing Then Return "Request has reached maximum retries (no response from " & peer.ToString() & ")"
            Return Nothing
        End Function

        Private Function Failed(message As String) As Dictionary(Of Oid, AsnType)
            If SuppressExceptions Then Return Nothing
            Throw New SnmpException(message)
        End Function

        Private Function StatusFailure(answer As Pdu) As Dictionary(Of Oid, AsnType)
            If SuppressExceptions Then Return Nothing
            Throw New SnmpErrorStatusException(answer.ErrorStatus, answer.ErrorIndex)
        End Function
    End Class

    ''' <summary>A v3 agent at an address: Discovery learns its engine, Request sends a USM request.</summary>
    Public Class UdpTarget
        Implements IDisposable

        Public Property Address As IPAddress
        Public Property Port As Integer
        ''' <summary>Milliseconds to wait for each attempt.</summary>
        Public Property Timeout As Integer
        ''' <summary>Number of resends after the first attempt.</summary>
        Public Property Retry As Integer
        ''' <summary>msgMaxSize announced in requests.</summary>
        Public Property MaxMessageSize As Integer = 65507

        Private _socket As Socket

        Public Sub New(address As IPAddress)
            Me.New(address, 161, 1500, 1)
        End Sub

        Public Sub New(address As IPAddress, port As Integer, timeout As Integer, retry As Integer)
            Me.Address = address
            Me.Port = port
            Me.Timeout = timeout
            Me.Retry = retry
        End Sub

        Private Function Socket() As Socket
            If _socket Is Nothing Then _socket = UdpExchange.NewSocket(Address)
            Return _socket
        End Function

        ''' <summary>RFC 3414 4: an empty noAuthNoPriv request; the agent's usmStatsUnknownEngineIDs
        ''' report gives its engine ID, boots and time, stored in param.</summary>
        Public Function Discovery(param As SecureAgentParameters) As Boolean
            Dim probe As New ScopedPdu(PduType.Get)
            Dim p As SnmpV3Packet = Exchange(New MsgFlags(False, False, True), New Byte() {}, 0, 0, New Byte() {}, Nothing, probe)
            If p Is Nothing OrElse p.EngineId.Length = 0 Then Return False
            param.SetEngine(p.EngineId, p.EngineBoots, p.EngineTime)
            Return True
        End Function

        ''' <summary>Sends pdu with the user's security level and returns the agent's answer. Reports
        ''' of an unknown engine or time window are handled by one resend; USM failures (wrong
        ''' digest, unknown user, decryption error, unsupported level) raise SnmpAuthenticationException.</summary>
        Public Function Request(pdu As Pdu, param As SecureAgentParameters) As SnmpV3Packet
            ' Only v3 is handled here, because param must be SecureAgentParameters and the result
            ' is typed SnmpV3Packet; SnmpSharpNet's UdpTarget.Request takes any IAgentParameters,
            ' including the v1/v2c AgentParameters, and returns the base SnmpPacket.
            If param.EngineId.Length = 0 AndAlso Not Discovery(param) Then Throw New SnmpException("Engine discovery failed: no answer from " & Address.ToString())
            For attempt As Integer = 0 To 2
                Dim sec As UsmSecurity = param.Security()
                Dim scoped As New ScopedPdu(pdu.Type)
                scoped.RequestId = UsmCrypto.RandomInt()
                pdu.RequestId = scoped.RequestId
                scoped.ErrorStatus = pdu.ErrorStatus
                scoped.ErrorIndex = pdu.ErrorIndex
                scoped.MaxRepetitions = pdu.MaxRepetitions
                For Each v As Vb In pdu.VbList
                    scoped.VbList.Add(v)
                Next
                scoped.ContextEngineId = New OctetString(If(param.ContextEngineId.Length > 0, param.ContextEngineId, param.EngineId).ToArray())
                scoped.ContextName = New OctetString(param.ContextName.ToArray())
                Dim flags As MsgFlags = param.Flags()
                flags.Reportable = True
                Dim p As SnmpV3Packet = Exchange(flags, param.EngineId.ToArray(), param.EngineBoots, param.CurrentEngineTime(),
                                                 param.SecurityName.ToArray(), sec, scoped)
                If p Is Nothing Then Throw New SnmpException("Request has reached maximum retries (no response from " & Address.ToString() & ")")
                If p.ScopedPdu.Type <> PduType.Report OrElse p.ScopedPdu.VbList.Count = 0 Then
                    ' RFC 3414 3.2 7b: an authentic answer moves our notion of the agent's clock forward.
                    If p.MsgFlags.Authentication AndAlso (p.EngineBoots > param.EngineBoots OrElse
                        (p.EngineBoots = param.EngineBoots AndAlso p.EngineTime > param.CurrentEngineTime())) Then
                        param.SetEngine(param.EngineId.ToArray(), p.EngineBoots, p.EngineTime)
                    End If
                    Return p
                End If
                Dim reported As Oid = p.ScopedPdu.VbList(0).Oid
                If reported.Equals(SnmpCodec.UsmStatsUnknownEngineIDs) Then
                    param.SetEngine(p.EngineId, p.EngineBoots, p.EngineTime)
                ElseIf reported.Equals(SnmpCodec.UsmStatsNotInTimeWindows) Then
                    param.SetEngine(p.EngineId, p.EngineBoots, p.EngineTime)
                ElseIf reported.Equals(SnmpCodec.UsmStatsWrongDigests) Then
                    Throw New SnmpAuthenticationException("Authentication failed: the agent reports a wrong digest (usmStatsWrongDigests)")
                ElseIf reported.Equals(SnmpCodec.UsmStatsUnknownUserNames) Then
                    Throw New SnmpAuthenticationException("Authentication failed: unknown user name (usmStatsUnknownUserNames)")
                ElseIf reported.Equals(SnmpCodec.UsmStatsDecryptionErrors) Then
                    Throw New SnmpAuthenticationException("Privacy failed: the agent could not decrypt (usmStatsDecryptionErrors)")
                ElseIf reported.Equals(SnmpCodec.UsmStatsUnsupportedSecLevels) Then
                    Throw New SnmpAuthenticationException("Security level not supported for this user (usmStatsUnsupportedSecLevels)")
                Else
                    Return p
                End If
            Next
            Throw New SnmpException("The agent keeps answering with reports")
        End Function

        ''' <summary>Sends one v3 message and returns the checked (digest) and decrypted answer.</summary>
        Private Function Exchange(flags As MsgFlags, engineId As Byte(), boots As Integer, time As Integer, userName As Byte(),
                                  sec As UsmSecurity, scoped As ScopedPdu) As SnmpV3Packet
            Dim msgId As Integer = UsmCrypto.RandomInt()
            If sec Is Nothing Then sec = New UsmSecurity With {.UserName = userName}
            Dim request As Byte() = SnmpCodec.EncodeV3(msgId, MaxMessageSize, flags, engineId, boots, time, userName, sec, scoped)
            Dim peer As New IPEndPoint(Address, Port)
            Dim answer As SnmpMessage = UdpExchange.Exchange(Socket(), peer, request, Timeout, Retry,
                Function(data As Byte(), length As Integer) As SnmpMessage
                    Dim m As SnmpMessage = SnmpCodec.Decode(data, length)
                    If m.V3 Is Nothing OrElse m.V3.MessageId <> msgId Then Return Nothing
                    Return m
                End Function)
            If answer Is Nothing Then Return Nothing
            Dim p As SnmpV3Packet = answer.V3
            If p.MsgFlags.Authentication Then
                If Not SnmpCodec.VerifyDigest(p, sec) Then Throw New SnmpAuthenticationException("Authentication failed: the answer's digest does not match")
            End If
            If p.MsgFlags.Privacy Then
                If sec.Priv = PrivacyProtocols.None Then Throw New SnmpAuthenticationException("Encrypted answer without a privacy key")
                Try
                    SnmpCodec.DecryptPdu(p, sec)
                Catch ex As Exception
                    Throw New SnmpAuthenticationException("Privacy failed: the answer could not be decrypted (" & ex.Message & ")")
                End Try
            End If
            If p.ScopedPdu Is Nothing Then Throw New SnmpException("Answer without a PDU")
            Return p
        End Function

        Public Sub Close()
            If _socket IsNot Nothing Then
                _socket.Close()
                _socket = Nothing
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

End Namespace
