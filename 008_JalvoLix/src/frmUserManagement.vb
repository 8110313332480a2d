''' <summary>
''' Lets the user edit the three role passwords and the PW_Time value held in INI.DTini, then writes
''' them back through INI.Write_Ini. init selects the TP_Common tab, hides all password boxes and
''' copies the stored values into both the entry and the confirmation boxes. Every quit button runs
''' cmdQuit, which saves only when each entry box matches its confirmation box, while every exit
''' button closes without saving. The three hide checkboxes stay in step through cbPwHide, and DoIt
''' suppresses the CheckedChanged events raised while it sets them.
''' </summary>
Public Class frmUserManagement
    Private PWhidden As Boolean
    Private DoIt As Boolean = True

    Private Sub frmUserManagement_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Texts.SetLanguage(Name, Me)
    End Sub

    Sub init()
        Texts.SetLanguage(Name, Me)

        'gototh First Tabpage (a tabpage is the layer and needs selection!!)
        TabC1.SelectedTab = TabC1.TabPages.Item("TP_Common")

        'look to the role tabpages
        cbPwHide1.Checked = True
        cbPwHide2.Checked = True
        cbPwHide3.Checked = True
        ' Setting the checkboxes only raises CheckedChanged if their state changed, so the
        ' explicit call makes sure every box is masked even when they were already checked.
        PWhidden = True
        cbPwHide(PWhidden)

        'write current data
        UpDownTime.Value = INI.DTini.PW_Time
        tbPw1.Text = INI.DTini.PW_ObserverRole
        tbPw2.Text = INI.DTini.PW_MaintenanceRole
        tbPw3.Text = INI.DTini.PW_SpecialistRole
        ' The confirmation boxes start equal to the stored values, so cmdQuit accepts an unchanged
        ' password without retyping.
        tbPwW1.Text = tbPw1.Text
        tbPwW2.Text = tbPw2.Text
        tbPwW3.Text = tbPw3.Text
    End Sub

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
        cmdQuit()
    End Sub
    Private Sub cmdQuit1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdQuit1.Click
        cmdQuit()
    End Sub
    Private Sub cmdQuit2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdQuit2.Click
        cmdQuit()
    End Sub
    Private Sub cmdQuit3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdQuit3.Click
        cmdQuit()
    End Sub

    ''' <summary>
    ''' The checks run in order: observer, maintenance, specialist. The first mismatch shows its
    ''' message and returns with the form open. For example, tbPw2 "abc" against tbPwW2 "abd"
    ''' reports PWMaintenanceRoleFailed and leaves INI.DTini untouched.
    ''' </summary>
    Private Sub cmdQuit()
        'store current data
        If Not tbPw1.Text = tbPwW1.Text Then
            MsgBox(msg("PWObserverRoleFailed"), MsgBoxStyle.Critical)
            Return
        End If

        If Not tbPw2.Text = tbPwW2.Text Then
            MsgBox(msg("PWMaintenanceRoleFailed"), MsgBoxStyle.Critical)
            Return
        End If

        If Not tbPw3.Text = tbPwW3.Text Then
            MsgBox(msg("PWSpecialistRoleFailed"), MsgBoxStyle.Critical)
            Return
        End If

        ' Values are assigned only after all three checks pass, so a partial save cannot happen.
        INI.DTini.PW_ObserverRole = tbPw1.Text
        INI.DTini.PW_MaintenanceRole = tbPw2.Text
        INI.DTini.PW_SpecialistRole = tbPw3.Text
        INI.DTini.PW_Time = UpDownTime.Value
        'write ini file
        INI.Write_Ini()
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

    Private Sub cbPwHide(ByVal [checked] As Boolean)
        ' Each changed Checked below raises its handler, which sees DoIt False and returns instead
        ' of recursing back into this method.
        DoIt = False
        PWhidden = [checked]
        cbPwHide1.Checked = [checked]
        cbPwHide2.Checked = [checked]
        cbPwHide3.Checked = [checked]
        tbPw1.UseSystemPasswordChar = PWhidden
        tbPwW1.UseSystemPasswordChar = PWhidden
        tbPw2.UseSystemPasswordChar = PWhidden
        tbPwW2.UseSystemPasswordChar = PWhidden
        tbPw3.UseSystemPasswordChar = PWhidden
        tbPwW3.UseSystemPasswordChar = PWhidden
        ' DoIt is restored so the next click by the user is passed on again.
        DoIt = True
    End Sub

End Class
