' List of items plus a TotalCount kept apart from its Count.
Namespace OData
Public Class GenericResultsList(Of T)
    Inherits List(Of T)
    Implements ICountable

    Public Property TotalCount As Integer Implements ICountable.TotalCount

End Class
End Namespace
