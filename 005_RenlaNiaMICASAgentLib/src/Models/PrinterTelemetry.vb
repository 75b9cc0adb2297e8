' Groups several lists of printer readings with a flag that says whether existing alerts should be
' cleared. Each list is Nothing until it is assigned.
Namespace Models
Public Class PrinterTelemetry
    Public Property TonerLevels As List(Of TonerLevel)
    Public Property SNMPResults As List(Of SNMPResult)
    Public Property ClearExistingAlerts As Boolean
    Public Property Alerts As List(Of SNMPAlert)
    Public Property SupplyLevels As List(Of SNMPSupplyLevel)
    Public Property JobCounters As List(Of JobCounter)
End Class
End Namespace
