' Shows each device's meter readings (mono, color, combined and scan counts) at the start and at
' the finish of a chosen date range, plus the change over that period, in a paged and sortable
' repeater. Searching, paging and sorting all go through LoadData, which checks the two date
' boxes, fetches one page from the agent service for the configured helper ID, binds the repeater,
' and then refreshes the update panel and the export link. Sort column and direction are kept in
' ViewState, and the data fetch and the export URL both read them, so the export follows the
' on-screen order.
Imports RenlaNia.MICASAgent.Lib
Imports RenlaNia.MICASAgent.Lib.Models
Imports RenlaNia.MICASAgent.Lib.Proxy
Imports RenlaNia.MfpProxy.WebControls
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports RenlaNia.MICASAgent.Lib.Data

Namespace DashboardControls
Partial Public Class MetersPanel
    Inherits UserControlBase

    Private mintModuleid As Integer
    Private Const ACCESS_KEY As String = "YOUR-ACCESS-KEY"


    ''' <summary>
    ''' Localizes on every request and hides the date prompt, so an earlier error message goes away
    ''' unless LoadData shows it again later in the same request.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Put user code to initialize the page here

        LocalizePage()

        lblDatePrompt.Visible = False

        ' On the first request the export link stays hidden until a search succeeds, because
        ' GetExportURL needs both dates to parse.
        If Not IsPostBack Then
            ' Initial export link.
            lnkExport.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Localises the GUI components on the page
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub LocalizePage()
        ' Set before the Localize calls below so they all run with this setting.
        LocalizationUseControlName = False
        Localize(lblDateRange)
        Localize(lblDateRangeTo)
        Localize(lnkSearch)
        Localize(lnkExport)
        Localize(repDevices)
    End Sub


#Region " Data Load "

    ''' <summary>
    ''' ResetPage is True for a new search, which returns to the first page, and False for paging
    ''' and sorting, which keep the pager's current page. The result is always one of three states:
    ''' a prompt with an empty repeater, a silent empty repeater, or a bound page with the export
    ''' link shown.
    ''' </summary>
    Private Sub LoadData(ByVal ResetPage As Boolean)
        ' - input validation
        ' - initial assignments
        ' - load all data for paging (this might get big...)
        ' - render page 
        ' - fix up controls

        Dim blnHasError As Boolean = False
        Dim initDate As Date
        Dim endDate As Date

        ' The helper settings are read once, before validation, and the provider is released at
        ' once; only MFPHelperID is used later, and only by the fetch branch.
        Dim objProvider As New SqlCeProvider()
        Dim objSettings As MfpHelperSettings = objProvider.GetMfpHelperSettings()
        objProvider = Nothing

        ' Reset the page if we're told to.
        If ResetPage Then ctlPager.CurrentPage = 0

        ' - Input validation ----------------------------------------------------

        ' Can't load nothing!
        If txtStartDate.Text = "" OrElse txtFinishDate.Text = "" Then
            ' An empty box is reported before any parsing is tried, so this message wins over the
            ' ordering check.
            lblDatePrompt.Text = "Please select a date range."
            lblDatePrompt.Visible = True
            blnHasError = True
        ElseIf Date.TryParse(txtStartDate.Text, initDate) AndAlso Date.TryParse(txtFinishDate.Text, endDate) AndAlso initDate > endDate Then
            lblDatePrompt.Text = "Please select a finish date which is not less than the start date."
            lblDatePrompt.Visible = True
            blnHasError = True
        ElseIf Date.TryParse(txtStartDate.Text, initDate) AndAlso Date.TryParse(txtFinishDate.Text, endDate) Then


            Dim oProxy As New AgentServices()
            ' The server pages the rows. The call passes the pager's zero-based page index, its
            ' page size and the current sort state, and only that page comes back.
            Dim oData As List(Of DeviceMeter) = oProxy.GetDashboardMeters(objSettings.MFPHelperID(), initDate, endDate, ctlPager.CurrentPage, ctlPager.PageSize, SortOrder, Descending)
            repDevices.DataSource = oData
            repDevices.DataBind()
            oProxy = Nothing

            ' The pager's total row count is updated only when the returned list carries a total.
            ' Otherwise RowCount keeps whatever value it had before.
            If TypeOf oData Is OData.ICountable Then
                ctlPager.RowCount = CType(oData, OData.ICountable).TotalCount
            End If

            ' The buttons panel is shown only when the bound page has at least one row. The cast
            ' assumes the data source is an IList, which holds for the List bound just above.
            pnlButtons.Visible = CType(repDevices.DataSource, IList).Count > 0

            ' Update the export URL.
            lnkExport.Visible = True
            ' The export URL is built from the same date text and sort state used for the fetch,
            ' so the exported data matches the grid.
            lnkExport.NavigateUrl = GetExportURL()

        Else
            blnHasError = True
        End If

        ' Any validation failure clears the repeater and hides the export link, so stale rows and
        ' links from an earlier search are not left behind.
        If blnHasError Then
            lnkExport.Visible = False
            repDevices.DataSource = Nothing
            repDevices.DataBind()
        End If

        ' - Update display ------------------------------------------------------
        pnlUpdateDevices.Update()

    End Sub

    ''' <summary>
    ''' The pager has already moved to the new page, so the current page is kept rather than reset.
    ''' </summary>
    Private Sub ctlPager_PagerClicked(ByVal Index As Integer, ByVal PreviousIndex As Integer) Handles ctlPager.PagerClicked
        ' Load the data
        LoadData(False)
    End Sub

    ''' <summary>
    ''' A new search may return fewer rows, so it starts again from the first page.
    ''' </summary>
    Private Sub lnkSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSearch.Click
        ' Load the data
        LoadData(True)
    End Sub

#End Region

    ''' <summary>
    ''' Header items get the date captions and localized sort-link texts and then leave. Data items
    ''' of the four listed types fall through to fill their row. Every other item type, such as
    ''' footers and separators, is skipped.
    ''' </summary>
    Private Sub repDevices_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles repDevices.ItemDataBound
        Dim mdlDevice As DeviceMeter

        Select Case e.Item.ItemType
            Case ListItemType.Header
                ' The header captions copy the raw date box text, not the parsed dates, so they
                ' show exactly what the user typed.
                Dim objLblBeginningHeader As Literal = CType(e.Item.FindControl("lblBeginningHeader"), Literal)
                Dim objLblEndingHeader As Literal = CType(e.Item.FindControl("lblEndingHeader"), Literal)
                Dim objLblThisPeriodHeader As Literal = CType(e.Item.FindControl("lblThisPeriodHeader"), Literal)

                Dim objLnkSortByStartMonoCount As LinkButton = CType(e.Item.FindControl("lnkSortByStartMonoCount"), LinkButton)
                Dim objLnkSortByStartColorCount As LinkButton = CType(e.Item.FindControl("lnkSortByStartColorCount"), LinkButton)
                Dim objLnkSortByStartTotalCount As LinkButton = CType(e.Item.FindControl("lnkSortByStartTotalCount"), LinkButton)
                Dim objLnkSortByStartScanCount As LinkButton = CType(e.Item.FindControl("lnkSortByStartScanCount"), LinkButton)
                Dim objLnkSortByEndMonoCount As LinkButton = CType(e.Item.FindControl("lnkSortByEndMonoCount"), LinkButton)
                Dim objLnkSortByEndColorCount As LinkButton = CType(e.Item.FindControl("lnkSortByEndColorCount"), LinkButton)
                Dim objLnkSortByEndTotalCount As LinkButton = CType(e.Item.FindControl("lnkSortByEndTotalCount"), LinkButton)
                Dim objLnkSortByEndScanCount As LinkButton = CType(e.Item.FindControl("lnkSortByEndScanCount"), LinkButton)
                Dim objLnkSortByPeriodMonoCount As LinkButton = CType(e.Item.FindControl("lnkSortByPeriodMonoCount"), LinkButton)
                Dim objLnkSortByPeriodColorCount As LinkButton = CType(e.Item.FindControl("lnkSortByPeriodColorCount"), LinkButton)
                Dim objLnkSortByPeriodTotalCount As LinkButton = CType(e.Item.FindControl("lnkSortByPeriodTotalCount"), LinkButton)
                Dim objLnkSortByPeriodScanCount As LinkButton = CType(e.Item.FindControl("lnkSortByPeriodScanCount"), LinkButton)

                objLblBeginningHeader.Text = txtStartDate.Text
                objLblEndingHeader.Text = txtFinishDate.Text
                objLblThisPeriodHeader.Text = txtStartDate.Text & " - " & txtFinishDate.Text

                ' The start, end and period column groups reuse the same four localization keys,
                ' so each group shows the same headings.
                objLnkSortByStartMonoCount.Text = Localize("MonochromeHeading", "Mono")
                objLnkSortByStartColorCount.Text = Localize("ColorHeading", "Color")
                objLnkSortByStartTotalCount.Text = Localize("TotalHeading", "Total")
                objLnkSortByStartScanCount.Text = Localize("ScansHeading", "Scans")

                objLnkSortByEndMonoCount.Text = Localize("MonochromeHeading", "Mono")
                objLnkSortByEndColorCount.Text = Localize("ColorHeading", "Color")
                objLnkSortByEndTotalCount.Text = Localize("TotalHeading", "Total")
                objLnkSortByEndScanCount.Text = Localize("ScansHeading", "Scans")

                objLnkSortByPeriodMonoCount.Text = Localize("MonochromeHeading", "Mono")
                objLnkSortByPeriodColorCount.Text = Localize("ColorHeading", "Color")
                objLnkSortByPeriodTotalCount.Text = Localize("TotalHeading", "Total")
                objLnkSortByPeriodScanCount.Text = Localize("ScansHeading", "Scans")
                Exit Sub
            ' This empty case only keeps these item types away from the Case Else exit; their work
            ' follows the Select.
            Case ListItemType.Item, ListItemType.AlternatingItem, ListItemType.SelectedItem, ListItemType.EditItem
            Case Else
                Exit Sub
        End Select

        ' Each data item is one DeviceMeter from the list bound in LoadData.
        mdlDevice = CType(e.Item.DataItem, DeviceMeter)

        Dim objLblModel As Literal = CType(e.Item.FindControl("lblModel"), Literal)
        Dim objLblManufacturer As Literal = CType(e.Item.FindControl("lblManufacturer"), Literal)
        Dim objLblSerial As Literal = CType(e.Item.FindControl("lblSerial"), Literal)
        Dim objLblLocation As Literal = CType(e.Item.FindControl("lblLocation"), Literal)
        Dim objLnkNetworkAddress As HyperLink = CType(e.Item.FindControl("lnkNetworkAddress"), HyperLink)

        Dim objLblStartMonochromeCount As Literal = CType(e.Item.FindControl("lblStartMonochromeCount"), Literal)
        Dim objLblStartColorCount As Literal = CType(e.Item.FindControl("lblStartColorCount"), Literal)
        Dim objLblStartBothCount As Literal = CType(e.Item.FindControl("lblStartBothCount"), Literal)
        Dim objLblStartScanCount As Literal = CType(e.Item.FindControl("lblStartScanCount"), Literal)

        Dim objLblEndMonochromeCount As Literal = CType(e.Item.FindControl("lblEndMonochromeCount"), Literal)
        Dim objLblEndColorCount As Literal = CType(e.Item.FindControl("lblEndColorCount"), Literal)
        Dim objLblEndBothCount As Literal = CType(e.Item.FindControl("lblEndBothCount"), Literal)
        Dim objLblEndScanCount As Literal = CType(e.Item.FindControl("lblEndScanCount"), Literal)

        Dim objLblPeriodMonochromeCount As Literal = CType(e.Item.FindControl("lblPeriodMonochromeCount"), Literal)
        Dim objLblPeriodColorCount As Literal = CType(e.Item.FindControl("lblPeriodColorCount"), Literal)
        Dim objLblPeriodBothCount As Literal = CType(e.Item.FindControl("lblPeriodBothCount"), Literal)
        Dim objLblPeriodScanCount As Literal = CType(e.Item.FindControl("lblPeriodScanCount"), Literal)

        ' The model name is preferred. When it is missing or empty, the product name is used
        ' instead, and if both are missing the literal keeps its template text.
        If mdlDevice.Model Is Nothing OrElse mdlDevice.Model.Name = String.Empty Then
            If mdlDevice.Product IsNot Nothing Then objLblModel.Text = mdlDevice.Product.Name
        Else
            objLblModel.Text = mdlDevice.Model.Name
        End If
        objLblManufacturer.Text = mdlDevice.Manufacturer
        objLblSerial.Text = mdlDevice.SerialNumber
        'HTML encode the location so that it displays correctly in the page
        objLblLocation.Text = Server.HtmlEncode(mdlDevice.Location)


        ' The address is looked up by device ID. The raw text "USB" marks a USB-connected device
        ' and is compared before it is localized below.
        objLnkNetworkAddress.Text = Dashboard.GetNetworkAddress(mdlDevice.ID())
        ' Don't link on USB-connected devices, or blank network address'
        If objLnkNetworkAddress.Text <> String.Empty AndAlso objLnkNetworkAddress.Text <> "USB" Then
            objLnkNetworkAddress.NavigateUrl = "http" & Uri.SchemeDelimiter & objLnkNetworkAddress.Text
        End If
        ' Localization is applied only after the link decision, so a translated USB label cannot
        ' be turned into a link.
        If objLnkNetworkAddress.Text = "USB" Then objLnkNetworkAddress.Text = LocalizeGlobal("USB", "USB")


        ' "N0" formats with group separators and no decimals in the current culture, so 1234567
        ' shows as 1,234,567 under en-US.
        objLblStartMonochromeCount.Text = mdlDevice.StartCounter.Monochrome.ToString("N0")
        objLblStartColorCount.Text = mdlDevice.StartCounter.Color.ToString("N0")
        ' The combined count is color plus mono and leaves scans out. For example, mono 1,000 and
        ' color 250 show as 1,250.
        objLblStartBothCount.Text = (mdlDevice.StartCounter.Color + mdlDevice.StartCounter.Monochrome).ToString("N0")
        objLblStartScanCount.Text = mdlDevice.StartCounter.Scanner.ToString("N0")

        objLblEndMonochromeCount.Text = mdlDevice.FinishCounter.Monochrome.ToString("N0")
        objLblEndColorCount.Text = mdlDevice.FinishCounter.Color.ToString("N0")
        objLblEndBothCount.Text = (mdlDevice.FinishCounter.Color + mdlDevice.FinishCounter.Monochrome).ToString("N0")
        objLblEndScanCount.Text = mdlDevice.FinishCounter.Scanner.ToString("N0")

        ' Period values are finish minus start. For example, start mono 1,000 and finish mono
        ' 1,450 show as 450. A finish counter lower than the start gives a negative figure.
        objLblPeriodMonochromeCount.Text = (mdlDevice.FinishCounter.Monochrome - mdlDevice.StartCounter.Monochrome).ToString("N0")
        objLblPeriodColorCount.Text = (mdlDevice.FinishCounter.Color - mdlDevice.StartCounter.Color).ToString("N0")
        ' The period total is the difference of the two combined totals, which equals the sum of
        ' the mono and color period values.
        objLblPeriodBothCount.Text = ((mdlDevice.FinishCounter.Color + mdlDevice.FinishCounter.Monochrome) - (mdlDevice.StartCounter.Color + mdlDevice.StartCounter.Monochrome)).ToString("N0")
        objLblPeriodScanCount.Text = (mdlDevice.FinishCounter.Scanner - mdlDevice.StartCounter.Scanner).ToString("N0")
    End Sub

