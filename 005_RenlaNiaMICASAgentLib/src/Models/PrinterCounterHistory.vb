
' Holds a device's start and finish counter readings for a period, together with the sort keys a
' counter history listing accepts. ConvertSortOrder turns a key name into that enum and falls back
' to Model for any name it does not recognise.
Namespace Models
Public Class PrinterCounterHistory
    Inherits DeviceBase
    Public Enum PrinterCounterHistorySortOrders
        Customer
        Model
        Serial
        Location
        MachineID
        StartMonoCount
        StartColorCount
        StartTotalCount
        EndMonoCount
        EndColorCount
        EndTotalCount
        PeriodMonoCount
        PeriodColorCount
        PeriodTotalCount
        StartScanCount
        EndScanCount
        PeriodScanCount
        Manufacturer
    End Enum
    ''' <summary>
    ''' Name matching is case-sensitive, so "serial" and "2" both return Model. A Nothing value
    ''' makes IsDefined throw.
    ''' </summary>
    Public Shared Function ConvertSortOrder(Value As String) As PrinterCounterHistorySortOrders
        If System.Enum.IsDefined(GetType(PrinterCounterHistorySortOrders), Value) Then
            Return CType([Enum].Parse(GetType(PrinterCounterHistorySortOrders), Value), PrinterCounterHistorySortOrders)
        Else
            Return PrinterCounterHistorySortOrders.Model
        End If
    End Function
    Public Class CounterValues
        Public Property Monochrome As Integer
        Public Property Color As Integer
        Public Property Scanner As Integer
        ''' <summary>
        ''' Scanner is left out, so Color 10 and Monochrome 5 give 15.
        ''' </summary>
        Public ReadOnly Property PrintTotal As Integer
            Get
                Return Me.Color + Me.Monochrome
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Both readings start as new zeroed instances, so callers can set their fields without
    ''' checking for Nothing.
    ''' </summary>
    Public Property StartCounter As CounterValues = New CounterValues
    Public Property FinishCounter As CounterValues = New CounterValues
End Class
End Namespace
