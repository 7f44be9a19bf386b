<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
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

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。  
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.progressbarChecking = New System.Windows.Forms.ProgressBar()
        Me.lblChecking = New System.Windows.Forms.Label()
        Me.picImage = New System.Windows.Forms.PictureBox()
        Me.buttonCancel = New System.Windows.Forms.Button()
        Me.lblDownloadStatus = New System.Windows.Forms.Label()
        Me.webBrowser = New System.Windows.Forms.WebBrowser()
        CType(Me.picImage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'progressbarChecking
        '
        Me.progressbarChecking.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.progressbarChecking.Location = New System.Drawing.Point(30, 150)
        Me.progressbarChecking.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.progressbarChecking.MarqueeAnimationSpeed = 5
        Me.progressbarChecking.Name = "progressbarChecking"
        Me.progressbarChecking.Size = New System.Drawing.Size(820, 37)
        Me.progressbarChecking.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.progressbarChecking.TabIndex = 14
        '
        'lblChecking
        '
        Me.lblChecking.AutoSize = True
        Me.lblChecking.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lblChecking.Location = New System.Drawing.Point(128, 56)
        Me.lblChecking.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblChecking.Name = "lblChecking"
        Me.lblChecking.Size = New System.Drawing.Size(274, 29)
        Me.lblChecking.TabIndex = 13
        Me.lblChecking.Text = "Downloading update..."
        '
        'picImage
        '
        Me.picImage.Image = Global.Zenvitor.My.Resources.Resources.update
        Me.picImage.Location = New System.Drawing.Point(30, 23)
        Me.picImage.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.picImage.Name = "picImage"
        Me.picImage.Size = New System.Drawing.Size(90, 103)
        Me.picImage.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picImage.TabIndex = 16
        Me.picImage.TabStop = False
        '
        'buttonCancel
        '
        Me.buttonCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.buttonCancel.AutoSize = True
        Me.buttonCancel.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.buttonCancel.Location = New System.Drawing.Point(692, 217)
        Me.buttonCancel.Name = "buttonCancel"
        Me.buttonCancel.Size = New System.Drawing.Size(169, 45)
        Me.buttonCancel.TabIndex = 15
        Me.buttonCancel.Text = "Cancel"
        Me.buttonCancel.UseVisualStyleBackColor = True
        '
        'lblDownloadStatus
        '
        Me.lblDownloadStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblDownloadStatus.AutoSize = True
        Me.lblDownloadStatus.BackColor = System.Drawing.Color.Transparent
        Me.lblDownloadStatus.Location = New System.Drawing.Point(30, 217)
        Me.lblDownloadStatus.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblDownloadStatus.Name = "lblDownloadStatus"
        Me.lblDownloadStatus.Size = New System.Drawing.Size(198, 20)
        Me.lblDownloadStatus.TabIndex = 17
        Me.lblDownloadStatus.Text = "1.1 MB / 24.3 MB (10.22%)"
        '
        'webBrowser
        '
        Me.webBrowser.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.webBrowser.IsWebBrowserContextMenuEnabled = False
        Me.webBrowser.Location = New System.Drawing.Point(34, 205)
        Me.webBrowser.MinimumSize = New System.Drawing.Size(32, 37)
        Me.webBrowser.Name = "webBrowser"
        Me.webBrowser.ScriptErrorsSuppressed = True
        Me.webBrowser.Size = New System.Drawing.Size(820, 37)
        Me.webBrowser.TabIndex = 18
        Me.webBrowser.WebBrowserShortcutsEnabled = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(878, 279)
        Me.Controls.Add(Me.lblDownloadStatus)
        Me.Controls.Add(Me.buttonCancel)
        Me.Controls.Add(Me.webBrowser)
        Me.Controls.Add(Me.picImage)
        Me.Controls.Add(Me.progressbarChecking)
        Me.Controls.Add(Me.lblChecking)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Software Update"
        Me.TopMost = True
        CType(Me.picImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents buttonCancel As System.Windows.Forms.Button
    Friend WithEvents progressbarChecking As System.Windows.Forms.ProgressBar
    Friend WithEvents lblChecking As System.Windows.Forms.Label
    Friend WithEvents picImage As System.Windows.Forms.PictureBox
    Friend WithEvents lblDownloadStatus As System.Windows.Forms.Label
    Private WithEvents webBrowser As System.Windows.Forms.WebBrowser


End Class
