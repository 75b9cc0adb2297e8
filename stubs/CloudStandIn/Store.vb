' Cloud stand-in (a stand-in for the vendor's cloud services, answering from memory): what it holds.
' Customers, dealerships, packages and firmware come from the command line (and the --data folder);
' agents, devices, telemetry, remote command states and print-job states come from requests. All of it
' lives in memory and is guarded by one lock (Store.Lock).

Public Class Dealership
    Public ID As Guid = Guid.NewGuid()
    Public Name, Email, WebsiteURL, ImageUrl, ImageFile As String
    Public AllowAutomaticRegistration As Boolean = True
End Class

Public Class CustomerRec
    Public ID As Guid = Guid.NewGuid()
    Public Name, RegistrationKey, AccountCode As String
    Public Dealership As Dealership
End Class

Public Class AgentRec
    Public ID As Guid
    Public Customer As CustomerRec
    Public RegistrationKey As String
    Public Registered As Date
    ''' <summary>LANIPAddress, LocalPort, HostName ... as the agent last sent them.</summary>
    Public Props As New JObject()
    Public Settings As JObject
    Public DiscoveryRanges As New JArray()
    Public UnknownDevices As New List(Of JObject)
    Public UpdateHistory As New List(Of JObject)
End Class

Public Class CounterReading
    Public [Date] As Date
    Public Color, Type, Count As Integer
End Class

Public Class DeviceRec
    Public ID As Guid = Guid.NewGuid()
    Public AgentID As Guid
    Public Customer As CustomerRec
    Public Registered As Date = Now
    Public LastReport As Date?
    Public LastManualOrderDate As Date?
    ''' <summary>Name, Location, NetworkAddress, Manufacturer, SerialNumber ... and Model/Name, as sent.</summary>
    Public Info As New JObject()
    Public Toners As New SortedDictionary(Of Integer, JObject)
    Public Counters As New Dictionary(Of String, CounterReading)
    Public CounterHistory As New List(Of CounterReading)
    Public Alerts As New SortedDictionary(Of Integer, JObject)
    Public AlertHistory As New List(Of JObject)
    Public Supplies As New Dictionary(Of String, JObject)
    Public SNMPResults As New Dictionary(Of String, String)
    Public Aquos, Skywell As JObject
    Public TonerOrders As New List(Of JObject)

    Public ReadOnly Property Manufacturer As String
        Get
            Return Json.Str(Info, "Manufacturer")
        End Get
    End Property
    Public ReadOnly Property ModelName As String
        Get
            Return Json.Str(TryCast(Info("Model"), JObject), "Name")
        End Get
    End Property
    Public ReadOnly Property SerialNumber As String
        Get
            Return Json.Str(Info, "SerialNumber")
        End Get
    End Property
End Class

Public Class PackageRec
    Public ID As Guid = Guid.NewGuid()
    Public PluginID As Guid
    Public Name, FilePath, FileName As String
    Public Version As Version
    Public Bitness As Integer
End Class

Public Class FirmwareRec
    Public ID As Guid = Guid.NewGuid()
    Public Model, Version, FilePath, FileName As String
End Class

