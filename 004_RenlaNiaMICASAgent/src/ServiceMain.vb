' Runs the agent as a Windows service. OnStart restricts the TLS protocols and, when HttpListener
' is supported, prepares folders, settings and upgrade state. It then starts the HTTP controller,
' the IPC service, the SSDP server and plug-in services loaded from DLLs beside the assembly. The
' device workers (detection, print queue, SNMP engine, computer listener, update checks, firmware
' queue, subscriptions and automatic registration) start only for a registered agent, and Restart
' rebuilds them when the controller raises RegistrationComplete. The controller's other events
' lead to methods here, several of which run their work on new threads, while a self-rearming
' one-shot timer replaces the controller whenever it is no longer alive.
Imports System.ComponentModel
Imports System.IO
Imports RenlaNia.MICASAgent.Lib.Data
Imports RenlaNia.MICASAgent.Lib
Imports RenlaNia.MICASAgent.Lib.Protocols.Net.SSDP
Imports System.Threading
Imports System.Configuration
Imports System.ServiceProcess
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Timers

Public Class ServiceMain
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' The current HTTP controller. StartHttpListener replaces it, detaching every handler from the
    ''' old instance first.
    ''' </summary>
    Dim mobjController As HttpListenerController = Nothing
    Dim mstrVirtualdir As String = "/"
    ''' <summary>
    ''' The physical root handed to the controller is the parent of the application folder, so
    ''' "C:\Agent\bin" gives "C:\Agent".
    ''' </summary>
    Dim mstrPhysicalDir As String = Path.GetDirectoryName(My.Application.Info.DirectoryPath)
    ''' <summary>
    ''' Because AutoReset is False, this timer fires once per Start, and each handler re-arms it in
    ''' its Finally block.
    ''' </summary>
    Dim mobjServiceCheckTimer As New Timers.Timer()
    ''' <summary>
    ''' OnStop sets this flag so neither the timer check nor the controller's Stopped event restarts
    ''' the listener during shutdown.
    ''' </summary>
    Dim mblnIsStopping As Boolean = False
    ''' <summary>
    ''' The value -1 means the setting has not been read yet, and Port replaces it with the
    ''' configured or default value on first use.
    ''' </summary>
    Dim mintPort As Integer = -1
    Dim mobjDeviceDetectListener As DeviceDetectListener
    Dim mobjPrintQueueListener As PrintQueueListener
    Dim mobjSNMPQueryEngine As DeviceQueryEngine
    ''' <summary>
    ''' Kept so CheckDeviceRegistrations can skip launching a second check while this thread is in
    ''' the Running state.
    ''' </summary>
    Dim mobjCheckRegistrationsThread As Thread
    Dim mobjSSDPServer As SsdpServer
    Dim mobjComputerListener As ComputerListener
    Dim mobjAutomaticUpdateCheck As AutomaticUpdateController
    Dim mobjFirmwareUpgrader As FirmwareUpgrader
    Dim mobjDeviceSubscriptionHandler As DeviceSubscriptionProcessor
    Dim mobjAutomaticDeviceRegistration As AutomaticDeviceRegistration
    Dim mobjIPCService As IPCService
    ''' <summary>
    ''' StartAgentServices fills this list with one instance per loadable service type, and
    ''' StopAgentServices walks the same list.
    ''' </summary>
    Dim mobjAgentServices As New List(Of IMICASAgentService)
    ''' <summary>
    ''' This property is shared, so its state is held once per process, and CheckUpgradeStatus sets
    ''' it during start-up.
    ''' </summary>
    Public Shared Property CurrentStatus As New StatusData

    ''' <summary>
    ''' Reads the "port" app setting once and caches it. A missing or non-numeric value is logged
    ''' and replaced by DEFAULT_PORT.
    ''' </summary>
    Private ReadOnly Property Port() As Integer
        Get
            If mintPort = -1 Then
                If IsNumeric(ConfigurationManager.AppSettings("port")) Then
                    mintPort = Integer.Parse(ConfigurationManager.AppSettings("port"))
                Else
                    Globals.LogInformation("Missing or invalid port specified in bin/RenlaNia.MICASAgent.exe.config, using default port " & _
                        DEFAULT_PORT & ".")
                    mintPort = DEFAULT_PORT
                End If
            End If
            Return mintPort
        End Get
    End Property

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Returning Nothing gives the object no remoting lease timeout, so lease expiry never
    ''' disconnects it.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        'Never expire.
        Return Nothing
    End Function

    ''' <summary>
    ''' Any exception, including the one thrown for an unsupported system, is logged and rethrown as
    ''' ApplicationException, so the start is reported as failed.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Try

            Thread.Sleep(5000)

            ' Check PreReqs
            [Lib].Globals.Cleanup()

            ' Enable TLS 1.2 and do not allow SSL 3, TLS 1.0, or TLS 1.1 for server identity protection
            Net.ServicePointManager.SecurityProtocol = (System.Net.ServicePointManager.SecurityProtocol Or System.Net.SecurityProtocolType.Tls12) And Not (System.Net.SecurityProtocolType.Ssl3 Or System.Net.SecurityProtocolType.Tls Or System.Net.SecurityProtocolType.Tls11)

            If System.Net.HttpListener.IsSupported Then

                ' We are running an OS that has an updated version of the HTTP.SYS subsystem

                CheckASPNETTempFolder()
                ' These checks run before any listener starts, so settings.config, the upgrade
                ' state and the stored server URLs are in place before requests arrive.
                CheckUserSettings()
                CheckUpgradeStatus()
                CheckMfpHelperSettings()

                ' The HTTP controller starts even for an unregistered agent, because its
                ' RegistrationComplete event is what later triggers Restart to start the device
                ' workers.
                StartHttpListener()
                StartIPCService()
                StartSSDPServer()
                StartAgentServices()

                ' Instantiate and start the service check timer.
                mobjServiceCheckTimer.Interval = 60000.0
                ' The first check comes 60 seconds after start; after that, the handler itself
                ' sets 10 seconds and restarts the timer.
                AddHandler mobjServiceCheckTimer.Elapsed, AddressOf CheckHttpServiceListener
                mobjServiceCheckTimer.AutoReset = False
                mobjServiceCheckTimer.Start()

                ' For an unregistered agent, the device worker fields stay Nothing, and
                ' StartDiscovery and CheckUpgrade test for exactly that.
                If OsaController.IsAgentRegistered Then
                    StartDeviceDetectListener()
                    StartPrintQueueListener()
                    StartSNMPQueryEngine()
                    StartComputerListener()
                    StartUpdateVersionListener()
                    StartFirmwareUpgradeQueue()
                    StartDeviceSubscriptionHandler()
                    StartAutomaticDeviceRegistration()
                    ' This must follow StartComputerListener, because the handler is bound to the
                    ' listener instance created there.
                    AddHandler mobjSSDPServer.OnPacket, AddressOf mobjComputerListener.OnSSDPPacket
                End If
            Else
                Globals.LogInformation("Fabrikam MICAS Agent Service is not supported on this operating system.  Supported operating Systems:  Windows XP SP2 or greater, Windows Server 2003/2008 or greater, Vista, Windows 7 or greater.")
                Throw New ApplicationException("Fabrikam MICAS Agent Service did not start.  Check the event log for details.")
            End If
        Catch ex As Exception
            Globals.LogException(ex)
            Throw New ApplicationException("Fabrikam MICAS Agent Service did not start.  Check the event log for details.")
        End Try
    End Sub

    ''' <summary>
    ''' Copies settings.config.sample to settings.config in the folder above the base directory, but
    ''' only when the sample exists and settings.config does not. An existing file is never
    ''' overwritten, and any error is only logged.
    ''' </summary>
    Sub CheckUserSettings()
        Dim strDir As String = AppDomain.CurrentDomain.BaseDirectory
        ' Settings live beside bin, e.g. "C:\Agent\bin\" gives "C:\Agent".
        strDir = Path.GetDirectoryName(strDir.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar))

        Try
            If Not File.Exists(Path.Combine(strDir, "settings.config")) AndAlso _
                File.Exists(Path.Combine(strDir, "settings.config.sample")) Then
                File.Copy(Path.Combine(strDir, "settings.config.sample"), Path.Combine(strDir, "settings.config"))
            End If
        Catch ex As Exception
            Globals.LogInformation("Error creating settings.config.")
        End Try
    End Sub

    Sub CheckUpgradeStatus()
        Dim objAppUpdateHistory As AppUpdateHistory
        Dim objSqlCeProvider As New SqlCeProvider

        ' Only the most recent history record in the InProgress state is considered.
        objAppUpdateHistory = objSqlCeProvider.GetLatestAppUpdateHistoryByStatus(AppUpdateHistory.AppUpdateHistoryStatus.InProgress)
        objSqlCeProvider = Nothing

        ' With no install in progress the state is NotUpgrading. With history outside the window below, the
        ' state is left untouched.
        If objAppUpdateHistory Is Nothing Then
            ServiceMain.CurrentStatus.CurrentState = StatusData.StatusStates.NotUpgrading
            Exit Sub
        End If

        ' An update counts as just installed if InstalledDate lies within 3 minutes of now either
        ' way. For example, installed at 10:00 and started at 10:02 gives 2, so it is recorded as
        ' Successful and reported at 100%.
        If Math.Abs(DateDiff(DateInterval.Minute, objAppUpdateHistory.InstalledDate, Now)) <= 3 Then
            ServiceMain.CurrentStatus.CurrentState = StatusData.StatusStates.Complete
            ServiceMain.CurrentStatus.PercentComplete = 100
            ' The upgrader utility has not run.
            Dim objUpdateUtilities As New UpdateUtilities(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)
            objUpdateUtilities.UpdateAppUpdateHistory(objAppUpdateHistory.ID, AppUpdateHistory.AppUpdateHistoryStatus.Successful)
            objUpdateUtilities.SaveAgentUpdateHistory(objAppUpdateHistory)
            objUpdateUtilities = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Creates the Temporary ASP.NET Files folder under each framework root that exists, 64-bit and
    ''' 32-bit. Each root has its own Try, so a failure on one still lets the other run, and
    ''' failures only produce a warning.
    ''' </summary>
    Sub CheckASPNETTempFolder()
        Try
            If Directory.Exists("C:\Windows\Microsoft.NET\Framework64\") Then
                If Not Directory.Exists("C:\Windows\Microsoft.NET\Framework64\v4.0.30319\Temporary ASP.NET Files") Then
                    Directory.CreateDirectory("C:\Windows\Microsoft.NET\Framework64\v4.0.30319\Temporary ASP.NET Files")
                End If
            End If
        Catch ex As Exception
            Globals.LogWarning("Fabrikam MICAS Agent Service was unable to verify/create the ASP.NET temp files folder 'C:\Windows\Microsoft.NET\Framework64\v4.0.30319\Temporary ASP.net Files'.  Please create this folder manually.")
        End Try

        Try
            If Directory.Exists("C:\Windows\Microsoft.NET\Framework\") Then
                If Not Directory.Exists("C:\Windows\Microsoft.NET\Framework\v4.0.30319\Temporary ASP.NET Files") Then
                    Directory.CreateDirectory("C:\Windows\Microsoft.NET\Framework\v4.0.30319\Temporary ASP.NET Files")
                End If
            End If
        Catch ex As Exception
            Globals.LogWarning("Fabrikam MICAS Agent Service was unable to verify/create the ASP.NET temp files folder 'C:\Windows\Microsoft.NET\Framework\v4.0.30319\Temporary ASP.NET Files'.  Please create this folder manually.")
        End Try
    End Sub

    Sub StartHttpListener()

        Dim arrPrefixes() As String = {"http://+:" & Port.ToString & "/"}
        ' Detaching first keeps the old controller from calling back into this service. Errors are
        ' ignored, so a new controller is always built afterwards.
        If Not mobjController Is Nothing Then
            Try
                RemoveHandler mobjController.Stopped, AddressOf RestartHttpListener
                RemoveHandler mobjController.RegistrationComplete, AddressOf Restart
                RemoveHandler mobjController.StartDiscovery, AddressOf StartDiscovery
                RemoveHandler mobjController.RegisterAll, AddressOf RegisterAll
                RemoveHandler mobjController.TakeControlAll, AddressOf TakeControlAll
                RemoveHandler mobjController.CheckDeviceRegistrations, AddressOf CheckDeviceRegistrations
                RemoveHandler mobjController.CheckUpgrade, AddressOf CheckUpgrade
                mobjController.Stop()
                mobjController = Nothing
            Catch ex As Exception

            End Try
        End If

        ' The seven handlers added here must match the seven removed above; otherwise a replaced
        ' controller keeps calling in, or a new one goes unheard.
        mobjController = New HttpListenerController(arrPrefixes, mstrVirtualdir, mstrPhysicalDir)
        AddHandler mobjController.Stopped, AddressOf RestartHttpListener
        AddHandler mobjController.RegistrationComplete, AddressOf Restart
        AddHandler mobjController.StartDiscovery, AddressOf StartDiscovery
        AddHandler mobjController.RegisterAll, AddressOf RegisterAll
        AddHandler mobjController.TakeControlAll, AddressOf TakeControlAll
        AddHandler mobjController.CheckDeviceRegistrations, AddressOf CheckDeviceRegistrations
        AddHandler mobjController.CheckUpgrade, AddressOf CheckUpgrade
        mobjController.Start()

        Globals.LogInformation("Fabrikam MICAS Agent Service started.  " & String.Format("Listening on {0}", arrPrefixes(0)))
    End Sub

    ''' <summary>
    ''' Starts ExecuteCheckDeviceRegistrations on a new thread, passing the flag as the thread
    ''' argument, unless the previous check thread is still Running.
    ''' </summary>
    Public Sub CheckDeviceRegistrations(ByVal OverrideVersionCheck As Boolean)

        If mobjCheckRegistrationsThread Is Nothing OrElse mobjCheckRegistrationsThread.ThreadState <> System.Threading.ThreadState.Running Then
            mobjCheckRegistrationsThread = New Thread(AddressOf ExecuteCheckDeviceRegistrations)
            mobjCheckRegistrationsThread.Start(OverrideVersionCheck)
        End If
    End Sub

    ''' <summary>
    ''' When GetMfpHelperSettings reports that the URLs were defaulted, the two server URLs it
    ''' returned are written back through UpdateServerUrlSettings.
    ''' </summary>
    Sub CheckMfpHelperSettings()
        Dim objMfpHelperSettings As MfpHelperSettings
        Dim objSqlCeProvider As New SqlCeProvider

        objMfpHelperSettings = objSqlCeProvider.GetMfpHelperSettings()
        If objMfpHelperSettings.UrlWasDefaulted Then
            objSqlCeProvider.UpdateServerUrlSettings(objMfpHelperSettings.AgentServicesURL, objMfpHelperSettings.RenlaNiaURL)
        End If
        objSqlCeProvider = Nothing
    End Sub

    ''' <summary>
    ''' The thread body, where obj carries the override flag. Without the override, the check runs
    ''' only when the stored VerifyRegistrationVersion string sorts below the running version's
    ''' string. The running version is saved first, so later starts of the same version skip the
    ''' check.
    ''' </summary>
    Public Sub ExecuteCheckDeviceRegistrations(ByVal obj As Object)

        Dim objMfpHelperSettings As MfpHelperSettings
        Dim objSqlCeProvider As New SqlCeProvider
        Dim objVerifyRegistrationVersion As New Version
        Dim objMfpDevices As MfpDeviceList
        Dim blnDoCheckRegistration As Boolean
        Dim blnOverrideVersionCheck As Boolean

        blnOverrideVersionCheck = Convert.ToBoolean(obj)
        blnDoCheckRegistration = False

        objMfpHelperSettings = objSqlCeProvider.GetMfpHelperSettings()
        objSqlCeProvider = Nothing

        Try

            If blnOverrideVersionCheck Then
                blnDoCheckRegistration = True
            Else
                Version.TryParse(objMfpHelperSettings.VerifyRegistrationVersion, objVerifyRegistrationVersion)
                ' Version.TryParse sets its result to Nothing on failure, so an empty Version is
                ' put in place before ToLongString is called on it.
                If objVerifyRegistrationVersion Is Nothing Then objVerifyRegistrationVersion = New Version
                If [Lib].Globals.ToLongString(objVerifyRegistrationVersion) < [Lib].Globals.ToLongString(My.Application.Info.Version) Then
                    objMfpHelperSettings.VerifyRegistrationVersion = [Lib].Globals.ToLongString(My.Application.Info.Version)
                    Dim objSql As New SqlCeProvider

                    objSql.SaveVerifyRegistrationVersion(My.Application.Info.Version)
                    objSql = Nothing

                    blnDoCheckRegistration = True
                End If
            End If

            If blnDoCheckRegistration Then
                Dim objSqlCeProvider2 As New SqlCeProvider

                ' Every device is listed, sorted by network address. Registered devices also get a
                ' remote registration check, and all devices get the local value check. A failure
                ' on one device is logged and the loop goes on.
                objMfpDevices = objSqlCeProvider2.ListMfpDevices(MfpDevice.RegistrationStates.All, MfpDevice.MfpDeviceSortOrders.NetworkAddress, False)
                objSqlCeProvider2 = Nothing

                For Each objMfpDevice As MfpDevice In objMfpDevices
                    Try
                        If objMfpDevice.RegistrationStatus = MfpDevice.RegistrationStates.Registered Then
                            OsaController.CheckRenlaNiaDeviceRegistration(objMfpDevice, objMfpHelperSettings)
                        End If
                        OsaController.CheckLocalDeviceValues(objMfpDevice, objMfpHelperSettings)
                    Catch ex As Exception
                        Globals.LogException(ex)
                    End Try
                Next
            End If
        Catch ex As Exception
            Globals.LogException(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Uses the running SNMP engine when there is one. Otherwise, for an unregistered agent only, a
    ''' temporary engine runs the discovery. If the agent is registered but the engine field is
    ''' Nothing, nothing happens.
    ''' </summary>
    Public Sub StartDiscovery()
        If mobjSNMPQueryEngine IsNot Nothing Then
            mobjSNMPQueryEngine.StartDiscovery()
        Else
            'Presumably the snmp query engine is disabled because the agent is not registered, start a new one that will run briefly and then exit.
            If Not OsaController.IsAgentRegistered() Then
                Dim objDeviceQueryEngine As New DeviceQueryEngine

                objDeviceQueryEngine.StartDiscovery()
                objDeviceQueryEngine = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Forces an immediate update check, but only once the update controller exists, that is, after
    ''' the device workers have started.
    ''' </summary>
    Public Sub CheckUpgrade()

        Try
            If mobjAutomaticUpdateCheck IsNot Nothing Then
                mobjAutomaticUpdateCheck.CheckNow(True)
            End If
        Catch ex As Exception
            Globals.LogException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns at once, running the work on a new thread so the controller's event call is not held
    ''' up while devices register.
    ''' </summary>
    Public Sub RegisterAll()
        Dim objThread As New Thread(AddressOf RegisterAllThread)

        objThread.Start()
        objThread = Nothing
    End Sub

    ''' <summary>
    ''' Registers every device in the Detected state. Per-device errors are logged, while a failure
    ''' to read the list is discarded without logging.
    ''' </summary>
    Public Sub RegisterAllThread()

        Try
            Dim objSqlCeProvider As New SqlCeProvider
            Dim objMfpDevices As MfpDeviceList = objSqlCeProvider.ListMfpDevices(MfpDevice.RegistrationStates.Detected)

            For Each objMfpDevice As MfpDevice In objMfpDevices
                If objMfpDevice IsNot Nothing Then
                    Try
                        Dim objOsaController As New OsaController

                        objOsaController.RegisterRenlaNiaDevice(objMfpDevice, True)
                        objOsaController = Nothing
                    Catch ex As Exception
                        Globals.LogException(ex)
                    End Try
                End If
            Next

            objSqlCeProvider = Nothing

        Catch ex As Exception

        End Try

    End Sub

    Public Sub TakeControlAll()
        Dim objThread As New Thread(AddressOf TakeControlAllThread)

        objThread.Start()
        objThread = Nothing
    End Sub

    ''' <summary>
    ''' Any failure to read the device list is discarded by the outer Catch, so nothing is logged in
    ''' that case.
    ''' </summary>
    Public Sub TakeControlAllThread()

        Try
            Dim objSqlCeProvider As New SqlCeProvider
            ' This uses the same RegisterRenlaNiaDevice call as RegisterAllThread; only the queue
            ' state selected differs.
            Dim objMfpDevices As MfpDeviceList = objSqlCeProvider.ListMfpDevices(MfpDevice.RegistrationStates.HandledByOtherAgent)

            For Each objMfpDevice As MfpDevice In objMfpDevices
                If objMfpDevice IsNot Nothing Then
                    Try
                        Dim objOsaController As New OsaController

                        objOsaController.RegisterRenlaNiaDevice(objMfpDevice, True)
                        objOsaController = Nothing
                    Catch ex As Exception
                        Globals.LogException(ex)
                    End Try
                End If
            Next

            objSqlCeProvider = Nothing

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The handler for the controller's Stopped event. With Terminate False and no shutdown in
    ''' progress, the listener is rebuilt; with Terminate True, the whole service stops; with False
    ''' during shutdown, nothing happens.
    ''' </summary>
    Sub RestartHttpListener(ByVal Terminate As Boolean, ByVal Reason As String)

        If Not mblnIsStopping And Not Terminate Then
            Globals.LogInformation("Restarting Fabrikam MICAS Agent Service listener because a HttpListener controller failure [" & Reason & "] was detected.")
            StartHttpListener()
        End If

        If Terminate Then
            Me.Stop()
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' The handler for RegistrationComplete. It stops each device worker and then creates fresh
    ''' ones, so a newly registered agent gets them without a service restart.
    ''' </summary>
    Public Sub Restart()
        Try
            ' Stop server processes
            mobjServiceCheckTimer.Enabled = False
            StopDeviceDetectListener()
            StopPrintQueueListener()
            StopSNMPQueryEngine()
            StopComputerListener()
            StopUpdateVersionListener()
            StopFirmwareUpgradeQueue()
            StopDeviceSubscriptionHandler()
            StopAutomaticDeviceRegistration()

            ' Restart server processes
            StartDeviceDetectListener()
            StartPrintQueueListener()
            StartSNMPQueryEngine()
            StartComputerListener()
            StartUpdateVersionListener()
            StartFirmwareUpgradeQueue()
            StartDeviceSubscriptionHandler()
            StartAutomaticDeviceRegistration()
            ' The handler is added again because Start created a new computer listener instance.
            AddHandler mobjSSDPServer.OnPacket, AddressOf mobjComputerListener.OnSSDPPacket
            ' Restart the status check timer, leave it running.
        Catch ex As Exception
            Globals.LogException(ex)
        Finally
            ' Runs even when a step above threw, so the health check always resumes, now at
            ' 10-second intervals.
            mobjServiceCheckTimer.Interval = 10000.0
            mobjServiceCheckTimer.Start()
        End Try
    End Sub

    ''' <summary>
    ''' The timer handler. It returns without re-arming during shutdown, which ends the checks.
    ''' </summary>
    Sub CheckHttpServiceListener(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs)
        If mblnIsStopping Then Exit Sub

        Try
            ' A dead controller is stopped, with errors logged, and StartHttpListener runs in the
            ' Finally block, so a new controller is built even when Stop throws.
            If Not mobjController.IsAlive() Then
                Try
                    Try
                        mobjController.Stop()
                    Catch ex As Exception
                        Globals.LogException(ex)
                    End Try
                Finally
                    StartHttpListener()
                End Try

            End If
        Catch ex As Exception
            Globals.LogException(ex)
        Finally
            mobjServiceCheckTimer.Interval = 10000.0
            mobjServiceCheckTimer.Start()
        End Try

    End Sub

    ''' <summary>
    ''' Each Start method puts a new instance in its field, replacing any earlier one, while the
    ''' matching Stop calls Stop but leaves the field set. That is why Restart runs all the Stops
    ''' before the Starts.
    ''' </summary>
    Sub StartComputerListener()
        mobjComputerListener = New ComputerListener()
        mobjComputerListener.Start()
    End Sub

    ''' <summary>
    ''' Unlike the other Stop methods, this one has no Try, so an exception here reaches the caller;
    ''' in Restart, that skips the remaining steps and goes to the Catch.
    ''' </summary>
    Sub StopComputerListener()
        If mobjComputerListener IsNot Nothing Then
            mobjComputerListener.Stop()
        End If
    End Sub

    Sub StartSNMPQueryEngine()
        mobjSNMPQueryEngine = New DeviceQueryEngine
        mobjSNMPQueryEngine.Start()
    End Sub

    Sub StopSNMPQueryEngine()

        ' The exception is swallowed so OnStop and Restart carry on through the rest of their stop
        ' sequence.
        Try
            If mobjSNMPQueryEngine IsNot Nothing Then
                mobjSNMPQueryEngine.Stop()
            End If

        Catch ex As Exception

        End Try
    End Sub

    Sub StartPrintQueueListener()
        mobjPrintQueueListener = New PrintQueueListener
        mobjPrintQueueListener.Start()
    End Sub

    Sub StopPrintQueueListener()

        Try
            If mobjPrintQueueListener IsNot Nothing Then
                mobjPrintQueueListener.Stop()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Sub StartSSDPServer()
        mobjSSDPServer = New SsdpServer
        ' The display name joins the application title and machine name, so title "Agent" on
        ' machine "PC1" gives "Agent on PC1". A fixed identifier string is passed with it.
        mobjSSDPServer.StartSSDP(My.Application.Info.Title & " on " & My.Computer.Name, "EF08B933-8BDF-4E4B-833C-AD6625D3573F")
    End Sub

    Sub StopSSDPServer()

        Try
            If mobjSSDPServer IsNot Nothing Then mobjSSDPServer.Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Loads every ".dll" in the assembly's folder, matching the extension case-insensitively, and
    ''' creates each non-abstract type that implements IMICASAgentService through its parameterless
    ''' constructor. A failing file, type or Start call is skipped without logging.
    ''' </summary>
    Sub StartAgentServices()
        Const FILE_EXT As String = ".dll"

        ' CodeBase is a file URI, and Uri.LocalPath turns it into a plain path that
        ' Path.GetDirectoryName can use.
        Dim strPath As String = Path.GetDirectoryName(New Uri(GetType(ServiceMain).Assembly.CodeBase).LocalPath)
        Dim arrFiles() As String = Directory.GetFiles(strPath)

        For Each strFile As String In arrFiles
            Try
                Select Case Path.GetExtension(strFile).ToLower
                    Case FILE_EXT
                        Dim objAssembly As Assembly = Assembly.LoadFrom(strFile)
                        For Each objType As Type In objAssembly.GetTypes
                            Try
                                If GetType(IMICASAgentService).IsAssignableFrom(objType) Then
                                    ' IsAssignableFrom is also True for the interface itself, but
                                    ' an interface counts as abstract, so this test excludes it.
                                    If Not objType.IsAbstract Then
                                        mobjAgentServices.Add(Activator.CreateInstance(objType))
                                    End If
                                End If
                            Catch ex As Exception
                                'Continue
                            End Try
                        Next
                End Select
            Catch ex As Exception
                'Continue
            End Try
        Next

        For Each objMicasAgentService As IMICASAgentService In mobjAgentServices
            Try
                objMicasAgentService.Start()
            Catch ex As Exception
                'Continue
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Stops each loaded service, ignoring failures. The list is not cleared afterwards.
    ''' </summary>
    Sub StopAgentServices()
        For Each objMicasAgentService As IMICASAgentService In mobjAgentServices
            Try
                objMicasAgentService.Stop()
            Catch ex As Exception
                'Continue
            End Try
        Next
    End Sub
    Sub StartDeviceDetectListener()
        mobjDeviceDetectListener = New DeviceDetectListener
        ' The handler is attached before Start, so devices reported once the listener runs reach
        ' DeviceAdded.
        AddHandler mobjDeviceDetectListener.DeviceAdded, AddressOf DeviceAdded
        mobjDeviceDetectListener.Start()
    End Sub

    Sub StopDeviceDetectListener()

        Try
            If mobjDeviceDetectListener IsNot Nothing Then
                RemoveHandler mobjDeviceDetectListener.DeviceAdded, AddressOf DeviceAdded
                mobjDeviceDetectListener.Stop()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Normalizes a detected device, registers it, passes it to the subscription processor and then
    ''' fetches its settings. Settings are fetched only when the device is not third-party and its
    ''' model is not one of the two listed.
    ''' </summary>
    Sub DeviceAdded(ByVal Device As DetectedDevice)

        Dim objOsaController As New OsaController
        Dim objMfpDevice As MfpDevice

        ' This runs before the "Unknown" substitutions, because afterwards the fields are no
        ' longer empty. A device with no manufacturer, model or serial gets a new GUID as its
        ' serial, giving it an identity of its own.
        If Device.Manufacturer = String.Empty AndAlso Device.Model = String.Empty Then
            If Device.Serial = String.Empty Then
                Device.Serial = Guid.NewGuid.ToString
            End If
        End If

        If Device.Manufacturer = String.Empty Then
            Device.Manufacturer = "Unknown"
        End If

        If Device.Model = String.Empty Then
            Device.Model = "Unknown"
        End If

        objMfpDevice = objOsaController.RegisterDevice(Device)

        mobjDeviceSubscriptionHandler.OnDeviceNotification(Device)

        If Not Device.IsThirdParty AndAlso Not [Lib].Globals.ValueIsAnyOf(Device.Model, {"DX-B351PL", "DX-B352P"}) Then
            objOsaController.GetDeviceSettings(objMfpDevice, True)
        End If

        objOsaController = Nothing
    End Sub


    Protected Overrides Sub OnStop()
        ' Set first, so a timer tick or a Stopped event raised while everything shuts down does
        ' not start a new listener.
        mblnIsStopping = True

        mobjServiceCheckTimer.Stop()
        StopSNMPQueryEngine()
        StopDeviceDetectListener()
        StopPrintQueueListener()
        StopSSDPServer()
        StopAgentServices()
        Try
            ' Errors from stopping the controller are ignored so the remaining Stop calls still
            ' run.
            mobjController.Stop()
        Catch ex As Exception

        End Try
        StopIPCService()
        StopComputerListener()
        StopFirmwareUpgradeQueue()
        StopUpdateVersionListener()
    End Sub

    Sub StartFirmwareUpgradeQueue()
        mobjFirmwareUpgrader = New FirmwareUpgrader
        mobjFirmwareUpgrader.Start()
    End Sub

    Sub StopFirmwareUpgradeQueue()

        Try
            If mobjFirmwareUpgrader IsNot Nothing Then
                mobjFirmwareUpgrader.Stop()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Sub StartUpdateVersionListener()
        mobjAutomaticUpdateCheck = New AutomaticUpdateController()
        mobjAutomaticUpdateCheck.Start()
    End Sub

    Sub StopUpdateVersionListener()

        Try
            If mobjAutomaticUpdateCheck IsNot Nothing Then
                mobjAutomaticUpdateCheck.Stop()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The IPC service starts in OnStart whether or not the agent is registered, and OnStop stops
    ''' it.
    ''' </summary>
    Sub StartIPCService()
        mobjIPCService = New IPCService
        mobjIPCService.Start()
    End Sub

    Sub StopIPCService()

        Try
            If mobjIPCService IsNot Nothing Then
                mobjIPCService.Stop()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Sub StartDeviceSubscriptionHandler()
        mobjDeviceSubscriptionHandler = New DeviceSubscriptionProcessor
        mobjDeviceSubscriptionHandler.Start()
    End Sub

    Sub StopDeviceSubscriptionHandler()

        Try
            If mobjDeviceSubscriptionHandler IsNot Nothing Then
                mobjDeviceSubscriptionHandler.Stop()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Sub StartAutomaticDeviceRegistration()
        mobjAutomaticDeviceRegistration = New AutomaticDeviceRegistration
        mobjAutomaticDeviceRegistration.Start()
    End Sub

    Sub StopAutomaticDeviceRegistration()

        Try
            If mobjAutomaticDeviceRegistration IsNot Nothing Then
                mobjAutomaticDeviceRegistration.Stop()
            End If
        Catch ex As Exception

        End Try
    End Sub

#Region "Component Designer generated code"

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New ServiceMain}

        ' ServiceBase.Run hands the service objects to the service control manager and blocks
        ' until they stop.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
        Me.ServiceName = "Fabrikam MICAS Agent Service"
    End Sub

#End Region

End Class
