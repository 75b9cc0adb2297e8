Option Strict On
Option Explicit On


Partial Public Class Upgrade

    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''ctlBanner control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlBanner As Global.RenlaNia.MfpProxy.Banner

    '''<summary>
    '''lblUpgradeHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblUpgradeHeader As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ctlInstalledComponentsLegend control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlInstalledComponentsLegend As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''ctlHeaderRow control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlHeaderRow As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''ctlNameHeading control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlNameHeading As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''ctlInstalledVersionHeading control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlInstalledVersionHeading As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''ctlNewVersionHeading control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlNewVersionHeading As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''ctlVersionStateHeading control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlVersionStateHeading As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''repPackages control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents repPackages As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''cmdOpenBrowseNewPluginsDialog control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cmdOpenBrowseNewPluginsDialog As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''cmdOpenManualUpgradeDialog control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cmdOpenManualUpgradeDialog As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''pnlWarningMessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlWarningMessage As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblUpgradeMessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblUpgradeMessage As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lnkReleaseNotes2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkReleaseNotes2 As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''lblUpgradeMessage2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblUpgradeMessage2 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblLog control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblLog As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''pnlPluginsPanel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlPluginsPanel As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''ctlInstallHeading control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlInstallHeading As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblNoNewPlugins control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblNoNewPlugins As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ctlPluginsHeaderRow control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlPluginsHeaderRow As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''ctlInstallPluginNameHeading control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlInstallPluginNameHeading As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''ctlInstallPluginVersionHeading control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlInstallPluginVersionHeading As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''repInstallPlugins control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents repInstallPlugins As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''lnkInstallPlugins1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkInstallPlugins1 As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkCancelInstall control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkCancelInstall As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''pnlManualUpdate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlManualUpdate As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''ctlUploadDialogHeading control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlUploadDialogHeading As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''ctlFile control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlFile As Global.System.Web.UI.HtmlControls.HtmlInputFile

    '''<summary>
    '''lblErrorMessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblErrorMessage As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblProgressMessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblProgressMessage As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''pnlProgressBar control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlProgressBar As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lblProgress control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblProgress As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lnkUpgradeLog control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkUpgradeLog As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''lnkManualUpgrade control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkManualUpgrade As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkManualUpgradeCancel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkManualUpgradeCancel As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkManualUpgradeClose control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkManualUpgradeClose As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''pnlChangeSettings control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlChangeSettings As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''ctlChangeSettingsHeading control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlChangeSettingsHeading As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''ctlChangeSettingsMessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlChangeSettingsMessage As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblAutomaticUpdateEnabled control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAutomaticUpdateEnabled As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''chkAutomaticUpdateEnabled control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkAutomaticUpdateEnabled As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''lnkApplySettings control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkApplySettings As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkChangeSettingsCancel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkChangeSettingsCancel As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''cmdRestart control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cmdRestart As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''lblUpdatesInfoCaption control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblUpdatesInfoCaption As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblUpdatesInfo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblUpdatesInfo As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lnkChangeSettings control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkChangeSettings As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lblMostRecentCheckCaption control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMostRecentCheckCaption As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblMostRecentCheck control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMostRecentCheck As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblInstalledUpdatesCaption control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblInstalledUpdatesCaption As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblInstalledUpdates control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblInstalledUpdates As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblNextScheduledDateCaption control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblNextScheduledDateCaption As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblNextScheduledDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblNextScheduledDate As Global.System.Web.UI.WebControls.Label
End Class
