' Hosts the main window's toolbar and menu actions: deleting topology entries, switching between
' online, offline and simulation, reading configuration, uploading, downloading, checking
' parameters, logging in, opening help and switching the interface language. Most Click and
' SelectedIndexChanged handlers only copy sender and event args into a CEvent object named after
' the handler and call its TryCall; the matching methods ending in 1 hold the work.
' ChangeOnlineStatus is the central switch: it keeps the ONLINE flag and Project.Simulation in
' step with the DTIO, DTP, DT_USBIOL and DTCUBE objects, whichever exist, and then rebuilds the
' toolbar state. TopoNodeAtMouseDown carries the right-clicked node from the mouse handler to the
' delete action, and DoNoTSB_User_SelectedIndexChanged mutes the user combo while code rewrites
' it.
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Variablen "


    ''' <summary>
    ''' Position i matches language enum value i, because both the click handler and InitLanguages
    ''' compare or cast the index as a clsText.e_Language; element 0 is the designer item
    ''' TSM_Language, and the rest are created at run time.
    ''' </summary>
    Private TSM_Language_Array() As ToolStripMenuItem
    ''' <summary>
    ''' Set by any right click on a node, including nodes that cannot be deleted; a right click on
    ''' empty space leaves the earlier node in place, and nothing in this class clears it.
    ''' </summary>
    Private TopoNodeAtMouseDown As TreeNode

#End Region
#Region " Topology "

    ''' <summary>
    ''' Decides, before the context menu opens, whether Delete is offered; only nodes whose names
    ''' start with CPU or SUB can qualify, and an entry on the currently selected path stays
    ''' protected.
    ''' </summary>
    Private Sub TreeViewTopologie_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TreeViewTopologie.MouseDown

        If e.Button = Windows.Forms.MouseButtons.Right Then
            Dim pt As New Point(e.X, e.Y)
            ' MouseEventArgs already holds client coordinates, which is what GetNodeAt expects.
            Dim RightClickedNode As TreeNode = CType(sender, TreeView).GetNodeAt(pt)
            If IsNothing(RightClickedNode) = False Then
                TopoNodeAtMouseDown = RightClickedNode
                If IsNothing(RightClickedNode) = False Then
                    ' Mid returns fewer than three characters for shorter names, so such nodes
                    ' simply fail both tests and get no Delete entry.
                    If Mid(RightClickedNode.Name, 1, 3) = "CPU" Or Mid(RightClickedNode.Name, 1, 3) = "SUB" Then
                        For i As Integer = 0 To Project.Devices.Length - 1 Step 1
                            If Project.Devices(i).Path.Name = RightClickedNode.Name Then
                                ' Example: with the selected path at CPU 1, subsystem 2, a SUB
                                ' node of a device at CPU 1, subsystem 2 hides Delete, a CPU node
                                ' of any device on CPU 1 also hides it, and a SUB node at CPU 1,
                                ' subsystem 3 stays deletable; Exit Sub also skips selecting the
                                ' node.
                                If Project.Devices(i).Path.CPU = Project.SelectedPathAtTCII.CPU And Project.Devices(i).Path.SubSystem = Project.SelectedPathAtTCII.SubSystem Then
                                    Me.TSM_Topology_Delete.Visible = False
                                    Exit Sub
                                ElseIf Project.Devices(i).Path.CPU = Project.SelectedPathAtTCII.CPU And Mid(RightClickedNode.Name, 1, 3) = "CPU" Then
                                    Me.TSM_Topology_Delete.Visible = False
                                    Exit Sub
                                End If
                            End If
                        Next
                        ' Reached when no device name matched the node or none of the matches lay
                        ' on the selected path; the node is then also made the selected tree node.
                        Me.TSM_Topology_Delete.Visible = True
                        Call SelectNode(TreeViewTopologie, TreeViewTopologie.Nodes, RightClickedNode.Name)
                    Else
                        Me.TSM_Topology_Delete.Visible = False
                    End If
                End If
            Else
                Me.TSM_Topology_Delete.Visible = False
            End If
        End If
    End Sub

    Private Sub TSM_Topology_Delete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSM_Topology_Delete.Click
        Dim m As New CEventTSM_Topology_Delete_Click
        m.s = sender
        m.e = e
        m.TryCall()
    End Sub
    ''' <summary>
    ''' Goes offline before asking, so even answering No leaves the device tools offline; the
    ''' question text depends on TCI.
    ''' </summary>
    Private Sub TSM_Topology_Delete_Click1(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim m As String
        If TCI = False Then
            m = msg("DeleteTopoPath")
        Else
            m = msg("DeleteSubsystem")
        End If
        Call ChangeOnlineStatus(eChangeOnlineStatus.GoOffline)
        ' Without devices, or before any node was right-clicked, only the offline switch above
        ' takes effect.
        If IsNothing(Project.Devices) = False AndAlso IsNothing(TopoNodeAtMouseDown) = False Then
            If MsgBox(m, MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                For i As Integer = 0 To Project.Devices.Length - 1 Step 1
                    ' Only the first device whose path name equals the node name is deleted; tools
                    ' are closed before the topology changes and Factory is cleared afterwards.
                    If Project.Devices(i).Path.Name = TopoNodeAtMouseDown.Name Then
                        CloseAllTools()
                        Project.DeleteFromTopology(Project.Devices(i), True)
                        Factory.Clear()
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub

#End Region
#Region " Topology/Simulation "
    Private Sub TSB_Online_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSB_Online.Click
        Dim m As New CEventTSB_Online_Click
        m.s = sender
        m.e = e
        m.TryCall()
    End Sub

    Private Sub TSB_Offline_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSB_Offline.Click
        Dim m As New CEventTSB_Offline_Click
        m.s = sender
        m.e = e
        m.TryCall()
    End Sub
    Private Sub TSM_Simulation_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSM_Simulation.Click
        Dim m As New CEventTSM_Simulation_Click
        m.s = sender
        m.e = e
        m.TryCall()
    End Sub

    ''' <summary>
    ''' Sets the check mark first. Later, ChangeOnlineStatus overwrites it from Project.Simulation
    ''' whenever it runs.
    ''' </summary>
    Public Sub SimulationOnOff(ByVal SimulationOn As Boolean)
        Me.TSM_Simulation.Checked = SimulationOn
        If SimulationOn = False Then
            ' GoOffline runs first, so SimulationOff finds ONLINE false and only flips the flag
            ' instead of cycling the tools back online.
            Call ChangeOnlineStatus(eChangeOnlineStatus.GoOffline)
            Call ChangeOnlineStatus(eChangeOnlineStatus.SimulationOff)
            Me.TSB_Simulation.Visible = False
        Else
            ' Simulation is refused while DevSupport is set; in that branch ChangeOnlineStatus is
            ' not called.
            If DevSupport = False Then
                If ONLINE = True Then
                    Call ChangeOnlineStatus(eChangeOnlineStatus.GoOffline)
                End If
                Me.TSB_Simulation.Visible = True
                ' ONLINE is false at this point, so SimulationOn only sets Project.Simulation.
                Call ChangeOnlineStatus(eChangeOnlineStatus.SimulationOn)
            Else
                MsgBox(msg("NoSimuAndDev"), MsgBoxStyle.Exclamation)
            End If
        End If
    End Sub

#End Region
#Region " Detect "

    ''' <summary>
    ''' Each case acts only when the state really changes, but the toolbar block at the end runs on
    ''' every call, so calling it with a no-op request just refreshes the buttons.
    ''' </summary>
    Public Sub ChangeOnlineStatus(ByVal ChangeStatus As eChangeOnlineStatus)
        Select Case ChangeStatus
            Case eChangeOnlineStatus.GoOnline
                If ONLINE = False Then
                    If IsNothing(Project.Devices) Then
                        MsgBox(msg("NoOnlineDevices"), MsgBoxStyle.Exclamation)
                        ' This early exit also skips the toolbar refresh below.
                        Exit Sub
                    Else
                        ' ONLINE is set optimistically and any tool whose GoOnline returns False
                        ' clears it; the later tools are still tried and tools that succeeded are
                        ' not taken back offline here. Example: DTIO succeeds, DTP fails, so
                        ' ONLINE ends False while DTIO stays online.
                        ONLINE = True
                        If IsNothing(DTIO) = False Then
                            If DTIO.GoOnline() = False Then ONLINE = False
                        End If
                        If IsNothing(DTP) = False Then
                            If DTP.GoOnline() = False Then ONLINE = False
                        End If
                        If IsNothing(DT_USBIOL) = False Then
                            If DT_USBIOL.GoOnline() = False Then ONLINE = False
                        End If

                        If IsNothing(DTCUBE) = False Then
                            If DTCUBE.GoOnline() = False Then ONLINE = False
                        End If

                    End If
                End If
            Case eChangeOnlineStatus.GoOffline
                If ONLINE = True Then
                    ONLINE = False
                    If IsNothing(DTIO) = False Then DTIO.GoOffline()
                    If IsNothing(DTP) = False Then DTP.GoOffline()
                    If IsNothing(DT_USBIOL) = False Then DT_USBIOL.GoOffline()
                    If IsNothing(DTCUBE) = False Then DTCUBE.GoOffline()
                    Factory.Clear()
                End If
            ' While online, the tools go offline, Factory is cleared, the flag flips and the tools
            ' go online again so they reconnect in the new mode; those GoOnline results are not
            ' checked and ONLINE stays True. While offline, only the flag changes.
            Case eChangeOnlineStatus.SimulationOn
                If Project.Simulation = False Then
                    If ONLINE = True Then
                        If IsNothing(DTIO) = False Then DTIO.GoOffline()
                        If IsNothing(DTP) = False Then DTP.GoOffline()
                        If IsNothing(DT_USBIOL) = False Then DT_USBIOL.GoOffline()
                        If IsNothing(DTCUBE) = False Then DTCUBE.GoOffline()
                        Factory.Clear()
                        Project.Simulation = True
                        If IsNothing(DTIO) = False Then DTIO.GoOnline()
                        If IsNothing(DTP) = False Then DTP.GoOnline()
                        If IsNothing(DT_USBIOL) = False Then DT_USBIOL.GoOnline()
                        If IsNothing(DTCUBE) = False Then DTCUBE.GoOnline()
                    Else
                        Project.Simulation = True
                    End If
                End If
            ' Mirrors SimulationOn with the flag cleared instead of set.
            Case eChangeOnlineStatus.SimulationOff
                If Project.Simulation = True Then
                    If ONLINE = True Then
                        If IsNothing(DTIO) = False Then DTIO.GoOffline()
                        If IsNothing(DTP) = False Then DTP.GoOffline()
                        If IsNothing(DT_USBIOL) = False Then DT_USBIOL.GoOffline()
                        If IsNothing(DTCUBE) = False Then DTCUBE.GoOffline()
                        Factory.Clear()
                        Project.Simulation = False
                        If IsNothing(DTIO) = False Then DTIO.GoOnline()
                        If IsNothing(DTP) = False Then DTP.GoOnline()
                        If IsNothing(DT_USBIOL) = False Then DT_USBIOL.GoOnline()
                        If IsNothing(DTCUBE) = False Then DTCUBE.GoOnline()
                    Else
                        Project.Simulation = False
                    End If
                End If
        End Select

        Me.TSM_Simulation.Checked = Project.Simulation
        Me.TSB_Simulation.Visible = Project.Simulation

        ' Stopping the timer freezes the blink, so the colour is reset here because a tick may
        ' have left the button green.
        If ONLINE = False Then
            Me.TSB_OnOffline.Text = "Offline"
            Me.TSB_OnOffline.BackColor = System.Drawing.Color.Transparent
            Me.TimerOnline.Enabled = False
            Me.TSB_ReadConfig.Enabled = False
            Me.TSB_Upload.Enabled = False
            Me.TSB_Download.Enabled = False
            Me.TSB_CheckParameter.Enabled = False
            Me.TSB_Dynamic.Enabled = False
            Me.TSB_Dynamic.Checked = False

        Else
            Me.TSB_OnOffline.Text = "Online"
            Me.TimerOnline.Enabled = True
            ' Reading the configuration needs DT_USBIOL, DTP or DTCUBE, while upload, download and
            ' parameter checks need DTIO; Dynamic is never enabled here, only disabled and
            ' unchecked when DTIO is absent.
            Me.TSB_ReadConfig.Enabled = Not IsNothing(DT_USBIOL) Or Not IsNothing(DTP) Or Not IsNothing(DTCUBE)
            Me.TSB_Upload.Enabled = Not IsNothing(DTIO)
            Me.TSB_Download.Enabled = Not IsNothing(DTIO)
            Me.TSB_CheckParameter.Enabled = Not IsNothing(DTIO)
            If IsNothing(DTIO) Then
                Me.TSB_Dynamic.Enabled = False
                Me.TSB_Dynamic.Checked = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' The Static variable keeps its value between ticks, so the button alternates between green
    ''' and transparent and is green on every second tick.
    ''' </summary>
    Private Sub TimerOnline_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerOnline.Tick
        Static blink As Boolean = False
        If blink = True Then
            Me.TSB_OnOffline.BackColor = System.Drawing.Color.LightGreen
        Else
            Me.TSB_OnOffline.BackColor = System.Drawing.Color.Transparent
        End If
        blink = Not blink
    End Sub

    Private Sub TSB_ReadConfig_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSB_ReadConfig.Click
        Dim m As New CEventTSB_ReadConfig_Click
        m.s = sender
        m.e = e
        m.TryCall()
    End Sub
    ''' <summary>
    ''' Each present tool reads its own configuration; one tool's result does not affect the others.
    ''' </summary>
    Private Sub TSB_ReadConfig_Click1(ByVal sender As Object, ByVal e As System.EventArgs)
        If IsNothing(DTP) = False Then DTP.CheckConfig()
        If IsNothing(DT_USBIOL) = False Then DT_USBIOL.Checkconfig()
        If IsNothing(DTCUBE) = False Then DTCUBE.CheckConfig()
    End Sub
#End Region

    Private Sub TSB_Upload_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSB_Upload.Click
        Dim m As New CEventTSB_Upload_Click
        m.s = sender
        m.e = e
        m.TryCall()
    End Sub

    Private Sub TSB_Upload_Click1(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Cursor = Cursors.WaitCursor
        ' A failed upload takes the whole application offline through ChangeOnlineStatus, which
        ' also disables the device buttons.
        If IsNothing(DTIO) = False Then If DTIO.Upload() = False Then Call ChangeOnlineStatus(eChangeOnlineStatus.GoOffline)
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub TSB_Dynamic_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSB_Dynamic.Click
        ' Passes the opposite of the button's current Checked state; the check mark itself is not
        ' changed here.
        If IsNothing(DTIO) = False Then DTIO.Dynamic(Not Me.TSB_Dynamic.Checked)
    End Sub

    Private Sub TSB_CheckParameter_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSB_CheckParameter.Click
        Dim m As New CEventTSB_CheckParameter_Click
        m.s = sender
        m.e = e
        m.TryCall()
    End Sub
    Private Sub TSB_CheckParameter_Click1(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Cursor = Cursors.WaitCursor
        ' Same pattern as the upload: a False result from CheckParameter switches everything
        ' offline.
        If IsNothing(DTIO) = False Then If DTIO.CheckParameter() = False Then Call ChangeOnlineStatus(eChangeOnlineStatus.GoOffline)
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub TSB_Download_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSB_Download.Click
        Dim m As New CEventTSB_Download_Click
        m.s = sender
        m.e = e
        m.TryCall()
    End Sub
    Private Sub TSB_Download_Click1(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Nothing is sent unless the user confirms with OK; the Download result is not checked, so
        ' a failure here does not go offline.
        If MsgBox(msg("DownloadConfirmation"), MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
            Me.Cursor = Cursors.WaitCursor
            If IsNothing(DTIO) = False Then DTIO.Download()
            Me.Cursor = Cursors.Default
        End If
    End Sub

    Private Sub TSM_UserManagement_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSM_UserManagement.Click
        ' init runs before the dialog opens, and SetUserText refreshes the user display after it
        ' closes.
        frmUserManagement.init()
        frmUserManagement.ShowDialog()
        Call SetUserText()
    End Sub

    Private Sub TSM_LoginStatus_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSM_LoginStatus.Click
        ' Ignored while code itself is rewriting the user combo.
        If DoNoTSB_User_SelectedIndexChanged = False Then
            Dim m As New CEventTSM_LoginStatus_Click
            m.s = sender
            m.e = e
            m.TryCall()
        End If
    End Sub

    Private Sub TSB_User_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSB_User.SelectedIndexChanged
        If DoNoTSB_User_SelectedIndexChanged = False Then
            Dim m As New CEventTSB_User_SelectedIndexChanged
            m.s = sender
            m.e = e
            m.TryCall()
        End If
    End Sub

    ''' <summary>
    ''' Text that matches an account in the list is kept; any other typed text, such as a partial
    ''' name, is replaced by SetUserText.
    ''' </summary>
    Private Sub TSB_User_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSB_User.TextChanged
        Dim sAccount As String
        For Each sAccount In TSB_User.Items
            If sAccount = TSB_User.Text Then Exit Sub
        Next
        Call SetUserText()
    End Sub

    Private Sub LoginStatus(ByVal RequiredUser As Integer)
        ' Suppresses the user combo's SelectedIndexChanged while the login runs. Otherwise a
        ' change would start another login.
        DoNoTSB_User_SelectedIndexChanged = True
        Dim oldUser As clsDevice.e_UserRole
        ' The role held before the dialog is kept so that a rejected login restores it instead of
        ' leaving NotAccepted as the current role.
        oldUser = INI.DTini.User
        frmLogin.RequiredUser = RequiredUser
        frmLogin.ShowDialog()
        If INI.DTini.User = clsDevice.e_UserRole.NotAccepted Then
            INI.DTini.User = oldUser
        End If
        ' Runs after the role is settled, so the menus follow the final user.
        MenueControl()

        ' The selected device's tool is reopened so it reflects the new role.
        If IsNothing(DTIO) = False Then
            Öffne_DeviceTool(Project.GetSelectedDevice)
        End If
        DoNoTSB_User_SelectedIndexChanged = False
        ' SetUserText guards the combo itself while it writes; under the flag above it would skip.
        Call SetUserText()
    End Sub

#Region "Info"
    Private Sub TSM_Info_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSM_Info.Click
        ' Opcode must be set before ShowDialog so the start form opens in its Click mode.
        frmStart.Opcode = frmStart.eOpcode.Click
        frmStart.ShowDialog()
    End Sub

    Private Sub TSB_Info_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSB_Info.Click
        ' The menu handler ignores its arguments, so Nothing is passed.
        Call TSM_Info_Click(Nothing, Nothing)
    End Sub

    Private Sub TSM_Content_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSM_Content.Click
        ' The help file is looked up in the program's startup folder; if the shell cannot open it,
        ' the same path goes to the WinForms help viewer at its table of contents.
        Dim Fn As String = Application.StartupPath & "\" & HelpFile()
        If Not OpenDocument(Fn) Then
            Help.ShowHelp(Me, Fn, HelpNavigator.TableOfContents)
        End If
    End Sub
    ''' <summary>
    ''' Returns True whenever Process.Start does not throw, and False for any exception, so callers
    ''' can fall back to another way of opening the file.
    ''' </summary>
    Public Function OpenDocument(ByVal DocumentFile As String) As Boolean
        Try
            Dim Info As New ProcessStartInfo
            With Info
                .FileName = DocumentFile
                .Verb = "open"
            End With
            Process.Start(Info)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Picks the help file for the current language, falling back to the English name when that
    ''' file is missing; for any other language the English name is returned without checking.
    ''' </summary>
    Private Function HelpFile() As String
        Select Case INI.DTini.Language
            Case clsText.e_Language.en
                Return CheckHelpFile("IO-Link Device Tool - Help - en.chm", "IO-Link Device Tool - Help - en.chm")
            Case clsText.e_Language.de
                Return CheckHelpFile("IO-Link Device Tool - Help - de.chm", "IO-Link Device Tool - Help - en.chm")
            Case clsText.e_Language.fr
                Return CheckHelpFile("IO-Link Device Tool - Help - fr.chm", "IO-Link Device Tool - Help - en.chm")
            Case clsText.e_Language.it
                Return CheckHelpFile("IO-Link Device Tool - Help - it.chm", "IO-Link Device Tool - Help - en.chm")
            Case clsText.e_Language.es
                Return CheckHelpFile("IO-Link Device Tool - Help - es.chm", "IO-Link Device Tool - Help - en.chm")
            Case clsText.e_Language.pt
                Return CheckHelpFile("IO-Link Device Tool - Help - pt.chm", "IO-Link Device Tool - Help - en.chm")
            Case clsText.e_Language.gr
                Return CheckHelpFile("IO-Link Device Tool - Help - gr.chm", "IO-Link Device Tool - Help - en.chm")
            Case clsText.e_Language.tr
                Return CheckHelpFile("IO-Link Device Tool - Help - tr.chm", "IO-Link Device Tool - Help - en.chm")
            Case Else
                Return "IO-Link Device Tool - Help - en.chm"
        End Select
    End Function
    ''' <summary>
    ''' Dir finds nothing when the file is absent in the startup folder, and the fallback name is
    ''' then returned without its own existence check.
    ''' </summary>
    Private Function CheckHelpFile(ByVal HF As String, ByVal DefaultHF As String) As String
        If Dir(Application.StartupPath & "\" & HF) = "" Then
            Return DefaultHF
        End If
        Return HF
    End Function
#End Region

#Region " Language "

    ''' <summary>
    ''' Initialisierung des Languagemenüs
    ''' </summary>
    Private Sub InitLanguages()
        ' Builds the language menu. InstalledLanguages of 0, or above the number of known
        ' languages, means all of them; otherwise only the first N. Example: with 8 known
        ' languages and InstalledLanguages 3, items 0 to 2 are built.
        If IsNothing(Texts.Languages) = False Then
            If Custom.InstalledLanguages = 0 Or Custom.InstalledLanguages > Texts.Languages.Length Then
                ReDim TSM_Language_Array(0 To Texts.Languages.Length - 1)
            Else
                ReDim TSM_Language_Array(0 To Custom.InstalledLanguages - 1)
            End If
            For i As Integer = 0 To TSM_Language_Array.Length - 1
                If i = 0 Then
                    TSM_Language_Array(i) = TSM_Language
                Else
                    ' DropDownItems(i) is taken as the item just added, so this must run once,
                    ' with exactly one item already in the dropdown.
                    TSM_ChangeLanguage.DropDownItems.Add(Texts.Languages(i))
                    TSM_Language_Array(i) = CType(TSM_ChangeLanguage.DropDownItems(i), ToolStripMenuItem)
                End If

                With TSM_Language_Array(i)
                    ' The caption is translated with the language's own entry as the msg key, and
                    ' the name carries the index.
                    .Name = "TSM_Language_" & i
                    .Text = msg(Texts.Languages(i))
                    .Visible = True
                    AddHandler .Click, AddressOf TSM_Language_Array_Click

                    ' Compares the index with the configured language enum to check the active
                    ' entry.
                    If i = INI.DTini.Language Then
                        .Checked = True
                    End If
                End With
            Next

        End If
    End Sub
    ''' <summary>
    ''' Re-translates the captions after a switch, since msg returns text in the newly active
    ''' language.
    ''' </summary>
    Private Sub SetLanguages()
        For i As Integer = 0 To TSM_Language_Array.Length - 1
            TSM_Language_Array(i).Text = msg(Texts.Languages(i))
        Next

    End Sub


    ''' <summary>
    ''' Finds the clicked item by reference; its index becomes the new language, and every other
    ''' item is unchecked.
    ''' </summary>
    Private Sub TSM_Language_Array_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim TSM As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        For i As Integer = LBound(TSM_Language_Array) To UBound(TSM_Language_Array)
            If TSM_Language_Array(i) Is TSM Then
                TSM_Language_Array(i).Checked = True
                INI.DTini.Language = CType(i, clsText.e_Language)
                Texts.SwitchApplicationLanguage(CType(i, clsText.e_Language))
            Else
                TSM_Language_Array(i).Checked = False
            End If
        Next

        Call SetLanguages()

        ' Texts.SetLanguage rewrites the form's controls, including the user combo, so the flag
        ' stops that from starting a login.
        DoNoTSB_User_SelectedIndexChanged = True
        Texts.SetLanguage(Me.Name, Me)
        DoNoTSB_User_SelectedIndexChanged = False

        Call SetUserText()

        ' The window title is reset only when no project path is set.
        If Project.ProjectRelatedPath = "" Then
            Me.Text = "IO-Link Device Tool"
        End If

        ' Reopens the selected device's tool and tells every open tool and the project properties
        ' to redraw in the new language.
        If IsNothing(DTIO) = False Then
            Öffne_DeviceTool(Project.GetSelectedDevice)
        End If

        If IsNothing(DTP) = False Then
            DTP.LanguageChanged()
        End If
        If IsNothing(DTCUBE) = False Then
            DTCUBE.LanguageChanged()
        End If

        If IsNothing(ProjectProperties) = False Then
            ProjectProperties.LanguageChanged()
        End If

        If IsNothing(DT_USBIOL) = False Then
            DT_USBIOL.LanguageChanged()
        End If

        If IsNothing(DP_Gateway) = False Then
            DP_Gateway.LanguageChanged()
        End If

        With Me
            .lblKatalog.Text = msg("Catalog")
        End With
        ' Both trees are rebuilt so their node texts appear in the new language.
        Call Ctg.ActuateCatalog(TreeViewKatalog)
        Call Project.LoadTopologyTreeview(TreeViewTopologie)
    End Sub

#End Region

End Class
