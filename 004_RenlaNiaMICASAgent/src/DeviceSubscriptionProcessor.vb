Imports System.Timers
Imports RenlaNia.MICASAgent.Lib
Imports RenlaNia.MICASAgent.Lib.Data

''' <summary>
''' Sends device changes to the subscribers of the DeviceSubscription table: every minute the
''' devices changed since the last run, and at once a device that discovery has just found.
''' </summary>
Public Class DeviceSubscriptionProcessor
    ''' <summary>
    ''' Subscribers are notified along two paths. A one-shot timer, restarted after each pass, calls
    ''' NotifySubscribers every minute with the time that call returned last. OnDeviceNotification
    ''' looks up a just-found device and passes it to OsaController. Start also registers
    ''' NotifySubscribers with OsaController as its device notification, and Stop clears it.
    ''' </summary>
    Private mobjTimer As Timer
    ''' <summary>
    ''' This starts as the minimum Date. It is replaced only when a pass succeeds, so a failed pass
    ''' leaves it unchanged and the next pass covers the same span again.
    ''' </summary>
    Private mdtmLastRunTime As Date = Nothing

    Public Sub Start()
        OsaController.RegisterDeviceNotification(AddressOf SubscriptionUtilities.NotifySubscribers)
        mobjTimer = New Timer(60000) With {.AutoReset = False}
        AddHandler mobjTimer.Elapsed, AddressOf TimerElapsed
        mobjTimer.Start()
    End Sub

    Public Sub [Stop]()
        OsaController.RegisterDeviceNotification(Nothing)
        If mobjTimer IsNot Nothing Then mobjTimer.Stop()
    End Sub

    Private Sub TimerElapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs)
        Try
            mdtmLastRunTime = SubscriptionUtilities.NotifySubscribers(mdtmLastRunTime)
        Catch ex As Exception
            Globals.LogException(ex)
        End Try
        mobjTimer.Start()
    End Sub

    Public Sub OnDeviceNotification(ByVal Device As DetectedDevice)
        Try
            Dim objDevice As DeviceInfo
            Using objProvider As New SqlCeProvider
                ' The device key is manufacturer, model and corrected serial, joined by single
                ' spaces; an unknown device gives Nothing and is skipped.
                objDevice = objProvider.GetDeviceInfo(Device.Manufacturer & " " & Device.Model & " " & MfpDevice.FixSharpSerialNumber(Device.Manufacturer, Device.Model, Device.Serial))
            End Using
            If objDevice IsNot Nothing Then Call New OsaController().OnDeviceNotification(objDevice)
        Catch ex As Exception
            Globals.LogException(ex)
        End Try
    End Sub
End Class
