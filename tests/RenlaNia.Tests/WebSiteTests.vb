Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports Newtonsoft.Json
Imports RenlaNia.MICASAgent.Lib
Imports RenlaNia.MICASAgent.Lib.Data
Imports RenlaNia.MICASAgent.Lib.Models
Imports RenlaNia.MfpProxy.WebControls

''' <summary>
''' The agent as AgentFixture runs it and the stand-in printer; the settings row marked registered:
''' a customer and, as registration gives one too, a
''' dealership, whose ID keys the settings' encryption; and two users made through the library, as
''' nothing in the site makes them: an administrator and a viewer of snmpwalk.aspx.</summary>
Public NotInheritable Class WebSiteFixture
    Implements IDisposable

    ''' <summary>
    ''' Eight hex characters make the user, role and group names unique to this fixture. Rows left
    ''' by earlier runs in the same database then cannot collide with them.
    ''' </summary>
    Public ReadOnly Tag As String = Guid.NewGuid().ToString("N").Substring(0, 8)
    ''' <summary>
    ''' Field initialisers run in declaration order, so the printer starts before the agent. Dispose
    ''' stops them in reverse.
    ''' </summary>
    Public ReadOnly Printer As New StandInPrinterFixture
    Public ReadOnly Agent As New AgentFixture
    Public ReadOnly Users As DatabaseTests.UserPages
    ''' <summary>
    ''' The domain copies the current setup, and UserPages is created inside it. Calls on Users then
    ''' run in that domain, which Dispose unloads.
    ''' </summary>
    Private ReadOnly mobjUsersDomain As AppDomain = AppDomain.CreateDomain("web site users", Nothing, AppDomain.CurrentDomain.SetupInformation)
    ''' <summary>
    ''' The settings are read before Register changes them, so Dispose can put back the customer and
    ''' dealership found here.
    ''' </summary>
    Private ReadOnly mobjSaved As MfpHelperSettings = New SqlCeProvider().GetMfpHelperSettings()

    Public Sub New()
        Users = CType(mobjUsersDomain.CreateInstanceAndUnwrap(GetType(DatabaseTests.UserPages).Assembly.FullName, GetType(DatabaseTests.UserPages).FullName), DatabaseTests.UserPages)
        Users.SaveUser(-1, "admin-" & Tag, 1, False)
        ' The role holds View on snmpwalk.aspx, and the ID that SaveRole returns is passed as the
        ' viewer's role.
        Users.SaveUser(-1, "viewer-" & Tag, Users.SaveRole("Viewers " & Tag, "snmpwalk.aspx", AuthorizationRolePermission.PermissionTypes.View), False)
        ' An existing dealership ID is kept, because the settings' encryption is keyed by it. Only
        ' an empty one is replaced with a new GUID. The customer is always new.
        Register(Guid.NewGuid(), If(mobjSaved.DealershipID = Guid.Empty, Guid.NewGuid(), mobjSaved.DealershipID))
    End Sub

    Private Shared Sub Register(Customer As Guid, Dealership As Guid)
        Dim objProvider As New SqlCeProvider
        ' The settings are read, changed and saved back, so fields other than the two IDs keep
        ' their stored values.
        Dim objSettings As MfpHelperSettings = objProvider.GetMfpHelperSettings()
        objSettings.CustomerID = Customer
        objSettings.DealershipID = Dealership
        objProvider.SaveMfpHelperSettings(objSettings)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The restore and the unload come first. The Finally still stops the agent and printer if
        ' either of them throws.
        Try
            Register(mobjSaved.CustomerID, mobjSaved.DealershipID)
            AppDomain.Unload(mobjUsersDomain)
        Finally
            Agent.Dispose()
            Printer.Dispose()
        End Try
    End Sub
End Class

''' <summary>
''' A browser's side of the site's Web Forms pages: its cookies, and the form of the last page it
''' got, which a postback sends back with the changes given. (WebUtility, not HttpUtility: under
''' Mono, System.Web's encoder hands the test domain's configuration over to web.config.)</summary>
Friend NotInheritable Class Browser
    ''' <summary>
    ''' Every page name passed to Get is resolved against this root.
    ''' </summary>
    Private Shared ReadOnly Site As New Uri("http://127.0.0.1:8080/")
    ''' <summary>
    ''' One container across all requests keeps the sign-in cookie, so a Browser stays signed in
    ''' until it is dropped.
    ''' </summary>
    Private ReadOnly mobjCookies As New CookieContainer
    ''' <summary>
    ''' This is the URL of the last page answered with 200. Post resolves the form's action against
    ''' it.
    ''' </summary>
    Private mobjUrl As Uri = Site
    ''' <summary>
    ''' Only a 200 response replaces Html. After a redirect, the form of the page before is kept,
    ''' and Location holds where the server pointed.
    ''' </summary>
    Public Html As String = ""
    Public Status As HttpStatusCode
    Public Location, ContentType As String
    Public Bytes As Byte()

    Public Function [Get](Page As String, Optional Language As String = Nothing) As String
        Return Send(New Uri(Site, Page), Nothing, Nothing, Language)
    End Function

    ''' <summary>
    ''' Posts the last page back to its form's action. Target is a Button's name, else the
    ''' __EVENTTARGET (a LinkButton's or an AutoPostBack control's UniqueID). A value of Nothing
    ''' leaves the field out, as an unticked box is. Upload is a file (name, bytes) for "ctlFile".</summary>
    Public Function Post(Target As String, Optional Values As Dictionary(Of String, String) = Nothing, Optional Upload As Tuple(Of String, Byte()) = Nothing) As String
        Dim objFields As Dictionary(Of String, String) = Fields()
        ' The pattern expects type, name and value in this order, as the pages render submit
        ' buttons. Anything else is treated as a postback target.
        Dim objButton As Match = Regex.Match(Html, "<input type=""submit"" name=""" & Regex.Escape(Target) & """ value=""([^""]*)""")
        ' A button is sent the way a browser sends it: an empty __EVENTTARGET plus the button's
        ' name and value. Any other target goes in __EVENTTARGET.
        objFields("__EVENTTARGET") = If(objButton.Success, "", Target)
        If objButton.Success Then objFields(Target) = WebUtility.HtmlDecode(objButton.Groups(1).Value)
        For Each objValue In If(Values, New Dictionary(Of String, String))
            ' A Nothing value removes the field. For example, Values("repACL$ctl01$chkIsAllowed",
            ' Nothing) unticks that box.
            If objValue.Value Is Nothing Then objFields.Remove(objValue.Key) Else objFields(objValue.Key) = objValue.Value
        Next
        ' The first form's action is HTML-decoded (&amp; becomes &) and resolved against the last
        ' page's URL, so relative actions work.
        Dim objAction As New Uri(mobjUrl, WebUtility.HtmlDecode(Regex.Match(Html, "<form\b[^>]*\baction=""([^""]*)""").Groups(1).Value))
        If Upload Is Nothing Then
            Return Send(objAction, Encoding.UTF8.GetBytes(String.Join("&", objFields.Select(Function(f) WebUtility.UrlEncode(f.Key) & "=" & WebUtility.UrlEncode(f.Value)))), "application/x-www-form-urlencoded")
        End If
        Dim strBoundary As String = Guid.NewGuid().ToString("N")
        ' Each form field becomes its own part, in the same order as the form. The boundary is a
        ' GUID's hex, which ordinary field text does not contain.
        Dim strParts As String = String.Concat(objFields.Select(Function(f) "--" & strBoundary & vbCrLf & "Content-Disposition: form-data; name=""" & f.Key & """" & vbCrLf & vbCrLf & f.Value & vbCrLf))
        ' The file bytes are concatenated raw after the UTF-8 headers, so binary content such as a
        ' zip is not re-encoded.
        Dim arrBody() As Byte = Encoding.UTF8.GetBytes(strParts & "--" & strBoundary & vbCrLf & "Content-Disposition: form-data; name=""ctlFile""; filename=""" & Upload.Item1 & """" & vbCrLf & vbCrLf).
            Concat(Upload.Item2).Concat(Encoding.UTF8.GetBytes(vbCrLf & "--" & strBoundary & "--" & vbCrLf)).ToArray()
        Return Send(objAction, arrBody, "multipart/form-data; boundary=" & strBoundary)
    End Function

    Private Function Send(Url As Uri, Body As Byte(), BodyType As String, Optional Language As String = Nothing) As String
        Dim objRequest As HttpWebRequest = CType(WebRequest.Create(Url), HttpWebRequest)
        objRequest.CookieContainer = mobjCookies
        ' Redirects are not followed, so tests can read the 302 and its Location. The login and
        ' permission checks rely on this.
        objRequest.AllowAutoRedirect = False
        ' The timeout is 120000 ms, two minutes, which leaves room for slow postbacks such as an
        ' SNMP scan.
        objRequest.Timeout = 120000
        If Language IsNot Nothing Then objRequest.Headers(HttpRequestHeader.AcceptLanguage) = Language
        If Body IsNot Nothing Then
            objRequest.Method = "POST"
            objRequest.ContentType = BodyType
            Using objStream As Stream = objRequest.GetRequestStream()
                objStream.Write(Body, 0, Body.Length)
            End Using
        End If
        Dim objResponse As HttpWebResponse
        Try
            objResponse = CType(objRequest.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            objResponse = CType(ex.Response, HttpWebResponse)
        End Try
        Status = objResponse.StatusCode
        Location = objResponse.Headers("Location")
        ContentType = objResponse.ContentType
        Dim objBody As New MemoryStream
        ' The body is kept as bytes, so zips stay intact in Bytes. Text callers get a decoded
        ' copy.
        objResponse.GetResponseStream().CopyTo(objBody)
        Bytes = objBody.ToArray()
        Dim strText As String = New StreamReader(New MemoryStream(Bytes)).ReadToEnd()
        ' In a single-line If, both statements after Then are conditional. Html and mobjUrl
        ' therefore change together, and only on 200.
        If Status = HttpStatusCode.OK Then Html = strText : mobjUrl = Url
        Return strText
    End Function

    ''' <summary>What the form sends: every named input but buttons, files, disabled ones and unticked boxes.</summary>
    Public Function Fields() As Dictionary(Of String, String)
        Dim objFields As New Dictionary(Of String, String)
        For Each objInput As Match In Regex.Matches(Html, "<input\b[^>]*>")
            Dim strName As String = Attribute(objInput.Value, "name")
            Dim strType As String = If(Attribute(objInput.Value, "type"), "text")
            ' A missing type counts as text. The disabled check is a plain substring test on the
            ' tag, and only <input> tags are considered.
            If strName Is Nothing OrElse {"submit", "button", "file", "image"}.Contains(strType) OrElse objInput.Value.Contains("disabled=") Then Continue For
            If (strType = "checkbox" OrElse strType = "radio") AndAlso Not objInput.Value.Contains("checked=") Then Continue For
            ' A checked box with no value sends "on", as browsers do. For example, <input
            ' type="checkbox" name="x" checked="checked"> yields x=on.
            objFields(strName) = If(Attribute(objInput.Value, "value"), If(strType = "checkbox", "on", ""))
        Next
        Return objFields
    End Function

    Public Function Field(Name As String) As String
        Dim strValue As String = Nothing
        ' An absent field returns Nothing, which is how the tests see an unticked box.
        Return If(Fields().TryGetValue(Name, strValue), strValue, Nothing)
    End Function

    Private Shared Function Attribute(Tag As String, Name As String) As String
        ' The leading \s keeps, for example, name from matching inside data-name. Only
        ' double-quoted values are found.
        Dim objMatch As Match = Regex.Match(Tag, "\s" & Name & "=""([^""]*)""")
        Return If(objMatch.Success, WebUtility.HtmlDecode(objMatch.Groups(1).Value), Nothing)
    End Function

    ''' <summary>The texts of the elements with this ID (in a repeater, with its naming prefix).</summary>
    Public Function Texts(ID As String) As List(Of String)
        ' The optional parts admit a repeater prefix such as repPackages_ctl00_ and a suffix such
        ' as _0. The text captured runs up to the first '<', so an element with nested tags yields
        ' only its leading text.
        Return Regex.Matches(Html, "\sid=""(?:\w+_)?" & ID & "(?:_\d+)?""[^>]*>([^<]*)<").Cast(Of Match).Select(Function(m) WebUtility.HtmlDecode(m.Groups(1).Value)).ToList()
    End Function

    Public Function Text(ID As String) As String
        Return Texts(ID).FirstOrDefault()
    End Function

    ''' <summary>The UniqueID of the LinkButton Link in the repeater row that shows RowText.</summary>
    Public Function LinkIn(RowText As String, Link As String) As String
        ' The row text is HTML-encoded, so a name with "&" is found as "&amp;" in the markup. The
        ' first match is used.
        Dim intRow As Integer = Html.IndexOf(">" & WebUtility.HtmlEncode(RowText) & "<", StringComparison.Ordinal)
        Assert.True(intRow >= 0, RowText & " is not listed")
        ' The first __doPostBack after the row text whose target ends in $Link is taken, with
        ' &#39; as the rendered quote. If none follows, an empty string is returned.
        Return Regex.Match(Html.Substring(intRow), "__doPostBack\(&#39;([^&]*\$" & Link & ")&#39;").Groups(1).Value
    End Function
End Class

''' <summary>The web site's (003) jobs as a user does them through the agent's web host, signed in
''' while the settings require it; and the paging of PagerControl.</summary>
Public Class WebSiteTests
    Implements IClassFixture(Of WebSiteFixture)

    Private ReadOnly mobjSite As WebSiteFixture
    ''' <summary>
    ''' These names match the users WebSiteFixture created with the same tag.
    ''' </summary>
    Private ReadOnly Admin, Viewer As String
    ''' <summary>
    ''' The provider reads the database directly, to check what the pages saved.
    ''' </summary>
    Private ReadOnly mobjProvider As New SqlCeProvider

    Public Sub New(Site As WebSiteFixture)
        mobjSite = Site
        Admin = "admin-" & Site.Tag
        Viewer = "viewer-" & Site.Tag
    End Sub

    Friend Shared Function Values(ParamArray Pairs() As String) As Dictionary(Of String, String)
        ' Items are taken in pairs as key and value. For example, Values("a","1","b","2") gives
        ' {a:1, b:2}. An odd last item is dropped by the integer division, and a repeated key
        ' makes ToDictionary throw.
        Return Enumerable.Range(0, Pairs.Length \ 2).ToDictionary(Function(i) Pairs(2 * i), Function(i) Pairs(2 * i + 1))
    End Function

    Private Shared Function SignIn(Username As String) As Browser
        Dim objBrowser As New Browser
        objBrowser.Get("login.aspx")
        objBrowser.Post("cmdLogin", Values("txtUsername", Username, "txtPassword", "secret"))
        ' A successful login answers with a redirect, hence the 302. A refused one stays on the
        ' page with a message, as the login test shows.
        Assert.Equal(HttpStatusCode.Found, objBrowser.Status)
        Return objBrowser
    End Function

    ''' <summary>While it lives, the settings require signing in, or don't; disposing puts the setting back.</summary>
    Private NotInheritable Class RequireAuthentication
        Implements IDisposable
        ''' <summary>
        ''' The settings are captured when the object is created, before the constructor changes
        ''' them.
        ''' </summary>
        Private ReadOnly mobjSaved As MfpHelperSettings = New SqlCeProvider().GetMfpHelperSettings()
        Public Sub New(Required As Boolean)
            ' Only the requirement changes. The Windows-authentication setting is passed back
            ' unchanged.
            Call New SqlCeProvider().UpdateSecuritySettings(Required, mobjSaved.UseWindowsAuthentication)
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Call New SqlCeProvider().UpdateSecuritySettings(mobjSaved.RequireAuthentication, mobjSaved.UseWindowsAuthentication)
        End Sub
    End Class

    <Fact>
    Public Sub LogInRefusesAWrongPasswordAndALackingPermissionSendsToLogIn()
        Using New RequireAuthentication(True)
            Dim objBrowser As New Browser
            objBrowser.Get("Settings.aspx")
            ' The page asked for is URL-encoded into ReturnUrl, with / becoming %2f.
            Assert.Equal("/login.aspx?ReturnUrl=%2fSettings.aspx", objBrowser.Location)
            objBrowser.Get(objBrowser.Location)
            objBrowser.Post("cmdLogin", Values("txtUsername", Admin, "txtPassword", "not the password"))
            Assert.Equal("The user name or password is incorrect.", objBrowser.Text("lblMessage"))
            ' The failed post left the login page in Html, so its form is posted again with the
            ' right password.
            objBrowser.Post("cmdLogin", Values("txtUsername", Admin, "txtPassword", "secret"))
            Assert.Equal("/Settings.aspx", objBrowser.Location)
            objBrowser.Get("Settings.aspx")
            Assert.Equal("System Settings", objBrowser.Text("lblSystemSettingsHeading"))

            Dim objViewer As Browser = SignIn(Viewer)
            objViewer.Get("Settings.aspx")
            Assert.Equal("/login.aspx?ReturnUrl=%2fSettings.aspx", objViewer.Location)
            ' The device-wide actions, which the agent serves before the site, ask for full control too.
            objViewer.Get("takecontrolall.aspx")
            Assert.EndsWith("/login.aspx?ReturnUrl=%2ftakecontrolall.aspx", objViewer.Location)
            objBrowser.Get("takecontrolall.aspx")
            ' The administrator passes the same check and is redirected to the devices page with
            ' the action in its query.
            Assert.EndsWith("/devices.aspx?a=takecontrolall", objBrowser.Location)
        End Using
    End Sub

    <Fact>
    Public Sub PageBaseLetsInWhomTheSettingAndTheRoleAllowAndSendsOnToThePasswordChange()
        ' This Browser never signs in, so both settings are tried as an anonymous visitor.
        Dim objAnonymous As New Browser
        Using New RequireAuthentication(False)
            objAnonymous.Get("snmpwalk.aspx")
            Assert.Equal(HttpStatusCode.OK, objAnonymous.Status)
        End Using
        Using New RequireAuthentication(True)
            objAnonymous.Get("snmpwalk.aspx")
            Assert.Equal("/login.aspx?ReturnUrl=%2fsnmpwalk.aspx", objAnonymous.Location)
            objAnonymous.Get("snmpwalkexport.ashx?address=127.0.0.1") ' HandlerBase: the same check
            ' The handler's whole query is encoded into ReturnUrl, with ? as %3f and = as %3d.
            Assert.Equal("/login.aspx?ReturnUrl=%2fsnmpwalkexport.ashx%3faddress%3d127.0.0.1", objAnonymous.Location)

            ' The viewer's role holds View on snmpwalk.aspx, what that page asks (Settings.aspx asks
            ' FullControl, which the login test shows the viewer lacks).
            Dim objViewer As Browser = SignIn(Viewer)
            objViewer.Get("snmpwalk.aspx")
            Assert.Equal(HttpStatusCode.OK, objViewer.Status)

            ' A signed-in user who must change the password is sent to the login page's change.
            Dim strUser As String = "changer-" & mobjSite.Tag
            ' The user signs in normally first. The user is then saved again with True, so the
            ' flag shows on the next page request rather than at login.
            Dim intID As Integer = mobjSite.Users.SaveUser(-1, strUser, 1, False)
            Dim objChanger As Browser = SignIn(strUser)
            mobjSite.Users.SaveUser(intID, strUser, 1, True)
            objChanger.Get("Settings.aspx")
            Assert.Equal("/login.aspx?changepassword=1&ReturnUrl=%2fSettings.aspx", objChanger.Location)
            objChanger.Get(objChanger.Location)
            Assert.Equal("Choose a new password.", objChanger.Text("lblMessage"))
            objChanger.Post("cmdChangePassword", Values("txtNewPassword", "renewed", "txtConfirmPassword", "renewed"))
            Assert.Equal("/Settings.aspx", objChanger.Location)
            objChanger.Get("Settings.aspx")
            Assert.Equal(HttpStatusCode.OK, objChanger.Status)
            ' The stored hash must equal the hash of the new password, so the change really
            ' reached the database.
            Assert.Equal(Models.User.HashString("renewed"), mobjProvider.GetUser(strUser).PasswordHash)
        End Using
    End Sub

    <Fact>
    Public Sub AuthorityGroupsAreCreatedWithTheFeaturesChosenEditedAndDeleted()
        Using New RequireAuthentication(True)
            Dim objBrowser As Browser = SignIn(Admin)
            Dim strName As String = "Group " & mobjSite.Tag
            objBrowser.Get("AuthorityGroups.aspx")
            objBrowser.Post("cmdNewAuthorityGroup")
            ' A new group lists its permission keys in hidden fields, and row ctl01 holds this
            ' key.
            Assert.Equal("common;;;billingcodechange;", objBrowser.Field("repACL$ctl01$ctlKey"))
            ' The second row's key is read from the page rather than written out, so the test
            ' follows whatever that row holds.
            Dim strSecond As String = objBrowser.Field("repACL$ctl02$ctlKey")
            ' The first row's box is left out, which unticks it. The second stays ticked as the
            ' page rendered it.
            objBrowser.Post("lnkSaveGroup", Values("txtName", strName, "repACL$ctl01$chkIsAllowed", Nothing))
            Assert.Contains(strName, objBrowser.Texts("lblAuthorityGroupName"))
            Dim objSaved As AuthorityGroup = mobjProvider.GetAuthorityGroup(strName, True)
            Assert.False(objSaved.ACLList("common;;;billingcodechange;").IsAllowed)
            Assert.True(objSaved.ACLList(strSecond).IsAllowed)

            objBrowser.Post(objBrowser.LinkIn(strName, "lnkEditGroup"))
            Assert.Equal(strName, objBrowser.Field("txtName"))
            ' Field returns Nothing for the unticked first box and "on" for the ticked second,
            ' which shows the edit form reloads the stored choices.
            Assert.Equal({Nothing, "on"}, {objBrowser.Field("repACL$ctl01$chkIsAllowed"), objBrowser.Field("repACL$ctl02$chkIsAllowed")})
            objBrowser.Post("lnkSaveGroup", Values("txtName", strName & " edited", "repACL$ctl01$chkIsAllowed", "on", "repACL$ctl02$chkIsAllowed", Nothing))
            objSaved = mobjProvider.GetAuthorityGroup(strName & " edited", True)
            Assert.True(objSaved.ACLList("common;;;billingcodechange;").IsAllowed)
            Assert.False(objSaved.ACLList(strSecond).IsAllowed)

            objBrowser.Post(objBrowser.LinkIn(strName & " edited", "lnkDeleteGroup"))
            Assert.DoesNotContain(strName & " edited", objBrowser.Texts("lblAuthorityGroupName"))
            Assert.Null(mobjProvider.GetAuthorityGroup(strName & " edited", False))
        End Using
    End Sub

    <Fact>
    Public Sub LimitGroupsAreCreatedWithLimitsPerJobTypeAndColourEditedAndDeleted()
        Using New RequireAuthentication(True)
            Dim objBrowser As Browser = SignIn(Admin)
            ' The "&" checks that the name survives HTML encoding in the list and in LinkIn, and
            ' URL encoding in the post.
            Dim strName As String = "Limits & quotas " & mobjSite.Tag
            objBrowser.Get("LimitGroups.aspx")
            objBrowser.Post("cmdNewLimitGroup")
            ' One row per job type and colour, each type named once over its colours.
            Assert.Equal({"Copy", "", "", ""}, objBrowser.Texts("lblType").Take(4).ToArray())
            Assert.Equal({"Dual Color", "Full Color", "Monochrome", "Single Color"}, objBrowser.Texts("lblColor").Take(4).ToArray())
            ' The colours run alphabetically, so row ctl02 is full colour and ctl03 is monochrome,
            ' as the saved keys below confirm.
            Assert.Equal("copy;colormode;fullcolor", objBrowser.Field("repLimitList$ctl02$ctlKey"))
            objBrowser.Post("lnkSaveGroup", Values("txtName", strName, "repLimitList$ctl02$txtValue", "250", "repLimitList$ctl03$txtValue", "100"))
            Assert.Contains(strName, objBrowser.Texts("lblLimitGroupName"))

            objBrowser.Post(objBrowser.LinkIn(strName, "lnkEditGroup"))
            ' Row 01 was not given a value and shows what the page put there. Rows 02 and 03 show
            ' the two limits saved.
            Assert.Equal({"99999999", "250", "100"}, {"01", "02", "03"}.Select(Function(n) objBrowser.Field("repLimitList$ctl" & n & "$txtValue")).ToArray())
            ' An empty limit is marked by its validator, and nothing is saved.
            objBrowser.Post("lnkSaveGroup", Values("repLimitList$ctl02$txtValue", ""))
            Assert.Equal(HttpStatusCode.OK, objBrowser.Status)
            ' The failed save left the stored limit at 250.
            Assert.Equal(250, mobjProvider.GetLimitGroup(strName, True).LimitList("copy;colormode;fullcolor").Value)
            ' The form still holds row 03's 100, so only the name and row 02 change.
            objBrowser.Post("lnkSaveGroup", Values("txtName", strName & " edited", "repLimitList$ctl02$txtValue", "5"))
            Dim objSaved As LimitGroup = mobjProvider.GetLimitGroup(strName & " edited", True)
            Assert.Equal(5, objSaved.LimitList("copy;colormode;fullcolor").Value)
            Assert.Equal(100, objSaved.LimitList("copy;colormode;monochrome").Value)

            objBrowser.Post(objBrowser.LinkIn(strName & " edited", "lnkDeleteGroup"))
            Assert.DoesNotContain(strName & " edited", objBrowser.Texts("lblLimitGroupName"))
        End Using
    End Sub

    <Fact>
    Public Sub CentroAddedByAddressIsListedThereAndAmongTheComputers()
        Using New RequireAuthentication(True)
            Dim objBrowser As Browser = SignIn(Admin)
            objBrowser.Get("Centro.aspx")
            objBrowser.Post("cmdAdd")
            ' A box out of range is marked and nothing is added.
            objBrowser.Post("cmdAddCentro", Values("txtStartAddress1", "127", "txtStartAddress2", "0", "txtStartAddress3", "300", "txtStartAddress4", "42"))
            Assert.Matches("id=""txtStartAddress3"" class=""IPAddress Invalid""", objBrowser.Html)
            Assert.Null(mobjProvider.GetComputerByNetworkAddress("127.0.0.42"))
            ' The rejected form is posted back with only the third box corrected. The other boxes
            ' keep their values from the page.
            objBrowser.Post("cmdAddCentro", Values("txtStartAddress3", "0"))
            Assert.Contains("href=""http://127.0.0.42:50085""", objBrowser.Html)

            objBrowser.Get("Computers.aspx")
            ' Texts returns labels in document order, so one index picks the same row from each
            ' list.
            Dim intRow As Integer = objBrowser.Texts("lblAddress").IndexOf("127.0.0.42")
            Assert.True(intRow >= 0)
            Assert.Equal("Unknown", objBrowser.Texts("lblOperatingSystem")(intRow))
            Assert.Equal("Yes (Offline)", objBrowser.Texts("lblCentro")(intRow))
        End Using
    End Sub

    ''' <summary>The localization manager's Export for a language, as its script asks for it: the zip's CSVs by name.</summary>
    Private Shared Function Export(Browser As Browser, Language As String, MissingOnly As Boolean) As Dictionary(Of String, String)
        ' Boolean.ToString gives "False", so it is lower-cased to match what the script sends.
        Browser.Get("LocalizationExport.ashx?language=" & Language & "&missingonly=" & MissingOnly.ToString().ToLower())
        Assert.Equal("application/zip", Browser.ContentType)
        ' The zip is read from Bytes, the raw body of the last response.
        Using objZip As New IO.Compression.ZipArchive(New MemoryStream(Browser.Bytes))
            ' Entries are keyed by file name. A repeated name would make ToDictionary throw.
            Return objZip.Entries.ToDictionary(Function(e) e.Name, Function(e) New StreamReader(e.Open()).ReadToEnd())
        End Using
    End Function

    Private Shared Sub DeleteTranslations(Language As String)
        ' Only the given language's resx files are removed, so the English ones and other
        ' languages remain.
        For Each strFile As String In Directory.GetFiles(Path.Combine(AgentFixture.Root, "App_LocalResources"), "*." & Language & ".resx")
            File.Delete(strFile)
        Next
    End Sub

    <Fact>
    Public Sub LocalizationManagerExportsTheTemplatesAndWhatIsTranslatedAndImportedShowsInThatLanguage()
        Dim strAgent As String = "agent-" & mobjSite.Tag
        ' An agent computer gives the Computers page a row whose lblAgent text comes from the
        ' global resources.
        mobjProvider.SaveComputer(New Computer("127.0.0.43") With {.Name = strAgent, .Description = "", .OperatingSystem = "", .IsAgent = True})
        Try
            Using New RequireAuthentication(True)
                Dim objBrowser As Browser = SignIn(Admin)
                Dim objExport As Dictionary(Of String, String) = Export(objBrowser, "fr", False)
                ' Every English resx must yield exactly one CSV. For example,
                ' Computers.aspx.en.resx becomes Computers.aspx.fr.resx.csv.
                Assert.Equal(Directory.GetFiles(Path.Combine(AgentFixture.Root, "App_LocalResources"), "*.en.resx").Select(Function(f) Path.GetFileName(f).Replace(".en.resx", ".fr.resx.csv")).OrderBy(Function(f) f),
                             objExport.Keys.OrderBy(Function(f) f))
                Dim strPage As String = objExport("Computers.aspx.fr.resx.csv")
                Assert.StartsWith(String.Join(Environment.NewLine, "name,value", """lblComputersHeading.Text"",""Computers""", """repDevices.lnkSortByName.Text"",""Name"""), strPage)
                ' Matching on a leading comma changes only the value column. The keys follow a
                ' line start, not a comma.
                strPage = strPage.Replace(",""Computers""", ",""Ordinateurs""").Replace(",""Name""", ",""Nom""")
                Dim strGlobal As String = objExport("Global.fr.resx.csv").Replace(",""Yes""", ",""Oui""")
                ' Each call loads Computers.aspx in one language. It returns the heading, the sort
                ' link, and the agent label of the test agent's row.
                Dim ShownAs = Function(Language As String)
                                  objBrowser.Get("Computers.aspx", Language)
                                  Return {objBrowser.Text("lblComputersHeading"), objBrowser.Text("lnkSortByName"), objBrowser.Texts("lblAgent")(objBrowser.Texts("lblName").IndexOf(strAgent))}
                              End Function

                objBrowser.Get("LocalizationManager.aspx")
                objBrowser.Post("lnkImport", Upload:=Tuple.Create("Computers.aspx.fr.resx.csv", Encoding.UTF8.GetBytes(strPage)))
                Assert.Equal("Import Complete.", objBrowser.Text("lblUploadMessage"))
                ' The global CSV has not been imported yet, so Yes stays in English.
                Assert.Equal({"Ordinateurs", "Nom", "Yes"}, ShownAs("fr-FR"))

                ' The page's CSV again and the global one, as one zip.
                Dim objZip As New MemoryStream
                ' leaveOpen is True, so objZip can still be read after the archive is disposed,
                ' which is when the zip is completed.
                Using objArchive As New IO.Compression.ZipArchive(objZip, IO.Compression.ZipArchiveMode.Create, True)
                    For Each objFile In {Tuple.Create("Computers.aspx.fr.resx.csv", strPage), Tuple.Create("Global.fr.resx.csv", strGlobal)}
                        Using objWriter As New StreamWriter(objArchive.CreateEntry(objFile.Item1).Open())
                            objWriter.Write(objFile.Item2)
                        End Using
                    Next
                End Using
                objBrowser.Get("LocalizationManager.aspx")
                objBrowser.Post("lnkImport", Upload:=Tuple.Create("translations.zip", objZip.ToArray()))
                Assert.Equal("Import Complete.", objBrowser.Text("lblUploadMessage"))
                Assert.Equal({"Ordinateurs", "Nom", "Oui"}, ShownAs("fr-FR"))
                ' English pages are untouched by the French import.
                Assert.Equal({"Computers", "Name", "Yes"}, ShownAs("en-US"))

                objBrowser.Get("LocalizationManager.aspx")
                objBrowser.Post("lnkImport", Upload:=Tuple.Create("notes.txt", Encoding.UTF8.GetBytes("name,value")))
                Assert.Equal("Please select a file of type csv or zip (containing csv files).", objBrowser.Text("lblUploadMessage"))
                ' This posts the form of the page the rejected upload returned, without a file.
                objBrowser.Post("lnkImport")
                Assert.Equal("Please select a file to upload.", objBrowser.Text("lblUploadMessage"))
            End Using
        Finally
            ' The Finally removes the French resx files the imports wrote, even when an assertion
            ' fails.
            DeleteTranslations("fr")
        End Try
    End Sub

    <Fact>
    Public Sub LocalizationExportOfMissingOnlyLeavesOutWhatTheLanguageTranslates()
        Try
            Using New RequireAuthentication(True)
                Dim objBrowser As New Browser
                objBrowser.Get("LocalizationExport.ashx?language=de&missingonly=true")
                Assert.Contains("login.aspx?ReturnUrl=", objBrowser.Location)

                objBrowser = SignIn(Admin)
                objBrowser.Get("LocalizationManager.aspx")
                ' The first CSV has no header row and an unquoted value. The second quotes a value
                ' that itself holds commas.
                objBrowser.Post("lnkImport", Upload:=Tuple.Create("Computers.aspx.de.resx.csv", Encoding.UTF8.GetBytes("lblComputersHeading.Text,Rechner")))
                objBrowser.Post("lnkImport", Upload:=Tuple.Create("devicediscovery.aspx.de.resx.csv", Encoding.UTF8.GetBytes("Message.Progress,""{0} von {1} Adressen, {2} Drucker.""")))
                Assert.Equal("Import Complete.", objBrowser.Text("lblUploadMessage"))

                Dim objExport As Dictionary(Of String, String) = Export(objBrowser, "de", True)
                ' After its import, devicediscovery's file drops out of the missing-only export
                ' altogether.
                Assert.DoesNotContain("devicediscovery.aspx.de.resx.csv", objExport.Keys)
                ' Computers.aspx keeps only its untranslated keys. The heading imported above is
                ' gone, while the sort link stays.
                Assert.DoesNotContain("lblComputersHeading.Text", objExport("Computers.aspx.de.resx.csv"))
                Assert.Contains("""repDevices.lnkSortByName.Text"",""Name""", objExport("Computers.aspx.de.resx.csv"))
                Assert.Contains("""Yes.Text"",""Yes""", objExport("Global.de.resx.csv"))
            End Using
        Finally
            DeleteTranslations("de")
        End Try
    End Sub

    <Fact>
    Public Sub SettingsKeepTheWebProxyWithItsPasswordEncrypted()
        Dim objSaved As MfpHelperSettings = mobjProvider.GetMfpHelperSettings()
        Try
            Using New RequireAuthentication(True)
                Dim objBrowser As Browser = SignIn(Admin)
                objBrowser.Get("Settings.aspx")
                ' Before the box is ticked, the address is not among the fields the form sends.
                Assert.Null(objBrowser.Field("txtWebProxyAddress"))
                ' The checkbox itself is the postback target, ticked, so the page renders the
                ' proxy fields.
                objBrowser.Post("chkUseWebProxy", Values("chkUseWebProxy", "on"))
                objBrowser.Post("lnkSaveWebProxy", Values("txtWebProxyAddress", "http://127.0.0.1:3128", "txtWebProxyUsername", "proxyuser", "txtWebProxyPassword", "proxy secret"))

                ' A fresh sign-in with an empty form shows what was stored, not what the last post
                ' carried.
                objBrowser = SignIn(Admin)
                objBrowser.Get("Settings.aspx")
                ' The password field shows a fixed marker instead of the stored password.
                Assert.Equal({"on", "http://127.0.0.1:3128", "proxyuser", "!!NotEdited1234567890123456789##"},
                             {"chkUseWebProxy", "txtWebProxyAddress", "txtWebProxyUsername", "txtWebProxyPassword"}.Select(Function(f) objBrowser.Field(f)).ToArray())
                Dim objStored As MfpHelperSettings = mobjProvider.GetMfpHelperSettings()
                Assert.NotEqual("proxy secret", objStored.WebProxyPassword)
                ' Decryption uses the dealership and helper IDs. This is why the fixture keeps an
                ' existing dealership ID.
                Assert.Equal("proxy secret", RenlaNia.MICASAgent.Lib.Security.Decrypt(objStored.WebProxyPassword, objStored.DealershipID, objStored.MFPHelperID))
            End Using
        Finally
            ' The proxy address, username and password are written back as they were read at the
            ' start.
            mobjProvider.UpdateWebProxySettings(objSaved.WebProxyAddress, objSaved.WebProxyUsername, objSaved.WebProxyPassword)
        End Try
    End Sub

    <Fact>
    Public Sub TroubleshootingWalksTheStandInPrinterMarksKeyOidsAndExportsTheCsv()
        Using New RequireAuthentication(True)
            Dim objBrowser As Browser = SignIn(Admin)
            objBrowser.Get("Troubleshooting.aspx")
            Assert.Contains("href=""snmpwalk.aspx""", objBrowser.Html)
            objBrowser.Get("snmpwalk.aspx?address=127.0.0.1")
            objBrowser.Post("cmdStartScan")
            Assert.True(objBrowser.Texts("lblOID").Count > 300)
            ' The pattern checks that the serial number row of the walk is highlighted and carries
            ' its value and its usage label.
            Assert.Matches("<tr id=""[^""]*ctlRow[^""]*"" class=""Highlight"">\s*<td><span[^>]*>1\.3\.6\.1\.2\.1\.43\.5\.1\.1\.17\.1</span></td>\s*<td><span[^>]*>75021843</span></td>\s*<td><span[^>]*>Serial Number \(1\)<", objBrowser.Html)
            Assert.Contains("Device Name", objBrowser.Texts("lblSpecialUsage"))

            objBrowser.Post("lnkExport")
            Assert.Equal("/snmpwalkexport.ashx?address=127.0.0.1&conn=cHVibGlj", objBrowser.Location)
            ' Splitting on both line endings and dropping empty entries allows either line-ending
            ' style in the CSV.
            Dim arrLines() As String = objBrowser.Get(objBrowser.Location).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Assert.Equal("text/csv", objBrowser.ContentType)
            Assert.Equal("OID,Value,Usage", arrLines(0))
            Assert.Contains("1.3.6.1.2.1.43.5.1.1.17.1,75021843,Serial Number (1)", arrLines)

            objBrowser.Get("snmpwalk.aspx")
            objBrowser.Post("cmdStartScan", Values("txtAddress", "127.0.0.2"))
            Assert.Equal("No results were returned.", objBrowser.Text("lblNoResults"))
            Assert.Empty(objBrowser.Texts("lblOID"))
        End Using
    End Sub

    <Fact>
    Public Sub SsdpDescReturnsTheDescriptionXml()
        Dim objBrowser As New Browser
        ' The device element is taken as the last child of the description's root.
        Dim objDevice As XElement = XElement.Parse(objBrowser.Get("ssdpdesc.ashx?svc=EF08B933-8BDF-4E4B-833C-AD6625D3573F")).Elements().Last()
        Assert.Equal("text/xml", objBrowser.ContentType)
        Dim ns As XNamespace = "urn:schemas-upnp-org:device-1-0"
        Assert.Equal("EF08B933-8BDF-4E4B-833C-AD6625D3573F", objDevice.Element(ns + "UDN").Value)
        Assert.StartsWith("Example MICAS Agent Service on ", objDevice.Element(ns + "friendlyName").Value)
    End Sub

    <Fact>
    Public Sub UpgradeListsTheInstalledComponentsAndAutoUpgradeConfigSavesTheSetting()
        Dim objAutomatic As AutomaticUpdateSettings = mobjProvider.GetAutomaticUpdateSettings()
        ' The checkbox shows ticked when nothing is stored, when the settings are unconfigured, or
        ' when updates are enabled. The test then flips the setting.
        Dim blnEnabled As Boolean = objAutomatic Is Nothing OrElse Not objAutomatic.IsConfigured OrElse objAutomatic.IsEnabled
        Try
            Using objCloud As New CloudStandInFixture, objRequired As New RequireAuthentication(True)
                objCloud.RegisterAgent()
                Dim objBrowser As Browser = SignIn(Admin)
                objBrowser.Get("Settings.aspx")
                Assert.Equal(blnEnabled, objBrowser.Field("ctlAutoUpgradeConfig$chkAutomaticUpdateEnabled") IsNot Nothing)
                ' The opposite of the shown state is posted: Nothing unticks the box and "on"
                ' ticks it.
                objBrowser.Post("ctlAutoUpgradeConfig$lnkApplySettings", Values("ctlAutoUpgradeConfig$chkAutomaticUpdateEnabled", If(blnEnabled, Nothing, "on")))
                Assert.DoesNotContain("ctlAutoUpgradeConfig$chkAutomaticUpdateEnabled", objBrowser.Html)
                Assert.Equal(Not blnEnabled, mobjProvider.GetAutomaticUpdateSettings().IsEnabled)

                objBrowser.Get("upgrade.aspx")
                Assert.Equal({"MICASAgent"}, objBrowser.Texts("lblName"))
                ' The version shown must be the agent library's assembly version, formatted by
                ' Globals.ToLongString.
                Assert.Equal(Globals.ToLongString(GetType(UpdateUtilities).Assembly.GetName().Version), objBrowser.Text("lblCurrentVersion"))
                Assert.Equal(If(blnEnabled, "Manually", "Automatically"), objBrowser.Text("lblUpdatesInfo"))
                Assert.Equal(Not blnEnabled, objBrowser.Field("chkAutomaticUpdateEnabled") IsNot Nothing)
            End Using
        Finally
            ' The value the page showed at the start is saved back.
            mobjProvider.SaveAutomaticUpdateSetting(blnEnabled)
        End Try
    End Sub

    <Fact>
    Public Sub PagerMovesWithinItsPagesAndTellsWhereItWas()
        ' With 25 rows the pager reports 3 pages, so pages 0 to 2 exist.
        Dim objPager As New PagerControl With {.RowCount = 25}
        Dim lstClicks As New List(Of Tuple(Of Integer, Integer))
        AddHandler objPager.PagerClicked, Sub(intIndex, intPrevious) lstClicks.Add(Tuple.Create(intIndex, intPrevious))
        Assert.Equal(3, objPager.PageCount)
        ' The handler receives the new page and the previous one. "1" gives (1,0), "9" lands on
        ' the last page as (2,1), and "-4" lands on the first as (0,2).
        Array.ForEach({"1", "9", "-4"}, AddressOf objPager.RaisePostBackEvent)
        objPager.RowCount = 0
        ' With no rows, a request for page 2 gives (0,0), so the pager stays on page 0.
        objPager.RaisePostBackEvent("2")
        Assert.Equal({Tuple.Create(1, 0), Tuple.Create(2, 1), Tuple.Create(0, 2), Tuple.Create(0, 0)}, lstClicks)
        Assert.Equal(0, objPager.CurrentPage)
    End Sub

End Class
