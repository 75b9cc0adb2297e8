Imports System.IO
Imports System.Net
Imports System.Xml.Serialization
Imports RenlaNia.MICASAgent.Lib.Data
Imports RenlaNia.MICASAgent.Lib.Protocols.Net.SSDP

''' <summary>
''' Records the other agents and the Centro hosts that announce themselves by SSDP in the
''' Computers table. Each announcement's LOCATION description is read to tell what the host is.
''' </summary>
Public Class ComputerListener
    ''' <summary>
    ''' ComputerListener turns SSDP announcements into Computer rows, and only while Start has been
    ''' called and Stop has not. OnSSDPPacket parses the text headers and fetches the LOCATION
    ''' description over HTTP. It keeps only hosts whose UDN or USN contains AGENT_UDN, or whose
    ''' name or model contains "Centro". The row is found by sender IP, then updated or created, so
    ''' repeated announcements refresh one row per address. Any failure, including an unreachable
    ''' description URL, is logged and drops just that packet.
    ''' </summary>
    Private Const AGENT_UDN As String = "EF08B933-8BDF-4E4B-833C-AD6625D3573F"
    Private mblnRunning As Boolean

    Public Sub Start()
        mblnRunning = True
    End Sub

    Public Sub [Stop]()
        mblnRunning = False
    End Sub

    Public Sub OnSSDPPacket(ByVal sender As Object, ByVal Packet As Byte(), ByVal Local As IPEndPoint, ByVal From As IPEndPoint)
        If Not mblnRunning Then Return
        Try
            ' This host's own announcements are not recorded.
            If TypeOf sender Is SsdpServer AndAlso CType(sender, SsdpServer).GetIPAddress().Contains(From.Address) Then Return

            Dim objHeaders As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each strLine As String In Text.Encoding.UTF8.GetString(Packet).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                If strLine.IndexOf(":"c) > 0 Then objHeaders(strLine.Substring(0, strLine.IndexOf(":"c)).Trim()) = strLine.Substring(strLine.IndexOf(":"c) + 1).Trim()
            Next
            ' AndAlso binds tighter than OrElse, so a packet needs a LOCATION header and must not
            ' be a byebye. A host that leaves keeps its row as it was.
            If Not objHeaders.ContainsKey("LOCATION") OrElse objHeaders.ContainsKey("NTS") AndAlso objHeaders("NTS") = "ssdp:byebye" Then Return

            Dim objDescription As SSDP.SSDPDeviceDescription = ReadDescription(objHeaders("LOCATION"))
            Dim strFriendlyName As String = If(objDescription.Device.FriendlyName, "")
            ' The marker may come in the description's UDN or in the USN header; joining both with
            ' a space lets one IndexOf test them together.
            Dim blnIsAgent As Boolean = (If(objDescription.Device.UDN, "") & " " & If(objHeaders.ContainsKey("USN"), objHeaders("USN"), "")).IndexOf(AGENT_UDN, StringComparison.OrdinalIgnoreCase) >= 0
            Dim blnIsCentro As Boolean = (strFriendlyName & " " & If(objDescription.Device.ModelName, "")).IndexOf("Centro", StringComparison.OrdinalIgnoreCase) >= 0
            If Not blnIsAgent AndAlso Not blnIsCentro Then Return

            Using objProvider As New SqlCeProvider
                Dim objComputer As Computer = objProvider.GetComputerByNetworkAddress(From.Address.ToString())
                If objComputer Is Nothing Then objComputer = New Computer(From.Address.ToString())
                ' An agent announces itself as "<title> on <machine>".
                objComputer.Name = If(strFriendlyName.Contains(" on "), strFriendlyName.Substring(strFriendlyName.LastIndexOf(" on ") + 4), From.Address.ToString())
                objComputer.Description = strFriendlyName
                If objHeaders.ContainsKey("SERVER") Then objComputer.OperatingSystem = objHeaders("SERVER")
                ' IsAgent, like IsCentro, is only ever set here, never cleared.
                objComputer.IsAgent = objComputer.IsAgent OrElse blnIsAgent
                If blnIsCentro Then
                    objComputer.IsCentro = True
                    ' The Centro entry expires after the announced max-age, or after 1800 seconds
                    ' when none is given.
                    objComputer.CentroSSDPTimeout = Now.AddSeconds(MaxAge(objHeaders))
                End If
                objProvider.SaveComputer(objComputer)
            End Using
        Catch ex As Exception
            Globals.LogException(ex, "SSDP packet from " & From.ToString())
        End Try
    End Sub

    Private Shared Function ReadDescription(ByVal Location As String) As SSDP.SSDPDeviceDescription
        Dim objRequest As HttpWebRequest = CType(WebRequest.Create(Location), HttpWebRequest)
        ' The fetch runs on the thread that delivered the packet, so this 5-second limit bounds
        ' how long one packet can hold it.
        objRequest.Timeout = 5000
        Using objResponse As WebResponse = objRequest.GetResponse(), objStream As Stream = objResponse.GetResponseStream()
            Return CType(New XmlSerializer(GetType(SSDP.SSDPDeviceDescription)).Deserialize(objStream), SSDP.SSDPDeviceDescription)
        End Using
    End Function

    Private Shared Function MaxAge(ByVal Headers As Dictionary(Of String, String)) As Integer
        Dim intSeconds As Integer = 1800
        If Headers.ContainsKey("CACHE-CONTROL") AndAlso Headers("CACHE-CONTROL").Contains("max-age=") Then
            ' Everything after "max-age=" is parsed: "max-age=900" gives 900. A value that does
            ' not parse, such as "max-age=60, public", leaves 0 seconds, not 1800.
            Integer.TryParse(Headers("CACHE-CONTROL").Substring(Headers("CACHE-CONTROL").IndexOf("max-age=") + 8).Trim(), intSeconds)
        End If
        Return intSeconds
    End Function
End Class
