Namespace Models
''' <summary>
''' Holds only a Guid ID and a Name, with no logic or validation.
''' </summary>
Public Class ProductModel
    Public Property ID As Guid
    Public Property Name As String
End Class
End Namespace
