<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ServerDetails
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        Me.lblServer = New System.Windows.Forms.Label()
        Me.lblServer.Location = New System.Drawing.Point(12, 15)
        Me.lblServer.Text = "SQL Server"
        Me.txtServer = New System.Windows.Forms.TextBox()
        Me.txtServer.Location = New System.Drawing.Point(128, 12)
        Me.txtServer.Size = New System.Drawing.Size(200, 20)
        Me.Controls.Add(Me.lblServer)
        Me.Controls.Add(Me.txtServer)
        Me.lblDatabase = New System.Windows.Forms.Label()
        Me.lblDatabase.Location = New System.Drawing.Point(12, 43)
        Me.lblDatabase.Text = "Database"
        Me.txtDatabase = New System.Windows.Forms.TextBox()
        Me.txtDatabase.Location = New System.Drawing.Point(128, 40)
        Me.txtDatabase.Size = New System.Drawing.Size(200, 20)
        Me.Controls.Add(Me.lblDatabase)
        Me.Controls.Add(Me.txtDatabase)
        Me.lblUser = New System.Windows.Forms.Label()
        Me.lblUser.Location = New System.Drawing.Point(12, 71)
        Me.lblUser.Text = "User"
        Me.txtUser = New System.Windows.Forms.TextBox()
        Me.txtUser.Location = New System.Drawing.Point(128, 68)
        Me.txtUser.Size = New System.Drawing.Size(200, 20)
        Me.Controls.Add(Me.lblUser)
        Me.Controls.Add(Me.txtUser)
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.lblPassword.Location = New System.Drawing.Point(12, 99)
        Me.lblPassword.Text = "Password"
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.txtPassword.Location = New System.Drawing.Point(128, 96)
        Me.txtPassword.Size = New System.Drawing.Size(200, 20)
        Me.Controls.Add(Me.lblPassword)
        Me.Controls.Add(Me.txtPassword)
        Me.lblBranchCode = New System.Windows.Forms.Label()
        Me.lblBranchCode.Location = New System.Drawing.Point(12, 127)
        Me.lblBranchCode.Text = "Branch Code"
        Me.txtBranchCode = New System.Windows.Forms.TextBox()
        Me.txtBranchCode.Location = New System.Drawing.Point(128, 124)
        Me.txtBranchCode.Size = New System.Drawing.Size(200, 20)
        Me.Controls.Add(Me.lblBranchCode)
        Me.Controls.Add(Me.txtBranchCode)
        Me.lblInterval = New System.Windows.Forms.Label()
        Me.lblInterval.Location = New System.Drawing.Point(12, 155)
        Me.lblInterval.Text = "Interval (minutes)"
        Me.txtInterval = New System.Windows.Forms.TextBox()
        Me.txtInterval.Location = New System.Drawing.Point(128, 152)
        Me.txtInterval.Size = New System.Drawing.Size(200, 20)
        Me.Controls.Add(Me.lblInterval)
        Me.Controls.Add(Me.txtInterval)
        Me.txtPassword.UseSystemPasswordChar = True
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnSave.Location = New System.Drawing.Point(128, 180)
        Me.btnSave.Size = New System.Drawing.Size(200, 28)
        Me.btnSave.Text = "Save"
        Me.Controls.Add(Me.btnSave)
        Me.ClientSize = New System.Drawing.Size(344, 220)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "ServerDetails"
        Me.Text = "Server Details"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
    Friend WithEvents lblServer As System.Windows.Forms.Label
    Friend WithEvents txtServer As System.Windows.Forms.TextBox
    Friend WithEvents lblDatabase As System.Windows.Forms.Label
    Friend WithEvents txtDatabase As System.Windows.Forms.TextBox
    Friend WithEvents lblUser As System.Windows.Forms.Label
    Friend WithEvents txtUser As System.Windows.Forms.TextBox
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblBranchCode As System.Windows.Forms.Label
    Friend WithEvents txtBranchCode As System.Windows.Forms.TextBox
    Friend WithEvents lblInterval As System.Windows.Forms.Label
    Friend WithEvents txtInterval As System.Windows.Forms.TextBox
    Friend WithEvents btnSave As System.Windows.Forms.Button
End Class
