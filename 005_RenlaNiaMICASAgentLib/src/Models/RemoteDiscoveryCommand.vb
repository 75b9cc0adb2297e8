' Carries a discovery command for an agent: an address range, a name, a schedule and SNMP data.
' Command and ScheduleIntervalType are stored as Integer, so the CommandTypes and IntervalTypes
' enums give them their meanings.
Namespace Models
Public Class RemoteDiscoveryCommand
    Inherits AgentRemoteCommand

    Public Enum CommandTypes
        Add
        Update
        Delete
        ScanRange
        ScanDetected
    End Enum
    Public Enum IntervalTypes
        None
        Daily
        Weekly
        Monthly
    End Enum

    Public Sub New()

    End Sub
    ''' <summary>
    ''' The CommandTypes argument is stored as its Integer value, so ScanRange becomes 3. Range,
    ''' name, schedule and SNMP fields keep their defaults.
    ''' </summary>
    Public Sub New(MfpHelperID As Guid, Command As CommandTypes, Status As CommandStatuses, StatusMessage As String)
        Me.MfpHelperID = MfpHelperID
        Me.Command = Command
        Me.Status = Status
        Me.StatusMessage = StatusMessage
    End Sub

    Public Property RangeStart As String
    Public Property RangeEnd As String
    Public Property Name As String
    Public Property Command As Integer
    Public Property ScheduleIntervalType As Integer
    Public Property ScheduleIntervalValue As Integer
    Public Property ScheduleIntervalData As String
    Public Property SNMPData As String
    Public Property DateLastExecuted As DateTime

End Class

End Namespace
