' Shows a paged, sortable list of devices whose toner is at or below a level picked from a
' drop-down, and lets the user order toner for one device. Page_Load localizes the control and
' fills the level list on the first request. LoadData reads the helper settings from the local
' store and asks the agent service for one page of toner levels plus the dealer's manual-order
' option. It then binds the repeater, whose ItemDataBound uses that option to decide per row
' whether to offer ordering. Sort column and direction live in ViewState, while the order dialog
' passes the chosen device to lnkSend_Click through a hidden field.
Imports System.Web.UI.WebControls
Imports RenlaNia.MICASAgent.Lib.Models.TonerLevel
Imports Data = RenlaNia.MICASAgent.Lib.Data
Imports Models = RenlaNia.MICASAgent.Lib.Models
Imports Proxy = RenlaNia.MICASAgent.Lib.Proxy

Namespace DashboardControls
Public Class TonerPanel
    Inherits UserControlBase

    Private Const ACCESS_KEY = "YOUR-ACCESS-KEY"
    ''' <summary>
    ''' Set only by LoadData when a level is selected and read by every bound row. Being a plain
    ''' property rather than ViewState, it holds a value only within a request that ran LoadData
    ''' with a threshold.
    ''' </summary>
    Private Property mobjManualOrderOption As Models.SupplyNotificationOption

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        LocalizePage()
        ' Script function names are prefixed with this control's ClientID so each instance calls
        ' its own dialog functions; a false return from the validate function cancels the
        ' postback.
        lnkSend.OnClientClick = "return (" & Me.ClientID & "_ValidateOrderTonerDialog());"
        lnkClose.OnClientClick = "jQuery('#" & pnlOrderToner.ClientID & "').modalDialog().close();"

        If Not IsPostBack Then lnkExport.Visible = False

        ' Only on the first request; on postbacks the list keeps its items through view state, so
        ' adding them again would duplicate every entry.
        If Not IsPostBack Then LoadLists()

    End Sub

    Public Sub LocalizePage()
        LocalizationUseControlName = False

        Localize(ctlTonerLevelLabel)
        Localize(lnkRefresh)
        Localize(lnkExport)

        Localize(repTonerLevels)
    End Sub

    Public Sub LoadLists()
        ' The empty value makes SelectedTonerLevel return -1, which LoadData treats as no query;
        ' "All" uses 100 so every level up to 100% passes the threshold.
        lstTonerLevel.Items.Add(New ListItem("(select)", ""))
        lstTonerLevel.Items.Add(New ListItem(Localize("TonerLevelItemAll.Text", "All"), "100"))
        lstTonerLevel.Items.Add(New ListItem(String.Format(Localize("TonerLevelItem.Text", "{0} or less"), 25), "25"))
        lstTonerLevel.Items.Add(New ListItem(String.Format(Localize("TonerLevelItem.Text", "{0} or less"), 20), "20"))
        lstTonerLevel.Items.Add(New ListItem(String.Format(Localize("TonerLevelItem.Text", "{0} or less"), 15), "15"))
        lstTonerLevel.Items.Add(New ListItem(String.Format(Localize("TonerLevelItem.Text", "{0} or less"), 10), "10"))
        lstTonerLevel.Items.Add(New ListItem(String.Format(Localize("TonerLevelItem.Text", "{0} or less"), 5), "5"))

        lstTonerLevel.SelectedIndex = 0
    End Sub

    Private Function GetExportURL() As String
        ' The handler path fills placeholder {4}; the rest is the query. For example, threshold 25
        ' sorted by Customer ascending ends in
        ' "?type=…&threshold=25&sortorder=Customer&sortdescending=False", with SortOrder giving
        ' the enum name and Descending giving "True" or "False".
        Return System.Web.VirtualPathUtility.ToAbsolute(String.Format("{4}?type={0}&threshold={1}&sortorder={2}&sortdescending={3}", Dashboard.ExportType.Toner, SelectedTonerLevel, SortOrder.ToString(), Descending.ToString(), System.Web.VirtualPathUtility.ToAbsolute("~/dashboardcontrols/dashboard.Export.ashx")))
    End Function

    ''' <summary>
    ''' ResetPage True returns the pager to page 0, as a refresh needs; paging and sorting pass
    ''' False to stay on the current page.
    ''' </summary>
    Public Sub LoadData(ByVal ResetPage As Boolean)
        Dim toners As List(Of Models.DeviceTonerLevel)

        Dim provider As New Data.SqlCeProvider
        Dim settings As Data.MfpHelperSettings = provider.GetMfpHelperSettings
        provider = Nothing

        If ResetPage Then
            ctlPager.CurrentPage = 0
        End If


        Dim objAgentServices As New Proxy.AgentServices

        ' With no level chosen the repeater is bound to Nothing, which clears the grid, and the
        ' order option is not fetched.
        If SelectedTonerLevel >= 0 Then
            toners = objAgentServices.GetDashboardTonerLevels(settings.MFPHelperID, SelectedTonerLevel, ctlPager.CurrentPage, ctlPager.PageSize, SortOrder, Descending)
            mobjManualOrderOption = objAgentServices.GetDealerSupplyNotificationOption(settings.MFPHelperID)
        Else
            toners = Nothing
        End If

        objAgentServices = Nothing

        repTonerLevels.DataSource = toners
        repTonerLevels.DataBind()

        ' Only a result implementing ICountable carries the total row count across all pages;
        ' otherwise the pager's RowCount keeps its previous value.
        If TypeOf toners Is RenlaNia.MICASAgent.Lib.OData.ICountable Then
            ctlPager.RowCount = CType(toners, RenlaNia.MICASAgent.Lib.OData.ICountable).TotalCount
        End If

        lnkExport.Visible = True
        lnkExport.NavigateUrl = GetExportURL()

        ' Forces the update panel holding the grid to re-render during a partial postback.
        pnlUpdateTonerLevels.Update()

    End Sub

    Private Sub repTonerLevels_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles repTonerLevels.ItemDataBound
        Select Case e.Item.ItemType

            ' Data rows only; the header is handled below and footers or separators are left
            ' untouched.
            Case ListItemType.AlternatingItem, ListItemType.Item, ListItemType.SelectedItem, ListItemType.EditItem
                Dim toner As Models.DeviceTonerLevel = DirectCast(e.Item.DataItem, Models.DeviceTonerLevel)

                Dim lblModel As Literal = DirectCast(e.Item.FindControl("lblModel"), Literal)
                Dim lblManufacturer As Literal = DirectCast(e.Item.FindControl("lblManufacturer"), Literal)
                Dim lblSerial As Literal = DirectCast(e.Item.FindControl("lblSerial"), Literal)
                Dim lblLocation As Literal = DirectCast(e.Item.FindControl("lblLocation"), Literal)
                Dim lnkNetworkAddress As HyperLink = DirectCast(e.Item.FindControl("lnkNetworkAddress"), HyperLink)
                Dim lblLastReported As Literal = DirectCast(e.Item.FindControl("lblLastReported"), Literal)

                Dim lblBlack As Literal = DirectCast(e.Item.FindControl("lblBlack"), Literal)
                Dim lblCyan As Literal = DirectCast(e.Item.FindControl("lblCyan"), Literal)
                Dim lblMagenta As Literal = DirectCast(e.Item.FindControl("lblMagenta"), Literal)
                Dim lblYellow As Literal = DirectCast(e.Item.FindControl("lblYellow"), Literal)

                Dim lblMonochrome As Literal = DirectCast(e.Item.FindControl("lblMonochrome"), Literal)
                Dim lblColor As Literal = DirectCast(e.Item.FindControl("lblColor"), Literal)
                Dim lblTotal As Literal = DirectCast(e.Item.FindControl("lblTotal"), Literal)

                Dim lblMachineID As Literal = DirectCast(e.Item.FindControl("lblMachineID"), Literal)

                Dim lnkOrderToner As LinkButton = DirectCast(e.Item.FindControl("lnkOrderToner"), LinkButton)
                Dim lblOrderDate As Label = DirectCast(e.Item.FindControl("lblOrderDate"), Label)

                ' One local store lookup per bound row, matching the row's ID against device
                ' registrations.
                Dim provider As New Data.SqlCeProvider

                Dim objDevice As Data.MfpDevice = provider.GetMfpDeviceByRegistrationID(toner.ID)
                provider = Nothing

                ' Ordering is offered only when the device is locally registered and the dealer
                ' enabled manual orders with a non-empty email. mobjManualOrderOption is
                ' dereferenced here, so LoadData must have fetched it in this request.
                If objDevice IsNot Nothing AndAlso objDevice.RegistrationStatus = Data.MfpDevice.RegistrationStates.Registered AndAlso mobjManualOrderOption.ManualOrderEnabled AndAlso mobjManualOrderOption.ManualOrderEmail <> String.Empty Then
                    lnkOrderToner.CommandArgument = toner.ID.ToString
                    ' The script opens the dialog; the device ID in CommandArgument is what
                    ' lnkOrderToner_Click parses to fill it.
                    lnkOrderToner.OnClientClick = Me.ClientID & "_OpenOrderTonerDialog();"

                    ' A null date and Date.MinValue both count as never ordered, and in that case
                    ' the label's visibility is left as the markup sets it.
                    If toner.LastManualOrderDate IsNot Nothing AndAlso toner.LastManualOrderDate <> Date.MinValue Then
                        lblOrderDate.Visible = True
                        lblOrderDate.Text = "Last order: " & toner.LastManualOrderDate.Value.ToShortDateString
                    End If

                Else
                    lnkOrderToner.Visible = False
                End If

                ' Falls back to the product name when the model is missing or its name is empty;
                ' if the product is also missing the literal stays blank.
                If toner.Model Is Nothing OrElse toner.Model.Name = String.Empty Then
                    If toner.Product IsNot Nothing Then
                        lblModel.Text = Server.HtmlEncode(toner.Product.Name)
                    End If
                Else
                    lblModel.Text = Server.HtmlEncode(toner.Model.Name)
                End If

                lblManufacturer.Text = Server.HtmlEncode(toner.Manufacturer)
                lblSerial.Text = Server.HtmlEncode(toner.SerialNumber)
                lblLocation.Text = Server.HtmlEncode(toner.Location)
                lblMachineID.Text = Server.HtmlEncode(toner.MachineID)

                lnkNetworkAddress.Text = Dashboard.GetNetworkAddress(toner.ID)
                If lnkNetworkAddress.Text <> String.Empty AndAlso lnkNetworkAddress.Text <> "USB" Then lnkNetworkAddress.NavigateUrl = Uri.UriSchemeHttp & Uri.SchemeDelimiter & lnkNetworkAddress.Text
                If lnkNetworkAddress.Text = "USB" Then lnkNetworkAddress.Text = LocalizeGlobal("USB", "USB")

                Dim dtLastReported As Date = Dashboard.GetLastReported(toner.ID)

                ' Comparing a Date with Nothing tests for the default date, so a device with no
                ' report time shows "Never".
                If dtLastReported = Nothing Then
                    lblLastReported.Text = "Never"
                Else
                    lblLastReported.Text = dtLastReported.ToString
                End If

                'Tonerlevelinfo
                For Each objLevel As Models.TonerLevel In toner.LatestTonerLevelList
                    ' Only the four listed colors are shown; other toner types are skipped, a
                    ' color absent from the list leaves its cell blank, and a repeated color keeps
                    ' the last value.
                    Select Case objLevel.TonerType
                        Case TonerTypes.Black
                            lblBlack.Text = objLevel.TonerRemaining.ToString & "%"
                        Case TonerTypes.Cyan
                            lblCyan.Text = objLevel.TonerRemaining.ToString & "%"
                        Case TonerTypes.Magenta
                            lblMagenta.Text = objLevel.TonerRemaining.ToString & "%"
                        Case TonerTypes.Yellow
                            lblYellow.Text = objLevel.TonerRemaining.ToString & "%"
                    End Select
                Next

                lblMonochrome.Text = toner.MonochromeOutputSheetCounter.ToString("N0")
                lblColor.Text = toner.FullColorOutputSheetCounter.ToString("N0")
                ' The total is the sum of both counters with group separators, for example 1200
                ' mono plus 300 color gives "1,500" under an English culture.
                lblTotal.Text = (toner.MonochromeOutputSheetCounter + toner.FullColorOutputSheetCounter).ToString("N0")

            ' The header row only gets localized captions for the three count sort links.
            Case ListItemType.Header
                Dim lnkSortByMonoCount As LinkButton = DirectCast(e.Item.FindControl("lnkSortByMonoCount"), LinkButton)
                Dim lnkSortByColorCount As LinkButton = DirectCast(e.Item.FindControl("lnkSortByColorCount"), LinkButton)
                Dim lnkSortByTotalCount As LinkButton = DirectCast(e.Item.FindControl("lnkSortByTotalCount"), LinkButton)

                lnkSortByMonoCount.Text = Localize("MonochromeHeading", "Mono")
                lnkSortByColorCount.Text = Localize("ColorHeading", "Color")
                lnkSortByTotalCount.Text = Localize("TotalHeading", "Total")
        End Select


    End Sub

    ''' <summary>
    ''' A missing or unparsable setting yields False; TryParse accepts "true" or "false" in any
    ''' letter case.
    ''' </summary>
    Public Function IsFirmwareEnabled() As Boolean
        Dim value As String = Configuration.ConfigurationManager.AppSettings("EnableFirmwareUpdates")
        Dim result As Boolean

        If Boolean.TryParse(value, result) Then
            Return result
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns True when a new firmware update may be started: no record exists, or the last one
    ''' completed or failed. It returns False while one is scheduled, downloading or being sent, and
    ''' when the feature is off, in which case the label is not touched.
    ''' </summary>
    Public Function CheckUpdateQueue(ProductRegistrationID As Guid, lblMessage As Label) As Boolean
        If Not IsFirmwareEnabled() Then Return False

        lblMessage.Text = ""
        Dim provider As New Data.SqlCeProvider
        Dim update As Data.FirmwareUpdate = provider.GetFirmwareUpdate(ProductRegistrationID)
        provider = Nothing

        If update Is Nothing Then
            Return True
        Else
            Select Case update.Status
                Case Data.FirmwareUpdate.FirmwareUpdateStatus.Scheduled
                    ' A default date means no time was set, which is reported as an immediate
                    ' update.
                    If update.ScheduledDateTime = Nothing Then
                        lblMessage.Text = "Firmware Update is scheduled (immediate)"
                    Else
                        lblMessage.Text = "Firmware Update is scheduled (" & update.ScheduledDateTime.ToString & ")"
                    End If
                    Return False
                Case Data.FirmwareUpdate.FirmwareUpdateStatus.Downloading
                    lblMessage.Text = "Downloading Firmware Update"
                    Return False
                Case Data.FirmwareUpdate.FirmwareUpdateStatus.SendingToMFP
                    lblMessage.Text = "Sending Firmware Update to MFP"
                    Return False
                Case Data.FirmwareUpdate.FirmwareUpdateStatus.Complete
                    lblMessage.Text = "Firmware was updated to " & update.NewVersion & " on " & update.ScheduledDateTime.ToShortDateString
                    Return True
                Case Data.FirmwareUpdate.FirmwareUpdateStatus.Failed
                    lblMessage.Text = "Firmware update to " & update.NewVersion & " failed. "
                    Return True
            End Select

            ' Any status not matched above allows a new update and leaves the message empty.
            Return True
        End If

    End Function

    ''' <summary>
    ''' Parses the Value strings set in LoadLists, giving 100, 25, 20, 15, 10 or 5, and -1 for the
    ''' "(select)" entry.
    ''' </summary>
    Public ReadOnly Property SelectedTonerLevel As Integer
        Get
            If lstTonerLevel.SelectedValue Is Nothing OrElse lstTonerLevel.SelectedValue = String.Empty Then
                Return -1
            Else
                Return Convert.ToInt32(lstTonerLevel.SelectedValue)
            End If
        End Get
    End Property

    Private Sub ctlPager_PagerClicked(ByVal Index As Integer, ByVal PreviousIndex As Integer) Handles ctlPager.PagerClicked
        ' The pager has already moved to the clicked page, so the current index must be kept.
        LoadData(False)
    End Sub

    Private Sub lnkRefresh_Click(sender As Object, e As EventArgs) Handles lnkRefresh.Click
        LoadData(ResetPage:=True)
        lnkExport.NavigateUrl = GetExportURL()
    End Sub

