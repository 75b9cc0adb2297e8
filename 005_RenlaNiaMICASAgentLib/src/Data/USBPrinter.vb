' Holds plain data about a printer and about one print job on it. Neither class has logic, so
' filling and checking the values is left to the code that creates them.
Namespace Data
    Public Class USBPrinter
        Public Property ComputerName As String
        Public Property PrinterName As String
        Public Property Port As String
        Public Property Manufacturer As String
        Public Property Model As String
        Public Property Serial As String
        Public Property CanDuplex As Boolean
        Public Property SupportsColor As Boolean
    End Class

    Public Class USBPrinterJob
        Public Property JobID As Integer

        Public Property TotalPages As Integer

        Public Property Copies As Integer

        ''' <summary>
        ''' Color is a single flag per job, unlike the per-ColorTypes values kept in Limit.
        ''' </summary>
        Public Property Color As Boolean

        Public Property CreationTime As DateTime
    End Class
End Namespace
