' Main window of the device tool: the Load handler checks for a running instance, reads the
' installation INI file and the command line, and either runs a one-time setup and ends, or
' prepares the catalog, layout, texts, menus, simulation state and a timed password dialog and
' login. Menu and drag-drop handlers wrap sender and arguments in CEvent objects and call TryCall;
' TSM_New_Click then drains EventQueue through Handlequeue. New, Open, Save, SaveAs and exit share
' the global Project, INI and TOPO objects. Project.ProjectRelatedPath and Project.FlagEdited tell
' callers whether a new project really replaced the old one. Window size and splitter positions go
' into INI.DTini, guarded by the ShowMain and NoResize flags.
Imports System.IO
Imports System.Management
Imports File = System.IO.File
Imports JalvoLix.modCommon
Imports System.Windows.Forms.ComboBox
Imports JalvoLix.clsCatalog


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each of these open views is closed and set to Nothing when a new project starts; on exit
    ''' only DTIO and DT_USBIOL are closed.
    ''' </summary>
    Dim DTP As ucDT_BNI_PBPN 'user control einfahren
    Dim DTCUBE As ucDT_Cube
    Dim DTIO As ucDT_IODTgen
    Dim DT_USBIOL As ucDT_USBIOL
    Dim ProjectProperties As ucProjectProperties
    Dim DP_Gateway As ucDP_Gateway
    ''' <summary>
    ''' Stays False until the end of the Load handler, so frmMain_Resize ignores size changes made
    ''' during startup.
    ''' </summary>
    Dim ShowMain As Boolean
    ''' <summary>
    ''' Five slots, indexes 0 to 4; slot i shows and opens INI.DTini.ProjectsLastOpen(i).
    ''' </summary>
    Dim TSM_Open_Array(4) As System.Windows.Forms.ToolStripMenuItem
    Dim TOPO As New clsTopologie
    ''' <summary>
    ''' True while GetWindowSettings applies stored sizes, so frmMain_Resize does not write
    ''' half-applied values back into INI.
    ''' </summary>
    Dim NoResize As Boolean

    Friend WithEvents TreeViewTopologie As System.Windows.Forms.TreeView
    Friend WithEvents lblKatalog As System.Windows.Forms.Label
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents TreeViewKatalog As System.Windows.Forms.TreeView
    Friend WithEvents TSM_Open1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM_Open2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM_Open3 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM_Open4 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM_Open5 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSM_Simulation As System.Windows.Forms.ToolStripMenuItem

#Region "Form Handling"

    Private Sub ELNERO_IO_Link_Main_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim INIstring As clsCustom.e_OEM
        Dim fehler As Boolean
        Dim value As String

        ' Created before anything else, because later handlers enqueue CEvent objects and
        ' Handlequeue reads them.
        EventQueue = New Queue(Of modCommon.CEvent)

        ' Instanzüberprüfung
        If (AppPrevInstance(False, False)) Then
            MsgBox(msg("NoMultipleInstances"), MsgBoxStyle.Information)
            End
        End If

        TempPath = Path.GetTempPath & "ELNERO_IOLINKDEVICE_ELNERO"

        CloseAllTools()

        Init_Open_Array()

        ' Dir returns an empty string when the INI file is missing; the OEM then stays NotDefined
        ' and only the setup branch below can run.
        If Dir(My.Application.Info.DirectoryPath & "\IO-Link Device Tool INI.xml") = "" Then
            INI.DTini.OEM = clsCustom.e_OEM.NotDefined
        Else
            Dim write As New ClsIni
            write.Read_Ini()                    'kopieren der ini
            INI.DTini.OEM = write.DTini.OEM
            ' A stored OEM outside 1 to 9 is taken as a broken installation and the process ends.
            If (INI.DTini.OEM < 1 Or INI.DTini.OEM > 9) Then
                MsgBox("System Error: Installation corrupt", MsgBoxStyle.Critical)
                End
            End If
        End If


        ' Setup run, taken only without a valid INI file: the command line must be
        ' "/<OEM>.<DE|EN>" or "/DEMO". After INI.Init the process ends, so this run never shows
        ' the main window.
        If INI.DTini.OEM = clsCustom.e_OEM.NotDefined Then
            fehler = False
            If Mid(Command(), 1, 1) = "/" Then
                If InStr(Command(), ".", CompareMethod.Binary) > 0 Then
                    ' Takes the text between the slash and the first dot. For "/ELNERO.EN" the
                    ' dot is at position 10, so Mid(…, 2, 8) yields "ELNERO".
                    value = Mid(Command(), 2, InStr(Command(), ".", CompareMethod.Binary) - 2)
                    Try
                        ' Enum.Parse throws for a name that is not in e_OEM, which ends the
                        ' process with the command-line error; GetType works on the unassigned
                        ' local because it is a value type.
                        INIstring = [Enum].Parse(INIstring.GetType(), value)
                    Catch ex As Exception
                        MsgBox(msg("ErrorCommandLine"), MsgBoxStyle.Critical)
                        End
                    End Try

                    ' A parsed value that is not above zero is refused, and the run ends after the
                    ' language is checked.
                    If INIstring > 0 Then
                        INI.DTini.OEM = INIstring
                    Else
                        fehler = True
                    End If

                    ' Takes everything after the first dot; for "/ELNERO.EN" this is "EN", and
                    ' UCase lets "en" match too.
                    value = Mid(Command(), InStr(Command(), ".", CompareMethod.Binary) + 1)
                    Select Case UCase(value)
                        Case "DE"
                            INI.DTini.Language = clsText.e_Language.de
                        Case "EN"
                            INI.DTini.Language = clsText.e_Language.en
                        Case Else
                            fehler = True
                    End Select
                Else
                    ' "/DEMO" is the only dotless form accepted: it sets the ELNERO OEM, English
                    ' and the DV tool ID.
                    If UCase(Command()) = "/DEMO" Then
                        INI.DTini.OEM = clsCustom.e_OEM.ELNERO
                        INI.DTini.Language = clsText.e_Language.en
                        INI.DTini.ToolID = ClsIni.e_ToolID.DV
                    Else
                        fehler = True
                    End If
                End If
            Else
                fehler = True
            End If
            If fehler Then
                MsgBox("system error: installation required", MsgBoxStyle.Critical)
                End
            End If

            INI.Init(INI.DTini.Language.ToString, INI.DTini.OEM, TreeViewKatalog, True)
            End
        End If

        ' Normal-run command line: empty means TCI off, "/DEBUG_TCI" turns on both debug flags,
        ' "/UNINSTALL" uninstalls and ends. Any other text must start with "/" and contain ".xml";
        ' it turns TCI on and is later passed whole to Load_Topologie.
        Select Case UCase(Command())
            Case ""
                TCI = False
            Case "/DEBUG_TCI"
                TCI = True
                DEBUG_TCI = True
            Case "/UNINSTALL"
                INI.Uninstall()
                End
            Case Else
                If Mid(Command(), 1, 1) = "/" And InStr(LCase(Command()), ".xml") > 0 Then
                    TCI = True
                Else
                    MsgBox(msg("ErrorCommandLine"), MsgBoxStyle.Critical)
                    End
                End If

        End Select

        ' Layout, languages and texts are applied after this INI.Init call. MenueControl runs here
        ' and again after the login, once the user text may have changed.
        INI.Init(INI.DTini.Language, INI.DTini.OEM, TreeViewKatalog, "false")
        GetWindowSettings()
        InitLanguages()

        Texts.SetLanguage(Me.Name, Me)
        Me.Text = Custom.VendorAbbr & " IO-Link Device Tool"
        lblKatalog.Text = msg("Catalog")

        SetUserText()
        MenueControl()

        ' With the DV tool ID, simulation is switched on and its menu item locked; any other tool
        ' ID hides the simulation toolbar button.
        If INI.DTini.ToolID = ClsIni.e_ToolID.DV Then
            SimulationOnOff(True)
            TSM_Simulation.Enabled = False
        Else
            TSB_Simulation.Visible = False
        End If

        TSM_TCI_OnlySelectedDevice.Checked = False
        TSM_TCI_OnlySelectedSubsystem.Checked = False
        TSM_TCI_AllSubsystems.Checked = False

        ' TCI_Invocation_Mode 0, 1 or 2 checks one of the three items; any other value leaves all
        ' three unchecked, since they were cleared just above.
        Select Case INI.DTini.TCI_Invocation_Mode
            Case 0
                TSM_TCI_OnlySelectedDevice.Checked = True
            Case 1
                TSM_TCI_OnlySelectedSubsystem.Checked = True
            Case 2
                TSM_TCI_AllSubsystems.Checked = True
        End Select

        ' Time since the stored exit time; Math.Abs below makes an exit time in the future count
        ' by its distance too.
        Dim time_now As TimeSpan = Now - INI.DTini.ExitTime

        ' PW_Time is compared in minutes: with PW_Time = 15 the start dialog appears once 900
        ' seconds or more have passed since the last exit.
        If Math.Abs(time_now.TotalSeconds) >= (INI.DTini.PW_Time * 60) Then
            frmStart.Opcode = frmStart.eOpcode.Timer
            frmStart.ShowDialog()
            Show()
            BringToFront()
        End If

        ' In TCI mode the catalog is hidden and the topology is loaded from the command line;
        ' otherwise the project starts without a file path.
        If TCI Then
            cmd_HideKatalog_Click(sender, e) 'szenario- Katalog verstecken
            TOPO.Load_Topologie(TreeViewTopologie, Command())
        Else
            Project.ProjectRelatedPath = ""
        End If

        ' The same timeout check then asks for a login; a NotAccepted role ends the process before
        ' the window is used.
        If Math.Abs(time_now.TotalSeconds) >= (INI.DTini.PW_Time * 60) Then
            frmLogin.RequiredUser = INI.DTini.User
            frmLogin.ShowDialog()
            If INI.DTini.User = clsDevice.e_UserRole.NotAccepted Then End
            SetUserText()
        End If

        MenueControl()

        ' From here on frmMain_Resize records size and splitter changes.
        ShowMain = True
    End Sub

    ''' <summary>
    ''' Restores the stored window size or maximized state and both splitter positions from
    ''' INI.DTini, with NoResize set so that Resize does not store values half-applied.
    ''' </summary>
    Private Sub GetWindowSettings()
        Dim ConfigIni As ClsIni
        NoResize = True
        ConfigIni = INI
        With ConfigIni
            Select Case .DTini.WindowState
                ' A stored Minimized state is restored like Normal: width, height and splitters
                ' are set, and WindowState is left as it is.
                Case Windows.Forms.FormWindowState.Normal, Windows.Forms.FormWindowState.Minimized
                    Me.Width = .DTini.MainWidth_normal
                    Me.Height = .DTini.MainHeight_normal
                    SplitContainer1.SplitterDistance = .DTini.SplitContainer1_Panel1_normal
                    SplitContainer2.SplitterDistance = .DTini.SplitContainer2_Panel1_normal

                Case Windows.Forms.FormWindowState.Maximized
                    Me.WindowState = .DTini.WindowState
                    SplitContainer1.SplitterDistance = .DTini.SplitContainer1_Panel1_max
                    SplitContainer2.SplitterDistance = .DTini.SplitContainer2_Panel1_max
            End Select

        End With
        NoResize = False

    End Sub

    ''' <summary>
    ''' Copies the current layout into INI.DTini and writes the file. A minimized window stores
    ''' state 0 and keeps the last normal sizes, so the next start opens with a normal window.
    ''' </summary>
    Private Sub PutWindowSettings()
        Select Case Me.WindowState
            Case Windows.Forms.FormWindowState.Normal
                With INI
                    .DTini.WindowState = 0
                    .DTini.MainWidth_normal = Me.Width
                    .DTini.MainHeight_normal = Me.Height
                    .DTini.SplitContainer1_Panel1_normal = SplitContainer1.SplitterDistance
                    .DTini.SplitContainer2_Panel1_normal = SplitContainer2.SplitterDistance
                End With
            Case Windows.Forms.FormWindowState.Minimized
                INI.DTini.WindowState = 0
            Case Windows.Forms.FormWindowState.Maximized
                With INI
                    .DTini.WindowState = Me.WindowState
                    .DTini.MainWidth_max = Me.Width
                    .DTini.MainHeight_max = Me.Height
                    .DTini.SplitContainer1_Panel1_max = SplitContainer1.SplitterDistance
                    .DTini.SplitContainer2_Panel1_max = SplitContainer2.SplitterDistance
                End With
        End Select

        INI.Write_Ini()
    End Sub
#End Region

#Region "Menü, Buttons, Toolbars"
    ''' <summary>
    ''' Runs only after Load has finished and outside GetWindowSettings. On a switch between normal
    ''' and maximized it first applies the stored layout for the new state, then records the current
    ''' one.
    ''' </summary>
    Private Sub frmMain_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        Dim ConfigIni As ClsIni

        If Not (ShowMain And Not NoResize) Then Return

        ' INI.DTini.WindowState holds the state from the previous event, so a difference means the
        ' user just maximized or restored the window.
        If INI.DTini.WindowState <> Me.WindowState Then
            ConfigIni = INI
            With ConfigIni
                Select Case Me.WindowState
                    Case Windows.Forms.FormWindowState.Normal
                        Me.Width = .DTini.MainWidth_normal
                        Me.Height = .DTini.MainHeight_normal
                        SplitContainer1.SplitterDistance = .DTini.SplitContainer1_Panel1_normal
                        SplitContainer2.SplitterDistance = .DTini.SplitContainer2_Panel1_normal
                    Case Windows.Forms.FormWindowState.Maximized
                        SplitContainer1.SplitterDistance = .DTini.SplitContainer1_Panel1_max
                        SplitContainer2.SplitterDistance = .DTini.SplitContainer2_Panel1_max
                End Select

            End With
        End If

        ' Records the layout in memory only; PutWindowSettings writes the INI file on exit.
        With INI
            .DTini.WindowState = Me.WindowState
            Select Case Me.WindowState
                Case Windows.Forms.FormWindowState.Normal
                    .DTini.MainWidth_normal = Me.Width
                    .DTini.MainHeight_normal = Me.Height
                    .DTini.SplitContainer1_Panel1_normal = SplitContainer1.SplitterDistance
                    .DTini.SplitContainer2_Panel1_normal = SplitContainer2.SplitterDistance

                Case Windows.Forms.FormWindowState.Maximized
                    .DTini.MainWidth_max = Me.Width
                    .DTini.MainHeight_max = Me.Height
                    .DTini.SplitContainer1_Panel1_max = SplitContainer1.SplitterDistance
                    .DTini.SplitContainer2_Panel1_max = SplitContainer2.SplitterDistance
            End Select

        End With
    End Sub

