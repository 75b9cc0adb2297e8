' Collects telemetry from registered devices on a timer and runs queued discovery work. A shared
' one-shot timer calls TimerElapsed. Each tick chooses full or alert-only query flags and loads
' the registered devices from the local SQL CE store. It then builds an ExecuteQueryThread for
' each network device, runs them in parallel at most 20 at a time, and passes them to SendResults.
' SendResults uploads the results and then fetches remote commands, and running those commands may
' start discovery on a new thread. Discovery runs each Queued DiscoveryQueueItem through an
' ExecuteDiscoveryThread, whose callbacks write the outcome back to the queue and register any
' device found; Stop expects the shared timer to exist, which Start or the Timer property creates.
Imports System.Timers
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports RenlaNia.MICASAgent.Lib
Imports RenlaNia.MICASAgent.Lib.Data
Imports RenlaNia.MICASAgent.Lib.Models
Imports RenlaNia.MICASAgent.Lib.Proxy

Public Class DeviceQueryEngine

#Region " Declarations and enumerations "

#Region " Enumerations "
    ''' <summary>
    ''' Win32 import that empties the system DNS resolver cache; every call is guarded by a Windows
    ''' NT platform check, so the DLL is only resolved on Windows.
    ''' </summary>
    Private Declare Function DnsFlushResolverCache Lib "dnsapi.dll" Alias "DnsFlushResolverCache" () As Int32

#End Region

#Region " Classes "

    Private Class UdpState
        Public UDPClient As UdpClient
    End Class


#End Region

#Region " Declarations "
    ''' <summary>
    ''' Shared by all instances. Elapsed is wired to TimerElapsed only when the timer is first
    ''' created, so the handler stays bound to the instance that created it, and later instances
    ''' reuse both the timer and that handler.
    ''' </summary>
    Private Shared mobjTimer As System.Timers.Timer
    Private mblnIsStopping As Boolean
    ''' <summary>
    ''' Counts ticks since the last full query; -1 means no tick has run yet.
    ''' </summary>
    Private mintTimerIndex As Integer
    Private Const TIMER_INTERVAL As Integer = 60000
    ''' <summary>
    ''' With the one-minute interval, a full query runs once every 61 ticks, so roughly every 61
    ''' minutes plus each tick's processing time.
    ''' </summary>
    Private Const MAX_TIMER_ELAPSED_INDEX As Integer = 60
    ''' <summary>
    ''' Process-wide record of the last USB counter readings sent, so ReportUSBDeviceCounters
    ''' uploads only the readings that HasChanged reports as new.
    ''' </summary>
    Private Shared mobjDeviceUSBCounterList As DeviceUSBCounterList = New DeviceUSBCounterList()

#End Region

#End Region

#Region " Public interface "

    Public Sub New()
        mblnIsStopping = False
        mintTimerIndex = -1
    End Sub

    ''' <summary>
    ''' Clears the discovery queue, then creates the shared timer if needed and starts it; the first
    ''' tick arrives one interval later, not at once.
    ''' </summary>
    Public Sub Start()
        mblnIsStopping = False

        'First, clear any previous entries in the discovery queue.  This queue is
        'used to control access to the database during the discovery process.
        Dim objSqlProvider As New SqlCeProvider()
        objSqlProvider.ClearDiscoveryQueue()
        objSqlProvider.Dispose()
        objSqlProvider = Nothing

        If mobjTimer Is Nothing Then
            mobjTimer = New System.Timers.Timer()
            ' With AutoReset off, each tick is one-shot: TimerElapsed restarts the timer only
            ' after its own work ends, so ticks of this timer never overlap.
            mobjTimer.AutoReset = False
            mobjTimer.Interval = TIMER_INTERVAL
            AddHandler mobjTimer.Elapsed, AddressOf TimerElapsed
        End If
        mobjTimer.Start()
    End Sub

    Public Sub [Stop]()
        ' TimerElapsed reads this flag before restarting the timer, and ExecuteDiscovery only
        ' while queueing work. Discovery actions already queued still run.
        mblnIsStopping = True
        mobjTimer.Stop()
    End Sub

