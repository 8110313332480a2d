' Transfers a PLC engineering tool's module list for one device item onto the ports of an IO-Link
' master taken from the project by key. GetMasterConfig first unpacks a packed pin-configuration
' record into a mode for every port, then walks the slot modules. Each recognised module overrides
' its port's mode and sets input and output data lengths. Its validation and data-storage records
' are decoded by the nested record classes. A catalog or generic device is then attached and
' checked. All changes go straight into the shared master object M, so the module pass must follow
' the pin pass to win.
Option Strict On
Option Explicit On

Imports IOLDT_M, IOLDT_IODI, IOLDT_CI, IOLDT_C, IOLDT_P, IOLDT_DC, IOLDT_D


Public Class clsGetMasterConfig_Elnovex

    Private Enum eModuleType
        None
        IOL
        IOLFB
        SIO
    End Enum
    ''' <summary>
    ''' Codes found in the packed pin configuration; GetMasterConfig maps each code to a port mode
    ''' plus a PortModeDetails value (0, 1 or 2).
    ''' </summary>
    Private Enum eBNISIO
        NO = 0
        NC = 1
        DIAG = 2
        OUT = 3
        IOL = 4
        IOL_NO = 5
        IOL_NC = 6
    End Enum
    ''' <summary>
    ''' Groups the per-slot record decoders; each nested class decodes its fields when its data
    ''' property is assigned, not when read.
    ''' </summary>
    Private Class clsSlot
        Public ModuleType As eModuleType = eModuleType.None
        Public IdentNumber As String = ""
        Public InputLength As Integer = 0
        Public OutputLength As Integer = 0
        Public CycleTime As New clsCycleTime
        Public DataWindow As New clsDataWindow
        Public Validation As New clsValidation
        Public DataStorage As New clsDataStorage
    End Class

    ''' <summary>
    ''' The setter keeps the passed array itself, not a copy, and takes byte 4 as the cycle time, so
    ''' the array needs at least five elements.
    ''' </summary>
    Private Class clsCycleTime
        Public CycleTime As Byte
        Private vData(5) As Byte
        Public Property data() As Byte()
            Get
                Return vData
            End Get
            Set(ByVal Value As Byte())
                vData = Value
                CycleTime = vData(4)
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Byte 4 is the offset and byte 5 the length. The setter reads them back through the data
    ''' getter, which already returns the array just stored.
    ''' </summary>
    Private Class clsDataWindow
        Public Offset As Integer
        Public Length As Integer
        Private vData(5) As Byte
        Public Property data() As Byte()
            Get
                Return vData
            End Get
            Set(ByVal Value As Byte())
                vData = Value
                Offset = data(4)
                Length = data(5)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Decodes a validation record of at least 26 bytes. The mode is taken from byte 4, the vendor
    ''' ID is big-endian from bytes 5-6 and the device ID is big-endian from bytes 7-9. The serial
    ''' number comes from bytes 10-25. Example: bytes 5 and 6 = 0x01, 0x2C give VendorID 1*256+44 =
    ''' 300.
    ''' </summary>
    Private Class clsValidation
        Public Mode As CI.eInspectionLevel
        Public VendorID As Integer
        Public DeviceID As Integer
        Public SerialNumber As String
        Private vData(25) As Byte
        Public Property data() As Byte()
            Get
                Return vData
            End Get
            Set(ByVal Value As Byte())
                vData = Value
                ' Shifting right by 2 drops the two low bits, so the mode is the top six bits,
                ' e.g. byte 0x08 gives 2.
                Mode = CType(vData(4) >> 2, CI.eInspectionLevel)
                VendorID = CInt(vData(5) * 256 + vData(6))
                ' The Byte operands widen to Integer through the Integer literals, so a 24-bit ID
                ' up to 16,777,215 cannot overflow.
                DeviceID = CInt(vData(7) * 256 * 256 + vData(8) * 256 + vData(9))

                Dim Serial(16) As Byte
                ' ConstrainedCopy throws if the record is shorter than 26 bytes, and the copy
                ' leaves no partial change behind.
                Array.ConstrainedCopy(vData, 10, Serial, 0, 16)
                SerialNumber = System.Text.UTF8Encoding.UTF8.GetChars(Serial)
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Values of the top two bits of byte 0 of the data-storage record.
    ''' </summary>
    Private Enum eDSMode
        disabled = 0
        clear = 1
        enabled = 2
    End Enum
    ''' <summary>
    ''' Decodes a data-storage record of at least five bytes into one CI.eDSConfigure value. The
    ''' mode comes from bits 7-6 of byte 0, upload from bit 0 of byte 4 and download from bit 1.
    ''' Example: byte 0 = 0x80 gives mode 2 (enabled), and byte 4 = 0x03 then gives
    ''' Upload_and_Download.
    ''' </summary>
    Private Class clsDataStorage
        Public Mode As eDSMode
        Public UploadEnabled As Boolean
        Public DownloadEnabled As Boolean
        Public Config As CI.eDSConfigure 'Data storage configuration
        Private vData(4) As Byte
        Public Property data() As Byte()
            Get
                Return vData
            End Get
            Set(ByVal Value As Byte())
                vData = Value
                Mode = CType(vData(0) >> 6, eDSMode)
                UploadEnabled = (vData(4) And &H1) = &H1
                DownloadEnabled = (vData(4) And &H2) = &H2

                ' Mode value 3 matches no case, so Config is left unchanged; clear and disabled
                ' both collapse to Disabled.
                Select Case Mode
                    Case eDSMode.clear
                        Config = CI.eDSConfigure.Disabled
                    Case eDSMode.disabled
                        Config = CI.eDSConfigure.Disabled
                    Case eDSMode.enabled
                        If UploadEnabled And Not DownloadEnabled Then
                            Config = CI.eDSConfigure.Upload
                        ElseIf UploadEnabled And DownloadEnabled Then
                            Config = CI.eDSConfigure.Upload_and_Download

                        ElseIf Not UploadEnabled And DownloadEnabled Then
                            Config = CI.eDSConfigure.Download
                        Else
                            Config = CI.eDSConfigure.Disabled
                        End If
                End Select

            End Set
        End Property
    End Class

    ''' <summary>
    ''' Requires that MKey names a master in Project and that DeviceItem has at least one module.
    ''' Port modes and settings are written directly into that master's ports.
    ''' </summary>
    Public Function GetMasterConfig(ByRef Project As IOLDT_P.clsProject, ByRef DCtg_BL As DeviceCatalogBLInterface, ByVal MKey As String, ByRef DeviceItem As ClsTPF.clsDeviceItem, ByVal EngTool As ClsTPF.eEngineeringTool, ByVal Merge As Boolean) As Byte

        Dim M As Master_Interface = Project.GetMaster(MKey)
        Dim NoOfPorts As Integer = M.GetNbOfPorts
        Dim NSLOT As Boolean
        Dim i As Integer
        Dim p As Integer
        NSLOT = False
        i = 0

        ' Looks for a head module. A slot 0 or 1 module with ident 0x00000017 wins and stops the
        ' search and sets NSLOT, which later shifts slot numbers by one extra. Otherwise the last
        ' slot-0 module with ident 0x00000001 is chosen. If neither exists, i stays 0.
        For p = 0 To DeviceItem.ModuleItem.Length - 1
            If (DeviceItem.ModuleItem(p).Slot = 0 Or DeviceItem.ModuleItem(p).Slot = 1) And DeviceItem.ModuleItem(p).IdentNumber = "0x00000017" Then
                NSLOT = True
                i = p
                Exit For
            ElseIf DeviceItem.ModuleItem(p).Slot = 0 And DeviceItem.ModuleItem(p).IdentNumber = "0x00000001" Then
                i = p
            End If
        Next

        Dim PinConfig As Byte()
        ' The pin configuration is record 1 of submodule 0 for the NSLOT layout and of submodule 1
        ' otherwise, minus its first four bytes. ReDim to Length-5 yields Length-4 elements, so a
        ' 10-byte record gives 6 pin bytes.
        If NSLOT Then
            ReDim PinConfig(DeviceItem.ModuleItem(i).SubmoduleItem(0).RecordDataObject(1).Data.Length - 5)
            Array.ConstrainedCopy(DeviceItem.ModuleItem(i).SubmoduleItem(0).RecordDataObject(1).Data, 4, PinConfig, 0, DeviceItem.ModuleItem(i).SubmoduleItem(0).RecordDataObject(1).Data.Length - 4)
        Else
            ReDim PinConfig(DeviceItem.ModuleItem(i).SubmoduleItem(1).RecordDataObject(1).Data.Length - 5)
            Array.ConstrainedCopy(DeviceItem.ModuleItem(i).SubmoduleItem(1).RecordDataObject(1).Data, 4, PinConfig, 0, DeviceItem.ModuleItem(i).SubmoduleItem(1).RecordDataObject(1).Data.Length - 4)
        End If

        ' Half the ports are packed as 4-bit codes (NoOfPorts\4 bytes) and the other half as 2-bit
        ' codes (NoOfPorts\8 bytes). For 16 ports that is 4+2 = 6 bytes. Any other length skips
        ' pin decoding, leaving the port modes as they were.
        If Not IsNothing(PinConfig) AndAlso PinConfig.Length = NoOfPorts \ 4 + NoOfPorts \ 8 Then
            Dim p1 As Integer
            Dim pin As Byte
            For p1 = 0 To NoOfPorts - 1
                ' First half: two ports per byte, even ports in the low nibble. For 16 ports, port
                ' 5 reads the high nibble of byte 2.
                If p1 < NoOfPorts \ 2 Then
                    pin = PinConfig(p1 \ 2)
                    Select Case p1 Mod 2
                        Case 0
                            pin = CByte(pin And &HF)
                        Case 1
                            pin = CByte(pin >> 4)
                    End Select
                Else
                    ' Second half: four ports per byte after the nibble bytes, so only codes 0-3
                    ' are possible here. For 16 ports, port 13 reads byte 4+(13-8)\4 = 5, and 13
                    ' Mod 4 = 1 selects bits 3-2.
                    pin = PinConfig(NoOfPorts \ 4 + (p1 - NoOfPorts \ 2) \ 4)
                    Select Case p1 Mod 4
                        Case 0
                            pin = CByte(pin And &H3)
                        Case 1
                            pin = CByte((pin >> 2) And &H3)
                        Case 2
                            pin = CByte((pin >> 4) And &H3)
                        Case 3
                            pin = CByte((pin >> 6) And &H3)
                    End Select
                End If
                ' A nibble value above 6 matches no case and leaves that port's mode untouched.
                Select Case CType(pin, eBNISIO)
                    Case eBNISIO.NO
                        M.IOL_Master_Port(p1).PortMode = CI.eConfiguredMode.Digital_Input
                        M.IOL_Master_Port(p1).PortModeDetails = 0
                    Case eBNISIO.NC
                        M.IOL_Master_Port(p1).PortMode = CI.eConfiguredMode.Digital_Input
                        M.IOL_Master_Port(p1).PortModeDetails = 2

                    Case eBNISIO.DIAG
                        M.IOL_Master_Port(p1).PortMode = CI.eConfiguredMode.Digital_Input
                        M.IOL_Master_Port(p1).PortModeDetails = 1

                    Case eBNISIO.OUT
                        M.IOL_Master_Port(p1).PortMode = CI.eConfiguredMode.Digital_Output
                        M.IOL_Master_Port(p1).PortModeDetails = 0

                    Case eBNISIO.IOL
                        M.IOL_Master_Port(p1).PortMode = CI.eConfiguredMode.IO_Link
                        M.IOL_Master_Port(p1).PortModeDetails = 0

                    Case eBNISIO.IOL_NO
                        M.IOL_Master_Port(p1).PortMode = CI.eConfiguredMode.IO_Link_SIO
                        M.IOL_Master_Port(p1).PortModeDetails = 0

                    Case eBNISIO.IOL_NC
                        M.IOL_Master_Port(p1).PortMode = CI.eConfiguredMode.IO_Link_SIO
                        M.IOL_Master_Port(p1).PortModeDetails = 2
                End Select
            Next
        End If
        ' Second pass. Each module's slot maps to port Slot-1, or Slot-2 when NSLOT is set.
        ' Example with NSLOT: slot 3 sets port 1. This reuses i, so the head-module index is no
        ' longer needed after this point.
        For i = 0 To DeviceItem.ModuleItem.Length - 1
            Dim p1 As Integer = DeviceItem.ModuleItem(i).Slot - 1
            If NSLOT Then
                p1 = p1 - 1
            End If
            ' Head modules get a negative index and are skipped, and only the first half of the
            ' ports accepts slot modules. Each accepted port starts as plain IO-Link, which
            ' overrides any mode from the pin pass.
            If p1 >= 0 And p1 < NoOfPorts \ 2 Then
                M.IOL_Master_Port(p1).PortMode = CI.eConfiguredMode.IO_Link
                M.IOL_Master_Port(p1).PortModeDetails = 0

                Dim ValidateModule As Boolean = True
                ' The first two idents bypass the With block, so their ports get no data lengths,
                ' validation or data-storage settings.
                Select Case DeviceItem.ModuleItem(i).IdentNumber
                    Case "0x00000024" 'Module FE8-IOL
                        M.IOL_Master_Port(p1).PortMode = CI.eConfiguredMode.IO_Link_SIO
                    Case "0x00000020" 'Module MC1-IOL-001-008
                        M.IOL_Master_Port(p1).PortMode = CI.eConfiguredMode.Digital_Input_Module
                        ValidateModule = False
                    Case Else
                        With M.IOL_Master_Port(p1)
                            ' Sets the port's input and output data lengths from the module ident.
                            ' An unknown ident keeps the port as IO-Link but skips validation and
                            ' device lookup.
                            Select Case DeviceItem.ModuleItem(i).IdentNumber
                                Case "0x00000025" 'Module UC1-101-IOL'
                                    .NbOfInputData = 1
                                    .NbOfOutputData = 0
                                Case "0x00000026" 'Module UC2-101-IOL'
                                    .NbOfInputData = 2
                                    .NbOfOutputData = 0
                                Case "0x0000003A" 'Module UC4-101-IOL'
                                    .NbOfInputData = 4
                                    .NbOfOutputData = 0
                                Case "0x0000003B" 'Module UC6-101-IOL'
                                    .NbOfInputData = 6
                                    .NbOfOutputData = 0
                                Case "0x00000027" 'Module UC8-101-IOL'
                                    .NbOfInputData = 8
                                    .NbOfOutputData = 0
                                Case "0x00000035" 'Module UC10-101-IOL'
                                    .NbOfInputData = 10
                                    .NbOfOutputData = 0
                                Case "0x00000037" 'Module UC16-101-IOL'
                                    .NbOfInputData = 16
                                    .NbOfOutputData = 0
                                Case "0x0000003C" 'Module UC24-101-IOL'
                                    .NbOfInputData = 24
                                    .NbOfOutputData = 0
                                Case "0x00000028" 'Module UC32-101-IOL'
                                    .NbOfInputData = 32
                                    .NbOfOutputData = 0

                                Case "0x00000029" 'Module UE1-101-IOL'
                                    .NbOfInputData = 0
                                    .NbOfOutputData = 1
                                Case "0x0000002A" 'Module UE2-101-IOL'
                                    .NbOfInputData = 0
                                    .NbOfOutputData = 2
                                Case "0x0000003D" 'Module UE4-101-IOL'
                                    .NbOfInputData = 0
                                    .NbOfOutputData = 4
                                Case "0x0000003E" 'Module UE6-101-IOL'
                                    .NbOfInputData = 0
                                    .NbOfOutputData = 6
                                Case "0x0000002B" 'Module UE8-101-IOL'
                                    .NbOfInputData = 0
                                    .NbOfOutputData = 8
                                Case "0x00000036" 'Module UE10-101-IOL'
                                    .NbOfInputData = 0
                                    .NbOfOutputData = 10
                                Case "0x00000038" 'Module UE16-101-IOL'
                                    .NbOfInputData = 0
                                    .NbOfOutputData = 16
                                Case "0x0000003F" 'Module UE24-101-IOL'
                                    .NbOfInputData = 0
                                    .NbOfOutputData = 24
                                Case "0x0000002C" 'Module UE32-101-IOL'
                                    .NbOfInputData = 0
                                    .NbOfOutputData = 32

                                Case "0x0000002D" 'Module UC1-UE1-101-IOL'
                                    .NbOfInputData = 1
                                    .NbOfOutputData = 1
                                Case "0x0000002E" 'Module UC2-UE2-101-IOL'
                                    .NbOfInputData = 2
                                    .NbOfOutputData = 2
                                Case "0x00000040" 'Module UC2-UE4-101-IOL'
                                    .NbOfInputData = 2
                                    .NbOfOutputData = 4
                                Case "0x00000041" 'Module UC4-UE2-101-IOL'
                                    .NbOfInputData = 4
                                    .NbOfOutputData = 2
                                Case "0x00000042" 'Module UC4-UE4-101-IOL'
                                    .NbOfInputData = 4
                                    .NbOfOutputData = 4

                                Case "0x0000002F" 'Module UC2-UE8-101-IOL'
                                    .NbOfInputData = 2
                                    .NbOfOutputData = 8
                                Case "0x00000043" 'Module UC4-UE8-101-IOL'
                                    .NbOfInputData = 4
                                    .NbOfOutputData = 8
                                Case "0x00000030" 'Module UC8-UE2-101-IOL'
                                    .NbOfInputData = 8
                                    .NbOfOutputData = 2
                                Case "0x00000044" 'Module UC8-UE4-101-IOL'
                                    .NbOfInputData = 8
                                    .NbOfOutputData = 4
                                Case "0x00000045" 'Module UC8-UE8-101-IOL'
                                    .NbOfInputData = 8
                                    .NbOfOutputData = 8

                                Case "0x00000031" 'Module UC4-UE32-101-IOL'
                                    .NbOfInputData = 4
                                    .NbOfOutputData = 32
                                Case "0x00000032" 'Module UC32-UE4-101-IOL'
                                    .NbOfInputData = 32
                                    .NbOfOutputData = 4
                                Case "0x00000039" 'Module UC16-UE16-101-IOL'
                                    .NbOfInputData = 16
                                    .NbOfOutputData = 16
                                Case "0x00000046" 'Module UC24-UE24-101-IOL'
                                    .NbOfInputData = 24
                                    .NbOfOutputData = 24
                                Case "0x00000033" 'Module UC32-UE32-101-IOL'
                                    .NbOfInputData = 32
                                    .NbOfOutputData = 32
                                Case Else
                                    ValidateModule = False
                            End Select
                            If ValidateModule Then
                                Dim Validation As New clsValidation
                                ' Record 2 of the module holds the validation data and record 3,
                                ' used below, the data-storage data. Both must be long enough for
                                ' the decoders above.
                                Validation.data = DeviceItem.ModuleItem(i).RecordDataObject(2).Data
                                .InspectionLevel = Validation.Mode
                                .ConfiguredDeviceID = Validation.DeviceID
                                .ConfiguredVendorID = Validation.VendorID
                                .ConfiguredSerialNumber = Validation.SerialNumber
                                ' Revision starts at V11 here; GetSubModuleDevice may replace it
                                ' with the revision of the catalog entry it finds.
                                .ConfiguredRevisionID = iIODI.eIOLRevision.V11

                                'Data storage
                                Dim DS As New clsDataStorage
                                DS.data = DeviceItem.ModuleItem(i).RecordDataObject(3).Data
                                ' DSconfigure must be set before GetSubModuleDevice, which picks
                                ' its catalog lookup by it, and before
                                ' CheckSubModuleConfiguration, which tests it.
                                .DSconfigure = DS.Config
                                GetSubModuleDevice(M, M.IOL_Master_Port(p1), DCtg_BL, Project)
                                CheckSubModuleConfiguration(M.IOL_Master_Port(p1))
                            End If
                        End With
                End Select
            End If
        Next
    End Function

    ''' <summary>
    ''' Attaches a device to the port only when an inspection level is set and both the vendor and
    ''' device IDs are positive. It builds a master descriptor and a communication object for the
    ''' port. The device type is then looked up in the catalog. A found type gives a catalog device
    ''' with variant 0. Otherwise a generic device is built from the configured IDs and revision,
    ''' with SelectedVariantIndex -1.
    ''' </summary>
    Private Sub GetSubModuleDevice(ByRef IOLM As Master_Interface, ByRef Port As Master_Interface.clsIOL_Master_Port, ByRef DCtg_BL As DeviceCatalogBLInterface, ByRef Project As IOLDT_P.clsProject)
        If Port.InspectionLevel <> CI.eInspectionLevel.None Then
            If Port.ConfiguredDeviceID > 0 And Port.ConfiguredVendorID > 0 Then
                Dim Temp As New IOLDT_D.Device_Interface.clsMyMaster(IOLM.MasterInstanceData.ProjectId, "", IOLM.MasterType.GetDeviceName, Port.PortName, Port.PinName, Port.id)
                Dim DevComm As Device_Comm_Interface = New clsDeviceCom(Port, IOLM.MCI, IOLM.MasterInstanceData.CommRef, CUInt(Port.id))
                Dim DeviceType As clsDeviceType
                ' With data storage on, only the V11 catalog entry is tried and the revision is
                ' forced to V11 even if nothing is found. Without it, V10 is tried as a fallback
                ' and the revision follows the found type's profile.
                If Port.DSconfigure <> CI.eDSConfigure.Disabled Then
                    DeviceType = DCtg_BL.DeviceType(CType(Port.ConfiguredVendorID, System.UInt16), CType(Port.ConfiguredDeviceID, UInteger), iIODI.eIOLRevision.V11)
                    Port.ConfiguredRevisionID = iIODI.eIOLRevision.V11
                Else
                    DeviceType = DCtg_BL.DeviceType(CType(Port.ConfiguredVendorID, System.UInt16), CType(Port.ConfiguredDeviceID, UInteger), iIODI.eIOLRevision.V11)
                    If IsNothing(DeviceType) Then
                        DeviceType = DCtg_BL.DeviceType(CType(Port.ConfiguredVendorID, System.UInt16), CType(Port.ConfiguredDeviceID, UInteger), iIODI.eIOLRevision.V10)
                    End If
                    If Not IsNothing(DeviceType) Then
                        Port.ConfiguredRevisionID = DeviceType.IOLCommNetProfile.IOLRevision
                    End If
                End If

                If Not IsNothing(DeviceType) Then
                    Port.Device = New IOLDT_D.clsDevice(DeviceType, Nothing, 0, DevComm, Device_Interface.eUserRole.Operator_, Project.Language, Temp, DCtg_BL.StdEventCollection, DCtg_BL.StdErrorCollection)
                    Port.SelectedVariantIndex = 0
                Else

                    ' The generic device carries an empty product ID and keeps whatever revision
                    ' the port already had, V11 from GetMasterConfig unless changed above.
                    Dim GDev As New IOLDT_D.Device_Interface.clsGenericDevice
                    GDev.vendorId = Port.ConfiguredVendorID
                    GDev.deviceId = Port.ConfiguredDeviceID
                    GDev.productId = ""
                    GDev.revisionId = Port.ConfiguredRevisionID
                    Port.Device = New IOLDT_D.clsDevice(Nothing, GDev, 0, DevComm, Device_Interface.eUserRole.Operator_, Project.Language, Temp, DCtg_BL.StdEventCollection, DCtg_BL.StdErrorCollection)
                    Port.SelectedVariantIndex = -1
                End If

            End If
        End If
    End Sub
    ''' <summary>
    ''' Only warns with a message box: data storage with inspection level None is left configured as
    ''' is. In that case GetSubModuleDevice has attached no device to the port.
    ''' </summary>
    Private Sub CheckSubModuleConfiguration(ByRef Port As Master_Interface.clsIOL_Master_Port)
        If Port.DSconfigure <> CI.eDSConfigure.Disabled And Port.InspectionLevel = CI.eInspectionLevel.None Then
            MsgBox(IOLDT_C.modCommon.msg("msgIOLMSettings", "Warning: It's not allowed to use data storage without inspection level at port ") + Port.PortName + "|" + Port.PinName _
                             + vbCrLf + IOLDT_C.modCommon.msg("msgIOLMSettings2", "Please change configuration in 'HW Config' of the PLC tool"), MsgBoxStyle.Exclamation, IOLDT_C.modCommon.cTitel)
        End If
    End Sub
End Class
