''' <summary>
''' Page that localizes its controls on each load and, on link click, runs a Jumpcloud query,
''' showing the result count or the exception text.
''' </summary>
Public Class Troubleshooting
    Inherits PageBase

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Boolean.Parse throws on any config value other than True or False, which fails the page
        ' load.
        Me.ctlTestJumpcloud.Visible = Boolean.Parse(OsaEventManager.GetConfigItem(OsaEventManager.ConfigItems.USE_JUMPCLOUD_ATTRIBUTE))
        LocalizePage()
    End Sub

    Public Sub LocalizePage()
        Me.Localize(Me.lblTroubleshootingHeading)
        Me.Localize(Me.ctlFunctionsLegend)
        Me.Localize(Me.lnkSNMPWalk)
        Me.Localize(Me.lnkTestJumpcloud)
    End Sub

    Public Sub TestJumpcloud()
        Try

            Dim result As OsaEventManager.JumpcloudResult = OsaEventManager.GetJumpcloudResult(Nothing)

            ' A Nothing result is still reported as success, with no results.
            If (result IsNot Nothing) Then
                lblMessage.Text = "Jumpcloud: OK: " & result.results.Count.ToString & " results."
            Else
                Me.lblMessage.Text = "Jumpcloud: OK:  No results."
            End If
        Catch ex As Exception
            lblMessage.Text = "Exception: " & ex.ToString
        End Try
    End Sub

    Private Sub lnkTestJumpcloud_Click(sender As Object, e As EventArgs) Handles lnkTestJumpcloud.Click
        TestJumpcloud()
    End Sub
End Class
