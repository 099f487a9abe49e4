<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBrowser
  Inherits System.Windows.Forms.Form

  Private Sub InitializeComponent()
    Me.wbBrowser = New System.Windows.Forms.WebBrowser()
    Me.pnlPIN = New System.Windows.Forms.Panel()
    Me.txtPIN = New System.Windows.Forms.TextBox()
    Me.btnOK = New System.Windows.Forms.Button()
    Me.btnCancel = New System.Windows.Forms.Button()
    Me.pnlPIN.SuspendLayout()
    Me.SuspendLayout()
    '
    'wbBrowser
    '
    Me.wbBrowser.Dock = System.Windows.Forms.DockStyle.Fill
    Me.wbBrowser.Name = "wbBrowser"
    '
    'pnlPIN
    '
    Me.pnlPIN.Controls.Add(Me.txtPIN)
    Me.pnlPIN.Controls.Add(Me.btnOK)
    Me.pnlPIN.Controls.Add(Me.btnCancel)
    Me.pnlPIN.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.pnlPIN.Height = 40
    Me.pnlPIN.Name = "pnlPIN"
    '
    'txtPIN
    '
    Me.txtPIN.Location = New System.Drawing.Point(8, 9)
    Me.txtPIN.Size = New System.Drawing.Size(192, 20)
    Me.txtPIN.Name = "txtPIN"
    '
    'btnOK
    '
    Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.btnOK.Location = New System.Drawing.Point(210, 8)
    Me.btnOK.Size = New System.Drawing.Size(75, 23)
    Me.btnOK.Name = "btnOK"
    Me.btnOK.Text = "OK"
    '
    'btnCancel
    '
    Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.btnCancel.Location = New System.Drawing.Point(290, 8)
    Me.btnCancel.Size = New System.Drawing.Size(75, 23)
    Me.btnCancel.Name = "btnCancel"
    Me.btnCancel.Text = "Cancel"
    '
    'frmBrowser
    '
    Me.AcceptButton = Me.btnOK
    Me.CancelButton = Me.btnCancel
    Me.ClientSize = New System.Drawing.Size(800, 600)
    Me.Controls.Add(Me.wbBrowser)
    Me.Controls.Add(Me.pnlPIN)
    Me.Name = "frmBrowser"
    Me.Text = "Sign in to Twitter: type the PIN and press OK"
    Me.pnlPIN.ResumeLayout(False)
    Me.pnlPIN.PerformLayout()
    Me.ResumeLayout(False)
  End Sub

  Public Sub New()
    InitializeComponent()
  End Sub

  Friend WithEvents wbBrowser As System.Windows.Forms.WebBrowser
  Friend WithEvents pnlPIN As System.Windows.Forms.Panel
  Friend WithEvents txtPIN As System.Windows.Forms.TextBox
  Friend WithEvents btnOK As System.Windows.Forms.Button
  Friend WithEvents btnCancel As System.Windows.Forms.Button

End Class