#Region " Export "

    ''' <summary>
    ''' The function builds a link to the export handler from the same dates and sort state the grid
    ''' uses. Dates use the "u" pattern (yyyy-MM-dd HH:mm:ssZ), the sort order is its enum name and
    ''' the direction is "True" or "False". It returns an empty string if either date fails to
    ''' parse.
    ''' </summary>
    Private Function GetExportURL() As String
        ' Not controllable by the user, so don't need to bother validating.
        Dim initDate As Date
        Dim endDate As Date

        If Date.TryParse(txtStartDate.Text, initDate) AndAlso Date.TryParse(txtFinishDate.Text, endDate) Then
            Return ResolveUrl("~/dashboardcontrols/dashboard.Export.ashx") & _
                "?type=" & Dashboard.ExportType.Meters & _
                "&start=" & initDate.ToString("u") & _
                "&finish=" & endDate.ToString("u") & _
                "&sortorder=" & SortOrder.ToString() & _
                "&sortdescending=" & Descending.ToString()
        Else
            Return ""
        End If
    End Function

#End Region

#Region " Sorting "


    ''' <summary>
    ''' Choosing the column already in use flips the direction. Choosing a new column sorts it
    ''' ascending. The reload keeps the current page instead of going back to the first one.
    ''' </summary>
    Public Sub ReloadData(ByVal SortOrder As DeviceMeter.DeviceMeterSortOrders)
        ' - determine sort order / direction 
        ' - load first page

        ' - Determine sort order / direction ------------------------------------

        If Me.SortOrder = SortOrder Then
            Descending = Not Descending
        Else
            Me.SortOrder = SortOrder
            Descending = False
        End If

        ' - Load data -----------------------------------------------------------

        LoadData(False)

    End Sub

    ''' <summary>
    ''' There is no Handles clause, so each sort link must be wired to this handler. The
    ''' CommandArgument is lowercased, so matching ignores case, and an argument not listed below
    ''' does nothing.
    ''' </summary>
    Public Sub lnkSort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' - identify sort target
        ' - reload the data

        Dim lnkSort As LinkButton = CType(sender, LinkButton)

        Select Case lnkSort.CommandArgument.ToLower
            Case "customer" : ReloadData(DeviceMeter.DeviceMeterSortOrders.Customer)
            Case "model" : ReloadData(DeviceMeter.DeviceMeterSortOrders.Model)
            Case "location" : ReloadData(DeviceMeter.DeviceMeterSortOrders.Location)
            Case "serial" : ReloadData(DeviceMeter.DeviceMeterSortOrders.SerialNumber)
            Case "startmonocount" : ReloadData(DeviceMeter.DeviceMeterSortOrders.StartMonoCount)
            Case "startcolorcount" : ReloadData(DeviceMeter.DeviceMeterSortOrders.StartColorCount)
            Case "starttotalcount" : ReloadData(DeviceMeter.DeviceMeterSortOrders.StartTotalCount)
            Case "endmonocount" : ReloadData(DeviceMeter.DeviceMeterSortOrders.EndMonoCount)
            Case "endcolorcount" : ReloadData(DeviceMeter.DeviceMeterSortOrders.EndColorCount)
            Case "endtotalcount" : ReloadData(DeviceMeter.DeviceMeterSortOrders.EndTotalCount)
            Case "periodmonocount" : ReloadData(DeviceMeter.DeviceMeterSortOrders.PeriodMonoCount)
            Case "periodcolorcount" : ReloadData(DeviceMeter.DeviceMeterSortOrders.PeriodColorCount)
            Case "periodtotalcount" : ReloadData(DeviceMeter.DeviceMeterSortOrders.PeriodTotalCount)
            Case "startscancount" : ReloadData(DeviceMeter.DeviceMeterSortOrders.StartScanCount)
            Case "endscancount" : ReloadData(DeviceMeter.DeviceMeterSortOrders.EndScanCount)
            Case "periodscancount" : ReloadData(DeviceMeter.DeviceMeterSortOrders.PeriodScanCount)
            Case "manufacturer" : ReloadData(DeviceMeter.DeviceMeterSortOrders.Manufacturer)
        End Select

        lnkSort = Nothing
    End Sub

    ''' <summary>
    ''' On first read, ViewState is seeded from the request's SortOrder value, or Model when that
    ''' value is absent or empty. The stored value is always turned back into an enum through
    ''' Enum.Parse, so a request value that is not a valid name or number throws ArgumentException.
    ''' </summary>
    Private Property SortOrder() As DeviceMeter.DeviceMeterSortOrders
        Get
            If ViewState("SortOrder") Is Nothing Then
                ' Default.
                If Request("SortOrder") Is Nothing OrElse Request("SortOrder") = String.Empty Then
                    ViewState("SortOrder") = DeviceMeter.DeviceMeterSortOrders.Model
                Else
                    ViewState("SortOrder") = Request("SortOrder")
                End If
            End If

            Return CType([Enum].Parse(GetType(DeviceMeter.DeviceMeterSortOrders), ViewState("SortOrder").ToString()), DeviceMeter.DeviceMeterSortOrders)
        End Get
        Set(ByVal Value As DeviceMeter.DeviceMeterSortOrders)
            ' The name is stored as a string so the getter's ToString and Enum.Parse round-trip
            ' works.
            ViewState("SortOrder") = Value.ToString
        End Set
    End Property

    ''' <summary>
    ''' The direction is seeded the same way as SortOrder, defaulting to False. Boolean.Parse
    ''' accepts "True" or "False" in any case and throws FormatException for any other request text.
    ''' </summary>
    Private Property Descending() As Boolean
        Get
            If ViewState("Descending") Is Nothing Then
                ' Default.
                If Request("Descending") Is Nothing OrElse Request("Descending") = String.Empty Then
                    ViewState("Descending") = False
                Else
                    ViewState("Descending") = Request("Descending")
                End If
            End If

            Return Boolean.Parse(ViewState("Descending").ToString())
        End Get
        Set(ByVal Value As Boolean)
            ViewState("Descending") = Value
        End Set
    End Property


    Public ReadOnly Property FullHistoryDateStart() As Date
        Get
            ' The start falls on the first day of the month four months back, at midnight. For
            ' example, on the 17th, 16 days are subtracted to reach the 1st, Date drops the time,
            ' and AddMonths(-4) moves back four months.
            Return Now.AddDays(-(Now.Day - 1)).Date().AddMonths(-4)
        End Get
    End Property

    Public ReadOnly Property FullHistoryDateFinish() As Date
        Get
            ' Today at midnight; the time of day is dropped.
            Return Now.Date
        End Get
    End Property

#End Region



End Class
End Namespace
