<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmServerInstaller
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmServerInstaller))
        Me.rtbVersion = New System.Windows.Forms.RichTextBox()
        Me.rtbInfo = New System.Windows.Forms.RichTextBox()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.btnInstall = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cbMIP = New System.Windows.Forms.ComboBox()
        Me.cbTrusted = New System.Windows.Forms.CheckBox()
        Me.tbPassword = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.tbUserID = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cbSQLServer = New System.Windows.Forms.ComboBox()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.lblProgress = New System.Windows.Forms.Label()
        Me.btnAccount = New System.Windows.Forms.Button()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.btnFtp = New System.Windows.Forms.Button()
        Me.btnScript = New System.Windows.Forms.Button()
        Me.btnFinish = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.lblBytes = New System.Windows.Forms.Label()
        Me.tbSharePath = New System.Windows.Forms.TextBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.cbSkipFTP = New System.Windows.Forms.CheckBox()
        Me.GroupBox1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'rtbVersion
        '
        Me.rtbVersion.BackColor = System.Drawing.SystemColors.Control
        Me.rtbVersion.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.rtbVersion.Font = New System.Drawing.Font("Microsoft Sans Serif", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtbVersion.ForeColor = System.Drawing.Color.Teal
        Me.rtbVersion.Location = New System.Drawing.Point(10, 7)
        Me.rtbVersion.Name = "rtbVersion"
        Me.rtbVersion.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.None
        Me.rtbVersion.Size = New System.Drawing.Size(665, 31)
        Me.rtbVersion.TabIndex = 11
        Me.rtbVersion.Text = "Workflow Modules Download and Database Utility"
        '
        'rtbInfo
        '
        Me.rtbInfo.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.rtbInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtbInfo.Location = New System.Drawing.Point(259, 45)
        Me.rtbInfo.Name = "rtbInfo"
        Me.rtbInfo.ReadOnly = True
        Me.rtbInfo.Size = New System.Drawing.Size(436, 99)
        Me.rtbInfo.TabIndex = 9
        Me.rtbInfo.Text = resources.GetString("rtbInfo.Text")
        '
        'btnClose
        '
        Me.btnClose.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnClose.Location = New System.Drawing.Point(589, 496)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(85, 30)
        Me.btnClose.TabIndex = 8
        Me.btnClose.Text = "Exit"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'btnInstall
        '
        Me.btnInstall.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnInstall.Location = New System.Drawing.Point(496, 496)
        Me.btnInstall.Name = "btnInstall"
        Me.btnInstall.Size = New System.Drawing.Size(87, 30)
        Me.btnInstall.TabIndex = 7
        Me.btnInstall.Text = "Install"
        Me.btnInstall.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.cbMIP)
        Me.GroupBox1.Controls.Add(Me.cbTrusted)
        Me.GroupBox1.Controls.Add(Me.tbPassword)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.tbUserID)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.cbSQLServer)
        Me.GroupBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox1.Location = New System.Drawing.Point(274, 200)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(400, 155)
        Me.GroupBox1.TabIndex = 12
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "SQL Server and MIP Information"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 124)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(75, 13)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "MIP Database"
        '
        'cbMIP
        '
        Me.cbMIP.FormattingEnabled = True
        Me.cbMIP.Location = New System.Drawing.Point(96, 121)
        Me.cbMIP.Name = "cbMIP"
        Me.cbMIP.Size = New System.Drawing.Size(291, 21)
        Me.cbMIP.TabIndex = 7
        '
        'cbTrusted
        '
        Me.cbTrusted.AutoSize = True
        Me.cbTrusted.Checked = True
        Me.cbTrusted.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbTrusted.Location = New System.Drawing.Point(96, 46)
        Me.cbTrusted.Name = "cbTrusted"
        Me.cbTrusted.Size = New System.Drawing.Size(163, 17)
        Me.cbTrusted.TabIndex = 6
        Me.cbTrusted.Text = "Use Windows Authentication"
        Me.cbTrusted.UseVisualStyleBackColor = True
        '
        'tbPassword
        '
        Me.tbPassword.Enabled = False
        Me.tbPassword.Location = New System.Drawing.Point(96, 95)
        Me.tbPassword.Name = "tbPassword"
        Me.tbPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.tbPassword.Size = New System.Drawing.Size(291, 20)
        Me.tbPassword.TabIndex = 5
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 98)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(53, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Password"
        '
        'tbUserID
        '
        Me.tbUserID.Enabled = False
        Me.tbUserID.Location = New System.Drawing.Point(96, 69)
        Me.tbUserID.Name = "tbUserID"
        Me.tbUserID.Size = New System.Drawing.Size(291, 20)
        Me.tbUserID.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 72)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(60, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "User Name"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(10, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(62, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "SQL Server"
        '
        'cbSQLServer
        '
        Me.cbSQLServer.FormattingEnabled = True
        Me.cbSQLServer.Location = New System.Drawing.Point(96, 19)
        Me.cbSQLServer.Name = "cbSQLServer"
        Me.cbSQLServer.Size = New System.Drawing.Size(291, 21)
        Me.cbSQLServer.TabIndex = 0
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(274, 463)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(400, 19)
        Me.ProgressBar1.TabIndex = 13
        '
        'lblProgress
        '
        Me.lblProgress.AutoSize = True
        Me.lblProgress.Location = New System.Drawing.Point(273, 447)
        Me.lblProgress.Name = "lblProgress"
        Me.lblProgress.Size = New System.Drawing.Size(37, 13)
        Me.lblProgress.TabIndex = 14
        Me.lblProgress.Text = "Status"
        '
        'btnAccount
        '
        Me.btnAccount.Enabled = False
        Me.btnAccount.FlatAppearance.BorderSize = 0
        Me.btnAccount.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnAccount.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnAccount.ImageIndex = 0
        Me.btnAccount.ImageList = Me.ImageList1
        Me.btnAccount.Location = New System.Drawing.Point(15, 2)
        Me.btnAccount.Margin = New System.Windows.Forms.Padding(2)
        Me.btnAccount.Name = "btnAccount"
        Me.btnAccount.Size = New System.Drawing.Size(85, 72)
        Me.btnAccount.TabIndex = 0
        Me.btnAccount.TabStop = False
        Me.btnAccount.Tag = "1"
        Me.btnAccount.Text = "Create Jalberio Share"
        Me.btnAccount.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnAccount.UseVisualStyleBackColor = True
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "account.png")
        Me.ImageList1.Images.SetKeyName(1, "download.png")
        Me.ImageList1.Images.SetKeyName(2, "script.png")
        Me.ImageList1.Images.SetKeyName(3, "complete.png")
        '
        'btnFtp
        '
        Me.btnFtp.Enabled = False
        Me.btnFtp.FlatAppearance.BorderSize = 0
        Me.btnFtp.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnFtp.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnFtp.ImageIndex = 1
        Me.btnFtp.ImageList = Me.ImageList1
        Me.btnFtp.Location = New System.Drawing.Point(104, 2)
        Me.btnFtp.Margin = New System.Windows.Forms.Padding(2)
        Me.btnFtp.Name = "btnFtp"
        Me.btnFtp.Size = New System.Drawing.Size(85, 72)
        Me.btnFtp.TabIndex = 15
        Me.btnFtp.TabStop = False
        Me.btnFtp.Tag = "2"
        Me.btnFtp.Text = "Download Installer"
        Me.btnFtp.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnFtp.UseVisualStyleBackColor = True
        '
        'btnScript
        '
        Me.btnScript.Enabled = False
        Me.btnScript.FlatAppearance.BorderSize = 0
        Me.btnScript.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnScript.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnScript.ImageIndex = 2
        Me.btnScript.ImageList = Me.ImageList1
        Me.btnScript.Location = New System.Drawing.Point(206, 2)
        Me.btnScript.Margin = New System.Windows.Forms.Padding(2)
        Me.btnScript.Name = "btnScript"
        Me.btnScript.Size = New System.Drawing.Size(85, 72)
        Me.btnScript.TabIndex = 16
        Me.btnScript.TabStop = False
        Me.btnScript.Tag = "3"
        Me.btnScript.Text = "Database Scripting"
        Me.btnScript.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnScript.UseVisualStyleBackColor = True
        '
        'btnFinish
        '
        Me.btnFinish.Enabled = False
        Me.btnFinish.FlatAppearance.BorderSize = 0
        Me.btnFinish.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnFinish.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnFinish.ImageIndex = 3
        Me.btnFinish.ImageList = Me.ImageList1
        Me.btnFinish.Location = New System.Drawing.Point(295, 2)
        Me.btnFinish.Margin = New System.Windows.Forms.Padding(2)
        Me.btnFinish.Name = "btnFinish"
        Me.btnFinish.Size = New System.Drawing.Size(85, 72)
        Me.btnFinish.TabIndex = 17
        Me.btnFinish.TabStop = False
        Me.btnFinish.Tag = "4"
        Me.btnFinish.Text = "Completed"
        Me.btnFinish.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnFinish.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.btnFinish)
        Me.Panel1.Controls.Add(Me.btnAccount)
        Me.Panel1.Controls.Add(Me.btnScript)
        Me.Panel1.Controls.Add(Me.btnFtp)
        Me.Panel1.Location = New System.Drawing.Point(274, 359)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(2)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(400, 80)
        Me.Panel1.TabIndex = 18
        '
        'lblBytes
        '
        Me.lblBytes.AutoSize = True
        Me.lblBytes.Location = New System.Drawing.Point(277, 486)
        Me.lblBytes.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblBytes.Name = "lblBytes"
        Me.lblBytes.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.lblBytes.Size = New System.Drawing.Size(0, 13)
        Me.lblBytes.TabIndex = 19
        Me.lblBytes.Visible = False
        '
        'tbSharePath
        '
        Me.tbSharePath.Enabled = False
        Me.tbSharePath.Location = New System.Drawing.Point(15, 19)
        Me.tbSharePath.Name = "tbSharePath"
        Me.tbSharePath.Size = New System.Drawing.Size(372, 20)
        Me.tbSharePath.TabIndex = 20
        Me.tbSharePath.Text = "C:\Jalberio Share"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.tbSharePath)
        Me.GroupBox2.Location = New System.Drawing.Point(274, 148)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(400, 45)
        Me.GroupBox2.TabIndex = 21
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Jalberio Share Location (Note: can manually move to another drive after install)"
        '
        'BackgroundWorker1
        '
        Me.BackgroundWorker1.WorkerReportsProgress = True
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(9, 43)
        Me.PictureBox1.Margin = New System.Windows.Forms.Padding(2)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(245, 483)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 22
        Me.PictureBox1.TabStop = False
        '
        'cbSkipFTP
        '
        Me.cbSkipFTP.AutoSize = True
        Me.cbSkipFTP.Location = New System.Drawing.Point(274, 511)
        Me.cbSkipFTP.Margin = New System.Windows.Forms.Padding(2)
        Me.cbSkipFTP.Name = "cbSkipFTP"
        Me.cbSkipFTP.Size = New System.Drawing.Size(178, 17)
        Me.cbSkipFTP.TabIndex = 23
        Me.cbSkipFTP.Text = "Skip Download Installer Process"
        Me.cbSkipFTP.UseVisualStyleBackColor = True
        '
        'frmServerInstaller
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(704, 552)
        Me.ControlBox = False
        Me.Controls.Add(Me.cbSkipFTP)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.lblBytes)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.lblProgress)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.rtbVersion)
        Me.Controls.Add(Me.rtbInfo)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnInstall)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmServerInstaller"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Jalberio Server"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents rtbVersion As RichTextBox
    Friend WithEvents rtbInfo As RichTextBox
    Friend WithEvents btnClose As Button
    Friend WithEvents btnInstall As Button
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents Label4 As Label
    Friend WithEvents cbMIP As ComboBox
    Friend WithEvents cbTrusted As CheckBox
    Friend WithEvents tbPassword As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents tbUserID As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents cbSQLServer As ComboBox
    Friend WithEvents ProgressBar1 As ProgressBar
    Friend WithEvents lblProgress As Label
    Friend WithEvents btnAccount As Button
    Friend WithEvents btnFtp As Button
    Friend WithEvents btnScript As Button
    Friend WithEvents btnFinish As Button
    Friend WithEvents ImageList1 As ImageList
    Friend WithEvents Panel1 As Panel
    Friend WithEvents lblBytes As Label
    Friend WithEvents tbSharePath As TextBox
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents cbSkipFTP As CheckBox
End Class
