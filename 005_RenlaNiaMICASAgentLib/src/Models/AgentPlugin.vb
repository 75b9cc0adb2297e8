' Identifies a plugin by ID, name and friendly name; its version is held as a System.Version and
' serialized as the string member named Version.
Imports System.Runtime.Serialization

Namespace Models
<DataContract()> _
Public Class AgentPlugin
    Public Sub New()
        ' Starts at 0.0.0 rather than Nothing.
        Version = New Version(0, 0, 0)
    End Sub

    <DataMember()>
    Public Property ID As Guid

    <DataMember()> _
    Public Property Name As String


    <DataMember()> _
    Public Property FriendlyName As String

    <IgnoreDataMember()> _
    Public Property Version As Version

    <DataMember(name:="Version")> _
    Public Property VersionString As String
        Get
            Return ToLongString(Version)
        End Get
        Set(value As String)
            Version = New Version(value)
        End Set
    End Property


End Class
End Namespace
