Partial Public Class ucDT_USBIOL

    ''' <summary>
    ''' Shows the USB/UDP IO-Link master of the topology node Dev and the IO-Link device on its port 0.
    ''' </summary>
    Function Open(ByRef Dev As clsProject.s_Device) As Boolean
        d = Dev
        For i = 0 To 3
            tabs(i) = TabControl1.TabPages("DevTool_" & Choose(i + 1, "Manual", "Mandatory", "DeviceParameter", "ProcessData"))
        Next
        SetDevSupport()
        LanguageChanged()
        cb_COMPort.Text = d.Config.SerialNumber
        tb_DeviceName.Text = d.CatalogInfo.ProductName
        tb_VendorName.Text = d.CatalogInfo.VendorName
        ShowIOLDevice()
        IsOpen = True
        Return True
    End Function

    Private Sub ShowIOLDevice()
        Dim iol As String = ""
        If Not IsNothing(d.IOL_Master_Ports) AndAlso d.IOL_Master_Ports.Length > 0 Then iol = d.IOL_Master_Ports(0).Pin4.IOLname
        tb_IOL_DeviceName.Text = iol
        tbIOLPort0.Text = iol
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
        If IsOnline Then tb_Version.Text = d.Config.InterfaceVersion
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
    End Sub

    ''' <summary>
    ''' Delete or Backspace in a port box removes the IO-Link device of that port.
    ''' </summary>
    Sub IOLP_KeyDown1(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode <> Keys.Delete And e.KeyCode <> Keys.Back Then Exit Sub
        Dim port As Integer = Val(Microsoft.VisualBasic.Right(CType(sender, Control).Name, 1))
        If d.IOL_Master_Ports(port).Pin4.IOLname = "" Then Exit Sub
        Project.DeleteIOLFromTopology(d, port, True)
        ShowIOLDevice()
    End Sub

End Class
