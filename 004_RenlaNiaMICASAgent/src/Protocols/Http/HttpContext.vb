Namespace Protocols.Http
''' <summary>
''' One request of the standalone HTTP server and the response that answers it.
''' </summary>
Public Class HttpContext
    Public ReadOnly Property Request As HttpRequest
    Public ReadOnly Property Response As HttpResponse
    Public Sub New(Request As HttpRequest, Response As HttpResponse)
        Me.Request = Request
        Me.Response = Response
    End Sub
End Class
End Namespace
