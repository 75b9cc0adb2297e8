Imports System.Net
Imports System.Text
Imports RenlaNia.MICASAgent.Lib
Imports RenlaNia.MICASAgent.Lib.Data
Imports RenlaNia.MICASAgent.Lib.OSA45

''' <summary>
''' The OSA accounting service as the agent serves it, with what it reaches out to: slapd started for
''' the run from tests/ldap (users alice and bob, a binding user), the stand-in printer with its web
''' API on 8091, the settings that point the service at them (deploy/settings.config), the apps that
''' gate it enabled in the Apps table, and the authority and limit groups the directory names.
''' </summary>
Public NotInheritable Class EventServiceFixture
    Implements IDisposable

    ''' <summary>
    ''' Directory suffix of every user DN the tests build. The settings written by WriteSettings use
    ''' the same value as ldap-search-root, so lookups and the DNs sent as LoginName agree.
    ''' </summary>
    Public Const People As String = "ou=people,dc=micas,dc=test"
    ''' <summary>
    ''' Alice's full DN. The walk_up, remote and LDAP-result calls send this whole DN as LoginName,
    ''' not a bare uid.
    ''' </summary>
    Public Shared ReadOnly Alice As String = "uid=alice," & People
    ''' <summary>
    ''' The printer fixture's web API listens on 8091. This is the port DeviceClient announces in
    ''' X-WA-Port and the port the hello test reads the printer's received requests from.
    ''' </summary>
    Public ReadOnly Printer As New StandInPrinterFixture("--webapi-port 8091")
    ''' <summary>
    ''' Created in the constructor only after the settings file is written, because the agent reads
    ''' its settings when it starts. Tests that need changed settings stop and start this same
    ''' instance.
    ''' </summary>
    Public Agent As AgentFixture
    ''' <summary>
    ''' First 8 hex characters of a fresh GUID. They suffix the model name, serial number, session
    ''' id and job ids, so this run's device and job-log rows can be told apart from rows left in
    ''' the database by earlier runs; for example, Tag "3f2a9c1b" gives model "MX-3f2a9c1b" and
    ''' serial "S3f2a9c1b".
    ''' </summary>
    Public ReadOnly Tag As String = Guid.NewGuid().ToString("N").Substring(0, 8)
    ''' <summary>
    ''' Data directory handed to slapd.sh. The name is unique per fixture, so a run never starts on
    ''' another run's directory data.
    ''' </summary>
    Private ReadOnly mstrLdap As String = Path.Combine(Path.GetTempPath(), "micas-slapd-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The agent's settings file. WriteSettings overwrites it and Dispose restores it.
    ''' </summary>
    Private ReadOnly mstrSettings As String = Path.Combine(AgentFixture.Root, "settings.config")
    ''' <summary>
    ''' The file's content before the fixture touched it, or Nothing when there was no file. Dispose
    ''' uses Nothing to choose between deleting and restoring.
    ''' </summary>
    Private ReadOnly mstrSaved As String
    ' The SOAP client's System.Web hands a domain's configuration over to web.config, which has no
    ' connection string for the tests' own database calls: the client runs in a domain of its own.
    Private ReadOnly mobjDevicesDomain As AppDomain = AppDomain.CreateDomain("devices", Nothing, AppDomain.CurrentDomain.SetupInformation)

    ''' <summary>
    ''' The order matters. slapd starts first and throws before anything else is changed if it
    ''' fails. The old settings are saved before WriteSettings overwrites them, and the agent starts
    ''' next so it reads the new settings. The database rows are written last because the agent's
    ''' start brings the schema up to date.
    ''' </summary>
    Public Sub New()
        Slapd("start")
        ' Must run before WriteSettings, or the original content would be lost.
        mstrSaved = If(File.Exists(mstrSettings), File.ReadAllText(mstrSettings), Nothing)
        WriteSettings()
        ' The agent first: its start brings the database to the scripts' version.
        Agent = New AgentFixture
        ' Both apps are saved as Enabled on every run, whatever state an earlier run left them in.
        ' Dispose saves them as Disabled.
        Using objProvider As New SqlCeProvider
            For Each strApp As String In {"ExternalAuthority", "JobCounter"}
                objProvider.SaveApp(New Apps With {.AppName = strApp, .FriendlyName = strApp, .Status = Apps.AgentAppStatus.Enabled})
            Next
            ' The authority group is created only when no row of that name exists, so repeated
            ' runs reuse the same row.
            If objProvider.GetAuthorityGroup("Office Staff", False) Is Nothing Then objProvider.SaveAuthorityGroup(New AuthorityGroup With {.Name = "Office Staff"})
            ' The limit group is reused if it exists, but in both cases its monochrome copy limit
            ' is set back to 10 and saved. A previous run's decrements therefore don't carry over,
            ' and the job test can expect exactly 10 - 3 = 7.
            Dim objLimits As LimitGroup = If(objProvider.GetLimitGroup("Small Limits", True), New LimitGroup With {.Name = "Small Limits"})
            objLimits.LimitList(Limit.CreateKey("COPY", "ColorMode", "Monochrome")).Value = 10
            objProvider.SaveLimitGroup(objLimits)
        End Using
    End Sub

    ''' <summary>deploy/settings.config: the directory on slapd, and the settings given as key, value, ...</summary>
    Public Sub WriteSettings(ParamArray Settings() As String)
        ' The fixed directory pairs and the caller's pairs are flattened into one sequence. Even
        ' positions emit the opening of an add element with its key, and odd positions emit the
        ' value and the close. For example, extra pairs ("use-jumpcloud", "True") land at
        ' positions 12 and 13 and become one add element. Callers must pass whole key/value pairs,
        ' and a call with no arguments leaves only the directory settings.
        File.WriteAllText(mstrSettings, "<appSettings>" & String.Concat({"ldap-server", "127.0.0.1", "ldap-search-root", People, "ldap-binding-user", "cn=reader,dc=micas,dc=test",
            "ldap-binding-password", "reader-pw", "attribute-accountname", "seeAlso", "attribute-limitgroup", "departmentNumber"}.Concat(Settings).
            Select(Function(v, i) If(i Mod 2 = 0, "<add key=""" & v & """ value=""", v & """ />"))) & "</appSettings>")
    End Sub

    Private Sub Slapd(Command As String)
        ' Runs tests/ldap/slapd.sh through bash, with the path taken three levels up from the test
        ' binaries, then the command, then the quoted data directory. UseShellExecute is off so
        ' bash is started directly.
        Dim objRun As Process = Process.Start(New ProcessStartInfo("bash", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "ldap", "slapd.sh") & """ " & Command & " """ & mstrLdap & """") With {.UseShellExecute = False})
        objRun.WaitForExit()
        ' Only a failed start throws. A failed stop is ignored so that Dispose can go on cleaning
        ' up.
        If objRun.ExitCode <> 0 AndAlso Command = "start" Then Throw New InvalidOperationException("slapd did not start")
    End Sub

    ''' <summary>The device's side: the library's own OSA 2.1 client, sending the web API port as a device does.</summary>
    Public Function Device() As DeviceClient
        ' Creates the client inside the separate devices domain, so its SOAP stack reads that
        ' domain's configuration. A new client is made on each call, and its headers belong to
        ' that one object.
        Dim objClient As DeviceClient = CType(mobjDevicesDomain.CreateInstanceAndUnwrap(GetType(DeviceClient).Assembly.FullName, GetType(DeviceClient).FullName), DeviceClient)
        ' Every client talks to the agent's EventService.asmx on 8080. The hello test expects the
        ' service to hand this same URL back for the EVENT operation.
        objClient.Url = "http://127.0.0.1:8080/EventService.asmx"
        Return objClient
    End Function

    ''' <summary>
    ''' Model name and serial number come from Tag, and together with the vendor "Sharp" they are
    ''' the key under which the tests find the device and its job log. Each call builds a new object
    ''' with identical values.
    ''' </summary>
    Public Function Info() As DEVICE_INFO_TYPE
        Return New DEVICE_INFO_TYPE With {.modelname = "MX-" & Tag, .serialnumber = "S" & Tag, .network_address = "127.0.0.1", .mac_address = "00:11:22:33:66:01", .location = "Hall", .name = "Hall MFP"}
    End Function

    ''' <summary>
    ''' Agent.Dispose sits in a Try so the Finally block still restores settings, disables the apps,
    ''' stops slapd, unloads the client domain and disposes the printer if it throws. The apps are
    ''' disabled only after the agent has stopped.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Agent.Dispose()
        Finally
            If mstrSaved Is Nothing Then File.Delete(mstrSettings) Else File.WriteAllText(mstrSettings, mstrSaved)
            Using objProvider As New SqlCeProvider
                For Each strApp As String In {"ExternalAuthority", "JobCounter"}
                    objProvider.SaveApp(New Apps With {.AppName = strApp, .FriendlyName = strApp, .Status = Apps.AgentAppStatus.Disabled})
                Next
            End Using
            Slapd("stop")
            ' Unloading the domain also ends every DeviceClient that Device created in it.
            AppDomain.Unload(mobjDevicesDomain)
            Printer.Dispose()
        End Try
    End Sub
End Class

Public Class DeviceClient
    Inherits AccountingAppWS

    ''' <summary>
    ''' Adds "8091;" as X-WA-Port to every request this client sends. The hello test checks that the
    ''' service then calls back the printer fixture on that port.
    ''' </summary>
    Protected Overrides Function GetWebRequest(uri As Uri) As WebRequest
        Dim objRequest As WebRequest = MyBase.GetWebRequest(uri)
        objRequest.Headers("X-WA-Port") = "8091;"
        Return objRequest
    End Function

    ''' <summary>The headers are set and read here, in the client's domain: they don't cross domains.</summary>
    Public Sub StartSession(SessionID As String)
        ' Only Hello calls this, just before ActHello, so that call carries the session id in its
        ' header.
        HeaderActHello = New HEADER_ACTHELLO_TYPE With {.sessionId = SessionID}
    End Sub

    Public Function Vkey() As String
        ' Reads the vkey from the ActHello reply header kept on this client object. It only makes
        ' sense after Hello has run on the same client, which is why the hello test passes its own
        ' client in.
        Return HeaderActHelloRes.vkey
    End Function
