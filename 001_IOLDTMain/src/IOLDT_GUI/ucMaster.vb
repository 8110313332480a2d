Namespace Global.IOLDT_GUI

    ''' <summary>
    ''' Master panel of a master window: online/offline of the master (clsMasterGoOnline), the
    ''' ports' configuration (mode, inspection level, vendor and device id) and state, and the
    ''' configuration check (clsCheckIOLConfig) with its result dialog. A changed port is written
    ''' to the master at once while online and read back; offline it is written when going online.
    ''' Double-click on a port with a device opens the device window through the main window's
    ''' delegate. The communication answers on its own threads; the panel shows them on its own.
    ''' </summary>
    Public Class ucMaster
        Inherits UserControl

        Private Const cMode As Integer = 1, cInspection As Integer = 2, cVendor As Integer = 3, cDevice As Integer = 4, cName As Integer = 5, cState As Integer = 6, cOnMaster As Integer = 7

        Private WithEvents TS As New ToolStrip With {.GripStyle = ToolStripGripStyle.Hidden}
        Private WithEvents cmdOnline As New ToolStripButton With {.Name = "cmdOnline"}
        Private WithEvents cmdOffline As New ToolStripButton With {.Name = "cmdOffline"}
        Private WithEvents cmdCheckConfig As New ToolStripButton With {.Name = "cmdCheckConfig"}
        Private ReadOnly lblState As New ToolStripLabel With {.Name = "lblState"}
        Private WithEvents Grid As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False,
                                                          .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False, .EditMode = DataGridViewEditMode.EditOnEnter}
        Private M As IOLDT_M.Master_Interface
        Private MCtg_BL As IOLDT_MC.MasterCatalogBLInterface
        Private DCtg_BL As IOLDT_DC.DeviceCatalogBLInterface
        Private Device_GUI_open As IOLDT_M.Master_Interface.dlg_Device_GUI_open
        Private Device_GUI_Close As IOLDT_M.Master_Interface.dlg_Device_GUI_Close
        Private GUI_changed As IOLDT_M.Master_Interface.dlg_GUI_changed
        Private ImportIODD As IOLDT_M.Master_Interface.dlg_ImportIODD
        Private FixedConfiguration As Boolean
        Private UserRole As IOLDT_D.Device_Interface.eUserRole
        Private Language As String
        Private Project As IOLDT_P.clsProject
        Private GoingOffline As Boolean = False
        Private Filling As Boolean = False
        Private CheckDialog As IOLDT_Main.frmCheckIOLConfig
        ''' <summary>
        ''' The panel open now for each master: the communication's callbacks stay bound to the
        ''' panel that went online, also after its window was closed and the master's opened again.
        ''' </summary>
        Private Shared ReadOnly OpenPanels As New Concurrent.ConcurrentDictionary(Of IOLDT_M.Master_Interface, ucMaster)

        Public Sub New()
            TS.Items.AddRange({cmdOnline, cmdOffline, New ToolStripSeparator, cmdCheckConfig, New ToolStripSeparator, lblState})
            For i As Integer = 0 To 7
                Dim C As DataGridViewColumn = If(i = cMode Or i = cInspection, New DataGridViewComboBoxColumn With {.FlatStyle = FlatStyle.Flat}, CType(New DataGridViewTextBoxColumn, DataGridViewColumn))
                C.Width = {60, 110, 100, 70, 70, 160, 80, 200}(i)
                C.ReadOnly = Not (i = cMode Or i = cInspection Or i = cVendor Or i = cDevice)
                Grid.Columns.Add(C)
            Next
            CType(Grid.Columns(cInspection), DataGridViewComboBoxColumn).Items.AddRange(InspectionLevels)
            Controls.Add(Grid)
            Controls.Add(TS)
        End Sub

        Public Sub Open(ByVal pM As IOLDT_M.Master_Interface, ByVal pMCtg_BL As IOLDT_MC.MasterCatalogBLInterface, ByVal pDCtg_BL As IOLDT_DC.DeviceCatalogBLInterface,
                        ByVal pDevice_GUI_open As IOLDT_M.Master_Interface.dlg_Device_GUI_open, ByVal Device_GUI_show As IOLDT_M.Master_Interface.dlg_Device_GUI_show,
                        ByVal pDevice_GUI_Close As IOLDT_M.Master_Interface.dlg_Device_GUI_Close, ByVal pGUI_changed As IOLDT_M.Master_Interface.dlg_GUI_changed,
                        ByVal pImportIODD As IOLDT_M.Master_Interface.dlg_ImportIODD, ByVal pFixedConfiguration As Boolean, ByVal pUserRole As IOLDT_D.Device_Interface.eUserRole,
                        ByVal pLanguage As String, ByVal IODDLanguage As String, ByVal pProject As IOLDT_P.clsProject)
            M = pM
            MCtg_BL = pMCtg_BL
            DCtg_BL = pDCtg_BL
            Device_GUI_open = pDevice_GUI_open
            Device_GUI_Close = pDevice_GUI_Close
            GUI_changed = pGUI_changed
            ImportIODD = pImportIODD
            FixedConfiguration = pFixedConfiguration
            UserRole = pUserRole
            Language = pLanguage
            Project = pProject
            OpenPanels(M) = Me
            reOpen()
        End Sub

        ''' <summary>
        ''' Shows the ports again, in the current language and for the current role (the main
        ''' window calls it after a change of either).
        ''' </summary>
        Public Sub reOpen()
            If IsNothing(M) Then Exit Sub
            If Not IsNothing(IOLDT_Main.modMain.Ini) Then UserRole = IOLDT_Main.modMain.Ini.UserRole
            cmdOnline.Text = msg("MasterOnline", "Online")
            cmdOffline.Text = msg("MasterOffline", "Offline")
            cmdCheckConfig.Text = msg("MasterCheckConfig", "Check configuration")
            Dim Head() As String = {msg("MasterPort", "Port"), msg("MasterPortMode", "Mode"), msg("MasterInspectionLevel", "Inspection level"), msg("MasterVendorID", "Vendor ID"),
                                    msg("MasterDeviceID", "Device ID"), msg("MasterDevice", "Device"), msg("MasterPortState", "State"), msg("MasterOnMaster", "On the master")}
            For i As Integer = 0 To Head.Length - 1
                Grid.Columns(i).HeaderText = Head(i)
            Next
            Filling = True
            Grid.Rows.Clear()
            For r As Integer = 0 To M.GetNbOfPorts - 1
                Dim P As IOLDT_M.Master_Interface.clsIOL_Master_Port = M.IOL_Master_Port_byRow(r)
                Grid.Rows.Add()
                Dim Row As DataGridViewRow = Grid.Rows(r)
                Row.Tag = P.id
                CType(Row.Cells(cMode), DataGridViewComboBoxCell).Items.AddRange(PortModes(r))
                ShowPort(Row, P)
            Next
            Filling = False
            ShowState()
        End Sub

        ''' <summary>
        ''' The modes the catalog offers for the port's channel (its IO functions).
        ''' </summary>
        Private Function PortModes(ByVal Row As Integer) As String()
            Dim Ch() As IOLDT_MC.clsMasterType.clsIOModuleType.clsIOChannel = M.MasterType.IOModules(0).IOModuleType.IOChannels
            Return Ch(Row Mod Ch.Length).IOFunction.Select(Function(F) F.mode).ToArray
        End Function

        Private Function ModeName(ByVal Row As Integer, ByVal Mode As IOLDT_CI.CI.eConfiguredMode) As String
            For Each N As String In PortModes(Row)
                If CType([Enum].Parse(GetType(IOLDT_CI.CI.eConfiguredMode), N), IOLDT_CI.CI.eConfiguredMode) = Mode Then Return N
            Next
            Return Mode.ToString
        End Function

        Private Sub ShowPort(ByVal Row As DataGridViewRow, ByVal P As IOLDT_M.Master_Interface.clsIOL_Master_Port)
            Dim WasFilling As Boolean = Filling
            Filling = True
            Dim Mode As String = ModeName(Row.Index, P.PortMode)
            Dim Modes As DataGridViewComboBoxCell = CType(Row.Cells(cMode), DataGridViewComboBoxCell)
            If Not Modes.Items.Contains(Mode) Then Modes.Items.Add(Mode)
            Row.Cells(0).Value = P.PortName
            Row.Cells(cMode).Value = Mode
            Row.Cells(cInspection).Value = InspectionName(P.InspectionLevel)
            Row.Cells(cVendor).Value = P.ConfiguredVendorID.ToString
            Row.Cells(cDevice).Value = P.ConfiguredDeviceID.ToString
            Row.Cells(cName).Value = P.DeviceName
            Row.Cells(cState).Value = If(IsOnline(), StateText(P.DeviceConnected), "")
            Dim Locked As Boolean = FixedConfiguration Or UserRole = IOLDT_D.Device_Interface.eUserRole.ObservationRole Or
                                    (IsOnline() And (M.MasterConfigState And 7) <> 0)
            Row.Cells(cMode).ReadOnly = Locked
            Row.Cells(cInspection).ReadOnly = Locked
            Row.Cells(cVendor).ReadOnly = Locked Or Not P.isIOLinkMode
            Row.Cells(cDevice).ReadOnly = Locked Or Not P.isIOLinkMode
            Filling = WasFilling
        End Sub

        Private Sub ShowState()
            Dim Online As Boolean = IsOnline()
            lblState.Text = If(Online, msg("MasterStateOnline", "online"), msg("MasterStateOffline", "offline")) & " " & M.MasterInstanceData.CommRef
            cmdOnline.Enabled = Not Online
            cmdOffline.Enabled = Online
            cmdCheckConfig.Enabled = Online And IsNothing(CheckDialog)
        End Sub

        ''' <summary>
        ''' One name each (the enums give several names to one value).
        ''' </summary>
        Private Shared ReadOnly InspectionLevels() As String = {"NONE", "COMPATIBLE", "IDENTICAL"}

        Private Shared Function InspectionName(ByVal Level As IOLDT_CI.CI.eInspectionLevel) As String
            Return If(Level >= 0 And Level < InspectionLevels.Length, InspectionLevels(Level), Level.ToString)
        End Function

        Private Shared Function StateText(ByVal State As IOLDT_CI.CI.eDeviceConnected) As String
            Select Case State
                Case IOLDT_CI.CI.eDeviceConnected.nc : Return msg("MasterPortNoDevice", "no device")
                Case IOLDT_CI.CI.eDeviceConnected.preoperate : Return msg("MasterPortPreoperate", "preoperate")
                Case IOLDT_CI.CI.eDeviceConnected.operate : Return msg("MasterPortOperate", "operate")
                Case IOLDT_CI.CI.eDeviceConnected.SIO : Return "SIO"
                Case IOLDT_CI.CI.eDeviceConnected.noMasterConnection : Return msg("MasterPortNoMaster", "no master connection")
                Case Else : Return msg("MasterPortUnknown", "unknown")
            End Select
        End Function

        Private Function IsOnline() As Boolean
            Return Not IsNothing(M.MCI) AndAlso M.MCI.IOL_IsConnected
        End Function

        Private Function RowOf(ByVal PortId As Integer) As DataGridViewRow
            For Each R As DataGridViewRow In Grid.Rows
                If CInt(R.Tag) = PortId Then Return R
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Runs a callback of the communication on the panel's thread.
        ''' </summary>
        Private Sub OnUI(ByVal A As Action)
            If IsDisposed Then Exit Sub
            If InvokeRequired Then BeginInvoke(A) Else A()
        End Sub

#Region "Online / offline"

        Private Sub cmdOnline_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOnline.Click
            GoingOffline = False
            lblState.Text = msg("MasterStateConnecting", "connecting ...")
            cmdOnline.Enabled = False
            Dim GO As New IOLDT_M.clsMasterGoOnline(M, AddressOf msg, AddressOf SetCursor)
            GO.GoOnline(AddressOf GoOnlineCon, AddressOf DisconnectCon, AddressOf MasterInfoInd)
        End Sub

        Private Sub cmdOffline_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOffline.Click
            GoingOffline = True
            M.MCI.IOL_DisconnectReq()
            ' A layer may close without calling the disconnect callback (the serial one does).
            If Not IsOnline() Then ShowOffline()
        End Sub

        Private Sub SetCursor(ByVal WaitCursor As Boolean)
            OnUI(Sub() Cursor = If(WaitCursor, Cursors.WaitCursor, Cursors.Default))
        End Sub

        Private Sub GoOnlineCon(ByVal Result As IOLDT_M.Master_Interface.eGoOnlineResult)
            If OpenPanels(M) IsNot Me Then OpenPanels(M).GoOnlineCon(Result) : Exit Sub
            OnUI(Sub() GoOnlineResult(Result))
        End Sub

        ''' <summary>
        ''' Online: the ports' configuration and state are read back from the master. Otherwise the
        ''' reason is shown and the connection, if any, is closed.
        ''' </summary>
        Private Sub GoOnlineResult(ByVal Result As IOLDT_M.Master_Interface.eGoOnlineResult)
            Cursor = Cursors.Default
            If Result = IOLDT_M.Master_Interface.eGoOnlineResult.isOnline Then
                reOpen()
                ReadBack()
                GUI_changed()
            Else
                Dim Text As String = ""
                Select Case Result
                    Case IOLDT_M.Master_Interface.eGoOnlineResult.NoMasterAssigned
                        Text = msg("MasterNoMasterAssigned", "No master is assigned. Add the master from a scan of the topology.")
                    Case IOLDT_M.Master_Interface.eGoOnlineResult.MasterChanged
                        Text = msg("MasterChanged", "Another master answers at this address.")
                    Case IOLDT_M.Master_Interface.eGoOnlineResult.MasterNotAvailable
                        Text = msg("MasterNotAvailable", "The master does not answer.")
                    Case IOLDT_M.Master_Interface.eGoOnlineResult.ConnectionFailed
                        Text = msg("MasterConnectionFailed", "The connection to the master failed.")
                End Select
                If IsOnline() Then GoingOffline = True : M.MCI.IOL_DisconnectReq()
                ShowState()
                If Text <> "" Then MsgBox(Text, MsgBoxStyle.Exclamation, cTitel)
            End If
        End Sub

        ''' <summary>
        ''' The connection ended: asked for (Offline), or lost or never made (the reason is shown).
        ''' </summary>
        Private Sub DisconnectCon(ByRef err As IOLDT_CI.CI.eError)
            If OpenPanels(M) IsNot Me Then OpenPanels(M).DisconnectCon(err) : Exit Sub
            Dim E As IOLDT_CI.CI.eError = err
            OnUI(Sub()
                     ShowOffline()
                     If Not GoingOffline Then MsgBox(msg("MasterConnectionLost", "No connection to the master:") & " " & E.ToString, MsgBoxStyle.Exclamation, cTitel)
                 End Sub)
        End Sub

        ''' <summary>
        ''' Offline: the devices on the ports, the panel and the main window show it.
        ''' </summary>
        Private Sub ShowOffline()
            Cursor = Cursors.Default
            For r As Integer = 0 To M.GetNbOfPorts - 1
                TellDevice(M.IOL_Master_Port_byRow(r), IOLDT_CI.CI.eDeviceConnected.noMasterConnection)
            Next
            reOpen()
            GUI_changed()
        End Sub

        Private Sub MasterInfoInd(ByRef MasterConfigState As Byte)
            If OpenPanels(M) IsNot Me Then OpenPanels(M).MasterInfoInd(MasterConfigState) : Exit Sub
            OnUI(Sub() reOpen())
        End Sub

        ''' <summary>
        ''' Reads every port's configuration and state from the master.
        ''' </summary>
        Private Sub ReadBack()
            For r As Integer = 0 To M.GetNbOfPorts - 1
                ReadBack(M.IOL_Master_Port_byRow(r).id)
            Next
        End Sub

        Private Sub ReadBack(ByVal PortId As Integer)
            M.MCI.IOL_GetPortConfigReq(CUInt(PortId), AddressOf GetPortConfigCon)
            M.MCI.IOL_GetModeReq(CUInt(PortId), AddressOf GetModeCon)
        End Sub

        Private Sub GetPortConfigCon(ByVal Port As UInteger, ByRef PC As IOLDT_CI.CI.clsPortConfig, ByRef err As IOLDT_CI.CI.eError)
            Dim Text As String = If(err = IOLDT_CI.CI.eError.OK AndAlso Not IsNothing(PC), "", err.ToString)
            If Text = "" Then Text = ModeName(0, PC.ConfiguredMode) & ", " & InspectionName(PC.InspectionLevel) & ", " & PC.VendorID & ", " & PC.DeviceID
            OnUI(Sub()
                     Dim R As DataGridViewRow = RowOf(CInt(Port))
                     If Not IsNothing(R) Then R.Cells(cOnMaster).Value = Text
                 End Sub)
        End Sub

        Private Sub GetModeCon(ByVal Port As UInteger, ByRef PortMode As IOLDT_CI.CI.clsPortMode, ByRef err As IOLDT_CI.CI.eError)
            Dim State As IOLDT_CI.CI.eDeviceConnected = If(err = IOLDT_CI.CI.eError.OK AndAlso Not IsNothing(PortMode), PortMode.DeviceConnected, IOLDT_CI.CI.eDeviceConnected.unknown)
            OnUI(Sub()
                     Dim P As IOLDT_M.Master_Interface.clsIOL_Master_Port = M.IOL_Master_Port(CInt(Port))
                     If IsNothing(P) Then Exit Sub
                     If State <> P.DeviceConnected Then TellDevice(P, State)
                     P.DeviceConnected = State
                     Dim R As DataGridViewRow = RowOf(CInt(Port))
                     If Not IsNothing(R) Then R.Cells(cState).Value = StateText(State)
                 End Sub)
        End Sub

        ''' <summary>
        ''' A port's new state reaches its device's window through the device's communication.
        ''' </summary>
        Private Sub TellDevice(ByVal P As IOLDT_M.Master_Interface.clsIOL_Master_Port, ByVal State As IOLDT_CI.CI.eDeviceConnected)
            If Not IsNothing(P.Device) AndAlso Not IsNothing(P.Device.DCI) Then P.Device.DCI.CommStateChanged(State)
        End Sub

#End Region

#Region "Port configuration"

        Private Sub Grid_CurrentCellDirtyStateChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Grid.CurrentCellDirtyStateChanged
            ' A choice in a combo box counts at once, not only when the cell is left.
            If TypeOf Grid.CurrentCell Is DataGridViewComboBoxCell AndAlso Grid.IsCurrentCellDirty Then Grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End Sub

        ''' <summary>
        ''' Takes an edited cell into the port. A device can't stay on a port that no longer runs
        ''' IO-Link: it is taken away (after asking) and its window closed. Online the port is
        ''' written to the master and read back.
        ''' </summary>
        Private Sub Grid_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles Grid.CellValueChanged
            If Filling Or e.RowIndex < 0 Then Exit Sub
            Dim Row As DataGridViewRow = Grid.Rows(e.RowIndex)
            Dim P As IOLDT_M.Master_Interface.clsIOL_Master_Port = M.IOL_Master_Port(CInt(Row.Tag))
            Dim Value As String = CStr(Row.Cells(e.ColumnIndex).Value)
            Select Case e.ColumnIndex
                Case cMode
                    Dim Mode As IOLDT_CI.CI.eConfiguredMode = CType([Enum].Parse(GetType(IOLDT_CI.CI.eConfiguredMode), Value), IOLDT_CI.CI.eConfiguredMode)
                    Dim Before As IOLDT_CI.CI.eConfiguredMode = P.PortMode
                    P.PortMode = Mode
                    If Not P.isIOLinkMode And Not IsNothing(P.Device) Then
                        If MsgBox(msg("ChangePort1", "If you change port configuration all data of device") & " '" & P.DeviceName & "' " & msg("ChangePort2", "will be deleted!" & vbNewLine & "Do you want to continue?"), MsgBoxStyle.YesNo, cTitel) = MsgBoxResult.No Then
                            P.PortMode = Before
                            BeginInvoke(Sub() ShowPort(Row, P))
                            Exit Sub
                        End If
                        Device_GUI_Close(P.Device)
                        P.Device = Nothing
                        P.ConfiguredVendorID = 0
                        P.ConfiguredDeviceID = 0
                        P.InspectionLevel = IOLDT_CI.CI.eInspectionLevel.NONE
                    End If
                Case cInspection
                    P.InspectionLevel = CType([Enum].Parse(GetType(IOLDT_CI.CI.eInspectionLevel), Value), IOLDT_CI.CI.eInspectionLevel)
                Case cVendor
                    P.ConfiguredVendorID = CInt(Val(Value))
                Case cDevice
                    P.ConfiguredDeviceID = CInt(Val(Value))
                Case Else
                    Exit Sub
            End Select
            Project.Changed = True
            BeginInvoke(Sub() ShowPort(Row, P))
            GUI_changed()
            If IsOnline() Then WritePort(P)
        End Sub

        ''' <summary>
        ''' Writes one port's configuration as going online does, then reads it back.
        ''' </summary>
        Private Sub WritePort(ByVal P As IOLDT_M.Master_Interface.clsIOL_Master_Port)
            Dim PC As New IOLDT_CI.CI.clsPortConfig With {.ConfiguredMode = P.PortMode, .ModeDetails = P.PortModeDetails, .ConfiguredRevisionId = P.ConfiguredRevisionID,
                .DeviceID = P.ConfiguredDeviceID, .DSConfigure = P.DSconfigure, .InputLength = P.NbOfInputData, .InspectionLevel = P.InspectionLevel,
                .OutputLength = P.NbOfOutputData, .SerialNumber = P.ConfiguredSerialNumber, .VendorID = P.ConfiguredVendorID, .UniqueID = P.UniqueId, .SA = P.SA}
            M.MCI.IOL_SetPortConfigReq(CUInt(P.id), PC, AddressOf SetPortConfigCon)
        End Sub

        Private Sub SetPortConfigCon(ByVal Port As UInteger, ByRef err As IOLDT_CI.CI.eError)
            Dim E As IOLDT_CI.CI.eError = err
            OnUI(Sub()
                     If E = IOLDT_CI.CI.eError.OK Then
                         ReadBack(CInt(Port))
                     Else
                         Dim R As DataGridViewRow = RowOf(CInt(Port))
                         If Not IsNothing(R) Then R.Cells(cOnMaster).Value = E.ToString
                     End If
                 End Sub)
        End Sub

        Private Sub Grid_DataError(ByVal sender As Object, ByVal e As DataGridViewDataErrorEventArgs) Handles Grid.DataError
            e.Cancel = True
        End Sub

        Private Sub Grid_CellDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles Grid.CellDoubleClick
            If e.RowIndex < 0 Then Exit Sub
            Dim D As IOLDT_D.Device_Interface = M.IOL_Master_Port(CInt(Grid.Rows(e.RowIndex).Tag)).Device
            If Not IsNothing(D) Then Device_GUI_open(D, UserRole)
        End Sub

#End Region

#Region "Check configuration"

        Private Sub cmdCheckConfig_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCheckConfig.Click
            cmdCheckConfig.Enabled = False
            Cursor = Cursors.WaitCursor
            Dim CC As New IOLDT_M.clsCheckIOLConfig
            CC.CheckConfig(M, AddressOf CheckConfigDone, AddressOf CheckIOLConfig_Open, AddressOf CheckIOLConfig_Show, AddressOf CheckIOLConfig_TakeOver, Device_GUI_Close, UserRole, Language, DCtg_BL)
        End Sub

        Private Sub CheckIOLConfig_Open(ByRef IOLM As IOLDT_M.Master_Interface, ByRef RP() As IOLDT_M.Master_Interface.clsIOL_Master_Port)
            Dim Ports() As IOLDT_M.Master_Interface.clsIOL_Master_Port = RP
            Dim Master As IOLDT_M.Master_Interface = IOLM
            Invoke(Sub() CheckDialog = New IOLDT_Main.frmCheckIOLConfig(Master, Ports, ImportIODD))
        End Sub

        Private Sub CheckIOLConfig_Show()
            Invoke(Sub()
                       Cursor = Cursors.Default
                       CheckDialog.Show(FindForm())
                   End Sub)
        End Sub

        ''' <summary>
        ''' Called by the check on its own thread: waits while the dialog is open.
        ''' </summary>
        Private Function CheckIOLConfig_TakeOver() As IOLDT_M.Master_Interface.eTakeOver
            While CheckDialog.Result = IOLDT_M.Master_Interface.eTakeOver.busy
                Threading.Thread.Sleep(100)
            End While
            Return CheckDialog.Result
        End Function

        ''' <summary>
        ''' The check ended (after the dialog, or at once when a port didn't answer).
        ''' </summary>
        Private Sub CheckConfigDone()
            OnUI(Sub()
                     Cursor = Cursors.Default
                     If Not IsNothing(CheckDialog) AndAlso CheckDialog.Result = IOLDT_M.Master_Interface.eTakeOver.takeover Then Project.Changed = True
                     CheckDialog = Nothing
                     reOpen()
                     ReadBack()
                     GUI_changed()
                 End Sub)
        End Sub

#End Region
    End Class
End Namespace
