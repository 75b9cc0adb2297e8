' Bundles telemetry results with a pending-commands flag; Results starts as an empty list.
Namespace Models

    Public Class TelemetryResponse

        Public Sub New()
            Me.Results = New List(Of TelemetryResult)
        End Sub

        Public Property HasPendingCommands As Boolean

        Public Property Results As List(Of TelemetryResult)

    End Class

End Namespace
