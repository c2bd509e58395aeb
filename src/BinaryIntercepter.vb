' Wraps a Proxy and forwards every IProxy call to it unchanged, with two additions. It remembers
' the most recent request header it read. It checks each response header's content type against
' the supplied matcher. When the matcher accepts the type, ReadResponseHeader throws
' BinaryInterceptedException instead of returning the header. Progress events from the inner proxy
' are re-raised as this object's own.
Imports System.Net.Sockets
Public Class BinaryIntercepter
    Implements IProxy
    Dim Inner As New Proxy
    Dim MimeMatcher As Func(Of String, Boolean)
    Public Sub New(ByVal MimeMatcher As Func(Of String, Boolean))
        Me.MimeMatcher = MimeMatcher
        ' The handler is attached once, in the constructor, so progress from the inner Proxy is
        ' relayed for this object's whole life.
        AddHandler Inner.Progress, AddressOf Inner_Progress
    End Sub
    Public Sub InitialClient(ByVal ClientSocket As System.Net.Sockets.Socket) Implements IProxy.InitialClient
        Inner.InitialClient(ClientSocket)
    End Sub

    Dim CurrentRequestValue As HttpRequestHeader
    Public ReadOnly Property CurrentRequest As HttpRequestHeader
        Get
            Return CurrentRequestValue
        End Get
    End Property
    Public Function ReadRequestHeader() As HttpRequestHeader Implements IProxy.ReadRequestHeader
        Dim Header = Inner.ReadRequestHeader
        ' Stored before returning, so CurrentRequest names the request whose response may later be
        ' intercepted; it stays Nothing until the first read.
        CurrentRequestValue = Header
        Return Header
    End Function

    Public Sub InitialServer(ByVal ServerSocket As System.Net.Sockets.Socket) Implements IProxy.InitialServer
        Inner.InitialServer(ServerSocket)
    End Sub
    Public Sub WriterRequestHeader(ByVal h As HttpRequestHeader) Implements IProxy.WriterRequestHeader
        Inner.WriterRequestHeader(h)
    End Sub
    Public Sub Upload(ByVal h As HttpRequestHeader) Implements IProxy.Upload
        Inner.Upload(h)
    End Sub
    Public Function ReadResponseHeader() As HttpResponseHeader Implements IProxy.ReadResponseHeader
        Dim h = Inner.ReadResponseHeader
        ' By this point the inner proxy has already read the response header, so a match aborts
        ' the exchange after that header has been consumed.
        If MimeMatcher(h.ContentType) Then
            Throw New BinaryInterceptedException
        End If
        Return h
    End Function
    Public Sub WriterResponseHeader(ByVal h As HttpResponseHeader) Implements IProxy.WriterResponseHeader
        Inner.WriterResponseHeader(h)
    End Sub
    Public Sub Download(ByVal h As HttpResponseHeader) Implements IProxy.Download
        Inner.Download(h)
    End Sub
    Public Event Progress As IProxy.ProgressEventHandler Implements IProxy.Progress
    Private Sub Inner_Progress(ByVal Offset As Long, ByVal Total As Long)
        RaiseEvent Progress(Offset, Total)
    End Sub
End Class
