' Keeps one job counter list per device ID in a concurrent dictionary; AddOrUpdate replaces any
' existing entry, and lookups of unknown IDs return Nothing.
Imports RenlaNia.MICASAgent.Lib.Data

Public Class DeviceJobCounterList
    Inherits System.Collections.Concurrent.ConcurrentDictionary(Of String, Data.JobCounterList)

    Public Shadows Sub AddOrUpdate(DeviceID As String, Value As Data.JobCounterList)
        MyBase.AddOrUpdate(DeviceID, Value, Function(key, item) Value)
    End Sub
    Public Function GetDeviceJobCounters(DeviceID As String) As Data.JobCounterList
        If ContainsKey(DeviceID) Then Return Me(DeviceID)
        Return Nothing
    End Function
End Class
