Imports RenlaNia.MICASAgent.Lib
Imports RenlaNia.MICASAgent.Lib.Data

''' <summary>
''' Registers the agent with the cloud service by a customer's registration key, stores the
''' customer, agent and dealership in the settings row and hands over to /completeregister.aspx,
''' where the agent starts the workers that need registration.
''' </summary>
Public Class Register
    Inherits PageBase

    Protected WithEvents form1 As HtmlForm
    Protected WithEvents txtRegistrationKey As TextBox
    Protected WithEvents cmdRegister As Button
    Protected WithEvents lblMessage As Label

    Private Sub cmdRegister_Click(sender As Object, e As EventArgs) Handles cmdRegister.Click
        ' Surrounding spaces are dropped; an empty key skips the cloud call and is reported as
        ' unknown.
        Dim strKey As String = txtRegistrationKey.Text.Trim()
        Dim objProxy As New Proxy.AgentServices
        ' The cloud returns Nothing for a key it does not know.
        Dim objCustomer As Models.Customer = If(strKey = "", Nothing, objProxy.GetCustomerByRegistrationKey(strKey))
        If objCustomer Is Nothing Then
            lblMessage.Text = Localize("Error.UnknownKey", "The registration key is not known.")
            Return
        End If

        ' The agent record describes this host as the browser reached it: the request's host and
        ' port, the machine name and this assembly's version.
        Dim objAgent As New Models.Agent With {.Customer = objCustomer, .RegistrationKey = strKey, .LANIPAddress = Request.Url.Host, .LocalPort = Request.Url.Port,
                                                .HostName = Environment.MachineName, .ApplicationVersion = GetType(Register).Assembly.GetName().Version.ToString(), .Description = ""}
        ' The cloud's answer replaces the local object, so its ID and dealership are the ones the
        ' service assigned; Nothing means registration failed and nothing is saved.
        objAgent = objProxy.RegisterAgent(objAgent)
        If objAgent Is Nothing Then
            lblMessage.Text = Localize("Error.RegisterFailed", "The agent could not be registered.")
            Return
        End If

        ' Settings change only after a successful registration, so a failed attempt leaves the
        ' agent's stored identity as it was.
        Using objProvider As New SqlCeProvider
            Dim objSettings As MfpHelperSettings = objProvider.GetMfpHelperSettings()
            objSettings.MFPHelperID = objAgent.ID
            objSettings.CustomerID = objCustomer.ID
            ' Dealership fields are written only when the cloud returns a dealership; otherwise
            ' their previous values stay.
            If objAgent.Dealership IsNot Nothing Then
                objSettings.DealershipID = objAgent.Dealership.ID
                objSettings.DealershipName = objAgent.Dealership.Name
                objSettings.DealershipImageUrl = objAgent.Dealership.ImageUrl
                objSettings.DealershipWebsiteURL = objAgent.Dealership.WebsiteURL
                objSettings.DealershipEmail = objAgent.Dealership.Email
                objSettings.AgentAllowAutomaticRegistration = objAgent.Dealership.AgentAllowAutomaticRegistration
            End If
            objProvider.SaveMfpHelperSettings(objSettings)
        End Using
        ' Hands over only after the settings are saved, so the next page finds the new agent ID.
        Response.Redirect("completeregister.aspx")
    End Sub
End Class
