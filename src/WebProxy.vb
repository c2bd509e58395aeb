' Serves one accepted client connection, relaying through a BinaryIntercepter when a MIME matcher
' is given and otherwise through a plain Proxy. Each request and its response are forwarded in
' turn until either side asks to close. All requests on the connection must name the same host,
' whose socket is created for the first request and reused. A BinaryInterceptedException ends the
' session and sends the intercepter's current request header to the form's text box. Both sockets
' are shut down and disposed however the session ends.
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Net
Imports System.Net.Sockets

Friend Class WebProxy
    Private Cancellation As CancellationToken
    Private ClientSocket As Socket
    Private MimeMatcher As Func(Of String, Boolean)
    Private Timeout As Integer = 60000

    Public Sub New(ByVal Cancellation As CancellationToken, ByVal ClientSocket As Socket, ByVal MimeMatcher As Func(Of String, Boolean))
        Me.Cancellation = Cancellation
        Me.ClientSocket = ClientSocket
        Me.ClientSocket.ReceiveTimeout = Timeout
        Me.ClientSocket.SendTimeout = Timeout
        Me.MimeMatcher = MimeMatcher
    End Sub

    ''' <summary>
    ''' Swallows every exception, including the ProtocolViolationException that Run lets through;
    ''' UnsafeRun lets them reach the caller.
    ''' </summary>
    Public Sub SafeRun()
        Try
            Run()
        Catch ex As Exception

        End Try

    End Sub

    Public Sub UnsafeRun()
        Run()
    End Sub

    ''' <summary>
    ''' Handler for the proxy's Progress event; it ignores the figures and only turns a cancellation
    ''' request into TaskCanceledException, which Run catches quietly.
    ''' </summary>
    Private Sub Progress(ByVal Offset As Long, ByVal Total As Long)
        If Cancellation.IsCancellationRequested Then
            Throw New TaskCanceledException
        End If
    End Sub

    Public Sub Run()
        Dim LastHost As String = Nothing
        Dim Proxy As IProxy
        Dim TargetEndPoint As IPEndPoint = Nothing
        Dim TargetSocket As Socket = Nothing

        If MimeMatcher IsNot Nothing Then
            Proxy = New BinaryIntercepter(MimeMatcher)
        Else
            Proxy = New Proxy
        End If

        Proxy.InitialClient(ClientSocket)
        AddHandler Proxy.Progress, AddressOf Progress

        Try
            Do
                Dim requestHeader = Proxy.ReadRequestHeader

                Dim Host = requestHeader.TryGetHost

                If Host = "" Then
                    Throw New ProtocolViolationException("Request Host not parsed")
                End If

                ' On the first request LastHost is Nothing, which VB compares as an empty string,
                ' so any non-empty host differs.
                If Host <> LastHost Then

                    If TargetSocket Is Nothing Then
                        TargetEndPoint = DnsCache.DomainEndPointToIPEndPoint(Host)
                        TargetSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                        TargetSocket.ReceiveTimeout = Timeout
                        TargetSocket.SendTimeout = Timeout
                        Proxy.InitialServer(TargetSocket)
                        LastHost = Host
                    Else
                        ' A request for a different host on the same client connection is refused;
                        ' this exception is not caught below and leaves Run after Finally closes
                        ' both sockets.
                        Throw New ProtocolViolationException()
                    End If
                End If

                ' Connects on the first request and keeps the connection for later requests to the
                ' same host.
                If Not TargetSocket.Connected Then
                    TargetSocket.Connect(TargetEndPoint)
                End If

                Proxy.WriterRequestHeader(requestHeader)
                Proxy.Upload(requestHeader)
                Dim ResponseHeader = Proxy.ReadResponseHeader
                Dim length = ResponseHeader.ContentLength
                Proxy.WriterResponseHeader(ResponseHeader)
                Proxy.Download(ResponseHeader)
                If ResponseHeader.ConnectionClose Then
                    Exit Do
                End If
                If requestHeader.ConnectionClose Then
                    Exit Do
                End If
            Loop
        Catch ex As BinaryInterceptedException
            ' The cast requires the proxy to be a BinaryIntercepter, which holds only when a
            ' MimeMatcher was given.
            Dim header = CType(Proxy, BinaryIntercepter).CurrentRequest
            If TargetSocket IsNot Nothing Then
                Try
                    If TargetSocket.Connected Then
                        TargetSocket.Shutdown(SocketShutdown.Both)
                    End If
                Catch
                End Try
                TargetSocket.Dispose()
            End If
            UiCaller.UpdateRequestHeaderToTextBox(header.ToString)
        Catch ex As TaskCanceledException
        Catch ex As SocketException
        Catch ex As TimeoutException
        Finally
            If TargetSocket IsNot Nothing Then
                Try
                    If TargetSocket.Connected Then
                        TargetSocket.Shutdown(SocketShutdown.Both)
                    End If
                Catch
                End Try

                TargetSocket.Dispose()
            End If

            ' Shutdown can throw if the peer is already gone, so it is wrapped and Dispose still
            ' runs.
            Try
                If ClientSocket.Connected Then
                    ClientSocket.Shutdown(SocketShutdown.Both)
                End If
            Catch
            End Try

            ClientSocket.Dispose()
        End Try
    End Sub
End Class
