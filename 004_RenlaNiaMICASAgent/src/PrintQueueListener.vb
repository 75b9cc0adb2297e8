Imports RenlaNia.MICASAgent.Lib

''' <summary>
''' Starts and stops one PrintQueueController, created with the listener, passing both calls
''' straight through.
''' </summary>
Public Class PrintQueueListener
    Private mobjPrintQueueController As New PrintQueueController
    Public Sub Start()
        mobjPrintQueueController.Start()
    End Sub
    Public Sub [Stop]()
        mobjPrintQueueController.Stop()
    End Sub
End Class
