<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmConfigConnect
    Inherits System.Windows.Forms.Form

    Private Sub InitializeComponent()
        Me.lblServer = New System.Windows.Forms.Label()
        Me.txtServer = New System.Windows.Forms.TextBox()
        Me.lblDataSource = New System.Windows.Forms.Label()
        Me.txtDataSource = New System.Windows.Forms.TextBox()
        Me.lblUserID = New System.Windows.Forms.Label()
        Me.txtUserID = New System.Windows.Forms.TextBox()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.lblServer2 = New System.Windows.Forms.Label()
        Me.txtServer2 = New System.Windows.Forms.TextBox()
        Me.btnLuu = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblServer
        '
        Me.lblServer.Location = New System.Drawing.Point(12, 18)
        Me.lblServer.Name = "lblServer"
        Me.lblServer.Size = New System.Drawing.Size(120, 20)
        Me.lblServer.Text = "Máy chủ"
        '
        'txtServer
        '
        Me.txtServer.Location = New System.Drawing.Point(140, 15)
        Me.txtServer.Name = "txtServer"
        Me.txtServer.Size = New System.Drawing.Size(220, 20)
        '
        'lblDataSource
        '
        Me.lblDataSource.Location = New System.Drawing.Point(12, 48)
        Me.lblDataSource.Name = "lblDataSource"
        Me.lblDataSource.Size = New System.Drawing.Size(120, 20)
        Me.lblDataSource.Text = "Cơ sở dữ liệu"
        '
        'txtDataSource
        '
        Me.txtDataSource.Location = New System.Drawing.Point(140, 45)
        Me.txtDataSource.Name = "txtDataSource"
        Me.txtDataSource.Size = New System.Drawing.Size(220, 20)
        '
        'lblUserID
        '
        Me.lblUserID.Location = New System.Drawing.Point(12, 78)
        Me.lblUserID.Name = "lblUserID"
        Me.lblUserID.Size = New System.Drawing.Size(120, 20)
        Me.lblUserID.Text = "Tên đăng nhập"
        '
        'txtUserID
        '
        Me.txtUserID.Location = New System.Drawing.Point(140, 75)
        Me.txtUserID.Name = "txtUserID"
        Me.txtUserID.Size = New System.Drawing.Size(220, 20)
        '
        'lblPassword
        '
        Me.lblPassword.Location = New System.Drawing.Point(12, 108)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(120, 20)
        Me.lblPassword.Text = "Mật khẩu"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(140, 105)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(220, 20)
        Me.txtPassword.UseSystemPasswordChar = True
        '
        'lblServer2
        '
        Me.lblServer2.Location = New System.Drawing.Point(12, 138)
        Me.lblServer2.Name = "lblServer2"
        Me.lblServer2.Size = New System.Drawing.Size(120, 20)
        Me.lblServer2.Text = "Máy chủ dự phòng"
        '
        'txtServer2
        '
        Me.txtServer2.Location = New System.Drawing.Point(140, 135)
        Me.txtServer2.Name = "txtServer2"
        Me.txtServer2.Size = New System.Drawing.Size(220, 20)
        '
        'btnLuu
        '
        Me.btnLuu.Location = New System.Drawing.Point(270, 168)
        Me.btnLuu.Name = "btnLuu"
        Me.btnLuu.Size = New System.Drawing.Size(90, 27)
        Me.btnLuu.Text = "Lưu"
        '
        'frmConfigConnect
        '
        Me.AcceptButton = Me.btnLuu
        Me.ClientSize = New System.Drawing.Size(375, 210)
        Me.Controls.Add(Me.lblServer)
        Me.Controls.Add(Me.txtServer)
        Me.Controls.Add(Me.lblDataSource)
        Me.Controls.Add(Me.txtDataSource)
        Me.Controls.Add(Me.lblUserID)
        Me.Controls.Add(Me.txtUserID)
        Me.Controls.Add(Me.lblPassword)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.lblServer2)
        Me.Controls.Add(Me.txtServer2)
        Me.Controls.Add(Me.btnLuu)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmConfigConnect"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Cấu hình kết nối"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblServer As System.Windows.Forms.Label
    Friend WithEvents txtServer As System.Windows.Forms.TextBox
    Friend WithEvents lblDataSource As System.Windows.Forms.Label
    Friend WithEvents txtDataSource As System.Windows.Forms.TextBox
    Friend WithEvents lblUserID As System.Windows.Forms.Label
    Friend WithEvents txtUserID As System.Windows.Forms.TextBox
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblServer2 As System.Windows.Forms.Label
    Friend WithEvents txtServer2 As System.Windows.Forms.TextBox
    Friend WithEvents btnLuu As System.Windows.Forms.Button
End Class
