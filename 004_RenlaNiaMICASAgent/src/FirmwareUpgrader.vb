Imports System.ServiceModel
Imports System.IO.Compression
Imports System.Web
Imports System.Net.Sockets
Imports RenlaNia.MICASAgent.Lib
Imports RenlaNia.MICASAgent.Lib.Data
Imports RenlaNia.MICASAgent.Lib.Installer.mDNS

Public Class FirmwareUpgrader


    ''' <summary>
    ''' One-shot timer, created lazily by Start or by the Timer property; TimerElapsed re-arms it
    ''' after each queue check.
    ''' </summary>
    Private mobjTimer As System.Timers.Timer
    ''' <summary>
    ''' True until the first queue check of this instance, so in-progress updates left by a previous
    ''' process are reset exactly once.
    ''' </summary>
    Private mblnIsFirstRun As Boolean = True

    Public Sub Start()
        If mobjTimer Is Nothing Then
            mobjTimer = New System.Timers.Timer
            ' AutoReset is off so a slow download or transfer can't cause a second concurrent
            ' check; TimerElapsed restarts the timer itself.
            mobjTimer.AutoReset = False
            mobjTimer.Interval = 60000
            AddHandler mobjTimer.Elapsed, AddressOf TimerElapsed
            mobjTimer.Start()
        End If

    End Sub

    ''' <summary>
    ''' Stop only pauses the timer and keeps the instance, so a later Start does nothing because the
    ''' timer already exists.
    ''' </summary>
    Public Sub [Stop]()
        If mobjTimer IsNot Nothing Then
            mobjTimer.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Reading this property starts polling as a side effect if Start was never called.
    ''' </summary>
    Public ReadOnly Property Timer() As System.Timers.Timer
        Get
            If mobjTimer Is Nothing Then
                Me.Start()
            End If
            Return mobjTimer
        End Get
    End Property

    ''' <summary>
    ''' Exceptions are logged and swallowed so that the timer is always re-armed and the queue is
    ''' checked again a minute later.
    ''' </summary>
    Private Sub TimerElapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Try
            Me.CheckFirmwareUpgradeQueue()
        Catch ex As Exception
            LogException(ex)
        End Try

        mobjTimer.Interval = 60000
        mobjTimer.Start()
    End Sub

    ''' <summary>
    ''' Each queued update moves through Scheduled, Downloading, SendingToMFP, and then Complete or
    ''' Failed, and every step is saved at once through UpdateFirmwareUpdateStatus. The downloaded
    ''' buffer, its FirmwareID and its filename are kept across loop iterations. Consecutive queued
    ''' updates for the same firmware therefore download it once and upload the same bytes to each
    ''' device.
    ''' </summary>
    Public Sub CheckFirmwareUpgradeQueue()
        Dim objProvider As SqlCeProvider
        Dim objFirmwareUpdates As List(Of FirmwareUpdate)
        Dim objFirmwareBuffer As IO.MemoryStream = Nothing
        Dim objFirmwareID As Guid
        Dim strFirmwareFilename As String = Nothing
        Dim objDevice As MfpDevice

        objProvider = New SqlCeProvider
        ' The provider is used for one call and dropped; a new one is created for each later
        ' database access.
        objFirmwareUpdates = objProvider.ListFirmWareUpdateQueue()
        objProvider = Nothing

        If mblnIsFirstRun = True Then
            'the application has cold-started (could have been restarted by the Windows 
            'service due to an unrecovereable error); 
            'reset any in-progress updates (downloading / transmitting) to the 
            'ReadyToTransmit state
            For Each objFirmwareUpdate In objFirmwareUpdates
                Select Case objFirmwareUpdate.Status
                    Case FirmwareUpdate.FirmwareUpdateStatus.Downloading, FirmwareUpdate.FirmwareUpdateStatus.SendingToMFP
                        'an update task was interruped and the application restarted
                        'reset it to ReadyToTransmit so it can be handled normally
                        Me.UpdateFirmwareUpdateStatus(objFirmwareUpdate, FirmwareUpdate.FirmwareUpdateStatus.Scheduled)

                End Select
            Next
            mblnIsFirstRun = False
        End If

        For Each objFirmwareUpdate In objFirmwareUpdates
            If objFirmwareUpdate.Status = FirmwareUpdate.FirmwareUpdateStatus.Scheduled Then

                'check if this update is scheduled for the future
                If objFirmwareUpdate.ScheduledDateTime <> Nothing AndAlso objFirmwareUpdate.ScheduledDateTime > Now Then
                    Continue For
                End If


                'get the MFP device entry - we need to use that to get the server connection information
                objProvider = New SqlCeProvider
                objDevice = objProvider.GetMfpDeviceByRegistrationID(objFirmwareUpdate.ProductRegistrationID)
                objProvider = Nothing
                ' A missing device marks the entry Failed, so later ticks no longer pick it up as
                ' Scheduled.
                If objDevice Is Nothing Then
                    Me.UpdateFirmwareUpdateStatus(objFirmwareUpdate, FirmwareUpdate.FirmwareUpdateStatus.Failed, "Device not found in local database.")
                    LogException(New ApplicationException("Firmware update failed for " & objFirmwareUpdate.FirmwareID.ToString & ". Device not found in local database."))
                End If

                If objDevice IsNot Nothing Then
                    ' Guid comparison with Nothing checks for Guid.Empty, so the cache is only
                    ' used once a download in this call has succeeded. The cached filename is
                    ' copied in because UnzipSFU may have replaced the queued name with the zip
                    ' entry name.
                    If objFirmwareID <> Nothing AndAlso objFirmwareBuffer IsNot Nothing AndAlso objFirmwareID = objFirmwareUpdate.FirmwareID Then
                        'we already have the firmware downloaded
                        objFirmwareUpdate.FirmwareFilename = strFirmwareFilename
                    Else
                        'download the firmware
                        Try
                            Me.UpdateFirmwareUpdateStatus(objFirmwareUpdate, FirmwareUpdate.FirmwareUpdateStatus.Downloading)
                            ' On a zip package, DownloadFirmware also rewrites FirmwareFilename to
                            ' the extracted entry's path, and that name is then used as the FTP
                            ' target.
                            objFirmwareBuffer = Me.DownloadFirmware(objFirmwareUpdate)
                            If objFirmwareBuffer Is Nothing Then
                                Throw New ApplicationException("Error extracting firmware file from downloaded content.")
                            End If

                            objFirmwareID = objFirmwareUpdate.FirmwareID
                            strFirmwareFilename = objFirmwareUpdate.FirmwareFilename
                        Catch ex As Exception
                            Me.UpdateFirmwareUpdateStatus(objFirmwareUpdate, FirmwareUpdate.FirmwareUpdateStatus.Failed, "Error downloading firmware from RenlaNia: " & ex.Message)
                            LogException(ex, "Error downloading firmware from RenlaNia [" & objFirmwareUpdate.FirmwareID.ToString & "]")
                        End Try
                    End If


                    ' Status is Downloading after a fresh download or still Scheduled after a
                    ' cache hit; a failed download left it Failed, so nothing is transmitted for
                    ' that entry.
                    If objFirmwareUpdate.Status = FirmwareUpdate.FirmwareUpdateStatus.Downloading OrElse objFirmwareUpdate.Status = FirmwareUpdate.FirmwareUpdateStatus.Scheduled Then
                        'send the firmware update
                        Me.UpdateFirmwareUpdateStatus(objFirmwareUpdate, FirmwareUpdate.FirmwareUpdateStatus.SendingToMFP)

                        Try

                            If Not Me.TransmitFirmware(objDevice, objFirmwareUpdate, objFirmwareBuffer) Then
                                ' TransmitFirmware returns False with the FTP reply already placed
                                ' in StatusDescription, so that text becomes the recorded failure
                                ' message.
                                Throw New ApplicationException(objFirmwareUpdate.StatusDescription)
                            End If
                            ' An immediate update gets the send time stamped as its
                            ' ScheduledDateTime, and the Complete save below stores it.
                            If objFirmwareUpdate.ScheduledDateTime = Nothing Then
                                objFirmwareUpdate.ScheduledDateTime = Now
                            End If

                            Me.UpdateFirmwareUpdateStatus(objFirmwareUpdate, FirmwareUpdate.FirmwareUpdateStatus.Complete)
                        Catch ex As Exception
                            Me.UpdateFirmwareUpdateStatus(objFirmwareUpdate, FirmwareUpdate.FirmwareUpdateStatus.Failed, "Error transmitting firmware to MFP: " & ex.Message)
                            LogException(ex, "Error transmitting firmware to MFP: [" & objFirmwareUpdate.ProductRegistrationID.ToString & "]. ")

                        End Try
                    End If

                End If

            End If
        Next


    End Sub

    ''' <summary>
    ''' Passing an empty description clears any previous StatusDescription on every status change
    ''' made through this overload.
    ''' </summary>
    Public Sub UpdateFirmwareUpdateStatus(ByVal FirmwareUpdate As FirmwareUpdate, ByVal Status As FirmwareUpdate.FirmwareUpdateStatus)
        UpdateFirmwareUpdateStatus(FirmwareUpdate, Status, "")
    End Sub

    Public Sub UpdateFirmwareUpdateStatus(ByVal FirmwareUpdate As FirmwareUpdate, ByVal Status As FirmwareUpdate.FirmwareUpdateStatus, ByVal StatusDescription As String)
        Dim objProvider As SqlCeProvider

        ' The in-memory object is updated before saving, so the caller's later status checks see
        ' the new value.
        FirmwareUpdate.Status = Status
        FirmwareUpdate.StatusDescription = StatusDescription
        objProvider = New SqlCeProvider
        objProvider.SaveFirmwareUpdate(FirmwareUpdate)
        objProvider = Nothing

    End Sub


    ''' <summary>
    ''' Builds the download URL from the configured server address, a fixed handler path and the
    ''' firmware ID. Whether the content is unzipped is decided by the queued filename extension,
    ''' not by the response. Returns Nothing only when a zip holds no .sfu or .fls entry.
    ''' </summary>
    Public Function DownloadFirmware(ByVal FirmwareUpdate As FirmwareUpdate) As IO.MemoryStream
        Dim objFirmwareRequest As System.Net.WebRequest
        Dim objFirmwareResponse As System.Net.WebResponse
        Dim objBuffer As IO.MemoryStream

        'initiate the firmware download
        objFirmwareRequest = Net.WebRequest.Create(RenlaNia.MICASAgent.Lib.Globals.GetRenlaNiaServerUrlSetting() & _
                                            "/DesktopModules/Evritia - RenlaNia - ProductDiagnostics" _
                                            & "/Modules/MICAS - Firmware Registry/MICAS.FirmwareRegistry.GetFirmware.ashx" _
                                            & "?id=" & _
                                          FirmwareUpdate.FirmwareID.ToString)

        ' GetResponse throws on an HTTP error status, and the caller records that exception as a
        ' download failure.
        objFirmwareResponse = objFirmwareRequest.GetResponse()

        Try
            If Me.IsZipFile(FirmwareUpdate) Then

                objBuffer = Me.UnzipSFU(FirmwareUpdate, objFirmwareResponse)

            Else
                objBuffer = Me.GetFullResponse(objFirmwareResponse)

            End If
        Finally
            ' The response is closed even if unzipping or copying fails, because the whole body is
            ' already in memory or the error is propagated.
            objFirmwareResponse.Close()
        End Try
        objFirmwareRequest = Nothing
        DownloadFirmware = objBuffer

    End Function

    ''' <summary>
    ''' Reads the whole response into memory because ZipArchive needs a seekable stream. Entries
    ''' with an empty Name are folders and are skipped. If several .sfu or .fls entries exist, each
    ''' one replaces the buffer and the filename, so the last one in archive order wins. For
    ''' example, "pkg/a.sfu" and then "pkg/b.fls" yields b.fls with FirmwareFilename "pkg/b.fls".
    ''' </summary>
    Public Function UnzipSFU(ByVal FirmwareUpdate As FirmwareUpdate, ByVal FirmwareUpdateResponse As System.Net.WebResponse) As IO.MemoryStream
        Dim objBuffer As IO.MemoryStream = Nothing
        Dim objResponseBuffer As IO.MemoryStream
        Dim objZip As ZipArchive

        objResponseBuffer = Me.GetFullResponse(FirmwareUpdateResponse)

        ' GetFullResponse leaves the position at the end of the data; the archive must read from
        ' the start.
        objResponseBuffer.Seek(0, IO.SeekOrigin.Begin)

        objZip = New ZipArchive(objResponseBuffer)
        For Each objEntry As ZipArchiveEntry In objZip.Entries
            If objEntry.Name <> "" Then
                If IO.Path.GetExtension(objEntry.FullName).ToLower = ".sfu" OrElse IO.Path.GetExtension(objEntry.FullName).ToLower = ".fls" Then
                    objBuffer = New IO.MemoryStream
                    Using objEntryStream As IO.Stream = objEntry.Open()
                        ' The returned buffer's position is left at its end; TransmitFirmware
                        ' seeks back to zero before uploading.
                        objEntryStream.CopyTo(objBuffer)
                    End Using
                    FirmwareUpdate.FirmwareFilename = objEntry.FullName
                End If
            End If

        Next

        objZip.Dispose()

        UnzipSFU = objBuffer

    End Function

    ''' <summary>
    ''' Copies the entire response body into memory; the returned stream's position is at the end,
    ''' so readers must seek first.
    ''' </summary>
    Public Function GetFullResponse(ByVal FirmwareUpdateResponse As System.Net.WebResponse) As IO.MemoryStream
        Dim objBuffer As New IO.MemoryStream
        Dim objResponseStream As IO.Stream

        objBuffer = New IO.MemoryStream

        objResponseStream = FirmwareUpdateResponse.GetResponseStream()
        objResponseStream.CopyTo(objBuffer)
        GetFullResponse = objBuffer

    End Function

    ''' <summary>
    ''' The extension test ignores case, so ".ZIP" and ".zip" both select the unzip path.
    ''' </summary>
    Public Function IsZipFile(ByVal FirmwareUpdate As FirmwareUpdate) As Boolean
        If IO.Path.GetExtension(FirmwareUpdate.FirmwareFilename).ToLower = ".zip" Then
            Return True

        Else
            Return False

        End If

    End Function


    ''' <summary>
    ''' Uploads the buffer to the device's FTP server under FirmwareFilename, in passive binary mode
    ''' with anonymous credentials. Luna firmware goes under /prt0/, all other firmware to the root.
    ''' Replies CommandOK (200) or ClosingData (226) count as success. Any other reply sets Failed
    ''' with the server text and code, and returns False.
    ''' </summary>
    Public Function TransmitFirmware(ByVal Device As MfpDevice, ByVal FirmwareUpdate As FirmwareUpdate, ByVal FirmwareBuffer As IO.MemoryStream) As Boolean
        Dim objFtpRequest As System.Net.FtpWebRequest
        Dim objFtpRequestStream As IO.Stream
        Dim objFtpResponse As System.Net.FtpWebResponse

        If FirmwareUpdate.IsLunaFirmware(FirmwareUpdate.NewVersion) Then
            objFtpRequest = Net.WebRequest.Create("ftp://" & Device.NetworkAddress & "/prt0/" & FirmwareUpdate.FirmwareFilename)
        Else
            objFtpRequest = Net.WebRequest.Create("ftp://" & Device.NetworkAddress & "/" & FirmwareUpdate.FirmwareFilename)
        End If

        objFtpRequest.Credentials = New Net.NetworkCredential("anonymous", "")
        objFtpRequest.UsePassive = True
        objFtpRequest.Method = Net.WebRequestMethods.Ftp.UploadFile
        objFtpRequest.UseBinary = True

        objFtpRequestStream = objFtpRequest.GetRequestStream()

        Try
            ' The buffer may have been uploaded to an earlier device or left at its end by the
            ' copy, so it is rewound every time.
            FirmwareBuffer.Seek(0, IO.SeekOrigin.Begin)

            FirmwareBuffer.CopyTo(objFtpRequestStream)
        Finally
            ' Closing the request stream ends the data transfer; the server's final reply is only
            ' available after this, through GetResponse.
            objFtpRequestStream.Close()
        End Try

        ' A reply that the FTP client treats as an error makes GetResponse throw instead of
        ' reaching the Case Else branch, and the caller records it as a transmit failure.
        objFtpResponse = objFtpRequest.GetResponse()

        Try
            Select Case objFtpResponse.StatusCode
                Case Net.FtpStatusCode.CommandOK, Net.FtpStatusCode.ClosingData
                    FirmwareUpdate.Status = FirmwareUpdate.FirmwareUpdateStatus.Complete
                    Return True

                Case Else
                    FirmwareUpdate.Status = FirmwareUpdate.FirmwareUpdateStatus.Failed
                    FirmwareUpdate.StatusDescription = "Error sending update to MFP: " & _
                                objFtpResponse.StatusDescription & " [" & objFtpResponse.StatusCode & "]"
                    Return False

            End Select
        Finally
            objFtpResponse.Close()
        End Try


    End Function

