' Stand-in printer: the device's web API as far as the OSA accounting service uses it. With JobCounter on,
' its ActHello asks the device to send the undelivered job results to it:
'   GET http://<device>[:port]/mfpaccounting/ReqJobResults/v1?vkey=...&reqType=undelivered&url=<EventService URL>
'       &interval=0&num=99999&res=xml
' The stand-in only takes note of the request (it sends nothing back to the url): 200 with
' <result>OK</result>, 400 without vkey, 404 for other paths. GET /standin/requests lists the query
' strings received on that route, one a line, as they arrived (still percent-encoded), so a test can see
' what the agent asked.
'   POST http://<device>/MfpWebServices/MFPCoreWS.asmx   the device's OSA SOAP service
' The stand-in holds no licence: like a device without the application's licence, it answers every
' operation with a SOAP fault naming the licence key of the request's security header, and lists the
' request at /standin/requests as "MFPCoreWS <operation> licensekey=<key>".
Imports System.Threading

Public Class WebApi
    Private ReadOnly _listener As New HttpListener()
    Private ReadOnly _requests As New List(Of String)
    Public Property Verbose As Boolean

    Public Sub New(prefix As String)
        _listener.Prefixes.Add(prefix)
    End Sub

    Public Sub Start()
        _listener.Start()
        Dim listenThread As New Thread(AddressOf Listen) With {.IsBackground = True, .Name = "WebApi"}
        listenThread.Start()
    End Sub

    Public Sub [Stop]()
        Try
            _listener.Stop()
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub Listen()
        While _listener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = _listener.GetContext()
            Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
                Exit While
            End Try
            Try
                Serve(ctx)
            Catch ex As Exception
                Console.WriteLine("StandInPrinter: web API {0} {1}: {2}", ctx.Request.HttpMethod, ctx.Request.RawUrl, ex.Message)
                Try
                    ctx.Response.Abort()
                Catch
                End Try
            End Try
        End While
    End Sub

    Private Sub Serve(ctx As HttpListenerContext)
        Dim raw As String = ctx.Request.RawUrl
        Dim q As Integer = raw.IndexOf("?"c)
        Dim path As String = If(q < 0, raw, raw.Substring(0, q))
        Dim query As String = If(q < 0, "", raw.Substring(q + 1))
        If String.Equals(path, "/mfpaccounting/ReqJobResults/v1", StringComparison.OrdinalIgnoreCase) AndAlso ctx.Request.HttpMethod = "GET" Then
            SyncLock _requests
                _requests.Add(query)
            End SyncLock
            Dim args As Collections.Specialized.NameValueCollection = ctx.Request.QueryString
            Console.WriteLine("StandInPrinter: web API ReqJobResults reqType={0} url={1}", args("reqType"), args("url"))
            If String.IsNullOrEmpty(args("vkey")) Then
                Send(ctx, 400, "text/xml; charset=utf-8", "<?xml version=""1.0"" encoding=""utf-8""?><result>NG</result>")
            Else
                Send(ctx, 200, "text/xml; charset=utf-8", "<?xml version=""1.0"" encoding=""utf-8""?><result>OK</result>")
            End If
        ElseIf String.Equals(path, "/MfpWebServices/MFPCoreWS.asmx", StringComparison.OrdinalIgnoreCase) AndAlso ctx.Request.HttpMethod = "POST" Then
            Dim envelope As New Xml.XmlDocument()
            envelope.Load(ctx.Request.InputStream)
            Dim body As Xml.XmlNode = envelope.SelectSingleNode("/*[local-name()='Envelope']/*[local-name()='Body']/*")
            Dim key As Xml.XmlNode = envelope.SelectSingleNode("//*[local-name()='license-key']")
            Dim line As String = "MFPCoreWS " & If(body Is Nothing, "", body.LocalName) & " licensekey=" & If(key Is Nothing, "", key.InnerText)
            SyncLock _requests
                _requests.Add(line)
            End SyncLock
            Console.WriteLine("StandInPrinter: " & line & " refused")
            Send(ctx, 500, "text/xml; charset=utf-8", "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><soap:Fault>" &
                 "<faultcode>soap:Client</faultcode><faultstring>The licence key '" & Security.SecurityElement.Escape(If(key Is Nothing, "", key.InnerText)) & "' is not valid for this device.</faultstring>" &
                 "</soap:Fault></soap:Body></soap:Envelope>")
        ElseIf String.Equals(path, "/standin/requests", StringComparison.OrdinalIgnoreCase) AndAlso ctx.Request.HttpMethod = "GET" Then
            Dim lines As String
            SyncLock _requests
                lines = String.Concat(_requests.Select(Function(r) r & vbLf))
            End SyncLock
            Send(ctx, 200, "text/plain; charset=utf-8", lines)
        Else
            Send(ctx, 404, "text/plain; charset=utf-8", "The stand-in printer has no resource at " & path & ".")
        End If
    End Sub

    Private Sub Send(ctx As HttpListenerContext, status As Integer, contentType As String, body As String)
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(body)
        With ctx.Response
            .StatusCode = status
            .ContentType = contentType
            .ContentLength64 = bytes.Length
            .OutputStream.Write(bytes, 0, bytes.Length)
            .OutputStream.Close()
        End With
        If Verbose Then Console.WriteLine("{0} web API {1} {2} -> {3}", DateTime.Now.ToString("HH:mm:ss.fff"), ctx.Request.HttpMethod, ctx.Request.RawUrl, status)
    End Sub
End Class
