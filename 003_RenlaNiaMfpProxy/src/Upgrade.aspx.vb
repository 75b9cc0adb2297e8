Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Web.UI.WebControls

Imports SnmpSharpNet
Imports Newtonsoft.Json

Imports RenlaNia.MICASAgent.Lib
Imports Microsoft.Win32
Imports System.Reflection
Imports System.Security.Permissions
Imports System.Management
Imports System.Web.UI.HtmlControls

Partial Public Class Upgrade
    Inherits PageBase

    Private mobjMgmtScope As System.Management.ManagementScope

    Private mstrPluginKeyAssembly As String
    Private mstrPluginSchema As String
    Private mstrPluginFriendlyName As String

#Region "Constants and Member Variables"

    Private Const MICAS_AGENT_APP_NAME As String = "MICASAgent"
    Private Const DOWNLOAD_PACKAGE_LINK As String = "/DesktopModules/Evritia - RenlaNia - MICAS Agent Manager/downloadpackage.ashx"
    Private Const MANIFEST_FILE_NAME As String = "manifest.xml"
    Private Const PACKAGE_FILE_NAME As String = "package.xml"

#End Region 'Constants and Member Variables

#Region "Event Handlers"

    ''' <summary>
    ''' Load Event for Upgrade Page.  Check for upgrade to be completed.
    ''' </summary>
    ''' <param name="sender">Required Parameter</param>
    ''' <param name="e">Required Parameter</param>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The FullControl permission check runs first, ahead of the localization, file cleanup and
        ' status changes made by the rest of this handler.
        CheckPermission(Data.AuthorizationRolePermission.PermissionTypes.FullControl)
        Dim objIPCServiceClient As MICASAgent.Lib.IPCServiceProxy

        LocalizePage()
        ' Cleanup runs on every request, postbacks included, so the files and folders listed in
        ' Globals are deleted on each load; a failed delete only fills the warning label and never
        ' stops the page.
        Cleanup()

        'check if page is being reloaded; if it is, then we don't want to
        'try to update the page content
        If Not IsPostBack Then

            'check if this is the first time the upgrade is being run.
            If Request("progress") IsNot Nothing Then
                ' The progress query value picks the view: "1" reads the upgrade log for the
                ' completion marker, "2" shows the timeout message, and any other value lists
                ' packages like a first visit but without resetting the service status.
                If Request("progress").ToString() = "1" Then
                    LegacyShowProgress()
                ElseIf Request("progress").ToString() = "2" Then
                    ShowFail()
                Else
                    CheckForUpgrade()
                End If
            ElseIf Request("emulateupgrade") IsNot Nothing Then
                ' The emulateupgrade branch pushes 0 percent Upgrading to the service, and the
                ' emulatecomplete branch pushes 100 percent Complete. Neither binds the package
                ' list, so only the page's static parts are filled.
                objIPCServiceClient = New IPCServiceProxy()
                objIPCServiceClient.Service().SetCurrentState(0, Data.StatusData.StatusStates.Upgrading)
                objIPCServiceClient = Nothing
            ElseIf Request("emulatecomplete") IsNot Nothing Then
                objIPCServiceClient = New IPCServiceProxy()
                objIPCServiceClient.Service().SetCurrentState(100, Data.StatusData.StatusStates.Complete)
                objIPCServiceClient = Nothing
            Else
                ' A plain first visit overwrites whatever state the service holds with 0 percent
                ' NotUpgrading before the packages are listed, so an Upgrading state from an
                ' earlier attempt is replaced.
                objIPCServiceClient = New IPCServiceProxy()
                objIPCServiceClient.Service().SetCurrentState(0, Data.StatusData.StatusStates.NotUpgrading)
                objIPCServiceClient = Nothing
                CheckForUpgrade()
            End If

        End If
        ' Set after every branch and on postbacks too, so the message label always carries a red
        ' color attribute whichever view was chosen.
        lblUpgradeMessage.Attributes("color") = "red"
    End Sub

    ''' <summary>
    ''' Called from Page_Load before any branching, so controls are localized on postbacks as well.
    ''' cmdOpenBrowseNewPluginsDialog_Click localizes repInstallPlugins a second time after it
    ''' rebinds that repeater.
    ''' </summary>
    Public Sub LocalizePage()
        Localize(lblUpgradeHeader)

        Localize(ctlInstalledComponentsLegend)
        Localize(ctlNameHeading)
        Localize(ctlInstalledVersionHeading)
        Localize(ctlNewVersionHeading)
        Localize(ctlVersionStateHeading)
        Localize(repPackages)
        Localize(cmdOpenBrowseNewPluginsDialog)
        Localize(cmdOpenManualUpgradeDialog)
        Localize(ctlInstallHeading)
        Localize(lblNoNewPlugins)
        Localize(repInstallPlugins)
        Localize(ctlInstallPluginNameHeading)
        Localize(ctlInstallPluginVersionHeading)
        Localize(lnkCancelInstall)
        Localize(ctlUploadDialogHeading)
        Localize(lnkManualUpgrade)
        Localize(lnkManualUpgradeCancel)
        Localize(lnkManualUpgradeClose)
        Localize(lblMostRecentCheckCaption)
        Localize(lblInstalledUpdatesCaption)
        Localize(lblUpdatesInfoCaption)
        Localize(lblNextScheduledDateCaption)
        Localize(lnkChangeSettings)
        Localize(ctlChangeSettingsHeading)
        Localize(ctlChangeSettingsMessage)
        Localize(lblAutomaticUpdateEnabled)
        Localize(lnkApplySettings)
        Localize(lnkChangeSettingsCancel)

        Localize(lnkUpgradeLog)
    End Sub

