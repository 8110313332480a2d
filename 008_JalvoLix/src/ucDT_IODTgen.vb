''' <summary>
''' A user control that shows one IO-Link device description, with catalog data, a process data
''' grid, a parameter grid and a scope, and can read and write the device through a master object.
''' Open fills the fields from D and builds both grids through STAB, and GoOnline creates imaster
''' and checks that the connected device matches D. While online, TimerProcessDataRead refreshes
''' process data and TimerDynamic uploads parameters, each as a one-shot timer that re-arms itself.
''' A right-click on a cell stores SelectedRow and SelectedIsVariable, and
''' VariablesContextMenuStrip_Opened and its menu handlers then edit that row's value. Every UI
''' event is wrapped in a nested CEvent subclass whose CallEvent calls the matching method with the
''' suffix 1.
''' </summary>
Public Class ucDT_IODTgen
    ''' <summary>
    ''' Device whose IOD1 description and Config.Port drive every read, write and grid rebuild here;
    ''' Open replaces it with the caller's device.
    ''' </summary>
    Public D As New clsProject.s_Device
    ''' <summary>
    ''' Master connection; it stays Nothing until GoOnline assigns Factory.Create(D), and close,
    ''' Leave and cmdDurtyFlag check it before using it.
    ''' </summary>
    Public imaster As ClsTopMaster
    ''' <summary>
    ''' Holds the row-to-variable tables (VariableInRow, ProcessDataInRow), the WriteDirect mode and
    ''' the edit flags for both grids.
    ''' </summary>
    Public STAB As New clsStructuredTables

    Private DTYPES As New clsDataTypes
    ''' <summary>
    ''' Re-entry guard: it stops a second device read from a parameter click while one is running,
    ''' and lets code set TSM_CB.Text without its change handlers acting on it.
    ''' </summary>
    Private Busy As Boolean = False
    ''' <summary>
    ''' Set True to keep a timer tick from re-arming its timer; each tick sets it back to False when
    ''' it starts, so only a stop set during a tick takes effect.
    ''' </summary>
    Public TimerStop As Boolean = False
    ''' <summary>
    ''' Keeps GoOffline from running twice; GoOnline clears it again.
    ''' </summary>
    Private IsOffline As Boolean = False

    ''' <summary>
    ''' Last combo text that matched an item, which TSM_CB_TextChanged restores when free typing
    ''' yields a non-item.
    ''' </summary>
    Private TSM_CB_Text As String = ""
    ''' <summary>
    ''' Enter in TSM_TB already applied the edit, so the LostFocus that follows must not apply it
    ''' again.
    ''' </summary>
    Private ClosedByCR As Boolean = False
    ''' <summary>
    ''' TSM_TB_Edited closed the menu itself, so the LostFocus caused by that close must not apply
    ''' the edit again.
    ''' </summary>
    Private ClosedByDialog As Boolean = False
    ''' <summary>
    ''' Row index into STAB.VariableInRow when SelectedIsVariable is True, otherwise into
    ''' STAB.ProcessDataInRow; set by the right-click handlers before the menu opens.
    ''' </summary>
    Private SelectedRow As Integer
    Private SelectedIsVariable As Boolean
    ''' <summary>
    ''' Raw enum values in the same order as the TSM_CB items, so SelectedIndex i maps to
    ''' EnumValueInIndex(i).
    ''' </summary>
    Private EnumValueInIndex() As String

    ''' <summary>
    ''' Fills the control for Dev and builds both grids. If the program is already online, it also
    ''' connects, and it switches the main form offline when that fails.
    ''' </summary>
    Public Sub Open(ByRef Dev As clsProject.s_Device)
        ' The Debug tab is removed at every open, so its buttons are not reachable from this
        ' control.
        TabControl1.Controls.RemoveByKey("Debug")
        D = Dev

        SIMULATIONenable = True

        frmMain.MenueControl()
        TabControl1.SelectedTab = TabControl1.TabPages("Common")
        Busy = False


        ' The process data timer is only started after Open, so finding it running here is
        ' reported as an error and the timer is stopped.
        If TimerProcessDataRead.Enabled Then
            TimerProcessDataRead.Enabled = False
            MsgBox("Error: in ucDT_IODTgen (1)", MsgBoxStyle.Critical)
        End If


        'Allgemein
        tbVendorID.Text = "0x" & Microsoft.VisualBasic.Right("000" & Hex(D.CatalogInfo.VendorId), 4)
        ' Pads the hex text on the left and keeps the last digits: VendorId 26 gives Hex "1A",
        ' then "0001A", then "001A", so "0x001A". DeviceId 4660 gives "001234". Wider values keep
        ' only their low digits.
        tbDeviceID.Text = "0x" & Microsoft.VisualBasic.Right("00000" & Hex(D.CatalogInfo.DeviceId), 6)
        tbDeviceName.Text = D.CatalogInfo.ProductName
        tbDeviceText.Text = D.CatalogInfo.ProductText


        ' Logo files are looked up by name under Devices/IO-Link beside the executable. An empty
        ' name or a missing file shows the NoBitmap resource.
        Dim string_start_up_path As String = Application.StartupPath & "/Devices/IO-Link/" & D.CatalogInfo.VendorLogo
        If D.CatalogInfo.VendorLogo <> "" And Dir(string_start_up_path) <> "" Then
            PbVendor.ImageLocation = string_start_up_path
            PbVendor.Load()
        Else
            PbVendor.Image = My.Resources.NoBitmap
        End If

        ' Only the first IODD file entry is shown, and the field keeps its old text when the list
        ' is Nothing or empty.
        If Not IsNothing(D.CatalogInfo.IODD_Files) AndAlso D.CatalogInfo.IODD_Files.Length > 0 Then
            tbIOD.Text = GetFile(D.CatalogInfo.IODD_Files(0).IODD)
        End If

        tbDocumentRevision.Text = D.IOD1.DocumentInfo.DocumentInfo.version
        tbDate.Text = D.IOD1.DocumentInfo.DocumentInfo.releaseDate

        ' Revisions are taken from the first device variant only.
        tbHWRevision.Text = D.IOD1.DeviceIdentity.DeviceVariantCollection(0).hardwareRevision
        tbFWRevision.Text = D.IOD1.DeviceIdentity.DeviceVariantCollection(0).firmwareRevision
        tbBaudrate.Text = D.IOD1.CommNetworkProfile.TransportLayers.PhysicalLayer.baudrate
        tbMinCycleTime.Text = D.IOD1.CommNetworkProfile.TransportLayers.PhysicalLayer.minCycleTime & " µs"

        If D.IOD1.CommNetworkProfile.TransportLayers.PhysicalLayer.sioSupported = CBool("true") Then
            tbSioSupported.Text = msg("yes")
        Else
            tbSioSupported.Text = msg("no")
        End If
        tbVendorName.Text = D.CatalogInfo.VendorName

        tbIOLRevision.Text = D.IOD1.DocumentInfo.ProfileRevision


        string_start_up_path = Application.StartupPath & "/Devices/IO-Link/" & D.CatalogInfo.deviceSymbol
        If D.CatalogInfo.deviceSymbol <> "" And Dir(string_start_up_path) <> "" Then
            PbDevice.ImageLocation = string_start_up_path
            PbDevice.Load()
        Else
            PbDevice.Image = My.Resources.NoBitmap
        End If


        ' The process data grid is built first and the parameter grid second; both attach
        ' VariablesContextMenuStrip so right-clicks can edit cells.
        STAB.WriteProcessDataStructureToGrid(D.IOD1, DGV_ProcessData, VariablesContextMenuStrip)
        STAB.WriteMenuStructureToGrid(D.IOD1, DGV_Parameter, False, VariablesContextMenuStrip, INI.DTini.User)

        UcScope1.New1(Me)
        ' The scope follows the global ONLINE state. GoOnline switches it on again only after the
        ' device check passes.
        UcScope1.GoOnline(ONLINE)
        If ONLINE Then
            If GoOnline() = False Then frmMain.ChangeOnlineStatus(frmMain.eChangeOnlineStatus.GoOffline)
        End If

        LanguageChanged()


        ' Clears the red marking that cmdDurtyFlag_Click1 sets.
        cmdDurtyFlag.BackColor = Color.Transparent
    End Sub


    Public Sub cmd_close_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_close.Click
        Dim ev As New CEventcmd_close_Click
        ev.s = sender
        ev.e = e
        ev.Instance = Me
        ev.TryCall()
    End Sub

    ''' <summary>
    ''' Stops both timers and then runs Handlequeue until EventQueue is empty, so queued events are
    ''' handled before the control hides. All of this is skipped when no master was ever created.
    ''' </summary>
    Public Sub cmd_close_Click1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not IsNothing(Me.imaster) Then
            TimerProcessDataRead.Enabled = False
            TimerDynamic.Enabled = False
            While EventQueue.Count > 0
                Handlequeue()
            End While
        End If
        Hide()

    End Sub

    ''' <summary>
    ''' Texts.SetLanguage translates the control's own texts; the menu items are set one by one from
    ''' msg.
    ''' </summary>
    Public Sub LanguageChanged()
        Texts.SetLanguage(Me.Name, Me)


        TSM_Button.Text = msg("TSM_Button")
        TSM_ButtonCancel.Text = msg("TSM_ButtonCancel")
        TSM_Write.Text = msg("TSM_Write")
        TSM_WriteDirect.Text = msg("TSM_WriteDirect")
        TSM_WriteLastEdited.Text = msg("TSM_WriteLastEdited")

    End Sub

    ''' <summary>
    ''' Leaving the control stops process data polling and the scope. TimerDynamic keeps its state.
    ''' </summary>
    Private Sub ucDT_IODTgen_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Leave
        If Not IsNothing(Me.imaster) Then
            TimerProcessDataRead.Enabled = False

            UcScope1.Halt()

        End If
    End Sub

    Private Sub TabControl1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TabControl1.SelectedIndexChanged
        Dim ev As New CEventTabControl1_SelectedIndexChanged
        ev.s = sender
        ev.e = e
        ev.Instance = Me
        ev.TryCall()
    End Sub

    ''' <summary>
    ''' Sets the timers and the main form's Dynamic button for the tab just selected. Only the
    ''' parameter tab enables the Dynamic button. Dynamic(False) is called before the button is
    ''' disabled, because Dynamic returns at once when the button is already disabled and would
    ''' leave it checked.
    ''' </summary>
    Private Sub TabControl1_SelectedIndexChanged1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If ONLINE Then
            Select Case TabControl1.SelectedTab.Name
                Case "PARAM"
                    UcScope1.Halt()
                    ' Stops process data polling and only enables the Dynamic button, so dynamic
                    ' upload starts only when the user presses it.
                    TimerStop = True
                    TimerProcessDataRead.Enabled = False
                    frmMain.TSB_Dynamic.Enabled = True
                Case "ProcessData"
                    UcScope1.Halt()
                    ' Process data polling runs only while this tab is shown.
                    If ONLINE Then TimerProcessDataRead.Enabled = True
                    Dynamic(False)
                    frmMain.TSB_Dynamic.Enabled = False
                Case Else
                    UcScope1.Halt()
                    TimerStop = True
                    TimerProcessDataRead.Enabled = False
                    Dynamic(False)
                    frmMain.TSB_Dynamic.Enabled = False
            End Select
        Else
            Dynamic(False)
            frmMain.TSB_Dynamic.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Checks or clears the main form's Dynamic button and starts or stops TimerDynamic to match.
    ''' It does nothing while the button is disabled, so callers must run it before they disable the
    ''' button.
    ''' </summary>
    Sub Dynamic(ByVal checked As Boolean)
        If Not frmMain.TSB_Dynamic.Enabled Then Exit Sub
        frmMain.TSB_Dynamic.Checked = checked
        If Not checked Then
            ' Clearing TimerStop alone would not stop a tick already running from re-arming the
            ' timer, so both are set.
            TimerStop = True
            TimerDynamic.Enabled = False
        Else
            TimerDynamic.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Creates the master for D and checks that an IO-Link device matching D's DeviceId is on
    ''' D.Config.Port. On success it starts polling if the process data tab is shown and turns the
    ''' scope on. Each failure path switches the main form offline; the early Exit Function paths
    ''' return False because that is the Boolean default.
    ''' </summary>
    Function GoOnline() As Boolean
        Dim test As clsProject.s_Device.s_IOL_Master_Ports

        IsOffline = False
        ' A Static local keeps its value across calls on this instance, so the simulation download
        ' below runs on the first simulated connect only.
        Static first As Boolean = True

        imaster = Factory.Create(D)

        If IsNothing(imaster) Then
            MsgBox(msg("NoOnline"), MsgBoxStyle.Exclamation)
            GoOnline = False
            frmMain.ChangeOnlineStatus(frmMain.eChangeOnlineStatus.GoOffline)
        Else
            ' Reads the port configuration; only a Pin4 port in IOLINK mode counts as a usable
            ' device connection.
            test = imaster.GetConfig(D.Config.Port)
            If test.Pin4.PortType = clsProject.e_iolink_modes.IOLINK Then
                If Not Custom.IsValidDevice(test.Pin4.DeviceID, test.Pin4.VendorID) Then
                    MsgBox(msg("DeviceNotAllowedInDemo"), MsgBoxStyle.Critical)
                    frmMain.ChangeOnlineStatus(frmMain.eChangeOnlineStatus.GoOffline)
                    Exit Function
                Else
                    ' An empty DeviceID from the port means nothing is attached, so it is reported
                    ' as a disconnect instead of as a different device.
                    If D.CatalogInfo.DeviceId <> test.Pin4.DeviceID Then
                        If test.Pin4.DeviceID <> "" Then
                            MsgBox(msg("ErrorDiffDevice"), MsgBoxStyle.Critical)
                        Else
                            MsgBox(msg("DeviceDisconnected"), MsgBoxStyle.Critical)
                        End If
                        frmMain.ChangeOnlineStatus(frmMain.eChangeOnlineStatus.GoOffline)
                        Exit Function
                    End If
                End If

                ' In simulation the IOD values are downloaded once so that the simulated device
                ' starts with the project's parameters.
                If Project.Simulation = True And first Then
                    Download()
                    first = False
                End If


                If TabControl1.SelectedTab.Name = "ProcessData" Then TimerProcessDataRead.Enabled = True
                UcScope1.GoOnline(True)
                GoOnline = True

            Else
                MsgBox(msg("CantReadConf"), MsgBoxStyle.Critical)
                GoOnline = False
                frmMain.ChangeOnlineStatus(frmMain.eChangeOnlineStatus.GoOffline)
            End If

        End If
        ' Runs on every path that reaches the end, so the Dynamic button is enabled whenever the
        ' program is online and the parameter tab is shown.
        If ONLINE And TabControl1.SelectedTab.Name = "PARAM" Then frmMain.TSB_Dynamic.Enabled = True
    End Function

    ''' <summary>
    ''' Stops both timers and the scope, takes the master offline and rebuilds the parameter grid
    ''' with every edit flag cleared. Repeated calls return at once until GoOnline clears IsOffline.
    ''' </summary>
    Sub GoOffline()
        If IsOffline Then Exit Sub

        TimerStop = True
        TimerProcessDataRead.Enabled = False
        TimerDynamic.Enabled = False


        UcScope1.GoOnline(False)

        If Not IsNothing(imaster) Then
            ' The main form is only told to switch offline here when the master's GoOffline
            ' returns False; IsOffline is then set at the end in both cases.
            If imaster.GoOffline() = False Then
                IsOffline = True
                frmMain.ChangeOnlineStatus(frmMain.eChangeOnlineStatus.GoOffline)
            End If
        End If
        ' Edit flags are reset before the rebuild, so no row keeps its gray "to be written"
        ' marking once offline.
        STAB.ResetRowEditFlags()
        STAB.WriteMenuStructureToGrid(D.IOD1, DGV_Parameter, False, VariablesContextMenuStrip, INI.DTini.User)
        IsOffline = True
    End Sub

    Private Sub DGV_ProcessData_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles DGV_ProcessData.Resize
        ' Column 2 takes the width left after columns 0 and 1 and a 4-pixel margin: a 600-pixel
        ' grid with columns of 200 and 150 gives 246.
        DGV_ProcessData.Columns(2).Width = DGV_ProcessData.Width - 4 - DGV_ProcessData.Columns(1).Width - DGV_ProcessData.Columns(0).Width
    End Sub


    Private Sub DGV_ProcessData_CellClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DGV_ProcessData.CellClick
        Dim ev As New CEventDGV_ProcessData_CellClick
        ev.s = sender
        ev.e = e
        ev.Instance = Me
        ev.TryCall()
    End Sub

    ''' <summary>
    ''' A click on column 0 of a headline row opens or closes its group. The rows after it whose
    ''' menu level is deeper than the clicked row's are the group, and the first row at the same or
    ''' a higher level ends it: with level 1 clicked and following levels 2, 2, 3, 1, three rows
    ''' change.
    ''' </summary>
    Private Sub DGV_ProcessData_CellClick1(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs)
        If e.ColumnIndex = 0 And e.RowIndex >= 0 Then
            Dim mhir As Integer = STAB.GetMenuHir(DGV_ProcessData.Item(0, e.RowIndex).Value)


            If mhir > 0 And STAB.IsHeadline(DGV_ProcessData.Item(0, e.RowIndex).Value) Then
                ' The visibility of the first child, read before toggling, decides the new state
                ' of the whole group: visible children are all hidden, hidden ones all shown.
                Dim vis As Boolean = DGV_ProcessData.Item(0, e.RowIndex + 1).Visible

                STAB.ToggleAufZu(DGV_ProcessData.Item(0, e.RowIndex).Value)


                For i As Integer = e.RowIndex + 1 To DGV_ProcessData.Rows.Count - 1
                    If STAB.GetMenuHir(DGV_ProcessData.Item(0, i).Value) <= mhir Then Exit For
                    DGV_ProcessData.Rows(i).Visible = Not vis
                Next
            End If
        End If
    End Sub

    Private Sub TimerProcessDataRead_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerProcessDataRead.Tick
        Dim ev As New CEventTimerProcessDataRead_Tick
        ev.s = sender
        ev.e = e
        ev.Instance = Me
        ev.TryCall()
    End Sub

    ''' <summary>
    ''' One read cycle of process data. The timer disables itself while it works and re-enables only
    ''' after a successful read with TimerStop still False, so ticks never overlap and a stop
    ''' request ends polling after the current tick.
    ''' </summary>
    Private Sub TimerProcessDataRead_Tick1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Counts ticks across calls; every tenth tick reads index 0, subindex 1 from the device as
        ' a check that it still answers.
        Static cnt As Integer = 0
        Dim _dat() As Byte
        TimerStop = False

        TimerProcessDataRead.Enabled = False

        cnt += 1
        If cnt >= 10 Then
            _dat = imaster.ReadParameter(D.Config.Port, 0, 1)
            ' A Nothing result is treated as a lost device: the control goes offline, the user is
            ' told, and the timer stays off because this path returns before re-arming it.
            If IsNothing(_dat) Then


                Dim _err As ClsIIolinkCommunication.eIOL_Error
                _err = imaster.LastComError

                GoOffline()
                frmMain.ChangeOnlineStatus(frmMain.eChangeOnlineStatus.GoOffline)
                MsgBox(msg("DeviceDisconnected"), MsgBoxStyle.Critical)

                cnt = 0
                Exit Sub
            End If
            cnt = 0

        End If


        ' A failed process data read also takes the control offline and leaves the timer stopped.
        If Not STAB.ReadProcessData(D, DGV_ProcessData, imaster) Then
            GoOffline()
            frmMain.ChangeOnlineStatus(frmMain.eChangeOnlineStatus.GoOffline)
        Else
            If TimerStop = False Then TimerProcessDataRead.Enabled = True
        End If

    End Sub


    Private Sub TimerDynamic_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerDynamic.Tick
        Dim ev As New CEventTimerDynamic_Tick
        ev.s = sender
        ev.e = e
        ev.Instance = Me
        ev.TryCall()
    End Sub

    ''' <summary>
    ''' One dynamic upload of parameter and process data values from the device, using the same self
    ''' re-arming pattern as the process data timer. The main form's LED is lit only while the
    ''' upload runs.
    ''' </summary>
    Private Sub TimerDynamic_Tick1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        TimerStop = False
        TimerDynamic.Enabled = False
        frmMain.TSB_Dynamic_LED.Enabled = True
        If Not STAB.UploadDynamic(D.IOD1, DGV_Parameter, DGV_ProcessData, VariablesContextMenuStrip, imaster, D.Config.Port) Then
            TimerDynamic.Enabled = False
            Dynamic(False)
            GoOffline()
        End If
        ' The project is marked edited after every tick, whether or not the upload succeeded.
        Project.FlagEdited = True

        ' In simulation each cycle is slowed by 200 ms.
        If Project.Simulation = True Then System.Threading.Thread.Sleep(200)
        frmMain.TSB_Dynamic_LED.Enabled = False
        If Not TimerStop Then
            TimerDynamic.Enabled = True
            TimerDynamic.Start()

        End If
    End Sub
    '' End timer dynamic data

    Private Sub DGV_Parameter_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles DGV_Parameter.Resize
        ' Column 4 takes the width left after columns 0 to 3 and a 24-pixel margin.
        DGV_Parameter.Columns(4).Width = DGV_Parameter.Width - 24 - DGV_Parameter.Columns(0).Width - DGV_Parameter.Columns(1).Width - DGV_Parameter.Columns(2).Width - DGV_Parameter.Columns(3).Width
    End Sub

    Private Sub DGV_Parameter_CellClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DGV_Parameter.CellClick
        Dim ev As New CEventDGV_Parameter_CellClick
        ev.s = sender
        ev.e = e
        ev.Instance = Me
        ev.TryCall()
    End Sub

    ''' <summary>
    ''' Column 0 opens or closes a menu group the same way as in the process data grid, and also
    ''' calls MenuAuf for each row shown. While online, column 3 reads the clicked variable's
    ''' current value from the device into the IOD and the grid.
    ''' </summary>
    Private Sub DGV_Parameter_CellClick1(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs)
        If e.ColumnIndex = 0 And e.RowIndex >= 0 Then
            Dim mhir As Integer = STAB.GetMenuHir(DGV_Parameter.Item(0, e.RowIndex).Value)

            ' Unlike the process data grid, any row with a level above 0 toggles, and the last row
            ' is skipped so that reading row + 1 stays inside the grid.
            If mhir > 0 AndAlso e.RowIndex + 1 < DGV_Parameter.RowCount Then
                STAB.ToggleAufZu(DGV_Parameter.Item(0, e.RowIndex).Value)

                ' Here the first child's visibility is read after ToggleAufZu but before any row
                ' changes, so it still shows the state before the click.
                Dim zu As Boolean = DGV_Parameter.Item(0, e.RowIndex + 1).Visible
                For i As Integer = e.RowIndex + 1 To DGV_Parameter.Rows.Count - 1
                    If STAB.GetMenuHir(DGV_Parameter.Item(0, i).Value) <= mhir Then Exit For
                    DGV_Parameter.Rows(i).Visible = Not zu
                    If zu = False Then
                        STAB.MenuAuf(DGV_Parameter.Item(0, i).Value)
                    End If
                Next
            End If
        End If

        '***********************
        '*** Diesen Wert übertragen***
        '***********************

        If e.ColumnIndex = 3 And e.RowIndex >= 0 And ONLINE Then
            If STAB.IsHeadline(DGV_Parameter.Item(0, e.RowIndex).Value) Then Exit Sub

            If Busy Then Exit Sub
            Busy = True
            ' Write-only variables cannot be read back, so the click is ignored for them and Busy
            ' is released first.
            If D.IOD1(STAB.VariableInRow(e.RowIndex).VariableId).accessRights = "wo" Then
                Busy = False
                Exit Sub
            End If

            Dim a As MsgBoxResult = MsgBoxResult.Ok

            ' An edited value that has not been written yet would be overwritten by the read, so
            ' the user must confirm with OK first; Cancel leaves the row unchanged.
            If STAB.VariableInRow(e.RowIndex).Edited Then a = MsgBox(msg("ReadNotAllowed"), MsgBoxStyle.OkCancel)
            If a = MsgBoxResult.Ok Then
                STAB.VariableInRow(e.RowIndex).Edited = False
                Me.Cursor = Cursors.WaitCursor
                Dim cv As clsStructuredTables.s_CheckVariable = STAB.ReadVariableFromDeviceToIOD(D.IOD1, STAB.VariableInRow(e.RowIndex).VariableId, False, imaster, D.Config.Port)

                ' Any error code above 0 stores "####" as the value, so the cell shows the failure
                ' instead of the old value.
                If cv.ErrorCode > 0 Then
                    D.IOD1.VariableValue(STAB.VariableInRow(e.RowIndex).VariableId, 0, False) = "####"
                End If

                STAB.TransferVariableFromIODToDGV(D.IOD1, STAB.VariableInRow(e.RowIndex).VariableId, STAB.VariableInRow, DGV_Parameter, 3, True)

                ' A condition variable decides which other rows exist, so both grids are rebuilt
                ' after its value changes.
                If D.IOD1(STAB.VariableInRow(e.RowIndex).VariableId)._IsCondition Then
                    STAB.WriteProcessDataStructureToGrid(D.IOD1, DGV_ProcessData, VariablesContextMenuStrip)
                    STAB.WriteMenuStructureToGrid(D.IOD1, DGV_Parameter, False, VariablesContextMenuStrip, INI.DTini.User)
                End If
                Me.Cursor = Cursors.Default
            End If
            Busy = False
        End If


    End Sub

    '***********************
    '*** Write arrow ***
    '***********************
    Private Sub TSM_WriteDirect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSM_WriteDirect.Click
        Dim ev As New CEventTSM_WriteDirect_Click
        ev.s = sender
        ev.e = e
        ev.Instance = Me
        ev.TryCall()
    End Sub

    ''' <summary>
    ''' Toggles write-direct mode; WriteLastEdited is only usable while the mode is off. Switching
    ''' it on while rows are still marked edited offers to write them all at once, through the same
    ''' CEvent path as a menu click.
    ''' </summary>
    Private Sub TSM_WriteDirect_Click1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        TSM_WriteDirect.Checked = Not TSM_WriteDirect.Checked
        STAB.WriteDirect = TSM_WriteDirect.Checked
        TSM_WriteLastEdited.Enabled = Not STAB.WriteDirect

        If STAB.WriteDirect Then
            If Not IsNothing(STAB.VariableInRow) Then
                Dim exist As Boolean = False

                For i As Integer = 0 To STAB.VariableInRow.Length - 1
                    exist = exist Or STAB.VariableInRow(i).Edited
                Next

                If exist Then
                    If MsgBox(msg("WriteVariables"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        TSM_WriteLastEdited_Click(Nothing, Nothing)

                    End If
                End If
            End If

        End If

    End Sub
    Private Sub TSM_Write_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSM_Write.Click
        Dim ev As New CEventTSM_Write_Click
        ev.s = sender
        ev.e = e
        ev.Instance = Me
        ev.TryCall()
    End Sub
    Private Sub TSM_Write_Click1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        TSM_Write1()
    End Sub
    ''' <summary>
    ''' Writes the selected row's whole variable from the IOD to the device. On success every edited
    ''' row with the same VariableId is cleared too, because the write covered them all. On failure
    ''' only the selected row is marked gray.
    ''' </summary>
    Private Sub TSM_Write1()
        If STAB.WriteVariableFromIODToDevice(D.IOD1, D.IOD1(STAB.VariableInRow(SelectedRow).VariableId), imaster, D.Config.Port) Then
            STAB.VariableInRow(SelectedRow).Edited = False
            DGV_Parameter.Item(3, SelectedRow).Style.BackColor = Color.White

            ' Delete edited flag for variable with same id
            For i As Integer = 0 To STAB.VariableInRow.Length - 1
                If STAB.VariableInRow(i).Edited And STAB.VariableInRow(i).VariableId = STAB.VariableInRow(SelectedRow).VariableId Then
                    STAB.VariableInRow(i).Edited = False
                    DGV_Parameter.Item(3, i).Style.BackColor = Color.White
                End If
            Next
        Else
            MsgBox(msg("ErrorToWriteVar"), MsgBoxStyle.Exclamation)
            STAB.VariableInRow(SelectedRow).Edited = True
            DGV_Parameter.Item(3, SelectedRow).Style.BackColor = Color.LightGray
        End If
    End Sub

    Private Sub TSM_WriteLastEdited_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSM_WriteLastEdited.Click
        Dim ev As New CEventTSM_WriteLastEdited_Click
        ev.s = sender
        ev.e = e
        ev.Instance = Me
        ev.TryCall()
    End Sub

    ''' <summary>
    ''' Writes every row marked edited, one write per row. Each row keeps its gray marking if its
    ''' own write fails, so a later call retries only those rows.
    ''' </summary>
    Private Sub TSM_WriteLastEdited_Click1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not IsNothing(STAB.VariableInRow) Then
            For i As Integer = 0 To STAB.VariableInRow.Length - 1
                If STAB.VariableInRow(i).Edited Then
                    If STAB.WriteVariableFromIODToDevice(D.IOD1, D.IOD1(STAB.VariableInRow(i).VariableId), imaster, D.Config.Port) Then
                        STAB.VariableInRow(i).Edited = False
                        DGV_Parameter.Item(3, i).Style.BackColor = Color.White
                    Else
                        STAB.VariableInRow(i).Edited = True
                        DGV_Parameter.Item(3, i).Style.BackColor = Color.LightGray
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Applies the write rule after a value change. Online in direct mode it writes at once. Online
    ''' otherwise it marks the row gray, and for a subindexed item also every row of the same
    ''' variable, since the device is written per variable. Offline it only clears the mark.
    ''' </summary>
    Private Sub TSM_Write_Edited()
        If STAB.WriteDirect And ONLINE Then
            ' just write the variable
            TSM_Write1()
        ElseIf Not STAB.WriteDirect And ONLINE Then
            ' Mark variable for write
            STAB.VariableInRow(SelectedRow).Edited = True
            DGV_Parameter.Item(3, SelectedRow).Style.BackColor = Color.LightGray

            If STAB.VariableInRow(SelectedRow).subindex > 0 Then
                ' Mark all variables to write for same ID
                For i As Integer = 0 To STAB.VariableInRow.Length - 1
                    If STAB.VariableInRow(SelectedRow).VariableId = STAB.VariableInRow(i).VariableId Then
                        STAB.VariableInRow(i).Edited = True
                        DGV_Parameter.Item(3, i).Style.BackColor = Color.LightGray
                    End If
                Next
            End If
        Else
            STAB.VariableInRow(SelectedRow).Edited = False
            DGV_Parameter.Item(3, SelectedRow).Style.BackColor = Color.White
        End If

    End Sub

    '**********************
    '** Table selection **
    '**********************

    Private Sub TSM_CB_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSM_CB.SelectedIndexChanged
        Dim ev As New CEventTSM_CB_SelectedIndexChanged
        ev.s = sender
        ev.e = e
        ev.Instance = Me
        ev.TryCall()
    End Sub

    ''' <summary>
    ''' Applies the chosen enum entry. For a parameter row the raw value goes into the IOD and the
    ''' write rule follows. For a process data row the whole ProcessDataOut image is written to the
    ''' device at once, with no edit marking.
    ''' </summary>
    Private Sub TSM_CB_SelectedIndexChanged1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Busy is set while VariablesContextMenuStrip_Opened fills the combo, so that filling it
        ' is not taken as a user choice.
        If Busy Then Exit Sub

        TSM_CB_Text = TSM_CB.Text

        If SelectedIsVariable Then
            D.IOD1.VariableValue(STAB.VariableInRow(SelectedRow).VariableId, STAB.VariableInRow(SelectedRow).subindex, False) = EnumValueInIndex(TSM_CB.SelectedIndex)

            STAB.TransferVariableFromIODToDGV(D.IOD1, STAB.VariableInRow(SelectedRow).VariableId, STAB.VariableInRow, DGV_Parameter, 3, True)
            TSM_Write_Edited()

            If D.IOD1(STAB.VariableInRow(SelectedRow).VariableId)._IsCondition Then
                STAB.WriteMenuStructureToGrid(D.IOD1, DGV_Parameter, False, VariablesContextMenuStrip, INI.DTini.User)
                STAB.WriteProcessDataStructureToGrid(D.IOD1, DGV_ProcessData, VariablesContextMenuStrip)
            End If

        Else
            D.IOD1.VariableValue(STAB.ProcessDataInRow(SelectedRow).VariableId, STAB.ProcessDataInRow(SelectedRow).subindex, False) = EnumValueInIndex(TSM_CB.SelectedIndex)
            STAB.TransferVariableFromIODToDGV(D.IOD1, STAB.ProcessDataInRow(SelectedRow).VariableId, STAB.ProcessDataInRow, DGV_ProcessData, 1, True)
            STAB.WriteProcessDataFromIODToDevice(D.IOD1, D.IOD1.ProcessDataOut, imaster, D.Config.Port)
        End If
        VariablesContextMenuStrip.Close()
    End Sub

    ''' <summary>
    ''' Rejects typed text that matches no item by restoring the last accepted text. Busy stops the
    ''' restore from running this handler again.
    ''' </summary>
    Private Sub TSM_CB_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSM_CB.TextChanged
        If Busy Then Exit Sub
        For i As Integer = 0 To TSM_CB.Items.Count - 1
            If TSM_CB.Text = TSM_CB.Items.Item(i) Then Exit Sub
        Next
        Busy = True
        TSM_CB.Text = TSM_CB_Text
        Busy = False
    End Sub

    '*******************
    '** Table Handle***
    '*******************

    Private Sub TSM_TB_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TSM_TB.KeyPress
        Dim ev As New CEventTSM_TB_KeyPress
        ev.s = sender
        ev.e = e
        ev.Instance = Me
        ev.TryCall()
    End Sub

    ''' <summary>
    ''' Enter applies the edit and sets ClosedByCR, so the LostFocus that comes when the menu closes
    ''' skips a second apply.
    ''' </summary>
    Private Sub TSM_TB_KeyPress1(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        If e.KeyChar = ChrW(Keys.Enter) Then
            ClosedByCR = True
            TSM_TB_Edited()
        End If
    End Sub

    Private Sub TSM_TB_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSM_TB.LostFocus
        Dim ev As New CEventTSM_TB_LostFocus
        ev.s = sender
        ev.e = e
        ev.Instance = Me
        ev.TryCall()
    End Sub

    ''' <summary>
    ''' Applies the edit only when neither Enter nor TSM_TB_Edited already did, then clears both
    ''' flags so the next edit starts fresh.
    ''' </summary>
    Private Sub TSM_TB_LostFocus1(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not ClosedByCR And Not ClosedByDialog Then
            TSM_TB_Edited()
        End If

        If ClosedByCR Then
            ClosedByCR = False
        End If
        If ClosedByDialog Then
            ClosedByDialog = False

        End If
    End Sub
    ''' <summary>
    ''' Parses TSM_TB's text into the IOD for the selected row; an empty error string means success.
    ''' Parameter rows then go through the write rule, and condition variables rebuild both grids.
    ''' Process data rows write the whole ProcessDataOut image. An error leaves the IOD to
    ''' TransferVariableOrItemFromDGVToIOD and shows the message.
    ''' </summary>
    Private Sub TSM_TB_Edited()
        If SelectedIsVariable Then
            Dim Err As String = STAB.TransferVariableOrItemFromDGVToIOD(D.IOD1, STAB.VariableInRow(SelectedRow), TSM_TB.Text)
            If Err = "" Then


                STAB.TransferVariableFromIODToDGV(D.IOD1, STAB.VariableInRow(SelectedRow).VariableId, STAB.VariableInRow, DGV_Parameter, 3, True)

                Me.Cursor = Cursors.WaitCursor
                TSM_Write_Edited()

                '***** Enum Code ******************
                If D.IOD1(STAB.VariableInRow(SelectedRow).VariableId)._IsCondition Then
                    STAB.WriteMenuStructureToGrid(D.IOD1, DGV_Parameter, False, VariablesContextMenuStrip, INI.DTini.User)
                    STAB.WriteProcessDataStructureToGrid(D.IOD1, DGV_ProcessData, VariablesContextMenuStrip)
                End If
                '**********************************

                Me.Cursor = Cursors.Default
            Else
                MsgBox(Err, MsgBoxStyle.Critical)
            End If

        Else
            Dim Err As String
            Err = STAB.TransferVariableOrItemFromDGVToIOD(D.IOD1, STAB.ProcessDataInRow(SelectedRow), TSM_TB.Text)
            If Err = "" Then
                STAB.TransferVariableFromIODToDGV(D.IOD1, STAB.ProcessDataInRow(SelectedRow).VariableId, STAB.ProcessDataInRow, DGV_ProcessData, 1, True)
                STAB.WriteProcessDataFromIODToDevice(D.IOD1, D.IOD1.ProcessDataOut, imaster, D.Config.Port)
            Else
                MsgBox(Err, MsgBoxStyle.Critical)
            End If
        End If
        ' Set before closing, so the LostFocus raised by the close does not apply the edit a
        ' second time.
        ClosedByDialog = True
        VariablesContextMenuStrip.Close()
    End Sub

    '******************
    '** Handle Button**
    '******************

    Private Sub TSM_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSM_Button.Click
        Dim ev As New CEventTSM_Button_Click
        ev.s = sender
        ev.e = e
        ev.Instance = Me
        ev.TryCall()
    End Sub

    ''' <summary>
    ''' Sends the row's fixed button value as a momentary action: the value is put in the IOD,
    ''' written, and the old value is restored, so the IOD keeps what it had before. Parameter rows
    ''' go through the write rule and process data rows through a process data write; offline only a
    ''' notice is shown.
    ''' </summary>
    Private Sub TSM_Button_Click1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If ONLINE = True Then
            If SelectedIsVariable Then
                Dim oldv As String = D.IOD1.VariableValue(STAB.VariableInRow(SelectedRow).VariableId, STAB.VariableInRow(SelectedRow).subindex, False)

                D.IOD1.VariableValue(STAB.VariableInRow(SelectedRow).VariableId, STAB.VariableInRow(SelectedRow).subindex, False) = STAB.VariableInRow(SelectedRow).buttonValue
                TSM_Write_Edited()
                D.IOD1.VariableValue(STAB.VariableInRow(SelectedRow).VariableId, STAB.VariableInRow(SelectedRow).subindex, False) = oldv
            Else
                Dim oldv As String = D.IOD1.VariableValue(STAB.ProcessDataInRow(SelectedRow).VariableId, STAB.ProcessDataInRow(SelectedRow).subindex, False)

                D.IOD1.VariableValue(STAB.ProcessDataInRow(SelectedRow).VariableId, STAB.ProcessDataInRow(SelectedRow).subindex, False) = STAB.ProcessDataInRow(SelectedRow).buttonValue
                STAB.WriteProcessDataFromIODToDevice(D.IOD1, D.IOD1.ProcessDataOut, imaster, D.Config.Port)
                D.IOD1.VariableValue(STAB.ProcessDataInRow(SelectedRow).VariableId, STAB.ProcessDataInRow(SelectedRow).subindex, False) = oldv
            End If
        Else
            MsgBox(msg("ButtonOnlyOnline"), MsgBoxStyle.Information)
        End If
    End Sub

    Private Sub TSM_ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSM_ButtonCancel.Click
        Dim ev As New CEventTSM_ButtonCancel_Click
        ev.s = sender
        ev.e = e
        ev.Instance = Me
        ev.TryCall()
    End Sub

    Private Sub TSM_ButtonCancel_Click1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        VariablesContextMenuStrip.Close()
    End Sub

    ''' <summary>
    ''' Sets up the edit menu for the selected row. A button value shows only Button and Cancel.
    ''' Otherwise the menu shows a combo when the type has single values, a text box when it has
    ''' none, and both when it also has ranges; write commands appear only online and for parameter
    ''' rows.
    ''' </summary>
    Private Sub VariablesContextMenuStrip_Opened(ByVal sender As Object, ByVal e As System.EventArgs) Handles VariablesContextMenuStrip.Opened
        Dim itemtable As clsStructuredTables.s_VariableInRow
        Dim v As clsIODD.s_Variable
        Dim SingleValue() As clsIODD.s_SingleValue
        Dim ValueRange() As clsIODD.s_ValueRange

        If SelectedIsVariable Then
            itemtable = STAB.VariableInRow(SelectedRow)
        Else
            itemtable = STAB.ProcessDataInRow(SelectedRow)
        End If
        v = D.IOD1(itemtable.VariableId)
        ' The value lists come from the record item at the row's subindex for RecordT, from the
        ' element type for ArrayT, and from the variable's own type otherwise.
        Select Case v.Datatype.xsitype
            Case "RecordT"
                Dim record As clsIODD.s_RecordItem = D.IOD1.GetRecordItem(itemtable.VariableId, itemtable.subindex)
                SingleValue = record.SimpleDatatype.SingleValue
                ValueRange = record.SimpleDatatype.ValueRange
            Case "ArrayT"
                SingleValue = v.Datatype.SimpleDatatype.SingleValue
                ValueRange = v.Datatype.SimpleDatatype.ValueRange
            Case Else
                SingleValue = v.Datatype.SingleValue
                ValueRange = v.Datatype.ValueRange
        End Select


        ' Missing lists become empty arrays, so the Length tests below treat "none" and "empty"
        ' the same way.
        If IsNothing(SingleValue) Then SingleValue = New clsIODD.s_SingleValue() {}
        If IsNothing(ValueRange) Then ValueRange = New clsIODD.s_ValueRange() {}

        If itemtable.buttonValue <> "" Then
            TSM_Button.Visible = True
            TSM_ButtonCancel.Visible = True
            TSM_TB.Visible = False
            TSM_CB.Visible = False
            TSM_Separator.Visible = False
            TSM_Write.Visible = False
            TSM_WriteLastEdited.Visible = False
            TSM_WriteDirect.Visible = False
        Else
            TSM_Button.Visible = False
            TSM_ButtonCancel.Visible = False

            If SingleValue.Length > 0 Then
                TSM_TB.Visible = False
                TSM_CB.Visible = True
                TSM_CB.Items.Clear()
                ' The enum values are rebuilt each time the menu opens, matching the items added
                ' in the same loop.
                ReDim EnumValueInIndex(0 To SingleValue.Length - 1)
                For i As Integer = 0 To SingleValue.Length - 1
                    TSM_CB.Items.Add(D.IOD1.GetText(SingleValue(i).Name.textId))
                    EnumValueInIndex(i) = SingleValue(i).value
                Next

                TSM_CB.Focus()

                ' The combo shows the current value as its single-value text; Busy keeps this
                ' assignment from firing the change handlers.
                TSM_CB_Text = DTYPES.GetIODtoDisplay(D.IOD1, itemtable, clsDataTypes.e_Value.Value, clsDataTypes.e_GetIODtoDisplayMode.ShowOnlySingleValue)
                Busy = True
                TSM_CB.Text = TSM_CB_Text
                Busy = False

                If ValueRange.Length > 0 Then
                    TSM_TB.Visible = True
                    TSM_TB.Text = DTYPES.GetIODtoDisplay(D.IOD1, itemtable, clsDataTypes.e_Value.Value, clsDataTypes.e_GetIODtoDisplayMode.ShowOnlyValueRange)
                End If
            Else
                TSM_TB.Visible = True
                TSM_CB.Visible = False


                TSM_TB.Text = DTYPES.GetIODtoDisplay(D.IOD1, itemtable, clsDataTypes.e_Value.Value, clsDataTypes.e_GetIODtoDisplayMode.ShowAll)

            End If
            ' Writing from the menu applies to parameter rows only, and only while online.
            TSM_Separator.Visible = ONLINE And SelectedIsVariable
            TSM_Write.Visible = ONLINE And SelectedIsVariable
            TSM_WriteLastEdited.Visible = ONLINE And SelectedIsVariable
            TSM_WriteDirect.Visible = ONLINE And SelectedIsVariable

            TSM_WriteLastEdited.Enabled = Not STAB.WriteDirect

            If SingleValue.Length > 0 Then
                TSM_CB.Focus()
            Else
                TSM_TB.Focus()
            End If
        End If


    End Sub

    ''' <summary>
    ''' Right-click selects a column 3 parameter cell for the edit menu only when the variable is rw
    ''' or wo, or when IgnoreRO is set; read-only rows leave SelectedRow unchanged.
    ''' </summary>
    Private Sub DGV_Parameter_CellMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles DGV_Parameter.CellMouseDown
        If e.Button = Windows.Forms.MouseButtons.Right Then
            If e.ColumnIndex = 3 AndAlso e.RowIndex >= 0 AndAlso (STAB.VariableInRow(e.RowIndex).RW = "rw" Or STAB.VariableInRow(e.RowIndex).RW = "wo" Or INI.DTini.IgnoreRO) Then
                DGV_Parameter.Item(e.ColumnIndex, e.RowIndex).Selected = True
                Me.SelectedRow = e.RowIndex
                SelectedIsVariable = True
            End If
        End If
    End Sub

    Private Sub DGV_ProcessData_CellMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles DGV_ProcessData.CellMouseDown
        Dim ev As New CEventDGV_ProcessData_CellMouseDown
        ev.s = sender
        ev.e = e
        ev.Instance = Me
        ev.TryCall()
    End Sub

    ''' <summary>
    ''' Right-click on column 1 selects that process data row for the edit menu. A click on the
    ''' header row (index -1) forces the grid to repaint.
    ''' </summary>
    Private Sub DGV_ProcessData_CellMouseDown1(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs)
        If e.Button = Windows.Forms.MouseButtons.Right Then
            If e.ColumnIndex = 1 And e.RowIndex > -1 Then
                DGV_ProcessData.Item(e.ColumnIndex, e.RowIndex).Selected = True
                Me.SelectedRow = e.RowIndex
                SelectedIsVariable = False
            End If
        End If

        If e.RowIndex = -1 Then
            DGV_ProcessData.Update()
        End If
    End Sub

    ' Mono never shows a cell's own menu: the edit menu of a cell that has one is opened here, after
    ' the click on it (a value read while online) is handled.
    Private Sub DGV_CellMouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles DGV_Parameter.CellMouseUp, DGV_ProcessData.CellMouseUp
        If e.Button = Windows.Forms.MouseButtons.Right AndAlso e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 AndAlso Not IsNothing(CType(sender, DataGridView)(e.ColumnIndex, e.RowIndex).ContextMenuStrip) Then VariablesContextMenuStrip.Show(Cursor.Position)
    End Sub

    ''' <summary>
    ''' Reads all values from the device into the IOD and both grids. When rows are still marked
    ''' edited, Cancel on the warning exits with False and nothing is read.
    ''' </summary>
    Function Upload() As Boolean
        If STAB.RowsEdited AndAlso MsgBox(msg("VariablesEditedCancel"), MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then Exit Function
        Upload = STAB.Upload(D.IOD1, DGV_Parameter, DGV_ProcessData, VariablesContextMenuStrip, imaster, D.Config.Port, False)
        Project.FlagEdited = True
    End Function

    ''' <summary>
    ''' Opens the parameter check form for the IOD and fills its grid from the device, with True as
    ''' the last argument instead of False. Cancel on the edit warning returns False.
    ''' </summary>
    Function CheckParameter() As Boolean
        If STAB.RowsEdited AndAlso MsgBox(msg("VariablesEditedWarning"), MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then Exit Function
        frmCheckParameter.Open(D.IOD1)
        CheckParameter = STAB.Upload(D.IOD1, frmCheckParameter.DGV_Parameter, DGV_ProcessData, VariablesContextMenuStrip, imaster, D.Config.Port, True)
    End Function



    ''' <summary>
    ''' Writes the IOD's values to the device, then rebuilds the parameter grid from the IOD.
    ''' </summary>
    Sub Download()

        STAB.Download(D.IOD1, imaster, D.Config.Port)
        STAB.WriteMenuStructureToGrid(D.IOD1, DGV_Parameter, False, VariablesContextMenuStrip, INI.DTini.User)

    End Sub

    Private Sub cmdDurtyFlag_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDurtyFlag.Click
        Dim ev As New CEventcmdDurtyFlag_Click
        ev.s = sender
        ev.e = e
        ev.Instance = Me
        ev.TryCall()
    End Sub

    ''' <summary>
    ''' Writes a single fixed byte to index 0, subindex 1 when a master exists and marks the button
    ''' red; Open sets the color back.
    ''' </summary>
    Private Sub cmdDurtyFlag_Click1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim _dat() As Byte = New Byte() {141}
        If Not IsNothing(imaster) Then imaster.WriteParameter(D.Config.Port, 0, 1, _dat)
        cmdDurtyFlag.BackColor = Color.Red
    End Sub
    Private Sub Debug_Button_ReadVariable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Debug_Button_ReadVariable.Click
        Dim ev As New CEventDebug_Button_ReadVariable_Click
        ev.s = sender
        ev.e = e
        ev.Instance = Me
        ev.TryCall()
    End Sub
    ''' <summary>
    ''' Reads the index and subindex typed in the debug fields, which Val turns into numbers
    ''' (non-numeric text gives 0), and shows the bytes as decimals separated by spaces.
    ''' </summary>
    Private Sub Debug_Button_ReadVariable_Click1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim b() As Byte = imaster.ReadParameter(D.Config.Port, Val(Debug_TB_Index.Text), Val(Debug_TB_SubIndex.Text))

        Debug_TB_VarWert.Text = ""
        If Not IsNothing(b) Then
            Dim I As Byte
            For Each I In b
                Debug_TB_VarWert.Text &= I & " "
            Next
        End If
    End Sub
    Private Sub Debug_Button_WriteVariable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Debug_Button_WriteVariable.Click
        Dim ev As New CEventDebug_Button_WriteVariable_Click
        ev.s = sender
        ev.e = e
        ev.Instance = Me
        ev.TryCall()
    End Sub
    ''' <summary>
    ''' Parses space-separated decimals into bytes and writes them to the typed index and subindex.
    ''' "10 20 3" gives {10, 20, 3}; a trailing space ends the loop with no extra byte; a double
    ''' space adds a 0, because Val("") is 0. A token above 255 throws an OverflowException when it
    ''' is converted to Byte.
    ''' </summary>
    Private Sub Debug_Button_WriteVariable_Click1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim b() As Byte = {}, k, str_int As String

        k = Debug_TB_VarWert.Text
        While k <> ""
            ' Grows the array by one element each loop, so the last slot takes the current token.
            ReDim Preserve b(b.Length)
            Dim str_point As Integer = InStr(k, " ")
            If str_point > 0 Then
                str_int = Mid(k, 1, str_point - 1)
                b(b.Length - 1) = Val(str_int)
                k = Mid(k, str_point + 1)
            Else
                b(b.Length - 1) = Val(k)
                k = ""
            End If
        End While

        imaster.WriteParameter(D.Config.Port, Val(Debug_TB_Index.Text), Val(Debug_TB_SubIndex.Text), b)
    End Sub
    Private Sub Debug_Button_Read_PDI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Debug_Button_Read_PDI.Click
        Dim ev As New CEventDebug_Button_Read_PDI_Click
        ev.s = sender
        ev.e = e
        ev.Instance = Me
        ev.TryCall()
    End Sub
    ''' <summary>
    ''' Shows the process inputs read with 4 as the length argument, as decimal bytes.
    ''' </summary>
    Private Sub Debug_Button_Read_PDI_Click1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim b() As Byte = imaster.ReadProcessInputs(D.Config.Port, 4)

        Debug_TB_PDI.Text = ""
        If Not IsNothing(b) Then
            Dim I As Byte
            For Each I In b
                Debug_TB_PDI.Text &= I & " "
            Next
        End If
    End Sub
    Private Sub Debug_Button_Read_PDO_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Debug_Button_Read_PDO.Click
        Dim ev As New CEventDebug_Button_Read_PDO_Click
        ev.s = sender
        ev.e = e
        ev.Instance = Me
        ev.TryCall()
    End Sub
    ''' <summary>
    ''' Shows the process outputs read with 4 as the length argument, as decimal bytes.
    ''' </summary>
    Private Sub Debug_Button_Read_PDO_Click1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim b() As Byte = imaster.ReadProcessOutputs(D.Config.Port, 4)

        Debug_TB_PDO.Text = ""
        If Not IsNothing(b) Then
            Dim I As Byte
            For Each I In b
                Debug_TB_PDO.Text &= I & " "
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each nested class carries one event's sender and arguments plus the control instance, and
    ''' its CallEvent forwards them to the matching method with the suffix 1. Classes whose method
    ''' takes specific arguments cast e back from the base EventArgs.
    ''' </summary>
    Private Class CEventcmd_close_Click
        Inherits CEvent
        Public Instance As ucDT_IODTgen
        Public Overrides Sub CallEvent()
            Instance.cmd_close_Click1(s, e)
        End Sub
    End Class

    Private Class CEventTabControl1_SelectedIndexChanged
        Inherits CEvent
        Public Instance As ucDT_IODTgen
        Public Overrides Sub CallEvent()
            Instance.TabControl1_SelectedIndexChanged1(s, e)
        End Sub
    End Class

    Private Class CEventDGV_ProcessData_CellClick
        Inherits CEvent
        Public Instance As ucDT_IODTgen
        Public Overrides Sub CallEvent()
            Instance.DGV_ProcessData_CellClick1(s, CType(e, System.Windows.Forms.DataGridViewCellEventArgs))
        End Sub
    End Class

    Private Class CEventTimerProcessDataRead_Tick
        Inherits CEvent
        Public Instance As ucDT_IODTgen
        Public Overrides Sub CallEvent()
            Instance.TimerProcessDataRead_Tick1(s, e)
        End Sub
    End Class

    Private Class CEventTimerDynamic_Tick
        Inherits CEvent
        Public Instance As ucDT_IODTgen
        Public Overrides Sub CallEvent()
            Instance.TimerDynamic_Tick1(s, e)
        End Sub
    End Class

    Private Class CEventDGV_Parameter_CellClick
        Inherits CEvent
        Public Instance As ucDT_IODTgen
        Public Overrides Sub CallEvent()
            Instance.DGV_Parameter_CellClick1(s, CType(e, System.Windows.Forms.DataGridViewCellEventArgs))
        End Sub
    End Class

    Private Class CEventTSM_WriteDirect_Click
        Inherits CEvent
        Public Instance As ucDT_IODTgen
        Public Overrides Sub CallEvent()
            Instance.TSM_WriteDirect_Click1(s, e)
        End Sub
    End Class

    Private Class CEventTSM_Write_Click
        Inherits CEvent
        Public Instance As ucDT_IODTgen
        Public Overrides Sub CallEvent()
            Instance.TSM_Write_Click1(s, e)
        End Sub
    End Class

    Private Class CEventTSM_WriteLastEdited_Click
        Inherits CEvent
        Public Instance As ucDT_IODTgen
        Public Overrides Sub CallEvent()
            Instance.TSM_WriteLastEdited_Click1(s, e)
        End Sub
    End Class

    Private Class CEventTSM_CB_SelectedIndexChanged
        Inherits CEvent
        Public Instance As ucDT_IODTgen
        Public Overrides Sub CallEvent()
            Instance.TSM_CB_SelectedIndexChanged1(s, e)
        End Sub
    End Class

    Private Class CEventTSM_TB_KeyPress
        Inherits CEvent
        Public Instance As ucDT_IODTgen
        Public Overrides Sub CallEvent()
            Instance.TSM_TB_KeyPress1(s, CType(e, System.Windows.Forms.KeyPressEventArgs))
        End Sub
    End Class

    Private Class CEventTSM_TB_LostFocus
        Inherits CEvent
        Public Instance As ucDT_IODTgen
        Public Overrides Sub CallEvent()
            Instance.TSM_TB_LostFocus1(s, e)
        End Sub
    End Class

    Private Class CEventTSM_Button_Click
        Inherits CEvent
        Public Instance As ucDT_IODTgen
        Public Overrides Sub CallEvent()
            Instance.TSM_Button_Click1(s, e)
        End Sub
    End Class

    Private Class CEventTSM_ButtonCancel_Click
        Inherits CEvent
        Public Instance As ucDT_IODTgen
        Public Overrides Sub CallEvent()
            Instance.TSM_ButtonCancel_Click1(s, e)
        End Sub
    End Class

    Private Class CEventDGV_ProcessData_CellMouseDown
        Inherits CEvent
        Public Instance As ucDT_IODTgen
        Public Overrides Sub CallEvent()
            Instance.DGV_ProcessData_CellMouseDown1(s, CType(e, System.Windows.Forms.DataGridViewCellMouseEventArgs))
        End Sub
    End Class

    Private Class CEventcmdDurtyFlag_Click
        Inherits CEvent
        Public Instance As ucDT_IODTgen
        Public Overrides Sub CallEvent()
            Instance.cmdDurtyFlag_Click1(s, e)
        End Sub
    End Class

    Private Class CEventDebug_Button_ReadVariable_Click
        Inherits CEvent
        Public Instance As ucDT_IODTgen
        Public Overrides Sub CallEvent()
            Instance.Debug_Button_ReadVariable_Click1(s, e)
        End Sub
    End Class

    Private Class CEventDebug_Button_WriteVariable_Click
        Inherits CEvent
        Public Instance As ucDT_IODTgen
        Public Overrides Sub CallEvent()
            Instance.Debug_Button_WriteVariable_Click1(s, e)
        End Sub
    End Class

    Private Class CEventDebug_Button_Read_PDI_Click
        Inherits CEvent
        Public Instance As ucDT_IODTgen
        Public Overrides Sub CallEvent()
            Instance.Debug_Button_Read_PDI_Click1(s, e)
        End Sub
    End Class

    Private Class CEventDebug_Button_Read_PDO_Click
        Inherits CEvent
        Public Instance As ucDT_IODTgen
        Public Overrides Sub CallEvent()
            Instance.Debug_Button_Read_PDO_Click1(s, e)
        End Sub
    End Class

End Class
