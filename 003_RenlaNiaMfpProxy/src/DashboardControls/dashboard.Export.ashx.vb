Imports System.Globalization
Imports System.IO
Imports System.Web
Imports RenlaNia.MICASAgent.Lib.Data
Imports RenlaNia.MICASAgent.Lib.Helpers
Imports RenlaNia.MICASAgent.Lib.Models
Imports RenlaNia.MICASAgent.Lib.Proxy

Namespace DashboardControls
    ''' <summary>
    ''' dashboard.Export.ashx: what the dashboard's meters, toner and overview panels show, as CSV, from
    ''' the same AgentServices calls, all rows in the panel's sort. The panels link to it with type as
    ''' a number or as the Dashboard.ExportType name; meters with start and finish dates, toner with
    ''' threshold, both with sortorder (a sort order name) and sortdescending.
    ''' </summary>
    Public Class DashboardExport
        Inherits HandlerBase
        Implements IHttpHandler

        Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
            CheckPermission("dashboard.aspx", AuthorizationRolePermission.PermissionTypes.View)

            ' The type may arrive as a number ("0") or as a name in any case ("meters");
            ' Enum.Parse accepts both, and a missing or unknown name throws before anything is
            ' written.
            Dim objType As Dashboard.ExportType = CType([Enum].Parse(GetType(Dashboard.ExportType), context.Request("type"), True), Dashboard.ExportType)
            ' Every AgentServices call below is keyed by this agent's own ID from the local
            ' settings row, so the export always covers the devices of the agent serving the site.
            Dim objAgentID As Guid = New SqlCeProvider().GetMfpHelperSettings().MFPHelperID
            Dim objProxy As New AgentServices
            ' Only the text "True", in any case, sorts descending; a missing or other value keeps
            ' the ascending order.
            Dim blnDescending As Boolean = String.Equals(context.Request("sortdescending"), "True", StringComparison.OrdinalIgnoreCase)
            Dim objCSV As New StringWriter

            Select Case objType
                Case Dashboard.ExportType.Meters
                    ' The panel writes its dates with the "u" format, which marks them Z without converting them.
                    Dim dtmStart As Date = Date.Parse(context.Request("start"), CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal)
                    Dim dtmFinish As Date = Date.Parse(context.Request("finish"), CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal)
                    ' Model is the sort when sortorder is absent; unlike the type, the sort order
                    ' name is parsed case-sensitively, and an unknown name throws.
                    Dim objSort As DeviceMeter.DeviceMeterSortOrders = DeviceMeter.DeviceMeterSortOrders.Model
                    If Not String.IsNullOrEmpty(context.Request("sortorder")) Then objSort = CType([Enum].Parse(GetType(DeviceMeter.DeviceMeterSortOrders), context.Request("sortorder")), DeviceMeter.DeviceMeterSortOrders)
                    objCSV.WriteLine("Manufacturer,Model,Serial Number,Location,Network Address,Start Mono,Start Color,Start Total,Start Scans,End Mono,End Color,End Total,End Scans,Period Mono,Period Color,Period Total,Period Scans")
                    ' Page 0 with Integer.MaxValue as the page size fetches every row in one call,
                    ' so the file holds all devices rather than the panel's visible page.
                    For Each objMeter As DeviceMeter In objProxy.GetDashboardMeters(objAgentID, dtmStart, dtmFinish, 0, Integer.MaxValue, objSort, blnDescending)
                        Dim objStart As DeviceMeter.CounterValues = objMeter.StartCounter
                        Dim objFinish As DeviceMeter.CounterValues = objMeter.FinishCounter
                        ' Totals add mono and colour; period columns subtract start from finish.
                        ' Example: start 100 mono and 50 colour, finish 130 and 70, gives start
                        ' total 150, end total 200, period mono 30, colour 20 and total 50.
                        WriteRow(objCSV, DeviceColumns(objMeter).Concat({objStart.Monochrome, objStart.Color, objStart.Monochrome + objStart.Color, objStart.Scanner,
                                 objFinish.Monochrome, objFinish.Color, objFinish.Monochrome + objFinish.Color, objFinish.Scanner,
                                 objFinish.Monochrome - objStart.Monochrome, objFinish.Color - objStart.Color,
                                 objFinish.Monochrome + objFinish.Color - objStart.Monochrome - objStart.Color, objFinish.Scanner - objStart.Scanner}.Select(Function(i) i.ToString())))
                    Next
                Case Dashboard.ExportType.Toner
                    ' The threshold is required: Integer.Parse throws when it is missing or not a
                    ' whole number.
                    Dim intThreshold As Integer = Integer.Parse(context.Request("threshold"))
                    Dim objSort As DeviceTonerLevel.DeviceTonerLevelSortOrders = DeviceTonerLevel.ConvertSortOrder(If(context.Request("sortorder"), ""))
                    objCSV.WriteLine("Manufacturer,Model,Serial Number,Location,Network Address,Machine ID,Last Reported,Black,Cyan,Magenta,Yellow,Mono,Color,Total")
                    For Each objToner As DeviceTonerLevel In objProxy.GetDashboardTonerLevels(objAgentID, intThreshold, 0, Integer.MaxValue, objSort, blnDescending)
                        ' A device with no toner list is treated as having none, so its four
                        ' colour cells come out empty instead of failing.
                        Dim objLevels As List(Of TonerLevel) = If(objToner.LatestTonerLevelList, New List(Of TonerLevel))
                        ' The last-reported time comes from the local database by registration ID;
                        ' Date.MinValue there means the device never reported and is written as
                        ' "Never", any other time in the server's culture format.
                        Dim dtmReported As Date = Dashboard.GetLastReported(objToner.ID)
                        ' Each of the four colour cells joins every level of that colour with
                        ' spaces, e.g. two black cartridges at 40 and 75 give "40% 75%"; a colour
                        ' with no level gives an empty cell.
                        WriteRow(objCSV, DeviceColumns(objToner).Concat({objToner.MachineID, If(dtmReported = Date.MinValue, "Never", dtmReported.ToString())}).
                                 Concat({TonerLevel.TonerTypes.Black, TonerLevel.TonerTypes.Cyan, TonerLevel.TonerTypes.Magenta, TonerLevel.TonerTypes.Yellow}.
                                        Select(Function(t) String.Join(" ", objLevels.Where(Function(l) l.TonerType = t).Select(Function(l) l.TonerRemaining & "%")))).
                                 Concat({objToner.MonochromeOutputSheetCounter, objToner.FullColorOutputSheetCounter, objToner.MonochromeOutputSheetCounter + objToner.FullColorOutputSheetCounter}.Select(Function(i) i.ToString())))
                    Next
                Case Dashboard.ExportType.Summary
                    objCSV.WriteLine("Counter,Count")
                    ' One row per counter: its type's enum name and its count, written in the
                    ' invariant culture so no group separators enter the CSV.
                    For Each objCounter As DashboardSummary.DashboardCounter In objProxy.GetDashboardSummary(objAgentID).Counters
                        WriteRow(objCSV, {objCounter.DashboardCounterType.ToString(), objCounter.Count.ToString(CultureInfo.InvariantCulture)})
                    Next
            End Select

            ' Clearing first drops anything already buffered, so the response holds only the CSV
            ' text.
            context.Response.Clear()
            ' The file name uses the enum name, so type=0 and type=Meters both download as
            ' Dashboard-Meters.csv.
            context.Response.AddHeader("Content-Disposition", "attachment;filename=Dashboard-" & objType.ToString() & ".csv")
            context.Response.ContentType = "text/csv"
            context.Response.Write(objCSV.ToString())
        End Sub

        ''' <summary>
        ''' The five leading columns shared by the meters and toner rows, in the header's order.
        ''' </summary>
        Private Shared Function DeviceColumns(ByVal Device As DeviceBase) As IEnumerable(Of String)
            ' The model name falls back to the product name when there is no model or its name is
            ' empty, and to "" when there is no product either.
            Dim strModel As String = If(Device.Model Is Nothing OrElse String.IsNullOrEmpty(Device.Model.Name), If(Device.Product Is Nothing, "", Device.Product.Name), Device.Model.Name)
            ' The address is looked up locally by the device's ID, so it reads "USB" for a USB
            ' device and "" for one this agent does not hold.
            Return {Device.Manufacturer, strModel, Device.SerialNumber, Device.Location, Dashboard.GetNetworkAddress(Device.ID)}
        End Function

        Private Shared Sub WriteRow(ByVal Writer As StringWriter, ByVal Values As IEnumerable(Of String))
            ' Every value goes through CSV.FormatCSV before the commas are added, so the header's
            ' column count is kept per row.
            Writer.WriteLine(String.Join(",", Values.Select(Function(v) CSV.FormatCSV(v))))
        End Sub

        Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
            Get
                ' A new handler instance serves each request.
                Return False
            End Get
        End Property
    End Class
End Namespace
