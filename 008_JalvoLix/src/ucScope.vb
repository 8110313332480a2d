''' <summary>
''' Scope page of ucDT_IODTgen. The parent hands itself over (New1) and reports the online state;
''' Halt stops the recording when the parent leaves the page or stops polling. While it runs, the
''' scope polls the process data itself (the parent stops its own polling on this page) and draws
''' the chosen channels of D.Scope on the Raster picture: Analog1/2 scaled to their min/max,
''' Digital1/2 as steps in two bands at the bottom.
''' </summary>
Public Class ucScope
    Inherits System.Windows.Forms.UserControl

    Public Parent_IODTgen As ucDT_IODTgen
    Public IsOnline As Boolean
    Public WithEvents TimerScope As New Timer With {.Interval = 100}

    ''' <summary>The process data of the device, inputs before outputs; D.Scope holds indices into it.</summary>
    Public PD As clsStructuredTables.sProcessData()
    ''' <summary>One entry a read: the values of Analog1, Analog2, Digital1, Digital2 (NaN when not chosen).</summary>
    Public Samples As New List(Of Double())
    Public State As e_State = e_State.Halted
    Private Busy As Boolean = False
    Friend ConfigForm As New frmScopeConfig
    ''' <summary>PD index of the list entry i+1 of the analog and digital lists of frmScopeConfig.</summary>
    Private AnalogIndex As New List(Of Integer)
    Private DigitalIndex As New List(Of Integer)
    Private Const StepX As Integer = 2
    Private Const NoChannel As String = "---"
    Private ReadOnly ChannelPens() As Pen = {Pens.Red, Pens.Blue, Pens.Green, Pens.DarkOrange}

    Public Enum e_State
        Halted
        Running
        Paused
    End Enum

    Friend WithEvents cmdRun, cmdPause, cmdHalt, cmdConfig As Button
    Friend WithEvents tbA1min, tbA1max, tbA2min, tbA2max As TextBox
    Friend WithEvents Raster As PictureBox
    Friend lblChannel(3) As Label
    Private pnlTop As New Panel With {.Dock = DockStyle.Top, .Height = 52}

    Public Sub New()
        Name = "ucScope"
        ' The picture fills what the bar of buttons and the legend leave.
        Raster = New PictureBox With {.Dock = DockStyle.Fill, .BackColor = Color.White, .BorderStyle = BorderStyle.FixedSingle,
                                      .BackgroundImage = My.Resources.Raster, .BackgroundImageLayout = ImageLayout.Tile}
        Controls.Add(Raster)
        Controls.Add(pnlTop)
        cmdRun = NewButton(2, "Run")
        cmdPause = NewButton(68, "Pause")
        cmdHalt = NewButton(134, "Halt")
        cmdConfig = NewButton(210, "")
        cmdConfig.Width = 120
        pnlTop.Controls.Add(New Label With {.Left = 340, .Top = 8, .Width = 20, .Text = "A1", .ForeColor = ChannelPens(0).Color})
        pnlTop.Controls.Add(New Label With {.Left = 450, .Top = 8, .Width = 20, .Text = "A2", .ForeColor = ChannelPens(1).Color})
        tbA1min = NewBox(360) : tbA1max = NewBox(405) : tbA2min = NewBox(470) : tbA2max = NewBox(515)
        For i As Integer = 0 To 3
            lblChannel(i) = New Label With {.Left = 2 + i * 137, .Top = 34, .Width = 135, .Height = 16, .AutoEllipsis = True, .ForeColor = ChannelPens(i).Color}
            pnlTop.Controls.Add(lblChannel(i))
        Next
        Size = New Size(551, 316)
        ShowState()
    End Sub

    Private Function NewButton(ByVal x As Integer, ByVal text As String) As Button
        Dim b As New Button With {.Left = x, .Top = 2, .Width = 64, .Height = 26, .Text = text, .TextImageRelation = TextImageRelation.ImageBeforeText}
        pnlTop.Controls.Add(b)
        Return b
    End Function

    Private Function NewBox(ByVal x As Integer) As TextBox
        Dim tb As New TextBox With {.Left = x, .Top = 5, .Width = 43}
        pnlTop.Controls.Add(tb)
        Return tb
    End Function

    Sub New1(ByVal parent As ucDT_IODTgen)
        Parent_IODTgen = parent
        Halt()
        Samples.Clear()
        Parent_IODTgen.STAB.WriteProcessDataStructureToSPD(Parent_IODTgen.D.IOD1, PD)
        cmdRun.Text = msg("ScopeRun")
        cmdPause.Text = msg("ScopePause")
        cmdHalt.Text = msg("ScopeHalt")
        cmdConfig.Text = msg("ConfigureScopeTitel")
        ShowChannels()
        ShowMinMax()
    End Sub

    Sub GoOnline(ByVal online As Boolean)
        IsOnline = online
        If Not online Then Halt()
        ShowState()
    End Sub

    Sub Halt()
        TimerScope.Enabled = False
        State = e_State.Halted
        ShowState()
    End Sub

    ''' <summary>
    ''' Starts or continues the recording; after Halt a new trace begins. Offline it does nothing,
    ''' and with no channel chosen it tells the user so.
    ''' </summary>
    Sub RunScope()
        If Not IsOnline OrElse IsNothing(Parent_IODTgen) OrElse IsNothing(Parent_IODTgen.imaster) Then Exit Sub
        With Parent_IODTgen.D.Scope
            If .Analog1 < 0 And .Analog2 < 0 And .Digital1 < 0 And .Digital2 < 0 Then
                MsgBox(msg("ScopeNoChannel"), MsgBoxStyle.Exclamation)
                Exit Sub
            End If
        End With
        If State = e_State.Halted Then Samples.Clear()
        State = e_State.Running
        TimerScope.Enabled = True
        ShowState()
    End Sub

    Sub PauseScope()
        If State <> e_State.Running Then Exit Sub
        TimerScope.Enabled = False
        State = e_State.Paused
        ShowState()
    End Sub

    Private Sub ShowState()
        cmdRun.Image = If(State = e_State.Running, My.Resources.Run_active, My.Resources.Run).ToBitmap
        cmdPause.Image = If(State = e_State.Paused, My.Resources.Pause_active, My.Resources.Pause).ToBitmap
        cmdHalt.Image = If(State = e_State.Halted, My.Resources.halt_active, My.Resources.halt).ToBitmap
        cmdRun.Enabled = IsOnline And State <> e_State.Running
        cmdPause.Enabled = State = e_State.Running
        cmdHalt.Enabled = State <> e_State.Halted
        cmdConfig.Enabled = State <> e_State.Running
    End Sub

    Private Sub cmdRun_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdRun.Click
        RunScope()
    End Sub

    Private Sub cmdPause_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdPause.Click
        PauseScope()
    End Sub

    Private Sub cmdHalt_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdHalt.Click
        Halt()
    End Sub

    ''' <summary>
    ''' One-shot like the parent's process data timer: off on entry, on again after the read while
    ''' the scope runs. A tick that comes during the read (the master lets events run) is dropped.
    ''' Only the inputs are read unless an output is chosen.
    ''' </summary>
    Private Sub TimerScope_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerScope.Tick
        TimerScope.Enabled = False
        If Busy Then Exit Sub
        Busy = True
        Dim ok As Boolean
        With Parent_IODTgen
            Dim onlyInputs As Boolean = True
            For Each i As Integer In Channels()
                If i >= 0 AndAlso Not PD(i).IsInput Then onlyInputs = False
            Next
            ok = .STAB.ReadProcessDataToSPD(.D, PD, .imaster, .D.Config.Port, onlyInputs)
        End With
        Busy = False
        If Not ok Then
            Halt()
            Exit Sub
        End If
        If State <> e_State.Running Then Exit Sub
        Dim sample(3) As Double
        Dim ch() As Integer = Channels()
        For k As Integer = 0 To 3
            sample(k) = If(ch(k) >= 0, PD(ch(k)).Value, Double.NaN)
        Next
        Samples.Add(sample)
        ' Only what fits the picture is kept.
        If Samples.Count > Raster.Width \ StepX + 1 Then Samples.RemoveAt(0)
        ShowChannels()
        Raster.Invalidate()
        TimerScope.Enabled = True
    End Sub

    Private Function Channels() As Integer()
        With Parent_IODTgen.D.Scope
            Return {.Analog1, .Analog2, .Digital1, .Digital2}
        End With
    End Function

    ''' <summary>The legend: each chosen channel's name, last value and unit, in its trace colour.</summary>
    Private Sub ShowChannels()
        Dim ch() As Integer = Channels()
        For k As Integer = 0 To 3
            lblChannel(k).Text = ""
            If ch(k) >= 0 AndAlso ch(k) < PD.Length Then
                lblChannel(k).Text = PD(ch(k)).Text
                If Samples.Count > 0 Then lblChannel(k).Text &= ": " & Samples(Samples.Count - 1)(k) & " " & PD(ch(k)).Variable.unit
            End If
        Next
    End Sub

    Private Sub ShowMinMax()
        With Parent_IODTgen.D.Scope
            tbA1min.Text = CStr(.Analog1min) : tbA1max.Text = CStr(.Analog1max)
            tbA2min.Text = CStr(.Analog2min) : tbA2max.Text = CStr(.Analog2max)
        End With
    End Sub

    Private Sub tbMinMax_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbA1min.TextChanged, tbA1max.TextChanged, tbA2min.TextChanged, tbA2max.TextChanged
        If IsNothing(Parent_IODTgen) OrElse Not IsNumeric(sender.Text) Then Exit Sub
        With Parent_IODTgen.D.Scope
            If sender Is tbA1min Then .Analog1min = CSng(sender.Text)
            If sender Is tbA1max Then .Analog1max = CSng(sender.Text)
            If sender Is tbA2min Then .Analog2min = CSng(sender.Text)
            If sender Is tbA2max Then .Analog2max = CSng(sender.Text)
        End With
        Raster.Invalidate()
    End Sub

    Private Sub Raster_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles Raster.Paint
        Dim h As Integer = Raster.ClientSize.Height
        For k As Integer = 0 To 3
            Dim pts As New List(Of PointF)
            For n As Integer = 0 To Samples.Count - 1
                If Double.IsNaN(Samples(n)(k)) Then Continue For
                Dim y As Single = ChannelY(k, Samples(n)(k), h)
                ' The digital channels hold their level until the next sample: a step.
                If k >= 2 And pts.Count > 0 Then pts.Add(New PointF(n * StepX, pts(pts.Count - 1).Y))
                pts.Add(New PointF(n * StepX, y))
            Next
            If pts.Count > 1 Then e.Graphics.DrawLines(ChannelPens(k), pts.ToArray)
        Next
    End Sub

    ''' <summary>
    ''' Analog: min at the bottom, max at the top, clipped to the picture. Digital: 0 or 1 in a band
    ''' of a tenth of the height, Digital1 at the bottom and Digital2 above it.
    ''' </summary>
    Function ChannelY(ByVal channel As Integer, ByVal value As Double, ByVal h As Integer) As Single
        If channel < 2 Then
            Dim min, max As Single
            With Parent_IODTgen.D.Scope
                min = If(channel = 0, .Analog1min, .Analog2min)
                max = If(channel = 0, .Analog1max, .Analog2max)
            End With
            If max = min Then Return h \ 2
            Dim y As Double = (h - 1) - (value - min) / (max - min) * (h - 1)
            Return CSng(Math.Min(h - 1, Math.Max(0, y)))
        End If
        Dim band As Integer = h \ 10
        Dim bottom As Integer = h - 3 - (channel - 2) * (band + 6)
        Return bottom - If(value <> 0, band, 0)
    End Function

    Private Sub cmdConfig_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdConfig.Click
        Configure()
    End Sub

    ''' <summary>
    ''' Fills frmScopeConfig's lists from the process data (the digital lists with the BooleanT
    ''' entries, the analog ones with the other numbers; entry 0 clears a channel), shows it and,
    ''' on ok, stores the choice in D.Scope. A newly chosen analog channel takes its value range as
    ''' min/max.
    ''' </summary>
    Sub Configure()
        If IsNothing(Parent_IODTgen) Then Exit Sub
        FillConfig()
        ConfigForm.LanguageChanged()
        ConfigForm.ShowDialog(Me)
        If ConfigForm.resultOk Then TakeConfig()
    End Sub

    Friend Sub FillConfig()
        AnalogIndex.Clear()
        DigitalIndex.Clear()
        With ConfigForm
            For Each cb As ComboBox In {.cbA1, .cbA2, .cbD1, .cbD2}
                cb.Items.Clear()
                cb.Items.Add(NoChannel)
            Next
            For i As Integer = 0 To PD.Length - 1
                Select Case PD(i).xsitype
                    Case "BooleanT"
                        DigitalIndex.Add(i)
                        .cbD1.Items.Add(PD(i).Text) : .cbD2.Items.Add(PD(i).Text)
                    Case "StringT", "OctetStringT", "TimeT", "TimeSpanT"
                    Case Else
                        AnalogIndex.Add(i)
                        .cbA1.Items.Add(PD(i).Text) : .cbA2.Items.Add(PD(i).Text)
                End Select
            Next
            With Parent_IODTgen.D.Scope
                ConfigForm.cbA1Text = ItemText(.Analog1) : ConfigForm.cbA1.SelectedIndex = AnalogIndex.IndexOf(.Analog1) + 1
                ConfigForm.cbA2Text = ItemText(.Analog2) : ConfigForm.cbA2.SelectedIndex = AnalogIndex.IndexOf(.Analog2) + 1
                ConfigForm.cbD1Text = ItemText(.Digital1) : ConfigForm.cbD1.SelectedIndex = DigitalIndex.IndexOf(.Digital1) + 1
                ConfigForm.cbD2Text = ItemText(.Digital2) : ConfigForm.cbD2.SelectedIndex = DigitalIndex.IndexOf(.Digital2) + 1
            End With
        End With
    End Sub

    ''' <summary>
    ''' The stored text the dialog starts with must be one of its list items, else its TextChanged
    ''' handlers put it back over the user's choice (Mono raises TextChanged before
    ''' SelectedIndexChanged): no channel is entry 0.
    ''' </summary>
    Private Function ItemText(ByVal i As Integer) As String
        If i < 0 OrElse i >= PD.Length Then Return NoChannel
        Return PD(i).Text
    End Function

    Friend Sub TakeConfig()
        With Parent_IODTgen.D.Scope
            Dim a1 As Integer = ChosenIndex(ConfigForm.cbA1, ConfigForm.cbA1Text, AnalogIndex)
            Dim a2 As Integer = ChosenIndex(ConfigForm.cbA2, ConfigForm.cbA2Text, AnalogIndex)
            If a1 >= 0 And a1 <> .Analog1 Then .Analog1min = CSng(PD(a1).Min) : .Analog1max = CSng(PD(a1).Max)
            If a2 >= 0 And a2 <> .Analog2 Then .Analog2min = CSng(PD(a2).Min) : .Analog2max = CSng(PD(a2).Max)
            .Analog1 = a1
            .Analog2 = a2
            .Digital1 = ChosenIndex(ConfigForm.cbD1, ConfigForm.cbD1Text, DigitalIndex)
            .Digital2 = ChosenIndex(ConfigForm.cbD2, ConfigForm.cbD2Text, DigitalIndex)
            .initial = False
        End With
        Samples.Clear()
        ShowChannels()
        ShowMinMax()
        Raster.Invalidate()
    End Sub

    Private Function ChosenIndex(ByVal cb As ComboBox, ByVal text As String, ByVal index As List(Of Integer)) As Integer
        Dim i As Integer = cb.Items.IndexOf(text)
        If i <= 0 Then Return -1
        Return index(i - 1)
    End Function
End Class
