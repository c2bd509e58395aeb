Imports Firefly
Imports Firefly.GUI

Public Class UiCaller
    ''' <summary>
    ''' Private so the class is never instantiated; only the shared members are used.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Sub UpdateRequestHeaderToTextBox(ByVal Header As String)
        Dim FormMain As FormMain = Main.FormMain

        FormMain.BeginInvoke(
            Sub()
                FormMain.UpdateRequestHeaderToTextBox(Header)
            End Sub)
    End Sub

    Public Shared Sub Progress(ByVal Offset As Long, ByVal Total As Long)
        Dim FormMain As FormMain = Main.FormMain

        FormMain.BeginInvoke(
            Sub()
                FormMain.Label_Progress.Text = Formats("Progress: {0}/{1}", Offset, Total)
                FormMain.ProgressBar_Progress.Minimum = 0
                ' Maximum is set before Value so the new Value lies within the bar's range; a
                ' stale Maximum smaller than Offset would make the Value assignment throw.
                FormMain.ProgressBar_Progress.Maximum = CInt(Total)
                FormMain.ProgressBar_Progress.Value = CInt(Offset)
            End Sub)
    End Sub

    Public Shared Sub ShowError(ByVal Message As String)
        Dim FormMain As FormMain = Main.FormMain

        FormMain.BeginInvoke(
            Sub()
                MessageDialog.Show(Message, ExceptionInfo.AssemblyDescriptionOrTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Sub)
    End Sub

    ''' <summary>
    ''' Overload that passes extra detail text, such as the formatted exception information from
    ''' Verifyer, to the dialog alongside the message.
    ''' </summary>
    Public Shared Sub ShowError(ByVal Message As String, ByVal Information As String)
        Dim FormMain As FormMain = Main.FormMain

        FormMain.BeginInvoke(
            Sub()
                MessageDialog.Show(Message, Information, ExceptionInfo.AssemblyDescriptionOrTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Sub)
    End Sub

    Public Shared Sub ShowInfo(ByVal Message As String)
        Dim FormMain As FormMain = Main.FormMain

        FormMain.BeginInvoke(
            Sub()
                MessageDialog.Show(Message, ExceptionInfo.AssemblyDescriptionOrTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Sub)
    End Sub
End Class
