' Exposes the agent web service's OData endpoints as typed calls for products, customers, agents,
' devices, dashboard reports, telemetry, discovery and install packages. The constructor reads the
' service URL and helper ID from the local SqlCe settings and hands them, with the fixed suffix
' and credentials, to the base class's Setup, so each instance is configured before any of its
' requests. Every call follows one pattern: CreateMessage builds an HttpRequestMessage, with a
' serialized body for writes, and GetResult, GetResults or ExecuteNonQuery sends it with an
' ExceptionHandlingOptions value chosen per call. Private helpers escape string literals and turn
' sort arguments into $orderby text, while paging arguments become $skip and $top.
Imports System.Net.Http
Imports RenlaNia.MICASAgent.Lib.OData
Imports RenlaNia.MICASAgent.Lib.Models
Imports RenlaNia.MICASAgent.Lib.Data
Imports System.Reflection
Imports System.ComponentModel

Namespace Proxy
Public Class AgentServices
    Inherits ODataServiceClientBase

    Private Const ACCESS_KEY As String = "YOUR_ACCESS_KEY"
    Private Const SHARED_SECRET As String = "YOUR_SHARED_SECRET"
    Private Const WS_SUFFIX As String = "/api/v1/"

    ''' <summary>
    ''' Settings are read once, at construction, so a later change to the stored URL or helper ID
    ''' only reaches instances created after it.
    ''' </summary>
    Public Sub New()
        Dim oMfpHelperSettings As MfpHelperSettings
        With New SqlCeProvider
            oMfpHelperSettings = .GetMfpHelperSettings()
        End With
        Setup(oMfpHelperSettings.AgentServicesURL,
              WS_SUFFIX,
              oMfpHelperSettings.MFPHelperID,
              ACCESS_KEY,
              SHARED_SECRET)
    End Sub

#Region "Products"
    ''' <summary>
    ''' The product calls are read-only and all pass LogAndReturnEmpty, unlike registration,
    ''' discovery and package calls, which pass Throw or LogAndReturnNull.
    ''' </summary>
    Public Function ListProducts() As IEnumerable(Of Product)
        Dim oMessage As HttpRequestMessage = CreateMessage(HttpMethod.Get, "Products")
        Return GetResults(Of Product)(oMessage, ExceptionHandlingOptions.LogAndReturnEmpty)
    End Function
    Public Function ListProductAndModels() As IEnumerable(Of Product)
        ' The OData $expand=Models option asks the service to inline each product's models in the
        ' same response.
        Dim oMessage As HttpRequestMessage = CreateMessage(HttpMethod.Get, "Products?$expand=Models")
        Return GetResults(Of Product)(oMessage, ExceptionHandlingOptions.LogAndReturnEmpty)
    End Function
    Public Function GetProduct(ProductID As Guid) As Product
        ' The Guid goes in its default hyphenated text inside parentheses, the OData key syntax,
        ' giving Products(xxxxxxxx-xxxx-xxxx-xxxx-xxxxxxxxxxxx).
        Dim oMessage As HttpRequestMessage = CreateMessage(HttpMethod.Get, String.Format("Products({0})", ProductID))
        Return GetResult(Of Product)(oMessage, ExceptionHandlingOptions.LogAndReturnEmpty)
    End Function
#End Region

