' Main MDI window of the IO-Link device tool, which decides at startup how the program runs and
' then hosts every master and device child form. Load reads the command-line argument and takes
' one of three paths: an install or uninstall run that does its file and registration work and
' ends, a TCI run that builds a project from a parameter file and locks the configuration, or a
' normal start. It then restores the window layout from Ini and wires the catalog and topology
' controls to ChangeMaster, ChangeDevice and Selected, which add or remove masters and ports and
' open their forms. Each open child form is recorded in frmCollection under its project id, and a
' tab in TC carries the same name, so tab events and frmClosing can find the entry again.
' Settings, the login timestamp and the recent-project list live in Ini and are written back when
' the form closes.
Imports IOLDT_C.modCommon
Imports System.Xml
Imports System.IO

Public Class frmMain
    ''' <summary>
    ''' VB Collection of clsMDI entries, one per open child form, keyed by the form's ProjectId and
    ''' indexed from 1. The tab that mirrors each entry has the same key as its Name.
    ''' </summary>
    Private frmCollection As New Collection
    ''' <summary>
    ''' Assigned only on the /TCI_Debug and parameter-file paths of Load. MS_File_Reset, which uses
    ''' it, is made visible only on those same two paths.
    ''' </summary>
    Private TCI As IOLDT_T.clsTCI
    Private MDILogFile As New frmLogFile

    ''' <summary>
    ''' Starts True so that user-role combo events raised while Load fills the form are ignored.
    ''' Load clears it at its end, and SetUserText and LoginStatus set it again while they change
    ''' the combo themselves.
    ''' </summary>
    Private DoNothing As Boolean = True
    ''' <summary>
    ''' Drag state for resizing SC from the catalog and topology controls: SCSizing is set on
    ''' MouseDown and cleared on MouseUp, MeWidth holds the form width at drag start, and SCWidth
    ''' holds the width to restore after a collapse.
    ''' </summary>
    Private SCSizing As Boolean = False
    Private SCSizingX1 As Integer
    Private MeWidth As Integer
    Private SCWidth As Integer
    ''' <summary>
    ''' Raises NewProgramInstance when another instance starts, and provides the ClosePrevious check
    ''' that Load runs first.
    ''' </summary>
    Private WithEvents NP As New clsNewProgramInstance
    ''' <summary>
    ''' Set by NewProgramInstanceComesUp and read by TimerCloseCmd_Tick, which then shuts the
    ''' program down.
    ''' </summary>
    Private CloseCmd As Boolean = False

    Private Enum eFormType
        Device
        Master
    End Enum
    ''' <summary>
    ''' Bookkeeping for one open child form. A device entry sets frmD and MyMaster; a master entry
    ''' sets frmM and leaves MyMaster as Nothing, which is why the loops that close device forms
    ''' test frmType before they read MyMaster.ProjectId.
    ''' </summary>
    Private Class clsMDI
        Public ProjectId As String = ""
        Public frmType As eFormType
        Public frmD As frmDevice = Nothing
        Public MyMaster As IOLDT_D.Device_Interface.clsMyMaster = Nothing
        Public frmM As frmMaster = Nothing
        Public CommRef As String = ""

        Public Sub New(ByVal pProjectId As String, ByVal pfrmType As eFormType, ByRef pfrmD As frmDevice, ByRef pMyMaster As IOLDT_D.Device_Interface.clsMyMaster, ByRef pfrmM As frmMaster, ByVal pCommRef As String)
            ProjectId = pProjectId
            frmType = pfrmType
            frmD = pfrmD
            MyMaster = pMyMaster
            frmM = pfrmM
            CommRef = pCommRef
        End Sub

    End Class
    ''' <summary>
    ''' Returns the identifier when an entry with that ProjectId exists, otherwise "". Only
    ''' ProjectId is compared and frmType is not used, so master ids (14 characters) and device ids
    ''' (19 characters) are told apart only by their values.
    ''' </summary>
    Private Function FindOpenFormId(ByVal frmType As eFormType, ByVal Identifier As String) As String
        Dim CMDI As clsMDI

        For i As Integer = 1 To frmCollection.Count
            CMDI = frmCollection(i)

            If CMDI.ProjectId = Identifier Then
                Return CMDI.ProjectId
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Linear search of frmCollection by ProjectId. It returns Nothing when no form is open for
    ''' that id, and several callers dereference the result without checking it.
    ''' </summary>
    Private Function GetMDI(ByVal Projectid As String) As clsMDI
        Dim CMDI As clsMDI

        For i As Integer = 1 To frmCollection.Count
            CMDI = frmCollection(i)
            If CMDI.ProjectId = Projectid Then
                Return CMDI
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Startup order matters: the single-instance check comes first, then install cleanup, Startup,
    ''' the UDP channel, menus and language. Install and uninstall end the program before any login
    ''' or project is set up. TCI project creation comes after the login, and window geometry is
    ''' restored last, with the form hidden until the end.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' When ClosePrevious returns False, the program ends immediately without building the
        ' form.
        If Not NP.ClosePrevious Then
            End
        End If

        ' An install run first deletes the stored ini, the device GUI catalog and the Temp folder,
        ' so that Startup rebuilds them from defaults.
        If Command() = "/TCI_Install" Then
            If My.Computer.FileSystem.FileExists(IOLDT_C.modCommon.PathUserData & "\IO-Link Device Tool - ini.xml") Then
                My.Computer.FileSystem.DeleteFile(IOLDT_C.modCommon.PathUserData & "\IO-Link Device Tool - ini.xml")
            End If
            If My.Computer.FileSystem.FileExists(IOLDT_C.modCommon.PathUserData & "\Devices\DeviceGUICatalog.xml") Then
                My.Computer.FileSystem.DeleteFile(IOLDT_C.modCommon.PathUserData & "\Devices\DeviceGUICatalog.xml")
            End If
            ' The imported-master folder is kept only when the add-in flags include
            ' CustomFeatureMasterImport; otherwise it is deleted with all its contents.
            If CBool(IOLDT_C.modCommon.Custom.AddIn.C8 And IOLDT_C.modCommon.Custom.AddIn.CustomFeatureMasterImport) = False Then
                If My.Computer.FileSystem.DirectoryExists(IOLDT_C.modCommon.PathUserData & "\Devices\Master") Then
                    My.Computer.FileSystem.DeleteDirectory(IOLDT_C.modCommon.PathUserData & "\Devices\Master", FileIO.DeleteDirectoryOption.DeleteAllContents)
                End If
            End If
            If My.Computer.FileSystem.DirectoryExists(IOLDT_C.modCommon.PathUserData & "\Temp") Then
                My.Computer.FileSystem.DeleteDirectory(IOLDT_C.modCommon.PathUserData & "\Temp", FileIO.DeleteDirectoryOption.DeleteAllContents)
            End If
        End If

        Startup()

        ' An uninstall run gets no log window and does not start a log session.
        If Command() <> "/TCI_Uninstall" Then
            MDILogFile.MdiParent = Me
            WriteLog("", IOLDT_C.modCommon.eWriteLog.NewSession)
        End If

        Visible = False

        ' The program cannot run without the UDP channel, so a failed Open shows an error and
        ' ends.
        If Not LLI_UDP.Open() Then
            MsgBox(msg("UPDOpenError", "The communication is blocked by another program. Please close the other program."), MsgBoxStyle.Critical, cTitel)
            End
        End If

        If IsNothing(Custom.AddIn) Then
            End
        End If

        ' The master-import menu entry follows the same add-in flag test that decides whether the
        ' master folder survives an install.
        If (Custom.AddIn.C8 And Custom.AddIn.CustomFeatureMasterImport) > 0 Then
            MS_Options_ImportIOLM.Visible = True
        Else
            MS_Options_ImportIOLM.Visible = False
        End If

        ' The firmware-update entries appear only when the update batch file sits next to the
        ' executable; MS_FWUpdate1_Click runs that same file.
        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\Start Update 2.0.2.bat") Then
            MS_FWUpdate.Visible = True
            MS_FWUpdate1.Visible = True
            MS_Help_Sep2.Visible = True
        End If
        If Custom.AddIn.C3 = "ELNERO TE GmbH" Then
            MS_SWUpdate.Visible = True
            MS_Help_Sep2.Visible = True
        End If


        ' The registry refresh entry is shown only when the registration helper executable exists
        ' in the program folder.
        MS_Options_UpdateRegistryTCI.Visible = My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\IO-Link Device Tool - Reg.exe")

        SetLanguageOptions(Ini.Language)


        ' Both maintenance branches end the program here. The install branch registers TCI with
        ' the master catalog, sets TCI_Installation and saves it, then installs USB and the UDP
        ' layer. The uninstall branch removes the TCI registration and the user and program data
        ' files.
        Select Case Command()
            Case "/TCI_Install"
                Dim CTCI As New IOLDT_T.clsTCI(Ini)
                CTCI.Install(MCtg_BL, IOLDT_C.modCommon.Custom.AddIn.C5)
                Ini.TCI_Installation = True
                Ini.Write_Ini()
                Dim usb As New IOLDT_CIUSB.clsUSBInstall
                usb.InstallUSB()
                LLI_UDP.Install()
                End
            Case "/TCI_Uninstall"

                MsgBox(msg("UninstallCloseApplication", "Please close other applications like TIA Portal if they call this tool"), MsgBoxStyle.Exclamation, cTitel)
                Dim CTCI As New IOLDT_T.clsTCI(Ini)
                CTCI.Uninstall(IOLDT_C.modCommon.Custom.AddIn.C5)
                If My.Computer.FileSystem.FileExists(IOLDT_C.modCommon.PathUserData & "\IO-Link Device Tool - ini.xml") Then
                    My.Computer.FileSystem.DeleteFile(IOLDT_C.modCommon.PathUserData & "\IO-Link Device Tool - ini.xml")
                End If
                If My.Computer.FileSystem.FileExists(IOLDT_C.modCommon.PathUserData & "\Devices\DeviceGUICatalog.xml") Then
                    My.Computer.FileSystem.DeleteFile(IOLDT_C.modCommon.PathUserData & "\Devices\DeviceGUICatalog.xml")
                End If
                If My.Computer.FileSystem.DirectoryExists(IOLDT_C.modCommon.PathUserData & "\Temp") Then
                    My.Computer.FileSystem.DeleteDirectory(IOLDT_C.modCommon.PathUserData & "\Temp", FileIO.DeleteDirectoryOption.DeleteAllContents)
                End If
                If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\IO-Link Device Tool - PID.xml") Then
                    My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "\IO-Link Device Tool - PID.xml")
                End If
                If My.Computer.FileSystem.DirectoryExists(My.Application.Info.DirectoryPath & "\Devices") Then
                    My.Computer.FileSystem.DeleteDirectory(My.Application.Info.DirectoryPath & "\Devices", FileIO.DeleteDirectoryOption.DeleteAllContents)
                End If
                End
            Case Else
        End Select

        If Not Ini.DisableSplashScreen Then
            Custom.AddIn.C4(0)
        End If

        ' A non-empty CheckValidity string is shown as the error message and stops the program.
        If Custom.CheckValidity <> "" Then
            MsgBox(Custom.CheckValidity, MsgBoxStyle.Critical, cTitel)
            End
        End If

        If Not Ini.DisableLogin Then
            ' The login dialog is required only when the idle time since the last exit reaches
            ' PWTime minutes. For example, with PWTime = 5 it appears once 300 seconds or more
            ' have passed since ExitTime; a result of role None ends the program.
            Dim LoginAge As TimeSpan = Now - Ini.ExitTime
            If LoginAge.TotalSeconds >= Ini.PWTime * 60 Then
                frmLogin.RequiredUser = Ini.UserRole
                frmLogin.ShowDialog()
                If Ini.UserRole = IOLDT_D.Device_Interface.eUserRole.None Then End
            End If
        End If

        SetUserText()
        ' /TCI_Debug replays the copy of the parameter file named in TCI_LastCall that debug mode
        ' keeps in PathUserData\Temp. An empty command line starts normally. Any other argument
        ' that does not begin with "/REM " is taken as a parameter file path. Both TCI paths need
        ' TCI_Installation and end the program otherwise.
        Select Case Command()
            Case "/TCI_Debug"
                If Not Ini.TCI_Debug Then
                    Ini.TCI_Debug = True
                    Ini.Write_Ini()
                End If
                ' Without a prior TCI installation, /TCI_Debug ends the program silently.
                If Ini.TCI_Installation Then
                    TCI = New IOLDT_T.clsTCI(Ini)

                    ' The saved last-call argument may be quoted, so the quotes are removed before
                    ' GetFile takes its file name. That name is looked up in the Temp folder and
                    ' passed with a leading "/" to ReadTPF.
                    If Not TCI.ReadTPF("/" & PathUserData & "\Temp\" & GetFile(Ini.TCI_LastCall.Replace(Chr(34), ""))) Then
                        MsgBox("No debug information from last TCI invocation call", MsgBoxStyle.Critical)
                        End
                    End If
                    CreateTCIProject()
                    MS_File_New.Visible = False
                    MS_File_Open.Visible = False
                    MS_File_SaveAs.Visible = False
                    MS_File_Reset.Visible = True
                    FixedConfiguration = True
                Else
                    End
                End If
            Case ""
            Case Else

                If Mid(Command(), 1, 5) <> "/REM " Then
                    If Ini.TCI_Installation Then

                        TCI = New IOLDT_T.clsTCI(Ini)

                        TCI.CreatePID()

                        ' An exception from ReadTPF is turned into a False result, and its message
                        ' is appended to the error box before the program ends.
                        Dim Res As Boolean = False
                        Dim Err As String = ""
                        Try
                            Res = TCI.ReadTPF(Command())
                        Catch ex As Exception
                            Err = vbNewLine & ": " & ex.Message
                        End Try

                        If Not Res Then
                            MsgBox(msg("ReadTPFError", "System error with reading 'Temporary Parameter File'") & Err, MsgBoxStyle.Critical, cTitel)
                            End
                        End If

                        ' The argument is stored only after a successful read, so a later
                        ' /TCI_Debug run replays the last call that worked.
                        Ini.TCI_LastCall = Command()
                        Ini.Write_Ini()

                        CreateTCIProject()

                        MS_File_New.Visible = False
                        MS_File_Open.Visible = False
                        MS_File_SaveAs.Visible = False
                        MS_File_Reset.Visible = True
                        FixedConfiguration = True
                    Else
                        End
                    End If
                End If

        End Select

        UcCatalog1.Show()
        Text = GetTitel()

        ' The stored size is raised to at least 800 x 640, and a minimized state is replaced by
        ' Normal, so the window never reopens too small or hidden.
        If Ini.WorkbenchWidth < 800 Then Ini.WorkbenchWidth = 800
        If Ini.WorkbenchHeight < 640 Then Ini.WorkbenchHeight = 640
        If Ini.WindowState = FormWindowState.Minimized Then Ini.WindowState = FormWindowState.Normal
        Width = Ini.WorkbenchWidth
        Height = Ini.WorkbenchHeight
        Left = Ini.WorkbenchLeft
        Top = Ini.WorkbenchTop
        ' For a maximized window, the position is reset to the origin before WindowState is
        ' applied.
        If Ini.WindowState = FormWindowState.Maximized Then
            Top = 0
            Left = 0
        End If
        WindowState = Ini.WindowState

        ' A vertical splitter width outside 180..500 is reset to 250, while the horizontal
        ' splitter is clamped to 100..500. For example, 600 gives a width of 250 but a distance of
        ' 500.
        If Ini.VSplitter < 180 Or Ini.VSplitter > 500 Then Ini.VSplitter = 250
        SC.Width = Ini.VSplitter

        If Ini.HSplitter < 100 Then Ini.HSplitter = 100
        If Ini.HSplitter > 500 Then Ini.HSplitter = 500
        SC.SplitterDistance = Ini.HSplitter

        ' The catalog must be initialized before the topology, which receives the callbacks that
        ' open and change masters and ports.
        UcCatalog1.InitializeCatalog(MCtg_UI, DCtg_UI, Ini.sIni, Ini)

        UcTopology1.InitializeTopology(Project, AddressOf ChangeMaster, AddressOf ChangeDevice, AddressOf Selected, LLI_UDP, LLI_USB, Nothing, MCtg_BL, DCtg_BL, FixedConfiguration)
        UcTopology1.ShowTopology()

        ' Reopens the forms of the masters that the loaded project marks as selected.
        For i As Integer = 0 To Project.GetNbOfMasters - 1
            If Project.GetMaster(Project.GetMasterKey(i)).Selected Then
                Selected(Project.GetMasterKey(i))
            End If
        Next

        Set_MS_File_OpenLast()

        If Ini.DisableLogin Then
            MS_Options_LoginState.Visible = False
        End If
        If Ini.UserRole <> IOLDT_D.Device_Interface.eUserRole.Specialist Then
            MS_Options_UserMan.Visible = False
        End If

        ' The form becomes visible and the role combo handlers are enabled only after everything
        ' above has finished.
        Visible = True
        DoNothing = False

        Show()
        BringToFront()

    End Sub
    ''' <summary>
    ''' Builds Project from the TCI parameter data. The returned Warning is a bit set: the TPF bit
    ''' is fatal and ends the program, the GSD and IOLM bits are collected into a single warning
    ''' box, and the Ignore bit is only logged.
    ''' </summary>
    Private Sub CreateTCIProject()
        Dim Warning As Byte
        Dim sMsg As String = ""

        Warning = TCI.CreateProject(Project, DCtg_BL, MCtg_BL, IOLDT_T.clsTCI.eTCIInvocationMode.T)
        If Warning <> 0 Then
            If CBool(Warning And IOLDT_T.clsTCI.eCreateProjectWarning.TPF) Then
                MsgBox(msg("ErrorTPF", "System error reading Temporary Parameter File from the engineering tool"), MsgBoxStyle.Critical, cTitel)
                End
            Else
                ' For example, a Warning with both the GSD and IOLM bits set produces one message
                ' box with two lines.
                If CBool(Warning And IOLDT_T.clsTCI.eCreateProjectWarning.GSD) Then sMsg &= vbNewLine & msg("TCICreateProject_GSDError", "Read GSD related data failed. The master will not be shown in topology.")
                If CBool(Warning And IOLDT_T.clsTCI.eCreateProjectWarning.IOLM) Then sMsg &= vbNewLine & msg("TCICreateProject_noIOLM", "IOLM of master is missing. The master will not be shown in topology.")
                If CBool(Warning And IOLDT_T.clsTCI.eCreateProjectWarning.Ignore) Then WriteLog("IOLM of the selected master is missing or selected master is ignored intentionally", IOLDT_C.modCommon.eWriteLog.Info)
                If sMsg <> "" Then
                    MsgBox(msg("TCICreateProject", "Warning: Read 'Temporary Parameter File' from PLC Engineering Tool:") & sMsg, MsgBoxStyle.Exclamation, cTitel)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sets the role combo to match Ini.UserRole: Specialist is index 0, Maintenance is 1 and
    ''' Operator is 2. MS_CB_UserRole_SelectedIndexChanged casts the selected index straight to
    ''' eUserRole, so this order has to match the enum values. DoNothing keeps the change from
    ''' re-entering that handler.
    ''' </summary>
    Private Sub SetUserText()
        DoNothing = True
        Select Case Ini.UserRole
            Case IOLDT_D.Device_Interface.eUserRole.Operator
                MS_CB_UserRole.SelectedIndex = 2
                MS_CB_UserRole.Text = "Operator"
            Case IOLDT_D.Device_Interface.eUserRole.MaintenanceEngineer
                MS_CB_UserRole.SelectedIndex = 1
                MS_CB_UserRole.Text = "Maintenance"
            Case IOLDT_D.Device_Interface.eUserRole.Specialist
                MS_CB_UserRole.SelectedIndex = 0
                MS_CB_UserRole.Text = "Specialist"
            Case Else
                MS_CB_UserRole.Text = "-----"
        End Select
        ' Only a Specialist can reach user management.
        MS_Options_UserMan.Visible = (Ini.UserRole = IOLDT_D.Device_Interface.eUserRole.Specialist)
        DoNothing = False
    End Sub
    ''' <summary>
    ''' Shared shutdown path, also called directly (with Nothing arguments) from the Exit menu and
    ''' from the close timer. It stores the layout, saves a changed project, writes the ini and ends
    ''' the process.
    ''' </summary>
    Private Sub frmMain_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' The geometry is skipped while minimized, so the minimized size and position are not
        ' stored for the next start.
        If WindowState <> FormWindowState.Minimized Then
            Ini.VSplitter = SC.Width
            Ini.HSplitter = SC.SplitterDistance
            Ini.WindowState = WindowState
            Ini.WorkbenchWidth = Width
            Ini.WorkbenchHeight = Height
            Ini.WorkbenchLeft = Left
            Ini.WorkbenchTop = Top
        End If
        ' ExitTime is the reference point for the login timeout checks in Load and LoginStatus.
        Ini.ExitTime = Now()
        ' A non-empty project id returned by Save is added to the recent-project list.
        If Project.Changed Then
            Dim SavedProjId As String = Project.Save(Me, True, False, Ini.LastPathSaveAs)
            If SavedProjId <> "" Then
                Ini.NewProject(SavedProjId)
            End If
        End If

        Ini.Write_Ini()

        ' Processes pending messages for about half a second (51 passes of 10 ms) before End ends
        ' the process.
        For i As Integer = 0 To 50
            System.Threading.Thread.Sleep(10)
            Application.DoEvents()
        Next

        End
    End Sub
    Private Sub MS_File_Exit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MS_File_Exit.Click
        frmMain_FormClosed(Nothing, Nothing)
    End Sub
    Private Sub frmMain_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ' Each tab row is 24 pixels high, so three rows of tabs give TC a height of 72.
        TC.Height = 24 * TC.RowCount
        UcCatalog1.Refresh()
        UcTopology1.Refresh()
    End Sub
    ''' <summary>
    ''' Topology callback for a port. CatalogKey names the device type to place on the port; an
    ''' empty CatalogKey removes the current device. ProjectKey is a port id whose first 14
    ''' characters are the master id and whose characters 17 to 19 hold the port number. ctrl skips
    ''' only the delete confirmation.
    ''' </summary>
    Private Sub ChangeDevice(ByVal CatalogKey As String, ByVal ProjectKey As String, ByVal ctrl As Boolean)
        Dim OpenFormProjectId As String
        Dim CMasterI As IOLDT_M.Master_Interface = Project.GetMaster(Mid(ProjectKey, 1, 14))
        ' Val reads the port digits; for example, "002" in characters 17 to 19 gives port 2.
        Dim PortNo As Integer = CInt(Val(Mid(ProjectKey, 17, 3)))
        If Not IsNothing(CMasterI.IOL_Master_Port(PortNo).Device) Then
            ' Replacing a device discards all its data, so the user must confirm, and the port
            ' fields are reset before the new device is built. A No answer leaves the port
            ' unchanged.
            If CatalogKey <> "" Then
                If MsgBox(msg("ChangePort1", "If you change port configuration all data of device") & " '" & CMasterI.IOL_Master_Port(PortNo).DeviceName & "' " & msg("ChangePort2", "will be deleted!" & vbNewLine & "Do you want to continue?"), MsgBoxStyle.YesNo, cTitel) = MsgBoxResult.No Then Exit Sub
                CMasterI.IOL_Master_Port(PortNo).Device = Nothing
                CMasterI.IOL_Master_Port(PortNo).ProductId = ""
                CMasterI.IOL_Master_Port(PortNo).SerialNumber = ""
                CMasterI.IOL_Master_Port(PortNo).UniqueId = Nothing
                CMasterI.IOL_Master_Port(PortNo).SelectedVariantIndex = 0
                CMasterI.IOL_Master_Port(PortNo).DeviceConnected = IOLDT_CI.CI.eDeviceConnected.None
                CMasterI.IOL_Master_Port(PortNo).ConfiguredDeviceID = Nothing
                CMasterI.IOL_Master_Port(PortNo).ConfiguredSerialNumber = ""
                CMasterI.IOL_Master_Port(PortNo).ConfiguredVendorID = Nothing
                CMasterI.IOL_Master_Port(PortNo).DSdata = ""
                CMasterI.IOL_Master_Port(PortNo).DSstate = IOLDT_CI.CI.eDSState.None
            Else
                ' The delete branch also resets InspectionLevel to noCheck; the replace branch
                ' sets it again further down.
                If Not ctrl Then
                    If MsgBox(msg("DeleteDeviceFromPort", "Do you want to delete the device") & " '" & CMasterI.IOL_Master_Port(PortNo).DeviceName & "' ?", MsgBoxStyle.YesNo, cTitel) = MsgBoxResult.No Then Exit Sub
                End If
                CMasterI.IOL_Master_Port(PortNo).Device = Nothing
                CMasterI.IOL_Master_Port(PortNo).ProductId = ""
                CMasterI.IOL_Master_Port(PortNo).SerialNumber = ""
                CMasterI.IOL_Master_Port(PortNo).UniqueId = Nothing
                CMasterI.IOL_Master_Port(PortNo).SelectedVariantIndex = 0
                CMasterI.IOL_Master_Port(PortNo).DeviceConnected = IOLDT_CI.CI.eDeviceConnected.None
                CMasterI.IOL_Master_Port(PortNo).ConfiguredDeviceID = Nothing
                CMasterI.IOL_Master_Port(PortNo).ConfiguredSerialNumber = ""
                CMasterI.IOL_Master_Port(PortNo).ConfiguredVendorID = Nothing
                CMasterI.IOL_Master_Port(PortNo).DSdata = ""
                CMasterI.IOL_Master_Port(PortNo).DSstate = IOLDT_CI.CI.eDSState.None
                CMasterI.IOL_Master_Port(PortNo).InspectionLevel = IOLDT_CI.CI.eInspectionLevel.noCheck
            End If
        End If

        ' The new device takes its variant from the catalog node key. Its configured revision,
        ' device and vendor ids come from the IODD device type, and ProductId comes from the
        ' chosen variant, so SelectedVariantIndex must be set before it is used as an index.
        If CatalogKey <> "" Then

            Dim CurrentDeviceType As IOLDT_DC.clsDeviceType = DCtg_BL.DeviceType(CatalogKey, False)
            Dim nodekey As New IOLDT_GUI.ucCatalog_clsNodeKey
            ' Marks where the variant index used for the new device and its ProductId is taken
            ' from the catalog key.
            CMasterI.IOL_Master_Port(PortNo).SelectedVariantIndex = nodekey.GetCodesFromNode(CatalogKey).VariantIndex
            Dim MyMaster As New IOLDT_D.Device_Interface.clsMyMaster(CMasterI.MasterInstanceData.ProjectId, "", CMasterI.MasterType.GetDeviceName, CMasterI.IOL_Master_Port(PortNo).PortName, CMasterI.IOL_Master_Port(PortNo).PinName, CMasterI.IOL_Master_Port(PortNo).id)
            Dim Dcom As New IOLDT_M.clsDeviceCom(CMasterI.IOL_Master_Port(PortNo), CMasterI.MCI, CMasterI.MasterInstanceData.CommRef, CMasterI.IOL_Master_Port(PortNo).id)
            With CMasterI.IOL_Master_Port(PortNo)
                .Device = New IOLDT_D.clsDevice(CurrentDeviceType, Nothing, CMasterI.IOL_Master_Port(PortNo).SelectedVariantIndex, Dcom, Ini.UserRole, Ini.Language.ToString, MyMaster, DCtg_BL.StdEventCollection, DCtg_BL.StdErrorCollection)
                CMasterI.IOL_Master_Port(PortNo).DSdata = ""
                CMasterI.IOL_Master_Port(PortNo).ConfiguredRevisionID = CurrentDeviceType.IOLCommNetProfile.IOLRevision
                CMasterI.IOL_Master_Port(PortNo).ConfiguredDeviceID = CurrentDeviceType.ProfileBody.DeviceIdentity.deviceId
                CMasterI.IOL_Master_Port(PortNo).ConfiguredVendorID = CurrentDeviceType.ProfileBody.DeviceIdentity.vendorId
                CMasterI.IOL_Master_Port(PortNo).ConfiguredSerialNumber = ""
                CMasterI.IOL_Master_Port(PortNo).DSstate = IOLDT_CI.CI.eDSState.None
                CMasterI.IOL_Master_Port(PortNo).ProductId = CurrentDeviceType.ProfileBody.DeviceIdentity.DeviceVariantCollection(CMasterI.IOL_Master_Port(PortNo).SelectedVariantIndex).productId

                ' Inspection level is raised only when not in fixed configuration and the
                ' plcConfigured bit of MasterConfigState is clear.
                If Not (FixedConfiguration Or (CMasterI.MasterConfigState And IOLDT_CI.CI.eMasterConfigState.plcConfigured) > 0) Then
                    CMasterI.IOL_Master_Port(PortNo).InspectionLevel = IOLDT_CI.CI.eInspectionLevel.CompatibleOrIdentical
                End If
            End With

        Else
            ' After a delete, an open form for that port is closed, found through the port's
            ' project id as the collection key.
            OpenFormProjectId = FindOpenFormId(eFormType.Device, ProjectKey)
            If OpenFormProjectId <> "" Then
                Dim CMDI As clsMDI = frmCollection(ProjectKey)
                CMDI.frmD.Close()
            End If
        End If

        ' The master form is reopened so that its port view reflects the change.
        OpenFormProjectId = FindOpenFormId(eFormType.Master, CMasterI.MasterInstanceData.ProjectId)
        If OpenFormProjectId <> "" Then
            Dim CMDI As clsMDI = frmCollection(OpenFormProjectId)
            CMDI.frmM.reOpen()
        End If

        UcTopology1.ShowTopology()

    End Sub

    ''' <summary>
    ''' Topology callback for masters. A non-empty VendorID creates a new master and opens its form.
    ''' An empty VendorID deletes the master named NodeName, after first closing its device forms
    ''' and then its master form.
    ''' </summary>
    Private Sub ChangeMaster(ByVal VendorID As String, ByVal DeviceID As String, ByVal NodeName As String, ByVal DF As IOLDT_CI.CI_LLI.clsMasterDiscoveryGet, ByVal ctrl As Boolean)
        Dim MDI As clsMDI
        If VendorID <> "" Then
            Dim MasterProjectId As String = Project.CreateNewMaster(VendorID, DeviceID, NodeName, DF)
            UcTopology1.ShowTopology()
            Dim CMasterI As IOLDT_M.Master_Interface = Project.GetMaster(MasterProjectId)
            ' Master entries have no device form and no MyMaster. A master added here gets an
            ' empty CommRef, while Selected stores the instance CommRef.
            MDI = New clsMDI(MasterProjectId, eFormType.Master, Nothing, Nothing, New frmMaster, "")
            MDI.frmM.MdiParent = Me
            MDI.frmM.UcMaster1.Open(CMasterI, MCtg_BL, DCtg_BL, AddressOf frmDevice1_Open, AddressOf frmDevice1_show, AddressOf frmDevice1_Close, AddressOf frmDevice1_changed, AddressOf ImportIODD, FixedConfiguration, Ini.UserRole, Ini.Language.ToString, Ini.IODDLanguage.ToString, Project)
            MDI.frmM.Id(MDI.ProjectId)
            MDI.frmM.Show()
            ' The entry and its tab must share the ProjectId key, because tab selection and
            ' frmClosing look the entry up by the tab Name.
            frmCollection.Add(MDI, MDI.ProjectId)
            ' The tab label is the number found from the 12th character of the id onward, followed
            ' by the device name. For example, a suffix "003" gives "( 3 ) " plus the name.
            Dim sTemp As String = "( " & CInt(Val(Mid(MDI.ProjectId, 12))).ToString & " ) " & CMasterI.MasterType.GetDeviceName

            TC.TabPages.Add(MasterProjectId, sTemp)
            TC.Height = 24 * TC.RowCount


            DirectCast(MDI.frmM, Form).Text = sTemp
            TC.TabPages.Item(TC.TabPages.Count - 1).Name = MDI.ProjectId
            TC.SelectTab(MasterProjectId)
        Else

            Dim dMaster As IOLDT_M.Master_Interface = Project.GetMaster(NodeName)
            Dim dMDI As clsMDI = GetMDI(dMaster.MasterInstanceData.ProjectId)
            If Not IsNothing(dMDI) Then
                Dim Ready As Boolean = True
                ' The scan restarts after each Close, so the index stays valid if closing removes
                ' the entry, as frmClosing does. The loop ends when a full pass finds no device of
                ' this master.
                While Ready
                    Ready = False
                    For i As Integer = 1 To frmCollection.Count
                        MDI = frmCollection(i)
                        If MDI.frmType = eFormType.Device Then
                            If MDI.MyMaster.ProjectId = dMDI.ProjectId Then
                                MDI.frmD.Close()
                                Ready = True
                                Exit For
                            End If
                        End If
                    Next
                End While
                dMDI.frmM.Close()

            End If
            ' The master is removed from the project even when no form was open for it.
            Project.DeleteMaster(NodeName)

            UcTopology1.ShowTopology()
        End If
    End Sub
    ''' <summary>
    ''' Import callback handed to master forms: it starts an IODD import for the given vendor,
    ''' device and revision.
    ''' </summary>
    Private Sub ImportIODD(ByVal VID As Integer, ByVal DID As Integer, ByVal RID As IOLDT_IODI.iIODI.eIOLRevision)
        UcCatalog1.ExecuteImport(IOLDT_GUI.ucCatalog_clsNodeKey.eDeviceType.LogicalDevice, VID, DID, RID)
    End Sub
    ''' <summary>
    ''' A 14-character id is a master: its form is brought to the front, or opened and registered as
    ''' in ChangeMaster. A 19-character id is a port device: its form opens unless the port runs in
    ''' non-standard IO-Link mode. Any other length does nothing.
    ''' </summary>
    Private Sub Selected(ByVal ProjectId As String)
        Dim CMasterI As IOLDT_M.Master_Interface
        Dim OpenFormProjectId As String
        Dim MDI As clsMDI
        If ProjectId.Length = 14 Then
            CMasterI = Project.GetMaster(ProjectId)
            OpenFormProjectId = FindOpenFormId(eFormType.Master, CMasterI.MasterInstanceData.ProjectId)
            If OpenFormProjectId <> "" Then
                ' The collection is indexed with ProjectId, which was passed as the master id, so
                ' the entry found by FindOpenFormId is the one reached here.
                MDI = frmCollection(ProjectId)
                MDI.frmM.BringToFront()
            Else
                MDI = New clsMDI(CMasterI.MasterInstanceData.ProjectId, eFormType.Master, Nothing, Nothing, New frmMaster, CMasterI.MasterInstanceData.CommRef)
                MDI.frmM.MdiParent = Me
                MDI.frmM.UcMaster1.Open(CMasterI, MCtg_BL, DCtg_BL, AddressOf frmDevice1_Open, AddressOf frmDevice1_show, AddressOf frmDevice1_Close, AddressOf frmDevice1_changed, AddressOf ImportIODD, FixedConfiguration, Ini.UserRole, Ini.Language.ToString, Ini.IODDLanguage.ToString, Project)
                MDI.frmM.Id(MDI.ProjectId)
                MDI.frmM.Show()
                frmCollection.Add(MDI, MDI.ProjectId)
                Dim sTemp As String = "( " & Val(Mid(MDI.ProjectId, 12)) & " ) " & CMasterI.MasterType.GetDeviceName

                TC.TabPages.Add(MDI.ProjectId, sTemp)
                TC.Height = 24 * TC.RowCount

                DirectCast(MDI.frmM, Form).Text = sTemp
                TC.TabPages.Item(TC.TabPages.Count - 1).Name = MDI.ProjectId
                TC.SelectTab(ProjectId)
            End If

        End If

        If ProjectId.Length = 19 Then
            Dim CMasterIo As IOLDT_M.Master_Interface = Project.GetMaster(Mid(ProjectId, 1, 14))
            Dim PortNo As Integer = CInt(Val(Mid(ProjectId, 17, 3)))
            If Not IsNothing(CMasterIo) AndAlso Not IsNothing(CMasterIo.IOL_Master_Port(PortNo).Device) Then
                ' Parametrization is refused for a port configured as IOLNonStandardPort, and the
                ' user is told why.
                If CMasterIo.IOL_Master_Port(PortNo).PortMode <> IOLDT_CI.CI.eConfiguredMode.IOLNonStandardPort Then
                    CMasterIo.MasterConfigState = CMasterIo.MasterConfigState  'Redesign master configstate
                    frmDevice1_Open(CMasterIo.IOL_Master_Port(PortNo).Device, Ini.UserRole)
                Else
                    MsgBox(msg("NoParWithIOLINKFALLBACK", "Parametrization is not available if port is configured to IO-Link FB"), MsgBoxStyle.Information, cTitel)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Marks the project changed and saves to its current file, records the returned project in the
    ''' recent list, and refreshes the menu and title.
    ''' </summary>
    Private Sub MS_File_Save_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MS_File_Save.Click
        Project.Changed = True
        Ini.NewProject(Project.Save(Me, False, False, Ini.LastPathSaveAs))
        Set_MS_File_OpenLast()
        Text = GetTitel()
    End Sub
    ''' <summary>
    ''' Same as Save except for the True third Save argument; the topology is redrawn as well.
    ''' </summary>
    Private Sub MS_File_SaveAs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MS_File_SaveAs.Click
        Project.Changed = True
        Ini.NewProject(Project.Save(Me, False, True, Ini.LastPathSaveAs))
        Set_MS_File_OpenLast()
        Text = GetTitel()
        UcTopology1.ShowTopology()
    End Sub

    ''' <summary>
    ''' The title is the project file name without its extension, four spaces, and the program
    ''' title, or just the program title when there is no file.
    ''' </summary>
    Private Function GetTitel() As String
        If Project.FileName = "" Then Return cTitel
        Return GetFileWOE(Project.FileName) & "    " & cTitel
    End Function

    Private Sub MS_File_Open_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MS_File_Open.Click
        MS_File_OpenLast(0)
    End Sub
    Private Sub MS_File_OpenLast1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MS_File_OpenLast1.Click
        MS_File_OpenLast(1)
    End Sub
    Private Sub MS_File_OpenLast2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MS_File_OpenLast2.Click
        MS_File_OpenLast(2)
    End Sub
    Private Sub MS_File_OpenLast3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MS_File_OpenLast3.Click
        MS_File_OpenLast(3)
    End Sub

    ''' <summary>
    ''' nb = 0 opens through the file dialog; 1 to 3 open ProjectsLastOpen(nb - 1), matching the
    ''' order of the recent-files menu built by Set_MS_File_OpenLast.
    ''' </summary>
    Private Sub MS_File_OpenLast(ByVal nb As Integer)
        ' Goes through the New handler first, so a changed project is saved and all forms are
        ' closed before the other project loads.
        MS_File_New_Click(Nothing, Nothing)
        Dim import As Boolean
        If nb = 0 Then
            ' import is passed ByRef, so OpenDialog or OpenProject can set it.
            Ini.NewProject(Project.OpenDialog(Ini.LastPathSaveAs, Ini.UserRole, import))
        Else
            Ini.NewProject(Project.OpenProject(Ini.ProjectsLastOpen(nb - 1), Ini.UserRole, import))
        End If

        Set_MS_File_OpenLast()
        Text = GetTitel()
        UcTopology1.ShowTopology()
        UcCatalog1.ReloadCatalog()
        Dim DeviceId As String
        ' Reopens the master and device forms that the loaded project marks as selected.
        For i As Integer = 0 To Project.GetNbOfMasters - 1
            If Project.GetMaster(Project.GetMasterKey(i)).Selected Then
                Selected(Project.GetMasterKey(i))
            End If
            For j As Integer = 0 To Project.GetMaster(Project.GetMasterKey(i)).GetNbOfPorts - 1
                If Not IsNothing(Project.GetMaster(Project.GetMasterKey(i)).IOL_Master_Port(j).Device) Then
                    If Project.GetMaster(Project.GetMasterKey(i)).IOL_Master_Port(j).Device.Selected Then
                        DeviceId = Project.GetMaster(Project.GetMasterKey(i)).IOL_Master_Port(j).Device.ProjectId
                        Selected(DeviceId)
                    End If
                End If
            Next
        Next
        ' When the open reported an import, the TCI registration is renewed with the master
        ' catalog.
        If import Then
            Dim CTCI As New IOLDT_T.clsTCI(Ini)
            CTCI.Install(MCtg_BL, IOLDT_C.modCommon.Custom.AddIn.C5)
        End If
    End Sub
    ''' <summary>
    ''' Drops recent-project entries whose files no longer exist, then shows up to three of them. In
    ''' fixed configuration the recent list is hidden completely.
    ''' </summary>
    Private Sub Set_MS_File_OpenLast()
        If FixedConfiguration Then
            MS_File_Sep2.Visible = False
            MS_File_OpenLast1.Visible = False
            MS_File_OpenLast2.Visible = False
            MS_File_OpenLast3.Visible = False
            Exit Sub
        End If

        Dim i As Integer = 0
        ' After a removal, i is not advanced, so the entry shifted into place is checked too. For
        ' example, ["a", "b", "c"] with "b" missing becomes ["a", "c"].
        While i <= Ini.ProjectsLastOpen.Length - 1
            If Not My.Computer.FileSystem.FileExists(Ini.ProjectsLastOpen(i)) Then
                For k As Integer = i + 1 To Ini.ProjectsLastOpen.Length - 1
                    Ini.ProjectsLastOpen(k - 1) = Ini.ProjectsLastOpen(k)
                Next
                ' Shrinks the array by one. A one-element array shrinks to length 0, because ReDim
                ' with upper bound -1 gives an empty array.
                ReDim Preserve Ini.ProjectsLastOpen(Ini.ProjectsLastOpen.Length - 2)
            Else
                i += 1
            End If
        End While

        ' Four or more entries still show only the first three.
        Select Case Ini.ProjectsLastOpen.Length
            Case 0
                MS_File_Sep2.Visible = False
                MS_File_OpenLast1.Visible = False
                MS_File_OpenLast2.Visible = False
                MS_File_OpenLast3.Visible = False
            Case 1
                MS_File_Sep2.Visible = True
                MS_File_OpenLast1.Visible = True
                MS_File_OpenLast1.Text = GetFileWOE(Ini.ProjectsLastOpen(0))
                MS_File_OpenLast2.Visible = False
                MS_File_OpenLast3.Visible = False
            Case 2
                MS_File_Sep2.Visible = True
                MS_File_OpenLast1.Visible = True
                MS_File_OpenLast1.Text = GetFileWOE(Ini.ProjectsLastOpen(0))
                MS_File_OpenLast2.Visible = True
                MS_File_OpenLast2.Text = GetFileWOE(Ini.ProjectsLastOpen(1))
                MS_File_OpenLast3.Visible = False
            Case Else
                MS_File_Sep2.Visible = True
                MS_File_OpenLast1.Visible = True
                MS_File_OpenLast1.Text = GetFileWOE(Ini.ProjectsLastOpen(0))
                MS_File_OpenLast2.Visible = True
                MS_File_OpenLast2.Text = GetFileWOE(Ini.ProjectsLastOpen(1))
                MS_File_OpenLast3.Visible = True
                MS_File_OpenLast3.Text = GetFileWOE(Ini.ProjectsLastOpen(2))
        End Select
    End Sub


    ''' <summary>
    ''' Saves a changed project, closes every child form, then empties the project and redraws.
    ''' </summary>
    Private Sub MS_File_New_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MS_File_New.Click
        If Project.Changed Then
            Ini.NewProject(Project.Save(Me, True, False, Ini.LastPathSaveAs))
            Set_MS_File_OpenLast()
        End If
        CMSTC_CloseAll_Click(Nothing, Nothing)
        Project.Clear()
        UcTopology1.ShowTopology()
        Text = GetTitel()
    End Sub

    Private Delegate Sub dlg_frmDevice1_Open(ByRef D As IOLDT_D.Device_Interface, ByVal UserRole As IOLDT_D.Device_Interface.eUserRole)
    ''' <summary>
    ''' Callback for master forms and the topology. It may arrive on another thread, so it re-enters
    ''' itself on the UI thread through Invoke. If no form is open for the device, it creates and
    ''' registers one; otherwise it only selects the existing tab.
    ''' </summary>
    Private Sub frmDevice1_Open(ByRef D As IOLDT_D.Device_Interface, ByVal UserRole As IOLDT_D.Device_Interface.eUserRole)

        If Me.InvokeRequired Then
            Invoke(New dlg_frmDevice1_Open(AddressOf frmDevice1_Open), D, UserRole)
            Exit Sub
        End If

        If Not IsNothing(D) Then
            Select Case FindOpenFormId(eFormType.Device, D.ProjectId)
                Case ""
                    Dim MDI As New clsMDI(D.ProjectId, eFormType.Device, New frmDevice, D.MyMaster, Nothing, D.MyMaster.GetMyMasterText)
                    MDI.frmD.MdiParent = Me
                    MDI.frmD.open(D, UserRole)
                    Project.Changed = True
                    MDI.frmD.Id(MDI.ProjectId)
                    MDI.frmD.Show()

                    ' Contains guards against a duplicate key, which Collection.Add would reject.
                    If Not frmCollection.Contains(MDI.ProjectId) Then
                        frmCollection.Add(MDI, MDI.ProjectId)
                        TC.TabPages.Add(D.ProjectId, MDI.MyMaster.GetMyMasterAbbrText & " " & D.VariantName)
                        TC.Height = 24 * TC.RowCount
                        DirectCast(MDI.frmD, Form).Text = D.VariantName & " at " & D.MyMaster.GetMyMasterText

                    End If
                    TC.SelectTab(D.ProjectId)
                ' An existing form is only brought forward through its tab; it is not reopened
                ' here.
                Case Else
                    TC.SelectTab(D.ProjectId)
            End Select
        End If
    End Sub

    Private Sub frmDevice1_show()

    End Sub

    ''' <summary>
    ''' Callback from master forms after a device change, so the topology shows the new state.
    ''' </summary>
    Private Sub frmDevice1_changed()
        UcTopology1.ShowTopology()
    End Sub
    Private Delegate Sub dlg_frmDevice1_Close(ByRef D As IOLDT_D.Device_Interface)
    ''' <summary>
    ''' Closes every device form whose master text equals that of D, so all device forms on the same
    ''' master are affected, not only the one for D. It is marshalled to the UI thread like
    ''' frmDevice1_Open.
    ''' </summary>
    Private Sub frmDevice1_Close(ByRef D As IOLDT_D.Device_Interface)

        If Me.InvokeRequired Then
            Invoke(New dlg_frmDevice1_Close(AddressOf frmDevice1_Close), D)
            Exit Sub
        End If

        For i As Integer = 1 To frmCollection.Count
            Dim MDI As clsMDI = frmCollection(i)
            If MDI.frmType = eFormType.Device Then
                If D.MyMaster.GetMyMasterText = MDI.MyMaster.GetMyMasterText Then
                    MDI.frmD.Close()
                    UcTopology1.ShowTopology()
                End If
            End If
            ' The For bound is fixed when the loop starts. Comparing i with the live Count stops
            ' the loop once it reaches the current end.
            If i = frmCollection.Count Then
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' The tab Name is the collection key. A device form is reopened before it comes to the front,
    ''' while a master form is only brought forward.
    ''' </summary>
    Private Sub TabControl1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TC.SelectedIndexChanged
        If TC.SelectedIndex > -1 Then
            Dim MDI As clsMDI = frmCollection(TC.TabPages(TC.SelectedIndex).Name)
            If Not IsNothing(MDI.frmD) Then
                MDI.frmD.reopen()
                MDI.frmD.BringToFront()
            Else
                MDI.frmM.BringToFront()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Closes the form of the tab under the context menu. For a master, its device forms are closed
    ''' first, with the same restart loop as ChangeMaster.
    ''' </summary>
    Private Sub CMSTC_Close_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMSTC_Close.Click
        Dim MDI As clsMDI = GetMDI(TC.SelectedTab.Name)
        If Not IsNothing(MDI.frmD) Then
            MDI.frmD.Close()
        End If
        ' Marks where the master case starts: its device forms are closed before the master form
        ' itself.
        If Not IsNothing(MDI.frmM) Then
            Dim Ready As Boolean = True
            While Ready
                Ready = False
                For i As Integer = 1 To frmCollection.Count
                    Dim CMDI As clsMDI = frmCollection(i)
                    If CMDI.frmType = eFormType.Device Then
                        If CMDI.MyMaster.ProjectId = MDI.ProjectId Then
                            CMDI.frmD.Close()
                            Ready = True
                            Exit For
                        End If
                    End If
                Next
            End While
            MDI.frmM.Close()
        End If

    End Sub

    ''' <summary>
    ''' For a master tab, closes only that master's device forms and leaves the master form open.
    ''' For a device tab, closes that device form.
    ''' </summary>
    Private Sub CMSTC_CloseAllWO_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMSTC_CloseAllWO.Click
        Dim MDI As clsMDI = GetMDI(TC.SelectedTab.Name)
        If Not IsNothing(MDI.frmD) Then
            MDI.frmD.Close()
        End If
        If Not IsNothing(MDI.frmM) Then
            Dim Ready As Boolean = True
            While Ready
                Ready = False
                For i As Integer = 1 To frmCollection.Count
                    Dim CMDI As clsMDI = frmCollection(i)
                    If CMDI.frmType = eFormType.Device Then
                        If CMDI.MyMaster.ProjectId = MDI.ProjectId Then
                            CMDI.frmD.Close()
                            Ready = True
                            Exit For
                        End If
                    End If
                Next
            End While
        End If
    End Sub

    ''' <summary>
    ''' Takes item 1 until the collection is empty. This relies on each Close removing its entry, as
    ''' frmClosing does; otherwise the loop would not end.
    ''' </summary>
    Private Sub CMSTC_CloseAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMSTC_CloseAll.Click
        While frmCollection.Count > 0
            Dim MDI As clsMDI = frmCollection(1)
            Select Case MDI.frmType
                Case eFormType.Device
                    MDI.frmD.Close()
                Case eFormType.Master
                    MDI.frmM.Close()
            End Select
        End While
    End Sub

    ''' <summary>
    ''' Converts the mouse screen position to TC coordinates by subtracting the form position,
    ''' TC.Top and fixed offsets, selects the tab under the pointer, and shows CloseAllWO only for
    ''' master tabs.
    ''' </summary>
    Private Sub CMSTC_Opening(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles CMSTC.Opening
        Dim tr As Point = New Point(Control.MousePosition.X - Left - 10, Control.MousePosition.Y - TC.Top - Top - 32)


        For i As Integer = 0 To TC.TabPages.Count - 1
            If TC.GetTabRect(i).Contains(tr) Then
                TC.SelectedIndex = i
                Dim CMDI As clsMDI = GetMDI(TC.TabPages.Item(i).Name)
                If Not IsNothing(CMDI.frmD) Then
                    CMSTC_CloseAllWO.Visible = False
                End If
                If Not IsNothing(CMDI.frmM) Then
                    CMSTC_CloseAllWO.Visible = True
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Called with a child form's Id when that form closes. For a master, its device forms are
    ''' closed first. Then the tab is removed, the entry's references are cleared, and the entry is
    ''' taken out of frmCollection. Other code depends on this removal, for example the CloseAll
    ''' loop.
    ''' </summary>
    Public Sub frmClosing(ByVal Id As String)
        Dim CMDI As clsMDI = GetMDI(Id)
        ' Closing a master's devices first means no device entry is left whose MyMaster refers to
        ' a master no longer in the collection.
        If CMDI.frmType = eFormType.Master Then
            Dim Ready As Boolean = True
            While Ready
                Ready = False
                For i As Integer = 1 To frmCollection.Count
                    Dim CMDI2 As clsMDI = frmCollection(i)
                    If CMDI2.frmType = eFormType.Device Then
                        If CMDI2.MyMaster.ProjectId = CMDI.ProjectId Then
                            CMDI2.frmD.Close()
                            Ready = True
                            Exit For
                        End If
                    End If
                Next
            End While
        End If
        ' The tab is found by the same Id that keys the collection, and the tab strip height is
        ' recalculated for the remaining rows.
        TC.TabPages.Remove(TC.TabPages(Id))
        TC.Height = 24 * TC.RowCount
        CMDI.CommRef = ""
        CMDI.frmD = Nothing
        CMDI.frmM = Nothing
        CMDI.MyMaster = Nothing
        frmCollection.Remove(Id)
    End Sub
    ''' <summary>
    ''' Keeps the selected tab and the topology highlight in step with the child form that has the
    ''' focus.
    ''' </summary>
    Public Sub frmGotFocus(ByVal Id As String)
        TC.SelectedTab = TC.TabPages(Id)
        UcTopology1.SelectionChanged(Id)
    End Sub

    ''' <summary>
    ''' A press within 5 pixels of the control's left edge starts a splitter drag. A press within 5
    ''' pixels of its right edge collapses SC to 5 pixels and keeps the old width. When SC is
    ''' already collapsed, any press restores the saved width.
    ''' </summary>
    Private Sub UcCatalog1_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles UcCatalog1.MouseDown
        If SC.Width > 5 Then
            If e.X < 5 Then
                Cursor = Cursors.VSplit
                SCSizing = True
                SCSizingX1 = e.X
                MeWidth = Width
            End If
            If e.X >= UcCatalog1.Width - 5 Then
                SCWidth = SC.Width
                SC.Width = 5
                MS_View_Collapse_T_C.Checked = True
            End If
        Else
            ' Restores the width saved at collapse time; the menu check mark follows the same
            ' state.
            SC.Width = SCWidth
            MS_View_Collapse_T_C.Checked = False
        End If
    End Sub
    Private Sub UcCatalog1_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles UcCatalog1.MouseHover
        ' Pointer X relative to SC, from the screen position minus the form left, SC.Left and a
        ' fixed offset; within 5 pixels of the edge it shows the split cursor.
        Dim p As Point = New Point(Control.MousePosition.X - Left - SC.Left - 8, 0)

        If p.X < 5 Then
            Cursor = Cursors.VSplit
        End If
    End Sub

    Private Sub UcCatalog1_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles UcCatalog1.MouseLeave
        Cursor = Cursors.Default
    End Sub

    Private Sub UcCatalog1_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles UcCatalog1.MouseMove
        If SCSizing Then
            ' The new width is the current width minus the pointer X, which becomes negative when
            ' the pointer moves left of the control. For example, width 250 and X -20 give 270,
            ' which is accepted only if it exceeds 180 and MeWidth - 270 also exceeds 180.
            If SC.Width - e.X > 180 And MeWidth - (SC.Width - e.X) > 180 Then SC.Width = SC.Width - e.X
        End If
    End Sub

    Private Sub UcCatalog1_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles UcCatalog1.MouseUp
        Cursor = Cursors.Default
        SCSizing = False
    End Sub
    ''' <summary>
    ''' Same splitter behaviour as the catalog handlers, for presses on the topology control.
    ''' </summary>
    Private Sub UcTopology1_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles UcTopology1.MouseDown
        If SC.Width > 5 Then
            If e.X < 5 Then
                Cursor = Cursors.VSplit
                SCSizing = True
                SCSizingX1 = e.X
                MeWidth = Width
            End If
            If e.X >= UcTopology1.Width - 5 Then
                SCWidth = SC.Width
                SC.Width = 5
                MS_View_Collapse_T_C.Checked = True
            End If
        Else
            SC.Width = SCWidth
            MS_View_Collapse_T_C.Checked = False
        End If
    End Sub
    Private Sub UcTopology1_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles UcTopology1.MouseHover
        Dim p As Point = New Point(Control.MousePosition.X - Left - SC.Left - 8, 0)

        If p.X < 5 Then
            Cursor = Cursors.VSplit

        End If

    End Sub

    Private Sub UcTopology1_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles UcTopology1.MouseLeave
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Same width limits as the catalog drag: both SC and the rest of the window must stay wider
    ''' than 180 pixels.
    ''' </summary>
    Private Sub UcTopology1_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles UcTopology1.MouseMove
        If SCSizing Then
            If SC.Width - e.X > 180 And MeWidth - (SC.Width - e.X) > 180 Then SC.Width = SC.Width - e.X
        End If
    End Sub

    Private Sub UcTopology1_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles UcTopology1.MouseUp
        Cursor = Cursors.Default
        SCSizing = False
    End Sub

    Private Sub TSM_Content_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MS_Content.Click
        ' Opens the language-specific PDF manual from the program folder.
        Dim datei As String = Application.StartupPath & "\" & HelpFile()
        OpenDocument(datei)

    End Sub
    Private Sub TSM_About_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MS_About.Click
        Custom.AddIn.C4(2)
    End Sub
    ''' <summary>
    ''' English and German map to their own PDF; any other language gets the English file name.
    ''' </summary>
    Private Function HelpFile() As String
        Select Case Ini.Language
            Case IOLDT_C.clsText.e_Language.en
                Return CheckHelpFile("IO-Link Device Tool - EN.pdf", "IO-Link Device Tool - EN.pdf")
            Case IOLDT_C.clsText.e_Language.de
                Return CheckHelpFile("IO-Link Device Tool - DE.pdf", "IO-Link Device Tool - DE.pdf")
        End Select
        Return "IO-Link Device Tool - EN.pdf"

    End Function
    ''' <summary>
    ''' Dir returns "" when the file is missing, and then the default name is returned.
    ''' </summary>
    Private Function CheckHelpFile(ByVal HF As String, ByVal DefaultHF As String) As String
        If Dir(Application.StartupPath & "\" & HF) = "" Then
            Return DefaultHF
        End If
        Return HF

    End Function

    ''' <summary>
    ''' Ignored while code is changing the combo. Otherwise LoginStatus applies the chosen role,
    ''' device forms get the new role and are closed, master forms are reopened, and the combo is
    ''' synchronised again.
    ''' </summary>
    Private Sub MS_CB_UserRole_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MS_CB_UserRole.SelectedIndexChanged
        If DoNothing Then Exit Sub
        ' The selected index is cast straight to eUserRole, which relies on the index order set in
        ' SetUserText.
        LoginStatus(CType(MS_CB_UserRole.SelectedIndex, IOLDT_D.Device_Interface.eUserRole))
        For Each CMDI As clsMDI In frmCollection
            Select Case CMDI.frmType
                Case eFormType.Device
                    CMDI.frmD.ChangeLanguageOrUserRole(Ini.Language.ToString, Ini.IODDLanguage.ToString, Ini.UserRole)
                    CMDI.frmD.Close()
                Case eFormType.Master
                    CMDI.frmM.reOpen()
            End Select
        Next
        SetUserText()

    End Sub

    Private Sub MS_CB_UserRole_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MS_CB_UserRole.TextChanged
        ' Mono raises TextChanged before the combo holds the designer's text; no role exists yet.
        If DoNothing Then Exit Sub
        ' Text typed that matches none of the role items is replaced by the current role's text.
        For Each str As String In MS_CB_UserRole.Items
            If str = MS_CB_UserRole.Text Then Exit Sub
        Next
        SetUserText()
    End Sub
    ''' <summary>
    ''' Applies a role change. With login enabled, the dialog appears only once PWTime minutes have
    ''' passed since ExitTime, and a login that ends with role None restores the previous role.
    ''' Inside that window the role stays unchanged and the combo is reset. With login disabled, the
    ''' requested role is taken directly.
    ''' </summary>
    Private Sub LoginStatus(ByVal RequiredUser As IOLDT_D.Device_Interface.eUserRole)
        DoNothing = True
        Dim LoginusrrBefor As IOLDT_D.Device_Interface.eUserRole = Ini.UserRole
        If Not Ini.DisableLogin Then
            ' For example, with PWTime = 10 and ExitTime three minutes ago, no dialog appears and
            ' SetUserText puts the combo back to the current role.
            If (Now - Ini.ExitTime).TotalSeconds >= Ini.PWTime * 60 Then
                frmLogin.RequiredUser = RequiredUser
                frmLogin.ShowDialog()
                If Ini.UserRole = IOLDT_D.Device_Interface.eUserRole.None Then
                    Ini.UserRole = LoginusrrBefor
                End If

            End If
        Else
            ' Without login, any role can be chosen freely.
            Ini.UserRole = RequiredUser
        End If
        SetUserText()
        DoNothing = False
    End Sub

    Private Sub MS_Options_LoginState_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MS_Options_LoginState.Click
        LoginStatus(Ini.UserRole)
    End Sub

    ''' <summary>
    ''' After user management closes, the role text and the login menu entry follow any change to
    ''' Ini.
    ''' </summary>
    Private Sub MS_Options_UserMan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MS_Options_UserMan.Click
        frmUserManagement.init()
        frmUserManagement.ShowDialog()
        SetUserText()
        MS_Options_LoginState.Visible = Not Ini.DisableLogin
    End Sub

    ''' <summary>
    ''' After catalog entries are deleted, the TCI registration is renewed so the engineering side
    ''' sees the changed master catalog.
    ''' </summary>
    Private Sub UcCatalog1_DeleteRequired() Handles UcCatalog1.DeleteRequired
        If UcCatalog1.ExecuteDelete(Project) Then
            Dim CTCI As New IOLDT_T.clsTCI(Ini)
            CTCI.Install(MCtg_BL, IOLDT_C.modCommon.Custom.AddIn.C5)
        End If
    End Sub

    ''' <summary>
    ''' Only an IO-module import changes the master catalog, so only that case renews the TCI
    ''' registration.
    ''' </summary>
    Private Sub UcCatalog1_ImportRequired(ByVal DevType As IOLDT_GUI.ucCatalog_clsNodeKey.eDeviceType) Handles UcCatalog1.ImportRequired
        If UcCatalog1.ExecuteImport(DevType, 0, 0, IOLDT_IODI.iIODI.eIOLRevision.V11) Then
            If DevType = IOLDT_GUI.ucCatalog_clsNodeKey.eDeviceType.IOmodule Then
                Dim CTCI As New IOLDT_T.clsTCI(Ini)
                CTCI.Install(MCtg_BL, IOLDT_C.modCommon.Custom.AddIn.C5)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Menu entry for an IODD import with no preset vendor or device id.
    ''' </summary>
    Private Sub MS_Options_ImportIODD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MS_Options_ImportIODD.Click
        UcCatalog1.ExecuteImport(IOLDT_GUI.ucCatalog_clsNodeKey.eDeviceType.LogicalDevice, 0, 0, IOLDT_IODI.iIODI.eIOLRevision.V11)
    End Sub

    ''' <summary>
    ''' Master import; when it succeeds, the TCI registration is renewed like the other
    ''' master-catalog changes.
    ''' </summary>
    Private Sub MS_Options_ImportIOLM_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MS_Options_ImportIOLM.Click
        If UcCatalog1.ExecuteImport(IOLDT_GUI.ucCatalog_clsNodeKey.eDeviceType.IOmodule, 0, 0, IOLDT_IODI.iIODI.eIOLRevision.V11) Then
            Dim CTCI As New IOLDT_T.clsTCI(Ini)
            CTCI.Install(MCtg_BL, IOLDT_C.modCommon.Custom.AddIn.C5)
        End If
    End Sub
    ''' <summary>
    ''' Switches only when the language actually changes, since SetLanguageOptions closes every
    ''' device form.
    ''' </summary>
    Private Sub MS_Options_EN_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MS_Options_EN.Click
        If Ini.Language <> IOLDT_C.clsText.e_Language.en Then
            SetLanguageOptions(IOLDT_C.clsText.e_Language.en)
        End If
    End Sub
    Private Sub MS_Options_DE_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MS_Options_DE.Click
        If Ini.Language <> IOLDT_C.clsText.e_Language.de Then
            SetLanguageOptions(IOLDT_C.clsText.e_Language.de)
        End If
    End Sub

    ''' <summary>
    ''' Sets both the text language and the IODD language, updates the menu checks, relabels this
    ''' form and its tab menu, closes every device form after passing it the new language, and sets
    ''' the language of both catalogs.
    ''' </summary>
    Private Sub SetLanguageOptions(ByVal Language As IOLDT_C.clsText.e_Language)
        Texts.Language = Language
        Ini.Language = Language
        Ini.IODDLanguage = Language
        Select Case Ini.Language
            Case IOLDT_C.clsText.e_Language.en
                MS_Options_DE.Checked = False
                MS_Options_EN.Checked = True
            Case IOLDT_C.clsText.e_Language.de
                MS_Options_DE.Checked = True
                MS_Options_EN.Checked = False
        End Select
        Texts.SetLanguage(Me)
        Texts.SetLanguageCMS(Me, CMSTC)
        For Each CMDI As clsMDI In frmCollection
            If CMDI.frmType = eFormType.Device Then
                CMDI.frmD.ChangeLanguageOrUserRole(Ini.Language.ToString, Ini.IODDLanguage.ToString, Ini.UserRole)
                CMDI.frmD.Close()
            End If
        Next
        ' The catalog UIs show IODD texts, so they take the IODD language rather than the
        ' interface language.
        DCtg_UI.Language = Ini.IODDLanguage
        MCtg_UI.Language = Ini.IODDLanguage
    End Sub

    ''' <summary>
    ''' Raised by NP when another program instance comes up. It is marshalled to the UI thread, and
    ''' the shutdown is left to the timer tick.
    ''' </summary>
    Private Sub NewProgramInstanceComesUp() Handles NP.NewProgramInstance
        If Me.InvokeRequired Then
            Invoke(New dlg_NewProgramInstanceComesUp(AddressOf NewProgramInstanceComesUp))
            Exit Sub
        End If

        ' The flag and the timer together defer frmMain_FormClosed to the next TimerCloseCmd tick.
        CloseCmd = True
        TimerCloseCmd.Enabled = True
    End Sub
    Private Delegate Sub dlg_NewProgramInstanceComesUp()
    ''' <summary>
    ''' Disables itself before the shutdown, so the close runs only once.
    ''' </summary>
    Private Sub TimerCloseCmd_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerCloseCmd.Tick
        If CloseCmd Then
            TimerCloseCmd.Enabled = False
            frmMain_FormClosed(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Runs the update batch file in quotes so a path with spaces works, and waits until it
    ''' finishes (timeout -1).
    ''' </summary>
    Private Sub MS_FWUpdate1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MS_FWUpdate1.Click
        Dim Cmd As String = My.Application.Info.DirectoryPath & "\Start Update 2.0.2.bat"
        Shell("""" & Cmd & """", AppWinStyle.NormalFocus, True, -1)

    End Sub

    ''' <summary>
    ''' Shows a fixed information text. The menu entry is made visible in Load only when the
    ''' add-in's C3 string matches a fixed value.
    ''' </summary>
    Private Sub MS_SWUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MS_SWUpdate.Click
        Dim App As String = ""
        App &= "Updates for the ELNERO IO-Link Device Tool V4 are available from the ELNERO TE internet fileserver" & vbNewLine
        App &= "URL:              http://files.vendor.example" & vbNewLine
        App &= "User:             updateuser" & vbNewLine
        App &= "Password:    <password>"
        MsgBox(App, MsgBoxStyle.Information, cTitel)
    End Sub

    ''' <summary>
    ''' Available only after a TCI start. It deletes everything under the project file's folder
    ''' while keeping the folder, clears the project, rebuilds it from the TCI data already read,
    ''' and reinitialises the topology and selected masters as Load does.
    ''' </summary>
    Private Sub MS_File_Reset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MS_File_Reset.Click
        If MsgBox(msg("ProjectReset", "Do you really want to reset all project data to default settings?"), MsgBoxStyle.YesNo, cTitel) <> MsgBoxResult.Yes Then Exit Sub

        ' deleteTopDir False keeps the folder itself and empties it.
        DeleteDirectoryContent(GetPath(Project.FileName), False)
        CMSTC_CloseAll_Click(Nothing, Nothing)
        Project.Clear()
        UcTopology1.ShowTopology()
        Text = GetTitel()
        ' The warnings returned by CreateProject are not checked on this path.
        TCI.CreateProject(Project, DCtg_BL, MCtg_BL, IOLDT_T.clsTCI.eTCIInvocationMode.T)

        Text = GetTitel()

        UcTopology1.InitializeTopology(Project, AddressOf ChangeMaster, AddressOf ChangeDevice, AddressOf Selected, LLI_UDP, LLI_USB, Nothing, MCtg_BL, DCtg_BL, FixedConfiguration)
        UcTopology1.ShowTopology()
        For i As Integer = 0 To Project.GetNbOfMasters - 1
            If Project.GetMaster(Project.GetMasterKey(i)).Selected Then
                Selected(Project.GetMasterKey(i))
            End If
        Next

        Visible = True
        DoNothing = False

        Show()
        BringToFront()
    End Sub

    ''' <summary>
    ''' Recursive delete. Files that cannot be deleted are skipped silently, and subfolders are
    ''' emptied and then removed. The folder at path is removed only when deleteTopDir is True. A
    ''' path that does not exist is a no-op.
    ''' </summary>
    Private Sub DeleteDirectoryContent(ByVal path As String, ByVal deleteTopDir As Boolean)
        If Not Directory.Exists(path) Then Exit Sub

        For Each fn As String In Directory.GetFiles(path)
            Try
                File.Delete(fn)
            Catch ex As Exception
            End Try
        Next


        ' Subfolders are always deleted as well; only the top folder follows deleteTopDir.
        For Each Dir As String In Directory.GetDirectories(path)
            DeleteDirectoryContent(Dir, True)
        Next
        ' Directory.Delete without the recursive flag fails on a folder that still holds a file
        ' that could not be deleted, and the error is swallowed, so that folder stays.
        If deleteTopDir Then
            Try
                Directory.Delete(path)
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Toggles the log child window, its ActivateDisplay flag and the menu check mark together.
    ''' </summary>
    Private Sub MS_Options_Log_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MS_Options_Log.Click
        If MDILogFile.Visible Then
            MDILogFile.ActivateDisplay = False
            MDILogFile.Hide()
            MS_Options_Log.Checked = False
        Else
            MDILogFile.ActivateDisplay = True
            MDILogFile.Show()
            MS_Options_Log.Checked = True
        End If
    End Sub


    ''' <summary>
    ''' Re-registers TCI with the current master catalog; the menu entry exists only when the
    ''' registration helper is present.
    ''' </summary>
    Private Sub MS_Options_RefreshRegistryTCI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MS_Options_UpdateRegistryTCI.Click

        Dim CTCI As New IOLDT_T.clsTCI(Ini)
        CTCI.Install(MCtg_BL, IOLDT_C.modCommon.Custom.AddIn.C5)
    End Sub

    ''' <summary>
    ''' Menu version of the collapse: it saves the width before collapsing to 5 pixels and restores
    ''' it on the next click, sharing SCWidth with the mouse handlers.
    ''' </summary>
    Private Sub MS_View_Collapse_T_C_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MS_View_Collapse_T_C.Click
        If Not MS_View_Collapse_T_C.Checked Then
            SCWidth = SC.Width
            SC.Width = 5
            MS_View_Collapse_T_C.Checked = True
        Else
            SC.Width = SCWidth
            MS_View_Collapse_T_C.Checked = False
        End If
    End Sub

End Class
