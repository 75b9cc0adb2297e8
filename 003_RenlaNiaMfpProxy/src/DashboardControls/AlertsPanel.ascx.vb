' Shows a paged, sortable list of devices with their current machine-state alerts, plus two modal
' dialogs: one for a device's SNMP alert history and one for scheduling a firmware update. Every
' data load first reads local settings through SqlCeProvider to get MFPHelperID, then calls the
' AgentServices proxy and binds the result to a repeater or grid inside an update panel. Sort
' column, sort direction and the device whose history is open are kept in ViewState between
' postbacks. The list and history panels reload when a client postback names their ClientID as
' __EventTarget. CheckUpdateQueue reads the local firmware update queue, both to decide whether a
' device may be offered an update and to show its status.
Imports RenlaNia.MfpProxy.WebControls
Imports System.Web.UI
Imports System.Web.UI.WebControls


Namespace DashboardControls
Public Class AlertsPanel
  Inherits UserControlBase


  ''' <summary>
  ''' The close links run client script that closes the dialog and returns false, so they never post
  ''' back. Localization runs on every request, but the schedule lists are filled only on first load
  ''' because their items persist in view state and would be duplicated on postback.
  ''' </summary>
  Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
    lnkCloseFirmwareUpdate.OnClientClick = "jQuery('#" & pnlUpdateFirmware.ClientID & "').modalDialog().close(); return false;"
    lnkCloseHistory.OnClientClick = "jQuery('#" & pnlAlertHistory.ClientID & "').modalDialog().close(); return false;"
    LocalizePage()
    If Not IsPostBack Then
      LoadLists()
    End If
  End Sub


#Region " Page Functions "

  Public Sub LocalizePage()
    ' Set before any Localize call so that every lookup below runs under this setting; the sort
    ' links use explicit resource keys with English defaults.
    LocalizationUseControlName = False
    lnkSortByManufacturer.Text = Localize("ManufacturerHeading", "Manufacturer")
    lnkSortByModel.Text = Localize("ProductModelHeading", "Product/Model")
    lnkSortBySerial.Text = Localize("SerialNumberHeading", "Serial Number")
    lnkSortByLocation.Text = Localize("LocationHeading", "Location")
    Localize(ctlAlertsHeading)
    Localize(repDevices)
    Localize(ctlAlertHistoryTitle)
    Localize(lnkCloseHistory)
    Localize(grdSNMPAlertsHistory)
    Localize(lblCurrentVersionLabel)
    Localize(lblNewFirmwareVersionLabel)
    Localize(ctlWarningMessage)
    Localize(lblScheduledDate)
    Localize(lnkStartFirmwareUpdate)
    Localize(lnkCloseFirmwareUpdate)
  End Sub

  ''' <summary>
  ''' The date list value is what lnkStartFirmwareUpdate_Click parses: the empty value of "Now"
  ''' means run immediately, and the others are short date strings. Offsets 2 to 7 are labelled by
  ''' weekday, so on a Monday X = 2 adds "Wednesday".
  ''' </summary>
  Public Sub LoadLists()
    lstScheduledDate.Items.Add(New ListItem("Now", ""))
    lstScheduledDate.Items.Add(New ListItem("Today", Now.Date.ToShortDateString))
    lstScheduledDate.Items.Add(New ListItem("Tomorrow", Now.Date.AddDays(1).ToShortDateString))
    For X As Integer = 2 To 7
      lstScheduledDate.Items.Add(New ListItem(Now.Date.AddDays(X).DayOfWeek.ToString, Now.Date.AddDays(X).ToShortDateString))
    Next
    ' Builds 96 time entries (24 hours × 4 quarter hours). Items get text only, so each value
    ' equals its text.
    For Hour As Integer = 0 To 23
      For Minutes As Integer = 0 To 45 Step 15
        If Hour = 0 Then
          ' In the custom format "00 AM" the zeros are digit placeholders and " AM" is literal
          ' text, so Minutes 15 gives "12:15 AM".
          lstScheduledTime.Items.Add(New ListItem("12:" & Minutes.ToString("00 AM")))
        Else
          ' Hours 1 to 23 keep their two-digit 24-hour value with an AM/PM suffix; Hour 13,
          ' Minutes 30 gives "13:30 PM".
          lstScheduledTime.Items.Add(New ListItem(Hour.ToString("00") & ":" & Minutes.ToString("00") & " " & IIf(Hour < 12, "AM", "PM").ToString))
        End If
      Next
    Next
  End Sub

  ''' <summary>
  ''' Reset sends the pager back to page 0 before the query; paging passes False to keep the pager's
  ''' current page. Sort column and direction come from the ViewState-backed properties.
  ''' </summary>
  Private Sub LoadData(ByVal Reset As Boolean)
    Dim Alerts As List(Of MICASAgent.Lib.Models.DeviceAlert)
    Dim Settings As MICASAgent.Lib.Data.MfpHelperSettings
    Dim objProvider As New MICASAgent.Lib.Data.SqlCeProvider
    Settings = objProvider.GetMfpHelperSettings()
    objProvider = Nothing
    If Reset Then ctlPager.CurrentPage = 0
    Dim objProxy As New MICASAgent.Lib.Proxy.AgentServices
    Alerts = objProxy.GetDashboardAlerts(Settings.MFPHelperID, ctlPager.CurrentPage, ctlPager.PageSize, SortOrder, Descending)
    objProxy = Nothing
    ' RowCount is updated only when the returned list implements ICountable; otherwise the pager
    ' keeps its previous count.
    If TypeOf Alerts Is MICASAgent.Lib.OData.ICountable Then ctlPager.RowCount = CType(Alerts, MICASAgent.Lib.OData.ICountable).TotalCount
    repDevices.DataSource = Alerts
    BindData()
    ' The hidden field is set only after a successful bind, marking that the list has been loaded
    ' at least once.
    ctlIsLoaded.Value = "true"
    pnlAlerts.Update()
  End Sub

  ''' <summary>
  ''' Holds the device whose history dialog is open, so history paging postbacks can reload the same
  ''' device. A missing or empty entry yields Guid.Empty.
  ''' </summary>
  Private Property DeviceRegistrationID() As Guid
    Get
      If ViewState("DeviceRegistrationID") IsNot Nothing AndAlso ViewState("DeviceRegistrationID").ToString <> "" Then
        Return New Guid(ViewState("DeviceRegistrationID").ToString)
      End If
      Return Guid.Empty
    End Get
    Set(ByVal value As Guid)
      ViewState("DeviceRegistrationID") = value
    End Set
  End Property

  ''' <summary>
  ''' The ID is stored before anything else so that later pager clicks reuse it. Reset moves the
  ''' history pager to page 0 for a newly opened dialog.
  ''' </summary>
  Private Sub LoadHistory(ByVal ID As Guid, ByVal Reset As Boolean)
    DeviceRegistrationID = ID
    If Reset Then ctlHistoryPager.CurrentPage = 0
    Dim Settings As MICASAgent.Lib.Data.MfpHelperSettings
    Dim objProvider As New MICASAgent.Lib.Data.SqlCeProvider
    Settings = objProvider.GetMfpHelperSettings()
    objProvider = Nothing
    Dim objProxy As New MICASAgent.Lib.Proxy.AgentServices
    Dim Alerts As List(Of MICASAgent.Lib.Models.DeviceSNMPAlert) = objProxy.GetDeviceAlerts(Settings.MFPHelperID, ID, ctlHistoryPager.CurrentPage, ctlHistoryPager.PageSize)
    objProxy = Nothing
    If TypeOf Alerts Is MICASAgent.Lib.OData.ICountable Then ctlHistoryPager.RowCount = CType(Alerts, MICASAgent.Lib.OData.ICountable).TotalCount
    grdSNMPAlertsHistory.DataSource = Alerts
    grdSNMPAlertsHistory.DataBind()
    pnlHistory.Update()
  End Sub

  ''' <summary>
  ''' The icon div is created for every row event but attached only to data rows. Header and footer
  ''' rows are left untouched.
  ''' </summary>
  Private Sub grdSNMPAlertsHistory_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grdSNMPAlertsHistory.RowDataBound
    Dim ctlIcon As New HtmlControls.HtmlGenericControl("div")
    Select Case e.Row.RowType
      Case DataControlRowType.DataRow
        Dim Alert As MICASAgent.Lib.Models.DeviceSNMPAlert = CType(e.Row.DataItem, MICASAgent.Lib.Models.DeviceSNMPAlert)
        Dim xDescription As Literal = CType(e.Row.FindControl("litDescription"), Literal)
        Dim xSubUnitType As Literal = CType(e.Row.FindControl("litSubUnitType"), Literal)
        Dim xAlertCode As Literal = CType(e.Row.FindControl("litAlertCode"), Literal)
        Dim xSubUnitName As Literal = CType(e.Row.FindControl("litSubUnitName"), Literal)
        Dim ctlSeverityIcon As PlaceHolder = CType(e.Row.FindControl("ctlSeverityIcon"), PlaceHolder)
        xDescription.Text = Server.HtmlEncode(Alert.Description)
        xSubUnitType.Text = GetSubUnitType(Alert.SubUnitType)
        ' The code is looked up by name and also shown as a number. For example, AlertCode 8 gives
        ' "Jam (8)", and an unlisted code gives just " (n)" because GetAlertCode returns "".
        xAlertCode.Text = GetAlertCode(Convert.ToInt32(Alert.AlertCode).ToString) & " (" & Convert.ToInt32(Alert.AlertCode) & ")"
        ' The sub unit name is proper-cased before it is encoded.
        xSubUnitName.Text = Server.HtmlEncode(StrConv(Alert.SubUnitName, vbProperCase))
        ' Critical maps to red and Warning to yellow. Every other severity, including unknown
        ' values, falls to orange.
        Select Case Alert.SeverityLevel
          Case MICASAgent.Lib.Models.DeviceSNMPAlert.SeverityLevels.Critical
            ctlIcon.Attributes("class") = "severityicon red"
          Case MICASAgent.Lib.Models.DeviceSNMPAlert.SeverityLevels.Warning
            ctlIcon.Attributes("class") = "severityicon yellow"
          Case Else
            ctlIcon.Attributes("class") = "severityicon orange"
        End Select
        ctlSeverityIcon.Controls.Add(ctlIcon)
    End Select
  End Sub

  ''' <summary>
  ''' Binds repDevices to whatever DataSource was last assigned; LoadData sets it before calling
  ''' here.
  ''' </summary>
  Public Sub BindData()
    repDevices.DataBind()
  End Sub

  ''' <summary>
  ''' Passes False so the page index now held by the pager is used instead of being reset to 0.
  ''' </summary>
  Private Sub ctlPager_PagerClicked(Index As Integer, PreviousIndex As Integer) Handles ctlPager.PagerClicked
    LoadData(False)
  End Sub

#End Region

#Region " Repeaters "

  ''' <summary>
  ''' Only content items are handled, so header, footer and separator items are skipped.
  ''' </summary>
  Private Sub repDevices_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles repDevices.ItemDataBound
    Select Case e.Item.ItemType
      Case ListItemType.Item, ListItemType.AlternatingItem, ListItemType.SelectedItem, ListItemType.EditItem
        Dim Status As MICASAgent.Lib.Models.DeviceAlert = CType(e.Item.DataItem, MICASAgent.Lib.Models.DeviceAlert)
        Dim xManufacturer As Literal = CType(e.Item.FindControl("lblManufacturer"), Literal)
        Dim xModel As Literal = CType(e.Item.FindControl("lblModel"), Literal)
        Dim xSerial As Literal = CType(e.Item.FindControl("lblSerial"), Literal)
        Dim xLocation As Literal = CType(e.Item.FindControl("lblLocation"), Literal)
        Dim ctlAlerts As Repeater = CType(e.Item.FindControl("repAlerts"), Repeater)
        Dim ctlLinkUpdate As LinkButton = CType(e.Item.FindControl("lnkUpdateFirmware"), LinkButton)
        Dim ctlFirmwareMessage As Label = CType(e.Item.FindControl("lblFirmwareMessage"), Label)
        Dim ctlLinkHistory As HyperLink = CType(e.Item.FindControl("lnkViewHistory"), HyperLink)
        xManufacturer.Text = Server.HtmlEncode(Status.Manufacturer)
        ' The model name falls back to the product name when the model is missing or blank. If
        ' both are missing, the literal keeps its template text.
        If Status.Model Is Nothing OrElse Status.Model.Name = String.Empty Then
          If Status.Product IsNot Nothing Then
            xModel.Text = Server.HtmlEncode(Status.Product.Name)
          End If
        Else
          xModel.Text = Server.HtmlEncode(Status.Model.Name)
        End If
        xSerial.Text = Server.HtmlEncode(Status.SerialNumber)
        xLocation.Text = Server.HtmlEncode(Status.Location)
        ' The history link shows only when the device has history. Its onclick calls a client
        ' function prefixed with this control's ClientID, passing the device ID, and returns false
        ' to suppress navigation.
        ctlLinkHistory.Visible = (Status.SNMPAlertHistoryCount > 0)
        ctlLinkHistory.Attributes("onclick") = ClientID & "_OpenHistoryDialog('" & Status.ID.ToString & "'); return false;"
        ' An update is considered only when both versions exist, are non-empty, and the current
        ' one compares lower than the latest. Otherwise the link and message keep their template
        ' visibility.
        If Status.LatestAvailableFirmwareVersion IsNot Nothing AndAlso Status.CurrentFirmwareVersion IsNot Nothing Then
          If Status.LatestAvailableFirmwareVersion.Version <> String.Empty AndAlso Status.CurrentFirmwareVersion.Version <> String.Empty Then
            If MICASAgent.Lib.Data.FirmwareUpdate.CompareFirmwareVersions(Status.CurrentFirmwareVersion.Version, Status.LatestAvailableFirmwareVersion.Version) < 0 Then
              ' CheckUpdateQueue returns False while an update is scheduled, downloading or being
              ' sent, which hides the link. It also writes the status text into the label.
              If CheckUpdateQueue(Status.ID, ctlFirmwareMessage) Then
                ' The device ID travels in CommandArgument to lnkUpdateFirmware_Click, which opens
                ' the dialog on the server side.
                ctlLinkUpdate.CommandArgument = Status.ID.ToString
                ctlLinkUpdate.OnClientClick = ClientID & "_OpenUpdateFirmwareDialog();"
                ctlLinkUpdate.Visible = True
              Else
                ctlLinkUpdate.Visible = False
              End If
              ctlFirmwareMessage.Visible = (ctlFirmwareMessage.Text <> String.Empty)
            End If
          End If
        End If
        ctlAlerts.DataSource = Status.MachineStates
        ' The nested repeater lives inside the item template, so its handler is attached here at
        ' runtime, before DataBind, on each item's own repeater.
        AddHandler ctlAlerts.ItemDataBound, AddressOf repAlerts_ItemDataBound
        ctlAlerts.DataBind()
    End Select
  End Sub

  ''' <summary>
  ''' Fills one machine-state row of the nested repeater that repDevices_ItemDataBound binds.
  ''' </summary>
  Sub repAlerts_ItemDataBound(ByVal sender As Object, ByVal e As RepeaterItemEventArgs)
    Select Case e.Item.ItemType
      Case ListItemType.Item, ListItemType.AlternatingItem, ListItemType.SelectedItem, ListItemType.EditItem
        Dim State As MICASAgent.Lib.Models.ResourceMachineState = CType(e.Item.DataItem, MICASAgent.Lib.Models.ResourceMachineState)
        Dim xDateTime As Literal = CType(e.Item.FindControl("lblDateTime"), Literal)
        Dim xDescription As Literal = CType(e.Item.FindControl("lblDescription"), Literal)
        xDateTime.Text = State.DateTime.ToShortDateString & " " & State.DateTime.ToShortTimeString
        ' The name is compared in lower case. Empty or "not applicable" shows only the
        ' description; any other name is appended, so Description "Toner low" with Name "lowToner"
        ' gives "Toner low (lowToner)", encoded as a whole.
        Select Case State.Name.ToLower
          Case "", "not applicable"
            xDescription.Text = Server.HtmlEncode(State.Description)
          Case Else
            xDescription.Text = Server.HtmlEncode(State.Description & " (" & State.Name & ")")
        End Select
    End Select
  End Sub

#End Region

#Region " Firmware Update "

  ''' <summary>
  ''' The device ID comes from the CommandArgument set in repDevices_ItemDataBound, and the device
  ''' is fetched again from the service. The dialog controls are reset to the details state because
  ''' a previous run may have left them showing a result.
  ''' </summary>
  Sub lnkUpdateFirmware_Click(ByVal sender As Object, ByVal e As EventArgs)
    Dim ProductRegistrationID As Guid = Guid.Parse(CType(sender, LinkButton).CommandArgument)
    Dim Product As MICASAgent.Lib.Models.Device
    Dim Settings As MICASAgent.Lib.Data.MfpHelperSettings
    Dim objProvider As New MICASAgent.Lib.Data.SqlCeProvider
    Settings = objProvider.GetMfpHelperSettings()
    objProvider = Nothing
    Dim objProxy As New MICASAgent.Lib.Proxy.AgentServices
    Product = objProxy.GetDevice(Settings.MFPHelperID, ProductRegistrationID, False)
    objProxy = Nothing
    pnlFirmwareDetails.Visible = True
    pnlUpdateResult.Visible = False
    lnkStartFirmwareUpdate.Visible = True
    lnkCloseFirmwareUpdate.Text = "Cancel"
    lblScheduledDate.Visible = True
    lstScheduledDate.Visible = True
    ' The time list shows only when a real date is selected; "Now" has an empty value.
    lstScheduledTime.Visible = (lstScheduledDate.SelectedValue <> "")
    ' Details are filled only when the current firmware version is known; otherwise the dialog
    ' opens with the field values it already had.
    If Product.CurrentFirmwareVersion IsNot Nothing Then
      ctlFirmwareHeading.Text = String.Format(Localize("FirmwareHeading", "Firmware for {0} ({1})"), Server.HtmlEncode(Product.Model.Name), Server.HtmlEncode(Product.SerialNumber))
      lblCurrentVersion.Text = Server.HtmlEncode(Product.CurrentFirmwareVersion.Version)
      lblNewFirmwareVersion.Text = Server.HtmlEncode(MICASAgent.Lib.Data.FirmwareUpdate.FixFirmwareVersion(Product.CurrentFirmwareVersion.Version, Product.LatestAvailableFirmwareVersion.Version))
      pnlWarning.Visible = MICASAgent.Lib.Data.FirmwareUpdate.IsSpecialFirmware(Product.CurrentFirmwareVersion.Version)
      ' Hidden fields carry the device registration ID and the latest firmware's ID, version and
      ' file name (the last segment of its download URL) into later postbacks.
      ctlFirmwareRegistrationID.Value = ProductRegistrationID.ToString
      ctlFirmwareID.Value = Product.LatestAvailableFirmwareVersion.ID.ToString
      ctlNewFirmwareVersion.Value = Product.LatestAvailableFirmwareVersion.Version
      ctlFirmwareFilename.Value = IO.Path.GetFileName(Product.LatestAvailableFirmwareVersion.DownloadUrl)
      CheckUpdateQueue(ProductRegistrationID, lblLastFirmwareMessage)
      lblLastFirmwareMessage.Visible = (lblLastFirmwareMessage.Text <> String.Empty)
      ' A description starting with "<" is assigned as-is as HTML. Any other description is
      ' encoded and has CRLF turned into <br />. The Substring call is reached only for non-empty
      ' text.
      If Product.LatestAvailableFirmwareVersion.Description = String.Empty Then
        ctlFirmwareDescription.Text = ""
      Else
        If Product.LatestAvailableFirmwareVersion.Description.Substring(0, 1) = "<" Then
          ctlFirmwareDescription.Text = Product.LatestAvailableFirmwareVersion.Description
        Else
          ctlFirmwareDescription.Text = Server.HtmlEncode(Product.LatestAvailableFirmwareVersion.Description).Replace(vbCrLf, "<br />")
        End If
      End If
    End If
    updFirmware.Update()
  End Sub

  ''' <summary>
  ''' Takes the code as text and parses it. Non-numeric text or a number not listed below returns
  ''' "".
  ''' </summary>
  Private Function GetAlertCode(ByVal Value As String) As String
    Dim IntValue As Integer = 0
    If Integer.TryParse(Value, IntValue) Then
      Select Case IntValue
        Case 1 : Return "Other"
        Case 2 : Return "Unknown"
        Case 3 : Return "Cover Open"
        Case 4 : Return "Cover Closed"
        Case 5 : Return "Interlock Open"
        Case 6 : Return "Interlock Closed"
        Case 7 : Return "Configuration Change"
        Case 8 : Return "Jam"
        Case 9 : Return "Sub unit Missing"
        Case 10 : Return "Sub unit Life Almost Over"
        Case 11 : Return "Sub unit Life Over"
        Case 12 : Return "Sub unit Almost Empty"
        Case 13 : Return "Sub unit Empty"
        Case 14 : Return "Sub unit Almost Full"
        Case 15 : Return "Sub unit Full"
        Case 16 : Return "Sub unit Near Limit"
        Case 17 : Return "Sub unit At Limit"
        Case 18 : Return "Sub unit Opened"
        Case 19 : Return "Sub unit Closed"
        Case 20 : Return "Sub unit Turned On"
        Case 21 : Return "Sub unit Turned Off"
        Case 22 : Return "Sub unit Offline"
        Case 23 : Return "Sub unit Power Saver"
        Case 24 : Return "Sub unit Warming Up"
        Case 25 : Return "Sub unit Added"
        Case 26 : Return "Sub unit Removed"
        Case 27 : Return "Sub unit Resource Added"
        Case 28 : Return "Sub unit Resource Removed"
        Case 30 : Return "Sub unit Unrecoverable Failure"
        Case 31 : Return "Sub unit Recoverable Storage Error"
        Case 32 : Return "Sub unit Unrecoverable Storage Error"
        Case 33 : Return "Sub unit Motor Failure"
        Case 34 : Return "Sub unit Memory Exhausted"
        Case 35 : Return "Sub unit Under Temperature"
        Case 36 : Return "Sub unit Over Temperature"
        Case 37 : Return "Sub unit Timing Failure"
        Case 38 : Return "Sub unit Thermistor Failure"
        Case 503 : Return "Power Up"
        Case 504 : Return "Power Down"
        Case 505 : Return "Printer NMS Reset"
        Case 506 : Return "Printer Manual Reset"
        Case 507 : Return "Printer Ready to Print"
        Case 801 : Return "Input Media Tray Missing"
        Case 802 : Return "Input Media Size Change"
        Case 803 : Return "Input Media Weight Change"
        Case 804 : Return "Input Media Type Change"
        Case 805 : Return "Input Media Color Change"
        Case 806 : Return "Input Media Form Parts Change"
        Case 807 : Return "Input Media Supply Low"
        Case 808 : Return "Input Media Supply Empty"
        Case 809 : Return "Input Media Change Request"
        Case 810 : Return "Input Manual Input Request"
        Case 811 : Return "Input Tray Position Failure"
        Case 812 : Return "Input Tray Elevation Failure"
        Case 813 : Return "Input Cannot Feed Size Selected"
        Case 901 : Return "Output Media Tray Missing"
        Case 902 : Return "Output Media Tray Almost Full"
        Case 903 : Return "Output Media Tray Full"
        Case 904 : Return "Output Mailbox Select Failure"
        Case 1001 : Return "Marker Fuser Under Temperature"
        Case 1002 : Return "Marker Fuser Over Temperature"
        Case 1003 : Return "Marker Fuser Timing Failure"
        Case 1004 : Return "Marker Fuser Thermistor Failure"
        Case 1005 : Return "Marker Adjusting Print Quality"
        Case 1101 : Return "Marker Toner Empty"
        Case 1102 : Return "Marker Ink Empty"
        Case 1103 : Return "Marker Print Ribbon Empty"
        Case 1104 : Return "Marker Toner Almost Empty"
        Case 1105 : Return "Marker Ink Almost Empty"
        Case 1106 : Return "Marker Print Ribbon Almost Empty"
        Case 1107 : Return "Marker Waste Toner Receptacle Almost Full"
        Case 1108 : Return "Marker Waste Ink Receptacle Almost Full"
        Case 1109 : Return "Marker Waste Toner Receptacle Full"
        Case 1110 : Return "Marker Waste Ink Receptacle Full"
        Case 1111 : Return "Marker OPC Life Almost Over"
        Case 1112 : Return "Marker OPC Life Over"
        Case 1113 : Return "Marker Developer Almost Empty"
        Case 1114 : Return "Marker Developer Empty"
        Case 1115 : Return "Marker Toner Cartridge Missing"
        Case 1301 : Return "Media Path Media Tray Missing"
        Case 1302 : Return "Media Path Media Tray Almost Full"
        Case 1303 : Return "Media Path Media Tray Full"
        Case 1304 : Return "Media Path Cannot Dupley Media Selected"
        Case 1501 : Return "Interpreter Memory Increase"
        Case 1502 : Return "Interpreter Memory Decrease"
        Case 1503 : Return "Interpreter Cartridge Added"
        Case 1504 : Return "Interpreter Cartridge Deleted"
        Case 1505 : Return "Interpreter Resource Added"
        Case 1506 : Return "Interpreter Resource Deleted"
        Case 1507 : Return "Interpreter Resource Unavailable"
        Case 1509 : Return "Interpreter Complex Page Encountered"
        Case 1801 : Return "Alert Removal Of Binary Change Entry"
      End Select
    End If
    Return ""
  End Function

  ''' <summary>
  ''' Maps a sub unit type number to a display name; any unlisted value, such as 2, returns "".
  ''' </summary>
  Private Function GetSubUnitType(ByVal Value As Integer) As String
    Select Case Value
      Case 1 : Return "Other"
      Case 3 : Return "Host Storage"
      Case 4 : Return "Host Device"
      Case 5 : Return "General Printer"
      Case 6 : Return "Cover"
      Case 7 : Return "Localization"
      Case 8 : Return "Input"
      Case 9 : Return "Output"
      Case 10 : Return "Marker"
      Case 11 : Return "Marker Supplies"
      Case 12 : Return "Marker Colorant"
      Case 13 : Return "Media Path"
      Case 14 : Return "Channel"
      Case 15 : Return "Interpreter"
      Case 16 : Return "Console Display Buffer"
      Case 17 : Return "Console Lights"
      Case 18 : Return "Alert"
      Case 30 : Return "Finisher Device"
      Case 31 : Return "Finisher Supply"
      Case 32 : Return "Finisher Supply Media Input"
      Case 33 : Return "Finisher Attribute"
      Case Else : Return ""
    End Select
  End Function

  ''' <summary>
  ''' Clears the label first so no stale message remains. Returns True when there is no queue
  ''' record, or when the record is Complete, Failed or any other status, so a new update may be
  ''' offered. Returns False while an update is pending.
  ''' </summary>
  Function CheckUpdateQueue(ByVal ProductRegistrationID As Guid, ByVal lblMessage As Label) As Boolean
    lblMessage.Text = ""
    Dim objProvider As New MICASAgent.Lib.Data.SqlCeProvider
    Dim Firmware As MICASAgent.Lib.Data.FirmwareUpdate = objProvider.GetFirmwareUpdate(ProductRegistrationID)
    objProvider = Nothing
    If Firmware Is Nothing Then Return True
    Select Case Firmware.Status
      Case MICASAgent.Lib.Data.FirmwareUpdate.FirmwareUpdateStatus.Scheduled
        ' DateTime.MinValue is how lnkStartFirmwareUpdate_Click stores an immediate update.
        If Firmware.ScheduledDateTime = DateTime.MinValue Then
          lblMessage.Text = Localize("FirmwareUpdateStatus.Immediate", "Firmware Update is scheduled (immediate).")
        Else
          lblMessage.Text = String.Format(Localize("FirmwareUpdateStatus.Scheduled", "Firmware Update is scheduled ({0})."), Firmware.ScheduledDateTime.ToString)
        End If
        Return False
      Case MICASAgent.Lib.Data.FirmwareUpdate.FirmwareUpdateStatus.Downloading
        lblMessage.Text = Localize("FirmwareUpdateStatus.Downloading", "Downloading Firmware Update.")
        Return False
      Case MICASAgent.Lib.Data.FirmwareUpdate.FirmwareUpdateStatus.SendingToMFP
        lblMessage.Text = Localize("FirmwareUpdateStatus.SendingToMFP", "Sending Firmware Update to MFP.")
        Return False
      Case MICASAgent.Lib.Data.FirmwareUpdate.FirmwareUpdateStatus.Complete
        ' The completion message reports the date part of the record's ScheduledDateTime.
        lblMessage.Text = String.Format(Localize("FirmwareUpdateStatus.Complete", "Firmware was updated to {0} on {1}."), Server.HtmlEncode(Firmware.NewVersion), Firmware.ScheduledDateTime.ToShortDateString)
        Return True
      Case MICASAgent.Lib.Data.FirmwareUpdate.FirmwareUpdateStatus.Failed
        lblMessage.Text = String.Format(Localize("FirmwareUpdateStatus.Failed", "Firmware update to {0} failed."), Server.HtmlEncode(Firmware.NewVersion))
        Return True
    End Select
    Return True
  End Function

  ''' <summary>
  ''' The value comes from ViewState first, then from the "SortOrder" request value, and defaults to
  ''' Location. It is kept as a string and parsed on every read, so a request value that is neither
  ''' a member name nor a number makes Enum.Parse throw.
  ''' </summary>
  Private Property SortOrder() As MICASAgent.Lib.Models.DeviceAlert.ReportAlertSortOrders
    Get
      If ViewState("SortOrder") Is Nothing Then
        If Request("SortOrder") Is Nothing OrElse Request("SortOrder") = String.Empty Then
          ViewState("SortOrder") = MICASAgent.Lib.Models.DeviceAlert.ReportAlertSortOrders.Location
        Else
          ViewState("SortOrder") = Request("SortOrder")
        End If

      End If
      Return CType([Enum].Parse(GetType(MICASAgent.Lib.Models.DeviceAlert.ReportAlertSortOrders), ViewState("SortOrder").ToString), MICASAgent.Lib.Models.DeviceAlert.ReportAlertSortOrders)
    End Get
    Set(ByVal value As MICASAgent.Lib.Models.DeviceAlert.ReportAlertSortOrders)
      ViewState("SortOrder") = value.ToString
    End Set
  End Property

  ''' <summary>
  ''' Same pattern as SortOrder: ViewState, then the request value, then False. Boolean.Parse
  ''' accepts only "true" or "false" in any case, and anything else throws.
  ''' </summary>
  Private Property Descending() As Boolean
    Get
      If ViewState("Descending") Is Nothing Then
        If Request("Descending") Is Nothing OrElse Request("Descending") = String.Empty Then
          ViewState("Descending") = False
        Else
          ViewState("Descending") = Request("Descending")
        End If

      End If
      Return Boolean.Parse(ViewState("Descending").ToString)
    End Get
    Set(ByVal value As Boolean)
      ViewState("Descending") = value
    End Set
  End Property

  ''' <summary>
  ''' Clicking the current column flips the direction, while a new column starts ascending. For
  ''' example, Location ascending becomes Location descending, but clicking Model gives Model
  ''' ascending. The parameter shadows the property, hence Me/MyClass. The page index is kept.
  ''' </summary>
  Sub ReloadData(ByVal SortOrder As MICASAgent.Lib.Models.DeviceAlert.ReportAlertSortOrders)
    If Me.SortOrder = SortOrder Then
      Descending = Not Descending
    Else
      MyClass.SortOrder = SortOrder
      Descending = False
    End If
    LoadData(False)
  End Sub

  ''' <summary>
  ''' CommandArgument is matched case-insensitively, and an unrecognised argument does nothing.
  ''' </summary>
  Sub lnkSort_Click(ByVal sender As Object, ByVal e As EventArgs)
    With CType(sender, LinkButton)
      Select Case .CommandArgument.ToLower
        Case "manufacturer"
          ReloadData(MICASAgent.Lib.Models.DeviceAlert.ReportAlertSortOrders.Manufacturer)
        Case "location"
          ReloadData(MICASAgent.Lib.Models.DeviceAlert.ReportAlertSortOrders.Location)
        Case "model"
          ReloadData(MICASAgent.Lib.Models.DeviceAlert.ReportAlertSortOrders.Model)
        Case "serial"
          ReloadData(MICASAgent.Lib.Models.DeviceAlert.ReportAlertSortOrders.SerialNumber)
      End Select
    End With
  End Sub

  Private Sub pnlAlerts_Load(ByVal sender As Object, ByVal e As EventArgs) Handles pnlAlerts.Load
    ' The list reloads from page 0 when a postback targets this panel or the fixed client ID
    ' "ctlAlertsPanel_pnlUpdateOverview". LoadData already calls Update, so the call below repeats
    ' it.
    If Request("__EventTarget") = pnlAlerts.ClientID OrElse Request("__EventTarget") = "ctlAlertsPanel_pnlUpdateOverview" Then
      LoadData(True)
      pnlAlerts.Update()
    End If
  End Sub

  Private Sub pnlHistory_Load(ByVal sender As Object, ByVal e As EventArgs) Handles pnlHistory.Load
    ' The client opens the history dialog by posting back with this panel as target and the device
    ' ID as argument. Guid.Parse throws if the argument is not a GUID.
    If Request("__EventTarget") = pnlHistory.ClientID Then
      LoadHistory(Guid.Parse(Request("__EventArgument")), True)
      pnlHistory.Update()
    End If
  End Sub

  ''' <summary>
  ''' Reloads the device stored in ViewState, keeping the page the history pager now holds.
  ''' </summary>
  Private Sub ctlHistoryPager_PagerClicked(Index As Integer, PreviousIndex As Integer) Handles ctlHistoryPager.PagerClicked
    LoadHistory(DeviceRegistrationID, False)
    pnlHistory.Update()
  End Sub

  Private Sub lnkStartFirmwareUpdate_Click(sender As Object, e As EventArgs) Handles lnkStartFirmwareUpdate.Click
    ' The registration ID is the hidden field written when the dialog was opened. Nothing is
    ' saved, and the dialog is left as it was, when the local device has no network address.
    Dim ProductRegistrationID As Guid = Guid.Parse(ctlFirmwareRegistrationID.Value)
    Dim ScheduledDateTime As DateTime
    Dim IsPast As Boolean = False
    Dim objProvider As New MICASAgent.Lib.Data.SqlCeProvider
    Dim Product As MICASAgent.Lib.Data.MfpDevice = objProvider.GetMfpDeviceByRegistrationID(ProductRegistrationID)
    Dim Settings As MICASAgent.Lib.Data.MfpHelperSettings = objProvider.GetMfpHelperSettings()
    objProvider = Nothing
    If Product.NetworkAddress <> String.Empty Then
      If lstScheduledDate.SelectedValue = "" Then
        ScheduledDateTime = DateTime.MinValue
      Else
        ' The date value, a short date, is joined to the time text and parsed as one value, for
        ' example "Tomorrow" plus "09:15 AM".
        ScheduledDateTime = DateTime.Parse(lstScheduledDate.SelectedValue & " " & lstScheduledTime.SelectedValue)
      End If
      ' A time already past is converted to an immediate run. IsPast keeps this message from being
      ' overwritten further down.
      If ScheduledDateTime <> DateTime.MinValue AndAlso ScheduledDateTime < Now Then
        lblUpdateResult.Text = Localize("FirmwareUpdateMessage.SelectPastDate", "You selected a scheduled date in the past.  Firmware update has been scheduled to run immediately.")
        IsPast = True
        ScheduledDateTime = DateTime.MinValue
      End If
      Dim objProxy As New MICASAgent.Lib.Proxy.AgentServices
      ' The firmware version, ID and file name are taken from a fresh service call, not from the
      ' dialog's hidden fields.
      Dim Device As MICASAgent.Lib.Models.Device = objProxy.GetDevice(Settings.MFPHelperID, ProductRegistrationID, False)
      objProxy = Nothing
      objProvider = New MICASAgent.Lib.Data.SqlCeProvider
      objProvider.SaveFirmwareUpdate(New MICASAgent.Lib.Data.FirmwareUpdate(ProductRegistrationID, ScheduledDateTime, Device.LatestAvailableFirmwareVersion.Version, Device.LatestAvailableFirmwareVersion.ID, IO.Path.GetFileName(Device.LatestAvailableFirmwareVersion.DownloadUrl)))
      objProvider = Nothing
      ' Switches the dialog to its result state; lnkUpdateFirmware_Click switches it back the next
      ' time it opens.
      pnlFirmwareDetails.Visible = False
      pnlUpdateResult.Visible = True
      lnkStartFirmwareUpdate.Visible = False
      lblScheduledDate.Visible = False
      lstScheduledDate.Visible = False
      lstScheduledTime.Visible = False
      lnkCloseFirmwareUpdate.Text = "Close"
      If Not IsPast Then
        If ScheduledDateTime = DateTime.MinValue Then
          lblUpdateResult.Text = Localize("FirmwareUpdateMessage.Immediate", "Firmware update has been scheduled to run immediately.")
        Else
          lblUpdateResult.Text = String.Format(Localize("FirmwareUpdateMessage.Scheduled", "Firmware update has been scheduled to run at {0}."), ScheduledDateTime.ToString)
        End If
      End If
    End If
    updFirmware.Update()
  End Sub

  ''' <summary>
  ''' Hides the time list when "Now" is chosen, since an immediate run needs no time.
  ''' </summary>
  Private Sub lstScheduledDate_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstScheduledDate.SelectedIndexChanged
    lstScheduledTime.Visible = (lstScheduledDate.SelectedValue <> "")
    updFirmware.Update()
  End Sub

#End Region

End Class
End Namespace
