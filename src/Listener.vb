Imports System.Net.Sockets

Public Class Listener
    Dim Cancellation As Threading.CancellationToken

    Dim Port As Integer
    Dim MimeMatcher As Func(Of String, Boolean)

    ''' <summary>
    ''' Guards writes to MimeMatcher. Each connection gets the matcher set at the moment it is
    ''' accepted.
    ''' </summary>
    Dim EnableCapturingLock As New Object
    Sub SetMimeMatcher(ByVal Value As Func(Of String, Boolean))
        SyncLock EnableCapturingLock
            MimeMatcher = Value
        End SyncLock
    End Sub

    Sub New(ByVal Cancellation As Threading.CancellationToken, ByVal Port As Integer)
        Me.Cancellation = Cancellation
        Me.Port = Port
        Me.MimeMatcher = Nothing
    End Sub

    Sub Listen()
        ' Bound to loopback, so only local clients can connect.
        Dim Listener As New TcpListener(Net.IPAddress.Loopback, Port)
        ' A port taken by another program is reported, as nothing will listen on it.
        Try
            Listener.Start()
        Catch ex As SocketException
            UiCaller.ShowError("Failure", Firefly.ExceptionInfo.GetExceptionInfo(ex))
            Return
        End Try
        Try
            Do
                If Cancellation.IsCancellationRequested Then Exit Try
                Threading.Thread.Sleep(100)

                ' Polls Pending every 100 ms instead of blocking in AcceptSocket, so cancellation
                ' is noticed within about 100 ms.
                Do Until Listener.Pending
                    If Cancellation.IsCancellationRequested Then Exit Try
                    Threading.Thread.Sleep(100)
                Loop

                ' A connection that fails while it is accepted, such as one the client resets,
                ' ends only itself; the loop goes on listening.
                Try
                    Dim Socket As Socket = Listener.AcceptSocket()
                    Dim WebProxy As New WebProxy(Cancellation, Socket, MimeMatcher)
                    ' Each connection runs on its own task with the same cancellation token.
                    Dim t As New Threading.Tasks.Task(AddressOf WebProxy.SafeRun, Cancellation)
                    t.Start()
                Catch ex As SocketException
                End Try
            Loop
        Catch
        Finally
            ' Runs on every exit path, including cancellation and errors, so the port is released.
            Listener.Stop()
        End Try

    End Sub
End Class
