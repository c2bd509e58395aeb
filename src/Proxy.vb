' Relays one HTTP exchange between a client connection and a server connection, each wrapped in
' Http. The request header is read from the client and written to the server, and the body is then
' copied upward; the response header and body go the other way. Server-side calls need
' InitialServer first, and client-side calls need InitialClient, since each wrapper is Nothing
' until then.
Imports System.Net.Sockets

Public Class Proxy
    Implements IProxy

    Dim ClientSocketHttp As Http
    Dim ServerSocketHttp As Http

    Sub InitialClient(ByVal ClientSocket As System.Net.Sockets.Socket) Implements IProxy.InitialClient
        ClientSocketHttp = New Http(ClientSocket)
        ' Both connections forward into the one Progress event, so listeners get upload and
        ' download counts alike with no way to tell them apart.
        AddHandler ClientSocketHttp.Progress, AddressOf ClientSocketHttp_Progress
    End Sub

    Function ReadRequestHeader() As HttpRequestHeader Implements IProxy.ReadRequestHeader
        Return ClientSocketHttp.ReadRequestHeader()
    End Function

    Sub InitialServer(ByVal ServerSocket As System.Net.Sockets.Socket) Implements IProxy.InitialServer
        ServerSocketHttp = New Http(ServerSocket)
        AddHandler ServerSocketHttp.Progress, AddressOf ServerSocketHttp_Progress
    End Sub

    Sub WriterRequestHeader(ByVal h As HttpRequestHeader) Implements IProxy.WriterRequestHeader
        ServerSocketHttp.WriterRequestHeader(h)
    End Sub

    Sub Upload(ByVal h As HttpRequestHeader) Implements IProxy.Upload
        ' Copies exactly the request's Content-Length bytes; without that field nothing is copied.
        ClientSocketHttp.ReadTo(ServerSocketHttp, h.ContentLength)
    End Sub

    Function ReadResponseHeader() As HttpResponseHeader Implements IProxy.ReadResponseHeader
        Return ServerSocketHttp.ReadResponseHeader()
    End Function

    Sub WriterResponseHeader(ByVal h As HttpResponseHeader) Implements IProxy.WriterResponseHeader
        ClientSocketHttp.WriterResponseHeader(h)
    End Sub

    Sub Download(ByVal h As HttpResponseHeader) Implements IProxy.Download
        ServerSocketHttp.ReadTo(ClientSocketHttp, h.ContentLength)
    End Sub

    Event Progress(ByVal Offset As Long, ByVal Total As Long) Implements IProxy.Progress

    Private Sub ClientSocketHttp_Progress(ByVal Offset As Long, ByVal Total As Long)
        RaiseEvent Progress(Offset, Total)
    End Sub

    Private Sub ServerSocketHttp_Progress(ByVal Offset As Long, ByVal Total As Long)
        RaiseEvent Progress(Offset, Total)
    End Sub

End Class
