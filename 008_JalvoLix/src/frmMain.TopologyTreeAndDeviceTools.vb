' Hosts the topology tree and the device-tool panels of the main form. A PC node dragged from
' another tree onto the topology's empty area becomes a new CPU device: it is filled from the
' catalog, given IO-Link master ports and inserted into the project. Dropping onto an existing
' node only leads to messages. When a device is chosen, Öffne_DeviceTool asks GetDeviceTool for a
' key, then calls CloseAllTools so that only one tool control fills SplitContainer2.Panel1. The
' form fields DTP, DTCUBE, DTIO, DT_USBIOL, DP_Gateway and ProjectProperties hold those controls
' and are cleared to Nothing when closed.
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Handles a drop on the topology tree. The result depends on the node under the cursor: empty
    ''' space creates a CPU from a "PC" catalog node, a node target only shows a message, and
    ''' nothing happens while TCI is True.
    ''' </summary>
    Private Sub TreeViewTopologie_DragDrop1(ByVal sender As Object, e As System.Windows.Forms.DragEventArgs)
        Dim DroppedNode As TreeNode
        Dim device As clsProject.s_Device
        Dim ContainerPoint As Point
        Dim ContainerNode As TreeNode
        Dim mynewDevice As ClsCatalog.s_Device
        Dim index As clsProject.s_Device
        Dim newDevID As String

        ' Reads the dragged node before the TCI check; it stays Nothing if the payload holds no
        ' TreeNode.
        DroppedNode = e.Data.GetData(GetType(System.Windows.Forms.TreeNode))

        If TCI = True Then
            Exit Sub
        End If



        ' Only TreeNode payloads are processed; any other data leaves the handler with no effect
        ' and the project not marked as edited.
        If e.Data.GetDataPresent(GetType(TreeNode).FullName, False) = True Then
            Project.FlagEdited = True

            Dim t As TreeView = sender
            Dim p As Point = New Point(e.X, e.Y)
            ' e.X and e.Y are screen coordinates, so they are converted to the tree's client area
            ' before the hit test.
            ContainerPoint = t.PointToClient(p)
            ContainerNode = DirectCast(sender, TreeView).GetNodeAt(ContainerPoint)

            ' Nothing under the cursor means the drop landed on empty tree space, the only place a
            ' new root device is created.
            If IsNothing(ContainerNode) Then
                ' The test is case-insensitive on the first two characters, so "pc_..." is also
                ' accepted here, although DragEnter and DragOver only allow an exact "PC_" prefix.
                If UCase(Mid(DroppedNode.Name, 1, 2)) = "PC" Then

                    'create new PC device
                    device = New clsProject.s_Device
                    ' The name joins the catalog node name to the next free number, e.g. dropping
                    ' "PC_USB_IOL" when the highest existing suffix is 2 gives "CPU_PC_USB_IOL#3".
                    Dim newName As String = "CPU_" & DroppedNode.Name & "#" & GetMax1(TreeViewTopologie.Nodes)
                    mynewDevice = New ClsCatalog.s_Device
                    ' The catalog entry is looked up by the dropped node's name in the "PC" group,
                    ' and its catalog fields are copied one by one into the new device.
                    mynewDevice = Ctg.GetDeviceFromCatalog(DroppedNode.Name, "PC")

                    ' Path.CPU and Path.Name both get the generated name, so the device is its own
                    ' CPU in the topology path.
                    device.Path.CPU = newName
                    device.Path.Name = newName
                    device.CatalogInfo.Bitmap = mynewDevice.CatalogInfo.Bitmap
                    device.CatalogInfo.DateOfGSD = mynewDevice.CatalogInfo.DateOfGSD
                    device.CatalogInfo.DeviceFamily = mynewDevice.CatalogInfo.DeviceFamily
                    device.CatalogInfo.deviceIcon = mynewDevice.CatalogInfo.deviceIcon
                    device.CatalogInfo.DeviceId = mynewDevice.CatalogInfo.DeviceId
                    device.CatalogInfo.deviceSymbol = mynewDevice.CatalogInfo.deviceSymbol
                    device.CatalogInfo.GSD = mynewDevice.CatalogInfo.GSD
                    device.CatalogInfo.Icon_nsel = mynewDevice.CatalogInfo.Icon_nsel
                    device.CatalogInfo.Icon_sel = mynewDevice.CatalogInfo.Icon_sel
                    device.CatalogInfo.IODD_Files = mynewDevice.CatalogInfo.IODD_Files
                    device.CatalogInfo.ModulIdMask = mynewDevice.CatalogInfo.ModulIdMask
                    device.CatalogInfo.ProductId = mynewDevice.CatalogInfo.ProductId
                    device.CatalogInfo.ProductName = mynewDevice.CatalogInfo.ProductName
                    device.CatalogInfo.ProductText = mynewDevice.CatalogInfo.ProductText
                    device.CatalogInfo.SupportsDP = mynewDevice.CatalogInfo.SupportsDP
                    device.CatalogInfo.SupportsIOL = mynewDevice.CatalogInfo.SupportsIOL
                    device.CatalogInfo.SupportsLBS = mynewDevice.CatalogInfo.SupportsLBS
                    device.CatalogInfo.SupportsPN = mynewDevice.CatalogInfo.SupportsPN
                    device.CatalogInfo.VendorId = mynewDevice.CatalogInfo.VendorId
                    device.CatalogInfo.VendorLogo = mynewDevice.CatalogInfo.VendorLogo
                    device.CatalogInfo.VendorName = mynewDevice.CatalogInfo.VendorName
                    device.CatalogInfo.VendorText = mynewDevice.CatalogInfo.VendorText

                    'define ports
                    ReDim device.IOL_Master_Ports(device.CatalogInfo.SupportsIOL - 1)
                    ' The port array was sized from SupportsIOL, e.g. 4 gives ports 0 to 3, and 0
                    ' gives an empty array so this loop never runs. Each port gets Pin2 as NC and
                    ' Pin4 as IO-Link with 32 input and 32 output data.
                    For i As Integer = 0 To device.IOL_Master_Ports.Length - 1
                        device.IOL_Master_Ports(i) = New clsProject.s_Device.s_IOL_Master_Ports
                        device.IOL_Master_Ports(i).Pin2.PortType = clsProject.e_iolink_modes.NC
                        device.IOL_Master_Ports(i).Pin4.PortType = clsProject.e_iolink_modes.IOLINK
                        device.IOL_Master_Ports(i).Pin4.NbOfInputData = 32
                        device.IOL_Master_Ports(i).Pin4.NbOfOutputData = 32
                    Next

                    ' The finished device is handed to the project, and Factory is cleared after
                    ' insertion.
                    Project.InsertToTopology(device, True)
                    Factory.Clear()

                    ' Makes sure the tree has a selection after the first device is added, by
                    ' falling back to the first root node.
                    If IsNothing(TreeViewTopologie.SelectedNode) Then
                        TreeViewTopologie.SelectedNode = TreeViewTopologie.Nodes(0)
                    End If

                Else
                    MsgBox(msg("OnlyPC"), MsgBoxStyle.Exclamation)
                End If

            Else
                'Target node found. -> Connect Device 

                If ContainerNode.TreeView Is DroppedNode.TreeView Then
                    ' A node dragged inside the topology tree itself is ignored; only nodes from
                    ' another tree reach the rules below.
                    Exit Sub

                End If

                ' The rules go by the first two letters of the target node: "CP" is a CPU created
                ' by the empty-area drop, while "DP" and "PN" targets always refuse a new child.
                Select Case UCase(Mid(ContainerNode.Name, 1, 2))
                    Case "CP"
                        ' Fetches the project device behind the target node so that its catalog
                        ' limits can be compared with the devices already connected.
                        index = Project.GetDevice(ContainerNode.Name)
                        newDevID = UCase(Mid(DroppedNode.Name, 1, 2))
                        Select Case newDevID
                            ' For DP and PN, the catalog's SupportsDP or SupportsPN count is
                            ' compared with Project.GetNbConnected for that bus; both outcomes
                            ' only show a message.
                            Case "DP"
                                'check if PC allows more devices
                                If (index.CatalogInfo.SupportsDP >= Project.GetNbConnected(ContainerNode.Name, "DP")) Then
                                    MsgBox("Error: Would be ok, but is not implemented yet", MsgBoxStyle.Exclamation)
                                Else
                                    MsgBox(msg("DeviceNotAllowed"), MsgBoxStyle.Exclamation)
                                End If
                            Case "PN"
                                'check if PC allows more devices
                                If (index.CatalogInfo.SupportsPN >= Project.GetNbConnected(ContainerNode.Name, "PN")) Then
                                    MsgBox("Error: Would be ok, but is not implemented yet", MsgBoxStyle.Exclamation)
                                Else
                                    MsgBox(msg("DeviceNotAllowed"), MsgBoxStyle.Exclamation)
                                End If

                            Case "IO"

                                Dim t1 As String
                                ' Takes the name part before "#"; names made by the empty-area
                                ' drop always contain "#", so this gives "CPU_" plus the catalog
                                ' node name.
                                t1 = Mid(index.Path.Name, 1, InStr(index.Path.Name, "#") - 1)
                                If t1 = "CPU_PC_USB_IOL" Then
                                    MsgBox(msg("UseDeviceToolConfig"), MsgBoxStyle.Exclamation)
                                Else
                                    MsgBox(msg("DeviceNotAllowed"), MsgBoxStyle.Exclamation)
                                End If

                            Case "PC"
                                'not allowed
                                MsgBox(msg("DeviceNotAllowed"), MsgBoxStyle.Exclamation)

                        End Select
                    ' Profibus and Profinet device nodes cannot take a dropped device as a child.
                    Case "DP", "PN"
                        'not allowed for devices
                        MsgBox(msg("DeviceNotAllowed"), MsgBoxStyle.Exclamation)
                End Select

                Exit Sub


            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns one more than the largest number found after "#" in the node names; an empty
    ''' collection returns 1.
    ''' </summary>
    Private Function GetMax1(ByRef Nodes As TreeNodeCollection) As Integer

        Dim e As Integer = 1
        Dim max As Integer = 0
        For Each e1 As TreeNode In Nodes

            ' Val reads up to five characters after "#", e.g. "CPU_PC_X#12" gives 12. A name
            ' without "#" is read from its start and usually counts as 0 because Val stops at the
            ' first non-digit.
            e = (Val(Mid(e1.Name, InStr(e1.Name, "#") + 1, 5)))
            If e > max Then
                max = e
            End If

        Next
        ' With suffixes 3 and 7 present the result is 8; gaps are not reused.
        max = max + 1

        Return max
    End Function
    ''' <summary>
    ''' Decides on entry whether the drag is accepted at all: only TreeNodes whose name starts with
    ''' "PC_" show the copy cursor.
    ''' </summary>
    Private Sub TreeViewTopologie_DragEnter(ByVal sender As Object, e As System.Windows.Forms.DragEventArgs) Handles TreeViewTopologie.DragEnter

        Dim DroppedNode As TreeNode

        If TCI = True Then
            Exit Sub
        End If

        If e.Data.GetDataPresent(GetType(System.Windows.Forms.TreeNode)) Then
            DroppedNode = e.Data.GetData(GetType(System.Windows.Forms.TreeNode))

            ' The prefix check is case-sensitive, unlike the two-letter check in the drop handler.
            If Mid(DroppedNode.Name, 1, 3) = "PC_" Then
                e.Effect = DragDropEffects.Copy
            Else
                e.Effect = DragDropEffects.None
            End If

        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Runs repeatedly while the cursor moves, so the copy effect is granted only over empty space
    ''' and cleared over any node.
    ''' </summary>
    Private Sub TreeViewTopologie_DragOver(ByVal sender As Object, e As System.Windows.Forms.DragEventArgs) Handles TreeViewTopologie.DragOver

        Dim DroppedNode As TreeNode

        If TCI = True Then
            Exit Sub
        End If

        If e.Data.GetDataPresent(GetType(System.Windows.Forms.TreeNode)) Then
            DroppedNode = e.Data.GetData(GetType(System.Windows.Forms.TreeNode))
            If Mid(DroppedNode.Name, 1, 3) = "PC_" Then


                ' If the payload is not found under the TreeNode full type name, the effect is
                ' left as it was set by DragEnter or the previous DragOver.
                If e.Data.GetDataPresent(GetType(TreeNode).FullName, False) = True Then


                    'translate point  to device coordinates
                    Dim t As TreeView = sender
                    Dim p As Point = New Point(e.X, e.Y)
                    Dim ContainerPoint As Point = t.PointToClient(p)

                    'get Node 
                    Dim ContainerNode As TreeNode
                    ' Same coordinate conversion and hit test as in the drop handler, so both
                    ' agree on what counts as empty space.
                    ContainerNode = DirectCast(sender, TreeView).GetNodeAt(ContainerPoint)


                    'drop is only allowed on the empty area of the tree
                    If IsNothing(ContainerNode) Then
                        e.Effect = DragDropEffects.Copy
                        Exit Sub
                    Else
                        e.Effect = DragDropEffects.None
                    End If


                End If
            Else
                e.Effect = DragDropEffects.None
            End If
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Selection handling is delegated: sender and event arguments are packed into a
    ''' CEventTreeViewTopologie_AfterSelect object, and its TryCall does the work.
    ''' </summary>
    Private Sub TreeViewTopologie_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeViewTopologie.AfterSelect

        Dim ce As CEventTreeViewTopologie_AfterSelect
        ce = New CEventTreeViewTopologie_AfterSelect
        ce.s = sender
        ce.e = e

        ce.TryCall()

    End Sub
    ''' <summary>
    ''' Tab names to reselect when the matching tool opens; an empty value leaves the tool's default
    ''' tab in place. They are only read in this file.
    ''' </summary>
    Public vDT_PBPN_SelectedTab As String
    Public vDT_IODTgen_SelectedTab As String
    Public vDTCUBE_SelectedTab As String

    ''' <summary>
    ''' Opens the tool for Dev in the main panel. Every branch except an empty-string key first
    ''' calls CloseAllTools, so the old tool is released before a new one is created. Unhandled keys
    ''' fall through to Case Else, which also closes everything.
    ''' </summary>
    Public Sub Öffne_DeviceTool(ByRef Dev As clsProject.s_Device)
        Dim msg As String

        ' The key comes from GetDeviceTool; a key that matches no case, such as "" or "False",
        ' lands in Case Else.
        msg = GetDeviceTool(Dev)
        Select Case msg
            Case "BNI_PBPN"
                ' Closing first is required because CloseAllTools sets DTP and the other fields to
                ' Nothing; calling it after the assignment below would discard the new control.
                CloseAllTools()
                DTP = New ucDT_BNI_PBPN

                DTP.Visible = False
                ' The control is hidden and unanchored while its bounds are set, then made to fill
                ' the panel minus 5 pixels.
                DTP.Parent = SplitContainer2.Panel1
                DTP.Anchor = AnchorStyles.None
                DTP.Left = 0
                DTP.Top = 0
                DTP.Width = DTP.Parent.Width - 5
                DTP.Height = DTP.Parent.Height - 5
                ' Anchors are applied after the bounds, so the margins they keep are the final
                ' ones and the tool then resizes with the panel.
                DTP.Anchor = AnchorStyles.Top + AnchorStyles.Bottom + AnchorStyles.Left + AnchorStyles.Right

                ' Open returns False when the tool cannot start, and the tool is then closed again
                ' instead of shown.
                If DTP.Open(Dev) = True Then
                    DTP.Visible = True
                    DTP.Show()
                    If Dev.CatalogInfo.SupportsIOL > 0 Then
                        ShowCatalog(True)
                    Else
                        ShowCatalog(False)
                    End If
                    ' A remembered tab is restored only if the tool has a page with that key;
                    ' focus then goes back to the topology tree so keyboard navigation stays
                    ' there.
                    If vDT_PBPN_SelectedTab <> "" Then
                        If Not IsNothing(DTP.TabControl1.TabPages(vDT_PBPN_SelectedTab)) Then
                            DTP.TabControl1.SelectTab(vDT_PBPN_SelectedTab)
                            TreeViewTopologie.Select()
                        End If
                    End If
                Else
                    'Dont Show because Connection could not be established 
                    CloseAllTools()
                End If

            ' Cube, LBM and MVK devices share the ucDT_Cube tool, with the same open-or-close rule
            ' as the PBPN tool.
            Case "CUBE67", "LBM", "MVK"
                CloseAllTools()
                DTCUBE = New ucDT_Cube

                DTCUBE.Visible = False
                DTCUBE.Parent = SplitContainer2.Panel1
                DTCUBE.Anchor = AnchorStyles.None
                DTCUBE.Left = 0
                DTCUBE.Top = 0
                DTCUBE.Width = DTCUBE.Parent.Width - 5
                DTCUBE.Height = DTCUBE.Parent.Height - 5
                DTCUBE.Anchor = AnchorStyles.Top + AnchorStyles.Bottom + AnchorStyles.Left + AnchorStyles.Right
                ' The catalog pane is shown only for devices whose catalog reports IO-Link support
                ' above zero.
                If DTCUBE.Open(Dev) = True Then
                    DTCUBE.Visible = True

                    DTCUBE.Show()
                    If Dev.CatalogInfo.SupportsIOL > 0 Then
                        ShowCatalog(True)
                    Else
                        ShowCatalog(False)
                    End If
                    If vDTCUBE_SelectedTab = "" Then
                        'do nothing
                    Else
                        If Not IsNothing(DTCUBE.TabControl1.TabPages(vDTCUBE_SelectedTab)) Then
                            DTCUBE.TabControl1.SelectTab(vDTCUBE_SelectedTab)
                            TreeViewTopologie.Select()
                        End If
                    End If

                Else
                    CloseAllTools()

                    'Dont Show because Connection could not be established 
                End If
            ' Unlike the other tools, the IO-Link tool is shown whatever Open returns, and the
            ' catalog pane is always hidden.
            Case "IOL"
                CloseAllTools()
                DTIO = New ucDT_IODTgen
                With DTIO

                    .Parent = SplitContainer2.Panel1
                    .Anchor = AnchorStyles.None
                    .Left = 0
                    .Top = 0
                    .Width = DTIO.Parent.Width - 5
                    .Height = DTIO.Parent.Height - 5

                    .Anchor = AnchorStyles.Top + AnchorStyles.Bottom + AnchorStyles.Left + AnchorStyles.Right
                    ' The return value of Open is not checked in this branch.
                    .Open(Dev)
                    .Show()
                    ShowCatalog(False)
                    If vDT_IODTgen_SelectedTab = "" Then
                        'do nothing
                    Else
                        If Not IsNothing(.TabControl1.TabPages(vDT_IODTgen_SelectedTab)) Then
                            .TabControl1.SelectTab(vDT_IODTgen_SelectedTab)
                            TreeViewTopologie.Select()
                        End If
                    End If

                End With
            ' For CPU devices the tool is chosen from the name part before "#"; a name without "#"
            ' leaves the panel empty after closing the tools.
            Case "CPU"
                CloseAllTools()


                If InStr(Dev.Path.Name, "#") > 0 Then
                    Select Case Mid(Dev.Path.Name, 1, InStr(Dev.Path.Name, "#") - 1)
                        ' Each USB IO-Link master variant listed here opens the same ucDT_USBIOL
                        ' control with the catalog pane shown; the cases differ only in the names
                        ' they match.
                        Case "CPU_PC_014F_USBIOLM", "CPU_PC_0378_USBIOLM", "CPU_PC_0152_USBIOLM"
                            DT_USBIOL = New ucDT_USBIOL

                            With DT_USBIOL
                                .Parent = SplitContainer2.Panel1
                                .Anchor = AnchorStyles.None
                                .Left = 0
                                .Top = 0
                                .Width = DT_USBIOL.Parent.Width - 5
                                .Height = DT_USBIOL.Parent.Height - 5

                                .Anchor = AnchorStyles.Top + AnchorStyles.Bottom + AnchorStyles.Left + AnchorStyles.Right

                                .Open(Dev)
                                .Show()
                                ShowCatalog(True)

                            End With
                        Case "CPU_PC_014F_STMUSBIOLM"
                            DT_USBIOL = New ucDT_USBIOL

                            With DT_USBIOL
                                .Parent = SplitContainer2.Panel1
                                .Anchor = AnchorStyles.None
                                .Left = 0
                                .Top = 0
                                .Width = DT_USBIOL.Parent.Width - 5
                                .Height = DT_USBIOL.Parent.Height - 5

                                .Anchor = AnchorStyles.Top + AnchorStyles.Bottom + AnchorStyles.Left + AnchorStyles.Right

                                .Open(Dev)
                                .Show()
                                ShowCatalog(True)

                            End With
                        Case "CPU_PC_014F_PICUSBIOLM"
                            DT_USBIOL = New ucDT_USBIOL

                            With DT_USBIOL
                                .Parent = SplitContainer2.Panel1
                                .Anchor = AnchorStyles.None
                                .Left = 0
                                .Top = 0
                                .Width = DT_USBIOL.Parent.Width - 5
                                .Height = DT_USBIOL.Parent.Height - 5

                                .Anchor = AnchorStyles.Top + AnchorStyles.Bottom + AnchorStyles.Left + AnchorStyles.Right

                                .Open(Dev)
                                .Show()
                                ShowCatalog(True)

                            End With
                        Case "CPU_PC_014F_INFUSBIOLM"
                            DT_USBIOL = New ucDT_USBIOL
                            With DT_USBIOL
                                .Parent = SplitContainer2.Panel1
                                .Anchor = AnchorStyles.None
                                .Left = 0
                                .Top = 0
                                .Width = DT_USBIOL.Parent.Width - 5
                                .Height = DT_USBIOL.Parent.Height - 5

                                .Anchor = AnchorStyles.Top + AnchorStyles.Bottom + AnchorStyles.Left + AnchorStyles.Right

                                .Open(Dev)
                                .Show()
                                ShowCatalog(True)

                            End With
                        Case "CPU_PC_014F_FUJUSBIOLM"
                            DT_USBIOL = New ucDT_USBIOL
                            With DT_USBIOL
                                .Parent = SplitContainer2.Panel1
                                .Anchor = AnchorStyles.None
                                .Left = 0
                                .Top = 0
                                .Width = DT_USBIOL.Parent.Width - 5
                                .Height = DT_USBIOL.Parent.Height - 5

                                .Anchor = AnchorStyles.Top + AnchorStyles.Bottom + AnchorStyles.Left + AnchorStyles.Right

                                .Open(Dev)
                                .Show()
                                ShowCatalog(True)

                            End With
                        Case "CPU_PC_014F_RENTCPIOLM"
                            DT_USBIOL = New ucDT_USBIOL

                            With DT_USBIOL
                                .Parent = SplitContainer2.Panel1
                                .Anchor = AnchorStyles.None
                                .Left = 0
                                .Top = 0
                                .Width = DT_USBIOL.Parent.Width - 5
                                .Height = DT_USBIOL.Parent.Height - 5

                                .Anchor = AnchorStyles.Top + AnchorStyles.Bottom + AnchorStyles.Left + AnchorStyles.Right

                                .Open(Dev)
                                .Show()
                                ShowCatalog(True)

                            End With

                        ' These interfaces have no tool, so the panel stays empty after the
                        ' earlier CloseAllTools.
                        Case "CPU_PC_USB_DP", "CPU_PC_FNL_RS485_M"
                            'do nothing

                        Case Else
                            ' Any other CPU name prefix means the catalog holds an interface this
                            ' form has no case for.
                            MsgBox("Error: Not known PC-Interface in Catalog", MsgBoxStyle.Critical)
                    End Select
                End If

            ' A SUB device opens the DP gateway tool only when its catalog Icon_sel is "DP";
            ' otherwise the panel is just cleared.
            Case "SUB"
                CloseAllTools()
                If Dev.CatalogInfo.Icon_sel = "DP" Then
                    DP_Gateway = New ucDP_Gateway
                    With DP_Gateway
                        .Parent = SplitContainer2.Panel1
                        .Anchor = AnchorStyles.None
                        .Left = 0
                        .Top = 0
                        .Width = DP_Gateway.Parent.Width - 5

                        .Height = DP_Gateway.Parent.Height - 5

                        .Anchor = AnchorStyles.Top + AnchorStyles.Bottom + AnchorStyles.Left + AnchorStyles.Right

                        .Open(Dev)
                        .Show()
                        ShowCatalog(True)

                    End With
                End If
            ' Covers "" and any other key from GetDeviceTool, leaving no tool open.
            Case Else
                CloseAllTools()


        End Select

    End Sub

    ''' <summary>
    ''' Maps a device to a tool key from the first three characters of Path.Name and, for bus
    ''' devices, from catalog ids. Unknown bus devices give "", while unknown prefixes return False,
    ''' which becomes the string "False".
    ''' </summary>
    Public Function GetDeviceTool(ByRef Dev As clsProject.s_Device) As String

        Dim msg As String

        ' E.g. a name beginning "DP_" with DeviceId "0x0B8F" yields "CUBE67", and a name beginning
        ' "IOL" yields "IOL".
        msg = Mid(Dev.Path.Name, 1, 3)

        Select Case msg
            Case "DP_" 'Profibus Device
                ' Profibus devices are told apart by DeviceId alone, and the matched ids are
                ' compared as exact strings including the "0x" prefix and letter case.
                Select Case Dev.CatalogInfo.DeviceId
                    Case "0x0B19", "0x0B1A" 'Device Tool for BNI PBPN
                        Return "BNI_PBPN"
                    Case "0x0B8F", "0x0B3D" 'Device is a Cube850 or 869
                        Return "CUBE67"

                    Case "0x0C2F"
                        Return "MVK"
                    Case "0x0CA3"
                        Return "MVK"
                    Case Else
                        Return ""
                End Select
            ' Profinet devices need both a matching VendorId and DeviceId; any other pair gives
            ' "".
            Case "PN_"
                Select Case Dev.CatalogInfo.VendorId
                    Case "0x0378"
                        Select Case Dev.CatalogInfo.DeviceId

                            Case "0x0201", "0x0202"
                                Return "BNI_PBPN"
                            Case Else
                                Return ""
                        End Select
                    Case Else

                        Return ""

                End Select

            ' These prefixes map straight to keys with the same text, which Öffne_DeviceTool then
            ' handles.
            Case "LBM"
                Return "LBM"
            Case "IOL"
                Return "IOL"
            Case "CPU"
                Return "CPU"
            Case "SUB"
                Return "SUB"

            Case Else
                ' False is converted to the String return type, so callers receive "False", which
                ' falls into the Case Else branch of Öffne_DeviceTool.
                Return False

        End Select

    End Function

    ''' <summary>
    ''' Releases whichever tool controls are open, using each control's own close routine and then
    ''' clearing its field. Fields already set to Nothing are skipped, so calling it twice in a row
    ''' does no harm.
    ''' </summary>
    Private Sub CloseAllTools()
        If Not IsNothing(DTIO) Then
            DTIO.cmd_close_Click(Nothing, Nothing)
            DTIO = Nothing
        End If
        If Not IsNothing(DTP) Then
            DTP.cmd_close_Click(Nothing, Nothing)
            DTP = Nothing
        End If
        If Not IsNothing(DTCUBE) Then
            DTCUBE.cmd_close_Click(Nothing, Nothing)
            DTCUBE = Nothing
        End If
        If Not IsNothing(DT_USBIOL) Then
            DT_USBIOL.close()
            DT_USBIOL = Nothing
        End If

        ' ProjectProperties is only hidden before its reference is dropped; unlike the tool
        ' controls, it is not closed here.
        If Not IsNothing(ProjectProperties) Then
            ProjectProperties.Hide()
            ProjectProperties = Nothing
        End If
        If Not IsNothing(DP_Gateway) Then
            DP_Gateway.Close()
            DP_Gateway = Nothing
        End If

    End Sub
End Class
