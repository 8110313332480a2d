' Drives the main form's menus and toolbar and handles their clicks. MenueControl rebuilds
' visibility and enabled state from global flags (TCI, simulation, dev support, online), the
' project's path and edit state, the recent-projects list and which device objects exist. Each
' public handler stores sender and args in a nested CEvent subclass and calls TryCall. That
' subclass's CallEvent forwards s and e to a worker method, suffixed 1 or 11, on the default
' instance My.Forms.frmMain. The flag DoNoTSB_User_SelectedIndexChanged is shared between
' SetUserText and the user-selection event classes. The catalog tree remembers the right-clicked
' node so that the context-menu Delete acts on it.
Imports System.Data.OleDb
Imports System.IO.File
Imports System.IO.Path
Imports Microsoft.VisualBasic.FileIO
Imports JalvoLix.clsDevice

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' File menu items that MenueControl sets; New, Open and Save As are hidden whenever TCI is
    ''' set.
    ''' </summary>
    Friend WithEvents TSM_New As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM_Open As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM_Save As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM_SaveAs As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Separator above the five recent-project slots; it is shown only when those slots are filled
    ''' from the INI list.
    ''' </summary>
    Friend WithEvents TSS_OpenArray As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSM_UserManagement As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Shown when either the simulation item or the dev-support item may be visible, so it never
    ''' separates an empty group.
    ''' </summary>
    Friend WithEvents TSS_Simulation As System.Windows.Forms.ToolStripSeparator


    ''' <summary>
    ''' Requested transitions passed to ChangeOnlineStatus; in this file only GoOnline and GoOffline
    ''' are passed.
    ''' </summary>
    Enum eChangeOnlineStatus
        GoOnline = 0
        GoOffline = 1
        SimulationOn = 2
        SimulationOff = 3
        NoChange = 4
    End Enum


    ''' <summary>
    ''' Recomputes the whole menu and toolbar state from current globals, so call it again after any
    ''' change to TCI, online state, the user role, device objects or the project's edit state.
    ''' </summary>
    Sub MenueControl()
        TSM_UserManagement.Enabled = INI.DTini.User = e_UserRole.SpecialistRole 'Meün nur in höchster Berechtigungsstufe erlauben


        ' TCI clears DevSupportEnabled itself, not just the item, so dev support stays hidden on
        ' every later call even if TCI is cleared.
        If TCI Then DevSupportEnabled = False
        TSM_DevSupport.Visible = DevSupportEnabled

        TSM_Simulation.Visible = SIMULATIONenable
        TSS_Simulation.Visible = SIMULATIONenable Or DevSupportEnabled
        TSM_TCI_Invocation.Visible = TCI
        TSS_TCI_Invocation.Visible = TCI
        TSM_New.Visible = Not TCI
        TSM_Open.Visible = Not TCI
        ' Save needs a project path or unsaved edits; a new project with an empty path and
        ' FlagEdited False leaves Save and Save As disabled.
        TSM_Save.Enabled = Project.ProjectRelatedPath <> "" Or Project.FlagEdited
        TSB_Save.Enabled = Project.ProjectRelatedPath <> "" Or Project.FlagEdited
        TSM_SaveAs.Visible = Not TCI
        TSM_SaveAs.Enabled = Project.ProjectRelatedPath <> "" Or Project.FlagEdited

        ' All five slots of TSM_Open_Array (0 to 4) are reset on every call; in TCI mode they are
        ' hidden and unchecked.
        If TCI Then
            'Sichtbarkeit der Die  ToolStripMenuItem
            For i = 0 To 4
                With TSM_Open_Array(i)
                    .Visible = False
                    .Enabled = True
                    .Checked = False
                End With
            Next
            TSS_OpenArray.Visible = False
        Else
            ' With no recent-projects list stored, all five slots and their separator are hidden.
            If IsNothing(INI.DTini.ProjectsLastOpen) Then
                'Sichtbarkeit der Die  ToolStripMenuItem
                For i = 0 To 4
                    With TSM_Open_Array(i)
                        .Visible = False
                        .Enabled = True
                    End With
                Next
                TSS_OpenArray.Visible = False
            Else
                'Sichtbarkeit der Die  ToolStripMenuItem
                For i = 0 To 4
                    With TSM_Open_Array(i)
                        ' Slots past the list length are hidden, and at most five entries are
                        ' shown; a list of seven shows entries 0 to 4. Each label is the 1-based
                        ' position, a space and GetFile of the stored path.
                        If i < INI.DTini.ProjectsLastOpen.Length Then
                            .Text = i + 1 & " " & GetFile(INI.DTini.ProjectsLastOpen(i))
                            .Visible = True
                            .Enabled = True
                        Else
                            .Text = " "
                            .Visible = False
                            .Enabled = True
                        End If
                    End With
                Next
                TSS_OpenArray.Visible = True
            End If
        End If

        Dim keinProjekt As Boolean = Not Project.FlagEdited And Project.ProjectRelatedPath = ""

        ' Reading the configuration needs at least one of DT_USBIOL, DTP or DTCUBE and an online
        ' connection; the three DTIO buttons need DTIO and online.
        TSB_ReadConfig.Enabled = (Not IsNothing(DT_USBIOL) Or Not IsNothing(DTP) Or Not IsNothing(DTCUBE)) And ONLINE
        TSB_Upload.Enabled = Not IsNothing(DTIO) And ONLINE
        TSB_Download.Enabled = Not IsNothing(DTIO) And ONLINE
        TSB_CheckParameter.Enabled = Not IsNothing(DTIO) And ONLINE

        ' Dynamic mode is only ever forced off here: unchecked when DTIO is missing or offline,
        ' otherwise its state is left as it was.
        If IsNothing(DTIO) Or Not ONLINE Then
            TSB_Dynamic.Enabled = False
            TSB_Dynamic.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' Set while SetUserText writes TSB_User.Text, so the user-selection and login-status event
    ''' classes skip LoginStatus for that programmatic change.
    ''' </summary>
    Dim DoNoTSB_User_SelectedIndexChanged As Boolean

    ''' <summary>
    ''' Shows the localized name of the current role, or "-----" for any other value. It leaves at
    ''' once if the flag is already set, so a nested call cannot clear the flag early.
    ''' </summary>
    Private Sub SetUserText()
        If DoNoTSB_User_SelectedIndexChanged Then Exit Sub
        DoNoTSB_User_SelectedIndexChanged = True
        Select Case INI.DTini.User
            Case e_UserRole.ObserverRole
                TSB_User.Text = msg("ObserverRole")
            Case e_UserRole.MaintenanceRole
                TSB_User.Text = msg("MaintenanceRole")
            Case e_UserRole.SpecialistRole
                TSB_User.Text = msg("SpecialistRole")
            Case Else
                TSB_User.Text = "-----"
        End Select
        DoNoTSB_User_SelectedIndexChanged = False
    End Sub

    ''' <summary>
    ''' Wrapper pattern used by every handler below: sender and args go into the CEvent object, and
    ''' the real work runs in the worker named in its CallEvent.
    ''' </summary>
    Private Sub TSM_DevSupport_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSM_DevSupport.Click
        Dim ev As New CEventTSM_DevSupport_Click_1
        ev.s = sender
        ev.e = e
        ev.TryCall()
    End Sub

    ''' <summary>
    ''' Toggles dev support. Turning it on is refused while the project is in simulation. Turning it
    ''' off while online goes offline first, before the flag flips. DT_USBIOL is told of the new
    ''' state when it exists.
    ''' </summary>
    Private Sub TSM_DevSupport_Click_11(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Project.Simulation And Not DevSupport Then MsgBox(msg("NoDevAndSimu"), MsgBoxStyle.Exclamation) : Exit Sub

        If DevSupport And ONLINE Then ChangeOnlineStatus(eChangeOnlineStatus.GoOffline)
        DevSupport = Not DevSupport
        TSM_DevSupport.Checked = DevSupport

        If Not IsNothing(DT_USBIOL) Then DT_USBIOL.SetDevSupport()

    End Sub

    Private Sub TSM_TCI_OnlySelectedDevice_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSM_TCI_OnlySelectedDevice.Click
        Dim ev As New CEventTSM_TCI_OnlySelectedDevice_Click
        ev.s = sender
        ev.e = e
        ev.TryCall()
    End Sub

    ''' <summary>
    ''' The three TCI invocation items act as a radio group; this one stores mode 0. The topology
    ''' tree is reloaded for the new mode and the project is marked edited, which lets MenueControl
    ''' enable Save.
    ''' </summary>
    Private Sub TSM_TCI_OnlySelectedDevice_Click1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        TSM_TCI_OnlySelectedDevice.Checked = True
        TSM_TCI_OnlySelectedSubsystem.Checked = False
        TSM_TCI_AllSubsystems.Checked = False
        INI.DTini.TCI_Invocation_Mode = 0

        Project.LoadTopologyTreeview(TreeViewTopologie)
        Project.FlagEdited = True
    End Sub

    Private Sub TSM_TCI_OnlySelectedSubsystem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSM_TCI_OnlySelectedSubsystem.Click
        Dim ev As New CEventTSM_TCI_OnlySelectedSubsystem_Click
        ev.s = sender
        ev.e = e
        ev.TryCall()
    End Sub

    ''' <summary>
    ''' Same radio-group handling as the single-device item, storing mode 1.
    ''' </summary>
    Private Sub TSM_TCI_OnlySelectedSubsystem_Click1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        TSM_TCI_OnlySelectedDevice.Checked = False
        TSM_TCI_OnlySelectedSubsystem.Checked = True
        TSM_TCI_AllSubsystems.Checked = False
        INI.DTini.TCI_Invocation_Mode = 1

        Project.LoadTopologyTreeview(TreeViewTopologie)
        Project.FlagEdited = True
    End Sub

    Private Sub TSM_TCI_AllSubsystems_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSM_TCI_AllSubsystems.Click
        Dim ev As New CEventTSM_TCI_AllSubsystems_Click
        ev.s = sender
        ev.e = e
        ev.TryCall()
    End Sub

    ''' <summary>
    ''' Same radio-group handling, storing mode 2.
    ''' </summary>
    Private Sub TSM_TCI_AllSubsystems_Click1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        TSM_TCI_OnlySelectedDevice.Checked = False
        TSM_TCI_OnlySelectedSubsystem.Checked = False
        TSM_TCI_AllSubsystems.Checked = True
        INI.DTini.TCI_Invocation_Mode = 2

        Project.LoadTopologyTreeview(TreeViewTopologie)
        Project.FlagEdited = True
    End Sub

    Private Sub TSM_Project_Properties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSM_Project_Properties.Click
        Dim ev As New CEventTSM_Project_Properties_Click
        ev.s = sender
        ev.e = e
        ev.TryCall()
    End Sub

    Private Sub TSM_Project_Properties_Click1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        EditProjectProperties()
    End Sub

    Private Sub TSB_Properties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSB_Properties.Click
        Dim ev As New CEventTSB_Properties_Click
        ev.s = sender
        ev.e = e
        ev.TryCall()
    End Sub

    Private Sub TSB_Properties_Click1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        EditProjectProperties()
    End Sub

    ''' <summary>
    ''' Opens a new project-properties panel in the left pane after closing open tools and clearing
    ''' the topology selection. Anchor is None while position and size are set, leaving 5-pixel
    ''' margins at the right and bottom; anchoring all sides afterwards keeps those margins when the
    ''' pane resizes.
    ''' </summary>
    Private Sub EditProjectProperties()
        CloseAllTools()
        TreeViewTopologie.SelectedNode = Nothing
        ProjectProperties = New ucProjectProperties
        ProjectProperties.Parent = SplitContainer2.Panel1
        ProjectProperties.Anchor = AnchorStyles.None
        ProjectProperties.Left = 0
        ProjectProperties.Top = 0
        ProjectProperties.Width = ProjectProperties.Parent.Width - 5
        ProjectProperties.Height = ProjectProperties.Parent.Height - 5
        ProjectProperties.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        ProjectProperties.Open()
        ProjectProperties.Show()
    End Sub


    ''' <summary>
    ''' Node under the last right-click in the catalog, or Nothing for empty space; the Delete item
    ''' acts on it rather than on the current selection.
    ''' </summary>
    Dim NodeAtMouseDown As TreeNode
    ''' <summary>
    ''' Right-click only. Every branch passes True for Actuate; only Delete varies. Group roots such
    ''' as "IOL_Devices" or "CAT_VENDOR" hide Delete, and so do names starting with DP_, PN_ or PC_.
    ''' Other IOL names show Delete whatever their length.
    ''' </summary>
    Private Sub TreeViewKatalog_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TreeViewKatalog.MouseDown
        'neues Kontextmenü
        If e.Button = Windows.Forms.MouseButtons.Right Then

            Dim d As Drawing.Point = New Drawing.Point(e.X, e.Y)
            Dim Knoten As TreeNode = CType(sender, TreeView).GetNodeAt(d)
            NodeAtMouseDown = Knoten
            If Not IsNothing(Knoten) Then
                If Knoten.Name = "IOL_Devices" Or Knoten.Name = "DP_Devices" Or Knoten.Name = "PN_Devices" Or Knoten.Name = "PC_Interfaces" Then
                    SetTSMctg(True, False, False, False, False, False, False)
                ElseIf UCase(Knoten.Name) = "CAT_VENDOR" Then
                    SetTSMctg(True, False, False, False, False, False, False)
                Else
                    Select Case Mid(Knoten.Name, 1, 3)
                        Case "IOL"
                            If Knoten.Name.Length = 17 Then
                                SetTSMctg(True, True, False, False, False, False, False)
                            Else
                                SetTSMctg(True, True, False, False, False, False, False)
                            End If
                        Case "DP_", "PN_"
                            SetTSMctg(True, False, False, False, False, False, False)
                        Case "PC_"
                            SetTSMctg(True, False, False, False, False, False, False)
                        Case Else
                            ' Names without a known prefix are judged by their grandparent, so
                            ' nodes reaching this branch must sit at least two levels deep.
                            ' Entries under the DP, PN or PC groups hide Delete, and all others
                            ' show it.
                            If Knoten.Parent.Parent.Name = "DP_Devices" Or Knoten.Parent.Parent.Name = "PN_Devices" Or Knoten.Parent.Parent.Name = "PC_Interfaces" Then
                                SetTSMctg(True, False, False, False, False, False, False)
                            Else
                                SetTSMctg(True, True, False, False, False, False, False)
                            End If
                    End Select
                End If
                ' The clicked node is selected by its name, so the selection follows the
                ' right-click.
                SelectNode(TreeViewKatalog, TreeViewKatalog.Nodes, Knoten.Name)
            Else
                ' A click on empty tree space hides Delete.
                SetTSMctg(True, False, False, False, False, False, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies the Delete flag to the catalog context menu's delete item.
    ''' </summary>
    Private Sub SetTSMctg(ByVal Actuate As Boolean, ByVal Delete As Boolean, ByVal InsertDevice As Boolean, ByVal InsertFolder As Boolean, ByVal InsertInstance As Boolean, ByVal EditInstance As Boolean, ByVal Rename As Boolean)
        ContextMenuStripCatalog.Items("TSMCtg_Delete").Visible = Delete
    End Sub

    ''' <summary>
    ''' Deletes the node remembered at mouse-down, then clears the catalog text and picture, which
    ''' may have shown that entry.
    ''' </summary>
    Private Sub TSMCtg_Delete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSMCtg_Delete.Click
        Ctg.DeleteElement(TreeViewKatalog, NodeAtMouseDown)
        tbCatalogText.Text = ""
        PBCatalog.Image = Nothing
    End Sub

    Private Sub TSM_Import_IODD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSM_Import_IODD.Click
        Ctg.Import_IODD()
    End Sub

    ''' <summary>
    ''' Shows the product text and icon for an IOL catalog device. An IOL name is looked up only
    ''' when an underscore follows its first three characters. "IOL_Devices" qualifies because Mid
    ''' gives "_Devices" and InStr returns 1; a lookup result tested as Nothing clears the display.
    ''' IOL names with no underscore leave the previous display unchanged, and every other name
    ''' clears it.
    ''' </summary>
    Private Sub TreeViewKatalog_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeViewKatalog.AfterSelect
        Dim D As ClsCatalog.s_Device
        Dim imageLocation As String
        Select Case Mid(e.Node.Name, 1, 3)
            Case "IOL"
                If InStr(Mid(e.Node.Name, 4), "_") > 0 Then
                    D = Ctg.GetDeviceFromCatalog(e.Node.Name, "IOL")
                    If Not IsNothing(D) Then
                        tbCatalogText.Text = D.CatalogInfo.ProductText
                        imageLocation = Application.StartupPath & "/Devices/IO-Link/" & D.CatalogInfo.deviceIcon
                        ' The icon loads only if its name is non-empty and Dir finds the file
                        ' under Devices/IO-Link beside the executable; otherwise the NoBitmap
                        ' placeholder is shown.
                        If D.CatalogInfo.deviceIcon <> "" And Dir(imageLocation) <> "" Then
                            PBCatalog.ImageLocation = imageLocation
                            PBCatalog.Load()
                        Else
                            PBCatalog.Image = My.Resources.NoBitmap
                        End If
                    Else
                        tbCatalogText.Text = ""
                        PBCatalog.Image = Nothing
                    End If
                End If
            Case Else
                tbCatalogText.Text = ""
                PBCatalog.Image = Nothing
        End Select
    End Sub

    ''' <summary>
    ''' Event classes: each CallEvent reaches the form through the default instance My.Forms.frmMain
    ''' and passes on the s and e stored by the wrapper handler.
    ''' </summary>
    Private Class CEventTSM_New_Click
        Inherits CEvent
        Public Overrides Sub CallEvent()
            My.Forms.frmMain.TSM_New_Click1()
        End Sub
    End Class

    Private Class CEventTSM_Open_SA_Click
        Inherits CEvent
        Public Overrides Sub CallEvent()
            My.Forms.frmMain.TSM_Open_SA_Click1()
        End Sub
    End Class

    Private Class CEventTSM_OpenX_Click
        Inherits CEvent
        Public Overrides Sub CallEvent()
            My.Forms.frmMain.TSM_OpenX_Click1(s, e)
        End Sub
    End Class

    Private Class CEventTreeViewTopologie_DragDrop
        Inherits CEvent
        Public Overrides Sub CallEvent()
            My.Forms.frmMain.TreeViewTopologie_DragDrop1(s, CType(e, System.Windows.Forms.DragEventArgs))
        End Sub
    End Class

    ''' <summary>
    ''' Selects the project device by the tree node's name, then opens the device tool for whatever
    ''' GetSelectedDevice returns.
    ''' </summary>
    Private Class CEventTreeViewTopologie_AfterSelect
        Inherits CEvent
        Public Overrides Sub CallEvent()
            Dim args As System.Windows.Forms.TreeViewEventArgs = CType(e, System.Windows.Forms.TreeViewEventArgs)
            Project.SelectDevice(args.Node.Name)
            My.Forms.frmMain.Öffne_DeviceTool(Project.GetSelectedDevice())
        End Sub
    End Class

    Private Class CEventTSM_Topology_Delete_Click
        Inherits CEvent
        Public Overrides Sub CallEvent()
            My.Forms.frmMain.TSM_Topology_Delete_Click1(s, e)
        End Sub
    End Class

    ''' <summary>
    ''' The Online and Offline buttons map directly to the GoOnline and GoOffline requests.
    ''' </summary>
    Private Class CEventTSB_Online_Click
        Inherits CEvent
        Public Overrides Sub CallEvent()
            My.Forms.frmMain.ChangeOnlineStatus(eChangeOnlineStatus.GoOnline)
        End Sub
    End Class

    Private Class CEventTSB_Offline_Click
        Inherits CEvent
        Public Overrides Sub CallEvent()
            My.Forms.frmMain.ChangeOnlineStatus(eChangeOnlineStatus.GoOffline)
        End Sub
    End Class

    ''' <summary>
    ''' Asks for the opposite of the simulation item's current checked state.
    ''' </summary>
    Private Class CEventTSM_Simulation_Click
        Inherits CEvent
        Public Overrides Sub CallEvent()
            My.Forms.frmMain.SimulationOnOff(Not My.Forms.frmMain.TSM_Simulation.Checked)
        End Sub
    End Class

    Private Class CEventTSB_ReadConfig_Click
        Inherits CEvent
        Public Overrides Sub CallEvent()
            My.Forms.frmMain.TSB_ReadConfig_Click1(s, e)
        End Sub
    End Class

    Private Class CEventTSB_Upload_Click
        Inherits CEvent
        Public Overrides Sub CallEvent()
            My.Forms.frmMain.TSB_Upload_Click1(s, e)
        End Sub
    End Class

    Private Class CEventTSB_CheckParameter_Click
        Inherits CEvent
        Public Overrides Sub CallEvent()
            My.Forms.frmMain.TSB_CheckParameter_Click1(s, e)
        End Sub
    End Class

    Private Class CEventTSB_Download_Click
        Inherits CEvent
        Public Overrides Sub CallEvent()
            My.Forms.frmMain.TSB_Download_Click1(s, e)
        End Sub
    End Class

    ''' <summary>
    ''' Re-applies the current role through LoginStatus unless SetUserText is updating the user box.
    ''' </summary>
    Private Class CEventTSM_LoginStatus_Click
        Inherits CEvent
        Public Overrides Sub CallEvent()
            If Not My.Forms.frmMain.DoNoTSB_User_SelectedIndexChanged Then
                My.Forms.frmMain.LoginStatus(INI.DTini.User)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Passes SelectedIndex plus one as the role, so the first entry (index 0) becomes 1; skipped
    ''' while SetUserText sets the text.
    ''' </summary>
    Private Class CEventTSB_User_SelectedIndexChanged
        Inherits CEvent
        Public Overrides Sub CallEvent()
            If Not My.Forms.frmMain.DoNoTSB_User_SelectedIndexChanged Then
                My.Forms.frmMain.LoginStatus(My.Forms.frmMain.TSB_User.SelectedIndex + 1)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Forwards to the dev-support toggle worker, whose name has the extra 1 suffix.
    ''' </summary>
    Private Class CEventTSM_DevSupport_Click_1
        Inherits CEvent
        Public Overrides Sub CallEvent()
            My.Forms.frmMain.TSM_DevSupport_Click_11(s, e)
        End Sub
    End Class

    Private Class CEventTSM_TCI_OnlySelectedDevice_Click
        Inherits CEvent
        Public Overrides Sub CallEvent()
            My.Forms.frmMain.TSM_TCI_OnlySelectedDevice_Click1(s, e)
        End Sub
    End Class

    Private Class CEventTSM_TCI_OnlySelectedSubsystem_Click
        Inherits CEvent
        Public Overrides Sub CallEvent()
            My.Forms.frmMain.TSM_TCI_OnlySelectedSubsystem_Click1(s, e)
        End Sub
    End Class

    Private Class CEventTSM_TCI_AllSubsystems_Click
        Inherits CEvent
        Public Overrides Sub CallEvent()
            My.Forms.frmMain.TSM_TCI_AllSubsystems_Click1(s, e)
        End Sub
    End Class

    Private Class CEventTSM_Project_Properties_Click
        Inherits CEvent
        Public Overrides Sub CallEvent()
            My.Forms.frmMain.TSM_Project_Properties_Click1(s, e)
        End Sub
    End Class

    Private Class CEventTSB_Properties_Click
        Inherits CEvent
        Public Overrides Sub CallEvent()
            My.Forms.frmMain.TSB_Properties_Click1(s, e)
        End Sub
    End Class

End Class
