Imports IOLDT_C.modCommon

Public Class frmUserManagement
    Dim PWhidden As Boolean
    ''' <summary>
    ''' Guard flag for cbPwHide. While it is False, the three CheckedChanged handlers skip their
    ''' work, so setting each checkbox inside cbPwHide does not call cbPwHide again.
    ''' </summary>
    Dim DoIt As Boolean = True

    Private Sub frmUserManagement_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Texts.SetLanguage(Me)
    End Sub

    ''' <summary>
    ''' Loads the stored settings into the form, since the Load handler only sets the language. Both
    ''' the password and repeat boxes get the same stored value, so saving without edits passes the
    ''' match checks in cmdQuit.
    ''' </summary>
    Public Sub init()
        Texts.SetLanguage(Me)
        ' initialize form elements
        TabC1.SelectedTab = TabC1.TabPages("TP_Common")
        cbPwHide1.Checked = True
        cbPwHide2.Checked = True
        cbPwHide3.Checked = True
        PWhidden = True
        ' Called directly because setting the checkboxes above raises no CheckedChanged when they
        ' were already checked, and the masking must still be applied.
        cbPwHide(True)
        UpDownTime.Value = Ini.PWTime
        chkDisableLogin.Checked = Ini.DisableLogin
        chkDisableSplashScreen.Checked = Ini.DisableSplashScreen
        tbPw1.Text = Ini.PWO
        tbPw2.Text = Ini.PWM
        tbPw3.Text = Ini.PWS
        tbPwW1.Text = tbPw1.Text
        tbPwW2.Text = tbPw2.Text
        tbPwW3.Text = tbPw3.Text
        ' Mirrors chkDisableLogin_CheckedChanged: the timeout input is enabled only when login is
        ' not disabled. Setting chkDisableLogin above raises that handler only if the value
        ' changed.
        lblTime.Enabled = (Not Ini.DisableLogin)
        UpDownTime.Enabled = (Not Ini.DisableLogin)
    End Sub

    ''' <summary>
    ''' The Exit buttons close the form without writing anything to Ini, so all edits are discarded.
    ''' </summary>
    Private Sub cmdExit0_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit0.Click
        Close()
    End Sub

    Private Sub cmdExit1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit1.Click
        Close()
    End Sub

    Private Sub cmdExit2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit2.Click
        Close()
    End Sub

    Private Sub cmdExit3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit3.Click
        Close()
    End Sub

    Private Sub cmdQuit0_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdQuit0.Click
        Call cmdQuit()
    End Sub

    Private Sub cmdQuit1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdQuit1.Click
        Call cmdQuit()
    End Sub

    Private Sub cmdQuit2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdQuit2.Click
        Call cmdQuit()
    End Sub

    Private Sub cmdQuit3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdQuit3.Click
        Call cmdQuit()
    End Sub

    ''' <summary>
    ''' Saves only when every password equals its repeat field. Roles are checked in the order
    ''' operator, maintenance, specialist, and only the first mismatch is reported. For example,
    ''' tbPw1 "abc" with tbPwW1 "abd" shows the operator message, returns without touching Ini and
    ''' leaves the form open.
    ''' </summary>
    Private Sub cmdQuit()
        If tbPw1.Text <> tbPwW1.Text Then
            MsgBox(msg("PWObserverRoleFailed", "Please repeat input password for 'operator'"), vbOKOnly + MsgBoxStyle.Critical)
            Exit Sub
        End If
        If tbPw2.Text <> tbPwW2.Text Then
            MsgBox(msg("PWMaintenanceRoleFailed", "Please repeat input password for 'maintenance'"), vbOKOnly + MsgBoxStyle.Critical)
            Exit Sub
        End If
        If tbPw3.Text <> tbPwW3.Text Then
            MsgBox(msg("PWSpecialistRoleFailed", "Please repeat input password for 'specialist'"), vbOKOnly + MsgBoxStyle.Critical)
            Exit Sub
        End If
        ' Reached only after all three pairs match; each Ini value is then written before closing.
        Ini.PWO = tbPw1.Text 'Set PW
        Ini.PWM = tbPw2.Text 'Set PW
        Ini.PWS = tbPw3.Text 'Set PW
        Ini.PWTime = UpDownTime.Value
        Ini.DisableLogin = chkDisableLogin.Checked
        Ini.DisableSplashScreen = chkDisableSplashScreen.Checked
        Close()
    End Sub

    Private Sub cbPwHide1_CheckedChanged_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbPwHide1.CheckedChanged
        If DoIt Then cbPwHide(cbPwHide1.Checked)
    End Sub

    Private Sub cbPwHide2_CheckedChanged_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbPwHide2.CheckedChanged
        If DoIt Then cbPwHide(cbPwHide2.Checked)
    End Sub

    Private Sub cbPwHide3_CheckedChanged_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbPwHide3.CheckedChanged
        If DoIt Then cbPwHide(cbPwHide3.Checked)
    End Sub

    ''' <summary>
    ''' Applies one hide state to all three checkboxes and all six password boxes, so ticking or
    ''' unticking any one checkbox changes every field. DoIt is cleared during the updates so the
    ''' handlers raised by the Checked assignments do nothing.
    ''' </summary>
    Private Sub cbPwHide(ByVal checked As Boolean)
        DoIt = False
        PWhidden = checked
        cbPwHide1.Checked = checked
        cbPwHide2.Checked = checked
        cbPwHide3.Checked = checked
        tbPw1.UseSystemPasswordChar = PWhidden
        tbPwW1.UseSystemPasswordChar = PWhidden
        tbPw2.UseSystemPasswordChar = PWhidden
        tbPwW2.UseSystemPasswordChar = PWhidden
        tbPw3.UseSystemPasswordChar = PWhidden
        tbPwW3.UseSystemPasswordChar = PWhidden
        DoIt = True
    End Sub

    ''' <summary>
    ''' Runs on every toggle, both from the user and from init, keeping the timeout label and input
    ''' disabled while login is disabled.
    ''' </summary>
    Private Sub chkDisableLogin_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDisableLogin.CheckedChanged
        'disable fields
        lblTime.Enabled = (Not chkDisableLogin.Checked)
        UpDownTime.Enabled = (Not chkDisableLogin.Checked)
    End Sub
End Class