Public Class CommandRec
    Public ID As Guid = Guid.NewGuid()
    Public AgentID As Guid
    ''' <summary>RemoteRegisterCommand, RemoteDiscoveryCommand, RemoteFirmwareUpdateCommand or RemoteSNMPWalkCommand.</summary>
    Public Kind As String
    Public Body As JObject
    ''' <summary>Queued (not yet handed out), Sent (handed out by GET Agents(id); handed out again, as
    ''' Retry1..Retry3, until its state is reported), Reported (state received), Expired (sent four times,
    ''' never reported).</summary>
    Public State As String = "Queued"
    Public Sends As Integer
    ''' <summary>The reported status; before a report, the retry count (CommandStatuses Pending, Retry1..3).</summary>
    Public Status As Integer
    Public StatusMessage As String
    Public Queued As Date = Now
    Public Sent, Reported As Date?
    Public SNMPWalk As String
End Class

Public Class PrintAttachment
    Public ID As Guid = Guid.NewGuid()
    Public FileName, ContentType As String
    Public Data As Byte()
    Public Status As String = "InQueue"
    Public StatusDate As Date = Now
    Public AttemptCount As Integer
End Class

Public Class PrintMessage
    Public ID As Guid = Guid.NewGuid()
    Public ProductRegistrationId As Guid
    Public SerialNumber, SenderName, SenderEmail, Header, Subject, Body, UIDL As String
    Public EmailDate As Date = Now
    Public Status As String = "EmailInQueue"
    Public Attachments As New List(Of PrintAttachment)
    ''' <summary>What SendEmailPrintStatus reported: ID, DeviceName, Status, Date.</summary>
    Public StatusReports As New List(Of JObject)
End Class

