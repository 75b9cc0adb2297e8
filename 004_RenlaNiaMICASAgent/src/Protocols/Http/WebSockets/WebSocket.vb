Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Text

Namespace Protocols.Http.WebSockets
''' <summary>
''' Serves one WebSocket connection over the socket of an HTTP response. The constructor accepts a
''' version 13 upgrade request by answering 101 with an accept key. It then takes the response
''' socket and starts a thread running Start; any other request leaves Status as Failed. Start
''' decodes incoming frames, answers pings and raises DataReceived for text frames until the flag
''' mblnClose is set. Then it sends a close frame, closes the socket and marks Status as Closed.
''' Send and SendCloseFrame lock on the socket so frames from callers and the reader thread don't
''' interleave.
''' </summary>
Public Class WebSocket

    Private Const RFC6455_KEY_SUFFIX As String = "258EAFA5-E914-47DA-95CA-C5AB0DC85B11"
    Private mobjSocket As Socket
    ''' <summary>
    ''' This is set by Close, by failed sends and by a peer disconnect. Once True it is never reset,
    ''' and the reader loop exits on it.
    ''' </summary>
    Private mblnClose As Boolean = False
    Private mintStatus As WebSocketStatus

    Public Enum WebSocketStatus
        Connected
        Failed
        Closed
    End Enum

    Public Sub New(ByVal context As HttpContext)

        Dim strVersion As String

        ' The Connection header is matched by substring, so a value such as "keep-alive, Upgrade"
        ' is accepted.
        If context.Request.HttpMethod = "GET" AndAlso
            context.Request.Headers.Get("Connection").ToLower().IndexOf("upgrade") >= 0 AndAlso
            context.Request.Headers.Get("Upgrade").ToLower() = "websocket" AndAlso
            context.Request.Headers.Get("Sec-WebSocket-Key") <> String.Empty Then

            strVersion = context.Request.Headers.Get("Sec-WebSocket-Version")

            Dim strOrigin As String = If(context.Request.Headers.Get("Origin"), String.Empty).ToLower()

            If strVersion = "13" Then 'RFC6455

                Dim objHasher As SHA1Managed
                Dim strWebSocketKey As String = context.Request.Headers.Get("Sec-WebSocket-Key").Trim()

                context.Response.CloseConnection = HttpResponse.ConnectionState.WebSocket
                context.Response.HttpStatus = HttpStatusCode.SwitchingProtocols
                context.Response.AddHeader("Upgrade", "websocket")
                context.Response.AddHeader("Connection", "Upgrade")

                objHasher = New SHA1Managed()

                ' The accept value is the Base64 SHA-1 hash of the trimmed client key followed by
                ' the fixed GUID, which the client recomputes to confirm the upgrade.
                context.Response.AddHeader("Sec-WebSocket-Accept", Base64(objHasher.ComputeHash(Encoding.UTF8.GetBytes(strWebSocketKey & RFC6455_KEY_SUFFIX))))
                objHasher = Nothing

                mobjSocket = context.Response.Socket

                Status = WebSocketStatus.Connected

                Dim objThread As Thread
                objThread = New Thread(AddressOf Start)
                ' Reading runs on its own thread, so the constructor returns at once and
                ' DataReceived is raised on that thread.
                objThread.Start()
                objThread = Nothing

            Else

                context.Response.HttpStatus = HttpStatusCode.BadRequest
                context.Response.AddHeader("Sec-WebSocket-Version", "13")
                Status = WebSocketStatus.Failed

            End If

        Else

            Status = WebSocketStatus.Failed

        End If

    End Sub

    Public Event DataReceived(ByVal Frame As WebSocketFrame)

    Public Property Status As WebSocketStatus
        Get
            Return mintStatus
        End Get
        Set(value As WebSocketStatus)
            mintStatus = value
        End Set
    End Property

    Private Function Base64(ByVal Data() As Byte) As String
        Dim objBase64 As New StringBuilder(Convert.ToBase64String(Data))
        objBase64.Replace("!", "+")
        objBase64.Replace("*", "/")
        Return objBase64.ToString()
    End Function

    ''' <summary>
    ''' Socket.Poll takes microseconds, so Send waits up to one second for the socket to become
    ''' writable.
    ''' </summary>
    Public Const POLL_WAIT As Integer = 1000000

    Private Sub Start()
        Dim objBuffer(4095) As Byte
        Dim objFrame As New WebSocketFrame()

        Dim intBytesRead As Integer
        Dim intReadPosition As Integer
        Dim intDeserialize As Integer
        Dim intBytesKept As Integer = 0

        intBytesRead = -1

        Try
            While mblnClose = False
                ' Poll waits 1 ms. When nothing is readable the inner loop ends and the outer loop
                ' checks mblnClose again, so Close takes effect between polls.
                While mblnClose = False AndAlso mobjSocket.Poll(1000, SelectMode.SelectRead)

                    If Not mobjSocket.Connected Then
                        mblnClose = True
                    Else
                        ' A socket that polls readable with no bytes available has been closed by
                        ' the peer.
                        If mobjSocket.Available > 0 Then
                            ' The bytes of a frame that the last read left unfinished stay at the front, and a
                            ' buffer that they fill is doubled.
                            If intBytesKept = objBuffer.Length() Then ReDim Preserve objBuffer(objBuffer.Length() * 2 - 1)
                            Array.Clear(objBuffer, intBytesKept, objBuffer.Length() - intBytesKept)
                            ' Reads no more than is available and fits after the kept bytes;
                            ' intBytesRead marks the end of valid data, kept bytes included.
                            intBytesRead = intBytesKept + mobjSocket.Receive(objBuffer, intBytesKept, Math.Min(mobjSocket.Available, objBuffer.Length() - intBytesKept), SocketFlags.None)

                            intDeserialize = objFrame.Deserialize(objBuffer, 0, intBytesRead)
                            intReadPosition = 0

                            While Not (intDeserialize = 0 OrElse intDeserialize = -1)

                                ' Handlers get this same frame object, which the next Deserialize
                                ' overwrites, so they must copy what they need. A Close frame only
                                ' sets the flag; later frames in this buffer are still handled.
                                Select Case objFrame.OpCode
                                    Case WebSocketFrame.OpCodes.Close
                                        Close()
                                    Case WebSocketFrame.OpCodes.Ping
                                        ' The pong keeps the payload decoded from the ping, so the
                                        ' ping data is echoed back.
                                        objFrame.SetupPongFrame()
                                        Send(objFrame)
                                    Case WebSocketFrame.OpCodes.Text
                                        OnDataReceived(objFrame)
                                End Select

                                intReadPosition += intDeserialize

                                If intReadPosition >= intBytesRead Then
                                    intDeserialize = 0 'so loop will end
                                Else
                                    ' Deserialize takes an end index, not a count, so intBytesRead
                                    ' is passed unchanged.
                                    intDeserialize = objFrame.Deserialize(objBuffer, intReadPosition, intBytesRead)
                                End If

                            End While

                            ' Example: 10 bytes are read and one 7-byte frame is used, then -1
                            ' comes back. So intBytesKept is 3, and those bytes move to the front
                            ' for the next read to append to.
                            intBytesKept = If(intDeserialize = -1, intBytesRead - intReadPosition, 0)
                            Array.Copy(objBuffer, intReadPosition, objBuffer, 0, intBytesKept)

                        Else
                            mblnClose = True
                        End If
                    End If

                End While
            End While
        Catch objEx As ObjectDisposedException
            ' Disposal of the socket or any other error, including an unsupported frame length,
            ' ends the loop; the shutdown below runs either way.
            Dim blnDummy As Boolean = True
        Catch objEx As Exception
            Dim objDummy As Exception = objEx
        End Try

        Try
            SendCloseFrame()
        Catch objEx As Exception
        End Try

        Try
            mobjSocket.Close()
        Catch objEx As Exception
        End Try

        mintStatus = WebSocketStatus.Closed

    End Sub

    Private Sub OnDataReceived(ByVal Frame As WebSocketFrame)
        RaiseEvent DataReceived(Frame)
    End Sub

    Public Sub Send(ByVal Frame As WebSocketFrame)
        If mobjSocket.Connected = False Then
            System.Diagnostics.Debug.Print("Closing disconnected WebSocket")
            Close()
            Exit Sub
        End If
        ' If closing has begun or the socket isn't writable within POLL_WAIT, the frame is dropped
        ' without an error.
        If mblnClose = False AndAlso mobjSocket.Poll(POLL_WAIT, SelectMode.SelectWrite) Then
            SyncLock (mobjSocket)
                Try
                    mobjSocket.Send(Frame.Serialize())
                Catch objSocketEx As SocketException
                    System.Diagnostics.Debug.Print("WebSocket: Send: [" & objSocketEx.ErrorCode & "] " & objSocketEx.Message)
                    ' Send errors aren't thrown to the caller; they set the close flag, and the
                    ' reader thread does the shutdown.
                    Close()
                Catch objEx As Exception
                    Close()
                End Try

            End SyncLock

        End If

    End Sub

    ''' <summary>
    ''' Only asks for closing: the reader thread later sends the close frame and closes the socket,
    ''' so Status is not yet Closed on return.
    ''' </summary>
    Public Sub Close()
        mblnClose = True
    End Sub

    Private Sub SendCloseFrame()
        Dim objFrame As New WebSocketFrame()
        objFrame.SetupCloseFrame()
        SyncLock (mobjSocket)
            mobjSocket.Send(objFrame.Serialize())
        End SyncLock
    End Sub

End Class
End Namespace
