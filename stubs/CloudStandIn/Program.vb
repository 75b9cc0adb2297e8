' Cloud stand-in: a plain stand-in for the vendor's cloud services that the library calls, answering from
' memory. One process, one HttpListener on 127.0.0.1:<port> serving all three:
'   <url>/api/v1/...                          the agent services OData/JSON API (AgentApi.vb)
'   <url>/DesktopModules/..., /Portals/...    the portal: downloads and the SNMP walk upload (Portal.vb)
'   <url>/DesktopModules/.../PrintQueueServices.asmx   the email-to-print SOAP service (PrintQueue.vb)
'   <url>/standin/...                         the stand-in's own routes for tests (Admin.vb)
' so both MfpHelperSettings.AgentServicesURL and RenlaNiaURL can be set to http://127.0.0.1:<port>.
' It holds the customers (and their registration keys), packages, firmware and print jobs it is given
' on its command line and whatever it is sent; every answer is computed from that. It commands nothing
' by itself: remote commands and print jobs exist only when a test queues them.
'
'   CloudStandIn.exe --port N [--customer NAME:REGISTRATIONKEY[:DEALERSHIP]]... [--data DIR]
'                    [--package FILE:NAME:VERSION[:BITNESS]]... [--firmware FILE:MODEL:VERSION]...
'                    [--printjob SERIAL:FILE]... [--reporting-hours N] [--no-auto-registration]
'                    [--no-dashboard-alerts] [--quiet]

