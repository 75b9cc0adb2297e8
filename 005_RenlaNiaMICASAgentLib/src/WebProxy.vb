' Builds or applies an HTTP proxy from stored helper settings or from explicit arguments. The
' parameterless overloads read the settings through SqlCeProvider and decrypt the stored username
' and password with two IDs from the same record. UpdateWebProxySettings stores new values
' encrypted with those same IDs, so the read and write paths must stay in step.
Imports RenlaNia.MICASAgent.Lib.Data

Public Class WebProxy
    ''' <summary>
    ''' This returns Nothing when no proxy address is stored, so callers must handle a Nothing
    ''' result.
    ''' </summary>
    Public Shared Function GetWebProxy() As System.Net.WebProxy
        Dim objMfpHelperSettings As MfpHelperSettings
        With New SqlCeProvider
            objMfpHelperSettings = .GetMfpHelperSettings
        End With

        ' In VB, a Nothing string compares equal to String.Empty, so a Nothing address also counts
        ' as no proxy.
        If objMfpHelperSettings.WebProxyAddress <> String.Empty Then
            Return GetWebProxy(objMfpHelperSettings.WebProxyAddress,
                               Security.Decrypt(objMfpHelperSettings.WebProxyUsername, objMfpHelperSettings.DealershipID, objMfpHelperSettings.MFPHelperID),
                               Security.Decrypt(objMfpHelperSettings.WebProxyPassword, objMfpHelperSettings.DealershipID, objMfpHelperSettings.MFPHelperID))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' An address that is not a valid URI makes the System.Net.WebProxy constructor throw
    ''' UriFormatException. No check happens here.
    ''' </summary>
    Public Shared Function GetWebProxy(ByVal WebProxyAddress As String,
                                       ByVal WebProxyUsername As String,
                                       ByVal WebProxyPassword As String) As System.Net.WebProxy
        If WebProxyAddress <> String.Empty Then
            Dim newWebProxy As System.Net.WebProxy = New System.Net.WebProxy(WebProxyAddress)
            ' Credentials are attached only when a username exists. The password may be empty, and
            ' with an empty username it is ignored.
            If WebProxyUsername <> String.Empty Then
                newWebProxy.Credentials = New System.Net.NetworkCredential(WebProxyUsername, WebProxyPassword)
            End If
            Return newWebProxy
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' This mirrors the function overload but applies the proxy to the given request. It does
    ''' nothing when no address is stored.
    ''' </summary>
    Public Shared Sub GetWebProxy(ByVal request As System.Net.WebRequest)
        Dim objMfpHelperSettings As MfpHelperSettings
        With New SqlCeProvider
            objMfpHelperSettings = .GetMfpHelperSettings
        End With

        If objMfpHelperSettings.WebProxyAddress <> String.Empty Then
            GetWebProxy(request, objMfpHelperSettings.WebProxyAddress,
                        Security.Decrypt(objMfpHelperSettings.WebProxyUsername, objMfpHelperSettings.DealershipID, objMfpHelperSettings.MFPHelperID),
                        Security.Decrypt(objMfpHelperSettings.WebProxyPassword, objMfpHelperSettings.DealershipID, objMfpHelperSettings.MFPHelperID))
        End If
    End Sub

    ''' <summary>
    ''' When the address is empty, request.Proxy keeps whatever it already had. Unlike the function
    ''' overload, nothing is cleared or returned.
    ''' </summary>
    Public Shared Sub GetWebProxy(ByVal request As System.Net.WebRequest, ByVal WebProxyAddress As String, ByVal WebProxyUsername As String, ByVal WebProxyPassword As String)
        If WebProxyAddress <> String.Empty Then
            Dim newWebProxy As System.Net.WebProxy = New System.Net.WebProxy(WebProxyAddress)
            If WebProxyUsername <> String.Empty Then
                newWebProxy.Credentials = New System.Net.NetworkCredential(WebProxyUsername, WebProxyPassword)
            End If
            request.Proxy = newWebProxy
        End If
    End Sub

    ''' <summary>
    ''' The settings are read first only to obtain the two IDs used for encryption. The address
    ''' itself is stored as given.
    ''' </summary>
    Public Shared Sub UpdateWebProxySettings(ByVal WebProxyAddress As String, ByVal WebProxyUsername As String, ByVal WebProxyPassword As String)
        Dim objMfpHelperSettings As MfpHelperSettings
        With New SqlCeProvider
            objMfpHelperSettings = .GetMfpHelperSettings
            ' Both the username and the password go through Security.Encrypt with the same IDs
            ' that the GetWebProxy overloads pass to Security.Decrypt.
            .UpdateWebProxySettings(WebProxyAddress,
                                    Security.Encrypt(WebProxyUsername, objMfpHelperSettings.DealershipID, objMfpHelperSettings.MFPHelperID),
                                    Security.Encrypt(WebProxyPassword, objMfpHelperSettings.DealershipID, objMfpHelperSettings.MFPHelperID))
        End With
    End Sub
End Class
