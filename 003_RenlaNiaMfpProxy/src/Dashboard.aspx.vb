Imports System.Web.UI
Imports RenlaNia.MICASAgent.Lib.Data

''' <summary>
''' The dashboard page, which hosts the overview, alerts, meters and toner panels, and the
''' helpers they share.
''' </summary>
Public Class Dashboard
    Inherits PageBase

    ''' <summary>
    ''' What dashboard.Export.ashx exports; the panels link to it by number or by name.
    ''' </summary>
    Public Enum ExportType
        Meters = 0
        Toner = 1
        Summary = 3
    End Enum

    Protected WithEvents ctlOverviewPanel As DashboardControls.OverviewPanel
    Protected WithEvents ctlAlertsPanel As DashboardControls.AlertsPanel

    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        CheckPermission(AuthorizationRolePermission.PermissionTypes.View)
    End Sub

    ''' <summary>
    ''' The overview tells, once its data is in, whether the cloud has alerts on for this agent: the
    ''' alerts panel then loads by a postback to its update panel, or else is hidden.
    ''' </summary>
    Private Sub ctlOverviewPanel_EnableAlerts(ByVal Enable As Boolean) Handles ctlOverviewPanel.EnableAlerts
        Dim strScript As String = "jQuery('#ctlAlertsSection').hide();"
        If Enable Then strScript = "__doPostBack('" & ctlAlertsPanel.FindControl("pnlAlerts").ClientID & "', '');"
        ScriptManager.RegisterStartupScript(Me, GetType(Dashboard), "EnableAlerts", strScript, True)
    End Sub

    ''' <summary>
    ''' The address of the local device registered under the cloud's device ID: "USB" for a USB
    ''' device, "" when there is none.
    ''' </summary>
    Public Shared Function GetNetworkAddress(ByVal ID As Guid) As String
        Using objProvider As New SqlCeProvider
            Dim objDevice As MfpDevice = objProvider.GetMfpDeviceByRegistrationID(ID)
            If objDevice Is Nothing Then Return ""
            If objDevice.ConnectionType = MfpDevice.MfpConnectionTypes.USB Then Return "USB"
            Return objDevice.NetworkAddress
        End Using
    End Function

    ''' <summary>
    ''' When the device last reported, or Date.MinValue for never.
    ''' </summary>
    Public Shared Function GetLastReported(ByVal ID As Guid) As Date
        Using objProvider As New SqlCeProvider
            Dim objDevice As MfpDevice = objProvider.GetMfpDeviceByRegistrationID(ID)
            Return If(objDevice Is Nothing, Date.MinValue, objDevice.LastNotification)
        End Using
    End Function
End Class
