' Pairs a manufacturer name with a regular-expression pattern string, both set by the constructor
' and writable later.
Imports RenlaNia.MICASAgent.Lib.Data



Public Class Pattern

    Public Property Manufacturer As String

    Public Property RegExPattern As String

    Public Sub New(ByVal Manufacturer As String, ByVal RegExPattern As String)
        Me.Manufacturer = Manufacturer
        Me.RegExPattern = RegExPattern
    End Sub

End Class
