' Records one timestamped device event with a type and a number. Description attributes give each
' event type a readable label with spaces.
Imports System.ComponentModel

Namespace Models
Public Class SkywellEvent
    ''' <summary>
    ''' Numbering starts at 1, so an EventType left at its default of 0 matches no named member.
    ''' </summary>
    Public Enum SkywellEventTypes
        <Description("Booster Pump Blockage Fault")> BoosterPumpBlockageFault = 1
        <Description("Ozone 1 Fault")> Ozone1Fault = 2
        <Description("Ozone 2 Fault")> Ozone2Fault = 3
        <Description("Collection Door Open")> CollectionDoorOpen = 4
        <Description("Empty Tank")> EmptyTank = 5
        <Description("Ph Fault")> PhFault = 6
        <Description("Service Mode")> ServiceMode = 7
        <Description("Tds Fault")> TdsFault = 8
        <Description("UV 1 Fault")> Uv1Fault = 9
        <Description("UV 2 Fault")> Uv2Fault = 10
        <Description("Recirculation Error")> RecirculationError = 11
    End Enum
    Public Property EventDateTime As Date
    Public Property EventType As SkywellEventTypes
    ''' <summary>
    ''' Every event type shares this Double.
    ''' </summary>
    Public Property Value As Double

End Class
End Namespace
