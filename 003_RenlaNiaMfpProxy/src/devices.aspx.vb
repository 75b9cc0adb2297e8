Imports RenlaNia.MICASAgent.Lib.Data

''' <summary>
''' The devices the agent holds, with their registration state; the page the register-all,
''' take-control-all and check-devices actions land on.
''' </summary>
Public Class Devices
    Inherits PageBase

    Protected WithEvents form1 As HtmlForm
    Protected WithEvents lblMessage As Label
    Protected WithEvents repDevices As Repeater

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        CheckPermission(AuthorizationRolePermission.PermissionTypes.View)
        ' The "a" query value names the action that sent the user here; a missing or unknown value
        ' leaves the message label as the markup sets it.
        Select Case Request("a")
            Case "registerall" : lblMessage.Text = Localize("Message.RegisterAll", "Registering the detected devices.")
            Case "takecontrolall" : lblMessage.Text = Localize("Message.TakeControlAll", "Taking control of the devices another agent handles.")
            Case "checkdevices" : lblMessage.Text = Localize("Message.CheckDevices", "Checking the devices' registrations.")
        End Select
        Using objProvider As New SqlCeProvider
            ' Every device is listed whatever its registration state, ordered by network address.
            repDevices.DataSource = objProvider.ListMfpDevices(MfpDevice.RegistrationStates.All, MfpDevice.MfpDeviceSortOrders.NetworkAddress, False)
        End Using
        ' Binding after the provider's block ends works from the list already assigned as the data
        ' source.
        repDevices.DataBind()
    End Sub

    Private Sub repDevices_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles repDevices.ItemDataBound
        ' Only data rows are filled; header and footer rows have no device.
        If e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim objDevice As MfpDevice = CType(e.Item.DataItem, MfpDevice)
            ' Device text is HTML-encoded because Label text renders raw.
            CType(e.Item.FindControl("lblManufacturer"), Label).Text = Server.HtmlEncode(objDevice.Manufacturer)
            CType(e.Item.FindControl("lblModel"), Label).Text = Server.HtmlEncode(objDevice.ModelName)
            CType(e.Item.FindControl("lblSerial"), Label).Text = Server.HtmlEncode(objDevice.SerialNumber)
            CType(e.Item.FindControl("lblAddress"), Label).Text = Server.HtmlEncode(objDevice.NetworkAddress)
            ' The state shows as the enum's name, untranslated.
            CType(e.Item.FindControl("lblState"), Label).Text = objDevice.RegistrationStatus.ToString()
        End If
    End Sub
End Class
