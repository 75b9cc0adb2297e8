' Holds telemetry read from an Aquos display as plain properties. Four nested enums type the
' input, signal, power and monitor states. Each enum names every integer from 0 up to its highest
' member, with Reserved entries filling the gaps, so a raw integer in that range always maps to a
' named member. A few members carry a Description attribute that gives display text different from
' the identifier. Firmware version and error code stay as strings, and usage time stays as an
' integer.
Namespace Models
Public Class AquosTelemetry

    ''' <summary>
    ''' Members run 0 to 32 without gaps, so a raw input code can be cast straight to this type.
    ''' Unknown = 0 is also the default for an unset InputMode.
    ''' </summary>
    Public Enum AquosInputModes As Integer
        Unknown = 0
        DVI_D = 1
        PC_D_SUB = 2
        AV_Component = 3
        AV_Video = 4
        Reserved = 5
        PC_RGB = 6
        AV_DVI_D = 7
        AV_S_VIDEO = 8
        AV_HMDI = 9
        PC_HDMI = 10
        USB = 11
        HDMI2_AV = 12
        HDMI2_PC = 13
        DisplayPort = 14
        HDMI_DUAL = 15
        D_SUB2 = 16
        HDMI3_AV = 17
        HDMI3_PC = 18
        WhiteBoard = 19
        Wireless = 20
        [Option] = 21
        Reserved_22 = 22
        Reserved_23 = 23
        Reserved_24 = 24
        Reserved_25 = 25
        Reserved_26 = 26
        Reserved_27 = 27
        Reserved_28 = 28
        Reserved_29 = 29
        Reserved_30 = 30
        Reserved_31 = 31
        Reserved_32 = 32
    End Enum

    Public Enum AquosSignalStates As Integer
        Unknown = 0
        Reserved_1 = 1
        ''' <summary>
        ''' Only SignalPresent and NoSignal carry Description text, so code that reads display names
        ''' from the attribute gets it for these two alone.
        ''' </summary>
        <ComponentModel.Description("Signal Present")> SignalPresent = 2
        Reserved_3 = 3
        Reserved_4 = 4
        <ComponentModel.Description("No Signal")> NoSignal = 5
        Reserved_6 = 6
        Reserved_7 = 7
        Reserved_8 = 8
        Reserved_9 = 9
        Reserved_10 = 10
    End Enum

    Public Enum AquosPowerStates As Integer
        Unknown = 0
        Reserved_1 = 1
        <ComponentModel.Description("On")> [On] = 2
        Reserved_3 = 3
        ''' <summary>
        ''' WaitForInput is shown as "On (Standby)", so its display text differs from both its
        ''' identifier and its value name.
        ''' </summary>
        <ComponentModel.Description("On (Standby)")> WaitForInput = 4
        <ComponentModel.Description("Off")> Off = 5
        Reserved_6 = 6
        Reserved_7 = 7
        Reserved_8 = 8
        Reserved_9 = 9
        Reserved_10 = 10
    End Enum

    Public Enum AquosMonitorStates As Integer
        Unknown = 0
        Reserved_1 = 1
        Reserved_2 = 2
        Reserved_3 = 3
        Reserved_4 = 4
        [Error] = 5
        Reserved_6 = 6
        Reserved_7 = 7
        Normal = 8
        Reserved_9 = 9
        Reserved_10 = 10
    End Enum

    ''' <summary>
    ''' Each state property is 0 (Unknown) until it is set, because the first member of each enum is
    ''' 0.
    ''' </summary>
    Public Property InputMode As AquosInputModes
    Public Property SignalStatus As AquosSignalStates
    Public Property FirmwareVersion As String
    Public Property PowerStatus As AquosPowerStates
    Public Property MonitorStatus As AquosMonitorStates
    Public Property ErrorCode As String
    Public Property UsageTime As Integer

End Class
End Namespace
