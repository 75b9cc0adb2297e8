Imports System.Data.SqlServerCe
Imports System.Drawing
Imports RenlaNia.MICASAgent.Lib
Imports System.Net
Imports System.Text.RegularExpressions
Imports RenlaNia.MICASAgent.Lib.Data
Imports RenlaNia.MICASAgent.Lib.Models
Imports RenlaNia.MICASAgent.Lib.Proxy

''' <summary>
''' The web site as WebSiteFixture serves it, and the cloud stand-in with a firmware for the model,
''' the agent registered with it and two devices of the agent's: a Sharp one with an alert, a low
''' black toner and a newer firmware, and a third-party one; both with two counter readings, 40
''' and 10 days ago, and each kept in the agent's database too, registered under its cloud ID.
''' </summary>
Public NotInheritable Class DashboardFixture
    Implements IDisposable

    ''' <summary>
    ''' Initialized before the constructor body runs, so Site.Tag is ready for the firmware option
    ''' and for the device models and serial numbers.
    ''' </summary>
    Public ReadOnly Site As New WebSiteFixture
    ''' <summary>
    ''' Assigned in the constructor because its firmware option needs Site.Tag.
    ''' </summary>
    Public ReadOnly Cloud As CloudStandInFixture
    ''' <summary>
    ''' The cloud devices AddDevice returns; tests find their rows by serial number and address them
    ''' by cloud ID.
    ''' </summary>
    Public ReadOnly Sharp, Other As Device
    ''' <summary>
    ''' The local rows written, so Dispose can delete them by serial number.
    ''' </summary>
    Private ReadOnly mobjLocal As New List(Of MfpDevice)

    Public Sub New()
        Dim strFirmware As String = Path.Combine(Path.GetTempPath(), "micas-firmware.bin")
        File.WriteAllText(strFirmware, "firmware")
        ' The firmware option is "path:model:version"; model MX-<tag> matches the model AddDevice
        ' registers, and 2.0.0 is newer than the 1.0.0 each device reports, so a firmware update
        ' is offered.
        Cloud = New CloudStandInFixture("--firmware """ & strFirmware & ":MX-" & Site.Tag & ":2.0.0""")
        ' Must come before AddDevice, which reads the agent ID that RegisterAgent writes into the
        ' settings.
        Cloud.RegisterAgent()
        Sharp = AddDevice("Sharp", 0, True)
        Other = AddDevice("Contoso", 1, False)
    End Sub

    Private Function AddDevice(Manufacturer As String, Number As Integer, Troubled As Boolean) As Device
        Dim objProxy As New AgentServices
        ' The ID RegisterAgent stored, so each device is registered under the registered agent.
        Dim objAgentID As Guid = New SqlCeProvider().GetMfpHelperSettings().MFPHelperID
        Dim objDevice As Device = objProxy.RegisterDevice(objAgentID, New Device With {.Manufacturer = Manufacturer, .Model = New ProductModel With {.Name = "MX-" & Site.Tag},
            .SerialNumber = Site.Tag & "-" & Number, .Location = "Floor " & Number, .NetworkAddress = "127.0.0." & (Number + 1), .CurrentFirmwareVersion = New FirmwareVersion With {.Version = "1.0.0"}})
        Dim objTelemetry As New PrinterTelemetry With {.JobCounters = New List(Of JobCounter), .TonerLevels = New List(Of TonerLevel), .Alerts = New List(Of SNMPAlert)}
        ' Two readings per device, 40 and 10 days back, so a date range can take in one or both.
        For Each intDaysAgo As Integer In {40, 10}
            ' 40 days ago gives (50 - 40) × 10 = 100 monochrome prints and 100 \ 2 = 50 colour
            ' copies; 10 days ago gives 400 and 200.
            Dim intPages As Integer = (50 - intDaysAgo) * 10
            objTelemetry.JobCounters.Add(New JobCounter With {.ReadingDate = Date.Today.AddDays(-intDaysAgo), .JobColorTypeIndex = JobCounter.JobColorTypes.Monochrome, .JobCounterTypeIndex = JobCounter.JobCounterTypes.Print, .Count = intPages})
            objTelemetry.JobCounters.Add(New JobCounter With {.ReadingDate = Date.Today.AddDays(-intDaysAgo), .JobColorTypeIndex = JobCounter.JobColorTypes.FullColor, .JobCounterTypeIndex = JobCounter.JobCounterTypes.Copy, .Count = intPages \ 2})
        Next
        ' The troubled device's black is at 5% and flagged low, below the toner panel's threshold
        ' of 10; the other device's black is at 80%.
        objTelemetry.TonerLevels.Add(New TonerLevel With {.TonerType = TonerLevel.TonerTypes.Black, .TonerRemaining = If(Troubled, 5, 80), .TonerLow = Troubled})
        objTelemetry.TonerLevels.Add(New TonerLevel With {.TonerType = TonerLevel.TonerTypes.Cyan, .TonerRemaining = 60})
        ' Only the troubled device gets the jam alert, so the alerts panel lists it alone.
        If Troubled Then objTelemetry.Alerts.Add(New SNMPAlert With {.AlertIndex = 1, .AlertCode = SNMPAlert.AlertCodes.Jam, .SeverityLevel = SNMPAlert.SeverityLevels.Critical, .SubUnitName = "tray", .Description = "Paper jam"})
        ' One upload carries the device's counters, toner levels and alerts.
        objProxy.UpdateTelemetry(objAgentID, New List(Of TelemetryUpdate) From {New TelemetryUpdate(MfpDevice.DeviceTypes.Printer) With {.Device = objDevice, .PrinterTelemetry = objTelemetry}})

        ' Same manufacturer, model and serial as the cloud device, so the local row matches it;
        ' the MAC address ends in the device number to keep the two rows apart.
        Dim objLocal As New MfpDevice(Manufacturer, "MX-" & Site.Tag, objDevice.SerialNumber, "", "00:11:22:33:55:0" & Number, 8080, False, MfpDevice.MfpConnectionTypes.Network, MfpDevice.DeviceTypes.Printer)
        objLocal.NetworkAddress = objDevice.NetworkAddress
        ' Ties the local row to the cloud device; the firmware update the dashboard tests schedule
        ' is read back by this cloud ID.
        objLocal.RenlaNiaRegistrationId = objDevice.ID
        Using objProvider As New SqlCeProvider
            objProvider.SaveMfpDevice(objLocal)
            ' Writes the registration ID set above into the saved row.
            objProvider.UpdateMfpDeviceRegistrationId(objLocal)
            ' Read back for its ID: registering disables the other rows at the same address.
            objLocal = objProvider.GetMfpDevice(Manufacturer, objLocal.ModelName, objLocal.SerialNumber)
            ' Marks the re-read row registered and stores that state.
            objLocal.SetRegistrationStatus(MfpDevice.RegistrationStates.Registered)
            objProvider.UpdateMfpDeviceState(objLocal)
        End Using
        mobjLocal.Add(objLocal)
        Return objDevice
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Opened directly because the rows are deleted with plain SQL by serial number.
        Using objConnection As New SqlCeConnection(DatabaseUtilities.GetConnectionString())
            objConnection.Open()
            For Each objLocal As MfpDevice In mobjLocal
                SqlCeHelper.ExecuteNonQuery(objConnection, "DELETE FROM Devices WHERE SerialNumber = @SerialNumber", New SqlCeParameter("@SerialNumber", objLocal.SerialNumber))
            Next
        End Using
        ' Torn down in reverse order of creation: local rows, then the cloud process, then the
        ' site.
        Cloud.Dispose()
        Site.Dispose()
    End Sub
