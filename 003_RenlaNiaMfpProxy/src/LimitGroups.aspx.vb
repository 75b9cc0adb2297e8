' Lists the stored limit groups and lets the user create, edit or delete one, and only users with
' full control get through. Page_Load binds the group list on the first request. The New and Edit
' handlers swap the list panel for the edit panel and bind one row per limit. Save reads those
' rows back by their hidden keys into a LimitGroup and stores it. The group ID travels between
' requests in ctlID: an empty value means a new group, and Save and Cancel both clear it.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports RenlaNia.MICASAgent.Lib.Data

Public Class LimitGroups
    Inherits PageBase

    ''' <summary>
    ''' Holds the last non-empty type description shown while repLimitList binds, so that only the
    ''' first of several adjacent limits with the same type shows the type label.
    ''' </summary>
    Dim mstrPreviousLimitType As String = ""

    ''' <summary>
    ''' The permission check runs before anything else. The list is bound only on the first request;
    ''' on postbacks the repeaters are rebuilt from view state, so the click handlers can still find
    ''' their rows.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CheckPermission(AuthorizationRolePermission.PermissionTypes.FullControl)
        LocalizePage()

        If Not IsPostBack Then
            LoadData()
        End If
    End Sub

#Region "Localize"
    Sub LocalizePage()
        Localize(lblLimitGroupsHeading)
        Localize(lblName)
        Localize(repGroup)
        Localize(cmdNewLimitGroup)
        Localize(repLimitList)
        Localize(lnkSaveGroup)
        Localize(lnkCancelGroup)
    End Sub
#End Region

#Region "Load Data"
    ''' <summary>
    ''' Opens a new provider, binds every group returned by ListLimitGroups(False) to repGroup, then
    ''' drops the provider.
    ''' </summary>
    Sub LoadData()

        Dim objProvider As New SqlCeProvider
        repGroup.DataSource = objProvider.ListLimitGroups(False)
        repGroup.DataBind()
        objProvider = Nothing

    End Sub
#End Region

#Region "New Group"
    ''' <summary>
    ''' The limits come from a fresh LimitGroup's own LimitList. ctlID is not touched here, so Save
    ''' creates a new group only because Save or Cancel left ctlID empty.
    ''' </summary>
    Private Sub cmdNewLimitGroup_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdNewLimitGroup.Click
        Dim objLimitGroup As New LimitGroup
        pnlLimitGroupPanel.Visible = True
        pnlList.Visible = False
        repLimitList.DataSource = objLimitGroup.LimitList.Values
        repLimitList.DataBind()
    End Sub
#End Region

#Region "Repeater Events"
    ''' <summary>
    ''' Runs once per limit row. Rows with an even ItemIndex (0, 2, 4 and so on) get the
    ''' AlternatingRow class.
    ''' </summary>
    Private Sub repLimitList_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles repLimitList.ItemDataBound

        Select Case e.Item.ItemType
            Case ListItemType.Item, ListItemType.AlternatingItem, ListItemType.EditItem, ListItemType.SelectedItem
                Dim objLimit As Limit = CType(e.Item.DataItem, Limit)
                Dim lblType As Label = CType(e.Item.FindControl("lblType"), Label)
                Dim lblColor As Label = CType(e.Item.FindControl("lblColor"), Label)
                Dim ctlRow As HtmlControls.HtmlTableRow = CType(e.Item.FindControl("ctlRow"), HtmlControls.HtmlTableRow)
                Dim ctlKey As HiddenField = CType(e.Item.FindControl("ctlKey"), HiddenField)
                Dim txtValue As TextBox = CType(e.Item.FindControl("txtValue"), TextBox)

                ' Types A, A, B show as "A", blank, "B". IIf evaluates both branches and returns
                ' Object, hence the ToString.
                lblType.Text = IIf(objLimit.GetLimitTypeDescription = mstrPreviousLimitType, "", objLimit.GetLimitTypeDescription).ToString
                If lblType.Text <> String.Empty Then mstrPreviousLimitType = lblType.Text
                lblColor.Text = objLimit.GetColorTypeDescription

                If e.Item.ItemIndex Mod 2 = 0 Then
                    ctlRow.Attributes("class") = "AlternatingRow"
                End If

                ' Save uses this key to find the matching entry in LimitList.
                ctlKey.Value = objLimit.key
                txtValue.Text = objLimit.Value.ToString
        End Select

    End Sub
#End Region

#Region "Edit"
    ''' <summary>
    ''' CommandArgument holds the group ID that repGroup_ItemDataBound put there. Storing that ID in
    ''' ctlID makes Save reload and update this same group instead of creating a new one.
    ''' </summary>
    Sub lnkEditGroup_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim oldGroupId As Guid = New Guid(CType(sender, LinkButton).CommandArgument)
        Dim objProvider As New SqlCeProvider
        Dim objLimitGroup As LimitGroup = objProvider.GetLimitGroup(oldGroupId, True)
        objProvider = Nothing
        pnlLimitGroupPanel.Visible = True
        pnlList.Visible = False
        txtName.Text = objLimitGroup.Name
        ctlID.Value = objLimitGroup.ID.ToString
        repLimitList.DataSource = objLimitGroup.LimitList.Values
        repLimitList.DataBind()
    End Sub
