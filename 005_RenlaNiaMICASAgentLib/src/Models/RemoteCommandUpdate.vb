' Copies a command's ID, status and message and records its runtime class name as CommandType, so
' a subclass reports its own name.
Namespace Models
Public Class RemoteCommandUpdate
    Inherits AgentRemoteCommand

    Public Sub New()

    End Sub
    Public Sub New(ByVal Command As AgentRemoteCommand)
        ID = Command.ID
        Status = Command.Status
        StatusMessage = Command.StatusMessage
        CommandType = Command.GetType().Name
    End Sub

    Public Property CommandType As String
End Class
End Namespace
