' Holds a list of toner types from TonerLevel.TonerTypes.
Namespace Models
Public Class TonerOrder
    Public Property TonerTypes As List(Of TonerLevel.TonerTypes)
End Class
End Namespace
