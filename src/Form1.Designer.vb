<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.txtIP = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblsvrStatus = New System.Windows.Forms.Label()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.hostsComboBox = New System.Windows.Forms.ComboBox()
        Me.lstInfo = New System.Windows.Forms.ListBox()
        Me.lblTraining = New System.Windows.Forms.Label()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PortToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.IPToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.lblTalkerStatus = New System.Windows.Forms.Label()
        Me.FolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog()
        Me.lblPOCTADTFolderLabel = New System.Windows.Forms.Label()
        Me.lblPOCTADTFolder = New System.Windows.Forms.Label()
        Me.cmdSetPOCTADT = New System.Windows.Forms.Button()
        Me.lblLocalCopy = New System.Windows.Forms.Label()
        Me.cmdSetLocalCopy = New System.Windows.Forms.Button()
        Me.GroupBox2.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.txtIP)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.lblsvrStatus)
        Me.GroupBox2.Controls.Add(Me.txtPort)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 32)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(259, 83)
        Me.GroupBox2.TabIndex = 40
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "iPMs Server"
        '
        'txtIP
        '
        Me.txtIP.Location = New System.Drawing.Point(105, 50)
        Me.txtIP.Name = "txtIP"
        Me.txtIP.Size = New System.Drawing.Size(98, 20)
        Me.txtIP.TabIndex = 37
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.BackColor = System.Drawing.SystemColors.Control
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(6, 53)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(93, 13)
        Me.Label3.TabIndex = 36
        Me.Label3.Text = "I/P or Host Name "
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(73, 27)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(26, 13)
        Me.Label2.TabIndex = 35
        Me.Label2.Text = "Port"
        '
        'lblsvrStatus
        '
        Me.lblsvrStatus.BackColor = System.Drawing.Color.Red
        Me.lblsvrStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblsvrStatus.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblsvrStatus.ForeColor = System.Drawing.Color.Yellow
        Me.lblsvrStatus.Location = New System.Drawing.Point(209, 24)
        Me.lblsvrStatus.Name = "lblsvrStatus"
        Me.lblsvrStatus.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblsvrStatus.Size = New System.Drawing.Size(36, 46)
        Me.lblsvrStatus.TabIndex = 30
        Me.lblsvrStatus.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(105, 24)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(98, 20)
        Me.txtPort.TabIndex = 34
        Me.txtPort.Tag = "1"
        '
        'hostsComboBox
        '
        Me.hostsComboBox.Enabled = False
        Me.hostsComboBox.FormattingEnabled = True
        Me.hostsComboBox.Location = New System.Drawing.Point(849, 252)
        Me.hostsComboBox.Name = "hostsComboBox"
        Me.hostsComboBox.Size = New System.Drawing.Size(127, 21)
        Me.hostsComboBox.TabIndex = 41
        Me.hostsComboBox.Visible = False
        '
        'lstInfo
        '
        Me.lstInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lstInfo.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstInfo.FormattingEnabled = True
        Me.lstInfo.HorizontalScrollbar = True
        Me.lstInfo.ItemHeight = 14
        Me.lstInfo.Location = New System.Drawing.Point(12, 121)
        Me.lstInfo.Name = "lstInfo"
        Me.lstInfo.Size = New System.Drawing.Size(460, 214)
        Me.lstInfo.TabIndex = 42
        '
        'lblTraining
        '
        Me.lblTraining.BackColor = System.Drawing.Color.Yellow
        Me.lblTraining.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblTraining.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblTraining.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTraining.ForeColor = System.Drawing.Color.Red
        Me.lblTraining.Location = New System.Drawing.Point(146, 0)
        Me.lblTraining.Name = "lblTraining"
        Me.lblTraining.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblTraining.Size = New System.Drawing.Size(195, 17)
        Me.lblTraining.TabIndex = 43
        Me.lblTraining.Text = "Test System"
        Me.lblTraining.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.lblTraining.Visible = False
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(481, 24)
        Me.MenuStrip1.TabIndex = 44
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.PortToolStripMenuItem, Me.IPToolStripMenuItem, Me.ToolStripSeparator1, Me.ExitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.FileToolStripMenuItem.Text = "&File"
        '
        'PortToolStripMenuItem
        '
        Me.PortToolStripMenuItem.Name = "PortToolStripMenuItem"
        Me.PortToolStripMenuItem.Size = New System.Drawing.Size(96, 22)
        Me.PortToolStripMenuItem.Text = "&Port"
        '
        'IPToolStripMenuItem
        '
        Me.IPToolStripMenuItem.Name = "IPToolStripMenuItem"
        Me.IPToolStripMenuItem.Size = New System.Drawing.Size(96, 22)
        Me.IPToolStripMenuItem.Text = "&I/P"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(93, 6)
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(96, 22)
        Me.ExitToolStripMenuItem.Text = "E&xit"
        '
        'lblTalkerStatus
        '
        Me.lblTalkerStatus.BackColor = System.Drawing.Color.Red
        Me.lblTalkerStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblTalkerStatus.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblTalkerStatus.ForeColor = System.Drawing.Color.Yellow
        Me.lblTalkerStatus.Location = New System.Drawing.Point(155, 24)
        Me.lblTalkerStatus.Name = "lblTalkerStatus"
        Me.lblTalkerStatus.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblTalkerStatus.Size = New System.Drawing.Size(36, 46)
        Me.lblTalkerStatus.TabIndex = 30
        Me.lblTalkerStatus.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblPOCTADTFolderLabel
        '
        Me.lblPOCTADTFolderLabel.AutoSize = True
        Me.lblPOCTADTFolderLabel.Location = New System.Drawing.Point(277, 32)
        Me.lblPOCTADTFolderLabel.Name = "lblPOCTADTFolderLabel"
        Me.lblPOCTADTFolderLabel.Size = New System.Drawing.Size(93, 13)
        Me.lblPOCTADTFolderLabel.TabIndex = 47
        Me.lblPOCTADTFolderLabel.Text = "POCT ADT Folder"
        '
        'lblPOCTADTFolder
        '
        Me.lblPOCTADTFolder.BackColor = System.Drawing.SystemColors.Info
        Me.lblPOCTADTFolder.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblPOCTADTFolder.Location = New System.Drawing.Point(280, 49)
        Me.lblPOCTADTFolder.Name = "lblPOCTADTFolder"
        Me.lblPOCTADTFolder.Size = New System.Drawing.Size(160, 30)
        Me.lblPOCTADTFolder.TabIndex = 46
        '
        'cmdSetPOCTADT
        '
        Me.cmdSetPOCTADT.Image = My.Resources.Resources.add_16
        Me.cmdSetPOCTADT.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.cmdSetPOCTADT.Location = New System.Drawing.Point(442, 51)
        Me.cmdSetPOCTADT.Name = "cmdSetPOCTADT"
        Me.cmdSetPOCTADT.Size = New System.Drawing.Size(27, 27)
        Me.cmdSetPOCTADT.TabIndex = 45
        Me.cmdSetPOCTADT.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.cmdSetPOCTADT.UseVisualStyleBackColor = True
        '
        'lblLocalCopy
        '
        Me.lblLocalCopy.BackColor = System.Drawing.SystemColors.Info
        Me.lblLocalCopy.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblLocalCopy.Location = New System.Drawing.Point(280, 85)
        Me.lblLocalCopy.Name = "lblLocalCopy"
        Me.lblLocalCopy.Size = New System.Drawing.Size(160, 30)
        Me.lblLocalCopy.TabIndex = 48
        '
        'cmdSetLocalCopy
        '
        Me.cmdSetLocalCopy.Image = My.Resources.Resources.add_16
        Me.cmdSetLocalCopy.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.cmdSetLocalCopy.Location = New System.Drawing.Point(442, 87)
        Me.cmdSetLocalCopy.Name = "cmdSetLocalCopy"
        Me.cmdSetLocalCopy.Size = New System.Drawing.Size(27, 27)
        Me.cmdSetLocalCopy.TabIndex = 49
        Me.cmdSetLocalCopy.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.cmdSetLocalCopy.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(481, 352)
        Me.Controls.Add(Me.cmdSetLocalCopy)
        Me.Controls.Add(Me.lblLocalCopy)
        Me.Controls.Add(Me.lblPOCTADTFolderLabel)
        Me.Controls.Add(Me.lblPOCTADTFolder)
        Me.Controls.Add(Me.cmdSetPOCTADT)
        Me.Controls.Add(Me.lblTraining)
        Me.Controls.Add(Me.lstInfo)
        Me.Controls.Add(Me.hostsComboBox)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.Text = "NetAcquire <> iPMs Interface"
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents txtIP As System.Windows.Forms.TextBox
    Public WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Public WithEvents lblsvrStatus As System.Windows.Forms.Label
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents hostsComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents lstInfo As System.Windows.Forms.ListBox
    Public WithEvents lblTraining As System.Windows.Forms.Label
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PortToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents IPToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents lblTalkerStatus As System.Windows.Forms.Label
    Friend WithEvents FolderBrowserDialog As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents lblPOCTADTFolderLabel As System.Windows.Forms.Label
    Friend WithEvents lblPOCTADTFolder As System.Windows.Forms.Label
    Friend WithEvents cmdSetPOCTADT As System.Windows.Forms.Button
    Friend WithEvents lblLocalCopy As System.Windows.Forms.Label
    Friend WithEvents cmdSetLocalCopy As System.Windows.Forms.Button

End Class
