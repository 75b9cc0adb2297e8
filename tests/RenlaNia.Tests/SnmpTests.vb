Imports System.Net
Imports RenlaNia.MICASAgent.Lib
Imports RenlaNia.MICASAgent.Lib.Data
Imports RenlaNia.MICASAgent.Lib.Models
Imports RenlaNia.MICASAgent.Lib.SNMP
Imports RenlaNia.MICASAgent.Lib.SNMP.MeterReadingProviders
Imports SnmpSharpNet

''' <summary>
''' Starts the stand-in printer (stubs/StandInPrinter) on 127.0.0.1:161, where the library sends
''' its SNMP requests, for the tests of one class.
''' </summary>
Public NotInheritable Class StandInPrinterFixture
    Implements IDisposable

    ''' <summary>
    ''' Full path of printer.walk beside the printer's executable. SimulatedDeviceAnswersFromItsWalk
    ''' loads the device's data from it.
    ''' </summary>
    Public ReadOnly WalkFile As String
    ''' <summary>
    ''' The mono process running the printer, which Dispose ends.
    ''' </summary>
    Private ReadOnly mobjProcess As Process

    ''' <summary>
    ''' xUnit builds class fixtures through this public parameterless constructor, which passes no
    ''' further options.
    ''' </summary>
    Public Sub New()
        Me.New("")
    End Sub

    ''' <summary>Arguments are the printer's further options, such as --webapi-port.</summary>
    Friend Sub New(Arguments As String)
        ' The printer's build folder is found relative to the test build's base directory, four
        ' levels up.
        Dim strFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "StandInPrinter", "bin", "Debug")
        WalkFile = Path.GetFullPath(Path.Combine(strFolder, "printer.walk"))
        ' UseShellExecute is off so that the Process object owns the mono process and can kill it.
        ' The port is fixed at 161, and Arguments are appended after it.
        mobjProcess = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(strFolder, "StandInPrinter.exe") & """ --port 161 " & Arguments) With {.UseShellExecute = False})
        ' The probe waits 200 ms per request with no retry. Because exceptions are suppressed, a
        ' missing answer comes back as Nothing, so 50 tries wait about ten seconds at most.
        Dim objProbe As New SimpleSnmp("127.0.0.1") With {.Timeout = 200, .Retry = 0, .SuppressExceptions = True}
        For intTry As Integer = 1 To 50
            ' A v1 Get of the standard system description OID succeeds as soon as the printer is
            ' listening.
            If objProbe.Get(SnmpVersion.Ver1, {"1.3.6.1.2.1.1.1.0"}) IsNot Nothing Then Return
        Next
        ' The exception fails the fixture, so every test of the class fails at once instead of
        ' timing out one by one.
        Throw New InvalidOperationException("The stand-in printer did not answer.")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The process is killed only while it still runs. WaitForExit then makes sure it is gone
        ' before another fixture starts a printer on the same port.
        If Not mobjProcess.HasExited Then mobjProcess.Kill()
        mobjProcess.WaitForExit()
    End Sub
End Class

''' <summary>
''' xUnit creates one StandInPrinterFixture for all tests of this class and passes it to each new
''' instance.
''' </summary>
Public Class SnmpTests
    Implements IClassFixture(Of StandInPrinterFixture)

    Private ReadOnly mobjPrinter As StandInPrinterFixture

    Public Sub New(Printer As StandInPrinterFixture)
        ' Every test instance calls EnsureFresh, but only the first call in a run deletes the
        ' database files.
        TestDatabase.EnsureFresh()
        mobjPrinter = Printer
    End Sub

    <Fact>
    Public Sub WalkReadsTheWholeDeviceOverV1AndV3()
        ' The v1 walk uses the community "public" and returns results sorted by key.
        Dim v1 As SortedDictionary(Of String, SNMPHelper.SNMPWalkResult) = SNMPHelper.SNMPWalk("127.0.0.1", "public")
        ' More than 300 rows shows that the walk went past the first few OIDs.
        Assert.True(v1.Count > 300)
        ' Key OIDs are listed first.
        Assert.Contains(v1.Values.First().OID, Globals.KeyOIDs(MfpDevice.DeviceTypes.Printer))
        ' The system description row carries the printer's model text.
        Assert.Contains(v1.Values, Function(r) r.OID = "1.3.6.1.2.1.1.1.0" AndAlso r.Value = "SHARP MX-C4170N")

        ' As snmpwalk.aspx calls it: the protocols are left for the library to find.
        Dim v3 As SortedDictionary(Of String, SNMPHelper.SNMPWalkResult) = SNMPHelper.SNMPWalk("127.0.0.1", "", "mfpadmin", "authpassword", "privpassword", AuthenticationDigests.None, PrivacyProtocols.None, "")
        ' With empty protocol arguments and None for digest and privacy, the library picks the
        ' protocols itself. The walk still reaches the serial number row.
        Assert.Contains(v3.Values, Function(r) r.OID = "1.3.6.1.2.1.43.5.1.1.17.1" AndAlso r.Value = "75021843")
    End Sub

    <Fact>
    Public Sub WalkWithAWrongCommunityEndsEmptyAfterItsTimeout()
        ' A wrong community gets no answers. The walk ends empty only after its timeout, which the
        ' 4 to 40 second window checks.
        Dim objWatch As Stopwatch = Stopwatch.StartNew()
        Assert.Empty(SNMPHelper.SNMPWalk("127.0.0.1", "not-the-community"))
        Assert.InRange(objWatch.Elapsed.TotalSeconds, 4, 40)
    End Sub

    <Fact>
    Public Sub WalkExportsAsCsvWithTheUsageOfKeyOids()
        Dim objWriter As New StringWriter
        ' "Call" lets VB invoke a method directly on a new instance. The CSV is written into the
        ' StringWriter.
        Call New OsaController().ExportSNMPWalk(objWriter, "127.0.0.1", "public")
        ' Splitting on both CR LF and LF, and dropping empty entries, makes the check independent
        ' of the writer's line ends.
        Dim arrLines() As String = objWriter.ToString().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal("OID,Value,Usage", arrLines(0))
        ' The Usage column labels key OIDs. Here the serial number OID is labelled with its index
        ' 1.
        Assert.Contains("1.3.6.1.2.1.43.5.1.1.17.1,75021843,Serial Number (1)", arrLines)
    End Sub

    <Fact>
    Public Sub QueryIdentifiesTheDeviceAndRaisesItsCallback()
        Dim objFound As DetectedDevice = Nothing
        Dim strSilent As String = Nothing
        ' The first callback receives the identified device. The second receives two arguments, of
        ' which the test keeps the message text.
        Globals.QueryMFP(IPAddress.Loopback, "public", Sub(d) objFound = d, Sub(a, c) strSilent = c)
        Assert.NotNull(objFound)
        Assert.Equal("Sharp", objFound.Manufacturer)
        Assert.Equal("MX-C4170N", objFound.Model)
        Assert.Equal("75021843", objFound.Serial)
        Assert.Equal(MfpDevice.DeviceTypes.Printer, objFound.DeviceType)

        objFound = Nothing
        ' With a wrong community the device callback never runs, and the failure callback reports
        ' the timeout text.
        Globals.QueryMFP(IPAddress.Loopback, "wrong", Sub(d) objFound = d, Sub(a, c) strSilent = c)
        Assert.Null(objFound)
        Assert.Equal("Timed out waiting for a response", strSilent)
    End Sub

    <Fact>
    Public Sub TelemetryReportsMetersTonerSuppliesAndAlerts()
        Dim objSettings As MfpHelperSettings
        Using objProvider As New SqlCeProvider
            ' The settings come from the database that the first provider call recreated after
            ' EnsureFresh.
            objSettings = objProvider.GetMfpHelperSettings()
        End Using
        ' A network printer at the loopback address. The other arguments are left empty, or -1, as
        ' the constructor takes them.
        Dim objDevice As New MfpDevice("", "", "", "127.0.0.1", "", -1, True, MfpDevice.MfpConnectionTypes.Network, MfpDevice.DeviceTypes.Printer)
        objDevice.RenlaNiaRegistrationId = Guid.NewGuid()
        ' The SNMP settings are stored under the dealership ID, with community "public" and no v3
        ' credentials or protocols.
        objDevice.SetSNMPV3Settings(objSettings.DealershipID, "public", "", "", "", AuthenticationDigests.None, PrivacyProtocols.None, "")
        Using objProvider As New SqlCeProvider
            objProvider.SaveMfpDevice(objDevice)
        End Using

        ' The flags are combined with Or to ask for counters, toner, supplies and alerts in one
        ' query.
        Dim objUpdate As TelemetryUpdate = SNMPHelper.GetDeviceTelemetry(objSettings.MFPHelperID, objDevice, True,
            SNMPHelper.ExecuteQueryFlags.JobCounters Or SNMPHelper.ExecuteQueryFlags.TonerLevels Or SNMPHelper.ExecuteQueryFlags.SupplyLevels Or SNMPHelper.ExecuteQueryFlags.SNMPAlerts)
        Dim objTelemetry As PrinterTelemetry = objUpdate.PrinterTelemetry

        ' The serial number on the update's device is filled in from the printer's answers.
        Assert.Equal("75021843", objUpdate.Device.SerialNumber)
        ' The meter figures 98514 and 41207 are the printer's monochrome and full-color print
        ' counts.
        Assert.Contains(objTelemetry.JobCounters, Function(c) c.JobColorTypeIndex = JobCounter.JobColorTypes.Monochrome AndAlso c.JobCounterTypeIndex = JobCounter.JobCounterTypes.Print AndAlso c.Count = 98514)
        Assert.Contains(objTelemetry.JobCounters, Function(c) c.JobColorTypeIndex = JobCounter.JobColorTypes.FullColor AndAlso c.JobCounterTypeIndex = JobCounter.JobCounterTypes.Print AndAlso c.Count = 41207)
        Assert.Contains(objTelemetry.TonerLevels, Function(t) t.TonerType = TonerLevel.TonerTypes.Black AndAlso t.TonerRemaining = 72)
        ' The magenta toner row is reported as low.
        Assert.Contains(objTelemetry.TonerLevels, Function(t) t.TonerType = TonerLevel.TonerTypes.Magenta AndAlso t.TonerLow)
        ' A toner row without a unit gives no reading, rather than an empty toner.
        Assert.DoesNotContain(objTelemetry.TonerLevels, Function(t) t.TonerRemaining = 0)
        Assert.NotEmpty(objTelemetry.SupplyLevels)
        ' Single requires exactly one toner-almost-empty alert. The next lines check its severity
        ' and sub-unit.
        Dim objAlert As SNMPAlert = objTelemetry.Alerts.Single(Function(a) a.AlertCode = SNMPAlert.AlertCodes.MarkerTonerAlmostEmpty)
        Assert.Equal(SNMPAlert.SeverityLevels.Warning, objAlert.SeverityLevel)
        Assert.Equal(SNMPAlert.SubUnitTypes.MarkerSupplies, objAlert.SubUnitType)
        ' An empty input tray also comes back as its own alert.
        Assert.Contains(objTelemetry.Alerts, Function(a) a.AlertCode = SNMPAlert.AlertCodes.InputMediaSupplyEmpty)
        ' A console alert shows the console display buffer row that its group index names.
        Assert.Equal("Magenta toner low.", objTelemetry.Alerts.Single(Function(a) a.SubUnitType = SNMPAlert.SubUnitTypes.ConsoleDisplayBuffer).Description)
    End Sub

    <Fact>
    Public Sub SimulatedDeviceAnswersFromItsWalk()
        ' AddSimulator registers the walk text for an address that no process listens on, so
        ' answers for it come from that text.
        MfpDevice.AddSimulator("127.0.0.77", File.ReadAllText(mobjPrinter.WalkFile))
        Dim objDevice As New MfpDevice With {.NetworkAddress = "127.0.0.77"}
        ' A simulated device reports "use_property" as its MIB walk file.
        Assert.Equal("use_property", objDevice.MibWalkFile)
        ' QueryMFP returns True and fills in the model and serial number from the walk.
        Assert.True(Globals.QueryMFP(objDevice))
        Assert.Equal("MX-C4170N", objDevice.ModelName)
        Assert.Equal("75021843", objDevice.SerialNumber)
    End Sub

    <Fact>
    Public Sub SharpCounterNamesMapToTheirCounters()
        ' The provider is built with Nothing, and only ParseValue is exercised.
        Dim objProvider As New SharpMeterProvider(Nothing)
        Dim objCounters As New JobCounterList
        ' Five values go in and three counters come out. "Prints" is a legacy name that the first
        ' pass ignores, and "n/a" is not a number, so that call adds nothing.
        objProvider.ParseValue("Black & White Total Print Count", "10", objCounters, False)
        objProvider.ParseValue("Color Copy Count", "20", objCounters, False)
        objProvider.ParseValue("Fax Receive", "3", objCounters, False)
        objProvider.ParseValue("Prints", "99", objCounters, False)
        objProvider.ParseValue("Full Color Scanner Count", "n/a", objCounters, False)
        Assert.Equal(3, objCounters.Count)
        Assert.Equal(10, objCounters.Item(JobCounter.JobColorTypes.Monochrome, JobCounter.JobCounterTypes.Print).Count)
        Assert.Equal(20, objCounters.Item(JobCounter.JobColorTypes.FullColor, JobCounter.JobCounterTypes.Copy).Count)
        Assert.Equal(3, objCounters.Item(JobCounter.JobColorTypes.NULL, JobCounter.JobCounterTypes.FAXReceivedLine1).Count)

        ' Legacy names count only on the second pass, as monochrome.
        objProvider.ParseValue("Prints", "99", objCounters, True)
        ' On the second pass "Prints" does not replace the monochrome print counter that already
        ' exists, so it stays 10.
        Assert.Equal(10, objCounters.Item(JobCounter.JobColorTypes.Monochrome, JobCounter.JobCounterTypes.Print).Count)
        objProvider.ParseValue("Copies", "7", objCounters, True)
        ' "Copies" on the second pass adds a monochrome copy counter, because none existed.
        Assert.Equal(7, objCounters.Item(JobCounter.JobColorTypes.Monochrome, JobCounter.JobCounterTypes.Copy).Count)
    End Sub

    <Fact>
    Public Sub V3WithAWrongKeyFailsAuthentication()
        Dim objDealership As Guid
        Using objProvider As New SqlCeProvider
            ' The dealership ID from the settings is the value SetSNMPV3Settings takes with each
            ' device's credentials.
            objDealership = objProvider.GetMfpHelperSettings().DealershipID
        End Using
        Dim objDevice As New MfpDevice With {.NetworkAddress = "127.0.0.1"}
        objDevice.SetSNMPV3Settings(objDealership, "", "mfpadmin", "wrongpassword", "privpassword", AuthenticationDigests.SHA1, PrivacyProtocols.AES128, "")
        objDevice.SNMPV3Enabled = True
        ' With the wrong authentication password under SHA1 and AES128, authentication fails.
        Assert.False(SNMPWrapper.AuthenticateSNMPV3(objDevice))
        objDevice.SetSNMPV3Settings(objDealership, "", "mfpadmin", "authpassword", "privpassword", AuthenticationDigests.SHA1, PrivacyProtocols.AES128, "")
        ' Replacing the settings with the right password makes the same device authenticate.
        Assert.True(SNMPWrapper.AuthenticateSNMPV3(objDevice))
    End Sub

End Class
