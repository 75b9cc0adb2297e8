' Describes a product by ID, name and manufacturer, with its models.
Namespace Models
Public Class Product
    Public Property ID As Guid
    Public Property Name As String
    Public Property Manufacturer As String
    Public Property Models As List(Of ProductModel)
End Class
End Namespace
