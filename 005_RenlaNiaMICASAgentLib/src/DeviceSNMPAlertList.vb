' Holds the latest SNMP alert list for each device ID in a concurrent dictionary that several
' threads can update.
Imports System.Collections.Concurrent
Imports RenlaNia.MICASAgent.Lib.Data

Public Class DeviceSNMPAlertList
    Inherits ConcurrentDictionary(Of String, SNMPAlertList)

    Public Sub AddOrUpdate(ByVal DeviceID As String, ByVal Value As SNMPAlertList)
        ' The update delegate ignores the stored list, so a second call replaces it wholesale.
        MyBase.AddOrUpdate(DeviceID, Value, Function(key As String, item As SNMPAlertList)
                                                Return Value
                                            End Function)
    End Sub

    Public Function GetDeviceAlerts(ByVal DeviceID As String) As SNMPAlertList
        If Me.ContainsKey(DeviceID) Then
            Return Me.Item(DeviceID)
        End If
        Return Nothing
    End Function

End Class
