' Flat record of one app update, taking its bitness, update method and status from the enums
' declared in AgentInstallPackage, AgentUpdateHistory and InstalledAgentUpgrade.
Namespace Models
Public Class AgentAppUpdateHistory

    Public Property ID As Guid
    Public Property MFPHelperID As Guid
    Public Property Bitness As AgentInstallPackage.Bitnesses

    Public Property AppName As String
    Public Property AppVersion As String
    Public Property UpdateMethod As AgentUpdateHistory.UpdateMethods
    Public Property FileName As String
    Public Property InstallationDate As DateTime
    Public Property Status As InstalledAgentUpgrade.AgentAppStatus

End Class
End Namespace
