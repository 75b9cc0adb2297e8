' Carries a batch of telemetry updates; Updates is Nothing until assigned.
Namespace Models
Public Class TelemetryUpdateRequest
    Public Property Updates As List(Of TelemetryUpdate)

End Class
End Namespace
