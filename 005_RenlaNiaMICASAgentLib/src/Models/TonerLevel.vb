Imports System.ComponentModel

Namespace Models
Public Class TonerLevel
    Public Property TonerType As TonerTypes
    Public Property TonerRemaining As Integer
    Public Property TonerLow As Boolean
    Public Property PrintCount As Integer
    Public Property [DateTime] As Date
    Public Property SKU As String

    Public Enum TonerTypes
        <Bindable(False)>
        <Description("N/A")>
        NotApplicable = -1
        Black
        Cyan
        Magenta
        Yellow
    End Enum

End Class
End Namespace
