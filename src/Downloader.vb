' Downloads one HTTP resource straight to a file. It parses a raw request header, resolves its
' Host through DnsCache, connects a TCP socket with 60-second timeouts, sends the request and
' reads the response header. The body is written only when the matcher accepts the response
' content type, and it is appended to whatever the file already holds. Progress and the outcome
' are reported through UiCaller. A cancellation request surfaces as TaskCanceledException from the
' progress callback, and Run swallows it without showing any message.
Imports Firefly
Imports System.IO
Imports System.Net.Sockets
Imports System.Net
Imports Firefly.Streaming
Imports System.Threading
Public Class Downloader
    Dim Cancellation As CancellationToken
    Dim RequestHeader As HttpRequestHeader
    Dim MimeMatcher As Func(Of String, Boolean)
    Dim FilePath As String
    Public Sub New(ByVal Cancellation As CancellationToken, ByVal RequestHeader As String, ByVal MimeMatcher As Func(Of String, Boolean), ByVal FilePath As String)
        Me.Cancellation = Cancellation
        ' The header is parsed in the constructor, so a malformed header throws to the caller here
        ' rather than being reported by Run's error handling.
        Me.RequestHeader = HttpRequestHeader.Parse(RequestHeader)
        Me.MimeMatcher = MimeMatcher
        Me.FilePath = FilePath
    End Sub
    Private Sub Progress(ByVal Offset As Long, ByVal Total As Long)
        UiCaller.Progress(Offset, Total)
        ' The token is checked only when Http raises Progress, so a cancellation request takes
        ' effect at the next progress report.
        If Cancellation.IsCancellationRequested Then
            Throw New TaskCanceledException()
        End If
    End Sub

    Dim Timeout As Integer = 60000
    Public Sub Run()
        ' Declared outside Try so that Finally closes the connection on every path.
        Dim sock As Socket = Nothing
        Try
            Dim Host = RequestHeader.TryGetHost
            ' Without a Host there is no endpoint to connect to, so the request is rejected before
            ' any socket is opened.
            If Host = "" Then
                Throw New ProtocolViolationException("Request Host not parsed")
            End If
            Dim ep = DnsCache.DomainEndPointToIPEndPoint(Host)
            sock = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            sock.ReceiveTimeout = Timeout
            sock.SendTimeout = Timeout
            sock.Connect(ep)
            Dim http As New Http(sock)
            http.WriterRequestHeader(RequestHeader)
            Dim ResponseHeader = http.ReadResponseHeader
            ' On a rejected content type the body is never read and no file is touched; Finally
            ' still disposes the socket.
            If MimeMatcher(ResponseHeader.ContentType) = False Then
                UiCaller.ShowError("ServerReturnMimeTypeNotExpected")
                Return
            End If
            AddHandler http.Progress, AddressOf Progress
            Using s = StreamEx.Create(FilePath, FileMode.OpenOrCreate, FileShare.Read)
                ' Seeking to the end makes the write an append, so bytes left by an earlier run
                ' are kept and extended rather than overwritten.
                s.Position = s.Length
                http.ReadToStream(s, ResponseHeader.ContentLength)
            End Using

            sock.Shutdown(SocketShutdown.Both)
            sock.Dispose()
            sock = Nothing
            http = Nothing
            UiCaller.ShowInfo("Success")
        Catch ex As TaskCanceledException
        Catch ex As Exception
            UiCaller.ShowError("Failure", ExceptionInfo.GetExceptionInfo(ex))
        Finally
            ' sock is non-null here only on an early return or an exception, because the success
            ' path disposes it and clears it.
            If sock IsNot Nothing Then sock.Dispose()
        End Try

    End Sub
End Class
