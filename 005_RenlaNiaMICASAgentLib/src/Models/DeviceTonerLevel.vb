' Describes one device's toner state, with sort keys for lists of such devices. ConvertSortOrder
' turns a text sort key into the enum. AddToner builds the toner list one colour at a time, and
' SetSKU can then label a colour already added.
Imports System.ComponentModel
Namespace Models
Public Class DeviceTonerLevel
    Inherits DeviceBase

    ''' <summary>
    ''' Description attributes give display text for two keys. The rest use their member names.
    ''' </summary>
    Public Enum DeviceTonerLevelSortOrders
        reserved = 0
        <Description("Model/Name")> Model = 1
        SerialNumber = 2
        MachineID = 3
        MachineCode = 4
        Location = 5
        <Description("Customer/Name")> Customer = 6
        TonerCyan = 7
        TonerMagenta = 8
        TonerYellow = 9
        TonerBlack = 10
        MonoCount = 11
        ColorCount = 12
        TotalCount = 13
        ScanCount = 14
        Manufacturer = 15
    End Enum

    ''' <summary>
    ''' IsDefined matches member names only, so "TonerCyan" gives 7. "7", a misspelling or an empty
    ''' string falls back to Model. "reserved" is a defined name, so it gives 0.
    ''' </summary>
    Public Shared Function ConvertSortOrder(ByVal Value As String) As DeviceTonerLevelSortOrders
        If [Enum].IsDefined(GetType(DeviceTonerLevelSortOrders), Value) Then
            Return CInt([Enum].Parse(GetType(DeviceTonerLevelSortOrders), Value))
        Else
            Return DeviceTonerLevelSortOrders.Model
        End If
    End Function

    Public Property MonochromeOutputSheetCounter As Integer
    Public Property ScanCounter As Integer
    Public Property FullColorOutputSheetCounter As Integer
    Public Property LastManualOrderDate As Date?

    ''' <summary>
    ''' A reading of -1 adds nothing. Any other value, including 0, becomes a new entry, and the
    ''' list is created on first use.
    ''' </summary>
    Public Sub AddToner(ByVal Type As TonerLevel.TonerTypes, ByVal TonerRemaining As Integer, TonerReadingDate As Date, ByVal ShippingTrackingID As Integer)
        Dim Toner = New TonerLevel
        If (TonerRemaining = -1) Then Return

        If (LatestTonerLevelList Is Nothing) Then LatestTonerLevelList = New List(Of TonerLevel)

        Toner.TonerType = Type
        Toner.TonerRemaining = TonerRemaining
        Toner.DateTime = TonerReadingDate
        LatestTonerLevelList.Add(Toner)
    End Sub

    ''' <summary>
    ''' Only the first entry of the given type gets the SKU. An empty or Nothing SKU, since Nothing
    ''' equals String.Empty in VB, or a list not yet created, changes nothing.
    ''' </summary>
    Public Sub SetSKU(ByVal Type As TonerLevel.TonerTypes, ByVal SKU As String)
        If (SKU = String.Empty) Then Return
        If (LatestTonerLevelList Is Nothing) Then Return
        For Each Toner As TonerLevel In LatestTonerLevelList
            If (Toner.TonerType = Type) Then
                Toner.SKU = SKU
                Exit For
            End If
        Next
    End Sub
End Class
End Namespace