#Region "Customers"
    ''' <summary>
    ''' CurrentPage is zero-based: page 2 with PageSize 25 gives $skip=50&amp;$top=25, rows 51 to
    ''' 75. Username and SearchTerm go through ToODataLiteral, while Password is replaced by the
    ''' output of User.HashString and inserted as it comes back.
    ''' </summary>
    Public Function SearchCustomers(Username As String, Password As String, SearchTerm As String, CurrentPage As Integer, PageSize As Integer) As IEnumerable(Of Customer)
        Dim oMessage As HttpRequestMessage = CreateMessage(HttpMethod.Get, String.Format("Customers/Search(Username='{0}',Password='{1}',SearchTerm='{2}')?$skip={3}&$top={4}", ToODataLiteral(Username), Models.User.HashString(Password), ToODataLiteral(SearchTerm), CurrentPage * PageSize, PageSize))
        ' Unlike the listing calls, this search passes Throw as its failure option.
        Return GetResults(Of Customer)(oMessage, ExceptionHandlingOptions.Throw)
    End Function
#End Region

#Region "Agents"
    ''' <summary>
    ''' The search yields a collection; only its first match is kept, and Nothing is returned when
    ''' it holds none.
    ''' </summary>
    Public Function GetCustomerByRegistrationKey(RegistrationKey As String) As Customer
        Dim oMessage As HttpRequestMessage = CreateMessage(HttpMethod.Get, String.Format("Customers/Search(RegistrationKey='{0}')", ToODataLiteral(RegistrationKey)))
        Dim oResults As IEnumerable(Of Customer) = GetResults(Of Customer)(oMessage, ExceptionHandlingOptions.Throw)
        Return oResults.FirstOrDefault
    End Function
    Public Function GetAgent(ID As Guid, ExpandDealership As Boolean) As Agent
        ' IIf returns Object, hence the ToString; with ExpandDealership True the path becomes
        ' Agents(id)?$expand=Dealership, otherwise just Agents(id).
        Dim oMessage As HttpRequestMessage = CreateMessage(HttpMethod.Get, String.Format("Agents({0}){1}", ID, IIf(ExpandDealership, "?$expand=Dealership", "").ToString))
        Return GetResult(Of Agent)(oMessage, ExceptionHandlingOptions.Throw)
    End Function
    ''' <summary>
    ''' Sends the same request as GetAgent(ID, False), differing only in passing LogAndReturnEmpty
    ''' rather than Throw.
    ''' </summary>
    Public Function GetAgentRemoteCommands(ID As Guid) As Agent
        Dim oMessage As HttpRequestMessage = CreateMessage(HttpMethod.Get, String.Format("Agents({0})", ID))
        Return GetResult(Of Agent)(oMessage, ExceptionHandlingOptions.LogAndReturnEmpty)
    End Function
    ''' <summary>
    ''' Returns what GetResult yields for the response, not the Agent object passed in.
    ''' </summary>
    Public Function RegisterAgent(Agent As Agent) As Agent
        Dim oMessage As HttpRequestMessage = CreateMessage(Of Agent)(HttpMethod.Post, "Agents", Agent)
        Return GetResult(Of Agent)(oMessage, ExceptionHandlingOptions.LogAndReturnNull)
    End Function
    ''' <summary>
    ''' The PUT targets Agents(Agent.ID) and sends the whole agent as the body, so the ID property
    ''' decides which record the request addresses.
    ''' </summary>
    Public Sub SaveAgent(Agent As Agent)
        Dim oMessage As HttpRequestMessage = CreateMessage(Of Agent)(HttpMethod.Put, String.Format("Agents({0})", Agent.ID), Agent)
        ExecuteNonQuery(oMessage, ExceptionHandlingOptions.LogAndReturnNull)
    End Sub
    ''' <summary>
    ''' Packs the update schedule and the detected device list into one AgentSettings body, PUT to
    ''' the agent's AgentSettings path.
    ''' </summary>
    Public Sub ReportAgentSettings(AgentID As Guid, AutomaticUpdateEnabled As Boolean, AutomaticUpdateLastUpdated As Date, AutomaticUpdateNextScheduledDate As Date, DetectedDevices As List(Of Device))
        Dim oAgentSettings As New AgentSettings
        oAgentSettings.Enabled = AutomaticUpdateEnabled
        oAgentSettings.DateLastChecked = AutomaticUpdateLastUpdated
        oAgentSettings.NextScheduledDate = AutomaticUpdateNextScheduledDate
        oAgentSettings.DetectedDevices = DetectedDevices
        Dim oMessage As HttpRequestMessage = CreateMessage(Of AgentSettings)(HttpMethod.Put, String.Format("Agents({0})/AgentSettings", AgentID), oAgentSettings)
        ExecuteNonQuery(oMessage, ExceptionHandlingOptions.LogAndReturnNull)
    End Sub
    ''' <summary>
    ''' The body is a RemoteCommandUpdate built from RemoteCommand, not the command object itself;
    ''' the agent is identified by the path.
    ''' </summary>
    Public Sub UpdateRemoteCommandState(AgentID As Guid, RemoteCommand As AgentRemoteCommand)
        Dim oRemoteCommandUpdate As New RemoteCommandUpdate(RemoteCommand)
        Dim oMessage As HttpRequestMessage = CreateMessage(Of RemoteCommandUpdate)(HttpMethod.Put, String.Format("Agents({0})/UpdateRemoteCommandState", AgentID), oRemoteCommandUpdate)
        ExecuteNonQuery(oMessage, ExceptionHandlingOptions.LogAndReturnNull)
    End Sub
    ''' <summary>
    ''' Only the toner types travel in the body; the agent and device are identified by the path
    ''' segments.
    ''' </summary>
    Public Sub SendTonerOrder(AgentID As Guid, DeviceID As Guid, TonerTypes As List(Of TonerLevel.TonerTypes))
        Dim oTonerOrder As New TonerOrder
        oTonerOrder.TonerTypes = TonerTypes
        Dim oMessage As HttpRequestMessage = CreateMessage(Of TonerOrder)(HttpMethod.Post, String.Format("Agents({0})/Devices({1})/SendTonerOrder", AgentID, DeviceID), oTonerOrder)
        ExecuteNonQuery(oMessage, ExceptionHandlingOptions.LogAndReturnNull)
    End Sub
