''' <summary>
''' MDI child window of one master: its master panel. Tells the main window when it closes or
''' gets the focus, like the device window.
''' </summary>
Public Class frmMaster
    Inherits Form

    Friend WithEvents UcMaster1 As New IOLDT_GUI.ucMaster With {.Dock = DockStyle.Fill}
    Private vId As String = ""

    Public Sub New()
        Size = New Size(900, 320)
        Icon = frmMain.Icon
        Controls.Add(UcMaster1)
    End Sub

    Public Sub Id(ByVal Id As String)
        vId = Id
    End Sub

    Public Sub reOpen()
        UcMaster1.reOpen()
    End Sub

    Private Sub frmMaster_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        frmMain.frmClosing(vId)
    End Sub

    Private Sub frmMaster_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles Me.GotFocus, Me.Activated
        frmMain.frmGotFocus(vId)
    End Sub
End Class
