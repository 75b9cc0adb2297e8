' Packages one telemetry report for a device. The constructor creates the Device record and only
' the telemetry block that matches the device type, leaving the other blocks Nothing; any other
' type gets no block at all. HasData then decides whether the report carries any content.
Imports RenlaNia.MICASAgent.Lib.Data
Imports RenlaNia.MICASAgent.Lib.Models

Namespace Models
Public Class TelemetryUpdate

    Public Sub New(ByVal Type As MfpDevice.DeviceTypes)
        Me.Device = New Device
        Select Case Type
            Case MfpDevice.DeviceTypes.Aquos
                Me.AquosTelemetry = New AquosTelemetry
            Case MfpDevice.DeviceTypes.Printer
                Me.PrinterTelemetry = New PrinterTelemetry
            Case MfpDevice.DeviceTypes.Skywell
                Me.SkywellTelemetry = New SkywellTelemetry
        End Select
    End Sub

    ''' <summary>
    ''' Looks only at the first non-null block, in the order printer, Skywell, Aquos.
    ''' </summary>
    Public Function HasData() As Boolean
        If Me.PrinterTelemetry IsNot Nothing Then
            ' Printer data counts when any of its five collections is non-empty, or when
            ' ClearExistingAlerts is set. For example, no alerts, toner levels, counters, SNMP
            ' results or supply levels, with ClearExistingAlerts True, still gives True.
            Return Not ((Me.PrinterTelemetry.Alerts Is Nothing OrElse Me.PrinterTelemetry.Alerts.Count <= 0) AndAlso
                    (Me.PrinterTelemetry.TonerLevels Is Nothing OrElse Me.PrinterTelemetry.TonerLevels.Count <= 0) AndAlso
                    (Me.PrinterTelemetry.JobCounters Is Nothing OrElse Me.PrinterTelemetry.JobCounters.Count <= 0) AndAlso
                    (Me.PrinterTelemetry.SNMPResults Is Nothing OrElse Me.PrinterTelemetry.SNMPResults.Count <= 0) AndAlso
                    (Me.PrinterTelemetry.SupplyLevels Is Nothing OrElse Me.PrinterTelemetry.SupplyLevels.Count <= 0)) OrElse
                    Me.PrinterTelemetry.ClearExistingAlerts
        ElseIf Me.SkywellTelemetry IsNot Nothing Then
            ' Skywell data counts when readings, history or events are non-empty, or when a
            ' settings object is present at all, even with nothing else.
            Return (Me.SkywellTelemetry.CurrentReadings IsNot Nothing AndAlso
                Me.SkywellTelemetry.CurrentReadings.Count > 0) OrElse
                (Me.SkywellTelemetry.ReadingHistory IsNot Nothing AndAlso
                Me.SkywellTelemetry.ReadingHistory.Count > 0) OrElse
                Me.SkywellTelemetry.SkywellSettings IsNot Nothing OrElse
                (Me.SkywellTelemetry.Events IsNot Nothing AndAlso
                Me.SkywellTelemetry.Events.Count > 0)
        ElseIf Me.AquosTelemetry IsNot Nothing Then
            ' An Aquos block counts as data just by existing.
            Return True
        Else
            Return False
        End If
    End Function

    Public Property Device As Device
    Public Property PrinterTelemetry As PrinterTelemetry
    Public Property SkywellTelemetry As SkywellTelemetry
    Public Property AquosTelemetry As AquosTelemetry
End Class
End Namespace
