' HttpListenerWorkerRequest: the System.Web.HttpWorkerRequest for one HttpListenerContext, handed by
' HttpListenerWrapper.ProcessRequest to HttpRuntime.ProcessRequest inside the ASP.NET AppDomain.
' ASP.NET reads the request from ctx.Request (path, query, headers, body) and writes the status,
' headers and body into ctx.Response; EndOfRequest (or CloseConnection) closes the response so the
' client gets it. The status stays readable on ctx.Response afterwards (the wrapper checks for 202).
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports Microsoft.Win32.SafeHandles

''' <summary>
''' HttpListenerWorkerRequest adapts one HttpListenerContext to ASP.NET's HttpWorkerRequest. The
''' constructor normalizes the virtual and physical roots and splits the decoded URL path into file
''' path and PathInfo. The request overrides read straight from the listener request, and MapPath
''' keeps virtual paths inside the physical root. Status and headers go onto the listener response
''' until the first body write sets mblnHeadersSent. Writes, flushes and reads turn listener I/O
''' errors into mblnClientGone instead of throwing. CloseResponse acts once, whether EndOfRequest or
''' CloseConnection reaches it first.
''' </summary>
Public Class HttpListenerWorkerRequest
    Inherits HttpWorkerRequest

    ' A path segment served by an ASP.NET handler; anything after it is PathInfo (/EventService.asmx/js).
    Private Shared ReadOnly PathInfoPattern As New Regex("^(.*?\.(?:aspx|asmx|ashx|axd|svc))(/.*)$", RegexOptions.IgnoreCase)

    Private ReadOnly mobjContext As HttpListenerContext
    Private ReadOnly mobjRequest As HttpListenerRequest
    Private ReadOnly mobjResponse As HttpListenerResponse
    Private ReadOnly mstrVirtualDir As String   ' "/" or "/app", no trailing slash except for the root
    Private ReadOnly mstrPhysicalDir As String  ' full path with a trailing separator
    Private ReadOnly mstrUriPath As String      ' decoded path, e.g. "/my file.aspx/extra"
    Private ReadOnly mstrFilePath As String     ' "/my file.aspx"
    Private ReadOnly mstrPathInfo As String     ' "/extra" or ""
    ''' <summary>
    ''' mblnHeadersSent becomes True at the first body write or at close, after which status and
    ''' header calls are ignored. mblnClosed keeps closing to one time. mblnClientGone, set by any
    ''' listener I/O error, stops further reads and writes.
    ''' </summary>
    Private mblnHeadersSent, mblnClosed, mblnClientGone As Boolean
    Private mobjEndOfSend As EndOfSendNotification
    Private mobjEndOfSendData As Object

    Public Sub New(ByVal ctx As HttpListenerContext, ByVal vdir As String, ByVal pdir As String)
        mobjContext = ctx
        mobjRequest = ctx.Request
        mobjResponse = ctx.Response

        ' "app\" becomes "app/", then "/app/", then "/app". Null or empty gives "/", which keeps
        ' its slash.
        vdir = If(String.IsNullOrEmpty(vdir), "/", vdir.Replace("\"c, "/"c))
        If Not vdir.StartsWith("/") Then vdir = "/" & vdir
        If vdir.Length > 1 Then vdir = vdir.TrimEnd("/"c)
        mstrVirtualDir = vdir

        ' The root is made absolute and given a trailing separator, so MapPath's prefix test
        ' compares like with like and "C:\site2" cannot pass as inside "C:\site".
        pdir = Path.GetFullPath(pdir)
        If Not pdir.EndsWith(Path.DirectorySeparatorChar.ToString()) Then pdir &= Path.DirectorySeparatorChar
        mstrPhysicalDir = pdir

        ' LocalPath is unescaped and has no query: "/my%20file.aspx?x=1" gives "/my file.aspx".
        mstrUriPath = mobjRequest.Url.LocalPath
        ' The lazy group stops at the first handler extension, so "/a.asmx/b.aspx/c" gives file
        ' "/a.asmx" and PathInfo "/b.aspx/c". A bare "/a.aspx" has no "/" after it, does not
        ' match, and gets an empty PathInfo.
        Dim m = PathInfoPattern.Match(mstrUriPath)
        If m.Success Then
            mstrFilePath = m.Groups(1).Value
            mstrPathInfo = m.Groups(2).Value
        Else
            mstrFilePath = mstrUriPath
            mstrPathInfo = ""
        End If
    End Sub

    Private ReadOnly Property IsHead As Boolean
        Get
            Return String.Equals(mobjRequest.HttpMethod, "HEAD", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Private ReadOnly Property UserIdentity As IIdentity
        Get
            ' An anonymous or unauthenticated request gives Nothing, so the user server variables
            ' come back empty and GetUserToken returns IntPtr.Zero.
            If mobjContext.User Is Nothing OrElse mobjContext.User.Identity Is Nothing OrElse Not mobjContext.User.Identity.IsAuthenticated Then Return Nothing
            Return mobjContext.User.Identity
        End Get
    End Property

#Region "Request"
    Public Overrides Function GetUriPath() As String
        Return mstrUriPath
    End Function

    Public Overrides Function GetFilePath() As String
        Return mstrFilePath
    End Function

    Public Overrides Function GetPathInfo() As String
        Return mstrPathInfo
    End Function

    Public Overrides Function GetRawUrl() As String
        Return mobjRequest.RawUrl
    End Function

    Public Overrides Function GetQueryString() As String
        ' Taken from the raw URL so that it stays encoded, without the "?".
        Dim raw = mobjRequest.RawUrl
        ' "/x.aspx?a=%20b" gives "a=%20b", still encoded; a URL without "?" gives "".
        Dim i = raw.IndexOf("?"c)
        Return If(i < 0, "", raw.Substring(i + 1))
    End Function

    Public Overrides Function GetQueryStringRawBytes() As Byte()
        Return Encoding.UTF8.GetBytes(GetQueryString())
    End Function

    Public Overrides Function GetHttpVerbName() As String
        Return mobjRequest.HttpMethod
    End Function

    Public Overrides Function GetHttpVersion() As String
        Return String.Format("HTTP/{0}.{1}", mobjRequest.ProtocolVersion.Major, mobjRequest.ProtocolVersion.Minor)
    End Function

    Public Overrides Function GetProtocol() As String
        Return If(IsSecure(), "https", "http")
    End Function

    Public Overrides Function IsSecure() As Boolean
        Return mobjRequest.IsSecureConnection
    End Function

    Public Overrides Function GetRemoteAddress() As String
        Return mobjRequest.RemoteEndPoint.Address.ToString()
    End Function

    Public Overrides Function GetRemotePort() As Integer
        Return mobjRequest.RemoteEndPoint.Port
    End Function

    Public Overrides Function GetLocalAddress() As String
        Return mobjRequest.LocalEndPoint.Address.ToString()
    End Function

    Public Overrides Function GetLocalPort() As Integer
        Return mobjRequest.LocalEndPoint.Port
    End Function

    Public Overrides Function GetServerName() As String
        ' The host the client asked for (Host header), as Request.Url should show it.
        Return mobjRequest.Url.Host
    End Function

    Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
        ' The index is turned into ASP.NET's name for that header; a header the client did not
        ' send comes back as Nothing.
        Return mobjRequest.Headers(GetKnownRequestHeaderName(index))
    End Function

    Public Overrides Function GetUnknownRequestHeader(ByVal name As String) As String
        Return mobjRequest.Headers(name)
    End Function

    Public Overrides Function GetUnknownRequestHeaders() As String()()
        Dim list As New List(Of String())
        For Each key As String In mobjRequest.Headers.AllKeys
            ' Only headers without a known index are listed, so ASP.NET does not see a header
            ' twice.
            If GetKnownRequestHeaderIndex(key) < 0 Then list.Add(New String() {key, mobjRequest.Headers(key)})
        Next
        Return list.ToArray()
    End Function

    Public Overrides Function GetServerVariable(ByVal name As String) As String
        Dim id = UserIdentity
        Select Case name.ToUpperInvariant()
            Case "GATEWAY_INTERFACE"
                ' Mono's HttpResponse writes its own chunk framing on HTTP/1.1 unless this starts with
                ' "CGI"; HttpListener frames the body itself, so ASP.NET must not.
                Return "CGI/1.1"
            Case "HTTPS" : Return If(IsSecure(), "on", "off")
            Case "SERVER_PORT_SECURE" : Return If(IsSecure(), "1", "0")
            Case "SERVER_SOFTWARE" : Return "RenlaNia.MICASAgent (HttpListener)"
            Case "SERVER_PROTOCOL" : Return GetHttpVersion()
            Case "APPL_PHYSICAL_PATH" : Return mstrPhysicalDir
            ' With "/app" this gives "/LM/W3SVC/1/ROOT/app"; with the root it gives
            ' "/LM/W3SVC/1/ROOT".
            Case "APPL_MD_PATH" : Return "/LM/W3SVC/1/ROOT" & If(mstrVirtualDir = "/", "", mstrVirtualDir)
            Case "INSTANCE_ID" : Return "1"
            Case "INSTANCE_META_PATH" : Return "/LM/W3SVC/1"
            Case "AUTH_TYPE" : Return If(id Is Nothing, "", id.AuthenticationType)
            Case "LOGON_USER", "REMOTE_USER", "AUTH_USER" : Return If(id Is Nothing, "", id.Name)
            Case "AUTH_PASSWORD"
                Dim basic = TryCast(id, HttpListenerBasicIdentity)
                Return If(basic Is Nothing, "", basic.Password)
            Case "HTTPS_KEYSIZE", "HTTPS_SECRETKEYSIZE", "HTTPS_SERVER_ISSUER", "HTTPS_SERVER_SUBJECT",
                 "CERT_COOKIE", "CERT_FLAGS", "CERT_ISSUER", "CERT_KEYSIZE", "CERT_SECRETKEYSIZE",
                 "CERT_SERIALNUMBER", "CERT_SERVER_ISSUER", "CERT_SERVER_SUBJECT", "CERT_SUBJECT"
                Return ""
        End Select
        ' Names not listed above return Nothing, while the certificate names return an empty
        ' string.
        Return Nothing
    End Function

    Public Overrides Function GetUserToken() As IntPtr
        Dim wi = TryCast(UserIdentity, WindowsIdentity)
        ' Only a Windows identity carries a token; Basic or any other identity gives IntPtr.Zero.
        Return If(wi Is Nothing, IntPtr.Zero, wi.Token)
    End Function

    ' The body is streamed from ctx.Request.InputStream (uploads can be large); nothing is preloaded.
    Public Overrides Function GetTotalEntityBodyLength() As Integer
        ' ContentLength64 is -1 when the client sent no length, which clamps to 0. A body longer
        ' than Integer.MaxValue reports Integer.MaxValue.
        Return CInt(Math.Min(Math.Max(mobjRequest.ContentLength64, 0L), Integer.MaxValue))
    End Function

    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return Nothing
    End Function

    Public Overrides Function GetPreloadedEntityBodyLength() As Integer
        Return 0
    End Function

    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        ' Nothing is preloaded, so the body counts as entirely preloaded only when there is none,
        ' and otherwise ASP.NET pulls it through ReadEntityBody.
        Return Not mobjRequest.HasEntityBody
    End Function

    Public Overrides Function ReadEntityBody(ByVal buffer() As Byte, ByVal size As Integer) As Integer
        Return ReadEntityBody(buffer, 0, size)
    End Function

    Public Overrides Function ReadEntityBody(ByVal buffer() As Byte, ByVal offset As Integer, ByVal size As Integer) As Integer
        ' Zero means the end of the body. A dropped connection also returns 0 and marks the client
        ' gone, so ASP.NET sees the end of input and IsClientConnected turns False.
        If Not mobjRequest.HasEntityBody OrElse size <= 0 Then Return 0
        Try
            Return mobjRequest.InputStream.Read(buffer, offset, size)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
            mblnClientGone = True
            Return 0
        End Try
    End Function

    Public Overrides Function IsClientConnected() As Boolean
        Return Not mblnClientGone
    End Function
#End Region

#Region "Paths"
    Public Overrides Function GetAppPath() As String
        Return mstrVirtualDir
    End Function

    Public Overrides Function GetAppPathTranslated() As String
        Return mstrPhysicalDir
    End Function

    Public Overrides Function GetFilePathTranslated() As String
        Return MapPath(mstrFilePath)
    End Function

    ''' <summary>Maps a virtual path under the application ("/app/dir/a.aspx", "~/a.aspx") to a file under pdir.</summary>
    Public Overrides Function MapPath(ByVal virtualPath As String) As String
        Dim p = If(virtualPath, "").Replace("\"c, "/"c)
        If p.StartsWith("~") Then p = p.Substring(1)
        ' The virtual root is removed only as a whole segment. With "/app", "/app/a.aspx" loses it
        ' and "/app" alone becomes "", but "/apple/a.aspx" keeps it. Adding "/" to p is what
        ' catches the bare root.
        If mstrVirtualDir <> "/" AndAlso (p & "/").StartsWith(mstrVirtualDir & "/", StringComparison.OrdinalIgnoreCase) Then p = p.Substring(mstrVirtualDir.Length)
        p = p.TrimStart("/"c).Replace("/"c, Path.DirectorySeparatorChar)
        ' GetFullPath resolves ".." segments before the containment test below.
        Dim full = Path.GetFullPath(Path.Combine(mstrPhysicalDir, p))
        ' Never outside the application folder (a path with ".." segments).
        Dim cmp = If(Path.DirectorySeparatorChar = "\"c, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
        ' With the separator added, a path equal to the root also passes. With root C:\site\,
        ' "/../x" resolves to C:\x and maps to the root instead.
        If Not (full & Path.DirectorySeparatorChar).StartsWith(mstrPhysicalDir, cmp) Then Return mstrPhysicalDir
        Return full
    End Function
#End Region

#Region "Response"
    Public Overrides Sub SendStatus(ByVal statusCode As Integer, ByVal statusDescription As String)
        ' Once headers have gone out, the status can no longer change on the listener response, so
        ' a later call is ignored.
        If mblnHeadersSent Then Return
        mobjResponse.StatusCode = statusCode
        If Not String.IsNullOrEmpty(statusDescription) Then mobjResponse.StatusDescription = statusDescription
    End Sub

    Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
        SendUnknownResponseHeader(GetKnownResponseHeaderName(index), value)
    End Sub

    ''' <summary>HttpListener owns Content-Length, Content-Type, Location, Transfer-Encoding and the
    ''' connection headers through properties; the rest are appended. A header it refuses is dropped.</summary>
    Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
        If mblnHeadersSent Then Return
        Try
            Select Case name.ToLowerInvariant()
                Case "content-length"
                    Dim n As Long
                    ' A value that does not parse as a number leaves the length unset.
                    If Long.TryParse(value, n) Then mobjResponse.ContentLength64 = n
                Case "content-type" : mobjResponse.ContentType = value
                Case "location" : mobjResponse.RedirectLocation = value
                ' A value containing "chunked" turns chunking on; any other value turns it off.
                Case "transfer-encoding" : mobjResponse.SendChunked = value.IndexOf("chunked", StringComparison.OrdinalIgnoreCase) >= 0
                ' Only "close" has an effect; other values leave keep-alive to HttpListener.
                Case "connection" : If value.Equals("close", StringComparison.OrdinalIgnoreCase) Then mobjResponse.KeepAlive = False
                Case "keep-alive" ' HttpListener manages the connection
                Case Else : mobjResponse.AppendHeader(name, value)
            End Select
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidOperationException
        End Try
    End Sub

    Public Overrides Sub SendCalculatedContentLength(ByVal contentLength As Integer)
        SendCalculatedContentLength(CLng(contentLength))
    End Sub

    Public Overrides Sub SendCalculatedContentLength(ByVal contentLength As Long)
        ' .NET's HttpResponse reports the buffered length here instead of sending Content-Length.
        If Not mblnHeadersSent Then mobjResponse.ContentLength64 = contentLength
    End Sub

    Public Overrides Sub SendResponseFromMemory(ByVal data() As Byte, ByVal length As Integer)
        If length > 0 Then Write(Sub(s) s.Write(data, 0, length))
    End Sub

    Public Overrides Sub SendResponseFromMemory(ByVal data As IntPtr, ByVal length As Integer)
        If data = IntPtr.Zero OrElse length <= 0 Then Return
        ' The unmanaged bytes are copied into a managed array, because the stream write takes only
        ' byte arrays.
        Dim copy(length - 1) As Byte
        Marshal.Copy(data, copy, 0, length)
        SendResponseFromMemory(copy, length)
    End Sub

    Public Overrides Sub SendResponseFromFile(ByVal filename As String, ByVal offset As Long, ByVal length As Long)
        If length = 0 Then Return
        ' The share flags let the file be opened while other processes write to it or delete it. A
        ' negative length sends from offset to the end of the file (see SendFromStream).
        Using fs As New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
            SendFromStream(fs, offset, length)
        End Using
    End Sub

    Public Overrides Sub SendResponseFromFile(ByVal handle As IntPtr, ByVal offset As Long, ByVal length As Long)
        If length = 0 Then Return
        ' The handle belongs to the caller, so it is not closed here.
        Using fs As New FileStream(New SafeFileHandle(handle, False), FileAccess.Read)
            SendFromStream(fs, offset, length)
        End Using
    End Sub

    Private Sub SendFromStream(ByVal fs As Stream, ByVal offset As Long, ByVal length As Long)
        ' A negative length means the rest of the stream: a 10000-byte file at offset 1000 sends
        ' 9000 bytes.
        If length < 0 Then length = fs.Length - offset
        fs.Seek(offset, SeekOrigin.Begin)
        ' The buffer is at most 64 KB and never larger than what remains. So 9000 bytes take one
        ' read, and 200000 bytes take reads of 65536, 65536, 65536 and 3392.
        Dim buf(CInt(Math.Min(length, 65536L)) - 1) As Byte
        Do While length > 0 AndAlso Not mblnClientGone
            Dim n = fs.Read(buf, 0, CInt(Math.Min(length, buf.Length)))
            ' A stream shorter than the requested length ends the loop instead of spinning on
            ' zero-byte reads.
            If n <= 0 Then Exit Do
            Write(Sub(s) s.Write(buf, 0, n))
            length -= n
        Loop
    End Sub

    ' Body bytes go to the listener's output stream (none for HEAD); the first write sends the headers.
    Private Sub Write(ByVal action As Action(Of Stream))
        If mblnClosed OrElse mblnClientGone Then Return
        ' This is set before the HEAD check, so a HEAD response locks its status and headers at
        ' the first write even though no bytes go out.
        mblnHeadersSent = True
        If IsHead Then Return
        Try
            action(mobjResponse.OutputStream)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
            mblnClientGone = True
        End Try
    End Sub

    Public Overrides Sub FlushResponse(ByVal finalFlush As Boolean)
        If mblnClosed OrElse mblnClientGone OrElse IsHead Then Return
        Try
            mobjResponse.OutputStream.Flush()
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
            mblnClientGone = True
        End Try
    End Sub

    Public Overrides Function HeadersSent() As Boolean
        Return mblnHeadersSent
    End Function

    Public Overrides Sub SetEndOfSendNotification(ByVal callback As EndOfSendNotification, ByVal extraData As Object)
        mobjEndOfSend = callback
        mobjEndOfSendData = extraData
    End Sub

    Public Overrides Sub EndOfRequest()
        ' The response is closed before the callback runs. The callback is cleared before it is
        ' invoked, so a second EndOfRequest cannot fire it again.
        CloseResponse()
        Dim cb = mobjEndOfSend
        mobjEndOfSend = Nothing
        If cb IsNot Nothing Then cb(Me, mobjEndOfSendData)
    End Sub

    ''' <summary>Mono's error paths (HttpRuntime.FinishWithException / FinishUnavailable) end with this
    ''' and never call EndOfRequest, so the response is closed here too.</summary>
    Public Overrides Sub CloseConnection()
        ' Keep-alive can only be turned off before headers go out, and that makes the listener
        ' drop the connection after this response.
        If Not mblnHeadersSent AndAlso Not mblnClosed Then
            Try
                mobjResponse.KeepAlive = False
            Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ObjectDisposedException
            End Try
        End If
        CloseResponse()
    End Sub

    Private Sub CloseResponse()
        If mblnClosed Then Return
        mblnClosed = True
        ' Marking headers as sent makes any status or header call after close a no-op.
        mblnHeadersSent = True
        Try
            mobjResponse.Close()
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
            mblnClientGone = True
        End Try
    End Sub
#End Region
End Class
