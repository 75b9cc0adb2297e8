Namespace Models
Public Class TelemetryResult

    Public Property ID As Guid
    ''' <summary>
    ''' Result defaults to OK when unset, since OK is the first member, valued zero.
    ''' </summary>
    Public Property Result As TelemetryUpdateResultTypes

    Public Enum TelemetryUpdateResultTypes
        OK
        [Error]
        HandledByOtherDevice
        InvalidProductRegistrationID
    End Enum

End Class
End Namespace
