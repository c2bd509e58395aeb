Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Firefly

Public Class HttpHeaderTests
    <Fact>
    Public Sub ParseReadsRequestLineAndFieldsAndWritesThemBack()
        Dim h = HttpRequestHeader.Parse("GET http://a.example/x HTTP/1.1" & vbLf & "Host:   a.example  " & vbCrLf & "Accept: */*")
        Assert.Equal("GET", h.Verb)
        Assert.Equal("1.1", h.Version)
        Assert.Equal("a.example", h.TryGetField("host").Value)
        Assert.Null(h.TryGetField("Range"))
        Assert.Equal("GET http://a.example/x HTTP/1.1" & vbCrLf & "Host: a.example" & vbCrLf & "Accept: */*", h.ToString)

        Assert.Throws(Of ArgumentException)(Function() HttpRequestHeader.Parse("GET /x"))
        Assert.Throws(Of ArgumentException)(Function() HttpRequestHeader.Parse("GET /x HTTP/1.1" & vbCrLf & "no colon"))
        Assert.Throws(Of ArgumentException)(Function() HttpRequestHeader.Parse("GET /x HTTP/1.1" & vbCrLf))
    End Sub

    <Fact>
    Public Sub RangeGetReadsBytesFieldWithOpenBounds()
        Dim Range = Function(Field As String) HttpRequestHeader.Parse("GET /x HTTP/1.1" & Field).Range
        Assert.Equal({0L, Int64.MaxValue}, {Range("").Lower, Range("").Upper})
        Assert.Equal({500L, Int64.MaxValue}, {Range(vbCrLf & "Range: bytes=500-").Lower, Range(vbCrLf & "Range: bytes=500-").Upper})
        Assert.Equal({0L, 99L}, {Range(vbCrLf & "range: BYTES=-99").Lower, Range(vbCrLf & "range: BYTES=-99").Upper})
        Assert.Throws(Of InvalidOperationException)(Function() Range(vbCrLf & "Range: bytes=9-1"))
        Assert.Throws(Of InvalidOperationException)(Function() Range(vbCrLf & "Range: items=1-2"))
    End Sub

    <Fact>
    Public Sub RangeSetReplacesFieldOrAppendsOne()
        Dim h = HttpRequestHeader.Parse("GET /x HTTP/1.1" & vbCrLf & "Range: bytes=0-1" & vbCrLf & "Host: a")
        h.Range = New RangeInt64(1000, Int64.MaxValue)
        Assert.Equal("GET /x HTTP/1.1" & vbCrLf & "Range: bytes=1000-" & vbCrLf & "Host: a", h.ToString)

        h = HttpRequestHeader.Parse("GET /x HTTP/1.1")
        h.Range = New RangeInt64(1024, 2047)
        Assert.Equal("GET /x HTTP/1.1" & vbCrLf & "Range: bytes=1024-2047", h.ToString)
    End Sub

    <Fact>
    Public Sub ContentLengthAndConnectionCloseFollowFieldsThenVersion()
        Dim Request = Function(Text As String) HttpRequestHeader.Parse(Text)
        Assert.Equal(0L, Request("POST /x HTTP/1.1").ContentLength)
        Assert.Equal(12L, Request("POST /x HTTP/1.1" & vbCrLf & "Content-Length: 12").ContentLength)
        Assert.False(Request("GET /x HTTP/1.1").ConnectionClose)
        Assert.True(Request("GET /x HTTP/1.0").ConnectionClose)
        Assert.True(Request("GET /x HTTP/1.1" & vbCrLf & "Connection: Close").ConnectionClose)
        Assert.False(Request("GET /x HTTP/1.0" & vbCrLf & "Connection: keep-alive").ConnectionClose)
        Assert.Throws(Of ProtocolViolationException)(Function() Request("GET /x HTTP/2").ConnectionClose)
        Assert.Throws(Of ProtocolViolationException)(Function() Request("GET /x HTTP/1.1" & vbCrLf & "Connection: upgrade").ConnectionClose)

        Dim Response = HttpResponseHeader.Parse("HTTP/1.0 206 Partial Content " & vbCrLf & "Content-Length: 5" & vbCrLf & "Content-Type: application/octet-stream")
        Assert.Equal(206, Response.StatusCode)
        Assert.Equal("Partial Content", Response.StatusText)
        Assert.Equal(5L, Response.ContentLength)
        Assert.Equal("application/octet-stream", Response.ContentType)
        Assert.True(Response.ConnectionClose)
        Assert.Null(HttpResponseHeader.Parse("HTTP/1.1 200 OK").ContentType)
    End Sub

    <Fact>
    Public Sub TryGetHostTakesHostFieldThenAbsoluteUrl()
        Assert.Equal("b:81", HttpRequestHeader.Parse("GET http://a:80/x HTTP/1.1" & vbCrLf & "Host: b:81").TryGetHost)
        Assert.Equal("a:8080", HttpRequestHeader.Parse("GET http://a:8080/x?y HTTP/1.1").TryGetHost)
        Assert.Throws(Of InvalidOperationException)(Function() HttpRequestHeader.Parse("GET /x HTTP/1.1").TryGetHost)
    End Sub

    <Fact>
    Public Sub DnsCacheSplitsPortAndDefaultsTo80()
        Assert.Equal(New IPEndPoint(IPAddress.Loopback, 8080), DnsCache.DomainEndPointToIPEndPoint("127.0.0.1:8080"))
        Assert.Equal(New IPEndPoint(IPAddress.Loopback, 80), DnsCache.DomainEndPointToIPEndPoint("127.0.0.1"))
        ' A name that does not resolve gives the resolver's own error. An empty label fails before
        ' any query is sent.
        Assert.Throws(Of SocketException)(Function() DnsCache.DomainEndPointToIPEndPoint("a..b"))
    End Sub
