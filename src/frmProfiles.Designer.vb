<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProfiles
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lbProfiles = New System.Windows.Forms.ListBox()
        Me.lblName = New System.Windows.Forms.Label()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.lblAddress = New System.Windows.Forms.Label()
        Me.txtAddress = New System.Windows.Forms.TextBox()
        Me.lblPort = New System.Windows.Forms.Label()
        Me.nudPort = New System.Windows.Forms.NumericUpDown()
        Me.lblUsername = New System.Windows.Forms.Label()
        Me.txtUsername = New System.Windows.Forms.TextBox()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.rbEnigma1 = New System.Windows.Forms.RadioButton()
        Me.rbEnigma2 = New System.Windows.Forms.RadioButton()
        Me.btnAdd = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnDelete = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lbProfiles
        '
        Me.lbProfiles.Location = New System.Drawing.Point(12, 12)
        Me.lbProfiles.Size = New System.Drawing.Size(160, 225)
        Me.lbProfiles.FormattingEnabled = True
        Me.lbProfiles.Name = "lbProfiles"
        Me.lbProfiles.TabIndex = 0
        '
        'lblName
        '
        Me.lblName.Location = New System.Drawing.Point(185, 18)
        Me.lblName.AutoSize = True
        Me.lblName.Text = "Name:"
        Me.lblName.Name = "lblName"
        Me.lblName.TabIndex = 1
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(260, 15)
        Me.txtName.Size = New System.Drawing.Size(160, 20)
        Me.txtName.Name = "txtName"
        Me.txtName.TabIndex = 2
        '
        'lblAddress
        '
        Me.lblAddress.Location = New System.Drawing.Point(185, 46)
        Me.lblAddress.AutoSize = True
        Me.lblAddress.Text = "Address:"
        Me.lblAddress.Name = "lblAddress"
        Me.lblAddress.TabIndex = 3
        '
        'txtAddress
        '
        Me.txtAddress.Location = New System.Drawing.Point(260, 43)
        Me.txtAddress.Size = New System.Drawing.Size(160, 20)
        Me.txtAddress.Name = "txtAddress"
        Me.txtAddress.TabIndex = 4
        '
        'lblPort
        '
        Me.lblPort.Location = New System.Drawing.Point(185, 74)
        Me.lblPort.AutoSize = True
        Me.lblPort.Text = "Port:"
        Me.lblPort.Name = "lblPort"
        Me.lblPort.TabIndex = 5
        '
        'nudPort
        '
        Me.nudPort.Location = New System.Drawing.Point(260, 71)
        Me.nudPort.Size = New System.Drawing.Size(80, 20)
        Me.nudPort.Maximum = New Decimal(New Integer() {99999, 0, 0, 0})
        Me.nudPort.Name = "nudPort"
        Me.nudPort.TabIndex = 6
        '
        'lblUsername
        '
        Me.lblUsername.Location = New System.Drawing.Point(185, 102)
        Me.lblUsername.AutoSize = True
        Me.lblUsername.Text = "Username:"
        Me.lblUsername.Name = "lblUsername"
        Me.lblUsername.TabIndex = 7
        '
        'txtUsername
        '
        Me.txtUsername.Location = New System.Drawing.Point(260, 99)
        Me.txtUsername.Size = New System.Drawing.Size(160, 20)
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.TabIndex = 8
        '
        'lblPassword
        '
        Me.lblPassword.Location = New System.Drawing.Point(185, 130)
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Text = "Password:"
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.TabIndex = 9
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(260, 127)
        Me.txtPassword.Size = New System.Drawing.Size(160, 20)
        Me.txtPassword.PasswordChar = "*"c
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.TabIndex = 10
        '
        'rbEnigma1
        '
        Me.rbEnigma1.Location = New System.Drawing.Point(260, 155)
        Me.rbEnigma1.Size = New System.Drawing.Size(80, 20)
        Me.rbEnigma1.Text = "Enigma 1"
        Me.rbEnigma1.Name = "rbEnigma1"
        Me.rbEnigma1.TabIndex = 11
        '
        'rbEnigma2
        '
        Me.rbEnigma2.Location = New System.Drawing.Point(345, 155)
        Me.rbEnigma2.Size = New System.Drawing.Size(80, 20)
        Me.rbEnigma2.Text = "Enigma 2"
        Me.rbEnigma2.Checked = True
        Me.rbEnigma2.Name = "rbEnigma2"
        Me.rbEnigma2.TabIndex = 12
        '
        'btnAdd
        '
        Me.btnAdd.Location = New System.Drawing.Point(185, 185)
        Me.btnAdd.Size = New System.Drawing.Size(75, 23)
        Me.btnAdd.Text = "Add"
        Me.btnAdd.UseVisualStyleBackColor = True
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.TabIndex = 13
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(266, 185)
        Me.btnSave.Size = New System.Drawing.Size(75, 23)
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        Me.btnSave.Name = "btnSave"
        Me.btnSave.TabIndex = 14
        '
        'btnDelete
        '
        Me.btnDelete.Location = New System.Drawing.Point(347, 185)
        Me.btnDelete.Size = New System.Drawing.Size(75, 23)
        Me.btnDelete.Text = "Delete"
        Me.btnDelete.UseVisualStyleBackColor = True
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.TabIndex = 15
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(347, 215)
        Me.btnClose.Size = New System.Drawing.Size(75, 23)
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        Me.btnClose.Name = "btnClose"
        Me.btnClose.TabIndex = 16
        '
        'frmProfiles
        '
        Me.AcceptButton = Me.btnSave
        Me.CancelButton = Me.btnClose
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(434, 250)
        Me.Controls.Add(Me.lbProfiles)
        Me.Controls.Add(Me.lblName)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.lblAddress)
        Me.Controls.Add(Me.txtAddress)
        Me.Controls.Add(Me.lblPort)
        Me.Controls.Add(Me.nudPort)
        Me.Controls.Add(Me.lblUsername)
        Me.Controls.Add(Me.txtUsername)
        Me.Controls.Add(Me.lblPassword)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.rbEnigma1)
        Me.Controls.Add(Me.rbEnigma2)
        Me.Controls.Add(Me.btnAdd)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.btnDelete)
        Me.Controls.Add(Me.btnClose)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmProfiles"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Profiles"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lbProfiles As System.Windows.Forms.ListBox
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents lblAddress As System.Windows.Forms.Label
    Friend WithEvents txtAddress As System.Windows.Forms.TextBox
    Friend WithEvents lblPort As System.Windows.Forms.Label
    Friend WithEvents nudPort As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblUsername As System.Windows.Forms.Label
    Friend WithEvents txtUsername As System.Windows.Forms.TextBox
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents rbEnigma1 As System.Windows.Forms.RadioButton
    Friend WithEvents rbEnigma2 As System.Windows.Forms.RadioButton
    Friend WithEvents btnAdd As System.Windows.Forms.Button
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnDelete As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
End Class
