' Pairs a current option value with the list of values it may take.
Namespace Data.MfpCapabilities
Public Class Setting
  Public Sub New(Value As String)
    Me.Value = Value
  End Sub

  ''' <summary>
  ''' Values must not be Nothing, since LoadValues iterates it directly; GetValues returns an empty
  ''' array rather than Nothing.
  ''' </summary>
  Public Sub New(Value As String, Values As String())
    Me.Value = Value
    LoadValues(Values)
  End Sub

  Public Property ListItems As New List(Of SettingListItem)
  Public Overridable Property Value As String

  Private Sub LoadValues(Values As String())
    For Each strValue In Values
      Me.ListItems.Add(New SettingListItem(strValue))
    Next strValue
  End Sub

End Class
End Namespace
