' Exception carrying both the device that was expected and the device actually detected, for
' comparison by whoever catches it.
Imports RenlaNia.MICASAgent.Lib.Data

Public Class UnexpectedDeviceException
    Inherits Exception

    Public ReadOnly ExpectedDevice As MfpDevice
    Public ReadOnly DetectedDevice As DetectedDevice

    Public Sub New(ByVal ExpectedDevice As MfpDevice, ByVal DetectedDevice As DetectedDevice)
        Me.ExpectedDevice = ExpectedDevice
        Me.DetectedDevice = DetectedDevice
    End Sub

End Class
