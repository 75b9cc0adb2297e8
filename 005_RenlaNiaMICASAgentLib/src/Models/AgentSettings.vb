' Holds agent settings: an enabled flag, last-check and next-scheduled times, and the devices
' detected.
Namespace Models
Public Class AgentSettings

    Public Property Enabled As Boolean
    Public Property DateLastChecked As DateTime
    Public Property NextScheduledDate As DateTime
    Public Property DetectedDevices As IList(Of Device)

End Class
End Namespace
