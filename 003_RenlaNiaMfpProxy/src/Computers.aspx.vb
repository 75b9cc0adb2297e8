' Lists known computers on a page: on each load, the heading and repeater are localized, then a
' SqlCeProvider supplies the computer list, which is bound to the repeater. Binding raises the
' item-bound handler once per row, which casts each data item to Computer and fills that row's
' labels, so the list must hold Computer objects.
Imports RenlaNia.MICASAgent.Lib.Data
Imports RenlaNia.MICASAgent.Lib

Public Class Computers
    Inherits PageBase


#Region " Page load "

    ''' <summary>
    ''' Runs on every request, postbacks included, so the list is re-read and rebound each time.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        Me.LocalizePage()
        Me.LoadData()
    End Sub

#End Region


#Region " Localization "

    Public Sub LocalizePage()

        Me.Localize(Me.lblComputersHeading)

        Me.Localize(Me.repDevices)

    End Sub

#End Region


#Region " Data Load "

    Public Sub LoadData()

        Dim provider As New MICASAgent.Lib.Data.SqlCeProvider

        repDevices.DataSource = provider.ListComputers()

        provider = Nothing

        Me.repDevices.DataBind()

    End Sub

    Public Sub lnkSortByField_Click(sender As Object, e As EventArgs)

        Dim lnk As LinkButton = DirectCast(sender, LinkButton)

        Dim field As String = lnk.CommandArgument.ToLower()

        lnk = Nothing

    End Sub

#End Region


    Private Sub repDevices_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles repDevices.ItemDataBound
        Select Case e.Item.ItemType
            ' Header, footer and separator rows carry no data item, so only these data row types
            ' are filled.
            Case ListItemType.Item, ListItemType.AlternatingItem, ListItemType.SelectedItem, ListItemType.EditItem
                Dim objComputer As MICASAgent.Lib.Data.Computer = DirectCast(e.Item.DataItem, MICASAgent.Lib.Data.Computer)
                Dim lblName As System.Web.UI.WebControls.Label = DirectCast(e.Item.FindControl("lblName"), Label)
                Dim lblAddress As System.Web.UI.WebControls.Label = DirectCast(e.Item.FindControl("lblAddress"), Label)
                Dim lblOperatingSystem As System.Web.UI.WebControls.Label = DirectCast(e.Item.FindControl("lblOperatingSystem"), Label)
                Dim lblAgent As System.Web.UI.WebControls.Label = DirectCast(e.Item.FindControl("lblAgent"), Label)
                Dim lblCentro As System.Web.UI.WebControls.Label = DirectCast(e.Item.FindControl("lblCentro"), Label)
                lblName.Text = objComputer.Name
                lblAddress.Text = objComputer.NetworkAddress
                lblOperatingSystem.Text = objComputer.OperatingSystem
                ' The agent column shows a localized "Yes" for agents and stays blank otherwise.
                lblAgent.Text = IIf(objComputer.IsAgent, LocalizeGlobal("Yes", "Yes"), "").ToString
                ' A past timeout counts as offline: with a timeout of 10:00 and a current time of
                ' 10:05, the cell reads "Yes (Offline)", while a timeout of 10:10 gives "Yes
                ' (Online)". IIf evaluates both branches, so both words are always looked up.
                lblCentro.Text = IIf(objComputer.IsCentro, LocalizeGlobal("Yes", "Yes") & " (" & IIf(objComputer.CentroSSDPTimeout < Now, LocalizeGlobal("Offline", "Offline"), LocalizeGlobal("Online", "Online")).ToString & ")", "").ToString
        End Select
    End Sub
End Class
