Namespace Models
''' <summary>
''' Metering/Monitoring Telemetry Data
''' </summary>
''' <remarks>
''' This telemetry object represents everything that should be sent to the screen from the controller
''' </remarks>
Public Class SkywellTelemetry
    Public Property SkywellSettings As SkywellSettings
    ''' <summary>
    ''' None of these lists is created here; each stays Nothing until the controller assigns it.
    ''' </summary>
    Public Property CurrentReadings As List(Of SkywellReading)
    Public Property ReadingHistory As List(Of SkywellReadingHistory)
    Public Property Events As List(Of SkywellEvent)
End Class
End Namespace
