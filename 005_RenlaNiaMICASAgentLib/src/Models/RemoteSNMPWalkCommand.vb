' Describes an SNMP walk request for a detected device at an IP address, with that device's
' identity and organisation. GetSNMPWalk returns the stored walk text.
Namespace Models
Public Class RemoteSNMPWalkCommand
    Inherits AgentRemoteCommand
    Private mstrSNMPWalk As String

    ''' <summary>
    ''' This is the only constructor, so every instance needs the helper ID, device ID, address and
    ''' status when it is created.
    ''' </summary>
    Public Sub New(MfpHelperID As Guid, DetectedDeviceID As Guid, IPAddress As String, Status As CommandStatuses, StatusMessage As String)
        Me.MfpHelperID = MfpHelperID
        Me.DetectedDeviceID = DetectedDeviceID
        Me.IPAddress = IPAddress
        Me.Status = Status
        Me.StatusMessage = StatusMessage
    End Sub
    Public Property DetectedDeviceID As Guid
    Public Property IPAddress As String
    Public Property Manufacturer As String
    Public Property ModelName As String
    Public Property SerialNumber As String
    Public Property AddedByIndex As Integer
    Public Property OrganisationID As Guid


    Public Function GetSNMPWalk() As String
        Return Me.mstrSNMPWalk
    End Function

End Class
End Namespace
