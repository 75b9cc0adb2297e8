' Keeps the last known settings, event status flags and readings for each Skywell device, keyed by
' device ID in a thread-safe dictionary. The constructor gives each entry non-null settings, an
' empty status map and an empty reading list.
Imports System.Collections.Concurrent
Imports RenlaNia.MICASAgent.Lib.Models

Namespace Data
Public Class SkywellPreviousResults
    Public Sub New()
        Me.CurrentSettings = New Models.SkywellSettings
        Me.CurrentStatus = New Dictionary(Of SkywellEvent.SkywellEventTypes, Boolean)
        Me.CurrentReadingList = New SkywellReadingsList
    End Sub
    Public Property CurrentSettings As Models.SkywellSettings
    Public Property CurrentStatus As Dictionary(Of SkywellEvent.SkywellEventTypes, Boolean)
    Public Property CurrentReadingList As SkywellReadingsList
End Class

Public Class SkywellPreviousResultsList
    Inherits ConcurrentDictionary(Of String, SkywellPreviousResults)
    ''' <summary>
    ''' Replaces any existing entry for the device with Value outright; nothing from the old entry
    ''' is merged into it.
    ''' </summary>
    Public Overloads Sub AddOrUpdate(ByVal DeviceID As String, ByVal Value As SkywellPreviousResults)
        MyBase.AddOrUpdate(DeviceID, Value, Function(key, item) Value)
    End Sub
    ''' <summary>
    ''' Returns Nothing for an unknown device ID instead of throwing.
    ''' </summary>
    Public Function GetDeviceData(ByVal DeviceID As String) As SkywellPreviousResults
        If Me.ContainsKey(DeviceID) Then
            Return Me(DeviceID)
        Else
            Return Nothing
        End If
    End Function


End Class
End Namespace
