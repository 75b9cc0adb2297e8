' Base for OData service clients that build JSON requests, send them synchronously through a fresh
' HttpClient and turn the responses into objects or lists. Setup must run before CreateMessage,
' since it sets the base URI that request paths are resolved against; SetProxy takes effect on the
' next send. Every send goes through ExecuteRequest, which signs the request when a shared secret
' is set and raises ODataException for a non-success status. GetResult, GetResults and
' ExecuteNonQuery then log, swallow or rethrow that exception according to
' ExceptionHandlingOptions.
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization

Namespace OData
Public Class ODataServiceClientBase

    Public ReadOnly Property ProxyAddress As String
    Public ReadOnly Property ProxyUsername As String
    Public ReadOnly Property ProxyPassword As String
    Private ReadOnly Property SharedSecret As String
    Public ReadOnly Property AccessKey As String

    Public Property AgentID As Guid

    Public Property BaseServiceUri As Uri
    Private Property SerializerSettings As JsonSerializerSettings

    ''' <summary>
    ''' Protected, so only derived clients can be created.
    ''' </summary>
    Protected Sub New()
    End Sub

    Public Sub Setup(ByVal BaseServiceUrl As String, ByVal LocalPath As String, ByVal AgentID As Guid, ByVal AccessKey As String, ByVal SharedSecret As String)
        ' Appends LocalPath unless it already appears anywhere in the URL, compared
        ' case-insensitively. For example, base /svc/ with path odata/ gives /svc/odata/, while
        ' /svc/OData/ is left unchanged.
        If BaseServiceUrl.ToLower.IndexOf(LocalPath.ToLower) < 0 Then
            BaseServiceUrl &= LocalPath
        End If
        Me.BaseServiceUri = New Uri(BaseServiceUrl)
        Me._AccessKey = AccessKey
        Me._SharedSecret = SharedSecret
        Me.AgentID = AgentID
        Me.SerializerSettings = New JsonSerializerSettings
        ' Default and null values are left out of request bodies, so a property holding 0, False
        ' or Nothing is not sent.
        Me.SerializerSettings.DefaultValueHandling = DefaultValueHandling.Ignore
        Me.SerializerSettings.NullValueHandling = NullValueHandling.Ignore
        Me.SerializerSettings.DateParseHandling = DateParseHandling.DateTimeOffset
        Me.SerializerSettings.DateFormatHandling = DateFormatHandling.IsoDateFormat
        Me.SerializerSettings.DateTimeZoneHandling = DateTimeZoneHandling.RoundtripKind
        ' Enums are written as their names, and Date values go through JsonDateTimeConverter.
        Me.SerializerSettings.Converters.Add(New Newtonsoft.Json.Converters.StringEnumConverter)
        Me.SerializerSettings.Converters.Add(New JsonDateTimeConverter)
    End Sub

    Public Sub LogException(ByVal Message As HttpRequestMessage, ByVal Ex As OData.ODataException)
        Select Case Ex.StatusCode
            ' NoContent and NotFound are not logged; GetResult and GetResults raise NoContent
            ' themselves for empty responses.
            Case HttpStatusCode.NoContent, HttpStatusCode.NotFound
                'No need to log this error.
            Case Else
                Globals.LogException(Message, Ex)
        End Select
    End Sub

    ''' <summary>
    ''' Deserializes the whole body as T. A 204 response is turned into an ODataException so it
    ''' follows the same handling as HTTP errors. LogAndReturnEmpty yields a new T from its
    ''' parameterless constructor, and LogAndReturnNull yields Nothing, which is the default value
    ''' for value types.
    ''' </summary>
    Protected Function GetResult(Of T)(ByVal Message As HttpRequestMessage, ByVal ExceptionHandling As ExceptionHandlingOptions) As T
        Try
            Dim Response As HttpResponseMessage = Me.ExecuteRequest(Message)
            If Response.StatusCode = Net.HttpStatusCode.NoContent Then
                Throw New OData.ODataException(Response)
            End If
            Return JsonConvert.DeserializeObject(Of T)(Response.Content.ReadAsStringAsync.Result)
        Catch ex As OData.ODataException
            Select Case ExceptionHandling
                Case ExceptionHandlingOptions.LogAndReturnEmpty
                    Me.LogException(Message, ex)
                    Return Activator.CreateInstance(Of T)()
                Case ExceptionHandlingOptions.LogAndReturnNull
                    Me.LogException(Message, ex)
                    Return Nothing
                Case Else
                    Throw ex
            End Select
        End Try
    End Function
    ''' <summary>
    ''' Expects an OData collection body and copies its values into the list.
    ''' </summary>
    Protected Function GetResults(Of T)(ByVal Message As HttpRequestMessage, ByVal ExceptionHandling As ExceptionHandlingOptions) As GenericResultsList(Of T)
        Dim Results As New GenericResultsList(Of T)
        Try
            Dim Response As HttpResponseMessage = Me.ExecuteRequest(Message)
            If Response.StatusCode = Net.HttpStatusCode.NoContent Then
                Throw New OData.ODataException(Response)
            End If
            Dim BodyText As String = Response.Content.ReadAsStringAsync.Result
            Dim BodyContents As ODataResultsBody(Of T) = JsonConvert.DeserializeObject(Of ODataResultsBody(Of T))(BodyText)
            ' TotalCount is taken from the body's Count, not from the number of values copied.
            Results.TotalCount = BodyContents.Count
            Results.InsertRange(0, BodyContents.Values)
            Return Results
        Catch ex As OData.ODataException
            Select Case ExceptionHandling
                Case ExceptionHandlingOptions.LogAndReturnEmpty
                    Me.LogException(Message, ex)
                    Return New GenericResultsList(Of T)
                Case ExceptionHandlingOptions.LogAndReturnNull
                    Me.LogException(Message, ex)
                    Return Nothing
                Case Else
                    Throw ex
            End Select
        Catch ex As Exception
            Globals.LogException(ex)
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns the raw successful response. Both log options return Nothing on failure, since there
    ''' is no empty value to give.
    ''' </summary>
    Protected Function ExecuteNonQuery(ByVal Message As HttpRequestMessage, ByVal ExceptionHandling As ExceptionHandlingOptions) As HttpResponseMessage
        Try
            Return ExecuteRequest(Message)
        Catch ex As OData.ODataException
            Select Case ExceptionHandling
                Case ExceptionHandlingOptions.LogAndReturnEmpty, ExceptionHandlingOptions.LogAndReturnNull
                    Me.LogException(Message, ex)
                    Return Nothing
                Case Else
                    Throw ex
            End Select
        End Try
    End Function
    ''' <summary>
    ''' Builds a new handler and client on every call. In VB an unset (Nothing) proxy address
    ''' compares equal to String.Empty, so it takes the parameterless GetWebProxy branch.
    ''' </summary>
    Private Function ExecuteRequest(ByVal Message As HttpRequestMessage) As HttpResponseMessage
        Dim HandlerSettings As New HttpClientHandler
        If Me.ProxyAddress <> String.Empty Then
            HandlerSettings.Proxy = WebProxy.GetWebProxy(Me.ProxyAddress, Me.ProxyUsername, Me.ProxyPassword)
        Else
            HandlerSettings.Proxy = WebProxy.GetWebProxy()
        End If
        HandlerSettings.AllowAutoRedirect = True
        ' Signing happens only when a shared secret is set. The Date header is set before
        ' GenerateSignature reads the message, and the header value is Bearer AccessKey:signature.
        If Me.SharedSecret <> String.Empty Then
            Message.Headers.Date = DateTimeOffset.Now
            Message.Headers.Authorization = New System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", Me.AccessKey & ":" & RequestSigningHelper.GenerateSignature(Message, Me.SharedSecret))
        End If
        Using Client As New HttpClient(HandlerSettings)
            ' Blocks on the asynchronous send; a non-success status becomes an ODataException that
            ' carries the response.
            Dim Response As HttpResponseMessage = Client.SendAsync(Message).Result
            If Response.IsSuccessStatusCode Then
                Return Response
            Else
                Throw New OData.ODataException(Response)
            End If
        End Using
    End Function

    Public Sub SetProxy(ByVal Address As String, ByVal Username As String, ByVal Password As String)
        Me._ProxyAddress = Address
        Me._ProxyUsername = Username
        Me._ProxyPassword = Password
    End Sub
    Protected Function CreateMessage(ByVal Method As HttpMethod, ByVal LocalURI As String) As HttpRequestMessage
        Dim Msg As New HttpRequestMessage(Method, New Uri(Me.BaseServiceUri, LocalURI))
        ' Every request gets the agent version and ID in User-Agent, plus the OData 4.0 header, a
        ' JSON Accept header, and a Prefer header asking the server to return the affected entity.
        Msg.Headers.Add("User-Agent", $"MICAS Agent ({My.Application.Info.Version.ToString}/{Me.AgentID})")
        Msg.Headers.Add("OData-Version", "4.0")
        Msg.Headers.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
        Msg.Headers.Add("Prefer", "return=representation")
        Return Msg
    End Function
    Protected Function CreateMessage(Of T)(ByVal Method As HttpMethod, ByVal LocalURI As String, ByVal Data As T) As HttpRequestMessage
        Dim Msg As HttpRequestMessage = Me.CreateMessage(Method, LocalURI)
        ' When Data is Nothing, no body is attached. Otherwise the data is serialized with the
        ' Setup settings and labelled as JSON with odata.metadata=nometadata.
        If Data IsNot Nothing Then
            Msg.Content = New StringContent(JsonConvert.SerializeObject(Data, Me.SerializerSettings))
            Msg.Content.Headers.ContentType = New MediaTypeHeaderValue("application/json")
            Msg.Content.Headers.ContentType.Parameters.Add(New Headers.NameValueHeaderValue("odata.metadata", "nometadata"))
        End If
        Return Msg
    End Function

    ''' <summary>
    ''' Controls what GetResult, GetResults and ExecuteNonQuery do with an ODataException: rethrow
    ''' it, log it and return Nothing, or log it and return an empty result.
    ''' </summary>
    Public Enum ExceptionHandlingOptions
        [Throw]
        LogAndReturnNull
        LogAndReturnEmpty
    End Enum

End Class
End Namespace