#End Region 'Event Handlers

#Region "Display Methods"

    ''' <summary>
    ''' removes files marked to be deleted in mstrOldFiles from upgrade.zip
    ''' </summary>
    Public Sub Cleanup()

        ' Files are removed first and folders second. Each overload catches its own exception, so
        ' one failure does not stop the rest of the list. Each failure overwrites
        ' lblUpgradeMessage, so only the last failure's text is shown.
        For Each strOldFile As String In Globals.mstrOldFiles
            Cleanup(strOldFile)
        Next

        For Each strOldFolder As String In Globals.mstrOldFolders
            CleanupFolder(strOldFolder)
        Next

    End Sub

    ''' <summary>
    ''' removes the file identified by File
    ''' </summary>
    ''' <param name="File"></param>
    Public Sub Cleanup(ByVal File As String)

        Try
            ' The path is virtual and is resolved with MapPath. A file that does not exist is
            ' skipped without a message. On error the two secondary texts are cleared so
            ' Upgrade_PreRender hides them and shows only the error.
            If System.IO.File.Exists(MapPath(File)) Then
                System.IO.File.Delete(MapPath(File))
            End If
        Catch e As Exception
            lblUpgradeMessage.Text = String.Format(Localize("Error.Cleanup", "Unable to clean up {0} - {1}"), MapPath(File), e.ToString())
            lblUpgradeMessage2.Text = ""
            lnkReleaseNotes2.Text = ""
        End Try

    End Sub

    ''' <summary>
    ''' deletes the folder identified by Path
    ''' </summary>
    ''' <param name="Path"></param>
    Public Sub CleanupFolder(ByVal Path As String)

        Try
            If System.IO.Directory.Exists(MapPath(Path)) Then
                ' The recursive flag removes the folder's contents as well. Without it,
                ' Directory.Delete throws on a non-empty folder and the catch below reports it.
                System.IO.Directory.Delete(MapPath(Path), True)
            End If
        Catch e As Exception
            lblUpgradeMessage.Text = String.Format(Localize("Error.Cleanup", "Unable to clean up {0} - {1}"), MapPath(Path), e.ToString())
            lblUpgradeMessage2.Text = ""
            lnkReleaseNotes2.Text = ""
        End Try

    End Sub

    ''' <summary>
    ''' Shows the progress of the upgrade.  The message "Upgrade Complete" should
    ''' appear to indicate a successful upgrade.
    ''' </summary>
    Public Sub LegacyShowProgress()
        Dim LogText As String

        ' Upgrade_PreRender recomputes this visibility from the label texts, so the panel stays
        ' visible only if one of the messages below ends up non-empty.
        pnlWarningMessage.Visible = True

        'read the form from the upgrade log
        LogText = ""
        ' If the log file is absent, LogText stays empty. The "Upgrade Complete" search below then
        ' fails, and lblLog is rendered blank.
        If System.IO.File.Exists(MapPath("~\upgradelog.txt")) Then
            Dim objUpgradeLogReader As System.IO.StreamReader

            objUpgradeLogReader = System.IO.File.OpenText(MapPath("~\upgradelog.txt"))
            LogText = objUpgradeLogReader.ReadToEnd()
            objUpgradeLogReader.Close()
            objUpgradeLogReader = Nothing
        End If

        ' Success is detected by a case-sensitive substring search of the whole log. On success
        ' the running assembly's version is logged as the new version, and Cleanup runs again to
        ' remove files listed in Globals.
        If LogText.IndexOf("Upgrade Complete") >= 0 Then
            lblUpgradeMessage.Text = Localize("Message.UpgradeComplete", "The upgrade has completed.")
            lblUpgradeMessage2.Text = ""
            lnkReleaseNotes2.Text = ""
            Globals.LogInformation("Software upgrade completed successfully.  New version: " & My.Application.Info.Version.ToString() & "." & vbCrLf & vbCrLf & LogText)
            Cleanup()
        End If

        ' Only CRLF pairs become <br/> breaks. A log written with bare LF line endings is shown as
        ' a single run of text.
        lblLog.Text = LogText.Replace(vbCrLf, "<br/>")

    End Sub

    ''' <summary>
    ''' Reached when the query has progress=2. It reads the same log as LegacyShowProgress but
    ''' reports a timeout whatever the log contains. The log text is also written to the application
    ''' log with the current version.
    ''' </summary>
    Public Sub ShowFail()
        Dim LogText As String

        'read the form from the upgrade log
        LogText = ""
        If System.IO.File.Exists(MapPath("~\upgradelog.txt")) Then
            Dim objUpgradeLogReader As System.IO.StreamReader

            objUpgradeLogReader = System.IO.File.OpenText(MapPath("~\upgradelog.txt"))
            LogText = objUpgradeLogReader.ReadToEnd()
            objUpgradeLogReader.Close()
            objUpgradeLogReader = Nothing
        End If

        lblUpgradeMessage.Text = "The upgrade has timed out."
        lblUpgradeMessage2.Text = ""
        lnkReleaseNotes2.Text = ""

        lblLog.Text = LogText.Replace(vbCrLf, "<br/>")
        Globals.LogInformation("Software upgrade timed out.  New (current) version: " & My.Application.Info.Version.ToString() & "." & vbCrLf & vbCrLf & LogText)

    End Sub

    Private Sub Upgrade_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ' Visibility is derived from text here, so any handler hides a message simply by setting
        ' its text to empty. NoCache makes each reload or poll of this page fetch a fresh response
        ' instead of a cached status.
        lblUpgradeMessage.Visible = lblUpgradeMessage.Text <> String.Empty
        lblUpgradeMessage2.Visible = lblUpgradeMessage2.Text <> String.Empty
        lnkReleaseNotes2.Visible = lnkReleaseNotes2.Text <> String.Empty

        pnlWarningMessage.Visible = (lblUpgradeMessage.Text <> String.Empty OrElse lblUpgradeMessage2.Text <> String.Empty) OrElse lnkReleaseNotes2.Text <> String.Empty
        Response.Cache.SetCacheability(System.Web.HttpCacheability.NoCache)
    End Sub

    ''' <summary>
    ''' Fills the package table and the update-settings section. The .NET release key must be set
    ''' before repPackages.DataBind, because repPackages_ItemDataBound compares each package's
    ''' prerequisite against it.
    ''' </summary>
    Public Sub CheckForUpgrade()

        Try

            'Check if there's an upgrade available
            Dim ComponentVersions As List(Of Models.AgentAppInstallPackage)
            Dim objAutomaticUpdateSettings As Data.AutomaticUpdateSettings
            Dim objUpdateUtilities As New MICASAgent.Lib.UpdateUtilities(Assembly.GetExecutingAssembly().CodeBase)
            Dim objSqlCeProvider As Data.SqlCeProvider

            ComponentVersions = objUpdateUtilities.ListAvailableUpdatePackages()
            NetFrameworkReleaseKey = objUpdateUtilities.GetNetFrameworkReleaseKeyFromRegistry()
            ' Integer.MinValue marks a key that could not be read from the registry. In that case
            ' NetFrameworkVersion stays unset, and any package with a higher prerequisite is bound
            ' with the warning icon and no update link.
            If NetFrameworkReleaseKey <> Integer.MinValue Then
                NetFrameworkVersion = objUpdateUtilities.GetNetFrameworkVersionByReleaseKey(NetFrameworkReleaseKey)
            End If
            objUpdateUtilities = Nothing

            ' DataBind raises repPackages_ItemDataBound once for each package in the list. An
            ' empty list renders no rows.
            repPackages.DataSource = ComponentVersions
            repPackages.DataBind()

            ' SetUpdateInfoSection opens its own provider and reads the settings independently of
            ' the read just below.
            SetUpdateInfoSection()

            objSqlCeProvider = New Data.SqlCeProvider
            objAutomaticUpdateSettings = objSqlCeProvider.GetAutomaticUpdateSettings()
            ' Both a missing settings row and an unconfigured row default the checkbox to checked.
            ' This matches SetUpdateInfoSection, which shows unconfigured settings as automatic.
            If Not objAutomaticUpdateSettings Is Nothing Then
                If objAutomaticUpdateSettings.IsConfigured Then
                    chkAutomaticUpdateEnabled.Checked = objAutomaticUpdateSettings.IsEnabled
                Else
                    chkAutomaticUpdateEnabled.Checked = True
                End If
            Else
                'If entry does not exist then this is a new installation; default AutomaticUpdateEnabled to True.
                chkAutomaticUpdateEnabled.Checked = True
            End If

            objSqlCeProvider = Nothing

        Catch ex As Exception
            ' One catch covers the whole sequence. A failure after DataBind, such as reading the
            ' settings, leaves the table bound but reports that no upgrade information was
            ' available.
            lblUpgradeMessage.Text = String.Format(Localize("lblUpgradeMessage.Error", "No automatic upgrade information was available: ({0})"), ex.Message)
            lblUpgradeMessage2.Text = ""
            lnkReleaseNotes2.Text = ""
        End Try

    End Sub

    ''' <summary>
    ''' An auto property is not kept in ViewState. It is 0 on any request where CheckForUpgrade has
    ''' not run, for example on a postback.
    ''' </summary>
    Public Property NetFrameworkReleaseKey As Integer

    Public Property NetFrameworkVersion As String

    Public Function IsMfpHelper() As Boolean
        Dim shortpath As String

        ' Compares the lowercased file name of the hosting process's main module, so the match is
        ' case-insensitive but must be exact, extension included.
        shortpath = Process.GetCurrentProcess().MainModule.ModuleName.ToLower()
        Return shortpath = "renlania.micasagent.exe"

    End Function

    ''' <summary>
    ''' Both database reads complete and the provider is released before any control is touched.
    ''' Called from CheckForUpgrade and again from lnkApplySettings_Click after a save.
    ''' </summary>
    Public Sub SetUpdateInfoSection()

        Dim objAutomaticUpdateSettings As Data.AutomaticUpdateSettings = Nothing
        Dim objAppUpdateHistory As Data.AppUpdateHistory
        Dim objSqlCeProvider As New Data.SqlCeProvider

        'GET UPDATE INFO
        objAutomaticUpdateSettings = objSqlCeProvider.GetAutomaticUpdateSettings()
        objAppUpdateHistory = objSqlCeProvider.GetLatestAppUpdateHistory()
        objSqlCeProvider = Nothing

        'UPDATE UI
        If objAutomaticUpdateSettings IsNot Nothing Then

            'MOST RECENT CHECK
            If objAutomaticUpdateSettings.LastUpdated = DateTime.MinValue Then
                ' DateTime.MinValue is the marker for a check that has never run.
                lblMostRecentCheck.Text = Localize("lblMostRecentCheck.Never", "Never")
            Else
                lblMostRecentCheck.Text = String.Format(Localize("lblMostRecentCheck.Text", "{0}"), FormatDate(objAutomaticUpdateSettings.LastUpdated, True))
            End If

            'NEXT SCHEDULED DATE AND UPDATE INFO
            lblUpdatesInfo.Text = IIf(objAutomaticUpdateSettings.IsConfigured = False OrElse objAutomaticUpdateSettings.IsEnabled = True,
                Localize("lblUpdatesInfo.Auto", "Automatically"), Localize("lblUpdatesInfo.Manual", "Manually")).ToString()
            ' Same condition as the IIf above: unconfigured settings count as automatic. For
            ' example, IsConfigured False with IsEnabled False still shows "Automatically" and a
            ' next scheduled date.
            If objAutomaticUpdateSettings.IsConfigured = False OrElse objAutomaticUpdateSettings.IsEnabled = True Then

                'NEXT SCHEDULED DATE
                If objAutomaticUpdateSettings.NextScheduledDate > Date.MinValue Then
                    lblNextScheduledDate.Text = String.Format(Localize("lblNextScheduledDate.Text", "{0} at {1}"),
                    FormatDate(objAutomaticUpdateSettings.NextScheduledDate, False), objAutomaticUpdateSettings.NextScheduledDate.ToShortTimeString())
                Else
                    'If Timer is not Defined, Set Next Scheduled Time To 1 Minute From Now
                    Dim NextScheduledDateTime As DateTime = Now.AddMinutes(1)
                    lblNextScheduledDate.Text = String.Format(Localize("lblNextScheduledDate.Text", "{0} at {1}"),
                    FormatDate(NextScheduledDateTime, False), NextScheduledDateTime.ToShortTimeString())
                End If
                lblNextScheduledDate.Visible = True
                lblNextScheduledDateCaption.Visible = True
            Else
                lblNextScheduledDate.Visible = False
                lblNextScheduledDateCaption.Visible = False
            End If

        Else
            ' Without a settings row, updates are reported as manual and the next-date caption is
            ' hidden.
            lblMostRecentCheck.Text = Localize("lblMostRecentCheck.Never", "Never")
            lblUpdatesInfo.Text = Localize("lblUpdatesInfo.Manual", "Manually")
            lblNextScheduledDateCaption.Visible = False
        End If

        'SET INFO MESSAGE
        If objAppUpdateHistory IsNot Nothing Then
            'want to show a message after the app has been update and has been restarted
            lblInstalledUpdates.Text = String.Format(Localize("lblInstalledUpdates.Text", "{0} at {1}"),
                    FormatDate(objAppUpdateHistory.InstalledDate, False), objAppUpdateHistory.InstalledDate.ToShortTimeString())
        Else
            ' Only the latest history entry is read. Its installed date is shown as date plus
            ' short time, using the "{0} at {1}" format.
            lblInstalledUpdates.Text = Localize("lblInstalledUpdates.NotAvailable", "Not Available")
        End If

    End Sub

    ''' <summary>
    ''' Uses the current culture's short formats. For example, with IncludeTime True the result is
    ''' the short date, a space, then the short time. With IncludeTime False the result is the date
    ''' alone.
    ''' </summary>
    Private Function FormatDate(Value As Date, IncludeTime As Boolean) As String
        Dim strDate As String = Value.ToShortDateString()

        If IncludeTime = True Then
            strDate &= " " & Value.ToShortTimeString()
        End If
        Return strDate
    End Function

    ''' <summary>
    ''' Uses the same resource key as the completion message in LegacyShowProgress, with a different
    ''' fallback text.
    ''' </summary>
    Public Function MessageUpgradeComplete() As String
        Return Localize("Message.UpgradeComplete", "Upgrade Completed.")
    End Function

    ''' <summary>
    ''' Only data rows are handled; header, footer and separator rows fall through the Select. The
    ''' DataItem and FindControl results are assigned without casts.
    ''' </summary>
    Private Sub repPackages_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles repPackages.ItemDataBound

        Dim objInstallPackage As Models.AgentAppInstallPackage
        Dim lblName As Label
        Dim lblCurrentVersion As Label
        Dim lblLatestVersion As Label
        Dim lnkUpdate As LinkButton
        Dim lnkReleaseNotes As HyperLink
        Dim imgIsCurrent As Image
        Dim imgWarning As Image
        Dim lblMessage As Label

        Select Case e.Item.ItemType

            Case ListItemType.Item, ListItemType.AlternatingItem, ListItemType.SelectedItem, ListItemType.EditItem

                objInstallPackage = e.Item.DataItem

                lblName = e.Item.FindControl("lblName")
                lblCurrentVersion = e.Item.FindControl("lblCurrentVersion")
                lblLatestVersion = e.Item.FindControl("lblLatestVersion")
                lnkUpdate = e.Item.FindControl("lnkUpdate")
                lnkReleaseNotes = e.Item.FindControl("lnkReleaseNotes")
                imgIsCurrent = e.Item.FindControl("imgIsCurrent")
                imgWarning = e.Item.FindControl("imgWarning")
                lblMessage = e.Item.FindControl("lblMessage")

                ' A row with no plugin, or with an empty friendly name, gets a blank name label.
                If objInstallPackage.AgentPlugin IsNot Nothing AndAlso objInstallPackage.AgentPlugin.FriendlyName <> String.Empty Then
                    lblName.Text = objInstallPackage.AgentPlugin.FriendlyName
                Else
                    lblName.Text = ""
                End If

                Dim objSqlCeProvider As New Data.SqlCeProvider
                ' One provider is created per row to look up the app schema by the plugin's name.
                ' A missing schema counts as a normal component in the checks below.
                Dim objAppSchema As Data.AppSchema = objSqlCeProvider.GetAppSchemaByName(objInstallPackage.AgentPlugin.Name)
                objSqlCeProvider = Nothing

                'Group Model
                If objAppSchema IsNot Nothing AndAlso objAppSchema.KeyAssembly = String.Empty Then
                    lblCurrentVersion.Text = "-"
                    imgIsCurrent.Visible = True
                    imgWarning.Visible = False
                    lblLatestVersion.Text = "-"
                    lblLatestVersion.CssClass = ""
                Else
                    'If Current Version is Equal or Greater to the Latest Version
                    lblCurrentVersion.Text = Globals.ToShortString(objInstallPackage.AgentPlugin.Version)
                    ' Four outcomes. Current version at or above the package with the framework
                    ' met: check icon. Current at or above with the framework too low: warning and
                    ' the required-framework message. Older version with the framework met, for
                    ' example 3.2.1 against 3.4.0: latest version in bold with the update link.
                    ' Older version with the framework too low: warning and message only.
                    If objInstallPackage.AgentPlugin.Version >= objInstallPackage.AgentInstallPackage.Version Then
                        'MICAS Component Is Latest Minor Version; However, Issues May Remain With .NET Framework Version.
                        If NetFrameworkReleaseKey >= objInstallPackage.AgentInstallPackage.PrerequisiteNetFramework Then
                            imgIsCurrent.Visible = True
                            imgWarning.Visible = False
                            lblLatestVersion.Text = "-"
                            lblLatestVersion.CssClass = ""
                        Else
                            imgIsCurrent.Visible = False
                            imgWarning.Visible = True
                            lblLatestVersion.Text = "-"
                            lblLatestVersion.CssClass = ""
                            lblMessage.Visible = True
                            'Not Compiled To Latest .NET Framework Version; Issues Will Exist
                            lblMessage.Text = String.Format(Localize("Message.UpgradeNetFramework", "This component requires .NET Framework Version {0}."),
                                                            objInstallPackage.AgentInstallPackage.PrerequisiteNetFrameworkVersionString)
                        End If
                    Else
                        'If Current Version is Less than Latest Version
                        'MICAS Component Is Older Minor Version; Issues May Remain With .NET Framework Version.
                        If NetFrameworkReleaseKey >= objInstallPackage.AgentInstallPackage.PrerequisiteNetFramework Then
                            imgIsCurrent.Visible = False
                            imgWarning.Visible = False
                            lblLatestVersion.Text = objInstallPackage.AgentInstallPackage.VersionString
                            lblLatestVersion.CssClass = "BoldText"
                        Else
                            imgIsCurrent.Visible = False
                            imgWarning.Visible = True
                            lblMessage.Visible = True
                            'Not Compiled To Latest .NET Framework Version; Issues Will Exist
                            lblMessage.Text = String.Format(Localize("Message.UpgradeNetFramework", "This component requires .NET Framework Version {0}."),
                                                            objInstallPackage.AgentInstallPackage.PrerequisiteNetFrameworkVersionString)
                        End If
                    End If
                End If
                'VERSION IS ZERO = FILE IS NOT PRESENT; WHACK-A-MOLE
                If objInstallPackage.AgentPlugin.Version = New Version(0, 0, 0) Then
                    If objAppSchema Is Nothing OrElse objAppSchema.KeyAssembly <> String.Empty Then
                        lnkUpdate.Text = Localize("lnkUpdate.Repair", "Repair")
                        lblMessage.Visible = True
                        lblMessage.Text = Localize("Message.FileMissing", "File Missing")
                    End If
                End If
                ' The argument has the form "ID,FileName", for example "42,agent.zip".
                ' lnkUpdate_Click splits it on the comma into the package ID and the file name.
                lnkUpdate.CommandArgument = objInstallPackage.AgentInstallPackage.ID.ToString() & "," & objInstallPackage.AgentInstallPackage.FileName
                'THE CASE "RUN UPDATE" OR "REPAIR" LINK'S VISIBLE PROPERTY WILL BE SET ACCORDINGLY
                If objInstallPackage.AgentPlugin.Version < objInstallPackage.AgentInstallPackage.Version AndAlso _
                    (objAppSchema Is Nothing OrElse objAppSchema.KeyAssembly <> String.Empty) AndAlso _
                    NetFrameworkReleaseKey >= objInstallPackage.AgentInstallPackage.PrerequisiteNetFramework Then
                    lnkUpdate.Visible = True
                Else
                    lnkUpdate.Visible = False
                End If
                'SET RELEASE NOTES LINK PROPERTIES
                lnkReleaseNotes.NavigateUrl = Globals.GetRenlaNiaServerUrlSetting() & "/portals/0/MICAS_HELP/MICAS_ReleaseNotes/MICAS_Release_Notes.html"
                If objInstallPackage.AgentPlugin.Name = MICAS_AGENT_APP_NAME Then
                    lnkReleaseNotes.Visible = Not lnkReleaseNotes2.Visible
                Else
                    lnkReleaseNotes.Visible = False
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Fills each row of the install dialog. Each row's link carries the same "ID,FileName"
    ''' argument that lnkInstallPlugin_Click splits.
    ''' </summary>
    Private Sub repInstallPlugins_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles repInstallPlugins.ItemDataBound

        Dim objInstallPackage As Models.AgentAppInstallPackage
        Dim lblName As Label
        Dim lblVersion As Label
        Dim lnkInstallPlugin As LinkButton

        Select Case e.Item.ItemType

            Case ListItemType.Item, ListItemType.AlternatingItem, ListItemType.SelectedItem, ListItemType.EditItem

                objInstallPackage = e.Item.DataItem

                lblName = e.Item.FindControl("lblName")
                lblVersion = e.Item.FindControl("lblVersion")
                lnkInstallPlugin = e.Item.FindControl("lnkInstallPlugin")

                If objInstallPackage.AgentPlugin IsNot Nothing AndAlso objInstallPackage.AgentPlugin.FriendlyName <> String.Empty Then
                    lblName.Text = objInstallPackage.AgentPlugin.FriendlyName
                Else
                    lblName.Text = ""
                End If

                lblVersion.Text = objInstallPackage.AgentInstallPackage.VersionString
                lnkInstallPlugin.Text = Localize("lnkInstallPlugin.Text", "Install Plugin")
                lnkInstallPlugin.CommandArgument = objInstallPackage.AgentInstallPackage.ID.ToString() & "," & objInstallPackage.AgentInstallPackage.FileName

        End Select

    End Sub

    Public Sub lnkUpdate_Click(sender As Object, e As EventArgs)

        ' get the location of the upgrade file
        Dim arrCommandArgs As String() = DirectCast(sender, LinkButton).CommandArgument.Split(","c)
        ' For "42,agent.zip" the package is written to upgrade\agent.zip under the page's folder.
        ' The zip folder is the upgrade folder itself.
        Dim strDestPath As String = IO.Path.Combine(MapPath("upgrade"), arrCommandArgs(1))
        Dim UpdateMethod As Data.AppUpdateHistory.AppUpdateHistoryMethods = Data.AppUpdateHistory.AppUpdateHistoryMethods.Automatic
        Dim strZipFolder As String = MapPath("upgrade")
        Dim objIPCServiceClient As MICASAgent.Lib.IPCServiceProxy

        objIPCServiceClient = New IPCServiceProxy()
        ' The service is put into Upgrading before the download starts, and outside the Try.
        objIPCServiceClient.Service().SetCurrentState(0, Data.StatusData.StatusStates.Upgrading)
        objIPCServiceClient = Nothing
        ctlUploadDialogHeading.Text = Localize("ctlUploadDialogHeading.Upgrading", "Installing Upgrade")

        'download the file that needs to be updated
        Try
            Dim objUpdateUtilities As New MICASAgent.Lib.UpdateUtilities(Assembly.GetExecutingAssembly().CodeBase)
            objUpdateUtilities.DownloadAndInstallPackage(arrCommandArgs(0), strZipFolder, strDestPath, UpdateMethod)
            objUpdateUtilities = Nothing
        Catch ex As Exception
            lblUpgradeMessage.Text = String.Format(Localize("Error.DownloadFail", "Unable to download {0} - {1}"), arrCommandArgs(1), ex.ToString())
            lnkReleaseNotes2.Text = ""
            lblUpgradeMessage2.Text = ""
        End Try

        'reload page as progress
        Page.ClientScript.RegisterStartupScript(GetType(Upgrade), "checkupgradestatus", ClientID & "_CheckUpgradeStatus('" & Localize("Status.Installing", "Installing ...") & "');", True)

    End Sub

    Private Sub cmdOpenBrowseNewPluginsDialog_Click(sender As Object, e As EventArgs) Handles cmdOpenBrowseNewPluginsDialog.Click
        Dim objAgentPackages As New List(Of Models.AgentAppInstallPackage)
        ' Maps the operating system's bitness to the enum by name: a 64-bit OS parses "AMD64", any
        ' other parses "X86".
        Dim BitLevel As Models.AgentInstallPackage.Bitnesses = CInt([Enum].Parse(GetType(Models.AgentInstallPackage.Bitnesses), IIf(Environment.Is64BitOperatingSystem, "AMD64", "X86").ToString()))
        Dim objLocalAgentComponents As New List(Of Models.AgentPlugin)

        Dim objUpdateUtilities As New MICASAgent.Lib.UpdateUtilities(Assembly.GetExecutingAssembly().CodeBase)
        objLocalAgentComponents = objUpdateUtilities.ListLocallyInstalledPlugins()
        objAgentPackages = objUpdateUtilities.ListAvailableInstallPackages()
        objUpdateUtilities = Nothing

        Localize(repInstallPlugins)
        ' An empty package list hides the repeater and shows lblNoNewPlugins instead. The dialog
        ' is then opened on the client through the panel's ClientID selector.
        repInstallPlugins.DataSource = objAgentPackages
        repInstallPlugins.DataBind()
        lblNoNewPlugins.Visible = objAgentPackages.Count() = 0
        repInstallPlugins.Visible = objAgentPackages.Count() > 0
        Page.ClientScript.RegisterStartupScript(GetType(Upgrade), "openinstalldialog", ClientID & "_OpenDialog('#" & pnlPluginsPanel.ClientID & "');", True)

    End Sub

    ''' <summary>
    ''' Unlike lnkUpdate_Click, the status change and the startup script are inside the Try. A
    ''' failure therefore shows an error and registers no install script.
    ''' </summary>
    Protected Sub lnkInstallPlugin_Click(sender As Object, e As EventArgs)

        ' get the location of the upgrade file
        Dim arrCommandArgs As String() = DirectCast(sender, LinkButton).CommandArgument.Split(","c)
        Dim strDestPath As String = IO.Path.Combine(MapPath("upgrade"), arrCommandArgs(1))
        Dim strZipFolder As String = MapPath("upgrade")
        Dim UpdateMethod As Data.AppUpdateHistory.AppUpdateHistoryMethods = Data.AppUpdateHistory.AppUpdateHistoryMethods.Automatic
        Dim objIPCServiceClient As MICASAgent.Lib.IPCServiceProxy

        'download the file that needs to be updated
        Try
            objIPCServiceClient = New IPCServiceProxy()
            objIPCServiceClient.Service().SetCurrentState(0, Data.StatusData.StatusStates.Upgrading)
            objIPCServiceClient = Nothing
            ctlUploadDialogHeading.Text = Localize("ctlUploadDialogHeading.Installing", "Installing Plug-in")

            Dim objUpdateUtilities As New MICASAgent.Lib.UpdateUtilities(Assembly.GetExecutingAssembly().CodeBase)
            objUpdateUtilities.DownloadAndInstallPackage(arrCommandArgs(0), strZipFolder, strDestPath, UpdateMethod)
            objUpdateUtilities = Nothing

            'make sure that we reload the upgrade page automatically with the status communicated to the user.
            Page.ClientScript.RegisterStartupScript(GetType(Upgrade), "installplugins", ClientID & "_InstallPlugins('" & Localize("Status.InstallPlugins", "Installing Plug-ins") & "');", True)
        Catch ex As Exception
            ' An empty file name part selects the server-connection message instead of the
            ' download message.
            If arrCommandArgs(1) <> String.Empty Then
                lblUpgradeMessage.Text = String.Format(Localize("Error.DownloadFail", "Unable to download {0} - {1}"), arrCommandArgs(1), ex.ToString())
            Else
                lblUpgradeMessage.Text = String.Format(Localize("Error.ServerConnect", "Connect to server error: {0}"), ex.ToString())
            End If
            lnkReleaseNotes2.Text = ""
            lblUpgradeMessage2.Text = ""
        End Try

    End Sub

    ''' <summary>
    ''' Downloads the upgrade package to the web server and prompts for updates
    ''' </summary>
    Public Sub UpgradePackage()

        ' The parameterless form takes the automatic path, downloading from the URL stored in
        ' ViewState.
        UpgradePackage(False)

    End Sub

    Function UpgradePackage(ByVal IsManualUpload As Boolean) As Boolean
        ' get the location of the upgrade location version file
        Dim UpgradeLocation As String = ViewState("UpgradeLocation").ToString()
        Dim strDestPath As String = IO.Path.Combine(MapPath("upgrade"), IO.Path.GetFileName(UpgradeLocation))
        Dim strZipFolder As String = MapPath("upgrade")
        Dim strInstallDLLPath As String = MapPath("Utilities")
        Dim strFileName As String = ctlFile.PostedFile.FileName
        Dim UpdateMethod As Data.AppUpdateHistory.AppUpdateHistoryMethods
        Dim bIsTestMode As Boolean = False
        Dim objIPCServiceClient As MICASAgent.Lib.IPCServiceProxy

        ' The upgrade folder is wiped and recreated on every call, before the upload is validated,
        ' so even a rejected upload clears earlier downloads.
        If System.IO.Directory.Exists(strZipFolder) Then
            System.IO.Directory.Delete(strZipFolder, True)
        End If
        System.IO.Directory.CreateDirectory(strZipFolder)

        'download the file that needs to be updated
        If (IsManualUpload = False) Then
            Dim objWebClient As System.Net.WebClient
            objWebClient = New WebClient()
            ' In the automatic path the file name comes from the URL. For example, a location
            ' ending in /pkg.zip is saved as upgrade\pkg.zip.
            objWebClient.DownloadFile(UpgradeLocation, strDestPath)

            objWebClient = Nothing

            UpdateMethod = Data.AppUpdateHistory.AppUpdateHistoryMethods.Automatic
        Else
            UpdateMethod = Data.AppUpdateHistory.AppUpdateHistoryMethods.ManualFileUpload
            If (strFileName <> String.Empty) Then
                ' Only the extension is checked here, case-insensitively. The archive's content is
                ' checked later, inside InstallPackage.
                If (System.IO.Path.GetExtension(strFileName).ToLower() = ".zip") Then
                    ctlFile.PostedFile.SaveAs(strDestPath)
                Else
                    lblUpgradeMessage.Text = Localize("Error.InvalidFileUpload", "Invalid file upload.  Please select an upgrade file (zip file) to install.")
                    lnkReleaseNotes2.Text = ""
                    lblUpgradeMessage2.Text = ""
                    pnlProgressBar.Visible = False
                    Return False
                End If
            Else
                lblUpgradeMessage.Text = Localize("Warning.SelectFile", "Please select an upgrade file to install.")
                lnkReleaseNotes2.Text = ""
                lblUpgradeMessage2.Text = ""
                Return False
            End If
        End If

        ctlUploadDialogHeading.Text = Localize("ctlUploadDialogHeading.Upgrading", "Installing Upgrade")
        ' After this, pressing Enter in the manual-update panel activates the cancel link instead
        ' of submitting the upgrade again.
        pnlManualUpdate.DefaultButton = "lnkManualUpgradeCancel"

        ' The service is set to Upgrading only once the file is in place. Both catch blocks below
        ' set it back to NotUpgrading.
        objIPCServiceClient = New IPCServiceProxy()
        objIPCServiceClient.Service().SetCurrentState(0, Data.StatusData.StatusStates.Upgrading)
        objIPCServiceClient = Nothing

        'send update status
        Try
            Dim objUpdateUtilities As New MICASAgent.Lib.UpdateUtilities(Assembly.GetExecutingAssembly().CodeBase)
            objUpdateUtilities.InstallPackage(strZipFolder, strDestPath, UpdateMethod, IO.Path.GetFileName(strFileName))
            objUpdateUtilities = Nothing

            pnlProgressBar.Visible = True
            Return True

        Catch xInvalidOperationException As System.InvalidOperationException
            ' An InvalidOperationException from InstallPackage is reported as a bad zip. Other
            ' exceptions show their HTML-encoded message. Both reopen the manual dialog on the
            ' client.
            lblErrorMessage.Text = Localize("Error.InvalidZipFile", "Invalid zip file.  Please upload a valid upgrade zip file to install.")
            Page.ClientScript.RegisterStartupScript(GetType(Upgrade), "displaymanualdialogerror", ClientID & "_DisplayManualDialogError('#" & pnlManualUpdate.ClientID & "');", True)

            'reset status
            Dim objIPCServices As New IPCServiceProxy()
            objIPCServices.Service().SetCurrentState(0, Data.StatusData.StatusStates.NotUpgrading)
            objIPCServices = Nothing
            pnlProgressBar.Visible = False

            Return False

        Catch ex As Exception
            ' Any other failure is shown in the same dialog, and the status is reset as well.
            lblErrorMessage.Text = Server.HtmlEncode(ex.Message)
            Page.ClientScript.RegisterStartupScript(GetType(Upgrade), "displaymanualdialogerror", ClientID & "_DisplayManualDialogError('#" & pnlManualUpdate.ClientID & "');", True)
            Dim objIPCServices As New IPCServiceProxy()
            objIPCServices.Service().SetCurrentState(0, Data.StatusData.StatusStates.NotUpgrading)
            objIPCServices = Nothing
            pnlProgressBar.Visible = False
            Return False
        End Try

    End Function

    Public Function StatusURL() As String
        ' Returns a fixed relative path.
        Return "/status"
    End Function

    Protected Sub lnkManualUpgrade_Click(sender As Object, e As EventArgs) Handles lnkManualUpgrade.Click

        'Get the file location
        If ctlFile.PostedFile.FileName <> String.Empty Then
            'LEGACY CARE FOR PRE 2021.1 LOGIC IN REPORTING.JS
            ViewState("UpgradeLocation") = "user upload"
            ' The random query value makes the browser fetch a fresh copy of the log instead of a
            ' cached one.
            lnkUpgradeLog.Visible = True
            lnkUpgradeLog.NavigateUrl = "~\upgradelog.txt?r=" & Guid.NewGuid().ToString()
            ' The status-polling script is registered only when UpgradePackage returns True. On
            ' failure, UpgradePackage has already set the error text.
            If UpgradePackage(True) Then
                Page.ClientScript.RegisterStartupScript(GetType(Upgrade), "checkupgradestatus", ClientID & "_CheckUpgradeStatus('" & Localize("Status.Installing", "Installing ...") & "');", True)
            End If
        Else
            lblErrorMessage.Text = Localize("Error.InvalidFileUpload", "Invalid file upload.  Please select an upgrade file (zip file) to install.")
            Page.ClientScript.RegisterStartupScript(GetType(Upgrade), "displaymanualdialogerror", ClientID & "_DisplayManualDialogError('#" & pnlManualUpdate.ClientID & "');", True)
        End If

    End Sub

    Private Sub lnkApplySettings_Click(sender As Object, e As EventArgs) Handles lnkApplySettings.Click
        Dim objSqlCeProvider As New Data.SqlCeProvider
        Dim objAutomaticUpdateSettings As Data.AutomaticUpdateSettings

        objAutomaticUpdateSettings = objSqlCeProvider.GetAutomaticUpdateSettings()
        ' The checkbox value is saved, then the info section is re-read from the database so the
        ' update mode and the next date reflect the new choice in the same response.
        objSqlCeProvider.SaveAutomaticUpdateSetting(chkAutomaticUpdateEnabled.Checked)

        'UPDATE UI
        SetUpdateInfoSection()

        objSqlCeProvider = Nothing
    End Sub


#End Region

End Class
