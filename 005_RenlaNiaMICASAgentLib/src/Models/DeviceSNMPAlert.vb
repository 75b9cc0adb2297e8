Namespace Models

    ''' <summary>
    ''' An alert of one device as the cloud's alert history returns it.
    ''' </summary>
    Public Class DeviceSNMPAlert
        Inherits SNMPAlert

        Public Property ID As Guid
        Public Property DeviceID As Guid
        Public Property DateAdded As DateTime

    End Class

End Namespace
