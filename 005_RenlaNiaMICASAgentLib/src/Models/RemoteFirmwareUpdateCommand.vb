' Carries a firmware update for a registered product, scheduled for a given time and tracked
' through the shared command status fields.
Namespace Models
Public Class RemoteFirmwareUpdateCommand
    Inherits AgentRemoteCommand


    Public Sub New()

    End Sub
    ''' <summary>
    ''' Version and DownloadURL are not set here and must be assigned separately.
    ''' </summary>
    Public Sub New(MfpHelperID As Guid, ProductRegistrationID As Guid, FirmwareVersionID As Guid, ScheduledDateTime As DateTime, Status As CommandStatuses, StatusMessage As String)
        Me.ProductRegistrationID = ProductRegistrationID
        Me.FirmwareVersionID = FirmwareVersionID
        Me.MfpHelperID = MfpHelperID
        Me.ScheduledDateTime = ScheduledDateTime
        Me.Status = Status
        Me.StatusMessage = StatusMessage
    End Sub

    Public Property ProductRegistrationID As Guid
    Public Property FirmwareVersionID As Guid
    Public Property ScheduledDateTime As DateTime
    Public Property Version As String
    Public Property DownloadURL As String


End Class
End Namespace
