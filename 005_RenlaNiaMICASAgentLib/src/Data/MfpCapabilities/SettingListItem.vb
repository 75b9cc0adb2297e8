' Wraps one allowed value of a Setting.
Namespace Data.MfpCapabilities
Public Class SettingListItem
  Public Sub New(Value As String)
    Me.Value = Value
  End Sub

  Public Property Value As String

End Class
End Namespace
