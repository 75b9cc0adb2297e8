' Stand-in for System.DirectoryServices.Protocols, which Mono doesn't implement (its LdapConnection.SendRequest
' throws NotImplementedException): only the members that 003's EventService.asmx.vb (GetUserAttributesByLDAP)
' calls, handing the LDAP protocol (BER encoding, filter parsing, decoding the answers) to Mono's own
' Novell.Directory.Ldap. This file: the connection. Each SendRequest connects, binds (simple bind with the
' credential's UserName as the DN and its Password, when AutoBind), searches, reads every entry, unbinds and
' closes, all on the calling thread over its own socket. Novell's own LdapConnection is not used: on Mono 6.8
' its reader thread dies with an unhandled exception (ObjectDisposedException, "freeWriteSemaphore ... not
' owned") when Disconnect races it, and that takes the whole process down. A failure throws LdapException.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Novell.Directory.Ldap.Asn1
Imports Novell.Directory.Ldap.Rfc2251
Imports Nld = Novell.Directory.Ldap

Namespace System.DirectoryServices.Protocols

    Public Enum AuthType
        Anonymous = 0
        Basic = 1
    End Enum

    Public Class LdapDirectoryIdentifier
        Public Sub New(server As String, portNumber As Integer, fullyQualifiedDnsHostName As Boolean, connectionless As Boolean)
            Me.Server = server
            Me.PortNumber = portNumber
            Me.Connectionless = connectionless
        End Sub

        Public ReadOnly Property Server As String
        Public ReadOnly Property PortNumber As Integer
        Public ReadOnly Property Connectionless As Boolean
    End Class

    Public Class LdapSessionOptions
        Public Property ProtocolVersion As Integer = 3
    End Class

    Public Class LdapConnection
        ' How long to wait for the connection and for each answer from the server.
        Private Const TimeoutMs As Integer = 60000

        Private ReadOnly mIdentifier As LdapDirectoryIdentifier
        Private ReadOnly mCredential As NetworkCredential

        Public Sub New(identifier As LdapDirectoryIdentifier, credential As NetworkCredential)
            mIdentifier = identifier
            mCredential = credential
        End Sub

        Public Property AuthType As AuthType = AuthType.Basic
        Public Property AutoBind As Boolean = True
        Public ReadOnly Property SessionOptions As New LdapSessionOptions

        Public Function SendRequest(request As DirectoryRequest) As DirectoryResponse
            Dim search = TryCast(request, SearchRequest)
            If search Is Nothing Then Throw New NotSupportedException("Only a SearchRequest can be sent.")
            If mIdentifier.Connectionless Then Throw New NotSupportedException("Connectionless LDAP is not supported.")

            Using client As New TcpClient()
                Dim stream As NetworkStream = Nothing
                Try
                    Dim pending = client.BeginConnect(mIdentifier.Server, mIdentifier.PortNumber, Nothing, Nothing)
                    If Not pending.AsyncWaitHandle.WaitOne(TimeoutMs) Then Throw New TimeoutException("no connection within " & TimeoutMs \ 1000 & " s")
                    client.EndConnect(pending)
                    stream = client.GetStream()
                    stream.ReadTimeout = TimeoutMs
                    stream.WriteTimeout = TimeoutMs

                    If AutoBind Then
                        Dim dn As String = "", password As String = ""
                        If AuthType = AuthType.Basic AndAlso mCredential IsNot Nothing Then
                            dn = mCredential.UserName
                            password = mCredential.Password
                        End If
                        ' A DN with no password is an unauthenticated bind, which some directories accept as
                        ' anonymous: that would let a login through with no password. Refuse it, as slapd does.
                        If dn <> "" AndAlso password = "" Then
                            Throw New LdapException(53, "Unwilling To Perform (53): unauthenticated bind (DN with no password) refused", Nothing, Nothing)
                        End If
                        ' simple authentication: the password, tagged context-specific (class 2) [0]
                        Dim simple As New Asn1Tagged(New Asn1Identifier(2, False, 0), New Asn1OctetString(ToSBytes(password)), False)
                        Dim bind = Exchange(stream, New RfcBindRequest(New Asn1Integer(SessionOptions.ProtocolVersion), New RfcLdapDN(dn), New RfcAuthenticationChoice(simple)))
                        CheckResult(DirectCast(bind.Response, RfcResponse))
                    End If

                    ' scope, never dereference aliases, no size or time limit, values as well as types
                    Dim searchRequest As RfcRequest = New RfcSearchRequest(New RfcLdapDN(search.DistinguishedName),
                        New Asn1Enumerated(CInt(search.Scope)), New Asn1Enumerated(0), New Asn1Integer(0), New Asn1Integer(0),
                        New Asn1Boolean(False), New RfcFilter(search.Filter), New RfcAttributeDescriptionList(search.Attributes))
                    Dim message As New RfcLdapMessage(searchRequest)
                    Send(stream, message)
                    Dim entries As New List(Of SearchResultEntry)
                    Do
                        Dim reply = Receive(stream, message.MessageID)
                        Select Case reply.Type
                            Case Nld.LdapMessage.SEARCH_RESPONSE
                                entries.Add(New SearchResultEntry(DirectCast(reply.Response, RfcSearchResultEntry)))
                            Case Nld.LdapMessage.SEARCH_RESULT
                                CheckResult(DirectCast(reply.Response, RfcResponse))
                                Exit Do
                        End Select
                        ' anything else (a reference to another server) is not followed
                    Loop
                    Return New SearchResponse(entries)
                Catch ex As Nld.LdapException
                    ' Novell's own complaint, such as a filter it cannot parse (87)
                    Throw New LdapException(ex.ResultCode, String.Format("{0} ({1})", ex.Message, ex.ResultCode), Nothing, ex)
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is TimeoutException
                    Throw New LdapException(81, String.Format("Server Down (81): {0}:{1}: {2}", mIdentifier.Server, mIdentifier.PortNumber, ex.Message), Nothing, ex)
                Finally
                    If stream IsNot Nothing Then
                        Try
                            Send(stream, New RfcLdapMessage(DirectCast(New RfcUnbindRequest(), RfcRequest)))
                        Catch
                        End Try
                    End If
                End Try
            End Using
        End Function

        Private Shared Function Exchange(stream As Stream, request As RfcRequest) As RfcLdapMessage
            Dim message As New RfcLdapMessage(request)
            Send(stream, message)
            Return Receive(stream, message.MessageID)
        End Function

        Private Shared Sub Send(stream As Stream, message As RfcLdapMessage)
            Dim buffer As New MemoryStream()
            message.encode(New LBEREncoder(), buffer)
            buffer.WriteTo(stream)
        End Sub

        ' The next message from the server answering messageId (others, such as a notice of disconnection, are
        ' skipped; the server closes the connection after one, which ends the wait).
        Private Shared Function Receive(stream As Stream, messageId As Integer) As RfcLdapMessage
            Do
                Dim tag As New Asn1Identifier(stream)
                Dim length As New Asn1Length(stream)
                Dim message As New RfcLdapMessage(New LBERDecoder(), stream, length.Length)
                If message.MessageID = messageId Then Return message
            Loop
        End Function

        Private Shared Sub CheckResult(result As RfcResponse)
            Dim code As Integer = result.getResultCode().intValue()
            If code = 0 Then Return
            Dim serverMessage As String = If(result.getErrorMessage()?.stringValue(), "")
            Dim message As String = String.Format("{0} ({1})", Nld.LdapException.resultCodeToString(code), code)
            If serverMessage <> "" Then message &= ": " & serverMessage
            Throw New LdapException(code, message, serverMessage, Nothing)
        End Sub

        Private Shared Function ToSBytes(value As String) As SByte()
            Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(If(value, ""))
            Dim result(bytes.Length - 1) As SByte
            Buffer.BlockCopy(bytes, 0, result, 0, bytes.Length)
            Return result
        End Function
    End Class

    ' A failed connect, bind or search: ErrorCode is the LDAP result code (49 invalid credentials, 32 no such
    ' object, 53 unwilling to perform ...; 81 when the server can't be reached or stops answering),
    ' ServerErrorMessage the server's diagnostic text.
    Public Class LdapException
        Inherits Exception

        Public Sub New(errorCode As Integer, message As String, serverErrorMessage As String, inner As Exception)
            MyBase.New(message, inner)
            Me.ErrorCode = errorCode
            Me.ServerErrorMessage = serverErrorMessage
        End Sub

        Public ReadOnly Property ErrorCode As Integer
        Public ReadOnly Property ServerErrorMessage As String
    End Class

End Namespace
