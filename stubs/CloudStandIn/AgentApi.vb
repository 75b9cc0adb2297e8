' Cloud stand-in (a stand-in for the vendor's cloud services, answering from memory): the agent services
' OData/JSON API under <AgentServicesURL>/api/v1/, with the routes and verbs that
' 005 Proxy/AgentServices.vb uses and the JSON shapes its Models classes read. Every request must carry a
' signature of the form RequestSigningHelper makes (Authorization: Bearer ACCESS_KEY:base64 HMAC-SHA256,
' with a Date or Expires header), else 401. Errors are OData error bodies {"error":{"code","message"}} in
' application/json, which ODataServiceClientBase turns into ODataException.
Imports System.Text.RegularExpressions

Public Module AgentApi
    Private Const G As String = "([0-9A-Fa-f]{8}-[0-9A-Fa-f]{4}-[0-9A-Fa-f]{4}-[0-9A-Fa-f]{4}-[0-9A-Fa-f]{12})"
    Private ReadOnly DeviceFields As String() = {"Name", "Location", "NetworkAddress", "MACAddress", "Manufacturer", "SerialNumber", "MachineCode", "MachineID", "CurrentFirmwareVersion"}
    Private ReadOnly AgentFields As String() = {"LANIPAddress", "LocalPort", "Description", "ApplicationVersion", "HostName", "DomainName"}
    Private Const AgentAppName As String = "MICASAgent"
    Private Const PackageDownload As String = "DesktopModules/Evritia - RenlaNia - MICAS Agent Manager/downloadpackage.ashx?id="

    Private Class Route
        Public ReadOnly Verb As String
        Public ReadOnly Pattern As Regex
        Public ReadOnly Handler As Action(Of Exchange, Match)
        Public Sub New(Verb As String, Pattern As String, Handler As Action(Of Exchange, Match))
            Me.Verb = Verb
            Me.Pattern = New Regex("^" & Pattern.Replace("{G}", G) & "$", RegexOptions.IgnoreCase)
            Me.Handler = Handler
        End Sub
    End Class

    Private ReadOnly Routes As Route() = {
        New Route("GET", "Customers/Search\(RegistrationKey='(.*)'\)", AddressOf SearchCustomersByKey),
        New Route("POST", "Agents", AddressOf RegisterAgent),
        New Route("GET", "Agents\({G}\)", AddressOf GetAgent),
        New Route("PUT", "Agents\({G}\)", AddressOf SaveAgent),
        New Route("PUT", "Agents\({G}\)/AgentSettings", AddressOf ReportAgentSettings),
        New Route("PUT", "Agents\({G}\)/UpdateRemoteCommandState", AddressOf UpdateRemoteCommandState),
        New Route("PUT", "Agents\({G}\)/UpdateTelemetry", AddressOf UpdateTelemetry),
        New Route("PUT", "Agents\({G}\)/DiscoveryRanges", AddressOf UpdateDiscoveryRanges),
        New Route("GET", "Agents\({G}\)/Devices", AddressOf GetDevices),
        New Route("POST", "Agents\({G}\)/Devices", AddressOf RegisterDevice),
        New Route("POST", "Agents\({G}\)/Devices/FindDevice", AddressOf FindDevice),
        New Route("POST", "Agents\({G}\)/Devices/ReportUnknownDevice", AddressOf ReportUnknownDevice),
        New Route("GET", "Agents\({G}\)/Devices\({G}\)", AddressOf GetDevice),
        New Route("PUT", "Agents\({G}\)/Devices\({G}\)", AddressOf SaveDevice),
        New Route("POST", "Agents\({G}\)/Devices\({G}\)/SendTonerOrder", AddressOf SendTonerOrder),
        New Route("GET", "Agents\({G}\)/Devices\({G}\)/SNMPAlertHistory", AddressOf SNMPAlertHistory),
        New Route("GET", "Agents\({G}\)/Dashboard/Summary", AddressOf DashboardSummary),
        New Route("GET", "Agents\({G}\)/Dashboard/TonerLevels", AddressOf DashboardTonerLevels),
        New Route("GET", "Agents\({G}\)/Dashboard/Alerts", AddressOf DashboardAlerts),
        New Route("GET", "Agents\({G}\)/Dashboard/Meters", AddressOf DashboardMeters),
        New Route("GET", "Agents\({G}\)/Packages/Packages\({G}\)", AddressOf GetPackage),
        New Route("POST", "Agents\({G}\)/Packages/Updates", AddressOf ListPackageUpdates),
        New Route("POST", "Agents\({G}\)/Packages/Available", AddressOf ListAvailablePackages),
        New Route("POST", "Agents\({G}\)/Packages/SaveUpdateHistory", AddressOf SaveUpdateHistory)}

    Private ReadOnly Property Store As Store
        Get
            Return Program.Store
        End Get
    End Property

    ''' <summary>LocalPath is the part of the path after "/api/v1/".</summary>
    Public Sub Handle(x As Exchange, LocalPath As String)
        Try
            CheckSignature(x)
            Dim otherVerb As Boolean = False
            For Each r As Route In Routes
                Dim m As Match = r.Pattern.Match(LocalPath)
                If Not m.Success Then Continue For
                If r.Verb <> x.Method Then
                    otherVerb = True
                    Continue For
                End If
                SyncLock Store.Lock
                    r.Handler(x, m)
                End SyncLock
                Return
            Next
            If otherVerb Then Throw New HttpError(405, "MethodNotAllowed", x.Method & " is not allowed on '" & LocalPath & "'.")
            Throw New HttpError(404, "NotFound", "No resource at '" & LocalPath & "'.")
        Catch e As HttpError
            x.SendJson(e.Status, New JObject From {{"error", New JObject From {{"code", e.Code}, {"message", e.Message}}}})
        End Try
    End Sub

    ''' <summary>Accepts "Bearer KEY:SIG" or "KEY:SIG" where SIG is a base64 HMAC-SHA256 (32 bytes), with
    ''' a Date or Expires header within 15 minutes of now. The placeholder secret is not checked.</summary>
    Public Sub CheckSignature(x As Exchange)
        Dim value As String = x.Header("Authorization")
        If String.IsNullOrWhiteSpace(value) Then Throw New HttpError(401, "Unauthorized", "The request is not signed (no Authorization header).")
        value = value.Trim()
        If value.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) Then value = value.Substring(7).Trim()
        Dim colon As Integer = value.LastIndexOf(":"c)
        If colon <= 0 Then Throw New HttpError(401, "Unauthorized", "Authorization is not of the form ACCESS_KEY:signature.")
        Try
            If Convert.FromBase64String(value.Substring(colon + 1)).Length <> 32 Then Throw New FormatException()
        Catch ex As FormatException
            Throw New HttpError(401, "Unauthorized", "The signature is not a base64 HMAC-SHA256 value.")
        End Try
        Dim stamp As String = If(x.Header("Date"), x.Header("Expires"))
        Dim t As DateTimeOffset
        If stamp Is Nothing OrElse Not DateTimeOffset.TryParse(stamp, t) Then Throw New HttpError(401, "Unauthorized", "A signed request needs a Date or Expires header.")
        If Math.Abs((DateTimeOffset.UtcNow - t).TotalMinutes) > 15 Then Throw New HttpError(401, "Unauthorized", "The signed request has expired (" & stamp & ").")
    End Sub

#Region "Lookups and JSON shapes"
    Private Function AgentOf(m As Match) As AgentRec
        Dim a As AgentRec = Nothing
        If Not Store.Agents.TryGetValue(Guid.Parse(m.Groups(1).Value), a) Then Throw New HttpError(404, "NotFound", "Agent " & m.Groups(1).Value & " is not registered.")
        Return a
    End Function

    Private Function DeviceOf(a As AgentRec, m As Match) As DeviceRec
        Dim d As DeviceRec = Nothing
        If Not Store.Devices.TryGetValue(Guid.Parse(m.Groups(2).Value), d) OrElse d.AgentID <> a.ID Then
            Throw New HttpError(404, "NotFound", "Device " & m.Groups(2).Value & " is not registered to agent " & a.ID.ToString() & ".")
        End If
        Return d
    End Function

    Private Function CustomerJson(c As CustomerRec) As JObject
        Return New JObject From {{"ID", c.ID}, {"Name", c.Name}, {"DealershipID", c.Dealership.ID}, {"AccountCode", c.AccountCode}}
    End Function

    Private Function DealershipJson(d As Dealership) As JObject
        Dim o As New JObject From {{"ID", d.ID}, {"Name", d.Name}, {"WebsiteURL", d.WebsiteURL}, {"Email", d.Email},
            {"SupplyNotificationOption", New JObject From {{"DeliveryOption", "PerDealer"}, {"ManualOrderEnabled", True}, {"ManualOrderEmail", d.Email}}},
            {"AgentAllowAutomaticRegistration", d.AllowAutomaticRegistration}}
        If d.ImageUrl IsNot Nothing Then o("ImageUrl") = d.ImageUrl
        Return o
    End Function

    ''' <summary>The agent; Dealership when expanded; the remote commands when asked: each is handed out,
    ''' and marked sent, until the agent reports its state (up to four times: Pending, Retry1..Retry3).</summary>
    Private Function AgentJson(a As AgentRec, ExpandDealership As Boolean, WithCommands As Boolean) As JObject
        Dim o As New JObject From {{"ID", a.ID}, {"RegistrationKey", a.RegistrationKey}, {"Customer", CustomerJson(a.Customer)}}
        For Each p As JProperty In a.Props.Properties()
            o(p.Name) = p.Value.DeepClone()
        Next
        If ExpandDealership Then o("Dealership") = DealershipJson(a.Customer.Dealership)
        If a.Settings IsNot Nothing Then o("AgentSettings") = a.Settings.DeepClone()
        If WithCommands Then
            For Each c As CommandRec In Store.Commands.Where(Function(k) k.AgentID = a.ID AndAlso k.State = "Sent" AndAlso k.Sends >= 4)
                c.State = "Expired"
            Next
            Dim due As List(Of CommandRec) = Store.Commands.Where(Function(c) c.AgentID = a.ID AndAlso IsDue(c)).ToList()
            For Each c As CommandRec In due
                c.Status = c.Sends
            Next
            For Each kind As String In RemoteCommandKinds
                Dim k As String = kind
                o(kind & "s") = New JArray(due.Where(Function(c) c.Kind = k).Select(Function(c) CommandJson(c)))
            Next
            For Each c As CommandRec In due
                c.State = "Sent"
                c.Sends += 1
                c.Sent = Now
            Next
        End If
        Return o
    End Function

    ''' <summary>A command still to be handed out: not reported, sent fewer than four times.</summary>
    Public Function IsDue(c As CommandRec) As Boolean
        Return (c.State = "Queued" OrElse c.State = "Sent") AndAlso c.Sends < 4
    End Function

    Public Function CommandJson(c As CommandRec) As JObject
        Dim o As JObject = CType(c.Body.DeepClone(), JObject)
        o("ID") = c.ID
        o("MfpHelperID") = c.AgentID
        o("Status") = c.Status
        o("StatusMessage") = c.StatusMessage
        Return o
    End Function

    Private Function FirmwareJson(x As Exchange, f As FirmwareRec) As JObject
        Return New JObject From {{"ID", f.ID}, {"Version", f.Version},
            {"DownloadUrl", x.BaseUrl & "/Portals/0/Firmware/" & f.ID.ToString() & "/" & f.FileName}}
    End Function

    Private Function DeviceJson(x As Exchange, d As DeviceRec, Optional ExpandQueries As Boolean = False) As JObject
        Dim o As JObject = CType(d.Info.DeepClone(), JObject)
        o("ID") = d.ID
        If Not String.IsNullOrEmpty(d.ModelName) Then
            Dim key As String = d.Manufacturer & "|" & d.ModelName
            o("Product") = New JObject From {{"ID", Store.IdFor("product:" & key)}, {"Name", d.ModelName}, {"Manufacturer", d.Manufacturer}}
            o("Model") = New JObject From {{"ID", Store.IdFor("model:" & key)}, {"Name", d.ModelName}}
        End If
        o("Customer") = CustomerJson(d.Customer)
        Dim fw As FirmwareRec = Store.LatestFirmware(d.ModelName)
        If fw IsNot Nothing Then o("LatestAvailableFirmwareVersion") = FirmwareJson(x, fw)
        o("LatestTonerLevelList") = New JArray(d.Toners.Values.Select(Function(t) t.DeepClone()))
        o("Summary") = SummaryJson(d)
        ' The stand-in is given no OID lists to hand out, so the expanded list is always empty.
        If ExpandQueries Then o("SNMPQueries") = New JArray()
        Return o
    End Function

    Private Sub ApplyDeviceInfo(d As DeviceRec, b As JObject)
        For Each name As String In DeviceFields
            Dim t As JToken = Prop(b, name)
            If t IsNot Nothing Then d.Info(name) = t.DeepClone()
        Next
        Dim model As String = Str(TryCast(Prop(b, "Model"), JObject), "Name")
        If Not String.IsNullOrEmpty(model) Then d.Info("Model") = New JObject From {{"Name", model}}
    End Sub

    ''' <summary>The device with this manufacturer, model and serial number, registered by any agent.</summary>
    Private Function FindByIdentity(Manufacturer As String, Model As String, Serial As String) As DeviceRec
        If String.IsNullOrEmpty(Serial) Then Return Nothing
        Return Store.Devices.Values.FirstOrDefault(Function(d) String.Equals(d.SerialNumber, Serial, StringComparison.OrdinalIgnoreCase) AndAlso
                                                       String.Equals(If(d.Manufacturer, ""), If(Manufacturer, ""), StringComparison.OrdinalIgnoreCase) AndAlso
                                                       String.Equals(If(d.ModelName, ""), If(Model, ""), StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>Without a Prefer: return=representation header an update answers 204.</summary>
    Private Sub Updated(x As Exchange, Entity As JObject)
        If If(x.Header("Prefer"), "").IndexOf("return=representation", StringComparison.OrdinalIgnoreCase) >= 0 Then x.SendJson(200, Entity) Else x.SendEmpty(204)
    End Sub

    Private Function Results(x As Exchange, EntitySet As String, Rows As IEnumerable(Of JObject)) As JObject
        Dim list As List(Of JObject) = Rows.ToList()
        Dim order As String = Nothing
        If x.Query.TryGetValue("$orderby", order) AndAlso order.Trim() <> "" Then
            Dim parts As String() = order.Split(","c)(0).Trim().Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim field As String = parts(0)
            Dim keyed = list.Select(Function(r) New With {.Row = r, .Key = SortKey(r, field)}).ToList()
            If parts.Length > 1 AndAlso parts(1).Equals("desc", StringComparison.OrdinalIgnoreCase) Then
                list = keyed.OrderByDescending(Function(k) k.Key, New SortKeyComparer()).Select(Function(k) k.Row).ToList()
            Else
                list = keyed.OrderBy(Function(k) k.Key, New SortKeyComparer()).Select(Function(k) k.Row).ToList()
            End If
        End If
        Dim total As Integer = list.Count
        Dim skip, top As Integer
        If x.Query.ContainsKey("$skip") AndAlso Integer.TryParse(x.Query("$skip"), skip) Then list = list.Skip(skip).ToList()
        If x.Query.ContainsKey("$top") AndAlso Integer.TryParse(x.Query("$top"), top) Then list = list.Take(top).ToList()
        Return New JObject From {{"@odata.context", x.BaseUrl & "/api/v1/$metadata#" & EntitySet}, {"@odata.count", total}, {"value", New JArray(list)}}
    End Function

    ''' <summary>The value a row sorts by for an $orderby column of the library's sort enums.</summary>
    Private Function SortKey(Row As JObject, Field As String) As Object
        Dim toner As Integer = Array.FindIndex(TonerTypes, Function(n) Field = "Toner" & n OrElse Field = "TonerLevel" & n)
        If toner >= 0 Then
            Dim t As JObject = Row("LatestTonerLevelList").OfType(Of JObject)().FirstOrDefault(Function(l) EnumOf(l, "TonerType", TonerTypes) = toner)
            Return If(t Is Nothing, Nothing, CObj(CDbl(IntOf(t, "TonerRemaining"))))
        End If
        Dim m As Match = Regex.Match(Field, "^(Start|End|Period)(Mono|Color|Total|Scan)Count$")
        If m.Success Then
            Dim part As Func(Of String, Double) = Function(c) CounterPart(Row, c, m.Groups(2).Value)
            Select Case m.Groups(1).Value
                Case "Start" : Return part("StartCounter")
                Case "End" : Return part("FinishCounter")
                Case Else : Return part("FinishCounter") - part("StartCounter")
            End Select
        End If
        Select Case Field
            Case "MonoCount", "OutputCountMonochrome" : Field = "MonochromeOutputSheetCounter"
            Case "ColorCount", "OutputCountColor" : Field = "FullColorOutputSheetCounter"
            Case "ScanCount" : Field = "ScanCounter"
            Case "TotalCount" : Return CDbl(IntOf(Row, "MonochromeOutputSheetCounter") + IntOf(Row, "FullColorOutputSheetCounter"))
        End Select
        Dim v As JValue = TryCast(Row.SelectToken(Field.Replace("/"c, "."c)), JValue)
        If v Is Nothing OrElse v.Value Is Nothing Then Return Nothing
        If v.Type = JTokenType.Integer OrElse v.Type = JTokenType.Float Then Return CDbl(v)
        Return v.ToString()
    End Function

    Private Function CounterPart(Row As JObject, Counter As String, Kind As String) As Double
        Dim c As JObject = TryCast(Row(Counter), JObject)
        Select Case Kind
            Case "Mono" : Return IntOf(c, "Monochrome")
            Case "Color" : Return IntOf(c, "Color")
            Case "Scan" : Return IntOf(c, "Scanner")
            Case Else : Return IntOf(c, "Monochrome") + IntOf(c, "Color")
        End Select
    End Function

    Private Class SortKeyComparer
        Implements IComparer(Of Object)
        Public Function Compare(a As Object, b As Object) As Integer Implements IComparer(Of Object).Compare
            If a Is Nothing OrElse b Is Nothing Then Return If(a Is Nothing, If(b Is Nothing, 0, -1), 1)
            If TypeOf a Is Double AndAlso TypeOf b Is Double Then Return CDbl(a).CompareTo(CDbl(b))
            Return String.Compare(a.ToString(), b.ToString(), StringComparison.OrdinalIgnoreCase)
        End Function
    End Class
