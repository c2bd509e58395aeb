' Runs three background jobs from the form, each with its own CancellationTokenSource, worker
' object and Task: a Listener on a chosen port, a Downloader and a Verifyer that both read the
' header text box and the selected file path. Each job has a start handler that creates the three
' fields and starts the task, and a stop handler that cancels, waits, then clears them. Button
' enabling sets the order of steps: Capture needs a running listener, and Download or Verify read
' whatever header is currently in the text box. A header can be typed in, or put there by
' UpdateRequestHeaderToTextBox, and Button_FromFile_Click can rewrite its range to resume into an
' existing file.
Imports Firefly, Firefly.GUI
Imports System.Text.RegularExpressions
Imports System.IO

Public Class FormMain
    Public Sub New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Button_ListenStop.Enabled = False
        Button_Capture.Enabled = False
        Button_CaptureStop.Enabled = False
        Button_DownloadStop.Enabled = False
        Button_VerifyStop.Enabled = False
        ' These three handlers are attached here by hand, not through Handles clauses.
        AddHandler Button_Listen.Click, AddressOf Button_Listen_Click
        AddHandler Button_Download.Click, AddressOf Button_Download_Click
        AddHandler Button_Verify.Click, AddressOf Button_Verify_Click
    End Sub

    Private ListenerCancellationSource As Threading.CancellationTokenSource
    Private Listener As Listener
    Private ListenerTask As Threading.Tasks.Task
    Private Sub Button_Listen_Click(sender As System.Object, e As System.EventArgs)
        NumericUpDown_Port.Enabled = False
        Button_Listen.Enabled = False
        ListenerCancellationSource = New Threading.CancellationTokenSource
        Listener = New Listener(ListenerCancellationSource.Token, CInt(NumericUpDown_Port.Value))
        ' The task gets the same token the Listener holds, so one Cancel both signals the running
        ' listener and stops a task that has not yet started.
        ListenerTask = New Threading.Tasks.Task(AddressOf Listener.Listen, ListenerCancellationSource.Token)
        ListenerTask.Start()
        Button_ListenStop.Enabled = True
        Button_Capture.Enabled = True
    End Sub
    Private Sub Button_ListenStop_Click(sender As System.Object, e As System.EventArgs) Handles Button_ListenStop.Click
        Button_ListenStop.Enabled = False
        Button_Capture.Enabled = False
        Button_CaptureStop.Enabled = False
        ' Wait rethrows faults and cancellation as exceptions; they are swallowed so the controls
        ' below are always reset.
        Try
            ListenerCancellationSource.Cancel()
            ListenerTask.Wait()
        Catch
        End Try
        Listener = Nothing
        ListenerTask = Nothing

        NumericUpDown_Port.Enabled = True
        Button_Listen.Enabled = True
    End Sub
    ''' <summary>
    ''' The text is read now: the regex is built once and the plain MIME string is copied, so later
    ''' edits to the box do not change a matcher already handed out. With regex, "video/" matches
    ''' "video/mp4" by partial match; without it, only the whole string "VIDEO/MP4" ignoring case
    ''' matches.
    ''' </summary>
    Private Function CreateMimeMatcher() As Func(Of String, Boolean)
        If CheckBox_MimeRegex.Checked Then
            ' An invalid pattern throws here.
            Dim Regex As New Regex(TextBox_Mime.Text, RegexOptions.IgnoreCase)
            Return Function(s As String) Regex.Match(s).Success
        Else
            Dim Mime As String = TextBox_Mime.Text
            Return Function(s As String) String.Equals(s, Mime, StringComparison.OrdinalIgnoreCase)
        End If
    End Function
    Private Sub Button_Capture_Click(sender As System.Object, e As System.EventArgs) Handles Button_Capture.Click
        If Listener Is Nothing Then Throw New InvalidOperationException
        Button_Capture.Enabled = False
        ' The MIME inputs stay locked while capturing, so the shown pattern is the one in use.
        TextBox_Mime.Enabled = False
        CheckBox_MimeRegex.Enabled = False
        Try
            Listener.SetMimeMatcher(CreateMimeMatcher())
        Catch ex As Exception
            ' Undo the locking so the user can correct the pattern and try again.
            GUI.ExceptionHandler.WriteError(ex)
            Button_Capture.Enabled = True
            TextBox_Mime.Enabled = True
            CheckBox_MimeRegex.Enabled = True
            Return
        End Try
        Button_CaptureStop.Enabled = True
    End Sub
    Private Sub Button_CaptureStop_Click(sender As System.Object, e As System.EventArgs) Handles Button_CaptureStop.Click
        If Listener Is Nothing Then Throw New InvalidOperationException
        Button_Capture.Enabled = True
        TextBox_Mime.Enabled = True
        CheckBox_MimeRegex.Enabled = True
        ' Passing Nothing in place of a matcher is how capture is switched off on the listener.
        Listener.SetMimeMatcher(Nothing)
        Button_CaptureStop.Enabled = False
    End Sub
    ''' <summary>
    ''' Shows the given header and then runs the capture-stop logic, so the form returns to the
    ''' not-capturing state.
    ''' </summary>
    Public Sub UpdateRequestHeaderToTextBox(ByVal Header As String)
        TextBox_Header.Text = Header
        Button_CaptureStop_Click(Me, Nothing)
    End Sub
    Private Sub Button_FromFile_Click(sender As System.Object, e As System.EventArgs) Handles Button_FromFile.Click
        Dim RequestHeader As HttpRequestHeader
        Try
            RequestHeader = HttpRequestHeader.Parse(TextBox_Header.Text)
        Catch ex As Exception
            MessageDialog.Show("HttpRequestHeaderSyntaxError")
            Return
        End Try
        Dim FileName As String = FileSelectBox_File.Path
        Dim Length As Int64
        ' Length is the existing file's size, or 0 when no file exists yet.
        If IO.File.Exists(FileName) Then
            With New IO.FileInfo(FileName)
                Length = .Length
            End With
        Else
            Length = 0L
        End If
        Dim RequestRange As RangeInt64 = RequestHeader.Range
        ' For a 1000-byte file the range becomes 1000 to Int64.MaxValue, so the request asks only
        ' for bytes after those already saved.
        RequestHeader.Range = New RangeInt64(Length, Int64.MaxValue)
        TextBox_Header.Text = RequestHeader.ToString
    End Sub
    Private DownloaderCancellationSource As Threading.CancellationTokenSource
    Private Downloader As Downloader
    Private DownloaderTask As Threading.Tasks.Task
    Private Sub Button_Download_Click(sender As System.Object, e As System.EventArgs)
        Dim MimeMatcher As Func(Of String, Boolean)
        Try
            MimeMatcher = CreateMimeMatcher()
        Catch ex As Exception
            GUI.ExceptionHandler.WriteError(ex)
            Return
        End Try
        DownloaderCancellationSource = New Threading.CancellationTokenSource
        Try
            ' Any constructor failure is reported as a header syntax error.
            Downloader = New Downloader(DownloaderCancellationSource.Token, TextBox_Header.Text, MimeMatcher, FileSelectBox_File.Path)
        Catch ex As Exception
            MessageDialog.Show("HttpRequestHeaderSyntaxError")
            Return
        End Try
        DownloaderTask = New Threading.Tasks.Task(AddressOf Downloader.Run, DownloaderCancellationSource.Token)
        DownloaderTask.Start()
        ' Stopping a download does not re-enable this button; only a later header edit does.
        Button_Download.Enabled = False
        Button_DownloadStop.Enabled = True
    End Sub
    Private Sub Button_DownloadStop_Click(sender As System.Object, e As System.EventArgs) Handles Button_DownloadStop.Click
        Button_DownloadStop.Enabled = False
        Try
            DownloaderCancellationSource.Cancel()
            DownloaderTask.Wait()
        Catch
        End Try
        Downloader = Nothing
        DownloaderTask = Nothing
    End Sub
    Private Sub TextBox_Header_TextChanged(sender As System.Object, e As System.EventArgs) Handles TextBox_Header.TextChanged
        ' True only after a download was stopped: while one runs the stop button is enabled, and
        ' before any run Download is already enabled.
        If Not Button_Download.Enabled AndAlso Not Button_DownloadStop.Enabled Then
            Button_Download.Enabled = True
        End If
    End Sub
    Private VerifyerCancellationSource As Threading.CancellationTokenSource
    Private Verifyer As Verifyer
    Private VerifyerTask As Threading.Tasks.Task
    Private Sub Button_Verify_Click(sender As System.Object, e As System.EventArgs)
        VerifyerCancellationSource = New Threading.CancellationTokenSource
        Try
            Verifyer = New Verifyer(VerifyerCancellationSource.Token, TextBox_Header.Text, FileSelectBox_File.Path)
        Catch ex As Exception
            MessageDialog.Show("HttpRequestHeaderSyntaxError")
            Return
        End Try
        VerifyerTask = New Threading.Tasks.Task(AddressOf Verifyer.Run, VerifyerCancellationSource.Token)
        VerifyerTask.Start()
        Button_Verify.Enabled = False
        Button_VerifyStop.Enabled = True
    End Sub
    Private Sub Button_VerifyStop_Click(sender As System.Object, e As System.EventArgs) Handles Button_VerifyStop.Click
        Button_VerifyStop.Enabled = False
        Try
            VerifyerCancellationSource.Cancel()
            VerifyerTask.Wait()
        Catch
        End Try
        Verifyer = Nothing
        VerifyerTask = Nothing
        ' Unlike Download, Verify is re-enabled as soon as the verifier stops.
        Button_Verify.Enabled = True
    End Sub
End Class