#Region "Order Toner"
    ''' <summary>
    ''' These are the dialog's own controls, separate from the same-named literals each repeater row
    ''' finds with FindControl.
    ''' </summary>
    Public Sub ClearOrderTonerDialog()
        lblModel.Text = ""
        lblSerialNumber.Text = ""
        lblMachineID.Text = ""
        ctlRegistrationID.Value = ""

        chkCyan.Checked = False
        chkMagenta.Checked = False
        chkYellow.Checked = False
        chkBlack.Checked = False
    End Sub

    ''' <summary>
    ''' Loads the device information into the Order Toner dialog
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub lnkOrderToner_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim lnkOrderToner As LinkButton = DirectCast(sender, LinkButton)

        ' CommandArgument holds the device ID written in ItemDataBound; Guid.Parse throws if it is
        ' not a GUID.
        Dim DeviceGuid As Guid = Guid.Parse(lnkOrderToner.CommandArgument)

        Dim Provider As New Data.SqlCeProvider
        Dim Settings As Data.MfpHelperSettings = Provider.GetMfpHelperSettings
        Provider = Nothing

        ' Cleared first so that if the service returns no device the dialog shows empty fields and
        ' an empty registration ID.
        ClearOrderTonerDialog()

        Dim objAgentServices As New Proxy.AgentServices
        Dim objDevice As Models.Device = objAgentServices.GetDevice(Settings.MFPHelperID, DeviceGuid)
        objAgentServices = Nothing

        If objDevice IsNot Nothing Then
            lblModel.Text = Server.HtmlEncode(objDevice.Product.Name)
            lblSerialNumber.Text = Server.HtmlEncode(objDevice.SerialNumber)
            If objDevice IsNot Nothing Then
                lblMachineID.Text = Server.HtmlEncode(objDevice.MachineID)
            Else
                lblMachineID.Text = "-"
            End If

            ' This hidden value is the only link between the dialog and lnkSend_Click on the next
            ' postback.
            ctlRegistrationID.Value = objDevice.ID.ToString
        End If

        updOrderOrder.Update()

    End Sub