Public Class Store
    Public ReadOnly Lock As New Object()
    Public ReadOnly Customers As New List(Of CustomerRec)
    Public ReadOnly Dealerships As New List(Of Dealership)
    Public ReadOnly Agents As New Dictionary(Of Guid, AgentRec)
    Public ReadOnly Devices As New Dictionary(Of Guid, DeviceRec)
    Public ReadOnly Packages As New List(Of PackageRec)
    Public ReadOnly Firmware As New List(Of FirmwareRec)
    Public ReadOnly Commands As New List(Of CommandRec)
    Public ReadOnly PrintMessages As New List(Of PrintMessage)
    Public ReportingWindow As TimeSpan = TimeSpan.FromHours(24)
    Public DashboardAlertsEnabled As Boolean = True
    ''' <summary>Stable IDs for names: products and models by manufacturer/model, plug-ins by name.</summary>
    Private ReadOnly mIds As New Dictionary(Of String, Guid)(StringComparer.OrdinalIgnoreCase)

    Public Function IdFor(Key As String) As Guid
        Dim id As Guid
        If Not mIds.TryGetValue(Key, id) Then
            id = Guid.NewGuid()
            mIds(Key) = id
        End If
        Return id
    End Function

    Public Function AddCustomer(Name As String, Key As String, DealershipName As String) As CustomerRec
        If DealershipName = "" Then DealershipName = Name & " Dealer"
        Dim d As Dealership = Dealerships.FirstOrDefault(Function(x) String.Equals(x.Name, DealershipName, StringComparison.OrdinalIgnoreCase))
        If d Is Nothing Then
            Dim slug As String = New String(DealershipName.ToLowerInvariant().Where(Function(ch) Char.IsLetterOrDigit(ch)).ToArray())
            d = New Dealership With {.Name = DealershipName, .Email = "service@" & slug & ".example", .WebsiteURL = "https://www." & slug & ".example/"}
            Dealerships.Add(d)
        End If
        Dim c As New CustomerRec With {.Name = Name, .RegistrationKey = Key, .Dealership = d, .AccountCode = "C" & (Customers.Count + 1).ToString("0000")}
        Customers.Add(c)
        Return c
    End Function

    Public Function CustomerByKey(Key As String) As CustomerRec
        If String.IsNullOrWhiteSpace(Key) Then Return Nothing
        Return Customers.FirstOrDefault(Function(c) String.Equals(c.RegistrationKey, Key.Trim(), StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function DevicesOf(Agent As AgentRec) As List(Of DeviceRec)
        Return Devices.Values.Where(Function(d) d.AgentID = Agent.ID).OrderBy(Function(d) d.Registered).ToList()
    End Function

    ''' <summary>The newest firmware registered for the device's model, or Nothing.</summary>
    Public Function LatestFirmware(ModelName As String) As FirmwareRec
        If String.IsNullOrEmpty(ModelName) Then Return Nothing
        Return Firmware.Where(Function(f) String.Equals(f.Model, ModelName, StringComparison.OrdinalIgnoreCase)).
                        OrderByDescending(Function(f) f.Version, New VersionTextComparer()).FirstOrDefault()
    End Function

    ''' <summary>Registers a package file; FileName is what the library saves it as.</summary>
    Public Sub AddPackage(FilePath As String, Name As String, VersionText As String, BitnessText As String)
        If Not File.Exists(FilePath) Then Throw New ArgumentException("package file not found: " & FilePath)
        Dim v As New Version(VersionText)
        Packages.Add(New PackageRec With {.FilePath = FilePath, .FileName = IO.Path.GetFileName(FilePath), .Name = Name,
                                          .PluginID = IdFor("plugin:" & Name), .Version = New Version(v.Major, v.Minor, Math.Max(v.Build, 0)),
                                          .Bitness = If(String.IsNullOrEmpty(BitnessText), 0, Json.EnumValue(BitnessText, Json.Bitnesses))})
    End Sub

    Public Sub AddFirmware(FilePath As String, Model As String, Version As String)
        If Not File.Exists(FilePath) Then Throw New ArgumentException("firmware file not found: " & FilePath)
        Firmware.Add(New FirmwareRec With {.FilePath = FilePath, .FileName = IO.Path.GetFileName(FilePath), .Model = Model, .Version = Version})
    End Sub

    ''' <summary>--data DIR: packages/NAME_VERSION.zip, firmware/MODEL_VERSION.ext, and a dealer logo
    ''' (logo.png, .jpg or .gif) that every dealership's ImageUrl points at.</summary>
    Public Sub LoadDataFolder(Dir As String)
        Dim pkgDir As String = IO.Path.Combine(Dir, "packages")
        If Directory.Exists(pkgDir) Then
            For Each f As String In Directory.GetFiles(pkgDir, "*.zip")
                Dim n As String = IO.Path.GetFileNameWithoutExtension(f)
                Dim cut As Integer = n.LastIndexOf("_"c)
                If cut > 0 Then AddPackage(f, n.Substring(0, cut), n.Substring(cut + 1), Nothing)
            Next
        End If
        Dim fwDir As String = IO.Path.Combine(Dir, "firmware")
        If Directory.Exists(fwDir) Then
            For Each f As String In Directory.GetFiles(fwDir)
                Dim n As String = IO.Path.GetFileNameWithoutExtension(f)
                Dim cut As Integer = n.LastIndexOf("_"c)
                If cut > 0 Then AddFirmware(f, n.Substring(0, cut), n.Substring(cut + 1))
            Next
        End If
        For Each logo As String In {"logo.png", "logo.jpg", "logo.gif"}
            If File.Exists(IO.Path.Combine(Dir, logo)) Then
                For Each d As Dealership In Dealerships
                    d.ImageFile = IO.Path.Combine(Dir, logo)
                    d.ImageUrl = "/Portals/0/Dealerships/" & d.ID.ToString() & "/" & logo
                Next
                Exit For
            End If
        Next
    End Sub
End Class

''' <summary>Compares version texts part by part: numbers as numbers, other parts as text.</summary>
Public Class VersionTextComparer
    Implements IComparer(Of String)
    Public Function Compare(x As String, y As String) As Integer Implements IComparer(Of String).Compare
        Dim a As String() = If(x, "").Split("."c, "-"c, "_"c, " "c)
        Dim b As String() = If(y, "").Split("."c, "-"c, "_"c, " "c)
        For i As Integer = 0 To Math.Max(a.Length, b.Length) - 1
            Dim p As String = If(i < a.Length, a(i), "")
            Dim q As String = If(i < b.Length, b(i), "")
            Dim m, n As Long
            Dim r As Integer
            If Long.TryParse(p, m) AndAlso Long.TryParse(q, n) Then r = m.CompareTo(n) Else r = String.Compare(p, q, StringComparison.OrdinalIgnoreCase)
            If r <> 0 Then Return r
        Next
        Return 0
    End Function
End Class
