' Pairs one reading type with one numeric value. Each reading needs its own object.
Namespace Models
Public Class SkywellReading
    ''' <summary>
    ''' Numbering starts at 1, so an unset ReadingType of 0 matches no named member.
    ''' </summary>
    Public Enum SkywellReadingTypes As Integer
        AmbientHumidity = 1
        AmbientTemperature = 2
        ColdTankLevel = 3
        ColdTemperature = 4
        CollectionTankLevel = 5
        FanSpeed = 6
        DehumidifierFanLoad = 7
        HeatSinkTemperature = 8
        HotTankBottomTemperature = 9
        HotTankTopTemperature = 10
        HotTemperature = 11
        HotWaterLevel = 12
        PhValue = 13
        UV1SensorValue = 14
        UV2SensorValue = 15
        WaterDispensed = 16
        WaterGenerated = 17
        BoosterPumpBlockageCounterMax = 18
        DefrostTemperature = 19
    End Enum
    Public Property ReadingType As SkywellReadingTypes
    ''' <summary>
    ''' Every kind of reading, from temperatures to fan speed, uses this one Double.
    ''' </summary>
    Public Property Value As Double
End Class
End Namespace
