Option Strict On
Option Explicit On


Namespace DashboardControls
Partial Public Class AlertsPanel

    '''<summary>
    '''pnlAlerts control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlAlerts As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''ctlIsLoaded control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlIsLoaded As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''ctlProgress control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlProgress As Global.System.Web.UI.UpdateProgress

    '''<summary>
    '''lnkSortByManufacturer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkSortByManufacturer As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkSortByModel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkSortByModel As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkSortBySerial control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkSortBySerial As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkSortByLocation control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkSortByLocation As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''ctlAlertsHeading control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlAlertsHeading As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''repDevices control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents repDevices As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''pnlAlertHistory control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlAlertHistory As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lnkCloseHistory control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkCloseHistory As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''ctlAlertHistoryTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlAlertHistoryTitle As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''pnlHistory control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlHistory As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''ctlHistoryPager control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlHistoryPager As Global.RenlaNia.MfpProxy.WebControls.PagerControl

    '''<summary>
    '''grdSNMPAlertsHistory control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents grdSNMPAlertsHistory As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''pnlUpdateFirmware control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlUpdateFirmware As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''updFirmware control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents updFirmware As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''UpdateProgress1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UpdateProgress1 As Global.System.Web.UI.UpdateProgress

    '''<summary>
    '''ctlFirmwareHeading control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlFirmwareHeading As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''ctlFirmwareID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlFirmwareID As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''ctlNewFirmwareVersion control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlNewFirmwareVersion As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''ctlFirmwareFilename control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlFirmwareFilename As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''ctlFirmwareRegistrationID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlFirmwareRegistrationID As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''lblCurrentVersionLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblCurrentVersionLabel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblCurrentVersion control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblCurrentVersion As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblNewFirmwareVersionLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblNewFirmwareVersionLabel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblNewFirmwareVersion control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblNewFirmwareVersion As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''pnlWarning control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlWarning As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''imgWarning control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgWarning As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''ctlWarningMessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlWarningMessage As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''pnlFirmwareDetails control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlFirmwareDetails As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblLastFirmwareMessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblLastFirmwareMessage As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ctlFirmwareDescription control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlFirmwareDescription As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''pnlUpdateResult control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlUpdateResult As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblUpdateResult control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblUpdateResult As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblScheduledDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblScheduledDate As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lstScheduledDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstScheduledDate As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lstScheduledTime control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstScheduledTime As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lnkStartFirmwareUpdate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkStartFirmwareUpdate As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkCloseFirmwareUpdate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkCloseFirmwareUpdate As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''ctlPager control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlPager As Global.RenlaNia.MfpProxy.WebControls.PagerControl
End Class
End Namespace