#End Region

#Region "Devices"
    ''' <summary>
    ''' This overload passes LogAndReturnNull, while the three-argument overload below passes
    ''' LogAndReturnEmpty.
    ''' </summary>
    Public Function GetDevice(AgentID As Guid, ID As Guid) As Device
        Dim oMessage As HttpRequestMessage = CreateMessage(HttpMethod.Get, String.Format("Agents({0})/Devices({1})", AgentID, ID))
        Return GetResult(Of Device)(oMessage, ExceptionHandlingOptions.LogAndReturnNull)
    End Function
    Public Function GetDevice(AgentID As Guid, ID As Guid, ExpandSNMPQueries As Boolean) As Device
        Dim sExpandIncludes As String = ""
        ' With ExpandSNMPQueries False the string stays empty and the IIf below adds no query,
        ' giving Agents(a)/Devices(d); True appends ?$expand=SNMPQueries.
        If ExpandSNMPQueries Then sExpandIncludes &= "SNMPQueries"
        Dim oMessage As HttpRequestMessage = CreateMessage(HttpMethod.Get, String.Format("Agents({0})/Devices({1}){2}", AgentID, ID, IIf(sExpandIncludes <> String.Empty, "?$expand=" & sExpandIncludes, "")))
        Return GetResult(Of Device)(oMessage, ExceptionHandlingOptions.LogAndReturnEmpty)
    End Function
    Public Function GetDevices(AgentID As Guid) As List(Of Device)
        Dim oMessage As HttpRequestMessage = CreateMessage(HttpMethod.Get, String.Format("Agents({0})/Devices", AgentID))
        Return GetResults(Of Device)(oMessage, ExceptionHandlingOptions.LogAndReturnEmpty)
    End Function
    Public Function GetDealerSupplyNotificationOption(AgentID As Guid) As SupplyNotificationOption
        ' Reuses the agent resource with only the Dealership navigation expanded, since just its
        ' notification option is read.
        Dim oMessage As HttpRequestMessage = CreateMessage(HttpMethod.Get, String.Format("Agents({0})?$expand=Dealership", AgentID))
        Dim oAgent As Agent = GetResult(Of Agent)(oMessage, ExceptionHandlingOptions.LogAndReturnEmpty)
        ' When an agent with a Dealership comes back, the dealership's option is returned. When no
        ' agent or no Dealership comes back, a default option is returned instead.
        If oAgent IsNot Nothing AndAlso oAgent.Dealership IsNot Nothing Then Return oAgent.Dealership.SupplyNotificationOption
        Return New SupplyNotificationOption
    End Function
#End Region

