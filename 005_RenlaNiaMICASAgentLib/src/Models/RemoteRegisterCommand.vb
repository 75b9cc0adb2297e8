' Asks an agent to register a detected device. The constructor sets only the IDs and status, and
' leaves manufacturer, model name and serial number to be filled in later.
Namespace Models
Public Class RemoteRegisterCommand
    Inherits AgentRemoteCommand

    Public Sub New()

    End Sub
    Public Sub New(MfpHelperID As Guid, DetectedDeviceID As Guid, Status As CommandStatuses, StatusMessage As String)
        Me.DetectedDeviceID = DetectedDeviceID
        Me.MfpHelperID = MfpHelperID
        Me.Status = Status
        Me.StatusMessage = StatusMessage
    End Sub

    Public Property DetectedDeviceID As Guid
    Public Property Manufacturer As String
    Public Property ModelName As String
    Public Property SerialNumber As String

End Class
End Namespace
