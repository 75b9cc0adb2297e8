' The HTTP start-up that the cloud and directory stand-ins share (each links this file): one HttpListener
' on 127.0.0.1:<port>, stopped by Ctrl+C, handing every request to the stand-in's Serve on the thread pool.
Imports System.Net
Imports System.Threading

Public Module StandInListener
    ''' <summary>Listens until stopped; 1 when the port can't be had, else 0. Banner runs once listening.</summary>
    Public Function Listen(Name As String, Port As Integer, Banner As Action, Serve As Action(Of HttpListenerContext)) As Integer
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        Try
            listener.Start()
        Catch ex As Exception
            Console.Error.WriteLine("{0}: cannot listen on 127.0.0.1:{1}: {2}", Name, Port, ex.Message)
            Return 1
        End Try
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               e.Cancel = True
                                               listener.Stop()
                                           End Sub
        Banner()
        While listener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = listener.GetContext()
            Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
                Exit While
            End Try
            ThreadPool.QueueUserWorkItem(Sub(state) Serve(ctx))
        End While
        Console.WriteLine("{0}: stopped", Name)
        Return 0
    End Function
End Module
