' Stand-in for the Windows service manager's client (System.ServiceProcess.ServiceController), which Mono
' doesn't implement: the members the upgrader (001) and the diagnostics tool (002) call. There is no service
' manager here: the agent runs under mono-service with its lock file at <install root>/agent.lock, as
' agent.sh starts it, and the install root is the parent of the folder of the program that asks. Status
' reads the lock file and the process it names, Stop sends that process SIGTERM, and Start runs
' mono-service as agent.sh does, in the caller's environment. The service's name isn't looked up.
Namespace System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        StartPending = 2
        StopPending = 3
        Running = 4
    End Enum

    Public Class ServiceController
        Private Const AGENT_EXE As String = "RenlaNia.MICASAgent.exe"
        Private ReadOnly mstrRoot As String = Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar))
        Private mblnStopping, mblnStarting As Boolean

        Public Sub New(Name As String)
        End Sub

        Private ReadOnly Property LockFile As String
            Get
                Return Path.Combine(mstrRoot, "agent.lock")
            End Get
        End Property

        ''' <summary>The pid in the lock file while that process runs, else 0.</summary>
        Private Function RunningPid() As Integer
            Dim intPid As Integer
            If File.Exists(LockFile) AndAlso Integer.TryParse(File.ReadAllText(LockFile).Trim(), intPid) AndAlso Directory.Exists("/proc/" & intPid) Then Return intPid
            Return 0
        End Function

        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                If RunningPid() = 0 Then Return If(mblnStarting, ServiceControllerStatus.StartPending, ServiceControllerStatus.Stopped)
                Return If(mblnStopping, ServiceControllerStatus.StopPending, ServiceControllerStatus.Running)
            End Get
        End Property

        Public Sub Refresh()
            mblnStopping = mblnStopping AndAlso RunningPid() <> 0
            mblnStarting = mblnStarting AndAlso RunningPid() = 0
        End Sub

        Public Sub [Stop]()
            Dim intPid As Integer = RunningPid()
            If intPid = 0 Then Throw New InvalidOperationException("The agent is not running (no process for " & LockFile & ").")
            Diagnostics.Process.Start("kill", "-TERM " & intPid).WaitForExit()
            mblnStopping = True
        End Sub

        Public Sub Start()
            If RunningPid() <> 0 Then Throw New InvalidOperationException("The agent is already running.")
            ' mono-service won't start while the lock file is there, even when its process is gone.
            File.Delete(LockFile)
            Dim objStart As New Diagnostics.ProcessStartInfo("mono-service", "-l:""" & LockFile & """ -d:""" & Path.Combine(mstrRoot, "bin") & """ " & AGENT_EXE) With {.UseShellExecute = False}
            Diagnostics.Process.Start(objStart).WaitForExit()
            mblnStarting = True
        End Sub

        ''' <summary>Polls Status until it is Desired; System.TimeoutException after Timeout.</summary>
        Public Sub WaitForStatus(Desired As ServiceControllerStatus, Timeout As TimeSpan)
            Dim dtmUntil As Date = Now.Add(Timeout)
            Do
                Refresh()
                If Status = Desired Then Return
                If Now > dtmUntil Then Throw New TimeoutException("The agent did not reach " & Desired.ToString() & " within " & Timeout.ToString() & ".")
                Threading.Thread.Sleep(250)
            Loop
        End Sub
    End Class

End Namespace
