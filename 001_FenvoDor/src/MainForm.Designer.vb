<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<Global.System.Runtime.InteropServices.ComVisible(False)> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.lblPrimary = New System.Windows.Forms.Label()
        Me.ImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.lblSecondary = New System.Windows.Forms.Label()
        Me.cboDelay = New System.Windows.Forms.ComboBox()
        Me.pbDownload = New System.Windows.Forms.ProgressBar()
        Me.cbManual = New System.Windows.Forms.CheckBox()
        Me.cbExtraction = New System.Windows.Forms.CheckBox()
        Me.ttHelp = New System.Windows.Forms.ToolTip(Me.components)
        Me.TimerProgress = New System.Windows.Forms.Timer(Me.components)
        Me.btnDownload = New System.Windows.Forms.Label()
        Me.btnInfo = New System.Windows.Forms.Label()
        Me.btnInstall = New System.Windows.Forms.Label()
        Me.btnClose = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblPrimary
        '
        Me.lblPrimary.AutoSize = True
        Me.lblPrimary.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPrimary.Location = New System.Drawing.Point(12, 21)
        Me.lblPrimary.Name = "lblPrimary"
        Me.lblPrimary.Size = New System.Drawing.Size(285, 13)
        Me.lblPrimary.TabIndex = 5
        Me.lblPrimary.Text = "An update is available, click the Download button to begin,"
        '
        'ImageList
        '
        Me.ImageList.ImageStream = CType(resources.GetObject("ImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList.Images.SetKeyName(0, "medium_plus.ico")
        Me.ImageList.Images.SetKeyName(1, "medium_question.ico")
        Me.ImageList.Images.SetKeyName(2, "medium_refresh.ico")
        Me.ImageList.Images.SetKeyName(3, "medium_minus.ico")
        Me.ImageList.Images.SetKeyName(4, "help_book.ico")
        Me.ImageList.Images.SetKeyName(5, "large_refresh.ico")
        Me.ImageList.Images.SetKeyName(6, "large_refresh_90.ico")
        Me.ImageList.Images.SetKeyName(7, "large_refresh_180.ico")
        Me.ImageList.Images.SetKeyName(8, "large_refresh_270.ico")
        Me.ImageList.Images.SetKeyName(9, "medium_checkmark.ico")
        '
        'lblSecondary
        '
        Me.lblSecondary.AutoSize = True
        Me.lblSecondary.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSecondary.ForeColor = System.Drawing.Color.Blue
        Me.lblSecondary.Location = New System.Drawing.Point(12, 57)
        Me.lblSecondary.Name = "lblSecondary"
        Me.lblSecondary.Size = New System.Drawing.Size(66, 13)
        Me.lblSecondary.TabIndex = 5
        Me.lblSecondary.Text = "This is a test"
        '
        'cboDelay
        '
        Me.cboDelay.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDelay.FormattingEnabled = True
        Me.cboDelay.Items.AddRange(New Object() {" Remind in 1 day", " Remind in 1 week"})
        Me.cboDelay.Location = New System.Drawing.Point(262, 148)
        Me.cboDelay.Name = "cboDelay"
        Me.cboDelay.Size = New System.Drawing.Size(112, 21)
        Me.cboDelay.TabIndex = 3
        Me.cboDelay.TabStop = False
        '
        'pbDownload
        '
        Me.pbDownload.Location = New System.Drawing.Point(14, 40)
        Me.pbDownload.Name = "pbDownload"
        Me.pbDownload.Size = New System.Drawing.Size(360, 10)
        Me.pbDownload.Step = 1
        Me.pbDownload.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.pbDownload.TabIndex = 6
        '
        'cbManual
        '
        Me.cbManual.AutoSize = True
        Me.cbManual.Location = New System.Drawing.Point(262, 127)
        Me.cbManual.Name = "cbManual"
        Me.cbManual.Size = New System.Drawing.Size(110, 17)
        Me.cbManual.TabIndex = 7
        Me.cbManual.TabStop = False
        Me.cbManual.Text = "Manual download"
        Me.ttHelp.SetToolTip(Me.cbManual, " download files manually from a simple web page ")
        Me.cbManual.UseVisualStyleBackColor = True
        '
        'cbExtraction
        '
        Me.cbExtraction.AutoSize = True
        Me.cbExtraction.Location = New System.Drawing.Point(262, 104)
        Me.cbExtraction.Name = "cbExtraction"
        Me.cbExtraction.Size = New System.Drawing.Size(117, 17)
        Me.cbExtraction.TabIndex = 8
        Me.cbExtraction.TabStop = False
        Me.cbExtraction.Text = "Alternate extraction"
        Me.ttHelp.SetToolTip(Me.cbExtraction, " use an alternate method to extract the files prior to updating in case  a policy " & _
        "prevents self-extraction ")
        Me.cbExtraction.UseVisualStyleBackColor = True
        '
        'TimerProgress
        '
        Me.TimerProgress.Interval = 500
        '
        'btnDownload
        '
        Me.btnDownload.BackColor = System.Drawing.SystemColors.Control
        Me.btnDownload.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.btnDownload.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnDownload.ImageKey = "medium_refresh.ico"
        Me.btnDownload.ImageList = Me.ImageList
        Me.btnDownload.Location = New System.Drawing.Point(13, 127)
        Me.btnDownload.Name = "btnDownload"
        Me.btnDownload.Size = New System.Drawing.Size(220, 40)
        Me.btnDownload.TabIndex = 10
        Me.btnDownload.Text = "               Step 1 - Download Files"
        Me.btnDownload.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnInfo
        '
        Me.btnInfo.BackColor = System.Drawing.SystemColors.Control
        Me.btnInfo.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.btnInfo.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnInfo.ImageKey = "help_book.ico"
        Me.btnInfo.ImageList = Me.ImageList
        Me.btnInfo.Location = New System.Drawing.Point(13, 78)
        Me.btnInfo.Name = "btnInfo"
        Me.btnInfo.Size = New System.Drawing.Size(220, 40)
        Me.btnInfo.TabIndex = 9
        Me.btnInfo.Text = "               Read Update Information"
        Me.btnInfo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnInstall
        '
        Me.btnInstall.BackColor = System.Drawing.SystemColors.Control
        Me.btnInstall.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.btnInstall.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnInstall.ImageKey = "medium_plus.ico"
        Me.btnInstall.ImageList = Me.ImageList
        Me.btnInstall.Location = New System.Drawing.Point(13, 175)
        Me.btnInstall.Name = "btnInstall"
        Me.btnInstall.Size = New System.Drawing.Size(220, 40)
        Me.btnInstall.TabIndex = 11
        Me.btnInstall.Text = "               Step 2 - Install Files"
        Me.btnInstall.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnClose
        '
        Me.btnClose.BackColor = System.Drawing.SystemColors.Control
        Me.btnClose.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.btnClose.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnClose.ImageKey = "medium_plus.ico"
        Me.btnClose.ImageList = Me.ImageList
        Me.btnClose.Location = New System.Drawing.Point(262, 175)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(112, 40)
        Me.btnClose.TabIndex = 12
        Me.btnClose.Text = "               Close"
        Me.btnClose.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(387, 227)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnDownload)
        Me.Controls.Add(Me.btnInfo)
        Me.Controls.Add(Me.cbExtraction)
        Me.Controls.Add(Me.cbManual)
        Me.Controls.Add(Me.cboDelay)
        Me.Controls.Add(Me.lblSecondary)
        Me.Controls.Add(Me.lblPrimary)
        Me.Controls.Add(Me.pbDownload)
        Me.Controls.Add(Me.btnInstall)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(403, 266)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(403, 266)
        Me.Name = "MainForm"
        Me.Opacity = 0R
        Me.RightToLeftLayout = True
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = " BC FenteVex DORDANOR Update"
        Me.TopMost = True
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblPrimary As System.Windows.Forms.Label
    Friend WithEvents lblSecondary As System.Windows.Forms.Label
    Friend WithEvents cboDelay As System.Windows.Forms.ComboBox
    Friend WithEvents ImageList As System.Windows.Forms.ImageList
    Friend WithEvents pbDownload As System.Windows.Forms.ProgressBar
    Friend WithEvents cbManual As System.Windows.Forms.CheckBox
    Friend WithEvents cbExtraction As System.Windows.Forms.CheckBox
    Friend WithEvents ttHelp As System.Windows.Forms.ToolTip
    Friend WithEvents TimerProgress As System.Windows.Forms.Timer
    Friend WithEvents btnInfo As System.Windows.Forms.Label
    Friend WithEvents btnDownload As System.Windows.Forms.Label
    Friend WithEvents btnInstall As System.Windows.Forms.Label
    Friend WithEvents btnClose As System.Windows.Forms.Label
End Class
