Imports System.ComponentModel

Namespace Models
Public Class TonerLevel
    Public Property TonerType As TonerTypes
    Public Property TonerRemaining As Integer
    Public Property TonerLow As Boolean
    Public Property PrintCount As Integer
    Public Property [DateTime] As Date
    Public Property SKU As String

    ''' <summary>
    ''' NotApplicable is -1, so Black to Yellow take 0 to 3 and an unset TonerType reads as Black.
    ''' </summary>
    Public Enum TonerTypes
        <Bindable(False)>
        <Description("N/A")>
        NotApplicable = -1
        Black
        Cyan
        Magenta
        Yellow
    End Enum

End Class

  ''' <summary>
  ''' Keyed by TonerType, so each toner type appears once; adding a duplicate type throws
  ''' ArgumentException.
  ''' </summary>
  Public Class TonerLevelList
    Inherits System.Collections.ObjectModel.KeyedCollection(Of TonerLevel.TonerTypes, TonerLevel)
#Region "IKeyedItemList Implementation"

    Protected Overrides Function GetKeyForItem(ByVal item As TonerLevel) As TonerLevel.TonerTypes
      Return item.TonerType
    End Function

#End Region

    ''' <summary>
    ''' Returns False at once for an empty collection; otherwise looks up by key.
    ''' </summary>
    Public Function Exists(TonerType As TonerLevel.TonerTypes) As Boolean
      If Items.Count > 0 Then
        If Contains(TonerType) Then
          Return True
        End If
      End If
      Return False
    End Function

  End Class

End Namespace
