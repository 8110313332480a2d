' Hosts one IO-Link device in a child window: open binds a Device_Interface to UcDevice1 and to
' the toolstrip, and must run before the form loads, because Load uses vD. The device layer and
' the communication interface call back into the form, possibly from other threads, so each
' handler re-enters itself on the UI thread through Invoke. The TSComm icon follows the
' communication state. In operate or preoperate, a read of index 0 checks the device identity, and
' a mismatch sets WrongDevice, which blocks every transfer button. Download, write and upload are
' started from the toolstrip, and a timer repeats dynamic uploads while dynamic reading is on.
Imports IOLDT_C

Public Class frmDevice
    ''' <summary>
    ''' Delegate types used only to re-invoke the matching handler on the UI thread through Invoke.
    ''' Each signature must match its handler exactly, or the Invoke call fails at run time.
    ''' </summary>
    Private Delegate Sub dlg_SetProgressValue(ByVal Value As Integer)
    Private Delegate Sub dlg_reopen()
    Private Delegate Sub dlg_CheckChangedValues()
    Private Delegate Sub dlg_ParameterChanged()
    Private Delegate Sub dlg_WriteModeChanged(ByVal WriteMode As IOLDT_D.Device_Interface.eWriteMode)
    Private Delegate Sub D_CommStateChanged(ByVal CommState As IOLDT_CI.CI.eDeviceConnected)
    Private Delegate Sub D_CommStateChanged1(ByVal Port As UInteger, ByVal Index As Integer, ByVal subindex As Integer, ByRef data() As Byte, ByRef IOL_ErrorCode As UShort, ByRef err As IOLDT_CI.CI.eError)

    ''' <summary>
    ''' Device shown by this form, assigned in open. It is Nothing until then, so any handler that
    ''' runs earlier would fail.
    ''' </summary>
    Private vD As IOLDT_D.Device_Interface

    ''' <summary>
    ''' True while cyclic dynamic reading is active. dynamicBlink flips on every timer tick to
    ''' alternate the TSDynamic icon.
    ''' </summary>
    Private dynamic As Boolean = False
    Private dynamicBlink As Boolean = False

    ''' <summary>
    ''' Set only by CommStateChanged1 after an identity check. While True, download, write, upload,
    ''' dynamic reading and check all return at once.
    ''' </summary>
    Private WrongDevice As Boolean = False
    ''' <summary>
    ''' Key passed to frmMain on focus and on closing, set through Id.
    ''' </summary>
    Private vId As String = ""

    Private Sub frmDevice_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        IOLDT_C.Texts.SetLanguage(Me)
        vD.Selected = True
        ' Assigns a new Icon built from the current icon at its own size.
        Me.Icon = New System.Drawing.Icon(Me.Icon, Me.Icon.Size)
    End Sub

    ''' <summary>
    ''' Stores the device, hooks the device-layer callbacks, shows the communication state, hides
    ''' transfer controls for a device without DeviceType, and opens UcDevice1.
    ''' </summary>
    Public Sub open(ByRef D As IOLDT_D.Device_Interface, ByVal UserRole As IOLDT_D.Device_Interface.eUserRole)
        Dim s As IOLDT_CI.CI.eDeviceConnected

        vD = D

        ' vD.UserRole is taken from Ini, while the UserRole argument is passed only to UcDevice1.
        vD.UserRole = Ini.UserRole
        vD.CBProgressValue = AddressOf SetProgressValue
        vD.CBParameterChanged = AddressOf ParameterChanged
        vD.CBWriteModeChanged = AddressOf WriteModeChanged

        ' The combo index equals the write mode (0 block, 1 direct, as
        ' TSWriteMode_SelectedIndexChanged maps it). Changing the index raises
        ' SelectedIndexChanged, which writes the mode back to vD.
        TSWriteMode.SelectedIndex = vD.WriteMode


        If Not IsNothing(D.DCI) Then
            ' Up to three polls. Every listed state except Initialized sets the icon and leaves
            ' after the first poll. Initialized waits 100 ms and polls again, so a device still
            ' Initialized on the third poll ends up shown as lost.
            For i As Integer = 0 To 2
                s = D.DCI.IOL_GetCommState()
                Select Case D.DCI.IOL_GetCommState()
                    Case IOLDT_CI.CI.eDeviceConnected.NoMasterConnection
                        TSComm.Image = My.Resources.Device_Comm_Offline
                        TSComm.ToolTipText = "Offline: IO-Link Master is not online!"
                        Exit For
                    Case IOLDT_CI.CI.eDeviceConnected.NotConnected
                        TSComm.Image = My.Resources.Device_Comm_Err
                        TSComm.ToolTipText = "Device lost"
                        Exit For
                    Case IOLDT_CI.CI.eDeviceConnected.operate
                        TSComm.Image = My.Resources.Device_Comm
                        TSComm.ToolTipText = "operate"
                        Exit For
                    Case IOLDT_CI.CI.eDeviceConnected.preoperate
                        TSComm.Image = My.Resources.Device_Comm_Preoperate
                        TSComm.ToolTipText = "preoperate"
                        Exit For
                    Case IOLDT_CI.CI.eDeviceConnected.Initialized
                        System.Threading.Thread.Sleep(100)
                        TSComm.Image = My.Resources.Device_Comm_Err
                        TSComm.ToolTipText = "Device lost anyway"
                End Select
            Next
        Else
            TSComm.Image = My.Resources.Device_Comm_Offline
            TSComm.ToolTipText = "Offline: IO-Link Master is not online!"
        End If

        ' A device without DeviceType has no transfer or write-mode controls, only the
        ' communication display and UcDevice1.
        If IsNothing(D.DeviceType) Then
            TSDownload.Visible = False
            TSUpload.Visible = False
            TSCheck.Visible = False
            TSDynamic.Visible = False
            TSSep1.Visible = False
            TSSep3.Visible = False
            TSWriteMode.Visible = False
            TSWrite.Visible = False
        End If


        ' CheckChangedValues is handed to UcDevice1 as a callback, so edits made in the control
        ' update TSWrite visibility.
        UcDevice1.open(D, UserRole, Ini.Language.ToString, Ini.IODDLanguage.ToString, AddressOf CheckChangedValues)
        If Not IsNothing(D.DCI) Then
            ' Registered after UcDevice1.open, because CommStateChanged forwards every state to
            ' UcDevice1.
            D.DCI.IOL_RegisterCommStateChanged(AddressOf CommStateChanged)
        End If

        If Not IsNothing(D.DeviceType) Then

            ' Sets the initial TSWrite visibility from the values already changed on the device.
            CheckChangedValues()
        End If

        ' TSCheck is hidden for every device, and dynamic reading always starts off.
        TSCheck.Visible = False
        ActivateDynamic(False)
    End Sub
    ''' <summary>
    ''' Progress callback from the device layer. Any value above 0 marks a running transfer, which
    ''' FormClosing uses to refuse closing. A value of 0 restores the normal cursor.
    ''' </summary>
    Private Sub SetProgressValue(ByVal Value As Integer)
        If TS.InvokeRequired Then
            TS.Invoke(New dlg_SetProgressValue(AddressOf SetProgressValue), Value)
            Exit Sub
        End If

        If Value > 0 Then
            Me.Cursor = Cursors.WaitCursor
        Else
            Me.Cursor = Cursors.Default
        End If

        ' A value outside the bar's Minimum..Maximum throws, and the Try drops it, so the cursor
        ' is still set but the bar keeps its old value.
        Try
            TSProgressBar.Value = Value
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Raised by the device layer when parameter values change; redraws them in UcDevice1 on the UI
    ''' thread.
    ''' </summary>
    Private Sub ParameterChanged()
        If TS.InvokeRequired Then
            TS.Invoke(New dlg_ParameterChanged(AddressOf ParameterChanged))
            Exit Sub
        End If

        UcDevice1.RefreshValues()
    End Sub
    ''' <summary>
    ''' Mirrors a write mode set inside the device layer. Assigning the index raises
    ''' TSWriteMode_SelectedIndexChanged, so switching to direct can also write pending changes.
    ''' </summary>
    Private Sub WriteModeChanged(ByVal WriteMode As IOLDT_D.Device_Interface.eWriteMode)
        If Me.InvokeRequired Then
            Me.Invoke(New dlg_WriteModeChanged(AddressOf WriteModeChanged), WriteMode)
            Exit Sub
        End If

        TSWriteMode.SelectedIndex = WriteMode
    End Sub

    ''' <summary>
    ''' Forwarded to UcDevice1 only when the device has a DCI. Otherwise the call does nothing.
    ''' </summary>
    Public Sub ChangeLanguageOrUserRole(ByVal Language As String, ByVal IODDLanguage As String, ByVal UserRole As IOLDT_D.Device_Interface.eUserRole)
        If Not IsNothing(vD.DCI) Then
            UcDevice1.ChangeLanguageOrUserRole(Language, IODDLanguage, UserRole)
        End If
    End Sub
    ''' <summary>
    ''' Runs the upload handler as if the button had been clicked, with no sender.
    ''' </summary>
    Private Sub CallUpload()
        TSUpload_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Re-activates the form for its device. It uses the same state-to-icon mapping as open, but
    ''' with a single poll and no retry, then recomputes TSWrite visibility.
    ''' </summary>
    Public Sub reopen()
        Dim s As IOLDT_CI.CI.eDeviceConnected

        If Me.InvokeRequired Then
            Me.Invoke(New dlg_reopen(AddressOf reopen))
            Exit Sub
        End If

        vD.Selected = True

        If Not IsNothing(vD.DCI) Then
            s = vD.DCI.IOL_GetCommState()
            Select Case vD.DCI.IOL_GetCommState()
                Case IOLDT_CI.CI.eDeviceConnected.NoMasterConnection
                    TSComm.Image = My.Resources.Device_Comm_Offline
                    TSComm.ToolTipText = "Offline: IO-Link Master is not online!"
                Case IOLDT_CI.CI.eDeviceConnected.NotConnected
                    TSComm.Image = My.Resources.Device_Comm_Err
                    TSComm.ToolTipText = "Device lost"
                Case IOLDT_CI.CI.eDeviceConnected.operate
                    TSComm.Image = My.Resources.Device_Comm
                    TSComm.ToolTipText = "operate"
                Case IOLDT_CI.CI.eDeviceConnected.preoperate
                    TSComm.Image = My.Resources.Device_Comm_Preoperate
                    TSComm.ToolTipText = "preoperate"
                Case IOLDT_CI.CI.eDeviceConnected.Initialized
                    TSComm.Image = My.Resources.Device_Comm_Err
                    TSComm.ToolTipText = "Device lost anyway"
            End Select
        Else
            TSComm.Image = My.Resources.Device_Comm_Offline
            TSComm.ToolTipText = "Offline: IO-Link Master is not online!"
        End If

        CheckChangedValues()
    End Sub

    ''' <summary>
    ''' TSWrite is shown only when the device reports at least one changed variable. Without
    ''' DeviceType, its visibility is left as it is.
    ''' </summary>
    Private Sub CheckChangedValues()
        If TS.InvokeRequired Then
            TS.Invoke(New dlg_CheckChangedValues(AddressOf CheckChangedValues))
            Exit Sub
        End If

        If Not IsNothing(vD.DeviceType) Then
            TSWrite.Visible = vD.GetVariableListForTransfer(IOLDT_D.Device_Interface.eVarListType.Changed, Nothing).Length > 0
        End If
    End Sub

    ''' <summary>
    ''' States without a device set the icon directly. Operate and preoperate do not set the icon
    ''' here. They request index 0, subindex 0, and the reply in CommStateChanged1 chooses the icon
    ''' after checking the identity.
    ''' </summary>
    Private Sub CommStateChanged(ByVal CommState As IOLDT_CI.CI.eDeviceConnected)
        Dim s As IOLDT_CI.CI.eDeviceConnected

        If Me.InvokeRequired Then
            Me.Invoke(New D_CommStateChanged(AddressOf CommStateChanged), CommState)
            Exit Sub
        End If

        Select Case CommState
            Case IOLDT_CI.CI.eDeviceConnected.NoMasterConnection
                TSComm.Image = My.Resources.Device_Comm_Offline
                TSComm.ToolTipText = "Offline: IO-Link Master is not online!"
            Case IOLDT_CI.CI.eDeviceConnected.NotConnected
                TSComm.Image = My.Resources.Device_Comm_Err
                TSComm.ToolTipText = "Device lost"
            Case IOLDT_CI.CI.eDeviceConnected.operate
                vD.DCI.IOL_ReadReq(0, 0, AddressOf CommStateChanged1)
            Case IOLDT_CI.CI.eDeviceConnected.preoperate
                vD.DCI.IOL_ReadReq(0, 0, AddressOf CommStateChanged1)
            Case IOLDT_CI.CI.eDeviceConnected.Initialized
                s = vD.DCI.IOL_GetCommState()
                TSComm.Image = My.Resources.Device_Comm_Err
                TSComm.ToolTipText = "Device lost anyway"

        End Select

        ' UcDevice1 receives every state, including those resolved only later by the read reply.
        UcDevice1.CommStateChanged(CommState)
    End Sub
    ''' <summary>
    ''' Reply to the index 0 read. It compares the identity bytes with DeviceType, or with
    ''' GenericDevice when DeviceType is Nothing. Only a 16-byte reply with error code 0 can show
    ''' operate or preoperate.
    ''' </summary>
    Private Sub CommStateChanged1(ByVal Port As UInteger, ByVal Index As Integer, ByVal subindex As Integer, ByRef data() As Byte, ByRef IOL_ErrorCode As UShort, ByRef err As IOLDT_CI.CI.eError)
        Dim DeviceOk As Boolean
        Dim vendorId As Integer
        Dim deviceId As Integer
        Dim revisionId As Byte

        If Me.InvokeRequired Then
            Me.Invoke(New D_CommStateChanged1(AddressOf CommStateChanged1), Port, Index, subindex, data, IOL_ErrorCode, err)
            Exit Sub
        End If

        ' The UShort converts to Boolean, so any nonzero code waits 200 ms on the UI thread and
        ' issues another read. This reply is still evaluated below.
        If IOL_ErrorCode Then
            Threading.Thread.Sleep(200)
            vD.DCI.IOL_ReadReq(0, 0, AddressOf CommStateChanged1)
        End If

        ' A reply of any other length shows no master connection and leaves WrongDevice unchanged.
        If Not IsNothing(data) AndAlso data.Length = 16 Then
            DeviceOk = True

            If IOL_ErrorCode = 0 Then
                ' The identity is read big-endian. For example, bytes 7..8 = 1, 44 give vendorId
                ' 1*256+44 = 300, and bytes 9..11 = 0, 1, 2 give deviceId 0*65536+1*256+2 = 258.
                vendorId = data(7) * 256 + data(8)
                deviceId = data(9) * 256 * 256 + data(10) * 256 + data(11)
                revisionId = data(4)

                If Not IsNothing(vD.DeviceType) Then
                    If vD.DeviceType.ProfileBody.DeviceIdentity.vendorId <> vendorId Then DeviceOk = False
                    If vD.DeviceType.ProfileBody.DeviceIdentity.deviceId <> deviceId Then DeviceOk = False
                    If vD.DeviceType.IOLCommNetProfile.IOLRevision <> revisionId Then DeviceOk = False
                Else
                    If vD.GenericDevice.vendorId <> vendorId Then DeviceOk = False
                    If vD.GenericDevice.deviceId <> deviceId Then DeviceOk = False
                    If vD.GenericDevice.revisionId <> revisionId Then DeviceOk = False
                End If

                If Not DeviceOk Then
                    TSComm.Image = My.Resources.Device_Comm_WrongDevice
                    TSComm.ToolTipText = "wrong device"
                ElseIf vD.DCI.IOL_GetCommState = IOLDT_CI.CI.eDeviceConnected.operate Then
                    TSComm.Image = My.Resources.Device_Comm
                    TSComm.ToolTipText = "operate"
                ElseIf vD.DCI.IOL_GetCommState = IOLDT_CI.CI.eDeviceConnected.preoperate Then
                    TSComm.Image = My.Resources.Device_Comm_Preoperate
                    TSComm.ToolTipText = "preoperate"
                Else
                    TSComm.Image = My.Resources.Device_Comm_Offline
                    TSComm.ToolTipText = "no master connection"
                End If
            Else
                ' A full-length reply carrying an error code counts as a wrong device.
                DeviceOk = False
                TSComm.Image = My.Resources.Device_Comm_WrongDevice
                TSComm.ToolTipText = "wrong device"
            End If

            ' The control and the form flag are set together, so the control's display and the
            ' button guards agree.
            UcDevice1.SetWrongDevice(Not DeviceOk)
            WrongDevice = Not DeviceOk
        Else
            TSComm.Image = My.Resources.Device_Comm_Offline
            TSComm.ToolTipText = "no master connection"
        End If
    End Sub

    Public Sub Id(ByVal Id As String)
        vId = Id
    End Sub

    ''' <summary>
    ''' Closing is refused while TSProgressBar is above 0. Otherwise the form stores state, stops
    ''' activity and notifies frmMain.
    ''' </summary>
    Private Sub frmMDIChild_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' A running transfer keeps the form open. Dynamic reading and UcDevice1 are left
        ' untouched in that case.
        If TSProgressBar.Value > 0 Then e.Cancel = True : Exit Sub
        ' Saves the menu collapse states on the device, so they stay with it after the form
        ' closes.
        vD.MenuCollapseStates = UcDevice1.GetMenuCollapseStates

        ActivateDynamic(False)
        vD.Selected = False
        UcDevice1.Deactivate()
        ' Pumps messages for about 11 × 40 ms, so queued Invoke callbacks can run before frmMain
        ' is told the form is closing.
        For i As Integer = 0 To 10
            Application.DoEvents()
            Threading.Thread.Sleep(40)
        Next
        frmMain.frmClosing(vId)
    End Sub

    Private Sub frmMDIChild_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
        frmMain.frmGotFocus(vId)
    End Sub

    ''' <summary>
    ''' Index 0 selects block mode and index 1 selects direct mode; any other index is ignored.
    ''' Without DeviceType, the selection does not reach vD.
    ''' </summary>
    Private Sub TSWriteMode_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSWriteMode.SelectedIndexChanged
        If Not IsNothing(vD.DeviceType) Then
            Select Case TSWriteMode.SelectedIndex
                Case 0
                    vD.WriteMode = IOLDT_D.Device_Interface.eWriteMode.block
                Case 1
                    vD.WriteMode = IOLDT_D.Device_Interface.eWriteMode.direct
                    ' Switching to direct mode writes any pending changed values at once.
                    If TSWrite.Visible Then TSWrite_Click(Nothing, Nothing)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Writes all read/write values to the device. Dynamic reading is stopped first, so the timer
    ''' cannot upload during the transfer.
    ''' </summary>
    Private Sub TSDownload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSDownload.Click
        Dim Err As IOLDT_D.clsUpDownload.eErr

        If WrongDevice Then Exit Sub

        ' Variables whose state is empty are skipped by the download, so the user must confirm
        ' before it starts.
        If vD.CheckEmptyRW = IOLDT_D.clsUpDownload.eErr.NothingVariablesRW Then
            If MsgBox(msg("DownloadEvenEmpty", "Some variables don't contain valid values. The state is empty. If you continue, these variables are skipped. You should edit these variables. Do you want to proceed anyway?"), MsgBoxStyle.YesNo, cTitel) = MsgBoxResult.No Then Exit Sub
        End If

        ActivateDynamic(False)

        Err = vD.Download()

        Select Case Err
            Case IOLDT_D.clsUpDownload.eErr.NoConnection
                MsgBox(msg("NoConnection", "Connection to the device is not available. Data can't be written."), MsgBoxStyle.Exclamation, cTitel)
            Case IOLDT_D.clsUpDownload.eErr.NoVariablesRW
                MsgBox(msg("NoValuesToWrite", "No read/write variables available"), MsgBoxStyle.Information, cTitel)
            Case IOLDT_D.clsUpDownload.eErr.BlockParameterizationFailed
                MsgBox(msg("BlockParameterizationFailed", "Block parameterization failed. Values are not consistent."), MsgBoxStyle.Information, cTitel)
            Case IOLDT_D.clsUpDownload.eErr.BlockParameterizationDLStartFailed
                MsgBox(msg("BlockParameterizationFailed1", "Block parameterization start failed."), MsgBoxStyle.Information, cTitel)
            Case IOLDT_D.clsUpDownload.eErr.UploadStartFailed
                MsgBox(msg("BlockParameterizationFailed2", "Block parameterization transfer failed."), MsgBoxStyle.Information, cTitel)
            Case IOLDT_D.clsUpDownload.eErr.TimeOut
                MsgBox(msg("TimeOut", "Transfer failed with timeout."), MsgBoxStyle.Information, cTitel)
            Case IOLDT_D.clsUpDownload.eErr.None
            ' When the download is cancelled because of a variable state, values are read back
            ' from the device. Plain Canceled returns without refreshing the display.
            Case IOLDT_D.clsUpDownload.eErr.Canceled_Variable_State
                vD.Upload()
            Case IOLDT_D.clsUpDownload.eErr.Canceled
                Exit Sub
        End Select

        UcDevice1.RefreshValues()
    End Sub

    Private Sub TSWrite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSWrite.Click
        Dim Err As IOLDT_D.clsUpDownload.eErr

        If WrongDevice Then Exit Sub

        ' With no DCI, or a state that is neither operate nor preoperate, the user is asked
        ' whether to write the changes to the data base only.
        If IsNothing(vD.DCI) OrElse (Not (vD.DCI.IOL_GetCommState() = IOLDT_CI.CI.eDeviceConnected.operate) And Not (vD.DCI.IOL_GetCommState() = IOLDT_CI.CI.eDeviceConnected.preoperate)) Then
            If MsgBox(msg("WriteBlockOffline", "Write changed values to data base?"), MsgBoxStyle.YesNo, cTitel) = MsgBoxResult.No Then Exit Sub
        End If

        ActivateDynamic(False)

        Err = vD.WriteChanged()

        Select Case Err
            Case IOLDT_D.clsUpDownload.eErr.NoConnection
                MsgBox(msg("NoConnection", "No connection is available to the device. Data can't be written."), MsgBoxStyle.Exclamation, cTitel)
            ' Nothing is left to write, so the button is hidden to match.
            Case IOLDT_D.clsUpDownload.eErr.NoChangedValues
                MsgBox(msg("NoChangedValues", "no changed values to write"), MsgBoxStyle.Information, cTitel)
                TSWrite.Visible = False
            Case IOLDT_D.clsUpDownload.eErr.BlockParameterizationFailed
                MsgBox(msg("BlockParameterizationFailed", "Block parameterization failed. Values are not consistent."), MsgBoxStyle.Information, cTitel)
            Case IOLDT_D.clsUpDownload.eErr.TimeOut
                MsgBox(msg("TimeOut", "Transfer failed with timeout."), MsgBoxStyle.Information, cTitel)
            Case IOLDT_D.clsUpDownload.eErr.None
                UcDevice1.RefreshValues()
            Case IOLDT_D.clsUpDownload.eErr.BlockParameterizationDLStartFailed
                MsgBox(msg("BlockParameterizationDLStartFailed", "Block parameterization start download failed."), MsgBoxStyle.Information, cTitel)
            ' Re-reads the device after this cancellation, so the displayed values match the
            ' device again.
            Case IOLDT_D.clsUpDownload.eErr.Canceled_Variable_State
                vD.Upload()
                UcDevice1.RefreshValues()
        End Select
    End Sub

    ''' <summary>
    ''' Reads all values from the device. Afterwards the display and TSWrite visibility are
    ''' refreshed, because the uploaded values can replace changed ones. Canceled skips both.
    ''' </summary>
    Private Sub TSUpload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSUpload.Click
        Dim Err As IOLDT_D.clsUpDownload.eErr

        If WrongDevice Then Exit Sub

        ActivateDynamic(False)

        Err = vD.Upload()

        Select Case Err
            Case IOLDT_D.clsUpDownload.eErr.NoConnection
                MsgBox(msg("NoConnection", "The connection to the device is not available. Data can't be transferred."), MsgBoxStyle.Exclamation, cTitel)
            Case IOLDT_D.clsUpDownload.eErr.None

            Case IOLDT_D.clsUpDownload.eErr.UploadEndFailed
                MsgBox(msg("UploadEndFailed", "Upload End failed."), MsgBoxStyle.Exclamation, cTitel)
            Case IOLDT_D.clsUpDownload.eErr.TimeOut
                MsgBox(msg("UploadNotComplete", "Timeout while upload. Upload was not complete."), MsgBoxStyle.Exclamation, cTitel)
            Case IOLDT_D.clsUpDownload.eErr.Canceled
                Exit Sub
            Case IOLDT_D.clsUpDownload.eErr.UploadStartFailed
                MsgBox(msg("UploadStartFailed", "Upload Start failed."), MsgBoxStyle.Exclamation, cTitel)
        End Select

        UcDevice1.RefreshValues()
        CheckChangedValues()
    End Sub

    Private Sub TSDynamic_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSDynamic.Click
        If WrongDevice Then Exit Sub
        ActivateDynamic(Not dynamic)
    End Sub

    ''' <summary>
    ''' Turning dynamic reading on starts the 2000 ms timer. Turning it off stops the timer and
    ''' resets the icon.
    ''' </summary>
    Private Sub ActivateDynamic(ByVal activate As Boolean)
        dynamic = activate
        If dynamic Then
            TSDynamic.Image = My.Resources.ReadDynamic_ON
            dynamicBlink = True
            TimerDynamic.Interval = 2000
            TimerDynamic.Enabled = True
        Else
            TSDynamic.Image = My.Resources.ReadDynamic
            dynamicBlink = False
            TimerDynamic.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Each tick flips the icon and runs one dynamic upload.
    ''' </summary>
    Private Sub TimerDynamic_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerDynamic.Tick
        Dim Err As IOLDT_D.clsUpDownload.eErr

        dynamicBlink = Not dynamicBlink

        If dynamicBlink Then
            TSDynamic.Image = My.Resources.ReadDynamic_ON
        Else
            TSDynamic.Image = My.Resources.ReadDynamic
        End If

        ' The timer is paused during UploadDynamic, so ticks cannot overlap a running upload.
        TimerDynamic.Enabled = False

        Err = vD.UploadDynamic()

        Select Case Err
            Case IOLDT_D.clsUpDownload.eErr.NoConnection
                ActivateDynamic(False)
            Case IOLDT_D.clsUpDownload.eErr.None
                UcDevice1.RefreshValues()
                CheckChangedValues()
                ' The timer is re-armed only after a successful upload and only while dynamic is
                ' still set. Any error stops dynamic reading for good.
                If dynamic Then TimerDynamic.Enabled = True
            Case Else
                ActivateDynamic(False)
        End Select
    End Sub

    Private Sub frmDevice_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Keeps the form at least 823 pixels wide.
        If Me.Width < 823 Then Me.Width = 823
    End Sub

    ''' <summary>
    ''' TSCheck is hidden at the end of open, so this handler can run only if the button is made
    ''' visible again.
    ''' </summary>
    Private Sub TSCheck_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSCheck.Click
        If WrongDevice Then Exit Sub

    End Sub

End Class