#End Region


    ''' <summary>
    ''' Clicking the current sort column flips the direction, while a new column starts ascending.
    ''' For example, Customer ascending clicked on Customer becomes descending, and then Model gives
    ''' Model ascending. The current page is kept.
    ''' </summary>
    Public Sub ReloadData(ByVal SortOrder As Models.DeviceTonerLevel.DeviceTonerLevelSortOrders)

        If Me.SortOrder = SortOrder Then
            'If the page gets reloaded toggle the sortorder
            Me.Descending = Not Me.Descending
        Else
            Me.SortOrder = SortOrder
            Me.Descending = False
        End If

        LoadData(ResetPage:=False)

    End Sub

    Public Sub lnkSort_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim lnkSort As LinkButton = DirectCast(sender, LinkButton)
        ' Lower-casing makes the match case-insensitive, and an unrecognized argument triggers no
        ' reload.
        Select Case lnkSort.CommandArgument.ToLower
            Case "customer"
                ReloadData(MICASAgent.Lib.Models.DeviceTonerLevel.DeviceTonerLevelSortOrders.Customer)
            Case "model"
                ReloadData(MICASAgent.Lib.Models.DeviceTonerLevel.DeviceTonerLevelSortOrders.Model)
            Case "location"
                ReloadData(MICASAgent.Lib.Models.DeviceTonerLevel.DeviceTonerLevelSortOrders.Location)
            Case "serial"
                ReloadData(MICASAgent.Lib.Models.DeviceTonerLevel.DeviceTonerLevelSortOrders.SerialNumber)
            Case "machineid"
                ReloadData(MICASAgent.Lib.Models.DeviceTonerLevel.DeviceTonerLevelSortOrders.MachineID)
            Case "tonercyan"
                ReloadData(MICASAgent.Lib.Models.DeviceTonerLevel.DeviceTonerLevelSortOrders.TonerCyan)
            Case "tonermagenta"
                ReloadData(MICASAgent.Lib.Models.DeviceTonerLevel.DeviceTonerLevelSortOrders.TonerMagenta)
            Case "toneryellow"
                ReloadData(MICASAgent.Lib.Models.DeviceTonerLevel.DeviceTonerLevelSortOrders.TonerYellow)
            Case "tonerblack"
                ReloadData(MICASAgent.Lib.Models.DeviceTonerLevel.DeviceTonerLevelSortOrders.TonerBlack)
            Case "monocount"
                ReloadData(MICASAgent.Lib.Models.DeviceTonerLevel.DeviceTonerLevelSortOrders.MonoCount)
            Case "colorcount"
                ReloadData(MICASAgent.Lib.Models.DeviceTonerLevel.DeviceTonerLevelSortOrders.ColorCount)
            Case "totalcount"
                ReloadData(MICASAgent.Lib.Models.DeviceTonerLevel.DeviceTonerLevelSortOrders.TotalCount)
            Case "scancount"
                ReloadData(MICASAgent.Lib.Models.DeviceTonerLevel.DeviceTonerLevelSortOrders.ScanCount)
            Case "manufacturer"
                ReloadData(MICASAgent.Lib.Models.DeviceTonerLevel.DeviceTonerLevelSortOrders.Manufacturer)
        End Select
        lnkSort = Nothing
    End Sub

    ''' <summary>
    ''' On the first read the sort is seeded from the "SortOrder" request value, or Customer if
    ''' absent. The value is stored as the enum name and parsed back with Enum.Parse, which accepts
    ''' a name or a number but throws on any other text.
    ''' </summary>
    Private Property SortOrder As Models.DeviceTonerLevel.DeviceTonerLevelSortOrders
        Get
            If ViewState("SortOrder") Is Nothing Then
                If Request("SortOrder") Is Nothing OrElse Request("SortOrder") = String.Empty Then
                    ViewState.Item("SortOrder") = Models.DeviceTonerLevel.DeviceTonerLevelSortOrders.Customer
                Else
                    ViewState.Item("SortOrder") = Request("SortOrder")
                End If

            End If

            Return CInt(System.Enum.Parse(GetType(Models.DeviceTonerLevel.DeviceTonerLevelSortOrders), ViewState.Item("SortOrder").ToString))
        End Get
        Set(value As Models.DeviceTonerLevel.DeviceTonerLevelSortOrders)
            ViewState.Item("SortOrder") = value.ToString
        End Set
    End Property

    ''' <summary>
    ''' Seeded on first read from the "Descending" request value, or False if absent; Boolean.Parse
    ''' accepts "True" or "False" in any case and throws on any other text.
    ''' </summary>
    Private Property Descending As Boolean
        Get
            If ViewState("Descending") Is Nothing Then

                If Request("Descending") Is Nothing OrElse Request("Descending") = String.Empty Then
                    ViewState.Item("Descending") = False
                Else
                    ViewState.Item("Descending") = Request("Descending")
                End If

            End If

            Return Boolean.Parse(ViewState.Item("Descending").ToString)
        End Get
        Set(value As Boolean)
            ViewState.Item("Descending") = value
        End Set
    End Property

