<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLogin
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
        Me.cmdExit = New System.Windows.Forms.Button()
        Me.cmdLogin = New System.Windows.Forms.Button()
        Me.tbPassword = New System.Windows.Forms.TextBox()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.lblUser = New System.Windows.Forms.Label()
        Me.RB_ObserverRole = New System.Windows.Forms.RadioButton()
        Me.RB_MaintenanceRole = New System.Windows.Forms.RadioButton()
        Me.RB_SpecialistRole = New System.Windows.Forms.RadioButton()
        Me.lblUserLogin = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'cmdExit
        '
        Me.cmdExit.Location = New System.Drawing.Point(10, 188)
        Me.cmdExit.Name = "cmdExit"
        Me.cmdExit.Size = New System.Drawing.Size(108, 24)
        Me.cmdExit.TabIndex = 1
        Me.cmdExit.Text = "Cancel"
        Me.cmdExit.UseVisualStyleBackColor = True
        '
        'cmdLogin
        '
        Me.cmdLogin.Location = New System.Drawing.Point(161, 188)
        Me.cmdLogin.Name = "cmdLogin"
        Me.cmdLogin.Size = New System.Drawing.Size(109, 24)
        Me.cmdLogin.TabIndex = 2
        Me.cmdLogin.Text = "Log In"
        Me.cmdLogin.UseVisualStyleBackColor = True
        '
        'tbPassword
        '
        Me.tbPassword.Location = New System.Drawing.Point(100, 144)
        Me.tbPassword.Name = "tbPassword"
        Me.tbPassword.Size = New System.Drawing.Size(170, 20)
        Me.tbPassword.TabIndex = 0
        Me.tbPassword.UseSystemPasswordChar = True
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(7, 147)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(53, 13)
        Me.lblPassword.TabIndex = 7
        Me.lblPassword.Text = "Password"
        '
        'lblUser
        '
        Me.lblUser.AutoSize = True
        Me.lblUser.Location = New System.Drawing.Point(9, 72)
        Me.lblUser.Name = "lblUser"
        Me.lblUser.Size = New System.Drawing.Size(68, 13)
        Me.lblUser.TabIndex = 6
        Me.lblUser.Text = "Authorization"
        '
        'RB_ObserverRole
        '
        Me.RB_ObserverRole.AutoSize = True
        Me.RB_ObserverRole.Checked = True
        Me.RB_ObserverRole.Location = New System.Drawing.Point(152, 43)
        Me.RB_ObserverRole.Name = "RB_ObserverRole"
        Me.RB_ObserverRole.Size = New System.Drawing.Size(66, 17)
        Me.RB_ObserverRole.TabIndex = 3
        Me.RB_ObserverRole.TabStop = True
        Me.RB_ObserverRole.Text = "Operator"
        Me.RB_ObserverRole.UseVisualStyleBackColor = True
        '
        'RB_MaintenanceRole
        '
        Me.RB_MaintenanceRole.AutoSize = True
        Me.RB_MaintenanceRole.Location = New System.Drawing.Point(152, 70)
        Me.RB_MaintenanceRole.Name = "RB_MaintenanceRole"
        Me.RB_MaintenanceRole.Size = New System.Drawing.Size(87, 17)
        Me.RB_MaintenanceRole.TabIndex = 4
        Me.RB_MaintenanceRole.TabStop = True
        Me.RB_MaintenanceRole.Text = "Maintenance"
        Me.RB_MaintenanceRole.UseVisualStyleBackColor = True
        '
        'RB_SpecialistRole
        '
        Me.RB_SpecialistRole.AutoSize = True
        Me.RB_SpecialistRole.Location = New System.Drawing.Point(152, 97)
        Me.RB_SpecialistRole.Name = "RB_SpecialistRole"
        Me.RB_SpecialistRole.Size = New System.Drawing.Size(70, 17)
        Me.RB_SpecialistRole.TabIndex = 5
        Me.RB_SpecialistRole.TabStop = True
        Me.RB_SpecialistRole.Text = "Specialist"
        Me.RB_SpecialistRole.UseVisualStyleBackColor = True
        '
        'lblUserLogin
        '
        Me.lblUserLogin.AutoSize = True
        Me.lblUserLogin.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUserLogin.Location = New System.Drawing.Point(7, 9)
        Me.lblUserLogin.Name = "lblUserLogin"
        Me.lblUserLogin.Size = New System.Drawing.Size(87, 17)
        Me.lblUserLogin.TabIndex = 8
        Me.lblUserLogin.Text = "User Login"
        '
        'frmLogin
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(279, 223)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblUserLogin)
        Me.Controls.Add(Me.RB_SpecialistRole)
        Me.Controls.Add(Me.RB_MaintenanceRole)
        Me.Controls.Add(Me.RB_ObserverRole)
        Me.Controls.Add(Me.cmdLogin)
        Me.Controls.Add(Me.cmdExit)
        Me.Controls.Add(Me.lblUser)
        Me.Controls.Add(Me.tbPassword)
        Me.Controls.Add(Me.lblPassword)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmLogin"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "IO-Link Device Tool"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdExit As System.Windows.Forms.Button
    Friend WithEvents cmdLogin As System.Windows.Forms.Button
    Friend WithEvents tbPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents lblUser As System.Windows.Forms.Label
    Friend WithEvents RB_ObserverRole As System.Windows.Forms.RadioButton
    Friend WithEvents RB_MaintenanceRole As System.Windows.Forms.RadioButton
    Friend WithEvents RB_SpecialistRole As System.Windows.Forms.RadioButton
    Friend WithEvents lblUserLogin As System.Windows.Forms.Label
End Class
