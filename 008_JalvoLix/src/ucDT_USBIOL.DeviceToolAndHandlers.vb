Partial Public Class ucDT_USBIOL

    ''' <summary>
    ''' Shows the USB/UDP IO-Link master of the topology node Dev and the IO-Link devices on its ports.
    ''' </summary>
    Function Open(ByRef Dev As clsProject.s_Device) As Boolean
        d = Dev
        For i = 0 To 3
            tabs(i) = TabControl1.TabPages("DevTool_" & Choose(i + 1, "Manual", "Mandatory", "DeviceParameter", "ProcessData"))
        Next
        DevSupportEnabled = True
        frmMain.MenueControl()
        LanguageChanged()
        SetDevSupport()
        IOLPCtrl = New clsMasterCommon.s_IOLPortControls(cAnzPorts - 1) {}
        For i = 0 To cAnzPorts - 1
            With IOLPCtrl(i).Pin4
                .tbd = GBSTM32.Controls.Find("tbIOLPort" & i, True)(0)
                .LblModul = GBSTM32.Controls.Find("lblModul" & i, True)(0)
                .PBIOL = GBSTM32.Controls.Find("PBPort" & i, True)(0)
                .PBIOL_sio = GBSTM32.Controls.Find("PBPort_na_" & i, True)(0)
                .PBIOL_deactivated = GBSTM32.Controls.Find("PBPort" & i & "_no", True)(0)
            End With
        Next
        GBSTM32.Visible = Custom.ShowMultiPort(d.CatalogInfo.ProductName)
        GB_ConnectedDevice.Visible = Not GBSTM32.Visible
        cb_COMPort.Text = d.Config.SerialNumber
        tb_Version.Text = d.Config.InterfaceVersion
        tb_DeviceName.Text = d.CatalogInfo.ProductName
        tb_VendorName.Text = d.CatalogInfo.VendorName
        PbDevice.Image = Custom.GetDevicePicture(d.CatalogInfo.ProductName)
        vtbInputs = ParseData(tbInputs.Text, e_DataFormat.hex)
        vtbOutputsR = ParseData(tbOutputsR.Text, e_DataFormat.hex)
        vtbOutputsW = ParseData(tbOutputsW.Text, e_DataFormat.hex)
        vtbDataR = ParseData(tbDataR.Text, e_DataFormat.hex)
        vtbDataW = ParseData(tbDataW.Text, e_DataFormat.hex)
        ShowIOLDevice()
        cmdDeleteDevice.Enabled = tb_IOL_DeviceName.Text <> ""
        IsOpen = True
        Return True
    End Function

    ''' <summary>
    ''' Port 0 in the single-port view; one row per port of the master in the multi-port view.
    ''' </summary>
    Private Sub ShowIOLDevice()
        ' A topology tree reload may have reopened the panel, and this one is then disposed.
        If IsDisposed Then Exit Sub
        Dim n As Integer = 0
        If Not IsNothing(d.IOL_Master_Ports) Then n = d.IOL_Master_Ports.Length
        For i = 0 To cAnzPorts - 1
            With IOLPCtrl(i).Pin4
                .tbd.Parent.Visible = i < n
                If i >= n Then Continue For
                Dim p As clsProject.s_Device.s_IOL_Master_Ports.s_pin = d.IOL_Master_Ports(i).Pin4
                .tbd.Text = p.IOLtext
                .PBIOL.Visible = p.IOLname <> ""
                .PBIOL_sio.Visible = p.IOLname = "" And p.PortType <> clsProject.e_iolink_modes.NC And p.PortType <> clsProject.e_iolink_modes.IOLINK
                .PBIOL_deactivated.Visible = Not .PBIOL.Visible And Not .PBIOL_sio.Visible
            End With
        Next
        Dim se As ClsCatalog.s_Device = Nothing
        If n > 0 AndAlso d.IOL_Master_Ports(0).Pin4.IOLname <> "" Then se = Ctg.GetDeviceFromCatalog(d.IOL_Master_Ports(0).Pin4.IOLname, "IOL")
        PBIOLDevice.Image = Nothing
        If IsNothing(se) Then
            tb_IOL_VendorID.Text = "" : tb_IOL_DeviceID.Text = "" : tb_IOL_VendorName.Text = ""
            tb_IOL_DeviceName.Text = "" : tb_IOL_DeviceText.Text = ""
            Exit Sub
        End If
        tb_IOL_VendorID.Text = se.CatalogInfo.VendorId
        tb_IOL_DeviceID.Text = se.CatalogInfo.DeviceId
        tb_IOL_VendorName.Text = se.CatalogInfo.VendorName
        tb_IOL_DeviceName.Text = se.CatalogInfo.ProductName
        tb_IOL_DeviceText.Text = se.CatalogInfo.ProductText
        Dim icon As String = IO.Path.Combine(Application.StartupPath, "Devices", "IO-Link", se.CatalogInfo.deviceIcon & "")
        If se.CatalogInfo.deviceIcon <> "" AndAlso IO.File.Exists(icon) Then
            PBIOLDevice.ImageLocation = icon
        Else
            PBIOLDevice.Image = My.Resources.NoBitmap
        End If
    End Sub

    Sub close()
        GoOffline()
        IsOpen = False
        Hide()
        Dispose()
    End Sub

    Function GoOnline() As Boolean
        CSInterface = TryCast(Factory.Create(d), ClsTopMasterUSB)
        IsOnline = Not IsNothing(CSInterface)
        If IsOnline Then
            d.Config.InterfaceVersion = CSInterface.GetInterfaceVersion()
            tb_Version.Text = d.Config.InterfaceVersion
            If d.Config.InterfaceVersion = "" Then MsgBox(msg("NoOnline"), MsgBoxStyle.Exclamation) : IsOnline = False
            TimerProcessData.Enabled = IsOnline And TabControl1.SelectedTab Is DevTool_Manual
        End If
        Return IsOnline
    End Function

    Sub GoOffline()
        TimerProcessData.Enabled = False
        If IsOnline AndAlso Not IsNothing(CSInterface) Then CSInterface.GoOffline()
        IsOnline = False
    End Sub

    Sub Checkconfig()
        MC.CheckConfig(Me, d, d, CSInterface)
        ShowIOLDevice()
    End Sub

    Sub LanguageChanged()
        Texts.SetLanguage(Name, Me)
    End Sub

    ''' <summary>
    ''' The four DevTool pages are shown only while developer support is switched on.
    ''' </summary>
    Sub SetDevSupport()
        For Each tp In tabs
            If IsNothing(tp) Then Continue For
            If DevSupport And Not TabControl1.TabPages.Contains(tp) Then TabControl1.TabPages.Add(tp)
            If Not DevSupport Then TabControl1.TabPages.Remove(tp)
        Next
        If DevSupport Then LanguageChanged()
    End Sub

    ''' <summary>
    ''' Delete or Backspace in a port box removes the IO-Link device of that port.
    ''' </summary>
    Sub IOLP_KeyDown1(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode <> Keys.Delete And e.KeyCode <> Keys.Back Then Exit Sub
        DeleteDevice(Val(Microsoft.VisualBasic.Right(CType(sender, Control).Name, 1)))
    End Sub

    Private Sub DeleteDevice(ByVal port As Integer)
        If port >= d.IOL_Master_Ports.Length OrElse d.IOL_Master_Ports(port).Pin4.IOLname = "" Then Exit Sub
        Project.DeleteIOLFromTopology(d, port, True)
        ShowIOLDevice()
    End Sub

    Private Sub IOLP_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles tb_IOL_DeviceName.KeyDown, tbIOLPort0.KeyDown, tbIOLPort1.KeyDown, tbIOLPort2.KeyDown, tbIOLPort3.KeyDown
        Dim ev As New CEventIOLP_KeyDown
        ev.s = sender
        ev.e = e
        ev.Instance = Me
        ev.TryCall()
    End Sub

    Private Sub tb_IOL_DeviceName_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles tb_IOL_DeviceName.KeyPress, tbIOLPort0.KeyPress, tbIOLPort1.KeyPress, tbIOLPort2.KeyPress, tbIOLPort3.KeyPress
        e.Handled = True
    End Sub

    Private Sub cmdCheckConfig_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCheckConfig.Click, CmdCheckConfigSTM.Click
        Checkconfig()
    End Sub

    Private Sub cmdDeleteDevice_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdDeleteDevice.Click
        DeleteDevice(0)
    End Sub

    ''' <summary>
    ''' A catalog IO-Link device may be dropped on the device boxes (port 0) or a port row.
    ''' </summary>
    Private Sub tb_IOL_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles tb_IOL_VendorID.DragEnter, tb_IOL_DeviceID.DragEnter, tb_IOL_VendorName.DragEnter, tb_IOL_DeviceName.DragEnter, tb_IOL_DeviceText.DragEnter, tbIOLPort0.DragEnter, tbIOLPort1.DragEnter, tbIOLPort2.DragEnter, tbIOLPort3.DragEnter
        e.Effect = DragDropEffects.None
        If TCI Or Not e.Data.GetDataPresent(GetType(TreeNode)) Then Exit Sub
        Dim node As TreeNode = e.Data.GetData(GetType(TreeNode))
        If Mid(node.Name, 1, 3) = "IOL" AndAlso Not IsNothing(Ctg.GetDeviceFromCatalog(node.Name, "IOL")) Then e.Effect = DragDropEffects.Copy
    End Sub

    Private Sub tb_IOL_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles tb_IOL_VendorID.DragDrop, tb_IOL_DeviceID.DragDrop, tb_IOL_VendorName.DragDrop, tb_IOL_DeviceName.DragDrop, tb_IOL_DeviceText.DragDrop, tbIOLPort0.DragDrop, tbIOLPort1.DragDrop, tbIOLPort2.DragDrop, tbIOLPort3.DragDrop
        If TCI Or Not e.Data.GetDataPresent(GetType(TreeNode)) Then Exit Sub
        Dim node As TreeNode = e.Data.GetData(GetType(TreeNode))
        Dim port As Integer = 0
        If Mid(CType(sender, Control).Name, 1, 9) = "tbIOLPort" Then port = Val(Microsoft.VisualBasic.Right(CType(sender, Control).Name, 1))
        If port >= d.IOL_Master_Ports.Length Then Exit Sub
        If d.IOL_Master_Ports(port).Pin4.IOLname <> "" Then Project.DeleteIOLFromTopology(d, port, False)
        d.IOL_Master_Ports(port).Pin4.IOLname = node.Name
        Project.InsertIOLToTopology(d, port, True)
        ShowIOLDevice()
    End Sub

    Private Sub tb_IOL_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles tb_IOL_VendorID.TextChanged, tb_IOL_DeviceID.TextChanged, tb_IOL_VendorName.TextChanged, tb_IOL_DeviceName.TextChanged, tb_IOL_DeviceText.TextChanged
        ToolTip.SetToolTip(sender, CType(sender, Control).Text)
        cmdDeleteDevice.Enabled = tb_IOL_DeviceName.Text <> ""
    End Sub

    ''' <summary>
    ''' Lists the serial ports and, where FTDI's D2XX library answers, its USB IO-Link masters.
    ''' </summary>
    Private Sub cmd_Actuate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmd_Actuate.Click
        Dim l As New List(Of s_USBIOLDevice)
        For Each p In IO.Ports.SerialPort.GetPortNames()
            l.Add(New s_USBIOLDevice With {.Name = p, .SerialNumber = p})
        Next
        Dim ft As New clsFTDI_D2XX
        For i = 0 To ft.GetFTDeviceCount() - 1
            Dim desc As String = ft.GetFTDeviceDescription(i), sn As String = ft.GetFTDeviceSerialNumber(i)
            If desc = "USB <-> Serial" Then l.Add(New s_USBIOLDevice With {.Name = desc & " " & sn, .SerialNumber = sn})
        Next
        USBIOLDevices = l.ToArray
        DoNothing = True
        cb_COMPort.Items.Clear()
        For Each u In USBIOLDevices
            cb_COMPort.Items.Add(u.Name)
        Next
        DoNothing = False
    End Sub

    Private Sub cb_COMPort_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cb_COMPort.SelectedIndexChanged
        If DoNothing Or cb_COMPort.SelectedIndex < 0 Then Exit Sub
        USBIOLDevice = cb_COMPort.SelectedIndex
        SetInterface(USBIOLDevices(USBIOLDevice).SerialNumber)
    End Sub

    ''' <summary>
    ''' An interface not in the list (the IP address of a UDP master) is typed into the box.
    ''' </summary>
    Private Sub cb_COMPort_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cb_COMPort.TextChanged
        If DoNothing Or Not IsOpen Or cb_COMPort.SelectedIndex >= 0 Then Exit Sub
        SetInterface(cb_COMPort.Text)
    End Sub

    Private Sub SetInterface(ByVal SerialNumber As String)
        If d.Config.SerialNumber = SerialNumber Then Exit Sub
        d.Config.SerialNumber = SerialNumber
        d.Config.InterfaceVersion = ""
        tb_Version.Text = ""
        Project.WriteToTopology(d, False)
        Factory.Clear()
    End Sub

#Region "Manual test"

    Private Sub TabControl1_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TabControl1.SelectedIndexChanged
        TimerProcessData.Enabled = IsOnline And TabControl1.SelectedTab Is DevTool_Manual
    End Sub

    ''' <summary>
    ''' Runs the queued command, reads the inputs of port 0 and appends the master's messages to
    ''' the trace.
    ''' </summary>
    Private Sub TimerProcessData_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TimerProcessData.Tick
        TimerProcessData.Enabled = False
        If Not IsOnline Then Exit Sub
        Dim c As e_Commands = CommandQueue
        CommandQueue = e_Commands.None
        Select Case c
            Case e_Commands.ReadParameter
                vtbDataR = CSInterface.ReadParameter(0, Val(tbIndexR.Text), Val(tbSubIndexR.Text))
                tbDataR.Text = FormatData(vtbDataR, VarDataFormat)
            Case e_Commands.WriteParameter
                CSInterface.WriteParameter(0, Val(tbIndexW.Text), Val(tbSubIndexW.Text), vtbDataW)
            Case e_Commands.SetProcessOutputs
                CSInterface.IOLM_WriteProcessOutputs(0, vtbOutputsW)
            Case e_Commands.ReadProcessOutputs
                vtbOutputsR = CSInterface.ReadProcessOutputs(0, 4)
                tbOutputsR.Text = FormatData(vtbOutputsR, PDDataFormat)
            Case e_Commands.TraceOn
                CSInterface.IOLM_SetTraceFilter(&HFFFF)
            Case e_Commands.TraceOff
                CSInterface.IOLM_SetTraceFilter(0)
        End Select
        If PortState = e_PortState.IOLink Or PortState = e_PortState.SIOin Then
            Dim b() As Byte = CSInterface.ReadProcessInputs(0, 4)
            If Not IsNothing(b) Then vtbInputs = b : tbInputs.Text = FormatData(vtbInputs, PDDataFormat)
        End If
        Dim m As String = CSInterface.ReadMessages()
        If m <> "" Then tbTrace.AppendText(m)
        TimerProcessData.Enabled = IsOnline And TabControl1.SelectedTab Is DevTool_Manual
    End Sub

    Private Sub cmdRead_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdRead.Click
        CommandQueue = e_Commands.ReadParameter
    End Sub

    Private Sub cmdWrite_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdWrite.Click
        Dim b() As Byte = ParseData(tbDataW.Text, VarDataFormat, True)
        If IsNothing(b) Then Exit Sub
        vtbDataW = b
        CommandQueue = e_Commands.WriteParameter
    End Sub

    Private Sub cmdPDWrite_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdPDWrite.Click
        Dim b() As Byte = ParseData(tbOutputsW.Text, PDDataFormat, True)
        If IsNothing(b) Then Exit Sub
        vtbOutputsW = b
        CommandQueue = e_Commands.SetProcessOutputs
    End Sub

    Private Sub cmdPDRead_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdPDRead.Click
        CommandQueue = e_Commands.ReadProcessOutputs
    End Sub

    Private Sub cmdPortMode_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdReset.Click, cmdConnect.Click, cmdSIOinput.Click, cmdFallBack.Click
        If Not IsOnline Then MsgBox(msg("ButtonOnlyOnline"), MsgBoxStyle.Exclamation) : Exit Sub
        Dim ok As Boolean
        If sender Is cmdReset Then
            ok = CSInterface.IOLM_Reset(0)
            If ok Then PortState = e_PortState.Reset
        ElseIf sender Is cmdConnect Then
            ok = CSInterface.IOLM_Connect(0, Val(tbCycleTime.Text))
            If ok Then PortState = e_PortState.IOLink
        ElseIf sender Is cmdSIOinput Then
            ok = CSInterface.IOLM_SIOInput(0, Val(tbCycleTime.Text))
            If ok Then PortState = e_PortState.SIOin
        Else
            ok = CSInterface.IOLM_FallBack(0)
            If ok Then PortState = e_PortState.SIOin
        End If
        cbOutputsValid.Enabled = PortState = e_PortState.IOLink
    End Sub

    Private Sub cbOutputsValid_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cbOutputsValid.CheckedChanged
        If IsOnline Then CSInterface.IOLM_SetOutputsValid(0, cbOutputsValid.Checked)
    End Sub

    Private Sub RBTrace_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles RBTraceOn.CheckedChanged, RBTraceOff.CheckedChanged
        If Not CType(sender, RadioButton).Checked Then Exit Sub
        CommandQueue = IIf(RBTraceOn.Checked, e_Commands.TraceOn, e_Commands.TraceOff)
    End Sub

    Private Sub RBPDHex_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles RBPDHex.CheckedChanged, RBPDDec.CheckedChanged, RBPDChr.CheckedChanged
        If Not CType(sender, RadioButton).Checked Then Exit Sub
        Dim f As e_DataFormat = IIf(RBPDDec.Checked, e_DataFormat.dec, IIf(RBPDChr.Checked, e_DataFormat.chr, e_DataFormat.hex))
        If f = PDDataFormat Then Exit Sub
        PDDataFormat = f
        tbInputs.Text = FormatData(vtbInputs, PDDataFormat)
        tbOutputsR.Text = FormatData(vtbOutputsR, PDDataFormat)
        tbOutputsW.Text = FormatData(vtbOutputsW, PDDataFormat)
    End Sub

    Private Sub RBhex_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles RBhex.CheckedChanged, RBdec.CheckedChanged, RBchr.CheckedChanged
        If Not CType(sender, RadioButton).Checked Then Exit Sub
        Dim f As e_DataFormat = IIf(RBdec.Checked, e_DataFormat.dec, IIf(RBchr.Checked, e_DataFormat.chr, e_DataFormat.hex))
        If f = VarDataFormat Then Exit Sub
        VarDataFormat = f
        tbDataR.Text = FormatData(vtbDataR, VarDataFormat)
        tbDataW.Text = FormatData(vtbDataW, VarDataFormat)
    End Sub

    ''' <summary>
    ''' Bytes as text: hex and dec separated by blanks, chr one character a byte.
    ''' </summary>
    Private Function FormatData(ByVal b() As Byte, ByVal f As e_DataFormat) As String
        If IsNothing(b) Then Return ""
        If f = e_DataFormat.chr Then Return String.Concat(b.Select(Function(x) Chr(x)))
        Return String.Join(" ", b.Select(Function(x) If(f = e_DataFormat.hex, Hex(x).PadLeft(2, "0"c), CStr(x))))
    End Function

    ''' <summary>
    ''' Text in the given format as bytes; Nothing for an entry that is no byte in that format
    ''' (named in a message when Report is set).
    ''' </summary>
    Private Function ParseData(ByVal s As String, ByVal f As e_DataFormat, Optional ByVal Report As Boolean = False) As Byte()
        If f = e_DataFormat.chr Then
            If s.Any(Function(x) AscW(x) > 255) Then Return Nothing
            Return s.Select(Function(x) CByte(AscW(x))).ToArray
        End If
        Dim l As New List(Of Byte)
        For Each t In s.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim v As Integer
            If Not Integer.TryParse(t, If(f = e_DataFormat.hex, Globalization.NumberStyles.HexNumber, Globalization.NumberStyles.None), Nothing, v) OrElse v > 255 Then
                If Report Then MsgBox(msg("InputErrorOutOfRange") & ": " & t, MsgBoxStyle.Exclamation)
                Return Nothing
            End If
            l.Add(v)
        Next
        Return l.ToArray
    End Function

    Private Sub cmd_Close_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmd_Close.Click
        close()
    End Sub

#End Region

End Class
