' Cloud stand-in (a stand-in for the vendor's cloud services, answering from memory): one HTTP
' exchange as the handlers see it: the unescaped path, the query options, the body, and the ways to
' answer. HttpError is thrown by a handler to answer with an error status.

Public Class HttpError
    Inherits Exception
    Public ReadOnly Status As Integer
    Public ReadOnly Code As String
    Public Sub New(Status As Integer, Code As String, Message As String)
        MyBase.New(Message)
        Me.Status = Status
        Me.Code = Code
    End Sub
End Class

Public Class Exchange
    Public ReadOnly Context As HttpListenerContext
    Public ReadOnly Method As String
    ''' <summary>The request path, percent-decoded once.</summary>
    Public ReadOnly Path As String
    ''' <summary>Query options, decoded, by name (case-insensitive; "$filter", "$skip", "id" ...).</summary>
    Public ReadOnly Query As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Status As Integer
    Private mBody As Byte()

    Public Sub New(Context As HttpListenerContext)
        Me.Context = Context
        Method = Context.Request.HttpMethod.ToUpperInvariant()
        Dim raw As String = Context.Request.RawUrl
        If raw.StartsWith("http", StringComparison.OrdinalIgnoreCase) Then raw = New Uri(raw).PathAndQuery
        Dim q As Integer = raw.IndexOf("?"c)
        Path = Uri.UnescapeDataString(If(q < 0, raw, raw.Substring(0, q)))
        If q >= 0 Then
            For Each pair As String In raw.Substring(q + 1).Split("&"c)
                If pair = "" Then Continue For
                Dim eq As Integer = pair.IndexOf("="c)
                Dim name As String = Uri.UnescapeDataString(If(eq < 0, pair, pair.Substring(0, eq)).Replace("+", " "))
                Query(name) = If(eq < 0, "", Uri.UnescapeDataString(pair.Substring(eq + 1).Replace("+", " ")))
            Next
        End If
    End Sub

    Public Function Header(Name As String) As String
        Return Context.Request.Headers(Name)
    End Function

    ''' <summary>The address the caller used for this server, e.g. http://127.0.0.1:8099 (no slash).</summary>
    Public ReadOnly Property BaseUrl As String
        Get
            Dim host As String = Header("Host")
            If String.IsNullOrEmpty(host) Then host = Context.Request.LocalEndPoint.ToString()
            Return "http://" & host
        End Get
    End Property

    Public ReadOnly Property RemoteAddress As String
        Get
            Return Context.Request.RemoteEndPoint.Address.ToString()
        End Get
    End Property

    Public Function BodyBytes() As Byte()
        If mBody Is Nothing Then
            Using ms As New MemoryStream()
                Context.Request.InputStream.CopyTo(ms)
                mBody = ms.ToArray()
            End Using
        End If
        Return mBody
    End Function

    Public Function BodyText() As String
        Return Encoding.UTF8.GetString(BodyBytes())
    End Function

    ''' <summary>The body as a JSON object; 400 when it is missing or is not one.</summary>
    Public Function BodyJson() As JObject
        Try
            Dim o As JObject = TryCast(JToken.Parse(BodyText()), JObject)
            If o IsNot Nothing Then Return o
        Catch ex As Newtonsoft.Json.JsonException
        End Try
        Throw New HttpError(400, "BadRequest", "The request body is not a JSON object.")
    End Function

    Public Sub Send(Status As Integer, ContentType As String, Body As Byte())
        Me.Status = Status
        With Context.Response
            .StatusCode = Status
            If ContentType IsNot Nothing Then .ContentType = ContentType
            .ContentLength64 = Body.Length
            If Body.Length > 0 Then .OutputStream.Write(Body, 0, Body.Length)
            .OutputStream.Close()
        End With
    End Sub

    Public Sub SendJson(Status As Integer, Value As JToken)
        Send(Status, "application/json; odata.metadata=minimal; charset=utf-8", Encoding.UTF8.GetBytes(Value.ToString(Newtonsoft.Json.Formatting.None)))
    End Sub

    Public Sub SendText(Status As Integer, Text As String)
        Send(Status, "text/plain; charset=utf-8", Encoding.UTF8.GetBytes(Text))
    End Sub

    Public Sub SendEmpty(Status As Integer)
        Send(Status, Nothing, New Byte() {})
    End Sub

    ''' <summary>Streams a file, with its name in Content-Disposition.</summary>
    Public Sub SendFile(FilePath As String, FileName As String, ContentType As String)
        Me.Status = 200
        With Context.Response
            .StatusCode = 200
            .ContentType = ContentType
            .AddHeader("Content-Disposition", "attachment; filename=""" & FileName & """")
            Using f As FileStream = File.OpenRead(FilePath)
                .ContentLength64 = f.Length
                f.CopyTo(.OutputStream)
            End Using
            .OutputStream.Close()
        End With
    End Sub
End Class
