Imports RenlaNia.MICASAgent.Lib.Data

''' <summary>
''' The dashboard page, which hosts the overview, alerts, meters and toner panels, and the
''' helpers they share.
''' </summary>
Public Class Dashboard
    Inherits PageBase

    ''' <summary>
    ''' What dashboard.Export.ashx exports; the panels link to it by number or by name.
    ''' </summary>
    Public Enum ExportType
        Meters = 0
        Toner = 1
        Alerts = 2
        Summary = 3
    End Enum

    ''' <summary>
    ''' The address of the local device registered under the cloud's device ID: "USB" for a USB
    ''' device, "" when there is none.
    ''' </summary>
    Public Shared Function GetNetworkAddress(ByVal ID As Guid) As String
        Using objProvider As New SqlCeProvider
            Dim objDevice As MfpDevice = objProvider.GetMfpDeviceByRegistrationID(ID)
            If objDevice Is Nothing Then Return ""
            If objDevice.ConnectionType = MfpDevice.MfpConnectionTypes.USB Then Return "USB"
            Return objDevice.NetworkAddress
        End Using
    End Function

    ''' <summary>
    ''' When the device last reported, or Date.MinValue for never.
    ''' </summary>
    Public Shared Function GetLastReported(ByVal ID As Guid) As Date
        Using objProvider As New SqlCeProvider
            Dim objDevice As MfpDevice = objProvider.GetMfpDeviceByRegistrationID(ID)
            Return If(objDevice Is Nothing, Date.MinValue, objDevice.LastNotification)
        End Using
    End Function
End Class
