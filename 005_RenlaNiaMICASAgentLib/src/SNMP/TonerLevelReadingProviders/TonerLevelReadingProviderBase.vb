' Serves as the base for manufacturer-specific toner readers. Each instance builds its own
' SNMPProvider for the device at construction, and Create chooses the subclass from the device's
' manufacturer name.
Imports RenlaNia.MICASAgent.Lib.Models
Imports RenlaNia.MICASAgent.Lib.Data

Namespace SNMP.TonerLevelReadingProviders
Public MustInherit Class TonerLevelReadingProviderBase

    Public Property ReadingsValid As Boolean
    Protected ReadOnly Property SNMPProvider As SNMPProvider

    Public MustOverride Function ListTonerLevels() As List(Of TonerLevel)
    Public Sub New(Device As MfpDevice)
        Me._SNMPProvider = New SNMPProvider(Device)
    End Sub
    Public Shared Function Create(Device As MfpDevice) As TonerLevelReadingProviderBase

        ' The manufacturer name is compared in lower case, and any unlisted name returns Nothing,
        ' so callers must check the result.
        Select Case Device.Manufacturer.ToLower
            Case "ricoh", "lanier", "savin"
                Return New RicohTonerLevelReadingProvider(Device)
            Case Else
                Return Nothing
        End Select

    End Function

End Class
End Namespace
