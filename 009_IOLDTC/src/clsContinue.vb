Imports System
Imports System.Windows.Forms
Imports System.Timers
Imports System.Type


Public Class clsContinue
   Public Delegate Sub dlgContinue()
   Dim CBContinue As dlgContinue = Nothing
   Dim WithEvents TimerContinue As New System.Timers.Timer

   Public Sub New()
      TimerContinue.Interval = 1
      TimerContinue.AutoReset = False
      TimerContinue.Enabled = False
   End Sub

   ''' <summary>
   ''' A later call before the tick replaces CB, so only the latest callback runs.
   ''' </summary>
   Public Sub CallContinue(ByRef CB As dlgContinue)
      CBContinue = CB
      TimerContinue.Enabled = True
   End Sub

   ''' <summary>
   ''' Runs on a thread-pool thread, not the caller's. The timer ticks once (AutoReset off), so each
   ''' CallContinue fires the callback once.
   ''' </summary>
   Private Sub TimerContinueTick(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles TimerContinue.Elapsed
      TimerContinue.Enabled = False
      If Not IsNothing(CBContinue) Then CBContinue.Invoke()
   End Sub

End Class
