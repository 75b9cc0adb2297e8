' Enumerates remote discovery command types, numbered from zero to four.
Namespace Proxy
Public Class RemoteDiscoveryCommand
    Public Enum CommandTypes As Integer
        Add = 0
        Update = 1
        Delete = 2
        ScanRange = 3
        ScanDetected = 4
    End Enum
End Class
End Namespace
