Public Class AutoUpgradeConfig
    Inherits System.Web.UI.UserControl

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Only on first load, so a postback keeps the user's checkbox choice until it is applied.
        If Not IsPostBack Then
            LoadData()
        End If
    End Sub

    'bind data to form
    Public Sub LoadData()
        Dim objProvider As New MICASAgent.Lib.Data.SqlCeProvider
        Dim objSetting As MICASAgent.Lib.Data.AutomaticUpdateSettings = objProvider.GetAutomaticUpdateSettings()
        If Not objSetting Is Nothing Then

            ' Missing or unconfigured settings default to enabled.
            If objSetting.IsConfigured Then

                'real settings exist in the database - load them in the form
                chkAutomaticUpdateEnabled.Checked = objSetting.IsEnabled

            Else

                'settings do not exist
                chkAutomaticUpdateEnabled.Checked = True

            End If

        Else

            'settings do not exist
            chkAutomaticUpdateEnabled.Checked = True

        End If
        objProvider = Nothing
    End Sub

    'save button clicked
    Private Sub lnkApplySettings_Click(sender As Object, e As EventArgs) Handles lnkApplySettings.Click
        Dim objProvider As New MICASAgent.Lib.Data.SqlCeProvider
        objProvider.SaveAutomaticUpdateSetting(chkAutomaticUpdateEnabled.Checked)
        ' Hides the control once the setting is saved.
        Me.Visible = False
        objProvider = Nothing
    End Sub
End Class