End Class

Public Class HttpSocketTests
    ''' <summary>
    ''' Connects a socket pair on 127.0.0.1 and wraps the accepted side in Http.
    ''' </summary>
    Private Shared Function Pair(ByRef Sender As Socket) As Http
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Sender = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Sender.Connect(l.LocalEndpoint)
        Dim Accepted = l.AcceptSocket()
        l.Stop()
        Accepted.ReceiveTimeout = 10000
        Return New Http(Accepted)
    End Function

    <Fact>
    Public Sub ReadsHeaderThenBodyKeptFromSameReceive()
        Dim Sender As Socket = Nothing
        Dim h = Pair(Sender)
        Sender.Send(Encoding.ASCII.GetBytes("POST /x HTTP/1.1" & vbCrLf & "Content-Length: 10" & vbCrLf & vbCrLf & "0123"))
        Dim Header = h.ReadRequestHeader()
        Assert.Equal(10L, Header.ContentLength)

        ' Body bytes left over must be drained before the next header.
        Assert.Throws(Of ProtocolViolationException)(Function() h.ReadHeaderString())

        Sender.Send(Encoding.ASCII.GetBytes("456789"))
        Dim Body(11) As Byte
        Using s As New Streaming.ByteArrayStream(Body, 2)
            h.ReadToStream(s, Header.ContentLength)
        End Using
        Assert.Equal("0123456789", Encoding.ASCII.GetString(Body, 2, 10))

        Sender.Send(Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf))
        Assert.Equal(200, h.ReadResponseHeader().StatusCode)

        ' A peer that closes before the whole body has come ends the read instead of hanging it.
        Sender.Send(Encoding.ASCII.GetBytes("01234"))
        Sender.Shutdown(SocketShutdown.Send)
        Dim Reading = Threading.Tasks.Task.Run(Sub() h.Read(Body, 0, 10))
        Assert.IsType(Of ProtocolViolationException)(Assert.Throws(Of AggregateException)(Function() Reading.Wait(10000)).InnerException)
        Sender.Dispose()
    End Sub

    <Fact>
    Public Sub HeaderWithoutTerminatorIsRefused()
        Dim Sender As Socket = Nothing
        Dim h = Pair(Sender)
        Sender.Send(Encoding.ASCII.GetBytes("GET /x HTTP/1.1" & vbCrLf))
        Threading.Thread.Sleep(200)
        Assert.Throws(Of ProtocolViolationException)(Function() h.ReadRequestHeader())
        Sender.Dispose()
    End Sub

    <Fact>
    Public Sub WritesHeaderWithTerminatorAndRelaysBody()
        Dim FromSender As Socket = Nothing, ToSender As Socket = Nothing
        Dim Source = Pair(FromSender), Target = Pair(ToSender)
        Dim Output As New Http(ToSender)
        Output.WriterRequestHeader(HttpRequestHeader.Parse("GET /x HTTP/1.1" & vbCrLf & "Host: a"))
        Assert.Equal("GET /x HTTP/1.1" & vbCrLf & "Host: a", Target.ReadHeaderString())

        ' 40000 bytes go in segments of 16384, 16384 and 7232.
        Dim Data = Enumerable.Range(0, 40000).Select(Function(i) CByte(i Mod 251)).ToArray
        FromSender.Send(Data)
        Dim Reports As New List(Of Long)
        AddHandler Source.Progress, Sub(Offset, Total) Reports.Add(Offset)
        Source.ReadTo(Output, Data.Length)
        Assert.Equal({0L, 16384L, 32768L, 40000L}, Reports)
        Dim Received(39999) As Byte
        Target.Read(Received, 0, Received.Length)
        Assert.Equal(Data, Received)
        FromSender.Dispose()
        ToSender.Dispose()
    End Sub
End Class
