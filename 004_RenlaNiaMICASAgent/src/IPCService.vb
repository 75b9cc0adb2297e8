Imports System.ServiceModel
Imports RenlaNia.MICASAgent.Lib

''' <summary>
''' Exposes the agent's shared progress status over WCF on an unsecured NetTcp endpoint at
''' IPC.IPC_URI. Start must run before clients connect, and Stop closes the host only if Start
''' created it. Every service instance reads and writes the single ServiceMain.CurrentStatus, so
''' whatever SetCurrentState stores is what later GetCurrentState and GetPercentComplete calls
''' return.
''' </summary>
Class IPCService
    Implements IIPCService
    Private mobjHost As ServiceHost
    Public Sub Start()
        mobjHost = New ServiceHost(GetType(IPCService), New Uri() {New Uri(IPC.IPC_URI)})
        Dim bnd As New NetTcpBinding(SecurityMode.None)
        mobjHost.AddServiceEndpoint(GetType(IIPCService), bnd, "")

        mobjHost.Open()
    End Sub
    Public Sub [Stop]()
        If Not mobjHost Is Nothing Then
            mobjHost.Close()
        End If
    End Sub
    Public Sub SetCurrentState(PercentComplete As Integer, State As Data.StatusData.StatusStates) Implements IIPCService.SetCurrentState
        ServiceMain.CurrentStatus.CurrentState = State
        ServiceMain.CurrentStatus.PercentComplete = PercentComplete
    End Sub

    Public Function GetCurrentState() As Data.StatusData.StatusStates Implements IIPCService.GetCurrentState
        Return ServiceMain.CurrentStatus.CurrentState
    End Function

    Public Function GetPercentComplete() As Integer Implements IIPCService.GetPercentComplete
        Return ServiceMain.CurrentStatus.PercentComplete
    End Function
End Class
