Imports System.IO
Imports RenlaNia.MICASAgent.Lib

''' <summary>
''' A plug-in as its author hands one in: the agent loads it from a dll beside its exe. It notes
''' each call in a file beside itself, so a test can see that the agent started and stopped it.
''' </summary>
Public Class SamplePlugin
    Implements IMICASAgentService

    Private Shared Sub Note(Text As String)
        File.AppendAllText(Path.Combine(Path.GetDirectoryName(GetType(SamplePlugin).Assembly.Location), "sample-plugin.log"), Text & Environment.NewLine)
    End Sub

    Public ReadOnly Property Name As String Implements IMICASAgentService.Name
        Get
            Return "SamplePlugin"
        End Get
    End Property

    Public ReadOnly Property FriendlyName As String Implements IMICASAgentService.FriendlyName
        Get
            Return "Sample plug-in"
        End Get
    End Property

    Public ReadOnly Property Version As Version Implements IMICASAgentService.Version
        Get
            Return New Version(1, 0, 0)
        End Get
    End Property

    Public Sub Start() Implements IMICASAgentService.Start
        Note("started")
    End Sub

    Public Sub [Stop]() Implements IMICASAgentService.Stop
        Note("stopped")
    End Sub

    Public Sub CheckNow() Implements IMICASAgentService.CheckNow
        Note("checked")
    End Sub
End Class