#End Region

#Region "Meters"
    Private Function IsOutput(Type As Integer) As Boolean
        Return Type = 0 OrElse Type = 1 OrElse Type = 3 OrElse Type = 4 OrElse Type = 5   ' copy, print, fax lines, other print
    End Function

    ''' <summary>Mono (JobColorTypes NULL or Monochrome), colour (the colour types) and scan totals of a
    ''' set of readings, one per colour/counter pair.</summary>
    Private Function Totals(Readings As IEnumerable(Of CounterReading)) As JObject
        Return New JObject From {
            {"Monochrome", Readings.Where(Function(r) r.Color <= 1 AndAlso IsOutput(r.Type)).Sum(Function(r) r.Count)},
            {"Color", Readings.Where(Function(r) r.Color >= 2 AndAlso IsOutput(r.Type)).Sum(Function(r) r.Count)},
            {"Scanner", Readings.Where(Function(r) r.Type = 6).Sum(Function(r) r.Count)}}
    End Function

    Private Function SumOf(d As DeviceRec, Mono As Boolean, Type As Integer) As Integer
        Return d.Counters.Values.Where(Function(r) (r.Color <= 1) = Mono AndAlso r.Type = Type).Sum(Function(r) r.Count)
    End Function

    Private Function TonerRemaining(d As DeviceRec, Type As Integer) As Integer?
        Dim t As JObject = Nothing
        If d.Toners.TryGetValue(Type, t) Then Return IntOf(t, "TonerRemaining")
        Return Nothing
    End Function

    Private Function SummaryJson(d As DeviceRec) As JObject
        Dim t As JObject = Totals(d.Counters.Values)
        Dim o As New JObject From {{"MonochromeOutputSheetCounter", t("Monochrome")}, {"ScanCounter", t("Scanner")}, {"FullColorOutputSheetCounter", t("Color")},
            {"BlackPrintCounter", SumOf(d, True, 1)}, {"ColorPrintCounter", SumOf(d, False, 1)},
            {"BlackCopyCounter", SumOf(d, True, 0)}, {"ColorCopyCounter", SumOf(d, False, 0)},
            {"FaxCounter", d.Counters.Values.Where(Function(r) r.Type = 3 OrElse r.Type = 4).Sum(Function(r) r.Count)}}
        For i As Integer = 0 To TonerTypes.Length - 1
            Dim r As Integer? = TonerRemaining(d, i)
            If r.HasValue Then o("TonerRemaining" & TonerTypes(i)) = r.Value
        Next
        Return o
    End Function

    Private Function WithCounters(x As Exchange, d As DeviceRec) As JObject
        Dim o As JObject = DeviceJson(x, d)
        Dim s As JObject = CType(o("Summary"), JObject)
        o("MonochromeOutputSheetCounter") = s("MonochromeOutputSheetCounter").DeepClone()
        o("FullColorOutputSheetCounter") = s("FullColorOutputSheetCounter").DeepClone()
        o("ScanCounter") = s("ScanCounter").DeepClone()
        Return o
    End Function
