' Builds and sends an HTTP/1.1 reply over an accepted socket. Text or bytes passed to Write are
' held in a memory stream and go out only when SendResponseBody runs, while BinaryWrite sends the
' headers on first use and then writes straight to the socket. Headers can be sent only once, and
' Write throws after that. A failed send, or a socket that is not writable in time, sets
' CloseConnection to Close.
Imports RenlaNia.MICASAgent.Protocols.Http.WebSockets
Imports System.Net
Imports System.Net.Sockets
Imports System.Web
Imports System.Text
Imports System.IO
Namespace Protocols.Http
Public Class HttpResponse
  Const FILEOPEN_RETRIES As Integer = 3
  Const FILETRANSFER_BUFFERSIZE As Integer = 2048
  ''' <summary>
  ''' Socket.Poll takes microseconds, so each send waits up to one second for the socket to become
  ''' writable.
  ''' </summary>
  Public Const POLL_WAIT As Integer = 1000000
  ''' <summary>
  ''' The worker's ParseRequest returns this value, and ExecuteRequest closes the socket on Close or
  ''' reads another request otherwise.
  ''' </summary>
  Public Enum ConnectionState
    KeepAlive
    Close
    WebSocket
  End Enum
  Private mobjSocket As Socket
  Public Sub New(Socket As Socket)
    mobjSocket = Socket
  End Sub
  Public ReadOnly Property Socket As Socket
    Get
      Return mobjSocket
    End Get
  End Property

  Public Sub Write(buffer As Byte())
    ' Buffered content must be written before the headers go out, so this throws once headers were
    ' sent by any path.
    If mblnHeadersSent Then Throw New ApplicationException("Cannot Write() after BinaryWrite()")
    OutputStream.Write(buffer, 0, buffer.Length)
  End Sub

  Public Sub Write(Content As String)
    If mblnHeadersSent Then Throw New ApplicationException("Cannot Write() after BinaryWrite()")
    Dim buffer() As Byte
    buffer = System.Text.UTF8Encoding.UTF8.GetBytes(Content)
    OutputStream.Write(buffer, 0, buffer.Length)
  End Sub

  ''' <summary>
  ''' Starts as Close; the worker sets KeepAlive before handling each request.
  ''' </summary>
  Dim mintCloseConnection As ConnectionState = ConnectionState.Close
  ''' <summary>
  ''' A Size of -1 means the whole buffer; for example, a 2048-byte buffer with Size 100 sends only
  ''' its first 100 bytes.
  ''' </summary>
  Public Sub BinaryWrite(buffer As Byte(), Optional Size As Integer = -1)
    If Not mblnHeadersSent Then SendResponseHeaders()
    If Size = -1 Then Size = buffer.Length
    Try
      ' If the socket is not writable within one second, the bytes are dropped and the connection
      ' is marked to close.
      If mobjSocket.Poll(POLL_WAIT, SelectMode.SelectWrite) Then
        mobjSocket.Send(buffer, Size, SocketFlags.None)
      Else
        mintCloseConnection = ConnectionState.Close
      End If
    Catch
      mintCloseConnection = ConnectionState.Close
    End Try
  End Sub

  Dim mobjOutputStream As MemoryStream
  Dim mstrContentType As String = "text/html"
  Dim mintStatus As HttpStatusCode = HttpStatusCode.OK
  Dim mobjHeaders As New RequestParameterCollection
  Dim mblnHeadersSent As Boolean
  Public ReadOnly Property Headers As RequestParameterCollection
    Get
      Return mobjHeaders
    End Get
  End Property
  Public Sub AddHeader(Field As String, Value As String)
    mobjHeaders.Add(New RequestParameter(Field, Value))
  End Sub
  Public Sub RemoveHeader(Field As String)
    mobjHeaders.Remove(Field)
  End Sub
  Public ReadOnly Property HeadersSent As Boolean
    Get
      Return mblnHeadersSent
    End Get
  End Property
  Public Property ContentType As String
    Get
      ' The lookup ignores case because the collection lowercases keys, and it returns "" when no
      ' Content-Type was set.
      Return mobjHeaders.Get("Content-Type")
    End Get
    Set(value As String)
      ' Setting it again replaces the earlier value, because Add overwrites an existing field.
      AddHeader("Content-Type", value)
    End Set
  End Property
  Public Property HttpStatus As HttpStatusCode
    Get
      Return mintStatus
    End Get
    Set(value As HttpStatusCode)
      mintStatus = value
    End Set
  End Property
  Public ReadOnly Property OutputStream As MemoryStream
    Get
      ' Created lazily, so SendResponseBody can tell whether anything was written.
      If mobjOutputStream Is Nothing Then mobjOutputStream = New MemoryStream
      Return mobjOutputStream
    End Get
  End Property
  Public Property CloseConnection As ConnectionState
    Get
      Return mintCloseConnection
    End Get
    Set(value As ConnectionState)
      mintCloseConnection = value
    End Set
  End Property
  Public Sub SendResponseHeaders()
    Dim strHeaders As String = "HTTP/1.1 "
    If mblnHeadersSent Then Throw New InvalidOperationException("Cannot send headers more than once")
    ' The status line uses the numeric code and the enum name; for example, OK gives "HTTP/1.1 200
    ' OK".
    strHeaders = strHeaders & CInt(HttpStatus).ToString & " " & HttpStatus.ToString & vbCrLf
    For Each kvp As DictionaryEntry In Headers
      Dim hdr As RequestParameter
      hdr = kvp.Value
      ' Headers with an empty field or a Nothing value are skipped.
      If hdr.Field <> "" And hdr.Value IsNot Nothing Then strHeaders = strHeaders & hdr.Field & ": " & hdr.Value & vbCrLf
      hdr = Nothing
    Next
    strHeaders &= vbCrLf
    If mobjSocket.Poll(POLL_WAIT, SelectMode.SelectWrite) Then
      Try
        mobjSocket.Send(System.Text.UTF8Encoding.UTF8.GetBytes(strHeaders), SocketFlags.None)
      Catch
        mintCloseConnection = ConnectionState.Close
      End Try
    Else
      ' When the socket is not writable, its send side is shut down so no reply follows.
      mintCloseConnection = ConnectionState.Close
      Try
        mobjSocket.Shutdown(SocketShutdown.Send)
      Catch
      End Try
    End If
    ' Set even when sending failed, so the headers are never sent a second time.
    mblnHeadersSent = True
  End Sub

  Public Sub SendResponseBody()
    ' Nothing is sent if nothing was written.
    If mobjOutputStream Is Nothing Then Exit Sub
    If Not mobjSocket.Poll(POLL_WAIT, SelectMode.SelectWrite) Then Exit Sub
    Try
      mobjSocket.Send(OutputStream.ToArray)
      OutputStream.Close()
    Catch
      mintCloseConnection = ConnectionState.Close
    End Try
  End Sub
End Class
End Namespace