#Region "Dashboard"
    Public Function GetDashboardSummary(AgentID As Guid) As DashboardSummary
        Dim oMessage As HttpRequestMessage = CreateMessage(HttpMethod.Get, String.Format("Agents({0})/Dashboard/Summary", AgentID))
        Return GetResult(Of DashboardSummary)(oMessage, ExceptionHandlingOptions.LogAndReturnEmpty)
    End Function
    Public Function GetDashboardTonerLevels(AgentID As Guid, SelectedTonerLevel As Integer, CurrentPage As Integer, PageSize As Integer, SortOrder As DeviceTonerLevel.DeviceTonerLevelSortOrders, Descending As Boolean) As List(Of Models.DeviceTonerLevel)
        ' SelectedTonerLevel is a plain query parameter beside the OData options. The $orderby
        ' value is the sort field and direction joined by a space, so a field whose text is Level,
        ' sorted descending, gives $orderby=Level desc; paging works as in SearchCustomers.
        Dim oMessage As HttpRequestMessage = CreateMessage(HttpMethod.Get, String.Format("Agents({0})/Dashboard/TonerLevels?SelectedTonerLevel={1}&$skip={2}&$top={3}&$orderby={4} {5}", AgentID, SelectedTonerLevel, CurrentPage * PageSize, PageSize, ToSortOrder(SortOrder), ToSortDirection(Descending)))
        Return GetResults(Of Models.DeviceTonerLevel)(oMessage, ExceptionHandlingOptions.LogAndReturnEmpty)
    End Function
    Public Function GetDashboardAlerts(AgentID As Guid, CurrentPage As Integer, PageSize As Integer, SortOrder As DeviceAlert.ReportAlertSortOrders, Descending As Boolean) As List(Of Models.DeviceAlert)
        Dim oMessage As HttpRequestMessage = CreateMessage(HttpMethod.Get, String.Format("Agents({0})/Dashboard/Alerts?$skip={1}&$top={2}&$orderby={3} {4}", AgentID, CurrentPage * PageSize, PageSize, ToSortOrder(SortOrder), ToSortDirection(Descending)))
        Return GetResults(Of Models.DeviceAlert)(oMessage, ExceptionHandlingOptions.LogAndReturnEmpty)
    End Function
    Public Function GetDashboardMeters(AgentID As Guid, StartDate As Date, FinishDate As Date, CurrentPage As Integer, PageSize As Integer, SortOrder As DeviceMeter.DeviceMeterSortOrders, Descending As Boolean) As List(Of Models.DeviceMeter)
        ' Both dates are written as yyyy-MM-dd, so any time of day is dropped before the request
        ' is sent.
        Dim oMessage As HttpRequestMessage = CreateMessage(HttpMethod.Get, String.Format("Agents({0})/Dashboard/Meters?StartDate={1}&FinishDate={2}&$skip={3}&$top={4}&$orderby={5} {6}", AgentID, StartDate.ToString("yyyy-MM-dd"), FinishDate.ToString("yyyy-MM-dd"), CurrentPage * PageSize, PageSize, ToSortOrder(SortOrder), ToSortDirection(Descending)))
        Return GetResults(Of Models.DeviceMeter)(oMessage, ExceptionHandlingOptions.LogAndReturnEmpty)
    End Function
#End Region

#Region "SNMPAlerts"
    Public Function GetDeviceAlerts(AgentID As Guid, ID As Guid, CurrentPage As Integer, PageSize As Integer) As List(Of Models.DeviceSNMPAlert)
        ' Paged like the dashboard lists but with no $orderby, so the order of history entries is
        ' left to the service.
        Dim oMessage As HttpRequestMessage = CreateMessage(HttpMethod.Get, String.Format("Agents({0})/Devices({1})/SNMPAlertHistory?$skip={2}&$top={3}", AgentID, ID, CurrentPage * PageSize, PageSize))
        Return GetResults(Of Models.DeviceSNMPAlert)(oMessage, ExceptionHandlingOptions.LogAndReturnEmpty)
    End Function
#End Region

#Region "TelemetryUpdates"
    ''' <summary>
    ''' All updates go in one TelemetryUpdateRequest PUT, and the service's TelemetryResponse is
    ''' returned; unlike most read calls above, this passes Throw.
    ''' </summary>
    Public Function UpdateTelemetry(AgentID As Guid, Updates As List(Of TelemetryUpdate)) As TelemetryResponse
        Dim oRequest As New TelemetryUpdateRequest
        oRequest.Updates = Updates
        Dim oMessage As HttpRequestMessage = CreateMessage(Of TelemetryUpdateRequest)(HttpMethod.Put, String.Format("Agents({0})/UpdateTelemetry", AgentID), oRequest)
        Return GetResult(Of TelemetryResponse)(oMessage, ExceptionHandlingOptions.Throw)
    End Function
#End Region

