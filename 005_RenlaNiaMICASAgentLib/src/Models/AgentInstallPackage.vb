' Describes one install package of a plugin for data-contract serialization. Each version is held
' as a System.Version and sent as text through a paired string property that converts on every get
' and set. Enabled is sent as an integer in the same way. The typed properties are ignored, so the
' wire names stay Version, PrerequisiteAgent and so on.
Imports System.Runtime.Serialization
Imports System.ComponentModel

Namespace Models
<DataContract()> _
Public Class AgentInstallPackage
    ''' <summary>
    ''' Any is 0, X86 is 1 and AMD64 is 2; IOT_ARM32 is 4, IOT_ARM64 is 8, and All is 7, the bitwise
    ''' union of 1, 2 and 4, which leaves out 8.
    ''' </summary>
    Public Enum Bitnesses
        <Description("Any (X86/AMD64)")> _
        Any
        <Description("32-bit (X86)")> _
        X86
        <Description("64-bit (AMD64)")> _
        AMD64
        <Description("IOT ARM (ARM32)")> _
        IOT_ARM32 = 4
        <Description("IOT ARM (ARM64)")> _
        IOT_ARM64 = 8
        <Description("All")> _
        All = 7
    End Enum

    <DataMember()> _
    Public Property ID As Guid
    <DataMember()> _
    Public Property PluginID As Guid

    <IgnoreDataMember()> _
    Public Property Version As Version = New Version(0, 0, 0)

    <DataMember(name:="Version")> _
    Public Property VersionString As String
        Get
            Return ToLongString(Version)
        End Get
        Set(value As String)
            ' New Version throws on Nothing, on text with fewer than two or more than four parts,
            ' and on non-numeric parts, so malformed input throws here and in the other version
            ' setters.
            Version = New Version(value)
        End Set
    End Property

    <IgnoreDataMember()> _
    Public Property PrerequisiteAgent As Version = New Version(0, 0, 0)

    <DataMember(name:="PrerequisiteAgent")> _
    Public Property PrerequisiteAgentString As String
        Get
            Return ToLongString(PrerequisiteAgent)
        End Get
        Set(value As String)
            PrerequisiteAgent = New Version(value)
        End Set
    End Property

    <IgnoreDataMember()> _
    Public Property PrerequisitePlugin As Version = New Version(0, 0, 0)

    <DataMember(name:="PrerequisitePlugin")> _
    Public Property PrerequisitePluginString As String
        Get
            Return ToLongString(PrerequisitePlugin)
        End Get
        Set(value As String)
            PrerequisitePlugin = New Version(value)
        End Set
    End Property

    <DataMember()>
    Public Property PrerequisiteNetFramework As Integer

    <IgnoreDataMember()> _
    Public Property PrerequisiteNetFrameworkVersion As Version = New Version(0, 0, 0)

    <DataMember(name:="PrerequisiteNetFrameworkVersion")> _
    Public Property PrerequisiteNetFrameworkVersionString As String
        Get
            Return ToLongString(PrerequisiteNetFrameworkVersion)
        End Get
        Set(value As String)
            PrerequisiteNetFrameworkVersion = New Version(value)
        End Set
    End Property

    <IgnoreDataMember()>
    Public Property Enabled As Boolean

    <DataMember(name:="Enabled")>
    Public Property EnabledBoolean As Integer
        Get
            ' True becomes 1 and False becomes 0; on set, any non-zero value, such as 2, reads
            ' back as True and is sent again as 1.
            Return Convert.ToInt32(Enabled)
        End Get
        Set(value As Integer)
            Me.Enabled = Convert.ToBoolean(value)
        End Set
    End Property

    <DataMember()>
    Public Property Bitness As Bitnesses

    <DataMember()>
    Public Property FileName As String

    <DataMember()>
    Public Property Path As String

End Class
End Namespace
