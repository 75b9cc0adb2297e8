Imports System.Web
Imports System.Web.Hosting
Imports System.Threading
Imports System.Configuration
Imports System.Net

<Serializable()> 
Public Class HttpListenerController

    Public Event Stopped(ByVal Terminate As Boolean, ByVal Reason As String)
    Public Event RegistrationComplete()
    Public Event StartDiscovery()
    Public Event RegisterAll()
    Public Event TakeControlAll()
    Public Event CheckDeviceRegistrations(ByVal OverrideVersionCheck As Boolean)
    Public Event CheckUpgrade()

    <NonSerialized()> 
    Private mobjPumpThread As Thread
    Private mblnListening As Boolean = False
    Private mblnIsStopping As Boolean = False
    Private mblnIsJustRegistered As Boolean = False
    Private mstrVirtualDir As String
    Private mstrPhysicalDir As String
    Private mstrPrefixes As String()
    Private mobjListener As HttpListenerWrapper

    Public Sub New(ByVal prefixes As String(), ByVal vdir As String, ByVal pdir As String)
        mstrPrefixes = prefixes
        mstrVirtualDir = vdir
        mstrPhysicalDir = pdir
    End Sub

    Public Sub Start()
        ' Set before the thread starts so the Pump loop condition is true on its first check.
        Me.mblnListening = True

        Me.mobjPumpThread = New Thread(AddressOf Me.Pump)
        ' A background thread does not keep the process alive when the service exits.
        Me.mobjPumpThread.IsBackground = True
        Me.mobjPumpThread.Start()
    End Sub

    Public Sub [Stop]()

        ' Only stop once
        If Not mblnIsStopping Then

            ' Only end once.
            SyncLock GetType(HttpListenerContext)
                ' Checked again inside the lock so a caller that passed the outer check while
                ' another was stopping does not repeat the shutdown.
                If Not mblnIsStopping Then
                    mblnIsStopping = True

                    ' Set flag to end thread loop
                    Me.mblnListening = False
                    ' Errors are ignored so the pump thread still gets ended; a Stop before
                    ' SetupHost has run also lands here, because mobjListener is still Nothing.
                    Try
                        ' Stop listening for requests
                        Me.mobjListener.Stop()
                    Catch ex As Exception
                        ' suppress
                    End Try

                    ' Wait for the thread to end (pound if needed)
                    If Me.mobjPumpThread.IsAlive Then
                        ' Abort raises ThreadAbortException in Pump, which raises Stopped(False,
                        ' "ThreadAbort"); Join then waits at most 15000 ms, which is 15 seconds.
                        Me.mobjPumpThread.Abort()
                        Me.mobjPumpThread.Join(15000)
                    End If

                    Dim objCurProcess As System.Diagnostics.Process

                    objCurProcess = System.Diagnostics.Process.GetCurrentProcess
                    objCurProcess.Close()
                End If
            End SyncLock
        End If

        ' Cleared on every exit, so a later Stop call runs the shutdown steps again.
        mblnIsStopping = False

    End Sub

    Public Function IsAlive() As Boolean
        ' True only while the pump thread runs, the host exists and Stop has not cleared the
        ' listening flag.
        Return Me.mobjPumpThread IsNot Nothing AndAlso Me.mobjPumpThread.IsAlive AndAlso Me.mobjListener IsNot Nothing AndAlso Me.mblnListening
    End Function


    ''' <summary>
    ''' Only CheckDeviceRegistrations uses Override; any other flag value raises nothing.
    ''' </summary>
    Public Sub OnServerEvent(sender As Object, e As EventArgs, Flags As HttpListenerWrapper.EventFlags, Override As Boolean)
        Select Case Flags
            Case HttpListenerWrapper.EventFlags.IsJustRegistered
                RaiseEvent RegistrationComplete()
            Case HttpListenerWrapper.EventFlags.StartDiscovery
                RaiseEvent StartDiscovery()
            Case HttpListenerWrapper.EventFlags.RegisterAll
                RaiseEvent RegisterAll()
            Case HttpListenerWrapper.EventFlags.TakeControlAll
                RaiseEvent TakeControlAll()
            Case HttpListenerWrapper.EventFlags.CheckDeviceRegistrations
                RaiseEvent CheckDeviceRegistrations(Override)
            Case HttpListenerWrapper.EventFlags.CheckUpgrade
                RaiseEvent CheckUpgrade()
        End Select
    End Sub

    ' Create the AppHost in a remote AppDomain

    Private Sub SetupHost()
        'Creates the AppHost in a remote AppDomain, using the configured VirtualPath and PhysicalPath.
        'In our HttpListenerWrapper class, marked as MarshalByRefObject, we can configure it with
        'call path configuration and start it. From now on, you are using the files in the physical
        'path through the virtual path, just as with Internet Information Services. 

        Me.mobjListener = DirectCast(System.Web.Hosting.ApplicationHost.CreateApplicationHost(GetType(HttpListenerWrapper), mstrVirtualDir, mstrPhysicalDir), HttpListenerWrapper)
        ' CreateApplicationHost makes the wrapper in a new AppDomain, so Configure and Start run
        ' there.
        mobjListener.Configure(mstrPrefixes, mstrVirtualDir, mstrPhysicalDir)
        ' The handler is attached before Start so events raised once listening begins reach
        ' OnServerEvent.
        AddHandler mobjListener.TriggerServerEvent, AddressOf OnServerEvent
        Me.mobjListener.Start()
    End Sub

    ' Pump
    Private Sub Pump()
        Try
            Thread.CurrentThread.Name = "HttListener: Pump"

            ' Build host and listen for requests
            Me.SetupHost()
            ' ProcessRequests repeats until Stop clears mblnListening.
            Do While Me.mblnListening
                Me.mobjListener.ProcessRequests()
            Loop

        Catch ex As AppDomainUnloadedException
            ' Terminate is False for an AppDomain unload or an abort, and True only for a prefix
            ' listen failure.
            Me.mblnListening = False
            RaiseEvent Stopped(False, "AppDomainUnloaded")
        Catch ex As ThreadAbortException
            Me.mblnListening = False
            RaiseEvent Stopped(False, "ThreadAbort")
        Catch ex As HttpListenerException
            ' Any other HttpListenerException message is logged and raises Stopped without
            ' requesting termination.
            Globals.LogException(ex)
            Me.mblnListening = False
            If ex.Message.ToLower.IndexOf("failed to listen on prefix") >= 0 Then
                RaiseEvent Stopped(True, "ListenerException")
            Else
                RaiseEvent Stopped(False, "ListenerException")
            End If
        Catch ex As Exception
            Globals.LogException(ex)
        End Try
    End Sub

End Class