#End Region

#Region "Customers and agents"
    ''' <summary>The customer holding the key, or an empty result (the library then returns Nothing).</summary>
    Private Sub SearchCustomersByKey(x As Exchange, m As Match)
        Dim c As CustomerRec = Store.CustomerByKey(m.Groups(1).Value.Replace("''", "'"))
        Dim rows As New List(Of JObject)
        If c IsNot Nothing Then rows.Add(CustomerJson(c))
        x.SendJson(200, Results(x, "Customers", rows))
    End Sub

    Private Sub ApplyAgentProps(x As Exchange, a As AgentRec, b As JObject)
        For Each name As String In AgentFields
            Dim t As JToken = Prop(b, name)
            If t IsNot Nothing Then a.Props(name) = t.DeepClone()
        Next
        a.Props("IPAddress") = x.RemoteAddress
    End Sub

    ''' <summary>A new agent, with a new ID, for the customer named by RegistrationKey or Customer/ID.</summary>
    Private Sub RegisterAgent(x As Exchange, m As Match)
        Dim b As JObject = x.BodyJson()
        Dim key As String = Str(b, "RegistrationKey")
        Dim customerId As Guid = GuidOf(TryCast(Prop(b, "Customer"), JObject), "ID")
        Dim c As CustomerRec
        If Not String.IsNullOrWhiteSpace(key) Then
            c = Store.CustomerByKey(key)
            If c Is Nothing Then Throw New HttpError(400, "InvalidRegistrationKey", "No customer holds registration key '" & key & "'.")
            If customerId <> Guid.Empty AndAlso customerId <> c.ID Then Throw New HttpError(400, "CustomerMismatch", "The registration key belongs to another customer.")
        ElseIf customerId <> Guid.Empty Then
            c = Store.Customers.FirstOrDefault(Function(k) k.ID = customerId)
            If c Is Nothing Then Throw New HttpError(400, "UnknownCustomer", "Customer " & customerId.ToString() & " does not exist.")
        Else
            Throw New HttpError(400, "BadRequest", "An agent is registered with a RegistrationKey or a Customer.")
        End If
        Dim a As New AgentRec With {.ID = Guid.NewGuid(), .Customer = c, .RegistrationKey = key, .Registered = Now}
        ApplyAgentProps(x, a, b)
        Store.Agents.Add(a.ID, a)
        Console.WriteLine("  agent {0} registered for customer {1}", a.ID, c.Name)
        x.SendJson(201, AgentJson(a, True, False))
    End Sub

    ''' <summary>Agents(id) is both GetAgent(id, False) and GetAgentRemoteCommands(id) (the same request):
    ''' the plain form carries the remote commands not yet reported; with $expand=Dealership it carries
    ''' the dealership instead.</summary>
    Private Sub GetAgent(x As Exchange, m As Match)
        Dim a As AgentRec = AgentOf(m)
        Dim expand As String = Nothing
        x.Query.TryGetValue("$expand", expand)
        Dim dealership As Boolean = If(expand, "").IndexOf("Dealership", StringComparison.OrdinalIgnoreCase) >= 0
        x.SendJson(200, AgentJson(a, dealership, Not dealership))
    End Sub

    Private Sub SaveAgent(x As Exchange, m As Match)
        Dim a As AgentRec = AgentOf(m)
        ApplyAgentProps(x, a, x.BodyJson())
        Updated(x, AgentJson(a, False, False))
    End Sub

    Private Sub ReportAgentSettings(x As Exchange, m As Match)
        Dim a As AgentRec = AgentOf(m)
        a.Settings = x.BodyJson()
        x.SendEmpty(204)
    End Sub

    Private Sub UpdateDiscoveryRanges(x As Exchange, m As Match)
        Dim a As AgentRec = AgentOf(m)
        a.DiscoveryRanges = If(TryCast(Prop(x.BodyJson(), "DiscoveryRanges"), JArray), New JArray())
        x.SendEmpty(204)
    End Sub

    Private Sub UpdateRemoteCommandState(x As Exchange, m As Match)
        Dim a As AgentRec = AgentOf(m)
        Dim b As JObject = x.BodyJson()
        Dim id As Guid = GuidOf(b, "ID")
        Dim c As CommandRec = Store.Commands.FirstOrDefault(Function(k) k.ID = id AndAlso k.AgentID = a.ID)
        If c Is Nothing Then Throw New HttpError(404, "NotFound", "Remote command " & id.ToString() & " was not sent to agent " & a.ID.ToString() & ".")
        Dim kind As String = Str(b, "CommandType")
        If kind IsNot Nothing AndAlso kind <> c.Kind Then Throw New HttpError(400, "BadRequest", "Remote command " & id.ToString() & " is a " & c.Kind & ", not a " & kind & ".")
        c.Status = IntOf(b, "Status")
        c.StatusMessage = Str(b, "StatusMessage")
        c.State = "Reported"
        c.Reported = Now
        x.SendEmpty(204)
    End Sub
#End Region

#Region "Devices"
    Private Sub GetDevices(x As Exchange, m As Match)
        Dim a As AgentRec = AgentOf(m)
        x.SendJson(200, Results(x, "Devices", Store.DevicesOf(a).Select(Function(d) DeviceJson(x, d))))
    End Sub

    Private Sub GetDevice(x As Exchange, m As Match)
        Dim d As DeviceRec = DeviceOf(AgentOf(m), m)
        Dim expand As String = Nothing
        x.Query.TryGetValue("$expand", expand)
        x.SendJson(200, DeviceJson(x, d, If(expand, "").IndexOf("SNMPQueries", StringComparison.OrdinalIgnoreCase) >= 0))
    End Sub

    Private Sub SaveDevice(x As Exchange, m As Match)
        Dim d As DeviceRec = DeviceOf(AgentOf(m), m)
        ApplyDeviceInfo(d, x.BodyJson())
        Updated(x, DeviceJson(x, d))
    End Sub

    ''' <summary>A new device for the agent and its customer; a device already known by manufacturer, model
    ''' and serial moves to this agent when it is the same customer's, and is refused (409) otherwise.</summary>
    Private Sub RegisterDevice(x As Exchange, m As Match)
        Dim a As AgentRec = AgentOf(m)
        Dim b As JObject = x.BodyJson()
        Dim d As DeviceRec = FindByIdentity(Str(b, "Manufacturer"), Str(TryCast(Prop(b, "Model"), JObject), "Name"), Str(b, "SerialNumber"))
        Dim status As Integer = 200
        If d Is Nothing Then
            d = New DeviceRec With {.AgentID = a.ID, .Customer = a.Customer}
            Store.Devices.Add(d.ID, d)
            status = 201
        ElseIf d.Customer IsNot a.Customer Then
            Throw New HttpError(409, "Conflict", "The device is registered to another customer.")
        Else
            d.AgentID = a.ID
        End If
        ApplyDeviceInfo(d, b)
        x.SendJson(status, DeviceJson(x, d))
    End Sub

    Private Sub FindDevice(x As Exchange, m As Match)
        AgentOf(m)
        Dim b As JObject = x.BodyJson()
        Dim d As DeviceRec = FindByIdentity(Str(b, "Manufacturer"), Str(TryCast(Prop(b, "Model"), JObject), "Name"), Str(b, "SerialNumber"))
        If d Is Nothing Then Throw New HttpError(404, "NotFound", "No device " & Str(b, "Manufacturer") & " " & Str(TryCast(Prop(b, "Model"), JObject), "Name") & " " & Str(b, "SerialNumber") & " is registered.")
        x.SendJson(200, DeviceJson(x, d))
    End Sub

    Private Sub ReportUnknownDevice(x As Exchange, m As Match)
        Dim a As AgentRec = AgentOf(m)
        Dim b As JObject = x.BodyJson()
        b("DateReported") = Now
        a.UnknownDevices.Add(b)
        x.SendEmpty(204)
    End Sub

    Private Sub SendTonerOrder(x As Exchange, m As Match)
        Dim d As DeviceRec = DeviceOf(AgentOf(m), m)
        Dim types As JArray = TryCast(Prop(x.BodyJson(), "TonerTypes"), JArray)
        If types Is Nothing OrElse types.Count = 0 Then Throw New HttpError(400, "BadRequest", "A toner order names at least one toner type.")
        d.TonerOrders.Add(New JObject From {{"Date", Now}, {"TonerTypes", types}})
        d.LastManualOrderDate = Now
        x.SendEmpty(204)
    End Sub

    Private Sub SNMPAlertHistory(x As Exchange, m As Match)
        Dim d As DeviceRec = DeviceOf(AgentOf(m), m)
        x.SendJson(200, Results(x, "SNMPAlertHistory", Enumerable.Reverse(d.AlertHistory).Select(Function(h) CType(h.DeepClone(), JObject))))
    End Sub
#End Region

#Region "Telemetry"
    ''' <summary>Stores each update on its device and answers per device: OK, InvalidProductRegistrationID
    ''' (unknown device) or HandledByOtherDevice (registered to another agent).</summary>
    Private Sub UpdateTelemetry(x As Exchange, m As Match)
        Dim a As AgentRec = AgentOf(m)
        Dim results As New JArray()
        For Each u As JObject In If(TryCast(Prop(x.BodyJson(), "Updates"), JArray), New JArray()).OfType(Of JObject)()
            Dim dev As JObject = TryCast(Prop(u, "Device"), JObject)
            Dim id As Guid = GuidOf(dev, "ID")
            Dim d As DeviceRec = Nothing
            Dim result As String = "OK"
            If Not Store.Devices.TryGetValue(id, d) Then
                result = "InvalidProductRegistrationID"
            ElseIf d.AgentID <> a.ID Then
                result = "HandledByOtherDevice"
            Else
                Try
                    ApplyTelemetry(d, dev, u)
                Catch ex As Exception
                    Console.WriteLine("  telemetry for {0} failed: {1}", id, ex.Message)
                    result = "Error"
                End Try
            End If
            results.Add(New JObject From {{"ID", id}, {"Result", result}})
        Next
        Dim pending As Boolean = Store.Commands.Any(Function(c) c.AgentID = a.ID AndAlso IsDue(c))
        x.SendJson(200, New JObject From {{"HasPendingCommands", pending}, {"Results", results}})
    End Sub

    Private Sub ApplyTelemetry(d As DeviceRec, Dev As JObject, u As JObject)
        For Each name As String In {"Location", "NetworkAddress", "SerialNumber", "MACAddress"}
            Dim t As JToken = Prop(Dev, name)
            If t IsNot Nothing Then d.Info(name) = t.DeepClone()
        Next
        d.LastReport = Now
        Dim p As JObject = TryCast(Prop(u, "PrinterTelemetry"), JObject)
        If p IsNot Nothing Then
            For Each t As JObject In Items(p, "TonerLevels")
                If Prop(t, "DateTime") Is Nothing Then t("DateTime") = Now
                d.Toners(EnumOf(t, "TonerType", TonerTypes)) = t
            Next
            For Each c As JObject In Items(p, "JobCounters")
                Dim r As New CounterReading With {.Date = If(DateOf(c, "ReadingDate"), Now), .Color = EnumOf(c, "JobColorTypeIndex", JobColorTypes),
                                                  .Type = EnumOf(c, "JobCounterTypeIndex", JobCounterTypes), .Count = IntOf(c, "Count")}
                d.Counters(r.Color & "|" & r.Type) = r
                d.CounterHistory.Add(r)
            Next
            If BoolOf(p, "ClearExistingAlerts") Then d.Alerts.Clear()
            For Each al As JObject In Items(p, "Alerts")
                al("DateAdded") = Now
                d.Alerts(IntOf(al, "AlertIndex")) = al
                Dim h As JObject = CType(al.DeepClone(), JObject)
                h("ID") = Guid.NewGuid()
                h("DeviceID") = d.ID
                d.AlertHistory.Add(h)
            Next
            For Each s As JObject In Items(p, "SupplyLevels")
                d.Supplies(Str(s, "SupplyType") & "|" & EnumOf(s, "ColorType", TonerTypes) & "|" & Str(s, "SupplyNumber")) = s
            Next
            For Each r As JObject In Items(p, "SNMPResults")
                d.SNMPResults(GuidOf(r, "ID").ToString()) = Str(r, "Value")
            Next
        End If
        If Prop(u, "AquosTelemetry") IsNot Nothing Then d.Aquos = CType(Prop(u, "AquosTelemetry"), JObject)
        If Prop(u, "SkywellTelemetry") IsNot Nothing Then d.Skywell = CType(Prop(u, "SkywellTelemetry"), JObject)
    End Sub

    Private Function Items(o As JObject, Name As String) As IEnumerable(Of JObject)
        Dim a As JArray = TryCast(Prop(o, Name), JArray)
        If a Is Nothing Then Return Enumerable.Empty(Of JObject)()
        Return a.OfType(Of JObject)().ToList()
    End Function
#End Region

#Region "Dashboard"
    Private Function IsSharp(d As DeviceRec) As Boolean
        Return If(d.Manufacturer, "").Trim().StartsWith("Sharp", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Counts from the agent's devices (reporting = telemetry within the reporting window, new =
    ''' registered within it) and page totals from their latest job counters.</summary>
    Private Sub DashboardSummary(x As Exchange, m As Match)
        Dim devs As List(Of DeviceRec) = Store.DevicesOf(AgentOf(m))
        Dim window As TimeSpan = Store.ReportingWindow
        Dim reporting As List(Of DeviceRec) = devs.Where(Function(d) d.LastReport.HasValue AndAlso Now - d.LastReport.Value <= window).ToList()
        Dim counters As New JArray()
        Dim add As Action(Of String, Double) = Sub(name, value) counters.Add(New JObject From {{"DashboardCounterType", name}, {"Count", value}})
        add("DeviceTotalCount", devs.Count)
        add("DeviceReportingCount", reporting.Count)
        add("DeviceNotReportingCount", devs.Where(Function(d) d.LastReport.HasValue AndAlso Now - d.LastReport.Value > window).Count())
        add("NewDeviceCount", devs.Where(Function(d) Now - d.Registered <= window).Count())
        add("NoReportCount", devs.Where(Function(d) Not d.LastReport.HasValue).Count())
        add("SharpReportingDeviceCount", reporting.Where(AddressOf IsSharp).Count())
        add("ThirdPartyReportingDeviceCount", reporting.Where(Function(d) Not IsSharp(d)).Count())
        add("AgentDeviceCount", reporting.Count)
        Dim names As String() = {"Copy", "Print", "DocFile", "FaxReceived", "FaxReceived", "Other", "Scan"}
        For Each mono As Boolean In {True, False}
            Dim prefix As String = If(mono, "Mono", "Color")
            For Each type As Integer In {1, 0, 6, 2, 3, 5}
                If Not mono AndAlso type = 3 Then Continue For    ' no colour fax counter
                Dim t As Integer = type
                add(prefix & names(type) & "Total", devs.Sum(Function(d) d.Counters.Values.Where(Function(r) (r.Color <= 1) = mono AndAlso (r.Type = t OrElse (t = 3 AndAlso r.Type = 4))).Sum(Function(r) CDbl(r.Count))))
            Next
            add(prefix & "TotalSharp", devs.Where(AddressOf IsSharp).Sum(Function(d) CDbl(Totals(d.Counters.Values)(If(mono, "Monochrome", "Color")))))
            add(prefix & "TotalOEM", devs.Where(Function(d) Not IsSharp(d)).Sum(Function(d) CDbl(Totals(d.Counters.Values)(If(mono, "Monochrome", "Color")))))
        Next
        x.SendJson(200, New JObject From {{"Counters", counters}, {"DashboardAlertsEnabled", Store.DashboardAlertsEnabled}})
    End Sub

    ''' <summary>Devices with a toner at or below SelectedTonerLevel percent (100 or more: every device).</summary>
    Private Sub DashboardTonerLevels(x As Exchange, m As Match)
        Dim a As AgentRec = AgentOf(m)
        Dim threshold As Integer = 100
        If x.Query.ContainsKey("SelectedTonerLevel") Then Integer.TryParse(x.Query("SelectedTonerLevel"), threshold)
        Dim rows = Store.DevicesOf(a).Where(Function(d) threshold >= 100 OrElse d.Toners.Values.Any(Function(t) IntOf(t, "TonerRemaining") >= 0 AndAlso IntOf(t, "TonerRemaining") <= threshold)).
                   Select(Function(d)
                              Dim o As JObject = WithCounters(x, d)
                              If d.LastManualOrderDate.HasValue Then o("LastManualOrderDate") = d.LastManualOrderDate.Value
                              Return o
                          End Function)
        x.SendJson(200, Results(x, "TonerLevels", rows))
    End Sub

    ''' <summary>Devices with current SNMP alerts or a low toner, each as machine states.</summary>
    Private Sub DashboardAlerts(x As Exchange, m As Match)
        Dim rows As New List(Of JObject)
        For Each d As DeviceRec In Store.DevicesOf(AgentOf(m))
            Dim states As New JArray()
            For Each kv In d.Alerts
                states.Add(New JObject From {{"ID", Store.IdFor("alert:" & d.ID.ToString() & ":" & kv.Key)}, {"ProductRegistrationID", d.ID},
                    {"Name", If(Str(kv.Value, "SubUnitName"), "")}, {"Description", If(Str(kv.Value, "Description"), "")}, {"Code", Str(kv.Value, "AlertCode")},
                    {"MachineStateType", "SNMPAlert"}, {"Type", IntOf(kv.Value, "SeverityLevel")}, {"DateTime", kv.Value("DateAdded")}})
            Next
            For Each kv In d.Toners.Where(Function(t) BoolOf(t.Value, "TonerLow"))
                Dim remaining As Integer = IntOf(kv.Value, "TonerRemaining")
                states.Add(New JObject From {{"ID", Store.IdFor("toner:" & d.ID.ToString() & ":" & kv.Key)}, {"ProductRegistrationID", d.ID},
                    {"Name", EnumName(kv.Key, TonerTypes)}, {"Description", "Toner low, " & remaining & "% remaining"}, {"MachineStateType", "TonerLow"},
                    {"TonerType", EnumName(kv.Key, TonerTypes)}, {"TonerRemaining", remaining}, {"DateTime", kv.Value("DateTime")}})
            Next
            If states.Count = 0 Then Continue For
            Dim o As JObject = WithCounters(x, d)
            o("SNMPAlertHistoryCount") = d.AlertHistory.Count
            o("MaintenanceTasks") = New JArray()
            o("MachineStates") = states
            rows.Add(o)
        Next
        x.SendJson(200, Results(x, "Alerts", rows))
    End Sub

    ''' <summary>Per device, the counters at StartDate (the last reading before it, else the first in the
    ''' period) and at the end of FinishDate, from the job counter history.</summary>
    Private Sub DashboardMeters(x As Exchange, m As Match)
        Dim a As AgentRec = AgentOf(m)
        Dim start, finish As Date
        If Not x.Query.ContainsKey("StartDate") OrElse Not Date.TryParse(x.Query("StartDate"), start) OrElse
           Not x.Query.ContainsKey("FinishDate") OrElse Not Date.TryParse(x.Query("FinishDate"), finish) Then
            Throw New HttpError(400, "BadRequest", "StartDate and FinishDate (yyyy-MM-dd) are required.")
        End If
        finish = finish.Date.AddDays(1)
        Dim rows As New List(Of JObject)
        For Each d As DeviceRec In Store.DevicesOf(a)
            Dim upTo = d.CounterHistory.Where(Function(r) r.Date < finish).GroupBy(Function(r) r.Color & "|" & r.Type).ToList()
            If upTo.Count = 0 Then Continue For
            Dim atFinish = upTo.Select(Function(g) g.OrderBy(Function(r) r.Date).Last())
            Dim atStart = upTo.Select(Function(g) If(g.Where(Function(r) r.Date <= start.Date).OrderBy(Function(r) r.Date).LastOrDefault(),
                                                     g.OrderBy(Function(r) r.Date).First()))
            Dim o As JObject = DeviceJson(x, d)
            o("StartCounter") = Totals(atStart)
            o("FinishCounter") = Totals(atFinish)
            rows.Add(o)
        Next
        x.SendJson(200, Results(x, "Meters", rows))
    End Sub
