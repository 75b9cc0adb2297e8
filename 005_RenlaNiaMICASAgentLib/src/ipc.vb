Imports System.IO.MemoryMappedFiles
Imports System.Net
Imports System.Security.AccessControl
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.ServiceModel.Channels


Public Class IPC
    ''' <summary>
    ''' The status service must listen on this same address. Named pipes don't exist under Mono,
    ''' so the contract runs over TCP on the loopback address.
    ''' </summary>
    Public Const IPC_URI As String = "net.tcp://127.0.0.1:8733/RenlaNia.Agent.CurrentStatus"
End Class

Public Class IPCServiceProxy
    Implements IDisposable

    Private mobjConnection As ChannelFactory(Of IIPCService)
    Private mobjservice As IIPCService

    Public Sub New()
        ' Security mode None must match the service's binding, or the connection fails.
        mobjConnection = New ChannelFactory(Of IIPCService)(New NetTcpBinding(SecurityMode.None), IPC.IPC_URI)
        mobjConnection.Credentials.Windows.AllowedImpersonationLevel = System.Security.Principal.TokenImpersonationLevel.Impersonation
        mobjConnection.Credentials.Windows.ClientCredential = CredentialCache.DefaultNetworkCredentials
        ' The pipe connects on the first call through Service, so a missing status service shows
        ' up there, not here.
        mobjservice = mobjConnection.CreateChannel()
    End Sub

    ''' <summary>
    ''' Returns the same channel each time, and Nothing after Dispose.
    ''' </summary>
    Public Function Service() As IIPCService
        Return mobjservice
    End Function

    Private Sub CloseIPCConnection()
        If mobjConnection IsNot Nothing Then
            ' Only an opened factory is closed. Errors from Close are ignored so that Dispose does
            ' not throw.
            If mobjConnection.State = ServiceModel.CommunicationState.Opened Then
                Try
                    mobjConnection.Close()
                Catch ex As Exception

                End Try
            End If
        End If
        mobjConnection = Nothing
        mobjservice = Nothing
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' A second Dispose does nothing.
        If Not Me.disposedValue Then
            If disposing Then
                CloseIPCConnection()
            End If
        End If
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
