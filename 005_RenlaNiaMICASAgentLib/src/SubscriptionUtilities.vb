' Pushes changed device records to subscriber endpoints as JSON over HTTP. The date overload
' selects devices updated since the previous run and returns this run's start time for the next
' call, and the single-device overload wraps one record. Both feed the private list overload,
' which loads every subscription and posts to each in parallel. A success resets the retry count
' and saves the check time, and a failure goes through HandleBrokenSubscription.
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports RenlaNia.MICASAgent.Lib.Data
Imports Newtonsoft.Json

Public Class SubscriptionUtilities

    ''' <summary>
    ''' Now is captured before the device query, so a device updated while this run is reading is
    ''' picked up again on the next run rather than missed.
    ''' </summary>
    Public Shared Function NotifySubscribers(ByVal LastRunTime As Date) As Date
        Dim LstUpdates As New List(Of DeviceInfo)
        Dim objdb As New SqlCeProvider
        Dim ThisAgentRun As Date = Now

        Dim lstDevices As List(Of DeviceInfo) = objdb.ListDevicesForPrintQueue(True)
        For Each d In lstDevices
            ' Nothing for a Date is its minimum value, so a caller with no prior run time gets
            ' every device.
            If (LastRunTime = Nothing) OrElse (d.DateLastUpdated > LastRunTime) Then
                LstUpdates.Add(d)
            End If
        Next
        objdb = Nothing
        NotifySubscribers(LstUpdates)
        Return ThisAgentRun
    End Function

    Public Shared Sub NotifySubscribers(ByVal Device As DeviceInfo)
        Dim Devices As New List(Of DeviceInfo)
        Devices.Add(Device)
        NotifySubscribers(Devices)
    End Sub

    Public Shared Sub NotifySubscribers()
        Dim objdb As New SqlCeProvider
        Dim lstDevices  As List(Of DeviceInfo) = objdb.ListDevicesForPrintQueue(True)
        objdb = nothing
    End Sub

    Private Shared Sub NotifySubscribers(ByVal Devices As List(Of DeviceInfo))
        ' With no changed devices, no subscriptions are loaded and nothing is posted.
        If Devices.Count > 0 Then
            Dim objdb As New SqlCeProvider
            Dim subscriptions As List(Of DeviceSubscription) = objdb.ListDeviceSubscriptions()
            objdb = Nothing

            Dim NotifyOpts As New ParallelOptions
            Dim PendingTasks As New List(Of Action)
            For Each subscriber In subscriptions
                Dim asub = subscriber
                PendingTasks.Add(sub ()
                                     NotifySubscriber(asub, Devices)
                                 End Sub)
            Next

            ' At most 20 subscribers are handled at once, but NotifySubscriber is Async Sub, so
            ' each action returns at its first Await and Parallel.Invoke does not wait for the
            ' HTTP posts to finish.
            NotifyOpts.MaxDegreeOfParallelism = 20
            Parallel.Invoke(NotifyOpts, PendingTasks.ToArray())

        End If
    End Sub

    Public Shared Function HandleBrokenSubscription(ByVal Subscription As DeviceSubscription, ByVal Devices As List(Of DeviceInfo), ByVal Ex As Exception) As Boolean
        ' Retry counts failures: the first three resend the same devices, and the fourth logs the
        ' error and deletes the subscription by endpoint.
        Subscription.Retry += 1
        If Subscription.Retry < 4 Then
            NotifySubscriber(Subscription, Devices)
        Else
            LogException(Ex)
            Dim objdb As New SqlCeProvider
            objdb.DeleteDeviceSubscription(Subscription.EndPoint)
            objdb = Nothing
        End If
    End Function


    Public Shared Async Sub NotifySubscriber(ByVal Subscription As DeviceSubscription, ByVal Devices As List(Of DeviceInfo))
        Dim client As HttpClient
        Dim httpContent As HttpContent
        Dim response As HttpResponseMessage = Nothing

        client = New HttpClient
        client.DefaultRequestHeaders.Accept.Clear()
        client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
        httpContent = New StringContent(JsonConvert.SerializeObject(Devices))
        httpContent.Headers.ContentType = New MediaTypeWithQualityHeaderValue("application/json")

        Try
            response = Await client.PostAsync(Subscription.EndPoint, httpContent)
            If response.IsSuccessStatusCode Then
                ' Setting Retry to Nothing resets the count to zero after a success.
                Subscription.Retry = Nothing
                Subscription.LastChecked = Now
                Dim objdb As New SqlCeProvider
                objdb.SaveDeviceSubscription(Subscription)
                objdb = Nothing
            Else
                HandleBrokenSubscription(Subscription, Devices, New ApplicationException("Client returned error: " & CStr(CInt(response.StatusCode))))
            End If
        Catch httpex As HttpRequestException
            HandleBrokenSubscription(Subscription, Devices, httpex)
        Catch ex As Exception
            HandleBrokenSubscription(Subscription, Devices, ex)
        Finally
            If response IsNot Nothing Then response.Dispose()
            httpContent.Dispose()
            client.Dispose()
        End Try

    End Sub


End Class
