' Cloud stand-in (a stand-in for the vendor's cloud services, answering from memory): the portal at
' <RenlaNiaURL>: firmware and package downloads, the SNMP walk upload, print attachments, the dealer
' logo, and the stand-in's own routes under /standin/ that a test uses to queue remote commands and
' print jobs (and to read back their states). Nothing here acts on its own.
Imports System.Text.RegularExpressions

Public Module Portal
    Private Const Firmware As String = "/DesktopModules/Evritia - RenlaNia - ProductDiagnostics/Modules/MICAS - Firmware Registry/MICAS.FirmwareRegistry.GetFirmware.ashx"
    Private Const SnmpWalk As String = "/DesktopModules/Evritia - RenlaNia - ProductDiagnostics/1.0/AgentServicesExt.ashx/snmpwalk"
    Private Const PackageDownload As String = "/DesktopModules/Evritia - RenlaNia - MICAS Agent Manager/downloadpackage.ashx"
    Private Const Attachment As String = "/DesktopModules/Evritia - RenlaNia - EmailToPrint/Modules/MFP Print Queue/MFPPrintQueue.PrintAttachment.ashx"
    Public Const PrintQueueService As String = "/DesktopModules/Evritia - RenlaNia - EmailToPrint/1.0/PrintQueueServices.asmx"

    Private ReadOnly Property Store As Store
        Get
            Return Program.Store
        End Get
    End Property

    ''' <summary>True when the path is the portal's or the stand-in's own; the answer has then been sent.</summary>
    Public Function Handle(x As Exchange) As Boolean
        Try
            Dim p As String = x.Path
            If EndsWith(p, Firmware) Then
                ServeFirmware(x, QueryId(x))
            ElseIf EndsWith(p, PackageDownload) Then
                ServePackage(x, QueryId(x))
            ElseIf EndsWith(p, Attachment) Then
                ServeAttachment(x, QueryId(x))
            ElseIf EndsWith(p, SnmpWalk) Then
                ReceiveSnmpWalk(x)
            ElseIf EndsWith(p, PrintQueueService) Then
                PrintQueue.Handle(x)
            ElseIf Regex.IsMatch(p, "/Portals/0/Firmware/[0-9a-fA-F-]{36}/[^/]+$") Then
                ServeFirmware(x, Guid.Parse(p.Split("/"c).Reverse().Skip(1).First()))
            ElseIf Regex.IsMatch(p, "/Portals/0/Dealerships/[0-9a-fA-F-]{36}/[^/]+$") Then
                ServeLogo(x, Guid.Parse(p.Split("/"c).Reverse().Skip(1).First()))
            ElseIf p.StartsWith("/standin/", StringComparison.OrdinalIgnoreCase) Then
                Admin.Handle(x, p.Substring(9).TrimEnd("/"c).ToLowerInvariant())
            Else
                Return False
            End If
        Catch e As HttpError
            x.SendText(e.Status, e.Message)
        End Try
        Return True
    End Function

    Private Function EndsWith(Path As String, Suffix As String) As Boolean
        Return Path.EndsWith(Suffix, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function QueryId(x As Exchange) As Guid
        Dim id As Guid
        Dim text As String = Nothing
        If Not x.Query.TryGetValue("id", text) OrElse Not Guid.TryParse(text, id) Then Throw New HttpError(400, "BadRequest", "An id=<guid> query is required.")
        Return id
    End Function

    Private Sub RequireGet(x As Exchange)
        If x.Method <> "GET" Then Throw New HttpError(405, "MethodNotAllowed", x.Method & " is not allowed here.")
    End Sub

    Private Sub ServeFirmware(x As Exchange, Id As Guid)
        RequireGet(x)
        Dim f As FirmwareRec
        SyncLock Store.Lock
            f = Store.Firmware.FirstOrDefault(Function(k) k.ID = Id)
        End SyncLock
        If f Is Nothing Then Throw New HttpError(404, "NotFound", "No firmware " & Id.ToString() & ".")
        x.SendFile(f.FilePath, f.FileName, "application/octet-stream")
    End Sub

    Private Sub ServePackage(x As Exchange, Id As Guid)
        RequireGet(x)
        Dim p As PackageRec
        SyncLock Store.Lock
            p = Store.Packages.FirstOrDefault(Function(k) k.ID = Id)
        End SyncLock
        If p Is Nothing Then Throw New HttpError(404, "NotFound", "No package " & Id.ToString() & ".")
        x.SendFile(p.FilePath, p.FileName, "application/zip")
    End Sub

    Private Sub ServeLogo(x As Exchange, Id As Guid)
        RequireGet(x)
        Dim d As Dealership
        SyncLock Store.Lock
            d = Store.Dealerships.FirstOrDefault(Function(k) k.ID = Id)
        End SyncLock
        If d Is Nothing OrElse d.ImageFile Is Nothing Then Throw New HttpError(404, "NotFound", "No image.")
        x.SendFile(d.ImageFile, IO.Path.GetFileName(d.ImageFile), "image/" & IO.Path.GetExtension(d.ImageFile).TrimStart("."c).Replace("jpg", "jpeg"))
    End Sub

    Private Sub ServeAttachment(x As Exchange, Id As Guid)
        RequireGet(x)
        Dim a As PrintAttachment
        SyncLock Store.Lock
            a = Store.PrintMessages.SelectMany(Function(m) m.Attachments).FirstOrDefault(Function(k) k.ID = Id)
        End SyncLock
        If a Is Nothing Then Throw New HttpError(404, "NotFound", "No attachment " & Id.ToString() & ".")
        x.Context.Response.AddHeader("Content-Disposition", "attachment; filename=""" & a.FileName & """")
        x.Send(200, a.ContentType, a.Data)
    End Sub

    ''' <summary>The CSV of a remote SNMP walk (signed as SNMPHelper signs it: Authorization APP_ID:signature
    ''' with an Expires header), kept with its command and written to DATA/snmpwalk/ID.csv.</summary>
    Private Sub ReceiveSnmpWalk(x As Exchange)
        If x.Method <> "POST" Then Throw New HttpError(405, "MethodNotAllowed", "The walk is POSTed.")
        AgentApi.CheckSignature(x)
        Dim id As Guid = QueryId(x)
        SyncLock Store.Lock
            Dim c As CommandRec = Store.Commands.FirstOrDefault(Function(k) k.ID = id AndAlso k.Kind = "RemoteSNMPWalkCommand")
            If c Is Nothing Then Throw New HttpError(404, "NotFound", "No SNMP walk command " & id.ToString() & ".")
            c.SNMPWalk = x.BodyText()
            If Program.DataDir IsNot Nothing Then
                Directory.CreateDirectory(IO.Path.Combine(Program.DataDir, "snmpwalk"))
                File.WriteAllText(IO.Path.Combine(Program.DataDir, "snmpwalk", id.ToString() & ".csv"), c.SNMPWalk)
            End If
        End SyncLock
        x.SendEmpty(200)
    End Sub
End Module
