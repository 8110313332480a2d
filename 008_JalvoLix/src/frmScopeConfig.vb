''' <summary>
''' Results live in public fields, and both buttons close the dialog (shown modally, it is not
''' disposed), so the caller reads resultOk and the four texts afterwards, and the last choices
''' remain for the next showing.
''' </summary>
Public Class frmScopeConfig
    Public cbA1Text As String
    Public cbA2Text As String
    Public cbD1Text As String
    Public cbD2Text As String
    Public resultOk As Boolean
    Private DoIt As Boolean = False

    Sub LanguageChanged()
        Me.Text = msg("ConfigureScopeTitel")
        cmdCancel.Text = msg("cancel")
        cmdOk.Text = msg("ok")
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' Cancel leaves the four text fields as the selection handlers last set them, so a caller
        ' that checks only those fields sees choices made before cancelling; resultOk is what
        ' tells the two outcomes apart.
        resultOk = False
        Me.Close()
    End Sub

    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        ' Index 0 counts as "no choice": both the box and its field become empty, so the caller
        ' reads "" for it. Setting Text raises TextChanged while the field still holds the item's
        ' text, which is in the list, so that handler leaves the box alone.
        If cbA1.SelectedIndex = 0 Then
            cbA1.Text = ""
            cbA1Text = ""
        End If
        If cbA2.SelectedIndex = 0 Then
            cbA2.Text = ""
            cbA2Text = ""
        End If
        If cbD1.SelectedIndex = 0 Then
            cbD1.Text = ""
            cbD1Text = ""
        End If
        If cbD2.SelectedIndex = 0 Then
            cbD2.Text = ""
            cbD2Text = ""
        End If
        resultOk = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Selection changes are the main place the fields take new values, so text typed into a box is
    ''' not stored here.
    ''' </summary>
    Private Sub cbA1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbA1.SelectedIndexChanged
        cbA1Text = cbA1.Text
    End Sub

    Private Sub cbA2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbA2.SelectedIndexChanged
        cbA2Text = cbA2.Text
    End Sub

    Private Sub cbD1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbD1.SelectedIndexChanged
        cbD1Text = cbD1.Text
    End Sub

    Private Sub cbD2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbD2.SelectedIndexChanged
        cbD2Text = cbD2.Text
    End Sub

    ''' <summary>
    ''' The test uses the stored field, not the new text. If the stored text is missing from the
    ''' list, any edit is put back to it. For example, with nothing chosen yet, the field is "", so
    ''' typing resets the box unless "" is an item.
    ''' </summary>
    Private Sub cbA1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbA1.TextChanged
        Dim enthaelt As Boolean = False
        For Each element As String In cbA1.Items
            If element = cbA1Text Then enthaelt = True
        Next
        If enthaelt = False Then cbA1.Text = cbA1Text
    End Sub

    ''' <summary>
    ''' Same check as for cbA1, against cbA2Text.
    ''' </summary>
    Private Sub cbA2_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbA2.TextChanged
        Dim enthaelt As Boolean = False
        For Each element As String In cbA2.Items
            If element = cbA2Text Then enthaelt = True
        Next
        If enthaelt = False Then cbA2.Text = cbA2Text
    End Sub

    ''' <summary>
    ''' Same check, against cbD1Text.
    ''' </summary>
    Private Sub cbD1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbD1.TextChanged
        Dim enthaelt As Boolean = False
        For Each element As String In cbD1.Items
            If element = cbD1Text Then enthaelt = True
        Next
        If enthaelt = False Then cbD1.Text = cbD1Text
    End Sub

    ''' <summary>
    ''' Same check, against cbD2Text.
    ''' </summary>
    Private Sub cbD2_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbD2.TextChanged
        Dim enthaelt As Boolean = False
        For Each element As String In cbD2.Items
            If element = cbD2Text Then enthaelt = True
        Next
        If enthaelt = False Then cbD2.Text = cbD2Text
    End Sub

End Class
