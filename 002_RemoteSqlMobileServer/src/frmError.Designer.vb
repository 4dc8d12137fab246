Partial Public Class frmError
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblError As System.Windows.Forms.Label
    Friend WithEvents lstErrors As System.Windows.Forms.ListBox
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents lblLast As System.Windows.Forms.Label

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents lblApp As System.Windows.Forms.Label
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents lblThanks As System.Windows.Forms.Label

    Private Sub InitializeComponent()
        Me.lblError = New System.Windows.Forms.Label
        Me.lstErrors = New System.Windows.Forms.ListBox
        Me.cmdOK = New System.Windows.Forms.Button
        Me.lblLast = New System.Windows.Forms.Label
        Me.lblApp = New System.Windows.Forms.Label
        Me.lblVersion = New System.Windows.Forms.Label
        Me.lblThanks = New System.Windows.Forms.Label
        '
        'lblError
        '
        Me.lblError.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular)
        Me.lblError.ForeColor = System.Drawing.Color.Red
        Me.lblError.Size = New System.Drawing.Size(238, 70)
        '
        'lstErrors
        '
        Me.lstErrors.Location = New System.Drawing.Point(4, 96)
        Me.lstErrors.Size = New System.Drawing.Size(230, 93)
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(158, 246)
        Me.cmdOK.Text = "OK"
        '
        'lblLast
        '
        Me.lblLast.Location = New System.Drawing.Point(6, 78)
        Me.lblLast.Size = New System.Drawing.Size(224, 16)
        Me.lblLast.Text = "Last 20 routines were:-"
        '
        'lblApp
        '
        Me.lblApp.Location = New System.Drawing.Point(0, 216)
        Me.lblApp.Size = New System.Drawing.Size(240, 26)
        '
        'lblVersion
        '
        Me.lblVersion.Location = New System.Drawing.Point(0, 242)
        Me.lblVersion.Size = New System.Drawing.Size(138, 14)
        '
        'lblThanks
        '
        Me.lblThanks.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblThanks.Location = New System.Drawing.Point(6, 196)
        Me.lblThanks.Size = New System.Drawing.Size(226, 18)
        Me.lblThanks.Text = "Sorry - and thanks for your patience"
        Me.lblThanks.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'frmError
        '
        Me.ControlBox = False
        Me.Controls.Add(Me.lblThanks)
        Me.Controls.Add(Me.lblVersion)
        Me.Controls.Add(Me.lblApp)
        Me.Controls.Add(Me.lblLast)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.lstErrors)
        Me.Controls.Add(Me.lblError)
        Me.Text = "Program Error - Sorry"

    End Sub

End Class
