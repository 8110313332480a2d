Public Class frmLogin

    ''' <summary>
    ''' Role to preselect (a clsDevice.e_UserRole value); NotAccepted preselects the Observer role.
    ''' </summary>
    Public RequiredUser As clsDevice.e_UserRole = clsDevice.e_UserRole.NotAccepted

    Private Sub frmLogin_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Texts.SetLanguage(Name, Me)
        Me.Text = c_Titel

        ' Any role other than these three falls back to Observer.
        Select Case RequiredUser
            Case clsDevice.e_UserRole.MaintenanceRole
                RB_MaintenanceRole.Checked = True
            Case clsDevice.e_UserRole.SpecialistRole
                RB_SpecialistRole.Checked = True
            Case Else
                RB_ObserverRole.Checked = True
        End Select
        tbPassword.Text = ""
        tbPassword.Select()
    End Sub

    Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit.Click
        ' Cancel leaves NotAccepted: the caller ends the program at the start, or keeps the old role.
        INI.DTini.User = clsDevice.e_UserRole.NotAccepted
        Me.Close()
    End Sub

    Private Sub cmdLogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLogin.Click
        Dim PW As String = ""
        Dim UserRole As clsDevice.e_UserRole = clsDevice.e_UserRole.NotAccepted
        If RB_ObserverRole.Checked Then
            PW = INI.DTini.PW_ObserverRole
            UserRole = clsDevice.e_UserRole.ObserverRole
        ElseIf RB_MaintenanceRole.Checked Then
            PW = INI.DTini.PW_MaintenanceRole
            UserRole = clsDevice.e_UserRole.MaintenanceRole
        ElseIf RB_SpecialistRole.Checked Then
            PW = INI.DTini.PW_SpecialistRole
            UserRole = clsDevice.e_UserRole.SpecialistRole
        End If

        ' The role changes only on a match; otherwise the dialog stays open.
        If UserRole <> clsDevice.e_UserRole.NotAccepted AndAlso PW = tbPassword.Text Then
            INI.DTini.User = UserRole
            Me.Close()
        Else
            MsgBox(msg("PasswordFailed"), MsgBoxStyle.Critical)
            tbPassword.Focus()
        End If
    End Sub

    Private Sub tbPassword_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles tbPassword.KeyPress
        ' Enter in the password box acts as the Log In button.
        If e.KeyChar = Chr(13) Then
            e.Handled = True
            cmdLogin_Click(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' A role change always clears the password box.
    ''' </summary>
    Private Sub RB_Role_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RB_ObserverRole.CheckedChanged, RB_MaintenanceRole.CheckedChanged, RB_SpecialistRole.CheckedChanged
        tbPassword.Text = "" : tbPassword.Focus() : tbPassword.Select()
    End Sub

End Class
