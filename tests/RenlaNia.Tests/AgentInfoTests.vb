Imports System.IO.Compression
Imports RenlaNia.MICASAgent.Lib
Imports RenlaNia.MICASAgent.Lib.Data

''' <summary>
''' The diagnostics tool (002) as its users run it, from the install root, with the agent running and
''' an X display of its own (Debian's Xvfb) for its save dialog, which xdotool answers as a user would.
''' </summary>
Public NotInheritable Class AgentInfoFixture
    Implements IDisposable

    ''' <summary>
    ''' X display shared by the Xvfb server below and by every process this fixture starts (the tool
    ''' and each xdotool call), which all get it through DISPLAY; it must match the number Xvfb is
    ''' started with.
    ''' </summary>
    Public Const Display As String = ":97"
    Public ReadOnly Agent As New AgentFixture
    ''' <summary>
    ''' Xvfb starts when the field is initialised, before the constructor body runs; its stderr is
    ''' redirected, and the constructor drains it with BeginErrorReadLine so that the pipe does not
    ''' fill.
    ''' </summary>
    Private ReadOnly mobjXvfb As Process = Process.Start(New ProcessStartInfo("Xvfb", Display & " -screen 0 1024x768x24") With {.UseShellExecute = False, .RedirectStandardError = True})

    Public Sub New()
        mobjXvfb.BeginErrorReadLine()
        ' Two devices are saved before any test runs: a Registered one with a Guid and a Detected
        ' one; the save test expects the Detected device to appear as "Pending" in devices.csv.
        WorkerFixture.SaveDevice("MX-M5071", "99990101", "127.0.0.21", MfpDevice.RegistrationStates.Registered, Guid.NewGuid())
        WorkerFixture.SaveDevice("MX-M6071", "99990102", "127.0.0.22", MfpDevice.RegistrationStates.Detected)
    End Sub

    ''' <summary>
    ''' Runs the tool and answers its dialog with Keys (xdotool key names, after the file name typed when
    ''' given); the tool's console output.
    ''' </summary>
    Public Function Run(FileName As String, Keys As String) As String
        ' The relative path "bin/..." resolves under the install root because of WorkingDirectory;
        ' stdout is redirected so that Run can return what the tool printed.
        Dim objStart As New ProcessStartInfo("mono", "bin/RenlaNia.MfpHelper.AgentInfo.exe") With {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = AgentFixture.Root}
        objStart.EnvironmentVariables("DISPLAY") = Display
        ' Points the tool at the agent's event log folder, so that the error-log.csv it writes
        ' holds the agent's own entries.
        objStart.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & Agent.EventLogFolder
        Dim objTool As Process = Process.Start(objStart)
        ' Output is read asynchronously before the dialog is driven, so the tool can keep writing
        ' while xdotool works; Result is only taken after the tool has exited.
        Dim objOutput As Threading.Tasks.Task(Of String) = objTool.StandardOutput.ReadToEndAsync()
        ' With --sync, xdotool waits for a visible window titled exactly "Save As"; it prints one
        ' window id per line, and only the first id is used.
        Dim strWindow As String = Xdotool("search --sync --onlyvisible --name ""^Save As$""").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).First()
        If FileName IsNot Nothing Then
            ' ctrl+a selects the prefilled name so that the typed FileName replaces it; with
            ' Nothing only Keys are sent, as in the cancel test.
            Xdotool("key --window " & strWindow & " ctrl+a")
            Xdotool("type --window " & strWindow & " """ & FileName & """")
        End If
        Xdotool("key --window " & strWindow & " " & Keys)
        ' The 120 s bound turns a tool that hangs on its dialog into a failed assertion instead of
        ' a stalled run.
        Assert.True(objTool.WaitForExit(120000), "The tool did not end.")
        Return objOutput.Result
    End Function

    Private Function Xdotool(Arguments As String) As String
        Dim objStart As New ProcessStartInfo("xdotool", Arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        objStart.EnvironmentVariables("DISPLAY") = Display
        Using objRun As Process = Process.Start(objStart)
            Dim strOutput As String = objRun.StandardOutput.ReadToEnd()
            objRun.WaitForExit()
            Return strOutput
        End Using
    End Function

    ''' <summary>
    ''' The agent is stopped before the X server is killed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Agent.Dispose()
        mobjXvfb.Kill()
    End Sub
End Class

''' <summary>
''' Both tests share one fixture, and with it one X server and one agent.
''' </summary>
Public Class AgentInfoTests
    Implements IClassFixture(Of AgentInfoFixture)

    Private ReadOnly mobjFixture As AgentInfoFixture

    Public Sub New(Fixture As AgentInfoFixture)
        mobjFixture = Fixture
    End Sub

    ''' <summary>
    ''' Reads the pid in the agent's lock file; a different pid after a run means the agent was
    ''' restarted.
    ''' </summary>
    Private Shared Function AgentPid() As String
        Return File.ReadAllText(Path.Combine(AgentFixture.Root, "agent.lock")).Trim()
    End Function

    <Fact>
    Public Sub SavingCollectsTheAgentsInformationIntoTheZipAndRestartsTheAgent()
        ' A unique name in the temp folder keeps runs apart; the file is deleted once the test has
        ' passed.
        Dim strZip As String = Path.Combine(Path.GetTempPath(), "agentinfo-" & Guid.NewGuid().ToString("N") & ".zip")
        Dim strPid As String = AgentPid()
        Dim strOutput As String = mobjFixture.Run(strZip, "Return")
        Assert.Contains("Processing Complete.", strOutput)
        Using objZip As ZipArchive = ZipFile.OpenRead(strZip)
            ' The expected names are compared in order; upgradelog.txt is filtered out, so whether
            ' it is present does not matter.
            Assert.Equal({"devices.csv", "error-log.csv", "index.txt", "network.csv", "version.csv", "micas-agent.sdf", "RenlaNia.MICASAgent.exe.config", "settings.config", "web.config"},
                         objZip.Entries.Select(Function(e) e.FullName).Where(Function(n) n <> "upgradelog.txt"))
            Dim strDevices As String = New StreamReader(objZip.GetEntry("devices.csv").Open()).ReadToEnd()
            Assert.Contains(",99990101,,,127.0.0.21,,Registered,", strDevices)
            Assert.Contains(",99990102,,,127.0.0.22,,Pending,", strDevices)
            ' The expected count is read from the database when the assertion runs, not fixed at
            ' two.
            Assert.Contains("Devices             : " & New SqlCeProvider().ListMfpDevices(MfpDevice.RegistrationStates.All).Count, New StreamReader(objZip.GetEntry("index.txt").Open()).ReadToEnd())
            Assert.Contains(",Information,Fabrikam MICAS Agent Service started.  Listening on http://+:8080/", New StreamReader(objZip.GetEntry("error-log.csv").Open()).ReadToEnd())
            Assert.Contains("127.0.0.1,", New StreamReader(objZip.GetEntry("network.csv").Open()).ReadToEnd())
            Assert.Contains(Path.Combine(AgentFixture.Root, "bin", "RenlaNia.MICASAgent.exe"), New StreamReader(objZip.GetEntry("version.csv").Open()).ReadToEnd())
        End Using
        ' The agent was stopped for the copy of its database and started again.
        Assert.NotEqual(strPid, AgentPid())
        ' The restarted agent may not answer at once: a WebException counts as "not yet", and the
        ' wait has a limit of 60.
        WorkerFixture.WaitUntil(Function()
                                    Try
                                        Return AgentTests.Request("http://127.0.0.1:8080/status").StatusCode = Net.HttpStatusCode.OK
                                    Catch ex As Net.WebException
                                        Return False
                                    End Try
                                End Function, 60)
        File.Delete(strZip)
    End Sub

    <Fact>
    Public Sub CancellingTheDialogWritesNothingAndLeavesTheAgentRunning()
        Dim strPid As String = AgentPid()
        ' Nothing skips typing a name, and Escape cancels the dialog.
        Dim strOutput As String = mobjFixture.Run(Nothing, "Escape")
        Assert.Contains("Cancelled.", strOutput)
        ' The agent was never stopped: there is no "Stopping" in the output and the pid in the
        ' lock file is unchanged.
        Assert.DoesNotContain("Stopping", strOutput)
        Assert.Equal(strPid, AgentPid())
    End Sub
End Class