#End Region

#Region "Delete"
    ''' <summary>
    ''' The group is deleted first and the list is then rebound, so the removed row disappears in
    ''' the same response.
    ''' </summary>
    Sub lnkDeleteGroup_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim idGroup As Guid = New Guid(CType(sender, LinkButton).CommandArgument)
        Dim objProvider As New SqlCeProvider
        objProvider.DeleteLimitGroup(idGroup)
        objProvider = Nothing
        LoadData()
    End Sub
#End Region

#Region "Save"
    Private Sub lnkSaveGroup_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSaveGroup.Click
        ' An empty or non-numeric limit is marked by its validators, and nothing is saved.
        If Not Page.IsValid Then Exit Sub

        Dim objLimitGroup As LimitGroup

        ' A new group gets a new LimitList(True). An existing group is reloaded from the store and
        ' then overwritten with the form values.
        If ctlID.Value = "" Then
            objLimitGroup = New LimitGroup
            objLimitGroup.LimitList = New LimitList(True)
        Else
            Dim objProvider As New SqlCeProvider
            objLimitGroup = objProvider.GetLimitGroup(New Guid(ctlID.Value), True)
            objProvider = Nothing
        End If

        objLimitGroup.Name = txtName.Text

        ' Every row's key must exist in objLimitGroup.LimitList, because the indexer is used to
        ' find the entry to update.
        For Each item As RepeaterItem In repLimitList.Items
            Select Case item.ItemType
                Case ListItemType.Item, ListItemType.AlternatingItem, ListItemType.EditItem, ListItemType.SelectedItem
                    Dim ctlKey As HiddenField = CType(item.FindControl("ctlKey"), HiddenField)
                    Dim txtValue As TextBox = CType(item.FindControl("txtValue"), TextBox)
                    ' The validators have checked the text, but Convert.ToInt32 still throws on a
                    ' value out of range. The exception leaves the handler before SaveLimitGroup,
                    ' so nothing is written.
                    objLimitGroup.LimitList(ctlKey.Value).Value = Convert.ToInt32(txtValue.Text)
            End Select
        Next

        Dim objSaveProvider As New SqlCeProvider
        objSaveProvider.SaveLimitGroup(objLimitGroup)
        objSaveProvider = Nothing

        ' Clearing ctlID means the next New click starts a fresh group rather than editing this
        ' one.
        pnlLimitGroupPanel.Visible = False
        pnlList.Visible = True
        txtName.Text = ""
        ctlID.Value = ""
        LoadData()

    End Sub
#End Region

#Region "Cancel"
    ''' <summary>
    ''' The edits are discarded without saving. ctlID is cleared for the same reason as after a
    ''' save.
    ''' </summary>
    Private Sub lnkCancelGroup_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkCancelGroup.Click
        pnlLimitGroupPanel.Visible = False
        pnlList.Visible = True
        txtName.Text = ""
        ctlID.Value = ""
        LoadData()
    End Sub
#End Region

    ''' <summary>
    ''' Fills each group row. The name is HTML-encoded before it goes into the Label. The group ID
    ''' goes into both link buttons, and the Edit and Delete handlers parse it back with New Guid.
    ''' </summary>
    Private Sub repGroup_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles repGroup.ItemDataBound

        Select Case e.Item.ItemType
            Case ListItemType.Item, ListItemType.AlternatingItem, ListItemType.EditItem, ListItemType.SelectedItem
                Dim objGroup As LimitGroup = CType(e.Item.DataItem, LimitGroup)
                Dim lblLimitGroupName As Label = CType(e.Item.FindControl("lblLimitGroupName"), Label)
                Dim lnkEditGroup As LinkButton = CType(e.Item.FindControl("lnkEditGroup"), LinkButton)
                Dim lnkDeleteGroup As LinkButton = CType(e.Item.FindControl("lnkDeleteGroup"), LinkButton)
                Dim ctlResultListItem As HtmlControls.HtmlTableRow = CType(e.Item.FindControl("ctlResultListItem"), HtmlControls.HtmlTableRow)

                lblLimitGroupName.Text = Server.HtmlEncode(objGroup.Name)

                If e.Item.ItemIndex Mod 2 = 0 Then
                    ctlResultListItem.Attributes("class") = "AlternatingRow"
                End If

                lnkEditGroup.CommandArgument = objGroup.ID.ToString
                lnkDeleteGroup.CommandArgument = objGroup.ID.ToString

        End Select
    End Sub
End Class
