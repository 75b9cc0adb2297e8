' Runs a repeating background check, on a shared one-shot timer, that reads the automatic update
' settings from the local database and, once the stored next date has passed, looks for newer
' agent install packages. TimerElapsed calls CheckAutomaticUpdateSettings, which decides whether
' CheckNow searches for packages. CheckNow then either starts one package install and returns, or
' reports agent settings and devices to the web service and stores a new scheduled date. The
' timer, stop flag and lock are Shared, so every instance drives the same schedule, and Stop
' expects Start to have created the timer first.
Imports System.Timers
Imports System.Reflection
Imports RenlaNia.MICASAgent.Lib.Data
Imports RenlaNia.MICASAgent.Lib.Models
Imports System.Configuration

Public Class AutomaticUpdateController
    ''' <summary>
    ''' Base delay and random spread, in minutes, used by SetNextScheduledDate when no config
    ''' override is set.
    ''' </summary>
    Private Const MINUTES_PER_3_DAYS = 4320
    Private Const MINUTES_PER_6_HOURS = 360

    ''' <summary>
    ''' Created once by Start and restarted by TimerElapsed after each run, because AutoReset is
    ''' off.
    ''' </summary>
    Private Shared mobjTimer As Timer
    ''' <summary>
    ''' Read and written only under mobjTimerLock, so a Stop cannot be undone by a restart from a
    ''' run already in progress.
    ''' </summary>
    Private Shared mblnStopped As Boolean
    Private Shared ReadOnly mobjTimerLock As New Object()

    ''' <summary>
    ''' Clears the stop flag, then creates and starts the timer only if none exists yet. After Stop,
    ''' a later Start clears the flag but does not restart the existing timer.
    ''' </summary>
    Public Sub Start()
        SyncLock mobjTimerLock
            mblnStopped = False
        End SyncLock

        If mobjTimer Is Nothing Then
            mobjTimer = New Timer()
            mobjTimer.AutoReset = False
            ' Interval is in milliseconds, so the first run comes ten minutes after Start, and
            ' each later run ten minutes after the previous one finishes.
            mobjTimer.Interval = 600000
            AddHandler mobjTimer.Elapsed, AddressOf TimerElapsed
            mobjTimer.Start()
        End If
    End Sub

    Public Sub [Stop]()
        SyncLock mobjTimerLock
            mblnStopped = True
            ' Stopping under the same lock used by the restart in TimerElapsed means a run
            ' finishing at the same moment sees the flag and leaves the timer stopped.
            mobjTimer.Stop()
        End SyncLock
    End Sub

    Public ReadOnly Property Timer As Timer
        Get
            ' Reading the property creates and starts the schedule if it is not running yet.
            If mobjTimer Is Nothing Then Start()
            Return mobjTimer
        End Get
    End Property

    Private Sub TimerElapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs)
        Try
            CheckAutomaticUpdateSettings()

        Catch ex As Exception
            LogException(ex)
        End Try

        ' Restarted whatever the outcome, unless Stop was called, because AutoReset is off.
        ' An exception is only logged and the schedule keeps running.
        SyncLock mobjTimerLock
            If Not mblnStopped Then mobjTimer.Start()
        End SyncLock
    End Sub

    ''' <summary>
    ''' If no settings row is stored, a default row is created and CheckNow(False) only stores a
    ''' first scheduled date without searching. If a row exists, a search runs only after
    ''' NextScheduledDate has passed.
    ''' </summary>
    Private Sub CheckAutomaticUpdateSettings()
        Dim settings As AutomaticUpdateSettings
        Dim prov As New SqlCeProvider()
        settings = prov.GetAutomaticUpdateSettings()

        ' The local variable stays Nothing after initialization, so the first-run branch below
        ' still applies on this pass.
        If settings Is Nothing Then
            prov.InitializeAutomaticUpdateSetting()
        End If

        prov = Nothing

        If settings Is Nothing Then
            CheckNow(False)

        ElseIf Now > settings.NextScheduledDate Then
            ' Unconfigured settings count as enabled: IsEnabled False with IsConfigured False
            ' still searches. Only configured-and-disabled settings skip the search, though the
            ' date is still pushed forward.
            CheckNow(settings.IsEnabled OrElse Not settings.IsConfigured)
        End If
    End Sub

    Public Sub CheckNow(ByVal DoUpgradeCheck As Boolean)
        If DoUpgradeCheck Then
            Dim packages As List(Of AgentAppInstallPackage)
            Dim util As New UpdateUtilities(Assembly.GetExecutingAssembly().CodeBase)
            packages = util.ListAvailableUpdatePackages()
            ' The installed framework release key is compared with each package's
            ' PrerequisiteNetFramework, so packages needing a newer framework are passed over.
            Dim netFramework As Integer = util.GetNetFrameworkReleaseKeyFromRegistry()
            util = Nothing

            For Each pkg As AgentAppInstallPackage In packages
                ' Only a package whose install version is newer than the plugin version is
                ' considered. The first one that also meets the framework check is installed.
                If pkg.AgentPlugin.Version < pkg.AgentInstallPackage.Version Then
                    If netFramework >= pkg.AgentInstallPackage.PrerequisiteNetFramework Then
                        RunUpgrade(pkg.AgentInstallPackage.ID, pkg.AgentInstallPackage.FileName)
                        ' Returning here skips ReportAgentSettings and SetNextScheduledDate, so
                        ' the stored date stays in the past and the next timer run checks again.
                        Return
                    End If
                End If
            Next

            ReportAgentSettings()
        End If

        SetNextScheduledDate()
    End Sub

    Private Sub RunUpgrade(ByVal PackageID As Guid, ByVal FileName As String)
        Dim upgradePath As String = IO.Path.Combine(IO.Path.GetDirectoryName(My.Application.Info.DirectoryPath), "upgrade")
        Dim upgradeFile As String = IO.Path.Combine(upgradePath, FileName)

        Dim util As New UpdateUtilities(Assembly.GetExecutingAssembly().CodeBase)
        util.DownloadAndInstallPackage(PackageID.ToString(), upgradePath, upgradeFile)
        util = Nothing
    End Sub

    ''' <summary>
    ''' Counts from midnight today, not from now. Random.Next excludes its upper bound, so with no
    ''' override the offset is 4320 to 4679 minutes. For example, 4500 gives today 00:00 plus 75
    ''' hours.
    ''' </summary>
    Private Sub SetNextScheduledDate()
        Dim nextdate As DateTime

        If OverrideMinutes = -1 Then
            nextdate = DateAdd(DateInterval.Minute, New Random().Next(MINUTES_PER_3_DAYS, MINUTES_PER_3_DAYS + MINUTES_PER_6_HOURS), Date.Today)

        Else
            ' An override of 30 gives today 00:30, which can already be past. The next timer run
            ' then checks again.
            nextdate = DateAdd(DateInterval.Minute, OverrideMinutes, Date.Today)
        End If

        Dim prov As New SqlCeProvider()
        prov.UpdateAutomaticUpdateSettings(nextdate)
        prov = Nothing
    End Sub

    ''' <summary>
    ''' Returns -1, meaning no override, when the UpgradeNextCheckMinutes app setting is missing or
    ''' not numeric.
    ''' </summary>
    Private ReadOnly Property OverrideMinutes As Integer
        Get
            Dim result As Integer = -1

            If IsNumeric(ConfigurationManager.AppSettings("UpgradeNextCheckMinutes")) Then
                result = Integer.Parse(ConfigurationManager.AppSettings("UpgradeNextCheckMinutes"))
            End If

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Reports the agent ID, the effective auto-update flag and its dates, plus devices detected
    ''' more than an hour ago that have a serial number. Dealership details are then refreshed.
    ''' Nothing is sent if either settings row is missing.
    ''' </summary>
    Public Shared Sub ReportAgentSettings()
        Dim retained As New List(Of Device)
        Dim prov As New SqlCeProvider()
        Dim MfpHelperSettings As MfpHelperSettings = prov.GetMfpHelperSettings()
        Dim AutomaticUpdateSettings As AutomaticUpdateSettings = prov.GetAutomaticUpdateSettings()
        Dim devices As MfpDeviceList = prov.ListMfpDevices(MfpDevice.RegistrationStates.Detected)
        prov = Nothing

        For Each dev As MfpDevice In devices
            If dev.DateAdded < Now.AddHours(-1) Then
                If dev.SerialNumber <> "" Then
                    retained.Add(CopyDeviceInfo(dev))
                End If
            End If
        Next

        If MfpHelperSettings IsNot Nothing AndAlso AutomaticUpdateSettings IsNot Nothing Then
            Dim svc As New Proxy.AgentServices()
            ' The enabled flag is computed the same way as in CheckAutomaticUpdateSettings:
            ' unconfigured counts as enabled.
            svc.ReportAgentSettings(MfpHelperSettings.MFPHelperID, Not AutomaticUpdateSettings.IsConfigured OrElse AutomaticUpdateSettings.IsEnabled, AutomaticUpdateSettings.LastUpdated, AutomaticUpdateSettings.NextScheduledDate, retained)
            RefreshAgentSettings(MfpHelperSettings)

            svc = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Any failure is logged and swallowed, so ReportAgentSettings carries on. The settings are
    ''' saved even when the service returns no agent.
    ''' </summary>
    Private Shared Sub RefreshAgentSettings(ByVal MfpHelperSettings As MfpHelperSettings)
        Dim agt As Agent = Nothing

        Try
            Dim svc As New Proxy.AgentServices()
            If MfpHelperSettings IsNot Nothing Then agt = svc.GetAgent(MfpHelperSettings.MFPHelperID, True)
            svc = Nothing

            If agt IsNot Nothing Then
                MfpHelperSettings.MFPHelperID = agt.ID

                If agt.Dealership IsNot Nothing Then
                    MfpHelperSettings.DealershipName = agt.Dealership.Name

                    If agt.Dealership.ImageUrl IsNot Nothing Then
                        ' A relative image path is made absolute with the server URL setting. For
                        ' example, /img/logo.png becomes the server URL followed by /img/logo.png.
                        ' Any other value is stored unchanged.
                        If agt.Dealership.ImageUrl.StartsWith("/") Then
                            MfpHelperSettings.DealershipImageUrl = GetRenlaNiaServerUrlSetting() & agt.Dealership.ImageUrl

                        Else
                            MfpHelperSettings.DealershipImageUrl = agt.Dealership.ImageUrl
                        End If
                    End If

                    MfpHelperSettings.DealershipWebsiteURL = agt.Dealership.WebsiteURL
                    MfpHelperSettings.DealershipEmail = agt.Dealership.Email
                    MfpHelperSettings.AgentAllowAutomaticRegistration = agt.Dealership.AgentAllowAutomaticRegistration
                End If
            End If

            Dim prov As New SqlCeProvider()
            prov.SaveMfpHelperSettings(MfpHelperSettings)
            prov = Nothing

        Catch ex As Exception
            LogException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the service-side Device from a local MfpDevice, copying manufacturer, model name,
    ''' serial number and network address.
    ''' </summary>
    Private Shared Function CopyDeviceInfo(ByVal Value As MfpDevice) As Device
        Dim dev As New Device()
        dev.Manufacturer = Value.Manufacturer
        dev.Model = New ProductModel()
        dev.Model.Name = Value.ModelName
        dev.SerialNumber = Value.SerialNumber
        dev.NetworkAddress = Value.NetworkAddress

        Return dev
    End Function
End Class
