Namespace Global.IOLDT_GUI

    ''' <summary>
    ''' Master panel of a master window: the master's ports with their mode and device.
    ''' Double-click on a port with a device opens the device window through the main window's
    ''' delegate. Written only as far as the main window calls it.
    ''' </summary>
    Public Class ucMaster
        Inherits UserControl

        Private WithEvents List As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True}
        Private M As IOLDT_M.Master_Interface
        Private Device_GUI_open As IOLDT_M.Master_Interface.dlg_Device_GUI_open
        Private UserRole As IOLDT_D.Device_Interface.eUserRole

        Public Sub New()
            List.Columns.Add("Port", 120)
            List.Columns.Add("Mode", 120)
            List.Columns.Add("Device", 250)
            Controls.Add(List)
        End Sub

        Public Sub Open(ByVal pM As IOLDT_M.Master_Interface, ByVal MCtg_BL As IOLDT_MC.MasterCatalogBLInterface, ByVal DCtg_BL As IOLDT_DC.DeviceCatalogBLInterface,
                        ByVal pDevice_GUI_open As IOLDT_M.Master_Interface.dlg_Device_GUI_open, ByVal Device_GUI_show As IOLDT_M.Master_Interface.dlg_Device_GUI_show,
                        ByVal Device_GUI_Close As IOLDT_M.Master_Interface.dlg_Device_GUI_Close, ByVal GUI_changed As IOLDT_M.Master_Interface.dlg_GUI_changed,
                        ByVal ImportIODD As IOLDT_M.Master_Interface.dlg_ImportIODD, ByVal FixedConfiguration As Boolean, ByVal pUserRole As IOLDT_D.Device_Interface.eUserRole,
                        ByVal Language As String, ByVal IODDLanguage As String, ByVal Project As IOLDT_P.clsProject)
            M = pM
            Device_GUI_open = pDevice_GUI_open
            UserRole = pUserRole
            reOpen()
        End Sub

        Public Sub reOpen()
            If IsNothing(M) Then Exit Sub
            List.BeginUpdate()
            List.Items.Clear()
            For r As Integer = 0 To M.GetNbOfPorts - 1
                Dim P As IOLDT_M.Master_Interface.clsIOL_Master_Port = M.IOL_Master_Port_byRow(r)
                List.Items.Add(New ListViewItem({P.PortName, P.PortMode.ToString, P.DeviceName})).Tag = P.id
            Next
            List.EndUpdate()
        End Sub

        Private Sub List_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles List.DoubleClick
            If List.SelectedItems.Count = 0 Then Exit Sub
            Dim D As IOLDT_D.Device_Interface = M.IOL_Master_Port(CInt(List.SelectedItems(0).Tag)).Device
            If Not IsNothing(D) Then Device_GUI_open(D, UserRole)
        End Sub
    End Class
End Namespace
