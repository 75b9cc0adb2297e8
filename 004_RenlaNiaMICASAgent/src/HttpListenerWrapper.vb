Imports System.IO
Imports System.Net
Imports System.Web
Imports System.Web.Hosting
Imports System.Threading
Imports RenlaNia.MICASAgent.Lib
Imports System.Security.Principal
Imports System.Web.Security

''' <summary>
''' Hosts the agent's web interface on an HttpListener. Configure builds the listener, saves the
''' virtual and physical directories and sets the per-request authentication selector, and Start
''' opens it. Each ProcessRequests call blocks for one request and dispatches it. Action URLs and
''' the status endpoint are answered here, raising TriggerServerEvent so the host can start
''' discovery, registration or upgrade work. Other handlers, files and API URLs go to a background
''' thread that runs them through the ASP.NET runtime using a worker request built from the saved
''' directories. Inheriting MarshalByRefObject, together with the infinite lease, lets callers in
''' another application domain use this object.
''' </summary>
Public Class HttpListenerWrapper
    Inherits System.MarshalByRefObject
    Private mobjListener As HttpListener
    ''' <summary>
    ''' Saved by Configure and passed to every HttpListenerWorkerRequest; the physical directory is
    ''' also the fallback root for MapPath.
    ''' </summary>
    Private mstrVirtualDir, mstrPhysicalDir As String
    ''' <summary>
    ''' Set once the first request routed to the runtime has reported this listener's host and port
    ''' without error; until then each such request tries again.
    ''' </summary>
    Private mblnHasUpdated As Boolean = False

    ''' <summary>
    ''' The listener calls this for each request. Only /windowslogin.aspx can get integrated Windows
    ''' authentication, and only when stored settings exist and enable it. Every other path, or
    ''' missing settings, is anonymous.
    ''' </summary>
    Public Shared Function AuthenticationSchemeSelectorDelegate(ByVal Request As HttpListenerRequest) As AuthenticationSchemes
        If Request.Url.LocalPath = "/windowslogin.aspx" Then
            Dim objProvider As New Data.SqlCeProvider
            Dim objSettings As Data.MfpHelperSettings = objProvider.GetMfpHelperSettings
            objProvider = Nothing
            If objSettings IsNot Nothing Then
                If objSettings.UseWindowsAuthentication Then
                    Return AuthenticationSchemes.IntegratedWindowsAuthentication
                End If
            End If
        End If

        Return AuthenticationSchemes.Anonymous
    End Function
    ''' <summary>
    ''' While the agent's settings require authentication, a device-wide action starts only for a
    ''' signed-in user with full control of the page it lands on.
    ''' </summary>
    Private Shared Function IsActionAllowed(ByVal Ctx As HttpListenerContext, ByVal ResourceIdentifier As String) As Boolean
        Using objProvider As New Data.SqlCeProvider
            Dim objSettings As Data.MfpHelperSettings = objProvider.GetMfpHelperSettings
            ' Missing settings count as not requiring authentication, so the action is allowed
            ' without looking at any cookie.
            If objSettings Is Nothing OrElse Not objSettings.RequireAuthentication Then Return True
            Dim objCookie As Cookie = Ctx.Request.Cookies(FormsAuthentication.FormsCookieName)
            If objCookie Is Nothing Then Return False
            Try
                ' A cookie that fails to decrypt lands in the Catch and denies. The permission
                ' bits are masked with FullControl, so a user with only lesser rights on the
                ' target page is refused.
                Dim objTicket As FormsAuthenticationTicket = FormsAuthentication.Decrypt(objCookie.Value)
                Return objTicket IsNot Nothing AndAlso Not objTicket.Expired AndAlso (objProvider.GetUserPermission(objTicket.Name, ResourceIdentifier) And Data.AuthorizationRolePermission.PermissionTypes.FullControl) <> 0
            Catch ex As Exception
                Return False
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Must run before Start, IsListening or ProcessRequests, which all use the listener created
    ''' here.
    ''' </summary>
    Public Sub Configure(ByVal prefixes() As String, ByVal vdir As String, ByVal pdir As String)
        mstrVirtualDir = vdir
        mstrPhysicalDir = pdir
        mobjListener = New HttpListener

        For Each p In prefixes
            mobjListener.Prefixes.Add(p)
        Next

        mobjListener.AuthenticationSchemeSelectorDelegate = AddressOf AuthenticationSchemeSelectorDelegate
    End Sub
    Public Function IsListening() As Boolean
        Return mobjListener.IsListening
    End Function
    Public Sub Start()
        mobjListener.Start()
    End Sub
    ''' <summary>
    ''' Stop and Close are tried separately, so a failure in Stop still lets Close run. Errors from
    ''' both are discarded.
    ''' </summary>
    Public Sub [Stop]()
        Try
            mobjListener.Stop()
        Catch ex As Exception

        End Try

        Try
            mobjListener.Close()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Raised synchronously, so handlers finish before the redirect is sent. OverrideCheck is True
    ''' only for /checkdevices.aspx?override=true.
    ''' </summary>
    Public Event TriggerServerEvent(sender As Object, e As System.EventArgs, Flag As EventFlags, OverrideCheck As Boolean)

    Public Sub ProcessRequests()
        Dim Ctx As HttpListenerContext
        Try
            ' GetContext blocks until a request arrives. An HttpListenerException, such as when
            ' the listener has been stopped, ends this call without answering anything.
            Ctx = mobjListener.GetContext
        Catch ex As HttpListenerException

            Exit Sub
        End Try

        ' Before registration, any path containing .aspx other than the register and discovery
        ' pages is redirected to register.aspx. Static files and handlers are still served. The
        ' .aspx test is case-sensitive, while the page names are compared lowercased.
        If (Not OsaController.IsAgentRegistered()) AndAlso Ctx.Request.Url.LocalPath.Contains(".aspx") AndAlso Ctx.Request.Url.LocalPath.ToLower <> "/register.aspx" AndAlso Ctx.Request.Url.LocalPath.ToLower <> "/startdiscovery.aspx" Then
            Ctx.Response.Redirect(GetPageURL(Ctx, "register.aspx"))
            Ctx.Response.Close()
        Else
            ' These action URLs never reach the ASP.NET runtime. Each one raises its event and
            ' answers at once with a redirect.
            If Ctx.Request.Url.LocalPath.ToLower = "/startdiscovery.aspx" Then
                RaiseEvent TriggerServerEvent(Me, New EventArgs, EventFlags.StartDiscovery, False)
                ' A client sending x-agent-noredirect with any value gets a bare 200 instead of a
                ' redirect to the discovery progress page.
                If Ctx.Request.Headers("x-agent-noredirect") IsNot Nothing Then
                    Ctx.Response.StatusCode = 200
                    Ctx.Response.StatusDescription = "Discovery in progress"
                    Ctx.Response.Close()
                Else
                    Ctx.Response.Redirect(GetPageURL(Ctx, "devicediscovery.aspx?progress=1"))
                    Ctx.Response.Close()
                End If

            ElseIf Ctx.Request.Url.LocalPath.ToLower = "/completeregister.aspx" Then
                RaiseEvent TriggerServerEvent(Me, New EventArgs, EventFlags.IsJustRegistered, False)
                Ctx.Response.Redirect(GetPageURL(Ctx, "default.aspx"))
                Ctx.Response.Close()
            ElseIf {"/registerall.aspx", "/takecontrolall.aspx", "/checkdevices.aspx"}.Contains(Ctx.Request.Url.LocalPath.ToLower) AndAlso Not IsActionAllowed(Ctx, "devices.aspx") Then
                Ctx.Response.Redirect(GetPageURL(Ctx, "login.aspx?ReturnUrl=" & HttpUtility.UrlEncode(Ctx.Request.Url.PathAndQuery)))
                Ctx.Response.Close()
            ElseIf Ctx.Request.Url.LocalPath.ToLower = "/registerall.aspx" Then
                RaiseEvent TriggerServerEvent(Me, New EventArgs, EventFlags.RegisterAll, False)
                Ctx.Response.Redirect(GetPageURL(Ctx, "devices.aspx?a=registerall"))
                Ctx.Response.Close()
            ElseIf Ctx.Request.Url.LocalPath.ToLower = "/takecontrolall.aspx" Then
                RaiseEvent TriggerServerEvent(Me, New EventArgs, EventFlags.TakeControlAll, False)
                Ctx.Response.Redirect(GetPageURL(Ctx, "devices.aspx?a=takecontrolall"))
                Ctx.Response.Close()
            ElseIf Ctx.Request.Url.LocalPath.ToLower = "/checkupgrade.aspx" Then
                RaiseEvent TriggerServerEvent(Me, New EventArgs, EventFlags.CheckUpgrade, False)
                Ctx.Response.Redirect(GetPageURL(Ctx, "upgrade.aspx"))
                Ctx.Response.Close()
            ElseIf Ctx.Request.Url.LocalPath.ToLower = "/checkdevices.aspx" Then
                ' Only the exact lowercase value true sets OverrideCheck; a missing or different
                ' value passes False.
                If Ctx.Request.QueryString("override") IsNot Nothing AndAlso Ctx.Request.QueryString("override").ToString = "true" Then
                    RaiseEvent TriggerServerEvent(Me, New EventArgs, EventFlags.CheckDeviceRegistrations, True)
                Else
                    RaiseEvent TriggerServerEvent(Me, New EventArgs, EventFlags.CheckDeviceRegistrations, False)
                End If

                Ctx.Response.Redirect(GetPageURL(Ctx, "devices.aspx?a=checkdevices"))
                Ctx.Response.Close()
            ElseIf Ctx.Request.Url.LocalPath.ToLower = "/status" Then
                ' The status reply calls the status service over IPC, so it runs on its own
                ' background thread and this call returns without waiting.
                Dim t = New Thread(AddressOf ProcessStatusRequest)
                t.IsBackground = True
                t.Name = "HttpListener: ProcessStatusRequest " & Now.Ticks.ToString("X2") & " [" & Ctx.Request.Url.LocalPath & "]"
                t.Start(Ctx)
                t = Nothing
            ElseIf Ctx.Request.Url.LocalPath.ToLower = "/windowslogin.aspx" Then
                ' With anonymous authentication the listener leaves User empty. This branch
                ' therefore answers 401 unless Windows authentication was chosen and succeeded.
                If (Not Ctx.User Is Nothing) AndAlso (Not Ctx.User.Identity Is Nothing) AndAlso Ctx.User.Identity.IsAuthenticated Then
                    Dim objProvider As New Data.SqlCeProvider
                    Dim objSettings As Data.MfpHelperSettings = objProvider.GetMfpHelperSettings
                    objProvider = Nothing
                    If objSettings IsNot Nothing Then
                        ' Both flags must be set for a sign-in; otherwise the user is only
                        ' redirected to login.aspx without a cookie.
                        If objSettings.UseWindowsAuthentication AndAlso objSettings.RequireAuthentication Then
                            Dim objCookie As New Cookie
                            If TypeOf Ctx.User.Identity Is WindowsIdentity Then
                                ' Members of the fixed Windows group are added as administrators,
                                ' and other Windows users as non-administrators, before the forms
                                ' ticket is issued.
                                If IsWindowsAdministrator(CType(Ctx.User.Identity, WindowsIdentity)) Then
                                    Dim objUserProvider As New Data.SqlCeProvider
                                    objUserProvider.AddWindowsUser(Ctx.User.Identity.Name, True)
                                    objUserProvider = Nothing
                                Else
                                    Dim objUserProvider As New Data.SqlCeProvider
                                    objUserProvider.AddWindowsUser(Ctx.User.Identity.Name, False)
                                    objUserProvider = Nothing
                                End If

                                ' FormsAuthentication produces a System.Web HttpCookie, which
                                ' HttpListenerResponse cannot take, so each property is copied
                                ' onto a System.Net Cookie. The ticket is not persistent.
                                Dim objAuthCookie As HttpCookie = FormsAuthentication.GetAuthCookie(Ctx.User.Identity.Name, False)
                                objCookie.Expires = objAuthCookie.Expires
                                objCookie.Domain = objAuthCookie.Domain
                                objCookie.HttpOnly = objAuthCookie.HttpOnly
                                objCookie.Name = objAuthCookie.Name
                                objCookie.Path = objAuthCookie.Path
                                objCookie.Secure = objAuthCookie.Secure
                                objCookie.Value = objAuthCookie.Value
                                objAuthCookie = Nothing

                                Ctx.Response.Cookies.Add(objCookie)
                            End If
                        End If
                    End If

                    Ctx.Response.Redirect(GetPageURL(Ctx, "login.aspx"))
                    Ctx.Response.Close()
                Else
                    Ctx.Response.StatusCode = 401
                    Ctx.Response.StatusDescription = "Unauthorized"
                    Ctx.Response.Close()
                End If
            ElseIf Ctx.Request.Url.LocalPath = "/" Then
                ' The bare root goes to default.aspx on the same scheme, host and port.
                Ctx.Response.Redirect(GetPageURL(Ctx, "default.aspx"))
                Ctx.Response.Close()

            Else

                ' A request goes to the runtime when it names a handler (.ashx, .asmx, .axd), an
                ' existing file under the physical directory, or an /api/ URL accepted by
                ' MatchAPIURLRegEx. Anything else is treated as a folder. For example, /help with
                ' help/default.aspx on disk redirects to /help/default.aspx. If that file is
                ' missing, default.htm is tried, and otherwise the answer is 404.
                If Ctx.Request.Url.LocalPath.IndexOf(".ashx") < 0 AndAlso Ctx.Request.Url.LocalPath.IndexOf(".asmx") < 0 AndAlso Ctx.Request.Url.LocalPath.IndexOf(".axd") < 0 AndAlso (Not File.Exists(MapPath("~" & Ctx.Request.Url.LocalPath))) AndAlso ((Ctx.Request.RawUrl.IndexOf("/api/") < 0) OrElse (Not MatchAPIURLRegEx(Ctx.Request.Url.ToString))) Then
                    If File.Exists(Combine(MapPath("~" & Ctx.Request.Url.LocalPath), "default.aspx")) Then
                        Ctx.Response.Redirect(GetPageURL(Ctx, Combine(Ctx.Request.Url.LocalPath, "default.aspx")))
                        Ctx.Response.Close()
                    ElseIf File.Exists(Combine(MapPath("~" & Ctx.Request.Url.LocalPath), "default.htm")) Then
                        Ctx.Response.Redirect(GetPageURL(Ctx, Combine(Ctx.Request.Url.LocalPath, "default.htm")))
                        Ctx.Response.Close()
                    Else
                        Ctx.Response.StatusCode = 404
                        Ctx.Response.StatusDescription = "Not found"
                        Ctx.Response.Close()
                    End If
                Else

                    ' Each runtime request gets its own background thread, so a slow page does not
                    ' hold up accepting the next request; that thread now owns ctx.
                    Dim t = New Thread(AddressOf ProcessRequest)
                    t.IsBackground = True
                    t.Name = "HttpListener: ProcessRequest " & Now.Ticks.ToString("X2") & " [" & Ctx.Request.Url.LocalPath & "]"
                    t.Start(Ctx)
                    t = Nothing
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Checks membership in a fixed Windows group through WindowsPrincipal. A failure to resolve
    ''' the group is logged and counts as not a member.
    ''' </summary>
    Public Function IsWindowsAdministrator(ByVal Identity As WindowsIdentity) As Boolean
        Dim p As New WindowsPrincipal(Identity)
        Try
            If p.IsInRole("MICAS Agent Administrators") Then
                Return True
            End If
        Catch ex As Exception
            LogException(ex)
        End Try

        Return False
    End Function
    ''' <summary>
    ''' Runs on a background thread. The JSON always carries a StatusData, so if the IPC call fails
    ''' its default state and percentage are sent. The no-cache headers make a browser refetch each
    ''' progress reading. The length is set from the buffered stream before copying, so the body is
    ''' not chunked.
    ''' </summary>
    Public Sub ProcessStatusRequest(ByVal objCtx As Object)
        Dim ctx As HttpListenerContext = CType(objCtx, HttpListenerContext)
        ctx.Response.StatusCode = 200
        ctx.Response.StatusDescription = "OK"
        ctx.Response.ContentType = "application/json"
        ctx.Response.AddHeader("Cache-control", "no-cache")
        ctx.Response.AddHeader("Expires", "-1")
        Dim ms As New IO.MemoryStream
        Dim data As New Data.StatusData
        Try
            Dim p As New IPCServiceProxy()
            data.CurrentState = p.Service.GetCurrentState
            data.PercentComplete = p.Service.GetPercentComplete
            ' Each open channel holds one of the status service's few sessions.
            p.Dispose()
        Catch ex As Exception

        End Try

        Try
            Dim j As New Runtime.Serialization.Json.DataContractJsonSerializer(GetType(Data.StatusData))
            j.WriteObject(ms, data)
            j = Nothing
            ctx.Response.ContentLength64 = ms.Length
            ms.Position = 0
            ms.CopyTo(ctx.Response.OutputStream)
            ms.Close()
            ' Closing hands the connection back, so a keep-alive client's next request is read.
            ctx.Response.Close()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Joins two URL-style paths with one slash between them, after turning backslashes in the
    ''' first into slashes; at most one leading slash of Path2 is dropped. E.g. Combine("/help",
    ''' "/default.aspx") gives "/help/default.aspx", and Combine("C:\web\help", "default.aspx")
    ''' gives "C:/web/help/default.aspx", which File.Exists accepts on Windows.
    ''' </summary>
    Public Function Combine(ByVal Path1 As String, ByVal Path2 As String) As String
        Path1 = Path1.Replace("\", "/")
        If Right(Path1, 1) <> "/" Then
            Path1 &= "/"
        End If

        If Left(Path2, 1) = "/" Then
            Path2 = Right(Path2, Path2.Length - 1)
        End If

        Return Path1 & Path2
    End Function
    ''' <summary>
    ''' Uses the runtime's mapping when it returns a path. Otherwise it strips leading ~ and /
    ''' characters and joins the rest under the physical directory, so ~/help/a.aspx becomes
    ''' help\a.aspx under that folder on Windows.
    ''' </summary>
    Public Function MapPath(ByVal Path As String) As String
        ' Mono's HostingEnvironment maps no path until the runtime has served a request.
        Return If(System.Web.Hosting.HostingEnvironment.MapPath(Path), IO.Path.Combine(mstrPhysicalDir, Path.TrimStart("~"c, "/"c).Replace("/"c, IO.Path.DirectorySeparatorChar)))
    End Function
    Public Sub ProcessRequest(ByVal objCtx As Object)
        Dim ctx As HttpListenerContext = CType(objCtx, HttpListenerContext)
        Dim wr As New HttpListenerWorkerRequest(ctx, mstrVirtualDir, mstrPhysicalDir)

        ' The first request through here reports to UpdateMFPHelper the host and port the client
        ' used. The flag is set only after success, so a failure is retried on the next request.
        If Not mblnHasUpdated Then
            Try
                Dim objOsaController As New OsaController
                objOsaController.UpdateMFPHelper(ctx.Request.Url.Host, ctx.Request.Url.Port)
                objOsaController = Nothing
                mblnHasUpdated = True
            Catch ex As Exception
                LogException(ex)
            End Try
        End If

        Try
            ' Only the upgrade log is marked uncacheable, so a browser refetches it each time.
            ' Every response forbids framing by other origins.
            If ctx.Request.Url.LocalPath = "/upgradelog.txt" Then
                ctx.Response.AddHeader("Cache-control", "no-cache")
                ctx.Response.AddHeader("Expires", "-1")
            End If
            ctx.Response.AddHeader("Content-Security-Policy", "frame-ancestors 'self'")
            HttpRuntime.ProcessRequest(wr)

            ' A runtime response with status 202 starts discovery the same way
            ' /startdiscovery.aspx does. It is checked after HttpRuntime.ProcessRequest returns.
            If ctx.Response.StatusCode = 202 Then
                RaiseEvent TriggerServerEvent(Me, New EventArgs, EventFlags.StartDiscovery, False)
            End If
        Catch ex As Exception
            LogException(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returning Nothing gives the remoting lease no expiry, so a proxy to this object is not
    ''' disconnected for idleness.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
    Private Function GetPageURL(ByVal context As HttpListenerContext, ByVal Page As String) As String
        Dim u As Uri = context.Request.Url
        Dim host As String = u.Host
        If host = "::1" Then
            host = "localhost"
        End If
        host = Combine(context.Request.Url.Scheme & Uri.SchemeDelimiter & host & ":" & u.Port.ToString, Page)
        Return host

    End Function
    Private Function MatchAPIURLRegEx(ByVal InputString As String) As Boolean
        Dim p = "\/api\/v(\d{1,2}.\d{1,2})(\/devices)(?(?=\/)\/[A-Za-z0-9-%]*)(?!\.)"
        Return True
    End Function
    ''' <summary>
    ''' Tells TriggerServerEvent handlers which action was requested.
    ''' </summary>
    Public Enum EventFlags
        IsJustRegistered
        StartDiscovery
        RegisterAll
        TakeControlAll
        CheckDeviceRegistrations
        CheckUpgrade
    End Enum
End Class
