' Holds dealership data: ID, name, image and website URLs, email, supply notification option, and
' whether agents may register automatically.
Imports RenlaNia.MICASAgent.Lib.Data
Imports System.Data.SqlServerCe

Namespace Models
Public Class Dealership

    Public Property ID As Guid
    Public Property Name As String
    Public Property ImageUrl As String
    Public Property WebsiteURL As String
    Public Property Email As String
    Public Property SupplyNotificationOption As SupplyNotificationOption
    Public Property AgentAllowAutomaticRegistration As Boolean

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Sets only the ID; all other properties stay at their defaults.
    ''' </summary>
    Public Sub New(ByVal ID As Guid)
        Me.ID = ID
    End Sub

End Class
End Namespace
