' Stand-in for the outside Firefly library: only the members that ManualDownloader calls.
Imports System.Windows.Forms

Namespace Firefly.GUI
    Public NotInheritable Class ExceptionHandler
        Private Sub New()
        End Sub

        Public Shared Sub PopupException(ByVal ex As Exception)
            MessageBox.Show(ExceptionInfo.GetExceptionInfo(ex), ExceptionInfo.AssemblyDescriptionOrTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Sub

        Public Shared Sub PopupException(ByVal ex As Exception, ByVal StackTrace As Diagnostics.StackTrace)
            MessageBox.Show(ExceptionInfo.GetExceptionInfo(ex) & TextEncoding.ControlChars.CrLf & StackTrace.ToString(), ExceptionInfo.AssemblyDescriptionOrTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Sub

        Public Shared Sub WriteError(ByVal ex As Exception)
            Console.Error.WriteLine(ExceptionInfo.GetExceptionInfo(ex))
        End Sub
    End Class

    Public NotInheritable Class MessageDialog
        Private Sub New()
        End Sub

        Public Shared Function Show(ByVal Message As String) As DialogResult
            Return MessageBox.Show(Message)
        End Function

        Public Shared Function Show(ByVal Message As String, ByVal Caption As String, ByVal Buttons As MessageBoxButtons, ByVal Icon As MessageBoxIcon) As DialogResult
            Return MessageBox.Show(Message, Caption, Buttons, Icon)
        End Function

        ''' <summary>
        ''' The Information text is shown below the message.
        ''' </summary>
        Public Shared Function Show(ByVal Message As String, ByVal Information As String, ByVal Caption As String, ByVal Buttons As MessageBoxButtons, ByVal Icon As MessageBoxIcon) As DialogResult
            Return MessageBox.Show(Message & TextEncoding.ControlChars.CrLf & TextEncoding.ControlChars.CrLf & Information, Caption, Buttons, Icon)
        End Function
    End Class

    Public NotInheritable Class FilePicker
        Private Sub New()
        End Sub

        Public Enum ModeSelectionEnum
            [New]
        End Enum
    End Class

    ''' <summary>
    ''' A label, a path box and a button that picks the path with a file dialog.
    ''' </summary>
    Public Class FileSelectBox
        Inherits UserControl

        Private Label As New Label With {.Dock = DockStyle.Left, .TextAlign = Drawing.ContentAlignment.MiddleLeft}
        Private TextBox As New TextBox With {.Dock = DockStyle.Fill}
        Private Button As New Button With {.Dock = DockStyle.Right, .Text = "...", .Width = 30}

        Public Property Filter As String
        Public Property IsSaveDialog As Boolean
        Public Property ModeSelection As FilePicker.ModeSelectionEnum

        Public Sub New()
            Controls.Add(TextBox)
            Controls.Add(Button)
            Controls.Add(Label)
            AddHandler Button.Click, AddressOf Button_Click
        End Sub

        Public Property LabelText As String
            Get
                Return Label.Text
            End Get
            Set(ByVal Value As String)
                Label.Text = Value
            End Set
        End Property

        Public Property Path As String
            Get
                Return TextBox.Text
            End Get
            Set(ByVal Value As String)
                TextBox.Text = Value
            End Set
        End Property

        ''' <summary>
        ''' The label part's width.
        ''' </summary>
        Public Property SplitterDistance As Integer
            Get
                Return Label.Width
            End Get
            Set(ByVal Value As Integer)
                Label.Width = Value
            End Set
        End Property

        Private Sub Button_Click(ByVal sender As Object, ByVal e As EventArgs)
            Using d As FileDialog = If(IsSaveDialog, CType(New SaveFileDialog, FileDialog), New OpenFileDialog)
                d.Filter = Filter
                d.FileName = Path
                If d.ShowDialog(Me) = DialogResult.OK Then Path = d.FileName
            End Using
        End Sub
    End Class
End Namespace
