' Reads the hardware configuration an engineering tool holds for an IOL master and rebuilds the
' master's port list from it. GetMasterConfig chooses a reader by the device's ident number. The
' DP reader decodes a hex parameter telegram, using a GSD file it imports. The MVK reader decodes
' the record data objects of the submodules under the third module. Both fill one clsConfigIOL per
' port inside clsIOLModule entries and pass that array to IOLMSettings, which builds the master
' ports, attaches devices where IDs allow, copies the ports into the master and stores a snapshot
' in its MCI. CheckIgnore separately decides from module idents whether ad hoc module creation is
' skipped.
Imports System.Text
Partial Public Class clsGetMasterConfig_Valvinix

    Private Enum eSIO
        NOinput = 0
        NCinput = 1
        Output = 2
    End Enum

    ''' <summary>
    ''' The numeric values matter: both readers cast a raw 2-bit field straight into this enum, so
    ''' 0, 1 and 2 must match the encoding of the source bytes.
    ''' </summary>
    Private Enum eDiag
        All = 0
        LineBreakOnly = 1
        Off = 2
    End Enum

    ''' <summary>
    ''' Cast directly from a 2-bit field of the DP telegram or of the fourth MVK record; a raw value
    ''' of 3 falls outside the named members and matches no case in IOLMSettings, so no inspection
    ''' level is set.
    ''' </summary>
    Private Enum eValidation
        none = 0
        compatible = 1
        identical = 2
    End Enum

    ''' <summary>
    ''' Cast directly from a 2-bit data storage field. Only aktivated leads to a data storage
    ''' setting in IOLMSettings; deaktivated and delete are treated alike there.
    ''' </summary>
    Private Enum eDS
        deaktivated = 0
        delete = 1
        aktivated = 2
    End Enum

    ''' <summary>
    ''' Values are fixed because raw record bytes are cast into this enum unchanged. There is no
    ''' member for 3, and a byte outside these values matches no case in IOLMSettings, so that port
    ''' keeps the mode it was constructed with.
    ''' </summary>
    Private Enum eIOLFunction
        SCANMODE = 0
        SIOMODEINPUTOPEN = 1
        SIOMODEINPUTCLOSED = 2
        SIOMODEOUTPUT = 4
        SIOMODEINPUTOPEN_afterParam = 5
        SIOMODEINPUTCLOSED_afterParam = 6
        SIOMODEAUTOMATIC = 7
        DEACTIVATED = 8
    End Enum
    ''' <summary>
    ''' Chooses how IOLMSettings fills slot, subslot and module name. MVK2 and MVK4 lead to
    ''' identical values there; only CUBE_DP and CUBE_PN differ.
    ''' </summary>
    Private Enum eMasterT
        CUBE_DP = 1
        CUBE_PN = 2
        MVK2 = 3
        MVK4 = 4
    End Enum

    ''' <summary>
    ''' Decoded settings for one port, filled by the readers and consumed by IOLMSettings. The
    ''' defaults describe an unconfigured, deactivated port without data storage or inspection.
    ''' </summary>
    Private Class clsConfigIOL
        ''' <summary>
        ''' Multiplier takes bits 0 to 5 and Base bits 6 and 7 of the same parameter byte; example:
        ''' 0x85 gives Multiplier 5 and Base 2.
        ''' </summary>
        Public Multiplier As Byte = 0
        Public Base As Byte = 0
        Public Diagnosis As eDiag = eDiag.All
        ''' <summary>
        ''' Process data lengths are used only for ports in scan mode or an afterParam mode; for
        ''' other modes IOLMSettings never reads them.
        ''' </summary>
        Public InputLen As Integer = 0
        Public OutputLen As Integer = 0
        Public IOLFunction As eIOLFunction = eIOLFunction.DEACTIVATED
        Public DataStorage As eDS = eDS.deaktivated
        Public DSUpload As Boolean = False
        Public DSDownload As Boolean = False
        Public Validation As eValidation = eValidation.none
        ''' <summary>
        ''' VendorID is built from two bytes, high byte first, and DeviceID from three. Zero means
        ''' "not given": IOLMSettings creates a device only when both are above zero.
        ''' </summary>
        Public VendorID As Integer = 0
        Public DeviceID As Integer = 0
        Public SerialNumber As String = ""
    End Class
    ''' <summary>
    ''' One physical IO module with one clsConfigIOL per channel. Branch and Slot feed the port
    ''' naming in IOLMSettings.
    ''' </summary>
    Private Class clsIOLModule
        Public ModuleReference As String = ""
        Public IdentNumber As String = ""
        Public Name As String = ""
        ''' <summary>
        ''' Branch number taken from the most recent branch start module before this module; -1 if
        ''' none came before it.
        ''' </summary>
        Public Branch As Integer = 0
        Public Slot As Integer = 0
        Public ConfigSIO As eSIO() = New eSIO(3) {}
        ''' <summary>
        ''' The constructor fills four entries, but both readers resize this array with ReDim to the
        ''' real channel or port count and fill it again.
        ''' </summary>
        Public ConfigIOL As clsConfigIOL() = New clsConfigIOL(3) {}
        Public Sub New()
            For i As Integer = 0 To 3
                ConfigIOL(i) = New clsConfigIOL
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Entry point. Returns 0 when a reader built the ports, 2 when the device ident is not handled
    ''' here or the DP GSD import fails. Project, MKey and DeviceItem must describe an existing
    ''' master; the chosen reader fetches it with Project.GetMaster(MKey).
    ''' </summary>
    Public Function GetMasterConfig(ByRef Project As IOLDT_P.clsProject, _
                                    ByRef DCtg_BL As IOLDT_DC.DeviceCatalogBLInterface, _
                                    ByVal MKey As String, _
                                    ByRef DeviceItem As ClsTPF.clsDeviceItem, _
                                    ByVal EngTool As ClsTPF.eEngineeringTool, _
                                    ByVal Merge As Boolean) As Byte
        ' Matching is an exact string compare of the ident number, so case and leading zeros must
        ' match the listed literals.
        Select Case DeviceItem.IdentNumber
            Case "0x020E" 'CUBE_PN
                Return GetMasterConfig_CubePN(Project, DCtg_BL, MKey, DeviceItem, Merge)
            Case "0x0125", "0x0126", "0x0127" 'MVK
                Return GetMasterConfig_MVKPN(Project, DCtg_BL, MKey, DeviceItem, Merge)
            Case "0x0B8F" 'CUBE_DP
                Return GetMasterConfig_CubeDP(Project, DCtg_BL, MKey, DeviceItem, EngTool, Merge)
            ' Returns the same code as an unknown ident; CheckIgnore handles this ident
            ' separately.
            Case "0x0400" 'IOL Patch
                Return 2 'complete port

            Case Else
                Return 2

        End Select
    End Function

    ''' <summary>
    ''' Maps a submodule ident onto function and data lengths. The two exact idents carry the
    ''' function in byte 4 of their first record, and lengths are zeroed. Other idents with one of
    ''' the two prefixes mean scan mode, with lengths in the last four hex digits. Anything else
    ''' deactivates the port.
    ''' </summary>
    Private Sub GetSubModuleTypeCubePN(ByRef ConfigIOL As clsConfigIOL, ByRef SubModuleItem As ClsTPF.clsSubmoduleItem)

        If SubModuleItem.IdentNumber = "0xDDB10000" Or _
            SubModuleItem.IdentNumber = "0xDDBE0000" Then
            ' The raw byte is converted to eIOLFunction unchanged, so its value must be one of the
            ' enum's members to be handled later.
            ConfigIOL.IOLFunction = SubModuleItem.RecordDataObject(0).Data(4)
            ConfigIOL.InputLen = 0
            ConfigIOL.OutputLen = 0
        ElseIf InStr(SubModuleItem.IdentNumber, "0xDDBE") = 1 Or _
               InStr(SubModuleItem.IdentNumber, "0xDDB1") = 1 Then
            ConfigIOL.IOLFunction = eIOLFunction.SCANMODE
            ' Characters 9 and 10 give the input length and 7 and 8 the output length; example:
            ' "0xDDBE0810" yields OutputLen 8 and InputLen 16.
            ConfigIOL.InputLen = Val("&H" & Mid(SubModuleItem.IdentNumber, 9, 2))
            ConfigIOL.OutputLen = Val("&H" & Mid(SubModuleItem.IdentNumber, 7, 2))
        Else
            ConfigIOL.IOLFunction = eIOLFunction.DEACTIVATED
            ConfigIOL.InputLen = 0
            ConfigIOL.OutputLen = 0
        End If
    End Sub

    ''' <summary>
    ''' Builds a fresh port array from IOLModules, copies it into IOLM port by port and finally sets
    ''' IOLM.MCI.CI_MasterPorts. IOLModules must contain modules with equally long ConfigIOL arrays,
    ''' since the first one's length sets the stride. An empty array clears the master's ports.
    ''' Merge is taken but not read here.
    ''' </summary>
    Private Sub IOLMSettings(ByRef Project As IOLDT_P.clsProject, _
                             ByRef DCtg_BL As IOLDT_DC.DeviceCatalogBLInterface, _
                             ByRef IOLM As IOLDT_M.Master_Interface, _
                             ByRef DeviceItem As ClsTPF.clsDeviceItem, _
                             ByRef IOLModules As clsIOLModule(), _
                             ByVal MasterT As eMasterT, _
                             ByVal Merge As Boolean)
        'set properties in master
        IOLM.MasterInstanceData.UniqueDeviceIdentifier = DeviceItem.DeviceReference
        IOLM.MasterInstanceData.CommRef = DeviceItem.DeviceCommReference

        Dim IOL_Master_Ports() As IOLDT_M.Master_Interface.clsIOL_Master_Port
        Dim Port_Copy() As IOLDT_CI.CI.clsCIMasterPort
        Dim MaxPorts As Integer
        Dim i As Integer
        Dim Slot_Sum As Integer

        ' With no module, the Else branch sets the port count to zero and installs an empty
        ' snapshot.
        If IOLModules.Length > 0 Then

            'get number of ports
            ' For every master type the port count per module is the channel count of the first
            ' module; MVK has a single module.
            Slot_Sum = IOLModules(0).ConfigIOL.Length

            ' One port per channel across all modules; example: three modules of four channels
            ' give twelve ports, indexed 0 to 11.
            ReDim IOL_Master_Ports(IOLModules.Length * Slot_Sum - 1)
            ReDim Port_Copy(IOLModules.Length * Slot_Sum - 1)

            MaxPorts = IOL_Master_Ports.Length

            'set properties in MasterPorts
            For i = 0 To MaxPorts - 1

                'set port properties
                IOL_Master_Ports(i) = New IOLDT_M.Master_Interface.clsIOL_Master_Port
                ' Each port starts with the same physics profile and pin name, whatever its mode.
                IOL_Master_Ports(i).Physics = New IOLDT_C.modCommNetProfile.clsIOLCommNetProfile(IOLDT_C.modCommNetProfile.eIOLCommNetProfile.DI_C_Q, "")
                IOL_Master_Ports(i).PinName = "4"
                ' Ports are laid out Slot_Sum per module. For example, with four per module, port 6
                ' is module 1, channel 2, named "3". Port names repeat 1 to Slot_Sum for each module.
                IOL_Master_Ports(i).PortName = (i Mod Slot_Sum + 1).ToString
                ' The id is the flat index, which later also serves as the channel for the device
                ' communication object.
                IOL_Master_Ports(i).id = i

                'set more port properties
                Select Case IOLModules(i \ Slot_Sum).ConfigIOL(i Mod Slot_Sum).IOLFunction
                    ' Plain SIO and automatic modes get only a port mode; data lengths, data
                    ' storage, inspection and device remain as the new port object set them.
                    Case eIOLFunction.DEACTIVATED
                        IOL_Master_Ports(i).PortMode = IOLDT_CI.CI.eConfiguredMode.AllDeActivated
                        IOL_Master_Ports(i).PortModeDetails = 0
                    Case eIOLFunction.SIOMODEINPUTCLOSED
                        IOL_Master_Ports(i).PortMode = IOLDT_CI.CI.eConfiguredMode.DIC_Input
                        IOL_Master_Ports(i).PortModeDetails = 0
                    ' PortModeDetails 2 marks the open input and 0 the closed input here.
                    ' Port_Copy further down maps both values to Cycle_Time.
                    Case eIOLFunction.SIOMODEINPUTOPEN
                        IOL_Master_Ports(i).PortMode = IOLDT_CI.CI.eConfiguredMode.DIC_Input
                        IOL_Master_Ports(i).PortModeDetails = 2
                    Case eIOLFunction.SIOMODEAUTOMATIC
                        IOL_Master_Ports(i).PortMode = IOLDT_CI.CI.eConfiguredMode.IOL_Automatic
                        IOL_Master_Ports(i).PortModeDetails = 0
                    ' Only scan mode and the two afterParam modes receive data lengths, data
                    ' storage, inspection level and possibly a device. Any other value, such as
                    ' SIOMODEOUTPUT, matches no case, and the port keeps its constructed mode.
                    Case eIOLFunction.SCANMODE, _
                        eIOLFunction.SIOMODEINPUTOPEN_afterParam, _
                        eIOLFunction.SIOMODEINPUTCLOSED_afterParam

                        'set port mode
                        Select Case IOLModules(i \ Slot_Sum).ConfigIOL(i Mod Slot_Sum).IOLFunction
                            Case eIOLFunction.SCANMODE
                                IOL_Master_Ports(i).PortMode = IOLDT_CI.CI.eConfiguredMode.ReadParamAndConfigPort
                                IOL_Master_Ports(i).PortModeDetails = 0
                            ' For the afterParam modes the detail values are set the other way
                            ' round: closed gets 2 and open gets 0.
                            Case eIOLFunction.SIOMODEINPUTCLOSED_afterParam
                                IOL_Master_Ports(i).PortMode = IOLDT_CI.CI.eConfiguredMode.ConfPort
                                IOL_Master_Ports(i).PortModeDetails = 2
                            Case eIOLFunction.SIOMODEINPUTOPEN_afterParam
                                IOL_Master_Ports(i).PortMode = IOLDT_CI.CI.eConfiguredMode.ConfPort
                                IOL_Master_Ports(i).PortModeDetails = 0
                        End Select

                        'set parameter
                        With IOLModules(i \ Slot_Sum).ConfigIOL(i Mod Slot_Sum)
                            ' Lengths come from the reader. In the MVK path GetSubModuleTypeMVKPN
                            ' sets them to zero for every mode other than scan mode.
                            IOL_Master_Ports(i).NbOfInputData = .InputLen
                            IOL_Master_Ports(i).NbOfOutputData = .OutputLen

                            ' showDSWarning stays True only when storage is activated but upload
                            ' and download are both off; each of the three supported combinations
                            ' clears it, and so does any inactive storage mode.
                            Dim showDSWarning As Boolean = True
                            Dim DSUDL As Boolean = False
                            ' Both directions on: automatic backup. DSUDL marks that an upload can
                            ' happen, which is what the compatible-inspection warning checks.
                            If .DataStorage = eDS.aktivated And .DSDownload = True And .DSUpload = True Then
                                IOL_Master_Ports(i).DSconfigure = IOLDT_CI.CI.eDSConfigure.AutoBackupUseIfAvailable
                                showDSWarning = False
                                DSUDL = True
                            End If
                            ' Download without upload leads to UploadDisabled; no upload can
                            ' occur, so DSUDL stays False.
                            If .DataStorage = eDS.aktivated And .DSDownload = True And .DSUpload = False Then
                                IOL_Master_Ports(i).DSconfigure = IOLDT_CI.CI.eDSConfigure.UploadDisabled
                                showDSWarning = False
                            End If
                            ' Upload without download leads to DownloadDisabled; uploads can
                            ' occur, so DSUDL is set.
                            If .DataStorage = eDS.aktivated And .DSUpload = True And .DSDownload = False Then
                                IOL_Master_Ports(i).DSconfigure = IOLDT_CI.CI.eDSConfigure.DownloadDisabled
                                showDSWarning = False
                                DSUDL = True
                            End If
                            If .DataStorage <> eDS.aktivated Then
                                showDSWarning = False
                            End If

                            ' The unsupported combination is only logged at Info level;
                            ' DSconfigure is not assigned and keeps whatever the new port object
                            ' holds.
                            If showDSWarning Then
                                Call IOLDT_C.modCommon.WriteLog("Warning: Not supported GSD Configuration for Data Storage: " & _
                                                                "DS " & .DataStorage.ToString & _
                                                                " upload " & .DSUpload.ToString & _
                                                                " download " & .DSDownload.ToString & _
                                                                " becomes 'disabled'", _
                                                                IOLDT_C.modCommon.eWriteLog.Info)

                            End If

                            If DSUDL And (.Validation <> eValidation.compatible) Then
                                Call IOLDT_C.modCommon.WriteLog("Warning: Inspection Level should be 'compatible' if 'Data Storage' is enabled", _
                                                                IOLDT_C.modCommon.eWriteLog.Info)
                            End If

                            ' A Validation value of 3 matches no case, so the port's inspection
                            ' level is left as constructed.
                            Select Case .Validation
                                Case eValidation.none
                                    IOL_Master_Ports(i).InspectionLevel = IOLDT_CI.CI.eInspectionLevel.NO_CHECK
                                Case eValidation.compatible
                                    IOL_Master_Ports(i).InspectionLevel = IOLDT_CI.CI.eInspectionLevel.TYPE_COMP
                                    ' Only the compatible level is checked for zero IDs; with them
                                    ' no device is created further down, because that step needs
                                    ' both IDs above zero.
                                    If .DeviceID = 0 Or .VendorID = 0 Then
                                        Call IOLDT_C.modCommon.WriteLog("Warning: Inspection Level 'compatible' with not valid Vendor ID or Device ID will cause 'wrong device' error", _
                                                                        IOLDT_C.modCommon.eWriteLog.Info)
                                    End If
                                Case eValidation.identical
                                    IOL_Master_Ports(i).InspectionLevel = IOLDT_CI.CI.eInspectionLevel.TYPE_IDENT
                            End Select
                            ' Revision defaults to V11 here; the device lookup below may change it
                            ' to the revision of the device type found.
                            IOL_Master_Ports(i).ConfiguredRevisionID = IOLDT_IODI.iIODI.eIOLRevision.V11
                            IOL_Master_Ports(i).ConfiguredDeviceID = .DeviceID
                            IOL_Master_Ports(i).ConfiguredVendorID = .VendorID
                            IOL_Master_Ports(i).ConfiguredSerialNumber = .SerialNumber

                            ' The message box blocks until the user confirms, once per affected
                            ' port, so reading a configuration with several such ports shows
                            ' several dialogs.
                            If IOL_Master_Ports(i).DSconfigure <> IOLDT_CI.CI.eDSConfigure.ConfigDisabled _
                                And .Validation = eValidation.none Then
                                MsgBox(IOLDT_C.modCommon.msg("msgIOLMSettings", "Warning: It's not allowed to use data storage without inspection level at port ") & _
                               IOL_Master_Ports(i).PortName & vbCrLf & _
                               IOLDT_C.modCommon.msg("msgIOLMSettings2", "Please change configuration in 'HW Config' of the PLC tool"), _
                               MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, IOLDT_C.modCommon.cTitel)
                            End If

                            ' A device object is attached only when inspection is on and both IDs
                            ' are positive; otherwise the port has no device, which the copy step
                            ' below takes into account.
                            If .Validation <> eValidation.none And .DeviceID > 0 And .VendorID > 0 Then
                                Dim myIOLDevice_Parent As New IOLDT_D.Device_Interface.clsMyMaster(IOLM.MasterInstanceData.ProjectId, _
                                                         "", _
                                                         IOLM.MasterType.GetDeviceName(), _
                                                         IOL_Master_Ports(i).PortName, _
                                                         IOL_Master_Ports(i).PinName, _
                                                         IOL_Master_Ports(i).id)

                                ' The communication object ties the port to the master's MCI and
                                ' comm reference, using the port's flat id as channel.
                                Dim PortCom As New IOLDT_M.clsDeviceCom(IOL_Master_Ports(i), IOLM.MCI, IOLM.MasterInstanceData.CommRef, IOL_Master_Ports(i).id)
                                Dim IOLDeviceCom As IOLDT_D.Device_Comm_Interface = PortCom

                                'get device type from parameter: DeviceID & VendorID
                                Dim DType As IOLDT_DC.clsDeviceType
                                ' With data storage active only the V11 device type is looked up
                                ' and the revision is forced to V11; without it V10 is tried as a
                                ' fallback.
                                If .DataStorage = eDS.aktivated Then
                                    'in this case device type can only be from the mentioned device (VendorID & DeviceID)
                                    DType = DCtg_BL.DeviceType(.VendorID, .DeviceID, IOLDT_IODI.iIODI.eIOLRevision.V11)
                                    IOL_Master_Ports(i).ConfiguredRevisionID = IOLDT_IODI.iIODI.eIOLRevision.V11
                                Else
                                    DType = DCtg_BL.DeviceType(.VendorID, .DeviceID, IOLDT_IODI.iIODI.eIOLRevision.V11)
                                    ' Example: a device known only as V10 fails the V11 lookup, is
                                    ' found as V10, and the port then takes that type's revision.
                                    If IsNothing(DType) Then DType = DCtg_BL.DeviceType(.VendorID, .DeviceID, IOLDT_IODI.iIODI.eIOLRevision.V10)
                                    If Not IsNothing(DType) Then IOL_Master_Ports(i).ConfiguredRevisionID = DType.IOLCommNetProfile.IOLRevision
                                End If

                                ' Found type: a catalog device with variant index 0. Not found: a
                                ' generic device built from the configured IDs and revision,
                                ' marked by variant index -1.
                                If Not IsNothing(DType) Then

                                    'with device type: generate device 
                                    IOL_Master_Ports(i).Device = New IOLDT_D.clsDevice(DType, _
                                                                                       Nothing, _
                                                                                       0, _
                                                                                       IOLDeviceCom, _
                                                                                       IOLDT_D.Device_Interface.eUserRole.configuration, _
                                                                                       Project.Language, _
                                                                                       myIOLDevice_Parent, _
                                                                                       DCtg_BL.StdEventCollection, _
                                                                                       DCtg_BL.StdErrorCollection)
                                    IOL_Master_Ports(i).SelectedVariantIndex = 0
                                Else
                                    'no devicetype: generate generic device
                                    Dim GenDev As New IOLDT_D.Device_Interface.clsGenericDevice
                                    GenDev.vendorId = IOL_Master_Ports(i).ConfiguredVendorID
                                    GenDev.deviceId = IOL_Master_Ports(i).ConfiguredDeviceID
                                    GenDev.productId = ""
                                    GenDev.revisionId = IOL_Master_Ports(i).ConfiguredRevisionID
                                    IOL_Master_Ports(i).Device = New IOLDT_D.clsDevice(Nothing, _
                                                                                       GenDev, _
                                                                                       0, _
                                                                                       IOLDeviceCom, _
                                                                                       IOLDT_D.Device_Interface.eUserRole.configuration, _
                                                                                       Project.Language, _
                                                                                       myIOLDevice_Parent, _
                                                                                       DCtg_BL.StdEventCollection, _
                                                                                       DCtg_BL.StdErrorCollection)
                                    IOL_Master_Ports(i).SelectedVariantIndex = -1 'generic device

                                End If
                            End If

                        End With
                End Select

                ' Prefix for the branch label in ModuleName: "S" for German project language, "B"
                ' for any other.
                Dim tmp As String = ""
                If Project.Language = "de" Then
                    tmp = "S"
                Else
                    tmp = "B"
                End If
                '---set x-coordinate---
                Select Case MasterT
                    Case eMasterT.CUBE_DP
                        ' Example: module in slot 5, branch 1, channel index 2 with English
                        ' language gives ModuleName "8 (B1)", Slot 5 and SubSlot 3.
                        Dim co As Integer = IOLModules(i \ Slot_Sum).Slot + (i Mod Slot_Sum) + 1
                        IOL_Master_Ports(i).ModuleName = co.ToString & " (" & tmp & IOLModules(i \ Slot_Sum).Branch.ToString & ")"
                        IOL_Master_Ports(i).Slot = IOLModules(i \ Slot_Sum).Slot
                        IOL_Master_Ports(i).SubSlot = (i Mod Slot_Sum) + 1
                    Case eMasterT.CUBE_PN
                        ' Here the stride is the literal 4, not Slot_Sum, and subslots start at 2;
                        ' example: port 5 lies in module 1, subslot 3.
                        IOL_Master_Ports(i).ModuleName = IOLModules(i \ 4).Slot.ToString & " (" & tmp & IOLModules(i \ 4).Branch.ToString & ")"
                        IOL_Master_Ports(i).Slot = IOLModules(i \ 4).Slot
                        IOL_Master_Ports(i).SubSlot = (i Mod 4) + 2
                    Case eMasterT.MVK2
                        ' MVK masters have one module in slot 2; the subslot is the 1-based
                        ' channel and the name stays empty.
                        IOL_Master_Ports(i).Slot = 2
                        IOL_Master_Ports(i).SubSlot = (i Mod Slot_Sum) + 1
                        IOL_Master_Ports(i).ModuleName = ""
                    Case eMasterT.MVK4
                        IOL_Master_Ports(i).Slot = 2
                        IOL_Master_Ports(i).SubSlot = (i Mod Slot_Sum) + 1
                        IOL_Master_Ports(i).ModuleName = ""
                End Select

                'copy Port because it will be changed from Master
                Port_Copy(i) = New IOLDT_CI.CI.clsCIMasterPort
                ' The copy is taken before CopyFrom, so CI_MasterPorts holds the values read here;
                ' the tool call then hands it the master's ports (clsTCI.GetMasterConfig).
                Port_Copy(i).NbOfInputData = IOL_Master_Ports(i).NbOfInputData
                Port_Copy(i).NbOfOutputData = IOL_Master_Ports(i).NbOfOutputData
                Port_Copy(i).Slot = IOL_Master_Ports(i).Slot
                Port_Copy(i).SubSlot = IOL_Master_Ports(i).SubSlot
                'copy Port mode
                Port_Copy(i).PortMode = IOL_Master_Ports(i).PortMode
                ' Details 0, 1, 2, 64 and 128 map to Cycle_Time and any other value to Automatic;
                ' this method itself only assigns 0 or 2.
                Select Case IOL_Master_Ports(i).PortModeDetails
                    Case 1 : Port_Copy(i).ModeDetails = IOLDT_CI.CI.eModeDetails.Cycle_Time
                    Case 2 : Port_Copy(i).ModeDetails = IOLDT_CI.CI.eModeDetails.Cycle_Time
                    Case 64 : Port_Copy(i).ModeDetails = IOLDT_CI.CI.eModeDetails.Cycle_Time
                    Case 0 : Port_Copy(i).ModeDetails = IOLDT_CI.CI.eModeDetails.Cycle_Time
                    Case 128 : Port_Copy(i).ModeDetails = IOLDT_CI.CI.eModeDetails.Cycle_Time
                    Case Else : Port_Copy(i).ModeDetails = IOLDT_CI.CI.eModeDetails.Automatic
                End Select

            Next i

            ' The port count must be set before the copy loop, which walks GetNbOfPorts and
            ' indexes the new array with the same i, so both counts must agree.
            IOLM.SetNbOfPorts(IOLModules.Length * Slot_Sum)
            For i = 0 To IOLM.GetNbOfPorts - 1
                Dim CopyWithoutDevice As Boolean
                CopyWithoutDevice = False
                ' A matching device type CRC on both the existing and the new port's device leads
                ' to CopyFromWithoutDevice instead of CopyFrom.
                If Not IsNothing(IOLM.IOL_Master_Port(i).Device) AndAlso _
                   Not IsNothing(IOL_Master_Ports(i).Device) AndAlso _
                   Not IsNothing(IOLM.IOL_Master_Port(i).Device.DeviceType) AndAlso _
                   Not IsNothing(IOL_Master_Ports(i).Device.DeviceType) AndAlso _
                   IOLM.IOL_Master_Port(i).Device.DeviceType.CRC = IOL_Master_Ports(i).Device.DeviceType.CRC Then
                    CopyWithoutDevice = True
                End If
                ' The same happens when the new port has no device but is in IOL link mode while
                ' the existing port has one; in every other case CopyFrom is used.
                If Not IsNothing(IOLM.IOL_Master_Port(i).Device) AndAlso _
                   IsNothing(IOL_Master_Ports(i).Device) AndAlso _
                   IOL_Master_Ports(i).isIOLinkMode Then
                    CopyWithoutDevice = True
                End If
                If CopyWithoutDevice Then
                    IOLM.IOL_Master_Port(i).CopyFromWithoutDevice(IOL_Master_Ports(i))
                Else
                    IOLM.IOL_Master_Port(i).CopyFrom(IOL_Master_Ports(i))
                End If
            Next i
            ' The snapshot holds the values read from the configuration, not the master's ports
            ' after copying.
            IOLM.MCI.CI_MasterPorts = Port_Copy

        Else

            'kein IO-Modul is angeschlossen
            Dim Port_Empty() As IOLDT_CI.CI.clsCIMasterPort

            ' ReDim to -1 creates a zero-length array rather than Nothing, so readers of
            ' CI_MasterPorts can still use its Length.
            ReDim Port_Empty(-1)

            ' With no modules found the master ends up with no ports.
            IOLM.SetNbOfPorts(0)
            IOLM.MCI.CI_MasterPorts = Port_Empty

        End If

    End Sub

    ''' <summary>
    ''' Walks the module list in slot order, tracking branch markers and IOL modules, and reads each
    ''' following channel module's parameters from the telegram at a running byte offset. Returns 2
    ''' when the GSD file cannot be imported, otherwise 0 after IOLMSettings ran.
    ''' </summary>
    Private Function GetMasterConfig_CubeDP(ByRef Project As IOLDT_P.clsProject, _
                                            ByRef DCtg_BL As IOLDT_DC.DeviceCatalogBLInterface, _
                                            ByVal MKey As String, _
                                            ByRef DeviceItem As ClsTPF.clsDeviceItem, _
                                            ByVal EngTool As ClsTPF.eEngineeringTool, _
                                            ByVal Merge As Boolean) As Byte

        Dim IOLM As IOLDT_M.Master_Interface
        Dim i As Integer
        Dim GSD As clsBaseGSD
        Dim IOLModules() As clsIOLModule
        Dim PrmTelegram() As Byte
        Dim k As Integer
        Dim BranchNr As Integer
        Dim LastSlotNr As Integer
        Dim PLCtool As Integer

        ' The master must already exist in the project; its master type also gives the channel
        ' count per IOL module.
        IOLM = Project.GetMaster(MKey)

        GSD = New clsGSDDP

        ' The GSD module list is needed to get each module's name, data lengths, reference and
        ' extra parameter length.
        If Not GSD.Import(DeviceItem.UsedConfigFile, "", True) Then
            Return 2
        End If

        'Parameter Telegram in Byte Array konvertieren
        ReDim PrmTelegram(-1)
        ' The telegram is a hex string whose first two characters are skipped; each pair after
        ' them gives one byte. Example: "0x0A1B" has length 6, so 6 \ 2 - 2 = 1 and bytes 0x0A and
        ' 0x1B are read from characters 3 and 5.
        ReDim PrmTelegram(DeviceItem.PrmTelegram.Length \ 2 - 2)

        For i = 0 To DeviceItem.PrmTelegram.Length \ 2 - 2
            PrmTelegram(i) = Val("&H" & Mid(DeviceItem.PrmTelegram, 3 + i * 2, 2))
        Next i

        ' Starts empty and grows by one with ReDim Preserve for each IOL module found.
        ReDim IOLModules(-1)

        'get Branch Number
        BranchNr = -1

        'get last slot number from IOL Port
        LastSlotNr = -1

        'set position in parameter telegram
        Select Case EngTool
            ' Byte offset in the telegram where the first module's parameter block starts: 5 for
            ' one tool, 12 for the other and for any unrecognised tool.
            Case ClsTPF.eEngineeringTool.STEP7
                PLCtool = 5
            Case ClsTPF.eEngineeringTool.TIAPortal
                PLCtool = 12
            Case Else
                'default value
                PLCtool = 12
        End Select

        ' Slot of the latest IOL module; channel modules compute their channel index relative to
        ' it.
        Dim IOLSlot As Integer
        IOLSlot = 0

        'get modules and submodules
        For i = 0 To DeviceItem.ModuleItem.Length - 1
            Dim k2 As Integer
            ' The first two list entries are taken in order; from the third on, the module whose
            ' Slot equals i + 1 is searched, so later modules are handled in slot order whatever
            ' their list order.
            If i < 2 Then
                k2 = i
            Else
                For k = 2 To DeviceItem.ModuleItem.Length - 1
                    If DeviceItem.ModuleItem(k).Slot = i + 1 Then
                        k2 = k
                        Exit For
                    End If
                Next
            End If
            ' The ident is read as hex from character 3 on; example: "0x003B" asks the GSD for
            ' module 59.
            Dim gsdItem As clsBaseGSD.s_Module = GSD.GetModule(Val("&H" & Mid(DeviceItem.ModuleItem(k2).IdentNumber, 3)))

            Select Case DeviceItem.ModuleItem(k2).IdentNumber
                ' Each branch start ends any current run of channel modules by setting LastSlotNr
                ' to -1.
                Case "0x00C8" 'Branch 0 start
                    BranchNr = 0
                    LastSlotNr = -1
                Case "0x00C9" 'Branch 1 start
                    BranchNr = 1
                    LastSlotNr = -1
                Case "0x00CA" 'Branch 2 start
                    BranchNr = 2
                    LastSlotNr = -1
                Case "0x00CB" 'Branch 3 start
                    BranchNr = 3
                    LastSlotNr = -1
                Case "0x003B" 'IOL
                    ' The channel array is sized from the first IO module type of the master, not
                    ' from the module itself, and each entry gets fresh defaults.
                    ReDim Preserve IOLModules(IOLModules.Length)
                    IOLModules(IOLModules.Length - 1) = New clsIOLModule
                    IOLModules(IOLModules.Length - 1).Branch = BranchNr
                    IOLModules(IOLModules.Length - 1).Slot = DeviceItem.ModuleItem(k2).Slot
                    IOLModules(IOLModules.Length - 1).IdentNumber = DeviceItem.ModuleItem(k2).IdentNumber
                    IOLModules(IOLModules.Length - 1).ModuleReference = DeviceItem.ModuleItem(k2).ModuleReference
                    IOLModules(IOLModules.Length - 1).Name = DeviceItem.ModuleItem(k2).Name
                    ReDim IOLModules(IOLModules.Length - 1).ConfigIOL(IOLM.MasterType.IOModuleTypes(0).IOChannels.Length - 1)
                    For k = 0 To IOLM.MasterType.IOModuleTypes(0).IOChannels.Length - 1
                        IOLModules(IOLModules.Length - 1).ConfigIOL(k) = New clsConfigIOL
                    Next
                    ' LastSlotNr 0 opens a run; following channel modules are accepted while it is
                    ' not -1.
                    LastSlotNr = 0
                    IOLSlot = DeviceItem.ModuleItem(k2).Slot
                Case Else
                    'less than 4 slot connected
                    If IsNothing(gsdItem.Param) Then ReDim gsdItem.Param(-1)
                    'show only IOLink modules
                    If (InStr(gsdItem.Name, "IOL_") > 0) And _
                       (InStr(gsdItem.Name, "_V11") > 0) Then
                        ' Channel modules count only while a run is open. ConfigSlot is the slot
                        ' distance minus one; example: IOL module in slot 4 and channel module in
                        ' slot 6 give channel index 1.
                        If (LastSlotNr <= IOLM.MasterType.IOModuleTypes(0).IOChannels.Length) And (LastSlotNr <> -1) Then
                            Dim StartIndex1 As Integer
                            Dim ConfigSlot As Integer
                            StartIndex1 = PLCtool
                            ConfigSlot = DeviceItem.ModuleItem(k2).Slot - IOLSlot - 1
                            ' The block needs the seven bytes after StartIndex1; if the telegram
                            ' is shorter the error is logged and that channel keeps its defaults.
                            If StartIndex1 + 7 < PrmTelegram.Length Then
                                'get parameter line
                                With IOLModules(IOLModules.Length - 1).ConfigIOL(ConfigSlot)
                                    ' Byte +1 holds the cycle time fields and byte +2 packs
                                    ' diagnosis (bits 0-1), storage mode (2-3), upload (4),
                                    ' download (5) and validation (6-7).
                                    .Multiplier = PrmTelegram(StartIndex1 + 1) And &H3F
                                    .Base = (PrmTelegram(StartIndex1 + 1) And &HC0) >> 6
                                    .Diagnosis = CType(PrmTelegram(StartIndex1 + 2) And &H3, eDiag)
                                    .DataStorage = CType((PrmTelegram(StartIndex1 + 2) And &HC) >> 2, eDS)
                                    .DSUpload = ((PrmTelegram(StartIndex1 + 2) And &H10) = &H10)
                                    .DSDownload = ((PrmTelegram(StartIndex1 + 2) And &H20) = &H20)
                                    .Validation = CType((PrmTelegram(StartIndex1 + 2) And &HC0) >> 6, eValidation)
                                    Select Case .Validation
                                        Case eValidation.compatible
                                            ' IDs are read only for compatible. Example: bytes +3
                                            ' to +7 of 0x01 0x2C 0x00 0x01 0x00 give VendorID 300
                                            ' and DeviceID 256. Identical leaves both at 0, so no
                                            ' device is created later.
                                            .VendorID = PrmTelegram(StartIndex1 + 3) * 256 + _
                                                        PrmTelegram(StartIndex1 + 4)
                                            .DeviceID = PrmTelegram(StartIndex1 + 5) * 256 * 256 + _
                                                        PrmTelegram(StartIndex1 + 6) * 256 + _
                                                        PrmTelegram(StartIndex1 + 7)
                                        Case Else
                                            .VendorID = 0
                                            .DeviceID = 0
                                    End Select
                                    ' GSD names containing "Byte" mean scan mode with the GSD data
                                    ' lengths; other names are mapped by GSD reference number.
                                    If InStr(gsdItem.Name, "Byte") > 0 Then
                                        .InputLen = gsdItem.NbOfInputData
                                        .OutputLen = gsdItem.NbOfOutputData
                                        .IOLFunction = eIOLFunction.SCANMODE
                                    Else
                                        ' Example: reference 223 gives offset 3 and
                                        ' SIOMODEINPUTOPEN_afterParam. References outside 220 to
                                        ' 224 leave the function at its default, DEACTIVATED.
                                        If gsdItem.Reference <= 224 And gsdItem.Reference >= 220 Then
                                            Select Case gsdItem.Reference - 220
                                                Case 0
                                                    .IOLFunction = eIOLFunction.DEACTIVATED
                                                Case 2, 1
                                                    .IOLFunction = eIOLFunction.SIOMODEINPUTOPEN
                                                Case 3
                                                    .IOLFunction = eIOLFunction.SIOMODEINPUTOPEN_afterParam
                                                Case 4
                                                    .IOLFunction = eIOLFunction.SIOMODEINPUTCLOSED_afterParam
                                            End Select
                                        End If
                                    End If
                                End With
                            Else
                                IOLDT_C.modCommon.WriteLog("GetMasterConfig_CubeDP: param telegram too short", IOLDT_C.modCommon.eWriteLog.Error)
                            End If

                            ' The channel counter advances even when the telegram was too short,
                            ' so the run length does not depend on the telegram.
                            LastSlotNr = LastSlotNr + 1

                        End If 'LastSlotNr = -1
                    Else
                        ' A module that is not a matching IOL channel module closes the run; later
                        ' channel modules are ignored until the next IOL module.
                        LastSlotNr = -1
                    End If
            End Select
            ' Every module, including branch markers and IOL modules, moves the offset by its own
            ' extra parameter length. Example: start 12 and lengths 0, 3 and 8 put the third
            ' module's block at 15.
            PLCtool = PLCtool + gsdItem.ExtParDataLen

        Next i

        Call IOLMSettings(Project, _
                          DCtg_BL, _
                          IOLM, _
                          DeviceItem, _
                          IOLModules, _
                          eMasterT.CUBE_DP, _
                          Merge)

        Return 0

    End Function

    ''' <summary>
    ''' Builds one module with a channel per master port from the submodules of the third module
    ''' item, then calls IOLMSettings with MVK2 for two ports or MVK4 otherwise. Returns 0 in every
    ''' case shown.
    ''' </summary>
    Private Function GetMasterConfig_MVKPN(ByRef Project As IOLDT_P.clsProject, _
                                           ByRef DCtg_BL As IOLDT_DC.DeviceCatalogBLInterface, _
                                           ByVal MKey As String, _
                                           ByRef DeviceItem As ClsTPF.clsDeviceItem, _
                                           ByVal Merge As Boolean) As Byte

        Dim IOLM As IOLDT_M.Master_Interface
        Dim IOLModules() As clsIOLModule
        Dim PortQuantity As Integer
        '=================MVKPN
        IOLM = Project.GetMaster(MKey)

        ' Exactly two module items means no port submodules; the master's ports are cleared and
        ' IOLMSettings is not called, so CI_MasterPorts is not touched.
        If DeviceItem.ModuleItem.Length = 2 Then
            IOLM.SetNbOfPorts(0)
            'no submoduls configured
            Return 0
        End If
        ' The port count comes from the master as it stands, not from the device item; this call
        ' relies on it already being set.
        PortQuantity = IOLM.GetNbOfPorts

        ReDim IOLModules(0)
        IOLModules(0) = New clsIOLModule
        IOLModules(0).Branch = 0
        IOLModules(0).Slot = 2
        IOLModules(0).IdentNumber = DeviceItem.ModuleItem(2).IdentNumber
        IOLModules(0).ModuleReference = DeviceItem.ModuleItem(2).ModuleReference
        IOLModules(0).Name = DeviceItem.ModuleItem(2).Name

        ' With zero ports this ReDim creates an empty array and the method returns before any port
        ' is built.
        ReDim IOLModules(0).ConfigIOL(PortQuantity - 1)

        If PortQuantity = 0 Then
            Return 0
        End If
        Dim i_IOLPort As Integer
        Dim CSubmodule As ClsTPF.clsSubmoduleItem
        Dim SlotNr As Integer
        Dim AdHocFlag As Boolean
        Dim k As Integer
        For i_IOLPort = 0 To PortQuantity - 1

            ' Every port first gets SIOMODEAUTOMATIC, or SIOMODEINPUTOPEN for the two listed
            ' device idents when the first module has the listed ident; submodules below overwrite
            ' the ports they cover.
            IOLModules(0).ConfigIOL(i_IOLPort) = New clsConfigIOL
            IOLModules(0).ConfigIOL(i_IOLPort).IOLFunction = eIOLFunction.SIOMODEAUTOMATIC
            If (DeviceItem.IdentNumber = "0x0125" Or _
               DeviceItem.IdentNumber = "0x0127") And _
               Not IsNothing(DeviceItem.ModuleItem) AndAlso DeviceItem.ModuleItem.Length > 0 Then

                Select Case DeviceItem.ModuleItem(0).IdentNumber
                    Case "0x0000D8DC" 'MVK-PN IOL vorverarbeitet // gib es bei MVK3 nur SM:220 oder 225
                        IOLModules(0).ConfigIOL(i_IOLPort).IOLFunction = eIOLFunction.SIOMODEINPUTOPEN
                End Select
            End If

        Next i_IOLPort
        'get IOL Parameter
        For i_IOLPort = 0 To DeviceItem.ModuleItem(2).SubmoduleItem.Length - 1

            SlotNr = DeviceItem.ModuleItem(2).SubmoduleItem(i_IOLPort).Subslot - 1
            ' Subslots are 1-based; the port index is Subslot - 1, so each subslot must lie
            ' between 1 and PortQuantity.
            CSubmodule = DeviceItem.ModuleItem(2).SubmoduleItem(i_IOLPort)

            'set Flag for auto or adhoc configuration
            AdHocFlag = False
            ' A record whose byte 3 is 31 and which has at least 14 bytes marks the submodule as
            ' ad hoc; one such record is enough.
            For k = 0 To CSubmodule.RecordDataObject.Length - 1

                If (CSubmodule.RecordDataObject(k).Data(3) = 31) Then
                    'Parameter sind vorhanden (adhoc)
                    If CSubmodule.RecordDataObject(k).Data.Length >= 14 Then AdHocFlag = True
                End If

            Next k

            If AdHocFlag = False Then

                ' In the non ad hoc case the channel ident takes its mode from byte 4 of the
                ' second record: 7 gives automatic, 1 open input, anything else or a missing
                ' record deactivates the port.
                If CSubmodule.IdentNumber = "0x00010000" Then 'Kanal 'aktiv'
                    If CSubmodule.RecordDataObject.Length > 1 Then
                        If CSubmodule.RecordDataObject(1).Data.Length > 4 Then
                            Select Case CSubmodule.RecordDataObject(1).Data(4)
                                Case 7  'IOL automatic
                                    IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).IOLFunction = eIOLFunction.SIOMODEAUTOMATIC
                                Case 1  'DI
                                    IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).IOLFunction = eIOLFunction.SIOMODEINPUTOPEN
                                Case Else
                                    IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).IOLFunction = eIOLFunction.DEACTIVATED
                            End Select
                        Else
                            IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).IOLFunction = eIOLFunction.DEACTIVATED
                        End If
                    Else
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).IOLFunction = eIOLFunction.DEACTIVATED
                    End If

                Else 'Else für not IOL-function

                    ' Other idents need at least five records; each is read at byte 4 onward, and
                    ' fewer records reset the port to the deactivated defaults.
                    If CSubmodule.RecordDataObject.Length >= 5 Then

                        ' Bit layout differs from the DP telegram: diagnosis bits 0-1 of record 0,
                        ' storage mode bits 0-1, upload bit 2 and download bit 3 of record 2,
                        ' validation bits 0-1 of record 3.
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).Diagnosis = CType(CSubmodule.RecordDataObject(0).Data(4) And &H3, eDiag)
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).Multiplier = CSubmodule.RecordDataObject(1).Data(4) And &H3F
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).Base = (CSubmodule.RecordDataObject(1).Data(4) And &HC0) >> 6
                        Dim DS_Mode As eDS
                        Dim DS_Dnup As Boolean
                        Dim DS_Dndn As Boolean
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).DataStorage = CType((CSubmodule.RecordDataObject(2).Data(4) And &H3), eDS)
                        DS_Mode = IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).DataStorage
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).DSUpload = (CSubmodule.RecordDataObject(2).Data(4) And &H4) = &H4
                        DS_Dnup = IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).DSUpload
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).DSDownload = (CSubmodule.RecordDataObject(2).Data(4) And &H8) = &H8
                        DS_Dndn = IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).DSDownload
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).Validation = CType((CSubmodule.RecordDataObject(3).Data(4) And &H3), eValidation)
                        Select Case IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).Validation
                            Case eValidation.compatible
                                ' Bytes 5 and 6 form VendorID and bytes 7 to 9 DeviceID, high byte
                                ' first; unlike the DP reader, identical also reads the IDs.
                                IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).VendorID = CSubmodule.RecordDataObject(3).Data(5) * 256 + _
                                                                                               CSubmodule.RecordDataObject(3).Data(6)
                                IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).DeviceID = CSubmodule.RecordDataObject(3).Data(7) * 256 * 256 + _
                                                                                           CSubmodule.RecordDataObject(3).Data(8) * 256 + _
                                                                                           CSubmodule.RecordDataObject(3).Data(9)
                            Case eValidation.identical

                                IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).VendorID = CSubmodule.RecordDataObject(3).Data(5) * 256 + _
                                                                                           CSubmodule.RecordDataObject(3).Data(6)
                                IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).DeviceID = CSubmodule.RecordDataObject(3).Data(7) * 256 * 256 + _
                                                                                           CSubmodule.RecordDataObject(3).Data(8) * 256 + _
                                                                                           CSubmodule.RecordDataObject(3).Data(9)
                                ' The serial number is bytes 10 to 25 of the fourth record, so
                                ' that record must hold at least 26 bytes. It is decoded as UTF-8
                                ' and cut at the first zero byte; example: "AB" followed by zeros
                                ' becomes "AB".
                                Dim Serial_t As Byte()
                                ReDim Serial_t(15)
                                Array.ConstrainedCopy(CSubmodule.RecordDataObject(3).Data, 10, Serial_t, 0, 16)
                                Dim Serial As String
                                Serial = System.Text.Encoding.UTF8.GetString(Serial_t)
                                If InStr(Serial, Chr(0)) > 0 Then
                                    Serial = Mid(Serial, 1, InStr(Serial, Chr(0)) - 1)
                                End If
                                IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).SerialNumber = Serial

                            Case Else
                                IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).VendorID = 0
                                IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).DeviceID = 0
                                IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).SerialNumber = ""
                        End Select

                        ' The fifth record's byte 4 becomes the port function unchanged,
                        ' overriding the defaults set before the submodule loop.
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).IOLFunction = CType(CSubmodule.RecordDataObject(4).Data(4), eIOLFunction)

                    Else

                        ' Too few records reset every field, including the serial number, and
                        ' deactivate the port.
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).Multiplier = 0
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).Base = 0
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).Diagnosis = eDiag.Off
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).DataStorage = eDS.deaktivated
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).DSUpload = False
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).DSDownload = False
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).Validation = eValidation.none
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).VendorID = 0
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).DeviceID = 0
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).SerialNumber = ""
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).IOLFunction = eIOLFunction.DEACTIVATED

                    End If

                End If

            Else

                If CSubmodule.IdentNumber = "0x00010000" Then
                    'Kanal 'aktiv'
                    Dim M As Integer
                    Dim k1 As Integer
                    ' M starts at 8 so that a submodule without a matching record falls to the
                    ' deactivated case; if several records match, the last one wins.
                    M = 8
                    For k1 = 0 To CSubmodule.RecordDataObject.Length - 1

                        If (CSubmodule.RecordDataObject(k1).Data(3) = 31) Then
                            ' get port mode
                            M = CSubmodule.RecordDataObject(k1).Data(4)

                        End If

                    Next
                    'M Mode :  1 IOL
                    'M Mode :  2 Normal 
                    'M Mode :  4 ALL
                    'M Mode :  7 DI
                    'M Mode :  8 DO

                    Select Case M
                        ' Raw 7 gives automatic, 1 open input, 4 output and anything else
                        ' deactivated.
                        Case 7 'DI
                            IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).IOLFunction = eIOLFunction.SIOMODEAUTOMATIC
                        Case 1 'IOLINK
                            'Auf SIOMODEINPUTOPEN/0x01 setzen
                            IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).IOLFunction = eIOLFunction.SIOMODEINPUTOPEN
                        Case 4 'DO
                            IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).IOLFunction = eIOLFunction.SIOMODEOUTPUT
                        Case Else
                            IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).IOLFunction = eIOLFunction.DEACTIVATED
                    End Select
                Else
                    ' Other ad hoc submodules need exactly two records with at least 14 bytes in
                    ' the second; its byte 5 selects the storage combination.
                    If CSubmodule.RecordDataObject.Length = 2 AndAlso CSubmodule.RecordDataObject(1).Data.Length >= 14 Then
                        Select Case CSubmodule.RecordDataObject(1).Data(5)
                            Case 2 'Scanmode DS deaktiviert
                                IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).DataStorage = eDS.deaktivated
                                IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).DSUpload = False
                                IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).DSDownload = False
                                IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).Validation = eValidation.compatible
                            Case 3 '=0x03 Scanmode DS aktiviert DS Dowbnload und Download aktiviert
                                IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).DataStorage = eDS.aktivated
                                IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).DSUpload = True
                                IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).DSDownload = True
                                IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).Validation = eValidation.compatible
                            Case 4 '= 04 Scanmode DS delete funktion aktiviert Download nicht vorhanden 
                                IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).DataStorage = eDS.aktivated
                                IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).DSUpload = False
                                IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).DSDownload = True
                                IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).Validation = eValidation.compatible
                            Case Else
                                IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).DataStorage = eDS.deaktivated
                                IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).DSUpload = False
                                IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).DSDownload = False
                                IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).Validation = eValidation.none 'REV-10 Falscher Wert für Inspection Level
                        End Select

                        ' IDs come from bytes 6 to 10 of the second record and only for
                        ' compatible, which cases 2, 3 and 4 all set; other values zero them and
                        ' the serial number.
                        Select Case IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).Validation
                            Case eValidation.compatible
                                IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).VendorID = CSubmodule.RecordDataObject(1).Data(6) * 256 + _
                                                                                           CSubmodule.RecordDataObject(1).Data(7)
                                IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).DeviceID = CSubmodule.RecordDataObject(1).Data(8) * 256 * 256 + _
                                                                                           CSubmodule.RecordDataObject(1).Data(9) * 256 + _
                                                                                           CSubmodule.RecordDataObject(1).Data(10)
                            Case Else
                                IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).VendorID = 0
                                IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).DeviceID = 0
                                IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).SerialNumber = ""
                        End Select
                        ' Every ad hoc submodule that passes the record check is put into scan
                        ' mode, whatever byte 5 held.
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).IOLFunction = eIOLFunction.SCANMODE

                    Else

                        ' Failing the record check resets the port to the deactivated defaults.
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).Multiplier = 0
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).Base = 0
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).Diagnosis = eDiag.Off
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).DataStorage = eDS.deaktivated
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).DSUpload = False
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).DSDownload = False
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).Validation = eValidation.none
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).VendorID = 0
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).DeviceID = 0
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).SerialNumber = ""
                        IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1).IOLFunction = eIOLFunction.DEACTIVATED

                    End If
                End If

            End If 'AdHocFlag

            ' Runs for each submodule after its function is set, so the data lengths always match
            ' the final function: zero unless scan mode.
            Call GetSubModuleTypeMVKPN(IOLModules(0).ConfigIOL(CSubmodule.Subslot - 1), DeviceItem.ModuleItem(2).SubmoduleItem(i_IOLPort))

        Next i_IOLPort

        ' Two port entries choose MVK2; any other count, including more than four, chooses MVK4.
        If IOLModules(0).ConfigIOL.Length = 2 Then
            Call IOLMSettings(Project, _
                              DCtg_BL, _
                              IOLM, _
                              DeviceItem, _
                              IOLModules, _
                              eMasterT.MVK2, _
                              Merge)
        Else
            Call IOLMSettings(Project, _
                              DCtg_BL, _
                              IOLM, _
                              DeviceItem, _
                              IOLModules, _
                              eMasterT.MVK4, _
                              Merge)
        End If

        Return 0

    End Function

    ''' <summary>
    ''' Sets data lengths from the submodule ident only for scan mode ports whose ident starts with
    ''' "0x0001"; all others end with both lengths at zero. Example: "0x00010A04" gives OutputLen 10
    ''' and InputLen 4.
    ''' </summary>
    Private Sub GetSubModuleTypeMVKPN(ByRef ConfigIOL As clsConfigIOL, ByRef SubModuleItem As ClsTPF.clsSubmoduleItem)
        ConfigIOL.InputLen = 0
        ConfigIOL.OutputLen = 0
        Select Case ConfigIOL.IOLFunction
            Case eIOLFunction.SCANMODE
                If InStr(SubModuleItem.IdentNumber, "0x0001") = 1 Then
                    ConfigIOL.InputLen = Val("&H" & Mid(SubModuleItem.IdentNumber, 9, 2))
                    ConfigIOL.OutputLen = Val("&H" & Mid(SubModuleItem.IdentNumber, 7, 2))
                End If
        End Select
    End Sub

    ''' <summary>
    ''' True tells the caller to skip creating an ad hoc module. Returns False for a device without
    ''' modules, for MVK idents that have a parameter module, for the patch ident below the
    ''' threshold, and for every other device ident.
    ''' </summary>
    Public Function CheckIgnore(ByRef DeviceItem As ClsTPF.clsDeviceItem) As Boolean
        Dim ModuleId As String
        Dim DevId As String
        Dim ModuleItem As ClsTPF.clsModuleItem
        'Falls bei IOLMaster kein Modul konfiguriert ist kein Adhoc Modul erzeugen
        'auf Basis von Reglementierung siehe: TR_IOL_IODI_ModuleInt
        If IsNothing(DeviceItem.ModuleItem) OrElse DeviceItem.ModuleItem.Length = 0 Then
            Return False
        End If

        ' Only the first module's ident is compared, and only for the patch device.
        ModuleId = DeviceItem.ModuleItem(0).IdentNumber
        DevId = DeviceItem.IdentNumber

        Select Case DevId
            Case "0x0125", "0x0127" 'MVK
                'Falls keine Parameter für IOL konfiguriert sind kein Adhoc Modul erzeugen:
                'Die Überprüfung erfolgt nur auf das Vorhandensein der Parameter -Submodule:
                'Hier nur Module von Branches.Submodule mit den Kennung IdentNummer=0x00000003
                'Es gibt keine Branches!
                For Each ModuleItem In DeviceItem.ModuleItem
                    ' Any module with this ident makes the result False at once; if none has it,
                    ' the result is True.
                    If ModuleItem.IdentNumber = "0x00000003" Then
                        'Auf Adhoc Modul prüfen
                        Return False
                    End If
                Next
                Return True

            ' The threshold check compares strings, not numbers; example: "0x00500000" gives True
            ' and "0x003F0000" gives False, since both are ten characters long in the same case.
            Case "0x0400"
                'IOL Patch

                'Falls kompletter Port eingelesen wird kein Adhoc Modul erzeugen:
                'hier wird die ConfigNr ausgewertet. Sollte diese >= 00400000 sein, dann
                '-> hier gibt es kein Adhoc Modul
                '-> sonst wird ein Adhoc Modul generiert
                If ModuleId >= "0x00400000" Then
                    Return True
                End If
                Return False

        End Select

        'Immer Adhoc Modul erzeugen
        Return False

    End Function

End Class
