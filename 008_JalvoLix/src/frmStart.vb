''' <summary>
''' Shows a splash form whose image comes from `Custom.SplashScreen` and which fills in the version
''' and build labels when it loads. The caller sets `Opcode` before showing the form. Load reads it
''' once to decide whether the form also closes itself on a timer. Clicks on the picture or the
''' version label close the form whenever `FinishByClick` is set.
''' </summary>
Public Class frmStart

    Public Enum eOpcode
        Timer = 0
        Click = 2
    End Enum

    ''' <summary>
    ''' Read only in Load, so it must be assigned before the form is shown; left unset it is Timer,
    ''' since that member is 0.
    ''' </summary>
    Public Opcode As eOpcode
    Private FinishByClick As Boolean = False

    Private Sub frmStart_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Call Texts.SetLanguage(Me.Name, Me)
        PictureBox1.Image = Custom.SplashScreen
        Dim VendorID As Integer = Custom.VendorID

        ' Only vendor ID 338 gets the repositioned, recoloured version panel; every other vendor
        ' keeps the designer layout.
        Select Case VendorID
            Case 338
                LabelFormat(220, 226)
        End Select

        ' Both modes let a click close the form; Timer mode also arms Timer1 so the form closes by
        ' itself on the first tick.
        Select Case Opcode
            Case eOpcode.Click
                FinishByClick = True
                Timer1.Enabled = False
            Case eOpcode.Timer
                FinishByClick = True
                Timer1.Enabled = True
        End Select

        Dim stDemo As String = ""
        If INI.DTini.ToolID = ClsIni.e_ToolID.DV Then stDemo = "   demo"

        lblVersionID.Text = My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build & stDemo

        ' The build date is the executable's last write time, shown as year-month-day without zero
        ' padding.
        Dim file As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(Application.ExecutablePath)
        lblBuildID.Text = file.LastWriteTime.Year & "-" & _
                          file.LastWriteTime.Month & "-" & _
                          file.LastWriteTime.Day

    End Sub

    ''' <summary>
    ''' Places the value labels 60 px right of their captions and the build row 20 px below, with
    ''' the panel 4 px up and left as a backdrop. For (220, 226), lblVersionID lands at (280, 226),
    ''' lblBuildID at (280, 246) and the panel at (216, 222).
    ''' </summary>
    Private Sub LabelFormat(ByVal leftPos As Integer, ByVal topPos As Integer)
        lblVersion.Left = leftPos
        lblVersion.Top = topPos
        lblVersionID.Left = leftPos + 60
        lblVersionID.Top = topPos
        lblBuild.Left = leftPos
        lblBuild.Top = topPos + 20
        lblBuildID.Left = leftPos + 60
        lblBuildID.Top = topPos + 20
        Panel1.Left = leftPos - 4
        Panel1.Top = topPos - 4
        Panel1.Visible = True

        Dim backC As Color = Color.FromArgb(255, 144, 157, 166)
        Dim foreC As Color = Color.White
        Panel1.BackColor = backC

        lblVersion.BackColor = backC
        lblVersionID.BackColor = backC
        lblBuild.BackColor = backC
        lblBuildID.BackColor = backC

        lblVersion.ForeColor = foreC
        lblVersionID.ForeColor = foreC
        lblBuild.ForeColor = foreC
        lblBuildID.ForeColor = foreC
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' The timer is stopped first so no further tick runs during the close.
        Timer1.Enabled = False
        Me.Close()
    End Sub

    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox1.Click
        If FinishByClick Then
            Timer1.Enabled = False
            Me.Close()
        End If
    End Sub

    Private Sub lblTitel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        PictureBox1_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Forwards to the picture handler, so a click on the version caption follows the same
    ''' `FinishByClick` rule.
    ''' </summary>
    Private Sub lblVersion_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblVersion.Click
        PictureBox1_Click(Nothing, Nothing)
    End Sub

    Private Sub lblCopyright_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        PictureBox1_Click(Nothing, Nothing)
    End Sub

    Private Sub Link_Homepage_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)
        MsgBox(msg("NoFunction"), MsgBoxStyle.Information)

    End Sub

    Private Sub Link_InfoMail_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)
        MsgBox(msg("NoFunction"), MsgBoxStyle.Information)

    End Sub
End Class
