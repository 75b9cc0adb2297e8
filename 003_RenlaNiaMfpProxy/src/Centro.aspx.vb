' Lists Centro-flagged computers from the SqlCeProvider store in a repeater, and lets the user add
' one by typing an IPv4 address into four boxes. Each row links to port 50085 on the computer's
' address. Page_Load localizes the page and then calls LoadData on every request, including
' postbacks. The add handler validates the boxes, saves the computer, hides the input panel and
' calls LoadData again so the new entry appears.
Imports RenlaNia.MICASAgent.Lib.Data
Imports System.Net
Imports System.Web.UI.WebControls

Public Class Centro
    Inherits PageBase

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        LocalizePage()
        LoadData()
    End Sub

    Public Sub LocalizePage()
        Localize(lblCentroHeading)
        Localize(repDevices)
        ' Both buttons use the same resource key, so they always share one localized caption.
        cmdAdd.Text = Localize("CommandButtonAdd.Text", "Add Centro Instance")
        cmdAddCentro.Text = Localize("CommandButtonAdd.Text", "Add Centro Instance")
    End Sub

    Public Sub LoadData()
        Dim lComputers As New List(Of Computer)
        Dim oProvider As New SqlCeProvider()

        For Each oComputer As Computer In oProvider.ListComputers
            ' only include if centro is enabled AND datetimestamp has not expired

            If oComputer.IsCentro Then
                ' Date.MinValue means no SSDP timeout was set, so the entry is kept. Otherwise the
                ' entry is dropped once its timeout is in the past.
                If oComputer.CentroSSDPTimeout = Date.MinValue OrElse oComputer.CentroSSDPTimeout >= Now() Then
                    lComputers.Add(oComputer)
                End If
            End If
        Next

        oProvider = Nothing

        repDevices.DataSource = lComputers
        repDevices.DataBind()

        ' With no matching computers the repeater renders no rows, so the message label explains
        ' the empty list.
        If lComputers.Count = 0 Then
            lblMessage.Visible = True
            lblMessage.Text = Localize("NoRecords", "There are no Centro instances running.")
        Else
            lblMessage.Visible = False
        End If
    End Sub

    Private Sub repDevices_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles repDevices.ItemDataBound
        Select Case e.Item.ItemType
            ' Header, footer and separator rows carry no data item, so only these data-bearing row
            ' types are filled.
            Case ListItemType.AlternatingItem, ListItemType.Item, ListItemType.SelectedItem, ListItemType.EditItem

                Dim oComputer As Computer = CType(e.Item.DataItem, Computer)

                Dim lblDeviceName As Label = CType(e.Item.FindControl("lblName"), Label)
                Dim lblAddress As Label = CType(e.Item.FindControl("lblAddress"), Label)
                Dim lnkCentro As HyperLink = CType(e.Item.FindControl("lnkCentro"), HyperLink)

                lblDeviceName.Text = oComputer.Name
                lblAddress.Text = oComputer.NetworkAddress
                ' The address is hidden when it equals the name, for example when reverse DNS
                ' failed and the name fell back to the address.
                lblAddress.Visible = lblDeviceName.Text <> lblAddress.Text
                lnkCentro.NavigateUrl = "http://" & oComputer.NetworkAddress & ":50085"
                lnkCentro.Target = "_blank"

        End Select
    End Sub

    Private Sub cmdAddCentro_Click(sender As Object, e As EventArgs) Handles cmdAddCentro.Click
        If ValidateInput() Then
            ' add it manually to the database
            Dim oProvider As New SqlCeProvider()

            ' Octets are joined exactly as typed, so an entry like "010" passes validation as 10
            ' but stays "010" in the address string.
            Dim sIPAddress As String = txtStartAddress1.Text & "." & txtStartAddress2.Text & "." & txtStartAddress3.Text & "." & txtStartAddress4.Text
            ' An existing record for this address is reused and flagged as Centro. Otherwise a new
            ' Computer is built from the address.
            Dim oComputer As Computer = oProvider.GetComputerByNetworkAddress(sIPAddress)
            If oComputer Is Nothing Then
                oComputer = New Computer(sIPAddress)
            End If

            ' Any lookup failure falls back to using the address itself as the name.
            Try
                oComputer.Name = Dns.GetHostEntry(oComputer.NetworkAddress).HostName
            Catch ex As Exception
                oComputer.Name = oComputer.NetworkAddress
            End Try

            oComputer.IsCentro = True
            oComputer.OperatingSystem = "Unknown"
            oProvider.SaveComputer(oComputer)
            oProvider = Nothing

            pnlInputTable.Visible = False
            cmdAdd.Visible = True
            LoadData()
        End If
    End Sub

    ''' <summary>
    ''' All four boxes are always checked, with no early exit, so every invalid box gets the Invalid
    ''' style at once.
    ''' </summary>
    Public Function ValidateInput() As Boolean
        ' validate each part of the IP address
        Dim Condition As Boolean = True
        If ValidateInput(txtStartAddress1) = False Then
            Condition = False
        End If
        If ValidateInput(txtStartAddress2) = False Then
            Condition = False
        End If
        If ValidateInput(txtStartAddress3) = False Then
            Condition = False
        End If
        If ValidateInput(txtStartAddress4) = False Then
            Condition = False
        End If

        Return Condition
    End Function

    ''' <summary>
    ''' Accepts only integers from 0 to 255. For example, "256" or "abc" get the "IPAddress Invalid"
    ''' class and return False, while "12" resets the class to "IPAddress".
    ''' </summary>
    Public Function ValidateInput(ByVal Control As TextBox) As Boolean
        Dim iTemp As Integer
        If Integer.TryParse(Control.Text, iTemp) Then
            Select Case iTemp
                Case Is < 0 : GoTo IP_IS_INVALID
                Case Is > 255 : GoTo IP_IS_INVALID
            End Select

            Control.CssClass = "IPAddress"
            Return True

IP_IS_INVALID:
            Control.CssClass = "IPAddress Invalid"
            Return False
        Else
            Control.CssClass = "IPAddress Invalid"
            Return False
        End If
    End Function

    ''' <summary>
    ''' Only reveals the input panel; cmdAddCentro hides it again after a successful save.
    ''' </summary>
    Private Sub cmdAdd_Click(sender As Object, e As EventArgs) Handles cmdAdd.Click
        pnlInputTable.Visible = True
        cmdAdd.Visible = False
    End Sub
End Class