End Class

''' <summary>Dashboard.aspx's four panels through the served page, as full postbacks aimed where the
''' page's scripts aim theirs; the export and graph handlers.</summary>
Public Class DashboardTests
    Implements IClassFixture(Of DashboardFixture)

    Private ReadOnly mobjFixture As DashboardFixture

    Public Sub New(Fixture As DashboardFixture)
        mobjFixture = Fixture
    End Sub

    ''' <summary>
    ''' A new Browser on each call, so every test starts from a page load of its own.
    ''' </summary>
    Private Function Dashboard() As Browser
        Dim objBrowser As New Browser
        objBrowser.Get("Dashboard.aspx")
        Assert.Equal(HttpStatusCode.OK, objBrowser.Status)
        Return objBrowser
    End Function

    ''' <summary>
    ''' Returns the response decoded as a bitmap after checking for an OK status and PNG content
    ''' type.
    ''' </summary>
    Private Shared Function Image(Url As String) As Bitmap
        ' As a browser asks for it: the handler reads the first of the accepted languages.
        Dim objResponse As HttpWebResponse = AgentTests.Request("http://127.0.0.1:8080" & Url, Headers:=New Dictionary(Of String, String) From {{"Accept-Language", "en-US"}})
        Assert.Equal(HttpStatusCode.OK, objResponse.StatusCode)
        Assert.Equal("image/png", objResponse.ContentType)
        ' A Bitmap needs its stream for its whole life, so the bytes are copied into a new
        ' MemoryStream that outlives this Using block.
        Using objStream As Stream = objResponse.GetResponseStream(), objCopy As New MemoryStream
            objStream.CopyTo(objCopy)
            Return New Bitmap(New MemoryStream(objCopy.ToArray()))
        End Using
    End Function

    ''' <summary>The texts of the cells of the table row that shows Text.</summary>
    Private Shared Function Cells(Browser As Browser, Text As String) As String()
        ' Ordinal search finds the first occurrence of Text; the row is the span from the nearest
        ' "<tr" before it to the next "</tr>" after it.
        Dim intAt As Integer = Browser.Html.IndexOf(Text, StringComparison.Ordinal)
        Assert.True(intAt >= 0, Text & " is not shown")
        Dim intStart As Integer = Browser.Html.LastIndexOf("<tr", intAt, StringComparison.Ordinal)
        Dim strRow As String = Browser.Html.Substring(intStart, Browser.Html.IndexOf("</tr>", intAt, StringComparison.Ordinal) - intStart)
        ' Splitting on cell tags leaves the text before the first cell at index 0, which Skip
        ' drops; tags are stripped and entities decoded, so "<tr><td>A</td><td><b>1</b></td>"
        ' gives {"A", "1"}.
        Return Regex.Split(strRow, "<td[^>]*>").Skip(1).Select(Function(c) WebUtility.HtmlDecode(Regex.Replace(c, "<[^>]*>", "")).Trim()).ToArray()
    End Function

    ''' <summary>
    ''' Fetches a URL with a fresh browser and returns its non-empty lines.
    ''' </summary>
    Private Shared Function Lines(Url As String) As String()
        Dim objBrowser As New Browser
        ' The URL comes from an href attribute, so entities such as &amp; are decoded before the
        ' request.
        Dim strText As String = objBrowser.Get(WebUtility.HtmlDecode(Url))
        ' On a wrong content type the failure message is the page text without tags, which shows
        ' what the handler returned instead.
        Assert.True("text/csv" = objBrowser.ContentType, Regex.Replace(strText, "<[^>]*>", ""))
        ' Splits on CRLF or LF and drops empty entries, so a trailing newline adds no line.
        Return strText.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    <Fact>
    Public Sub OverviewShowsTheCloudsCountersWithTheirGraphsAndThenLoadsTheAlerts()
        Dim objBrowser As Browser = Dashboard()
        ' The page's own script posts back to this panel to load it; the test posts the same
        ' target.
        Assert.Contains("__doPostBack('ctlOverviewPanel_pnlUpdateOverview'", objBrowser.Html)
        objBrowser.Post("ctlOverviewPanel_pnlUpdateOverview")
        ' Two machines in all, one from the troubled device's manufacturer, so its row shows 1 and
        ' 1 / 2 = 50.0%.
        Assert.Equal("2", objBrowser.Text("lblMachines"))
        Assert.Equal({"Sharp", "1", "50.0%"}, Cells(objBrowser, "<td>Sharp</td>"))
        ' Once the overview is loaded, the page carries the script that loads the alerts panel
        ' next.
        Assert.Contains("__doPostBack('ctlAlertsPanel_pnlAlerts', '');", objBrowser.Html)
        ' The src attribute may come before or after the id, so the pattern has two branches;
        ' whichever capture group matched holds the URL.
        Dim strGraph As String = WebUtility.HtmlDecode(Regex.Match(objBrowser.Html, "id=""ctlOverviewPanel_imgDevicesGraph""[^>]*src=""([^""]*)""|src=""([^""]*)""[^>]*id=""ctlOverviewPanel_imgDevicesGraph""").Groups.Cast(Of Group).Skip(1).First(Function(g) g.Success).Value)
        ' Backslashes become slashes and leading slashes are cut to one, so "\a\b.ashx" is
        ' requested as "/a/b.ashx".
        Using objGraph As Bitmap = Image("/" & strGraph.Replace("\", "/").TrimStart("/"c))
            Assert.Equal(New Size(300, 150), objGraph.Size)
        End Using
    End Sub

    <Fact>
    Public Sub GraphHandlerDrawsTheSeriesItIsGiven()
        ' A pie of the values 3 and 1 in a 200 × 100 image with no legend.
        Using objGraph As Bitmap = Image("/DashboardControls/Dashboard.RenderSimpleGraph.ashx?datatype=1&charttype=Pie&width=200&height=100&ShowLegend=False&values=3,1")
            Assert.Equal(New Size(200, 100), objGraph.Size)
            Dim intSharp, intOEM As Integer
            ' Counts the pixels painted in each series' colour across the whole image.
            For x As Integer = 0 To 199
                For y As Integer = 0 To 99
                    Dim objPixel As Color = objGraph.GetPixel(x, y)
                    If objPixel.ToArgb() = Color.Tomato.ToArgb() Then intSharp += 1
                    If objPixel.ToArgb() = Color.Gold.ToArgb() Then intOEM += 1
                Next
            Next
            ' Three quarters of the pie are the first value's.
            Assert.InRange(intSharp / (intSharp + intOEM), 0.7, 0.8)
        End Using
        ' A client that sends no Accept-Language gets the graph too.
        Assert.Equal(HttpStatusCode.OK, AgentTests.Request("http://127.0.0.1:8080/DashboardControls/Dashboard.RenderSimpleGraph.ashx?datatype=1&charttype=Pie&width=200&height=100&values=3,1").StatusCode)
    End Sub

    <Fact>
    Public Sub AlertsListTheTroubledDeviceItsHistoryAndScheduleItsFirmwareUpdate()
        Dim objBrowser As Browser = Dashboard()
        ' Posting the alerts panel's target loads it as the page's script would.
        objBrowser.Post("ctlAlertsPanel_pnlAlerts")
        ' The other device has no alert and 80% black, so it is not listed.
        Assert.DoesNotContain(mobjFixture.Other.SerialNumber, objBrowser.Html)
        Assert.Contains(mobjFixture.Sharp.SerialNumber, Cells(objBrowser, mobjFixture.Sharp.SerialNumber))
        Assert.Contains("Paper jam (tray)", objBrowser.Html)
        Assert.Contains("Toner low, 5% remaining (Black)", objBrowser.Html)

        ' The event argument carries the device's cloud ID, the device whose history the panel
        ' loads.
        objBrowser.Post("ctlAlertsPanel_pnlHistory", WebSiteTests.Values("__EVENTARGUMENT", mobjFixture.Sharp.ID.ToString()))
        Assert.Contains("Jam (8)", objBrowser.Html)

        ' Follows the firmware link in the troubled device's row; the offered version is the 2.0.0
        ' the fixture gave the process.
        objBrowser.Post(objBrowser.LinkIn(mobjFixture.Sharp.SerialNumber, "lnkUpdateFirmware"))
        Assert.Equal("2.0.0", objBrowser.Text("lblNewFirmwareVersion"))
        ' An empty scheduled date means run immediately, stored as Date.MinValue, as the last
        ' assert checks.
        objBrowser.Post("ctlAlertsPanel$lnkStartFirmwareUpdate", WebSiteTests.Values("ctlAlertsPanel$lstScheduledDate", ""))
        Assert.Equal("Firmware update has been scheduled to run immediately.", objBrowser.Text("lblUpdateResult"))
        ' Read from the agent's own database by the device's cloud ID.
        Dim objUpdate As FirmwareUpdate = New SqlCeProvider().GetFirmwareUpdate(mobjFixture.Sharp.ID)
        Assert.Equal("2.0.0", objUpdate.NewVersion)
        Assert.Equal(Date.MinValue, objUpdate.ScheduledDateTime)
    End Sub

    <Fact>
    Public Sub MetersShowTheReadingsBetweenTwoDatesAndExportThem()
        Dim objBrowser As Browser = Dashboard()
        ' Start 20 days back and finish 30 days back, so the finish precedes the start and the
        ' page refuses the search.
        objBrowser.Post("ctlMetersPanel$lnkSearch", WebSiteTests.Values("ctlMetersPanel$txtStartDate", Date.Today.AddDays(-20).ToShortDateString(), "ctlMetersPanel$txtFinishDate", Date.Today.AddDays(-30).ToShortDateString()))
        Assert.Equal("Please select a finish date which is not less than the start date.", objBrowser.Text("lblDatePrompt"))

        ' From 20 days back to today.
        objBrowser.Post("ctlMetersPanel$lnkSearch", WebSiteTests.Values("ctlMetersPanel$txtStartDate", Date.Today.AddDays(-20).ToShortDateString(), "ctlMetersPanel$txtFinishDate", Date.Today.ToShortDateString()))
        For Each objDevice As Device In {mobjFixture.Sharp, mobjFixture.Other}
            ' After the first five cells come the 40-day reading (100 mono prints, 50 colour
            ' copies, 150 together, 0), the 10-day reading (400, 200, 600, 0) and their difference
            ' (300, 150, 450, 0); both devices were given the same counters.
            Assert.Equal({"100", "50", "150", "0", "400", "200", "600", "0", "300", "150", "450", "0"}, Cells(objBrowser, objDevice.SerialNumber).Skip(5))
        Next

        ' Follows the panel's export link and expects the same figures in CSV form.
        Dim arrLines() As String = Lines(Regex.Match(objBrowser.Html, "id=""ctlMetersPanel_lnkExport"" href=""([^""]*)""").Groups(1).Value)
        Assert.StartsWith("Manufacturer,Model,Serial Number", arrLines(0))
        Assert.Contains("Sharp,MX-" & mobjFixture.Site.Tag & "," & mobjFixture.Sharp.SerialNumber & ",Floor 0,127.0.0.1,100,50,150,0,400,200,600,0,300,150,450,0", arrLines)
        ' A header plus one line per device.
        Assert.Equal(3, arrLines.Length)
    End Sub

    <Fact>
    Public Sub TonerListsDevicesUnderTheLevelExportsThemAndOrdersToner()
        Dim objBrowser As Browser = Dashboard()
        ' Threshold 10 keeps the troubled device at 5% and leaves out the other at 80%.
        objBrowser.Post("ctlTonerPanel$lnkRefresh", WebSiteTests.Values("ctlTonerPanel$lstTonerLevel", "10"))
        Assert.DoesNotContain(mobjFixture.Other.SerialNumber, objBrowser.Html)
        ' The eighth cell holds the black level.
        Assert.Equal("5%", Cells(objBrowser, mobjFixture.Sharp.SerialNumber)(7))

        Dim arrLines() As String = Lines(Regex.Match(objBrowser.Html, "id=""ctlTonerPanel_lnkExport"" href=""([^""]*)""").Groups(1).Value)
        ' The header and the troubled device's line only.
        Assert.Equal(2, arrLines.Length)
        Assert.Contains("," & mobjFixture.Sharp.SerialNumber & ",Floor 0,127.0.0.1,", arrLines(1))
        ' Black 5% and cyan 60%, then two empty colour columns, then the 10-day counters 400, 200
        ' and 600.
        Assert.EndsWith(",5%,60%,,,400,200,600", arrLines(1))

        ' The send link asks the page's check first, which holds it back while no colour is ticked.
        Assert.Matches("_ValidateOrderTonerDialog\(\)[\s\S]*checked[\s\S]*return false", objBrowser.Html)
        ' The send link's handler returns the check's result, and a false return cancels the
        ' postback.
        Assert.Contains("return (ctlTonerPanel_ValidateOrderTonerDialog());", WebUtility.HtmlDecode(objBrowser.Html))
        ' Opening the order dialog for the troubled device fills the hidden registration field
        ' with its cloud ID.
        objBrowser.Post(objBrowser.LinkIn(mobjFixture.Sharp.SerialNumber, "lnkOrderToner"))
        Assert.Equal(mobjFixture.Sharp.ID.ToString(), objBrowser.Field("ctlTonerPanel$ctlRegistrationID"))
        ' Ticking black satisfies the check; the page then reports today's date as the last order.
        objBrowser.Post("ctlTonerPanel$lnkSend", WebSiteTests.Values("ctlTonerPanel$chkBlack", "on"))
        Assert.Equal("Last order: " & Date.Today.ToShortDateString(), objBrowser.Text("lblOrderDate"))
    End Sub

    <Fact>
    Public Sub ExportHandlerTakesTheTypeByNumberOrByName()
        ' The type asked for by number; its CSV pairs each counter with its count, the device
        ' total of 2 among them.
        Dim arrSummary() As String = Lines("dashboardcontrols/dashboard.Export.ashx?type=3")
        Assert.Equal("Counter,Count", arrSummary(0))
        Assert.Contains("DeviceTotalCount,2", arrSummary)
        ' Number 1 and the name Toner must give identical files.
        Assert.Equal(Lines("dashboardcontrols/dashboard.Export.ashx?type=1&threshold=100&sortorder=Model&sortdescending=False"),
                     Lines("dashboardcontrols/dashboard.Export.ashx?type=Toner&threshold=100&sortorder=Model&sortdescending=False"))
        ' Without sort options; black at 5% and 80% are both under 100, so a header and two lines.
        Assert.Equal(3, Lines("dashboardcontrols/dashboard.Export.ashx?type=Toner&threshold=100").Length)
        ' From 45 to 20 days back takes in only the 40-day reading; the dates are in the "u"
        ' format.
        Dim strRange As String = "&start=" & Date.Today.AddDays(-45).ToString("u") & "&finish=" & Date.Today.AddDays(-20).ToString("u")
        Dim arrMeters() As String = Lines("dashboardcontrols/dashboard.Export.ashx?type=Meters" & strRange & "&sortorder=SerialNumber&sortdescending=True")
        ' Descending serial order puts <tag>-1 before <tag>-0; the serial number is the third
        ' column.
        Assert.Equal({mobjFixture.Other.SerialNumber, mobjFixture.Sharp.SerialNumber}, arrMeters.Skip(1).Select(Function(l) l.Split(","c)(2)))
        ' Start and end are both the 40-day reading (100, 50, 150, 0), so the difference is all
        ' zeros.
        Assert.EndsWith(",100,50,150,0,100,50,150,0,0,0,0,0", arrMeters(1))
    End Sub
End Class
