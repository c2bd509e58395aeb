<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormMain
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Button_Listen = New System.Windows.Forms.Button()
        Me.Button_ListenStop = New System.Windows.Forms.Button()
        Me.Button_Capture = New System.Windows.Forms.Button()
        Me.Button_CaptureStop = New System.Windows.Forms.Button()
        Me.NumericUpDown_Port = New System.Windows.Forms.NumericUpDown()
        Me.Label_Port = New System.Windows.Forms.Label()
        Me.FileSelectBox_File = New Firefly.GUI.FileSelectBox()
        Me.TextBox_Header = New System.Windows.Forms.TextBox()
        Me.Label_Header = New System.Windows.Forms.Label()
        Me.Button_FromFile = New System.Windows.Forms.Button()
        Me.Button_Download = New System.Windows.Forms.Button()
        Me.ProgressBar_Progress = New System.Windows.Forms.ProgressBar()
        Me.Label_Progress = New System.Windows.Forms.Label()
        Me.Button_DownloadStop = New System.Windows.Forms.Button()
        Me.Button_Verify = New System.Windows.Forms.Button()
        Me.Button_VerifyStop = New System.Windows.Forms.Button()
        Me.TextBox_Mime = New System.Windows.Forms.TextBox()
        Me.Label_Mime = New System.Windows.Forms.Label()
        Me.CheckBox_MimeRegex = New System.Windows.Forms.CheckBox()
        CType(Me.NumericUpDown_Port, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Button_Listen
        '
        Me.Button_Listen.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button_Listen.Location = New System.Drawing.Point(316, 9)
        Me.Button_Listen.Name = "Button_Listen"
        Me.Button_Listen.Size = New System.Drawing.Size(75, 23)
        Me.Button_Listen.TabIndex = 2
        Me.Button_Listen.Text = "Listen"
        Me.Button_Listen.UseVisualStyleBackColor = True
        '
        'Button_ListenStop
        '
        Me.Button_ListenStop.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button_ListenStop.Location = New System.Drawing.Point(397, 9)
        Me.Button_ListenStop.Name = "Button_ListenStop"
        Me.Button_ListenStop.Size = New System.Drawing.Size(75, 23)
        Me.Button_ListenStop.TabIndex = 3
        Me.Button_ListenStop.Text = "Stop"
        Me.Button_ListenStop.UseVisualStyleBackColor = True
        '
        'Button_Capture
        '
        Me.Button_Capture.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button_Capture.Location = New System.Drawing.Point(316, 38)
        Me.Button_Capture.Name = "Button_Capture"
        Me.Button_Capture.Size = New System.Drawing.Size(75, 23)
        Me.Button_Capture.TabIndex = 7
        Me.Button_Capture.Text = "Capture"
        Me.Button_Capture.UseVisualStyleBackColor = True
        '
        'Button_CaptureStop
        '
        Me.Button_CaptureStop.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button_CaptureStop.Location = New System.Drawing.Point(397, 38)
        Me.Button_CaptureStop.Name = "Button_CaptureStop"
        Me.Button_CaptureStop.Size = New System.Drawing.Size(75, 23)
        Me.Button_CaptureStop.TabIndex = 8
        Me.Button_CaptureStop.Text = "Stop"
        Me.Button_CaptureStop.UseVisualStyleBackColor = True
        '
        'NumericUpDown_Port
        '
        Me.NumericUpDown_Port.Location = New System.Drawing.Point(59, 12)
        Me.NumericUpDown_Port.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.NumericUpDown_Port.Name = "NumericUpDown_Port"
        Me.NumericUpDown_Port.Size = New System.Drawing.Size(63, 21)
        Me.NumericUpDown_Port.TabIndex = 1
        Me.NumericUpDown_Port.Value = New Decimal(New Integer() {8000, 0, 0, 0})
        '
        'Label_Port
        '
        Me.Label_Port.AutoSize = True
        Me.Label_Port.Location = New System.Drawing.Point(12, 14)
        Me.Label_Port.Name = "Label_Port"
        Me.Label_Port.Size = New System.Drawing.Size(29, 12)
        Me.Label_Port.TabIndex = 0
        Me.Label_Port.Text = "Port"
        '
        'FileSelectBox_File
        '
        Me.FileSelectBox_File.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FileSelectBox_File.AutoSize = True
        Me.FileSelectBox_File.Filter = "(*.*)|*.*"
        Me.FileSelectBox_File.IsSaveDialog = True
        Me.FileSelectBox_File.LabelText = "File"
        Me.FileSelectBox_File.Location = New System.Drawing.Point(12, 339)
        Me.FileSelectBox_File.ModeSelection = Firefly.GUI.FilePicker.ModeSelectionEnum.[New]
        Me.FileSelectBox_File.Name = "FileSelectBox_File"
        Me.FileSelectBox_File.Path = ""
        Me.FileSelectBox_File.Size = New System.Drawing.Size(460, 27)
        Me.FileSelectBox_File.SplitterDistance = 45
        Me.FileSelectBox_File.TabIndex = 11
        '
        'TextBox_Header
        '
        Me.TextBox_Header.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBox_Header.Location = New System.Drawing.Point(12, 85)
        Me.TextBox_Header.Multiline = True
        Me.TextBox_Header.Name = "TextBox_Header"
        Me.TextBox_Header.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBox_Header.Size = New System.Drawing.Size(460, 248)
        Me.TextBox_Header.TabIndex = 10
        '
        'Label_Header
        '
        Me.Label_Header.AutoSize = True
        Me.Label_Header.Location = New System.Drawing.Point(12, 66)
        Me.Label_Header.Name = "Label_Header"
        Me.Label_Header.Size = New System.Drawing.Size(41, 12)
        Me.Label_Header.TabIndex = 9
        Me.Label_Header.Text = "Header"
        '
        'Button_FromFile
        '
        Me.Button_FromFile.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Button_FromFile.Location = New System.Drawing.Point(12, 372)
        Me.Button_FromFile.Name = "Button_FromFile"
        Me.Button_FromFile.Size = New System.Drawing.Size(75, 23)
        Me.Button_FromFile.TabIndex = 12
        Me.Button_FromFile.Text = "FromFile"
        Me.Button_FromFile.UseVisualStyleBackColor = True
        '
        'Button_Download
        '
        Me.Button_Download.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button_Download.Location = New System.Drawing.Point(316, 372)
        Me.Button_Download.Name = "Button_Download"
        Me.Button_Download.Size = New System.Drawing.Size(75, 23)
        Me.Button_Download.TabIndex = 13
        Me.Button_Download.Text = "Download"
        Me.Button_Download.UseVisualStyleBackColor = True
        '
        'ProgressBar_Progress
        '
        Me.ProgressBar_Progress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ProgressBar_Progress.Location = New System.Drawing.Point(14, 430)
        Me.ProgressBar_Progress.Name = "ProgressBar_Progress"
        Me.ProgressBar_Progress.Size = New System.Drawing.Size(458, 23)
        Me.ProgressBar_Progress.TabIndex = 18
        '
        'Label_Progress
        '
        Me.Label_Progress.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label_Progress.AutoSize = True
        Me.Label_Progress.Location = New System.Drawing.Point(12, 406)
        Me.Label_Progress.Name = "Label_Progress"
        Me.Label_Progress.Size = New System.Drawing.Size(53, 12)
        Me.Label_Progress.TabIndex = 15
        Me.Label_Progress.Text = "Progress"
        '
        'Button_DownloadStop
        '
        Me.Button_DownloadStop.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button_DownloadStop.Location = New System.Drawing.Point(397, 372)
        Me.Button_DownloadStop.Name = "Button_DownloadStop"
        Me.Button_DownloadStop.Size = New System.Drawing.Size(75, 23)
        Me.Button_DownloadStop.TabIndex = 14
        Me.Button_DownloadStop.Text = "Stop"
        Me.Button_DownloadStop.UseVisualStyleBackColor = True
        '
        'Button_Verify
        '
        Me.Button_Verify.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button_Verify.Location = New System.Drawing.Point(316, 401)
        Me.Button_Verify.Name = "Button_Verify"
        Me.Button_Verify.Size = New System.Drawing.Size(75, 23)
        Me.Button_Verify.TabIndex = 16
        Me.Button_Verify.Text = "Verify"
        Me.Button_Verify.UseVisualStyleBackColor = True
        '
        'Button_VerifyStop
        '
        Me.Button_VerifyStop.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button_VerifyStop.Location = New System.Drawing.Point(397, 401)
        Me.Button_VerifyStop.Name = "Button_VerifyStop"
        Me.Button_VerifyStop.Size = New System.Drawing.Size(75, 23)
        Me.Button_VerifyStop.TabIndex = 17
        Me.Button_VerifyStop.Text = "Stop"
        Me.Button_VerifyStop.UseVisualStyleBackColor = True
        '
        'TextBox_Mime
        '
        Me.TextBox_Mime.Location = New System.Drawing.Point(59, 40)
        Me.TextBox_Mime.Name = "TextBox_Mime"
        Me.TextBox_Mime.Size = New System.Drawing.Size(191, 21)
        Me.TextBox_Mime.TabIndex = 5
        Me.TextBox_Mime.Text = "application/octet-stream"
        '
        'Label_Mime
        '
        Me.Label_Mime.AutoSize = True
        Me.Label_Mime.Location = New System.Drawing.Point(12, 43)
        Me.Label_Mime.Name = "Label_Mime"
        Me.Label_Mime.Size = New System.Drawing.Size(29, 12)
        Me.Label_Mime.TabIndex = 4
        Me.Label_Mime.Text = "Mime"
        '
        'CheckBox_MimeRegex
        '
        Me.CheckBox_MimeRegex.AutoSize = True
        Me.CheckBox_MimeRegex.Location = New System.Drawing.Point(256, 42)
        Me.CheckBox_MimeRegex.Name = "CheckBox_MimeRegex"
        Me.CheckBox_MimeRegex.Size = New System.Drawing.Size(54, 16)
        Me.CheckBox_MimeRegex.TabIndex = 6
        Me.CheckBox_MimeRegex.Text = "Regex"
        Me.CheckBox_MimeRegex.UseVisualStyleBackColor = True
        '
        'FormMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(484, 465)
        Me.Controls.Add(Me.CheckBox_MimeRegex)
        Me.Controls.Add(Me.Label_Mime)
        Me.Controls.Add(Me.TextBox_Mime)
        Me.Controls.Add(Me.Label_Progress)
        Me.Controls.Add(Me.ProgressBar_Progress)
        Me.Controls.Add(Me.Button_Verify)
        Me.Controls.Add(Me.Button_Download)
        Me.Controls.Add(Me.Button_FromFile)
        Me.Controls.Add(Me.Label_Header)
        Me.Controls.Add(Me.TextBox_Header)
        Me.Controls.Add(Me.FileSelectBox_File)
        Me.Controls.Add(Me.Label_Port)
        Me.Controls.Add(Me.NumericUpDown_Port)
        Me.Controls.Add(Me.Button_Capture)
        Me.Controls.Add(Me.Button_VerifyStop)
        Me.Controls.Add(Me.Button_DownloadStop)
        Me.Controls.Add(Me.Button_CaptureStop)
        Me.Controls.Add(Me.Button_ListenStop)
        Me.Controls.Add(Me.Button_Listen)
        Me.Name = "FormMain"
        Me.Text = "ManualDownloader"
        CType(Me.NumericUpDown_Port, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Button_Listen As System.Windows.Forms.Button
    Friend WithEvents Button_ListenStop As System.Windows.Forms.Button
    Friend WithEvents Button_Capture As System.Windows.Forms.Button
    Friend WithEvents Button_CaptureStop As System.Windows.Forms.Button
    Friend WithEvents NumericUpDown_Port As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label_Port As System.Windows.Forms.Label
    Friend WithEvents FileSelectBox_File As Firefly.GUI.FileSelectBox
    Friend WithEvents TextBox_Header As System.Windows.Forms.TextBox
    Friend WithEvents Label_Header As System.Windows.Forms.Label
    Friend WithEvents Button_FromFile As System.Windows.Forms.Button
    Friend WithEvents Button_Download As System.Windows.Forms.Button
    Friend WithEvents ProgressBar_Progress As System.Windows.Forms.ProgressBar
    Friend WithEvents Label_Progress As System.Windows.Forms.Label
    Friend WithEvents Button_DownloadStop As System.Windows.Forms.Button
    Friend WithEvents Button_Verify As System.Windows.Forms.Button
    Friend WithEvents Button_VerifyStop As System.Windows.Forms.Button
    Friend WithEvents TextBox_Mime As System.Windows.Forms.TextBox
    Friend WithEvents Label_Mime As System.Windows.Forms.Label
    Friend WithEvents CheckBox_MimeRegex As System.Windows.Forms.CheckBox

End Class
