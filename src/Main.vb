' Starts the Windows Forms application with its main window and chooses how unhandled exceptions
' are dealt with.
Imports Firefly

Public Module Main
    Public FormMain As FormMain

    Sub Application_ThreadException(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
        GUI.ExceptionHandler.PopupException(e.Exception, New Diagnostics.StackTrace(4, True))
    End Sub

    <STAThread()>
    Function Main() As Integer
        Dim CommandLine As Firefly.CommandLine.CommandLineArguments = Firefly.CommandLine.GetCmdLine()
        Dim CommandLineValues() As String = CommandLine.Arguments
        Dim CommandLineOptions() As Firefly.CommandLine.CommandLineOption = CommandLine.Options

        ' With a debugger attached, unhandled UI exceptions go to it; otherwise they are caught
        ' and shown in a popup, and the handler is removed once the window loop ends.
        If Debugger.IsAttached Then
            Windows.Forms.Application.SetUnhandledExceptionMode(Windows.Forms.UnhandledExceptionMode.ThrowException)
            Return MainWindow()
        Else
            Windows.Forms.Application.SetUnhandledExceptionMode(Windows.Forms.UnhandledExceptionMode.CatchException)
            Try
                AddHandler Windows.Forms.Application.ThreadException, AddressOf Application_ThreadException
                Return MainWindow()
            Catch ex As Exception
                GUI.ExceptionHandler.PopupException(ex)
                Return -1
            Finally
                RemoveHandler Windows.Forms.Application.ThreadException, AddressOf Application_ThreadException
            End Try
        End If
    End Function

    Function MainWindow() As Integer
        Windows.Forms.Application.EnableVisualStyles()
        ' Kept in the public FormMain field; Run blocks until the window closes, and 0 is then
        ' returned.
        FormMain = New FormMain
        Windows.Forms.Application.Run(FormMain)
        Return 0
    End Function

End Module
