''' <summary>
''' Panel of a Profibus/Profinet IO-Link master (BNI): its "Config" page lists the IO-Link ports of
''' the topology device; Read Config scans them from port 4 on through clsMasterCommon.CheckConfig.
''' </summary>
Public Class ucDT_BNI_PBPN
    Inherits System.Windows.Forms.UserControl

    Public WithEvents TabControl1 As New TabControl
    Friend LV_Ports As New ListView
    Public d As New clsProject.s_Device
    Public imaster As ClsTopMaster
    Private MC As New clsMasterCommon

    Public Sub New()
        Name = "ucDT_BNI_PBPN"
        TabControl1.Dock = DockStyle.Fill
        TabControl1.TabPages.Add("Config", "Config")
        LV_Ports.Dock = DockStyle.Fill
        LV_Ports.View = View.Details
        LV_Ports.Columns.Add("Port", 60)
        LV_Ports.Columns.Add("IO-Link", 250)
        LV_Ports.Columns.Add("Mode", 120)
        TabControl1.TabPages("Config").Controls.Add(LV_Ports)
        Controls.Add(TabControl1)
    End Sub

    Function Open(ByRef Dev As clsProject.s_Device) As Boolean
        d = Dev
        LanguageChanged()
        ShowPorts(Me, d)
        Return True
    End Function

    ''' <summary>Fills the port list of a BNI or Cube panel from its topology device.</summary>
    Friend Shared Sub ShowPorts(ByVal uc As ucDT_BNI_PBPN, ByVal d As clsProject.s_Device)
        Dim lv As ListView = uc.LV_Ports
        lv.Items.Clear()
        If IsNothing(d.IOL_Master_Ports) Then Exit Sub
        For i = 0 To d.IOL_Master_Ports.Length - 1
            If IsNothing(d.IOL_Master_Ports(i)) Then Continue For
            lv.Items.Add(New ListViewItem(New String() {CStr(i), d.IOL_Master_Ports(i).Pin4.IOLname, d.IOL_Master_Ports(i).Pin4.PortType.ToString}))
        Next
    End Sub

    Public Sub cmd_close_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        GoOffline()
        Hide()
        Dispose()
    End Sub

    Function GoOnline() As Boolean
        imaster = Factory.Create(d)
        Return Not IsNothing(imaster)
    End Function

    Sub GoOffline()
        If Not IsNothing(imaster) Then imaster.GoOffline()
        imaster = Nothing
    End Sub

    Sub CheckConfig()
        ' A head without IO-Link ports of its own (a Cube head) is left as it is.
        If IsNothing(d.IOL_Master_Ports) Then Exit Sub
        MC.CheckConfig(Me, d, Project.GetSubsystem(d), imaster)
        ShowPorts(Me, d)
    End Sub

    Sub LanguageChanged()
        Texts.SetLanguage(Name, Me)
    End Sub

    Protected Overridable Sub TabControl1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TabControl1.SelectedIndexChanged
        frmMain.vDT_PBPN_SelectedTab = TabControl1.SelectedTab.Name
    End Sub
End Class
