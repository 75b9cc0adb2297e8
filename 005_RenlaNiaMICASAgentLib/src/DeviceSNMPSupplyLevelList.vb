' Keeps one SNMP supply level list per device ID in a concurrent dictionary; AddOrUpdate replaces
' any existing entry, and lookups of unknown IDs return Nothing.
Imports RenlaNia.MICASAgent.Lib.Data

Public Class DeviceSNMPSupplyLevelList
    Inherits System.Collections.Concurrent.ConcurrentDictionary(Of String, Data.SNMPSupplyLevelList)

    Public Shadows Sub AddOrUpdate(DeviceID As String, Value As Data.SNMPSupplyLevelList)
        MyBase.AddOrUpdate(DeviceID, Value, Function(key, item) Value)
    End Sub
    Public Function GetDeviceSupplyLevels(DeviceID As String) As SNMPSupplyLevelList
        If ContainsKey(DeviceID) Then Return Me(DeviceID)
        Return Nothing
    End Function
End Class
