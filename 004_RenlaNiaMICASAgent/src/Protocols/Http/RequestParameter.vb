' Holds one header or parameter as a field name and value pair.
Namespace Protocols.Http
Public Class RequestParameter
    Public Property Field As String
    Public Property Value As String
    Public Sub New(Field As String, Value As String)
        Me.Field = Field
        Me.Value = Value
    End Sub
End Class
End Namespace
