' Holds the latest SNMP toner level list for each device ID in a concurrent dictionary shared
' across threads.
Imports System.Collections.Concurrent
Imports RenlaNia.MICASAgent.Lib.Data

Public Class DeviceSNMPTonerLevelList
    Inherits ConcurrentDictionary(Of String, SNMPTonerLevelList)

    Public Sub AddOrUpdate(ByVal DeviceID As String, ByVal Value As SNMPTonerLevelList)
        MyBase.AddOrUpdate(DeviceID, Value, Function(key As String, item As SNMPTonerLevelList)
                                                Return Value
                                            End Function)
    End Sub

    ''' <summary>
    ''' Returns Nothing rather than throwing when the device ID has no entry, so callers must check
    ''' the result.
    ''' </summary>
    Public Function GetDeviceTonerLevels(ByVal DeviceID As String) As SNMPTonerLevelList
        If Me.ContainsKey(DeviceID) Then
            Return Me.Item(DeviceID)
        End If
        Return Nothing
    End Function

End Class
