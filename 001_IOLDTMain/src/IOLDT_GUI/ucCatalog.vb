Namespace Global.IOLDT_GUI

    ''' <summary>
    ''' Catalog panel: the masters and IO-Link devices of both catalogs as a tree (device variants
    ''' below their device), importing description files and deleting entries not used in the
    ''' project. The context menu asks the main window through ImportRequired / DeleteRequired.
    ''' </summary>
    Public Class ucCatalog
        Inherits UserControl

        Public Event DeleteRequired()
        Public Event ImportRequired(ByVal DevType As ucCatalog_clsNodeKey.eDeviceType)

        Private WithEvents Tree As New TreeView With {.Dock = DockStyle.Fill, .HideSelection = False}
        Private WithEvents CM As New ContextMenuStrip
        Private MCtg_UI As IOLDT_C.CatalogUIInterface
        Private DCtg_UI As IOLDT_C.CatalogUIInterface
        Private ReadOnly NodeKey As New ucCatalog_clsNodeKey

        Public Sub New()
            Controls.Add(Tree)
            ' The tree fills the panel, so the main window's splitter drag hears the mouse through it.
            AddHandler Tree.MouseDown, Sub(s, e) OnMouseDown(e)
            AddHandler Tree.MouseMove, Sub(s, e) OnMouseMove(e)
            AddHandler Tree.MouseUp, Sub(s, e) OnMouseUp(e)
            AddHandler Tree.MouseHover, Sub(s, e) OnMouseHover(e)
            AddHandler Tree.MouseLeave, Sub(s, e) OnMouseLeave(e)
            CM.Items.Add(msg("CatalogImportIODD", "Import IODD"), Nothing, Sub() RaiseEvent ImportRequired(ucCatalog_clsNodeKey.eDeviceType.LogicalDevice))
            CM.Items.Add(msg("CatalogDelete", "Delete"), Nothing, Sub() RaiseEvent DeleteRequired())
            Tree.ContextMenuStrip = CM
        End Sub

        Public Sub InitializeCatalog(ByVal pMCtg_UI As IOLDT_C.CatalogUIInterface, ByVal pDCtg_UI As IOLDT_C.CatalogUIInterface, ByVal sIni As String, ByVal Ini As Object)
            MCtg_UI = pMCtg_UI
            DCtg_UI = pDCtg_UI
            ReloadCatalog()
        End Sub

        Public Sub ReloadCatalog()
            Tree.BeginUpdate()
            Tree.Nodes.Clear()
            AddEntries(Tree.Nodes.Add("M", "IO-Link Master"), MCtg_UI, "M_0")
            AddEntries(Tree.Nodes.Add("D", "IO-Link Devices"), DCtg_UI, "D_0")
            Tree.ExpandAll()
            Tree.EndUpdate()
        End Sub

        Private Sub AddEntries(ByVal Root As TreeNode, ByVal UI As IOLDT_C.CatalogUIInterface, ByVal Key As String)
            If IsNothing(UI) Then Exit Sub
            Do While Key <> ""
                Dim ThisKey As String = Key
                Dim Info As IOLDT_C.CatalogUIInterface.clsCatalogInfo = UI.GetCatalogInfoDeviceType(Key)
                If IsNothing(Info) Then Exit Do
                Dim N As TreeNode = Root.Nodes.Add(ThisKey, Info.VendorName & " " & Info.DeviceName)
                N.Tag = ThisKey
                If Not IsNothing(Info.DeviceVariant) Then
                    For i As Integer = 0 To Info.DeviceVariant.Length - 1
                        N.Nodes.Add(NodeKey.GetNodeKey(ThisKey, i), Info.DeviceVariant(i).Name).Tag = NodeKey.GetNodeKey(ThisKey, i)
                    Next
                End If
            Loop
        End Sub

        ''' <summary>
        ''' Asks for a description file (IODD for devices, IOLM for masters) and imports it into
        ''' its catalog. VID/DID/RID name the device looked for (0 = any). False when no file was
        ''' picked or the import failed (the catalog has then told why).
        ''' </summary>
        Public Function ExecuteImport(ByVal DevType As ucCatalog_clsNodeKey.eDeviceType, ByVal VID As Integer, ByVal DID As Integer, ByVal RID As IOLDT_IODI.iIODI.eIOLRevision) As Boolean
            Dim UI As IOLDT_C.CatalogUIInterface = If(DevType = ucCatalog_clsNodeKey.eDeviceType.IOmodule, MCtg_UI, DCtg_UI)
            Using D As New OpenFileDialog With {.Filter = "XML (*.xml)|*.xml"}
                If VID <> 0 Then D.Title = "VendorID " & VID & ", DeviceID " & DID & ", " & RID.ToString
                If D.ShowDialog(Me) <> DialogResult.OK Then Return False
                Dim Err As IOLDT_C.clsErr.Code = UI.ImportDeviceTypes(GetPath(D.FileName), IOLDT_C.CatalogUIInterface.eRange.FromFile, GetFile(D.FileName))
                ReloadCatalog()
                Select Case Err
                    Case IOLDT_C.clsErr.Code.ERR_INTERNAL_IMPORT_FAILED, IOLDT_C.clsErr.Code.SystemError
                        Return False
                    Case IOLDT_C.clsErr.Code.WARN_CODE_IODD_NOT_CHANGED, IOLDT_C.clsErr.Code.SameVersionDeviceType
                        MsgBox(msg("CatalogImportSame", "This version is already in the catalog. Its files have been copied again."), MsgBoxStyle.Information, cTitel)
                    Case Else
                        MsgBox(msg("CatalogImportDone", "The description has been imported into the catalog."), MsgBoxStyle.Information, cTitel)
                End Select
                Return True
            End Using
        End Function

        ''' <summary>
        ''' Deletes the selected catalog entry unless the project uses it.
        ''' </summary>
        Public Function ExecuteDelete(ByVal Project As IOLDT_P.clsProject) As Boolean
            If IsNothing(Tree.SelectedNode) OrElse IsNothing(Tree.SelectedNode.Tag) Then Return False
            Dim Key As String = NodeKey.GetCodesFromNode(Tree.SelectedNode.Tag).CatalogKey
            If Project.isInUse(Key) Then
                MsgBox(msg("CatalogInUse", "The entry is used in the project and cannot be deleted."), MsgBoxStyle.Exclamation, cTitel)
                Return False
            End If
            Dim Done As Boolean = If(Strings.Left(Key, 2) = "M_", MCtg_UI, DCtg_UI).DeleteDeviceType(Key)
            ReloadCatalog()
            Return Done
        End Function

        ''' <summary>
        ''' The topology takes a catalog key by drag and drop.
        ''' </summary>
        Private Sub Tree_ItemDrag(ByVal sender As Object, ByVal e As ItemDragEventArgs) Handles Tree.ItemDrag
            If Not IsNothing(CType(e.Item, TreeNode).Tag) Then DoDragDrop(CStr(CType(e.Item, TreeNode).Tag), DragDropEffects.Copy)
        End Sub
    End Class
End Namespace
