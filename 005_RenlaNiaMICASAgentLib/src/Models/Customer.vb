' Holds customer data: an ID, name, account code and the ID of its dealership.
Namespace Models
Public Class Customer

    Public Property ID As Guid
    Public Property Name As String
    Public Property DealershipID As Guid
    Public Property AccountCode As String

    Public Sub New()
    End Sub

    Public Sub New(ByVal ID As Guid)
        Me.ID = ID
    End Sub

End Class
End Namespace
