Imports RenlaNia.MICASAgent.Lib.Data

''' <summary>
''' The progress of device discovery: how many queued addresses are done and the devices found.
''' </summary>
Public Class DeviceDiscovery
    Inherits PageBase

    Protected WithEvents form1 As HtmlForm
    Protected WithEvents lblProgress As Label
    Protected WithEvents repFound As Repeater

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        CheckPermission(AuthorizationRolePermission.PermissionTypes.View)
        Dim objProgress As DiscoveryProgress
        Using objProvider As New SqlCeProvider
            ' Reads progress once per request, so the counts are a snapshot until the page is
            ' loaded again.
            objProgress = objProvider.GetDiscoveryProgress(Nothing)
        End Using
        ' A translated template must keep three placeholders: addresses done, addresses queued and
        ' devices found, the last counted from the same list the repeater shows.
        lblProgress.Text = String.Format(Localize("Message.Progress", "{0} of {1} addresses done, {2} devices found."), objProgress.ItemProgress, objProgress.ItemCount, objProgress.Items.Count)
        repFound.DataSource = objProgress.Items
        repFound.DataBind()
    End Sub

    Private Sub repFound_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles repFound.ItemDataBound
        ' Header and footer rows carry no data item, so only data rows are filled.
        If e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim objItem As DiscoveryQueueItem = CType(e.Item.DataItem, DiscoveryQueueItem)
            ' Label text renders unencoded, so the address and comment are HTML-encoded here.
            CType(e.Item.FindControl("lblAddress"), Label).Text = Server.HtmlEncode(objItem.IPAddress)
            CType(e.Item.FindControl("lblComment"), Label).Text = Server.HtmlEncode(objItem.Comment)
        End If
    End Sub
End Class
