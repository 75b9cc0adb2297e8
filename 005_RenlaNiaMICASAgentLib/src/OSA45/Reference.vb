' A SOAP client proxy built on SoapHttpClientProtocol that calls seven operations on one service
' binding in a fixed XML namespace. Each operation has three parts. A blocking method passes its
' inputs to Invoke and unpacks the returned object array, with the return value at index 0 and any
' ByRef outputs at the following indices. A pair of Async overloads starts the same call through
' InvokeAsync. A private completion handler turns the result into a typed event. The instance
' holds the endpoint URL, a flag that decides whether changing the URL resets default credentials,
' and the two SOAP header values that only ActHello sends and receives.
Option Strict On
Option Explicit On


Namespace OSA45
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBinding(Name:="AccountingAppWSSoap", [Namespace]:="urn:schemas-sc-jp:mfp:osa-2-1")>  _
    Public Class AccountingAppWS
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion callbacks, one per operation. Each stays Nothing until its Async overload
        ''' first runs, and then the same delegate is reused for every later asynchronous call of
        ''' that operation.
        ''' </summary>
        Private ActAliveOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ActAuthenticateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ActAuthorizeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ActEventOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Outgoing SOAP header for ActHello. The SoapHeaderAttribute on ActHello finds it by the
        ''' property name HeaderActHello, so set the value before calling.
        ''' </summary>
        Private headerActHelloField As HEADER_ACTHELLO_TYPE
        
        ''' <summary>
        ''' Incoming SOAP header. ActHello's Out-direction header attribute fills it through the
        ''' HeaderActHelloRes property once a response arrives.
        ''' </summary>
        Private headerActHelloResField As HEADER_ACTHELLORES_TYPE
        
        Private ActHelloOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ActLDAPAuthResultOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ActNotifyJobResultsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the caller has chosen the credential mode. The Url setter then leaves
        ''' UseDefaultCredentials alone.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' The endpoint comes from application settings. The assignment goes through the
            ' shadowed Url setter below, not straight to the base class.
            Me.Url = My.MySettings.Default.RenlaNia_MICASAgent_Lib_OSA45_AccountingAppWS
            ' A localhost endpoint on a port of 1024 or higher turns default credentials on
            ' automatically. The flag is marked as not explicit so that a later move to a
            ' non-local URL can turn them off again.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' This line must come after the one above. The shadowed UseDefaultCredentials
                ' setter has just set the flag to True, and this resets it to show that the choice
                ' was automatic.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local endpoint the credential mode counts as chosen, so later URL
                ' changes never touch UseDefaultCredentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' The property name is used as a string in ActHello's SoapHeaderAttribute, so renaming it
        ''' breaks header binding at run time.
        ''' </summary>
        Public Property HeaderActHello() As HEADER_ACTHELLO_TYPE
            Get
                Return Me.headerActHelloField
            End Get
            Set
                Me.headerActHelloField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Read this after ActHello returns. It holds whatever header the response carried under
        ''' the Out-direction attribute.
        ''' </summary>
        Public Property HeaderActHelloRes() As HEADER_ACTHELLORES_TYPE
            Get
                Return Me.headerActHelloResField
            End Get
            Set
                Me.headerActHelloResField = value
            End Set
        End Property
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' This writes the base property directly, so the explicit flag stays False and
                    ' a later move back to a local URL keeps this automatic behaviour.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Any assignment, True or False, counts as an explicit choice and stops the Url setter
        ''' from overriding it.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Once set, nothing in this class clears the flag again.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' The completion events are raised by the On...OperationCompleted handlers. With no
        ''' subscriber, the result of an asynchronous call is discarded.
        ''' </summary>
        Public Event ActAliveCompleted As ActAliveCompletedEventHandler
        
        Public Event ActAuthenticateCompleted As ActAuthenticateCompletedEventHandler
        
        Public Event ActAuthorizeCompleted As ActAuthorizeCompletedEventHandler
        
        Public Event ActEventCompleted As ActEventCompletedEventHandler
        
        Public Event ActHelloCompleted As ActHelloCompletedEventHandler
        
        Public Event ActLDAPAuthResultCompleted As ActLDAPAuthResultCompletedEventHandler
        
        Public Event ActNotifyJobResultsCompleted As ActNotifyJobResultsCompletedEventHandler
        
        ''' <summary>
        ''' Uses the wrapped, literal document style. The product-family, product-version and
        ''' operation-version values go out as XML attributes on the request wrapper element, and
        ''' product-family must serialize as a positiveInteger.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("urn:schemas-sc-jp:mfp:osa-2-1/ActAlive", RequestNamespace:="urn:schemas-sc-jp:mfp:osa-2-1", ResponseNamespace:="urn:schemas-sc-jp:mfp:osa-2-1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ActAlive(<System.Xml.Serialization.XmlElementAttribute("device-info")> ByVal deviceinfo As DEVICE_INFO_TYPE, <System.Xml.Serialization.XmlArrayItemAttribute("complex", IsNullable:=false)> ByVal operation() As COMPLEX_DSC_TYPE, <System.Xml.Serialization.XmlAttributeAttribute("product-family", DataType:="positiveInteger")> ByVal productfamily As String, <System.Xml.Serialization.XmlAttributeAttribute("product-version")> ByVal productversion As String, <System.Xml.Serialization.XmlAttributeAttribute("operation-version")> ByVal operationversion As String, <System.Xml.Serialization.XmlArrayItemAttribute("authExtension", IsNullable:=false)> ByRef setExtensions() As AUTH_EXTENSION_TYPE) As <System.Xml.Serialization.XmlArrayAttribute("operation"), System.Xml.Serialization.XmlArrayItemAttribute("complex", IsNullable:=false)> COMPLEX_TYPE()
            ' setExtensions is not in the request array, so it is output only and any value passed
            ' in is overwritten. Invoke blocks until the response arrives, and a SOAP fault
            ' surfaces as an exception here.
            Dim results() As Object = Me.Invoke("ActAlive", New Object() {deviceinfo, operation, productfamily, productversion, operationversion})
            ' Index 1 holds the first ByRef output and index 0 holds the operation array that is
            ' returned.
            setExtensions = CType(results(1),AUTH_EXTENSION_TYPE())
            Return CType(results(0),COMPLEX_TYPE())
        End Function
        
        ''' <summary>
        ''' Convenience overload with no user state. Completion is still reported through
        ''' ActAliveCompleted.
        ''' </summary>
        Public Overloads Sub ActAliveAsync(ByVal deviceinfo As DEVICE_INFO_TYPE, ByVal operation() As COMPLEX_DSC_TYPE, ByVal productfamily As String, ByVal productversion As String, ByVal operationversion As String)
            Me.ActAliveAsync(deviceinfo, operation, productfamily, productversion, operationversion, Nothing)
        End Sub
        
        ''' <summary>
        ''' InvokeAsync returns at once and the callback runs on completion. userState comes back in
        ''' the event args and is the key CancelAsync uses, so give it a distinct value when calls
        ''' overlap.
        ''' </summary>
        Public Overloads Sub ActAliveAsync(ByVal deviceinfo As DEVICE_INFO_TYPE, ByVal operation() As COMPLEX_DSC_TYPE, ByVal productfamily As String, ByVal productversion As String, ByVal operationversion As String, ByVal userState As Object)
            If (Me.ActAliveOperationCompleted Is Nothing) Then
                Me.ActAliveOperationCompleted = AddressOf Me.OnActAliveOperationCompleted
            End If
            Me.InvokeAsync("ActAlive", New Object() {deviceinfo, operation, productfamily, productversion, operationversion}, Me.ActAliveOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Called through the SendOrPostCallback with an InvokeCompletedEventArgs. When the call
        ''' failed or was cancelled, Error or Cancelled is set and the typed args carry that state
        ''' instead of usable results.
        ''' </summary>
        Private Sub OnActAliveOperationCompleted(ByVal arg As Object)
            If (Not (Me.ActAliveCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ActAliveCompleted(Me, New ActAliveCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The request carries five values, and the response fills four ByRef outputs as well as
        ''' the Boolean result element. Inputs and outputs are matched by position in the object
        ''' arrays, so the order of both must follow the service's message layout.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("urn:schemas-sc-jp:mfp:osa-2-1/ActAuthenticate", RequestNamespace:="urn:schemas-sc-jp:mfp:osa-2-1", ResponseNamespace:="urn:schemas-sc-jp:mfp:osa-2-1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ActAuthenticate(<System.Xml.Serialization.XmlElementAttribute("device-info")> ByVal deviceinfo As DEVICE_INFO_TYPE, ByVal authUserInfo As AUTH_USER_INFO_TYPE, <System.Xml.Serialization.XmlAttributeAttribute("product-family", DataType:="positiveInteger")> ByVal productfamily As String, <System.Xml.Serialization.XmlAttributeAttribute("product-version")> ByVal productversion As String, <System.Xml.Serialization.XmlAttributeAttribute("operation-version")> ByVal operationversion As String, ByRef userInfo As USER_INFO_CACHE_TYPE, ByRef acl As ACL_ABSTRACT_TYPE, ByRef lcl As LCL_ABSTRACT_TYPE, ByRef screen As SCREEN_ABSTRACT_TYPE) As <System.Xml.Serialization.XmlElementAttribute("result")> Boolean
            Dim results() As Object = Me.Invoke("ActAuthenticate", New Object() {deviceinfo, authUserInfo, productfamily, productversion, operationversion})
            ' Results are unpacked by fixed index: 1 is userInfo, 2 is acl, 3 is lcl and 4 is
            ' screen. Whatever the caller passed in these ByRef parameters is replaced.
            userInfo = CType(results(1),USER_INFO_CACHE_TYPE)
            acl = CType(results(2),ACL_ABSTRACT_TYPE)
            lcl = CType(results(3),LCL_ABSTRACT_TYPE)
            screen = CType(results(4),SCREEN_ABSTRACT_TYPE)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Convenience overload that passes Nothing as userState.
        ''' </summary>
        Public Overloads Sub ActAuthenticateAsync(ByVal deviceinfo As DEVICE_INFO_TYPE, ByVal authUserInfo As AUTH_USER_INFO_TYPE, ByVal productfamily As String, ByVal productversion As String, ByVal operationversion As String)
            Me.ActAuthenticateAsync(deviceinfo, authUserInfo, productfamily, productversion, operationversion, Nothing)
        End Sub
        
        ''' <summary>
        ''' The asynchronous variant has no ByRef parameters. The four extra outputs reach the
        ''' caller only through ActAuthenticateCompletedEventArgs.
        ''' </summary>
        Public Overloads Sub ActAuthenticateAsync(ByVal deviceinfo As DEVICE_INFO_TYPE, ByVal authUserInfo As AUTH_USER_INFO_TYPE, ByVal productfamily As String, ByVal productversion As String, ByVal operationversion As String, ByVal userState As Object)
            If (Me.ActAuthenticateOperationCompleted Is Nothing) Then
                Me.ActAuthenticateOperationCompleted = AddressOf Me.OnActAuthenticateOperationCompleted
            End If
            Me.InvokeAsync("ActAuthenticate", New Object() {deviceinfo, authUserInfo, productfamily, productversion, operationversion}, Me.ActAuthenticateOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Wraps the raw result array in ActAuthenticateCompletedEventArgs, which exposes the
        ''' Boolean and the four extra outputs, and raises the event only if a handler is attached.
        ''' </summary>
        Private Sub OnActAuthenticateOperationCompleted(ByVal arg As Object)
            If (Not (Me.ActAuthenticateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ActAuthenticateCompleted(Me, New ActAuthenticateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Seven inputs, including jobId and jobMode as plain strings. The only output is the lcl
        ''' element, which is returned directly.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("urn:schemas-sc-jp:mfp:osa-2-1/ActAuthorize", RequestNamespace:="urn:schemas-sc-jp:mfp:osa-2-1", ResponseNamespace:="urn:schemas-sc-jp:mfp:osa-2-1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ActAuthorize(<System.Xml.Serialization.XmlElementAttribute("device-info")> ByVal deviceinfo As DEVICE_INFO_TYPE, ByVal jobId As String, ByVal jobMode As String, ByVal userInfo As USER_INFO_TYPE, <System.Xml.Serialization.XmlAttributeAttribute("product-family", DataType:="positiveInteger")> ByVal productfamily As String, <System.Xml.Serialization.XmlAttributeAttribute("product-version")> ByVal productversion As String, <System.Xml.Serialization.XmlAttributeAttribute("operation-version")> ByVal operationversion As String) As <System.Xml.Serialization.XmlElementAttribute("lcl")> LCL_ABSTRACT_TYPE
            ' The request array order must match the parameter order, because Invoke serializes
            ' the values by position.
            Dim results() As Object = Me.Invoke("ActAuthorize", New Object() {deviceinfo, jobId, jobMode, userInfo, productfamily, productversion, operationversion})
            Return CType(results(0),LCL_ABSTRACT_TYPE)
        End Function
        
        ''' <summary>
        ''' Convenience overload with no user state.
        ''' </summary>
        Public Overloads Sub ActAuthorizeAsync(ByVal deviceinfo As DEVICE_INFO_TYPE, ByVal jobId As String, ByVal jobMode As String, ByVal userInfo As USER_INFO_TYPE, ByVal productfamily As String, ByVal productversion As String, ByVal operationversion As String)
            Me.ActAuthorizeAsync(deviceinfo, jobId, jobMode, userInfo, productfamily, productversion, operationversion, Nothing)
        End Sub
        
        ''' <summary>
        ''' Same lazy callback setup as the other operations. Completion arrives as
        ''' ActAuthorizeCompleted.
        ''' </summary>
        Public Overloads Sub ActAuthorizeAsync(ByVal deviceinfo As DEVICE_INFO_TYPE, ByVal jobId As String, ByVal jobMode As String, ByVal userInfo As USER_INFO_TYPE, ByVal productfamily As String, ByVal productversion As String, ByVal operationversion As String, ByVal userState As Object)
            If (Me.ActAuthorizeOperationCompleted Is Nothing) Then
                Me.ActAuthorizeOperationCompleted = AddressOf Me.OnActAuthorizeOperationCompleted
            End If
            Me.InvokeAsync("ActAuthorize", New Object() {deviceinfo, jobId, jobMode, userInfo, productfamily, productversion, operationversion}, Me.ActAuthorizeOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' The typed args built here carry the lcl result from the raw result array.
        ''' </summary>
        Private Sub OnActAuthorizeOperationCompleted(ByVal arg As Object)
            If (Not (Me.ActAuthorizeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ActAuthorizeCompleted(Me, New ActAuthorizeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns nothing to the caller. The call still blocks in Invoke until the service
        ''' responds, and any fault is raised as an exception.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("urn:schemas-sc-jp:mfp:osa-2-1/ActEvent", RequestNamespace:="urn:schemas-sc-jp:mfp:osa-2-1", ResponseNamespace:="urn:schemas-sc-jp:mfp:osa-2-1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub ActEvent(<System.Xml.Serialization.XmlElementAttribute("device-info")> ByVal deviceinfo As DEVICE_INFO_TYPE, ByVal details As DETAILS_ABSTRACT_BASE_TYPE, <System.Xml.Serialization.XmlAttributeAttribute("product-family", DataType:="positiveInteger")> ByVal productfamily As String, <System.Xml.Serialization.XmlAttributeAttribute("product-version")> ByVal productversion As String, <System.Xml.Serialization.XmlAttributeAttribute("operation-version")> ByVal operationversion As String)
            ' The result array of Invoke is ignored because the operation has no outputs.
            Me.Invoke("ActEvent", New Object() {deviceinfo, details, productfamily, productversion, operationversion})
        End Sub
        
        ''' <summary>
        ''' Convenience overload with no user state.
        ''' </summary>
        Public Overloads Sub ActEventAsync(ByVal deviceinfo As DEVICE_INFO_TYPE, ByVal details As DETAILS_ABSTRACT_BASE_TYPE, ByVal productfamily As String, ByVal productversion As String, ByVal operationversion As String)
            Me.ActEventAsync(deviceinfo, details, productfamily, productversion, operationversion, Nothing)
        End Sub
        
        ''' <summary>
        ''' Completion is still reported through ActEventCompleted even though no value comes back.
        ''' </summary>
        Public Overloads Sub ActEventAsync(ByVal deviceinfo As DEVICE_INFO_TYPE, ByVal details As DETAILS_ABSTRACT_BASE_TYPE, ByVal productfamily As String, ByVal productversion As String, ByVal operationversion As String, ByVal userState As Object)
            If (Me.ActEventOperationCompleted Is Nothing) Then
                Me.ActEventOperationCompleted = AddressOf Me.OnActEventOperationCompleted
            End If
            Me.InvokeAsync("ActEvent", New Object() {deviceinfo, details, productfamily, productversion, operationversion}, Me.ActEventOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' With no results to expose, the plain AsyncCompletedEventArgs carries only the error,
        ''' cancellation and user state.
        ''' </summary>
        Private Sub OnActEventOperationCompleted(ByVal arg As Object)
            If (Not (Me.ActEventCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ActEventCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The only operation with SOAP headers. HeaderActHello is sent with the request, and
        ''' HeaderActHelloRes is filled from the response. Both are instance properties, so calls
        ''' made on the same instance share them.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("HeaderActHelloRes", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("HeaderActHello"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("urn:schemas-sc-jp:mfp:osa-2-1/ActHello", RequestNamespace:="urn:schemas-sc-jp:mfp:osa-2-1", ResponseNamespace:="urn:schemas-sc-jp:mfp:osa-2-1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ActHello(<System.Xml.Serialization.XmlElementAttribute("device-info")> ByVal deviceinfo As DEVICE_INFO_TYPE, ByVal acl As ACL_TYPE, ByVal lcl As LCL_TYPE, <System.Xml.Serialization.XmlArrayItemAttribute("counter", IsNullable:=false)> ByVal counters() As COUNTER_TYPE, <System.Xml.Serialization.XmlArrayItemAttribute("complex", IsNullable:=false)> ByVal operation() As COMPLEX_DSC_TYPE, <System.Xml.Serialization.XmlArrayItemAttribute("authExtension", IsNullable:=false)> ByVal extensions() As AUTH_EXTENSION_TYPE, <System.Xml.Serialization.XmlAttributeAttribute("product-family", DataType:="positiveInteger")> ByVal productfamily As String, <System.Xml.Serialization.XmlAttributeAttribute("product-version")> ByVal productversion As String, <System.Xml.Serialization.XmlAttributeAttribute("operation-version")> ByVal operationversion As String, <System.Xml.Serialization.XmlArrayItemAttribute("authExtension", IsNullable:=false)> ByRef setExtensions() As AUTH_EXTENSION_TYPE) As <System.Xml.Serialization.XmlArrayAttribute("operation"), System.Xml.Serialization.XmlArrayItemAttribute("complex", IsNullable:=false)> COMPLEX_TYPE()
            ' extensions is sent in the request and setExtensions is received in the response.
            ' They are separate parameters, so passing an array in setExtensions sends nothing.
            Dim results() As Object = Me.Invoke("ActHello", New Object() {deviceinfo, acl, lcl, counters, operation, extensions, productfamily, productversion, operationversion})
            ' Index 1 is the returned extension list and index 0 is the operation array.
            setExtensions = CType(results(1),AUTH_EXTENSION_TYPE())
            Return CType(results(0),COMPLEX_TYPE())
        End Function
        
        ''' <summary>
        ''' Convenience overload with no user state.
        ''' </summary>
        Public Overloads Sub ActHelloAsync(ByVal deviceinfo As DEVICE_INFO_TYPE, ByVal acl As ACL_TYPE, ByVal lcl As LCL_TYPE, ByVal counters() As COUNTER_TYPE, ByVal operation() As COMPLEX_DSC_TYPE, ByVal extensions() As AUTH_EXTENSION_TYPE, ByVal productfamily As String, ByVal productversion As String, ByVal operationversion As String)
            Me.ActHelloAsync(deviceinfo, acl, lcl, counters, operation, extensions, productfamily, productversion, operationversion, Nothing)
        End Sub
        
        ''' <summary>
        ''' Uses the same header properties as the blocking call, so set HeaderActHello before
        ''' starting and read HeaderActHelloRes after the completion event.
        ''' </summary>
        Public Overloads Sub ActHelloAsync(ByVal deviceinfo As DEVICE_INFO_TYPE, ByVal acl As ACL_TYPE, ByVal lcl As LCL_TYPE, ByVal counters() As COUNTER_TYPE, ByVal operation() As COMPLEX_DSC_TYPE, ByVal extensions() As AUTH_EXTENSION_TYPE, ByVal productfamily As String, ByVal productversion As String, ByVal operationversion As String, ByVal userState As Object)
            If (Me.ActHelloOperationCompleted Is Nothing) Then
                Me.ActHelloOperationCompleted = AddressOf Me.OnActHelloOperationCompleted
            End If
            Me.InvokeAsync("ActHello", New Object() {deviceinfo, acl, lcl, counters, operation, extensions, productfamily, productversion, operationversion}, Me.ActHelloOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' ActHelloCompletedEventArgs carries both the operation array and the returned extensions
        ''' from the raw results.
        ''' </summary>
        Private Sub OnActHelloOperationCompleted(ByVal arg As Object)
            If (Not (Me.ActHelloCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ActHelloCompleted(Me, New ActHelloCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same message shape and result layout as ActAuthenticate, but authUserInfo is the LDAP
        ''' variant of the user info type.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("urn:schemas-sc-jp:mfp:osa-2-1/ActLDAPAuthResult", RequestNamespace:="urn:schemas-sc-jp:mfp:osa-2-1", ResponseNamespace:="urn:schemas-sc-jp:mfp:osa-2-1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ActLDAPAuthResult(<System.Xml.Serialization.XmlElementAttribute("device-info")> ByVal deviceinfo As DEVICE_INFO_TYPE, ByVal authUserInfo As AUTH_USER_INFO_LDAP_TYPE, <System.Xml.Serialization.XmlAttributeAttribute("product-family", DataType:="positiveInteger")> ByVal productfamily As String, <System.Xml.Serialization.XmlAttributeAttribute("product-version")> ByVal productversion As String, <System.Xml.Serialization.XmlAttributeAttribute("operation-version")> ByVal operationversion As String, ByRef userInfo As USER_INFO_CACHE_TYPE, ByRef acl As ACL_ABSTRACT_TYPE, ByRef lcl As LCL_ABSTRACT_TYPE, ByRef screen As SCREEN_ABSTRACT_TYPE) As <System.Xml.Serialization.XmlElementAttribute("result")> Boolean
            ' Outputs unpack as in ActAuthenticate: 1 is userInfo, 2 is acl, 3 is lcl, 4 is
            ' screen, and 0 is the Boolean result.
            Dim results() As Object = Me.Invoke("ActLDAPAuthResult", New Object() {deviceinfo, authUserInfo, productfamily, productversion, operationversion})
            userInfo = CType(results(1),USER_INFO_CACHE_TYPE)
            acl = CType(results(2),ACL_ABSTRACT_TYPE)
            lcl = CType(results(3),LCL_ABSTRACT_TYPE)
            screen = CType(results(4),SCREEN_ABSTRACT_TYPE)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Convenience overload with no user state.
        ''' </summary>
        Public Overloads Sub ActLDAPAuthResultAsync(ByVal deviceinfo As DEVICE_INFO_TYPE, ByVal authUserInfo As AUTH_USER_INFO_LDAP_TYPE, ByVal productfamily As String, ByVal productversion As String, ByVal operationversion As String)
            Me.ActLDAPAuthResultAsync(deviceinfo, authUserInfo, productfamily, productversion, operationversion, Nothing)
        End Sub
        
        ''' <summary>
        ''' The four extra outputs reach asynchronous callers only through
        ''' ActLDAPAuthResultCompletedEventArgs.
        ''' </summary>
        Public Overloads Sub ActLDAPAuthResultAsync(ByVal deviceinfo As DEVICE_INFO_TYPE, ByVal authUserInfo As AUTH_USER_INFO_LDAP_TYPE, ByVal productfamily As String, ByVal productversion As String, ByVal operationversion As String, ByVal userState As Object)
            If (Me.ActLDAPAuthResultOperationCompleted Is Nothing) Then
                Me.ActLDAPAuthResultOperationCompleted = AddressOf Me.OnActLDAPAuthResultOperationCompleted
            End If
            Me.InvokeAsync("ActLDAPAuthResult", New Object() {deviceinfo, authUserInfo, productfamily, productversion, operationversion}, Me.ActLDAPAuthResultOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises ActLDAPAuthResultCompleted only when a handler is attached, otherwise the outcome
        ''' is dropped.
        ''' </summary>
        Private Sub OnActLDAPAuthResultOperationCompleted(ByVal arg As Object)
            If (Not (Me.ActLDAPAuthResultCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ActLDAPAuthResultCompleted(Me, New ActLDAPAuthResultCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends a batch of completed job results. moreResults goes out as a plain Boolean element,
        ''' so callers can indicate that further batches follow. The response returns an operation
        ''' array and a screen element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("urn:schemas-sc-jp:mfp:osa-2-1/ActNotifyJobResults", RequestNamespace:="urn:schemas-sc-jp:mfp:osa-2-1", ResponseNamespace:="urn:schemas-sc-jp:mfp:osa-2-1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ActNotifyJobResults(<System.Xml.Serialization.XmlElementAttribute("device-info")> ByVal deviceinfo As DEVICE_INFO_TYPE, <System.Xml.Serialization.XmlArrayItemAttribute("complex", IsNullable:=false)> ByVal operation() As COMPLEX_DSC_TYPE, <System.Xml.Serialization.XmlArrayItemAttribute("jobResults", IsNullable:=false)> ByVal executedJobs() As JOB_RESULTS_ABSTRACT_COMPLETED_TYPE, ByVal moreResults As Boolean, <System.Xml.Serialization.XmlAttributeAttribute("product-family", DataType:="positiveInteger")> ByVal productfamily As String, <System.Xml.Serialization.XmlAttributeAttribute("product-version")> ByVal productversion As String, <System.Xml.Serialization.XmlAttributeAttribute("operation-version")> ByVal operationversion As String, ByRef screen As SCREEN_APP_TYPE) As <System.Xml.Serialization.XmlArrayAttribute("operation"), System.Xml.Serialization.XmlArrayItemAttribute("complex", IsNullable:=false)> COMPLEX_TYPE()
            ' The request array order, operation, executedJobs, moreResults and then the three
            ' attribute values, must match the parameter order.
            Dim results() As Object = Me.Invoke("ActNotifyJobResults", New Object() {deviceinfo, operation, executedJobs, moreResults, productfamily, productversion, operationversion})
            ' screen is output only. Index 1 holds it and index 0 holds the returned operation
            ' array.
            screen = CType(results(1),SCREEN_APP_TYPE)
            Return CType(results(0),COMPLEX_TYPE())
        End Function
        
        ''' <summary>
        ''' Convenience overload with no user state.
        ''' </summary>
        Public Overloads Sub ActNotifyJobResultsAsync(ByVal deviceinfo As DEVICE_INFO_TYPE, ByVal operation() As COMPLEX_DSC_TYPE, ByVal executedJobs() As JOB_RESULTS_ABSTRACT_COMPLETED_TYPE, ByVal moreResults As Boolean, ByVal productfamily As String, ByVal productversion As String, ByVal operationversion As String)
            Me.ActNotifyJobResultsAsync(deviceinfo, operation, executedJobs, moreResults, productfamily, productversion, operationversion, Nothing)
        End Sub
        
        ''' <summary>
        ''' Completion arrives as ActNotifyJobResultsCompleted, and the screen output is available
        ''' only through its event args.
        ''' </summary>
        Public Overloads Sub ActNotifyJobResultsAsync(ByVal deviceinfo As DEVICE_INFO_TYPE, ByVal operation() As COMPLEX_DSC_TYPE, ByVal executedJobs() As JOB_RESULTS_ABSTRACT_COMPLETED_TYPE, ByVal moreResults As Boolean, ByVal productfamily As String, ByVal productversion As String, ByVal operationversion As String, ByVal userState As Object)
            If (Me.ActNotifyJobResultsOperationCompleted Is Nothing) Then
                Me.ActNotifyJobResultsOperationCompleted = AddressOf Me.OnActNotifyJobResultsOperationCompleted
            End If
            Me.InvokeAsync("ActNotifyJobResults", New Object() {deviceinfo, operation, executedJobs, moreResults, productfamily, productversion, operationversion}, Me.ActNotifyJobResultsOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Builds ActNotifyJobResultsCompletedEventArgs from the raw results so handlers can read
        ''' both outputs.
        ''' </summary>
        Private Sub OnActNotifyJobResultsOperationCompleted(ByVal arg As Object)
            If (Not (Me.ActNotifyJobResultsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ActNotifyJobResultsCompleted(Me, New ActNotifyJobResultsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Forwards to the base class, which stops the pending asynchronous call started with the
        ''' same userState. That call's completion event then reports Cancelled.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Decides whether an endpoint is local for the credential logic. Nothing returns False.
        ''' Otherwise the string must be an absolute URI, or the Uri constructor throws.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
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