End Class


''' <summary>
''' Finds network devices in two ways: passively, from mDNS packets received on the multicast group,
''' and on a schedule, by querying every address in configured discovery ranges. Both paths end in
''' QueryMFP with OnDeviceAdded as the callback, which raises DeviceAdded.
''' </summary>
Public Class DeviceDetectListener

    Public Event DeviceRemoved(ByVal sender As Object, ByVal Device As RenlaNia.MICASAgent.Lib.Data.DetectedDevice)
    Public Event DeviceAdded As RenlaNia.MICASAgent.Lib.Globals.DeviceAddedDelegate

    ''' <summary>
    ''' Carries the receiving UdpClient through BeginReceive so the callback can end the read and
    ''' re-arm on the same client.
    ''' </summary>
    Private Class UdpState
        Public UDPClient As UdpClient
    End Class

    ''' <summary>
    ''' Wraps one address so it can be passed as an Action to Parallel.Invoke. Exceptions are logged
    ''' here so that one unreachable address does not fail the whole range.
    ''' </summary>
    Public Class ExecuteQueryThread
        Public DeviceAdded As RenlaNia.MICASAgent.Lib.Globals.DeviceAddedDelegate
        Public Address As Net.IPAddress
        Public Sub New(ByVal Address As Net.IPAddress, ByVal DeviceAdded As RenlaNia.MICASAgent.Lib.Globals.DeviceAddedDelegate)
            Me.Address = Address
            Me.DeviceAdded = DeviceAdded
        End Sub

        Public Sub Start()
            Try
                RenlaNia.MICASAgent.Lib.Globals.QueryMFP(Me.Address, "public", Me.DeviceAdded, Nothing)
            Catch ex As Exception
                If Me.Address IsNot Nothing Then
                    LogException(ex, Me.Address.ToString)
                Else
                    LogException(ex)
                End If
            End Try
        End Sub

    End Class


    Private Const MDNS_DISCOVERY_PORT As Integer = 5353
    Private Const MDNS_DISCOVERY_MULTICAST As String = "224.0.0.251"

    ''' <summary>
    ''' Shared across all instances, so only the first Start in the process creates the timer, and
    ''' Stop or Restart on any instance affects it.
    ''' </summary>
    Private Shared mobjTimer As System.Timers.Timer
    ''' <summary>
    ''' Set by Stop before the client is closed, so the pending receive callback, which then fails,
    ''' neither logs nor restarts.
    ''' </summary>
    Private mblnIsClosing As Boolean = False
    Private mobjClient As UdpClient

    Public Sub Start()
        StartClient(MDNS_DISCOVERY_MULTICAST, MDNS_DISCOVERY_PORT)
        SendMDNSProbe(MDNS_DISCOVERY_MULTICAST, MDNS_DISCOVERY_PORT)
        If mobjTimer Is Nothing Then
            mobjTimer = New System.Timers.Timer
            mobjTimer.AutoReset = False
            mobjTimer.Interval = 60000
            AddHandler mobjTimer.Elapsed, AddressOf TimerElapsed
            mobjTimer.Start()
        End If

    End Sub

    Public Sub Restart()
        Me.[Stop]()
        mblnIsClosing = False
        Start()
        'the timer already exists, so Start does not restart it
        mobjTimer.Start()

    End Sub

    Public Sub [Stop]()
        mblnIsClosing = True
        mobjClient.Close()
        mobjTimer.Stop()
    End Sub

    Public ReadOnly Property Timer() As System.Timers.Timer
        Get
            If mobjTimer Is Nothing Then
                Me.Start()
            End If
            Return mobjTimer
        End Get
    End Property

    ''' <summary>
    ''' ReuseAddress lets this socket bind to the mDNS port alongside other mDNS responders on the
    ''' host and alongside the probe socket in SendMDNSProbe. The default socket of the new
    ''' UdpClient is replaced with this bound one before the group is joined. The first asynchronous
    ''' receive is started before the probe is sent, so replies to it can be caught.
    ''' </summary>
    Public Sub StartClient(ByVal Address As String, ByVal Port As Integer)
        Dim objState As UdpState = New UdpState
        Dim objSocket As System.Net.Sockets.Socket

        mobjClient = New UdpClient

        objSocket = New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        objSocket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket,
                                  System.Net.Sockets.SocketOptionName.ReuseAddress, True)
        objSocket.Bind(New System.Net.IPEndPoint(System.Net.IPAddress.Any, Port))

        mobjClient.Client = objSocket

        mobjClient.JoinMulticastGroup(System.Net.IPAddress.Parse(Address))

        objState.UDPClient = mobjClient

        mobjClient.BeginReceive(AddressOf mDNSReceive, objState)

        SendMDNSProbe(Address, Port)

    End Sub

    ''' <summary>
    ''' Each callback ends one read and then starts the next with a fresh state object, so listening
    ''' continues until Stop sets the closing flag. A packet counts as a device only if it comes
    ''' from port 5353, not from this socket's own endpoint, and contains "pdl-datastream". Any
    ''' socket or other error while not closing triggers Restart, which builds a new client and
    ''' socket.
    ''' </summary>
    Public Sub mDNSReceive(ByVal ar As System.IAsyncResult)
        Dim objClient As UdpClient = CType(ar.AsyncState, UdpState).UDPClient
        Dim objEndPoint As Net.IPEndPoint = Nothing
        Dim objData As Byte()
        Dim strResult As String
        Dim strPacketContents As String
        Dim objState As UdpState = New UdpState

        ' After Close the client's socket is gone, so a callback completing after shutdown returns
        ' without calling EndReceive.
        If objClient.Client Is Nothing Then
            Return
        End If

        Try


            If Not mblnIsClosing Then
                objData = objClient.EndReceive(ar, objEndPoint)

                WriteDebug("Got " & objData.Length & " bytes from " & objEndPoint.Address.ToString)
                'The following code extract the string used to share the devices Filter
                strPacketContents = System.Text.Encoding.UTF8.GetString(objData)

                ' "pdl-datastream" is 14 characters, so a packet needs more than 28 bytes before
                ' the 14 bytes at offset 14 are read; a 20-byte packet leaves strResult empty.
                ' Only the whole-packet search below can then match.
                If objData.Length > ("pdl-datastream").Length + 14 Then
                    strResult = System.Text.Encoding.UTF8.GetString(objData, 14, ("pdl-datastream").Length)

                    WriteDebug("mDNS IDSTRING: " & objEndPoint.Address.ToString & " [" & strResult & "]")
                Else
                    WriteDebug("mDNS IDSTRING invalid: " & objEndPoint.Address.ToString & " [" & System.Text.Encoding.UTF8.GetString(objData) & "]")
                    strResult = ""
                End If

                If objEndPoint.Port = MDNS_DISCOVERY_PORT Then
                    If Not objEndPoint.Equals(objClient.Client.LocalEndPoint) Then
                        If (strResult.IndexOf("pdl-datastream") >= 0 OrElse strPacketContents.IndexOf("pdl-datastream") >= 0) Then

                            ' QueryMFP runs on this receive callback, so the next BeginReceive is
                            ' only issued after it returns.
                            OnMfpFound(objEndPoint.Address)
                        End If


                    End If

                End If

                objState.UDPClient = objClient

                objClient.BeginReceive(AddressOf mDNSReceive, objState)


            End If

        Catch ex As Net.Sockets.SocketException
            If Not mblnIsClosing Then
                If ex.ErrorCode <> 10054 Then     'connection reset by peer
                    LogException(ex)
                End If
                Me.Restart()

            End If
        Catch ex As Exception
            If Not mblnIsClosing Then
                LogException(ex)
                Me.Restart()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Each probe uses its own short-lived socket bound to the same port with ReuseAddress, with a
    ''' multicast TTL of 8. MulticastLoopback is off so the probe is not delivered back to this
    ''' host's listener. The random seed comes from the current millisecond, giving a delay of 0 to
    ''' 249 ms.
    ''' </summary>
    Public Sub SendMDNSProbe(ByVal Address As String, ByVal Port As Integer)

        'jitter the send - stops multiple micas check probes & discovery probes
        'getting broadcast/received at the exact same time
        System.Threading.Thread.Sleep(New System.Random(DateTime.Now.Millisecond).Next(250))

        Dim objData As Byte()
        Dim objQuery As DNSQuery
        Dim objClient As UdpClient
        Dim objSocket As System.Net.Sockets.Socket
        Dim intCount As Integer

        objQuery = New DNSQuery
        objData = objQuery.ToBytes()
        objQuery = Nothing

        objClient = New UdpClient
        objSocket = Nothing

        Try
            ' The UdpClient's default socket is closed so it can be replaced by one that allows
            ' sharing the port.
            objClient.Client.Close()
            objSocket = New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            objSocket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, _
                                      System.Net.Sockets.SocketOptionName.ReuseAddress, True)
            objSocket.Bind(New System.Net.IPEndPoint(System.Net.IPAddress.Any, Port))
            objClient.Client = objSocket

            objClient.MulticastLoopback = False
            objClient.JoinMulticastGroup(System.Net.IPAddress.Parse(Address), 8)

            intCount = objClient.Send(objData, objData.Length, Address, Port)
        Finally
            objClient.Close()
            If objSocket IsNot Nothing Then
                objSocket.Close()
            End If
        End Try


    End Sub

    ''' <summary>
    ''' Used as the QueryMFP callback both for mDNS hits and for range scans; with no handler
    ''' attached, RaiseEvent does nothing.
    ''' </summary>
    Public Sub OnDeviceAdded(ByVal Device As RenlaNia.MICASAgent.Lib.Data.DetectedDevice)

        RaiseEvent DeviceAdded(Device)

    End Sub


    Public Sub OnMfpFound(ByVal Address As Net.IPAddress)
        RenlaNia.MICASAgent.Lib.Globals.QueryMFP(Address, "public", AddressOf Me.OnDeviceAdded, Nothing)
    End Sub

    ''' <summary>
    ''' Checks every configured discovery range once a minute. Each range's threshold is
    ''' ScheduleIntervalValue times 30 minutes after midnight: a value of 17 gives 510 minutes, so
    ''' 08:30. A range runs at most once per calendar day, at the first tick at or after that time
    ''' on a matching day. If any range ran, the agent settings and a copy of all ranges are
    ''' reported to the remote service.
    ''' </summary>
    Private Sub TimerElapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Dim objSpan As TimeSpan
        Dim blnDiscoveryScheduleUpdated As Boolean = False
        Dim objReportRanges As New List(Of RenlaNia.MICASAgent.Lib.Models.RemoteDiscoveryCommand)
        Dim objSettings As RenlaNia.MICASAgent.Lib.Data.MfpHelperSettings

        Try
            Dim objProvider As New SqlCeProvider
            objSettings = objProvider.GetMfpHelperSettings()

            For Each objDiscoveryRange As DiscoveryRange In objProvider.ListDiscoveryRanges()
                ' Only the Daily, Weekly and Monthly cases act; IntervalTypes.None and any other
                ' value leave the range untouched, but it is still copied into the report below.
                objSpan = New TimeSpan(0, objDiscoveryRange.ScheduleIntervalValue * 30, 0)
                Select Case objDiscoveryRange.ScheduleIntervalType
                    Case DiscoveryRange.IntervalTypes.None
                    Case DiscoveryRange.IntervalTypes.Daily
                        'if this range has never been checked or it was last checked on a previous day and
                        'has been more than the configured interval time in length since the time span
                        If (objDiscoveryRange.DateLastExecuted = Nothing OrElse objDiscoveryRange.DateLastExecuted.Date < Now.Date) _
                                    AndAlso Now.TimeOfDay >= objSpan Then
                            Me.DiscoverRange(objDiscoveryRange)
                            objDiscoveryRange.DateLastExecuted = Now
                            objProvider.UpdateLastExecutionDate(objDiscoveryRange)
                            blnDiscoveryScheduleUpdated = True

                        End If

                    Case DiscoveryRange.IntervalTypes.Weekly
                        ' ScheduleIntervalData holds a weekday name, which WeekDayNumber maps to
                        ' Weekday's Sunday-based numbering (Sunday = 1).
                        If Weekday(Now, FirstDayOfWeek.Sunday) = Me.WeekDayNumber(objDiscoveryRange.ScheduleIntervalData) _
                                    AndAlso (objDiscoveryRange.DateLastExecuted = Nothing OrElse objDiscoveryRange.DateLastExecuted.Date < Now.Date) _
                                    AndAlso Now.TimeOfDay >= objSpan Then

                            Me.DiscoverRange(objDiscoveryRange)
                            objDiscoveryRange.DateLastExecuted = Now
                            objProvider.UpdateLastExecutionDate(objDiscoveryRange)
                            blnDiscoveryScheduleUpdated = True
                        End If

                    Case DiscoveryRange.IntervalTypes.Monthly
                        Dim intDayOfMonth As Integer
                        ' Day numbers past the end of the month are clamped. In a 30-day month a
                        ' value of 31 runs on day 30, so the range still runs that month.
                        If DateTime.DaysInMonth(Now.Year, Now.Month) < Integer.Parse(objDiscoveryRange.ScheduleIntervalData) Then
                            intDayOfMonth = DateTime.DaysInMonth(Now.Year, Now.Month)
                        Else
                            intDayOfMonth = Integer.Parse(objDiscoveryRange.ScheduleIntervalData)
                        End If
                        If Now.Day = intDayOfMonth _
                                AndAlso (objDiscoveryRange.DateLastExecuted = Nothing OrElse objDiscoveryRange.DateLastExecuted.Date < Now.Date) _
                                AndAlso Now.TimeOfDay >= objSpan Then

                            Me.DiscoverRange(objDiscoveryRange)
                            objDiscoveryRange.DateLastExecuted = Now
                            objProvider.UpdateLastExecutionDate(objDiscoveryRange)
                            blnDiscoveryScheduleUpdated = True
                        End If

                End Select

                ' Every range is reported, run or not, because the service receives the full list
                ' along with the updated last-run dates.
                objReportRanges.Add(objDiscoveryRange.CopyRange())

            Next
            objProvider = Nothing

            If blnDiscoveryScheduleUpdated Then
                AutomaticUpdateController.ReportAgentSettings()

                If objReportRanges.Count > 0 Then
                    With New RenlaNia.MICASAgent.Lib.Proxy.AgentServices()
                        .UpdateAgentDiscoveryRanges(objSettings.MFPHelperID, objReportRanges)
                    End With
                End If
            End If

        Catch ex As Exception
            ' Any error, such as a bad weekday name or day number, ends this tick for all
            ' remaining ranges; they are tried again on the next tick.
            LogException(ex)
        End Try

        ' Re-armed only after all due scans finish, so the next check starts a minute after this
        ' one ends.
        mobjTimer.Start()
    End Sub

    ''' <summary>
    ''' WeekdayName returns names in the current culture, so ScheduleIntervalData must match that
    ''' spelling exactly; an unknown name throws KeyNotFoundException.
    ''' </summary>
    Private Function WeekDayNumber(ByVal weekName As String) As Integer
        Dim objWeekDays As New Dictionary(Of String, Integer)
        For intLoop As Integer = 1 To 7
            objWeekDays.Add(WeekdayName(intLoop, False, FirstDayOfWeek.Sunday), intLoop)
        Next

        Return objWeekDays(weekName)

    End Function

    ''' <summary>
    ''' Only the last octet varies. The first three octets come from RangeStart, and RangeEnd
    ''' supplies only its last octet. For example, a.b.c.10 to x.y.z.20 queries a.b.c.10 through
    ''' a.b.c.20, which is 11 addresses. If the end octet is lower than the start, nothing is
    ''' queried.
    ''' </summary>
    Private Sub DiscoverRange(ByVal objRange As DiscoveryRange)
        Dim objAddress As System.Net.IPAddress
        Dim objThreads As New List(Of Action)
        Dim objThread As Action
        Dim objOptions As System.Threading.Tasks.ParallelOptions


        Dim intStart As Integer = Integer.Parse(objRange.RangeStart.Split("."c)(3))
        Dim intEnd As Integer = Integer.Parse(objRange.RangeEnd.Split("."c)(3))

        For intLoop As Integer = intStart To intEnd

            objAddress = Net.IPAddress.Parse(objRange.RangeStart.Split("."c)(0) & "." &
                    objRange.RangeStart.Split("."c)(1) & "." &
                    objRange.RangeStart.Split("."c)(2) & "." &
                    intLoop.ToString)

            objThread = New Action(AddressOf New ExecuteQueryThread(objAddress, AddressOf Me.OnDeviceAdded).Start)
            objThreads.Add(objThread)
        Next

        objOptions = New Threading.Tasks.ParallelOptions()
        objOptions.MaxDegreeOfParallelism = 20
        ' Parallel.Invoke runs at most 20 queries at once and blocks until all finish, so the
        ' timer tick waits for the whole range.
        Threading.Tasks.Parallel.Invoke(objOptions, objThreads.ToArray)


    End Sub

    ''' <summary>
    ''' Outside a web request this returns the folder two levels above the assembly location; inside
    ''' one it returns the current request's mapped path.
    ''' </summary>
    Private Function GetConfigPath() As String
        If HttpContext.Current Is Nothing Then
            Return IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(New Uri(GetType(DeviceDetectListener).Assembly.CodeBase).LocalPath))
        Else
            Return HttpContext.Current.Server.MapPath("")
        End If
    End Function

    Public Sub WriteDebug(ByVal message As String)
        Return
    End Sub

End Class