#Region "Discovery"
    ''' <summary>
    ''' Every discovery call except UpdateAgentDiscoveryRanges passes Throw.
    ''' </summary>
    Public Sub SaveDevice(AgentID As Guid, Device As Device)
        Dim oMessage As HttpRequestMessage = CreateMessage(Of Device)(HttpMethod.Put, String.Format("Agents({0})/Devices({1})", AgentID, Device.ID), Device)
        ExecuteNonQuery(oMessage, ExceptionHandlingOptions.Throw)
    End Sub
    ''' <summary>
    ''' Posts to a separate ReportUnknownDevice action rather than to the Devices collection that
    ''' RegisterDevice uses.
    ''' </summary>
    Public Sub ReportUnknownDevice(AgentID As Guid, Device As Device)
        Dim oMessage As HttpRequestMessage = CreateMessage(Of Device)(HttpMethod.Post, String.Format("Agents({0})/Devices/ReportUnknownDevice", AgentID), Device)
        ExecuteNonQuery(oMessage, ExceptionHandlingOptions.Throw)
    End Sub
    ''' <summary>
    ''' Returns the device parsed from the response rather than the argument.
    ''' </summary>
    Public Function RegisterDevice(AgentID As Guid, Device As Device) As Device
        Dim oMessage As HttpRequestMessage = CreateMessage(Of Device)(HttpMethod.Post, String.Format("Agents({0})/Devices", AgentID), Device)
        Return GetResult(Of Device)(oMessage, ExceptionHandlingOptions.Throw)
    End Function
    Public Function FindDevice(AgentID As Guid, Manufacturer As String, Model As String, SerialNumber As String) As Device
        ' Posts a probe Device that sets only Manufacturer, a ProductModel holding just the model
        ' name, and SerialNumber; every other field keeps its default, and the service's match is
        ' the result.
        Dim oMessage As HttpRequestMessage = CreateMessage(Of Device)(HttpMethod.Post, String.Format("Agents({0})/Devices/FindDevice", AgentID), New Device With {.Manufacturer = Manufacturer, .Model = New ProductModel With {.Name = Model}, .SerialNumber = SerialNumber})
        Return GetResult(Of Device)(oMessage, ExceptionHandlingOptions.Throw)
    End Function
    Public Sub UpdateAgentDiscoveryRanges(AgentID As Guid, Updates As List(Of Models.RemoteDiscoveryCommand))
        Dim oUpdate As New DiscoveryRangesUpdate
        oUpdate.DiscoveryRanges = Updates
        ' The list is wrapped in a DiscoveryRangesUpdate, and this is the only discovery call that
        ' passes LogAndReturnNull.
        Dim oMessage As HttpRequestMessage = CreateMessage(Of DiscoveryRangesUpdate)(HttpMethod.Put, String.Format("Agents({0})/DiscoveryRanges", AgentID), oUpdate)
        ExecuteNonQuery(oMessage, ExceptionHandlingOptions.LogAndReturnNull)
    End Sub
#End Region

