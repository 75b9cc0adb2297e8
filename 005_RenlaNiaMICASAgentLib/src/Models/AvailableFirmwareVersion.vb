' Describes one firmware release offered for download: its ID, version, description and download
' URL.
Namespace Models
Public Class AvailableFirmwareVersion

    Public Property ID As Guid
    Public Property Version As String
    Public Property Description As String
    Public Property DownloadUrl As String

End Class
End Namespace
