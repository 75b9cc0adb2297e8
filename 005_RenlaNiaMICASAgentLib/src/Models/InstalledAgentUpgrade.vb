' Records a plugin installed for an MFPHelperID, with its install date, status and current
' version. The version is kept as a System.Version and exposed as text through
' CurrentVersionString.
Imports System.Runtime.Serialization

Namespace Models
Public Class InstalledAgentUpgrade

    ''' <summary>
    ''' Disabled is 0 and Enabled is 1.
    ''' </summary>
    Enum AgentAppStatus
        Disabled
        Enabled
    End Enum

    Public Property ID As Guid
    Public Property MFPHelperID As Guid
    Public Property PluginID As Guid
    Public Property InstallationDate As DateTime
    Public Property Status As AgentAppStatus

#Region "Children"
    Public Property AgentPlugin As AgentPlugin
    ''' <summary>
    ''' Excluded from serialization; CurrentVersionString carries the same value as text.
    ''' </summary>
    <IgnoreDataMember()>
    Public Property CurrentVersion As Version

    Public Property CurrentVersionString As String
        Get
            Return ToLongString(CurrentVersion)
        End Get
        Set(value As String)
            ' Throws on Nothing or malformed version text.
            CurrentVersion = New Version(value)
        End Set
    End Property

#End Region

    Public Sub New()
        AgentPlugin = New AgentPlugin
    End Sub

End Class
End Namespace
