' Keeps toner levels keyed by TonerType, so the list holds at most one level per toner type and
' adding a duplicate type throws.
Imports System.Collections.ObjectModel
Imports RenlaNia.MICASAgent.Lib.Models
Imports RenlaNia.MICASAgent.Lib.Models.TonerLevel

Namespace Data
    Public Class SNMPTonerLevelList
        Inherits KeyedCollection(Of TonerTypes, TonerLevel)

        Protected Overrides Function GetKeyForItem(ByVal item As TonerLevel) As TonerTypes
            Return item.TonerType
        End Function

        Public Sub New()
        End Sub

        ''' <summary>
        ''' An empty list returns False; otherwise the key lookup decides the result.
        ''' </summary>
        Public Function Exists(ByVal TonerType As TonerTypes) As Boolean
            If Me.Items.Count > 0 Then
                Return Me.Contains(TonerType)
            Else
                Return False
            End If
        End Function
    End Class

End Namespace
