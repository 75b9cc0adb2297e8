Imports System.Timers
Imports RenlaNia.MICASAgent.Lib
Imports RenlaNia.MICASAgent.Lib.Data

''' <summary>
''' Registers every detected device with the cloud service, every ten minutes, while the
''' dealership allows automatic registration (the rule OsaController.RegisterDevice applies to a
''' device as it is found).
''' </summary>
Public Class AutomaticDeviceRegistration
    ''' <summary>
    ''' RegisterDetectedDevices runs on a one-shot timer, and TimerElapsed restarts that timer only
    ''' after each pass ends, so passes never overlap. Each pass reads the settings and the Detected
    ''' devices through one provider and closes it. It then hands each device to OsaController in
    ''' its own Try, so a failing device is logged by its network address and the rest are still
    ''' registered.
    ''' </summary>
    Private mobjTimer As Timer

    Public Sub Start()
        ' 600000 ms is ten minutes. With AutoReset off, the interval counts from the end of one
        ' pass, not from its start.
        mobjTimer = New Timer(600000) With {.AutoReset = False}
        AddHandler mobjTimer.Elapsed, AddressOf TimerElapsed
        mobjTimer.Start()
    End Sub

    Public Sub [Stop]()
        If mobjTimer IsNot Nothing Then mobjTimer.Stop()
    End Sub

    Private Sub TimerElapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs)
        Try
            RegisterDetectedDevices()
        Catch ex As Exception
            Globals.LogException(ex)
        End Try
        mobjTimer.Start()
    End Sub

    Public Sub RegisterDetectedDevices()
        Dim objDevices As MfpDeviceList
        Using objProvider As New SqlCeProvider
            Dim objSettings As MfpHelperSettings = objProvider.GetMfpHelperSettings()
            ' A missing settings row counts the same as not allowed, and nothing is registered.
            If objSettings Is Nothing OrElse Not objSettings.AgentAllowAutomaticRegistration Then Return
            objDevices = objProvider.ListMfpDevices(MfpDevice.RegistrationStates.Detected)
        End Using
        For Each objDevice As MfpDevice In objDevices
            Try
                Call New OsaController().RegisterRenlaNiaDevice(objDevice, False)
            Catch ex As Exception
                Globals.LogException(ex, objDevice.NetworkAddress)
            End Try
        Next
    End Sub
End Class
