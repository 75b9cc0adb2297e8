Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports RenlaNia.MICASAgent.Lib.Data
Imports RenlaNia.MICASAgent.Lib.Models

''' <summary>
''' Lists the agent's packages on the server, downloads and unpacks a package into the upgrade
''' folder, records it in AppUpdateHistory and starts the upgrader, which copies the unpacked
''' files over the install root. CodeBase is that of an assembly in the install root's bin folder.
''' </summary>
Public Class UpdateUtilities
    Private Const UPGRADER_FILENAME As String = "RenlaNia.Upgrader.exe"
    Private Const NET_FRAMEWORK_KEY As String = "SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full"

    Private ReadOnly mstrBinFolder As String

    Public Sub New(CodeBase As String)
        mstrBinFolder = Path.GetDirectoryName(New Uri(CodeBase).LocalPath)
    End Sub

    Private ReadOnly Property RootFolder As String
        Get
            Return Path.GetDirectoryName(mstrBinFolder)
        End Get
    End Property

    Private Function GetSettings() As MfpHelperSettings
        Using objProvider As New SqlCeProvider
            Return objProvider.GetMfpHelperSettings()
        End Using
    End Function

    Private Shared ReadOnly Property Bitness As AgentInstallPackage.Bitnesses
        Get
            Return If(Environment.Is64BitOperatingSystem, AgentInstallPackage.Bitnesses.AMD64, AgentInstallPackage.Bitnesses.X86)
        End Get
    End Property

    Private Shared ReadOnly Property AgentVersion As String
        Get
            Return ToLongString(GetType(UpdateUtilities).Assembly.GetName().Version)
        End Get
    End Property

    ''' <summary>
    ''' The enabled apps of this install, each with the version of its key assembly in the bin
    ''' folder, or its schema version when that assembly isn't there.
    ''' </summary>
    Public Function ListLocallyInstalledPlugins() As List(Of AgentPlugin)
        Dim lstPlugins As New List(Of AgentPlugin)
        Dim lstApps As List(Of AppVersionInfo)

        Using objProvider As New SqlCeProvider
            lstApps = objProvider.ListAppVersionInfo(Apps.AgentAppStatus.Enabled)
        End Using

        For Each objApp As AppVersionInfo In lstApps
            Dim objPlugin As New AgentPlugin
            objPlugin.ID = objApp.App.ID
            objPlugin.Name = objApp.AppSchema.Name
            objPlugin.FriendlyName = If(objApp.App.FriendlyName, objApp.AppSchema.Name)
            objPlugin.Version = objApp.AppSchema.Version
            If Not String.IsNullOrEmpty(objApp.AppSchema.KeyAssembly) Then
                Dim strAssembly As String = Path.Combine(mstrBinFolder, objApp.AppSchema.KeyAssembly)
                If File.Exists(strAssembly) Then objPlugin.Version = Reflection.AssemblyName.GetAssemblyName(strAssembly).Version
            End If
            lstPlugins.Add(objPlugin)
        Next

        Return lstPlugins
    End Function

    ''' <summary>
    ''' Newer packages of the agent and of its installed plug-ins.
    ''' </summary>
    Public Function ListAvailableUpdatePackages() As List(Of AgentAppInstallPackage)
        Dim objProxy As New Proxy.AgentServices
        Return objProxy.ListAgentInstallPackageUpdates(GetSettings().MFPHelperID, AgentVersion, Bitness, ListLocallyInstalledPlugins())
    End Function

    ''' <summary>
    ''' Plug-ins that can be installed on this agent and aren't yet.
    ''' </summary>
    Public Function ListAvailableInstallPackages() As List(Of AgentAppInstallPackage)
        Dim objProxy As New Proxy.AgentServices
        Return objProxy.ListAvailableInstallPackages(GetSettings().MFPHelperID, AgentVersion, Bitness, ListLocallyInstalledPlugins())
    End Function

    ''' <summary>The lowest release key of each .NET Framework version, as Microsoft documents them.</summary>
    Private Shared ReadOnly ReleaseKeys() As Integer = {533320, 528040, 461808, 461308, 460798, 394802, 394254, 393295, 379893, 378675, 378389}
    Private Shared ReadOnly ReleaseVersions() As String = {"4.8.1", "4.8", "4.7.2", "4.7.1", "4.7", "4.6.2", "4.6.1", "4.6", "4.5.2", "4.5.1", "4.5"}

    ''' <summary>
    ''' The .NET Framework 4.5+ release key, or Integer.MinValue where the machine records none. Mono
    ''' keeps no such key: there it is the release of the newest framework profile (a "4.8-api" folder
    ''' beside its runtime's) that the installation provides.
    ''' </summary>
    Public Function GetNetFrameworkReleaseKeyFromRegistry() As Integer
        Try
            Using objKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(NET_FRAMEWORK_KEY)
                If objKey IsNot Nothing AndAlso objKey.GetValue("Release") IsNot Nothing Then
                    Return CInt(objKey.GetValue("Release"))
                End If
            End Using
        Catch ex As Exception
            LogException(ex)
        End Try
        If Type.GetType("Mono.Runtime") IsNot Nothing Then
            Dim strMonoLib As String = Path.GetDirectoryName(Path.GetDirectoryName(GetType(Object).Assembly.Location))
            For intIndex As Integer = 0 To ReleaseKeys.Length - 1
                If Directory.Exists(Path.Combine(strMonoLib, ReleaseVersions(intIndex) & "-api")) Then Return ReleaseKeys(intIndex)
            Next
        End If
        Return Integer.MinValue
    End Function

    Public Function GetNetFrameworkVersionByReleaseKey(ReleaseKey As Integer) As String
        For intIndex As Integer = 0 To ReleaseKeys.Length - 1
            If ReleaseKey >= ReleaseKeys(intIndex) Then Return ReleaseVersions(intIndex)
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Downloads the package from the server into UpgradeFile, a file in UpgradePath, then
    ''' installs it from there.
    ''' </summary>
    Public Sub DownloadAndInstallPackage(PackageID As String, UpgradePath As String, UpgradeFile As String, Optional UpgradeClient As AppUpdateHistory.AppUpdateHistoryMethods = AppUpdateHistory.AppUpdateHistoryMethods.Automatic)
        Dim objProxy As New Proxy.AgentServices
        Dim objPackage As AgentAppInstallPackage = objProxy.GetAgentInstallPackage(GetSettings().MFPHelperID, New Guid(PackageID))

        If Directory.Exists(UpgradePath) Then Directory.Delete(UpgradePath, True)
        Directory.CreateDirectory(UpgradePath)
        Using objClient As New WebClient
            objClient.DownloadFile(New Uri(New Uri(GetRenlaNiaServerUrlSetting().TrimEnd("/"c) & "/"), objPackage.AgentInstallPackage.Path), UpgradeFile)
        End Using

        If objPackage.AgentPlugin IsNot Nothing AndAlso Not String.IsNullOrEmpty(objPackage.AgentPlugin.Name) Then
            Using objProvider As New SqlCeProvider
                objProvider.SaveApp(New Apps With {.AppName = objPackage.AgentPlugin.Name, .FriendlyName = objPackage.AgentPlugin.FriendlyName, .Status = Apps.AgentAppStatus.Enabled})
            End Using
        End If
        InstallPackage(UpgradePath, UpgradeFile, UpgradeClient, objPackage.AgentInstallPackage.FileName)
    End Sub

    ''' <summary>
    ''' Unpacks the package zip DestPath into ZipFolder, records the install as in progress and
    ''' starts the upgrader. A file that isn't a zip, or a zip without the install root's bin
    ''' folder, is refused with InvalidOperationException.
    ''' </summary>
    Public Sub InstallPackage(ZipFolder As String, DestPath As String, UpgradeClient As AppUpdateHistory.AppUpdateHistoryMethods, FileName As String)
        Try
            Using objZip As ZipArchive = ZipFile.OpenRead(DestPath)
                If Not objZip.Entries.Any(Function(e) e.FullName.Replace("\", "/").StartsWith("bin/", StringComparison.OrdinalIgnoreCase)) Then
                    Throw New InvalidOperationException("'" & FileName & "' is not an upgrade package: it holds no bin folder.")
                End If
                objZip.ExtractToDirectory(ZipFolder)
            End Using
        Catch ex As InvalidDataException
            Throw New InvalidOperationException("'" & FileName & "' is not a valid zip file.", ex)
        End Try
        File.Delete(DestPath)

        Dim objHistory As New AppUpdateHistory
        objHistory.ID = Guid.NewGuid()
        objHistory.Name = FileName
        objHistory.Status = AppUpdateHistory.AppUpdateHistoryStatus.InProgress
        objHistory.UpdateMethod = UpgradeClient
        objHistory.FileName = FileName
        Using objProvider As New SqlCeProvider
            objProvider.AddAppUpdateHistory(objHistory)
        End Using

        Dim objStart As New ProcessStartInfo(Path.Combine(mstrBinFolder, UPGRADER_FILENAME), "/s """ & ZipFolder & """ /t """ & RootFolder & """")
        objStart.UseShellExecute = False
        objStart.WorkingDirectory = mstrBinFolder
        Process.Start(objStart)
    End Sub

    Public Sub UpdateAppUpdateHistory(ID As Guid, Status As AppUpdateHistory.AppUpdateHistoryStatus)
        Using objProvider As New SqlCeProvider
            objProvider.UpdateAppUpdateHistory(ID, Status)
        End Using
    End Sub

    ''' <summary>
    ''' Reports a local update history entry to the server.
    ''' </summary>
    Public Sub SaveAgentUpdateHistory(History As AppUpdateHistory)
        Dim objSettings As MfpHelperSettings = GetSettings()
        Dim objHistory As New AgentAppUpdateHistory
        objHistory.ID = History.ID
        objHistory.MFPHelperID = objSettings.MFPHelperID
        objHistory.Bitness = Bitness
        objHistory.AppName = History.Name
        objHistory.AppVersion = AgentVersion
        objHistory.UpdateMethod = CType(History.UpdateMethod, AgentUpdateHistory.UpdateMethods)
        objHistory.FileName = History.FileName
        objHistory.InstallationDate = History.InstalledDate
        objHistory.Status = InstalledAgentUpgrade.AgentAppStatus.Enabled

        Dim objProxy As New Proxy.AgentServices
        objProxy.SaveAgentUpdateHistory(objSettings.MFPHelperID, objHistory)
    End Sub
End Class
