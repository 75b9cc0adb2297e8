' Cloud stand-in (a stand-in for the vendor's cloud services, answering from memory): the stand-in's own
' routes, for tests only (the real services have no such thing). A test queues what the cloud's users
' would queue, and reads back what the agent reported:
'   POST /standin/remotecommands  {"CommandType": "RemoteDiscoveryCommand", "AgentID": ..., fields...}
'   GET  /standin/remotecommands  every command with its state (Queued, Sent, Reported, Expired) and status
'   POST /standin/printjobs       {"SerialNumber" or "ProductRegistrationId", "Subject", ...,
'                                  "Attachments": [{"FileName", "ContentType", "Content" (base64) or "File"}]}
'   GET  /standin/printjobs       every message with its attachments' print states and status reports
'   GET  /standin/discoveryranges the discovery ranges each agent last reported, by agent ID
' AgentID may be left out while exactly one agent is registered.

Public Module Admin
    Private ReadOnly Property Store As Store
        Get
            Return Program.Store
        End Get
    End Property

    Public Sub Handle(x As Exchange, Route As String)
        SyncLock Store.Lock
            Select Case x.Method & " " & Route
                Case "POST remotecommands" : x.SendJson(201, CommandView(QueueCommand(x.BodyJson(), x.BaseUrl)))
                Case "GET remotecommands" : x.SendJson(200, New JArray(Store.Commands.Select(AddressOf CommandView)))
                Case "POST printjobs" : x.SendJson(201, MessageView(AddPrintJob(x.BodyJson())))
                Case "GET printjobs" : x.SendJson(200, New JArray(Store.PrintMessages.Select(AddressOf MessageView)))
                Case "GET discoveryranges" : x.SendJson(200, New JObject(Store.Agents.Values.Select(Function(a) New JProperty(a.ID.ToString(), a.DiscoveryRanges))))
                Case Else : Throw New HttpError(404, "NotFound", "The stand-in has /standin/remotecommands and /standin/printjobs (GET, POST) and /standin/discoveryranges (GET).")
            End Select
        End SyncLock
    End Sub

    Public Function QueueCommand(b As JObject, BaseUrl As String) As CommandRec
        Dim kind As String = Str(b, "CommandType")
        If Not RemoteCommandKinds.Contains(kind) Then Throw New HttpError(400, "BadRequest", "CommandType is one of " & String.Join(", ", RemoteCommandKinds) & ".")
        Dim agentId As Guid = GuidOf(b, "AgentID")
        If agentId = Guid.Empty AndAlso Store.Agents.Count = 1 Then agentId = Store.Agents.Keys.First()
        If Not Store.Agents.ContainsKey(agentId) Then Throw New HttpError(400, "BadRequest", "AgentID names no registered agent.")
        Dim body As JObject = CType(b.DeepClone(), JObject)
        For Each name As String In {"AgentID", "CommandType", "ID", "MfpHelperID", "Status", "StatusMessage"}
            body.Remove(name)
        Next
        Select Case kind
            Case "RemoteDiscoveryCommand"
                Dim names As String() = {"Add", "Update", "Delete", "ScanRange", "ScanDetected"}
                body("Command") = EnumOf(b, "Command", names)
                body("ScheduleIntervalType") = EnumOf(b, "ScheduleIntervalType", {"None", "Daily", "Weekly", "Monthly"})
            Case "RemoteFirmwareUpdateCommand"
                ' The device by registration ID or serial number; the firmware by ID or the newest for its model.
                Dim deviceId As Guid = GuidOf(b, "ProductRegistrationID")
                Dim serial As String = Str(b, "SerialNumber")
                Dim d As DeviceRec = Store.Devices.Values.FirstOrDefault(Function(k) k.ID = deviceId OrElse (serial IsNot Nothing AndAlso String.Equals(k.SerialNumber, serial, StringComparison.OrdinalIgnoreCase)))
                If d Is Nothing Then Throw New HttpError(400, "BadRequest", "ProductRegistrationID or SerialNumber names no registered device.")
                Dim fwId As Guid = GuidOf(b, "FirmwareVersionID")
                Dim fw As FirmwareRec = If(fwId <> Guid.Empty, Store.Firmware.FirstOrDefault(Function(f) f.ID = fwId), Store.LatestFirmware(d.ModelName))
                If fw Is Nothing Then Throw New HttpError(400, "BadRequest", "No firmware for " & If(d.ModelName, "the device") & ".")
                body.Remove("SerialNumber")
                body("ProductRegistrationID") = d.ID
                body("FirmwareVersionID") = fw.ID
                body("Version") = fw.Version
                body("DownloadURL") = BaseUrl & "/Portals/0/Firmware/" & fw.ID.ToString() & "/" & fw.FileName
        End Select
        Dim c As New CommandRec With {.AgentID = agentId, .Kind = kind, .Body = body}
        Store.Commands.Add(c)
        Return c
    End Function

    Private Function CommandView(c As CommandRec) As JObject
        Dim o As New JObject From {{"ID", c.ID}, {"AgentID", c.AgentID}, {"CommandType", c.Kind}, {"State", c.State}, {"Sends", c.Sends}, {"Status", c.Status},
                                   {"StatusMessage", c.StatusMessage}, {"Queued", c.Queued}, {"Command", AgentApi.CommandJson(c)}}
        If c.Sent.HasValue Then o("Sent") = c.Sent.Value
        If c.Reported.HasValue Then o("Reported") = c.Reported.Value
        If c.SNMPWalk IsNot Nothing Then o("SNMPWalk") = c.SNMPWalk
        Return o
    End Function

    Public Function AddPrintJob(b As JObject) As PrintMessage
        Dim m As New PrintMessage With {.ProductRegistrationId = GuidOf(b, "ProductRegistrationId"), .SerialNumber = Str(b, "SerialNumber"),
            .SenderName = Str(b, "SenderName"), .SenderEmail = Str(b, "SenderEmail"), .Header = Str(b, "Header"), .Subject = Str(b, "Subject"),
            .Body = Str(b, "Body"), .UIDL = Str(b, "UIDL")}
        If m.ProductRegistrationId = Guid.Empty AndAlso String.IsNullOrEmpty(m.SerialNumber) Then Throw New HttpError(400, "BadRequest", "A print job names ProductRegistrationId or SerialNumber.")
        If m.UIDL Is Nothing Then m.UIDL = m.ID.ToString("N")
        Dim list As JArray = TryCast(Prop(b, "Attachments"), JArray)
        For Each a As JObject In If(list, New JArray()).OfType(Of JObject)()
            Dim fileName As String = Str(a, "FileName")
            Dim data As Byte()
            If Prop(a, "Content") IsNot Nothing Then
                data = Convert.FromBase64String(Str(a, "Content"))
            ElseIf Prop(a, "File") IsNot Nothing Then
                Dim path As String = Str(a, "File")
                If Not IO.Path.IsPathRooted(path) AndAlso Program.DataDir IsNot Nothing Then path = IO.Path.Combine(Program.DataDir, path)
                If Not File.Exists(path) Then Throw New HttpError(400, "BadRequest", "No file " & path & ".")
                data = File.ReadAllBytes(path)
                If fileName Is Nothing Then fileName = IO.Path.GetFileName(path)
            Else
                Throw New HttpError(400, "BadRequest", "An attachment has Content (base64) or File.")
            End If
            m.Attachments.Add(New PrintAttachment With {.FileName = If(fileName, "attachment"), .Data = data,
                                                        .ContentType = If(Str(a, "ContentType"), ContentTypeOf(If(fileName, "")))})
        Next
        Store.PrintMessages.Add(m)
        Return m
    End Function

    Public Function ContentTypeOf(FileName As String) As String
        Select Case IO.Path.GetExtension(FileName).ToLowerInvariant()
            Case ".pdf" : Return "application/pdf"
            Case ".txt" : Return "text/plain"
            Case ".jpg", ".jpeg" : Return "image/jpeg"
            Case ".png" : Return "image/png"
            Case ".tif", ".tiff" : Return "image/tiff"
            Case Else : Return "application/octet-stream"
        End Select
    End Function

    Private Function MessageView(m As PrintMessage) As JObject
        Return New JObject From {{"ID", m.ID}, {"ProductRegistrationId", m.ProductRegistrationId}, {"SerialNumber", m.SerialNumber}, {"Subject", m.Subject},
            {"Status", m.Status}, {"StatusReports", New JArray(m.StatusReports)},
            {"Attachments", New JArray(m.Attachments.Select(Function(a) New JObject From {{"ID", a.ID}, {"FileName", a.FileName}, {"ContentType", a.ContentType},
                {"Length", a.Data.Length}, {"Status", a.Status}, {"StatusDate", a.StatusDate}, {"AttemptCount", a.AttemptCount}}))}}
    End Function
End Module
