' Holds one firmware version as unparsed text.
Namespace Models
Public Class FirmwareVersion
    Public Property Version As String
End Class
End Namespace
