Imports System.Net
Imports System.Text
Imports RenlaNia.MICASAgent.Lib
Imports RenlaNia.MICASAgent.Lib.Data
Imports RenlaNia.MICASAgent.Lib.Models

''' <summary>
''' The cloud services' stand-in (stubs/CloudStandIn) on 127.0.0.1:8099 with one customer, and the
''' agent's settings pointed at it, as `agent.sh cloud` does. Disposing stops it and puts the
''' settings back.</summary>
Public NotInheritable Class CloudStandInFixture
    Implements IDisposable

    ''' <summary>
    ''' Base address of the CloudStandIn process; the constructor passes port 8099 to it and points
    ''' both server URL settings here.
    ''' </summary>
    Public Const Url As String = "http://127.0.0.1:8099"
    ''' <summary>
    ''' Registration key of the one customer the process is started with; RegisterAgent and the
    ''' tests look that customer up by it.
    ''' </summary>
    Public Const Key As String = "ACME-KEY"
    Private ReadOnly mobjProcess As Process
    ''' <summary>
    ''' Field initializers run before the constructor body, so this copy holds the settings from
    ''' before UpdateServerUrlSettings repoints them; Dispose restores its agent ID and URLs from
    ''' it.
    ''' </summary>
    Private ReadOnly mobjSaved As MfpHelperSettings = New SqlCeProvider().GetMfpHelperSettings()

    ''' <summary>Arguments are the stand-in's further options, such as --firmware.</summary>
    Public Sub New(Optional Arguments As String = "")
        ' Walks four folders up from the test output folder to the built stub under
        ' stubs/CloudStandIn.
        Dim strExe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "CloudStandIn", "bin", "Debug", "CloudStandIn.exe")
        ' An agent package at version 1.0.0, for the update lists.
        Dim strPackage As String = Path.Combine(Path.GetTempPath(), "micas-agent-package.zip")
        ' ZipArchive takes over the stream from File.Create and closes it on dispose, so the
        ' package is complete on disk before the process is started to serve it.
        Using objZip As New IO.Compression.ZipArchive(File.Create(strPackage), IO.Compression.ZipArchiveMode.Create)
            Using objWriter As New StreamWriter(objZip.CreateEntry("bin/readme.txt").Open())
                objWriter.Write("agent package")
            End Using
        End Using
        ' The process runs under mono with its output redirected; the customer is passed as
        ' "name:key" and the package as "path:name:version", and Arguments goes last so a caller
        ' can add options such as --firmware.
        mobjProcess = Process.Start(New ProcessStartInfo("mono", """" & strExe & """ --quiet --port 8099 --customer ""Acme Print:" & Key & """ --package """ & strPackage & ":MICASAgent:1.0.0"" " & Arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Reading the redirected output asynchronously keeps the pipe drained, so the child does
        ' not block on a full output buffer.
        mobjProcess.BeginOutputReadLine()
        ' Both the agent services URL and the portal URL point at the process, so the library's
        ' proxy calls go to it.
        Call New SqlCeProvider().UpdateServerUrlSettings(Url, Url)
        ' Polls until the process answers, at most 60 tries 250 ms apart, about 15 seconds; if it
        ' never answers, the loop ends without an error and the first call made against it fails
        ' instead.
        For intTry As Integer = 1 To 60
            Try
                ' A refused connection or an error status raises WebException, so only a
                ' successful reply ends the wait; other exception types propagate out of the
                ' constructor.
                WebRequest.Create(Url & "/standin/printjobs").GetResponse().Close()
                Exit For
            Catch ex As WebException
                Threading.Thread.Sleep(250)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' A command queued through the stand-in's own route, as the cloud's users would queue one.
    ''' </summary>
    Public Sub QueueCommand(Json As String)
        ' Uses the process's own queueing route rather than the agent-facing API, so the agent
        ' later sees the command as pending.
        Dim objRequest As WebRequest = WebRequest.Create(Url & "/standin/remotecommands")
        objRequest.Method = "POST"
        objRequest.ContentType = "application/json"
        Dim arrBody() As Byte = Encoding.UTF8.GetBytes(Json)
        Using objStream As Stream = objRequest.GetRequestStream()
            objStream.Write(arrBody, 0, arrBody.Length)
        End Using
        ' GetResponse throws WebException on an error status, so a rejected command fails the test
        ' at once; Close frees the connection.
        objRequest.GetResponse().Close()
    End Sub

    ''' <summary>
    ''' Registers an agent for the customer through the library's proxy and makes it this agent's
    ''' ID in the settings, which Dispose puts back.
    ''' </summary>
    Public Sub RegisterAgent()
        ' The customer is fetched by key and sent with the key on the new agent; the returned
        ' agent carries the ID the cloud assigned.
        Dim objProxy As New Proxy.AgentServices
        Dim objAgent As Agent = objProxy.RegisterAgent(New Agent With {.Customer = objProxy.GetCustomerByRegistrationKey(Key), .RegistrationKey = Key})
        Using objProvider As New SqlCeProvider
            Dim objSettings As MfpHelperSettings = objProvider.GetMfpHelperSettings()
            ' Only MFPHelperID changes, the same field Dispose writes back from mobjSaved.
            objSettings.MFPHelperID = objAgent.ID
            objProvider.SaveMfpHelperSettings(objSettings)
        End Using
    End Sub

    ''' <summary>
    ''' Settings are restored before the process is killed, each step through its own provider.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Using objProvider As New SqlCeProvider
            Dim objSettings As MfpHelperSettings = objProvider.GetMfpHelperSettings()
            objSettings.MFPHelperID = mobjSaved.MFPHelperID
            objProvider.SaveMfpHelperSettings(objSettings)
        End Using
        Call New SqlCeProvider().UpdateServerUrlSettings(mobjSaved.AgentServicesURL, mobjSaved.RenlaNiaURL)
        ' Kill is followed by WaitForExit so port 8099 is free before another fixture starts a
        ' process on it.
        mobjProcess.Kill()
        mobjProcess.WaitForExit()
    End Sub
End Class

''' <summary>
''' Shared by every test in CloudTests through xUnit's class fixture, so one process serves them
''' all.
''' </summary>
Public NotInheritable Class CloudFixture
    Implements IDisposable
    Public ReadOnly Agent As New AgentFixture
    ''' <summary>
    ''' Declaration order creates Agent before Cloud; Dispose stops them in the reverse order.
    ''' </summary>
    Public ReadOnly Cloud As New CloudStandInFixture
    Public Sub Dispose() Implements IDisposable.Dispose
        Cloud.Dispose()
        Agent.Dispose()
    End Sub
End Class

Public Class CloudTests
    Implements IClassFixture(Of CloudFixture)

    Private ReadOnly mobjFixture As CloudFixture

    Public Sub New(Fixture As CloudFixture)
        mobjFixture = Fixture
    End Sub

    ''' <summary>
    ''' Writes the customer and agent IDs together; the registration test clears both with
    ''' Guid.Empty and later puts the saved pair back.
    ''' </summary>
    Private Shared Sub SetRegistration(Customer As Guid, Agent As Guid)
        Using objProvider As New SqlCeProvider
            Dim objSettings As MfpHelperSettings = objProvider.GetMfpHelperSettings()
            objSettings.CustomerID = Customer
            objSettings.MFPHelperID = Agent
            objProvider.SaveMfpHelperSettings(objSettings)
        End Using
    End Sub

    ''' <summary>
    ''' Loads register.aspx, then posts its cmdRegister button with the key, returning the page that
    ''' the post produced.
    ''' </summary>
    Friend Shared Function RegisterWith(Browser As Browser, Key As String) As String
        Browser.Get("register.aspx")
        Return Browser.Post("cmdRegister", New Dictionary(Of String, String) From {{"txtRegistrationKey", Key}})
    End Function

    <Fact>
    Public Sub RegisterPageRegistersTheAgentWithAKeyTheCloudKnows()
        ' Read before clearing, so the Finally block can restore whatever registration the other
        ' tests rely on.
        Dim objSaved As MfpHelperSettings = New SqlCeProvider().GetMfpHelperSettings()
        SetRegistration(Guid.Empty, Guid.Empty)
        Try
            Dim objBrowser As New Browser
            objBrowser.Get("devices.aspx")
            ' With no customer or agent ID set, the site sends a request for another page to the
            ' registration page.
            Assert.Equal("http://127.0.0.1:8080/register.aspx", objBrowser.Location)
            ' An unknown key and an empty key must each show the error and leave CustomerID empty.
            For Each strKey As String In {"NOT-A-KEY", ""}
                Assert.Contains("The registration key is not known.", RegisterWith(objBrowser, strKey))
                Assert.Equal(Guid.Empty, New SqlCeProvider().GetMfpHelperSettings().CustomerID)
            Next

            RegisterWith(objBrowser, CloudStandInFixture.Key)
            Assert.Equal("/completeregister.aspx", objBrowser.Location)
            Dim objSettings As MfpHelperSettings = New SqlCeProvider().GetMfpHelperSettings()
            ' Reads the agent back from the cloud with the ID the page saved, then checks that the
            ' page copied its customer and dealership into the settings.
            Dim objAgent As Agent = New Proxy.AgentServices().GetAgent(objSettings.MFPHelperID, True)
            Assert.Equal("Acme Print", objAgent.Customer.Name)
            Assert.Equal(objAgent.Customer.ID, objSettings.CustomerID)
            Assert.Equal(objAgent.Dealership.ID, objSettings.DealershipID)
            Assert.Equal(objAgent.Dealership.Name, objSettings.DealershipName)

            ' After registration, completeregister.aspx forwards to default.aspx, and the devices
            ' page now loads instead of redirecting.
            objBrowser.Get("completeregister.aspx")
            Assert.Equal("http://127.0.0.1:8080/default.aspx", objBrowser.Location)
            objBrowser.Get("devices.aspx")
            Assert.Equal(HttpStatusCode.OK, objBrowser.Status)
        Finally
            SetRegistration(objSaved.CustomerID, objSaved.MFPHelperID)
        End Try
    End Sub

    <Fact>
    Public Sub CloudCallsComeBackAsModels()
        Dim objProxy As New Proxy.AgentServices
        Dim objCustomer As Customer = objProxy.GetCustomerByRegistrationKey(CloudStandInFixture.Key)
        Dim objAgent As Agent = objProxy.RegisterAgent(New Agent With {.Customer = objCustomer, .RegistrationKey = CloudStandInFixture.Key, .HostName = "test"})
        ' Registered under the new agent, so GetDevices for that agent lists exactly this one
        ' device.
        Dim objDevice As Device = objProxy.RegisterDevice(objAgent.ID, New Device With {.Manufacturer = "Sharp", .Model = New ProductModel With {.Name = "MX-C4170N"}, .SerialNumber = "75021843"})
        Assert.Equal({objDevice.ID}, objProxy.GetDevices(objAgent.ID).Select(Function(d) d.ID))

        Dim objUpdate As New TelemetryUpdate(MfpDevice.DeviceTypes.Printer)
        objUpdate.Device.ID = objDevice.ID
        objUpdate.PrinterTelemetry.JobCounters = New List(Of JobCounter) From {New JobCounter With {.JobColorTypeIndex = JobCounter.JobColorTypes.Monochrome, .JobCounterTypeIndex = JobCounter.JobCounterTypes.Print, .Count = 1234, .ReadingDate = Now}}
        objUpdate.PrinterTelemetry.TonerLevels = New List(Of TonerLevel) From {New TonerLevel With {.TonerType = TonerLevel.TonerTypes.Black, .TonerRemaining = 15, .DateTime = Now}}
        ' Queued before the telemetry upload, so the upload's reply reports a pending command for
        ' the agent.
        mobjFixture.Cloud.QueueCommand("{""CommandType"": ""RemoteDiscoveryCommand"", ""AgentID"": """ & objAgent.ID.ToString() & """, ""Command"": 3, ""RangeStart"": ""127.0.0.1"", ""RangeEnd"": ""127.0.0.1""}")
        Assert.True(objProxy.UpdateTelemetry(objAgent.ID, New List(Of TelemetryUpdate) From {objUpdate}).HasPendingCommands)

        Dim objCommands As Agent = objProxy.GetAgentRemoteCommands(objAgent.ID)
        Assert.Equal("127.0.0.1", objCommands.RemoteDiscoveryCommands.Single().RangeStart)
        Dim objSummary As DashboardSummary = objProxy.GetDashboardSummary(objAgent.ID)
        ' The 1234 monochrome print count uploaded above must come back as the MonoPrintTotal
        ' dashboard counter.
        Assert.Equal(1234, objSummary.GetCounterValue(DashboardSummary.DashboardCounter.DashboardCounterTypes.MonoPrintTotal))
        Assert.Equal({"75021843"}, objProxy.GetDashboardTonerLevels(objAgent.ID, 25, 0, 10, DeviceTonerLevel.DeviceTonerLevelSortOrders.Model, False).Select(Function(t) t.SerialNumber))
        ' The package the fixture zipped for MICASAgent must be listed as an update for this
        ' agent.
        Assert.Contains(objProxy.ListAgentInstallPackageUpdates(objAgent.ID, "01.00.00", AgentInstallPackage.Bitnesses.AMD64, New List(Of AgentPlugin)), Function(p) p.AgentPlugin.Name = "MICASAgent")
    End Sub

    <Fact>
    Public Sub ACloudErrorSurfacesAsODataException()
        ' A fresh GUID names no agent, so the cloud answers 404 and the proxy raises
        ' ODataException carrying that status.
        Dim objError As OData.ODataException = Assert.Throws(Of OData.ODataException)(Function() New Proxy.AgentServices().GetAgent(Guid.NewGuid(), False))
        Assert.Equal(HttpStatusCode.NotFound, objError.StatusCode)
    End Sub
End Class
