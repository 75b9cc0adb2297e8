' Holds one device's settings: version text, integer set points and limits, on/off flags and a
' refresh-mode end time. It has no logic that ties the flags to the other values.
Namespace Models
Public Class SkywellSettings
    ''' <summary>
    ''' Both versions stay free text and are not parsed.
    ''' </summary>
    Public Property AppVersion As String
    Public Property FirmwareVersion As String
    Public Property BoosterPumpMax As Integer
    Public Property BoosterPumpPrimeTime As Integer
    Public Property ColdTankSetPoint As Integer
    Public Property HotTankSetPoint As Integer

    Public Property IsCollectionToStorageTankOn As Boolean

    Public Property IsCoolerCompressorOn As Boolean
    Public Property IsDefrostOn As Boolean
    Public Property IsDehumidifierOn As Boolean
    Public Property IsHotTankOn As Boolean
    Public Property IsNegativeIonOn As Boolean
    Public Property IsOzoneOn As Boolean
    Public Property IsRecirculationOn As Boolean
    Public Property IsRefreshModeOn As Boolean
    Public Property IsServiceModeOn As Boolean
    Public Property IsUVColdTankOn As Boolean
    Public Property IsUVCollectionTankOn As Boolean
    ''' <summary>
    ''' This Date is not nullable, so an unset value reads as Date.MinValue, not as missing.
    ''' </summary>
    Public Property RefreshModeEndTime As Date

    Public Property UvColdMaxFiltrationValue As Integer
    Public Property UvColdMaxRecirculationValue As Integer
    Public Property UvCollectionMaxValue As Integer
    Public Property UvColdSensorFaultMinimum As Integer
    Public Property UvCollectionSensorFaultMinimum As Integer
    ''' <summary>
    ''' A plain integer, with no enum here to name its values.
    ''' </summary>
    Public Property WaterTypeBeingDispensed As Integer

End Class
End Namespace
