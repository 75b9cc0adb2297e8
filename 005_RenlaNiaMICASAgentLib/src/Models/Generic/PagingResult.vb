' A page of items with a total count; Items starts empty.
Namespace Models.Generic
Public Class PagingResult(Of T)
    Public Property TotalCount As Integer

    Public Property Items As List(Of T)

    Public Sub New()
        Me.Items = New List(Of T)
    End Sub
End Class
End Namespace
