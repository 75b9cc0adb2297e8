' Runs an SSDP responder. A UDP socket on port 1900, joined to the IPv4 SSDP multicast group,
' answers M-SEARCH requests with one unicast reply per registered device and local address, and
' hands every other packet to OnPacket subscribers. Registering or unregistering a device
' multicasts NOTIFY alive or byebye from every local address, and a timer repeats the alive
' messages every 30 minutes. The device list is Shared across instances and changed under a lock;
' StartSSDP must run first because Start creates the client and the timer.
Imports System.Net
Imports System.Net.Sockets

Imports System.Net.NetworkInformation

Namespace Protocols.Net.SSDP

    ''' <summary>
    ''' This class will implement the SSDP API and create a UPnP capable device
    ''' </summary>
    ''' <remarks></remarks>
    Public Class SsdpServer


        ''' <summary>
        ''' Carries the client through BeginReceive's state object, so each callback ends the
        ''' receive on the client it was started on even after Restart has replaced mobjClient.
        ''' </summary>
        Private Class UdpState
            Public UDPClient As UdpClient
        End Class

        Private Const SSDP_MULTICAST_IPV4 As String = "239.255.255.250"
        Private Const SSDP_MULTICAST_IPV6 As String = "[FF02::C]"
        ''' <summary>
        ''' Put into every LOCATION header, followed by ?svc= and the UDN without its "uuid:"
        ''' prefix; for UDN "uuid:abc" the query is svc=abc.
        ''' </summary>
        Public Const SSDP_SERVICEINFO_URL As String = "ssdpdesc.ashx"


        Private mobjSearchListenerSocket As Socket
        ''' <summary>
        ''' Chosen once per instance and sent as BOOTID.UPNP.ORG in both NOTIFY messages and search
        ''' replies, so it stays the same for the instance's lifetime.
        ''' </summary>
        Private mintBootID As Integer
        Private mobjClient As UdpClient
        ''' <summary>
        ''' Set only by Close and never cleared, so a closed instance cannot restart its receive
        ''' loop.
        ''' </summary>
        Private mblnClosed As Boolean
        Private mobjTimer As Timers.Timer


        Public Delegate Sub PacketHandler(ByVal sender As Object, ByVal Packet As Byte(), ByVal Local As IPEndPoint, ByVal From As IPEndPoint)

        Public Event OnPacket As PacketHandler

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            Dim r As Random = New Random

            mintBootID = r.Next()
        End Sub

        ''' <summary>
        ''' UDN "abc" becomes device UDN "uuid:abc" and USN "uuid:abc::upnp:rootdevice". Start runs
        ''' first; registering then sends the first alive announcement at once, and the timer
        ''' repeats it.
        ''' </summary>
        Public Sub StartSSDP(ByVal Name As String, ByVal UDN As String)
            Dim root As String
            root = "uuid:" & UDN
            Start()
            'while our app runs NotifyDevices should be called every i.e 30 minutes
            RegisterDevice(New SsdpDevice(Name, DeviceType.Basic, root))
        End Sub

        ''' <summary>
        ''' Stops the server
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Close()
            ' The flag keeps the receive callback from re-arming and Restart from reopening. The
            ' socket is closed as well, which ends the pending receive. Calling Close before
            ' StartSSDP throws because the timer does not exist yet.
            mblnClosed = True
            mobjTimer.Stop()
            mobjClient.Close()
        End Sub

        ''' <summary>
        ''' Returns all non-loopback addresses of the network interfaces that are up
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetIPAddress() As List(Of IPAddress)
            Dim addresses As New List(Of IPAddress)
            For Each ni As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                If ni.OperationalStatus = OperationalStatus.Up Then
                    For Each ip As UnicastIPAddressInformation In ni.GetIPProperties().UnicastAddresses
                        If Not IPAddress.IsLoopback(ip.Address) Then
                            addresses.Add(ip.Address)
                        End If
                    Next
                End If
            Next
            Return addresses
        End Function

        ''' <summary>
        ''' Initializes the UdpClient
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub Start()
            Dim ss As SsdpServer.UdpState
            Dim s As Socket
            ss = New UdpState()
            mobjClient = New UdpClient()
            s = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            s.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            s.Bind(New System.Net.IPEndPoint(IPAddress.Any, 1900))
            mobjClient.Client = s
            mobjClient.JoinMulticastGroup(IPAddress.Parse(SSDP_MULTICAST_IPV4))
            ' Start runs again on every Restart; disposing the previous timer keeps two timers
            ' from both announcing.
            If Not (mobjTimer Is Nothing) Then mobjTimer.Dispose()
            mobjTimer = New Timers.Timer
            ' 30 × 60 × 1000 = 1,800,000 ms, half the max-age of 3600 seconds sent in the
            ' announcements, so alive messages are repeated before control points drop the cached
            ' entry.
            mobjTimer.Interval = 30 * 60 * 1000
            AddHandler mobjTimer.Elapsed, AddressOf SSDPNotifyUpdate
            mobjTimer.Start()


            ss.UDPClient = mobjClient
            mobjClient.BeginReceive(AddressOf SSDPSearchListener, ss)
        End Sub

        ''' <summary>
        ''' restarts the udpclient
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub Restart()
            ' Errors from closing a client that already failed are ignored; Start then builds a
            ' new socket, client and timer and queues a new receive.
            If Not mblnClosed Then
                Try
                    mobjClient.Close()
                Catch ex As Exception
                End Try
                Start()
            End If

        End Sub
        ''' <summary>
        ''' This module will cyclically call SSDPNotify so that the devices are kept alive and available 
        ''' in control points.
        ''' </summary>
        ''' <remarks> </remarks>
        Private Sub SSDPNotifyUpdate(ByVal sender As Object, ByVal e As System.EventArgs)
            NotifyDevices()
        End Sub
        ''' <summary>
        ''' Sends text to the output stream
        ''' </summary>
        ''' <param name="outputstream"></param>
        ''' <param name="text"></param>
        ''' <remarks></remarks>
        Private Sub WriteString(ByVal outputstream As System.IO.Stream, ByVal text As String)
            Dim Bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(text)
            outputstream.Write(Bytes, 0, Bytes.Length)
        End Sub
        ''' <summary>
        ''' Retrieves the framework version number
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetFrameworkVersion() As String
            ' String.Empty's type is System.String, so this returns the version of the core
            ' library assembly that defines it, not the application's version.
            Dim ver As String = String.Empty
            ver = ver.GetType.Assembly.GetName.Version.ToString
            Return ver
        End Function
        ''' <summary>
        ''' This function will be called each time a UDP packet is received
        ''' </summary>
        ''' <param name="ar"></param>
        ''' <remarks></remarks>
        Private Sub SSDPSearchListener(ByVal ar As IAsyncResult)
            ' Handles one completed receive: EndReceive fills ep with the sender, the payload is
            ' decoded as UTF-8, M-SEARCH requests are answered, other packets are raised through
            ' OnPacket, and then the next receive is queued.
            Dim udp As UdpClient = Nothing
            Dim us As UdpState
            Dim outputstream As System.IO.Stream
            Dim packetdata() As Byte
            Dim resp As String
            Dim ep As System.Net.IPEndPoint = Nothing

            us = New UdpState()

            Try
                udp = CType(ar.AsyncState, UdpState).UDPClient 'ssdp
                ' A client whose socket is gone ends the chain here, without EndReceive and
                ' without queuing another receive.
                If udp.Client Is Nothing Then Return
                packetdata = udp.EndReceive(ar, ep)
                resp = System.Text.Encoding.UTF8.GetString(packetdata)


                ' The prefix check is ordinal and case-sensitive. The request's ST and MX headers
                ' are not read, so every M-SEARCH gets the rootdevice replies; NOTIFY messages
                ' from other devices go to OnPacket.
                If resp.StartsWith("M-SEARCH * HTTP/1.1", StringComparison.Ordinal) Then

                    If Not (mobjDeviceList Is Nothing) Then
                        For Each p As SsdpDevice In mobjDeviceList
                            For Each address As IPAddress In GetIPAddress()

                                Dim ip As String
                                ip = address.ToString()
                                If address.AddressFamily = AddressFamily.InterNetworkV6 Then
                                    ip = "[" & address.ToString() & "]"
                                End If
                                ' Two devices and three local addresses give six datagrams to the
                                ' requester. Each LOCATION names a different local address, with
                                ' IPv6 in brackets, and the blank line after Content-Length ends
                                ' the header block.
                                resp = "HTTP/1.1 200 OK" & vbCrLf & _
                                "LOCATION:http://" & ip & ":8080/" & SSDP_SERVICEINFO_URL & "?svc=" & p.UDN.Replace("uuid:", "") & vbCrLf & _
                                "SERVER:Contoso MICAS Agent Service/" & GetFrameworkVersion() & " " & "UPnP/1.1 " & p.Name & vbCrLf & _
                                "CACHE-CONTROL:max-age=3600" & vbCrLf & _
                                "EXT:" & vbCrLf & _
                                "ST:upnp:rootdevice" & vbCrLf & _
                                "BOOTID.UPNP.ORG:" & mintBootID.ToString() & vbCrLf & _
                                "CONFIGID.UPNP.ORG: 0" & vbCrLf & _
                                "USN:" & p.UDN & "::upnp:rootdevice" & vbCrLf & _
                                "Content-Length: 0" & vbCrLf & vbCrLf
                                Dim buf() As Byte
                                buf = System.Text.Encoding.UTF8.GetBytes(resp)
                                ' Replies leave from the listening socket on port 1900 as unicast
                                ' to the sender's endpoint.
                                udp.Send(buf, buf.Length, ep)
                            Next
                        Next
                    End If
                Else
                    Try
                        RaiseEvent OnPacket(Me, packetdata, udp.Client.LocalEndPoint, ep)
                    Catch ex As Exception

                        'e.g. no winsock for process, try again when/if something comes in...

                    End Try
                End If

                ' The next receive is queued only after the current packet is handled. An
                ' exception before this line ends the loop, except a socket error, which
                ' rebuilds the client through Restart.
                If Not (mblnClosed) Then
                    us.UDPClient = udp
                    udp.BeginReceive(AddressOf SSDPSearchListener, us)
                End If

            Catch sockex As SocketException
                ' Error code 10054 is not logged, but like any socket error it still leads to
                ' Restart.
                If (sockex.ErrorCode <> 10054) Then
                    LogException(sockex)
                End If
                ' The failed callback has not queued a new receive, so Restart's call to Start
                ' keeps the listener running; after Close it does nothing.
                Restart()

            Catch ex As Exception
                LogException(ex)
            End Try

        End Sub


        ''' <summary>
        ''' Shared by all instances and created on the first RegisterDevice; it stays Nothing until
        ''' then, which FindDevice, NotifyDevices and the listener check.
        ''' </summary>
        Private Shared mobjDeviceList As ArrayList
        Private Shared ReadOnly mobjDeviceListLock As New Object()

        ''' <summary>
        ''' Returns the device or nothing if device is not found
        ''' </summary>
        ''' <param name="udn"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function FindDevice(ByVal udn As String) As SsdpDevice
            ' Returns the first device whose UDN equals udn exactly, including its "uuid:" prefix,
            ' or Nothing when the list does not exist, udn is empty or nothing matches.
            ' RegisterDevice accepts duplicates, so a later device with the same UDN is not found.
            If mobjDeviceList Is Nothing OrElse udn = String.Empty Then Return Nothing
            For Each sd As SsdpDevice In mobjDeviceList
                If sd.UDN = udn Then
                    Return sd
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Unregisters a device
        ''' </summary>
        ''' <param name="udn"></param>
        ''' <remarks></remarks>
        Public Sub UnregisterDevice(ByVal udn As String)
            Dim sd As SsdpDevice = FindDevice(udn)

            If sd Is Nothing Then Return
            ' The byebye announcement is sent while the device is still listed; the device is then
            ' removed under the lock.
            NotifyDevice(sd, False)
            SyncLock mobjDeviceListLock
                mobjDeviceList.Remove(sd)
            End SyncLock
        End Sub

        ''' <summary>
        ''' registers a device
        ''' </summary>
        ''' <param name="device"></param>
        ''' <remarks></remarks>
        Public Sub RegisterDevice(ByVal device As SsdpDevice)

            ' Creating the list inside the lock keeps two first registrations from each making a
            ' list. The alive announcement is sent after the lock is released.
            SyncLock mobjDeviceListLock
                If mobjDeviceList Is Nothing Then
                    mobjDeviceList = New ArrayList()
                End If

                mobjDeviceList.Add(device)
            End SyncLock
            NotifyDevice(device, True)
        End Sub

        ''' <summary>
        ''' Notify all devices
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub NotifyDevices()
            Dim devices As Object()
            SyncLock mobjDeviceListLock
                If mobjDeviceList Is Nothing Then
                    Return
                End If
                ' Copies the list under the lock so the network sends run without holding it, and
                ' a device added or removed meanwhile cannot disturb the enumeration.
                devices = mobjDeviceList.ToArray()
            End SyncLock


            For Each device As SsdpDevice In devices
                NotifyDevice(device, True)
            Next
        End Sub

        ''' <summary>
        ''' Notifys a device
        ''' </summary>
        ''' <param name="device"></param>
        ''' <param name="isAlive"></param>
        ''' <remarks></remarks>
        Private Sub NotifyDevice(ByVal device As SsdpDevice, ByVal isAlive As Boolean)
            ' For each local address, opens a short-lived client of that address's family and
            ' joins the matching multicast group. It sends the NOTIFY to the group on port 1900
            ' from an ephemeral port, then closes the client. LOCATION names the address being
            ' announced, so each address gets its own message.
            Dim udp As UdpClient = Nothing
            Dim ips As List(Of IPAddress) = GetIPAddress()
            Dim SSDP_MULTICAST As IPAddress = Nothing
            For Each address As IPAddress In ips
                Try
                    If address.AddressFamily = AddressFamily.InterNetwork Then
                        udp = New UdpClient(AddressFamily.InterNetwork)
                        SSDP_MULTICAST = IPAddress.Parse(SSDP_MULTICAST_IPV4)
                    ElseIf address.AddressFamily = AddressFamily.InterNetworkV6 Then
                        udp = New UdpClient(AddressFamily.InterNetworkV6)
                        SSDP_MULTICAST = IPAddress.Parse(SSDP_MULTICAST_IPV6)
                    End If
                    If Not (udp Is Nothing) AndAlso Not (SSDP_MULTICAST Is Nothing) Then
                        udp.JoinMulticastGroup(SSDP_MULTICAST)
                        Dim resp As String
                        Dim buf() As Byte

                        Dim ip As String = address.ToString()
                        If address.AddressFamily = AddressFamily.InterNetworkV6 Then ip = "[" & ip & "]"
                        resp = "NOTIFY * HTTP/1.1" & vbCrLf & _
                        "HOST:" & SSDP_MULTICAST.ToString & ":1900" & vbCrLf & _
                        "LOCATION:http://" & ip & ":8080/" & SSDP_SERVICEINFO_URL & "?svc=" & device.UDN.Replace("uuid:", "") & vbCrLf & _
                        "SERVER:Contoso MICAS Agent Service/" & GetFrameworkVersion() & " " & "UPnP/1.1 " & device.Name & vbCrLf & _
                        "CACHE-CONTROL:max-age=3600" & vbCrLf & _
                        "NT:upnp:rootdevice" & vbCrLf & _
                        "NTS:ssdp:" & If(isAlive, "alive", "byebye") & vbCrLf & _
                        "BOOTID.UPNP.ORG:" & mintBootID.ToString() & vbCrLf & _
                        "CONFIGID.UPNP.ORG: 0" & vbCrLf & _
                        "USN:" & device.UDN.ToString() & "::upnp:rootdevice" & vbCrLf & vbCrLf

                        buf = System.Text.Encoding.UTF8.GetBytes(resp)
                        ' Sends three copies (0 To 2) because UDP delivery is not guaranteed; a
                        ' failing copy is printed and the rest are still tried.
                        For i As Integer = 0 To 2
                            Try
                                udp.Send(buf, buf.Length, New IPEndPoint(SSDP_MULTICAST, 1900))
                            Catch ex As Exception
                                Debug.Print(ex.ToString())
                            End Try

                        Next

                    End If
                Catch ex As SocketException
                    ' Only SocketException is caught here, for example from creating the client or
                    ' joining the group, so that address is skipped and the loop goes on; other
                    ' exception types propagate to the caller.
                    Debug.Print(ex.ToString())
                End Try
                Try
                    If Not (udp Is Nothing) Then udp.Close()
                Catch ex As Exception
                End Try
            Next
        End Sub

    End Class
End Namespace
