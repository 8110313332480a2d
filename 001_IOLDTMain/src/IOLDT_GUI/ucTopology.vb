Namespace Global.IOLDT_GUI

    ''' <summary>
    ''' Topology panel: the project's masters with their ports as a tree. Double-click opens a
    ''' master (14-character ProjectId) or a device (19 characters: master, "_P", port number);
    ''' the context menu adds a master of the master catalog or deletes the selected master or
    ''' device; a device dragged from the catalog onto a port is put there. The changes themselves
    ''' are made by the main window through the delegates handed to InitializeTopology.
    ''' Below the tree, "Scan for masters" lists what the master discovery of the communication
    ''' layers finds; a found master is added to the project with its discovery data, gets a new
    ''' IP address, mask or name, or blinks.
    ''' </summary>
    Public Class ucTopology
        Inherits UserControl

        Public Delegate Sub dlg_ChangeMaster(ByVal VendorID As String, ByVal DeviceID As String, ByVal NodeName As String, ByVal DF As IOLDT_CI.CI_LLI.clsMasterDiscoveryGet, ByVal ctrl As Boolean)
        Public Delegate Sub dlg_ChangeDevice(ByVal CatalogKey As String, ByVal ProjectKey As String, ByVal ctrl As Boolean)
        Public Delegate Sub dlg_Selected(ByVal ProjectId As String)

        ''' <summary>
        ''' Masters added here hang below this nine-character parent id.
        ''' </summary>
        Public Const c_ParentId As String = "SUB_TOPOL"

        Private WithEvents Tree As New TreeView With {.Dock = DockStyle.Fill, .HideSelection = False, .AllowDrop = True}
        Private WithEvents CM As New ContextMenuStrip
        Private Project As IOLDT_P.clsProject
        Private ChangeMaster As dlg_ChangeMaster
        Private ChangeDevice As dlg_ChangeDevice
        Private Selected As dlg_Selected
        Private MCtg_BL As IOLDT_MC.MasterCatalogBLInterface
        Private FixedConfiguration As Boolean

        Private WithEvents Found As New ListView With {.Dock = DockStyle.Bottom, .Visible = False, .View = View.Details, .FullRowSelect = True, .HideSelection = False, .MultiSelect = False}
        Private WithEvents CMF As New ContextMenuStrip
        Private ReadOnly State As New Label With {.Dock = DockStyle.Bottom, .Height = 18, .AutoEllipsis = True, .Visible = False}
        Private LLIs() As IOLDT_CI.CI_LLI = {}

        Public Sub New()
            InitializeScan()
            Controls.Add(Tree)
            ' The tree fills the panel, so the main window's splitter drag hears the mouse through it.
            AddHandler Tree.MouseDown, Sub(s, e) OnMouseDown(e)
            AddHandler Tree.MouseMove, Sub(s, e) OnMouseMove(e)
            AddHandler Tree.MouseUp, Sub(s, e) OnMouseUp(e)
            AddHandler Tree.MouseHover, Sub(s, e) OnMouseHover(e)
            AddHandler Tree.MouseLeave, Sub(s, e) OnMouseLeave(e)
            Tree.ContextMenuStrip = CM
            ' Mono places the menu by the size it has before Opening fills it: the press of the right button fills it already.
            AddHandler Tree.MouseDown, Sub(s, e) If e.Button = MouseButtons.Right Then CM_Opening(CM, New System.ComponentModel.CancelEventArgs)
        End Sub

        Public Sub InitializeTopology(ByVal pProject As IOLDT_P.clsProject, ByVal pChangeMaster As dlg_ChangeMaster, ByVal pChangeDevice As dlg_ChangeDevice, ByVal pSelected As dlg_Selected,
                                      ByVal LLI_UDP As IOLDT_CI.CI_LLI, ByVal LLI_USB As IOLDT_CI.CI_LLI, ByVal LLI_Other As IOLDT_CI.CI_LLI,
                                      ByVal pMCtg_BL As IOLDT_MC.MasterCatalogBLInterface, ByVal DCtg_BL As IOLDT_DC.DeviceCatalogBLInterface, ByVal pFixedConfiguration As Boolean)
            Project = pProject
            ChangeMaster = pChangeMaster
            ChangeDevice = pChangeDevice
            Selected = pSelected
            MCtg_BL = pMCtg_BL
            FixedConfiguration = pFixedConfiguration
            LLIs = {LLI_UDP, LLI_USB, LLI_Other}.Where(Function(L) Not IsNothing(L)).ToArray
            Tree.BringToFront()
        End Sub

        Public Sub ShowTopology()
            If IsNothing(Project) Then Exit Sub
            Dim SelectedId As String = If(IsNothing(Tree.SelectedNode), "", Tree.SelectedNode.Name)
            Tree.BeginUpdate()
            Tree.Nodes.Clear()
            For i As Integer = 0 To Project.GetNbOfMasters - 1
                Dim Key As String = Project.GetMasterKey(i)
                Dim M As IOLDT_M.Master_Interface = Project.GetMaster(Key)
                Dim MN As TreeNode = Tree.Nodes.Add(Key, "( " & Val(Mid(Key, 12)) & " ) " & M.MasterType.GetDeviceName & " " & M.MasterInstanceData.IPAddress)
                For r As Integer = 0 To M.GetNbOfPorts - 1
                    Dim P As IOLDT_M.Master_Interface.clsIOL_Master_Port = M.IOL_Master_Port_byRow(r)
                    MN.Nodes.Add(Key & "_P" & Strings.Right("000" & P.id, 3), P.PortName & " " & P.DeviceName)
                Next
            Next
            Tree.ExpandAll()
            Tree.EndUpdate()
            SelectionChanged(SelectedId)
        End Sub

        Public Sub SelectionChanged(ByVal Id As String)
            Dim N() As TreeNode = Tree.Nodes.Find(Id, True)
            If N.Length > 0 Then Tree.SelectedNode = N(0)
        End Sub

        Private Sub Tree_NodeMouseDoubleClick(ByVal sender As Object, ByVal e As TreeNodeMouseClickEventArgs) Handles Tree.NodeMouseDoubleClick
            Selected(e.Node.Name)
        End Sub

        Private Sub CM_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles CM.Opening
            CM.Items.Clear()
            If IsNothing(Project) Then e.Cancel = True : Exit Sub
            CM.Items.Add(msg("TopologyScan", "Scan for masters"), Nothing, Sub() Scan())
            If Not FixedConfiguration AndAlso Not IsNothing(MCtg_BL.MasterTypes) Then
                Dim Add As New ToolStripMenuItem(msg("TopologyAddMaster", "Add master"))
                For Each MT As IOLDT_MC.clsMasterType In MCtg_BL.MasterTypes
                    ' A comm-server master comes with its server's data, from a tool call or a project file.
                    If MT.FieldbusInterface.MasterToolCommunication.type = IOLDT_MC.clsMasterType.eMasterToolCommunicationType.CS Or MT.FieldbusInterface.type = IOLDT_C.modCommNetProfile.eFBCommNetProfile.CommNetProfileCCLINK Then Continue For
                    Add.DropDownItems.Add(MT.GetDeviceName, Nothing, Sub() ChangeMaster(MT.DeviceIdentity.vendorId, MT.DeviceIdentity.deviceId, c_ParentId, Nothing, False))
                Next
                CM.Items.Add(Add)
            End If
            Dim N As TreeNode = Tree.SelectedNode
            If Not IsNothing(N) Then
                If N.Name.Length = 14 And Not FixedConfiguration Then CM.Items.Add(msg("TopologyDeleteMaster", "Delete master"), Nothing, Sub() ChangeMaster("", "", N.Name, Nothing, False))
                If N.Name.Length = 19 Then CM.Items.Add(msg("TopologyDeleteDevice", "Delete device"), Nothing, Sub() ChangeDevice("", N.Name, False))
            End If
            e.Cancel = CM.Items.Count = 0
        End Sub

        Private Sub Tree_DragOver(ByVal sender As Object, ByVal e As DragEventArgs) Handles Tree.DragOver
            Dim N As TreeNode = Tree.GetNodeAt(Tree.PointToClient(New Point(e.X, e.Y)))
            e.Effect = If(e.Data.GetDataPresent(GetType(String)) AndAlso Not IsNothing(N) AndAlso N.Name.Length = 19, DragDropEffects.Copy, DragDropEffects.None)
        End Sub

        Private Sub Tree_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles Tree.DragDrop
            Dim N As TreeNode = Tree.GetNodeAt(Tree.PointToClient(New Point(e.X, e.Y)))
            Dim Key As String = CStr(e.Data.GetData(GetType(String)))
            If Not IsNothing(N) AndAlso N.Name.Length = 19 AndAlso Strings.Left(Key, 2) = "D_" Then ChangeDevice(Key, N.Name, False)
        End Sub

        Private Sub InitializeScan()
            Found.Columns.Add(msg("TopologyFoundName", "Name"), 100)
            Found.Columns.Add(msg("TopologyFoundIP", "IP address"), 90)
            Found.Columns.Add(msg("TopologyFoundMask", "Mask"), 90)
            Found.Columns.Add(msg("TopologyFoundMAC", "MAC address"), 110)
            Found.Columns.Add(msg("TopologyFoundFirmware", "Firmware"), 60)
            Found.Columns.Add(msg("TopologyFoundMaster", "Master"), 150)
            Found.ContextMenuStrip = CMF
            CMF.Items.Add(msg("TopologyScan", "Scan for masters"), Nothing, Sub() Scan()).Name = "Scan"
            CMF.Items.Add(msg("TopologyAddFound", "Add to project"), Nothing, Sub() AddFound()).Name = "Add"
            CMF.Items.Add(msg("TopologySetAddress", "Set IP address and name ..."), Nothing, Sub() SetAddress()).Name = "SetAddress"
            CMF.Items.Add(msg("TopologyBlink", "Blink"), Nothing, Sub() Blink()).Name = "Blink"
            Controls.Add(Found)
            Controls.Add(State)
        End Sub

        ''' <summary>
        ''' Each communication layer scans on its own list, off the panel's thread (the serial one
        ''' waits for each port's answer); UDP sends its discovery to the address the settings hold.
        ''' </summary>
        Private Sub Scan()
            Found.Items.Clear()
            Found.Visible = True
            State.Visible = True
            State.Text = msg("TopologyScanning", "Scanning for masters ...")
            For Each L As IOLDT_CI.CI_LLI In LLIs
                Threading.Tasks.Task.Run(Sub()
                                             Try
                                                 L.LLI_MasterDiscoveryGetReq(IOLDT_Main.modMain.Ini.ScanAddress, New IOLDT_CI.CI_LLI.clsMasterDiscoveryList, Sub(F) ScanCon(L, F))
                                             Catch ex As Exception
                                                 WriteLog("Master scan: " & ex.Message, eWriteLog.withTimestamp)
                                             End Try
                                         End Sub)
            Next
        End Sub

        ''' <summary>
        ''' The found masters, once shown, take half of the panel.
        ''' </summary>
        Private Sub ucTopology_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize
            Found.Height = Math.Max(40, (Height - State.Height) \ 2)
        End Sub

        Private Sub ScanCon(ByVal L As IOLDT_CI.CI_LLI, ByVal F As IOLDT_CI.CI_LLI.clsMasterDiscoveryList)
            If InvokeRequired Then
                BeginInvoke(Sub() ScanCon(L, F))
                Exit Sub
            End If
            For Each DF As IOLDT_CI.CI_LLI.clsMasterDiscoveryGet In F.MasterDiscoveryGet
                Dim MT As IOLDT_MC.clsMasterType = MCtg_BL.GetMasterType(DF.VendorID, DF.DeviceID)
                Dim Name As String = Split(DF.NameOfStation, Chr(0))(0)
                Found.Items.Add(New ListViewItem({If(Name = "", DF.ProductName, Name), DF.IPAddress, DF.SubnetMask, DF.MACAddress, DF.Version,
                                                  If(IsNothing(MT), DF.VendorID & " / " & DF.DeviceID, MT.GetDeviceName)}) With {.Tag = New Object() {DF, L}})
            Next
            State.Text = msg("TopologyMastersFound", "Masters found:") & " " & Found.Items.Count
        End Sub

        Private Sub CMF_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles CMF.Opening
            Dim Sel As Boolean = Found.SelectedItems.Count > 0
            CMF.Items("Add").Enabled = Sel And Not FixedConfiguration
            ' Address and blink where the master's description doesn't say its type lacks them.
            Dim DF As IOLDT_CI.CI_LLI.clsMasterDiscoveryGet = SelectedFound(Nothing)
            Dim MT As IOLDT_MC.clsMasterType = If(Sel, MCtg_BL.GetMasterType(DF.VendorID, DF.DeviceID), Nothing)
            CMF.Items("SetAddress").Enabled = Sel AndAlso (IsNothing(MT) OrElse Not MT.FieldbusInterface.MasterToolCommunication.IPSettingsNotSupported)
            CMF.Items("Blink").Enabled = Sel AndAlso (IsNothing(MT) OrElse Not MT.FieldbusInterface.MasterToolCommunication.blinkNotSupported)
        End Sub

        Private Function SelectedFound(ByRef L As IOLDT_CI.CI_LLI) As IOLDT_CI.CI_LLI.clsMasterDiscoveryGet
            If Found.SelectedItems.Count = 0 Then Return Nothing
            Dim T() As Object = CType(Found.SelectedItems(0).Tag, Object())
            L = CType(T(1), IOLDT_CI.CI_LLI)
            Return CType(T(0), IOLDT_CI.CI_LLI.clsMasterDiscoveryGet)
        End Function

        ''' <summary>
        ''' The main window adds the master with the discovery data, so its address is kept in the
        ''' project. A master the catalog doesn't describe can't be added.
        ''' </summary>
        Private Sub AddFound()
            Dim DF As IOLDT_CI.CI_LLI.clsMasterDiscoveryGet = SelectedFound(Nothing)
            If IsNothing(DF) Or FixedConfiguration Then Exit Sub
            If IsNothing(MCtg_BL.GetMasterType(DF.VendorID, DF.DeviceID)) Then
                MsgBox(msg("TopologyMasterNotInCatalog", "The master is not in the master catalog:") & " VendorID " & DF.VendorID & ", DeviceID " & DF.DeviceID, MsgBoxStyle.Exclamation, cTitel)
                Exit Sub
            End If
            ChangeMaster(DF.VendorID, DF.DeviceID, c_ParentId, DF, False)
        End Sub

        Private Sub SetAddress()
            Dim L As IOLDT_CI.CI_LLI = Nothing
            Dim DF As IOLDT_CI.CI_LLI.clsMasterDiscoveryGet = SelectedFound(L)
            If IsNothing(DF) Then Exit Sub
            Dim Name As String = Split(DF.NameOfStation, Chr(0))(0)
            Using D As New frmMasterAddress(DF.IPAddress, DF.SubnetMask, Name)
                If D.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
                Dim DS As New IOLDT_CI.CI_LLI.clsMasterDiscoverySet With {.MACAddress = DF.MACAddress, .IPAddress = D.IP.Text, .NetworkMask = D.Mask.Text,
                    .WriteNetworkName = D.StationName.Text <> Name, .NetworkName = D.StationName.Text}
                Try
                    L.LLI_MasterDiscoverySetReq(DF.IPAddress, DS, AddressOf SetCon)
                Catch ex As Exception
                    MsgBox(msg("TopologyWrongAddress", "The IP address or the mask is not valid.") & vbNewLine & ex.Message, MsgBoxStyle.Exclamation, cTitel)
                End Try
            End Using
        End Sub

        Private Sub SetCon(ByVal CommRef As String, ByRef err As IOLDT_CI.CI.eError)
            ShowConfirmation(msg("TopologyAddressSet", "IP address and name set:"), CommRef, err)
        End Sub

        Private Sub Blink()
            Dim L As IOLDT_CI.CI_LLI = Nothing
            Dim DF As IOLDT_CI.CI_LLI.clsMasterDiscoveryGet = SelectedFound(L)
            If Not IsNothing(DF) Then L.LLI_MasterDiscoveryBlinkReq(DF.IPAddress, AddressOf BlinkCon)
        End Sub

        Private Sub BlinkCon(ByVal CommRef As String, ByRef err As IOLDT_CI.CI.eError)
            ShowConfirmation(msg("TopologyBlinking", "Master blinks:"), CommRef, err)
        End Sub

        Private Sub ShowConfirmation(ByVal Text As String, ByVal CommRef As String, ByVal err As IOLDT_CI.CI.eError)
            If InvokeRequired Then
                BeginInvoke(Sub() ShowConfirmation(Text, CommRef, err))
                Exit Sub
            End If
            State.Text = Text & " " & CommRef & If(err = IOLDT_CI.CI.eError.OK, "", " (" & err.ToString & ")")
        End Sub

        ''' <summary>
        ''' Asks for a found master's new IP address, mask and name.
        ''' </summary>
        Private Class frmMasterAddress
            Inherits Form
            Public ReadOnly IP As New TextBox With {.Location = New Point(120, 12), .Width = 160}
            Public ReadOnly Mask As New TextBox With {.Location = New Point(120, 40), .Width = 160}
            Public ReadOnly StationName As New TextBox With {.Location = New Point(120, 68), .Width = 160}

            Public Sub New(ByVal pIP As String, ByVal pMask As String, ByVal pName As String)
                Text = msg("TopologySetAddressTitle", "Set IP address and name")
                FormBorderStyle = FormBorderStyle.FixedDialog
                ClientSize = New Size(300, 136)
                MinimizeBox = False : MaximizeBox = False : ShowInTaskbar = False
                StartPosition = FormStartPosition.CenterParent
                IP.Text = pIP : Mask.Text = pMask : StationName.Text = pName
                Dim OK As New Button With {.Text = msg("OK", "OK"), .Location = New Point(120, 100), .DialogResult = DialogResult.OK}
                Dim Cancel As New Button With {.Text = msg("Cancel", "Cancel"), .Location = New Point(205, 100), .DialogResult = DialogResult.Cancel}
                Controls.AddRange({New Label With {.Text = msg("TopologyFoundIP", "IP address"), .Location = New Point(12, 15), .AutoSize = True}, IP,
                                   New Label With {.Text = msg("TopologyFoundMask", "Mask"), .Location = New Point(12, 43), .AutoSize = True}, Mask,
                                   New Label With {.Text = msg("TopologyFoundName", "Name"), .Location = New Point(12, 71), .AutoSize = True}, StationName, OK, Cancel})
                AcceptButton = OK : CancelButton = Cancel
            End Sub
        End Class
    End Class
End Namespace