End Class

''' <summary>EventService.asmx's web methods, called as a device calls them.</summary>
Public Class EventServiceTests
    Implements IClassFixture(Of EventServiceFixture)

    ''' <summary>
    ''' xUnit gives every test in this class the same fixture instance. slapd, the agent, the
    ''' printer, the database rows and the limit counters are therefore shared, and some tests
    ''' change them by restarting the agent or decrementing limits.
    ''' </summary>
    Private ReadOnly mobjFixture As EventServiceFixture

    Public Sub New(Fixture As EventServiceFixture)
        mobjFixture = Fixture
    End Sub

    Private Shared Function Prop(Name As String, Value As String) As PROPERTY_TYPE
        Return New PROPERTY_TYPE With {.sysname = Name, .Value = Value}
    End Function

    ''' <summary>
    ''' Single throws when the name is missing or appears more than once, so each lookup also
    ''' asserts that the property occurs exactly once.
    ''' </summary>
    Private Shared Function Value(Properties As PROPERTY_TYPE(), Name As String) As String
        Return Properties.Single(Function(p) p.sysname = Name).Value
    End Function

    ''' <summary>ActHello as a device sends it at start: its lists (copy, limited in monochrome) and the operations it asks for.</summary>
    Private Function Hello(Optional Client As DeviceClient = Nothing) As COMPLEX_TYPE()
        ' Uses the caller's client if one is given, otherwise a new one. Only a caller that keeps
        ' its own client can read Vkey afterwards.
        Dim objClient As DeviceClient = If(Client, mobjFixture.Device())
        objClient.StartSession("session-" & mobjFixture.Tag & "-0123456789abcdef")
        ' The ACL the device sends: everything allowed by default, and COPY with its COLOR
        ' sub-feature allowed. The walk-up test expects COPY as the first feature of the ACL it
        ' gets back.
        Dim objAcl As New ACL_TYPE With {.custom = New ACL_CUSTOM_TYPE With {.default = "allow", .mfpFeature = {New ACL_MFP_FEATURE_TYPE With {.sysname = "COPY",
            .subFeature = {New ACL_SUB_FEATURE_TYPE With {.sysname = "COLOR", .allow = True, .allowSpecified = True}}}}}}
        ' The device's own LCL gives monochrome copy a limit of "0". The tests expect
        ' authentication to answer with the user's limit group value (10, or what is left of it)
        ' rather than this figure.
        Dim objLcl As New LCL_TYPE With {.custom = New LCL_CUSTOM_TYPE With {.default = "no_limit", .limits = {New LIMITS_TYPE With {.sysname = "COPY",
            .property = {New LIMITS_PROPERTY_TYPE With {.sysname = "ColorMode", .limit = {New LIMIT_TYPE With {.sysname = "Monochrome", .Value = "0"}}}}}}}}
        ' Asks for the EVENT url and for the JOBRESULTS url and reqType. The hello test checks the
        ' answers to exactly these.
        Dim arrOperations() As COMPLEX_DSC_TYPE = {New COMPLEX_DSC_TYPE With {.sysname = "EVENT", .property = {New PROPERTY_DSC_TYPE With {.sysname = "url"}}},
                                                   New COMPLEX_DSC_TYPE With {.sysname = "JOBRESULTS", .property = {New PROPERTY_DSC_TYPE With {.sysname = "url"}, New PROPERTY_DSC_TYPE With {.sysname = "reqType"}}}}
        Dim arrSet() As AUTH_EXTENSION_TYPE = Nothing
        ' Every call in these tests sends the same three version strings, "1", "1.0" and "2.1".
        ' arrSet receives the ByRef output, which no test reads.
        Return objClient.ActHello(mobjFixture.Info(), objAcl, objLcl, Nothing, arrOperations, Nothing, "1", "1.0", "2.1", arrSet)
    End Function

    ''' <summary>
    ''' Sends one authentication from a fresh client and packs the ByRef outputs into a tuple. Item1
    ''' is the result, Item2 the user info, Item3 the ACL, Item4 the LCL and Item5 the screen.
    ''' </summary>
    Private Function Authenticate(Method As String, ParamArray Metadata() As PROPERTY_TYPE) As Tuple(Of Boolean, USER_INFO_CACHE_TYPE, ACL_ABSTRACT_TYPE, LCL_ABSTRACT_TYPE, SCREEN_ABSTRACT_TYPE)
        Dim objUser As USER_INFO_CACHE_TYPE = Nothing
        Dim objAcl As ACL_ABSTRACT_TYPE = Nothing
        Dim objLcl As LCL_ABSTRACT_TYPE = Nothing
        Dim objScreen As SCREEN_ABSTRACT_TYPE = Nothing
        Dim blnResult As Boolean = mobjFixture.Device().ActAuthenticate(mobjFixture.Info(), New AUTH_USER_INFO_TYPE With {.authType = Method, .metadata = Metadata}, "1", "1.0", "2.1", objUser, objAcl, objLcl, objScreen)
        Return Tuple.Create(blnResult, objUser, objAcl, objLcl, objScreen)
    End Function

    Private Shared Function CopyLimit(Lcl As LCL_ABSTRACT_TYPE) As String
        ' Casts to the custom LCL set, picks the single COPY entry and reads the first limit of
        ' its first property, the monochrome copy value. This throws if the cast fails or if COPY
        ' is missing or repeated.
        Return CType(Lcl, LCL_CUSTOM_SET_TYPE).custom.limits.Single(Function(l) l.sysname = "COPY").property(0).limit(0).Value
    End Function

    <Fact>
    Public Sub HelloRegistersTheDeviceCachesItsListsAndAsksItForJobResults()
        Dim objClient As DeviceClient = mobjFixture.Device()
        Dim arrOperations() As COMPLEX_TYPE = Hello(objClient)
        Assert.False(String.IsNullOrEmpty(objClient.Vkey()))
        Assert.Equal("http://127.0.0.1:8080/EventService.asmx", Value(arrOperations.Single(Function(o) o.sysname = "EVENT").property, "url"))
        Assert.Contains(arrOperations, Function(o) o.sysname = "JOBRESULTS" AndAlso o.property.Any(Function(p) p.sysname = "reqType" AndAlso p.Value = "undelivered"))

        ' Finds the registered device by vendor "Sharp" plus the model and serial from Info, and
        ' expects the stored address to equal Info's network_address.
        Dim objDevice As MfpDevice = New SqlCeProvider().GetMfpDevice("Sharp", "MX-" & mobjFixture.Tag, "S" & mobjFixture.Tag)
        Assert.Equal("127.0.0.1", objDevice.NetworkAddress)
        For Each strList As String In {"ACL", "LCL"}
            ' The cached lists are files named by the device's ID and the list name under EACache;
            ' a device with ID 5 would have "5 ACL.xml" and "5 LCL.xml".
            Assert.True(File.Exists(Path.Combine(DatabaseUtilities.GetDataDirectory(), "EACache", objDevice.ID & " " & strList & ".xml")), strList)
        Next
        ' The printer fixture's log of the requests it received, which here includes the service's
        ' request for job results.
        Dim strAsked As String = AgentTests.Text(AgentTests.Request("http://127.0.0.1:8091/standin/requests"))
        Assert.Contains("reqType=undelivered&url=http://127.0.0.1:8080/EventService.asmx", strAsked)
    End Sub

    <Fact>
    Public Sub AuthenticateLooksUsersUpInTheDirectoryForEachMethod()
        ' Each test sends Hello before anything else, so none of them depends on another test
        ' having registered the device first.
        Hello()
        ' Walk-up: the user's own bind. The directory names alice's groups.
        Dim objAlice = Authenticate("walk_up", Prop("LoginName", EventServiceFixture.Alice), Prop("Password", "alice-pw"))
        Assert.True(objAlice.Item1)
        Assert.Equal("Alice Archer", Value(objAlice.Item2.metadata, "DisplayName"))
        Assert.Equal("alice@micas.test", Value(objAlice.Item2.metadata, "EMailAddress"))
        Assert.Equal("COPY", CType(objAlice.Item3, ACL_CUSTOM_SET_TYPE).custom.mfpFeature(0).sysname)
        ' The expected limit is read from the database rather than written as 10, because the job
        ' test may already have lowered it in this shared fixture.
        Assert.Equal(New SqlCeProvider().GetLimitGroup("Small Limits", True).LimitList(Limit.CreateKey("COPY", "ColorMode", "Monochrome")).Value.ToString(), CopyLimit(objAlice.Item4))
        Assert.Equal("SYSTEM_DEFAULT", CType(objAlice.Item5, SCREEN_MFP_TYPE).mainmode)
        ' accountId holds the agent's integer user ID. The stored user must carry the groups the
        ' directory names for alice, which the fixture created.
        Dim objUser As Models.User = New SqlCeProvider().GetUser(Integer.Parse(objAlice.Item2.accountId))
        Assert.Equal("Small Limits", objUser.LimitGroup)
        Assert.Equal("Office Staff", objUser.AuthorityGroup)

        ' A wrong password and an unknown DN both make the walk-up bind fail.
        Assert.False(Authenticate("walk_up", Prop("LoginName", EventServiceFixture.Alice), Prop("Password", "wrong")).Item1)
        Assert.False(Authenticate("walk_up", Prop("LoginName", "uid=nobody," & EventServiceFixture.People), Prop("Password", "x")).Item1)

        ' Remote: the binding user looks the name up; card: the pager attribute holds the card.
        Assert.Equal("Alice Archer", Value(Authenticate("remote", Prop("LoginName", EventServiceFixture.Alice)).Item2.metadata, "DisplayName"))
        ' CardValue is the base64 of the card's UTF-8 text. "CARD-1002" must resolve to bob.
        Dim objCard = Authenticate("card_hid", Prop("CardValue", Convert.ToBase64String(Encoding.UTF8.GetBytes("CARD-1002"))))
        Assert.Equal("Bob Baker", Value(objCard.Item2.metadata, "DisplayName"))
        ' A card that no directory entry holds is refused.
        Assert.False(Authenticate("card_hid", Prop("CardValue", Convert.ToBase64String(Encoding.UTF8.GetBytes("CARD-9999")))).Item1)
    End Sub

    <Fact>
    Public Sub LdapAuthResultGivesTheDirectorysUser()
        Hello()
        Dim objUser As USER_INFO_CACHE_TYPE = Nothing
        Dim objAcl As ACL_ABSTRACT_TYPE = Nothing
        Dim objLcl As LCL_ABSTRACT_TYPE = Nothing
        Dim objScreen As SCREEN_ABSTRACT_TYPE = Nothing
        ' Here the device reports its own authentication result ("1"), and the service fills in
        ' the user, lists and limit from the directory for the LoginName DN.
        Assert.True(mobjFixture.Device().ActLDAPAuthResult(mobjFixture.Info(), New AUTH_USER_INFO_LDAP_TYPE With {.authType = "remote", .authResult = "1",
            .metadata = {Prop("LoginName", EventServiceFixture.Alice)}}, "1", "1.0", "2.1", objUser, objAcl, objLcl, objScreen))
        Assert.Equal("Alice Archer", Value(objUser.metadata, "DisplayName"))
        Assert.Equal(New SqlCeProvider().GetLimitGroup("Small Limits", True).LimitList(Limit.CreateKey("COPY", "ColorMode", "Monochrome")).Value.ToString(), CopyLimit(objLcl))
    End Sub

    <Fact>
    Public Sub JobsAreLoggedAndDecrementTheUsersLimitsWhichAuthorizeThenHandsOut()
        Hello()
        ' The account id comes from a real remote login of alice, so the job events below refer to
        ' a user the agent knows.
        Dim strAccount As String = Authenticate("remote", Prop("LoginName", EventServiceFixture.Alice)).Item2.accountId
        Dim objUser As New USER_INFO_TYPE With {.accountId = strAccount, .metadata = {Prop("LoginName", "alice"), Prop("DisplayName", "Alice Archer")}}
        ' The job id is "JB" plus Tag. The job log stores it without the "JB", so the final
        ' assertion looks for JobID equal to Tag alone.
        Dim strJob As String = "JB" & mobjFixture.Tag
        mobjFixture.Device().ActEvent(mobjFixture.Info(), New DETAILS_ON_JOB_STARTED_TYPE With {.jobResults = New JOB_RESULTS_STARTED_TYPE With {.jobId = strJob, .jobMode = "copy",
            .timestamp = New TDSTAMP_TYPE With {.mark = E_TDSTAMP_MARK_TYPE.JobStart, .Value = Now}, .userInfo = objUser, .properties = {Prop("JobLogId", "1")}}}, "1", "1.0", "2.1")
        ' The completed job reports 3 monochrome copy pages under LimitCategory "copy". This is
        ' what takes the Small Limits monochrome copy counter down.
        mobjFixture.Device().ActEvent(mobjFixture.Info(), New DETAILS_ON_JOB_COMPLETED_TYPE With {.jobResults = New JOB_RESULTS_PRINT_COMPLETED_TYPE With {.jobId = strJob, .jobMode = "copy",
            .timestamp = {New TDSTAMP_TYPE With {.mark = E_TDSTAMP_MARK_TYPE.JobStart, .Value = Now.AddMinutes(-1)}, New TDSTAMP_TYPE With {.mark = E_TDSTAMP_MARK_TYPE.JobEnd, .Value = Now}},
            .userInfo = objUser, .properties = {Prop("JobLogId", "1"), Prop("LimitCategory", "copy")},
            .resources = New RESOURCE_LIST_PRINT_COMPLETED_TYPE With {.pageCounts = {New PAGE_COUNT_TYPE With {.count = "3", .property = {Prop("ColorMode", "monochrome")}}}}}}, "1", "1.0", "2.1")

        ' 10, as set by the fixture, minus the 3 pages reported above gives 7.
        Assert.Equal(7, New SqlCeProvider().GetLimitGroup("Small Limits", True).LimitList(Limit.CreateKey("COPY", "ColorMode", "Monochrome")).Value)
        ' ActAuthorize for the same job hands out the already decremented limit as its LCL.
        Assert.Equal("7", CopyLimit(mobjFixture.Device().ActAuthorize(mobjFixture.Info(), strJob, "copy", objUser, "1", "1.0", "2.1")))
        Assert.Contains(New SqlCeProvider().ListJobLog("Sharp", "MX-" & mobjFixture.Tag, "S" & mobjFixture.Tag, False).Values, Function(j) j.JobID = mobjFixture.Tag AndAlso j.LoginName = "alice")
    End Sub

    <Fact>
    Public Sub NotifiedJobResultsAreLoggedAndAliveAnswersTheOperations()
        Hello()
        ' The job comes from bob under account "0". The log entry is matched by LoginName only.
        Dim objUser As New USER_INFO_TYPE With {.accountId = "0", .metadata = {Prop("LoginName", "bob")}}
        Dim objScreen As SCREEN_APP_TYPE = Nothing
        ' Only the JOBRESULTS interval is asked for, and the answer must hold exactly one
        ' operation with interval "1".
        Dim arrOperations() As COMPLEX_DSC_TYPE = {New COMPLEX_DSC_TYPE With {.sysname = "JOBRESULTS", .property = {New PROPERTY_DSC_TYPE With {.sysname = "interval"}}}}
        ' One print job with 4 full-colour and 2 monochrome pages. Its id "JB9" plus Tag is
        ' expected in the log as "9" plus Tag, with ColorCount 4 and MonoCount 2.
        Dim arrAnswer() As COMPLEX_TYPE = mobjFixture.Device().ActNotifyJobResults(mobjFixture.Info(), arrOperations, {New JOB_RESULTS_PRINT_COMPLETED_TYPE With {.jobId = "JB9" & mobjFixture.Tag,
            .jobMode = "print", .timestamp = {New TDSTAMP_TYPE With {.mark = E_TDSTAMP_MARK_TYPE.JobEnd, .Value = Now}}, .userInfo = objUser, .properties = {Prop("JobLogId", "2")},
            .resources = New RESOURCE_LIST_PRINT_COMPLETED_TYPE With {.pageCounts = {New PAGE_COUNT_TYPE With {.count = "4", .property = {Prop("ColorMode", "fullcolor")}},
                New PAGE_COUNT_TYPE With {.count = "2", .property = {Prop("ColorMode", "monochrome")}}}}}}, False, "1", "1.0", "2.1", objScreen)
        Assert.Equal("1", Value(arrAnswer.Single().property, "interval"))
        ' Both page counts of the job are logged.
        Assert.Contains(New SqlCeProvider().ListJobLog("Sharp", "MX-" & mobjFixture.Tag, "S" & mobjFixture.Tag, False).Values, Function(j) j.JobID = "9" & mobjFixture.Tag AndAlso j.LoginName = "bob" AndAlso j.ColorCount = 4 AndAlso j.MonoCount = 2)

        Dim arrSet() As AUTH_EXTENSION_TYPE = Nothing
        ' ActAlive asked only for the JOBRESULTS reqType must answer "undelivered", the same
        ' request type the service gave at Hello.
        Assert.Equal("undelivered", Value(mobjFixture.Device().ActAlive(mobjFixture.Info(), {New COMPLEX_DSC_TYPE With {.sysname = "JOBRESULTS", .property = {New PROPERTY_DSC_TYPE With {.sysname = "reqType"}}}},
            "1", "1.0", "2.1", arrSet).Single().property, "reqType"))
    End Sub

    ''' <summary>The cloud directory's stand-in on 127.0.0.1:8095, answering to Key; its log lines go to Log.</summary>
    Private Shared Function StartDirectory(Key As String, Log As List(Of String)) As Process
        ' Counts "listening on" lines under the lock, because OutputDataReceived appends to Log
        ' from another thread.
        Dim Listening = Function()
                            SyncLock Log
                                Return Log.Where(Function(l) l IsNot Nothing AndAlso l.Contains("listening on")).Count()
                            End SyncLock
                        End Function
        ' Log may already hold lines from an earlier start, so the wait is for the count to grow.
        ' On the second start, with one such line already logged, it waits until there are two.
        Dim intStarted As Integer = Listening()
        ' Starts the directory program under mono on port 8095 with the given key and two users.
        ' Alice is named by her full DN and given the Cloud Staff and Cloud Limits groups; bob
        ' holds card CARD-7.
        Dim objProcess As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "DirectoryStandIn", "bin", "Debug", "DirectoryStandIn.exe") &
            """ --port 8095 --api-key " & Key & " --user """ & EventServiceFixture.Alice & ":Alice:Cloud:alice@cloud.test:AuthorityGroup=Cloud Staff,LimitGroup=Cloud Limits"" --user ""bob:Bob:Cloud:bob@cloud.test:cardid=CARD-7""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' e.Data is Nothing when the output stream ends, which is why both counting lambdas skip
        ' Nothing entries.
        AddHandler objProcess.OutputDataReceived, Sub(s, e)
                                                      SyncLock Log
                                                          Log.Add(e.Data)
                                                      End SyncLock
                                                  End Sub
        objProcess.BeginOutputReadLine()
        ' Returns only once the new process has logged that it is listening, or when WaitUntil's
        ' limit of 30 runs out.
        WorkerFixture.WaitUntil(Function() Listening() > intStarted, 30)
        Return objProcess
    End Function

    <Fact>
    Public Sub WithTheCloudDirectoryLoginsGetTheirGroupsAndCardsFromIt()
        ' The cloud groups must exist as rows for the directory's group names to be applied. A
        ' limit of 4, unlike Small Limits' 10, shows which group a login received.
        Using objProvider As New SqlCeProvider
            If objProvider.GetAuthorityGroup("Cloud Staff", False) Is Nothing Then objProvider.SaveAuthorityGroup(New AuthorityGroup With {.Name = "Cloud Staff"})
            Dim objLimits As LimitGroup = If(objProvider.GetLimitGroup("Cloud Limits", True), New LimitGroup With {.Name = "Cloud Limits"})
            objLimits.LimitList(Limit.CreateKey("COPY", "ColorMode", "Monochrome")).Value = 4
            objProvider.SaveLimitGroup(objLimits)
        End Using
        Dim objLog As New List(Of String)
        Dim objDirectory As Process = StartDirectory("directory-key", objLog)
        ' The site reads its settings when it starts.
        mobjFixture.WriteSettings("use-jumpcloud", "True", "jumpcloud-url", "http://127.0.0.1:8095", "jumpcloud-api-key", "directory-key")
        Assert.True(mobjFixture.Agent.Stop())
        mobjFixture.Agent.Start()
        ' The Finally block puts back the plain settings and restarts the agent even when an
        ' assertion fails, so the other tests sharing the fixture see the slapd-only
        ' configuration.
        Try
            Hello()
            ' Walk-up and remote: the directory on slapd checks alice and the cloud directory names her groups.
            For Each objLogin In {Authenticate("walk_up", Prop("LoginName", EventServiceFixture.Alice), Prop("Password", "alice-pw")), Authenticate("remote", Prop("LoginName", EventServiceFixture.Alice))}
                Assert.True(objLogin.Item1)
                Assert.Equal("4", CopyLimit(objLogin.Item4))
                Dim objUser As Models.User = New SqlCeProvider().GetUser(Integer.Parse(objLogin.Item2.accountId))
                Assert.Equal({"Cloud Staff", "Cloud Limits"}, {objUser.AuthorityGroup, objUser.LimitGroup})
            Next
            ' The stand-in logs a request once it has answered it.
            Dim Logged = Function(Request As String)
                             SyncLock objLog
                                 Return objLog.Where(Function(l) l IsNot Nothing AndAlso l.EndsWith(Request)).Count()
                             End SyncLock
                         End Function
            ' Waits until exactly two answered user searches are logged, one for each login above.
            ' More or fewer than two lets WaitUntil's limit run out.
            WorkerFixture.WaitUntil(Function() Logged("POST /api/search/systemusers -> 200") = 2, 10)
            ' A card: the cloud directory's user with that card.
            Assert.Equal("Bob Cloud", Value(Authenticate("card_hid", Prop("CardValue", Convert.ToBase64String(Encoding.UTF8.GetBytes("CARD-7")))).Item2.metadata, "DisplayName"))

            ' The directory refuses another key, and the card with it.
            objDirectory.Kill()
            objDirectory.WaitForExit()
            objDirectory = StartDirectory("other-key", objLog)
            Assert.False(Authenticate("card_hid", Prop("CardValue", Convert.ToBase64String(Encoding.UTF8.GetBytes("CARD-7")))).Item1)
            ' The refused card lookup shows up as one unauthorized GET.
            WorkerFixture.WaitUntil(Function() Logged("GET /api/systemusers -> 401") = 1, 10)
        Finally
            ' WriteSettings with no pairs drops the cloud keys. The agent is restarted so it
            ' rereads them, and the directory being killed is whichever process is running by
            ' then.
            mobjFixture.WriteSettings()
            objDirectory.Kill()
            mobjFixture.Agent.Stop()
            mobjFixture.Agent.Start()
        End Try
    End Sub

    <Fact>
    Public Sub CachedListsComeBackFromTheDataDirectoryAfterARestart()
        ' Hello makes the agent cache the device's lists. The restart then clears whatever it held
        ' in memory, leaving the cached files on disk.
        Hello()
        Assert.True(mobjFixture.Agent.Stop())
        mobjFixture.Agent.Start()
        ' No ActHello since the restart: the limits come from the lists cached on disk.
        Dim intLimit As Integer = New SqlCeProvider().GetLimitGroup("Small Limits", True).LimitList(Limit.CreateKey("COPY", "ColorMode", "Monochrome")).Value
        ' The expected value is read from the database at this point, because the job test may
        ' have lowered it from 10 earlier in the same fixture.
        Assert.Equal(intLimit.ToString(), CopyLimit(Authenticate("walk_up", Prop("LoginName", EventServiceFixture.Alice), Prop("Password", "alice-pw")).Item4))
    End Sub
End Class
