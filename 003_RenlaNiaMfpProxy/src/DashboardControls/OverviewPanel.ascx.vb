' Shows device-reporting counts, page totals by job type for monochrome, colour and combined, and
' Sharp versus OEM page splits, each as labels plus chart images. The first GET only localizes the
' captions and registers a script that shows a progress element and posts back to the update
' panel. The panel's Load handler sees itself as the event target and calls LoadData. LoadData
' reads the helper ID from SqlCeProvider, fetches a DashboardSummary through AgentServices, raises
' EnableAlerts for the host, fills every label and points each chart image at the
' RenderSimpleGraph handler with comma-separated values in the query string.
Option Strict On
Option Explicit On

Imports System.Web
Imports RenlaNia.MICASAgent.Lib
Imports RenlaNia.MICASAgent.Lib.Data
Imports RenlaNia.MICASAgent.Lib.Proxy
Imports RenlaNia.MICASAgent.Lib.Models

Namespace DashboardControls
Public Class OverviewPanel
    Inherits UserControlBase

    Private mintModuleID As Integer

    ''' <summary>
    ''' App-relative path of the chart handler. Every chart URL built in LoadData starts with it,
    ''' then appends datatype, charttype, size, display flags and a values list as query parameters.
    ''' </summary>
    Private Const SIMPLEGRAPH_URL As String = "~\DashboardControls\Dashboard.RenderSimpleGraph.ashx"

    ''' <summary>
    ''' Raised once per LoadData with the summary's DashboardAlertsEnabled flag, before any label is
    ''' filled, so a host handling it can react in the same postback.
    ''' </summary>
    Public Event EnableAlerts(Enable As Boolean)

    ''' <summary>
    ''' Runs on every request, full or partial, so captions and links are rebuilt each time. The
    ''' summary itself is loaded only through the update panel postback started below.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        LocalizePage()

        ' Each link's href becomes an in-page fragment naming the matching panel's rendered
        ' ClientID. Using ClientID rather than the server ID keeps the fragment correct when the
        ' control sits inside naming containers.
        lnkMono.Attributes("href") = "#" & pnlMonochrome.ClientID
        lnkColor.Attributes("href") = "#" & pnlColor.ClientID
        lnkAll.Attributes("href") = "#" & pnlAll.ClientID

        ' The export handler path is resolved against the application root, and the summary export
        ' type is passed as the type query parameter.
        lnkExportSummary.NavigateUrl = ResolveUrl("~/dashboardcontrols/dashboard.Export.ashx") & "?type=" & Dashboard.ExportType.Summary

        'Check if this is the first time the page has been loaded
        'The javascript below will initiate a PostBack to the UpdatePanel
        'If we load the data on the initial load (page_load for full page)
        'the update panel stops working correctly
        If IsPostBack = False Then
            ' On the first GET only, the startup script shows the progress element and calls
            ' __doPostBack with the update panel's ClientID as the event target.
            ' pnlUpdateOverview_Load matches that target and loads the data, so the figures arrive
            ' in a follow-up postback. Registering under the key "LoadData" for this type means a
            ' second registration in the same request is ignored.
            Page.ClientScript.RegisterStartupScript(GetType(OverviewPanel), "LoadData", "jQuery('#" & ctlProgress.ClientID & "').show();__doPostBack('" & pnlUpdateOverview.ClientID & "', 'pnlUpdateOverview');", True)
        End If
    End Sub

    ''' <summary>
    ''' Replaces captions with localized strings, passing the markup text as the second argument of
    ''' each Localize(key, text) call. Keys such as PrintLabel, TotalLabel and SharpHeading are
    ''' reused across sections, so one translation covers matching captions. The colour section has
    ''' no fax-received caption, in line with LoadData, which shows no colour fax counter.
    ''' </summary>
    Public Sub LocalizePage()
        ' Set first so that it is in effect for every Localize call that follows.
        LocalizationUseControlName = False

        Localize(lnkExportSummary)

        'legend
        Localize(ctlOverviewLegend)
        Localize(ctlDevicesLabel)
        Localize(ctlNewLabel)
        Localize(ctlNotReportingLabel)
        Localize(ctlNeverReportedLabel)

        Localize(ctlTotalsLegend)

        'mono/color/all links
        Localize(lnkMono)
        Localize(lnkColor)
        Localize(lnkAll)

        'mono
        lblPagesMono.Text = Localize("MonochromeHeading", lblPagesMono.Text)

        'color
        lblPagesColor.Text = Localize("ColorHeading", lblPagesColor.Text)

        ctlMonoPrintLabel.Text = Localize("PrintLabel", ctlMonoPrintLabel.Text)
        ctlMonoCopyLabel.Text = Localize("CopyLabel", ctlMonoCopyLabel.Text)
        ctlMonoScanLabel.Text = Localize("ScanLabel", ctlMonoScanLabel.Text)
        ctlMonoDocFileLabel.Text = Localize("DocFileLabel", ctlMonoDocFileLabel.Text)
        ctlMonoFaxReceivedLabel.Text = Localize("FaxReceivedLabel", ctlMonoFaxReceivedLabel.Text)
        ctlMonoOtherLabel.Text = Localize("OtherLabel", ctlMonoOtherLabel.Text)
        ctlMonoTotalLabel.Text = Localize("TotalLabel", ctlMonoTotalLabel.Text)

        ctlColorPrintLabel.Text = Localize("PrintLabel", ctlColorPrintLabel.Text)
        ctlColorCopyLabel.Text = Localize("CopyLabel", ctlColorCopyLabel.Text)
        ctlColorScanLabel.Text = Localize("ScanLabel", ctlColorScanLabel.Text)
        ctlColorDocFileLabel.Text = Localize("DocFileLabel", ctlColorDocFileLabel.Text)
        ctlColorOtherLabel.Text = Localize("OtherLabel", ctlColorOtherLabel.Text)
        ctlColorTotalLabel.Text = Localize("TotalLabel", ctlColorTotalLabel.Text)

        ctlAllPrintLabel.Text = Localize("PrintLabel", ctlAllPrintLabel.Text)
        ctlAllCopyLabel.Text = Localize("CopyLabel", ctlAllCopyLabel.Text)
        ctlAllScanLabel.Text = Localize("ScanLabel", ctlAllScanLabel.Text)
        ctlAllDocFileLabel.Text = Localize("DocFileLabel", ctlAllDocFileLabel.Text)
        ctlAllFaxReceivedLabel.Text = Localize("FaxReceivedLabel", ctlAllFaxReceivedLabel.Text)
        ctlAllOtherLabel.Text = Localize("OtherLabel", ctlAllOtherLabel.Text)
        ctlAllTotalLabel.Text = Localize("TotalLabel", ctlAllTotalLabel.Text)

        'Device Legend
        Localize(ctlDevicesLegend)
        ' SharpHeading and OEMHeading are shared by the devices legend and the pages legend below.
        ctlSharpDevicesReportingLabel.Text = Localize("SharpHeading", ctlSharpDevicesReportingLabel.Text)
        ctlOEMDevicesReportingLabel.Text = Localize("OEMHeading", ctlOEMDevicesReportingLabel.Text)
        ctlTotalDevicesReportingLabel.Text = Localize("TotalLabel", ctlTotalDevicesReportingLabel.Text)

        'Pages Legend
        Localize(ctlPagesLegend)
        ctlPagesGraphSharpHeading.Text = Localize("SharpHeading", ctlPagesGraphSharpHeading.Text)
        ctlPagesGraphOEMHeading.Text = Localize("OEMHeading", ctlPagesGraphOEMHeading.Text)
        ctlPagesGraphTotalHeading.Text = Localize("TotalHeading", ctlPagesGraphTotalHeading.Text)
        ctlPagesGraphMonoHeading.Text = Localize("MonochromeHeading", ctlPagesGraphMonoHeading.Text)
        ctlPagesGraphColorHeading.Text = Localize("ColorHeading", ctlPagesGraphColorHeading.Text)
        ctlPagesGraphBothHeading.Text = Localize("BothHeading", ctlPagesGraphBothHeading.Text)
    End Sub

    ''' <summary>
    ''' Fetches one DashboardSummary and writes it into all labels and chart URLs; it is called from
    ''' pnlUpdateOverview_Load. GetCounterText supplies display text for a counter, and
    ''' GetCounterValue supplies the numbers used for sums, percentages and chart values. Derived
    ''' totals are therefore computed here rather than read from the summary. objSummary is used
    ''' without a null check, so GetDashboardSummary must return an object for this method to
    ''' complete.
    ''' </summary>
    Public Sub LoadData()
        Dim objSummary As DashboardSummary = Nothing
        Dim objProvider As New SqlCeProvider
        ' Only MFPHelperID from the stored settings is used; it selects which summary the agent
        ' service returns.
        Dim settings As MfpHelperSettings = objProvider.GetMfpHelperSettings()
        objProvider = Nothing
        Dim agent As New AgentServices
        objSummary = agent.GetDashboardSummary(settings.MFPHelperID)
        agent = Nothing

        RaiseEvent EnableAlerts(objSummary.DashboardAlertsEnabled)

        'OVERVIEW
        lblNewDevices.Text = objSummary.GetCounterText(DashboardSummary.DashboardCounter.DashboardCounterTypes.NewDeviceCount)
        lblNotReporting.Text = objSummary.GetCounterText(DashboardSummary.DashboardCounter.DashboardCounterTypes.DeviceNotReportingCount)
        lblNeverReported.Text = objSummary.GetCounterText(DashboardSummary.DashboardCounter.DashboardCounterTypes.NoReportCount)
        lblMachines.Text = objSummary.GetCounterText(DashboardSummary.DashboardCounter.DashboardCounterTypes.DeviceReportingCount)

        ' The reporting-device count is the base for both brand percentages. When it is 0, the
        ' percent labels keep their existing text instead of showing a division result. For
        ' example, 30 Sharp and 10 third-party devices out of 40 give 75.0% and 25.0%.
        Dim totalDevices As Double = objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.DeviceReportingCount)
        lblSharpDevicesReporting.Text = objSummary.GetCounterText(DashboardSummary.DashboardCounter.DashboardCounterTypes.SharpReportingDeviceCount)
        If totalDevices > 0 Then
            lblSharpDevicesReportingPercent.Text = (objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.SharpReportingDeviceCount) / totalDevices * 100.0).ToString("0.0") & "%"
        End If

        lblNonSharpDevicesReporting.Text = objSummary.GetCounterText(DashboardSummary.DashboardCounter.DashboardCounterTypes.ThirdPartyReportingDeviceCount)
        If totalDevices > 0 Then
            lblNonSharpDevicesReportingPercent.Text = (objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.ThirdPartyReportingDeviceCount) / totalDevices * 100.0).ToString("0.0") & "%"
        End If

        lblTotalDevicesReporting.Text = objSummary.GetCounterText(DashboardSummary.DashboardCounter.DashboardCounterTypes.DeviceReportingCount)

        ' The device pie receives the Sharp count first, then the third-party count, joined by a
        ' comma.
        Dim strOverviewValues As String = objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.SharpReportingDeviceCount).ToString & "," & objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.ThirdPartyReportingDeviceCount).ToString
        ' The r parameter is a new GUID on each load, so the image URL differs every time and the
        ' browser cannot reuse a cached chart; every chart below follows the same pattern.
        imgDevicesGraph.ImageUrl = SIMPLEGRAPH_URL & "?datatype=" & RenderSimpleGraph.DataTypes.DeviceCountSummary & "&charttype=Pie&height=150&width=300&ShowDataPointLabels=False&ShowXAxisLabels=False&values=" & strOverviewValues & "&r=" & Guid.NewGuid.ToString

        'MONOCHROME
        lblMonoPrint.Text = objSummary.GetCounterText(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoPrintTotal)
        lblMonoCopy.Text = objSummary.GetCounterText(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoCopyTotal)
        lblMonoScan.Text = objSummary.GetCounterText(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoScanTotal)
        lblMonoDocFile.Text = objSummary.GetCounterText(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoDocFileTotal)
        lblMonoFaxReceived.Text = objSummary.GetCounterText(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoFaxReceivedTotal)
        lblMonoOther.Text = objSummary.GetCounterText(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoOtherTotal)
        ' The monochrome total is the sum of the six mono counters shown above, formatted with N0
        ' (group separators, no decimals). For example, 1200 + 300 + 0 + 0 + 50 + 0 gives 1,550 in
        ' an en-US culture. The colour total below sums only five counters because there is no
        ' colour fax-received counter.
        lblMonoTotal.Text = (objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoPrintTotal) + objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoCopyTotal) + objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoScanTotal) + objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoDocFileTotal) + objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoFaxReceivedTotal) + objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoOtherTotal)).ToString("N0")

        'COLOR
        lblColorPrint.Text = objSummary.GetCounterText(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorPrintTotal)
        lblColorCopy.Text = objSummary.GetCounterText(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorCopyTotal)
        lblColorScan.Text = objSummary.GetCounterText(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorScanTotal)
        lblColorDocFile.Text = objSummary.GetCounterText(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorDocFileTotal)
        lblColorOther.Text = objSummary.GetCounterText(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorOtherTotal)
        lblColorTotal.Text = (objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorPrintTotal) + objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorCopyTotal) + objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorScanTotal) + objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorDocFileTotal) + objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorOtherTotal)).ToString("N0")

        'ALL
        lblAllPrint.Text = (objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoPrintTotal) + objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorPrintTotal)).ToString("N0")
        lblAllCopy.Text = (objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoCopyTotal) + objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorCopyTotal)).ToString("N0")
        lblAllScan.Text = (objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoScanTotal) + objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorScanTotal)).ToString("N0")
        lblAllDocFile.Text = (objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoDocFileTotal) + objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorDocFileTotal)).ToString("N0")
        lblAllOther.Text = (objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoOtherTotal) + objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorOtherTotal)).ToString("N0")
        ' The combined fax-received figure comes from the monochrome counter alone. Each other
        ' combined row adds the mono and colour counters of the same job type.
        lblAllFaxReceived.Text = objSummary.GetCounterText(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoFaxReceivedTotal)
        ' Adds all eleven counters, so it equals the monochrome total plus the colour total; for
        ' example, 1,550 + 450 gives 2,000.
        lblAllTotal.Text = (objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoPrintTotal) + objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorPrintTotal) + objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoCopyTotal) + objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorCopyTotal) + objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoScanTotal) + objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorScanTotal) + objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoDocFileTotal) + objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorDocFileTotal) + objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoFaxReceivedTotal) + objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoOtherTotal) + objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorOtherTotal)).ToString("N0")

        ' Bar values are print, copy, scan, doc-file and other, in that order. The fax-received
        ' counter counts toward the monochrome total label but is left out of this chart, so the
        ' bars need not add up to that label.
        Dim strMonoValues As String = objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoPrintTotal).ToString & "," & objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoCopyTotal).ToString & "," & objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoScanTotal).ToString & "," & objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoDocFileTotal).ToString & "," & objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoOtherTotal).ToString
        imgMonochromeTotals.ImageUrl = SIMPLEGRAPH_URL & "?datatype=" & RenderSimpleGraph.DataTypes.JobCounterSummary & "&charttype=Bar&height=120&width=250&ShowDataPointLabels=True&ShowXAxisLabels=False&ShowLegend=False&values=" & strMonoValues & "&r=" & Guid.NewGuid.ToString

        Dim strColorValues As String = objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorPrintTotal).ToString & "," & objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorCopyTotal).ToString & "," & objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorScanTotal).ToString & "," & objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorDocFileTotal).ToString & "," & objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorOtherTotal).ToString
        imgColorTotals.ImageUrl = SIMPLEGRAPH_URL & "?datatype=" & RenderSimpleGraph.DataTypes.JobCounterSummary & "&charttype=Bar&height=120&width=250&ShowDataPointLabels=True&ShowXAxisLabels=False&ShowLegend=False&values=" & strColorValues & "&r=" & Guid.NewGuid.ToString

        ' Each combined bar is the mono plus colour sum for one job type, in the same five-value
        ' order as the mono and colour charts, so the three bar charts line up category by
        ' category.
        Dim strAllValues As String = (objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoPrintTotal) + objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorPrintTotal)).ToString & "," & (objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoCopyTotal) + objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorCopyTotal)).ToString & "," & (objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoScanTotal) + objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorScanTotal)).ToString & "," & (objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoDocFileTotal) + objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorDocFileTotal)).ToString & "," & (objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoOtherTotal) + objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorOtherTotal)).ToString
        imgAllTotals.ImageUrl = SIMPLEGRAPH_URL & "?datatype=" & RenderSimpleGraph.DataTypes.JobCounterSummary & "&charttype=Bar&height=120&width=250&ShowDataPointLabels=True&ShowXAxisLabels=False&ShowLegend=False&values=" & strAllValues & "&r=" & Guid.NewGuid.ToString

        'TOTAL PAGES
        Dim strLifetimeValues As String = objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoCopyTotal).ToString & "," & objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoPrintTotal).ToString & "," & objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoFaxReceivedTotal).ToString

        ' The Sharp pie gets the monochrome value first, then the colour value; the OEM and total
        ' pies below use the same mono-then-colour order.
        Dim strSharpValues As String = objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoTotalSharp).ToString & "," & objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorTotalSharp).ToString
        imgSharpPages.ImageUrl = SIMPLEGRAPH_URL & "?datatype=" & RenderSimpleGraph.DataTypes.PagesSummary & "&charttype=Pie&height=140&width=160&ShowDataPointLabels=False&ShowXAxisLabels=False&ShowLegend=False&values=" & strSharpValues & "&r=" & Guid.NewGuid.ToString

        Dim strOEMValues As String = objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoTotalOEM).ToString & "," & objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorTotalOEM).ToString
        imgOEMPages.ImageUrl = SIMPLEGRAPH_URL & "?datatype=" & RenderSimpleGraph.DataTypes.PagesSummary & "&charttype=Pie&height=140&width=160&ShowDataPointLabels=False&ShowXAxisLabels=False&ShowLegend=False&values=" & strOEMValues & "&r=" & Guid.NewGuid.ToString

        ' dblMonoTotal is taken from the monochrome Sharp/OEM pair and dblColorTotal from the
        ' colour pair. Both percentage labels below are shares of their total. For example, 600
        ' and 400 give 60.0% monochrome and 40.0% colour.
        Dim dblMonoTotal As Double = objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoTotalSharp, DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoTotalOEM)
        Dim dblColorTotal As Double = objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorTotalSharp, DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorTotalOEM)
        ' This sum is the denominator for both total-percent labels further down, and each
        ' division is guarded by a check that it is above zero.
        Dim dblTotalBase As Double = dblMonoTotal + dblColorTotal

        ' Built from the same two-argument calls as dblMonoTotal and dblColorTotal, so the total
        ' pie's two slices match those figures.
        Dim strMonoColorValues As String = objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoTotalSharp, DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoTotalOEM).ToString & "," & objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorTotalSharp, DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorTotalOEM).ToString
        imgTotalPages.ImageUrl = SIMPLEGRAPH_URL & "?datatype=" & RenderSimpleGraph.DataTypes.PagesSummary & "&charttype=Pie&height=140&width=160&ShowDataPointLabels=False&ShowXAxisLabels=False&ShowLegend=False&values=" & strMonoColorValues & "&r=" & Guid.NewGuid.ToString

        ' The three pies are hidden only when each of the three value strings is exactly "0,0"; a
        ' Double zero converts to "0". Visibility is set in both branches because controls keep
        ' their Visible state across postbacks, so pies hidden earlier reappear once data exists.
        If strSharpValues = "0,0" AndAlso strOEMValues = "0,0" AndAlso strMonoColorValues = "0,0" Then
            imgTotalPages.Visible = False
            imgOEMPages.Visible = False
            imgSharpPages.Visible = False
        Else
            imgTotalPages.Visible = True
            imgOEMPages.Visible = True
            imgSharpPages.Visible = True
        End If

        'Mono
        lblPagesMonoSharp.Text = objSummary.GetCounterText(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoTotalSharp)
        ' GetCounterPercentText gets the row's own counter first and the same brand's other colour
        ' mode second; the OEM row below follows the same pattern.
        lblPagesPercentMonoSharp.Text = objSummary.GetCounterPercentText(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoTotalSharp, DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorTotalSharp)

        lblPagesMonoOEM.Text = objSummary.GetCounterText(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoTotalOEM)
        lblPagesPercentMonoOEM.Text = objSummary.GetCounterPercentText(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoTotalOEM, DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorTotalOEM)

        ' This label uses the same Sharp/OEM monochrome pair as dblMonoTotal, so the label and its
        ' percentage come from the same counters.
        lblPagesTotalMono.Text = objSummary.GetCounterText(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoTotalSharp, DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoTotalOEM)

        ' Without this guard, 0/0 in Double gives NaN and the label would read "NaN%"; with it,
        ' the label keeps its previous text.
        If dblTotalBase > 0 Then
            lblPagesPercentMonoTotal.Text = (dblMonoTotal / dblTotalBase * 100.0).ToString("0.0") & "%"
        End If

        'Color
        lblPagesColorSharp.Text = objSummary.GetCounterText(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorTotalSharp)
        ' The colour rows mirror the mono rows with the arguments swapped: the colour counter
        ' comes first and the same brand's mono counter second.
        lblPagesPercentColorSharp.Text = objSummary.GetCounterPercentText(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorTotalSharp, DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoTotalSharp)

        lblPagesColorOEM.Text = objSummary.GetCounterText(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorTotalOEM)
        lblPagesPercentColorOEM.Text = objSummary.GetCounterPercentText(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorTotalOEM, DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoTotalOEM)

        lblPagesTotalColor.Text = objSummary.GetCounterText(DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorTotalSharp, DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorTotalOEM)
        If dblTotalBase > 0 Then
            lblPagesPercentColorTotal.Text = (dblColorTotal / dblTotalBase * 100.0).ToString("0.0") & "%"
        End If

        'Both
        lblPagesBothSharp.Text = objSummary.GetCounterText(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoTotalSharp, DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorTotalSharp)
        lblPagesBothOEM.Text = objSummary.GetCounterText(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoTotalOEM, DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorTotalOEM)
        ' The grand total adds the Sharp mono-plus-colour value to the OEM mono-plus-colour value
        ' and formats the result with N0.
        lblPagesTotalBoth.Text = (objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoTotalSharp, DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorTotalSharp) + objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoTotalOEM, DashboardSummary.DashboardCounter.DashboardCounterTypes.ColorTotalOEM)).ToString("N0")
        ' Marks the update panel for rendering in the current asynchronous response so the new
        ' figures reach the browser; the Load handler calls Update again after LoadData returns.
        pnlUpdateOverview.Update()
    End Sub

    ''' <summary>
    ''' Loads data only when the posted __EventTarget equals the panel's ClientID, which is the
    ''' target the startup script from Page_Load sends. Other postbacks through the panel therefore
    ''' do not fetch the summary again.
    ''' </summary>
    Private Sub pnlUpdateOverview_Load(sender As Object, e As System.EventArgs) Handles pnlUpdateOverview.Load
        If Request("__EventTarget") = pnlUpdateOverview.ClientID Then
            LoadData()
            pnlUpdateOverview.Update()
        End If
    End Sub

End Class
End Namespace