#End Region


#Region " Public interface "

    ''' <summary>
    ''' Starts the engine if the shared timer doesn't exist yet, so the first read of this property
    ''' also clears the discovery queue and schedules the first tick.
    ''' </summary>
    Public ReadOnly Property Timer() As System.Timers.Timer
        Get
            If mobjTimer Is Nothing Then
                Start()
            End If
            Return mobjTimer
        End Get
    End Property

    ''' <summary>
    ''' Runs on a thread-pool thread when the timer fires: choose flags, query devices, send
    ''' results, then reschedule unless Stop was called. Any exception is logged and control still
    ''' reaches the reschedule.
    ''' </summary>
    Private Sub TimerElapsed(sender As Object, e As System.Timers.ElapsedEventArgs)

        Dim sDeviceInfo As String = ""
        Try

            Dim objExecuteQueryFlags As RenlaNia.MICASAgent.Lib.SNMP.SNMPHelper.ExecuteQueryFlags

            ' All marks a complete cycle and SNMPAlerts selects the short query. Example: tick 1
            ' gives All and index 0, ticks 2 to 61 give SNMPAlerts and indexes 1 to 60, and tick 62
            ' gives All again.
            If mintTimerIndex = -1 Then
                'On the first time through, do the entire query
                objExecuteQueryFlags = RenlaNia.MICASAgent.Lib.SNMP.SNMPHelper.ExecuteQueryFlags.All
                mintTimerIndex = 0
            Else
                If mintTimerIndex = MAX_TIMER_ELAPSED_INDEX Then
                    objExecuteQueryFlags = RenlaNia.MICASAgent.Lib.SNMP.SNMPHelper.ExecuteQueryFlags.All
                    mintTimerIndex = 0
                Else
                    objExecuteQueryFlags = RenlaNia.MICASAgent.Lib.SNMP.SNMPHelper.ExecuteQueryFlags.SNMPAlerts
                    mintTimerIndex += 1
                End If
            End If

            ' dnsapi.dll exists only on Windows; elsewhere the resolver keeps no cache to flush.
            If objExecuteQueryFlags = RenlaNia.MICASAgent.Lib.SNMP.SNMPHelper.ExecuteQueryFlags.All AndAlso Environment.OSVersion.Platform = PlatformID.Win32NT Then
                DnsFlushResolverCache()
            End If

            ' Settings and the device list are read through one short-lived provider, which is
            ' disposed before the slow network queries begin.
            Dim objSqlProvider As New SqlCeProvider()
            Dim objHelperSettings As MfpHelperSettings = objSqlProvider.GetMfpHelperSettings()
            Dim objMfpDeviceList As MfpDeviceList = objSqlProvider.ListMfpDevices(MfpDevice.RegistrationStates.Registered)
            objSqlProvider.Dispose()
            objSqlProvider = Nothing

            Dim listQueryThreads As New List(Of ExecuteQueryThread)
            Dim listQueryActions As New List(Of System.Action)
            Dim objThread As ExecuteQueryThread
            Dim objAction As System.Action
            For Each objMfpDevice As MfpDevice In objMfpDeviceList
                ' Built outside the inner Try so that either catch can log which device failed.
                sDeviceInfo = objMfpDevice.Manufacturer & "/" &
                              objMfpDevice.ModelName & "/" &
                              objMfpDevice.SerialNumber
                Try
                    If objMfpDevice.RegistrationStatus = MfpDevice.RegistrationStates.Registered AndAlso
                        objMfpDevice.DataCollectionEnabled = True Then
                        If objMfpDevice.ConnectionType = MfpDevice.MfpConnectionTypes.Network Then

                            If objMfpDevice.DeviceType = MfpDevice.DeviceTypes.Printer OrElse
                                objMfpDevice.DeviceType = MfpDevice.DeviceTypes.Skywell Then

                                ' Timer-driven queries pass RefreshCache as False. Printers and
                                ' Skywell devices get this tick's flags, so they are queried on
                                ' every tick.
                                objThread = New ExecuteQueryThread(objHelperSettings.MFPHelperID, objMfpDevice, False, objExecuteQueryFlags)
                                listQueryThreads.Add(objThread)
                                ' Only the delegate goes to Parallel.Invoke; the object is also
                                ' kept in listQueryThreads so its Result can be read afterwards.
                                objAction = AddressOf objThread.Start
                                listQueryActions.Add(objAction)

                            ElseIf objMfpDevice.DeviceType = MfpDevice.DeviceTypes.Aquos Then
                                ' Aquos devices are queried only on full cycles, and then with
                                ' AquosSettings instead of the tick's flags.
                                If objExecuteQueryFlags = RenlaNia.MICASAgent.Lib.SNMP.SNMPHelper.ExecuteQueryFlags.All Then
                                    objThread = New ExecuteQueryThread(objHelperSettings.MFPHelperID, objMfpDevice, False, RenlaNia.MICASAgent.Lib.SNMP.SNMPHelper.ExecuteQueryFlags.AquosSettings)
                                    listQueryThreads.Add(objThread)
                                    objAction = AddressOf objThread.Start
                                    listQueryActions.Add(objAction)
                                End If
                            End If
                        Else
                            ' USB devices are reported from stored counters within this loop, one
                            ' at a time, rather than by a network query.
                            If objMfpDevice.ConnectionType = MfpDevice.MfpConnectionTypes.USB Then
                                Try
                                    If objExecuteQueryFlags = RenlaNia.MICASAgent.Lib.SNMP.SNMPHelper.ExecuteQueryFlags.All Then
                                        'Only report USB counters during a complete cycle.
                                        ReportUSBDeviceCounters(objHelperSettings.MFPHelperID, objMfpDevice)
                                    End If

                                Catch ex As Exception
                                    Globals.LogException(ex, "Device Info: " & sDeviceInfo)
                                End Try
                            End If
                        End If
                    End If
                Catch ex As Exception
                    Globals.LogException(ex, "Device Info: " & sDeviceInfo)
                End Try
            Next

            ' A tick with no queued network query runs nothing and skips SendResults, even when
            ' USB counters were reported.
            If listQueryActions.Count > 0 Then

                Dim objParallelOptions As New ParallelOptions()
                objParallelOptions.MaxDegreeOfParallelism = 20
                ' Blocks until every action has finished, with at most 20 running at once; each
                ' action catches its own exceptions, so one device's failure doesn't cancel the
                ' rest.
                Parallel.Invoke(objParallelOptions, listQueryActions.ToArray)
                SendResults(listQueryThreads)

            End If

        Catch ex As Exception
            Globals.LogException(ex)
        End Try

        ' Starting the stopped one-shot timer begins a fresh 60-second wait from now, so the gap
        ' between ticks also includes the time this method took.
        mobjTimer.Interval = TIMER_INTERVAL
        If Not mblnIsStopping Then
            mobjTimer.Start()
        End If

    End Sub

    ''' <summary>
    ''' Uploads the non-null Results in a single call, then fetches remote commands for this helper.
    ''' It contacts the service when any result exists or any item carries All. Example: two items
    ''' flagged All whose Results are both Nothing still cause UpdateTelemetry to be called, with an
    ''' empty list.
    ''' </summary>
    Public Sub SendResults(Items As List(Of ExecuteQueryThread))
        Dim objHelperSettings As MfpHelperSettings
        Dim listUpdates As New List(Of TelemetryUpdate)()

        Dim blnStartDiscovery As Boolean = False
        For Each objItem As ExecuteQueryThread In Items
            ' Aquos items carry AquosSettings rather than All, so only printer and Skywell items
            ' from a full tick set this.
            If objItem.ExecuteQueryFlags = RenlaNia.MICASAgent.Lib.SNMP.SNMPHelper.ExecuteQueryFlags.All Then
                blnStartDiscovery = True
            End If
            If objItem.Result IsNot Nothing Then
                listUpdates.Add(objItem.Result)
            End If
        Next

        If listUpdates.Count > 0 OrElse blnStartDiscovery Then
            Dim objSqlProvider As New SqlCeProvider()
            objHelperSettings = objSqlProvider.GetMfpHelperSettings()
            objSqlProvider.Dispose()
            objSqlProvider = Nothing

            Dim objServices As New AgentServices()
            ' Commands are fetched only when the upload reply parses as successful, and
            ' StartDiscovery runs only when ExecuteCommands returns True.
            If RenlaNia.MICASAgent.Lib.SNMP.SNMPHelper.ParseUpdateResults(objServices.UpdateTelemetry(objHelperSettings.MFPHelperID, listUpdates)) Then
                Dim objAgent As RenlaNia.MICASAgent.Lib.Models.Agent = objServices.GetAgentRemoteCommands(objHelperSettings.MFPHelperID)
                If RenlaNia.MICASAgent.Lib.SNMP.SNMPHelper.ExecuteCommands(objAgent) Then
                    StartDiscovery()
                End If
            End If
            objServices = Nothing

        End If

    End Sub

    ''' <summary>
    ''' Sends the changed counter readings of one USB device as a single printer telemetry update.
    ''' It returns without doing anything unless the device has a registration id, is USB, has
    ''' collection enabled and is Registered.
    ''' </summary>
    Public Sub ReportUSBDeviceCounters(MfpHelperID As Guid, Device As MfpDevice)

        Dim listUpdates As New List(Of JobCounter)
        If Device.RenlaNiaRegistrationId = Guid.Empty Then
            Exit Sub
        End If

        If Not Device.ConnectionType = MfpDevice.MfpConnectionTypes.USB Then
            Exit Sub
        End If

        If Not Device.DataCollectionEnabled Then
            Exit Sub
        End If

        If Device.RegistrationStatus = MfpDevice.RegistrationStates.Registered Then

            Dim objSqlProvider As New SqlCeProvider()

            ' Stored counters are looked up by the key Location/Name; for example, location Office
            ' and name P1 give Office/P1.
            For Each objCounter As DeviceCounter In objSqlProvider.ListDeviceCounters(Device.Location & "/" & Device.Name)
                If mobjDeviceUSBCounterList.HasChanged(Device.Location, Device.Name, objCounter.ColorType, objCounter.JobType, objCounter) Then
                    Dim objUpdate As New JobCounter()
                    ' Color types other than Monochrome and Color leave JobColorTypeIndex at its
                    ' default.
                    Select Case objCounter.ColorType
                        Case DeviceCounter.ColorTypes.Monochrome
                            objUpdate.JobColorTypeIndex = JobCounter.JobColorTypes.Monochrome

                        Case DeviceCounter.ColorTypes.Color
                            objUpdate.JobColorTypeIndex = JobCounter.JobColorTypes.FullColor

                    End Select

                    Select Case objCounter.JobType
                        Case DeviceCounter.JobTypes.Copy
                            objUpdate.JobCounterTypeIndex = JobCounter.JobCounterTypes.Copy
                        Case DeviceCounter.JobTypes.Fax
                            ' Fax counters are reported under FAXReceivedLine1.
                            objUpdate.JobCounterTypeIndex = JobCounter.JobCounterTypes.FAXReceivedLine1
                        Case DeviceCounter.JobTypes.Scan
                            objUpdate.JobCounterTypeIndex = JobCounter.JobCounterTypes.Scan
                        Case DeviceCounter.JobTypes.Print
                            objUpdate.JobCounterTypeIndex = JobCounter.JobCounterTypes.Print
                    End Select

                    objUpdate.Count = objCounter.Count
                    objUpdate.ReadingDate = objCounter.ReadingDate

                    ' The reading is recorded as sent before the upload below runs, and the record
                    ' is kept whatever that upload returns.
                    mobjDeviceUSBCounterList.Add(Device.Location, Device.Name, objCounter.ColorType, objCounter.JobType, objCounter)
                    listUpdates.Add(objUpdate)
                End If
            Next
            objSqlProvider.Dispose()
            objSqlProvider = Nothing

            If listUpdates.Count > 0 Then
                Dim objServices As New AgentServices()
                ' USB counters are sent as Printer telemetry tagged with the device's registration
                ' id; the upload's return value is not checked.
                Dim objResult As New TelemetryUpdate(MfpDevice.DeviceTypes.Printer)
                objResult.Device.ID = Device.RenlaNiaRegistrationId
                objResult.PrinterTelemetry.JobCounters = listUpdates
                objServices.UpdateTelemetry(MfpHelperID, New List(Of TelemetryUpdate) From {objResult})

                objServices = Nothing
            End If

        End If
    End Sub


    ''' <summary>
    ''' Runs ExecuteDiscovery on a new foreground thread, so a caller such as SendResults on the
    ''' timer thread doesn't wait for discovery.
    ''' </summary>
    Public Sub StartDiscovery()
        Dim objDiscoveryThread As New Thread(AddressOf ExecuteDiscovery)
        objDiscoveryThread.Start()
        objDiscoveryThread = Nothing
    End Sub

    ''' <summary>
    ''' Takes a snapshot of the discovery queue and runs a probe for each Queued item in parallel,
    ''' at most 20 at once. It then reports agent settings if the agent is registered; items in any
    ''' other state are skipped.
    ''' </summary>
    Public Sub ExecuteDiscovery()
        Try
            Dim objSqlProvider As New SqlCeProvider()
            Dim objQueue As List(Of DiscoveryQueueItem) = objSqlProvider.ListDiscoveryQueue()
            objSqlProvider.Dispose()
            objSqlProvider = Nothing

            Dim listWorkActions As New List(Of System.Action)
            For Each objItem As DiscoveryQueueItem In objQueue
                If mblnIsStopping Then
                    Exit For
                End If

                If objItem.State = DiscoveryQueueItem.Status.Queued Then
                    ' Each item gets its own ExecuteDiscoveryThread, whose callbacks record the
                    ' outcome in the queue and register any device found.
                    Dim objAction As New System.Action(AddressOf (New ExecuteDiscoveryThread(objItem, AddressOf OnDeviceAddedLocal, AddressOf OnNoResponse)).Start)
                    listWorkActions.Add(objAction)
                End If

            Next

            Dim objParallelOptions As New ParallelOptions()
            objParallelOptions.MaxDegreeOfParallelism = 20
            ' An empty array returns at once, so agent settings are still reported when nothing
            ' was queued.
            System.Threading.Tasks.Parallel.Invoke(objParallelOptions, listWorkActions.ToArray())

            If OsaController.IsAgentRegistered() Then
                AutomaticUpdateController.ReportAgentSettings()
            End If
        Catch ex As Exception
            Globals.LogException(ex)
        End Try

    End Sub

#End Region

#Region " Private methods "

    ''' <summary>
    ''' Records a NoResponse outcome for the address. Locking the DetectedDevice type object
    ''' serializes queue writes from parallel probes with those made by OnDeviceAddedLocal.
    ''' </summary>
    Private Sub OnNoResponse(Address As IPAddress, Comment As String)
        Dim objItem As New DiscoveryQueueItem(DiscoveryQueueItem.Status.NoResponse, Address)
        objItem.Comment = Comment

        SyncLock GetType(DetectedDevice)
            Dim objSqlProvider As New SqlCeProvider()
            objSqlProvider.UpdateDiscoveryQueue(objItem)
            objSqlProvider.Dispose()
            objSqlProvider = Nothing

        End SyncLock

    End Sub

    ''' <summary>
    ''' Writes a Found entry with a readable summary, for example M/X, Serial number: 123, SNMP V1
    ''' for a V1 device. It then registers the device outside the lock, so a slow registration
    ''' doesn't hold up other queue writes.
    ''' </summary>
    Private Sub OnDeviceAddedLocal(Device As DetectedDevice)

        Dim objItem As New DiscoveryQueueItem(DiscoveryQueueItem.Status.Found, Device.Address)
        ' For V3 devices the context name is appended in brackets only when it isn't empty.
        objItem.Comment = Device.Manufacturer & "/" & Device.Model & ", Serial number: " & MfpDevice.FixSharpSerialNumber(Device.Manufacturer, Device.Model, Device.Serial) & ", " &
                          IIf(Device.SNMPV3Enabled, "SNMP V3 " & Device.SNMPV3AuthenticationAlgorithm.ToString() & "/" & Device.SNMPV3PrivacyAlgorithm.ToString() & IIf(Device.SNMPV3ContextName = String.Empty, "", " [" & Device.SNMPV3ContextName & "]").ToString(), "SNMP V1").ToString()

        SyncLock GetType(DetectedDevice)
            Dim objSqlProvider As New SqlCeProvider()
            objSqlProvider.UpdateDiscoveryQueue(objItem)
            objSqlProvider.Dispose()
            objSqlProvider = Nothing

        End SyncLock

        OnDeviceAdded(Device)

    End Sub

    ''' <summary>
    ''' Fills in missing identity fields, forces a registration update, and reads device settings
    ''' for devices that aren't third-party. Example: a device with empty manufacturer, model and
    ''' serial gets a new GUID serial and Unknown for both names, so it registers as a distinct
    ''' device.
    ''' </summary>
    Public Shared Sub OnDeviceAdded(Device As DetectedDevice)

        Try

            Dim objOsaController As New OsaController()

            If Device.Manufacturer = String.Empty AndAlso Device.Model = String.Empty Then
                If Device.Serial = String.Empty Then
                    ' The GUID serial has to be assigned before the names become Unknown, because
                    ' the check above needs them still empty.
                    Device.Serial = Guid.NewGuid.ToString()
                End If
            End If

            If Device.Manufacturer = String.Empty Then
                Device.Manufacturer = "Unknown"
            End If
            If Device.Model = String.Empty Then
                Device.Model = "Unknown"
            End If

            Device.ForceUpdate = True
            Dim objMfp As MfpDevice = objOsaController.RegisterDevice(Device)

            If objMfp IsNot Nothing Then
                If Not Device.IsThirdParty Then

                    ' The DX-B351PL and DX-B352P don't have their device settings read at registration.
                    If Not RenlaNia.MICASAgent.Lib.Globals.ValueIsAnyOf(objMfp.ModelName, New String() {"DX-B351PL", "DX-B352P"}) Then
                        objOsaController.GetDeviceSettings(objMfp, True)
                    End If

                End If
            End If

            objOsaController = Nothing

        Catch ex As Exception
            Globals.LogException(ex)
        End Try

    End Sub

    Public Shared Sub FlushCache()
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then DnsFlushResolverCache()
    End Sub