Public Module Program
    Public ReadOnly Store As New Store()
    Public DataDir As String
    Private mQuiet As Boolean

    Public Function Main(args As String()) As Integer
        Dim port As Integer = 0
        Dim packages As New List(Of String), firmware As New List(Of String), printJobs As New List(Of String)
        Dim autoRegistration As Boolean = True
        Try
            Dim i As Integer = 0
            While i < args.Length
                Dim name As String = args(i).ToLowerInvariant()
                Dim value As Func(Of String) = Function()
                                                   i += 1
                                                   If i >= args.Length Then Throw New ArgumentException(name & " needs a value")
                                                   Return args(i)
                                               End Function
                Select Case name
                    Case "--port" : port = Integer.Parse(value())
                    Case "--customer"
                        Dim f As String() = value().Split(":"c)
                        If f.Length < 2 OrElse f(0).Trim() = "" OrElse f(1).Trim() = "" Then Throw New ArgumentException("--customer NAME:REGISTRATIONKEY[:DEALERSHIP]")
                        If Store.CustomerByKey(f(1)) IsNot Nothing Then Throw New ArgumentException("registration key " & f(1) & " is given twice")
                        Store.AddCustomer(f(0).Trim(), f(1).Trim(), If(f.Length > 2, f(2).Trim(), ""))
                    Case "--data" : DataDir = Path.GetFullPath(value())
                    Case "--package" : packages.Add(value())
                    Case "--firmware" : firmware.Add(value())
                    Case "--printjob" : printJobs.Add(value())
                    Case "--reporting-hours" : Store.ReportingWindow = TimeSpan.FromHours(Double.Parse(value(), Globalization.CultureInfo.InvariantCulture))
                    Case "--no-auto-registration" : autoRegistration = False
                    Case "--no-dashboard-alerts" : Store.DashboardAlertsEnabled = False
                    Case "--quiet", "-q" : mQuiet = True
                    Case "--help", "-h", "/?"
                        Usage()
                        Return 0
                    Case Else
                        Throw New ArgumentException("unknown option " & args(i))
                End Select
                i += 1
            End While
            If port <= 0 OrElse port > 65535 Then Throw New ArgumentException("--port N is required")
            For Each d As Dealership In Store.Dealerships
                d.AllowAutomaticRegistration = autoRegistration
            Next
            For Each spec As String In packages
                Dim f As String() = spec.Split(":"c)
                If f.Length < 3 Then Throw New ArgumentException("--package FILE:NAME:VERSION[:BITNESS]")
                Store.AddPackage(Path.GetFullPath(f(0)), f(1), f(2), If(f.Length > 3, f(3), Nothing))
            Next
            For Each spec As String In firmware
                Dim f As String() = spec.Split(":"c)
                If f.Length < 3 Then Throw New ArgumentException("--firmware FILE:MODEL:VERSION")
                Store.AddFirmware(Path.GetFullPath(f(0)), f(1), f(2))
            Next
            If DataDir IsNot Nothing Then
                Directory.CreateDirectory(DataDir)
                Store.LoadDataFolder(DataDir)
            End If
            For Each spec As String In printJobs
                Dim cut As Integer = spec.IndexOf(":"c)
                If cut <= 0 Then Throw New ArgumentException("--printjob SERIAL:FILE")
                Admin.AddPrintJob(New JObject From {{"SerialNumber", spec.Substring(0, cut)}, {"Subject", Path.GetFileName(spec.Substring(cut + 1))},
                                                    {"Attachments", New JArray(New JObject From {{"File", Path.GetFullPath(spec.Substring(cut + 1))}})}})
            Next
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is HttpError OrElse TypeOf ex Is OverflowException
            Console.Error.WriteLine("CloudStandIn: " & ex.Message)
            Usage()
            Return 2
        End Try

        Return StandInListener.Listen("CloudStandIn", port,
            Sub()
                Console.WriteLine("CloudStandIn: listening on http://127.0.0.1:{0}/ (agent services /api/v1/, portal, print queue)", port)
                For Each c As CustomerRec In Store.Customers
                    Console.WriteLine("  customer {0} ({1}), key {2}, dealership {3} ({4})", c.Name, c.ID, c.RegistrationKey, c.Dealership.Name, c.Dealership.ID)
                Next
                For Each p As PackageRec In Store.Packages
                    Console.WriteLine("  package {0} {1} ({2}) {3}", p.Name, p.Version, p.ID, p.FilePath)
                Next
                For Each f As FirmwareRec In Store.Firmware
                    Console.WriteLine("  firmware {0} {1} ({2}) {3}", f.Model, f.Version, f.ID, f.FilePath)
                Next
                For Each m As PrintMessage In Store.PrintMessages
                    Console.WriteLine("  print job {0} for serial {1}", m.ID, m.SerialNumber)
                Next
            End Sub, AddressOf Serve)
    End Function

    Private Sub Serve(ctx As HttpListenerContext)
        Dim x As Exchange = Nothing
        Try
            x = New Exchange(ctx)
            Dim api As Integer = x.Path.IndexOf("/api/v1/", StringComparison.OrdinalIgnoreCase)
            If api >= 0 Then
                AgentApi.Handle(x, x.Path.Substring(api + 8))
            ElseIf Not Portal.Handle(x) Then
                x.SendText(404, "The stand-in has no resource at " & x.Path & ".")
            End If
        Catch ex As Exception
            Console.WriteLine("CloudStandIn: {0} {1}: {2}", ctx.Request.HttpMethod, ctx.Request.RawUrl, ex)
            Try
                If x Is Nothing Then
                    ctx.Response.StatusCode = 400
                    ctx.Response.Close()
                ElseIf x.Status = 0 Then
                    x.SendText(500, ex.Message)
                End If
            Catch
            End Try
        End Try
        If Not mQuiet Then Console.WriteLine("{0:HH:mm:ss} {1} {2} -> {3}", Now, ctx.Request.HttpMethod, ctx.Request.RawUrl, If(x Is Nothing, 0, x.Status))
    End Sub

    Private Sub Usage()
        Console.WriteLine("usage: CloudStandIn.exe --port N [--customer NAME:REGISTRATIONKEY[:DEALERSHIP]]... [--data DIR]")
        Console.WriteLine("         [--package FILE:NAME:VERSION[:BITNESS]]... [--firmware FILE:MODEL:VERSION]... [--printjob SERIAL:FILE]...")
        Console.WriteLine("         [--reporting-hours N] [--no-auto-registration] [--no-dashboard-alerts] [--quiet]")
        Console.WriteLine("  Serves http://127.0.0.1:N/ : agent services at /api/v1/, the portal's downloads, uploads and print-queue")
        Console.WriteLine("  service, and /standin/remotecommands, /standin/printjobs (GET, POST) for tests.")
        Console.WriteLine("  --customer    a customer with its registration key (a dealership of that name, or 'NAME Dealer', is made)")
        Console.WriteLine("  --data DIR    packages/NAME_VERSION.zip and firmware/MODEL_VERSION.ext are registered, logo.png is the")
        Console.WriteLine("                dealer logo, uploaded SNMP walks go to snmpwalk/ID.csv, print-job files are found relative to it")
        Console.WriteLine("  --package     an install package (BITNESS Any, X86, AMD64, IOT_ARM32, IOT_ARM64 or All; default Any)")
        Console.WriteLine("  --firmware    a firmware file for a device model")
        Console.WriteLine("  --printjob    an email print job with one attachment for the device with that serial number")
        Console.WriteLine("  --reporting-hours  how recent telemetry must be for a device to count as reporting (default 24)")
    End Sub
End Module