#Region "Menü"
    ''' <summary>
    ''' Public and also called with Nothing arguments by both Open handlers. After TryCall the queue
    ''' is drained, so the new-project work is done when this returns.
    ''' </summary>
    Public Sub TSM_New_Click(sender As Object, e As EventArgs) Handles TSM_New.Click
        With New CEventTSM_New_Click
            .s = sender
            .e = e

            .TryCall()

        End With

        While EventQueue.Count > 0
            Handlequeue()
        End While
    End Sub

    ''' <summary>
    ''' Goes offline and, if the project was edited, asks to save; a False from Save leaves the old
    ''' project in place, which callers detect through ProjectRelatedPath or FlagEdited. Otherwise
    ''' every open view is closed and a fresh project is created.
    ''' </summary>
    Private Sub TSM_New_Click1()
        If ONLINE Then ChangeOnlineStatus(eChangeOnlineStatus.GoOffline)
        INI.Write_Ini()
        If Project.FlagEdited Then
            If Save(True) = False Then Exit Sub
        End If

        If Not IsNothing(DTP) Then
            DTP.cmd_close_Click(Nothing, Nothing)
            DTP = Nothing
        End If

        If Not IsNothing(DTCUBE) Then
            DTCUBE.cmd_close_Click(Nothing, Nothing)
            DTCUBE = Nothing
        End If

        If Not IsNothing(DTIO) Then
            DTIO.cmd_close_Click(Nothing, Nothing)
            DTIO = Nothing
        End If

        If Not IsNothing(DT_USBIOL) Then
            DT_USBIOL.close()
            DT_USBIOL = Nothing
        End If

        If Not IsNothing(DP_Gateway) Then
            DP_Gateway.Close()
            DP_Gateway = Nothing
        End If

        If Not IsNothing(ProjectProperties) Then
            ProjectProperties.Hide()
            ProjectProperties = Nothing
        End If

        ' The new project keeps the simulation state the menu shows (in the demo it is locked on).
        Project = New clsProject With {.Simulation = TSM_Simulation.Checked}
        ' The selection is cleared before the nodes are removed.
        TreeViewTopologie.SelectedNode = Nothing
        TreeViewTopologie.Nodes.Clear()
        Project.ProjectRelatedPath = ""

        Me.Text = "IO-Link Device Tool"

        ShowCatalog(True)
        ' Called both here and on a confirmed exit.
        TOPO.DeleteFNLFromRegistry()
        ' Resets the flags for the previous project before the menus are updated.
        DevSupport = False
        DevSupportEnabled = False
        SIMULATIONenable = False

        MenueControl()
    End Sub

    Private Sub TSM_Open_SA_Click(sender As Object, e As EventArgs) Handles TSM_Open.Click
        With New CEventTSM_Open_SA_Click
            .s = sender
            .e = e

            .TryCall()
        End With
    End Sub
    ''' <summary>
    ''' Starts by running the New handler; if the old project is still there (path set or still
    ''' edited) the save prompt was declined or failed, and opening stops.
    ''' </summary>
    Private Sub TSM_Open_SA_Click1()
        Dim OpenFileDialog2 As OpenFileDialog

        If ONLINE Then ChangeOnlineStatus(eChangeOnlineStatus.GoOffline)

        TSM_New_Click(Nothing, Nothing)

        If Project.ProjectRelatedPath <> "" Or Project.FlagEdited Then Exit Sub
        OpenFileDialog2 = New OpenFileDialog
        With OpenFileDialog2
            .Title = msg("OpenProject")
            .Filter = "Project-Files|*.xml"
            .Multiselect = False
            .InitialDirectory = My.Application.Info.DirectoryPath & "\Projects"
            If .ShowDialog = Windows.Forms.DialogResult.OK Then
                Project.ProjectRelatedPath = .FileName
                ' The chosen path is stored on Project before Load_Topologie runs with an empty
                ' string; if loading fails, the path is cleared again so the project is not tied
                ' to that file.
                If TOPO.Load_Topologie(TreeViewTopologie, "") Then
                    Me.Text = "IO-Link Device Tool : " & GetFile(Project.ProjectRelatedPath)
                    INI.AddLastOpen(Project.ProjectRelatedPath)
                Else
                    MsgBox(msg("NotValidProjectFormat1"), MsgBoxStyle.Exclamation)
                    Project.ProjectRelatedPath = ""
                End If
                MenueControl()
            End If
        End With


    End Sub

    ''' <summary>
    ''' All five recent-file items share TSM_OpenX_Click; the handler finds the clicked item by
    ''' identity in this array.
    ''' </summary>
    Private Sub Init_Open_Array()
        TSM_Open_Array(0) = TSM_Open1
        AddHandler TSM_Open_Array(0).Click, AddressOf TSM_OpenX_Click
        TSM_Open_Array(1) = TSM_Open2
        AddHandler TSM_Open_Array(1).Click, AddressOf TSM_OpenX_Click
        TSM_Open_Array(2) = TSM_Open3
        AddHandler TSM_Open_Array(2).Click, AddressOf TSM_OpenX_Click
        TSM_Open_Array(3) = TSM_Open4
        AddHandler TSM_Open_Array(3).Click, AddressOf TSM_OpenX_Click
        TSM_Open_Array(4) = TSM_Open5
        AddHandler TSM_Open_Array(4).Click, AddressOf TSM_OpenX_Click

    End Sub

    Private Sub TSM_OpenX_Click(sender As Object, e As EventArgs)
        With New CEventTSM_OpenX_Click
            .s = sender
            .e = e

            .TryCall()

        End With

    End Sub
    ''' <summary>
    ''' Like the Open handler it first runs New, then opens the recent file whose menu index matches
    ''' the clicked item; clicking the third item uses ProjectsLastOpen(2).
    ''' </summary>
    Private Sub TSM_OpenX_Click1(sender As Object, e As EventArgs)

        Dim obj As ToolStripMenuItem
        If ONLINE Then ChangeOnlineStatus(eChangeOnlineStatus.GoOffline)

        TSM_New_Click(Nothing, Nothing)
        If Project.ProjectRelatedPath <> "" Or Project.FlagEdited Then Exit Sub

        obj = sender
        For i = 0 To UBound(TSM_Open_Array)
            If TSM_Open_Array(i) Is obj Then
                If Project.ProjectRelatedPath <> "" Then
                    TSM_New_Click(Nothing, Nothing)
                    If Project.ProjectRelatedPath <> "" Then Exit Sub
                End If
                ' Dir returns an empty string for a missing file; that entry i is then removed
                ' from the recent list and the menu is rebuilt.
                If Dir(INI.DTini.ProjectsLastOpen(i)) <> "" Then
                    Project.ProjectRelatedPath = INI.DTini.ProjectsLastOpen(i)
                    Me.Text = "IO-Link Device Tool : " & GetFile(Project.ProjectRelatedPath)
                    INI.AddLastOpen(Project.ProjectRelatedPath)
                    MenueControl()
                    ' A file that fails to load is also removed from the recent list (AddLastOpen has moved it to
                    ' the top), and its path is cleared so the project is not treated as saved to that file.
                    If TOPO.Load_Topologie(TreeViewTopologie, Project.ProjectRelatedPath) = False Then MsgBox(msg("NotValidProjectFormat1"), MsgBoxStyle.Exclamation) : Project.ProjectRelatedPath = "" : INI.DeleteLastOpen(0) : MenueControl()
                Else
                    MsgBox(msg("ErrorFileMoved"), MsgBoxStyle.Exclamation)
                    INI.DeleteLastOpen(i)
                    MenueControl()
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' FlagEdited is set so that Save writes even an unchanged project; False skips the question.
    ''' </summary>
    Private Sub TSM_Save_Click(sender As Object, e As EventArgs) Handles TSM_Save.Click
        Project.FlagEdited = True
        Save(False)
    End Sub
    Private Sub TSB_Save_Click(sender As Object, e As EventArgs) Handles TSB_Save.Click
        Project.FlagEdited = True
        Save(False)
    End Sub

    Private Sub TSM_SaveAs_Click(sender As Object, e As EventArgs) Handles TSM_SaveAs.Click
        SaveAs()
    End Sub

    ''' <summary>
    ''' Returns True after writing, or when the user answers No, because discarding counts as done.
    ''' It returns SaveAs's result when no path exists yet. With FlagEdited False it reaches End
    ''' Function and returns the default False; both prompting callers only call it when the flag is
    ''' set.
    ''' </summary>
    Public Function Save(ask As Boolean) As Boolean
        If Project.FlagEdited Then
            Dim msgerg As Boolean = True
            If ask Then msgerg = MsgBox(msg("WantToSave"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes
            If msgerg Then
                If Project.ProjectRelatedPath <> "" Then
                    Project.WriteProjectFile()
                    TOPO.WriteProjectFolder(Project.ProjectRelatedPath)
                    Project.FlagEdited = False
                    Return True
                Else
                    Return SaveAs()

                End If
            Else
                Return True
            End If
        End If
    End Function
    ''' <summary>
    ''' Proposes the first free name in the Projects folder: with MyProject_001.xml and
    ''' MyProject_002.xml present, i ends at 3 and Right("0003", 3) gives "MyProject_003.xml".
    ''' </summary>
    Private Function SaveAs() As Boolean
        Dim i As Integer
        Dim dlg As New SaveFileDialog
        With dlg
            .Title = msg("SaveProject")
            .AddExtension = True
            .CheckPathExists = True
            .OverwritePrompt = True
            .RestoreDirectory = True
            .Filter = "Project-Files|*.xml"
            .InitialDirectory = My.Application.Info.DirectoryPath & "\Projects"
            i = 1
            While Dir(.InitialDirectory & "\MyProject_" & Strings.Right("000" & i, 3) & ".xml") <> ""
                i += 1
            End While
            .FileName = "MyProject_" & Strings.Right("000" & i, 3) & ".xml"
            ' A cancelled dialog reaches End Function and returns False, which makes Save fail and
            ' stops New or Open.
            If .ShowDialog = Windows.Forms.DialogResult.OK Then
                ' Names ending in the three IODD suffixes are refused, so a project file cannot
                ' take a device description's name.
                If .FileName Like "*-IODD1.0.xml" Or
                  .FileName Like "*-IODD1.0.1.xml" Or
                  .FileName Like "*-IODD1.1.xml" Then
                    MsgBox(msg("ErrorIsIODD"), MsgBoxStyle.Exclamation)
                    Return False
                End If
                Project.ProjectRelatedPath = .FileName
                Project.WriteProjectFile()
                TOPO.WriteProjectFolder(Project.ProjectRelatedPath)

                Me.Text = "IO-Link Device Tool : " & GetFile(Project.ProjectRelatedPath)
                INI.AddLastOpen(Project.ProjectRelatedPath)

                MenueControl()
                Project.FlagEdited = False
                Return True
            End If
        End With
    End Function

    Private Sub TSM_Exit_Click(sender As Object, e As EventArgs) Handles TSM_Exit.Click
        If Beenden() Then
            ' Application.Exit raises FormClosing; Beenden has run already, so it is not asked again.
            RemoveHandler Me.FormClosing, AddressOf frmMain_FormClosing
            Application.Exit()
            End
        End If
    End Sub

    ''' <summary>
    ''' Closing is cancelled when Beenden returns False.
    ''' </summary>
    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        e.Cancel = Not Beenden()
    End Sub

    ''' <summary>
    ''' Goes offline, stores the layout and asks to save. If saving failed or the dialog was
    ''' cancelled, it asks again whether to exit without saving; an answer of No to the first save
    ''' question already counts as success.
    ''' </summary>
    Private Function Beenden() As Boolean
        Dim msgerg As Boolean
        ChangeOnlineStatus(eChangeOnlineStatus.GoOffline)
        PutWindowSettings()
        If Project.FlagEdited Then
            msgerg = Save(True)
        Else
            msgerg = True
        End If

        INI.Write_Ini()
        If msgerg = False Then
            If MsgBox(msg("ExitWithoutSave"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then msgerg = True
        End If

        ' Each closed view is followed by one Handlequeue call, so queued events from its closing
        ' are processed before it is released.
        If msgerg Then

            If Not IsNothing(DTIO) Then
                DTIO.cmd_close_Click(Nothing, Nothing)
                Handlequeue()
                DTIO = Nothing
            End If

            If Not IsNothing(DT_USBIOL) Then
                DT_USBIOL.close()
                Handlequeue()
                DT_USBIOL = Nothing
            End If
        End If

        ' Runs only once exit is confirmed, so a cancelled close leaves it as it was.
        If msgerg Then TOPO.DeleteFNLFromRegistry()

        Return msgerg

    End Function
#End Region

#Region "Menü Ansicht"
    ''' <summary>
    ''' The four splitter handlers repaint their container after each size change or splitter move.
    ''' </summary>
    Private Sub SplitContainer1_SizeChanged(sender As Object, e As EventArgs) Handles SplitContainer1.SizeChanged
        SplitContainer1.Refresh()
    End Sub
    Private Sub SplitContainer1_SplitterMoved(sender As Object, e As SplitterEventArgs) Handles SplitContainer1.SplitterMoved
        SplitContainer1.Refresh()
    End Sub
    Private Sub SplitContainer2_SizeChanged(sender As Object, e As EventArgs) Handles SplitContainer2.SizeChanged
        SplitContainer2.Refresh()
    End Sub
    Private Sub SplitContainer2_SplitterMoved(sender As Object, e As SplitterEventArgs) Handles SplitContainer2.SplitterMoved
        SplitContainer2.Refresh()
    End Sub
    ''' <summary>
    ''' Leaving the catalog clears its selection and the description text and image shown for the
    ''' selected entry.
    ''' </summary>
    Private Sub TreeViewKatalog_LostFocus(sender As Object, e As EventArgs) Handles TreeViewKatalog.LostFocus
        TreeViewKatalog.SelectedNode = Nothing
        tbCatalogText.Text = ""
        PBCatalog.Image = Nothing
    End Sub
    Private Sub cmd_HideKatalog_Click(sender As Object, e As EventArgs) Handles cmd_HideKatalog.Click
        ShowCatalog(False)
    End Sub
    Private Sub TSB_View_Catalog_Click(sender As Object, e As EventArgs) Handles TSM_View_Catalog.Click
        ShowCatalog(Not TSM_View_Catalog.Checked)
        Refresh()
    End Sub
    ''' <summary>
    ''' Acts only when the requested state differs from the menu check; the check mark and the
    ''' collapsed catalog panel are kept in step.
    ''' </summary>
    Public Sub ShowCatalog(visible As Boolean)
        If TSM_View_Catalog.Checked <> visible Then
            TSM_View_Catalog.Checked = visible

            If TSM_View_Catalog.Checked = True Then
                SplitContainer2.Panel2Collapsed = False
            Else
                SplitContainer2.Panel2Collapsed = True
            End If
        End If
    End Sub
#End Region

#End Region

    ''' <summary>
    ''' Only a left-button drag of a node whose name starts with "PC_", "DP_", "PN_" or "IOL" is
    ''' offered, as a copy. Any error while reading the name ends the handler without a drag.
    ''' </summary>
    Private Sub TreeViewKatalog_ItemDrag(sender As Object, e As ItemDragEventArgs) Handles TreeViewKatalog.ItemDrag
        TreeViewKatalog.SelectedNode = e.Item
        If e.Button = MouseButtons.Left Then
            On Error Resume Next
            Dim type As String
            type = Mid(TreeViewKatalog.SelectedNode.Name, 1, 3)
            If Err.Number > 0 Then Exit Sub
            If type = "PC_" Or type = "DP_" Or type = "PN_" Or type = "IOL" Then DoDragDrop(e.Item, DragDropEffects.Copy)
        End If
    End Sub

    ''' <summary>
    ''' Wraps the drop in an event object like the menu handlers; unlike TSM_New_Click it does not
    ''' drain EventQueue here.
    ''' </summary>
    Private Sub TreeViewTopologie_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles TreeViewTopologie.DragDrop
        With New CEventTreeViewTopologie_DragDrop
            .s = sender
            .e = e

            .TryCall()

        End With


    End Sub

End Class
