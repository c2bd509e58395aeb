Imports System.IO
Imports System.Text

''' <summary>
''' One test a job, each through the main window as Main.MainWindow opens it. The tests of a class run
''' one after another, and each leaves the window as it found it.
''' </summary>
Public Class FormMainTests
    Implements IClassFixture(Of Window)

    Private Shared ReadOnly Served As Byte() = Enumerable.Range(0, 5000).Select(Function(i) CByte((i * 7 + i \ 256) Mod 256)).ToArray
    Private w As Window

    Public Sub New(ByVal w As Window)
        Me.w = w
    End Sub

    Private Function Listen() As Integer
        Dim Port = Window.FreePort()
        w.Set(Sub(f) f.NumericUpDown_Port.Value = Port)
        w.Click(Function(f) f.Button_Listen)
        Return Port
    End Function

    Private Sub StopListening()
        w.Click(Function(f) f.Button_ListenStop)
        w.Set(Sub(f) f.NumericUpDown_Port.Value = 8000)
    End Sub

    Private Shared Function TempFile(ByVal Content As Byte()) As String
        Dim Path = IO.Path.GetTempFileName()
        File.WriteAllBytes(Path, Content)
        Return Path
    End Function

    <Fact>
    Public Sub StartShowsDefaults()
        Assert.Equal(8000D, w.Get(Function(f) f.NumericUpDown_Port.Value))
        Assert.Equal("application/octet-stream", w.Get(Function(f) f.TextBox_Mime.Text))
        Assert.False(w.Get(Function(f) f.Button_Capture.Enabled))
        Assert.False(w.Get(Function(f) f.Button_ListenStop.Enabled Or f.Button_DownloadStop.Enabled Or f.Button_VerifyStop.Enabled))
    End Sub

    <Fact>
    Public Sub ListenRelaysThroughProxyAndStopFreesPort()
        Using Server As New WebServer(Encoding.ASCII.GetBytes("Hello through the proxy"), "text/plain")
            Dim Port = Listen()
            Dim Response = Server.FetchThroughProxy(Port)
            Assert.StartsWith("HTTP/1.1 200", Response)
            Assert.EndsWith(vbCrLf & vbCrLf & "Hello through the proxy", Response)

            StopListening()
            Assert.True(w.Get(Function(f) f.Button_Listen.Enabled))
            Assert.False(Window.PortInUse(Port))
        End Using

        ' A port that another program holds is reported.
        Dim Taken As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Taken.Start()
        w.Set(Sub(f) f.NumericUpDown_Port.Value = CType(Taken.LocalEndpoint, Net.IPEndPoint).Port)
        w.Click(Function(f) f.Button_Listen)
        Assert.StartsWith("Failure", w.Message())
        StopListening()
        Taken.Stop()
    End Sub

    <Fact>
    Public Sub CaptureTakesFirstMatchingRequestHeader()
        Using Octet As New WebServer(Served, "application/octet-stream"), Html As New WebServer(Encoding.ASCII.GetBytes("<p>page</p>"), "text/html")
            Dim Port = Listen()
            w.Set(Sub(f) f.TextBox_Header.Text = "")

            ' An invalid regex gives the inputs back.
            w.Set(Sub(f)
                      f.CheckBox_MimeRegex.Checked = True
                      f.TextBox_Mime.Text = "("
                  End Sub)
            w.Click(Function(f) f.Button_Capture)
            Assert.True(w.Get(Function(f) f.Button_Capture.Enabled AndAlso f.TextBox_Mime.Enabled))

            w.Set(Sub(f) f.TextBox_Mime.Text = "^application/octet-")
            w.Click(Function(f) f.Button_Capture)
            Assert.True(w.Get(Function(f) f.Button_CaptureStop.Enabled))

            ' A response that does not match is relayed unchanged.
            Assert.EndsWith(vbCrLf & vbCrLf & "<p>page</p>", Html.FetchThroughProxy(Port))
            Assert.Equal("", w.Get(Function(f) f.TextBox_Header.Text))

            Assert.Null(Octet.FetchThroughProxy(Port))
            Window.WaitFor(Function() w.Get(Function(f) f.Button_Capture.Enabled))
            Assert.StartsWith(Octet.RequestHeader & vbCrLf, w.Get(Function(f) f.TextBox_Header.Text))
            Assert.False(w.Get(Function(f) f.Button_CaptureStop.Enabled))

            StopListening()
            w.Set(Sub(f)
                      f.CheckBox_MimeRegex.Checked = False
                      f.TextBox_Mime.Text = "application/octet-stream"
                  End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub FromFileSetsRangeToFileLength()
        Dim Path = TempFile(New Byte(999) {})
        w.Set(Sub(f)
                  f.TextBox_Header.Text = "GET http://127.0.0.1:1/file.bin HTTP/1.1" & vbCrLf & "Range: bytes=0-99"
                  f.FileSelectBox_File.Path = Path
              End Sub)
        w.Click(Function(f) f.Button_FromFile)
        Assert.Equal("GET http://127.0.0.1:1/file.bin HTTP/1.1" & vbCrLf & "Range: bytes=1000-", w.Get(Function(f) f.TextBox_Header.Text))

        w.Set(Sub(f) f.TextBox_Header.Text = "not a header")
        Assert.Equal("HttpRequestHeaderSyntaxError", w.ClickForMessage(Function(f) f.Button_FromFile))
        Assert.Equal("not a header", w.Get(Function(f) f.TextBox_Header.Text))
        File.Delete(Path)
    End Sub

    <Fact>
    Public Sub DownloadAppendsRestOfFile()
        Dim Path = TempFile(Served.Take(1000).ToArray)
        Using Octet As New WebServer(Served, "application/octet-stream"), Html As New WebServer(Served, "text/html")
            w.Set(Sub(f)
                      f.TextBox_Header.Text = Octet.RequestHeader
                      f.FileSelectBox_File.Path = Path
                  End Sub)
            w.Click(Function(f) f.Button_FromFile)
            w.Click(Function(f) f.Button_Download)
            Assert.Equal("Success", w.Message())
            Assert.Equal(Served, File.ReadAllBytes(Path))
            Assert.Equal("Progress: 4000/4000", w.Get(Function(f) f.Label_Progress.Text))

            ' Stop, then a new header, give Download back.
            w.Click(Function(f) f.Button_DownloadStop)
            w.Set(Sub(f) f.TextBox_Header.Text = Html.RequestHeader)
            w.Click(Function(f) f.Button_Download)
            Assert.Equal("ServerReturnMimeTypeNotExpected", w.Message())
            Assert.Equal(Served, File.ReadAllBytes(Path))
            w.Click(Function(f) f.Button_DownloadStop)
        End Using
        File.Delete(Path)
    End Sub

    <Fact>
    Public Sub VerifyComparesPartsWithServer()
        Dim Changed = Served.ToArray
        Changed(10) = CByte(Changed(10) Xor 1)
        Changed(1500) = CByte(Changed(1500) Xor 1)
        Changed(3500) = CByte(Changed(3500) Xor 1)
        Dim Same = TempFile(Served), Different = TempFile(Changed)
        Using Octet As New WebServer(Served, "application/octet-stream"), Html As New WebServer(Served, "text/html")
            w.Set(Sub(f)
                      f.TextBox_Header.Text = Octet.RequestHeader
                      f.FileSelectBox_File.Path = Same
                  End Sub)
            w.Click(Function(f) f.Button_Verify)
            Assert.Equal("Success", w.Message())
            Assert.Equal("Progress: 5/5", w.Get(Function(f) f.Label_Progress.Text))

            ' Touching bad parts are merged.
            w.Click(Function(f) f.Button_VerifyStop)
            w.Set(Sub(f) f.FileSelectBox_File.Path = Different)
            w.Click(Function(f) f.Button_Verify)
            Assert.Equal("ErrorAt" & vbCrLf & vbCrLf & "0-2047" & vbCrLf & "3072-4095", w.Message())

            w.Click(Function(f) f.Button_VerifyStop)
            w.Set(Sub(f) f.TextBox_Header.Text = Html.RequestHeader)
            w.Click(Function(f) f.Button_Verify)
            Assert.Equal("ServerReturnNonOctet", w.Message())
            w.Click(Function(f) f.Button_VerifyStop)
        End Using
        File.Delete(Same)
        File.Delete(Different)
    End Sub
End Class
