' Records one installation of an install package against an installed upgrade and how it was
' triggered. Each UpdateMethods value carries display text in a Description attribute.
Imports System.ComponentModel ' For DescriptionAttribute 

Namespace Models
Public Class AgentUpdateHistory

    ''' <summary>
    ''' With no explicit values, these are 0, 1 and 2 in declaration order.
    ''' </summary>
    Public Enum UpdateMethods
        <Description("Automatic")>
        Automatic

        <Description("User Initiated")>
        UserInitiated

        <Description("Manual File Upload")>
        ManualFileUpload
    End Enum

    Public Property ID As Guid
    Public Property InstalledAgentUpgradeID As Guid
    Public Property AgentInstallPackageID As Guid
    Public Property InstallationDate As DateTime
    Public Property UpdateMethod As UpdateMethods
    Public Property Version As System.Version
    Public Property FileName As String
End Class
End Namespace
