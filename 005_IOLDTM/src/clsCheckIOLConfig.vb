' Reads back the IO-Link configuration that each port of a master reports, builds a per-port
' snapshot, shows it in a form and, if the user accepts, copies it into the master's own port
' records. CheckConfig starts the chain by sending a get-mode request for each eligible port, and
' the replies arrive in CheckConfig1. The later stages then read the revision ID (CheckConfig2),
' the product ID (CheckConfig3) and the serial number (CheckConfig4) in turn. Each stage waits for
' all of its replies by counting down the shared CheckConfig1_Cnt, then recounts the ports and
' issues the next round of requests. CheckConfig5 runs the form dialog and the takeover, and
' cmd_CheckConfig_CB is called at the end, or early when a get-mode reply fails.
Imports IOLDT_C
Imports IOLDT_D
Imports IOLDT_DC

Public Class clsCheckIOLConfig
    ''' <summary>
    ''' Snapshot of what each port reports, indexed by port number. An entry stays Nothing when its
    ''' port was not queried or its get-mode request failed, and later stages only query entries
    ''' with a nonzero vendor ID.
    ''' </summary>
    Private RP() As Master_Interface.clsIOL_Master_Port
    Private IOLM As Master_Interface
    ''' <summary>
    ''' Count of replies still outstanding in the current stage. Every callback decrements it, and
    ''' only the callback that takes it to zero recounts and starts the next stage.
    ''' </summary>
    Private CheckConfig1_Cnt As Integer
    Private cmd_CheckConfig_CB As Master_Interface.dlg_cmd_CheckConfig_CB
    Private frmCheckIOLConfig_Open As Master_Interface.dlg_frmCheckIOLConfig_Open
    Private frmCheckIOLConfig_Show As Master_Interface.dlg_frmCheckIOLConfig_Show
    Private frmCheckIOLConfig_Takeover As Master_Interface.dlg_frmCheckIOLConfig_TakeOver
    Private frmDevice_Close As Master_Interface.dlg_Device_GUI_Close
    Private vUserRole As Device_Interface.eUserRole
    Private vLanguage As String

    Private TimerContinue As New System.Timers.Timer
    ''' <summary>
    ''' Handed CheckConfig5 once the last reply of a stage has been handled.
    ''' </summary>
    Dim Cont As New clsContinue

    ''' <summary>
    ''' Device catalog used to look up a device type by vendor, device and revision ID; TakeOver
    ''' replaces it with the catalog it is given.
    ''' </summary>
    Private DCtg_BL As DeviceCatalogBLInterface

    ''' <summary>
    ''' Entry point. Stores the callbacks and settings for the later stages, then sends get-mode
    ''' requests; all results come back asynchronously through CheckConfig1.
    ''' </summary>
    Public Sub CheckConfig(ByRef pIOLM As Master_Interface, ByRef dlg1 As Master_Interface.dlg_cmd_CheckConfig_CB, ByRef dlg2 As Master_Interface.dlg_frmCheckIOLConfig_Open, ByRef dlg3 As Master_Interface.dlg_frmCheckIOLConfig_Show, ByRef dlg4 As Master_Interface.dlg_frmCheckIOLConfig_TakeOver, ByRef dlg5 As Master_Interface.dlg_Device_GUI_Close, ByVal UserRole As Device_Interface.eUserRole, ByVal Language As String, ByRef pDCtg_BL As DeviceCatalogBLInterface)
        Dim i As Integer

        Me.vUserRole = UserRole
        Me.vLanguage = Language
        cmd_CheckConfig_CB = dlg1
        Me.frmCheckIOLConfig_Open = dlg2
        Me.frmCheckIOLConfig_Show = dlg3
        Me.frmCheckIOLConfig_Takeover = dlg4
        Me.frmDevice_Close = dlg5
        IOLM = pIOLM
        Me.DCtg_BL = pDCtg_BL
        ' ReDim without Preserve gives a fresh array of Nothing entries on every run, so no result
        ' from an earlier check carries over.
        ReDim RP(IOLM.GetNbOfPorts - 1)

        ' The eligible ports are counted in a separate pass before any request is sent, so the
        ' countdown starts from the full number even if a reply were delivered before the second
        ' loop ends. Example: four ports, three of them in DISABLED, IOL_MANUAL or IOL_AUTOSTART
        ' mode, give a count of 3, and the third reply to arrive takes it to zero.
        CheckConfig1_Cnt = 0
        For i = 0 To RP.Length - 1
            Select Case IOLM.IOL_Master_Port(i).PortMode
                Case IOLDT_CI.CI.eConfiguredMode.DISABLED, IOLDT_CI.CI.eConfiguredMode.IOL_MANUAL, IOLDT_CI.CI.eConfiguredMode.IOL_AUTOSTART
                    CheckConfig1_Cnt = CheckConfig1_Cnt + 1
                Case Else
            End Select
        Next
        ' Same mode filter as the counting pass; the two have to select the same ports or the
        ' countdown would end early or not at all.
        For i = 0 To RP.Length - 1
            Select Case IOLM.IOL_Master_Port(i).PortMode
                Case IOLDT_CI.CI.eConfiguredMode.DISABLED, IOLDT_CI.CI.eConfiguredMode.IOL_MANUAL, IOLDT_CI.CI.eConfiguredMode.IOL_AUTOSTART
                    'IOL-Check part.1 <Configuration Check:  get_Mode>
                    IOLM.MCI.IOL_GetModeReq(CByte(i), AddressOf CheckConfig1)
                Case Else
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Handles a get-mode reply. A fresh port record replaces any earlier entry, and the reported
    ''' IDs are copied only when the connection state is defined.
    ''' </summary>
    Private Sub CheckConfig1(ByVal Port As UInteger, ByRef PortMode As IOLDT_CI.CI.clsPortMode, ByRef err As IOLDT_CI.CI.eError)
        Dim i As Integer
        Dim ii As Integer

        'DeviceConnected Always
        If err = IOLDT_CI.CI.eError.IOL_NO_ERROR Then
            RP(Port) = New Master_Interface.clsIOL_Master_Port

            RP(Port).DeviceConnected = PortMode.DeviceConnected
            With RP(Port)
                If PortMode.DeviceConnected <> IOLDT_CI.CI.eDeviceConnected.UNDEFINED Then
                    .ConfiguredDeviceID = PortMode.DeviceId
                    .ConfiguredVendorID = PortMode.VendorId
                End If
            End With

            ' Only the last reply of the round continues; earlier ones leave after decrementing.
            CheckConfig1_Cnt = CheckConfig1_Cnt - 1
            If CheckConfig1_Cnt > 0 Then Exit Sub
            ' Recount the ports with a nonzero vendor ID to set up the revision-ID round. Example:
            ' three get-mode replies, two of them with a vendor ID, give a new count of 2 and two
            ' read requests.
            CheckConfig1_Cnt = 0
            For i = 0 To IOLM.GetNbOfPorts - 1
                If Not IsNothing(RP(i)) AndAlso RP(i).ConfiguredVendorID <> 0 Then CheckConfig1_Cnt = CheckConfig1_Cnt + 1
            Next
            For ii = 0 To IOLM.GetNbOfPorts - 1
                If Not IsNothing(RP(ii)) AndAlso RP(ii).ConfiguredVendorID <> 0 Then
                    'IOL-Check part.2 <Revision ID:  read req>
                    IOLM.MCI.IOL_ReadReq(CByte(ii), 0, 5, AddressOf CheckConfig2)
                End If
            Next
            ' With no port reporting a vendor ID there is nothing to read, so the chain goes
            ' straight to the form stage.
            If CheckConfig1_Cnt = 0 Then Cont.CallContinue(AddressOf CheckConfig5)
        Else
            ' A failed get-mode reply ends the whole check at once through the completion
            ' callback, without the form.
            cmd_CheckConfig_CB()
        End If

    End Sub

    ''' <summary>
    ''' Handles a revision-ID reply. The revision is the first data byte cast to eIOLRevision; a
    ''' missing or empty buffer, a device error code or a communication error gives _UNKNOWN_
    ''' instead.
    ''' </summary>
    Private Sub CheckConfig2(ByVal Port As UInteger, ByVal Index As Integer, ByVal subindex As Integer, ByRef data() As Byte, ByRef IOL_ErrorCode As UShort, ByRef err As IOLDT_CI.CI.eError)
        Dim i As Integer
        Dim ii As Integer

        If Not IsNothing(data) AndAlso (IOL_ErrorCode = 0 And err = IOLDT_CI.CI.eError.IOL_NO_ERROR And data.Length > 0) Then
            RP(Port).ConfiguredRevisionID = CType(data(0), IOLDT_IODI.iIODI.eIOLRevision)
        Else
            RP(Port).ConfiguredRevisionID = IOLDT_IODI.iIODI.eIOLRevision._UNKNOWN_
        End If

        ' Same countdown and recount as in CheckConfig1. The recount yields the same number as
        ' before, since this stage changes no vendor ID.
        CheckConfig1_Cnt = CheckConfig1_Cnt - 1
        If CheckConfig1_Cnt > 0 Then Exit Sub
        CheckConfig1_Cnt = 0
        For i = 0 To IOLM.GetNbOfPorts - 1
            If Not IsNothing(RP(i)) AndAlso RP(i).ConfiguredVendorID <> 0 Then CheckConfig1_Cnt = CheckConfig1_Cnt + 1
        Next
        For ii = 0 To IOLM.GetNbOfPorts - 1
            If Not IsNothing(RP(ii)) AndAlso RP(ii).ConfiguredVendorID <> 0 Then
                'IOL-Check part.3 <Product ID:  read req>
                IOLM.MCI.IOL_ReadReq(CByte(ii), 19, 0, AddressOf CheckConfig3)
            End If
        Next
        If CheckConfig1_Cnt = 0 Then Cont.CallContinue(AddressOf CheckConfig5)
    End Sub

    ''' <summary>
    ''' Handles a product-ID reply, then looks the device up in the catalog and builds a preview
    ''' device object for the form, with no communication channel or master reference.
    ''' </summary>
    Private Sub CheckConfig3(ByVal Port As UInteger, ByVal Index As Integer, ByVal subindex As Integer, ByRef data() As Byte, ByRef IOL_ErrorCode As UShort, ByRef err As IOLDT_CI.CI.eError)
        Dim pos As Integer
        Dim VendorId As UShort
        Dim DeviceId As UInteger
        Dim RevisionId As IOLDT_IODI.iIODI.eIOLRevision
        Dim DeviceType As clsDeviceType
        Dim i As Integer
        Dim UnknownDevice As Device_Interface.clsGenericDevice
        Dim ii As Integer
        Dim iii As Integer

        If (IOL_ErrorCode = 0 And err = IOLDT_CI.CI.eError.IOL_NO_ERROR) Then
            ' The data is decoded as UTF-8 and cut at the first NUL. Example: the bytes for "AB"
            ' followed by two zero bytes give pos 3 from the 1-based InStr, and Mid keeps "AB".
            RP(Port).ProductId = System.Text.Encoding.UTF8.GetChars(data)
            pos = InStr(RP(Port).ProductId, vbNullChar)
            If pos > 0 Then
                RP(Port).ProductId = Mid(RP(Port).ProductId, 1, pos - 1)
            End If
        Else
            RP(Port).ProductId = ""
        End If
        'IOL-Check part 4 <Device Catalog search: Read UNIQUE-DEVICEID from E2PROM (Port, Profile.DatatypeRefs.UniqueDeviceRefs.forPort)
        VendorId = RP(Port).ConfiguredVendorID
        DeviceId = RP(Port).ConfiguredDeviceID
        RevisionId = RP(Port).ConfiguredRevisionID
        ' Nothing here means the vendor, device and revision ID combination is not in the catalog.
        DeviceType = DCtg_BL.DeviceType(VendorId, DeviceId, RevisionId)
        If Not IsNothing(DeviceType) Then
            RP(Port).Device = New clsDevice(DeviceType, Nothing, 0, Nothing, 0, vLanguage, Nothing, DCtg_BL.StdEventCollection, DCtg_BL.StdErrorCollection)

            ' With a product ID the matching variant is selected, or -1 if none matches; without
            ' one the first variant, index 0, is assumed.
            If RP(Port).ProductId <> "" Then
                RP(Port).SelectedVariantIndex = -1
                For i = 0 To DeviceType.ProfileBody.DeviceIdentity.DeviceVariantCollection.Length - 1
                    If DeviceType.ProfileBody.DeviceIdentity.DeviceVariantCollection(i).productId = RP(Port).ProductId Then
                        RP(Port).SelectedVariantIndex = i
                        Exit For
                    End If
                Next
            Else
                RP(Port).SelectedVariantIndex = 0
            End If
        Else
            ' A device missing from the catalog is described by a generic record holding the IDs
            ' read so far, and no variant is selected.
            UnknownDevice = New Device_Interface.clsGenericDevice
            UnknownDevice.vendorId = RP(Port).ConfiguredVendorID
            UnknownDevice.deviceId = RP(Port).ConfiguredDeviceID
            UnknownDevice.productId = RP(Port).ProductId
            UnknownDevice.revisionId = RP(Port).ConfiguredRevisionID
            RP(Port).Device = New clsDevice(Nothing, UnknownDevice, 0, Nothing, 0, vLanguage, Nothing, DCtg_BL.StdEventCollection, DCtg_BL.StdErrorCollection)
            RP(Port).SelectedVariantIndex = -1
        End If

        ' The last reply of the product-ID round starts the serial-number round.
        CheckConfig1_Cnt = CheckConfig1_Cnt - 1
        If CheckConfig1_Cnt > 0 Then Exit Sub
        CheckConfig1_Cnt = 0
        For ii = 0 To IOLM.GetNbOfPorts - 1
            If Not IsNothing(RP(ii)) AndAlso RP(ii).ConfiguredVendorID <> 0 Then CheckConfig1_Cnt = CheckConfig1_Cnt + 1
        Next
        For iii = 0 To IOLM.GetNbOfPorts - 1
            If Not IsNothing(RP(iii)) AndAlso RP(iii).ConfiguredVendorID <> 0 Then
                'IOL-Check part.5 <Serial Number:  read req>
                IOLM.MCI.IOL_ReadReq(CByte(iii), 21, 0, AddressOf CheckConfig4)
            End If
        Next
        If CheckConfig1_Cnt = 0 Then Cont.CallContinue(AddressOf CheckConfig5)
    End Sub

    ''' <summary>
    ''' Handles a serial-number reply. The bytes are decoded as UTF-8 as they are, with no cut at
    ''' NUL, and any error gives an empty string.
    ''' </summary>
    Private Sub CheckConfig4(ByVal Port As UInteger, ByVal Index As Integer, ByVal subindex As Integer, ByRef data() As Byte, ByRef IOL_ErrorCode As UShort, ByRef err As IOLDT_CI.CI.eError)
        If err = IOLDT_CI.CI.eError.IOL_NO_ERROR And IOL_ErrorCode = 0 Then
            RP(Port).ConfiguredSerialNumber = System.Text.Encoding.UTF8.GetChars(data)
        Else
            RP(Port).ConfiguredSerialNumber = ""
        End If

        ' The serial-number round is the last one, so the final reply passes straight to
        ' CheckConfig5.
        CheckConfig1_Cnt = CheckConfig1_Cnt - 1
        If CheckConfig1_Cnt > 0 Then Exit Sub
        Cont.CallContinue(AddressOf CheckConfig5)
    End Sub

    ''' <summary>
    ''' Shows the collected snapshot and, if the user chooses takeover, applies it port by port;
    ''' cmd_CheckConfig_CB is called afterwards whatever the choice.
    ''' </summary>
    Private Sub CheckConfig5()
        'IOL-Check part.6 < Show IOL Change/ Storage Requirement - Generate IOL_SDT.Notification - Handling in GUI  >
        frmCheckIOLConfig_Open.Invoke(IOLM, RP)
        frmCheckIOLConfig_Show.Invoke()
        ' Any result other than takeover leaves the master's ports unchanged.
        If frmCheckIOLConfig_Takeover.Invoke = Master_Interface.eTakeOver.takeover Then
            Dim port As Integer, i As Integer
            Dim FoundDeviceFromStdCat As Boolean
            Dim ConfiguredVendorID As Integer
            For port = 0 To IOLM.GetNbOfPorts - 1
                ' Nothing in RP means the port was not queried or its get-mode request failed; a
                ' record with vendor ID 0 matches neither branch below and is left alone.
                FoundDeviceFromStdCat = Not IsNothing(RP(port))
                ConfiguredVendorID = 0
                If FoundDeviceFromStdCat Then
                    ConfiguredVendorID = RP(port).ConfiguredVendorID
                End If

                ' For a port that reported a device: if the master port already has a vendor ID
                ' and all three IDs match, it is replaced only when its current device has a
                ' generic record and the new one was found in the catalog; if the IDs differ, only
                ' when MasterConfigState has neither bit of mask 6 set or the port's inspection
                ' level is NO_CHECK; a master port with no vendor ID is always replaced.
                If FoundDeviceFromStdCat And ConfiguredVendorID > 0 Then
                    'Scan Port
                    If IOLM.IOL_Master_Port(port).ConfiguredVendorID > 0 Then
                        'checked.1 <found IOL_MasterPort.ConfiguredVendorId>
                        If RP(port).ConfiguredVendorID = IOLM.IOL_Master_Port(port).ConfiguredVendorID And RP(port).ConfiguredDeviceID = IOLM.IOL_Master_Port(port).ConfiguredDeviceID And RP(port).ConfiguredRevisionID = IOLM.IOL_Master_Port(port).ConfiguredRevisionID Then
                            'checked.2 <Check IOL_MasterPort.Device*, *.GenericDevice,>
                            If Not IsNothing(IOLM.IOL_Master_Port(port).Device.GenericDevice) And Not IsNothing(RP(port).Device.DeviceType) Then
                                'close the Detail-GUI of Master-Port, if exist 
                                frmDevice_Close.Invoke(IOLM.IOL_Master_Port(port).Device)
                                'checked.3 <Compare Detail information and then move to Master.Master_Port > for ever, else exist only information in DB 
                                TakeOver(IOLM.IOL_Master_Port(port), RP(port), port, IOLM, DCtg_BL)
                            End If
                        ElseIf (IOLM.MasterConfigState And 6) = 0 Or IOLM.IOL_Master_Port(port).InspectionLevel = IOLDT_CI.CI.eInspectionLevel.NO_CHECK Then
                            'close the Detail-GUI of Master-Port, if exist 
                            frmDevice_Close.Invoke(IOLM.IOL_Master_Port(port).Device)
                            'checked.3 <Compare Detail information and then move to Master.Master_Port > for ever, else exist only information in DB 
                            TakeOver(IOLM.IOL_Master_Port(port), RP(port), port, IOLM, DCtg_BL)
                        End If
                    Else
                        'checked.3 <Compare Detail information and then move to Master.Master_Port > for ever, else exist only information in DB 
                        TakeOver(IOLM.IOL_Master_Port(port), RP(port), port, IOLM, DCtg_BL)
                    End If
                ElseIf Not FoundDeviceFromStdCat And (IOLM.MasterConfigState And 6) = 0 Then
                    'delete port informaiton
                    If Not IsNothing(IOLM.IOL_Master_Port(port).Device) Then
                        frmDevice_Close.Invoke(IOLM.IOL_Master_Port(port).Device)
                    End If
                    ' A port with no snapshot is reset to defaults only when neither bit of mask 6
                    ' is set in MasterConfigState; any device window was closed just above.
                    IOLM.IOL_Master_Port(port).Device = Nothing
                    'set default value
                    IOLM.IOL_Master_Port(port).ConfiguredDeviceID = 0
                    IOLM.IOL_Master_Port(port).ConfiguredRevisionID = IOLDT_IODI.iIODI.eIOLRevision._UNKNOWN_
                    IOLM.IOL_Master_Port(port).ConfiguredSerialNumber = "" '   As String
                    IOLM.IOL_Master_Port(port).ConfiguredVendorID = 0
                    IOLM.IOL_Master_Port(port).DSconfigure = IOLDT_CI.CI.eDSConfigure.UNDEFINED ' As IOLDT_CI.CI.eDSConfigure
                    IOLM.IOL_Master_Port(port).InspectionLevel = IOLDT_CI.CI.eInspectionLevel.NO_CHECK ' As IOLDT_CI.CI.eInspectionLevel
                    IOLM.IOL_Master_Port(port).DSdata = ""
                    IOLM.IOL_Master_Port(port).SelectedVariantIndex = -1
                    IOLM.IOL_Master_Port(port).DeviceConnected = IOLDT_CI.CI.eDeviceConnected.UNDEFINED
                End If
            Next
        End If

        ' Completion callback, reached after the form whether or not anything was taken over.
        cmd_CheckConfig_CB()
    End Sub

    ''' <summary>
    ''' Copies a snapshot port's identity into a master port and rebuilds its device object with a
    ''' communication channel, the user role and a master reference. Also replaces the class's
    ''' catalog field with pDCtg_BL.
    ''' </summary>
    Public Sub TakeOver(ByRef MasterPort As Master_Interface.clsIOL_Master_Port, ByRef NewMasterPort As Master_Interface.clsIOL_Master_Port, ByVal port As Integer, ByRef IOLM As Master_Interface, ByRef pDCtg_BL As DeviceCatalogBLInterface)
        Dim DevComm As Device_Comm_Interface
        Dim DeviceType As clsDeviceType
        Dim i As Integer

        Dim Master As Device_Interface.clsMyMaster
        Dim UnknownDevice As Device_Interface.clsGenericDevice
        Dim VendorId As UShort
        Dim DeviceId As UInteger
        Dim ProductId As String
        Dim RevisionId As IOLDT_IODI.iIODI.eIOLRevision

        DCtg_BL = pDCtg_BL

        MasterPort.ConfiguredDeviceID = NewMasterPort.ConfiguredDeviceID
        MasterPort.ConfiguredRevisionID = NewMasterPort.ConfiguredRevisionID  '  As IOLDT_IODI.iIODI.eIOLRevision
        MasterPort.ConfiguredVendorID = NewMasterPort.ConfiguredVendorID ' As Integer
        MasterPort.ProductId = NewMasterPort.ProductId
        MasterPort.DeviceConnected = NewMasterPort.DeviceConnected
        MasterPort.ConfiguredSerialNumber = NewMasterPort.ConfiguredSerialNumber ' As String
        'move new
        'IOL-Check part 4 <Device Catalog search: Read UNIQUE-DEVICEID from E2PROM (Port, Profile.DatatypeRefs.UniqueDeviceRefs.forPort)
        VendorId = NewMasterPort.ConfiguredVendorID
        DeviceId = NewMasterPort.ConfiguredDeviceID
        ProductId = NewMasterPort.ProductId
        RevisionId = NewMasterPort.ConfiguredRevisionID
        ' Vendor and device ID both 0 means no device, so the port is left without a device
        ' object.
        If VendorId = 0 And DeviceId = 0 Then
            MasterPort.Device = Nothing
            Exit Sub
        End If
        DeviceType = DCtg_BL.DeviceType(VendorId, DeviceId, RevisionId)

        If Not IsNothing(DeviceType) Then
            MasterPort.Device = Nothing
            DevComm = New clsDeviceCom(MasterPort, IOLM.MCI, IOLM.MasterInstanceData.CommRef, port)
            ' Variant 0 is the default; unlike CheckConfig3, a product ID with no matching variant
            ' keeps 0 rather than -1.
            MasterPort.SelectedVariantIndex = 0
            'IOL-Check part 5 <Product ID: Interpret data, Compare and reply MasterId (Port, data)>
            If MasterPort.ProductId <> "" Then
                For i = 0 To DeviceType.ProfileBody.DeviceIdentity.DeviceVariantCollection.Length - 1
                    If DeviceType.ProfileBody.DeviceIdentity.DeviceVariantCollection(i).productId = MasterPort.ProductId Then
                        MasterPort.SelectedVariantIndex = i
                        Exit For
                    End If
                Next
            End If
            ' Master reference built from the master's project, communication reference and device
            ' name, plus the port's names and id.
            Master = New Device_Interface.clsMyMaster(IOLM.MasterInstanceData.ProjectId, IOLM.MasterInstanceData.CommRef, IOLM.MasterType.GetDeviceName(), IOLM.IOL_Master_Port(port).PortName, IOLM.IOL_Master_Port(port).PinName, IOLM.IOL_Master_Port(port).id)
            MasterPort.Device = New clsDevice(DeviceType, Nothing, MasterPort.SelectedVariantIndex, DevComm, vUserRole, vLanguage, Master, DCtg_BL.StdEventCollection, DCtg_BL.StdErrorCollection)
        Else
            MasterPort.Device = Nothing
            DevComm = New clsDeviceCom(MasterPort, IOLM.MCI, IOLM.MasterInstanceData.CommRef, port)
            MasterPort.SelectedVariantIndex = -1

            ' The generic record takes its IDs from IOLM.IOL_Master_Port(port); when called from
            ' CheckConfig5 that is the same object as MasterPort, so these are the values copied
            ' above.
            UnknownDevice = New Device_Interface.clsGenericDevice
            UnknownDevice.vendorId = IOLM.IOL_Master_Port(port).ConfiguredVendorID
            UnknownDevice.deviceId = IOLM.IOL_Master_Port(port).ConfiguredDeviceID
            UnknownDevice.productId = IOLM.IOL_Master_Port(port).ProductId
            UnknownDevice.revisionId = IOLM.IOL_Master_Port(port).ConfiguredRevisionID

            ' The unknown device's generic name takes the place of the master device name used in
            ' the catalog branch.
            Master = New Device_Interface.clsMyMaster(IOLM.MasterInstanceData.ProjectId, IOLM.MasterInstanceData.CommRef, UnknownDevice.GetGenericName, IOLM.IOL_Master_Port(port).PortName, IOLM.IOL_Master_Port(port).PinName, IOLM.IOL_Master_Port(port).id)
            MasterPort.Device = New clsDevice(Nothing, UnknownDevice, MasterPort.SelectedVariantIndex, DevComm, vUserRole, vLanguage, Master, DCtg_BL.StdEventCollection, DCtg_BL.StdErrorCollection)

        End If

    End Sub
End Class
