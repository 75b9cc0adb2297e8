Imports RenlaNia.MICASAgent.Lib
Imports RenlaNia.MICASAgent.Lib.Data
Imports RenlaNia.MICASAgent.Lib.SNMP.SNMPHelper
Imports SnmpSharpNet
Imports System.Web.UI.WebControls

Public Class SnmpWalk
    Inherits PageBase

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        CheckPermission(AuthorizationRolePermission.PermissionTypes.View)

        LocalizePage()

        If Not IsPostBack Then
            ' Only the first request takes the address from the query string, so a linked device
            ' address can be prefilled and walked at once; later walks come from the scan button.
            If Request("address") IsNot Nothing Then txtAddress.Text = Request("address").ToString
            LoadData()
        End If

        ' Runs on every request, postbacks included, so the SNMPv3 fields show or hide with the
        ' checkbox even when no walk is run.
        pnlSNMPV3.Visible = chkSNMPV3.Checked
    End Sub

    Public Sub LocalizePage()
        Localize(lblSNMPWalkHeading)
        Localize(lnkExport)
        Localize(ctlDeviceLegend)
        Localize(lblAddressLabel)
        Localize(cmdStartScan)
        Localize(chkSNMPV3)
        Localize(lblSNMPCommunity)
        Localize(chkChangeSNMPCommunity)
        Localize(lblUserName)
        Localize(lblPrivacyKey)
        Localize(lblContextName)
        Localize(lblAuthenticationKey)
        Localize(lnkAuthenticate)
        Localize(lblNoResults)
        Localize(repResults)
    End Sub

    ''' <summary>
    ''' Shared by the first page load and the scan button. It walks and binds only when an address
    ''' is entered, and it always resets which of the results repeater and the no-results label is
    ''' shown.
    ''' </summary>
    Public Sub LoadData()
        If txtAddress.Text <> String.Empty Then
            ' The SNMPv3 path passes the user name, both keys and the context name along with the
            ' community. The other path sends only the address and community.
            If chkSNMPV3.Checked Then
                repResults.DataSource = SNMP.SNMPHelper.SNMPWalk(txtAddress.Text, txtSNMPCommunity.Text, txtUserName.Text, txtAuthenticationKey.Text, txtPrivacyKey.Text, AuthenticationDigests.None, PrivacyProtocols.None, txtContextName.Text)
            Else
                repResults.DataSource = SNMP.SNMPHelper.SNMPWalk(txtAddress.Text, txtSNMPCommunity.Text)
            End If

            repResults.DataBind()
        End If

        ' Items.Count stays zero when nothing was bound, so an empty address or an empty walk both
        ' hide the repeater.
        repResults.Visible = repResults.Items.Count <> 0
        ' Example: an address is entered and the walk returns no rows. The repeater is hidden, so
        ' the label shows. With no address, neither is shown.
        lblNoResults.Visible = txtAddress.Text <> String.Empty AndAlso repResults.Visible = False
    End Sub

    ''' <summary>
    ''' Packs the connection fields into one colon-joined string, Base64-encodes it and URL-encodes
    ''' it for the export handler. The handler tells SNMPv3 from community-only by the part count.
    ''' For example, "public:u:::" splits into 5 parts and "public" into 1.
    ''' </summary>
    Private Sub lnkExport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkExport.Click
        If chkSNMPV3.Checked Then
            Response.Redirect("snmpwalkexport.ashx?address=" + txtAddress.Text + "&conn=" + Server.UrlEncode(Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(txtSNMPCommunity.Text + ":" + txtUserName.Text + ":" + txtAuthenticationKey.Text + ":" + txtPrivacyKey.Text + ":" + txtContextName.Text))))
        Else
            Response.Redirect("snmpwalkexport.ashx?address=" + txtAddress.Text + "&conn=" + Server.UrlEncode(Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(txtSNMPCommunity.Text))))
        End If
    End Sub

    Private Sub cmdStartScan_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdStartScan.Click
        LoadData()
    End Sub

    ''' <summary>
    ''' Header, footer and separator rows carry no data item, so only data rows are filled. Each
    ''' data item is a key/value pair whose value holds the OID and its value.
    ''' </summary>
    Private Sub repResults_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles repResults.ItemDataBound
        Select Case e.Item.ItemType
            Case ListItemType.Item, ListItemType.AlternatingItem, ListItemType.EditItem, ListItemType.SelectedItem
                Dim result As KeyValuePair(Of String, SNMPWalkResult) = DirectCast(e.Item.DataItem, KeyValuePair(Of String, SNMPWalkResult))
                Dim lblOID As Label = CType(e.Item.FindControl("lblOID"), Label)
                Dim lblValue As Label = CType(e.Item.FindControl("lblValue"), Label)
                Dim lblSpecialUsage As Label = CType(e.Item.FindControl("lblSpecialUsage"), Label)
                Dim ctlRow As Web.UI.HtmlControls.HtmlTableRow = CType(e.Item.FindControl("ctlRow"), Web.UI.HtmlControls.HtmlTableRow)

                ' Both texts are HTML-encoded because they come straight from the device's SNMP
                ' replies.
                lblOID.Text = Server.HtmlEncode(result.Value.OID)
                lblValue.Text = Server.HtmlEncode(result.Value.Value)

                ' Rows whose OID is in the printer key-OID list are highlighted. Only the OIDs
                ' matched below also get a usage label, so other key OIDs are highlighted with an
                ' empty label.
                If Array.IndexOf(Globals.KeyOIDs(MfpDevice.DeviceTypes.Printer), result.Value.OID) >= 0 Then
                    ctlRow.Attributes("class") = "Highlight"

                    Select Case result.Value.OID
                        Case "1.3.6.1.2.1.1.5.0"
                            lblSpecialUsage.Text = Localize("SpecialUsage.DeviceName", "Device Name")
                        Case "1.3.6.1.2.1.43.5.1.1.17.1"
                            lblSpecialUsage.Text = Localize("SpecialUsage.SerialNumber1", "Serial Number (1)")
                        Case "1.3.6.1.4.1.1602.1.2.1.4.0"
                            lblSpecialUsage.Text = Localize("SpecialUsage.SerialNumber2", "Serial Number (2)")
                        Case "1.3.6.1.4.1.1248.1.2.2.1.1.1.5.1"
                            lblSpecialUsage.Text = Localize("SpecialUsage.SerialNumber3", "Serial Number (3)")
                        Case "1.3.6.1.2.1.1.6.0"
                            lblSpecialUsage.Text = Localize("SpecialUsage.Location", "Device Location")
                        Case "1.3.6.1.2.1.43.8.2.1.14.1.1"
                            lblSpecialUsage.Text = Localize("SpecialUsage.Manufacturer", "Manufacturer")
                        Case "1.3.6.1.2.1.25.3.2.1.3.1"
                            lblSpecialUsage.Text = Localize("SpecialUsage.Description", "Device Description")
                        Case "1.3.6.1.2.1.25.3.2.1.2.1"
                            lblSpecialUsage.Text = Localize("SpecialUsage.DeviceType", "Device Type")
                    End Select
                End If
        End Select
    End Sub

    Private Sub chkChangeSNMPCommunity_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkChangeSNMPCommunity.CheckedChanged
        ' The community box can be edited only while its checkbox is ticked.
        txtSNMPCommunity.Enabled = chkChangeSNMPCommunity.Checked
    End Sub
End Class
