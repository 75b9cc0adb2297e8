' Extends the device base with alert data: the SNMP alert history count, mono and color output
' sheet counters, maintenance tasks and machine states. It also defines the report sort orders.
' ConvertSortOrder turns a string into a sort order, and AddToner builds the toner level list one
' reading at a time.
Imports System.ComponentModel
Imports System.Data.SqlServerCe
Imports RenlaNia.MICASAgent.Lib.Data

Namespace Models
Public Class DeviceAlert : Inherits DeviceBase

    Public Enum ReportAlertSortOrders As Integer
        <Description("Customer/Name")> Customer = 1
        <Description("Model/Name")> Model = 2
        SerialNumber = 3
        Location = 4
        TonerLevelCyan = 5
        TonerLevelMagenta = 6
        TonerLevelYellow = 7
        TonerLevelBlack = 8
        OutputCountMonochrome = 9
        OutputCountColor = 10
        Manufacturer = 11
    End Enum

    ''' <summary>
    ''' Enum.IsDefined with a string matches member names exactly, so "Customer" maps to Customer,
    ''' but "customer" or a numeric string such as "1" falls back to Model. A Nothing value makes
    ''' Enum.IsDefined throw rather than fall back.
    ''' </summary>
    Public Shared Function ConvertSortOrder(ByVal Value As String) As ReportAlertSortOrders
        If [Enum].IsDefined(GetType(ReportAlertSortOrders), Value) Then
            Return CType([Enum].Parse(GetType(ReportAlertSortOrders), Value), ReportAlertSortOrders)
        Else
            Return ReportAlertSortOrders.Model
        End If
    End Function

    Public Property SNMPAlertHistoryCount As Integer
    Public Property MonochromeOutputSheetCounter As Integer
    Public Property FullColorOutputSheetCounter As Integer
    ''' <summary>
    ''' Both lists are created at construction, so callers can add items without checking for
    ''' Nothing.
    ''' </summary>
    Public Property MaintenanceTasks As New List(Of DeviceAlertMaintenanceTask)
    Public Property MachineStates As New List(Of ResourceMachineState)

    Public Sub AddToner(ByVal Type As TonerLevel.TonerTypes, ByVal TonerRemaining As Integer, ByVal TonerNumber As Integer, ByVal TonerDate As DateTime)
        Dim objTonerLevel As New TonerLevel
        ' A reading of -1 is dropped, so no toner level entry is added for that toner.
        If TonerRemaining = -1 Then Exit Sub

        objTonerLevel.TonerType = Type
        objTonerLevel.TonerRemaining = TonerRemaining
        objTonerLevel.DateTime = TonerDate
        ' The list is created on first use, so the first valid reading starts it and later
        ' readings append in call order.
        If Me.LatestTonerLevelList Is Nothing Then Me.LatestTonerLevelList = New List(Of TonerLevel)
        Me.LatestTonerLevelList.Add(objTonerLevel)
    End Sub

End Class
End Namespace
