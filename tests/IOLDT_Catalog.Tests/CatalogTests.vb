''' <summary>
''' The device catalog (IOLDT_DC) and the master catalog (IOLDT_MC) through the calls the program
''' makes on them, on IODD and IOLM files under Data (stamped like real ones) and the master
''' description shipped with IOLDT_MC.
''' </summary>
Public Class CatalogTests

    Private Const Sensor As String = "IOLDT-Sensor-20200101-IODD1.1"
    Private Const Valve As String = "IOLDT-Valve-20190101-IODD1.0.1"
    Private Const MasterFile As String = "IOLDT-UDPMaster4-20200101-IOLM1.3.xml"

    Private Shared Function DataDir(ByVal Name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", Name)
    End Function

    Private Shared Function NewFolder() As String
        Dim F As String = Path.Combine(Path.GetTempPath(), "IOLDT_Catalog_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(F)
        Return F
    End Function

    ''' <summary>
    ''' A new repository holding a copy of the shipped masters (Devices\Master).
    ''' </summary>
    Private Shared Function ShippedMasters() As String
        Dim Repo As String = NewFolder()
        For Each F As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Devices", "Master"))
            File.Copy(F, Path.Combine(Repo, Path.GetFileName(F)))
        Next
        Return Repo
    End Function

    Private Shared Function CatalogNames(ByVal UI As CatalogUIInterface) As List(Of String)
        Dim Names As New List(Of String)
        Dim Key As String = "D_0"
        Do While Key <> ""
            Dim Info As CatalogUIInterface.clsCatalogInfo = UI.GetCatalogInfoDeviceType(Key)
            If IsNothing(Info) Then Exit Do
            Names.Add(Info.DeviceName)
        Loop
        Return Names
    End Function

    ''' <summary>
    ''' The main program names its catalog folder with "\" (PathUserData &amp; "\Devices\IO-Link"):
    ''' the IODDs in it make up the catalog at the start.
    ''' </summary>
    <Fact>
    Public Sub DeviceCatalog_ReadsTheIODDsInTheFolderAsTheProgramNamesIt()
        Dim Root As String = NewFolder()
        Directory.CreateDirectory(Path.Combine(Root, "IO-Link"))
        For Each F As String In Directory.GetFiles(DataDir("Devices"))
            File.Copy(F, Path.Combine(Root, "IO-Link", Path.GetFileName(F)))
        Next
        Assert.Equal(2, CatalogNames(New clsDeviceCatalog(Root & "\IO-Link", clsText.e_Language.en)).Count)
    End Sub

    <Fact>
    Public Sub DeviceCatalog_ImportsListsParsesAndDeletesIODDs()
        Dim Repo As String = NewFolder()
        Dim Cat As New clsDeviceCatalog(Repo, clsText.e_Language.de)
        Dim UI As CatalogUIInterface = Cat
        Dim BL As DeviceCatalogBLInterface = Cat

        ' One file, then its folder (the 1.1 IODD again, unchanged, and the 1.0.1 one).
        Assert.Equal(clsErr.Code.WARN_CODE_NEW_IODD_VERSION, UI.ImportDeviceTypes(DataDir("Devices"), CatalogUIInterface.eRange.FromFile, Sensor & ".xml"))
        UI.ImportDeviceTypes(DataDir("Devices"), CatalogUIInterface.eRange.FromDir)
        For Each F As String In {Sensor & ".xml", Sensor & "-de.xml", Sensor & "-pic.png", Valve & ".xml"}
            Assert.True(File.Exists(Path.Combine(Repo, F)), F)
        Next

        ' A new catalog on the repository reads the copies; the German language file is joined.
        Cat = New clsDeviceCatalog(Repo, clsText.e_Language.de)
        UI = Cat
        BL = Cat
        Dim Names As List(Of String) = CatalogNames(UI)
        Assert.Equal(2, Names.Count)
        Assert.Contains("Temperatursensor", Names)

        Dim DT As clsDeviceType = BL.DeviceType(888US, 4711UI, IOLDT_IODI.iIODI.eIOLRevision.V11)
        Assert.Equal("Temperatursensor", DT.ProfileBody.DeviceIdentity.DeviceName)
        Assert.Equal("TS-1", DT.ProfileBody.DeviceIdentity.DeviceVariantCollection(0).productId)
        Dim F1 As clsDeviceType.clsDeviceFunction = DT.ProfileBody.DeviceFunction
        Assert.Equal({"V_DirectParameters_1", "V_SystemCommand", "V_VendorName", "V_ApplicationSpecificTag", "V_Setpoint", "V_Config", "V_Mode"},
                     F1.VariableCollection.Select(Function(V) V.id).ToArray)
        ' A standard variable reference takes index and type from the standard definitions.
        Dim Cmd As clsDeviceType.clsVariable = F1.GetVariable("V_SystemCommand")
        Assert.Equal(2US, Cmd.index)
        Assert.Equal("Werkseinstellungen wiederherstellen", Cmd.Datatype.SimpleDataType.SingleValue(1).Name)
        Assert.Equal(64, F1.GetVariable("V_VendorName").Datatype.SimpleDataType.fixedLength)
        Assert.Equal("Sollwert", F1.GetVariable("V_Setpoint").Name)
        ' Datatypes given by reference, for a variable and for a record item.
        Assert.Equal(8, F1.GetVariable("V_Mode").Datatype.SimpleDataType.bitLength)
        Assert.Equal("high", F1.GetVariable("V_Mode").Datatype.SimpleDataType.SingleValue(1).Name)
        Dim Items() As clsDeviceType.clsRecordItem = F1.GetVariable("V_Config").Datatype.RecordItem
        Assert.Equal("-5", Items(0).defaultValue)
        Assert.Equal(clsDeviceType.eSimpleDataTypeT.UIntegerT, Items(1).SimpleDatatype.SimpleDataTypeT)
        Assert.Equal(40US, F1.ProcessDataInputs.index)
        Assert.Equal("Temperature", F1.ProcessDataInputs.Name)
        Assert.Equal(16, F1.ProcessDataInputs.Datatype.bitlength)
        Assert.Equal({"M_Ident", "M_Param"}, F1.UserInterface.MenuCollection.Select(Function(M) M.id).ToArray)
        Assert.Equal(3, F1.UserInterface.MenuCollection(1).UIRef.Length)
        Assert.Equal("M_Param", F1.UserInterface.SpecialistRoleMenuSet.parameterMenuId)
        Assert.Equal("Index nicht verfügbar : Zugriff auf einen nicht vorhandenen Index", F1.GetErrorText(&H8011UI))

        Dim V101 As clsDeviceType = BL.DeviceType(888US, 815UI, IOLDT_IODI.iIODI.eIOLRevision.V10)
        Assert.Equal("V_ProcessDataInput", V101.ProfileBody.DeviceFunction.ProcessDataInputs.id)
        Assert.Equal(41US, V101.ProfileBody.DeviceFunction.ProcessDataOutputs.index)
        Assert.Equal({"V_DirectParameters_1", "V_DirectParameters_2", "V_ProcessDataInput", "V_ProcessDataOutput", "V_Opening"},
                     V101.ProfileBody.DeviceFunction.VariableCollection.Select(Function(V) V.id).ToArray)
        Assert.Equal(DT.CRC, BL.DeviceType(Sensor & ".xml", DT.CRC.ToString).CRC)

        ' The catalog's own events come first, then the standard events; errors are the standard ones.
        Assert.Equal(New clsLocalEvents().Events.Length + 4, BL.StdEventCollection.Length)
        Assert.Equal(7, BL.StdErrorCollection.Length)

        ' Delete the 1.0.1 device: its file goes, the other stays.
        Dim Key As String = "D_" & Array.FindIndex(Cat.vDeviceT, Function(D) D.IODD.ProfileBody.DeviceIdentity.deviceId = 815)
        Assert.True(UI.DeleteDeviceType(Key))
        Assert.False(File.Exists(Path.Combine(Repo, Valve & ".xml")))
        Assert.True(File.Exists(Path.Combine(Repo, Sensor & ".xml")))
        Assert.Equal({"Temperatursensor"}, CatalogNames(New clsDeviceCatalog(Repo, clsText.e_Language.de)).ToArray)
    End Sub

    ''' <summary>
    ''' A newer version of a stored IODD (same file name, other content, later date) replaces the
    ''' stored one: the catalog holds it once, with the new content.
    ''' </summary>
    <Fact>
    Public Sub DeviceCatalog_ImportOfANewerVersion_ReplacesTheEntry()
        Dim Repo As String = NewFolder()
        Dim Cat As New clsDeviceCatalog(Repo, clsText.e_Language.en)
        Assert.Equal(clsErr.Code.WARN_CODE_NEW_IODD_VERSION, Cat.ImportDeviceTypes(DataDir("Devices"), CatalogUIInterface.eRange.FromFile, Sensor & ".xml"))

        ' The same IODD with another copyright, stamped again.
        Dim Newer As String = NewFolder()
        For Each F As String In Directory.GetFiles(DataDir("Devices"), Sensor & "*")
            File.Copy(F, Path.Combine(Newer, Path.GetFileName(F)))
        Next
        Dim Main As String = Path.Combine(Newer, Sensor & ".xml")
        File.WriteAllText(Main, File.ReadAllText(Main).Replace("copyright=""IOLDT test""", "copyright=""IOLDT test 2"""))
        Dim Crc As UInt32
        Call New clsCRC().CheckCRC(File.ReadAllBytes(Main), Crc)
        File.WriteAllText(Main, File.ReadAllText(Main).Replace("crc=""1793651747""", "crc=""" & Crc & """"))
        File.SetLastWriteTime(Main, File.GetLastWriteTime(Path.Combine(Repo, Sensor & ".xml")).AddMinutes(1))

        Assert.Equal(clsErr.Code.WARN_CODE_NEW_IODD_VERSION, Cat.ImportDeviceTypes(Newer, CatalogUIInterface.eRange.FromFile, Sensor & ".xml"))
        Assert.Equal({Crc}, Cat.vDeviceT.Select(Function(D) D.IODD.Stamp.crc).ToArray)
        Assert.Single(CatalogNames(Cat))
    End Sub

    ''' <summary>
    ''' Runs Action and closes the message boxes it shows, returning one entry (its buttons) per box.
    ''' </summary>
    Private Shared Function AnswerMessageBoxes(ByVal Action As Action) As List(Of String)
        Dim Texts As New List(Of String)
        Dim Done As Boolean = False
        Dim Closer As New Threading.Thread(
            Sub()
                Do Until Done
                    For Each F As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToArray
                        Try
                            F.Invoke(Sub()
                                         Texts.Add(String.Join(" ", F.Controls.Cast(Of Windows.Forms.Control).Select(Function(C) C.Text)))
                                         F.Close()
                                     End Sub)
                        Catch ex As Exception
                        End Try
                    Next
                    Threading.Thread.Sleep(50)
                Loop
            End Sub)
        Closer.Start()
        Try
            Action()
        Finally
            Done = True
            Closer.Join()
        End Try
        Return Texts
    End Function

    <Fact>
    Public Sub DeviceCatalog_RefusesBrokenStampAndForeignLanguageFile()
        Dim Repo As String = NewFolder()
        For Each F As String In Directory.GetFiles(DataDir("Refused"))
            File.Copy(F, Path.Combine(Repo, Path.GetFileName(F)))
        Next
        Dim Cat As New clsDeviceCatalog(Repo, clsText.e_Language.de)

        ' The IODD whose stamp does not match is not taken (and dropped from the repository); the
        ' language file stamped against another main file is not joined, so the text stays English.
        Assert.Equal({"Pressure sensor P10"}, CatalogNames(Cat).ToArray)
        Assert.False(File.Exists(Path.Combine(Repo, "IOLDT-Broken-20200101-IODD1.1.xml")))
        Assert.DoesNotContain(Cat.vDeviceT(0).IODD.AssociatedFiles, Function(A) A.Name.EndsWith("-de.xml"))

        ' Importing the broken IODD is refused with a message, and nothing is copied.
        Dim Result As clsErr.Code
        Dim Shown As List(Of String) = AnswerMessageBoxes(Sub() Result = Cat.ImportDeviceTypes(DataDir("Refused"), CatalogUIInterface.eRange.FromFile, "IOLDT-Broken-20200101-IODD1.1.xml"))
        Assert.Equal(clsErr.Code.ERR_INTERNAL_IMPORT_FAILED, Result)
        Assert.Single(Shown)
        Assert.False(File.Exists(Path.Combine(Repo, "IOLDT-Broken-20200101-IODD1.1.xml")))
        Assert.Equal(1, Cat.vDeviceT.Length)
    End Sub

    <Fact>
    Public Sub MasterCatalog_LoadsIOLMAndFindsItById_ImportsAndDeletes()
        Dim Shipped As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Devices", "Master")
        Dim Repo As String = ShippedMasters()

        Dim BL As MasterCatalogBLInterface = New clsMasterCatalog(Repo, clsText.e_Language.de)
        Assert.Equal(2, BL.MasterTypes.Length)
        Dim M As clsMasterType = BL.GetMasterType("0x7FFF", "0x000042")
        Assert.Same(M, BL.GetMasterType("M_0"))
        Assert.Equal(clsMasterType.eMasterToolCommunicationType.ELNERO_UDP, M.FieldbusInterface.MasterToolCommunication.type)
        Assert.Equal({0, 1, 2, 3}, M.IOModules.Single.IOModuleType.IOChannels.Select(Function(C) C.id).ToArray)
        Assert.Equal("IO-Link-Master mit 4 Ports über UDP", M.GetDeviceText)
        Assert.Equal(clsMasterType.eMasterToolCommunicationType.ELNERO_USB, BL.GetMasterType("0x7FFF", "0x000043").FieldbusInterface.MasterToolCommunication.type)
        Assert.Null(BL.GetMasterType("0x7FFF", "0x000044"))

        ' Import through the catalog UI into an empty repository, then delete.
        Dim Empty As String = NewFolder()
        Dim UI As CatalogUIInterface = New clsMasterCatalog(Empty, clsText.e_Language.en)
        Assert.Equal(clsErr.Code.NewDeviceType, UI.ImportDeviceTypes(Shipped, CatalogUIInterface.eRange.FromFile, MasterFile))
        Assert.Equal(3, Directory.GetFiles(Empty).Length)
        Assert.Equal("IOLDT UDP Master 4 Port", UI.GetCatalogInfoDeviceType("M_0").DeviceVariant(0).Name)
        UI.DeleteDeviceType("M_0")
        Assert.Empty(Directory.GetFiles(Empty))
        Assert.Empty(CType(UI, MasterCatalogBLInterface).MasterTypes)
    End Sub

    ''' <summary>
    ''' A master whose description file can't be deleted (made immutable, as a locked file on
    ''' Windows) stays whole, with its picture, and the delete ends.
    ''' </summary>
    <Fact>
    Public Sub MasterCatalog_DeleteOfAnUndeletableFile_EndsAndKeepsTheMaster()
        Dim Repo As String = ShippedMasters()
        Dim Cat As New clsMasterCatalog(Repo, clsText.e_Language.en)
        Dim Key As String = "M_" & Array.FindIndex(Cat.MasterTypes, Function(M) M.DocumentInfo.fileName = MasterFile)
        Dim Locked As String = Path.Combine(Repo, MasterFile)
        Diagnostics.Process.Start("chattr", "+i """ & Locked & """").WaitForExit()
        Try
            Dim Del As New Threading.Thread(Sub() CType(Cat, CatalogUIInterface).DeleteDeviceType(Key)) With {.IsBackground = True}
            Del.Start()
            Assert.True(Del.Join(10000), "the delete does not end")
        Finally
            Diagnostics.Process.Start("chattr", "-i """ & Locked & """").WaitForExit()
        End Try
        Assert.True(File.Exists(Path.Combine(Repo, "IOLDT-UDPMaster4.png")))
        Assert.Equal(2, New clsMasterCatalog(Repo, clsText.e_Language.en).MasterTypes.Length)
    End Sub

    <Fact>
    Public Sub MasterCatalog_DropsIOLMWithOtherHeader()
        Dim Repo As String = ShippedMasters()
        File.Copy(Path.Combine(DataDir("Master"), "IOLDT-BadHeader-20200101-IOLM1.3.xml"), Path.Combine(Repo, "IOLDT-BadHeader-20200101-IOLM1.3.xml"))

        Dim Cat As New clsMasterCatalog(Repo, clsText.e_Language.en)
        Assert.Equal({"0x000042", "0x000043"}, Cat.MasterTypes.Select(Function(M) M.DeviceIdentity.deviceId).ToArray)
        Assert.Null(Cat.GetMasterType("0x7FFE", "0x000043"))
    End Sub

End Class