#Region "Updates"
    Public Function GetAgentInstallPackage(AgentID As Guid, ID As Guid) As AgentAppInstallPackage
        ' Every package call in this region passes Throw.
        Dim oMessage As HttpRequestMessage = CreateMessage(HttpMethod.Get, String.Format("Agents({0})/Packages/Packages({1})", AgentID, ID))
        Return GetResult(Of AgentAppInstallPackage)(oMessage, ExceptionHandlingOptions.Throw)
    End Function
    Public Function ListAgentInstallPackageUpdates(AgentID As Guid, AgentVersion As String, Bitness As AgentInstallPackage.Bitnesses, AgentPlugins As List(Of AgentPlugin)) As List(Of AgentAppInstallPackage)
        ' The plugin list travels as the POST body, while version and bitness go in $filter;
        ' String.Format writes Bitness as its enum member name, and ToODataLiteral doubles quotes
        ' in the version, so 1'2 becomes 1''2.
        Dim oMessage As HttpRequestMessage = CreateMessage(Of AgentPluginsList)(HttpMethod.Post, String.Format("Agents({0})/Packages/Updates?$filter=AgentVersion eq '{1}' and Bitness eq '{2}'", AgentID, ToODataLiteral(AgentVersion), Bitness), New AgentPluginsList(AgentPlugins))
        Return GetResults(Of AgentAppInstallPackage)(oMessage, ExceptionHandlingOptions.Throw)
    End Function
    Public Function ListAvailableInstallPackages(AgentID As Guid, AgentVersion As String, Bitness As AgentInstallPackage.Bitnesses, AgentPlugins As List(Of AgentPlugin)) As List(Of AgentAppInstallPackage)
        ' Same request shape as ListAgentInstallPackageUpdates, sent to the Available action
        ' instead of Updates.
        Dim oMessage As HttpRequestMessage = CreateMessage(Of AgentPluginsList)(HttpMethod.Post, String.Format("Agents({0})/Packages/Available?$filter=AgentVersion eq '{1}' and Bitness eq '{2}'", AgentID, ToODataLiteral(AgentVersion), Bitness), New AgentPluginsList(AgentPlugins))
        Return GetResults(Of AgentAppInstallPackage)(oMessage, ExceptionHandlingOptions.Throw)
    End Function
    Public Function ListMICASAgentInstalledAgentUpgrades(AgentID As Guid) As List(Of InstalledAgentUpgrade)
        Dim oMessage As HttpRequestMessage = CreateMessage(HttpMethod.Get, String.Format("Agents({0})/Packages/Installed", AgentID))
        Return GetResults(Of InstalledAgentUpgrade)(oMessage, ExceptionHandlingOptions.Throw)
    End Function
    Public Function ListMICASAgentUpdateHistory(AgentID As Guid) As List(Of AgentUpdateHistory)
        Dim oMessage As HttpRequestMessage = CreateMessage(HttpMethod.Get, String.Format("Agents({0})/Packages/History", AgentID))
        Return GetResults(Of AgentUpdateHistory)(oMessage, ExceptionHandlingOptions.Throw)
    End Function
    Public Function ListMICASAgentUpdateHistoryByPluginID(AgentID As Guid, PluginID As Guid) As List(Of AgentUpdateHistory)
        ' PluginID needs no ToODataLiteral, because a Guid's default text holds only hex digits
        ' and hyphens.
        Dim oMessage As HttpRequestMessage = CreateMessage(HttpMethod.Get, String.Format("Agents({0})/Packages/History?$filter=PluginID eq '{1}'", AgentID, PluginID))
        Return GetResults(Of AgentUpdateHistory)(oMessage, ExceptionHandlingOptions.Throw)
    End Function
    Public Sub RegisterInstalledAgentUpgrade(AgentID As Guid, InstalledAgentUpgrade As InstalledAgentUpgrade)
        ' The upgrade record is posted to the Register action; no result is read.
        Dim oMessage As HttpRequestMessage = CreateMessage(Of InstalledAgentUpgrade)(HttpMethod.Post, String.Format("Agents({0})/Packages/Register", AgentID), InstalledAgentUpgrade)
        ExecuteNonQuery(oMessage, ExceptionHandlingOptions.Throw)
    End Sub
    Public Sub SaveAgentUpdateHistory(AgentID As Guid, AgentAppUpdateHistory As AgentAppUpdateHistory)
        ' The history record is posted to the SaveUpdateHistory action; no result is read.
        Dim oMessage As HttpRequestMessage = CreateMessage(Of AgentAppUpdateHistory)(HttpMethod.Post, String.Format("Agents({0})/Packages/SaveUpdateHistory", AgentID), AgentAppUpdateHistory)
        ExecuteNonQuery(oMessage, ExceptionHandlingOptions.Throw)
    End Sub
#End Region

    ''' <summary>
    ''' Doubles each apostrophe, the OData escape for a quote inside a string literal, then
    ''' percent-escapes the result for the URL, so O'Brien becomes O''Brien before escaping. Nothing
    ''' gives an empty string, so a missing search term is sent as ''.
    ''' </summary>
    Private Shared Function ToODataLiteral(Value As String) As String
        If Value Is Nothing Then Return String.Empty
        Return Uri.EscapeDataString(Value.Replace("'", "''"))
    End Function
    ''' <summary>
    ''' Gives the OData direction keyword placed after the field name in $orderby.
    ''' </summary>
    Private Function ToSortDirection(Descending As Boolean) As String
        If Descending Then Return "desc"
        Return "asc"
    End Function
    ''' <summary>
    ''' Maps an enum value to its $orderby field: the member's Description attribute text if it has
    ''' one, otherwise the member name. SortOrder must be a named member, since its field is looked
    ''' up by its ToString text.
    ''' </summary>
    Public Function ToSortOrder(SortOrder As [Enum]) As String
        Return GetEnumDescription(SortOrder.GetType().GetField(SortOrder.ToString()))
    End Function
    ''' <summary>
    ''' Reads only attributes declared on the field itself (inherit False) and uses the first
    ''' DescriptionAttribute found.
    ''' </summary>
    Private Shared Function GetEnumDescription(field As FieldInfo) As String
        Dim attributes() As Object = field.GetCustomAttributes(GetType(DescriptionAttribute), False)
        If attributes.Length > 0 Then Return DirectCast(attributes(0), DescriptionAttribute).Description
        Return field.Name
    End Function
End Class
End Namespace
