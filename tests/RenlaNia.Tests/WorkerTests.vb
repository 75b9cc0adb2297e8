Imports System.Data.SqlServerCe
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports RenlaNia.MICASAgent
Imports RenlaNia.MICASAgent.Lib
Imports RenlaNia.MICASAgent.Lib.Data
Imports RenlaNia.MICASAgent.Lib.Models
Imports RenlaNia.MICASAgent.Lib.SNMP

''' <summary>
''' The agent's workers, started as the README has it: the agent is registered on register.aspx,
''' which restarts it with its workers. Around it: the stand-in printer (SNMP, mDNS, and its SOAP
''' service and web API on port 80), the cloud stand-in with a firmware for the printer's model and an
''' agent package newer than the agent and a plug-in package, a
''' daily discovery range of 127.0.0.1-2, a subscriber that answers and one whose end point is
''' closed, and a detected device that a remote register command names. Once the printer is
''' registered, the remote commands of each type are queued for the first telemetry cycle.
''' </summary>
Public NotInheritable Class WorkerFixture
    Implements IDisposable

    ''' <summary>
    ''' Serial number of the printer that the fixture starts. Printed looks the printer's Devices
    ''' row up by this serial, and the firmware update command names it.
    ''' </summary>
    Public Const Serial As String = "75021843"
    ''' <summary>
    ''' The in-process listener answers on this end point. Nothing listens on the ClosedSubscriber
    ''' port, so posts to that end point fail, and the subscriber test expects that subscription row
    ''' to be removed.
    ''' </summary>
    Public Const Subscriber As String = "http://127.0.0.1:8096/devices/"
    Public Const ClosedSubscriber As String = "http://127.0.0.1:8097/devices/"
    ''' <summary>
    ''' Request bodies received on Subscriber. OnPost adds to this list on a listener thread, so
    ''' every reader takes SyncLock on it first, as the subscriber test does.
    ''' </summary>
    Public ReadOnly Posts As New List(Of String)
    Public ReadOnly Printer As StandInPrinterFixture
    Public ReadOnly Cloud As CloudStandInFixture
    Public ReadOnly Agent As AgentFixture
    ''' <summary>
    ''' Local time taken right after completeregister.aspx answers. The scan test compares
    ''' DateLastExecuted and LastNotification against it, so a scan that ran before registration
    ''' cannot pass.
    ''' </summary>
    Public ReadOnly Registered As Date
    Private ReadOnly mobjSubscriber As New HttpListener

    Public Sub New()
        ' The database is made fresh and the agent restarted before any seeding. Every row below
        ' depends on the provider rebuilding the schema on its first call.
        TestDatabase.EnsureFresh()
        TestDatabase.Restart(True)
        ' The provider's first call makes the database again.
        Using objProvider As New SqlCeProvider
            ' The range covers the printer's address 127.0.0.1. The daily scan test waits for this
            ' row's DateLastExecuted and expects the cloud to list the range end 127.0.0.2.
            objProvider.SaveDiscoveryRange(New DiscoveryRange("Loopback", "127.0.0.1", "127.0.0.2") With {.ScheduleIntervalType = DiscoveryRange.IntervalTypes.Daily})
        End Using
        Using objConnection As New SqlCeConnection(DatabaseUtilities.GetConnectionString())
            objConnection.Open()
            For Each strEndPoint As String In {Subscriber, ClosedSubscriber}
                Using objCommand As New SqlCeCommand("INSERT INTO DeviceSubscription (HostName, EndPoint, SubscribeInfoType, SubscriberName) VALUES (@HostName, @EndPoint, 1, 'Tests')", objConnection)
                    objCommand.Parameters.AddWithValue("@HostName", New Uri(strEndPoint).Authority)
                    objCommand.Parameters.AddWithValue("@EndPoint", strEndPoint)
                    objCommand.ExecuteNonQuery()
                End Using
            Next
        End Using
        ' Detected device that the queued RemoteRegisterCommand names by model and serial. The
        ' telemetry test expects it Registered afterwards.
        SaveDevice("MX-B455W", "99990003", "127.0.0.11", MfpDevice.RegistrationStates.Detected)
        mobjSubscriber.Prefixes.Add(Subscriber)
        mobjSubscriber.Start()
        ' Arms the first callback before the agent can post. OnPost re-arms after each request, so
        ' the listener serves requests one at a time.
        mobjSubscriber.BeginGetContext(AddressOf OnPost, Nothing)

        ' Started before the agent so that the printer answers SNMP, mDNS and port 80 by the time
        ' the workers run.
        Printer = New StandInPrinterFixture("--webapi-port 80 --mdns")
        ' The firmware, and an agent package newer than the agent, each a zip of one file.
        Dim strFirmware As String = Zip("micas-firmware.zip", "MXC4170N.sfu", "firmware 9.9.9")
        ' Each --firmware or --package argument is a quoted "zip path:name:version" triple. The
        ' agent package version 99.0.0 is meant to be newer than the running agent.
        Cloud = New CloudStandInFixture("--firmware """ & strFirmware & ":MX-C4170N:9.9.9"" --package """ & Zip("micas-agent-99.zip", "bin/upgrade-test.txt", "upgraded") & ":MICASAgent:99.0.0"" --package """ & Zip("micas-plugin.zip", "bin/sample-plugin.txt", "plug-in") & ":SamplePlugin:1.2.0""")
        Agent = New AgentFixture
        Dim objBrowser As New Browser
        ' Registers the agent with the cloud key through the browser. The completeregister.aspx
        ' request that follows finishes the flow.
        CloudTests.RegisterWith(objBrowser, CloudStandInFixture.Key)
        objBrowser.Get("completeregister.aspx")
        Registered = Now

        ' Waits up to 60 s for the printer row to carry a non-empty cloud registration ID. The
        ' commands are queued only after this, so the first telemetry cycle after registration
        ' picks them up.
        WaitUntil(Function() Printed() IsNot Nothing AndAlso Printed().RenlaNiaRegistrationId <> Guid.Empty, 60)
        Dim objSettings As MfpHelperSettings = New SqlCeProvider().GetMfpHelperSettings()
        ' The v3 credentials are a pipe-separated string, encrypted with the dealership and helper
        ' IDs, then UTF-8 encoded and Base64 encoded. StartDiscoveryRunsTheQueue expects the
        ' queued item's user to be "mfpadmin".
        Dim strV3 As String = Convert.ToBase64String(Encoding.UTF8.GetBytes(Security.Encrypt("public|mfpadmin|authpassword|privpassword", objSettings.DealershipID, objSettings.MFPHelperID)))
        ' Five commands of four types. Discovery appears twice, once to Add a monthly range and
        ' once to ScanRange the printer with the v3 data. The firmware update is dated one day
        ' ahead in sortable "s" format.
        For Each strCommand As String In {
            """RemoteDiscoveryCommand"", ""Command"": ""Add"", ""Name"": ""Lab"", ""RangeStart"": ""127.0.0.20"", ""RangeEnd"": ""127.0.0.30"", ""ScheduleIntervalType"": ""Monthly"", ""ScheduleIntervalData"": ""1""",
            """RemoteDiscoveryCommand"", ""Command"": ""ScanRange"", ""RangeStart"": ""127.0.0.1"", ""RangeEnd"": ""127.0.0.1"", ""SNMPData"": """ & strV3 & """",
            """RemoteSNMPWalkCommand"", ""IPAddress"": ""127.0.0.1""",
            """RemoteFirmwareUpdateCommand"", ""SerialNumber"": """ & Serial & """, ""ScheduledDateTime"": """ & Now.AddDays(1).ToString("s") & """",
            """RemoteRegisterCommand"", ""Manufacturer"": ""Sharp"", ""ModelName"": ""MX-B455W"", ""SerialNumber"": ""99990003"""}
            ' Each fragment starts with the type's value, so prefixing the "CommandType" key and
            ' wrapping the result in braces makes one JSON object.
            Cloud.QueueCommand("{""CommandType"": " & strCommand & "}")
        Next
    End Sub

    ''' <summary>
    ''' Writes a zip with a single entry holding Content as text and returns its path. File.Create
    ''' replaces any earlier file of that name.
    ''' </summary>
    Friend Shared Function Zip(Name As String, Entry As String, Content As String) As String
        Dim strZip As String = Path.Combine(Path.GetTempPath(), Name)
        ' The two resources are disposed in reverse order: the writer flushes the entry first,
        ' then the archive writes its directory, so the file is complete before the path is
        ' returned.
        Using objZip As New IO.Compression.ZipArchive(File.Create(strZip), IO.Compression.ZipArchiveMode.Create), objWriter As New StreamWriter(objZip.CreateEntry(Entry).Open())
            objWriter.Write(Content)
        End Using
        Return strZip
    End Function

    ''' <summary>
    ''' Listener callback that records one request body and then waits for the next request.
    ''' </summary>
    Private Sub OnPost(Result As IAsyncResult)
        Try
            Dim objContext As HttpListenerContext = mobjSubscriber.EndGetContext(Result)
            Using objReader As New StreamReader(objContext.Request.InputStream)
                SyncLock Posts
                    ' The whole body is read inside the lock, so a reader of Posts never sees a
                    ' partial entry.
                    Posts.Add(objReader.ReadToEnd())
                End SyncLock
            End Using
            ' Closing the response without writing anything returns an empty success to the agent.
            ' A failed post is how the closed subscriber is treated differently.
            objContext.Response.Close()
            ' Re-arming here keeps one pending accept at a time. If an exception is caught below,
            ' the loop ends.
            mobjSubscriber.BeginGetContext(AddressOf OnPost, Nothing)
        Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
        End Try
    End Sub

    ''' <summary>Saves a device of its own address (registering one disables the others at its address) in State.</summary>
    Public Shared Sub SaveDevice(Model As String, Serial As String, Address As String, State As MfpDevice.RegistrationStates, Optional CloudID As Guid = Nothing)
        Using objProvider As New SqlCeProvider
            ' Data collection is switched off so that this extra row does not add its own
            ' telemetry. A CloudID of Nothing leaves the ID as Guid.Empty.
            Dim objDevice As New MfpDevice("Sharp", Model, Serial, Address, "", -1, False, MfpDevice.MfpConnectionTypes.Network, MfpDevice.DeviceTypes.Printer) With {.DataCollectionEnabled = False, .RenlaNiaRegistrationId = CloudID}
            objProvider.SaveMfpDevice(objDevice)
            ' The row is saved before its state is set, because UpdateMfpDeviceState works on an
            ' existing device.
            objDevice.SetRegistrationStatus(State)
            objProvider.UpdateMfpDeviceState(objDevice)
        End Using
    End Sub

    ''' <summary>The stand-in printer's row in the Devices table.</summary>
    Public Shared Function Printed() As MfpDevice
        ' A new provider is used on each call, so polling sees fresh rows. The result can be
        ' Nothing before the printer has been found.
        Return New SqlCeProvider().GetMfpDevice("Sharp", "MX-C4170N", Serial)
    End Function

    ''' <summary>
    ''' The condition is checked before the deadline, so a condition that is already true returns
    ''' without sleeping. With Seconds = 30 there are about 60 checks, 500 ms apart, before the
    ''' TimeoutException.
    ''' </summary>
    Public Shared Sub WaitUntil(Condition As Func(Of Boolean), Seconds As Integer)
        Dim dtmUntil As Date = Now.AddSeconds(Seconds)
        Do Until Condition()
            If Now > dtmUntil Then Throw New TimeoutException("Still not so after " & Seconds & " s.")
            Threading.Thread.Sleep(500)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The agent is stopped first, inside Try, so that the listener, cloud, printer and
        ' database restart still happen if stopping it throws.
        Try
            Agent.Dispose()
        Finally
            ' Closing the listener ends the OnPost loop through its caught exceptions.
            mobjSubscriber.Close()
            Cloud.Dispose()
            Printer.Dispose()
            ' The registration and the devices stay behind: the next test class starts on a new database.
            TestDatabase.Restart(True)
        End Try
    End Sub
End Class

''' <summary>
''' All tests share one fixture, so they run against the same agent, database and queued commands. A
''' test that changes shared settings or rows restores them in Finally.
''' </summary>
Public Class WorkerTests
    Implements IClassFixture(Of WorkerFixture)

    Private ReadOnly mobjFixture As WorkerFixture

    Public Sub New(Fixture As WorkerFixture)
        mobjFixture = Fixture
    End Sub

    ''' <summary>
    ''' Fetches the cloud's current remote command list, with state and results, as a JSON array on
    ''' each call.
    ''' </summary>
    Private Shared Function Commands() As Newtonsoft.Json.Linq.JArray
        Return Newtonsoft.Json.Linq.JArray.Parse(AgentTests.Text(AgentTests.Request(CloudStandInFixture.Url & "/standin/remotecommands")))
    End Function

    Private Shared Function Queued(Address As String) As DiscoveryQueueItem
        ' Returns the discovery queue row for Address, or Nothing while none exists.
        Return New SqlCeProvider().GetDiscoveryQueue(Address)
    End Function

    <Fact>
    Public Sub ThePrinterAnsweringMdnsIsRegisteredAndAskedForItsSettings()
        Dim objDevice As MfpDevice = WorkerFixture.Printed()
        Assert.Equal("127.0.0.1", objDevice.NetworkAddress)
        Assert.Equal(MfpDevice.RegistrationStates.Registered, objDevice.RegistrationStatus)
        ' Checks that the cloud's record behind the stored registration ID carries the printer's
        ' serial.
        Assert.Equal(WorkerFixture.Serial, New Proxy.AgentServices().GetDevice(New SqlCeProvider().GetMfpHelperSettings().MFPHelperID, objDevice.RenlaNiaRegistrationId).SerialNumber)
        ' The OSA call carries the code's placeholder licence, which the printer refuses.
        WorkerFixture.WaitUntil(Function() AgentTests.Text(AgentTests.Request("http://127.0.0.1/standin/requests")).Contains("MFPCoreWS GetDeviceSettings licensekey=YOUR_OSA_LICENSE_KEY"), 30)
    End Sub

    <Fact>
    Public Sub TheDailyRangeIsScannedAndReportedToTheCloud()
        ' Only the date part is compared. The next assertion checks the time against registration.
        WorkerFixture.WaitUntil(Function() New SqlCeProvider().GetDiscoveryRange("127.0.0.1").DateLastExecuted.Date = Today, 150)
        Dim dtmScanned As Date = New SqlCeProvider().GetDiscoveryRange("127.0.0.1").DateLastExecuted
        Assert.True(dtmScanned > mobjFixture.Registered)
        ' The scan finds the printer again before the range is marked.
        Assert.True(WorkerFixture.Printed().LastNotification > mobjFixture.Registered.AddSeconds(30))
        ' The cloud reports ranges asynchronously, hence the separate wait for the range end to
        ' appear.
        WorkerFixture.WaitUntil(Function() AgentTests.Text(AgentTests.Request(CloudStandInFixture.Url & "/standin/discoveryranges")).Contains("127.0.0.2"), 30)
    End Sub

    <Fact>
    Public Sub TelemetryReachesTheCloudAndEachRemoteCommandTypeRuns()
        ' Waits up to 180 s until every queued command reports back. Each one must then carry
        ' Status 99; the command JSON is passed as the failure message.
        WorkerFixture.WaitUntil(Function() Commands().All(Function(c) c.Value(Of String)("State") = "Reported"), 180)
        For Each objCommand In Commands()
            Assert.True(objCommand.Value(Of Integer)("Status") = 99, objCommand.ToString())
        Next
        Dim objSettings As MfpHelperSettings = New SqlCeProvider().GetMfpHelperSettings()
        Dim objProxy As New Proxy.AgentServices
        ' A positive mono print total shows telemetry counters reached the cloud's dashboard.
        Assert.True(objProxy.GetDashboardSummary(objSettings.MFPHelperID).GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoPrintTotal) > 0)
        Assert.Contains(WorkerFixture.Serial, objProxy.GetDashboardTonerLevels(objSettings.MFPHelperID, 100, 0, 10, DeviceTonerLevel.DeviceTonerLevelSortOrders.Model, False).Select(Function(t) t.SerialNumber))

        Using objProvider As New SqlCeProvider
            Dim objRange As DiscoveryRange = objProvider.GetDiscoveryRange("127.0.0.20")
            ' The Add command's range is stored under its start address with its name and end.
            Assert.Equal({"Lab", "127.0.0.30"}, {objRange.Name, objRange.RangeEnd})
            Assert.Equal(DiscoveryRange.IntervalTypes.Monthly, objRange.ScheduleIntervalType)
            ' The firmware command created an update for the printer's cloud ID, carrying the
            ' version declared for the cloud firmware package.
            Assert.Equal("9.9.9", objProvider.GetFirmwareUpdate(WorkerFixture.Printed().RenlaNiaRegistrationId).NewVersion)
            Assert.Equal(MfpDevice.RegistrationStates.Registered, objProvider.GetMfpDevice("Sharp", "MX-B455W", "99990003").RegistrationStatus)
        End Using
        ' 1.3.6.1.2.1.1.5.0 is the standard sysName object, so the walk result must include it.
        Assert.Contains("1.3.6.1.2.1.1.5.0", Commands().Single(Function(c) c.Value(Of String)("CommandType") = "RemoteSNMPWalkCommand").Value(Of String)("SNMPWalk"))
    End Sub

    <Fact>
    Public Sub FullCycleReadsEverythingAndShortCycleOnlyAlerts()
        Dim objSettings As MfpHelperSettings = New SqlCeProvider().GetMfpHelperSettings()
        ' The same printer is queried with all flags and with SNMPAlerts only. Both threads run at
        ' once against it.
        Dim objFull As New DeviceQueryEngine.ExecuteQueryThread(objSettings.MFPHelperID, WorkerFixture.Printed(), True, SNMPHelper.ExecuteQueryFlags.All)
        Dim objShort As New DeviceQueryEngine.ExecuteQueryThread(objSettings.MFPHelperID, WorkerFixture.Printed(), True, SNMPHelper.ExecuteQueryFlags.SNMPAlerts)
        objFull.Start()
        objShort.Start()
        Assert.NotEmpty(objFull.Result.PrinterTelemetry.JobCounters)
        Assert.NotEmpty(objFull.Result.PrinterTelemetry.TonerLevels)
        Assert.NotNull(objShort.Result.PrinterTelemetry.Alerts)
        ' A short cycle must leave counters and toner levels unset (Nothing), not just empty.
        Assert.Null(objShort.Result.PrinterTelemetry.JobCounters)
        Assert.Null(objShort.Result.PrinterTelemetry.TonerLevels)
    End Sub

    <Fact>
    Public Sub ADeviceWhoseIdentityChangedLosesItsAddressToTheDeviceAnswering()
        ' A registered row for another MX-C4170N at the printer's address, as if the printer there had been swapped.
        Dim objProvider As New SqlCeProvider
        ' A different serial at the printer's address, with a random cloud ID, so that it counts
        ' as registered.
        Dim objOld As New MfpDevice("Sharp", "MX-C4170N", "11111111", "127.0.0.1", "", -1, False, MfpDevice.MfpConnectionTypes.Network, MfpDevice.DeviceTypes.Printer) With {.RenlaNiaRegistrationId = Guid.NewGuid()}
        objProvider.SaveMfpDevice(objOld)
        objOld.SetRegistrationStatus(MfpDevice.RegistrationStates.Registered)
        ' Without the sweep that would disable the printer at the same address.
        objProvider.UpdateMfpDeviceStateNoCheck(objOld)
        Try
            WorkerFixture.WaitUntil(Function() mobjFixture.Agent.Logged("Unexpected device MX-C4170N/" & WorkerFixture.Serial & " at 127.0.0.1. Expected MX-C4170N/11111111.") > 0, 90)
            ' The stored address itself; a loaded row takes its host name's address again.
            Using objConnection As New SqlCeConnection(DatabaseUtilities.GetConnectionString()), objCommand As New SqlCeCommand("SELECT NetworkAddress FROM Devices WHERE SerialNumber = '11111111'", objConnection)
                objConnection.Open()
                Assert.Equal("", objCommand.ExecuteScalar())
            End Using
            Assert.Equal(MfpDevice.RegistrationStates.Registered, WorkerFixture.Printed().RegistrationStatus)
        Finally
            ' Disabled without the sweep, so that clearing the row does not touch the printer's
            ' state.
            objOld.SetRegistrationStatus(MfpDevice.RegistrationStates.Disabled)
            objProvider.UpdateMfpDeviceStateNoCheck(objOld)
        End Try
    End Sub

    <Fact>
    Public Sub StartDiscoveryRunsTheQueue()
        ' The remote scan command queued 127.0.0.1 with its SNMP v3 user, and discovery found the printer so.
        WorkerFixture.WaitUntil(Function() Queued("127.0.0.1") IsNot Nothing AndAlso Queued("127.0.0.1").State = DiscoveryQueueItem.Status.Found, 180)
        Assert.Equal("mfpadmin", Queued("127.0.0.1").SNMPV3Username)
        ' The comment ends with the v3 auth and privacy protocols used.
        Assert.EndsWith("SNMP V3 SHA1/AES128", Queued("127.0.0.1").Comment)
        Using objProvider As New SqlCeProvider
            objProvider.ClearDiscoveryQueue()
            objProvider.SaveDiscoveryQueue(New DiscoveryQueueItem(DiscoveryQueueItem.Status.Queued, IPAddress.Parse("127.0.0.1"), "public"))
            objProvider.SaveDiscoveryQueue(New DiscoveryQueueItem(DiscoveryQueueItem.Status.Queued, IPAddress.Parse("127.0.0.3"), "public"))
        End Using
        ' The x-agent-noredirect header is sent so the test can read the page's status description
        ' from the response.
        Dim objAnswer As HttpWebResponse = AgentTests.Request("http://127.0.0.1:8080/startdiscovery.aspx", Headers:=New Dictionary(Of String, String) From {{"x-agent-noredirect", "1"}})
        Assert.Equal("Discovery in progress", objAnswer.StatusDescription)
        WorkerFixture.WaitUntil(Function() Queued("127.0.0.1").State = DiscoveryQueueItem.Status.Found AndAlso Queued("127.0.0.3").State = DiscoveryQueueItem.Status.NoResponse, 60)
        ' The second run used SNMP V1, unlike the v3 scan queued by the remote command.
        Assert.Equal("Sharp/MX-C4170N, Serial number: " & WorkerFixture.Serial & ", SNMP V1", Queued("127.0.0.1").Comment)
        Assert.Equal("Timed out waiting for a response", Queued("127.0.0.3").Comment)
    End Sub

    <Fact>
    Public Sub SsdpAnnouncementsOfAgentsAndCentroHostsFillTheComputersTable()
        ' Serves one description document. The callback is armed only once, so only the first
        ' request is answered.
        Using objHost As New HttpListener
            objHost.Prefixes.Add("http://127.0.0.1:8098/")
            objHost.Start()
            objHost.BeginGetContext(Sub(r)
                                        Dim objContext As HttpListenerContext = objHost.EndGetContext(r)
                                        ' The test expects the computer name PRINTROOM to come
                                        ' from this friendly name.
                                        Dim arrBody() As Byte = Encoding.UTF8.GetBytes("<root xmlns=""urn:schemas-upnp-org:device-1-0""><device><friendlyName>Centro on PRINTROOM</friendlyName><modelName>Centro</modelName></device></root>")
                                        objContext.Response.OutputStream.Write(arrBody, 0, arrBody.Length)
                                        objContext.Response.Close()
                                    End Sub, Nothing)
            ' Another agent announces itself from 127.0.0.1 (its description is this agent's own), a Centro host from 127.0.0.2.
            For Each strAnnouncement As String In {
                "127.0.0.1 LOCATION: http://127.0.0.1:8080/ssdpdesc.ashx?svc=EF08B933-8BDF-4E4B-833C-AD6625D3573F" & vbCrLf & "USN: uuid:EF08B933-8BDF-4E4B-833C-AD6625D3573F::upnp:rootdevice",
                "127.0.0.2 LOCATION: http://127.0.0.1:8098/centro.xml" & vbCrLf & "CACHE-CONTROL: max-age=600" & vbCrLf & "SERVER: Linux UPnP/1.1"}
                Using objSender As New UdpClient(New IPEndPoint(IPAddress.Parse(strAnnouncement.Split(" "c)(0)), 0))
                    ' The rest of the announcement after the first space becomes the headers, and
                    ' the blank line ends the message.
                    Dim arrPacket() As Byte = Encoding.UTF8.GetBytes("NOTIFY * HTTP/1.1" & vbCrLf & "HOST: 239.255.255.250:1900" & vbCrLf & "NTS: ssdp:alive" & vbCrLf & strAnnouncement.Substring(strAnnouncement.IndexOf(" "c) + 1) & vbCrLf & vbCrLf)
                    objSender.Send(arrPacket, arrPacket.Length, New IPEndPoint(IPAddress.Parse("239.255.255.250"), 1900))
                End Using
            Next
            ' Waits for exactly two computers, one per announcement.
            WorkerFixture.WaitUntil(Function() New SqlCeProvider().ListComputers().Count = 2, 30)
        End Using
        Dim objAgent As Computer = New SqlCeProvider().GetComputerByNetworkAddress("127.0.0.1")
        Assert.True(objAgent.IsAgent AndAlso Not objAgent.IsCentro)
        ' The first location points at this agent's own description, so the name is this
        ' machine's.
        Assert.Equal(My.Computer.Name, objAgent.Name)
        Dim objCentro As Computer = New SqlCeProvider().GetComputerByNetworkAddress("127.0.0.2")
        Assert.True(objCentro.IsCentro AndAlso Not objCentro.IsAgent)
        Assert.Equal("PRINTROOM", objCentro.Name)
        ' The timeout should follow from max-age=600, giving a range from 500 to 600 seconds after
        ' now.
        Assert.InRange(objCentro.CentroSSDPTimeout, Now.AddSeconds(500), Now.AddSeconds(600))
    End Sub

    <Fact>
    Public Sub SubscribersGetTheDevicesAndAClosedEndPointIsDropped()
        ' Posts is read under its lock, because OnPost appends to it from a listener thread.
        WorkerFixture.WaitUntil(Function()
                                    SyncLock mobjFixture.Posts
                                        Return mobjFixture.Posts.Any(Function(p) p.Contains(WorkerFixture.Serial))
                                    End SyncLock
                                End Function, 90)
        SyncLock mobjFixture.Posts
            ' The first post naming the serial must be a JSON array.
            Assert.StartsWith("[", mobjFixture.Posts.First(Function(p) p.Contains(WorkerFixture.Serial)))
        End SyncLock
        ' The failing end point's subscription is removed, while the answering one stays.
        WorkerFixture.WaitUntil(Function() New SqlCeProvider().GetDeviceSubscription(WorkerFixture.ClosedSubscriber) Is Nothing, 90)
        Assert.NotNull(New SqlCeProvider().GetDeviceSubscription(WorkerFixture.Subscriber))
    End Sub

    <Fact>
    Public Sub AutomaticRegistrationRegistersDetectedDevicesOnlyWhereTheDealershipAllows()
        Dim objProvider As New SqlCeProvider
        ' A separate detected device, so that the first pass (not allowed) can show the state
        ' stays Detected.
        WorkerFixture.SaveDevice("MX-M3071", "99990001", "127.0.0.12", MfpDevice.RegistrationStates.Detected)
        Dim objSettings As MfpHelperSettings = objProvider.GetMfpHelperSettings()
        Try
            For Each blnAllowed As Boolean In {False, True}
                objSettings.AgentAllowAutomaticRegistration = blnAllowed
                objProvider.SaveMfpHelperSettings(objSettings)
                ' Runs registration directly, once with the setting off and once with it on.
                Call New AutomaticDeviceRegistration().RegisterDetectedDevices()
                Assert.Equal(If(blnAllowed, MfpDevice.RegistrationStates.Registered, MfpDevice.RegistrationStates.Detected), objProvider.GetMfpDevice("Sharp", "MX-M3071", "99990001").RegistrationStatus)
            Next
        Finally
            ' The setting is left allowed afterwards, whatever it was before.
            objSettings.AgentAllowAutomaticRegistration = True
            objProvider.SaveMfpHelperSettings(objSettings)
        End Try
    End Sub

    <Fact>
    Public Sub RegisterAllTakeControlAllAndCheckDevicesWorkOnTheirDevices()
        Dim objProvider As New SqlCeProvider
        Dim objSettings As MfpHelperSettings = objProvider.GetMfpHelperSettings()
        WorkerFixture.SaveDevice("MX-M2651", "99990004", "127.0.0.13", MfpDevice.RegistrationStates.Detected)
        ' One device detected and one handled by another agent; both are expected Registered after
        ' registerall and takecontrolall.
        WorkerFixture.SaveDevice("MX-M3551", "99990005", "127.0.0.14", MfpDevice.RegistrationStates.HandledByOtherAgent)
        ' While the settings require signing in, an anonymous request is sent to log in.
        objProvider.UpdateSecuritySettings(True, objSettings.UseWindowsAuthentication)
        Try
            ' The anonymous request is redirected to login with the page as ReturnUrl. The
            ' settings are restored at once, so the requests below are not redirected.
            Assert.EndsWith("/login.aspx?ReturnUrl=%2fregisterall.aspx", AgentTests.Request("http://127.0.0.1:8080/registerall.aspx").Headers("Location"))
        Finally
            objProvider.UpdateSecuritySettings(objSettings.RequireAuthentication, objSettings.UseWindowsAuthentication)
        End Try
        For Each strAction As String In {"registerall", "takecontrolall"}
            ' Each action page answers with a redirect to devices.aspx carrying the action name.
            Assert.EndsWith("/devices.aspx?a=" & strAction, AgentTests.Request("http://127.0.0.1:8080/" & strAction & ".aspx").Headers("Location"))
        Next
        WorkerFixture.WaitUntil(Function() {"99990004", "99990005"}.All(Function(s) objProvider.ListMfpDevices(MfpDevice.RegistrationStates.Registered).Cast(Of MfpDevice).Any(Function(d) d.SerialNumber = s)), 60)

        ' A registered device whose cloud ID went stale gets the cloud's, and a "Konica" device its full maker name.
        Dim objCloudDevice As Models.Device = New Proxy.AgentServices().RegisterDevice(objSettings.MFPHelperID, New Models.Device With {.Manufacturer = "Sharp", .Model = New ProductModel With {.Name = "MX-M4051"}, .SerialNumber = "99990006"})
        ' Saves the same device locally with a different random ID. checkdevices is expected to
        ' replace it with the cloud's ID.
        WorkerFixture.SaveDevice("MX-M4051", "99990006", "127.0.0.15", MfpDevice.RegistrationStates.Registered, Guid.NewGuid())
        ' Stored with the short maker name and the model starting "minolta". checkdevices is
        ' expected to make it findable under the longer maker name and the shortened model.
        Dim objKonica As New MfpDevice("Konica", "minolta bizhub C300i", "A1B2C3", "127.0.0.10", "", -1, True, MfpDevice.MfpConnectionTypes.Network, MfpDevice.DeviceTypes.Printer)
        objProvider.SaveMfpDevice(objKonica)
        ' override=true is passed to checkdevices, which must redirect back to devices.aspx with
        ' the action.
        Assert.EndsWith("/devices.aspx?a=checkdevices", AgentTests.Request("http://127.0.0.1:8080/checkdevices.aspx?override=true").Headers("Location"))
        WorkerFixture.WaitUntil(Function() objProvider.GetMfpDevice("Sharp", "MX-M4051", "99990006").RenlaNiaRegistrationId = objCloudDevice.ID, 30)
        WorkerFixture.WaitUntil(Function() objProvider.GetMfpDevice("Konica Minolta", "bizhub C300i", "A1B2C3") IsNot Nothing, 30)
    End Sub
End Class
