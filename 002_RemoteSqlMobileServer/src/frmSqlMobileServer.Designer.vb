Partial Class frmSqlMobileServer
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Friend WithEvents sb1 As System.Windows.Forms.StatusBar
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents rbServer As System.Windows.Forms.RadioButton
    Friend WithEvents rbClient As System.Windows.Forms.RadioButton
    Friend WithEvents cmdOk As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents txtServer As System.Windows.Forms.TextBox
    Friend WithEvents lblServer As System.Windows.Forms.Label
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents cmdExit As System.Windows.Forms.Button
    Friend WithEvents cmdHide As System.Windows.Forms.Button
    Friend WithEvents cmdConnect As System.Windows.Forms.Button
    Friend WithEvents cmdSettings As System.Windows.Forms.Button
    Friend WithEvents lstprogress As System.Windows.Forms.ListBox
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents txtDate As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblDate As System.Windows.Forms.Label
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.Timer1 = New System.Windows.Forms.Timer
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.lblDate = New System.Windows.Forms.Label
        Me.txtDate = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtServer = New System.Windows.Forms.TextBox
        Me.lblServer = New System.Windows.Forms.Label
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdOk = New System.Windows.Forms.Button
        Me.rbClient = New System.Windows.Forms.RadioButton
        Me.rbServer = New System.Windows.Forms.RadioButton
        Me.txtPort = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.cmdExit = New System.Windows.Forms.Button
        Me.cmdHide = New System.Windows.Forms.Button
        Me.cmdConnect = New System.Windows.Forms.Button
        Me.cmdSettings = New System.Windows.Forms.Button
        Me.lstprogress = New System.Windows.Forms.ListBox
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.sb1 = New System.Windows.Forms.StatusBar
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Timer1
        '
        Me.Timer1.Interval = 10000
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.lblDate)
        Me.Panel1.Controls.Add(Me.txtDate)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Controls.Add(Me.txtServer)
        Me.Panel1.Controls.Add(Me.lblServer)
        Me.Panel1.Controls.Add(Me.cmdCancel)
        Me.Panel1.Controls.Add(Me.cmdOk)
        Me.Panel1.Controls.Add(Me.rbClient)
        Me.Panel1.Controls.Add(Me.rbServer)
        Me.Panel1.Controls.Add(Me.txtPort)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Location = New System.Drawing.Point(286, 8)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(240, 174)
        Me.Panel1.Visible = False
        '
        'lblDate
        '
        Me.lblDate.Location = New System.Drawing.Point(92, 126)
        Me.lblDate.Name = "lblDate"
        Me.lblDate.Size = New System.Drawing.Size(142, 18)
        '
        'txtDate
        '
        Me.txtDate.Location = New System.Drawing.Point(90, 100)
        Me.txtDate.MaxLength = 30
        Me.txtDate.Name = "txtDate"
        Me.txtDate.Size = New System.Drawing.Size(144, 21)
        Me.txtDate.TabIndex = 1
        Me.txtDate.Text = "dd/MMM/yyyy HH:mm:ss"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(6, 100)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(80, 20)
        Me.Label2.Text = "Date Format:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtServer
        '
        Me.txtServer.Location = New System.Drawing.Point(90, 74)
        Me.txtServer.MaxLength = 30
        Me.txtServer.Name = "txtServer"
        Me.txtServer.Size = New System.Drawing.Size(144, 21)
        Me.txtServer.TabIndex = 3
        Me.txtServer.Text = "ppp_peer"
        '
        'lblServer
        '
        Me.lblServer.Location = New System.Drawing.Point(6, 75)
        Me.lblServer.Name = "lblServer"
        Me.lblServer.Size = New System.Drawing.Size(80, 20)
        Me.lblServer.Text = "Hostname:"
        Me.lblServer.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(18, 148)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(72, 22)
        Me.cmdCancel.TabIndex = 5
        Me.cmdCancel.Text = "Cancel"
        '
        'cmdOk
        '
        Me.cmdOk.Location = New System.Drawing.Point(98, 148)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.Size = New System.Drawing.Size(72, 22)
        Me.cmdOk.TabIndex = 6
        Me.cmdOk.Text = "OK"
        '
        'rbClient
        '
        Me.rbClient.Location = New System.Drawing.Point(18, 24)
        Me.rbClient.Name = "rbClient"
        Me.rbClient.Size = New System.Drawing.Size(104, 16)
        Me.rbClient.TabIndex = 7
        Me.rbClient.Text = "Client?"
        '
        'rbServer
        '
        Me.rbServer.Checked = True
        Me.rbServer.Location = New System.Drawing.Point(18, 4)
        Me.rbServer.Name = "rbServer"
        Me.rbServer.Size = New System.Drawing.Size(104, 16)
        Me.rbServer.TabIndex = 8
        Me.rbServer.Text = "Server?"
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(90, 48)
        Me.txtPort.MaxLength = 5
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(74, 21)
        Me.txtPort.TabIndex = 9
        Me.txtPort.Text = "9891"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(16, 48)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(66, 20)
        Me.Label1.Text = "Port No:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.cmdExit)
        Me.Panel2.Controls.Add(Me.cmdHide)
        Me.Panel2.Controls.Add(Me.cmdConnect)
        Me.Panel2.Controls.Add(Me.cmdSettings)
        Me.Panel2.Controls.Add(Me.lstprogress)
        Me.Panel2.Location = New System.Drawing.Point(0, 24)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(240, 174)
        '
        'cmdExit
        '
        Me.cmdExit.Location = New System.Drawing.Point(164, 128)
        Me.cmdExit.Name = "cmdExit"
        Me.cmdExit.Size = New System.Drawing.Size(72, 22)
        Me.cmdExit.TabIndex = 0
        Me.cmdExit.Text = "Exit"
        '
        'cmdHide
        '
        Me.cmdHide.Location = New System.Drawing.Point(84, 128)
        Me.cmdHide.Name = "cmdHide"
        Me.cmdHide.Size = New System.Drawing.Size(72, 22)
        Me.cmdHide.TabIndex = 1
        Me.cmdHide.Text = "Hide"
        '
        'cmdConnect
        '
        Me.cmdConnect.Location = New System.Drawing.Point(4, 128)
        Me.cmdConnect.Name = "cmdConnect"
        Me.cmdConnect.Size = New System.Drawing.Size(72, 22)
        Me.cmdConnect.TabIndex = 2
        Me.cmdConnect.Text = "Connect"
        '
        'cmdSettings
        '
        Me.cmdSettings.Location = New System.Drawing.Point(4, 100)
        Me.cmdSettings.Name = "cmdSettings"
        Me.cmdSettings.Size = New System.Drawing.Size(72, 22)
        Me.cmdSettings.TabIndex = 3
        Me.cmdSettings.Text = "Settings"
        '
        'lstprogress
        '
        Me.lstprogress.Location = New System.Drawing.Point(4, 22)
        Me.lstprogress.Name = "lstprogress"
        Me.lstprogress.Size = New System.Drawing.Size(226, 58)
        Me.lstprogress.TabIndex = 4
        '
        'sb1
        '
        Me.sb1.Location = New System.Drawing.Point(0, 210)
        Me.sb1.Name = "sb1"
        Me.sb1.Size = New System.Drawing.Size(638, 22)
        '
        'frmSqlMobileServer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(638, 232)
        Me.Controls.Add(Me.sb1)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Panel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Menu = Me.MainMenu1
        Me.Name = "frmSqlMobileServer"
        Me.Text = "SqlMobileServer"
        Me.Panel1.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
