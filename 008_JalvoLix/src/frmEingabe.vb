''' <summary>
''' A text input dialog. On load it saves the current TextBox1 text. Enter closes and keeps the
''' edit, while Escape restores the saved text and then closes.
''' </summary>
Public Class frmEingabe
    Dim Wert As String

    Private Sub frmEingabe_Load(ByVal sender As System.Object, _
                                ByVal e As System.EventArgs) _
                                Handles MyBase.Load
        Wert = TextBox1.Text
    End Sub

    Private Sub TextBox1_KeyPress(ByVal sender As System.Object, _
                                  ByVal e As System.Windows.Forms.KeyPressEventArgs) _
                                  Handles TextBox1.KeyPress
        Select Case e.KeyChar
            Case Chr(13) 'Enter
                Me.Close()
            Case Chr(27) 'Escape
                TextBox1.Text = Wert
                Me.Close()
        End Select
    End Sub
End Class
