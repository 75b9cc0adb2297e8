Imports System.Collections.Specialized
Imports System.Configuration
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Xml
Imports Osa
Imports Osa.Components.Metadata
Imports Torvalix.BusinessObjects
Imports Torvalix.BusinessObjects.Common
Imports Torvalix.BusinessObjects.Documents
Imports Torvalix.BusinessObjects.Job
Imports Torvalix.WebServices.MFPService

''' <summary>
''' Runs 006's example as its README starts it (example/run.sh: xsp4 on 127.0.0.1:8093, the app at
''' /osa) with an FTP server from Debian (python3-pyftpdlib) on 127.0.0.1:21, whose user "scanner"
''' has the example's scan folder /tmp/torvalix-ftp as its root.
''' </summary>
Public NotInheritable Class TorvalixExampleFixture
    Implements IDisposable

    ''' <summary>
    ''' The example folder is found relative to the test build. Its App_Data, web.config and run.sh
    ''' are used from there.
    ''' </summary>
    Public Shared ReadOnly Example As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "006_Torvalix", "example"))
    ''' <summary>
    ''' The trailing slash lets page names be appended directly.
    ''' </summary>
    Public Const Url As String = "http://127.0.0.1:8093/osa/"
    Public Const FtpRoot As String = "/tmp/torvalix-ftp"
    Private ReadOnly mobjFtp As Process
    Private ReadOnly mobjXsp As Process

    Public Sub New()
        ' The tests read the status of answers whose connections they don't hand back.
        ServicePointManager.DefaultConnectionLimit = 100
        ' Removing App_Data starts the log and OsaDevices.xml empty, so every Assert.Single on a
        ' log line counts only this run's lines.
        If Directory.Exists(Path.Combine(Example, "App_Data")) Then Directory.Delete(Path.Combine(Example, "App_Data"), True)
        Directory.CreateDirectory(FtpRoot)
        ' The pyftpdlib module serves FtpRoot on port 21 with write access for user scanner,
        ' password scan. Its error output is redirected.
        mobjFtp = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p 21 -w -d " & FtpRoot & " -u scanner -P scan") With {.UseShellExecute = False, .RedirectStandardError = True})
        ' The redirected stream is read asynchronously so that its pipe never fills and blocks the
        ' server.
        mobjFtp.BeginErrorReadLine()
        ' run.sh is started through sh with port 8093. Its standard output is drained for the same
        ' reason.
        mobjXsp = Process.Start(New ProcessStartInfo("sh", """" & Path.Combine(Example, "run.sh") & """ 8093") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        mobjXsp.BeginOutputReadLine()
        ' Both servers get 120 seconds to come up.
        Dim dtmUntil As Date = Now.AddSeconds(120)
        Do
            Try
                ' The TCP connection throws until the FTP server listens.
                Using objClient As New TcpClient("127.0.0.1", 21)
                End Using
                ' Once FTP answers, a 200 from expired.htm shows that the web app is serving. Any
                ' other status loops again at once, without sleeping.
                If TorvalixExampleTests.Request(Url & "expired.htm").StatusCode = HttpStatusCode.OK Then Exit Do
            Catch ex As Exception When Now < dtmUntil
                Threading.Thread.Sleep(500)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' The lines of the example's log (App_Data/osa.log) that hold Text.
    ''' </summary>
    Public Function Logged(Text As String) As String()
        ' FileShare.ReadWrite lets the log be read while the server still holds it open for
        ' writing.
        Using objReader As New StreamReader(New FileStream(Path.Combine(Example, "App_Data", "osa.log"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            ' The log is split on LF, and only the lines containing Text are kept.
            Return objReader.ReadToEnd().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l.Contains(Text)).ToArray()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The web server is stopped first, then the FTP server. Each is killed only if still
        ' running and then awaited.
        For Each objProcess As Process In {mobjXsp, mobjFtp}
            If Not objProcess.HasExited Then objProcess.Kill()
            objProcess.WaitForExit()
        Next
    End Sub
End Class

''' <summary>
''' All tests of this class share one pair of servers and one log. Each test uses its own device and
''' session ids, such as dev-ev and ui-bind, so its log assertions match only its own lines.
''' </summary>
Public Class TorvalixExampleTests
    Implements IClassFixture(Of TorvalixExampleFixture)

    ''' <summary>
    ''' The OSA 1.1 namespace of every request element. It is also the prefix of each SOAPAction
    ''' header.
    ''' </summary>
    Private Const Osa11 As String = "urn:schemas-sc-jp:mfp:osa-1-1"
    Private ReadOnly mobjExample As TorvalixExampleFixture

    Public Sub New(Example As TorvalixExampleFixture)
        mobjExample = Example
    End Sub

    ''' <summary>
    ''' Auto-redirect is off so that tests can inspect 302 answers and their Location. The timeout
    ''' is two minutes.
    ''' </summary>
    Friend Shared Function Request(Url As String, Optional Method As String = "GET", Optional ContentType As String = Nothing, Optional Body As String = Nothing, Optional Headers As NameValueCollection = Nothing) As HttpWebResponse
        Dim objRequest As HttpWebRequest = CType(WebRequest.Create(Url), HttpWebRequest)
        objRequest.AllowAutoRedirect = False
        objRequest.Method = Method
        objRequest.Timeout = 120000
        ' The given headers are merged into the request's own.
        If Headers IsNot Nothing Then objRequest.Headers.Add(Headers)
        ' A content type and a UTF-8 body are sent only when a body is given, so GET requests
        ' carry neither.
        If Body IsNot Nothing Then
            objRequest.ContentType = ContentType
            Dim arrBody() As Byte = Encoding.UTF8.GetBytes(Body)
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
    ''' Reads the whole body. Disposing the reader also closes the response stream.
    ''' </summary>
    Private Shared Function Text(Response As HttpWebResponse) As String
        Using objReader As New StreamReader(Response.GetResponseStream())
            Return objReader.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Posts a call of the device to the example's OsaEventManager.asmx: the method's element, with
    ''' its generic attribute and its content. Returns the status and the SOAP body's first element.
    ''' </summary>
    Private Shared Function Soap(Method As String, Content As String) As Tuple(Of HttpStatusCode, XmlElement)
        ' The envelope declares the xsi prefix because EventOf's content uses xsi:type. The method
        ' element takes the OSA namespace as its default, so the content inherits it.
        Dim strBody As String = "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance""><soap:Body>" &
            "<" & Method & " xmlns=""" & Osa11 & """ generic=""1.1"">" & Content & "</" & Method & "></soap:Body></soap:Envelope>"
        ' The SOAPAction header is the quoted namespace and method name joined by a slash.
        Dim objResponse As HttpWebResponse = Request(TorvalixExampleFixture.Url & "OsaEventManager.asmx", "POST", "text/xml; charset=utf-8", strBody, New NameValueCollection From {{"SOAPAction", """" & Osa11 & "/" & Method & """"}})
        Dim objXml As New XmlDocument
        objXml.LoadXml(Text(objResponse))
        ' The document element is the Envelope, its first child the Body, and that child's first
        ' child either the response element or a fault. For a fault, its InnerText carries the
        ' server's message.
        Return Tuple.Create(objResponse.StatusCode, CType(objXml.DocumentElement.FirstChild.FirstChild, XmlElement))
    End Function

    Private Shared Function Properties(Element As XmlElement) As Dictionary(Of String, String)
        ' Maps each child element's sys-name attribute to its text. A repeated sys-name would make
        ' ToDictionary throw.
        Return Element.ChildNodes.OfType(Of XmlElement).ToDictionary(Function(p) p.GetAttribute("sys-name"), Function(p) p.InnerText)
    End Function

    Private Shared Sub Hello(DeviceId As String)
        ' The device announces its ACL with copy and scan true, and Copy and Print limits of 1000
        ' pages each. The Authenticate and Authorize tests expect exactly these values back.
        Dim objAnswer = Soap("Hello", "<device-info><location>Floor 2</location><model-name>MX-C4170N</model-name><serial-number>75021843</serial-number>" &
            "<network-address>127.0.0.1</network-address><mac-address>00:11:22:33:44:55</mac-address><uuid>" & DeviceId & "</uuid></device-info>" &
            "<Credentials><account-id>device</account-id></Credentials>" &
            "<xml-doc-acl><property sys-name=""copy"">true</property><property sys-name=""scan"">true</property></xml-doc-acl>" &
            "<xml-doc-limits><limits sys-name=""Copy""><property sys-name=""pages"">1000</property></limits><limits sys-name=""Print""><property sys-name=""pages"">1000</property></limits></xml-doc-limits>" &
            "<counters><counter sys-name=""total"">12345</counter></counters>")
        ' Every Hello must succeed with a HelloResponse, so any test that calls it fails early if
        ' registration breaks.
        Assert.Equal(HttpStatusCode.OK, objAnswer.Item1)
        Assert.Equal("HelloResponse", objAnswer.Item2.LocalName)
    End Sub

    ''' <summary>
    ''' The scan page as the device's browser opens it, for a device and a UI session.
    ''' </summary>
    Private Shared Function ScanPage(DeviceId As String, UISessionId As String, Optional Method As String = "GET") As HttpWebResponse
        ' The account is always alice. GET sends the fields as a query string, POST as a form
        ' body.
        Dim strQuery As String = "DeviceId=" & DeviceId & "&UISessionId=" & UISessionId & "&AccountId=alice"
        If Method = "GET" Then Return Request(TorvalixExampleFixture.Url & "scan.ashx?" & strQuery)
        Return Request(TorvalixExampleFixture.Url & "scan.ashx", "POST", "application/x-www-form-urlencoded", strQuery)
    End Function

    Private Shared Function EventOf(DeviceId As String, Details As String, Content As String, Optional Account As String = "alice") As Tuple(Of HttpStatusCode, XmlElement)
        ' The details element's xsi:type names the event kind. The user and device identify whom
        ' and where it concerns.
        Return Soap("Event", "<event-data><details xsi:type=""" & Details & """>" & Content & "</details><user-info><account-id>" & Account & "</account-id></user-info>" &
            "<device-info><uuid>" & DeviceId & "</uuid></device-info></event-data>")
    End Function

    <Fact>
    Public Sub HelloRegistersTheDeviceAndSavesIt()
        Hello("dev-hello")
        ' Registration logs one line for the device id, with the DeviceRestart reason and the
        ' device's details.
        Assert.Single(mobjExample.Logged("Hello (DeviceRestart) from Torvalix.BusinessObjects.Device.OsaDevice (device-id=dev-hello, network-address=127.0.0.1, model=MX-C4170N, serial-number=75021843"))
        Dim objSaved As New XmlDocument
        ' The registered devices are saved to App_Data/OsaDevices.xml. The uuid's sibling
        ' serial-number must match the one sent.
        objSaved.Load(Path.Combine(TorvalixExampleFixture.Example, "App_Data", "OsaDevices.xml"))
        Assert.Contains(objSaved.GetElementsByTagName("uuid").OfType(Of XmlElement), Function(e) e.InnerText = "dev-hello" AndAlso e.ParentNode("serial-number").InnerText = "75021843")
    End Sub

    <Fact>
    Public Sub AuthenticateValidatesTheAccountAndReturnsItsAcl()
        Hello("dev-1")
        Dim objAlice = Soap("Authenticate", "<user-info><account-id>alice</account-id><metadata><property sys-name=""password"">alice-pw</property></metadata></user-info><device-info><uuid>dev-1</uuid></device-info>")
        ' XmlElement's default property with a name and namespace returns the first such child, or
        ' Nothing.
        Dim objAcl As XmlElement = objAlice.Item2("xml-doc-acl", Osa11)
        Assert.Equal("alice", objAcl.GetAttribute("account-id"))
        ' alice receives the device's ACL unchanged: copy and scan both true.
        Assert.Equal(New Dictionary(Of String, String) From {{"copy", "true"}, {"scan", "true"}}, Properties(objAcl))
        ' The example's accounting service lets bob do all but scan.
        Dim objBob = Soap("Authenticate", "<user-info><account-id>bob</account-id><metadata><property sys-name=""password"">bob-pw</property></metadata></user-info><device-info><uuid>dev-1</uuid></device-info>")
        Assert.Equal("false", Properties(objBob.Item2("xml-doc-acl", Osa11))("scan"))

        ' alice with bob's password is refused. The fault's text carries the SecurityException
        ' message.
        Dim objWrong = Soap("Authenticate", "<user-info><account-id>alice</account-id><metadata><property sys-name=""password"">bob-pw</property></metadata></user-info><device-info><uuid>dev-1</uuid></device-info>")
        Assert.Equal(HttpStatusCode.InternalServerError, objWrong.Item1)
        Assert.Contains("System.Security.SecurityException: Exception.InvalidAccount: alice", objWrong.Item2.InnerText)
    End Sub

    <Fact>
    Public Sub AuthorizeReturnsTheAccountsLimitsWithinTheDevicesAllowance()
        Hello("dev-1")
        ' Builds an Authorize request for print job p-1, with the given account and job mode name.
        Dim fnAuthorize = Function(Account As String, JobMode As String) Soap("Authorize", "<mfp-job-id><JobId><job-type>PRINT</job-type><uid>p-1</uid></JobId></mfp-job-id>" &
            "<user-info><account-id>" & Account & "</account-id></user-info><device-info><uuid>dev-1</uuid></device-info><job-settings><job-mode sys-name=""" & JobMode & """/></job-settings>")
        ' Maps each returned limit's sys-name to its pages value.
        Dim fnLimits = Function(Answer As Tuple(Of HttpStatusCode, XmlElement)) Answer.Item2("xml-doc-limits", Osa11).ChildNodes.OfType(Of XmlElement).ToDictionary(Function(l) l.GetAttribute("sys-name"), Function(l) Properties(l)("pages"))
        ' alice may print 100 pages; the device's other limits stay as it sent them, and bob gets them all.
        Assert.Equal(New Dictionary(Of String, String) From {{"Copy", "1000"}, {"Print", "100"}}, fnLimits(fnAuthorize("alice", "PrintFile")))
        Assert.Equal(New Dictionary(Of String, String) From {{"Copy", "1000"}, {"Print", "1000"}}, fnLimits(fnAuthorize("bob", "PrintFile")))

        ' A job mode name the server does not know gives a 500 fault naming an invalid job mode.
        Dim objUnknown = fnAuthorize("alice", "Fax9")
        Assert.Equal(HttpStatusCode.InternalServerError, objUnknown.Item1)
        Assert.Contains("Exception.RES_InvalidJobMode", objUnknown.Item2.InnerText)
    End Sub

    <Fact>
    Public Sub GetUserInfoReturnsTheAccountsProperties()
        Dim objAlice = Soap("GetUserInfo", "<arg><user-info><account-id>alice</account-id></user-info></arg>")
        Dim objUser As XmlElement = objAlice.Item2("user-info", Osa11)
        Assert.Equal("alice", objUser("account-id", Osa11).InnerText)
        ' The account's metadata holds its login name, display name and email.
        Assert.Equal(New Dictionary(Of String, String) From {{"login-name", "alice"}, {"display-name", "Alice Archer"}, {"email-address", "alice@example.com"}}, Properties(objUser("metadata", Osa11)))
        ' An unknown account gets a response without a user-info element, so the lookup gives
        ' Nothing rather than a fault.
        Assert.Null(Soap("GetUserInfo", "<arg><user-info><account-id>carol</account-id></user-info></arg>").Item2("user-info", Osa11))
    End Sub

    <Fact>
    Public Sub EventDispatchesJobsAndLogoutToTheDeviceSessionAndJob()
        Hello("dev-ev")
        ' A new user's first request makes the session; the next gives it to the device.
        ScanPage("dev-ev", "ui-ev").Close()
        ScanPage("dev-ev", "ui-ev").Close()
        ' The job id carries the UI session id, which lets the events reach that session as well
        ' as the device.
        Dim strJob As String = "<mfp-job-id><JobId><job-type>SCAN</job-type><uid>scan-ev</uid><ui-session-id>ui-ev</ui-session-id></JobId></mfp-job-id>"
        For Each strDetails As String In {"DETAILS_ON_JOB_STARTED_TYPE", "DETAILS_ON_JOB_EXECUTE_TYPE"}
            ' The started and execute events use the same job and must both be accepted.
            Assert.Equal(HttpStatusCode.OK, EventOf("dev-ev", strDetails, strJob).Item1)
        Next
        ' The completed event wraps the job in scan results that name the delivered file.
        Assert.Equal(HttpStatusCode.OK, EventOf("dev-ev", "DETAILS_ON_JOB_COMPLETED_TYPE", "<job-results xsi:type=""JOB_RESULTS_SCAN_TYPE"">" & strJob &
            "<device-info><uuid>dev-ev</uuid></device-info><resources><delivery-info><file-info><property sys-name=""file-name"">scan-ev.pdf</property></file-info></delivery-info></resources></job-results>").Item1)
        Assert.Equal(HttpStatusCode.OK, EventOf("dev-ev", "DETAILS_ON_JOB_CLOSE_TYPE", strJob).Item1)
        Assert.Equal(HttpStatusCode.OK, EventOf("dev-ev", "DETAILS_ON_USER_LOGOUT_TYPE", "").Item1)

        ' These fragments make up the log lines. Each of the five events is logged once on the
        ' device and once on the session.
        Const Device As String = "on Torvalix.BusinessObjects.Device.OsaDevice (device-id=dev-ev, network-address=127.0.0.1, model=MX-C4170N, serial-number=75021843, ui-session-id=ui-ev)"
        Const Session As String = "on Torvalix.BusinessObjects.OsaSessionState (ui-session-id=ui-ev, device-id=dev-ev, remote-address=127.0.0.1)"
        Const Job As String = "Torvalix.BusinessObjects.Job.OsaScanJob (job-id=scan-ev, type=Scan, status="
        For Each strEvent As String In {"JobStarted", "JobExecuted", "JobCompleted", "JobClosed", "Logout"}
            Assert.Single(mobjExample.Logged(strEvent & " " & Device))
            Assert.Single(mobjExample.Logged(strEvent & " " & Session))
        Next
        ' The job's log line records its status after each step: Executed, Completed, then Closed.
        Assert.Single(mobjExample.Logged("Executed: " & Job & "Executed, device-id=dev-ev, ui-session-id=ui-ev)"))
        Assert.Single(mobjExample.Logged("Completed: " & Job & "Completed, device-id=dev-ev, ui-session-id=ui-ev)"))
        Assert.Single(mobjExample.Logged("Closed: " & Job & "Closed, device-id=dev-ev, ui-session-id=ui-ev)"))
        ' Each line ending in " for account alice" has the event args type as its fourth word from
        ' the end, since Reverse, Skip(3), First picks it. The expected array checks both the
        ' types and their order.
        Assert.Equal({"OsaJobStartEventArgs", "OsaJobEventArgs", "OsaJobCompleteEventArgs", "OsaJobEventArgs", "OsaLogoutEventArgs"}, mobjExample.Logged(" for account alice").Select(Function(l) l.Split(" "c).Reverse().Skip(3).First()))
        ' The example closes a session when its user logs out.
        Assert.Single(mobjExample.Logged("Closing Torvalix.BusinessObjects.OsaSessionState (ui-session-id=ui-ev"))
        ' A scan that completes for a job the app doesn't hold is answered as any event is.
        Assert.Equal(HttpStatusCode.OK, EventOf("dev-ev", "DETAILS_ON_SCAN_COMPLETED_TYPE", strJob.Replace("scan-ev", "scan-unknown") & "<page-number>1</page-number>").Item1)
    End Sub

    <Fact>
    Public Sub SessionModuleBindsARequestToItsDeviceAndSession()
        ' Hello registers dev-bind before the scan page is asked for it.
        Hello("dev-bind")
        ' The page body begins with the session and device it was bound to, then an LF.
        Assert.StartsWith("session ui-bind on device dev-bind" & vbLf, Text(ScanPage("dev-bind", "ui-bind")))
        ' A new UI session id is a new user at the device.
        Assert.StartsWith("session ui-bind2 on device dev-bind" & vbLf, Text(ScanPage("dev-bind", "ui-bind2")))
        ' The switch to a new UI session is logged once, naming both ids.
        Assert.Single(mobjExample.Logged("New UISessionID=ui-bind2 received is different from the current session (UISessionID=ui-bind)"))
        ' A browser's charsets with quality values don't keep the request from its session.
        Dim objCharsets As New NameValueCollection From {{"Accept-Charset", "utf-8;q=0.7, *;q=0.3"}}
        ' Quality values in Accept-Charset must not stop the page from binding to its session.
        Assert.StartsWith("session ui-bind3 on device dev-bind" & vbLf, Text(Request(TorvalixExampleFixture.Url & "scan.ashx?DeviceId=dev-bind&UISessionId=ui-bind3&AccountId=alice", Headers:=objCharsets)))
    End Sub

    <Fact>
    Public Sub ATimedOutSessionGoesToTheExpirePage()
        ' A stamp cookie sent for a session that does not exist counts as a timed-out session.
        Dim objResponse As HttpWebResponse = Request(TorvalixExampleFixture.Url & "scan.ashx?DeviceId=dev-1&UISessionId=ui-1", Headers:=New NameValueCollection From {{"Cookie", "OsaStamp=1"}})
        Assert.Equal(HttpStatusCode.Redirect, objResponse.StatusCode)
        Assert.Equal("Session Expired", objResponse.StatusDescription)
        ' The Location here is absolute and carries expirepage=1. The next line follows it.
        Assert.Equal(TorvalixExampleFixture.Url & "expired.htm?expirepage=1", objResponse.Headers("Location"))
        Assert.Equal(HttpStatusCode.OK, Request(objResponse.Headers("Location")).StatusCode)
    End Sub

    <Fact>
    Public Sub AnErrorIsStoredAndSentToTheErrorPage()
        ' A page that fails: the scan page, once the device's user has logged out and the session is closed.
        Hello("dev-err")
        ' Two loads create the session and then give it to the device, as in the event test.
        ScanPage("dev-err", "ui-err").Close()
        ScanPage("dev-err", "ui-err").Close()
        ' A logout event closes the session, even though it comes for bob while the page was
        ' opened for alice.
        Assert.Equal(HttpStatusCode.OK, EventOf("dev-err", "DETAILS_ON_USER_LOGOUT_TYPE", "", "bob").Item1)
        ' With no UISessionId the page fails. The error text goes into the error page's query,
        ' with + for spaces and %2c for the comma.
        Dim objResponse As HttpWebResponse = Request(TorvalixExampleFixture.Url & "scan.ashx?DeviceId=dev-err")
        Assert.Equal(HttpStatusCode.Redirect, objResponse.StatusCode)
        Assert.Equal("/osa/error.htm?OsaError=Open+this+page+from+a+device%2c+with+DeviceId+and+UISessionId.", objResponse.Headers("Location"))
        ' This Location is relative to the host, so the host is prefixed before following it.
        Assert.Equal(HttpStatusCode.OK, Request("http://127.0.0.1:8093" & objResponse.Headers("Location")).StatusCode)
    End Sub

    <Fact>
    Public Sub AScanJobForASessionIsDeliveredByTheConfiguredFtpTransferAsFarAsTheLicenceAllows()
        ' The device must be registered before its scan page can bind a session.
        Hello("dev-scan")
        ' The scan job made for the session delivers by FTP to the configured service's folder.
        Assert.Equal("session ui-scan on device dev-scan" & vbLf & "scans go by FtpScan to " & TorvalixExampleFixture.FtpRoot & vbLf, Text(ScanPage("dev-scan", "ui-scan")))
        ' What the device sends to that FTP server lands in that folder.
        Dim objUpload As FtpWebRequest = CType(WebRequest.Create("ftp://127.0.0.1/scan-1.pdf"), FtpWebRequest)
        ' The upload logs in as the FTP server's scanner user.
        objUpload.Method = WebRequestMethods.Ftp.UploadFile
        objUpload.Credentials = New NetworkCredential("scanner", "scan")
        Using objStream As Stream = objUpload.GetRequestStream()
            ' The 21 bytes are exactly the length of "%PDF-1.4 scanned page": 8, plus 8 for "
            ' scanned", plus 5 for " page".
            objStream.Write(Encoding.ASCII.GetBytes("%PDF-1.4 scanned page"), 0, 21)
        End Using
        ' Getting the response completes the upload. Closing it releases the connection.
        objUpload.GetResponse().Close()
        ' The file arrives under FtpRoot, the folder the scan service names.
        Assert.Equal("%PDF-1.4 scanned page", File.ReadAllText(Path.Combine(TorvalixExampleFixture.FtpRoot, "scan-1.pdf")))

        ' Creating and executing it needs the device, which is called with the OSA licence's key:
        ' there is no licence (OSA.NET.LIC), so the licence provider refuses and the error page tells.
        Dim objResponse As HttpWebResponse = ScanPage("dev-scan", "ui-scan", "POST")
        ' The POST fails because the licence file is missing, and redirects to the error page.
        Assert.Equal(HttpStatusCode.Redirect, objResponse.StatusCode)
        Assert.StartsWith("/osa/error.htm?OsaError=Could+not+find+file+", objResponse.Headers("Location"))
        ' The encoded message ends with the missing file's path: %2f is a slash, %22 the closing
        ' quote.
        Assert.EndsWith("%2fOSA.NET.LIC%22", objResponse.Headers("Location"))
    End Sub

    <Fact>
    Public Sub TorvalixDocumentOpensCopiesAndDeletesAFile()
        ' FtpRoot serves here only as a writable folder.
        Dim strFile As String = Path.Combine(TorvalixExampleFixture.FtpRoot, "document.tif")
        File.WriteAllText(strFile, "scanned")
        ' A file-backed document takes its name and extension from the path and reads its content
        ' through DocumentStream.
        Dim objDocument As New TorvalixDocument(strFile)
        Assert.Equal("document.tif", objDocument.DocumentName)
        Assert.Equal(".tif", objDocument.FileExt)
        Assert.Equal("scanned", New StreamReader(objDocument.DocumentStream).ReadToEnd())
        Dim objCopy As TorvalixDocument = CType(objDocument.Clone(), TorvalixDocument)
        ' The clone points at the same file path.
        Assert.Equal(strFile, objCopy.DocumentPath)
        ' Delete removes the file itself from disk.
        objDocument.Delete()
        Assert.False(File.Exists(strFile))

        ' A document of a stream is written to a file of its own when its path is asked for.
        Dim objStreamed As New TorvalixDocument(New MemoryStream(Encoding.ASCII.GetBytes("from a stream")))
        ' For a stream-backed document, asking for DocumentPath writes the stream to a file of its
        ' own and returns that path.
        Assert.Equal("from a stream", File.ReadAllText(objStreamed.DocumentPath))
        objStreamed.Delete()
        ' Delete removes that written file, and its path can still be read afterwards.
        Assert.False(File.Exists(objStreamed.DocumentPath))
    End Sub

    <Fact>
    Public Sub TheTransferServicesSectionReadsItsServices()
        ' Opening web.config as a mapped exe configuration reads the section outside ASP.NET.
        Dim objConfig As System.Configuration.Configuration = ConfigurationManager.OpenMappedExeConfiguration(New ExeConfigurationFileMap With {.ExeConfigFilename = Path.Combine(TorvalixExampleFixture.Example, "web.config")}, ConfigurationUserLevel.None)
        Dim objSection As OsaConfigurations = CType(objConfig.GetSection("osaConfigurations"), OsaConfigurations)
        ' The section holds a single transfer service, ftp.
        Assert.Equal(1, objSection.TransferServices.Count)
        Dim objService = objSection.TransferServices("ftp")
        ' The ftp service holds the host, user, password and path that the FTP fixture uses.
        Assert.Equal({"ftp", "127.0.0.1", "scanner", "scan", TorvalixExampleFixture.FtpRoot}, {objService.Id, objService.Host, objService.User, objService.Password, objService.Path})
        ' Looking the service up by position 0 and by id returns the same instance. ScanService is
        ' that instance too.
        Assert.Same(objService, objSection.TransferServices(0))
        Assert.Same(objService, objSection.ScanService)
        ' The scan method is identified as "FTP".
        Assert.Equal("FTP", objSection.ScanMethod.Id)
        ' Each device's and session's copy has services of its own.
        Dim objCopy As OsaConfigurations = CType(objSection.Clone(), OsaConfigurations)
        ' The copy holds new service instances with the same values.
        Assert.NotSame(objService, objCopy.ScanService)
        Assert.Equal(TorvalixExampleFixture.FtpRoot, objCopy.TransferServices("ftp").Path)
    End Sub
End Class

''' <summary>
''' OsaConverter's mappings of the OSA 1.1 wire types.
''' </summary>
Public Class OsaConverterTests

    ''' <summary>
    ''' The brackets are needed because Property is a VB keyword. The helper builds one wire
    ''' property.
    ''' </summary>
    Private Shared Function [Property](Name As String, Value As String) As PROPERTY_SET_TYPE
        Return New PROPERTY_SET_TYPE With {.sysname = Name, .Value = Value}
    End Function

    <Fact>
    Public Sub AclAndLimitsMapBothWays()
        ' An ACL built from the wire type is indexed by property name to get its value text.
        Dim objAcl As OsaAcl = OsaConverter.CreateAcl(New ACL_DOC_TYPE With {.accountid = "alice", .property = {[Property]("copy", "true"), [Property]("scan", "false")}})
        Assert.Equal({"alice", "true", "false"}, {objAcl.AccountID, objAcl("copy"), objAcl("scan")})
        ' Converting back keeps the account and the properties in their original order.
        Dim objDoc As ACL_DOC_TYPE = OsaConverter.GetMfpAclType(objAcl)
        Assert.Equal("alice", objDoc.accountid)
        Assert.Equal({"copy=true", "scan=false"}, objDoc.property.Select(Function(p) p.sysname & "=" & p.Value))
        ' Nothing in gives Nothing out, not an exception.
        Assert.Null(OsaConverter.CreateAcl(Nothing))

        ' A feature the part does not know is left out.
        Dim objAllowance As OsaAllowance = OsaConverter.CreateAllowance({
            New LIMITS_TYPE With {.sysname = "Scanner", .property = {[Property]("pages", "500")}},
            New LIMITS_TYPE With {.sysname = "Teleport", .property = {[Property]("pages", "1")}}})
        ' Teleport is not a known feature name, so only Scanner remains.
        Assert.Equal(1, objAllowance.LimitsFeatures.Count)
        Assert.Equal("500", objAllowance.LimitsFeatures(FeatureLimitsNameEnum.Scanner).Limits("pages"))
        ' Indexing a feature absent from the allowance throws ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() objAllowance.LimitsFeatures(FeatureLimitsNameEnum.Copy))
        ' Converting back yields only the Scanner limits, with their single pages property.
        Dim arrLimits() As LIMITS_TYPE = OsaConverter.GetMfpLimitsType(objAllowance)
        Assert.Equal("Scanner", arrLimits.Single().sysname)
        Assert.Equal("pages=500", arrLimits.Single().property.Select(Function(p) p.sysname & "=" & p.Value).Single())

        ' Job mode names match regardless of case, so "printfile" gives PrintFile. An unknown name
        ' such as "Fax9" gives 0.
        Assert.Equal(JobModeEnum.PrintFile, OsaConverter.GetOsaJobSettings(New JOBSETTINGS_TYPE With {.jobmode = New JOB_MODE_TYPE With {.sysname = "printfile"}}).JobMode)
        Assert.Equal(0, CInt(OsaConverter.GetOsaJobSettings(New JOBSETTINGS_TYPE With {.jobmode = New JOB_MODE_TYPE With {.sysname = "Fax9"}}).JobMode))
    End Sub

    <Fact>
    Public Sub SettableElementsBecomeMetadataAndGoBackAsSettings()
        ' A description of job settings: two properties with allowed values, and a nested
        ' delivery-info with a file name.
        Dim objDsc As New XML_DOC_DSC_TYPE With {.complex = {New COMPLEX_DSC_TYPE With {
            .sysname = "job-settings",
            .property = {
                New PROPERTY_DSC_TYPE With {.sysname = "file-format", .value = "PDF", .allowedValueList = {"PDF", "TIFF"}},
                New PROPERTY_DSC_TYPE With {.sysname = "next-scan-dialog", .value = "false", .allowedValueList = {"false", "true"}}},
            .complex = {New COMPLEX_DSC_TYPE With {.sysname = "delivery-info", .property = {New PROPERTY_DSC_TYPE With {.sysname = "file-name", .value = "scan.pdf"}}}}}}}
        ' CreateMetadata returns a list whose first item is the job-settings collection. A
        ' collection indexed by name returns a list, whose first entry is taken.
        Dim objSettings As MetadataCollection = CType(OsaConverter.CreateMetadata(objDsc)(0), MetadataCollection)
        Dim objFormat As MetadataStringChoice = CType(objSettings("file-format")(0), MetadataStringChoice)
        Assert.Equal("PDF", objFormat.Value)
        ' A value outside the allowed list throws ArgumentOutOfRangeException. An allowed value is
        ' then set.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() objFormat.StringValue = "JPEG")
        objFormat.StringValue = "TIFF"
        CType(objSettings("next-scan-dialog")(0), MetadataBool).Value = True
        Assert.Equal("scan.pdf", CType(CType(objSettings("delivery-info")(0), MetadataCollection)("file-name")(0), MetadataString).StringValue)
        ' Asking for a name the collection lacks and taking its first entry throws
        ' ArgumentOutOfRangeException.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() objSettings("special-mode")(0))

        ' The settings are wrapped in a root collection so that GetMfpXmlDocSetType turns them
        ' into one complex set.
        Dim objRoot As New MetadataCollection("xml-doc-dsc")
        objRoot.Add(objSettings)
        Dim objSet As COMPLEX_SET_TYPE = OsaConverter.GetMfpXmlDocSetType(objRoot).complex.Single()
        Assert.Equal("job-settings", objSet.sysname)
        ' The changed values go back in their declared order, and the nested file name is kept.
        Assert.Equal({"file-format=TIFF", "next-scan-dialog=true"}, objSet.property.Select(Function(p) p.sysname & "=" & p.Value))
        Assert.Equal("file-name=scan.pdf", objSet.complex.Single().property.Select(Function(p) p.sysname & "=" & p.Value).Single())
    End Sub

    <Fact>
    Public Sub UsersJobsErrorsAndHelloDataMap()
        Dim objXml As New XmlDocument
        ' The password is carried as a raw property element inside the opaque metadata.
        Dim objPassword As XmlElement = objXml.CreateElement("property")
        objPassword.SetAttribute("sys-name", "password")
        objPassword.InnerText = "alice-pw"
        ' CreateUserInfo reads the sys-name property into Properties.
        Dim objUser As OsaCredentials = OsaConverter.CreateUserInfo(New CREDENTIALS_TYPE With {.accountid = "alice", .metadata = New OPAQUE_DATA_TYPE With {.Any = {objPassword}}})
        Assert.Equal({"alice", "alice-pw"}, {objUser.AccountId, objUser.Properties("password")})
        ' Converting back returns the very same element instance in the metadata.
        Assert.Same(objPassword, OsaConverter.GetMfpCredentialsType(objUser).metadata.Any.Single())
        ' The base credentials type, which has no metadata, still yields the account id.
        Assert.Equal("bob", OsaConverter.CreateUserInfo(New CREDENTIALS_BASE_TYPE With {.accountid = "bob"}).AccountId)

        ' A SCAN job id becomes an OsaScanJob with its uid as JobId and Scan as JobType.
        Dim objJob As OsaJob = OsaConverter.CreateJobInfo(New OSA_JOB_ID_TYPE With {.jobtype = E_MFP_JOB_TYPE.SCAN, .uid = "7", .UISessionId = "ui-1"})
        Assert.IsType(Of OsaScanJob)(objJob)
        Assert.Equal({"7", "Scan"}, {objJob.JobId, objJob.JobType.ToString()})
        ' A plain string argument gives Nothing, not a job.
        Assert.Null(OsaConverter.CreateJobInfo("a session id"))
        ' The conversion also runs the other way, from the job enum to the wire type.
        Assert.Equal(E_MFP_JOB_TYPE.DOCFILING, OsaConverter.GetMfpJobType(MfpJobEnum.DocFiling))

        ' The error keeps its severity, code and description. ToString lists each sub-error
        ' indented by two tabs, as "code: description".
        Dim objError As OsaError = OsaConverter.CreateOsaError(New ERROR_TYPE With {.severity = E_OSA_ERROR_SEVERITY_TYPE.WARNING, .code = E_OSA_ERROR_MAINCODE_TYPE.JOB_ERROR, .description = "paper jam",
            .suberrorList = {New SUB_ERROR_TYPE With {.code = E_OSA_ERROR_SUBCODE_TYPE.NOT_SUPPORTED, .description = "tray 2"}}})
        Assert.Equal({"Warning", "JobError", "paper jam"}, {objError.Severity.ToString(), objError.Code.ToString(), objError.Description})
        Assert.Contains(vbTab & vbTab & "NotSupported: tray 2", objError.ToString())
        Assert.Equal("ftp://scanner@127.0.0.1:2121/scans", OsaConverter.ToString(New OsaFTPAccessPoint With {.Address = "127.0.0.1:2121", .UserName = "scanner", .Password = "scan", .DestPath = "/scans"}))

        ' The first three arguments are Nothing. The application, web service and counter arrays
        ' become lookups keyed by sys-name.
        Dim objHello = OsaConverter.CreateOsaHelloEventArgs(Nothing, Nothing, Nothing, {New OSA_REG_APPLICATION_TYPE With {.sysname = "app", .Value = "http://127.0.0.1/osa/scan.ashx"}},
            {New MFP_WEBSERVICE_TYPE With {.sysname = "MFPCoreWS", .Value = "http://127.0.0.1/MfpWebServices/MFPCoreWS.asmx"}}, {New COUNTER_TYPE With {.sysname = "total", .Value = "12345"}}, Torvalix.BusinessObjects.Device.HelloReason.DeviceRestart)
        Assert.Equal({"http://127.0.0.1/osa/scan.ashx", "http://127.0.0.1/MfpWebServices/MFPCoreWS.asmx", "12345"}, {objHello.Applications("app"), objHello.WebServices("MFPCoreWS"), objHello.Counters("total")})
    End Sub
End Class
