Namespace Protocols.Http
''' <summary>
''' A request of the standalone HTTP server, parsed from its text: the request line and the
''' headers before the blank line.
''' </summary>
Public Class HttpRequest
    Public Property HttpMethod As String
    Public Property RawUrl As String
    Public ReadOnly Property Headers As New RequestParameterCollection

    ''' <summary>
    ''' The URL's path, without its query.
    ''' </summary>
    Public ReadOnly Property Path As String
        Get
            If RawUrl Is Nothing Then Return ""
            Return If(RawUrl.IndexOf("?"c) >= 0, RawUrl.Substring(0, RawUrl.IndexOf("?"c)), RawUrl)
        End Get
    End Property

    Public Sub Parse(RequestBody As String)
        Dim intEnd As Integer = RequestBody.IndexOf(vbCrLf & vbCrLf)
        Dim strHead As String = If(intEnd >= 0, RequestBody.Substring(0, intEnd), RequestBody)

        Dim arrLines() As String = strHead.Split({vbCrLf}, StringSplitOptions.None)
        For intLine As Integer = 1 To arrLines.Length - 1
            Dim intColon As Integer = arrLines(intLine).IndexOf(":"c)
            If intColon > 0 Then Headers.Add(arrLines(intLine).Substring(0, intColon).Trim(), arrLines(intLine).Substring(intColon + 1).Trim())
        Next

    End Sub
End Class
End Namespace
