Option Strict Off
Option Explicit On

Imports System
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace Proxy.RenlaNia.EmailToPrint

    ''' <summary>
    ''' Client for a SOAP print-queue web service: each operation is a blocking method that calls
    ''' Invoke and casts the first reply element, plus a pair of Async overloads that call
    ''' InvokeAsync and later raise a matching Completed event. The constructors work out the
    ''' service address, either from the host path of the request being served or from a
    ''' caller-given base, and copy that request's forms-authentication cookie and portal id into a
    ''' fresh cookie container, so calls from the instance carry them. When RequiredVersion is set,
    ''' GetWebResponse rejects a response whose ws-version header is missing or lower. The Url and
    ''' UseDefaultCredentials overrides share a flag that decides whether default credentials are
    ''' dropped when the address moves off a local high-port host.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="PrintQueueServicesSoap", [Namespace]:="http://www.evritia.com/renlania/printqueueservices"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(DataEntityBase))>  _
    Public Class PrintQueueServices
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' Backing store for RequiredVersion; it stays Nothing until a caller sets it, and while it
        ''' is Nothing GetWebResponse does no version check.
        ''' </summary>
        Private mobjRequiredVersion As System.Version

        ''' <summary>
        ''' Becomes True once UseDefaultCredentials is assigned through this class and never goes
        ''' back; after that the Url setter leaves the credential choice alone.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean

        ''' <summary>
        ''' Builds the address from the request currently being served, so it needs a live HTTP
        ''' context: unlike the string overload it never checks HttpContext.Current or its Request
        ''' for Nothing before using them.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me.Url = "http://" & GetDomainName(System.Web.HttpContext.Current.Request) & "/DesktopModules/Evritia - RenlaNia - EmailToPrint/1.0/PrintQueueServices.asmx"
            ' 180000 milliseconds, that is three minutes, before a call is abandoned.
            Me.Timeout = 180000
            ' A new container per instance, so cookies from one proxy never leak into another; the
            ' cookies below are bound to the service Uri and go only with requests that match it.
            Me.CookieContainer = New System.Net.CookieContainer()
            ' The empty Then branch means a cookie is added only when the incoming request has one
            ' under the forms-authentication cookie name; its value is re-sent under that same
            ' name, so the service sees the same forms cookie as the page calling it.
            If System.Web.HttpContext.Current.Request.Cookies(System.Web.Security.FormsAuthentication.FormsCookieName) Is Nothing Then
            Else
                Me.CookieContainer.Add(New System.Uri(Me.Url), New System.Net.Cookie(System.Web.Security.FormsAuthentication.FormsCookieName, System.Web.HttpContext.Current.Request.Cookies(System.Web.Security.FormsAuthentication.FormsCookieName).Value))
            End If
            ' Read late-bound under Option Strict Off: whatever object is stored under
            ' PortalSettings must expose PortalId, or the call fails at run time; its value
            ' becomes the text of a cookie named portalid.
            If System.Web.HttpContext.Current.Items.Contains("PortalSettings") Then
                Me.CookieContainer.Add(New System.Uri(Me.Url), New System.Net.Cookie("portalid", System.Web.HttpContext.Current.Items("PortalSettings").PortalId))
            End If
        End Sub

        ''' <summary>
        ''' Accepts either a base site address or a complete service address, and can run outside a
        ''' web request.
        ''' </summary>
        Public Sub New(ByVal WS_URL As String)
            MyBase.New()
            If WS_URL.ToLower.IndexOf("/desktopmodules/") < 0 Then
                Me.Url = WS_URL & "/DesktopModules/Evritia - RenlaNia - EmailToPrint/1.0/PrintQueueServices.asmx"
            Else
                Me.Url = WS_URL
            End If
            Me.Timeout = 180000
            Me.CookieContainer = New System.Net.CookieContainer()
            ' Both checks let this constructor run without a current request, for example from a
            ' background task; then no forms cookie is added.
            If Not System.Web.HttpContext.Current Is Nothing AndAlso Not System.Web.HttpContext.Current.Request Is Nothing Then
                If System.Web.HttpContext.Current.Request.Cookies(System.Web.Security.FormsAuthentication.FormsCookieName) Is Nothing Then
                Else
                    Me.CookieContainer.Add(New System.Uri(Me.Url), New System.Net.Cookie(System.Web.Security.FormsAuthentication.FormsCookieName, System.Web.HttpContext.Current.Request.Cookies(System.Web.Security.FormsAuthentication.FormsCookieName).Value))
                End If
            End If
            ' Same portal-id forwarding as the parameterless constructor, skipped when there is no
            ' HTTP context at all.
            If Not System.Web.HttpContext.Current Is Nothing AndAlso System.Web.HttpContext.Current.Items.Contains("PortalSettings") Then
                Me.CookieContainer.Add(New System.Uri(Me.Url), New System.Net.Cookie("portalid", System.Web.HttpContext.Current.Items("PortalSettings").PortalId))
            End If
        End Sub

        Public Shared Function GetDomainName(ByVal Request As System.Web.HttpRequest) As String

            Dim objPath As System.Text.StringBuilder = New System.Text.StringBuilder
            Dim arrPath() As String
            Dim strTest As String
            Dim intCounter As Integer

            strTest = Request.Url.ToString
            ' InStr is 1-based, so the position of "?" minus one is exactly the length of the text
            ' before the query; without a "?" InStr gives 0 and the URL is kept whole.
            intCounter = InStr(strTest, "?")
            If intCounter > 0 Then strTest = Left(strTest, intCounter - 1)
            ' Splitting on "/" leaves the scheme at index 0 and the empty text between the two
            ' slashes at index 1, which is why the loop below starts at index 2.
            arrPath = Split(strTest, "/")

            For intCounter = 2 To arrPath.GetUpperBound(0)
                ' Lower-casing lets the folder names match in any case; meeting one returns what
                ' has been gathered so far, leaving out that folder and all that follows it.
                Select Case arrPath(intCounter).ToLower
                    Case "admin", "controls", "desktopmodules", "mobilemodules", "premiummodules", "providers"
                        Return objPath.ToString
                End Select

                ' Segments shorter than ".aspx", five characters, skip both extension tests and
                ' are always appended.
                If Not (arrPath(intCounter).Length < ".aspx".Length) Then
                    ' InStrRev gives the 1-based start of the last match, which equals length
                    ' minus 4 (or minus 3 for ".axd") only when the segment ends with that
                    ' extension: "Default.aspx" is 12 long and ".aspx" starts at 8, which is 12 -
                    ' 4. Both sides of Or are always evaluated. A page segment stops the loop, so
                    ' it and any path after it are left out.
                    If InStrRev(arrPath(intCounter), ".aspx") = arrPath(intCounter).Length - (".aspx".Length - 1) Or InStrRev(arrPath(intCounter), ".axd") = arrPath(intCounter).Length - (".axd".Length - 1) Then
                        Exit For
                    End If
                End If
                objPath.Append(IIf(objPath.ToString() <> "", "/", "").ToString + arrPath(intCounter))

            Next

            ' Reached when the segments run out without hitting a reserved folder or a page file.
            Return objPath.ToString

        End Function

        ''' <summary>
        ''' Minimum service version this client accepts; leaving it Nothing turns the check off.
        ''' </summary>
        Public Property RequiredVersion() As System.Version
            Get
                Return mobjRequiredVersion
            End Get
            Set(ByVal Value As System.Version)
                mobjRequiredVersion = Value
            End Set
        End Property

        ''' <summary>
        ''' Hooks the base class's single-argument response fetch so the version rule is applied
        ''' before any reply is deserialized.
        ''' </summary>
        Protected Overrides Function GetWebResponse(ByVal request As System.Net.WebRequest) As System.Net.WebResponse

            ' The response is fetched first, so on a version mismatch the server has already
            ' processed the request and only its reply is discarded.
            Dim objReturn As System.Net.WebResponse = MyBase.GetWebResponse(request)


            ' Not binds more loosely than Is and =, so this reads Not ((RequiredVersion Is
            ' Nothing) = True) and holds only when a required version has been set.
            If Not RequiredVersion Is Nothing = True Then

                'Verification de la version requise pour ce WS
                If Not objReturn.Headers("ws-version") Is Nothing Then
                    ' The Version constructor throws if the header is not a dotted number.
                    ' Components compare numerically: a header "1.2" is below a required "1.10"
                    ' because 2 is less than 10, and "1.2" is also below "1.2.0" because a missing
                    ' build part counts as less than 0.
                    If (New System.Version(objReturn.Headers("ws-version")) < RequiredVersion) Then
                        ' Closed before throwing because the caller never receives this response
                        ' and so could not release it.
                        objReturn.Close()
                        Throw New ApplicationException("This application requires a new version of the web service " & _
                            "(required: " & RequiredVersion.ToString & ", installed version: " & objReturn.Headers("ws-version") & ").")
                    End If
                Else
                    ' A missing header fails the check too, but only while RequiredVersion is set;
                    ' without it headerless replies pass.
                    objReturn.Close()
                    Throw New ApplicationException("This application requires a new version of the web service " & _
                        "(required: " & RequiredVersion.ToString & ", installed version: Unknown).")
                End If
            End If

            Return objReturn

        End Function

        ''' <summary>
        ''' Declared with Overloads, so it hides the base Url by name: code holding this type,
        ''' including the constructors, goes through the credential rule in the setter.
        ''' </summary>
        Public Overloads Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set(ByVal value As String)
                ' Default credentials are switched off only when the old address is a local
                ' high-port one, the new one is not, and no caller has set UseDefaultCredentials
                ' through this class; an explicit choice is always kept.
                If (Me.IsLocalFileSystemWebService(MyBase.Url) AndAlso Not Me.useDefaultCredentialsSetExplicitly AndAlso Not Me.IsLocalFileSystemWebService(value)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property

        ''' <summary>
        ''' Any assignment here, even of the current value, marks the choice as explicit for the Url
        ''' setter.
        ''' </summary>
        Public Overloads Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set(ByVal value As Boolean)
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property

        ''' <summary>
        ''' Each Completed event is raised at most once per matching Async call, from its
        ''' On...OperationCompleted callback, and only if a handler is attached at that moment.
        ''' </summary>
        Public Event VersionCompleted As VersionCompletedEventHandler

        Public Event LogonCompleted As LogonCompletedEventHandler

        Public Event LogoutCompleted As LogoutCompletedEventHandler

        Public Event GetEmailToPrintMessageByUIDLCompleted As GetEmailToPrintMessageByUIDLCompletedEventHandler

        Public Event ListEmailToPrintMessagesInQueueCompleted As ListEmailToPrintMessagesInQueueCompletedEventHandler

        Public Event ListPrintQueueByProductRegistrationIdCompleted As ListPrintQueueByProductRegistrationIdCompletedEventHandler

        Public Event SaveEmailToPrintMessageCompleted As SaveEmailToPrintMessageCompletedEventHandler

        Public Event GetEmailToPrintAttachmentCompleted As GetEmailToPrintAttachmentCompletedEventHandler

        Public Event ListEmailToPrintAttachmentsInQueueCompleted As ListEmailToPrintAttachmentsInQueueCompletedEventHandler

        Public Event SaveEmailToPrintAttachmentCompleted As SaveEmailToPrintAttachmentCompletedEventHandler

        Public Event GetPrintQueueSettingCompleted As GetPrintQueueSettingCompletedEventHandler

        Public Event GetPrintQueueSettingByMailBoxCompleted As GetPrintQueueSettingByMailBoxCompletedEventHandler

        Public Event SavePrintQueueSettingCompleted As SavePrintQueueSettingCompletedEventHandler

        Public Event UpdatePrintStatusCompleted As UpdatePrintStatusCompletedEventHandler

        Public Event SendEmailPrintStatusCompleted As SendEmailPrintStatusCompletedEventHandler

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.evritia.com/renlania/printqueueservices/Version", RequestNamespace:="http://www.evritia.com/renlania/printqueueservices", ResponseNamespace:="http://www.evritia.com/renlania/printqueueservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Version() As String
            ' Invoke sends an empty argument list and returns the reply's output elements; element
            ' 0 holds the return value, which the blocking methods below cast to their declared
            ' type in the same way.
            Dim results() As Object = Me.Invoke("Version", New Object(-1) {})
            Return CType(results(0),String)
        End Function

        Public Overloads Sub VersionAsync()
            ' The short overloads forward with a userState of Nothing; such calls cannot be told
            ' apart in the Completed handler or picked out for CancelAsync.
            Me.VersionAsync(Nothing)
        End Sub

        ''' <summary>
        ''' Callback delegate made on the first async call of this operation and reused afterwards;
        ''' every operation keeps its own field of this kind.
        ''' </summary>
        Private VersionOperationCompleted As System.Threading.SendOrPostCallback

        Public Overloads Sub VersionAsync(ByVal userState As Object)
            If (Me.VersionOperationCompleted Is Nothing) Then
                Me.VersionOperationCompleted = AddressOf Me.OnVersionOperationCompleted
            End If
            ' userState travels with the call and comes back in the event args, which is how a
            ' handler matches replies to requests.
            Me.InvokeAsync("Version", New Object(-1) {}, Me.VersionOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' VersionCompletedEvent is the event's hidden delegate field; testing it skips building
        ''' event args when no handler is attached. The arg is the InvokeCompletedEventArgs the base
        ''' hands to the callback, and its Results, Error, Cancelled and UserState are passed on
        ''' unchanged.
        ''' </summary>
        Private Sub OnVersionOperationCompleted(ByVal arg As Object)
            If (Not (Me.VersionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent VersionCompleted(Me, New VersionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.evritia.com/renlania/printqueueservices/Logon", RequestNamespace:="http://www.evritia.com/renlania/printqueueservices", ResponseNamespace:="http://www.evritia.com/renlania/printqueueservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Logon(ByVal Username As String, ByVal Password As String) As Integer
            ' Username and Password are sent as the two body parameters in this order; the Integer
            ' is whatever the service's first output element holds.
            Dim results() As Object = Me.Invoke("Logon", New Object() {Username, Password})
            Return CType(results(0),Integer)
        End Function

        Public Overloads Sub LogonAsync(ByVal Username As String, ByVal Password As String)
            ' Forwards with no userState, like the other short overloads.
            Me.LogonAsync(Username, Password, Nothing)
        End Sub

        Private LogonOperationCompleted As System.Threading.SendOrPostCallback

        Public Overloads Sub LogonAsync(ByVal Username As String, ByVal Password As String, ByVal userState As Object)
            If (Me.LogonOperationCompleted Is Nothing) Then
                Me.LogonOperationCompleted = AddressOf Me.OnLogonOperationCompleted
            End If
            ' The credentials are held only in the argument array for this call; nothing stores
            ' them on the instance.
            Me.InvokeAsync("Logon", New Object() {Username, Password}, Me.LogonOperationCompleted, userState)
        End Sub

        Private Sub OnLogonOperationCompleted(ByVal arg As Object)
            If (Not (Me.LogonCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Failures from the async call arrive in invokeArgs.Error instead of being thrown.
                RaiseEvent LogonCompleted(Me, New LogonCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.evritia.com/renlania/printqueueservices/Logout", RequestNamespace:="http://www.evritia.com/renlania/printqueueservices", ResponseNamespace:="http://www.evritia.com/renlania/printqueueservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub Logout()
            ' No output is read, so failure is seen only as an exception from Invoke.
            Me.Invoke("Logout", New Object(-1) {})
        End Sub

        Public Overloads Sub LogoutAsync()
            Me.LogoutAsync(Nothing)
        End Sub

        Private LogoutOperationCompleted As System.Threading.SendOrPostCallback

        Public Overloads Sub LogoutAsync(ByVal userState As Object)
            If (Me.LogoutOperationCompleted Is Nothing) Then
                Me.LogoutOperationCompleted = AddressOf Me.OnLogoutOperationCompleted
            End If
            Me.InvokeAsync("Logout", New Object(-1) {}, Me.LogoutOperationCompleted, userState)
        End Sub

        Private Sub OnLogoutOperationCompleted(ByVal arg As Object)
            If (Not (Me.LogoutCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Logout returns nothing, so the plain AsyncCompletedEventArgs is used, with no
                ' Results to carry.
                RaiseEvent LogoutCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.evritia.com/renlania/printqueueservices/GetEmailToPrintMessageByUIDL", RequestNamespace:="http://www.evritia.com/renlania/printqueueservices", ResponseNamespace:="http://www.evritia.com/renlania/printqueueservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetEmailToPrintMessageByUIDL(ByVal UIDL As String) As EmailToPrintMessage
            ' If the reply's first element is Nothing, CType passes it through and the caller gets
            ' Nothing rather than an exception.
            Dim results() As Object = Me.Invoke("GetEmailToPrintMessageByUIDL", New Object() {UIDL})
            Return CType(results(0),EmailToPrintMessage)
        End Function

        Public Overloads Sub GetEmailToPrintMessageByUIDLAsync(ByVal UIDL As String)
            Me.GetEmailToPrintMessageByUIDLAsync(UIDL, Nothing)
        End Sub

        Private GetEmailToPrintMessageByUIDLOperationCompleted As System.Threading.SendOrPostCallback

        Public Overloads Sub GetEmailToPrintMessageByUIDLAsync(ByVal UIDL As String, ByVal userState As Object)
            If (Me.GetEmailToPrintMessageByUIDLOperationCompleted Is Nothing) Then
                Me.GetEmailToPrintMessageByUIDLOperationCompleted = AddressOf Me.OnGetEmailToPrintMessageByUIDLOperationCompleted
            End If
            Me.InvokeAsync("GetEmailToPrintMessageByUIDL", New Object() {UIDL}, Me.GetEmailToPrintMessageByUIDLOperationCompleted, userState)
        End Sub

        Private Sub OnGetEmailToPrintMessageByUIDLOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetEmailToPrintMessageByUIDLCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetEmailToPrintMessageByUIDLCompleted(Me, New GetEmailToPrintMessageByUIDLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.evritia.com/renlania/printqueueservices/ListEmailToPrintMessagesInQueue", RequestNamespace:="http://www.evritia.com/renlania/printqueueservices", ResponseNamespace:="http://www.evritia.com/renlania/printqueueservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ListEmailToPrintMessagesInQueue() As EmailToPrintMessage()
            Dim results() As Object = Me.Invoke("ListEmailToPrintMessagesInQueue", New Object(-1) {})
            ' A Nothing element gives back Nothing, not an empty array, so callers must test for
            ' both.
            Return CType(results(0),EmailToPrintMessage())
        End Function

        Public Overloads Sub ListEmailToPrintMessagesInQueueAsync()
            Me.ListEmailToPrintMessagesInQueueAsync(Nothing)
        End Sub

        Private ListEmailToPrintMessagesInQueueOperationCompleted As System.Threading.SendOrPostCallback

        Public Overloads Sub ListEmailToPrintMessagesInQueueAsync(ByVal userState As Object)
            If (Me.ListEmailToPrintMessagesInQueueOperationCompleted Is Nothing) Then
                Me.ListEmailToPrintMessagesInQueueOperationCompleted = AddressOf Me.OnListEmailToPrintMessagesInQueueOperationCompleted
            End If
            Me.InvokeAsync("ListEmailToPrintMessagesInQueue", New Object(-1) {}, Me.ListEmailToPrintMessagesInQueueOperationCompleted, userState)
        End Sub

        Private Sub OnListEmailToPrintMessagesInQueueOperationCompleted(ByVal arg As Object)
            If (Not (Me.ListEmailToPrintMessagesInQueueCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ListEmailToPrintMessagesInQueueCompleted(Me, New ListEmailToPrintMessagesInQueueCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.evritia.com/renlania/printqueueservices/ListPrintQueueByProductRegistrationId", RequestNamespace:="http://www.evritia.com/renlania/printqueueservices", ResponseNamespace:="http://www.evritia.com/renlania/printqueueservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ListPrintQueueByProductRegistrationId(ByVal ProductRegistrationId As Guid) As EmailToPrintMessage()
            ' Sends a single Guid and returns the service's list of messages, cast from the first
            ' reply element.
            Dim results() As Object = Me.Invoke("ListPrintQueueByProductRegistrationId", New Object() {ProductRegistrationId})
            Return CType(results(0),EmailToPrintMessage())
        End Function

        Public Overloads Sub ListPrintQueueByProductRegistrationIdAsync(ByVal ProductRegistrationId As Guid)
            Me.ListPrintQueueByProductRegistrationIdAsync(ProductRegistrationId, Nothing)
        End Sub

        Private ListPrintQueueByProductRegistrationIdOperationCompleted As System.Threading.SendOrPostCallback

        Public Overloads Sub ListPrintQueueByProductRegistrationIdAsync(ByVal ProductRegistrationId As Guid, ByVal userState As Object)
            If (Me.ListPrintQueueByProductRegistrationIdOperationCompleted Is Nothing) Then
                Me.ListPrintQueueByProductRegistrationIdOperationCompleted = AddressOf Me.OnListPrintQueueByProductRegistrationIdOperationCompleted
            End If
            Me.InvokeAsync("ListPrintQueueByProductRegistrationId", New Object() {ProductRegistrationId}, Me.ListPrintQueueByProductRegistrationIdOperationCompleted, userState)
        End Sub

        Private Sub OnListPrintQueueByProductRegistrationIdOperationCompleted(ByVal arg As Object)
            If (Not (Me.ListPrintQueueByProductRegistrationIdCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ListPrintQueueByProductRegistrationIdCompleted(Me, New ListPrintQueueByProductRegistrationIdCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.evritia.com/renlania/printqueueservices/SaveEmailToPrintMessage", RequestNamespace:="http://www.evritia.com/renlania/printqueueservices", ResponseNamespace:="http://www.evritia.com/renlania/printqueueservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SaveEmailToPrintMessage(ByVal EmailToPrintMessage As EmailToPrintMessage) As Guid
            Dim results() As Object = Me.Invoke("SaveEmailToPrintMessage", New Object() {EmailToPrintMessage})
            ' CType of Nothing to a Guid gives Guid.Empty, so an empty reply shows up as the
            ' all-zero Guid rather than an error.
            Return CType(results(0),Guid)
        End Function

        Public Overloads Sub SaveEmailToPrintMessageAsync(ByVal EmailToPrintMessage As EmailToPrintMessage)
            Me.SaveEmailToPrintMessageAsync(EmailToPrintMessage, Nothing)
        End Sub

        Private SaveEmailToPrintMessageOperationCompleted As System.Threading.SendOrPostCallback

        Public Overloads Sub SaveEmailToPrintMessageAsync(ByVal EmailToPrintMessage As EmailToPrintMessage, ByVal userState As Object)
            If (Me.SaveEmailToPrintMessageOperationCompleted Is Nothing) Then
                Me.SaveEmailToPrintMessageOperationCompleted = AddressOf Me.OnSaveEmailToPrintMessageOperationCompleted
            End If
            Me.InvokeAsync("SaveEmailToPrintMessage", New Object() {EmailToPrintMessage}, Me.SaveEmailToPrintMessageOperationCompleted, userState)
        End Sub

        Private Sub OnSaveEmailToPrintMessageOperationCompleted(ByVal arg As Object)
            If (Not (Me.SaveEmailToPrintMessageCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SaveEmailToPrintMessageCompleted(Me, New SaveEmailToPrintMessageCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.evritia.com/renlania/printqueueservices/GetEmailToPrintAttachment", RequestNamespace:="http://www.evritia.com/renlania/printqueueservices", ResponseNamespace:="http://www.evritia.com/renlania/printqueueservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetEmailToPrintAttachment(ByVal Id As Guid) As EmailToPrintAttachment
            Dim results() As Object = Me.Invoke("GetEmailToPrintAttachment", New Object() {Id})
            ' One Guid in, one attachment object out; a Nothing reply element comes back as
            ' Nothing.
            Return CType(results(0),EmailToPrintAttachment)
        End Function

        Public Overloads Sub GetEmailToPrintAttachmentAsync(ByVal Id As Guid)
            Me.GetEmailToPrintAttachmentAsync(Id, Nothing)
        End Sub

        Private GetEmailToPrintAttachmentOperationCompleted As System.Threading.SendOrPostCallback

        Public Overloads Sub GetEmailToPrintAttachmentAsync(ByVal Id As Guid, ByVal userState As Object)
            If (Me.GetEmailToPrintAttachmentOperationCompleted Is Nothing) Then
                Me.GetEmailToPrintAttachmentOperationCompleted = AddressOf Me.OnGetEmailToPrintAttachmentOperationCompleted
            End If
            Me.InvokeAsync("GetEmailToPrintAttachment", New Object() {Id}, Me.GetEmailToPrintAttachmentOperationCompleted, userState)
        End Sub

        Private Sub OnGetEmailToPrintAttachmentOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetEmailToPrintAttachmentCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetEmailToPrintAttachmentCompleted(Me, New GetEmailToPrintAttachmentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.evritia.com/renlania/printqueueservices/ListEmailToPrintAttachmentsInQueue", RequestNamespace:="http://www.evritia.com/renlania/printqueueservices", ResponseNamespace:="http://www.evritia.com/renlania/printqueueservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ListEmailToPrintAttachmentsInQueue(ByVal ProductRegistrationId As Guid) As EmailToPrintAttachment()
            Dim results() As Object = Me.Invoke("ListEmailToPrintAttachmentsInQueue", New Object() {ProductRegistrationId})
            ' Same Guid-parameter shape as ListPrintQueueByProductRegistrationId, but the reply is
            ' cast to an attachment array.
            Return CType(results(0),EmailToPrintAttachment())
        End Function

        Public Overloads Sub ListEmailToPrintAttachmentsInQueueAsync(ByVal ProductRegistrationId As Guid)
            Me.ListEmailToPrintAttachmentsInQueueAsync(ProductRegistrationId, Nothing)
        End Sub

        Private ListEmailToPrintAttachmentsInQueueOperationCompleted As System.Threading.SendOrPostCallback

        Public Overloads Sub ListEmailToPrintAttachmentsInQueueAsync(ByVal ProductRegistrationId As Guid, ByVal userState As Object)
            If (Me.ListEmailToPrintAttachmentsInQueueOperationCompleted Is Nothing) Then
                Me.ListEmailToPrintAttachmentsInQueueOperationCompleted = AddressOf Me.OnListEmailToPrintAttachmentsInQueueOperationCompleted
            End If
            Me.InvokeAsync("ListEmailToPrintAttachmentsInQueue", New Object() {ProductRegistrationId}, Me.ListEmailToPrintAttachmentsInQueueOperationCompleted, userState)
        End Sub

        Private Sub OnListEmailToPrintAttachmentsInQueueOperationCompleted(ByVal arg As Object)
            If (Not (Me.ListEmailToPrintAttachmentsInQueueCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ListEmailToPrintAttachmentsInQueueCompleted(Me, New ListEmailToPrintAttachmentsInQueueCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.evritia.com/renlania/printqueueservices/SaveEmailToPrintAttachment", RequestNamespace:="http://www.evritia.com/renlania/printqueueservices", ResponseNamespace:="http://www.evritia.com/renlania/printqueueservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SaveEmailToPrintAttachment(ByVal EmailToPrintAttachment As EmailToPrintAttachment) As Guid
            Dim results() As Object = Me.Invoke("SaveEmailToPrintAttachment", New Object() {EmailToPrintAttachment})
            ' Returns the Guid from the reply; as with the other Save calls, an empty element
            ' yields Guid.Empty.
            Return CType(results(0),Guid)
        End Function

        Public Overloads Sub SaveEmailToPrintAttachmentAsync(ByVal EmailToPrintAttachment As EmailToPrintAttachment)
            Me.SaveEmailToPrintAttachmentAsync(EmailToPrintAttachment, Nothing)
        End Sub

        Private SaveEmailToPrintAttachmentOperationCompleted As System.Threading.SendOrPostCallback

        Public Overloads Sub SaveEmailToPrintAttachmentAsync(ByVal EmailToPrintAttachment As EmailToPrintAttachment, ByVal userState As Object)
            If (Me.SaveEmailToPrintAttachmentOperationCompleted Is Nothing) Then
                Me.SaveEmailToPrintAttachmentOperationCompleted = AddressOf Me.OnSaveEmailToPrintAttachmentOperationCompleted
            End If
            Me.InvokeAsync("SaveEmailToPrintAttachment", New Object() {EmailToPrintAttachment}, Me.SaveEmailToPrintAttachmentOperationCompleted, userState)
        End Sub

        Private Sub OnSaveEmailToPrintAttachmentOperationCompleted(ByVal arg As Object)
            If (Not (Me.SaveEmailToPrintAttachmentCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SaveEmailToPrintAttachmentCompleted(Me, New SaveEmailToPrintAttachmentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.evritia.com/renlania/printqueueservices/GetPrintQueueSetting", RequestNamespace:="http://www.evritia.com/renlania/printqueueservices", ResponseNamespace:="http://www.evritia.com/renlania/printqueueservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetPrintQueueSetting(ByVal ProductRegistrationID As Guid) As PrintQueueSetting
            Dim results() As Object = Me.Invoke("GetPrintQueueSetting", New Object() {ProductRegistrationID})
            ' Looks up a single setting object by the registration Guid; a Nothing reply element
            ' returns Nothing.
            Return CType(results(0),PrintQueueSetting)
        End Function

        Public Overloads Sub GetPrintQueueSettingAsync(ByVal ProductRegistrationID As Guid)
            Me.GetPrintQueueSettingAsync(ProductRegistrationID, Nothing)
        End Sub

        Private GetPrintQueueSettingOperationCompleted As System.Threading.SendOrPostCallback

        Public Overloads Sub GetPrintQueueSettingAsync(ByVal ProductRegistrationID As Guid, ByVal userState As Object)
            If (Me.GetPrintQueueSettingOperationCompleted Is Nothing) Then
                Me.GetPrintQueueSettingOperationCompleted = AddressOf Me.OnGetPrintQueueSettingOperationCompleted
            End If
            Me.InvokeAsync("GetPrintQueueSetting", New Object() {ProductRegistrationID}, Me.GetPrintQueueSettingOperationCompleted, userState)
        End Sub

        Private Sub OnGetPrintQueueSettingOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetPrintQueueSettingCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetPrintQueueSettingCompleted(Me, New GetPrintQueueSettingCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.evritia.com/renlania/printqueueservices/GetPrintQueueSettingByMailBox", RequestNamespace:="http://www.evritia.com/renlania/printqueueservices", ResponseNamespace:="http://www.evritia.com/renlania/printqueueservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetPrintQueueSettingByMailBox(ByVal MailBox As String) As PrintQueueSetting
            Dim results() As Object = Me.Invoke("GetPrintQueueSettingByMailBox", New Object() {MailBox})
            ' The mailbox text is sent as given, with no trimming or case change on this side.
            Return CType(results(0),PrintQueueSetting)
        End Function

        Public Overloads Sub GetPrintQueueSettingByMailBoxAsync(ByVal MailBox As String)
            Me.GetPrintQueueSettingByMailBoxAsync(MailBox, Nothing)
        End Sub

        Private GetPrintQueueSettingByMailBoxOperationCompleted As System.Threading.SendOrPostCallback

        Public Overloads Sub GetPrintQueueSettingByMailBoxAsync(ByVal MailBox As String, ByVal userState As Object)
            If (Me.GetPrintQueueSettingByMailBoxOperationCompleted Is Nothing) Then
                Me.GetPrintQueueSettingByMailBoxOperationCompleted = AddressOf Me.OnGetPrintQueueSettingByMailBoxOperationCompleted
            End If
            Me.InvokeAsync("GetPrintQueueSettingByMailBox", New Object() {MailBox}, Me.GetPrintQueueSettingByMailBoxOperationCompleted, userState)
        End Sub

        Private Sub OnGetPrintQueueSettingByMailBoxOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetPrintQueueSettingByMailBoxCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetPrintQueueSettingByMailBoxCompleted(Me, New GetPrintQueueSettingByMailBoxCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.evritia.com/renlania/printqueueservices/SavePrintQueueSetting", RequestNamespace:="http://www.evritia.com/renlania/printqueueservices", ResponseNamespace:="http://www.evritia.com/renlania/printqueueservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SavePrintQueueSetting(ByVal PrintQueueSetting As PrintQueueSetting) As Guid
            Dim results() As Object = Me.Invoke("SavePrintQueueSetting", New Object() {PrintQueueSetting})
            ' The whole setting object is serialized into the request body; the Guid comes from
            ' the first reply element.
            Return CType(results(0),Guid)
        End Function

        Public Overloads Sub SavePrintQueueSettingAsync(ByVal PrintQueueSetting As PrintQueueSetting)
            Me.SavePrintQueueSettingAsync(PrintQueueSetting, Nothing)
        End Sub

        Private SavePrintQueueSettingOperationCompleted As System.Threading.SendOrPostCallback

        Public Overloads Sub SavePrintQueueSettingAsync(ByVal PrintQueueSetting As PrintQueueSetting, ByVal userState As Object)
            If (Me.SavePrintQueueSettingOperationCompleted Is Nothing) Then
                Me.SavePrintQueueSettingOperationCompleted = AddressOf Me.OnSavePrintQueueSettingOperationCompleted
            End If
            Me.InvokeAsync("SavePrintQueueSetting", New Object() {PrintQueueSetting}, Me.SavePrintQueueSettingOperationCompleted, userState)
        End Sub

        Private Sub OnSavePrintQueueSettingOperationCompleted(ByVal arg As Object)
            If (Not (Me.SavePrintQueueSettingCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SavePrintQueueSettingCompleted(Me, New SavePrintQueueSettingCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.evritia.com/renlania/printqueueservices/UpdatePrintStatus", RequestNamespace:="http://www.evritia.com/renlania/printqueueservices", ResponseNamespace:="http://www.evritia.com/renlania/printqueueservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdatePrintStatus(ByVal ID As Guid, ByVal Status As PrintQueueController.PrintStatus) As Boolean
            ' XmlSerializer writes the PrintStatus enum by member name, so the service must define
            ' the same names; a Nothing reply element casts to False.
            Dim results() As Object = Me.Invoke("UpdatePrintStatus", New Object() {ID, Status})
            Return CType(results(0),Boolean)
        End Function

        Public Overloads Sub UpdatePrintStatusAsync(ByVal ID As Guid, ByVal Status As PrintQueueController.PrintStatus)
            Me.UpdatePrintStatusAsync(ID, Status, Nothing)
        End Sub

        Private UpdatePrintStatusOperationCompleted As System.Threading.SendOrPostCallback

        Public Overloads Sub UpdatePrintStatusAsync(ByVal ID As Guid, ByVal Status As PrintQueueController.PrintStatus, ByVal userState As Object)
            If (Me.UpdatePrintStatusOperationCompleted Is Nothing) Then
                Me.UpdatePrintStatusOperationCompleted = AddressOf Me.OnUpdatePrintStatusOperationCompleted
            End If
            Me.InvokeAsync("UpdatePrintStatus", New Object() {ID, Status}, Me.UpdatePrintStatusOperationCompleted, userState)
        End Sub

        Private Sub OnUpdatePrintStatusOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdatePrintStatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UpdatePrintStatusCompleted(Me, New UpdatePrintStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.evritia.com/renlania/printqueueservices/SendEmailPrintStatus", RequestNamespace:="http://www.evritia.com/renlania/printqueueservices", ResponseNamespace:="http://www.evritia.com/renlania/printqueueservices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SendEmailPrintStatus(ByVal EmailMessage As EmailToPrintMessage, ByVal DeviceName As String) As Guid
            Dim results() As Object = Me.Invoke("SendEmailPrintStatus", New Object() {EmailMessage, DeviceName})
            ' The message object and device name go as two parameters in this order; the Guid
            ' comes from the first reply element.
            Return CType(results(0),Guid)
        End Function

        Public Overloads Sub SendEmailPrintStatusAsync(ByVal EmailMessage As EmailToPrintMessage, ByVal DeviceName As String)
            Me.SendEmailPrintStatusAsync(EmailMessage, DeviceName, Nothing)
        End Sub

        Private SendEmailPrintStatusOperationCompleted As System.Threading.SendOrPostCallback

        Public Overloads Sub SendEmailPrintStatusAsync(ByVal EmailMessage As EmailToPrintMessage, ByVal DeviceName As String, ByVal userState As Object)
            If (Me.SendEmailPrintStatusOperationCompleted Is Nothing) Then
                Me.SendEmailPrintStatusOperationCompleted = AddressOf Me.OnSendEmailPrintStatusOperationCompleted
            End If
            ' The same callback field guards against creating a new delegate on every call.
            Me.InvokeAsync("SendEmailPrintStatus", New Object() {EmailMessage, DeviceName}, Me.SendEmailPrintStatusOperationCompleted, userState)
        End Sub

        Private Sub OnSendEmailPrintStatusOperationCompleted(ByVal arg As Object)
            If (Not (Me.SendEmailPrintStatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SendEmailPrintStatusCompleted(Me, New SendEmailPrintStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Shadows hides the base method and only forwards to it; the userState must be the same
        ''' object given to an Async call for that call to be cancelled.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub

        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Testing for Nothing first keeps the Uri constructor from receiving Nothing.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class

End Namespace
