Imports IOLDT_C.modCommon

Namespace Global.IOLDT_GUI

    ''' <summary>
    ''' Topology panel: the project's masters with their ports as a tree. Double-click opens a
    ''' master (14-character ProjectId) or a device (19 characters: master, "_P", port number);
    ''' the context menu adds a master of the master catalog or deletes the selected master or
    ''' device; a device dragged from the catalog onto a port is put there. The changes themselves
    ''' are made by the main window through the delegates handed to InitializeTopology.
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

        Public Sub New()
            Controls.Add(Tree)
            ' The tree fills the panel, so the main window's splitter drag hears the mouse through it.
            AddHandler Tree.MouseDown, Sub(s, e) OnMouseDown(e)
            AddHandler Tree.MouseMove, Sub(s, e) OnMouseMove(e)
            AddHandler Tree.MouseUp, Sub(s, e) OnMouseUp(e)
            AddHandler Tree.MouseHover, Sub(s, e) OnMouseHover(e)
            AddHandler Tree.MouseLeave, Sub(s, e) OnMouseLeave(e)
            Tree.ContextMenuStrip = CM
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
        End Sub

        Public Sub ShowTopology()
            If IsNothing(Project) Then Exit Sub
            Dim SelectedId As String = If(IsNothing(Tree.SelectedNode), "", Tree.SelectedNode.Name)
            Tree.BeginUpdate()
            Tree.Nodes.Clear()
            For i As Integer = 0 To Project.GetNbOfMasters - 1
                Dim Key As String = Project.GetMasterKey(i)
                Dim M As IOLDT_M.Master_Interface = Project.GetMaster(Key)
                Dim MN As TreeNode = Tree.Nodes.Add(Key, "( " & Val(Mid(Key, 12)) & " ) " & M.MasterType.GetDeviceName)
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
            If Not FixedConfiguration AndAlso Not IsNothing(MCtg_BL.MasterTypes) Then
                Dim Add As New ToolStripMenuItem(msg("TopologyAddMaster", "Add master"))
                For Each MT As IOLDT_MC.clsMasterType In MCtg_BL.MasterTypes
                    Dim T As IOLDT_MC.clsMasterType = MT
                    Add.DropDownItems.Add(MT.GetDeviceName, Nothing, Sub() ChangeMaster(T.DeviceIdentity.vendorId, T.DeviceIdentity.deviceId, c_ParentId, Nothing, False))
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
    End Class
End Namespace