#End Region

#Region "Packages"
    Private Function FilterValue(x As Exchange, Name As String) As String
        Dim f As String = Nothing
        If Not x.Query.TryGetValue("$filter", f) Then Return Nothing
        Dim m As Match = Regex.Match(f, Name & "\s+eq\s+'((?:[^']|'')*)'", RegexOptions.IgnoreCase)
        Return If(m.Success, m.Groups(1).Value.Replace("''", "'"), Nothing)
    End Function

    Private Function BitnessName(Value As Integer) As String
        Return Bitnesses.First(Function(kv) kv.Value = Value).Key
    End Function

    Private Function PackageJson(p As PackageRec) As JObject
        Return New JObject From {{"ID", p.ID}, {"PluginID", p.PluginID}, {"Version", LongVersion(p.Version)},
            {"PrerequisiteAgent", "00.00.00"}, {"PrerequisitePlugin", "00.00.00"}, {"PrerequisiteNetFramework", 0}, {"PrerequisiteNetFrameworkVersion", "00.00.00"},
            {"Enabled", 1}, {"Bitness", BitnessName(p.Bitness)}, {"FileName", p.FileName}, {"Path", PackageDownload & p.ID.ToString()}}
    End Function

    Private Function PluginJson(p As PackageRec, Version As Version) As JObject
        Return New JObject From {{"ID", p.PluginID}, {"Name", p.Name}, {"FriendlyName", p.Name}, {"Version", LongVersion(Version)}}
    End Function

    ''' <summary>Packages that run on the agent's bitness (Any covers X86 and AMD64, All every kind).</summary>
    Private Function PackagesFor(x As Exchange) As List(Of PackageRec)
        Dim b As String = FilterValue(x, "Bitness")
        Dim bitness As Integer = 0
        If Not String.IsNullOrEmpty(b) AndAlso Not Bitnesses.TryGetValue(b, bitness) Then Throw New HttpError(400, "BadRequest", "Unknown Bitness '" & b & "'.")
        Return Store.Packages.Where(Function(p) bitness = 0 OrElse p.Bitness = bitness OrElse (p.Bitness And bitness) <> 0 OrElse (p.Bitness = 0 AndAlso bitness <= 2)).ToList()
    End Function

    ''' <summary>The agent's installed plug-ins from the body, plus the agent itself (AgentVersion).</summary>
    Private Function Installed(x As Exchange) As List(Of JObject)
        Dim list As List(Of JObject) = Items(x.BodyJson(), "Plugins").ToList()
        If Not list.Any(Function(p) String.Equals(Str(p, "Name"), AgentAppName, StringComparison.OrdinalIgnoreCase)) Then
            list.Add(New JObject From {{"Name", AgentAppName}, {"FriendlyName", AgentAppName}, {"Version", If(FilterValue(x, "AgentVersion"), "00.00.00")}})
        End If
        Return list
    End Function

    ''' <summary>For each installed plug-in (and the agent) with a package: the newest package, beside the
    ''' installed version the agent sent.</summary>
    Private Sub ListPackageUpdates(x As Exchange, m As Match)
        AgentOf(m)
        Dim packages As List(Of PackageRec) = PackagesFor(x)
        Dim rows As New List(Of JObject)
        For Each plugin As JObject In Installed(x)
            Dim name As String = Str(plugin, "Name")
            Dim newest As PackageRec = packages.Where(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase)).OrderByDescending(Function(p) p.Version).FirstOrDefault()
            If newest Is Nothing Then Continue For
            Dim installedPlugin As JObject = PluginJson(newest, ParseVersion(Str(plugin, "Version")))
            If Prop(plugin, "FriendlyName") IsNot Nothing Then installedPlugin("FriendlyName") = Str(plugin, "FriendlyName")
            rows.Add(New JObject From {{"AgentPlugin", installedPlugin}, {"AgentInstallPackage", PackageJson(newest)}})
        Next
        x.SendJson(200, Results(x, "Updates", rows))
    End Sub

    ''' <summary>The newest package of each plug-in the agent does not have.</summary>
    Private Sub ListAvailablePackages(x As Exchange, m As Match)
        AgentOf(m)
        Dim have As List(Of String) = Installed(x).Select(Function(p) Str(p, "Name")).ToList()
        Dim rows = PackagesFor(x).Where(Function(p) Not have.Contains(p.Name, StringComparer.OrdinalIgnoreCase)).
                   GroupBy(Function(p) p.Name.ToLowerInvariant()).
                   Select(Function(g) g.OrderByDescending(Function(p) p.Version).First()).
                   Select(Function(p) New JObject From {{"AgentPlugin", PluginJson(p, New Version(0, 0, 0))}, {"AgentInstallPackage", PackageJson(p)}})
        x.SendJson(200, Results(x, "Available", rows))
    End Sub

    Private Sub GetPackage(x As Exchange, m As Match)
        AgentOf(m)
        Dim p As PackageRec = Store.Packages.FirstOrDefault(Function(k) k.ID = Guid.Parse(m.Groups(2).Value))
        If p Is Nothing Then Throw New HttpError(404, "NotFound", "Package " & m.Groups(2).Value & " does not exist.")
        x.SendJson(200, New JObject From {{"AgentPlugin", PluginJson(p, p.Version)}, {"AgentInstallPackage", PackageJson(p)}})
    End Sub

    Private Sub SaveUpdateHistory(x As Exchange, m As Match)
        Dim a As AgentRec = AgentOf(m)
        Dim b As JObject = x.BodyJson()
        b("DateReceived") = Now
        a.UpdateHistory.Add(b)
        x.SendEmpty(204)
    End Sub
#End Region
End Module
