' Lets full-control users edit the web proxy settings. On first load it reads the stored settings,
' decrypts the username and fills the password box with a fixed placeholder rather than the real
' password. On save it compares the password box with that same placeholder: if it is unchanged,
' the stored password is decrypted and saved again; otherwise the typed password is used.
' Unchecking the proxy box clears all three values. Both placeholder literals must stay identical.
Imports System.Web.UI.WebControls
Imports RenlaNia.MICASAgent.Lib
Imports RenlaNia.MICASAgent.Lib.Data

Imports System.Web.UI
Public Class Settings
    Inherits PageBase

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Ensure user is logged in with appropriate permission
        CheckPermission(AuthorizationRolePermission.PermissionTypes.FullControl)

        LocalizePage()

        ' Loading only on the first request stops stored values from overwriting what the user
        ' typed before a postback.
        If Not IsPostBack Then
            LoadSettings()
        End If
    End Sub

    Public Sub LocalizePage()
        Localize(lblSystemSettingsHeading)
        Localize(lblWebProxy)
        Localize(ctlWebProxyLegend)
        Localize(lblWebProxyAddress)
        Localize(lblWebProxyUsername)
        Localize(lblWebProxyPassword)
        Localize(lnkSaveWebProxy)
    End Sub

    Private Sub chkUseWebProxy_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkUseWebProxy.CheckedChanged
        pnlWebProxy.Visible = chkUseWebProxy.Checked
    End Sub

    Private Sub lnkSaveWebProxy_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSaveWebProxy.Click
        SaveSettings()
    End Sub

    Public Sub LoadSettings()
        ' Get the MfpHelperSettings object from the database
        Dim oSettings As MfpHelperSettings = New SqlCeProvider().GetMfpHelperSettings
        If oSettings IsNot Nothing Then
            ' An empty stored address means no proxy is configured.
            If oSettings.WebProxyAddress = String.Empty Then
                chkUseWebProxy.Checked = False
            Else
                ' Display the settings on the page
                chkUseWebProxy.Checked = True
                txtWebProxyAddress.Text = oSettings.WebProxyAddress
                txtWebProxyUsername.Text = Security.Decrypt(oSettings.WebProxyUsername, oSettings.DealershipID, oSettings.MFPHelperID)

                ' The real password is never sent to the browser; SaveSettings uses this marker to
                ' tell that the password was left untouched.
                txtWebProxyPassword.Text = "!!NotEdited1234567890123456789##"

                ' Ensure that Attributes' value is preserved in the ViewState
                txtWebProxyPassword.Attributes.Item("value") = txtWebProxyPassword.Text

                pnlWebProxy.Visible = True
            End If
        End If
    End Sub

    Public Sub SaveSettings()
        ' Get the MfpHelperSettings object from the database
        Dim oSettings As MfpHelperSettings = New SqlCeProvider().GetMfpHelperSettings()
        ' Update the settings
        If chkUseWebProxy.Checked Then
            ' If no stored settings exist, even the unchanged placeholder goes through the Else
            ' branch and is saved as the password.
            If txtWebProxyPassword.Text = "!!NotEdited1234567890123456789##" AndAlso oSettings IsNot Nothing Then
                WebProxy.UpdateWebProxySettings(txtWebProxyAddress.Text, txtWebProxyUsername.Text,
                                                Security.Decrypt(oSettings.WebProxyPassword, oSettings.DealershipID, oSettings.MFPHelperID))
            Else
                WebProxy.UpdateWebProxySettings(txtWebProxyAddress.Text, txtWebProxyUsername.Text, txtWebProxyPassword.Text)
            End If
        Else
            ' Saving empty strings makes the next LoadSettings take the empty-address branch.
            WebProxy.UpdateWebProxySettings("", "", "")
        End If
    End Sub
End Class
