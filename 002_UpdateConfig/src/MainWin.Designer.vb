<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainWin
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainWin))
        Me.lblScan = New System.Windows.Forms.Label()
        Me.txtScan = New System.Windows.Forms.TextBox()
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.btnScan = New System.Windows.Forms.Button()
        Me.lstFound = New System.Windows.Forms.ListBox()
        Me.btnNetwork = New System.Windows.Forms.Button()
        Me.lblFound = New System.Windows.Forms.Label()
        Me.btnModify = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.lblModify = New System.Windows.Forms.Label()
        Me.cmsPopMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.tsmiView = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmsPopMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblScan
        '
        Me.lblScan.AutoSize = True
        Me.lblScan.Location = New System.Drawing.Point(12, 9)
        Me.lblScan.Name = "lblScan"
        Me.lblScan.Size = New System.Drawing.Size(170, 13)
        Me.lblScan.TabIndex = 0
        Me.lblScan.Text = "Folder to scan for Acad.exe.Config"
        '
        'txtScan
        '
        Me.txtScan.Location = New System.Drawing.Point(15, 25)
        Me.txtScan.Name = "txtScan"
        Me.txtScan.Size = New System.Drawing.Size(432, 20)
        Me.txtScan.TabIndex = 1
        '
        'btnBrowse
        '
        Me.btnBrowse.Location = New System.Drawing.Point(453, 23)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(169, 23)
        Me.btnBrowse.TabIndex = 2
        Me.btnBrowse.Text = "Browse Computer ..."
        Me.btnBrowse.UseVisualStyleBackColor = True
        '
        'btnScan
        '
        Me.btnScan.Location = New System.Drawing.Point(453, 81)
        Me.btnScan.Name = "btnScan"
        Me.btnScan.Size = New System.Drawing.Size(169, 23)
        Me.btnScan.TabIndex = 4
        Me.btnScan.Text = "Re-Scan"
        Me.btnScan.UseVisualStyleBackColor = True
        '
        'lstFound
        '
        Me.lstFound.ContextMenuStrip = Me.cmsPopMenu
        Me.lstFound.FormattingEnabled = True
        Me.lstFound.Location = New System.Drawing.Point(15, 81)
        Me.lstFound.Name = "lstFound"
        Me.lstFound.SelectionMode = System.Windows.Forms.SelectionMode.MultiSimple
        Me.lstFound.Size = New System.Drawing.Size(432, 121)
        Me.lstFound.Sorted = True
        Me.lstFound.TabIndex = 6
        '
        'btnNetwork
        '
        Me.btnNetwork.Location = New System.Drawing.Point(453, 52)
        Me.btnNetwork.Name = "btnNetwork"
        Me.btnNetwork.Size = New System.Drawing.Size(169, 23)
        Me.btnNetwork.TabIndex = 3
        Me.btnNetwork.Text = "Browse Network ..."
        Me.btnNetwork.UseVisualStyleBackColor = True
        '
        'lblFound
        '
        Me.lblFound.AutoSize = True
        Me.lblFound.Location = New System.Drawing.Point(12, 65)
        Me.lblFound.Name = "lblFound"
        Me.lblFound.Size = New System.Drawing.Size(178, 13)
        Me.lblFound.TabIndex = 5
        Me.lblFound.Text = "Results of Scan for Acad.exe.Config"
        '
        'btnModify
        '
        Me.btnModify.Location = New System.Drawing.Point(12, 240)
        Me.btnModify.Name = "btnModify"
        Me.btnModify.Size = New System.Drawing.Size(169, 23)
        Me.btnModify.TabIndex = 8
        Me.btnModify.Text = "Modify Selected Config Files"
        Me.btnModify.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(453, 240)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(169, 23)
        Me.btnClose.TabIndex = 9
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'lblModify
        '
        Me.lblModify.AutoSize = True
        Me.lblModify.ForeColor = System.Drawing.SystemColors.Highlight
        Me.lblModify.Location = New System.Drawing.Point(12, 205)
        Me.lblModify.Name = "lblModify"
        Me.lblModify.Size = New System.Drawing.Size(565, 26)
        Me.lblModify.TabIndex = 7
        Me.lblModify.Text = resources.GetString("lblModify.Text")
        '
        'cmsPopMenu
        '
        Me.cmsPopMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmiView})
        Me.cmsPopMenu.Name = "cmsPopMenu"
        Me.cmsPopMenu.Size = New System.Drawing.Size(162, 26)
        '
        'tsmiView
        '
        Me.tsmiView.Name = "tsmiView"
        Me.tsmiView.Size = New System.Drawing.Size(161, 22)
        Me.tsmiView.Text = "View in Notepad"
        '
        'MainWin
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(634, 275)
        Me.Controls.Add(Me.lblModify)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnModify)
        Me.Controls.Add(Me.lblFound)
        Me.Controls.Add(Me.btnNetwork)
        Me.Controls.Add(Me.btnScan)
        Me.Controls.Add(Me.lstFound)
        Me.Controls.Add(Me.btnBrowse)
        Me.Controls.Add(Me.txtScan)
        Me.Controls.Add(Me.lblScan)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "MainWin"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Update Acad.exe.Config Files"
        Me.cmsPopMenu.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblScan As System.Windows.Forms.Label
    Friend WithEvents txtScan As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents btnScan As System.Windows.Forms.Button
    Friend WithEvents lstFound As System.Windows.Forms.ListBox
    Friend WithEvents btnNetwork As System.Windows.Forms.Button
    Friend WithEvents lblFound As System.Windows.Forms.Label
    Friend WithEvents btnModify As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents lblModify As System.Windows.Forms.Label
    Friend WithEvents cmsPopMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents tsmiView As System.Windows.Forms.ToolStripMenuItem

End Class
