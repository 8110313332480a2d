''' <summary>
''' Panel of a Cube IO-Link master (Profibus head with modules): its "Config" page lists the
''' IO-Link ports of the topology device; Read Config scans them through clsMasterCommon.CheckConfig.
''' </summary>
Public Class ucDT_Cube
    Inherits System.Windows.Forms.UserControl

    Public WithEvents TabControl1 As New TabControl
    Friend LV_Ports As New ListView
    Public d As New clsProject.s_Device
    Public imaster As ClsTopMaster
    Private MC As New clsMasterCommon

    Public Sub New()
        Name = "ucDT_Cube"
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
        ucDT_BNI_PBPN.ShowPorts(Me, d)
        Return True
    End Function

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
        MC.CheckConfig(Me, d, Project.GetSubsystem(d), imaster)
        ucDT_BNI_PBPN.ShowPorts(Me, d)
    End Sub

    Sub LanguageChanged()
        Texts.SetLanguage(Name, Me)
    End Sub

    Private Sub TabControl1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TabControl1.SelectedIndexChanged
        frmMain.vDTCUBE_SelectedTab = TabControl1.SelectedTab.Name
    End Sub
End Class
