Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports RenlaNia.MICASAgent
Imports RenlaNia.MICASAgent.Lib

''' <summary>
''' Runs the agent as the README starts it: mono-service on the install root's bin folder, its
''' event log kept in a folder of the run. The tests run inside the network namespace that
''' tests/run-tests.sh makes, so its SSDP stays there.
''' </summary>
Public NotInheritable Class AgentFixture
    Implements IDisposable

    ''' <summary>
    ''' Install root: four folders up from the test binaries, then deploy; every fixture and test
    ''' resolves its paths from here.
    ''' </summary>
    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "deploy"))
    ''' <summary>
    ''' A fresh folder for each fixture instance, so Logged counts only the entries of agents
    ''' started by this fixture.
    ''' </summary>
    Public ReadOnly EventLogFolder As String = Path.Combine(Path.GetTempPath(), "micas-eventlog-" & Guid.NewGuid().ToString("N"))
    ' The README's lock file, where the upgrader's service-manager stand-in finds the agent.
    Private ReadOnly mstrLock As String = Path.Combine(Root, "agent.lock")
    ''' <summary>
    ''' The mono-service process of the latest Start.
    ''' </summary>
    Private mobjProcess As Process

    Public Sub New()
        ' The tests read the status code of answers whose connections they don't hand back.
        ServicePointManager.DefaultConnectionLimit = 100
        TestDatabase.EnsureFresh()
        ' The sample plugin is copied into bin before the agent starts, so the agent finds it
        ' beside the exe; its old log is deleted, so the "started" and "stopped" checks see only
        ' this run.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "SamplePlugin", "bin", "Debug", "RenlaNia.Tests.SamplePlugin.dll"), Path.Combine(Root, "bin", "RenlaNia.Tests.SamplePlugin.dll"), True)
        File.Delete(Path.Combine(Root, "bin", "sample-plugin.log"))
        Start()
    End Sub

    Public Sub Start()
        ' -l names the lock file, -d the working folder, and --no-daemon keeps mono-service as
        ' this child process, so its output is captured and HasExited reveals a failed start.
        Dim objStart As New ProcessStartInfo("mono-service", "-l:""" & mstrLock & """ -d:""" & Path.Combine(Root, "bin") & """ --no-daemon RenlaNia.MICASAgent.exe") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        ' The event log is kept as files in EventLogFolder, where Logged reads it.
        objStart.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & EventLogFolder
        ' An agent left running from the install root (one that the upgrader or the diagnostics tool started
        ' again after its class had ended) is stopped first; mono-service won't start while the lock file is there.
        If File.Exists(mstrLock) Then
            ' The running agent is asked to end with SIGTERM and polled every 250 ms for up to 30
            ' s; SIGKILL is sent afterwards either way.
            Dim strPid As String = File.ReadAllText(mstrLock).Trim()
            If Directory.Exists("/proc/" & strPid) Then
                Process.Start("kill", "-TERM " & strPid).WaitForExit()
                Dim dtmKill As Date = Now.AddSeconds(30)
                Do While Directory.Exists("/proc/" & strPid) AndAlso Now < dtmKill
                    Threading.Thread.Sleep(250)
                Loop
                Process.Start("kill", "-KILL " & strPid).WaitForExit()
            End If
            File.Delete(mstrLock)
        End If
        ' The log folder keeps entries from earlier starts, so a new start is recognised by the
        ' count growing past this value; after one restart the count is 2.
        Dim intStarted As Integer = Logged("Listening on")
        ' Output handlers run on other threads, hence the concurrent queue; it is used only to
        ' explain a failed start.
        Dim objOutput As New Concurrent.ConcurrentQueue(Of String)
        mobjProcess = New Process With {.StartInfo = objStart}
        AddHandler mobjProcess.OutputDataReceived, Sub(sender, e) objOutput.Enqueue(e.Data)
        AddHandler mobjProcess.ErrorDataReceived, Sub(sender, e) objOutput.Enqueue(e.Data)
        mobjProcess.Start()
        mobjProcess.BeginOutputReadLine()
        mobjProcess.BeginErrorReadLine()
        Dim dtmUntil As Date = Now.AddSeconds(60)
        ' AndAlso binds tighter than OrElse: the loop waits for a new "Listening on" entry
        ' together with the lock file, or gives up at 60 s.
        Do Until Logged("Listening on") > intStarted AndAlso File.Exists(mstrLock) OrElse Now > dtmUntil
            ' An early exit throws with everything mono-service printed, instead of waiting out
            ' the minute.
            If mobjProcess.HasExited Then Throw New InvalidOperationException("mono-service ended with " & mobjProcess.ExitCode & ": " & String.Join(vbLf, objOutput))
            Threading.Thread.Sleep(250)
        Loop
        ' The listener is logged before its host has started; the first answer tells it is up.
        Do Until Now > dtmUntil
            Try
                ' The probe keeps no connection open; after the 60 s limit both loops end, and
                ' Start returns without an error.
                Dim objProbe As HttpWebRequest = CType(WebRequest.Create("http://127.0.0.1:8080/status"), HttpWebRequest)
                objProbe.KeepAlive = False
                objProbe.GetResponse().Close()
                Exit Do
            Catch ex As WebException
                Threading.Thread.Sleep(250)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' SIGTERM to the pid in the lock file, as the README stops it; True when the agent exited.
    ''' OnStop may wait 15 s for the listener's pump thread and then for the IPC host to close.
    ''' </summary>
    Public Function [Stop]() As Boolean
        ' The pid is taken from the lock file; GetProcessById throws if no process has that id.
        Dim objAgent As Process = Process.GetProcessById(Integer.Parse(File.ReadAllText(mstrLock).Trim()))
        Process.Start("kill", "-TERM " & objAgent.Id).WaitForExit()
        ' 90 s leaves room for the shutdown waits described above.
        Return objAgent.WaitForExit(90000)
    End Function

    ''' <summary>
    ''' How many entries of the agent's event log hold Text.
    ''' </summary>
    Public Function Logged(Text As String) As Integer
        ' Each file under Application that contains Text counts once, however often Text occurs in
        ' it; a missing folder means nothing has been logged yet, giving 0.
        Dim strLog As String = Path.Combine(EventLogFolder, "Application")
        If Not Directory.Exists(strLog) Then Return 0
        Return Directory.GetFiles(strLog, "*.log").Count(Function(f) File.ReadAllText(f).Contains(Text))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops only an agent whose lock file exists and whose pid is still alive in /proc.
        If File.Exists(mstrLock) AndAlso Directory.Exists("/proc/" & File.ReadAllText(mstrLock).Trim()) Then
            Dim strPid As String = File.ReadAllText(mstrLock).Trim()
            ' An agent that doesn't end on SIGTERM would keep the next class's agent from starting.
            If Not [Stop]() Then Process.Start("kill", "-KILL " & strPid).WaitForExit()
        End If
        ' Removes the plugin so that agents started without this fixture do not load it.
        File.Delete(Path.Combine(Root, "bin", "RenlaNia.Tests.SamplePlugin.dll"))
    End Sub
End Class

''' <summary>
''' Every test in this class shares one agent; the SIGTERM test stops it and starts it again on port
''' 8080, so later tests still find it there.
''' </summary>
Public Class AgentTests
    Implements IClassFixture(Of AgentFixture)

    Private ReadOnly mobjAgent As AgentFixture

    Public Sub New(Agent As AgentFixture)
        mobjAgent = Agent
    End Sub

    ''' <summary>
    ''' Redirects are not followed, so a test can read Location; error statuses come back as
    ''' responses taken from WebException.Response, while a failed connection still throws. A Body
    ''' is sent as UTF-8 text/plain.
    ''' </summary>
    Friend Shared Function Request(Url As String, Optional Method As String = "GET", Optional Headers As Dictionary(Of String, String) = Nothing, Optional Body As String = Nothing) As HttpWebResponse
        Dim objRequest As HttpWebRequest = CType(WebRequest.Create(Url), HttpWebRequest)
        objRequest.AllowAutoRedirect = False
        ' A connection kept from before an agent restart would be dead.
        objRequest.KeepAlive = False
        objRequest.Method = Method
        ' 120 s per request.
        objRequest.Timeout = 120000
        If Headers IsNot Nothing Then
            For Each objHeader In Headers
                objRequest.Headers(objHeader.Key) = objHeader.Value
            Next
        End If
        If Body IsNot Nothing Then
            Dim arrBody() As Byte = Encoding.UTF8.GetBytes(Body)
            objRequest.ContentType = "text/plain"
            Using objStream As Stream = objRequest.GetRequestStream()
                objStream.Write(arrBody, 0, arrBody.Length)
            End Using
        End If
        Try
            Return CType(objRequest.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            Return CType(ex.Response, HttpWebResponse)
        End Try
    End Function

    ''' <summary>
    ''' Reads the whole body; disposing the reader also closes the response stream.
    ''' </summary>
    Friend Shared Function Text(Response As HttpWebResponse) As String
        Using objReader As New StreamReader(Response.GetResponseStream())
            Return objReader.ReadToEnd()
        End Using
    End Function

    <Fact>
    Public Sub AgentStopsOnSigtermAndFallsBackToPort8080()
        ' Exactly one entry, from the fixture's first start.
        Assert.Equal(1, mobjAgent.Logged("Listening on http://+:8080/"))
        Assert.True(mobjAgent.Stop())
        Assert.Contains("stopped", File.ReadAllText(Path.Combine(AgentFixture.Root, "bin", "sample-plugin.log")))

        Dim strConfig As String = Path.Combine(AgentFixture.Root, "bin", "RenlaNia.MICASAgent.exe.config")
        Dim strSaved As String = File.ReadAllText(strConfig)
        Try
            ' A non-numeric port makes the agent fall back to 8080; the Finally block restores the
            ' file even if Start throws, so later starts read the original config.
            File.WriteAllText(strConfig, strSaved.Replace("<add key=""port"" value=""8080"" />", "<add key=""port"" value=""eighty"" />"))
            mobjAgent.Start()
        Finally
            File.WriteAllText(strConfig, strSaved)
        End Try
        ' Two "Listening on" entries: the fixture's first start and this one.
        Assert.Equal(1, mobjAgent.Logged("using default port 8080"))
        Assert.Equal(2, mobjAgent.Logged("Listening on http://+:8080/"))
        Assert.Equal(HttpStatusCode.OK, Request("http://127.0.0.1:8080/status").StatusCode)
    End Sub

    <Fact>
    Public Sub PluginsBesideTheExeAreStarted()
        Assert.Contains("started", File.ReadAllText(Path.Combine(AgentFixture.Root, "bin", "sample-plugin.log")))
    End Sub

    <Fact>
    Public Sub WebHostServesFilesAndRoutesTheAgentsOwnUrls()
        Dim strFile As String = Path.Combine(AgentFixture.Root, "agent-test.txt")
        File.WriteAllText(strFile, "static content")
        Try
            Assert.Equal("static content", Text(Request("http://127.0.0.1:8080/agent-test.txt")))
        Finally
            File.Delete(strFile)
        End Try
        Assert.Equal(HttpStatusCode.NotFound, Request("http://127.0.0.1:8080/missing.txt").StatusCode)

        ' An agent that isn't registered sends every page to registration.
        Assert.Equal("http://127.0.0.1:8080/default.aspx", Request("http://127.0.0.1:8080/").Headers("Location"))
        Assert.Equal("http://127.0.0.1:8080/register.aspx", Request("http://127.0.0.1:8080/devices.aspx").Headers("Location"))

        ' With x-agent-noredirect the page answers 200 and puts its message in the status
        ' description; without it, the same page redirects to the progress view.
        Dim objDiscovery As HttpWebResponse = Request("http://127.0.0.1:8080/startdiscovery.aspx", Headers:=New Dictionary(Of String, String) From {{"x-agent-noredirect", "1"}})
        Assert.Equal(HttpStatusCode.OK, objDiscovery.StatusCode)
        Assert.Equal("Discovery in progress", objDiscovery.StatusDescription)
        Assert.Equal("http://127.0.0.1:8080/devicediscovery.aspx?progress=1", Request("http://127.0.0.1:8080/startdiscovery.aspx").Headers("Location"))
    End Sub

    <Fact>
    Public Sub StatusAnswersWhatTheIpcServiceHolds()
        ' Upgrading at 42 % is answered as CurrentState 1 with PercentComplete 42; the state is
        ' then set back to NotUpgrading for the other tests.
        SetState(42, Data.StatusData.StatusStates.Upgrading)
        Assert.Equal("{""CurrentState"":1,""PercentComplete"":42}", Text(Request("http://127.0.0.1:8080/status")))
        SetState(0, Data.StatusData.StatusStates.NotUpgrading)
    End Sub

    ' Mono's WCF client leaves a finished TransactionScope on its thread, which would break the
    ' next database test there: the call runs on a thread of its own, as a web page's would.
    Private Shared Sub SetState(Percent As Integer, State As Data.StatusData.StatusStates)
        ' An exception on the worker thread is kept here and thrown again on the test thread after
        ' Join, so the test fails instead of losing it.
        Dim objError As Exception = Nothing
        Dim objThread As New Threading.Thread(Sub()
                                                   Try
                                                       Using objProxy As New IPCServiceProxy()
                                                           objProxy.Service.SetCurrentState(Percent, State)
                                                       End Using
                                                   Catch ex As Exception
                                                       objError = ex
                                                   End Try
                                               End Sub)
        objThread.Start()
        objThread.Join()
        If objError IsNot Nothing Then Throw objError
    End Sub

    <Fact>
    Public Sub WorkerRequestMapsTheRequestAndTheResponse()
        Dim strHandler As String = Path.Combine(AgentFixture.Root, "agent-test.ashx")
        ' A C# handler written into the web root: it answers 201, echoes X-Test back as X-Echo,
        ' and writes method|FilePath|PathInfo|q|body.
        File.WriteAllText(strHandler, "<%@ WebHandler Language=""C#"" Class=""AgentTest"" %>" & vbLf &
            "public class AgentTest : System.Web.IHttpHandler {" & vbLf &
            "  public bool IsReusable { get { return false; } }" & vbLf &
            "  public void ProcessRequest(System.Web.HttpContext c) {" & vbLf &
            "    c.Response.StatusCode = 201; c.Response.AppendHeader(""X-Echo"", c.Request.Headers[""X-Test""]);" & vbLf &
            "    c.Response.Write(c.Request.HttpMethod + ""|"" + c.Request.FilePath + ""|"" + c.Request.PathInfo + ""|"" + c.Request.QueryString[""q""] + ""|"" + new System.IO.StreamReader(c.Request.InputStream).ReadToEnd());" & vbLf &
            "  } }")
        Try
            ' For /agent-test.ashx/more the path splits into FilePath "/agent-test.ashx" and
            ' PathInfo "/more"; q=a%20b arrives decoded as "a b".
            Dim objResponse As HttpWebResponse = Request("http://127.0.0.1:8080/agent-test.ashx/more?q=a%20b", "POST", New Dictionary(Of String, String) From {{"X-Test", "header value"}}, "posted body")
            Assert.Equal(HttpStatusCode.Created, objResponse.StatusCode)
            Assert.Equal("header value", objResponse.Headers("X-Echo"))
            Assert.Equal("POST|/agent-test.ashx|/more|a b|posted body", Text(objResponse))
        Finally
            File.Delete(strHandler)
        End Try
    End Sub

    <Fact>
    Public Sub SsdpAnswersASearchWithTheDescriptionLocation()
        ' Binds to any free loopback port and sends multicast out through loopback; after 5 s
        ' without an answer, Receive throws and the test fails.
        Using objClient As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            objClient.Client.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.MulticastInterface, IPAddress.Loopback.GetAddressBytes())
            objClient.Client.ReceiveTimeout = 5000
            ' An SSDP search for all service types, with MX 1.
            Dim arrSearch() As Byte = Encoding.ASCII.GetBytes("M-SEARCH * HTTP/1.1" & vbCrLf & "HOST: 239.255.255.250:1900" & vbCrLf & "MAN: ""ssdp:discover""" & vbCrLf & "MX: 1" & vbCrLf & "ST: ssdp:all" & vbCrLf & vbCrLf)
            objClient.Send(arrSearch, arrSearch.Length, New IPEndPoint(IPAddress.Parse("239.255.255.250"), 1900))
            Dim objFrom As IPEndPoint = Nothing
            Dim strAnswer As String = Encoding.UTF8.GetString(objClient.Receive(objFrom))
            Assert.StartsWith("HTTP/1.1 200 OK", strAnswer)
            ' Any host is accepted, but the port, the path and the svc value must match exactly.
            Assert.Matches("LOCATION:http://\S+:8080/ssdpdesc.ashx\?svc=EF08B933-8BDF-4E4B-833C-AD6625D3573F", strAnswer)
        End Using
    End Sub

    <Fact>
    Public Sub WatchdogRebuildsADeadListener()
        ' A second ServiceMain inside the test process, separate from the mono-service agent; its
        ' private fields are set by reflection, and port 8090 keeps it clear of the fixture's
        ' 8080.
        Dim objService As New ServiceMain
        Dim objType As Type = GetType(ServiceMain)
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
        objType.GetField("mstrPhysicalDir", flags).SetValue(objService, AgentFixture.Root)
        objType.GetField("mintPort", flags).SetValue(objService, 8090)
        objService.StartHttpListener()
        Try
            Assert.Equal(HttpStatusCode.OK, WaitFor("http://127.0.0.1:8090/status").StatusCode)
            ' The listener is killed as OnStop would, so that its Stopped event doesn't rebuild it
            ' first: that rebuild would race the watchdog's, which aborts a host still being made.
            objType.GetField("mblnIsStopping", flags).SetValue(objService, True)
            CType(objType.GetField("mobjController", flags).GetValue(objService), HttpListenerController).Stop()
            ' The flag is cleared again, so the watchdog finds a service that is not stopping but
            ' has a dead listener.
            objType.GetField("mblnIsStopping", flags).SetValue(objService, False)
            ' Runs the watchdog's handler directly, with no sender or event arguments.
            objService.CheckHttpServiceListener(Nothing, Nothing)
            Assert.Equal(HttpStatusCode.OK, WaitFor("http://127.0.0.1:8090/status").StatusCode)
        Finally
            ' Stopped with the flag set, so the stop does not rebuild the listener after the test.
            objType.GetField("mblnIsStopping", flags).SetValue(objService, True)
            CType(objType.GetField("mobjController", flags).GetValue(objService), HttpListenerController).Stop()
        End Try
    End Sub

    ''' <summary>
    ''' Up to 40 tries 500 ms apart, about 20 s; the last call goes through Request, which returns
    ''' an error status for the assertion to report, though a refused connection still throws.
    ''' </summary>
    Private Shared Function WaitFor(Url As String) As HttpWebResponse
        For intTry As Integer = 1 To 40
            Try
                Dim objResponse As HttpWebResponse = CType(WebRequest.Create(Url).GetResponse(), HttpWebResponse)
                Return objResponse
            Catch ex As WebException
                Threading.Thread.Sleep(500)
            End Try
        Next
        Return Request(Url)
    End Function

End Class
