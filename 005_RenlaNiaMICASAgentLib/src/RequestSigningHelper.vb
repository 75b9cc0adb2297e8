Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Many RenlaNia Web Services provide a signature which may be used to verify that the calling application is what
''' it purports to be. A request is signed from its method, host, path and a selected set of its Headers
''' (RequestSigningHelper.GenerateSignature).
''' </summary>
Public Class RequestSigningHelper

#Region "constants"

    ''' <summary>
    ''' The header name to use for submitting the signature
    ''' </summary>
    Public Const SIGNATURE_HEADER As String = "Authorization"

    Private Const SIGNATURE_KEY As String = "Access-Key"
    Private Const EXPIRES_HEADER As String = "expires"

#End Region

#Region "Log helpers"

    Protected Shared Sub LogWarning(ByVal Message As String)

    End Sub

#End Region

    ''' <summary>
    ''' Generate a signed value which may be used to validate that the calling application is what it purports to be.
    ''' The signature is the Base64 encoding of a keyed hash of the combined string of the request method, host, path
    ''' and selected headers.
    ''' </summary>
    ''' <param name="objRequest">A Http Request that needs signing.</param>
    ''' <param name="strSecret">The shared secret value (as found in OwnerAccessKey table)</param>
    ''' <returns>A signed value.</returns>
    Public Shared Function GenerateSignature(objRequest As HttpRequestMessage, strSecret As String) As String
        ' Steps:
        ' - get all the headers, sorted by key
        ' - add each value to a holding string
        ' - create a hash
        ' - return the hash as base64

        Dim objKeyValues As New SortedDictionary(Of String, String)(StringComparer.Ordinal)
        Dim strCanonicalCustomHeader As String = ""
        Dim strHeaderValue As String
        Dim strHostName As String = ""
        Dim strCanonicalMessage As String
        Dim blnHostHeaderExists As Boolean = False
        Dim strResourcePath As String

        If strSecret = String.Empty Then
            LogWarning("Invalid request signature [access key invalid]")
            Return ""
        End If

        ' get the headers, ordered by a sort on the key
        For Each objHeaderValue As KeyValuePair(Of String, IEnumerable(Of String)) In objRequest.Headers
            If objHeaderValue.Key.ToLower() = "host" Then
                ' make a note that a host header was specified in the signed request
                blnHostHeaderExists = True
            End If

            If objHeaderValue.Value.Count > 0 Then
                objKeyValues.Add(objHeaderValue.Key, ConcatenateHeaderValues(objHeaderValue.Value))
            End If
        Next

        ' loop through all headers (in ascending order)
        For Each strHeader As String In objKeyValues.Keys
            ' Get header and value
            Dim strHeaderName As String = strHeader
            strHeaderValue = objKeyValues(strHeader)
            Select Case strHeaderName.ToLower()
                Case EXPIRES_HEADER, "date"
                    ' NOTE: the expires value must always be UTC (GMT) time               
                    strCanonicalCustomHeader &= PercentEncode(strHeaderValue, True)

                    ' if no host was specified yet, use the hostname from the request url
                    If blnHostHeaderExists = False Then
                        ' use hostname (domain name) from the requested URL
                        strHeaderValue = objRequest.RequestUri.Host
                        If strHeaderValue.IndexOf(":"c) >= 0 Then strHeaderValue = strHeaderValue.Substring(0, strHeaderValue.IndexOf(":"c))
                        strCanonicalCustomHeader &= PercentEncode(strHeaderValue, True)
                        blnHostHeaderExists = True
                    End If

                Case "soapaction", "user-agent"
                    ' add the urlencoded header value
                    strCanonicalCustomHeader &= PercentEncode(strHeaderValue, True)

                Case "host"
                    ' add host header
                    If strHeaderValue.IndexOf(":"c) >= 0 Then strHeaderValue = strHeaderValue.Substring(0, strHeaderValue.IndexOf(":"c))
                    strHostName = strHeaderValue
                    strCanonicalCustomHeader &= PercentEncode(strHeaderValue, True)
            End Select
        Next

        ' get the path from the request URI 
        strResourcePath = objRequest.RequestUri.LocalPath

        ' build the canonical message
        strCanonicalMessage = objRequest.Method.ToString().ToUpper() & vbLf &
                              If(Not String.IsNullOrEmpty(strHostName), strHostName.ToLower(), objRequest.RequestUri.Host.ToLower()) & vbLf &
                              strResourcePath & vbLf &
                              strCanonicalCustomHeader

        Return RequestSigningHelper.HmacSha256Hash(strCanonicalMessage, strSecret)
    End Function

    ''' <summary>
    ''' Concatenate one or more strings, separated by a space,
    ''' </summary>
    Private Shared Function ConcatenateHeaderValues(Values As IEnumerable(Of String)) As String
        Dim strValue As String = ""

        For Each strEachValue As String In Values
            If Not String.IsNullOrEmpty(strValue) Then
                strValue = strValue & " "
            End If

            strValue = strValue & strEachValue
        Next

        Return strValue
    End Function

    ''' <summary>
    ''' Generate a signed value which may be used to validate that the calling application is what it purports to be.
    ''' The signature is the Base64 encoding of a keyed hash of the combined string of the request method, host, path
    ''' and selected headers.
    ''' </summary>
    ''' <param name="objRequest">A WebRequest that needs signing.</param>
    ''' <param name="strSecret">A secret value shared between the requesting party and validating party.</param>
    ''' <returns>A signed value.</returns>
    Public Shared Function GenerateSignature(ByVal objRequest As System.Net.WebRequest, ByVal strSecret As String) As String
        Dim strResourcePath As String
        Dim strHeaderNames() As String
        Dim strCanonicalCustomHeader As String = ""
        Dim strCanonicalMessage As String
        Dim strHeaderName As String
        Dim strHeaderValue As String
        Dim blnHostHeaderExists As Boolean = False

        If strSecret = String.Empty Then
            LogWarning("Invalid request signature [access key invalid]")
            Return ""
        End If

        ' sort the headers in ascending ASCIIBetical order - loop through all header names
        strHeaderNames = objRequest.Headers.AllKeys
        For Each strHeader As String In strHeaderNames
            If strHeader.ToLower() = "host" Then
                ' make a note that a host header was specified in the signed request
                blnHostHeaderExists = True
                Exit For
            End If
        Next

        Array.Sort(strHeaderNames, StringComparer.Ordinal)

        For Each strHeader As String In strHeaderNames
            ' Get header and value
            strHeaderName = strHeader
            strHeaderValue = objRequest.Headers(strHeader)
            Select Case strHeaderName.ToLower()
                Case EXPIRES_HEADER
                    ' NOTE: the expires value must always be UTC (GMT) time               
                    strCanonicalCustomHeader &= PercentEncode(strHeaderValue, True)

                    ' if no host was specified yet, use the hostname from the request url
                    If blnHostHeaderExists = False Then
                        ' use hostname (domain name) from the requested URL
                        strCanonicalCustomHeader &= PercentEncode(objRequest.RequestUri.Host, True)
                    End If
                Case "host", "soapaction", "user-agent"
                    ' add the urlencoded header value
                    strCanonicalCustomHeader &= PercentEncode(strHeaderValue, True)
            End Select
        Next

        ' get the path from the request URI 
        strResourcePath = objRequest.RequestUri.LocalPath

        ' build the canonical message
        strCanonicalMessage = objRequest.Method & vbLf &
                              objRequest.RequestUri.Host.ToLower() & vbLf &
                              strResourcePath & vbLf &
                              strCanonicalCustomHeader

        Return RequestSigningHelper.HmacSha256Hash(strCanonicalMessage, strSecret)
    End Function

    ''' <summary>
    ''' Encode a string into a canonical format based on rules defined by the siging algorithm.
    ''' </summary>
    ''' <param name="strParameter">The string to encode</param>
    ''' <param name="UseAmazonRules">Apply Amazon rules (e.g. uppercase characters and replace a ' ' with %20 
    ''' instead of +)</param>
    ''' <returns>An encoded string.</returns>
    Public Shared Function PercentEncode(ByVal strParameter As String, ByVal UseAmazonRules As Boolean) As String
        Dim arrValues() As Char
        Dim strResult As String

        strResult = ""

        arrValues = strParameter.ToCharArray()

        For intIndex As Integer = 0 To arrValues.Length - 1
            If Char.IsLetterOrDigit(arrValues(intIndex)) OrElse arrValues(intIndex) = "-" OrElse arrValues(intIndex) = "_" OrElse
                arrValues(intIndex) = "." OrElse arrValues(intIndex) = "~" Then
                strResult &= arrValues(intIndex)
            ElseIf arrValues(intIndex) = " " Then
                If UseAmazonRules Then
                    strResult &= "%20"
                Else
                    strResult &= "+"
                End If
            Else

                ' URLEncode just those chars in the string that require it.
                strResult &= "%" & Right("00" & Hex(Asc(arrValues(intIndex))).ToUpper, 2)
            End If
        Next

        Return strResult
    End Function

    ''' <summary>
    ''' Pass in 'canonical message' (request &amp; values to sign), secret, return a base64 encoded HMACSHA256 hash.
    ''' </summary>
    Private Shared Function HmacSha256Hash(ByVal Value As String, ByVal Secret As String) As String
        Dim binBody() As Byte = Encoding.UTF8.GetBytes(Value)
        Using hmac As New HMACSHA256(Encoding.ASCII.GetBytes(Secret))
            Return System.Convert.ToBase64String(hmac.ComputeHash(binBody, 0, binBody.Length))
        End Using
    End Function

End Class
