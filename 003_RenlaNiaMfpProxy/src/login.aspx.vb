Imports System.Web.Security
Imports RenlaNia.MICASAgent.Lib
Imports RenlaNia.MICASAgent.Lib.Data

''' <summary>
''' Signs a user of the Users table in with the password hashed as Models.User hashes it. A user
''' who must change the password (the library's ResetPasswordException) sets a new one first.
''' </summary>
Public Class Login
    Inherits PageBase

    Protected WithEvents form1 As HtmlForm
    Protected WithEvents pnlLogin As Panel
    Protected WithEvents txtUsername As TextBox
    Protected WithEvents txtPassword As TextBox
    Protected WithEvents cmdLogin As Button
    Protected WithEvents pnlChangePassword As Panel
    Protected WithEvents txtNewPassword As TextBox
    Protected WithEvents txtConfirmPassword As TextBox
    Protected WithEvents cmdChangePassword As Button
    Protected WithEvents lblMessage As Label

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Only on the first request, and only for a user already signed in: the permission check
        ' sends a user who must change the password here with changepassword=1.
        If Not IsPostBack AndAlso Request("changepassword") = "1" AndAlso User.Identity.IsAuthenticated Then
            ' The name is kept in ViewState because the change-password postback does not carry
            ' the user's identity otherwise.
            ViewState("Username") = User.Identity.Name
            ShowChangePassword()
        End If
    End Sub

    Private Sub cmdLogin_Click(sender As Object, e As EventArgs) Handles cmdLogin.Click
        Using objProvider As New SqlCeProvider
            Dim objUser As Models.User = objProvider.GetUser(txtUsername.Text)
            ' An unknown user, a user with no stored password and a wrong password all get the
            ' same message; an empty hash never matches, so such a user cannot sign in.
            If objUser Is Nothing OrElse objUser.PasswordHash = "" OrElse objUser.PasswordHash <> Models.User.HashString(txtPassword.Text) Then
                lblMessage.Text = Localize("Error.InvalidLogin", "The user name or password is incorrect.")
                Return
            End If
            ' The login date is recorded before the reset check, so it is updated even for a user
            ' who must first change the password.
            objProvider.UpdateUserLoginDate(objUser.Username)
            Try
                ' The permission result is discarded: the call is made only to learn whether the
                ' library raises ResetPasswordException for this user.
                objProvider.GetUserPermission(objUser.Username, "login.aspx")
            Catch ex As ResetPasswordException
                ViewState("Username") = objUser.Username
                ShowChangePassword()
                Return
            End Try
            ' Issues a session-only authentication cookie and redirects to the ReturnUrl or the
            ' default page.
            FormsAuthentication.RedirectFromLoginPage(objUser.Username, False)
        End Using
    End Sub

    Private Sub cmdChangePassword_Click(sender As Object, e As EventArgs) Handles cmdChangePassword.Click
        ' An empty password or a confirmation that differs stops here before the database is
        ' touched.
        If txtNewPassword.Text = "" OrElse txtNewPassword.Text <> txtConfirmPassword.Text Then
            lblMessage.Text = Localize("Error.PasswordMismatch", "The new passwords are empty or don't match.")
            Return
        End If
        Using objProvider As New SqlCeProvider
            ' The user is the one stored in ViewState by Page_Load or by the login click, never
            ' the text boxes.
            Dim objUser As Models.User = objProvider.GetUser(CStr(ViewState("Username")))
            objUser.SetPassword(txtNewPassword.Text)
            objProvider.SaveUser(objUser, True)
            FormsAuthentication.RedirectFromLoginPage(objUser.Username, False)
        End Using
    End Sub

    Private Sub ShowChangePassword()
        ' Swaps the login panel for the password form; the user name stays in ViewState for the
        ' next postback.
        pnlLogin.Visible = False
        pnlChangePassword.Visible = True
        lblMessage.Text = Localize("Message.ChangePassword", "Choose a new password.")
    End Sub
End Class
