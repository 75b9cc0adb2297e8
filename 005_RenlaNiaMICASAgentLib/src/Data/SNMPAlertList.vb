' Keeps SNMP alerts keyed by AlertIndex, so each index appears at most once and adding a second
' item with the same index throws.
Imports System.Collections.ObjectModel
Imports RenlaNia.MICASAgent.Lib.Models

Namespace Data
    Public Class SNMPAlertList
        Inherits KeyedCollection(Of Integer, SNMPAlert)

        Protected Overrides Function GetKeyForItem(ByVal item As SNMPAlert) As Integer
            Return item.AlertIndex
        End Function

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Returns False for an empty list; otherwise it looks the index up by key.
        ''' </summary>
        Public Function Exists(ByVal AlertIndex As Integer) As Boolean
            If Me.Items.Count > 0 Then
                Return Me.Contains(AlertIndex)
            Else
                Return False
            End If
        End Function
    End Class


End Namespace
