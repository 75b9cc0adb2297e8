' Holds a device's sheet, scan, print, copy and fax counters and its remaining toner for four
' colours as plain integers, with no logic.
Namespace Models
Public Class DeviceSummary
    Public Property MonochromeOutputSheetCounter As Integer
    Public Property ScanCounter As Integer
    Public Property FullColorOutputSheetCounter As Integer

    Public Property BlackPrintCounter As Integer
    Public Property ColorPrintCounter As Integer

    Public Property BlackCopyCounter As Integer
    Public Property ColorCopyCounter As Integer

    Public Property FaxCounter As Integer

    ''' <summary>
    ''' Nothing here checks the range of these toner values.
    ''' </summary>
    Public Property TonerRemainingBlack As Integer
    Public Property TonerRemainingCyan As Integer
    Public Property TonerRemainingMagenta As Integer
    Public Property TonerRemainingYellow As Integer

End Class
End Namespace
