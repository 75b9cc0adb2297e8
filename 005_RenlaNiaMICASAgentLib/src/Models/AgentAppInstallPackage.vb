' Bundles an install package with its plugin for data-contract serialization; the constructor
' creates both, so ID, read through from the package, works on a new object.
Imports System.Runtime.Serialization

Namespace Models
<DataContract()> _
Public Class AgentAppInstallPackage
    Public Sub New()


        ' New bundles start valid, and IsValid has no DataMember, so it is not serialized.
        _IsValid = True

        AgentInstallPackage = New AgentInstallPackage
        AgentPlugin = New AgentPlugin
    End Sub

    Public ReadOnly Property ID As Guid
        Get
            Return AgentInstallPackage.ID
        End Get
    End Property

    Public Property IsValid As Boolean


#Region "Children"
    <DataMember()> _
    Public Property AgentPlugin As AgentPlugin

    <DataMember()> _
    Public Property AgentInstallPackage As AgentInstallPackage
#End Region
End Class
End Namespace