#End Region

#Region " Nested classes "


    ''' <summary>
    ''' Holds the inputs for one device query and, after Start, its Result. Start runs on the
    ''' calling thread; the concurrency comes from Parallel.Invoke.
    ''' </summary>
    Public Class ExecuteQueryThread
        Public MfpHelperID As Guid
        Public Device As MfpDevice
        Public RefreshCache As Boolean
        Public ExecuteQueryFlags As RenlaNia.MICASAgent.Lib.SNMP.SNMPHelper.ExecuteQueryFlags
        ''' <summary>
        ''' Stays Nothing when the query throws, and SendResults skips such items.
        ''' </summary>
        Public Property Result As TelemetryUpdate

        Public Sub New(MfpHelperID As Guid, Device As MfpDevice, RefreshCache As Boolean, ExecuteQueryFlags As RenlaNia.MICASAgent.Lib.SNMP.SNMPHelper.ExecuteQueryFlags)
            Me.MfpHelperID = MfpHelperID
            Me.Device = Device
            Me.RefreshCache = RefreshCache
            Me.ExecuteQueryFlags = ExecuteQueryFlags
        End Sub

        Public Sub Start()
            Try

                ' Skywell devices are read through SkywellUtilities, which isn't given
                ' ExecuteQueryFlags; all other types go through SNMPHelper with the flags.
                If Device.DeviceType = MfpDevice.DeviceTypes.Skywell Then
                    Dim objSkywellUtilities As New SkywellUtilities()
                    Me.Result = objSkywellUtilities.GetDeviceTelemetry(Device, RefreshCache)
                    objSkywellUtilities = Nothing
                Else
                    Me.Result = RenlaNia.MICASAgent.Lib.SNMP.SNMPHelper.GetDeviceTelemetry(MfpHelperID, Device, RefreshCache, ExecuteQueryFlags)
                End If

            Catch ex As UnexpectedDeviceException

                ' A different device answered at the stored address. The expected device's stored
                ' address is cleared, and the detected device goes through registration as if
                ' newly found.
                Dim objSqlProvider As New SqlCeProvider()
                objSqlProvider.ClearMfpDeviceNetworkAddress(ex.ExpectedDevice)
                Dim objHelperSettings As MfpHelperSettings = objSqlProvider.GetMfpHelperSettings()
                objSqlProvider.Dispose()
                OnDeviceAdded(ex.DetectedDevice)
                Globals.LogInformation(String.Format("Unexpected device {0}/{1} at {2}. Expected {3}/{4}.  Network address reset.", ex.DetectedDevice.Model, ex.DetectedDevice.Serial, ex.DetectedDevice.Address.ToString(), ex.ExpectedDevice.ModelName, ex.ExpectedDevice.SerialNumber))
                objSqlProvider = Nothing

            Catch ex As Exception
                Dim sDeviceInfo As String = Device.Manufacturer & "/" &
                                            Device.ModelName & "/" &
                                            Device.SerialNumber
                Globals.LogException(ex, "Device Info: " & sDeviceInfo)

            End Try

        End Sub
    End Class

    ''' <summary>
    ''' Probes one discovery queue item. Outcomes reach the queue through the callbacks, or directly
    ''' as NoResponse with the error text when the probe throws.
    ''' </summary>
    Public Class ExecuteDiscoveryThread
        Private mobjDiscoveryItem As DiscoveryQueueItem
        Private mobjOnDeviceAdded As RenlaNia.MICASAgent.Lib.Globals.DeviceAddedDelegate
        Private mobjOnNoResponse As RenlaNia.MICASAgent.Lib.Globals.NoResponseDelegate

        Public Sub New(DiscoveryItem As DiscoveryQueueItem, OnDeviceAdded As RenlaNia.MICASAgent.Lib.Globals.DeviceAddedDelegate, OnNoResponse As RenlaNia.MICASAgent.Lib.Globals.NoResponseDelegate)
            mobjDiscoveryItem = DiscoveryItem
            mobjOnDeviceAdded = OnDeviceAdded
            mobjOnNoResponse = OnNoResponse
        End Sub

        Public Sub Start()
            Try
                ' The outer Try catches failures of the error write itself, and those are only
                ' logged.
                Try
                    QueryMFP(mobjDiscoveryItem)
                Catch ex As Exception
                    Dim objSqlProvider As New SqlCeProvider()
                    mobjDiscoveryItem.State = DiscoveryQueueItem.Status.NoResponse
                    mobjDiscoveryItem.Comment = "Error: " & ex.Message
                    objSqlProvider.SaveDiscoveryQueue(mobjDiscoveryItem)
                    objSqlProvider.Dispose()
                    objSqlProvider = Nothing
                End Try
            Catch ex As Exception
                Globals.LogException(ex)
            End Try
        End Sub

        Private Sub QueryMFP(objState As DiscoveryQueueItem)

            ' SNMPv3 authentication and privacy protocols are passed as None, whatever keys are
            ' stored on the item.
            RenlaNia.MICASAgent.Lib.Globals.QueryMFP(objState.IPAddress, objState.SNMPCommunity, objState.SNMPV3Username, objState.SNMPV3AuthenticationKey, objState.SNMPV3PrivacyKey,
            SnmpSharpNet.AuthenticationDigests.None, SnmpSharpNet.PrivacyProtocols.None, objState.SNMPV3ContextName, mobjOnDeviceAdded, mobjOnNoResponse)
        End Sub

    End Class

#End Region

End Class
