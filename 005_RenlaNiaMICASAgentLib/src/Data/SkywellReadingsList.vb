' Holds at most one reading per reading type, keyed by each reading's ReadingType, so adding a
' second reading of the same type throws.
Imports System.Collections.ObjectModel
Imports RenlaNia.MICASAgent.Lib.Models

Namespace Data
Public Class SkywellReadingsList
    Inherits KeyedCollection(Of SkywellReading.SkywellReadingTypes, SkywellReading)
    Protected Overrides Function GetKeyForItem(item As SkywellReading) As SkywellReading.SkywellReadingTypes
        Return item.ReadingType
    End Function

    ''' <summary>
    ''' An empty collection returns False without a key lookup; otherwise the check is by type key.
    ''' </summary>
    Public Function Exists(ByVal ReadingType As SkywellReading.SkywellReadingTypes) As Boolean
        If Me.Items.Count > 0 Then
            Return Me.Contains(ReadingType)
        Else
            Return False
        End If
    End Function

End Class
End Namespace
