' Stand-in printer: command line, start-up and a clean stop on SIGTERM, SIGINT or Ctrl+C.
'   StandInPrinter.exe [--address 127.0.0.1] [--port 161] [--walk printer.walk] [--community public]
'                      [--auth-key PASS] [--priv-key PASS] [--user NAME:AUTH:AUTHPASS:PRIV:PRIVPASS]...
'                      [--engine-id HEX] [--webapi-port N] [--mdns] [--verbose]
' --webapi-port N also serves the device's web API (WebApi.vb) at http://<address>:N/: the
' /mfpaccounting/ReqJobResults/v1 request the OSA accounting service sends when JobCounter is on, and
' /standin/requests listing what was asked, and the device's OSA SOAP service. Without it there is no web
' API, only SNMP. --mdns also answers mDNS queries for the print service (Mdns.vb).
Imports System.Threading

Public Module Program
    Private Const DefaultAuthKey As String = "authpassword"
    Private Const DefaultPrivKey As String = "privpassword"

    Public Function Main(args As String()) As Integer
        Dim address As IPAddress = IPAddress.Loopback
        Dim port As Integer = 161
        Dim walk As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "printer.walk")
        Dim community As String = "public"
        Dim authKey As String = DefaultAuthKey
        Dim privKey As String = DefaultPrivKey
        Dim users As New List(Of V3User)
        Dim engineHex As String = Nothing
        Dim verbose As Boolean = False
        Dim webApiPort As Integer = 0
        Dim mdnsOn As Boolean = False
        Try
            Dim i As Integer = 0
            While i < args.Length
                Dim name As String = args(i).ToLowerInvariant()
                Dim value As Func(Of String) = Function()
                                                   i += 1
                                                   If i >= args.Length Then Throw New ArgumentException(name & " needs a value")
                                                   Return args(i)
                                               End Function
                Select Case name
                    Case "--address" : address = IPAddress.Parse(value())
                    Case "--port" : port = Integer.Parse(value())
                    Case "--walk" : walk = value()
                    Case "--community" : community = value()
                    Case "--auth-key" : authKey = value()
                    Case "--priv-key" : privKey = value()
                    Case "--user" : users.Add(ParseUser(value()))
                    Case "--engine-id" : engineHex = value()
                    Case "--webapi-port"
                        webApiPort = Integer.Parse(value())
                        If webApiPort <= 0 OrElse webApiPort > 65535 Then Throw New ArgumentException("--webapi-port N: N from 1 to 65535")
                    Case "--mdns" : mdnsOn = True
                    Case "--verbose", "-v" : verbose = True
                    Case "--help", "-h", "/?"
                        Usage()
                        Return 0
                    Case Else
                        Throw New ArgumentException("unknown option " & args(i))
                End Select
                i += 1
            End While
        Catch ex As Exception
            Console.Error.WriteLine("StandInPrinter: " & ex.Message)
            Usage()
            Return 2
        End Try

        If users.Count = 0 Then
            ' One default user per privacy protocol, plus one authNoPriv user.
            users.Add(New V3User With {.Name = "mfpadmin", .Auth = AuthenticationDigests.SHA1, .AuthPassword = authKey, .Priv = PrivacyProtocols.AES128, .PrivPassword = privKey})
            users.Add(New V3User With {.Name = "mfpmd5", .Auth = AuthenticationDigests.MD5, .AuthPassword = authKey, .Priv = PrivacyProtocols.DES, .PrivPassword = privKey})
            users.Add(New V3User With {.Name = "mfpaes192", .Auth = AuthenticationDigests.MD5, .AuthPassword = authKey, .Priv = PrivacyProtocols.AES192, .PrivPassword = privKey})
            users.Add(New V3User With {.Name = "mfpaes256", .Auth = AuthenticationDigests.SHA1, .AuthPassword = authKey, .Priv = PrivacyProtocols.AES256, .PrivPassword = privKey})
            users.Add(New V3User With {.Name = "mfp3des", .Auth = AuthenticationDigests.SHA1, .AuthPassword = authKey, .Priv = PrivacyProtocols.TripleDES, .PrivPassword = privKey})
            users.Add(New V3User With {.Name = "mfpauth", .Auth = AuthenticationDigests.SHA1, .AuthPassword = authKey, .Priv = PrivacyProtocols.None})
        End If

        Dim recorded As SortedList(Of Oid, AsnType)
        Try
            recorded = MibView.LoadWalk(walk)
        Catch ex As Exception
            Console.Error.WriteLine("StandInPrinter: cannot load walk " & walk & ": " & ex.Message)
            Return 2
        End Try
        Dim view As New MibView(recorded)

        ' Engine ID (RFC 3411 SnmpEngineID): enterprise 2385 with the MAC of interface 1 when the walk
        ' holds one, else the text form. Boots: seconds since 2020, so it grows with every start.
        Dim engineId As Byte()
        Dim mac As OctetString = TryCast(view.Recorded(New Oid("1.3.6.1.2.1.2.2.1.6.1")), OctetString)
        If engineHex IsNot Nothing Then
            ' The text is read two hex digits at a time with no length check, so any length is
            ' used as given (RFC 3411 limits an engine ID to 5 to 32 octets), and a final odd
            ' digit takes no part.
            engineId = Enumerable.Range(0, engineHex.Length \ 2).Select(Function(k) Convert.ToByte(engineHex.Substring(2 * k, 2), 16)).ToArray()
        ElseIf mac IsNot Nothing AndAlso mac.Length = 6 Then
            engineId = New Byte() {&H80, 0, &H9, &H51, 3}.Concat(mac.ToArray()).ToArray()
        Else
            engineId = New Byte() {&H80, 0, &H9, &H51, 4}.Concat(Encoding.ASCII.GetBytes("StandInPrinter")).ToArray()
        End If
        ' A real engine keeps snmpEngineBoots in non-volatile storage and adds one per restart
        ' (RFC 3414); here it comes from the clock instead, so two starts within the same second
        ' get the same value.
        Dim boots As Integer = CInt((DateTime.UtcNow - New DateTime(2020, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds)

        Dim agent As New Agent(view, community, users, engineId, boots) With {.Verbose = verbose}
        ' sysUpTime and hrSystemUptime run on from their recorded values.
        For Each uptime As String In {"1.3.6.1.2.1.1.3.0", "1.3.6.1.2.1.25.1.1.0"}
            Dim oid As New Oid(uptime)
            Dim rec As UInteger32 = TryCast(view.Recorded(oid), UInteger32)
            If rec Is Nothing AndAlso uptime.StartsWith("1.3.6.1.2.1.25") Then Continue For
            Dim start As ULong = If(rec Is Nothing, 0UL, CULng(rec.Value))
            view.AddLive(oid, Function() New TimeTicks(CUInt((start + agent.UpTicks) And &HFFFFFFFFUL)))
        Next

        Dim stopRequested As New ManualResetEvent(False)
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               e.Cancel = True
                                               Console.WriteLine("StandInPrinter: Ctrl+C received")
                                               stopRequested.Set()
                                           End Sub
        WatchUnixSignals(stopRequested)

        Dim web As WebApi = Nothing
        If webApiPort > 0 Then
            Dim host As String = If(address.AddressFamily = AddressFamily.InterNetworkV6, "[" & address.ToString() & "]", address.ToString())
            web = New WebApi("http://" & host & ":" & webApiPort & "/") With {.Verbose = verbose}
            Try
                web.Start()
            Catch ex As Exception
                Console.Error.WriteLine("StandInPrinter: cannot serve the web API on {0}:{1}: {2}", host, webApiPort, ex.Message)
                Return 1
            End Try
            Console.WriteLine("StandInPrinter: web API on http://{0}:{1}/mfpaccounting/ReqJobResults/v1 (and /standin/requests)", host, webApiPort)
        End If

        Dim mdnsAnswer As Mdns = Nothing
        If mdnsOn Then
            mdnsAnswer = New Mdns(address, If(view.Recorded(New Oid("1.3.6.1.2.1.1.5.0")), New OctetString("StandInPrinter")).ToString())
            mdnsAnswer.Start()
            Console.WriteLine("StandInPrinter: mDNS answers for _pdl-datastream._tcp.local from {0}", address)
        End If

        Console.WriteLine("StandInPrinter: SNMP agent on udp {0}:{1}", address, port)
        Console.WriteLine("  walk: {0} ({1} objects, {2} recorded)", walk, view.Count, recorded.Count)
        Console.WriteLine("  v1/v2c community: {0}", community)
        Console.WriteLine("  v3 engine ID: {0}, boots {1}; users: {2}", Agent.Hex(engineId), boots, String.Join(", ", users))
        Try
            agent.Run(address, port, stopRequested)
        Catch ex As SocketException
            Console.Error.WriteLine("StandInPrinter: cannot serve on {0}:{1}: {2}", address, port, ex.Message)
            Return 1
        Finally
            If web IsNot Nothing Then web.Stop()
            If mdnsAnswer IsNot Nothing Then mdnsAnswer.Stop()
        End Try
        Console.WriteLine("StandInPrinter: stopped")
        Return 0
    End Function

    Private Function ParseUser(spec As String) As V3User
        Dim f As String() = spec.Split(":"c)
        If f.Length < 2 Then Throw New ArgumentException("--user NAME:AUTH:AUTHPASS:PRIV:PRIVPASS")
        Dim u As New V3User With {.Name = f(0), .Auth = CType([Enum].Parse(GetType(AuthenticationDigests), f(1), True), AuthenticationDigests)}
        If f.Length > 2 Then u.AuthPassword = f(2)
        u.Priv = If(f.Length > 3, CType([Enum].Parse(GetType(PrivacyProtocols), f(3), True), PrivacyProtocols), PrivacyProtocols.None)
        If f.Length > 4 Then u.PrivPassword = f(4)
        If u.Auth <> AuthenticationDigests.None AndAlso String.IsNullOrEmpty(u.AuthPassword) Then Throw New ArgumentException("user " & u.Name & " needs an authentication pass phrase")
        If u.Priv <> PrivacyProtocols.None AndAlso (u.Auth = AuthenticationDigests.None OrElse String.IsNullOrEmpty(u.PrivPassword)) Then Throw New ArgumentException("user " & u.Name & ": privacy needs authentication and a pass phrase")
        Return u
    End Function

    Private Sub Usage()
        Console.WriteLine("usage: StandInPrinter.exe [--address IP] [--port N] [--walk FILE] [--community NAME]")
        Console.WriteLine("         [--auth-key PASS] [--priv-key PASS] [--user NAME:AUTH:AUTHPASS:PRIV:PRIVPASS]... [--engine-id HEX]")
        Console.WriteLine("         [--webapi-port N] [--mdns] [--verbose]")
        Console.WriteLine("  defaults: 127.0.0.1, port 161, printer.walk beside the program, community public;")
        Console.WriteLine("  v3 users (without --user): mfpadmin SHA1/AES128, mfpmd5 MD5/DES, mfpaes192 MD5/AES192, mfpaes256 SHA1/AES256,")
        Console.WriteLine("  mfp3des SHA1/TripleDES, mfpauth SHA1/no privacy; pass phrases " & DefaultAuthKey & " / " & DefaultPrivKey & ".")
        Console.WriteLine("  AUTH: MD5, SHA1 or None; PRIV: DES, AES128, AES192, AES256, TripleDES or None.")
        Console.WriteLine("  --webapi-port N: also answer the device web API's GET /mfpaccounting/ReqJobResults/v1 on http://IP:N/")
        Console.WriteLine("  (200 <result>OK</result>; 400 without vkey), the OSA SOAP service /MfpWebServices/MFPCoreWS.asmx (refusing")
        Console.WriteLine("  the licence it is sent), and list the requests received at GET /standin/requests.")
        Console.WriteLine("  --mdns: answer mDNS queries for _pdl-datastream._tcp.local (and announce it at start).")
    End Sub

    ''' <summary>On Mono, SIGTERM and SIGINT are caught through Mono.Posix (loaded by name, so the
    ''' program still runs where it is missing; Ctrl+C then comes through Console.CancelKeyPress).</summary>
    Private Sub WatchUnixSignals(stopRequested As ManualResetEvent)
        Try
            Dim posix As Reflection.Assembly = Reflection.Assembly.Load("Mono.Posix, Version=4.0.0.0, Culture=neutral, PublicKeyToken=0738eb9f132ed756")
            Dim signalType As Type = posix.GetType("Mono.Unix.UnixSignal", True)
            Dim signumType As Type = posix.GetType("Mono.Unix.Native.Signum", True)
            Dim names As String() = {"SIGTERM", "SIGINT"}
            Dim signals As Array = Array.CreateInstance(signalType, names.Length)
            For k As Integer = 0 To names.Length - 1
                signals.SetValue(Activator.CreateInstance(signalType, [Enum].Parse(signumType, names(k))), k)
            Next
            Dim waitAny As Reflection.MethodInfo = signalType.GetMethod("WaitAny", New Type() {signals.GetType(), GetType(Integer)})
            Dim watcher As New Thread(Sub()
                                          Dim index As Integer = CInt(waitAny.Invoke(Nothing, New Object() {signals, -1}))
                                          If index >= 0 AndAlso index < names.Length Then Console.WriteLine("StandInPrinter: " & names(index) & " received")
                                          stopRequested.Set()
                                      End Sub) With {.IsBackground = True}
            watcher.Start()
        Catch ex As Exception
            ' Not on Mono: only Ctrl+C is watched.
        End Try
    End Sub
End Module
