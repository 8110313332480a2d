' Builds an IO-Link master's port configuration from a device item whose module list describes the
' ports. GetMasterConfig looks up the master by key, resets every port to DI and copies the
' device's references. It then walks the modules in slots 2 to 9. For each one it picks a port
' mode from the ident number, decodes the first record data object into port settings, and
' attaches a device object. Finally it warns when a port combines data storage with no inspection.
' GetRDOIOL and GetRDOSIO must run before GetSubModuleDevice, because that method reads the
' inspection level, the IDs and the data storage setting they write.
Imports IOLDT_DC
Imports IOLDT_M
Imports IOLDT_D
Imports IOLDT_C
Imports IOLDT_P
Imports IOLDT_CI
Imports IOLDT_IODI

Public Class clsGetMasterConfig_Molex


    ''' <summary>
    ''' Convert TPF module in device
    ''' </summary>
    ''' <param name="Project">Project</param>
    ''' <param name="DCtg_BL">DeviceCatalogBL</param>
    ''' <param name="MKey">Master key</param>
    ''' <param name="DeviceItem">TPF data</param>
    ''' <param name="EngTool">Engineering tool</param>
    ''' <param name="Merge">Merge with project</param>
    ''' <returns>0 - ok</returns>
    Public Function GetMasterConfig(ByRef Project As clsProject, ByRef DCtg_BL As IOLDT_DC.DeviceCatalogBLInterface, _
                                    ByVal MKey As String, ByRef DeviceItem As ClsTPF.clsDeviceItem, _
                                    ByVal EngTool As ClsTPF.eEngineeringTool, ByVal Merge As Boolean) As Byte

        ' The master is looked up by key in the project, and its port count bounds the reset loop
        ' below.
        Dim IOLM As Master_Interface = Project.GetMaster(MKey)
        Dim nbOfPorts As Integer = IOLM.GetNbOfPorts

        'Init 
        For i As Integer = 0 To nbOfPorts - 1
            ' Every port starts as DI, so a port that no module in slots 2 to 9 maps to keeps DI
            ' after the module loop.
            IOLM.IOL_Master_Port(i).PortMode = CI.eConfiguredMode.DI
        Next
           

        IOLM.MasterInstanceData.UniqueDeviceIdentifier = DeviceItem.DeviceReference
        ' CommRef is read again in GetSubModuleDevice to build the device communication object for
        ' each port.
        IOLM.MasterInstanceData.CommRef = DeviceItem.DeviceCommReference

        For i As Integer = 0 To DeviceItem.ModuleItem.Length - 1
           
            ' Only slots 2 through 9 map to ports; modules in any other slot are skipped entirely.
            If DeviceItem.ModuleItem(i).Slot >= 2 And DeviceItem.ModuleItem(i).Slot <= 9 Then

                ' Each slot maps to an even port index: slot 2 gives 0, slot 3 gives 2, slot 9
                ' gives 14. Odd ports are never touched by this loop, and a module in slot 9 needs
                ' the master to have a port at index 14.
                Dim IOLPortIndex As Integer = (DeviceItem.ModuleItem(i).Slot - 2) * 2
               
                With DeviceItem.ModuleItem(i)
                    ' GetRDOIOL and GetRDOSIO both read RecordDataObject(0), so at least one
                    ' record is required before either is called.
                    If .RecordDataObject.Length >= 1 Then
                        ' Ident numbers are compared as exact hex text, so a differently cased or
                        ' padded string falls through to Case Else.
                        Select Case .IdentNumber
                            Case "0x15000020"
                                IOLM.IOL_Master_Port(IOLPortIndex).PortMode = CI.eConfiguredMode.IO_Link
                                GetRDOIOL(IOLM.IOL_Master_Port(IOLPortIndex), DeviceItem.ModuleItem(i))
                            Case "0x15000000"
                                IOLM.IOL_Master_Port(IOLPortIndex).PortMode = CI.eConfiguredMode.DI  'SIO|IO
                                GetRDOSIO(IOLM.IOL_Master_Port(IOLPortIndex), DeviceItem.ModuleItem(i))
                            Case "0x15000010"
                                IOLM.IOL_Master_Port(IOLPortIndex).PortMode = CI.eConfiguredMode.DO
                                GetRDOSIO(IOLM.IOL_Master_Port(IOLPortIndex), DeviceItem.ModuleItem(i))
                            Case "0x11252980", "0x11243000"
                                IOLM.IOL_Master_Port(IOLPortIndex).PortMode = CI.eConfiguredMode.Auto_SIO
                                GetRDOIOL(IOLM.IOL_Master_Port(IOLPortIndex), DeviceItem.ModuleItem(i))
                            Case Else
                                ' Any ident starting with the six characters "0x1400" is treated
                                ' like the Auto_SIO idents above, for example "0x14001234".
                                If Mid(.IdentNumber, 1, 6) = "0x1400" Then
                                    IOLM.IOL_Master_Port(IOLPortIndex).PortMode = CI.eConfiguredMode.Auto_SIO
                                    GetRDOIOL(IOLM.IOL_Master_Port(IOLPortIndex), DeviceItem.ModuleItem(i))
                                Else
                                    ' Unknown idents deactivate the port without decoding any
                                    ' record, so the port's earlier inspection and ID fields are
                                    ' left as they were.
                                    IOLM.IOL_Master_Port(IOLPortIndex).PortMode = CI.eConfiguredMode.PortDeactivated
                                End If
                        End Select
                    Else
                        ' With no record the port keeps the mode from the reset loop, and
                        ' processing still continues with the device and check steps below.
                        WriteLog("Get Master Config Molex: not expected nb of records", eWriteLog.Error)
                    End If
                    ' Called for every slot in range, even deactivated ones; it only creates a
                    ' device when the port has an inspection level and non-zero vendor and device
                    ' IDs.
                    GetSubModuleDevice(IOLM, IOLM.IOL_Master_Port(IOLPortIndex), DCtg_BL, Project)
                    ' Runs after decoding, so the warning reflects the settings just written for
                    ' this port.
                    CheckSubModuleConfiguration(IOLM.IOL_Master_Port(IOLPortIndex))
                End With

            End If
        Next

        ' Every path returns 0; there is no failure code, and problems only go to the log or a
        ' message box.
        Return 0
    End Function

   

    ''' <summary>
    ''' Byte 4 of the first record selects the switching type: 1 gives PortModeDetails 2 (PNP), and
    ''' any other value gives 0 (NPN). Data must therefore hold at least five bytes.
    ''' </summary>
    Private Sub GetRDOSIO(ByRef IOLMP As Master_Interface.clsIOL_Master_Port, ByRef DIMI As ClsTPF.clsModuleItem)
        Dim InputTypeConfig As Byte = DIMI.RecordDataObject(0).Data(4)
        If InputTypeConfig = 1 Then
            'PNP
            IOLMP.PortModeDetails = 2
        Else
            'NPN
            IOLMP.PortModeDetails = 0
        End If
    End Sub 'GetRDOSIO

    ''' <summary>
    ''' Decodes an IO-Link port record. Byte 4 selects the data storage and inspection pair, bytes
    ''' 5–6 hold the vendor ID, bytes 7–9 hold the device ID (both big-endian), and bytes 10 and 11
    ''' give the process data lengths.
    ''' </summary>
    Private Sub GetRDOIOL(ByRef IOLMP As Master_Interface.clsIOL_Master_Port, ByRef DIMI As ClsTPF.clsModuleItem)
        Dim RDO As ClsTPF.clsRecordDataObject = DIMI.RecordDataObject(0)
        ' A value outside 0 to 5 matches no case and leaves DSconfigure and InspectionLevel at
        ' whatever the port held before.
        Select Case RDO.Data(4)
            Case 0
                IOLMP.DSconfigure = CI.eDSConfigure.NoStorage
                IOLMP.InspectionLevel = CI.eInspectionLevel.NoCheck
            Case 1
                IOLMP.DSconfigure = CI.eDSConfigure.NoStorage
                IOLMP.InspectionLevel = CI.eInspectionLevel.CheckCompatible
            Case 2
                IOLMP.DSconfigure = CI.eDSConfigure.ActivatedByMaster
                IOLMP.InspectionLevel = CI.eInspectionLevel.CheckCompatible
            Case 3
                IOLMP.DSconfigure = CI.eDSConfigure.RestoreParallel_En_DS_Incompatible_Dev
                IOLMP.InspectionLevel = CI.eInspectionLevel.CheckCompatible
            Case 4
                IOLMP.DSconfigure = CI.eDSConfigure.ActivatedByMaster
                IOLMP.InspectionLevel = CI.eInspectionLevel.CheckIdentical
            Case 5
                IOLMP.DSconfigure = CI.eDSConfigure.RestoreParallel_En_DS_Incompatible_Dev
                IOLMP.InspectionLevel = CI.eInspectionLevel.CheckIdentical
        End Select
        ' The IDs are only taken from the record when some check is configured; with NoCheck they
        ' are zeroed, which makes GetSubModuleDevice skip the port.
        Select Case IOLMP.InspectionLevel
            Case CI.eInspectionLevel.CheckCompatible
                ' Example: Data(5)=1 and Data(6)=44 give vendor ID 1*256+44 = 300.
                IOLMP.ConfiguredVendorID = RDO.Data(5) * 256 + RDO.Data(6)
                ' Example: Data(7)=0, Data(8)=1 and Data(9)=2 give device ID 0*65536 + 1*256 + 2 =
                ' 258.
                IOLMP.ConfiguredDeviceID = RDO.Data(7) * 256 * 256 + RDO.Data(8) * 256 + RDO.Data(9)
            Case CI.eInspectionLevel.CheckIdentical
                IOLMP.ConfiguredVendorID = RDO.Data(5) * 256 + RDO.Data(6)
                IOLMP.ConfiguredDeviceID = RDO.Data(7) * 256 * 256 + RDO.Data(8) * 256 + RDO.Data(9)
                IOLMP.ConfiguredSerialNumber = ""
            Case Else
                IOLMP.ConfiguredVendorID = 0
                IOLMP.ConfiguredDeviceID = 0
                IOLMP.ConfiguredSerialNumber = ""
        End Select
        ' The revision is always set to V1_1 here; GetSubModuleDevice may replace it with the
        ' revision of the catalog entry it finds.
        IOLMP.ConfiguredRevisionID = IOLDT_IODI.iIODI.eIOLRevision.V1_1
        ' Bytes 10 and 11 are copied as-is as the input and output data lengths.
        IOLMP.NbOfInputData = RDO.Data(10)
        IOLMP.NbOfOutputData = RDO.Data(11)
        ' Only clears the local reference; the record stays in the module item.
        RDO = Nothing

    End Sub


    ''' <summary>
    ''' Maps a submodule ident to port mode and process data lengths. The port starts as Auto_SIO
    ''' with revision V1_1, and idents that carry data keep Auto_SIO.
    ''' </summary>
    Private Sub GetSubModuleType(ByRef Port As Master_Interface.clsIOL_Master_Port, ByRef SubModuleItem As ClsTPF.clsSubmoduleItem)
        With Port

            .ConfiguredRevisionID = IOLDT_IODI.iIODI.eIOLRevision.V1_1
            .PortMode = CI.eConfiguredMode.Auto_SIO

            ' Ident 0x20 to 0x22 set zero data with mode DI, DO or SIO; 0x23 to 0x2A are input
            ' only; 0x2B to 0x32 are output only; 0x33 to 0x3A are equal in and out; 0x3B to 0x40
            ' are mixed sizes.
            Select Case SubModuleItem.IdentNumber
                'DI
                Case "0x00000020" ' 0 bytes DI
                    .NbOfInputData = 0
                    .NbOfOutputData = 0
                    .PortMode = CI.eConfiguredMode.DI
                Case "0x00000021"
                    .NbOfInputData = 0
                    .NbOfOutputData = 0
                    .PortMode = CI.eConfiguredMode.DO
                Case "0x00000022"
                    .NbOfInputData = 0
                    .NbOfOutputData = 0
                    .PortMode = CI.eConfiguredMode.SIO
                ' No PortMode is set in this case, so the Auto_SIO assigned above stays in effect.
                Case "0x00000023" ' 1 byte DI
                    .NbOfInputData = 1
                    .NbOfOutputData = 0
                Case "0x00000024" ' 2 bytes DI
                    .NbOfInputData = 2
                    .NbOfOutputData = 0
                Case "0x00000025" ' 3 bytes DI
                    .NbOfInputData = 3
                    .NbOfOutputData = 0
                Case "0x00000026" ' 4 bytes DI
                    .NbOfInputData = 4
                    .NbOfOutputData = 0
                Case "0x00000027" ' 8 bytes DI
                    .NbOfInputData = 8
                    .NbOfOutputData = 0
                Case "0x00000028" ' 16 bytes DI
                    .NbOfInputData = 16
                    .NbOfOutputData = 0
                Case "0x00000029" ' 24 bytes DI
                    .NbOfInputData = 24
                    .NbOfOutputData = 0
                Case "0x0000002A" ' 32 bytes DI
                    .NbOfInputData = 32
                    .NbOfOutputData = 0
                    'DO
                Case "0x0000002B" '1 bytes DO
                    .NbOfInputData = 0
                    .NbOfOutputData = 1
                Case "0x0000002C" '2 bytes DO
                    .NbOfInputData = 0
                    .NbOfOutputData = 2
                Case "0x0000002D" '3 bytes DO
                    .NbOfInputData = 0
                    .NbOfOutputData = 3
                Case "0x0000002E" '4 bytes DO
                    .NbOfInputData = 0
                    .NbOfOutputData = 4
                Case "0x0000002F" '8 bytes DO
                    .NbOfInputData = 0
                    .NbOfOutputData = 8
                Case "0x00000030" '16 bytes DO
                    .NbOfInputData = 0
                    .NbOfOutputData = 16
                Case "0x00000031" '24 bytes DO
                    .NbOfInputData = 0
                    .NbOfOutputData = 24
                Case "0x00000032" '32 bytes DO
                    .NbOfInputData = 0
                    .NbOfOutputData = 32
                    'DI/DO
                Case "0x00000033" '2Byte DI/DO
                    ' The "2Byte" label counts both directions together: one byte in plus one byte
                    ' out.
                    .NbOfInputData = 1
                    .NbOfOutputData = 1
                Case "0x00000034"
                    .NbOfInputData = 2
                    .NbOfOutputData = 2
                Case "0x00000035"
                    .NbOfInputData = 3
                    .NbOfOutputData = 3
                Case "0x00000036"
                    .NbOfInputData = 4
                    .NbOfOutputData = 4
                Case "0x00000037"
                    .NbOfInputData = 8
                    .NbOfOutputData = 8
                Case "0x00000038"
                    .NbOfInputData = 16
                    .NbOfOutputData = 16
                Case "0x00000039"
                    .NbOfInputData = 24
                    .NbOfOutputData = 24
                Case "0x0000003A"
                    .NbOfInputData = 32
                    .NbOfOutputData = 32
                    ' IO Combination Modules
                Case "0x0000003B" '4Byte Inputdata/1Byte Outputdata
                    .NbOfInputData = 4
                    .NbOfOutputData = 1
                Case "0x0000003C" '1Byte Inputdata/4Byte Outputdata
                    .NbOfInputData = 1
                    .NbOfOutputData = 4
                Case "0x0000003D" '8Byte Inputdata/2Byte Outputdata
                    .NbOfInputData = 8
                    .NbOfOutputData = 2
                Case "0x0000003E" '2Byte Inputdata/8Byte Outputdata
                    .NbOfInputData = 2
                    .NbOfOutputData = 8
                Case "0x0000003F" '32Byte Inputdata/4Byte Outputdata
                    .NbOfInputData = 32
                    .NbOfOutputData = 4
                Case "0x00000040" '4Byte Inputdata/32Byte Outputdata
                    .NbOfInputData = 4
                    .NbOfOutputData = 32
                ' The default ident and any unknown ident both end with no data and a deactivated
                ' port.
                Case "0x00000069" 'Default
                    .NbOfInputData = 0
                    .NbOfOutputData = 0
                    .PortMode = CI.eConfiguredMode.PortDeactivated
                Case Else
                    .NbOfInputData = 0
                    .NbOfOutputData = 0
                    .PortMode = CI.eConfiguredMode.PortDeactivated
            End Select
        End With
    End Sub
    ''' <summary>
    ''' Attaches a device object to a port whose IDs were decoded. A catalog match yields a full
    ''' device; otherwise a generic device is built from the raw IDs.
    ''' </summary>
    Private Sub GetSubModuleDevice(ByRef IOLM As Master_Interface, ByRef Port As Master_Interface.clsIOL_Master_Port, ByRef DCtg_BL As IOLDT_DC.DeviceCatalogBLInterface, ByRef Project As clsProject)
        ' All three conditions must hold; ports with NoCheck or a zero vendor or device ID get no
        ' device here.
        If Port.InspectionLevel <> CI.eInspectionLevel.NoCheck And Port.ConfiguredDeviceID > 0 And Port.ConfiguredVendorID > 0 Then
            Dim DeviceCommI As Device_Comm_Interface
            'Make it possible to create device without configured device type
            Dim MyMaster As New Device_Interface.clsMyMaster(IOLM.MasterInstanceData.ProjectId, "", IOLM.MasterType.GetDeviceName, Port.PortName, Port.PinName, Port.id)
            ' The communication object combines the port, the master's MCI and the CommRef copied
            ' in GetMasterConfig.
            DeviceCommI = New clsDeviceCom(Port, IOLM.MCI, IOLM.MasterInstanceData.CommRef, Port.id)
            Dim DevType As clsDeviceType = Nothing

            ' With data storage active, only a V1_1 catalog entry is looked up, and the revision
            ' is forced to V1_1 even when no entry is found.
            If Port.DSconfigure <> CI.eDSConfigure.NoStorage Then
                'RevisionID from master configuration does not represent ConfiguredRevisionID
                'find device for revision V1_1
                DevType = DCtg_BL.DeviceType(Port.ConfiguredVendorID, Port.ConfiguredDeviceID, IOLDT_IODI.iIODI.eIOLRevision.V1_1)
                Port.ConfiguredRevisionID = IOLDT_IODI.iIODI.eIOLRevision.V1_1
            Else
                ' Try to find revision V1_1 first
                DevType = DCtg_BL.DeviceType(Port.ConfiguredVendorID, Port.ConfiguredDeviceID, IOLDT_IODI.iIODI.eIOLRevision.V1_1)
                'If not successful than try revision V1_0
                If IsNothing(DevType) Then
                    ' Without data storage, a V1_0 entry is tried as a fallback when no V1_1 entry
                    ' exists.
                    DevType = DCtg_BL.DeviceType(Port.ConfiguredVendorID, Port.ConfiguredDeviceID, IOLDT_IODI.iIODI.eIOLRevision.V1_0)
                End If
                If Not IsNothing(DevType) Then
                    ' The port revision follows the catalog entry found, so a V1_0 match sets the
                    ' port to V1_0.
                    Port.ConfiguredRevisionID = DevType.IOLCommNetProfile.IOLRevision
                End If

            End If
            If Not IsNothing(DevType) Then
                ' A catalog device always starts on variant index 0.
                Port.Device = New clsDevice(DevType, Nothing, 0, DeviceCommI, Device_Interface.eUserRole.eEngineer, Project.Language, MyMaster, DCtg_BL.StdEventCollection, DCtg_BL.StdErrorCollection)
                Port.SelectedVariantIndex = 0
            Else
                ' The generic device carries only the configured IDs and revision with an empty
                ' product ID. SelectedVariantIndex -1 below marks that no catalog variant applies.
                Dim GenericDevice As New Device_Interface.clsGenericDevice
                GenericDevice.vendorId = Port.ConfiguredVendorID
                GenericDevice.deviceId = Port.ConfiguredDeviceID
                GenericDevice.productId = ""
                GenericDevice.revisionId = Port.ConfiguredRevisionID
                Port.Device = New clsDevice(Nothing, GenericDevice, 0, DeviceCommI, Device_Interface.eUserRole.eEngineer, Project.Language, MyMaster, DCtg_BL.StdEventCollection, DCtg_BL.StdErrorCollection)
                Port.SelectedVariantIndex = -1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows a modal warning, one per affected port, when data storage is enabled while the
    ''' inspection level is NoCheck.
    ''' </summary>
    Private Sub CheckSubModuleConfiguration(ByRef Port As Master_Interface.clsIOL_Master_Port)
        If Port.DSconfigure <> CI.eDSConfigure.NoStorage And Port.InspectionLevel = CI.eInspectionLevel.NoCheck Then
            ' Both message parts are fetched by key with English fallback text, and the port and
            ' pin names identify the port in the dialog.
            MsgBox(msg("msgIOLMSettings", "Warning: It's not allowed to use data storage without inspection level at port ") & Port.PortName & "|" & Port.PinName & vbCrLf & msg("msgIOLMSettings2", "Please change configuration in 'HW Config' of the PLC tool"), MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, cTitel)
        End If
    End Sub

End Class
