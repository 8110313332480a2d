' Reads a master's per-port IO-Link settings from a device item's second module and writes them
' onto the matching ports of a project master. For each submodule, the type and data lengths come
' from its ident number first. Three records then refine that: port mode, data storage and
' inspection level with its vendor, device and serial IDs. A catalog device is then attached to
' the port, or a generic one if the catalog has no match, and a warning is shown for data storage
' without inspection. CheckIgnore separately flags three device ident numbers whose first module
' ident is at or above a threshold.
Imports Microsoft.VisualBasic

Public Class clsGetMasterConfig_Belden


    ''' <summary>
    ''' Always returns 0. Needs DeviceItem.ModuleItem to hold at least two entries, because only
    ''' ModuleItem(1) is read, and MKey must name a master in Project.
    ''' </summary>
    Public Function GetMasterConfig(ByRef Project As IOLDT_P.clsProject, ByRef DCtg_BL As IOLDT_DC.DeviceCatalogBLInterface, ByVal MKey As String, ByRef DeviceItem As ClsTPF.clsDeviceItem, ByVal EngTool As ClsTPF.eEngineeringTool, ByVal Merge As Boolean) As Byte

        Dim IOLM As IOLDT_M.Master_Interface = Project.GetMaster(MKey)
        ' Port count, used to reject submodules whose subslot has no matching port.
        Dim c As Integer = IOLM.GetNbOfPorts
        Dim idx, subslt As Integer
        ' Copied before the port loop because GetSubModuleDevice builds each port's device
        ' communication object from MasterInstanceData.CommRef.
        IOLM.MasterInstanceData.UniqueDeviceIdentifier = DeviceItem.DeviceReference
        IOLM.MasterInstanceData.CommRef = DeviceItem.DeviceCommReference
        ' Submodules are handled in array order, so if two map to the same port, the later one's
        ' settings win.
        For idx = 0 To DeviceItem.ModuleItem(1).SubmoduleItem.Length - 1

            'Get Port used by each submodule
            subslt = DeviceItem.ModuleItem(1).SubmoduleItem(idx).Subslot - 2

            ' Subslot 2 maps to port index 0. With 8 ports, subslots 2 to 9 are used; subslot 10
            ' gives index 8 and is skipped, as is subslot 1, which gives -1.
            If subslt >= 0 And subslt < c Then

                With DeviceItem.ModuleItem(1).SubmoduleItem(idx)

                    ' This runs even when the records are missing. It sets the defaults and the data
                    ' lengths from the ident number; the mode read from record 0 below overrides it.
                    GetSubModuleType(IOLM.IOL_Master_Port(subslt), DeviceItem.ModuleItem(1).SubmoduleItem(idx))

                    ' Each setting is taken from byte 4 of its record: record 0 holds the mode,
                    ' record 1 data storage and record 2 the inspection level.
                    If .RecordDataObject.Length >= 3 Then

                        ' Values not listed leave the mode from the ident number. Both 2 and 6 map
                        ' to Safety.
                        Select Case .RecordDataObject(0).Data(4)
                            Case 0
                                IOLM.IOL_Master_Port(subslt).PortMode = IOLDT_CI.CI.eConfiguredMode.Undefined
                            Case 1
                                IOLM.IOL_Master_Port(subslt).PortMode = IOLDT_CI.CI.eConfiguredMode.EventCapture
                            Case 2
                                IOLM.IOL_Master_Port(subslt).PortMode = IOLDT_CI.CI.eConfiguredMode.Safety
                            Case 3
                                IOLM.IOL_Master_Port(subslt).PortMode = IOLDT_CI.CI.eConfiguredMode.ManualConfiguration
                            Case 4
                                IOLM.IOL_Master_Port(subslt).PortMode = IOLDT_CI.CI.eConfiguredMode.AutoIdentification
                            Case 5
                                IOLM.IOL_Master_Port(subslt).PortMode = IOLDT_CI.CI.eConfiguredMode.DeactivatedIOL
                            Case 6
                                IOLM.IOL_Master_Port(subslt).PortMode = IOLDT_CI.CI.eConfiguredMode.Safety
                        End Select

                        ' Values 0 and 4 both mean no data storage. A value above 4 leaves
                        ' whatever DSconfigure the port already held, because GetSubModuleType
                        ' does not reset it.
                        Select Case .RecordDataObject(1).Data(4)
                            Case 0
                                IOLM.IOL_Master_Port(subslt).DSconfigure = IOLDT_CI.CI.eDSConfigure.NA_Dummy
                            Case 1
                                IOLM.IOL_Master_Port(subslt).DSconfigure = IOLDT_CI.CI.eDSConfigure.DSCMinVerifyDSSize
                            Case 2
                                IOLM.IOL_Master_Port(subslt).DSconfigure = IOLDT_CI.CI.eDSConfigure.DSCMinVerify
                            Case 3
                                IOLM.IOL_Master_Port(subslt).DSconfigure = IOLDT_CI.CI.eDSConfigure.DSCMaxVerifyDSSize
                            Case 4
                                IOLM.IOL_Master_Port(subslt).DSconfigure = IOLDT_CI.CI.eDSConfigure.NA_Dummy
                        End Select

                        ' A value above 2 keeps the port's earlier inspection level, which the ID
                        ' handling below then uses.
                        Select Case .RecordDataObject(2).Data(4)
                            Case 0
                                IOLM.IOL_Master_Port(subslt).InspectionLevel = IOLDT_CI.CI.eInspectionLevel.NoCheck
                            Case 1
                                IOLM.IOL_Master_Port(subslt).InspectionLevel = IOLDT_CI.CI.eInspectionLevel.TypeCompatibility
                            Case 2
                                IOLM.IOL_Master_Port(subslt).InspectionLevel = IOLDT_CI.CI.eInspectionLevel.IdentityCheck
                        End Select

                        ' The choice rests on the level now on the port, not on the raw byte, so a
                        ' level left from earlier still decides which IDs are read or cleared.
                        Select Case IOLM.IOL_Master_Port(subslt).InspectionLevel

                            ' IDs are big-endian in record 2. Bytes 5 to 6 of 0x01 0x2C give
                            ' vendor 300, and bytes 7 to 9 of 0x00 0x01 0x02 give device 258.
                            Case IOLDT_CI.CI.eInspectionLevel.TypeCompatibility

                                'Get VendorID
                                IOLM.IOL_Master_Port(subslt).ConfiguredVendorID = .RecordDataObject(2).Data(5) * 256 + .RecordDataObject(2).Data(6)

                                'Get DeviceID
                                IOLM.IOL_Master_Port(subslt).ConfiguredDeviceID = .RecordDataObject(2).Data(7) * 256 * 256 + .RecordDataObject(2).Data(8) * 256 + .RecordDataObject(2).Data(9)

                            Case IOLDT_CI.CI.eInspectionLevel.IdentityCheck
                                'Get VendorID
                                IOLM.IOL_Master_Port(subslt).ConfiguredVendorID = .RecordDataObject(2).Data(5) * 256 + .RecordDataObject(2).Data(6)

                                'Get DeviceID
                                IOLM.IOL_Master_Port(subslt).ConfiguredDeviceID = .RecordDataObject(2).Data(7) * 256 * 256 + .RecordDataObject(2).Data(8) * 256 + .RecordDataObject(2).Data(9)

                                ' Identity check also reads a 16-byte serial at offsets 10 to 25,
                                ' so record 2 must be at least 26 bytes long or ConstrainedCopy
                                ' throws.
                                Dim s(15) As Byte, Ser As String
                                Array.ConstrainedCopy(.RecordDataObject(2).Data, 10, s, 0, 16)
                                Ser = System.Text.UTF8Encoding.UTF8.GetString(s)
                                ' InStr is 1-based, so a serial decoded as "AB" followed by NULs
                                ' gives nulPos 3 and is cut to "AB". With no NUL, all 16
                                ' characters are kept.
                                Dim nulPos As Integer = InStr(Ser, Chr(0))
                                If nulPos > 0 Then Ser = Mid(Ser, 1, nulPos - 1)
                                IOLM.IOL_Master_Port(subslt).ConfiguredSerialNumber = Ser

                            ' With no check, IDs and serial are cleared to 0 and empty.
                            ' GetSubModuleDevice then skips the port, leaving any device it
                            ' already had.
                            Case Else
                                IOLM.IOL_Master_Port(subslt).ConfiguredVendorID = 0
                                IOLM.IOL_Master_Port(subslt).ConfiguredDeviceID = 0
                                IOLM.IOL_Master_Port(subslt).ConfiguredSerialNumber = ""

                        End Select

                    Else
                        ' The port still goes through device lookup and the check below, using
                        ' only the defaults from GetSubModuleType and whatever DS and inspection
                        ' values it held before.
                        IOLDT_C.modCommon.WriteLog("Get Master Config Belden: not expected nb of records", IOLDT_C.modCommon.eWriteLog.Warning)
                    End If

                    ' Must run after the IDs, DS setting and inspection level are set, since it
                    ' reads all of them to choose the catalog lookup and the revision.
                    GetSubModuleDevice(IOLM, IOLM.IOL_Master_Port(subslt), DCtg_BL, Project)
                    CheckSubModuleConfiguration(IOLM.IOL_Master_Port(subslt))
                End With

            End If

        Next

        Return 0

    End Function

    ''' <summary>
    ''' Resets revision to 1.1 and mode to auto identification, then sets input and output lengths
    ''' from the ident string. Some idents also override the mode. Any ident not listed gets 0 and 0
    ''' with an undefined mode.
    ''' </summary>
    Private Sub GetSubModuleType(ByRef Port As IOLDT_M.Master_Interface.clsIOL_Master_Port, ByRef SubModuleItem As ClsTPF.clsSubmoduleItem)

        With Port

            .ConfiguredRevisionID = IOLDT_IODI.iIODI.eIOLRevision.V11
            .PortMode = IOLDT_CI.CI.eConfiguredMode.AutoIdentification

            ' Exact string match, so an ident written in another format, such as lowercase hex or
            ' without leading zeros, falls to Case Else.
            Select Case SubModuleItem.IdentNumber

                Case "0x00000020"
                    .NbOfInputData = 0 : .NbOfOutputData = 0 : .PortMode = IOLDT_CI.CI.eConfiguredMode.EventCapture
                Case "0x00000021"
                    .NbOfInputData = 0 : .NbOfOutputData = 0 : .PortMode = IOLDT_CI.CI.eConfiguredMode.Safety
                Case "0x00000022"
                    .NbOfInputData = 0 : .NbOfOutputData = 0 : .PortMode = IOLDT_CI.CI.eConfiguredMode.ManualConfiguration
                Case "0x00000023" : .NbOfInputData = 1 : .NbOfOutputData = 0
                Case "0x00000024" : .NbOfInputData = 2 : .NbOfOutputData = 0
                Case "0x00000025" : .NbOfInputData = 3 : .NbOfOutputData = 0
                Case "0x00000026" : .NbOfInputData = 4 : .NbOfOutputData = 0
                Case "0x00000027" : .NbOfInputData = 8 : .NbOfOutputData = 0
                Case "0x00000028" : .NbOfInputData = 16 : .NbOfOutputData = 0
                Case "0x00000029" : .NbOfInputData = 24 : .NbOfOutputData = 0
                Case "0x0000002A" : .NbOfInputData = 32 : .NbOfOutputData = 0
                Case "0x0000002B" : .NbOfInputData = 0 : .NbOfOutputData = 1
                Case "0x0000002C" : .NbOfInputData = 0 : .NbOfOutputData = 2
                Case "0x0000002D" : .NbOfInputData = 0 : .NbOfOutputData = 3
                Case "0x0000002E" : .NbOfInputData = 0 : .NbOfOutputData = 4
                Case "0x0000002F" : .NbOfInputData = 0 : .NbOfOutputData = 8
                Case "0x00000030" : .NbOfInputData = 0 : .NbOfOutputData = 16
                Case "0x00000031" : .NbOfInputData = 0 : .NbOfOutputData = 24
                Case "0x00000032" : .NbOfInputData = 0 : .NbOfOutputData = 32

                Case "0x00000033" : .NbOfInputData = 1 : .NbOfOutputData = 1
                Case "0x00000034" : .NbOfInputData = 2 : .NbOfOutputData = 2
                Case "0x00000035" : .NbOfInputData = 3 : .NbOfOutputData = 3
                Case "0x00000036" : .NbOfInputData = 4 : .NbOfOutputData = 4
                Case "0x00000037" : .NbOfInputData = 8 : .NbOfOutputData = 8
                Case "0x00000038" : .NbOfInputData = 16 : .NbOfOutputData = 16
                Case "0x00000039" : .NbOfInputData = 24 : .NbOfOutputData = 24
                Case "0x0000003A" : .NbOfInputData = 32 : .NbOfOutputData = 32

                Case "0x0000003B" : .NbOfInputData = 4 : .NbOfOutputData = 1
                Case "0x0000003C" : .NbOfInputData = 1 : .NbOfOutputData = 4
                Case "0x0000003D" : .NbOfInputData = 8 : .NbOfOutputData = 2
                Case "0x0000003E" : .NbOfInputData = 2 : .NbOfOutputData = 8
                Case "0x0000003F" : .NbOfInputData = 32 : .NbOfOutputData = 4
                Case "0x00000040" : .NbOfInputData = 4 : .NbOfOutputData = 32

                Case "0x00000069" : .NbOfInputData = 0 : .NbOfOutputData = 0 : .PortMode = IOLDT_CI.CI.eConfiguredMode.Undefined
                Case Else : .NbOfInputData = 0 : .NbOfOutputData = 0 : .PortMode = IOLDT_CI.CI.eConfiguredMode.Undefined

            End Select


        End With

    End Sub

    ''' <summary>
    ''' Attaches a device to the port only when an inspection level is set and both IDs are
    ''' positive. Otherwise the port's Device is left as it was.
    ''' </summary>
    Private Sub GetSubModuleDevice(ByRef IOLM As IOLDT_M.Master_Interface, ByRef Port As IOLDT_M.Master_Interface.clsIOL_Master_Port, ByRef DCtg_BL As IOLDT_DC.DeviceCatalogBLInterface, ByRef Project As IOLDT_P.clsProject)
        Dim DeviceType As IOLDT_DC.clsDeviceType
        Dim DevComm As IOLDT_D.Device_Comm_Interface
        Dim GenW As IOLDT_D.Device_Interface.clsGenericDevice
        ' Carries the project, master name, port, pin and port id into the new device so it knows
        ' where it sits. The second argument is passed empty.
        Dim mMaster As New IOLDT_D.Device_Interface.clsMyMaster(IOLM.MasterInstanceData.ProjectId, "", IOLM.MasterType.GetDeviceName, Port.PortName, Port.PinName, Port.id)

        If Port.InspectionLevel <> IOLDT_CI.CI.eInspectionLevel.NoCheck And Port.ConfiguredDeviceID > 0 And Port.ConfiguredVendorID > 0 Then

            DevComm = New IOLDT_M.clsDeviceCom(Port, IOLM.MCI, IOLM.MasterInstanceData.CommRef, Port.id)

            ' With data storage configured, only a 1.1 catalog entry is looked up, and the port
            ' revision is forced to 1.1 whether or not it is found.
            If Port.DSconfigure <> IOLDT_CI.CI.eDSConfigure.NA_Dummy Then
                'Device with the version 1.1 must have the DS set
                DeviceType = DCtg_BL.DeviceType(Port.ConfiguredVendorID, Port.ConfiguredDeviceID, IOLDT_IODI.iIODI.eIOLRevision.V11)
                Port.ConfiguredRevisionID = IOLDT_IODI.iIODI.eIOLRevision.V11
            Else
                ' Without data storage, 1.1 is tried first and 1.0 only if that fails. The port
                ' revision then follows the profile of whichever entry was found.
                DeviceType = DCtg_BL.DeviceType(Port.ConfiguredVendorID, Port.ConfiguredDeviceID, IOLDT_IODI.iIODI.eIOLRevision.V11)
                If IsNothing(DeviceType) Then
                    DeviceType = DCtg_BL.DeviceType(Port.ConfiguredVendorID, Port.ConfiguredDeviceID, IOLDT_IODI.iIODI.eIOLRevision.V10)
                End If
                If Not IsNothing(DeviceType) Then
                    Port.ConfiguredRevisionID = DeviceType.IOLCommNetProfile.IOLRevision
                End If
            End If

            ' A catalog match gets variant index 0. With no match, a generic device is built from
            ' the configured IDs, and variant -1 marks it as having no catalog variant.
            If Not IsNothing(DeviceType) Then
                Port.Device = New IOLDT_D.clsDevice(DeviceType, Nothing, 0, DevComm, IOLDT_D.Device_Interface.eUserRole.Customer, Project.Language, mMaster, DCtg_BL.StdEventCollection, DCtg_BL.StdErrorCollection)
                Port.SelectedVariantIndex = 0
            Else
                GenW = New IOLDT_D.Device_Interface.clsGenericDevice()
                GenW.vendorId = Port.ConfiguredVendorID
                GenW.deviceId = Port.ConfiguredDeviceID
                GenW.productId = ""
                ' With no catalog match, the port revision is still the 1.1 set by
                ' GetSubModuleType or forced above.
                GenW.revisionId = Port.ConfiguredRevisionID
                Port.Device = New IOLDT_D.clsDevice(Nothing, GenW, 0, DevComm, IOLDT_D.Device_Interface.eUserRole.Customer, Project.Language, mMaster, DCtg_BL.StdEventCollection, DCtg_BL.StdErrorCollection)
                Port.SelectedVariantIndex = -1
            End If

        End If

    End Sub

    ''' <summary>
    ''' Shows a modal warning for each port that has data storage set but no inspection level, so
    ''' one call of GetMasterConfig can raise several boxes. The text is looked up by message key,
    ''' with the literal used as fallback.
    ''' </summary>
    Private Sub CheckSubModuleConfiguration(ByRef Port As IOLDT_M.Master_Interface.clsIOL_Master_Port)

        If Port.DSconfigure <> IOLDT_CI.CI.eDSConfigure.NA_Dummy And Port.InspectionLevel = IOLDT_CI.CI.eInspectionLevel.NoCheck Then
            MsgBox(IOLDT_C.modCommon.msg("msgIOLMSettings", "Warning: It's not allowed to use data storage without inspection level at port ") & Port.PortName & "|" & Port.PinName & vbCrLf & IOLDT_C.modCommon.msg("msgIOLMSettings2", "Please change configuration in 'HW Config' of the PLC tool"), MsgBoxStyle.Exclamation, IOLDT_C.modCommon.cTitel)
        End If

    End Sub

    ''' <summary>
    ''' Returns True only for the three listed device ident numbers, and only when the first
    ''' module's ident is at or above the threshold. A missing or empty module list gives False.
    ''' </summary>
    Public Function CheckIgnore(ByRef DeviceItem As ClsTPF.clsDeviceItem) As Boolean

        Dim Dctg_ModuleIdent, Dctg_IdentNumber As String

        'Check if Config Tab should check the consistency
        If IsNothing(DeviceItem.ModuleItem) OrElse DeviceItem.ModuleItem.Length = 0 Then Return False
        Dctg_ModuleIdent = DeviceItem.ModuleItem(0).IdentNumber
        Dctg_IdentNumber = DeviceItem.IdentNumber

        Select Case Dctg_IdentNumber
            Case "0x0305", "0x0050", "0x0601"

                Select Case Dctg_ModuleIdent

                    ' This is string comparison, not numeric. For equal-length hex strings in the
                    ' same letter case it follows numeric order: "0x00400001" passes and
                    ' "0x0003FFFF" does not.
                    Case Is >= "0x00400000"
                        Return True

                    Case Else
                        Return False

                End Select

            Case Else
                Return False

        End Select

    End Function

End Class
