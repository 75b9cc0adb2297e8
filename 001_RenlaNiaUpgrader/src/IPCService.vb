Imports System.ServiceModel
Imports RenlaNia.MICASAgent.Lib

''' <summary>
''' While the agent is stopped, serves the upgrade's state (Upgrade.Status) over the status contract the
''' agent serves while it runs: the library's IIPCService, which the web site's /status reads through
''' IPCServiceProxy. The two state enums share their numbers. The agent holds the address until it
''' stops, so the host opens as soon as the address is free and clients follow the agent's state until
''' then.
''' </summary>
Class IPCService
    Implements RenlaNia.MICASAgent.Lib.IIPCService

    Private mobjHost As ServiceHost
    Private mobjOpener As Threading.Thread
    Private mblnStopping As Boolean

    Public Sub Start()
        mobjOpener = New Threading.Thread(AddressOf Open) With {.IsBackground = True}
        mobjOpener.Start()
    End Sub

    Private Sub Open()
        Do Until mblnStopping
            Dim objHost As New ServiceHost(GetType(IPCService), New Uri() {New Uri(IPC.IPC_URI)})
            objHost.AddServiceEndpoint(GetType(RenlaNia.MICASAgent.Lib.IIPCService), New NetTcpBinding(SecurityMode.None), "")
            Try
                objHost.Open()
                mobjHost = objHost
                Return
            Catch ex As Exception
                objHost.Abort()
                Threading.Thread.Sleep(500)
            End Try
        Loop
    End Sub

    Public Sub [Stop]()
        mblnStopping = True
        mobjOpener.Join()
        If mobjHost IsNot Nothing Then mobjHost.Close()
    End Sub

    Public Sub SetCurrentState(PercentComplete As Integer, State As RenlaNia.MICASAgent.Lib.Data.StatusData.StatusStates) Implements RenlaNia.MICASAgent.Lib.IIPCService.SetCurrentState
        Upgrade.Status.CurrentState = CType(CInt(State), StatusData.StatusStates)
        Upgrade.Status.PercentComplete = PercentComplete
    End Sub

    Public Function GetCurrentState() As RenlaNia.MICASAgent.Lib.Data.StatusData.StatusStates Implements RenlaNia.MICASAgent.Lib.IIPCService.GetCurrentState
        Return CType(CInt(Upgrade.Status.CurrentState), RenlaNia.MICASAgent.Lib.Data.StatusData.StatusStates)
    End Function

    Public Function GetPercentComplete() As Integer Implements RenlaNia.MICASAgent.Lib.IIPCService.GetPercentComplete
        Return Upgrade.Status.PercentComplete
    End Function
End Class
