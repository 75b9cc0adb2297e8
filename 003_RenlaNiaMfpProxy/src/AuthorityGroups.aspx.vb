' Lists authority groups and edits the allowed flag of each ACL entry of one group. The first load
' checks for full-control permission and binds the group list. New or edit hides the list panel,
' shows the edit panel and binds the group's ACL entries to repACL. Save reads each row's hidden
' key and checkbox back onto a new or reloaded group, stores it and returns to the list. The
' hidden ctlID field carries the edited group's ID across postbacks, and an empty value means a
' new group.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class AuthorityGroups
    Inherits PageBase

    ''' <summary>
    ''' These hold the last non-blank heading that repACL_ItemDataBound wrote. They start empty on
    ''' every request because each request builds a new page instance.
    ''' </summary>
    Private mstrPreviousFeature As String = ""
    Private mstrPreviousProperty As String = ""
    Private mstrPreviousSubFeature As String = ""


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CheckPermission(MICASAgent.Lib.Data.AuthorizationRolePermission.PermissionTypes.FullControl)
        ' Localization runs on every request, postbacks included. The group list is bound only on
        ' the first load, and later postbacks rebind it through LoadData in the delete, save and
        ' cancel handlers.
        LocalizePage()
        If Not IsPostBack Then
            LoadData()
        End If
    End Sub

    Public Sub LocalizePage()
        Localize(lblAuthorityGroupsHeading)
        Localize(repGroup)
        Localize(repACL)
        Localize(lnkSaveGroup)
        Localize(lnkCancelGroup)
        Localize(cmdNewAuthorityGroup)
        Localize(lblName)
    End Sub

    'bind data to group list
    Public Sub LoadData()
        Dim objProvider As New MICASAgent.Lib.Data.SqlCeProvider
        repGroup.DataSource = objProvider.ListAuthorityGroups(False)
        repGroup.DataBind()
        objProvider = Nothing
    End Sub

    'new authority group button clicked
    Private Sub cmdNewAuthorityGroup_Click(sender As Object, e As EventArgs) Handles cmdNewAuthorityGroup.Click
        ' Nothing here sets ctlID. It stays empty after a first load or after save or cancel
        ' clears it, so save then takes the new-group branch.
        Dim objGroup As New MICASAgent.Lib.Data.AuthorityGroup
        pnlAuthorityGroupPanel.Visible = True
        pnlList.Visible = False

        'bind data to table
        repACL.DataSource = objGroup.ACLList.Values
        repACL.DataBind()
    End Sub

    'databinding function for repACL
    Private Sub repACL_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles repACL.ItemDataBound
        Select Case e.Item.ItemType
            ' Header, footer and separator items have no DataItem or row controls, so they are
            ' skipped.
            Case ListItemType.Item, ListItemType.AlternatingItem, ListItemType.EditItem, ListItemType.SelectedItem
                Dim objACL As MICASAgent.Lib.Data.ACL = e.Item.DataItem
                Dim lblFeature As Label = e.Item.FindControl("lblFeature")
                Dim lblProperty As Label = e.Item.FindControl("lblProperty")
                Dim lblSetting As Label = e.Item.FindControl("lblSetting")
                Dim lblSubFeature As Label = e.Item.FindControl("lblSubFeature")
                Dim lblDetail As Label = e.Item.FindControl("lblDetail")
                Dim ctlRow As HtmlControls.HtmlTableRow = e.Item.FindControl("ctlRow")
                Dim ctlKey As HiddenField = e.Item.FindControl("ctlKey")
                Dim chkIsAllowed As CheckBox = e.Item.FindControl("chkIsAllowed")

                ' Blank when equal to the previous row's heading. For rows A, A, B the column
                ' shows A, blank, B, so equal headings must be adjacent in ACLList. A new feature
                ' or property starts its lower columns afresh, so their headings show again.
                lblFeature.Text = IIf(objACL.GetFeatureDescription = mstrPreviousFeature, "", objACL.GetFeatureDescription).ToString
                ' Only a heading that is shown resets the lower columns' state. A blanked,
                ' repeated heading leaves all three fields as they were.
                If lblFeature.Text <> String.Empty Then
                    mstrPreviousFeature = lblFeature.Text
                    mstrPreviousProperty = ""
                    mstrPreviousSubFeature = ""
                End If

                lblProperty.Text = IIf(objACL.GetPropertyDescription = mstrPreviousProperty, "", objACL.GetPropertyDescription).ToString
                If lblProperty.Text <> String.Empty Then
                    mstrPreviousProperty = lblProperty.Text
                    mstrPreviousSubFeature = ""
                End If

                lblSetting.Text = objACL.GetSettingDescription

                lblSubFeature.Text = IIf(objACL.GetSubFeatureDescription = mstrPreviousSubFeature, "", objACL.GetSubFeatureDescription).ToString
                If lblSubFeature.Text <> String.Empty Then
                    mstrPreviousSubFeature = lblSubFeature.Text
                End If

                lblDetail.Text = objACL.GetDetailDescription
                ' ItemIndex counts from 0, so rows 0, 2, 4… get the AlternatingRow class and the
                ' first row is the shaded one.
                If e.Item.ItemIndex Mod 2 = 0 Then
                    ctlRow.Attributes.Item("class") = "AlternatingRow"
                End If
                ' The entry's key goes into a hidden field so that lnkSaveGroup_Click can map the
                ' posted checkbox back to the same ACLList entry.
                ctlKey.Value = objACL.key
                chkIsAllowed.Checked = objACL.IsAllowed


        End Select
    End Sub

    'edit group button clicked
    Public Sub lnkEditGroup_Click(sender As Object, e As EventArgs)
        Dim objGroup As MICASAgent.Lib.Data.AuthorityGroup
        ' The CommandArgument is the group ID string set in repGroup_ItemDataBound. The Guid
        ' constructor throws if that string is malformed.
        Dim guGroupID As New Guid(DirectCast(sender, LinkButton).CommandArgument)
        Dim objProvider As New MICASAgent.Lib.Data.SqlCeProvider
        objGroup = objProvider.GetAuthorityGroup(guGroupID, True)
        objProvider = Nothing

        pnlAuthorityGroupPanel.Visible = True
        pnlList.Visible = False
        txtName.Text = objGroup.Name
        ' Storing the ID makes the following save reload and update this group instead of creating
        ' a new one.
        ctlID.Value = objGroup.ID.ToString
        'bind data to repACL table
        repACL.DataSource = objGroup.ACLList.Values
        repACL.DataBind()
    End Sub

    'delete group button clicked
    Public Sub lnkDeleteGroup_Click(sender As Object, e As EventArgs)
        Dim guGroupID As New Guid(DirectCast(sender, LinkButton).CommandArgument)
        Dim objProvider As New MICASAgent.Lib.Data.SqlCeProvider
        objProvider.DeleteAuthorityGroup(guGroupID)
        objProvider = Nothing
        LoadData()
    End Sub

    'save group button clicked - new group
    Private Sub lnkSaveGroup_Click(sender As Object, e As EventArgs) Handles lnkSaveGroup.Click
        Dim objAuthorityGroup As MICASAgent.Lib.Data.AuthorityGroup
        ' An existing group is fetched again from the provider rather than kept from the edit
        ' request. Only its name and the posted IsAllowed flags are overwritten, and every other
        ' field stays as stored.
        If ctlID.Value = "" Then 'new group
            objAuthorityGroup = New MICASAgent.Lib.Data.AuthorityGroup
            objAuthorityGroup.ACLList = New MICASAgent.Lib.Data.ACLList(True)
        Else
            Dim objProvider As New MICASAgent.Lib.Data.SqlCeProvider
            objAuthorityGroup = objProvider.GetAuthorityGroup(New Guid(ctlID.Value), True)
            objProvider = Nothing
        End If
        objAuthorityGroup.Name = txtName.Text

        For Each item As RepeaterItem In repACL.Items
            Select Case item.ItemType
                Case ListItemType.Item, ListItemType.AlternatingItem, ListItemType.EditItem, ListItemType.SelectedItem
                    Dim ctlKey As HiddenField = item.FindControl("ctlKey")
                    Dim chkIsAllowed As CheckBox = item.FindControl("chkIsAllowed")
                    ' repACL.Items here are the rows recreated on postback, so each posted key
                    ' must exist in the ACLList picked above. For example, a new group's rows were
                    ' bound from a new AuthorityGroup's list, but their keys are looked up in
                    ' ACLList(True).
                    objAuthorityGroup.ACLList.Item(ctlKey.Value).IsAllowed = chkIsAllowed.Checked
            End Select
        Next

        Dim objSQLProvider As New MICASAgent.Lib.Data.SqlCeProvider
        objSQLProvider.SaveAuthorityGroup(objAuthorityGroup)
        objSQLProvider = Nothing
        ' Clearing ctlID and txtName resets the form, so the next new-group click starts blank and
        ' saves as new.
        pnlAuthorityGroupPanel.Visible = False
        pnlList.Visible = True
        txtName.Text = ""
        ctlID.Value = ""
        LoadData()
    End Sub

    'cancel group button clicked
    Private Sub lnkCancelGroup_Click(sender As Object, e As EventArgs) Handles lnkCancelGroup.Click
        ' Cancel discards the edits without touching the database and rebinds the list as save
        ' does.
        pnlAuthorityGroupPanel.Visible = False
        pnlList.Visible = True
        txtName.Text = ""
        ctlID.Value = ""
        LoadData()
    End Sub

    'groups databinding function
    Private Sub repGroup_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles repGroup.ItemDataBound
        Select Case e.Item.ItemType
            Case ListItemType.Item, ListItemType.AlternatingItem, ListItemType.EditItem, ListItemType.SelectedItem
                Dim objAuthorityGroup As MICASAgent.Lib.Data.AuthorityGroup = e.Item.DataItem
                Dim lblAuthorityGroupName As Label = e.Item.FindControl("lblAuthorityGroupName")
                Dim lnkEditGroup As LinkButton = e.Item.FindControl("lnkEditGroup")
                Dim lnkDeleteGroup As LinkButton = e.Item.FindControl("lnkDeleteGroup")
                Dim ctlResultListItem As HtmlControls.HtmlTableRow = e.Item.FindControl("ctlResultListItem")
                ' The group name is HTML-encoded before it is shown, so markup in a name displays
                ' as text.
                lblAuthorityGroupName.Text = Server.HtmlEncode(objAuthorityGroup.Name)
                If e.Item.ItemIndex Mod 2 = 0 Then
                    ctlResultListItem.Attributes.Item("class") = "AlternatingRow"
                End If
                ' Both links carry the group's Guid as a string, which lnkEditGroup_Click and
                ' lnkDeleteGroup_Click parse back with New Guid.
                lnkEditGroup.CommandArgument = objAuthorityGroup.ID.ToString
                lnkDeleteGroup.CommandArgument = objAuthorityGroup.ID.ToString
        End Select
    End Sub
End Class
