Imports System.Data.Common
Imports System.Data.Sql
Imports System.Data.SqlServerCe
Imports System.Runtime.Serialization

Namespace Data
    ''' <summary>
    ''' Only the members marked DataMember are serialized.
    ''' </summary>
    <DataContract()> Public Class StatusData
        Public Enum StatusStates
            NotUpgrading = 0
            Upgrading = 1
            ''' <summary>
            ''' 2 through 6 are the upgrader's steps, which it reports while the agent is stopped.
            ''' Renaming members changes the serialized form.
            ''' </summary>
            StoppingMICASAgent = 2
            UninstallAgentService = 3
            CopyingFiles = 4
            InstallAgentService = 5
            StartingMICASAgent = 6
            Complete = 7
        End Enum
        <DataMember()> Public Property CurrentState As StatusStates = StatusStates.NotUpgrading
        <DataMember()> Public Property PercentComplete As Integer = 0
    End Class

End Namespace
