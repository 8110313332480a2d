' Login dialog that picks a role by radio button and checks the typed password against the one Ini
' stores for that role. Load preselects the role passed in RequiredUser, or else the role already
' in Ini.UserRole. A match writes the chosen role to Ini.UserRole and sets LoggedIn before
' closing, so the closing handler keeps that role. Exit or any other close leaves Ini.UserRole
' Undefined.
Imports IOLDT_C
Imports IOLDT_D

Public Class frmLogin

  Public RequiredUser As Device_Interface.eUserRole = Device_Interface.eUserRole.Undefined

  Private LoggedIn As Boolean

  Private Sub frmLogin_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    LoggedIn = False
    Texts.SetLanguage(Me)
    Me.Text = cTitel

    Dim S_Type As Device_Interface.eUserRole
    S_Type = RequiredUser

    If S_Type = Device_Interface.eUserRole.Undefined Then S_Type = Ini.UserRole
    Select Case S_Type
      Case Device_Interface.eUserRole.Observer
        ' Setting Checked raises the matching CheckedChanged handler, which clears and focuses the
        ' password box.
        RB_ObserverRole.Checked = True
      Case Device_Interface.eUserRole.Maintenance
        RB_MaintenanceRole.Checked = True
      Case Device_Interface.eUserRole.Specialist
        RB_SpecialistRole.Checked = True
      ' Any other role is reported and replaced by Observer, including Undefined in both
      ' RequiredUser and Ini.UserRole.
      Case Else
        MsgBox("err:frmLogin,frmStart,not allowed usr", MsgBoxStyle.Critical)
        S_Type = Device_Interface.eUserRole.Observer
        RB_ObserverRole.Checked = True
    End Select
    tbPassword.Text = "nnn" ' to have a non empty string which is not displayed
    tbPassword.Text = ""
  End Sub

  Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit.Click
    Ini.UserRole = Device_Interface.eUserRole.Undefined
    Me.Close()
  End Sub

  Private Sub cmdLogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLogin.Click
    Dim PW As String = ""
    Dim UserRole As Device_Interface.eUserRole = Device_Interface.eUserRole.Undefined
    ' Each checked button overwrites PW and UserRole, so the last matching block wins. With none
    ' checked, PW stays empty and UserRole stays Undefined.
    If (RB_ObserverRole.Checked) Then
      PW = Ini.PWO
      UserRole = Device_Interface.eUserRole.Observer
    End If
    If (RB_MaintenanceRole.Checked) Then
      PW = Ini.PWM
      UserRole = Device_Interface.eUserRole.Maintenance
    End If
    If (RB_SpecialistRole.Checked) Then
      PW = Ini.PWS
      UserRole = Device_Interface.eUserRole.Specialist
    End If

    ' LoggedIn must be set before Close, because Close raises FormClosing, which would otherwise
    ' reset Ini.UserRole to Undefined.
    If PW = tbPassword.Text Then
      Ini.UserRole = UserRole
      LoggedIn = True
      Me.Close()
    Else
      MsgBox(msg("PasswordFailed", "Wrong password. Please ask your administrator and try again."), MsgBoxStyle.Critical)
      tbPassword.Focus()
    End If
  End Sub

  ''' <summary>
  ''' Closed any other way than by a matching password (window close, Alt+F4): no role is left set.
  ''' </summary>
  Private Sub frmLogin_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
    If Not LoggedIn Then Ini.UserRole = Device_Interface.eUserRole.Undefined
  End Sub

  Private Sub tbPassword_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles tbPassword.KeyPress
    ' Pressing Enter in the password box runs the same check as the Login button.
    If e.KeyChar = Chr(13) Then cmdLogin_Click(sender, e)
  End Sub

  ''' <summary>
  ''' Switching role discards any typed password, so it is never checked against another role's
  ''' password.
  ''' </summary>
  Private Sub RB_SpecialistRole_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RB_SpecialistRole.CheckedChanged
    tbPassword.Text = "" : tbPassword.Focus() : tbPassword.Select()
  End Sub

  Private Sub RB_MaintenanceRole_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RB_MaintenanceRole.CheckedChanged
    tbPassword.Text = "" : tbPassword.Focus() : tbPassword.Select()
  End Sub

  Private Sub RB_ObserverRole_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RB_ObserverRole.CheckedChanged
    tbPassword.Text = "" : tbPassword.Focus() : tbPassword.Select()
  End Sub

End Class
