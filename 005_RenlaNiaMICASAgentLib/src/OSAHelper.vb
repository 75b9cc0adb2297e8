Imports System.Security.Claims
Imports System.Web
Imports System.Xml.Serialization

''' <summary>
''' Derives request-specific values for a browser client, all read from the current HttpContext. The
''' session ID comes from a header or a request parameter, and vkey encrypts a fixed string with a
''' codec keyed on that ID's last 16 characters. The web-service port comes from the X-WA-Port
''' header and feeds a localhost base URL, to which each *WSURL property appends a job endpoint
''' path. IsMFPDevice decides from the user agent and headers whether the caller counts as an MFP.
''' </summary>
Public Class OSAHelper

    Public Shared ReadOnly Property vkey As String
        Get
            ' With no session ID this returns an empty string. Otherwise the ID needs at least 16
            ' characters, because Substring throws on shorter input.
            If String.IsNullOrEmpty(UISessionID(HttpContext.Current.Request)) Then
                Return ""
            End If

            Dim str = UISessionID(HttpContext.Current.Request)
            ' Keeps the last 16 characters as the codec key; for a 20-character ID, characters 5
            ' through 20 are used.
            Dim sID = str.Substring(str.Length - 16)
            Dim aesCodec As New AESUtil.AESCodec(sID)
            ' URL-encodes the encrypted result so it can be placed in a query string.
            Return HttpContext.Current.Server.UrlEncode(aesCodec.EncryptString_AES("YOUR_VENDOR_KEY"))

        End Get
    End Property

    Public Shared Function UISessionID(Request As HttpRequest) As String
        ' The header takes precedence. Request(name) then searches the query string, form, cookies
        ' and server variables in turn.
        If Request.Headers("X-UISessionID") IsNot Nothing AndAlso Request.Headers("X-UISessionID") <> String.Empty Then
            Return Request.Headers("X-UISessionID")
        ElseIf Request("UISessionId") IsNot Nothing AndAlso Request("UISessionId") <> String.Empty Then
            Return Request("UISessionId")
        Else
            Return ""
        End If
    End Function

    Public Shared Function DetectMfpNetworkAddress() As String
        If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Request IsNot Nothing Then
            ' REMOTE_HOST is the address of the client making the request. Without a current
            ' context the result is empty.
            Return HttpContext.Current.Request.ServerVariables("REMOTE_HOST")
        Else
            Return ""
        End If
    End Function
    Public Shared Function DetectMfpWebServicePort() As Integer
        Dim iPort As Integer = -1
        If HttpContext.Current.Request.Headers("X-WA-Port") IsNot Nothing AndAlso HttpContext.Current.Request.Headers("X-WA-Port") <> String.Empty Then
            Dim strPort = HttpContext.Current.Request.Headers("X-WA-Port").ToString()
            ' Only a value containing a semicolon yields a port: "8080;x" gives 8080, plain "8080"
            ' leaves -1, and a non-numeric first part makes Convert.ToInt32 throw.
            If Not strPort.IndexOf(";"c) < 0 Then
                iPort = Convert.ToInt32(strPort.Split(";"c)(0))
            End If
        End If
        Return iPort
    End Function

    Public Shared Function MfpWebApiUrl() As String
        MfpWebApiUrl = "http://localhost"
        MfpWebApiUrl += IIf(OSAHelper.DetectMfpWebServicePort() = -1, "", ":" & OSAHelper.DetectMfpWebServicePort()).ToString
        MfpWebApiUrl += "/"
    End Function

    Public Shared ReadOnly Property PrintWSURL() As String
        Get
            ' Each endpoint property builds the base URL twice, re-reading the header. A slash is
            ' added only when the base does not already end with one.
            Return MfpWebApiUrl() & IIf(Right(MfpWebApiUrl(), 1) <> "/", "/", "").ToString & "mfpprint/ExecuteJob/v1"
        End Get
    End Property
    Public Shared ReadOnly Property GetJobSettableElementsWSURL() As String
        Get
            Return MfpWebApiUrl() & IIf(Right(MfpWebApiUrl(), 1) <> "/", "/", "").ToString & "mfpprint/GetJobSettableElements/v1"
        End Get
    End Property
    Public Shared ReadOnly Property PrintStatusWSURL() As String
        Get
            Return MfpWebApiUrl() & IIf(Right(MfpWebApiUrl(), 1) <> "/", "/", "").ToString & "mfpprint/GetJobStatus/v1"
        End Get
    End Property
    Public Shared ReadOnly Property FaxWSURL() As String
        Get
            Return MfpWebApiUrl() & IIf(Right(MfpWebApiUrl(), 1) <> "/", "/", "").ToString & "mfpfaxsend/ExecuteJob/v1"
        End Get
    End Property
    Public Shared ReadOnly Property FaxStatusWSURL() As String
        Get
            Return MfpWebApiUrl() & IIf(Right(MfpWebApiUrl(), 1) <> "/", "/", "").ToString & "mfpfaxsend/GetJobStatus/v1"
        End Get
    End Property

    Public Shared ReadOnly Property ScanStatusWSURL() As String
        Get
            Return MfpWebApiUrl() & IIf(Right(MfpWebApiUrl(), 1) <> "/", "/", "").ToString & "mfpscan/GetJobStatus/v1"
        End Get
    End Property

    Public Shared ReadOnly Property ScanWSURL() As String
        Get
            Return MfpWebApiUrl() & IIf(Right(MfpWebApiUrl(), 1) <> "/", "/", "").ToString & "mfpscan/ExecuteJob/v1"
        End Get
    End Property

    Public Shared Function IsMFPDevice() As Boolean
        'in  a MFP, it has userAgent => 'MFP5271675f04,Windows CE,Windows CE'
        '			queryString has 'UISessionId = <id>'
        '			requestHeader has 'X-UISessionID,..','X-BC-Resolution','X-BC-Alternative','X-BC-Color'


        Dim objContext As HttpContext = HttpContext.Current


        ' A request without a user agent returns False, even when emulatemfp is set.
        If objContext.Request.ServerVariables("HTTP_USER_AGENT") Is Nothing Then
            Return False
        End If


        Dim strUserAgent = objContext.Request.ServerVariables("HTTP_USER_AGENT")
        ' Equivalent to: the user agent contains "MFP", or a session ID is present and all three
        ' X-BC headers are non-empty, or emulatemfp has a value. A missing value is Nothing, which
        ' VB's string = treats as equal to String.Empty, so absent and empty count the same.
        Dim result = Not (strUserAgent.IndexOf("MFP") < 0 AndAlso
                     ((objContext.Request.QueryString("UISessionId") = String.Empty AndAlso
                      objContext.Request.Headers("X-UISessionID") = String.Empty) _
                     OrElse
                     (objContext.Request.Headers("X-BC-Resolution") = String.Empty OrElse
                      objContext.Request.Headers("X-BC-Alternative") = String.Empty OrElse
                      objContext.Request.Headers("X-BC-Color") = String.Empty))) OrElse
                      objContext.Request("emulatemfp") <> String.Empty

        Return result
    End Function

End Class
