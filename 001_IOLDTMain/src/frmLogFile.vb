' Shows queued log lines in a text box. A timer, switched on or off through ActivateDisplay,
' empties the shared LogQueue on each tick, adds every line with a CR LF and scrolls to the end.
Imports IOLDT_C

Public Class frmLogFile

  Public WriteOnly Property ActivateDisplay() As Boolean
    Set(ByVal value As Boolean)
      Timer1.Enabled = value
    End Set
  End Property

  Private Sub CMS_Delete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMS_Delete.Click
    tbLog.Text = ""
  End Sub

  Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
    ' The caret moves and the box scrolls only when lines were added, so an idle tick leaves the
    ' user's scroll position alone.
    If LogQueue.Count > 0 Then
      While LogQueue.Count > 0
        Dim logline As String = LogQueue.Dequeue.ToString
        Me.tbLog.Text &= logline & Chr(13) & Chr(10)
      End While
      tbLog.SelectionStart = tbLog.Text.Length
      tbLog.ScrollToCaret()
    End If
  End Sub

  Private Sub tbLog_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbLog.DoubleClick
    Me.Top = 0
    Me.Left = 0
    Me.Width = Me.Parent.Width - 4
    Me.Height = Me.Parent.Height - 4
  End Sub

End Class
