Imports RenlaNia.MICASAgent.Protocols.Http.WebSockets
Imports System.Net.Sockets
Imports System.Net

Namespace Protocols.Http
''' <summary>
''' Accepts TCP connections on Port and runs each one on its own worker thread, with at most
''' MAX_WORKERS alive at once.
''' </summary>
Public Class HTTPServer
  Implements IDisposable
  Private mobjListenSocket As Socket = Nothing
  Private mobjWorkerThreads As New ArrayList
  Private mobjAcceptConnectionsThread As Threading.Thread = Nothing
  Private mobjMonitorConnectionsThread As Threading.Thread = Nothing
  Private Const MAX_WORKERS As Byte = 16
  Private mintPort As Integer
  Public ReadOnly Property Port As Integer
    Get
      Return mintPort
    End Get
  End Property
  Public ReadOnly Property WorkerThreads As ArrayList
    Get
      Return mobjWorkerThreads
    End Get
  End Property
  Public Sub New(Port As Integer)
    mintPort = Port
  End Sub
  Public Sub Start()
    'Start Worker Monitor Thread
    mobjMonitorConnectionsThread = New Threading.Thread(AddressOf MonitorConnections)
    mobjMonitorConnectionsThread.Start()

    'Create the listen socket
    mobjListenSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
    ' ReuseAddress lets a restart bind the port while earlier connections on it are still
    ' lingering.
    mobjListenSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
    mobjListenSocket.Bind(New IPEndPoint(IPAddress.Any, Port))
    ' Up to 32 connections queue here while the accept thread waits in StartNewWorker for a free
    ' slot.
    mobjListenSocket.Listen(32)
    mobjAcceptConnectionsThread = New Threading.Thread(AddressOf AcceptConnections)
    mobjAcceptConnectionsThread.Start()
  End Sub

  Public Sub ConnectWebSocket(context As HttpContext)
    ' Create a new WebSocket
    Dim WebSocket As New WebSocket(context)
    ' Only a connected socket reaches WebSocketConnected handlers; any other is closed here.
    If WebSocket.Status = WebSocket.WebSocketStatus.Connected Then
      RaiseEvent WebSocketConnected(WebSocket)
    Else
      WebSocket.Close()
    End If
  End Sub
  Public Event WebSocketConnected(WebSocket As WebSocket)
  Dim mblnIsClosing As Boolean = False
  ''' <summary>
  ''' Each step has its own Try, so a failure in one (for example a field still Nothing because
  ''' Start was never called) does not skip the rest.
  ''' </summary>
  Public Sub Close()
    ' Flag the object as closing
    mblnIsClosing = True

    ' Close the listen socket
    Try
      ' Closing the listen socket first unblocks a pending Accept.
      mobjListenSocket.Close()
    Catch
    End Try

    ' Kill the accept connections thread
    Try
      mobjAcceptConnectionsThread.Abort()
    Catch
    End Try

    ' Kill the monitor connections thread
    Try
      mobjMonitorConnectionsThread.Abort()
    Catch
    End Try

    ' Tell the worker threads to abort
    Try
      ' The lock is held while aborting, so StartNewWorker cannot add a thread during the
      ' enumeration.
      SyncLock WorkerThreads
        For Each objThread As Threading.Thread In WorkerThreads
          objThread.Abort()
        Next
      End SyncLock
    Catch
    End Try
  End Sub
  Private Sub AcceptConnections()
    While Not mblnIsClosing AndAlso Threading.Thread.CurrentThread.ThreadState <> Threading.ThreadState.AbortRequested
      Dim newConnection As Socket
      Try
        ' Accept waits for a connection to come into the socket. Once a connection is made, a new worker is kicked off to
        ' handle the new connection. The original thread will then start listening on the same port again for another
        ' connection.
        newConnection = mobjListenSocket.Accept()


        ' Kick off a thread to handle the connection after successful connection/ 
        StartNewWorker(newConnection)

      Catch ex As SocketException
        ' Socket error, try another
      End Try
    End While
    ' Leaving the loop for any reason shuts the whole server down. If Close started the exit, its
    ' steps run a second time.
    Me.Close()
  End Sub
  Public ReadOnly Property WorkerCount As Integer
    Get
      Dim intTemp As Integer = 0
      SyncLock WorkerThreads
        intTemp = WorkerThreads.Count
      End SyncLock
      Return intTemp
    End Get
  End Property
  Public Sub StartNewWorker(ByRef AcceptSocket As Socket)
    ' -1 forces at least one count. The loop then waits in 100 ms steps until fewer than 16
    ' threads are alive, blocking further accepts meanwhile.
    Dim currentWorkers As Integer = -1

    ' Only allow a specified number of workers to be started.
    Do Until Not currentWorkers = -1 AndAlso currentWorkers < MAX_WORKERS
      ' Count the worker threads that are still alive.

      SyncLock WorkerThreads
        currentWorkers = 0
        If WorkerThreads.Count <> 0 Then
          For intIdx As Integer = WorkerThreads.Count - 1 To 0 Step -1
            ' Dead threads are not counted here but stay in the list until MonitorConnections
            ' removes them.
            If CType(WorkerThreads(intIdx), Threading.Thread).IsAlive Then currentWorkers += 1
          Next
        End If
      End SyncLock

      ' If we can't create a thread yet because there are too many threads, let's just sleep for a bit.
      If currentWorkers >= MAX_WORKERS Then Threading.Thread.Sleep(100)
    Loop


    ' Now that we're ready to go ahead and spawn a new thread make a new instance of the worker class and store its information.
    Dim newWorkerClass As New HTTPServerWorker(AcceptSocket)
    AddHandler newWorkerClass.ConnectWebSocket, AddressOf ConnectWebSocket

    Dim WorkerThread As New Threading.Thread(AddressOf newWorkerClass.ExecuteRequest)
    WorkerThread.Start()
    SyncLock WorkerThreads
      WorkerThreads.Add(WorkerThread)
    End SyncLock
  End Sub

  Private Sub MonitorConnections()
    ' Runs on its own thread and monitors the WorkerThreads collection searching for any worker threads that are no longer alive.
    ' If found, then they are pulled from the collection.

    While Not mblnIsClosing AndAlso Threading.Thread.CurrentThread.ThreadState <> Threading.ThreadState.AbortRequested
      ' only check on the workers every 3/4 second
      Threading.Thread.Sleep(750)

      ' Monitor the worker threads
      If Me.WorkerThreads.Count <> 0 Then
        ' This outer count is read without the lock only as a shortcut; it is checked again under
        ' the lock.
        SyncLock Me.WorkerThreads
          If WorkerThreads.Count <> 0 Then
            ' Walking backwards keeps RemoveAt from shifting entries not yet visited.
            For intIdx As Integer = WorkerThreads.Count - 1 To 0 Step -1
              If Not CType(WorkerThreads(intIdx), Threading.Thread).IsAlive Then
                WorkerThreads.RemoveAt(intIdx)
              End If
            Next
          End If
        End SyncLock
      End If
    End While
  End Sub
  Public Sub Dispose() Implements IDisposable.Dispose
    Close()
  End Sub
End Class
End Namespace
