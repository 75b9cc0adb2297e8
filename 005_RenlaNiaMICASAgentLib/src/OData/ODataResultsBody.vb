Imports Newtonsoft.Json

Namespace OData
''' <summary>
''' Deserialization target for an OData JSON response; T is the element type of the "value" array.
''' </summary>
Friend Class ODataResultsBody(Of T)

    <JsonProperty("@odata.context")>
    Public Property Context As String

    <JsonProperty("@odata.count")>
    Public Property Count As Integer

    <JsonProperty("value")>
    Public Property Values As IEnumerable(Of T)

End Class
End Namespace
