' Models networked devices for serialization: an abstract base holds identity, network, product,
' customer, firmware, SNMP query and toner data. A meter subclass adds two page-counter snapshots,
' a start and a finish. Both snapshots are created on construction, so they are never Nothing. A
' nested enum lists the columns by which meter records can be sorted.
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports Newtonsoft.Json

Namespace Models
    Public MustInherit Class DeviceBase
        Public Property ID As Guid
        Public Property Name As String
        Public Property Location As String
        Public Property NetworkAddress As String
        Public Property MACAddress As String
        Public Property Manufacturer As String
        Public Property Product As Product
        Public Property Model As ProductModel
        Public Property SerialNumber As String
        Public Property MachineCode As String
        Public Property MachineID As String
        Public Property Customer As Customer
        Public Property LatestAvailableFirmwareVersion As AvailableFirmwareVersion
        Public Property CurrentFirmwareVersion As FirmwareVersion
        Public Property SNMPQueries As List(Of SNMPQuery)
        Public Property LatestTonerLevelList As List(Of TonerLevel)
    End Class

    ''' <summary>
    ''' Struttura che mantiene il conteggio delle pagine stampate assolute (tramite SNMP)
    ''' </summary>
    Public Class DeviceMeter
        Inherits DeviceBase

        Property StartCounter As New CounterValues

        Property FinishCounter As New CounterValues

        Public Class CounterValues
            Property Monochrome As Integer
            Property Color As Integer
            Property Scanner As Integer
            ''' <summary>
            ''' Scanner is left out of the total: for example, Monochrome 120 and Color 30 give 150
            ''' whatever Scanner holds. Integer addition raises OverflowException if the sum exceeds
            ''' the Int32 range.
            ''' </summary>
            Public ReadOnly Property PrintTotal As Integer
                Get
                    Return Color + Monochrome
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Each member has an explicit value. Only Customer and Model carry Description text, each
        ''' naming two fields.
        ''' </summary>
        Public Enum DeviceMeterSortOrders As Integer
            <Description("Customer/Name")> Customer = 0
            <Description("Model/Name")> Model = 1
            SerialNumber = 2
            Location = 3
            MachineID = 4
            StartMonoCount = 5
            StartColorCount = 6
            StartTotalCount = 7
            EndMonoCount = 8
            EndColorCount = 9
            EndTotalCount = 10
            PeriodMonoCount = 11
            PeriodColorCount = 12
            PeriodTotalCount = 13
            StartScanCount = 14
            EndScanCount = 15
            PeriodScanCount = 16
            Manufacturer = 17

        End Enum
    End Class


End Namespace
