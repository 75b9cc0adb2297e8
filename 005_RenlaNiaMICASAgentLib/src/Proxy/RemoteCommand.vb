' Status codes for remote commands: pending, three retry steps, then success, error or cancelled.
Namespace Proxy
Public Class RemoteCommand
    Public Enum CommandStatuses As Integer
        Pending = 0
        Retry1 = 1
        Retry2 = 2
        Retry3 = 3
        Success = 99
        [Error] = 100
        Cancelled = 101
    End Enum
End Class
End Namespace
