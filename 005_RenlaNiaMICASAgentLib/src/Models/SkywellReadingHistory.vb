' Gives the minimum, maximum and average of one reading type for one date.
Namespace Models
Public Class SkywellReadingHistory
    Public Property ReadingDate As Date
    Public Property ReadingType As SkywellReading.SkywellReadingTypes
    Public Property Min As Double
    Public Property Max As Double
    Public Property Average As Double
End Class
End Namespace
