''' <summary>
''' Dictionary of SNMP queries keyed by device id, whose lookup returns Nothing for an unknown id
''' instead of throwing.
''' </summary>
Public Class DeviceSNMPQueryList
    Inherits Dictionary(Of String, RenlaNia.MICASAgent.Lib.Data.SNMPQuery)

    Public Function GetDeviceSNMPQuery(DeviceID As String) As RenlaNia.MICASAgent.Lib.Data.SNMPQuery
        If ContainsKey(DeviceID) Then
            Return Item(DeviceID)
        Else
            Return Nothing
        End If

    End Function

End Class
