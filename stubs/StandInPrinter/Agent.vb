' Stand-in printer: the SNMP agent. Answers Get, GetNext and GetBulk (Set is refused: the view is
' read-only) for v1 and v2c by community, and for v3 as the authoritative engine of the USM
' (RFC 3414 3.2): engine discovery, user lookup, HMAC check, time window, decryption, each failure
' answered with its usmStats report. Wrong communities are dropped without an answer.

Public Class V3User
    Public Name As String
    Public Auth As AuthenticationDigests
    Public AuthPassword As String
    Public Priv As PrivacyProtocols
    Public PrivPassword As String
    Friend Security As UsmSecurity

    Public Overrides Function ToString() As String
        Return String.Format("{0} ({1}/{2})", Name, Auth, Priv)
    End Function
End Class

Public Class Agent
    Private Const MaxMessage As Integer = 65507
    Private Const MaxBulkVarbinds As Integer = 2048

    Private ReadOnly _view As MibView
    Private ReadOnly _community As Byte()
    Private ReadOnly _users As New Dictionary(Of String, V3User)
    Private ReadOnly _engineId As Byte()
    Private ReadOnly _boots As Integer
    Private ReadOnly _clock As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
    Private ReadOnly _usmStats(6) As UInteger
    Public Property Verbose As Boolean

    Public Sub New(view As MibView, community As String, users As IEnumerable(Of V3User), engineId As Byte(), boots As Integer)
        _view = view
        _community = Encoding.UTF8.GetBytes(community)
        _engineId = engineId
        _boots = boots
        For Each u As V3User In users
            u.Security = UsmCrypto.MakeSecurity(Encoding.UTF8.GetBytes(u.Name), u.Auth, Encoding.UTF8.GetBytes(If(u.AuthPassword, "")),
                                               u.Priv, Encoding.UTF8.GetBytes(If(u.PrivPassword, "")), engineId)
            _users(u.Name) = u
        Next
        ' The SNMP engine group (RFC 3411) and the USM statistics (RFC 3414), computed live.
        view.AddLive(New Oid("1.3.6.1.6.3.10.2.1.1.0"), Function() New OctetString(_engineId))
        view.AddLive(New Oid("1.3.6.1.6.3.10.2.1.2.0"), Function() New Integer32(_boots))
        view.AddLive(New Oid("1.3.6.1.6.3.10.2.1.3.0"), Function() New Integer32(EngineTime))
        view.AddLive(New Oid("1.3.6.1.6.3.10.2.1.4.0"), Function() New Integer32(MaxMessage))
        For k As Integer = 1 To 6
            Dim n As Integer = k
            view.AddLive(New Oid(SnmpCodec.UsmStats & "." & n.ToString() & ".0"), Function() New Counter32(_usmStats(n)))
        Next
    End Sub

    Public ReadOnly Property EngineTime As Integer
        Get
            Return CInt(_clock.ElapsedMilliseconds \ 1000)
        End Get
    End Property

    ''' <summary>Hundredths of a second since the agent started.</summary>
    Public ReadOnly Property UpTicks As UInteger
        Get
            Return CUInt((_clock.ElapsedMilliseconds \ 10) And &HFFFFFFFFL)
        End Get
    End Property

    ''' <summary>Serves on address:port until stopRequested is set.</summary>
    Public Sub Run(address As IPAddress, port As Integer, stopRequested As Threading.ManualResetEvent)
        Using sock As New Socket(address.AddressFamily, SocketType.Dgram, ProtocolType.Udp)
            sock.Bind(New IPEndPoint(address, port))
            Dim buffer(65535) As Byte
            While Not stopRequested.WaitOne(0)
                If Not sock.Poll(250000, SelectMode.SelectRead) Then Continue While
                Dim from As EndPoint = New IPEndPoint(If(address.AddressFamily = AddressFamily.InterNetworkV6, IPAddress.IPv6Any, IPAddress.Any), 0)
                Dim n As Integer
                Try
                    n = sock.ReceiveFrom(buffer, from)
                Catch ex As SocketException
                    Continue While
                End Try
                Dim answer As Byte() = Nothing
                Try
                    answer = Handle(buffer, n, from.ToString())
                Catch ex As Exception
                    Log(from.ToString() & ": dropped (" & ex.Message & ")")
                End Try
                If answer IsNot Nothing Then sock.SendTo(answer, from)
            End While
        End Using
    End Sub

    Private Sub Log(text As String)
        If Verbose Then Console.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff") & " " & text)
    End Sub

    ''' <summary>Answers one datagram; Nothing means no answer.</summary>
    Public Function Handle(data As Byte(), length As Integer, source As String) As Byte()
        Dim m As SnmpMessage = SnmpCodec.Decode(data, length)
        If m.Version = SnmpVersion.Ver3 Then Return HandleV3(m.V3, source)
        Dim version As String = If(m.Version = SnmpVersion.Ver1, "v1", "v2c")
        ' A wrong community is dropped without being counted or reported, unlike an RFC 3418
        ' agent, which also increments snmpInBadCommunityNames (and, for SNMPv1, may send an
        ' authenticationFailure trap).
        If Not m.Community.SequenceEqual(_community) Then
            Log(String.Format("{0} {1}: bad community '{2}', dropped", source, version, Encoding.UTF8.GetString(m.Community)))
            Return Nothing
        End If
        If m.Version = SnmpVersion.Ver1 AndAlso m.Pdu.Type = PduType.GetBulk Then Return Nothing
        Dim response As Pdu = Process(m.Pdu, m.Version = SnmpVersion.Ver1)
        If response Is Nothing Then Return Nothing
        Dim bytes As Byte() = Fit(m.Pdu, response, MaxMessage, Function(p) SnmpCodec.EncodeCommunity(m.Version, m.Community, p))
        Log(Describe(source, version, m.Pdu, response))
        Return bytes
    End Function

    Private Function Describe(source As String, version As String, request As Pdu, response As Pdu) As String
        Dim first As String = If(request.VbList.Count > 0, request.VbList(0).Oid.ToString(), "-")
        Return String.Format("{0} {1} {2} {3}{4} -> {5} varbind(s){6}", source, version, request.Type, first,
                             If(request.VbList.Count > 1, " (+" & (request.VbList.Count - 1).ToString() & ")", ""),
                             response.VbList.Count, If(response.ErrorStatus <> 0, ", error-status " & response.ErrorStatus.ToString(), ""))
    End Function

    ''' <summary>Encodes the response; a GetBulk answer too large is shortened, any other gives tooBig.</summary>
    Private Function Fit(request As Pdu, ByRef response As Pdu, maxSize As Integer, encode As Func(Of Pdu, Byte())) As Byte()
        Dim bytes As Byte() = encode(response)
        While bytes.Length > maxSize
            If request.Type = PduType.GetBulk AndAlso response.VbList.Count > 1 Then
                Dim excess As Integer = bytes.Length - maxSize
                Dim keep As Integer = response.VbList.Count
                While keep > 1 AndAlso excess > 0
                    keep -= 1
                    excess -= response.VbList(keep).Encode().Length
                End While
                response.VbList.RemoveFrom(keep)
            Else
                response = ErrorResponse(request, 1, 0, False)
                Return encode(response)
            End If
            bytes = encode(response)
        End While
        Return bytes
    End Function

    Private Shared Function ErrorResponse(request As Pdu, status As Integer, index As Integer, keepVarbinds As Boolean) As Pdu
        Dim r As New ScopedPdu(PduType.Response) With {.RequestId = request.RequestId, .ErrorStatus = status, .ErrorIndex = index}
        If keepVarbinds Then
            For Each v As Vb In request.VbList
                r.VbList.Add(v)
            Next
        End If
        Return r
    End Function

    ''' <summary>The Response to a Get, GetNext, GetBulk or Set; Nothing for other PDU types.</summary>
    Private Function Process(request As Pdu, v1 As Boolean) As Pdu
        Dim r As New ScopedPdu(PduType.Response) With {.RequestId = request.RequestId}
        Dim nextOid As Oid = Nothing
        Dim value As AsnType = Nothing
        Select Case request.Type
            Case PduType.Get
                For i As Integer = 0 To request.VbList.Count - 1
                    Dim name As Oid = request.VbList(i).Oid
                    value = _view.GetExact(name, v1)
                    If value Is Nothing Then
                        If v1 Then Return ErrorResponse(request, 2, i + 1, True)
                        value = _view.Missing(name)
                    End If
                    r.VbList.Add(name, value)
                Next
            Case PduType.GetNext
                For i As Integer = 0 To request.VbList.Count - 1
                    Dim name As Oid = request.VbList(i).Oid
                    If _view.GetNext(name, v1, nextOid, value) Then
                        r.VbList.Add(nextOid, value)
                    ElseIf v1 Then
                        Return ErrorResponse(request, 2, i + 1, True)
                    Else
                        r.VbList.Add(name, New EndOfMibView())
                    End If
                Next
            Case PduType.GetBulk
                ' RFC 3416 4.2.3: non-repeaters once, then max-repetitions rounds over the rest.
                Dim count As Integer = request.VbList.Count
                Dim nonRepeaters As Integer = Math.Min(Math.Max(request.ErrorStatus, 0), count)
                Dim repetitions As Integer = Math.Max(request.ErrorIndex, 0)
                For i As Integer = 0 To nonRepeaters - 1
                    Dim name As Oid = request.VbList(i).Oid
                    If _view.GetNext(name, False, nextOid, value) Then r.VbList.Add(nextOid, value) Else r.VbList.Add(name, New EndOfMibView())
                Next
                Dim cursors As List(Of Oid) = Enumerable.Range(nonRepeaters, count - nonRepeaters).Select(Function(k) request.VbList(k).Oid).ToList()
                ' Once one repetition is complete the response may end early (RFC 3416 4.2.3); it does
                ' so before a repetition that reaches the end of the view, so no OID is repeated with
                ' endOfMibView in one response (managers that key results by OID would clash).
                For round As Integer = 1 To repetitions
                    If cursors.Count = 0 OrElse r.VbList.Count >= MaxBulkVarbinds Then Exit For
                    Dim names(cursors.Count - 1) As Oid
                    Dim values(cursors.Count - 1) As AsnType
                    For j As Integer = 0 To cursors.Count - 1
                        If Not _view.GetNext(cursors(j), False, names(j), values(j)) Then names(j) = Nothing
                    Next
                    If round > 1 AndAlso names.Contains(Nothing) Then Exit For
                    For j As Integer = 0 To cursors.Count - 1
                        If names(j) Is Nothing Then
                            r.VbList.Add(cursors(j), New EndOfMibView())
                        Else
                            r.VbList.Add(names(j), values(j))
                            cursors(j) = names(j)
                        End If
                    Next
                    If names.All(Function(n) n Is Nothing) Then Exit For
                Next
            Case PduType.Set
                ' Read-only view: v1 noSuchName, v2c/v3 noAccess.
                Return ErrorResponse(request, If(v1, 2, 6), 1, True)
            Case Else
                Return Nothing
        End Select
        Return r
    End Function

    '--- SNMPv3 / USM ---------------------------------------------------------------------------------

    Private Function HandleV3(p As SnmpV3Packet, source As String) As Byte()
        ' A message that uses another security model, or that asks for privacy without
        ' authentication, is dropped without any counter, unlike an RFC 3412 engine, which also
        ' increments snmpUnknownSecurityModels or snmpInvalidMsgs for them.
        If p.SecurityModel <> 3 Then Return Nothing
        If p.MsgFlags.Privacy AndAlso Not p.MsgFlags.Authentication Then Return Nothing
        Dim maxSize As Integer = Math.Min(Math.Max(484, p.MaxMessageSize), MaxMessage)
        Dim userName As String = Encoding.UTF8.GetString(p.UserName)

        If Not p.EngineId.SequenceEqual(_engineId) Then
            Log(String.Format("{0} v3: engine ID '{1}' unknown -> usmStatsUnknownEngineIDs report (discovery)", source, Hex(p.EngineId)))
            Return Report(p, 4, Nothing)
        End If
        Dim user As V3User = Nothing
        If Not _users.TryGetValue(userName, user) Then
            Log(String.Format("{0} v3: unknown user '{1}' -> usmStatsUnknownUserNames report", source, userName))
            Return Report(p, 3, Nothing)
        End If
        If (p.MsgFlags.Authentication AndAlso user.Auth = AuthenticationDigests.None) OrElse (p.MsgFlags.Privacy AndAlso user.Priv = PrivacyProtocols.None) Then
            Log(String.Format("{0} v3: {1} asks for {2}, not configured -> usmStatsUnsupportedSecLevels report", source, user, p.MsgFlags))
            Return Report(p, 1, Nothing)
        End If
        If p.MsgFlags.Authentication Then
            If Not SnmpCodec.VerifyDigest(p, user.Security) Then
                Log(String.Format("{0} v3: {1} digest does not match -> usmStatsWrongDigests report", source, user))
                Return Report(p, 5, Nothing)
            End If
            Dim current As Integer = EngineTime
            If p.EngineBoots = Integer.MaxValue OrElse p.EngineBoots <> _boots OrElse Math.Abs(CLng(p.EngineTime) - current) > 150 Then
                Log(String.Format("{0} v3: {1} boots/time {2}/{3} outside the window ({4}/{5}) -> usmStatsNotInTimeWindows report", source, user, p.EngineBoots, p.EngineTime, _boots, current))
                Return Report(p, 2, user)
            End If
        End If
        If p.MsgFlags.Privacy Then
            Try
                SnmpCodec.DecryptPdu(p, user.Security)
            Catch ex As Exception
                Log(String.Format("{0} v3: {1} cannot decrypt ({2}) -> usmStatsDecryptionErrors report", source, user, ex.Message))
                Return Report(p, 6, Nothing)
            End Try
        End If
        Dim request As ScopedPdu = p.ScopedPdu
        Dim response As Pdu
        If (user.Auth <> AuthenticationDigests.None AndAlso Not p.MsgFlags.Authentication) OrElse (user.Priv <> PrivacyProtocols.None AndAlso Not p.MsgFlags.Privacy) Then
            ' Access control: the user's objects are only readable at its configured level.
            response = If(request.Type = PduType.Get OrElse request.Type = PduType.GetNext OrElse request.Type = PduType.GetBulk OrElse request.Type = PduType.Set,
                          ErrorResponse(request, 16, 0, True), Nothing)
        Else
            response = Process(request, False)
        End If
        If response Is Nothing Then Return Nothing
        Dim flags As New MsgFlags With {.Authentication = p.MsgFlags.Authentication, .Privacy = p.MsgFlags.Privacy, .Reportable = False}
        Dim bytes As Byte() = Fit(request, response, maxSize,
                                  Function(pdu) SnmpCodec.EncodeV3(p.MessageId, MaxMessage, flags, _engineId, _boots, EngineTime, p.UserName, user.Security,
                                                                   Scoped(pdu, request.ContextName)))
        Log(Describe(source, "v3 " & user.Name & " " & p.MsgFlags.ToString().Split(","c)(0), request, response))
        Return bytes
    End Function

    Private Function Scoped(pdu As Pdu, contextName As OctetString) As ScopedPdu
        Dim s As ScopedPdu = TryCast(pdu, ScopedPdu)
        If s Is Nothing Then
            s = New ScopedPdu(pdu.Type) With {.RequestId = pdu.RequestId, .ErrorStatus = pdu.ErrorStatus, .ErrorIndex = pdu.ErrorIndex}
            For Each v As Vb In pdu.VbList
                s.VbList.Add(v)
            Next
        End If
        s.ContextEngineId = New OctetString(_engineId)
        s.ContextName = If(contextName, New OctetString())
        Return s
    End Function

    ''' <summary>A usmStats report (counter 1..6); sent authenticated (authNoPriv) only for the time
    ''' window report, as RFC 3414 asks, otherwise noAuthNoPriv. Nothing when not reportable.</summary>
    Private Function Report(p As SnmpV3Packet, counter As Integer, user As V3User) As Byte()
        _usmStats(counter) += 1UI
        If Not p.MsgFlags.Reportable Then Return Nothing
        Dim r As New ScopedPdu(PduType.Report)
        r.RequestId = If(p.ScopedPdu IsNot Nothing, p.ScopedPdu.RequestId, 0)
        r.VbList.Add(New Oid(SnmpCodec.UsmStats & "." & counter.ToString() & ".0"), New Counter32(_usmStats(counter)))
        Dim flags As New MsgFlags With {.Authentication = user IsNot Nothing, .Privacy = False, .Reportable = False}
        Return SnmpCodec.EncodeV3(p.MessageId, MaxMessage, flags, _engineId, _boots, EngineTime, p.UserName,
                                  If(user IsNot Nothing, user.Security, Nothing),
                                  Scoped(r, If(p.ScopedPdu IsNot Nothing, p.ScopedPdu.ContextName, New OctetString())))
    End Function

    Friend Shared Function Hex(bytes As Byte()) As String
        Return String.Concat(bytes.Select(Function(b) b.ToString("X2")))
    End Function
End Class
