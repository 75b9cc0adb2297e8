' Registers a Windows service with the installer framework and handles the install, uninstall and
' rollback events around it. The constructor adds a service installer and a LocalSystem process
' installer to the Installers collection. BeforeInstall removes the service installer again if a
' service with the same name already answers a status query. After install, firewall open-port
' entries and an HTTP URL reservation are added and the service is started. Before uninstall or
' rollback the service is stopped, and after uninstall the install folder, and optionally the
' shared data folder, are deleted.
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.IO
Imports System.Security.Permissions
Imports System.ServiceProcess

<RunInstaller(True)> _
Public Class ServiceInstaller
    Inherits Installer

    ''' <summary>
    ''' Nothing in this class assigns it; Dispose checks for Nothing before disposing it.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
    End Sub

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' The Installers collection must be filled here, before BeforeInstall runs, because
        ' BeforeInstall prunes it.
        ConfigureServiceInstaller()
    End Sub

#Region " SERVICE MANAGEMENT HELPERS "

    Private Sub ConfigureServiceInstaller()
        'Service Installer
        Dim ServiceInstaller1 As New ServiceProcess.ServiceInstaller
        With ServiceInstaller1
            'Service will run under system account
            .Description = "Sharp OSA3/MICAS Agent Service"
            .DisplayName = "Sharp MICAS Agent Service"
            .ServiceName = "Sharp MICAS Agent Service"
            ' The service control manager starts RpcSs first, and this service will not start if
            ' RpcSs cannot.
            .ServicesDependedOn = New String() {"RpcSs"}
            .StartType = ServiceProcess.ServiceStartMode.Automatic
            ' Together with Automatic, this makes the service start shortly after boot rather than
            ' among the first automatic services.
            .DelayedAutoStart = True
        End With
        'Add Installer to Installers Collection
        Me.Installers.Add(ServiceInstaller1)
        Dim ServiceProcessInstaller1 As New ServiceProcess.ServiceProcessInstaller
        With ServiceProcessInstaller1
            ' With LocalSystem, no user name or password is asked for during install.
            .Account = ServiceProcess.ServiceAccount.LocalSystem
        End With
        Me.Installers.Add(ServiceProcessInstaller1)
    End Sub

    ''' <summary>
    ''' Creating a ServiceController does not contact the service manager; reading Status does, and
    ''' it throws when no service has this name. Any exception, including access denied, yields
    ''' False.
    ''' </summary>
    Private Function IsServiceInstalled() As Boolean

        Try
            Dim sc As New ServiceProcess.ServiceController("Sharp MICAS Agent Service")
            Dim ServiceStatus As ServiceProcess.ServiceControllerStatus = sc.Status
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

#End Region

#Region " OBTAIN CONTEXT ELEVATION, IF POSSIBLE "

    <SecurityPermission(SecurityAction.Demand)>
    Private Sub ServiceInstaller_AfterInstall(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles Me.AfterInstall

        'Firewall configuration.
        Try
            ' Both steps share one Try, so a throw from CheckFirewall skips ConfigureService;
            ' either failure is only logged and install goes on.
            CheckFirewall()
            ConfigureService()
        Catch ex As Exception
            Console.WriteLine("Error configuring firewall rules.  " & ex.Message)
        End Try

        'Attempt to start the service.
        Try
            Dim sc As New ServiceProcess.ServiceController("Sharp MICAS Agent Service")
            ' Start throws if the service is already running, and StartPending is skipped so a
            ' second start request is not sent.
            If sc.Status <> ServiceProcess.ServiceControllerStatus.Running AndAlso sc.Status <> ServiceProcess.ServiceControllerStatus.StartPending Then
                sc.Start()
                ' A timeout after 45 seconds throws, but it is caught and logged, so a slow start
                ' does not fail the install.
                sc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Running, New TimeSpan(0, 0, 45))
            End If
        Catch ex As Exception
            Console.WriteLine("Error starting Sharp MICAS Agent Service.  " & ex.Message)
        End Try
    End Sub

    Private Sub ServiceInstaller_AfterUninstall(ByVal sender As Object, ByVal e As InstallEventArgs) Handles Me.AfterUninstall
        Dim InstallFolder As String
        Dim DeleteData As Boolean = False
        Dim UILevel As Integer = 5
        Try
            ' UILevel defaults to 5 when the parameter is absent; an unparsable value makes
            ' TryParse leave 0, which suppresses every message box below.
            If Context.Parameters("UILevel") IsNot Nothing Then Integer.TryParse(Context.Parameters("UILevel").ToString, UILevel)
            Try
                ' assemblypath points at the executable inside the bin folder, so two
                ' GetDirectoryName calls climb to the install root, e.g.
                ' C:\App\bin\RenlaNia.MICASAgent.exe gives C:\App.
                InstallFolder = Path.GetDirectoryName(Path.GetDirectoryName(Context.Parameters("assemblypath")))
            Catch ex As Exception
                ' Dialogs appear only when a user is present and UILevel is above 2, so silent
                ' uninstalls never block on a prompt.
                If Environment.UserInteractive AndAlso UILevel > 2 Then
                    MsgBox("MICAS Agent uninstaller encountered an error while collecting data to execute post-uninstall steps.  Uninstallation will continue, but some files may remain in the install folder after the uninstall operation has completed.", MsgBoxStyle.Exclamation, "MICAS Agent Uninstall")
                End If
                ' Without an install folder there is nothing to delete, so the handler ends here.
                Return
            End Try
            ' In silent or low-UILevel runs DeleteData stays False, so data files are kept by
            ' default.
            If Environment.UserInteractive AndAlso UILevel > 2 Then
                If MsgBox("Do you want to delete local MICAS Agent data files?  Click No if you are un-installing in order to re-install MICAS Agent, or if you want to retain the MICAS Agent database files for later use.", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "MICAS Agent Uninstaller") = MsgBoxResult.Yes Then
                    DeleteData = True
                End If
            End If
            ' The folder is removed only if the expected executable is found under its bin
            ' subfolder, so an unexpected assemblypath does not delete an unrelated folder.
            If File.Exists(Path.Combine(InstallFolder, "bin\RenlaNia.MICASAgent.exe")) Then DeleteFolder(InstallFolder)
            If DeleteData Then
                ' Common application data folder plus two fixed subfolder names.
                Dim DataFolder As String = Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Sharp"), "MICAS Agent")
                DeleteFolder(DataFolder)
                Try
                    ' DeleteFolder has already tried to remove this folder; this is a further
                    ' attempt, and its failure is ignored.
                    Directory.Delete(DataFolder)
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
            ' Errors are written to the console only; uninstall is not failed.
            Console.WriteLine("Error in AfterUnInstall:  " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Works depth first: each subfolder is emptied and removed, then this folder's files, then the
    ''' folder itself. Delete errors are swallowed, so a locked file leaves it and its parent
    ''' folders behind. GetDirectories and GetFiles throw if Path does not exist, and that exception
    ''' reaches the caller.
    ''' </summary>
    Private Sub DeleteFolder(ByVal Path As String)
        'Recursively remove all files and subfolders in this folder.
        For Each Subfolder As String In Directory.GetDirectories(Path)
            DeleteFolder(Subfolder)
        Next
        For Each File As String In Directory.GetFiles(Path)
            TryDeleteFile(File)
        Next
        Try
            Directory.Delete(Path)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ServiceInstaller_BeforeInstall(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles Me.BeforeInstall

        'Prevent multiple instances.
        If IsServiceInstalled() Then
            ' Runs backwards so a removal does not shift the indices still to be visited. Only the
            ' ServiceInstaller is removed; the process installer stays, so the existing service is
            ' not registered twice.
            For j = Installers.Count - 1 To 0 Step -1
                If TypeOf (Installers(j)) Is ServiceProcess.ServiceInstaller Then
                    Installers.Remove(Installers(j))
                End If
            Next j
        End If

    End Sub

    <SecurityPermission(SecurityAction.Demand)> _
    Private Sub ServiceInstaller_BeforeRollback(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles Me.BeforeRollback
        'Without a pause in upgrade scenarios, the installer sometimes attempts to restart the Agent before it is fully stopped.
        Try
            Dim sc As New ServiceProcess.ServiceController("Sharp MICAS Agent Service")
            ' Status is read fresh so a service that is already stopped is left alone.
            sc.Refresh()
            If sc.Status <> ServiceProcess.ServiceControllerStatus.Stopped Then
                sc.Stop()
                ' A timeout throws and is only logged, so rollback continues whether or not the
                ' service stopped.
                sc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped, New TimeSpan(0, 0, 45))
            End If
        Catch ex As Exception
            Console.WriteLine("Error stopping Sharp MICAS Agent Service for rollback.  " & ex.Message)
        End Try
    End Sub

    <SecurityPermission(SecurityAction.Demand)> _
    Private Sub ServiceInstaller_BeforeUninstall(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles Me.BeforeUninstall
        'Stop the service.
        Try
            Dim sc As New ServiceProcess.ServiceController("Sharp MICAS Agent Service")
            sc.Refresh()
            ' The service is stopped before the base uninstall deletes its registration. If no
            ' service has this name, reading Status throws and the error is only logged.
            If sc.Status <> ServiceProcess.ServiceControllerStatus.Stopped Then
                sc.Stop()
                sc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped, New TimeSpan(0, 0, 45))
            End If
        Catch ex As Exception
            Console.WriteLine("Error stopping Sharp MICAS Agent Service for uninstall.  " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Missing files are skipped and delete errors are swallowed, so a folder cleanup never stops
    ''' at one file.
    ''' </summary>
    Private Sub TryDeleteFile(ByVal File As String)
        'Note that this function assumes that the path provided is a fully specified path to the file.
        Try
            If IO.File.Exists(File) Then IO.File.Delete(File)
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        ' The BeforeInstall and AfterInstall handlers run inside this base call.
        MyBase.Install(stateSaver)
    End Sub

    Public Overrides Sub Uninstall(ByVal savedState As System.Collections.IDictionary)
        Try
            Dim sc As New ServiceProcess.ServiceController("Sharp MICAS Agent Service")
            sc.Refresh()
            Try
                ' Every exception from both attempts is swallowed, so Uninstall never reports a
                ' failure to its caller.
                MyBase.Uninstall(savedState)
            Catch ex As Exception
                'If this is a MSI prerequisite cleanup, attempt the uninstall a second time
                'without specifying a saved state. 
                Try
                    MyBase.Uninstall(Nothing)
                Catch ex2 As Exception
                End Try
            End Try
        Catch ex As Exception
        End Try

    End Sub

#End Region

#Region " FIREWALL CONFIGURATION "

    Private Sub ConfigureService()

        'Allow "everyone" access to the HTTP listener.
        Dim Args As String = String.Format("http add urlacl url={0} user=""{1}"" listen=yes", "http://+:" & DEFAULT_PORT & "/", "Everyone")
        Dim si As New ProcessStartInfo("netsh", Args)
        ' The runas verb takes effect only with UseShellExecute True and asks for elevation; the
        ' output of netsh is not captured.
        si.Verb = "runas"
        si.CreateNoWindow = True
        si.WindowStyle = ProcessWindowStyle.Hidden
        si.UseShellExecute = True
        Dim p As Process = Process.Start(si)
        ' Blocks until netsh finishes, so the reservation exists before AfterInstall starts the
        ' service.
        p.WaitForExit()

    End Sub

    Private Function GetFirewallManager() As NetFwTypeLib.INetFwMgr

        Dim t As Type
        ' The late-bound COM object is converted to INetFwMgr on return.
        t = Type.GetTypeFromCLSID(New Guid("{304CE942-6E39-40D8-943A-B913C40C9CD4}"))
        Dim o As Object = Activator.CreateInstance(t)
        Return o

    End Function

    Private Sub CheckFirewall()

        Dim FirewallManager As NetFwTypeLib.INetFwMgr = GetFirewallManager()
        ' Only the current profile's enabled flag is checked; when it is off, neither profile gets
        ' any entries.
        If FirewallManager.LocalPolicy.CurrentProfile.FirewallEnabled = False Then
            Console.WriteLine("Your Windows Firewall is disabled.  No firewall settings will be added automatically.")
        Else
            ' Each entry is written to the current profile and then to the domain profile. When
            ' the current profile is the domain profile, the second call finds the entries by name
            ' and only re-enables them.
            CreateOpenPort(FirewallManager, "Sharp OSA3/MICAS Agent Service (HTTP-In)", DEFAULT_PORT, True, False, FWProfiles.Current)
            CreateOpenPort(FirewallManager, "Sharp OSA3/MICAS Agent Service (mDNS)", 5353, False, True, FWProfiles.Current)
            CreateOpenPort(FirewallManager, "Sharp OSA3/MICAS Agent Service (SNMP)", 161, False, True, FWProfiles.Current)
            CreateOpenPort(FirewallManager, "Sharp OSA3/MICAS Agent Service (SNMP Trap)", 162, False, True, FWProfiles.Current)

            CreateOpenPort(FirewallManager, "Sharp OSA3/MICAS Agent Service (HTTP-In)", DEFAULT_PORT, True, False, FWProfiles.Domain)
            CreateOpenPort(FirewallManager, "Sharp OSA3/MICAS Agent Service (mDNS)", 5353, False, True, FWProfiles.Domain)
            CreateOpenPort(FirewallManager, "Sharp OSA3/MICAS Agent Service (SNMP)", 161, False, True, FWProfiles.Domain)
            CreateOpenPort(FirewallManager, "Sharp OSA3/MICAS Agent Service (SNMP Trap)", 162, False, True, FWProfiles.Domain)
        End If

    End Sub

    ''' <summary>
    ''' Only selects which profile CreateOpenPort edits; the values are not firewall API constants.
    ''' </summary>
    Private Enum FWProfiles As Integer
        Domain = 0
        Current = 1
    End Enum

    ''' <summary>
    ''' Names are matched case-insensitively by lowering both sides. A matching entry is re-enabled
    ''' with its port and protocol left unchanged, and a new entry is created only when none
    ''' matches.
    ''' </summary>
    Private Shared Sub CreateOpenPort(ByVal FirewallManager As NetFwTypeLib.INetFwMgr, _
                                      ByVal Name As String, ByVal Port As Integer, ByVal TCP As Boolean, ByVal UDP As Boolean, ByVal Profile As FWProfiles)

        'Check if a firewall rule with this name already exists and is enabled.
        Dim FWPort As NetFwTypeLib.INetFwOpenPort
        Dim FWProfile As NetFwTypeLib.INetFwProfile
        Dim exists As Boolean = False
        If Profile = FWProfiles.Current Then
            FWProfile = FirewallManager.LocalPolicy.CurrentProfile
        Else
            FWProfile = FirewallManager.LocalPolicy.GetProfileByType(NetFwTypeLib.NET_FW_PROFILE_TYPE_.NET_FW_PROFILE_DOMAIN)
        End If

        For Each objOpenPort As NetFwTypeLib.INetFwOpenPort In FWProfile.GloballyOpenPorts
            If objOpenPort.Name.ToLower = Name.ToLower Then
                objOpenPort.Enabled = True
                exists = True
            End If
        Next
        If Not exists Then
            'If not, add it.
            FWPort = System.Activator.CreateInstance(System.Type.GetTypeFromProgID("HNetCfg.FWOpenPort"))
            FWPort.Name = Name
            FWPort.Enabled = True
            FWPort.IpVersion = NetFwTypeLib.NET_FW_IP_VERSION_.NET_FW_IP_VERSION_ANY
            FWPort.Port = Port
            ' For example, the HTTP call passes TCP True and UDP False and gets a TCP-only entry;
            ' both True maps to any protocol.
            If TCP And UDP Then
                FWPort.Protocol = NetFwTypeLib.NET_FW_IP_PROTOCOL_.NET_FW_IP_PROTOCOL_ANY
            ElseIf TCP Then
                FWPort.Protocol = NetFwTypeLib.NET_FW_IP_PROTOCOL_.NET_FW_IP_PROTOCOL_TCP
            ElseIf UDP Then
                FWPort.Protocol = NetFwTypeLib.NET_FW_IP_PROTOCOL_.NET_FW_IP_PROTOCOL_UDP
            Else
                'Neither is specified.  Not acceptable.
                FWPort.Enabled = False
            End If
            ' NET_FW_SCOPE_ALL opens the port to any remote address, not just the local subnet.
            FWPort.Scope = NetFwTypeLib.NET_FW_SCOPE_.NET_FW_SCOPE_ALL
            FWProfile.GloballyOpenPorts.Add(FWPort)
        End If

    End Sub

#End Region

End Class
