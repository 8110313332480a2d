''' <summary>
''' The device (IOLDT_D) made from a device type the catalog parses, its values and their bytes, and
''' the master (IOLDT_M) built from the shipped master type, with its ports and the configuration
''' check's takeover. Jobs that need a master online (upload, download, go-online, the port scan of
''' the configuration check) run only against a simulated master and are not tested here.
''' </summary>
Public Class DeviceTests

    Private Const Sensor As String = "IOLDT-Sensor-20200101-IODD1.1.xml"

    Private Shared Function NewFolder() As String
        Dim F As String = Path.Combine(Path.GetTempPath(), "IOLDT_Device_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(F)
        Return F
    End Function

    ''' <summary>
    ''' A catalog on a repository holding the stamped sensor IODD (vendor 888, device 4711).
    ''' </summary>
    Private Shared Function SensorCatalog() As clsDeviceCatalog
        Dim Repo As String = NewFolder()
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", Sensor), Path.Combine(Repo, Sensor))
        Return New clsDeviceCatalog(Repo, clsText.e_Language.en)
    End Function

    ''' <summary>
    ''' A 1.1 IODD with one variable of each simple type, stamped by clsCRC: checking it with a
    ''' wrong stamp hands back the CRC the stamp needs.
    ''' </summary>
    Private Shared Function TypesCatalog() As clsDeviceCatalog
        Dim Vars As String = String.Join("", {"70|BooleanT|", "71|Float32T|", "72|StringT|fixedLength=""4"" encoding=""US-ASCII""", "73|OctetStringT|fixedLength=""3""",
                                             "74|TimeT|", "75|TimeSpanT|", "76|IntegerT|bitLength=""12""", "77|IntegerT|bitLength=""64"""}.Select(
            Function(V) String.Format("<Variable id=""V_{0}"" index=""{0}"" accessRights=""rw""><Datatype xsi:type=""{1}"" {2}/><Name textId=""T""/></Variable>", V.Split("|"c)))) &
            "<Variable id=""V_78"" index=""78"" accessRights=""rw""><Datatype xsi:type=""RecordT"" bitLength=""16""><RecordItem subindex=""1"" bitOffset=""4""><SimpleDatatype xsi:type=""UIntegerT"" bitLength=""8""/><Name textId=""T""/></RecordItem></Datatype><Name textId=""T""/></Variable>"
        Dim Text As String = "<?xml version=""1.0"" encoding=""utf-8""?><IODevice xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns=""http://www.io-link.com/IODD/2010/10"">" &
            "<DocumentInfo version=""V1.0"" releaseDate=""2020-01-01""/><ProfileBody><DeviceIdentity vendorId=""888"" vendorName=""IOLDT Test"" deviceId=""4712""><DeviceName textId=""T""/>" &
            "<DeviceVariantCollection><DeviceVariant productId=""TY-1""><Name textId=""T""/><Description textId=""T""/></DeviceVariant></DeviceVariantCollection></DeviceIdentity>" &
            "<DeviceFunction><Features blockParameter=""false"" dataStorage=""false""/><VariableCollection><StdVariableRef id=""V_DirectParameters_1""/>" & Vars & "</VariableCollection>" &
            "<ProcessDataCollection><ProcessData id=""PD1""><ProcessDataOut id=""PDout"" bitLength=""8""><Datatype xsi:type=""UIntegerT"" bitLength=""8""/><Name textId=""T""/></ProcessDataOut></ProcessData></ProcessDataCollection>" &
            "</DeviceFunction></ProfileBody><CommNetworkProfile xsi:type=""IOLinkCommNetworkProfileT"" iolinkRevision=""V1.1""><TransportLayers><PhysicalLayer bitrate=""COM2""/></TransportLayers></CommNetworkProfile>" &
            "<ExternalTextCollection><PrimaryLanguage xml:lang=""en""><Text id=""T"" value=""Types""/></PrimaryLanguage></ExternalTextCollection><Stamp crc=""{0}""><Checker name=""IOLDT"" version=""V1.0""/></Stamp></IODevice>"
        Dim Stamped = Function(C As String) System.Text.Encoding.UTF8.GetBytes(String.Format(Text, C))
        Dim CRC As UInt32 = 0
        Call New clsCRC().CheckCRC(Stamped("1"), CRC)
        Dim Repo As String = NewFolder()
        File.WriteAllBytes(Path.Combine(Repo, "IOLDT-Types-20200101-IODD1.1.xml"), Stamped(CRC.ToString))
        Return New clsDeviceCatalog(Repo, clsText.e_Language.en)
    End Function

    Private Shared Function NewSensor(ByVal Cat As DeviceCatalogBLInterface) As clsDevice
        Dim DT As clsDeviceType = Cat.DeviceType(888US, 4711UI, IOLDT_IODI.iIODI.eIOLRevision.V11)
        Dim My As New Device_Interface.clsMyMaster("PRJ_M_00000042", "127.0.0.1", "Master", "X1", "4", 1)
        Return New clsDevice(DT, Nothing, 0, Nothing, Device_Interface.eUserRole.SpecialistRole, "en", My, Cat.StdEventCollection, Cat.StdErrorCollection)
    End Function

    <Fact>
    Public Sub Device_FromCatalogType_HoldsTheIODDDefaults()
        Dim D As Device_Interface = NewSensor(SensorCatalog())
        Assert.Equal("TS-1", D.VariantProductId)
        Assert.Equal("PRJ_M_00000042_P001", D.ProjectId)
        ' A simple variable, a standard one and a record: defaults are initial, the rest empty.
        Assert.Equal("100", D.VariableInstance(64).Value(0).Value)
        Assert.Equal(e_VariableState.initial, D.VariableInstance(64).Value(0).State)
        Assert.Equal("IOLDT Test", D.VariableInstance(16).Value(0).Value)
        Assert.Equal("-5", D.VariableInstance(65).Value(1).Value)
        Assert.Equal(e_VariableState.initial, D.VariableInstance(65).Value(1).State)
        Assert.Equal(e_VariableState.empty, D.VariableInstance(65).Value(2).State)
        ' The sensor has process data in but none out: the output instance has no slots.
        Assert.Equal(16, D.ProcessDataInputInstance.Value(0).GetBitLength)
        Assert.Null(D.ProcessDataOutputInstance.Value.GetInstanceBytes)
    End Sub

    <Fact>
    Public Sub Device_SavedWithTheProjectAndOpenedAgain_KeepsItsValues()
        Dim Root As String = NewFolder()
        Directory.CreateDirectory(Path.Combine(Root, "Master"))
        For Each F As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Devices", "Master"))
            File.Copy(F, Path.Combine(Root, "Master", Path.GetFileName(F)))
        Next
        Directory.CreateDirectory(Path.Combine(Root, "IO-Link"))
        For Each F As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data"))
            File.Copy(F, Path.Combine(Root, "IO-Link", Path.GetFileName(F)))
        Next
        Dim MC As New clsMasterCatalog(Path.Combine(Root, "Master"), clsText.e_Language.en)
        Dim Cat As New clsDeviceCatalog(Path.Combine(Root, "IO-Link"), clsText.e_Language.en)
        Dim P As New IOLDT_P.clsProject(MC, MC, Cat, Cat, Nothing, Nothing, Root, AddressOf msg, "en")
        Dim Id As String = P.CreateNewMaster("0x7FFF", "0x000042", "SUB_TOPOL", Nothing)
        Dim D As Device_Interface = NewSensor(Cat)
        Dim xml As String = Nothing
        D.VariableInstance(65).Value(2).PutValueUI("1", xml, "", "", "")
        P.GetMaster(Id).IOL_Master_Port(0).Device = D
        P.FileName = Path.Combine(Root, "Plant.xml")
        P.Changed = True
        Assert.Equal(P.FileName, P.Save(Nothing, False, False, ""))

        ' Opened as the main window opens a project: clsProject reads the saved items back.
        Dim Q As New IOLDT_P.clsProject(MC, MC, Cat, Cat, Nothing, Nothing, Root, AddressOf msg, "en")
        Dim Update As Boolean
        Assert.Equal(P.FileName, Q.OpenProject(P.FileName, Device_Interface.eUserRole.SpecialistRole, Update))
        Dim Loaded As Device_Interface = Q.GetMaster(Q.GetMasterKey(0)).IOL_Master_Port(0).Device
        Assert.Equal({"-5", "1"}, {Loaded.VariableInstance(65).Value(1).Value, Loaded.VariableInstance(65).Value(2).Value})
        Assert.Equal(e_VariableState.database, Loaded.VariableInstance(65).Value(2).State)
    End Sub

    <Fact>
    Public Sub Values_SetThroughTheUI_EncodeToBytesAndBack()
        Dim D As Device_Interface = NewSensor(SensorCatalog())
        Dim xml As String = Nothing
        Dim Setpoint As clsVariableInstanceValue = D.VariableInstance(64).Value
        Assert.Equal(Datatype_Interface.eUIInputError.ok, Setpoint(0).PutValueUI("300", xml, "", "", ""))
        Assert.Equal(e_VariableState.changed, Setpoint(0).State)
        Assert.Equal({&H1, &H2C}, Setpoint.GetInstanceBytes)

        ' Record: item 1 (IntegerT 16, offset 8) and item 2 (8 bit, offset 0), big-endian.
        Dim Config As clsVariableInstanceValue = D.VariableInstance(65).Value
        Assert.Equal(Datatype_Interface.eUIInputError.ok, Config(2).PutValueUI("high", xml, "", "", ""))
        Assert.Equal({&HFF, &HFB, &H1}, Config.GetInstanceBytes)
        Assert.Equal(Datatype_Interface.eDataReadError.ok, Config.PutInstanceBytes({&H1, &H2C, &H0}))
        Assert.Equal({"300", "0"}, {Config(1).Value, Config(2).Value})
        Assert.Equal(e_VariableState.device, Config(1).State)
        Assert.Equal({&H1, &H2C, &H0}, Config.GetInstanceBytes)
    End Sub

    <Fact>
    Public Sub Values_OfEachSimpleType_EncodeToDeviceBytesAndBack()
        Dim BL As DeviceCatalogBLInterface = TypesCatalog()
        Dim D As New clsDevice(BL.DeviceType(888US, 4712UI, IOLDT_IODI.iIODI.eIOLRevision.V11), Nothing, 0, Nothing, Device_Interface.eUserRole.SpecialistRole, "en", Nothing, BL.StdEventCollection, BL.StdErrorCollection)
        ' index, value, device bytes, the value read back from those bytes
        Dim Rows = {(70, "true", {&HFF}, "true"), (71, "1.5", {&H3F, &HC0, 0, 0}, "1.5"), (72, "AB", {&H41, &H42, 0, 0}, "AB" & vbNullChar & vbNullChar),
                    (73, "10,0xff,7", {10, 255, 7}, "10,255,7"), (73, "0x100,1,2", {0, 1, 2}, "0,1,2"), (74, "2020-01-01 12:00:00.500", {&HE1, &HB7, &H8, &H40, &H80, 0, 0, 0}, "2020-01-01 12:00:00.500"),
                    (75, "PT12.5S", {0, 0, 0, 12, &H80, 0, 0, 0}, "PT12.5S"), (76, "-2", {&HF, &HFE}, "-2")}
        For Each R In Rows
            Dim IV As clsVariableInstanceItemValue = D.VariableInstance(R.Item1).Value(0)
            IV.Value = R.Item2
            Assert.Equal(R.Item3.Select(Function(B) CByte(B)).ToArray, IV.GetBytes)
            Assert.Equal(Datatype_Interface.eDataReadError.ok, IV.PutBytes(IV.GetBytes))
            Assert.Equal(R.Item4, IV.Value)
        Next
        ' A record item off the byte grid (8 bits at offset 4) spans two bytes.
        Dim Rec As clsVariableInstanceValue = D.VariableInstance(78).Value
        Rec(1).Value = "171"
        Assert.Equal({&HA, &HB0}, Rec.GetInstanceBytes)
        ' Process data out is there this time: one byte.
        D.ProcessDataOutputInstance.Value(0).Value = "200"
        Assert.Equal({&HC8}, D.ProcessDataOutputInstance.Value.GetInstanceBytes)
    End Sub

    <Fact>
    Public Sub Values_WrongLengthFromTheDevice_AreReadErrors()
        Dim D As Device_Interface = NewSensor(SensorCatalog())
        Dim Setpoint As clsVariableInstanceValue = D.VariableInstance(64).Value
        Assert.Equal(Datatype_Interface.eDataReadError.lenOverRun, Setpoint.PutInstanceBytes({1, 2, 3}))
        Assert.Equal(e_VariableState.readerror, Setpoint(0).State)
        ' A record too short for its first item (bits 8..23): offsets count from the last byte,
        ' so the second item (bits 0..7) still decodes and the first is a read error.
        Dim Config As clsVariableInstanceValue = D.VariableInstance(65).Value
        Config.PutInstanceBytes({&H1, &H2C})
        Assert.Equal({e_VariableState.readerror, e_VariableState.device}, {Config(1).State, Config(2).State})
        Assert.Equal({&H8034US, 0US}, {Config(1).Err, Config(2).Err})
        Assert.Equal("44", Config(2).Value)
    End Sub

    <Fact>
    Public Sub TransferLists_FollowTheRoleMenusAndValueStates()
        Dim D As Device_Interface = NewSensor(SensorCatalog())
        ' The specialist menus reference V_VendorName (ro), V_Setpoint, V_Mode and V_Config item 1.
        Dim Keys = Function(L() As Device_Interface.sVarList) L.Select(Function(E) E.index & "/" & E.subindex).ToArray
        Assert.Equal({"16/0", "64/0", "66/0", "65/1"}, Keys(D.GetVariableListForTransfer(Device_Interface.eVarListType.readable)))
        Assert.Equal({"64/0", "66/0", "65/1"}, Keys(D.GetVariableListForTransfer(Device_Interface.eVarListType.rw_withoutEmpty)))
        Assert.Equal(clsUpDownload.eErr.ok, D.CheckEmptyRW)
        Assert.Empty(D.GetVariableListForTransfer(Device_Interface.eVarListType.changed))
        ' A project that left V_Setpoint empty: the block to download is not complete.
        Assert.True(D.PutRWVariableInstanceItemValues({New clsVariableInstanceItemValue(Nothing, 0, 64) With {.State = e_VariableState.empty}}))
        Assert.Equal(clsUpDownload.eErr.blockContainsEmpty, D.CheckEmptyRW)
        Assert.False(D.PutRWVariableInstanceItemValues({New clsVariableInstanceItemValue(Nothing, 3, 65)}))
        Dim xml As String = Nothing
        D.VariableInstance(65).Value(1).PutValueUI("7", xml, "", "", "")
        Assert.Equal({"65/1"}, Keys(D.GetVariableListForTransfer(Device_Interface.eVarListType.changed)))
        ' Without a connection nothing is sent.
        Assert.Equal(clsUpDownload.eErr.noConnection, D.WriteChanged)
    End Sub

    <Fact>
    Public Sub Master_PortCountNotAMultiple_OrAfterNone_GivesEveryPort()
        Dim M As Master_Interface = UDPMaster(SensorCatalog())
        ' Six ports: the last two repeat the first two as a further module.
        M.SetNbOfPorts(6)
        Assert.Equal({"X2", "2"}, {M.IOL_Master_Port(5).PortName, M.IOL_Master_Port(5).ModuleName})
        ' A master left without ports (no IO-Link module configured) takes a port count again.
        M.SetNbOfPorts(0)
        M.SetNbOfPorts(4)
        Assert.Equal(4, M.GetNbOfPorts)
        Assert.Equal(3, M.IOL_Master_Port(3).id)
    End Sub

    <Fact>
    Public Sub Values_Integer64FromTheDevice_DecodeToTheFullRange()
        Dim BL As DeviceCatalogBLInterface = TypesCatalog()
        Dim D As New clsDevice(BL.DeviceType(888US, 4712UI, IOLDT_IODI.iIODI.eIOLRevision.V11), Nothing, 0, Nothing, Device_Interface.eUserRole.SpecialistRole, "en", Nothing, BL.StdEventCollection, BL.StdErrorCollection)
        Dim IV As clsVariableInstanceItemValue = D.VariableInstance(77).Value(0)
        Assert.Equal(Datatype_Interface.eDataReadError.ok, IV.PutBytes({&H80, 0, 0, 0, 0, 0, 0, 1}))
        Assert.Equal("-9223372036854775807", IV.Value)
        Assert.Equal(Datatype_Interface.eDataReadError.ok, IV.PutBytes({&H7F, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF}))
        Assert.Equal("9223372036854775807", IV.Value)
    End Sub

    <Fact>
    Public Sub Upload_WithoutAConnection_IsRefusedAndLeavesTheDeviceFree()
        Dim D As Device_Interface = NewSensor(SensorCatalog())
        ' The sensor takes block parameters: the upload stops before its opening write.
        Assert.Equal(clsUpDownload.eErr.noConnection, D.Upload)
        Assert.Equal(clsUpDownload.eErr.noConnection, D.Upload)
    End Sub

    Private Shared Function UDPMaster(ByVal Cat As DeviceCatalogBLInterface) As clsMaster
        Dim MC As MasterCatalogBLInterface = New clsMasterCatalog(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Devices", "Master"), clsText.e_Language.en)
        Return New clsMaster(MC.GetMasterType("0x7FFF", "0x000042"), Nothing, Nothing, Cat, "PRJ_M_00000042")
    End Function

    <Fact>
    Public Sub Master_FromTheCatalogsMasterType_HasItsPorts()
        Dim M As Master_Interface = UDPMaster(SensorCatalog())
        Assert.Equal(4, M.GetNbOfPorts)
        Assert.Equal("X2", M.IOL_Master_Port(1).PortName)
        Assert.Equal(CI.eConfiguredMode.IOLINK_PO, M.IOL_Master_Port(1).PortMode)
        Assert.True(M.IOL_Master_Port(1).isIOLinkMode)
        ' More ports repeat the first four as a further module.
        M.SetNbOfPorts(8)
        Assert.Equal({"X2", "2"}, {M.IOL_Master_Port(5).PortName, M.IOL_Master_Port(5).ModuleName})
        Assert.Null(M.IOL_Master_Port(8))
        ' A port saved with the project and loaded back.
        M.IOL_Master_Port(5).Physics = New clsIOLCommNetProfile(eIOLCommNetProfile.Technology, "Tech_RFID")
        Dim SW As New StringWriter
        Using W As New System.Xml.XmlTextWriter(SW)
            M.IOL_Master_Port(5).WriteAsXML(W)
        End Using
        Dim Loaded As New Master_Interface.clsIOL_Master_Port
        Loaded.ReadFromXML(SW.ToString, "Port")
        Assert.Equal({"X2", "2", "5"}, {Loaded.PortName, Loaded.ModuleName, Loaded.id.ToString})
        Assert.Equal(CI.eConfiguredMode.IOLINK_PO, Loaded.PortMode)
        Assert.Equal(eIOLCommNetProfile.Technology, Loaded.Physics.CommNetProfile)
        Assert.Equal("Tech_RFID", Loaded.Physics.Technology)
    End Sub

    <Fact>
    Public Sub CheckConfigTakeOver_AssignsCatalogOrGenericDevicesToPorts()
        Dim Cat As clsDeviceCatalog = SensorCatalog()
        Dim M As Master_Interface = UDPMaster(Cat)
        Dim Check As New clsCheckIOLConfig
        Dim Found As New Master_Interface.clsIOL_Master_Port With {.ConfiguredVendorID = 888, .ConfiguredDeviceID = 4711, .ConfiguredRevisionID = IOLDT_IODI.iIODI.eIOLRevision.V11, .ProductId = "TS-1"}
        Check.TakeOver(M.IOL_Master_Port(1), Found, 1, M, Cat)
        Dim D As Device_Interface = M.IOL_Master_Port(1).Device
        Assert.Equal("TS-1", D.VariantProductId)
        Assert.Equal("PRJ_M_00000042_P001", D.ProjectId)
        Assert.Equal("TS-1", M.IOL_Master_Port(1).DeviceName)
        M.MasterConfigState = 6
        Assert.Equal(6, D.MyMaster.MasterConfigStatus)

        ' A device the catalog lacks becomes a generic one; no identity clears the port.
        Dim Unknown As New Master_Interface.clsIOL_Master_Port With {.ConfiguredVendorID = 888, .ConfiguredDeviceID = 1, .ConfiguredRevisionID = IOLDT_IODI.iIODI.eIOLRevision.V11}
        Check.TakeOver(M.IOL_Master_Port(2), Unknown, 2, M, Cat)
        Assert.Null(M.IOL_Master_Port(2).Device.DeviceType)
        Assert.EndsWith("V1.1 0x0378 - 0x000001", M.IOL_Master_Port(2).DeviceName)
        Check.TakeOver(M.IOL_Master_Port(2), New Master_Interface.clsIOL_Master_Port, 2, M, Cat)
        Assert.Null(M.IOL_Master_Port(2).Device)
    End Sub

    ''' <summary>
    ''' A device's link whose master answers every process-data write with an error.
    ''' </summary>
    Private Class RefusingLink
        Implements Device_Comm_Interface
        Public Function IOL_WriteProcessDataOutputsReq(ByRef ProcessData() As Byte, d As CI.IOL_WriteProcessDataOutputsCon) As CI.eError Implements Device_Comm_Interface.IOL_WriteProcessDataOutputsReq
            d(0, CI.eError.master_error)
            Return CI.eError.success
        End Function
        Public Function IOL_GetCommState() As CI.eDeviceConnected Implements Device_Comm_Interface.IOL_GetCommState
            Return CI.eDeviceConnected.COM
        End Function
        Public Function IOL_RegisterCommStateChanged(d As Device_Comm_Interface.IOL_CommStateChangedCon) As CI.eError Implements Device_Comm_Interface.IOL_RegisterCommStateChanged
            Return CI.eError.success
        End Function
        Public Sub CommStateChanged(DeviceConnected As CI.eDeviceConnected) Implements Device_Comm_Interface.CommStateChanged
        End Sub
        Public Function IOL_ReadReq(Index As Integer, subindex As Integer, d As CI.IOL_ReadCon) As CI.eError Implements Device_Comm_Interface.IOL_ReadReq
            Return CI.eError.master_error
        End Function
        Public Function IOL_WriteReq(Index As Integer, subindex As Integer, ByRef data() As Byte, d As CI.IOL_WriteCon) As CI.eError Implements Device_Comm_Interface.IOL_WriteReq
            Return CI.eError.master_error
        End Function
        Public Function IOL_ReadProcessDataInputsReq(d As CI.IOL_ReadProcessDataInputsCon) As CI.eError Implements Device_Comm_Interface.IOL_ReadProcessDataInputsReq
            Return CI.eError.master_error
        End Function
        Public Function IOL_ReadProcessDataOutputsReq(d As CI.IOL_ReadProcessDataOutputsCon) As CI.eError Implements Device_Comm_Interface.IOL_ReadProcessDataOutputsReq
            Return CI.eError.master_error
        End Function
        Public Sub IOL_SetCommandReq(Command As CI.eCommand, CycleTime As UInteger, d As CI.IOL_SetCommandCon) Implements Device_Comm_Interface.IOL_SetCommandReq
        End Sub
        Public Sub AssignNewCommRef(CommRef As String) Implements Device_Comm_Interface.AssignNewCommRef
        End Sub
    End Class

    <Fact>
    Public Sub ProcessDataWrite_MasterAnswersAnError_IsNotReportedAsWritten()
        Dim BL As DeviceCatalogBLInterface = TypesCatalog()
        Dim D As New clsDevice(BL.DeviceType(888US, 4712UI, IOLDT_IODI.iIODI.eIOLRevision.V11), Nothing, 0, New RefusingLink, Device_Interface.eUserRole.SpecialistRole, "en", Nothing, BL.StdEventCollection, BL.StdErrorCollection)
        Assert.Equal(IOLDT_IODI.iIODI.eIODIError.internalError, D.IODI.WriteProcessDataOutput(New Byte() {200}, True))
    End Sub

End Class
