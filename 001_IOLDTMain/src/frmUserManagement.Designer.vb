<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUserManagement
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmUserManagement))
        Me.lblTime = New System.Windows.Forms.Label()
        Me.UpDownTime = New System.Windows.Forms.NumericUpDown()
        Me.TabC1 = New System.Windows.Forms.TabControl()
        Me.TP_Common = New System.Windows.Forms.TabPage()
        Me.chkDisableSplashScreen = New System.Windows.Forms.CheckBox()
        Me.chkDisableLogin = New System.Windows.Forms.CheckBox()
        Me.cmdQuit0 = New System.Windows.Forms.Button()
        Me.cmdExit0 = New System.Windows.Forms.Button()
        Me.TP_ObserverRole = New System.Windows.Forms.TabPage()
        Me.cmdQuit1 = New System.Windows.Forms.Button()
        Me.lblPw1 = New System.Windows.Forms.Label()
        Me.cbPwHide1 = New System.Windows.Forms.CheckBox()
        Me.cmdExit1 = New System.Windows.Forms.Button()
        Me.tbPwW1 = New System.Windows.Forms.TextBox()
        Me.lblPwW1 = New System.Windows.Forms.Label()
        Me.tbPw1 = New System.Windows.Forms.TextBox()
        Me.TP_MaintenanceRole = New System.Windows.Forms.TabPage()
        Me.cmdQuit2 = New System.Windows.Forms.Button()
        Me.lblPw2 = New System.Windows.Forms.Label()
        Me.cbPwHide2 = New System.Windows.Forms.CheckBox()
        Me.cmdExit2 = New System.Windows.Forms.Button()
        Me.tbPwW2 = New System.Windows.Forms.TextBox()
        Me.lblPwW2 = New System.Windows.Forms.Label()
        Me.tbPw2 = New System.Windows.Forms.TextBox()
        Me.TP_SpecialistRole = New System.Windows.Forms.TabPage()
        Me.cmdQuit3 = New System.Windows.Forms.Button()
        Me.lblPw3 = New System.Windows.Forms.Label()
        Me.cbPwHide3 = New System.Windows.Forms.CheckBox()
        Me.cmdExit3 = New System.Windows.Forms.Button()
        Me.tbPwW3 = New System.Windows.Forms.TextBox()
        Me.lblPwW3 = New System.Windows.Forms.Label()
        Me.tbPw3 = New System.Windows.Forms.TextBox()
        CType(Me.UpDownTime, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabC1.SuspendLayout()
        Me.TP_Common.SuspendLayout()
        Me.TP_ObserverRole.SuspendLayout()
        Me.TP_MaintenanceRole.SuspendLayout()
        Me.TP_SpecialistRole.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTime
        '
        Me.lblTime.AutoSize = True
        Me.lblTime.Location = New System.Drawing.Point(28, 67)
        Me.lblTime.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblTime.Name = "lblTime"
        Me.lblTime.Size = New System.Drawing.Size(126, 13)
        Me.lblTime.TabIndex = 10
        Me.lblTime.Text = "Validity of Password (min)"
        '
        'UpDownTime
        '
        Me.UpDownTime.Increment = New Decimal(New Integer() {5, 0, 0, 0})
        Me.UpDownTime.Location = New System.Drawing.Point(172, 65)
        Me.UpDownTime.Margin = New System.Windows.Forms.Padding(2)
        Me.UpDownTime.Maximum = New Decimal(New Integer() {600, 0, 0, 0})
        Me.UpDownTime.Name = "UpDownTime"
        Me.UpDownTime.Size = New System.Drawing.Size(81, 20)
        Me.UpDownTime.TabIndex = 12
        '
        'TabC1
        '
        Me.TabC1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.TabC1.Controls.Add(Me.TP_Common)
        Me.TabC1.Controls.Add(Me.TP_ObserverRole)
        Me.TabC1.Controls.Add(Me.TP_MaintenanceRole)
        Me.TabC1.Controls.Add(Me.TP_SpecialistRole)
        Me.TabC1.Location = New System.Drawing.Point(1, 1)
        Me.TabC1.Margin = New System.Windows.Forms.Padding(2)
        Me.TabC1.Name = "TabC1"
        Me.TabC1.SelectedIndex = 0
        Me.TabC1.Size = New System.Drawing.Size(324, 168)
        Me.TabC1.TabIndex = 14
        '
        'TP_Common
        '
        Me.TP_Common.Controls.Add(Me.chkDisableSplashScreen)
        Me.TP_Common.Controls.Add(Me.chkDisableLogin)
        Me.TP_Common.Controls.Add(Me.cmdQuit0)
        Me.TP_Common.Controls.Add(Me.lblTime)
        Me.TP_Common.Controls.Add(Me.UpDownTime)
        Me.TP_Common.Controls.Add(Me.cmdExit0)
        Me.TP_Common.Location = New System.Drawing.Point(4, 22)
        Me.TP_Common.Margin = New System.Windows.Forms.Padding(2)
        Me.TP_Common.Name = "TP_Common"
        Me.TP_Common.Padding = New System.Windows.Forms.Padding(2)
        Me.TP_Common.Size = New System.Drawing.Size(316, 142)
        Me.TP_Common.TabIndex = 0
        Me.TP_Common.Text = "Common"
        Me.TP_Common.UseVisualStyleBackColor = True
        '
        'chkDisableSplashScreen
        '
        Me.chkDisableSplashScreen.AutoSize = True
        Me.chkDisableSplashScreen.Location = New System.Drawing.Point(30, 19)
        Me.chkDisableSplashScreen.Name = "chkDisableSplashScreen"
        Me.chkDisableSplashScreen.Size = New System.Drawing.Size(133, 17)
        Me.chkDisableSplashScreen.TabIndex = 20
        Me.chkDisableSplashScreen.Text = "Disable Splash Screen"
        Me.chkDisableSplashScreen.UseVisualStyleBackColor = True
        '
        'chkDisableLogin
        '
        Me.chkDisableLogin.AutoSize = True
        Me.chkDisableLogin.Location = New System.Drawing.Point(30, 42)
        Me.chkDisableLogin.Name = "chkDisableLogin"
        Me.chkDisableLogin.Size = New System.Drawing.Size(165, 17)
        Me.chkDisableLogin.TabIndex = 19
        Me.chkDisableLogin.Text = "Disable Login and Passwords"
        Me.chkDisableLogin.UseVisualStyleBackColor = True
        '
        'cmdQuit0
        '
        Me.cmdQuit0.Location = New System.Drawing.Point(203, 111)
        Me.cmdQuit0.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdQuit0.Name = "cmdQuit0"
        Me.cmdQuit0.Size = New System.Drawing.Size(106, 24)
        Me.cmdQuit0.TabIndex = 18
        Me.cmdQuit0.Text = "Ok"
        Me.cmdQuit0.UseVisualStyleBackColor = True
        '
        'cmdExit0
        '
        Me.cmdExit0.Location = New System.Drawing.Point(93, 111)
        Me.cmdExit0.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdExit0.Name = "cmdExit0"
        Me.cmdExit0.Size = New System.Drawing.Size(106, 24)
        Me.cmdExit0.TabIndex = 16
        Me.cmdExit0.Text = "Cancel"
        Me.cmdExit0.UseVisualStyleBackColor = True
        '
        'TP_ObserverRole
        '
        Me.TP_ObserverRole.Controls.Add(Me.cmdQuit1)
        Me.TP_ObserverRole.Controls.Add(Me.lblPw1)
        Me.TP_ObserverRole.Controls.Add(Me.cbPwHide1)
        Me.TP_ObserverRole.Controls.Add(Me.cmdExit1)
        Me.TP_ObserverRole.Controls.Add(Me.tbPwW1)
        Me.TP_ObserverRole.Controls.Add(Me.lblPwW1)
        Me.TP_ObserverRole.Controls.Add(Me.tbPw1)
        Me.TP_ObserverRole.Location = New System.Drawing.Point(4, 22)
        Me.TP_ObserverRole.Margin = New System.Windows.Forms.Padding(2)
        Me.TP_ObserverRole.Name = "TP_ObserverRole"
        Me.TP_ObserverRole.Padding = New System.Windows.Forms.Padding(2)
        Me.TP_ObserverRole.Size = New System.Drawing.Size(316, 142)
        Me.TP_ObserverRole.TabIndex = 1
        Me.TP_ObserverRole.Text = "Operator"
        Me.TP_ObserverRole.UseVisualStyleBackColor = True
        '
        'cmdQuit1
        '
        Me.cmdQuit1.Location = New System.Drawing.Point(203, 111)
        Me.cmdQuit1.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdQuit1.Name = "cmdQuit1"
        Me.cmdQuit1.Size = New System.Drawing.Size(106, 24)
        Me.cmdQuit1.TabIndex = 19
        Me.cmdQuit1.Text = "Ok"
        Me.cmdQuit1.UseVisualStyleBackColor = True
        '
        'lblPw1
        '
        Me.lblPw1.AutoSize = True
        Me.lblPw1.Location = New System.Drawing.Point(27, 24)
        Me.lblPw1.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblPw1.Name = "lblPw1"
        Me.lblPw1.Size = New System.Drawing.Size(53, 13)
        Me.lblPw1.TabIndex = 15
        Me.lblPw1.Text = "Password"
        '
        'cbPwHide1
        '
        Me.cbPwHide1.AutoSize = True
        Me.cbPwHide1.Checked = True
        Me.cbPwHide1.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbPwHide1.Location = New System.Drawing.Point(163, 71)
        Me.cbPwHide1.Margin = New System.Windows.Forms.Padding(2)
        Me.cbPwHide1.Name = "cbPwHide1"
        Me.cbPwHide1.Size = New System.Drawing.Size(97, 17)
        Me.cbPwHide1.TabIndex = 19
        Me.cbPwHide1.Text = "Hide Password"
        Me.cbPwHide1.UseVisualStyleBackColor = True
        '
        'cmdExit1
        '
        Me.cmdExit1.Location = New System.Drawing.Point(93, 111)
        Me.cmdExit1.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdExit1.Name = "cmdExit1"
        Me.cmdExit1.Size = New System.Drawing.Size(106, 24)
        Me.cmdExit1.TabIndex = 17
        Me.cmdExit1.Text = "Cancel"
        Me.cmdExit1.UseVisualStyleBackColor = True
        '
        'tbPwW1
        '
        Me.tbPwW1.Location = New System.Drawing.Point(157, 45)
        Me.tbPwW1.Margin = New System.Windows.Forms.Padding(2)
        Me.tbPwW1.Name = "tbPwW1"
        Me.tbPwW1.Size = New System.Drawing.Size(152, 20)
        Me.tbPwW1.TabIndex = 18
        '
        'lblPwW1
        '
        Me.lblPwW1.AutoSize = True
        Me.lblPwW1.Location = New System.Drawing.Point(27, 48)
        Me.lblPwW1.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblPwW1.Name = "lblPwW1"
        Me.lblPwW1.Size = New System.Drawing.Size(91, 13)
        Me.lblPwW1.TabIndex = 16
        Me.lblPwW1.Text = "Repeat Password"
        '
        'tbPw1
        '
        Me.tbPw1.Location = New System.Drawing.Point(158, 21)
        Me.tbPw1.Margin = New System.Windows.Forms.Padding(2)
        Me.tbPw1.Name = "tbPw1"
        Me.tbPw1.Size = New System.Drawing.Size(151, 20)
        Me.tbPw1.TabIndex = 17
        '
        'TP_MaintenanceRole
        '
        Me.TP_MaintenanceRole.Controls.Add(Me.cmdQuit2)
        Me.TP_MaintenanceRole.Controls.Add(Me.lblPw2)
        Me.TP_MaintenanceRole.Controls.Add(Me.cbPwHide2)
        Me.TP_MaintenanceRole.Controls.Add(Me.cmdExit2)
        Me.TP_MaintenanceRole.Controls.Add(Me.tbPwW2)
        Me.TP_MaintenanceRole.Controls.Add(Me.lblPwW2)
        Me.TP_MaintenanceRole.Controls.Add(Me.tbPw2)
        Me.TP_MaintenanceRole.Location = New System.Drawing.Point(4, 22)
        Me.TP_MaintenanceRole.Margin = New System.Windows.Forms.Padding(2)
        Me.TP_MaintenanceRole.Name = "TP_MaintenanceRole"
        Me.TP_MaintenanceRole.Size = New System.Drawing.Size(316, 142)
        Me.TP_MaintenanceRole.TabIndex = 2
        Me.TP_MaintenanceRole.Text = "Maintenance"
        Me.TP_MaintenanceRole.UseVisualStyleBackColor = True
        '
        'cmdQuit2
        '
        Me.cmdQuit2.Location = New System.Drawing.Point(203, 111)
        Me.cmdQuit2.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdQuit2.Name = "cmdQuit2"
        Me.cmdQuit2.Size = New System.Drawing.Size(106, 24)
        Me.cmdQuit2.TabIndex = 19
        Me.cmdQuit2.Text = "Ok"
        Me.cmdQuit2.UseVisualStyleBackColor = True
        '
        'lblPw2
        '
        Me.lblPw2.AutoSize = True
        Me.lblPw2.Location = New System.Drawing.Point(27, 24)
        Me.lblPw2.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblPw2.Name = "lblPw2"
        Me.lblPw2.Size = New System.Drawing.Size(53, 13)
        Me.lblPw2.TabIndex = 15
        Me.lblPw2.Text = "Password"
        '
        'cbPwHide2
        '
        Me.cbPwHide2.AutoSize = True
        Me.cbPwHide2.Checked = True
        Me.cbPwHide2.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbPwHide2.Location = New System.Drawing.Point(158, 69)
        Me.cbPwHide2.Margin = New System.Windows.Forms.Padding(2)
        Me.cbPwHide2.Name = "cbPwHide2"
        Me.cbPwHide2.Size = New System.Drawing.Size(97, 17)
        Me.cbPwHide2.TabIndex = 19
        Me.cbPwHide2.Text = "Hide Password"
        Me.cbPwHide2.UseVisualStyleBackColor = True
        '
        'cmdExit2
        '
        Me.cmdExit2.Location = New System.Drawing.Point(93, 111)
        Me.cmdExit2.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdExit2.Name = "cmdExit2"
        Me.cmdExit2.Size = New System.Drawing.Size(106, 24)
        Me.cmdExit2.TabIndex = 17
        Me.cmdExit2.Text = "Cancel"
        Me.cmdExit2.UseVisualStyleBackColor = True
        '
        'tbPwW2
        '
        Me.tbPwW2.Location = New System.Drawing.Point(157, 45)
        Me.tbPwW2.Margin = New System.Windows.Forms.Padding(2)
        Me.tbPwW2.Name = "tbPwW2"
        Me.tbPwW2.Size = New System.Drawing.Size(152, 20)
        Me.tbPwW2.TabIndex = 18
        '
        'lblPwW2
        '
        Me.lblPwW2.AutoSize = True
        Me.lblPwW2.Location = New System.Drawing.Point(27, 48)
        Me.lblPwW2.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblPwW2.Name = "lblPwW2"
        Me.lblPwW2.Size = New System.Drawing.Size(91, 13)
        Me.lblPwW2.TabIndex = 16
        Me.lblPwW2.Text = "Repeat Password"
        '
        'tbPw2
        '
        Me.tbPw2.Location = New System.Drawing.Point(158, 21)
        Me.tbPw2.Margin = New System.Windows.Forms.Padding(2)
        Me.tbPw2.Name = "tbPw2"
        Me.tbPw2.Size = New System.Drawing.Size(151, 20)
        Me.tbPw2.TabIndex = 17
        '
        'TP_SpecialistRole
        '
        Me.TP_SpecialistRole.Controls.Add(Me.cmdQuit3)
        Me.TP_SpecialistRole.Controls.Add(Me.lblPw3)
        Me.TP_SpecialistRole.Controls.Add(Me.cbPwHide3)
        Me.TP_SpecialistRole.Controls.Add(Me.cmdExit3)
        Me.TP_SpecialistRole.Controls.Add(Me.tbPwW3)
        Me.TP_SpecialistRole.Controls.Add(Me.lblPwW3)
        Me.TP_SpecialistRole.Controls.Add(Me.tbPw3)
        Me.TP_SpecialistRole.Location = New System.Drawing.Point(4, 22)
        Me.TP_SpecialistRole.Margin = New System.Windows.Forms.Padding(2)
        Me.TP_SpecialistRole.Name = "TP_SpecialistRole"
        Me.TP_SpecialistRole.Size = New System.Drawing.Size(316, 142)
        Me.TP_SpecialistRole.TabIndex = 3
        Me.TP_SpecialistRole.Text = "Specialist"
        Me.TP_SpecialistRole.UseVisualStyleBackColor = True
        '
        'cmdQuit3
        '
        Me.cmdQuit3.Location = New System.Drawing.Point(203, 111)
        Me.cmdQuit3.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdQuit3.Name = "cmdQuit3"
        Me.cmdQuit3.Size = New System.Drawing.Size(106, 24)
        Me.cmdQuit3.TabIndex = 19
        Me.cmdQuit3.Text = "Ok"
        Me.cmdQuit3.UseVisualStyleBackColor = True
        '
        'lblPw3
        '
        Me.lblPw3.AutoSize = True
        Me.lblPw3.Location = New System.Drawing.Point(27, 24)
        Me.lblPw3.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblPw3.Name = "lblPw3"
        Me.lblPw3.Size = New System.Drawing.Size(53, 13)
        Me.lblPw3.TabIndex = 15
        Me.lblPw3.Text = "Password"
        '
        'cbPwHide3
        '
        Me.cbPwHide3.AutoSize = True
        Me.cbPwHide3.Checked = True
        Me.cbPwHide3.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbPwHide3.Location = New System.Drawing.Point(157, 67)
        Me.cbPwHide3.Margin = New System.Windows.Forms.Padding(2)
        Me.cbPwHide3.Name = "cbPwHide3"
        Me.cbPwHide3.Size = New System.Drawing.Size(97, 17)
        Me.cbPwHide3.TabIndex = 19
        Me.cbPwHide3.Text = "Hide Password"
        Me.cbPwHide3.UseVisualStyleBackColor = True
        '
        'cmdExit3
        '
        Me.cmdExit3.Location = New System.Drawing.Point(93, 111)
        Me.cmdExit3.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdExit3.Name = "cmdExit3"
        Me.cmdExit3.Size = New System.Drawing.Size(106, 24)
        Me.cmdExit3.TabIndex = 17
        Me.cmdExit3.Text = "Cancel"
        Me.cmdExit3.UseVisualStyleBackColor = True
        '
        'tbPwW3
        '
        Me.tbPwW3.Location = New System.Drawing.Point(157, 43)
        Me.tbPwW3.Margin = New System.Windows.Forms.Padding(2)
        Me.tbPwW3.Name = "tbPwW3"
        Me.tbPwW3.Size = New System.Drawing.Size(152, 20)
        Me.tbPwW3.TabIndex = 18
        '
        'lblPwW3
        '
        Me.lblPwW3.AutoSize = True
        Me.lblPwW3.Location = New System.Drawing.Point(27, 46)
        Me.lblPwW3.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblPwW3.Name = "lblPwW3"
        Me.lblPwW3.Size = New System.Drawing.Size(91, 13)
        Me.lblPwW3.TabIndex = 16
        Me.lblPwW3.Text = "Repeat Password"
        '
        'tbPw3
        '
        Me.tbPw3.Location = New System.Drawing.Point(158, 19)
        Me.tbPw3.Margin = New System.Windows.Forms.Padding(2)
        Me.tbPw3.Name = "tbPw3"
        Me.tbPw3.Size = New System.Drawing.Size(151, 20)
        Me.tbPw3.TabIndex = 17
        '
        'frmUserManagement
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(325, 169)
        Me.ControlBox = False
        Me.Controls.Add(Me.TabC1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.Name = "frmUserManagement"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "User Role Management"
        Me.TopMost = True
        CType(Me.UpDownTime, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabC1.ResumeLayout(False)
        Me.TP_Common.ResumeLayout(False)
        Me.TP_Common.PerformLayout()
        Me.TP_ObserverRole.ResumeLayout(False)
        Me.TP_ObserverRole.PerformLayout()
        Me.TP_MaintenanceRole.ResumeLayout(False)
        Me.TP_MaintenanceRole.PerformLayout()
        Me.TP_SpecialistRole.ResumeLayout(False)
        Me.TP_SpecialistRole.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblTime As System.Windows.Forms.Label
    Friend WithEvents UpDownTime As System.Windows.Forms.NumericUpDown
    Friend WithEvents TabC1 As System.Windows.Forms.TabControl
    Friend WithEvents TP_Common As System.Windows.Forms.TabPage
    Friend WithEvents TP_ObserverRole As System.Windows.Forms.TabPage
    Friend WithEvents TP_MaintenanceRole As System.Windows.Forms.TabPage
    Friend WithEvents TP_SpecialistRole As System.Windows.Forms.TabPage
    Friend WithEvents lblPw1 As System.Windows.Forms.Label
    Friend WithEvents cbPwHide1 As System.Windows.Forms.CheckBox
    Friend WithEvents tbPwW1 As System.Windows.Forms.TextBox
    Friend WithEvents lblPwW1 As System.Windows.Forms.Label
    Friend WithEvents tbPw1 As System.Windows.Forms.TextBox
    Friend WithEvents lblPw2 As System.Windows.Forms.Label
    Friend WithEvents cbPwHide2 As System.Windows.Forms.CheckBox
    Friend WithEvents tbPwW2 As System.Windows.Forms.TextBox
    Friend WithEvents lblPwW2 As System.Windows.Forms.Label
    Friend WithEvents tbPw2 As System.Windows.Forms.TextBox
    Friend WithEvents lblPw3 As System.Windows.Forms.Label
    Friend WithEvents cbPwHide3 As System.Windows.Forms.CheckBox
    Friend WithEvents lblPwW3 As System.Windows.Forms.Label
    Friend WithEvents tbPw3 As System.Windows.Forms.TextBox
    Friend WithEvents tbPwW3 As System.Windows.Forms.TextBox
    Friend WithEvents cmdQuit0 As System.Windows.Forms.Button
    Friend WithEvents cmdExit0 As System.Windows.Forms.Button
    Friend WithEvents cmdQuit1 As System.Windows.Forms.Button
    Friend WithEvents cmdExit1 As System.Windows.Forms.Button
    Friend WithEvents cmdQuit2 As System.Windows.Forms.Button
    Friend WithEvents cmdExit2 As System.Windows.Forms.Button
    Friend WithEvents cmdQuit3 As System.Windows.Forms.Button
    Friend WithEvents cmdExit3 As System.Windows.Forms.Button
    Friend WithEvents chkDisableLogin As System.Windows.Forms.CheckBox
    Friend WithEvents chkDisableSplashScreen As System.Windows.Forms.CheckBox
End Class
