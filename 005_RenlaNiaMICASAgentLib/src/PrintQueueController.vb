Imports System.Collections.ObjectModel
Imports RenlaNia.MICASAgent.Lib.Proxy.RenlaNia.EmailToPrint

Public Class PrintQueueController
    ''' <summary>
    ''' The timer and stop flag are Shared, so all instances of the controller use one timer and one
    ''' stop flag.
    ''' </summary>
    Private Shared mobjTimer As Timers.Timer
    Private Shared mblnStopRequested As Boolean
    Public Sub Start()
        ' Start creates and starts the timer only the first time it runs. Once the timer exists,
        ' Start only clears the stop flag and does not call mobjTimer.Start again.
        mblnStopRequested = False
        If mobjTimer Is Nothing Then
            mobjTimer = New Timers.Timer

            ' don't automatically restart, otherwise the timer elapsed event can overlap itself 
            ' (e.g. if one event runs for a long time)
            mobjTimer.AutoReset = False

            ' use a 60 second interval
            mobjTimer.Interval = 60000

            ' call our timer elapsed function when the time has expired
            AddHandler mobjTimer.Elapsed, AddressOf TimerElapsed

            ' Start the timer running
            mobjTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Start must have run first, because mobjTimer is only created there. The flag stops
    ''' TimerElapsed from restarting the timer if a pass is already running.
    ''' </summary>
    Public Sub [Stop]()
        mblnStopRequested = True
        mobjTimer.Stop()
    End Sub

    Public ReadOnly Property Timer As Timers.Timer
        Get
            ' Reading this property starts polling as a side effect if nothing has started it yet.
            If mobjTimer Is Nothing Then
                Me.Start()
            End If

            Return mobjTimer
        End Get
    End Property

    ''' <summary>
    ''' AutoReset is False, so each pass restarts the timer itself at the end. The next pass
    ''' therefore begins 60 seconds after this one finishes, not after it began.
    ''' </summary>
    Private Sub TimerElapsed(sender As Object, e As System.Timers.ElapsedEventArgs)

        Try
            With New Data.SqlCeProvider()
                ' Only registered devices that allow email-to-print are polled. The inner Try logs
                ' a failure on one device and moves on to the next, while the outer Try covers
                ' failures in the provider or the device list.
                For Each objDevice In .ListMfpDevices(Data.MfpDevice.RegistrationStates.Registered)
                    If objDevice.AllowEmailToPrint Then
                        Try
                            CheckJobsInPrintQueue(objDevice)
                        Catch exDevice As Exception
                            [Lib].Globals.LogException(exDevice)
                        End Try
                    End If
                Next
            End With
        Catch ex As Exception
            [Lib].Globals.LogException(ex)
        End Try

        ' This runs even after an exception was logged, so polling continues unless Stop was
        ' called.
        If Not mblnStopRequested Then
            mobjTimer.Start()
        End If

    End Sub

    Enum PrintStatus
        InQueue
        Printing
        Printed
    End Enum

    Enum EmailPrintStatus
        EmailInQueue
        EmailNotProcessed
        EmailNoAttachment
        EmailSaveAttachmentFailed
        EmailPrintJobFailed
        EmailNoPrinterSpecified
        EmailNoSuchMailbox
        EmailProcessedPrinted
        EmailAttachmentWarning
        EmailSenderEmailNotFound
    End Enum

    ''' <summary>
    ''' Each queued message for the device has its attachments printed, and its status is then sent
    ''' back to the server. blnAttachmentFailed makes a failure stick. For attachments [pdf ok,
    ''' docx, pdf ok], the status becomes ProcessedPrinted, then SaveAttachmentFailed, and the third
    ''' attachment does not overwrite it. A message with no attachments is sent back with the Status
    ''' it arrived with.
    ''' </summary>
    Public Sub CheckJobsInPrintQueue(objDevice As [Lib].Data.MfpDevice)
        Dim strAttachmentUrl As String = ""
        Dim lstEmailPrintStatus As New List(Of EmailToPrintMessage)
        Dim objPrintQueue As RenlaNia.MICASAgent.Lib.Proxy.RenlaNia.EmailToPrint.PrintQueueServices
        Dim objOsaController As [Lib].OsaController
        Dim objPrintQueueService As [Lib].Proxy.RenlaNia.EmailToPrint.PrintQueueServices
        objPrintQueue = New [Lib].Proxy.RenlaNia.EmailToPrint.PrintQueueServices([Lib].Globals.GetRenlaNiaServerUrlSetting())

        For Each objEmailToPrintMessage As [Lib].Proxy.RenlaNia.EmailToPrint.EmailToPrintMessage In objPrintQueue.ListPrintQueueByProductRegistrationId(objDevice.RenlaNiaRegistrationId)
            Dim blnAttachmentFailed As Boolean = False

            For Each objAttachment As [Lib].Proxy.RenlaNia.EmailToPrint.EmailToPrintAttachment In objEmailToPrintMessage.Attachments
                If IsAcceptedContentType(objAttachment.ContentType) Then
                    strAttachmentUrl = [Lib].Globals.GetRenlaNiaServerUrlSetting() & "/DesktopModules/Evritia%20-%20RenlaNia%20-%20EmailToPrint/Modules/MFP%20Print%20Queue/MFPPrintQueue.PrintAttachment.ashx?id=" & objAttachment.ID.ToString()

                    ' The attachment is marked Printing before the FTP print. Afterwards it
                    ' becomes Printed on success, or goes back to InQueue on failure.
                    objPrintQueue.UpdatePrintStatus(objAttachment.ID, PrintStatus.Printing)

                    objOsaController = New OsaController()
                    If objOsaController.PrintPDFByFTP(strAttachmentUrl, objAttachment.FileName, objDevice) Then
                        If Not blnAttachmentFailed Then
                            objEmailToPrintMessage.Status = PrintQueueController.EmailPrintStatus.EmailProcessedPrinted
                        End If
                        UpdatePrintStatus(objAttachment.ID, PrintStatus.Printed)
                    Else
                        blnAttachmentFailed = True
                        objEmailToPrintMessage.Status = PrintQueueController.EmailPrintStatus.EmailPrintJobFailed
                        UpdatePrintStatus(objAttachment.ID, PrintStatus.InQueue)
                    End If
                    objOsaController = Nothing

                Else
                    blnAttachmentFailed = True
                    objEmailToPrintMessage.Status = PrintQueueController.EmailPrintStatus.EmailSaveAttachmentFailed
                    UpdatePrintStatus(objAttachment.ID, PrintStatus.InQueue)
                End If

            Next

            ' A separate proxy reports the message status together with the device name.
            objPrintQueueService = New [Lib].Proxy.RenlaNia.EmailToPrint.PrintQueueServices([Lib].Globals.GetRenlaNiaServerUrlSetting())
            objPrintQueueService.SendEmailPrintStatus(objEmailToPrintMessage, objDevice.Name)
            objPrintQueueService = Nothing

        Next

        objPrintQueue = Nothing

    End Sub

    ''' <summary>
    ''' Only the single type "application/pdf" is in the list, and it is matched with the = string
    ''' operator.
    ''' </summary>
    Private Function IsAcceptedContentType(ContentType As String) As Boolean
        Dim objAcceptedContentTypes As New ObservableCollection(Of String)
        Dim IsAccepted As Boolean

        objAcceptedContentTypes.Add("application/pdf")
        IsAccepted = False

        For Each strContentType In objAcceptedContentTypes
            If ContentType = strContentType Then
                IsAccepted = True
                Exit For
            End If
        Next
        Return IsAccepted
    End Function

    ''' <summary>
    ''' Each call builds a new proxy from the current server URL setting.
    ''' </summary>
    Public Shared Sub UpdatePrintStatus(ID As System.Guid, Status As PrintStatus)
        With New [Lib].Proxy.RenlaNia.EmailToPrint.PrintQueueServices([Lib].Globals.GetRenlaNiaServerUrlSetting())
            .UpdatePrintStatus(ID, Status)
        End With
    End Sub
End Class
