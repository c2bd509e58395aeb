' Describes one HTTP relay between a client socket and a server socket; WebProxy calls the members
' in this order: InitialClient, ReadRequestHeader, InitialServer, WriterRequestHeader, Upload,
' ReadResponseHeader, WriterResponseHeader, Download, and it handles Progress.
Imports System.Net.Sockets
Imports Firefly
Imports Firefly.Streaming

Public Interface IProxy
    Delegate Sub ProgressEventHandler(ByVal Offset As Long, ByVal Total As Long)
    Sub InitialClient(ByVal ClientSocket As Socket)
    Function ReadRequestHeader() As HttpRequestHeader
    Sub InitialServer(ByVal ServerSocket As Socket)
    Sub WriterRequestHeader(ByVal h As HttpRequestHeader)
    Sub Upload(ByVal h As HttpRequestHeader)
    Function ReadResponseHeader() As HttpResponseHeader
    Sub WriterResponseHeader(ByVal h As HttpResponseHeader)
    Sub Download(ByVal h As HttpResponseHeader)
    Event Progress As ProgressEventHandler
End Interface
