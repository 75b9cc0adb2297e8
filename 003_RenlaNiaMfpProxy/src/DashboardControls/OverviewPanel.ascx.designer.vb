Option Strict On
Option Explicit On


Namespace DashboardControls
Partial Public Class OverviewPanel

    '''<summary>
    '''pnlUpdateOverview control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlUpdateOverview As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''ctlProgress control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlProgress As Global.System.Web.UI.UpdateProgress

    '''<summary>
    '''lnkExportSummary control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkExportSummary As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''ctlOverviewLegend control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlOverviewLegend As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''ctlDevicesLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlDevicesLabel As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblMachines control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMachines As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ctlNewLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlNewLabel As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblNewDevices control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblNewDevices As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ctlNotReportingLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlNotReportingLabel As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblNotReporting control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblNotReporting As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ctlNeverReportedLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlNeverReportedLabel As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblNeverReported control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblNeverReported As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ctlTotalsLegend control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlTotalsLegend As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divTotalCountTabs control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divTotalCountTabs As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''ctlAllLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlAllLink As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lnkAll control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkAll As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''lblAll control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAll As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ctlMonoLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlMonoLink As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lnkMono control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkMono As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''lblMono control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMono As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ctlColorLink control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlColorLink As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lnkColor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkColor As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''lblColor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblColor As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''pnlMonochrome control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlMonochrome As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''imgMonochromeTotals control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgMonochromeTotals As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''ctlMonoPrintLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlMonoPrintLabel As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblMonoPrint control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMonoPrint As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ctlMonoCopyLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlMonoCopyLabel As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblMonoCopy control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMonoCopy As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ctlMonoScanLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlMonoScanLabel As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblMonoScan control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMonoScan As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ctlMonoDocFileLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlMonoDocFileLabel As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblMonoDocFile control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMonoDocFile As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ctlMonoFaxReceivedLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlMonoFaxReceivedLabel As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblMonoFaxReceived control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMonoFaxReceived As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ctlMonoOtherLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlMonoOtherLabel As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblMonoOther control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMonoOther As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ctlMonoTotalLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlMonoTotalLabel As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblMonoTotal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMonoTotal As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''pnlColor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlColor As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''imgColorTotals control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgColorTotals As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''ctlColorPrintLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlColorPrintLabel As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblColorPrint control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblColorPrint As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ctlColorCopyLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlColorCopyLabel As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblColorCopy control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblColorCopy As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ctlColorScanLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlColorScanLabel As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblColorScan control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblColorScan As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ctlColorDocFileLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlColorDocFileLabel As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblColorDocFile control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblColorDocFile As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ctlColorOtherLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlColorOtherLabel As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblColorOther control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblColorOther As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ctlColorTotalLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlColorTotalLabel As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblColorTotal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblColorTotal As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''pnlAll control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlAll As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''imgAllTotals control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgAllTotals As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''ctlAllPrintLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlAllPrintLabel As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblAllPrint control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAllPrint As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ctlAllCopyLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlAllCopyLabel As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblAllCopy control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAllCopy As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ctlAllScanLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlAllScanLabel As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblAllScan control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAllScan As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ctlAllDocFileLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlAllDocFileLabel As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblAllDocFile control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAllDocFile As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ctlAllFaxReceivedLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlAllFaxReceivedLabel As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblAllFaxReceived control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAllFaxReceived As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ctlAllOtherLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlAllOtherLabel As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblAllOther control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAllOther As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ctlAllTotalLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlAllTotalLabel As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblAllTotal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAllTotal As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ctlDevicesLegend control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlDevicesLegend As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''imgDevicesGraph control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgDevicesGraph As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''ctlSharpDevicesReportingLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlSharpDevicesReportingLabel As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblSharpDevicesReporting control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblSharpDevicesReporting As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblSharpDevicesReportingPercent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblSharpDevicesReportingPercent As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''ctlOEMDevicesReportingLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlOEMDevicesReportingLabel As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblNonSharpDevicesReporting control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblNonSharpDevicesReporting As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblNonSharpDevicesReportingPercent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblNonSharpDevicesReportingPercent As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''ctlTotalDevicesReportingLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlTotalDevicesReportingLabel As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblTotalDevicesReporting control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblTotalDevicesReporting As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''ctlPagesLegend control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlPagesLegend As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''ctlPagesGraphSharpHeading control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlPagesGraphSharpHeading As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''imgSharpPages control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgSharpPages As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''ctlPagesGraphOEMHeading control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlPagesGraphOEMHeading As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''imgOEMPages control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgOEMPages As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''ctlPagesGraphTotalHeading control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlPagesGraphTotalHeading As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''imgTotalPages control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgTotalPages As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''ctlPagesGraphMonoHeading control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlPagesGraphMonoHeading As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblPagesMonoSharp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPagesMonoSharp As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblPagesPercentMonoSharp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPagesPercentMonoSharp As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblPagesMonoOEM control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPagesMonoOEM As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblPagesPercentMonoOEM control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPagesPercentMonoOEM As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblPagesTotalMono control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPagesTotalMono As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblPagesPercentMonoTotal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPagesPercentMonoTotal As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblPagesMono control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPagesMono As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''ctlPagesGraphColorHeading control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlPagesGraphColorHeading As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblPagesColorSharp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPagesColorSharp As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblPagesPercentColorSharp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPagesPercentColorSharp As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblPagesColorOEM control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPagesColorOEM As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblPagesPercentColorOEM control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPagesPercentColorOEM As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblPagesTotalColor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPagesTotalColor As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblPagesPercentColorTotal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPagesPercentColorTotal As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblPagesColor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPagesColor As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''ctlPagesGraphBothHeading control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlPagesGraphBothHeading As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblPagesBothSharp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPagesBothSharp As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblPagesBothOEM control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPagesBothOEM As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lblPagesTotalBoth control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPagesTotalBoth As Global.System.Web.UI.WebControls.Literal
End Class
End Namespace
