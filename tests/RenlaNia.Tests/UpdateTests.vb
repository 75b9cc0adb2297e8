Imports System.Net
Imports RenlaNia.MICASAgent.Lib
Imports RenlaNia.MICASAgent.Lib.Data

''' <summary>
''' Updates, firmware and e-mail printing on a registered agent with its workers (WorkerFixture): the
''' cloud stand-in offers an agent package newer than the agent and a firmware for the printer, whose
''' FTP is Debian's pyftpdlib on 127.0.0.1:21 while a test runs it.
''' </summary>
Public Class UpdateTests
    Implements IClassFixture(Of WorkerFixture)

    Private ReadOnly mobjFixture As WorkerFixture
    ''' <summary>
    ''' Each test gets its own instance and so its own folder name; the random hex suffix keeps one
    ''' test's uploads from being seen by another.
    ''' </summary>
    Private ReadOnly mstrFtpFolder As String = Path.Combine(Path.GetTempPath(), "micas-ftp-" & Guid.NewGuid().ToString("N"))

    Public Sub New(Fixture As WorkerFixture)
        mobjFixture = Fixture
        ' The folder must exist before StartFtp runs, because pyftpdlib serves it as its root with
        ' -d.
        Directory.CreateDirectory(mstrFtpFolder)
    End Sub

    ''' <summary>The printer's FTP (Debian's python3, which has pyftpdlib): anonymous users may write into mstrFtpFolder.</summary>
    Private Function StartFtp() As Process
        Dim objFtp As Process = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p 21 -w -d """ & mstrFtpFolder & """") With {.UseShellExecute = False, .RedirectStandardError = True})
        ' Reading stderr asynchronously drains the pipe where pyftpdlib logs. Without it, the pipe
        ' buffer could fill and stall the server.
        objFtp.BeginErrorReadLine()
        ' The server counts as ready once a TCP connection to port 21 succeeds. A SocketException
        ' means it is not listening yet, so polling goes on up to the limit of 30.
        WorkerFixture.WaitUntil(Function()
                                    Try
                                        Using objClient As New Sockets.TcpClient("127.0.0.1", 21)
                                            Return True
                                        End Using
                                    Catch ex As Sockets.SocketException
                                        Return False
                                    End Try
                                End Function, 30)
        ' The caller owns the process and must kill it in a Finally, so that port 21 is free for
        ' the next test.
        Return objFtp
    End Function

    ''' <summary>The agent the upgrader started again serves its site (after it has recorded the update).</summary>
    Private Shared Sub WaitForAgent()
        ' Any WebException counts as "not yet": the agent is down while the upgrader swaps files.
        WorkerFixture.WaitUntil(Function()
                                    Try
                                        Return AgentTests.Request("http://127.0.0.1:8080/status").StatusCode = HttpStatusCode.OK
                                    Catch ex As WebException
                                        Return False
                                    End Try
                                End Function, 120)
    End Sub

    <Fact>
    Public Sub CheckUpgradeInstallsTheNewerPackageThroughTheUpgrader()
        Dim strCopied As String = Path.Combine(AgentFixture.Root, "bin", "upgrade-test.txt")
        Try
            ' A file that can't be copied (a link to itself stands in its place) fails the upgrade, and the agent is started again.
            Process.Start("ln", "-s upgrade-test.txt """ & strCopied & """").WaitForExit()
            AgentTests.Request("http://127.0.0.1:8080/checkupgrade.aspx")
            ' The [\s\S]* parts span line breaks. The pattern therefore needs all three log
            ' entries, in this order, anywhere in the file.
            WorkerFixture.WaitUntil(Function() File.Exists(Path.Combine(AgentFixture.Root, "upgradelog.txt")) AndAlso
                Text.RegularExpressions.Regex.IsMatch(File.ReadAllText(Path.Combine(AgentFixture.Root, "upgradelog.txt")), "Copy failed[\s\S]*Upgrade Failed\.[\s\S]*Starting Agent Service\.\.\.OK"), 120)
            ' The link must go before the second check, or that upgrade would fail in the same
            ' way.
            File.Delete(strCopied)
            WaitForAgent()

            ' A check that finds the newer package redirects to upgrade.aspx. Reaching this line
            ' shows the first, failed attempt did not block a second one.
            Assert.EndsWith("/upgrade.aspx", AgentTests.Request("http://127.0.0.1:8080/checkupgrade.aspx").Headers("Location"))
            ' The upgrader stops the agent, copies the package's files over the install root and starts the agent again.
            WorkerFixture.WaitUntil(Function() File.Exists(strCopied), 120)
            Assert.Equal("upgraded", File.ReadAllText(strCopied))
            ' While it copies, the upgrader answers /status itself; the agent started again reports the update complete.
            WorkerFixture.WaitUntil(Function()
                                        Try
                                            ' The test compares the whole JSON exactly, so state 7
                                            ' with 100 percent is required, not just some
                                            ' progress.
                                            Return AgentTests.Text(AgentTests.Request("http://127.0.0.1:8080/status")) = "{""CurrentState"":7,""PercentComplete"":100}"
                                        Catch ex As WebException
                                            Return False
                                        End Try
                                    End Function, 120)
            Assert.Equal(AppUpdateHistory.AppUpdateHistoryStatus.Successful, New SqlCeProvider().GetLatestAppUpdateHistory().Status)
            Assert.Contains("Upgrade Complete.", AgentTests.Text(AgentTests.Request("http://127.0.0.1:8080/upgradelog.txt")))
            Dim objBrowser As New Browser
            objBrowser.Get("upgrade.aspx")
            Assert.NotEqual("Not Available", objBrowser.Text("lblInstalledUpdates"))
            Assert.Equal("99.00.00", objBrowser.Text("repPackages_ctl00_lblLatestVersion_0"))
        Finally
            ' File.Delete does not throw when the file is absent, so this cleanup is harmless
            ' after a failure early in the test.
            File.Delete(strCopied)
        End Try
    End Sub

    <Fact>
    Public Sub APluginChosenOnTheUpgradePageIsInstalled()
        Dim strCopied As String = Path.Combine(AgentFixture.Root, "bin", "sample-plugin.txt")
        Try
            Dim objBrowser As New Browser
            objBrowser.Get("upgrade.aspx")
            objBrowser.Post("cmdOpenBrowseNewPluginsDialog")
            ' LinkIn finds the install LinkButton in the row that shows SamplePlugin. The postback
            ' then installs that plug-in.
            objBrowser.Post(objBrowser.LinkIn("SamplePlugin", "lnkInstallPlugin"))
            ' The app is marked enabled as soon as the postback returns. The package itself is
            ' installed later, which the wait below observes.
            Assert.Equal(Apps.AgentAppStatus.Enabled, New SqlCeProvider().GetAppByName("SamplePlugin").Status)
            WorkerFixture.WaitUntil(Function()
                                        Dim objHistory As AppUpdateHistory = New SqlCeProvider().GetLatestAppUpdateHistory()
                                        ' Checking the name as well as the status keeps an earlier
                                        ' successful history row, such as the agent upgrade's,
                                        ' from ending the wait.
                                        Return objHistory.Name = "micas-plugin.zip" AndAlso objHistory.Status = AppUpdateHistory.AppUpdateHistoryStatus.Successful
                                    End Function, 180)
            Assert.Equal("plug-in", File.ReadAllText(strCopied))
            ' Waiting for the restarted agent leaves it serving for whichever test runs next.
            WaitForAgent()
        Finally
            File.Delete(strCopied)
        End Try
    End Sub

    <Fact>
    Public Sub AManualUploadThatIsNoPackageIsRefused()
        Dim objBrowser As New Browser
        objBrowser.Get("upgrade.aspx")
        ' A name without .zip is refused by its extension and reported in lblUpgradeMessage. The
        ' next upload has a .zip name but bytes that are no zip, and is reported in
        ' lblErrorMessage instead.
        objBrowser.Post("lnkManualUpgrade", Upload:=Tuple.Create("notes.txt", Text.Encoding.UTF8.GetBytes("not a zip")))
        Assert.Equal("Invalid file upload.  Please select an upgrade file (zip file) to install.", objBrowser.Text("lblUpgradeMessage"))
        objBrowser.Get("upgrade.aspx")
        objBrowser.Post("lnkManualUpgrade", Upload:=Tuple.Create("broken.zip", Text.Encoding.UTF8.GetBytes("not a zip")))
        Assert.Equal("Invalid zip file.  Please upload a valid upgrade zip file to install.", objBrowser.Text("lblErrorMessage"))

        ' A package whose upgrader can't be started fails with its error shown, and the status goes back.
        Dim strUpgrader As String = Path.Combine(AgentFixture.Root, "bin", "RenlaNia.Upgrader.exe")
        ' With the upgrader moved away, starting it fails. The Finally puts it back even when an
        ' assertion fails.
        File.Move(strUpgrader, strUpgrader & ".away")
        Try
            objBrowser.Get("upgrade.aspx")
            ' WorkerFixture.Zip returns a path, whose bytes are uploaded as a well-formed package.
            objBrowser.Post("lnkManualUpgrade", Upload:=Tuple.Create("manual.zip", File.ReadAllBytes(WorkerFixture.Zip("manual.zip", "bin/manual-test.txt", "manual"))))
            Assert.NotEqual("", objBrowser.Text("lblErrorMessage"))
            ' After the failure, the status answered by the agent is back at state 0.
            Assert.StartsWith("{""CurrentState"":0,", AgentTests.Text(AgentTests.Request("http://127.0.0.1:8080/status")))
        Finally
            File.Move(strUpgrader & ".away", strUpgrader)
        End Try
    End Sub

    <Fact>
    Public Sub QueuedFirmwareFailsWithoutTheDevicesFtpAndIsDeliveredByIt()
        ' The remote firmware command of the first telemetry cycle queued the update for tomorrow.
        Dim objPrinter As MfpDevice = WorkerFixture.Printed()
        ' The queued update appears only after the first telemetry cycle, so the test polls for it
        ' with a limit of 150.
        WorkerFixture.WaitUntil(Function() New SqlCeProvider().GetFirmwareUpdate(objPrinter.RenlaNiaRegistrationId) IsNot Nothing, 150)
        Dim objProvider As New SqlCeProvider
        Dim objUpdate As FirmwareUpdate = objProvider.GetFirmwareUpdate(objPrinter.RenlaNiaRegistrationId)
        ' Moving the schedule a minute into the past lets the worker pick the update up now
        ' instead of tomorrow.
        objUpdate.ScheduledDateTime = Now.AddMinutes(-1)
        objProvider.SaveFirmwareUpdate(objUpdate)
        ' No FTP server listens yet, so the transfer has to fail.
        WorkerFixture.WaitUntil(Function() objProvider.GetFirmwareUpdate(objPrinter.RenlaNiaRegistrationId).Status = FirmwareUpdate.FirmwareUpdateStatus.Failed, 90)
        Assert.StartsWith("Error transmitting firmware to MFP: ", objProvider.GetFirmwareUpdate(objPrinter.RenlaNiaRegistrationId).StatusDescription)

        Dim objFtp As Process = StartFtp()
        Try
            ' Queued again as a remote command queues it, for now.
            objProvider.SaveFirmwareUpdate(New FirmwareUpdate(objPrinter.RenlaNiaRegistrationId, Now.AddMinutes(-1), objUpdate.NewVersion, objUpdate.FirmwareID, "micas-firmware.zip"))
            WorkerFixture.WaitUntil(Function() objProvider.GetFirmwareUpdate(objPrinter.RenlaNiaRegistrationId).Status = FirmwareUpdate.FirmwareUpdateStatus.Complete, 90)
            ' The worker stores the firmware under this file name in the FTP root.
            Assert.Equal("firmware 9.9.9", File.ReadAllText(Path.Combine(mstrFtpFolder, "MXC4170N.sfu")))
        Finally
            objFtp.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub AnEmailedPdfIsPrintedByFtpAndReported()
        Dim objPrinter As MfpDevice = WorkerFixture.Printed()
        objPrinter.AllowEmailToPrint = True
        Call New SqlCeProvider().SaveMfpDevice(objPrinter)
        Dim objFtp As Process = StartFtp()
        Try
            Dim objRequest As WebRequest = WebRequest.Create(CloudStandInFixture.Url & "/standin/printjobs")
            objRequest.Method = "POST"
            objRequest.ContentType = "application/json"
            ' The serial number routes the job to the fixture's printer. The attachment's bytes
            ' travel as Base64 inside the JSON.
            Dim arrBody() As Byte = Text.Encoding.UTF8.GetBytes("{""SerialNumber"": """ & WorkerFixture.Serial & """, ""Subject"": ""Invoice"", ""Attachments"": [{""FileName"": ""invoice.pdf"", ""Content"": """ & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("%PDF-1.4 invoice")) & """}]}")
            Using objStream As Stream = objRequest.GetRequestStream()
                objStream.Write(arrBody, 0, arrBody.Length)
            End Using
            ' Closing the response releases the connection. The job is then picked up by the
            ' worker.
            objRequest.GetResponse().Close()
            WorkerFixture.WaitUntil(Function() File.Exists(Path.Combine(mstrFtpFolder, "invoice.pdf")), 150)
            WorkerFixture.WaitUntil(Function() AgentTests.Text(AgentTests.Request(CloudStandInFixture.Url & "/standin/printjobs")).Contains("EmailProcessedPrinted"), 30)
            Assert.Equal("%PDF-1.4 invoice", File.ReadAllText(Path.Combine(mstrFtpFolder, "invoice.pdf")))
        Finally
            objFtp.Kill()
        End Try
    End Sub
End Class
