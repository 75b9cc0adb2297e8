''' <summary>
''' Contract for a named, versioned service that can be started, stopped and asked to run a check
''' immediately.
''' </summary>
Public Interface IMICASAgentService

    ReadOnly Property Name As String
    ReadOnly Property FriendlyName As String
    ReadOnly Property Version As Version

    Sub Start()
    Sub [Stop]()

    Sub CheckNow()

End Interface
