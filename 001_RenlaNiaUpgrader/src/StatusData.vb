' Serializable carrier for the upgrade's current state and percent complete; a new instance starts
' in Upgrading, not NotUpgrading.
Imports System.Runtime.Serialization


<DataContract()> _
Public Class StatusData

    ''' <summary>
    ''' Declaration order matters: Main compares states with less-than to decide whether the agent
    ''' still needs restarting.
    ''' </summary>
    Public Enum StatusStates
        NotUpgrading
        Upgrading
        StoppingMICASAgent
        UninstallAgentService
        CopyingFiles
        InstallAgentService
        StartingMICASAgent
        Complete
    End Enum

    Public Sub New()
        Me.CurrentState = StatusData.StatusStates.Upgrading
    End Sub

    <DataMember()> _
    Public Property CurrentState As StatusStates

    <DataMember()> _
    Public Property PercentComplete As Integer

End Class
