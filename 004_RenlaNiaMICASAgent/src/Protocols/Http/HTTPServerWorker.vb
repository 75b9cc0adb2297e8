Imports RenlaNia.MICASAgent.Protocols.Http.WebSockets
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Web

Namespace Protocols.Http
''' <summary>
''' Serves one accepted socket. It reads requests in a keep-alive loop, checks each request line and
''' passes "/connect" on as a WebSocket.
''' </summary>
Friend Class HTTPServerWorker
  Dim mobjSocket As Socket = Nothing
  ''' <summary>
  ''' Seconds to wait for the first bytes of each request.
  ''' </summary>
  Const MAX_REQUEST_TIMEOUT As Integer = 5
  Public Event ConnectWebSocket(context As HttpContext)
  Public Sub New(ByRef AcceptSocket As Socket)
    mobjSocket = AcceptSocket
  End Sub
  Public Sub OnConnect(context As HttpContext)
    RaiseEvent ConnectWebSocket(context)
  End Sub

  ''' <summary>
  ''' Checks the request line again, builds the context, runs the handler and then sends headers.
  ''' Any exception yields Close.
  ''' </summary>
  Public Function ParseRequest(RequestBody As String) As HttpResponse.ConnectionState
    'Abort if string is missing CRLF (must be at least once
    'in the request
    Try
      If RequestBody.IndexOf(vbCrLf) < 0 Then
        Abort()
        Return HttpResponse.ConnectionState.Close
      End If
      ' Split up the first line so we can look at it
      Dim parts() As String = RequestBody.Substring(0, RequestBody.IndexOf(vbCrLf)).Split({" "c})

      ' Abort immediately if we don't have three parts
      If Not parts.Length = 3 Then
        Abort()
        Return HttpResponse.ConnectionState.Close
      End If

      ' Abort immediately if we don't have the right HTTP version
      If parts(2) <> "HTTP/1.0" And parts(2) <> "HTTP/1.1" Then
        Abort()
        Return HttpResponse.ConnectionState.Close
      End If

      ' Abort unless it's an HTTP GET or POST
      If parts(0) <> "GET" And parts(0) <> "POST" Then
        Abort()
        Return HttpResponse.ConnectionState.Close
      End If
      Dim context As New HttpContext(New HttpRequest, New HttpResponse(mobjSocket))
      context.Request.HttpMethod = parts(0)
      context.Request.RawUrl = parts(1)

      ' Parse the request into a new HttpRequest object
      context.Request.Parse(RequestBody)

      ' Prepare the new HttpResponse object
      context.Response.CloseConnection = HttpResponse.ConnectionState.KeepAlive

      ' Handle the request
      ProcessRequest(context)

      ' If the handler has already sent headers, this throws and the catch returns Close.
      context.Response.SendResponseHeaders()

      ' Return whether or not we should keep the client socket open
      Return context.Response.CloseConnection
    Catch ex As Exception
      Debug.Print("ProcessRequest: Exception: " & ex.Message)
      Debug.Print("Stack trace: " & vbNewLine & ex.StackTrace)
      Return HttpResponse.ConnectionState.Close
    End Try

  End Function
  Public Sub ExecuteRequest()
    Try
      '' Loop for the keep-alive connection state
      Do

        ' Get the request as a string
        Dim strRequest As String = ""

        ' Create a buffer to store the received data, then receive it
        Dim buffer(255) As Byte

        ' Loop until the complete request header has been received or we time out
        Dim timeout As DateTime = DateTime.Now.AddSeconds(MAX_REQUEST_TIMEOUT)
        ' Polls every 100 ms for up to 5 seconds, about 50 checks, until bytes are waiting.
        Dim available As Integer = mobjSocket.Available
        Do Until available <> 0 OrElse DateTime.Compare(DateTime.Now, timeout) >= 0
          Try
            ' Errors are ignored here, so a failing socket simply runs out the timeout.
            available = mobjSocket.Available
          Catch
          End Try

          ' If nothing received yet, then wait for a short amount of time
          If available = 0 AndAlso DateTime.Compare(DateTime.Now, timeout) < 0 Then
            Threading.Thread.Sleep(100)
          End If
        Loop
        Dim HttpArray() As String
        Dim decoder As Decoder = System.Text.UTF8Encoding.UTF8.GetDecoder()
        ' Receive the rest of the request, if any
        Try
          ' The 500 here is microseconds, and reading stops as soon as no data is ready. While a
          ' request has begun but is not complete, the wait is the request timeout instead.
          While mobjSocket.Poll(If(strRequest <> "" AndAlso Not IsComplete(strRequest), MAX_REQUEST_TIMEOUT * 1000000, 500), SelectMode.SelectRead)
            ' Readable with nothing available means the peer has closed.
            If mobjSocket.Available = 0 Then Exit While
            Array.Clear(buffer, 0, buffer.Length)
            Dim intLength As Integer = mobjSocket.Receive(buffer, If(mobjSocket.Available > buffer.Length, buffer.Length, mobjSocket.Available), SocketFlags.None)
            ' Append received information onto any bytes read earlier
            Dim chars(System.Text.UTF8Encoding.UTF8.GetMaxCharCount(buffer.Length) - 1) As Char
            Dim intChars As Integer = decoder.GetChars(buffer, 0, intLength, chars, 0)
            strRequest &= New String(chars, 0, intChars)
          End While
        Catch
        End Try


        ' No data before the timeout ends this worker without any reply.
        If strRequest = "" Then
          Close()
          Exit Do
        End If

        ' Abort immediately if there is no CRLF (must at least be in the request)
        If strRequest.IndexOf(vbCrLf) = -1 Then
          Abort()
          Exit Sub
        End If

        ' Split up the first line so we can look at it
        HttpArray = strRequest.Substring(0, strRequest.IndexOf(vbCrLf)).Split({" "c})

        ' Abort immediately if we don't have three parts
        If Not HttpArray.Length = 3 Then
          Abort()
          Exit Sub
        End If

        ' Abort immediately if we don't have the right HTTP version
        If HttpArray(2) <> "HTTP/1.0" And HttpArray(2) <> "HTTP/1.1" Then
          Abort()
          Exit Sub
        End If

        ' Abort unless it's an HTTP GET or POST
        If HttpArray(0) <> "GET" And HttpArray(0) <> "POST" Then
          Abort()
          Exit Sub
        End If

        ' Only Close ends the loop. KeepAlive and WebSocket both go round to read from the same
        ' socket again.
        If ParseRequest(strRequest) = HttpResponse.ConnectionState.Close Then
          Close()
          Exit Do
        End If

      Loop While True

    Catch ex As Exception
      Debug.Print("Message: " & ex.Message)
      Debug.Print("Stacktrace: " & vbNewLine & ex.StackTrace)
      Close()
    End Try
  End Sub
  Public Sub ProcessRequest(context As HttpContext)
    Dim path As String
    'Declare variables
    path = context.Request.Path.ToLower
    Dim blnSending As Boolean = False
    ' Start the clock
    Dim timeStart As DateTime = DateTime.Now
    Try
      ' path is already lower-cased, so "/Connect" matches too.
      If path.ToLower = "/connect" Then
        context.Response.AddHeader("Cache-Control", "no-cache")
        OnConnect(context)
      Else
        ' Abort closes the shared socket, so the later SendResponseHeaders throws and ParseRequest
        ' returns Close.
        Abort()
      End If
    Catch ex As Exception
      Debug.Print(ex.Message)
      ' This status goes out in the SendResponseHeaders call made after ProcessRequest returns.
      context.Response.HttpStatus = HttpStatusCode.InternalServerError
      context.Response.Write(ex.Message)
    End Try
  End Sub
  ''' <summary>
  ''' A request is complete once its headers have ended and its body holds Content-Length bytes.
  ''' </summary>
  Private Shared Function IsComplete(Request As String) As Boolean
    Dim intHeaderEnd As Integer = Request.IndexOf(vbCrLf & vbCrLf)
    If intHeaderEnd < 0 Then Return False
    Dim objLength As RegularExpressions.Match = RegularExpressions.Regex.Match(Request.Substring(0, intHeaderEnd), "^Content-Length:\s*(\d+)", RegularExpressions.RegexOptions.IgnoreCase Or RegularExpressions.RegexOptions.Multiline)
    Return Not objLength.Success OrElse Encoding.UTF8.GetByteCount(Request.Substring(intHeaderEnd + 4)) >= Long.Parse(objLength.Groups(1).Value)
  End Function
  Private Sub Close()
    ' Check for nothing, then try to close
    Try
      ' The Try absorbs the NullReferenceException when Close runs again after Abort has already
      ' cleared mobjSocket.
      mobjSocket.Close()
    Catch
    End Try

    ' Set to nothing
    mobjSocket = Nothing
  End Sub

  ''' <summary>
  ''' Replies over HTTP/1.0 with status 400 and "Connection: close", then always closes the socket,
  ''' so the reply ends at connection close.
  ''' </summary>
  Private Sub Abort()
    ' Send a bad request notice
    Dim strBadRequest As String = "HTTP/1.0 400 Bad request" & vbNewLine _
        & "Content-Type: text/plain" & vbNewLine _
        & "Connection: close" & vbNewLine & vbNewLine _
        & "Bad Request."
    ' If the socket is not writable within 500 microseconds, no reply is sent, but the socket is
    ' still closed.
    If mobjSocket.Poll(500, SelectMode.SelectWrite) Then
      Try
        Me.mobjSocket.Send(System.Text.UTF8Encoding.UTF8.GetBytes(strBadRequest))
      Catch
      End Try
    End If
    Close()

  End Sub

End Class
End Namespace