#Region "Send Order"
    ''' <summary>
    ''' Sends the order that the user has selected
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub lnkSend_Click(sender As Object, e As EventArgs) Handles lnkSend.Click

        ' Colors are added in a fixed cyan, magenta, yellow, black order; with nothing checked an
        ' empty list is sent, since only the client-side validation runs before this.
        Dim toners As New List(Of TonerTypes)

        Dim provider As New Data.SqlCeProvider
        Dim settings As Data.MfpHelperSettings = provider.GetMfpHelperSettings
        provider = Nothing

        If chkCyan.Checked Then toners.Add(TonerTypes.Cyan)
        If chkMagenta.Checked Then toners.Add(TonerTypes.Magenta)
        If chkYellow.Checked Then toners.Add(TonerTypes.Yellow)
        If chkBlack.Checked Then toners.Add(TonerTypes.Black)


        Dim objAgentServices As New Proxy.AgentServices
        ' The registration ID comes from the hidden field filled by lnkOrderToner_Click;
        ' Guid.Parse throws if it is empty.
        objAgentServices.SendTonerOrder(settings.MFPHelperID, Guid.Parse(ctlRegistrationID.Value), toners)
        objAgentServices = Nothing

        ClearOrderTonerDialog()
        ' After sending, the dialog is cleared and the grid's current page reloaded, and the
        ' dialog panel is then refreshed so the cleared fields render.
        LoadData(ResetPage:=False)

        updOrderOrder.Update()

    End Sub
#End Region


End Class
End Namespace
