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
    Public Sub Device_SavedToTheProjectAndLoadedBack_KeepsItsValues()
        Dim Cat As clsDeviceCatalog = SensorCatalog()
        Dim D As Device_Interface = NewSensor(Cat)
        Dim xml As String = Nothing
        D.VariableInstance(65).Value(2).PutValueUI("1", xml, "", "", "")
        Dim SW As New StringWriter
        Using W As New System.Xml.XmlTextWriter(SW)
            D.WriteAsXML(W)
        End Using
        ' Loaded as a project is: one item value per saved Item, found by its variable's index.
        Dim Items() As clsVariableInstanceItemValue = XDocument.Parse(SW.ToString).Descendants("Item").Select(
            Function(I) New clsVariableInstanceItemValue(Nothing, CUShort(I.@subindex), D.DeviceType.ProfileBody.DeviceFunction.GetVariable(I.Parent.@variableID).index) With
                {.Value = I.@value, .State = [Enum].Parse(GetType(e_VariableState), I.@state)}).ToArray
        Dim Loaded As Device_Interface = NewSensor(Cat)
        Assert.True(Loaded.PutRWVariableInstanceItemValues(Items))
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

End Class
