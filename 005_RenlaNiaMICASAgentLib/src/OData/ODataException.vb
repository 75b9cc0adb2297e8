' Turns a failed or empty HTTP response into an exception whose base message is the reason phrase.
' When the body is JSON, it is parsed for an OData error object, and that object's message is
' appended. StatusCode and StatusMessage read straight from the stored response.
Imports System.Net.Http
Imports Newtonsoft.Json

Namespace OData
Public Class ODataException
    Inherits ApplicationException

    Private Property ResponseMessage As HttpResponseMessage
    Private Property ErrorDetails As ODataErrorDetails

    Public Sub New(ByVal ResponseMessage As HttpResponseMessage)
        MyBase.New(ResponseMessage.ReasonPhrase)
        Me.ErrorDetails = Nothing
        Me.ResponseMessage = ResponseMessage
        If Me.ResponseMessage IsNot Nothing AndAlso
            Me.ResponseMessage.Content IsNot Nothing AndAlso
            Me.ResponseMessage.Content.Headers IsNot Nothing AndAlso
            Me.ResponseMessage.Content.Headers.ContentType IsNot Nothing AndAlso
            Me.ResponseMessage.Content.Headers.ContentType.MediaType = "application/json" Then
            ' Blocks on the asynchronous body read.
            Dim ErrorResults As ODataError = JsonConvert.DeserializeObject(Of ODataError)(Me.ResponseMessage.Content.ReadAsStringAsync().Result)
            If ErrorResults IsNot Nothing Then Me.ErrorDetails = ErrorResults.Error
        End If
    End Sub

    Public ReadOnly Property StatusCode As System.Net.HttpStatusCode
        Get
            Return Me.ResponseMessage.StatusCode
        End Get
    End Property
    Public ReadOnly Property StatusMessage As String
        Get
            Return Me.ResponseMessage.ReasonPhrase
        End Get
    End Property

    Public Overrides ReadOnly Property Message As String
        Get
            If Me.ErrorDetails Is Nothing Then
                Return MyBase.Message
            Else
                ' For example, reason phrase Bad Request and error message Invalid key give "Bad
                ' Request: Invalid key".
                Return MyBase.Message & ": " & Me.ErrorDetails.Message
            End If
        End Get
    End Property

    ''' <summary>
    ''' Shape of the JSON error body: an object whose error property holds a code and a message.
    ''' </summary>
    Public Class ODataError
        <JsonProperty("error")>
        Public Property [Error] As ODataErrorDetails
    End Class

    Public Class ODataErrorDetails
        <JsonProperty("code")>
        Public Property Code As String
        <JsonProperty("message")>
        Public Property Message As String
    End Class


End Class
End Namespace
