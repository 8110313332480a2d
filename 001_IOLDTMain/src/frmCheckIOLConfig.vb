''' <summary>
''' Result of a configuration check (clsCheckIOLConfig): per port the device configured in the
''' project and the device found on the master. Take over or Cancel sets Result, which the check
''' polls while the dialog is open (busy). A found device without an IODD in the catalog can be
''' imported from here.
''' </summary>
Public Class frmCheckIOLConfig
    Inherits Form

    Friend WithEvents List As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .HideSelection = False, .MultiSelect = False}
    Friend WithEvents cmdTakeOver As New Button With {.Width = 110}
    Friend WithEvents cmdCancel As New Button With {.Width = 110}
    Friend WithEvents cmdImport As New Button With {.Width = 110, .Enabled = False}
    Private ImportIODD As IOLDT_M.Master_Interface.dlg_ImportIODD
    Public Result As IOLDT_M.Master_Interface.eTakeOver = IOLDT_M.Master_Interface.eTakeOver.busy

    Public Sub New(ByVal IOLM As IOLDT_M.Master_Interface, ByVal RP() As IOLDT_M.Master_Interface.clsIOL_Master_Port, ByVal pImportIODD As IOLDT_M.Master_Interface.dlg_ImportIODD)
        ImportIODD = pImportIODD
        Text = msg("CheckIOLConfigTitle", "Check configuration") & " - " & IOLM.MasterType.GetDeviceName
        Size = New Size(720, 320)
        ShowInTaskbar = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        List.Columns.Add(msg("CheckIOLConfigPort", "Port"), 80)
        List.Columns.Add(msg("CheckIOLConfigConfigured", "Configured device"), 260)
        List.Columns.Add(msg("CheckIOLConfigFound", "Found device"), 340)
        cmdTakeOver.Text = msg("CheckIOLConfigTakeOver", "Take over")
        cmdCancel.Text = msg("Cancel", "Cancel")
        cmdImport.Text = msg("CheckIOLConfigImport", "Import IODD")
        Dim Buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 34, .FlowDirection = FlowDirection.RightToLeft}
        Buttons.Controls.AddRange({cmdCancel, cmdTakeOver, cmdImport})
        Controls.Add(List)
        Controls.Add(Buttons)
        List.BringToFront()

        For r As Integer = 0 To IOLM.GetNbOfPorts - 1
            Dim P As IOLDT_M.Master_Interface.clsIOL_Master_Port = IOLM.IOL_Master_Port_byRow(r)
            Dim F As IOLDT_M.Master_Interface.clsIOL_Master_Port = If(P.id < RP.Length, RP(P.id), Nothing)
            List.Items.Add(New ListViewItem({P.PortName, DeviceText(P), If(IsNothing(F), msg("CheckIOLConfigNotChecked", "not checked"), DeviceText(F))}) With {.Tag = F})
        Next
    End Sub

    ''' <summary>
    ''' The device's name with its identity, or "no device".
    ''' </summary>
    Private Shared Function DeviceText(ByVal P As IOLDT_M.Master_Interface.clsIOL_Master_Port) As String
        If P.ConfiguredVendorID = 0 And IsNothing(P.Device) Then Return msg("CheckIOLConfigNoDevice", "no device")
        Dim Name As String = ""
        If Not IsNothing(P.Device) Then
            If Not IsNothing(P.Device.DeviceType) Then
                Name = P.Device.DeviceType.ProfileBody.DeviceIdentity.DeviceVariantCollection(Math.Max(P.SelectedVariantIndex, 0)).Name
            ElseIf Not IsNothing(P.Device.GenericDevice) Then
                Name = P.Device.GenericDevice.GetGenericName
            End If
        End If
        Return Trim(Name & " (VendorID " & P.ConfiguredVendorID & ", DeviceID " & P.ConfiguredDeviceID &
                    If(P.ConfiguredSerialNumber <> "", ", " & msg("CheckIOLConfigSerial", "serial number") & " " & P.ConfiguredSerialNumber, "") & ")")
    End Function

    ''' <summary>
    ''' A found device the catalog has no IODD for.
    ''' </summary>
    Private Function SelectedWithoutIODD() As IOLDT_M.Master_Interface.clsIOL_Master_Port
        If List.SelectedItems.Count = 0 Then Return Nothing
        Dim F As IOLDT_M.Master_Interface.clsIOL_Master_Port = CType(List.SelectedItems(0).Tag, IOLDT_M.Master_Interface.clsIOL_Master_Port)
        If IsNothing(F) OrElse IsNothing(F.Device) OrElse Not IsNothing(F.Device.DeviceType) Then Return Nothing
        Return F
    End Function

    Private Sub List_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles List.SelectedIndexChanged
        cmdImport.Enabled = Not IsNothing(SelectedWithoutIODD())
    End Sub

    Private Sub cmdImport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdImport.Click
        Dim F As IOLDT_M.Master_Interface.clsIOL_Master_Port = SelectedWithoutIODD()
        If Not IsNothing(F) Then ImportIODD(F.ConfiguredVendorID, F.ConfiguredDeviceID, F.ConfiguredRevisionID)
    End Sub

    Private Sub cmdTakeOver_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdTakeOver.Click
        Result = IOLDT_M.Master_Interface.eTakeOver.takeover
        Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        Close()
    End Sub

    Private Sub frmCheckIOLConfig_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        If Result = IOLDT_M.Master_Interface.eTakeOver.busy Then Result = IOLDT_M.Master_Interface.eTakeOver.cancel
    End Sub
End Class
