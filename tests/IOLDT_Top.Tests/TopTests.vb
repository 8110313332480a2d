''' <summary>
''' The top parts behind the evaluation check: the project file (IOLDT_P), the tool calling
''' interface (IOLDT_T) and the registry tool (007), through the calls the program makes.
''' </summary>
Public Class TopTests
    Implements IDisposable

    Private Const MasterVendor As String = "0x7FFF"
    Private Const MasterDevice As String = "0x000042"

    Private Shared ReadOnly Folders As New List(Of String)

    Friend Shared Function NewFolder() As String
        Dim F As String = Path.Combine(Path.GetTempPath(), "IOLDT_Top_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(F)
        Folders.Add(F)
        Return F
    End Function

    ''' <summary>
    ''' The test's folders are removed when it ends (also those of MainWindowTests).
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveFolders()
    End Sub

    Friend Shared Sub RemoveFolders()
        For Each F As String In Folders
            Directory.Delete(F, True)
        Next
        Folders.Clear()
    End Sub

    ''' <summary>
    ''' A project on a catalog root holding the master description IOLDT_MC ships.
    ''' </summary>
    Friend Shared Function NewProject(ByVal Root As String, Optional ByRef MC As IOLDT_MC.clsMasterCatalog = Nothing) As IOLDT_P.clsProject
        Dim MasterDir As String = Path.Combine(Root, "Master")
        Directory.CreateDirectory(MasterDir)
        Directory.CreateDirectory(Path.Combine(Root, "IO-Link"))
        For Each F As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Devices", "Master"))
            File.Copy(F, Path.Combine(MasterDir, Path.GetFileName(F)), True)
        Next
        MC = New IOLDT_MC.clsMasterCatalog(MasterDir, IOLDT_C.clsText.e_Language.en)
        Dim DC As New IOLDT_DC.clsDeviceCatalog(Path.Combine(Root, "IO-Link"), IOLDT_C.clsText.e_Language.en)
        Return New IOLDT_P.clsProject(MC, MC, DC, DC, New IOLDT_CIUDP.clsLLI_UDP, Nothing, Root, AddressOf IOLDT_C.modCommon.msg, "en")
    End Function

    ''' <summary>
    ''' Saves without a dialog.
    ''' </summary>
    Private Shared Sub Save(ByVal P As IOLDT_P.clsProject, ByVal FileName As String)
        P.FileName = FileName
        P.Changed = True
        Assert.Equal(FileName, P.Save(Nothing, False, False, ""))
    End Sub

    <Fact>
    Public Sub Project_SavesAndOpensMastersAndPorts()
        Dim Root As String = NewFolder()
        Dim P As IOLDT_P.clsProject = NewProject(Root)
        Dim Id As String = P.CreateNewMaster(MasterVendor, MasterDevice, "SUB_TOPOL", Nothing)
        Assert.Equal("SUB_TOPOL_M001", Id)
        Dim Port As IOLDT_M.Master_Interface.clsIOL_Master_Port = P.GetMaster(Id).IOL_Master_Port_byRow(1)
        Port.ConfiguredVendorID = 888
        Port.ConfiguredDeviceID = 4711
        Port.InspectionLevel = IOLDT_CI.CI.eInspectionLevel.IDENTICAL
        Dim FileName As String = Path.Combine(Root, "Plant.xml")
        Save(P, FileName)
        Assert.False(P.Changed)
        Assert.True(File.Exists(Path.Combine(Root, "Plant", "Master", "IOLDT-UDPMaster4-20200101-IOLM1.3.xml")))

        Dim Q As IOLDT_P.clsProject = NewProject(NewFolder())
        Dim Update As Boolean
        Assert.Equal(FileName, Q.OpenProject(FileName, IOLDT_D.Device_Interface.eUserRole.Specialist, Update))
        Assert.Equal(1, Q.GetNbOfMasters)
        Dim M As IOLDT_M.Master_Interface = Q.GetMaster(Q.GetMasterKey(0))
        Assert.Equal(P.GetMaster(Id).GetNbOfPorts, M.GetNbOfPorts)
        Dim Back As IOLDT_M.Master_Interface.clsIOL_Master_Port = M.IOL_Master_Port_byRow(1)
        Assert.Equal({888, 4711}, {Back.ConfiguredVendorID, Back.ConfiguredDeviceID})
        Assert.Equal(IOLDT_CI.CI.eInspectionLevel.IDENTICAL, Back.InspectionLevel)
    End Sub

    ''' <summary>
    ''' A tool call: the TPF named on the command line is read and deleted, the TCI project in the
    ''' engineering project's folder is reopened and loses the masters the TPF no longer lists,
    ''' and a selected device with no master description is reported.
    ''' </summary>
    <Fact>
    Public Sub TCI_ReadsTPFAndRebuildsTheToolProject()
        Dim Root As String = NewFolder()
        Dim Old As IOLDT_P.clsProject = NewProject(Root)
        Old.CreateNewMaster(MasterVendor, MasterDevice, "SUB_TOPOL", Nothing)
        Old.CreateNewMaster(MasterVendor, MasterDevice, "SUB_TOPOL", Nothing)
        Save(Old, Path.Combine(Root, "TCI_Project.xml"))

        Dim Tpf As String = Path.Combine(Root, "call.tpf")
        Dim X = <InvocationInterface xmlns:prim="urn:prim">
                    <prim:DocumentInfo Version="1.0"/>
                    <General DisplayNameES="Engineering" ProjectRelatedPath=<%= Root %>/>
                    <SubsystemList>
                        <SubsystemItem ID="1" Name="PN" BusCategory="DFC98364-DAB8-493B-BB92-23B3F92FEBCD">
                            <DeviceList>
                                <DeviceItem Name="IOLM" IsSelected="true">
                                    <ParameterList>
                                        <ParameterItem Name="VendorID" Value="0x0999"/>
                                        <ParameterItem Name="IdentNumber" Value="0x0001"/>
                                        <ParameterItem Name="NameOfStation" Value="iolm-1"/>
                                    </ParameterList>
                                    <ModuleList>
                                        <ModuleItem Name="DAP"><ParameterList><ParameterItem Name="IdentNumber" Value="0x00000001"/></ParameterList></ModuleItem>
                                    </ModuleList>
                                </DeviceItem>
                            </DeviceList>
                        </SubsystemItem>
                    </SubsystemList>
                </InvocationInterface>
        X.Save(Tpf)

        Dim TCI As New IOLDT_T.clsTCI(New IOLDT_P.clsIni(Path.Combine(Root, "ini.xml")))
        Assert.True(TCI.ReadTPF("/""" & Tpf & """"))
        Assert.False(File.Exists(Tpf))

        Dim MC As IOLDT_MC.clsMasterCatalog = Nothing
        Dim P As IOLDT_P.clsProject = NewProject(NewFolder(), MC)
        Dim R As Byte = TCI.CreateProject(P, Nothing, MC, IOLDT_T.clsTCI.eTCIInvocationMode.T)
        Assert.Equal(IOLDT_T.clsTCI.eCreateProject.noIOLM Or IOLDT_T.clsTCI.eCreateProject.noSelected, CType(R, IOLDT_T.clsTCI.eCreateProject))
        Assert.Equal(Path.Combine(Root, "TCI_Project.xml"), P.FileName.Replace("\", "/"))
        Assert.Equal(0, P.GetNbOfMasters)
    End Sub

    ''' <summary>
    ''' A port submodule from the tool call: the data lengths come from its ident number, the port
    ''' mode from its record 0.
    ''' </summary>
    <Fact>
    Public Sub TCI_PortSubmodule_TakesTheModeFromItsRecord()
        Dim P As IOLDT_P.clsProject = NewProject(NewFolder())
        Dim Id As String = P.CreateNewMaster(MasterVendor, MasterDevice, "SUB_TOPOL", Nothing)
        Dim Rec = Function(V As Byte) New IOLDT_T.ClsTPF.clsRecordDataObject With {.Data = {0, 0, 0, 0, V}}
        Dim Port0 As New IOLDT_T.ClsTPF.clsSubmoduleItem With {.Subslot = 2, .IdentNumber = "0x00000024", .RecordDataObject = {Rec(3), Rec(0), Rec(0)}}
        Dim Dev As New IOLDT_T.ClsTPF.clsDeviceItem With {.ModuleItem = {New IOLDT_T.ClsTPF.clsModuleItem, New IOLDT_T.ClsTPF.clsModuleItem With {.SubmoduleItem = {Port0}}}}
        Assert.Equal(0, New IOLDT_T.clsGetMasterConfig_Belden().GetMasterConfig(P, Nothing, Id, Dev, Nothing, False))
        Dim Port As IOLDT_M.Master_Interface.clsIOL_Master_Port = P.GetMaster(Id).IOL_Master_Port(0)
        Assert.Equal({2, 0}, {Port.NbOfInputData, Port.NbOfOutputData})
        Assert.Equal(IOLDT_CI.CI.eConfiguredMode.ManualConfiguration, Port.PortMode)
    End Sub

    ''' <summary>
    ''' A TPF with two subsystems, the first with two devices of two modules each: every item is
    ''' read from its own element.
    ''' </summary>
    <Fact>
    Public Sub TPF_EveryDeviceAndModuleIsReadFromItsOwnItem()
        Dim Tpf As String = Path.Combine(NewFolder(), "call.tpf")
        Dim X = <InvocationInterface>
                    <SubsystemList>
                        <SubsystemItem ID="1" Name="PN">
                            <DeviceList>
                                <%= From D In {1, 2} Select
                                    <DeviceItem Name=<%= "IOLM" & D %>>
                                        <ParameterList><ParameterItem Name="IdentNumber" Value=<%= "0x000" & D %>/></ParameterList>
                                        <ModuleList>
                                            <%= From M In {1, 2} Select
                                                <ModuleItem Name=<%= "M" & D & M %>>
                                                    <ParameterList><ParameterItem Name="Slot" Value=<%= M %>/></ParameterList>
                                                    <SubmoduleList><SubmoduleItem Name="S"><ParameterList><ParameterItem Name="Subslot" Value="1"/></ParameterList></SubmoduleItem></SubmoduleList>
                                                </ModuleItem> %>
                                        </ModuleList>
                                    </DeviceItem> %>
                            </DeviceList>
                        </SubsystemItem>
                        <SubsystemItem ID="2" Name="DP"/>
                    </SubsystemList>
                </InvocationInterface>
        X.Save(Tpf)
        Dim T As New IOLDT_T.ClsTPF
        Assert.Equal("", T.TPF_Read(Tpf))
        Assert.Equal("DP", T.IIF.SubsystemItem(1).Name)
        Dim Devices = T.IIF.SubsystemItem(0).DeviceItem
        Assert.Equal({"IOLM1:0x0001", "IOLM2:0x0002"}, Devices.Select(Function(D) D.Name & ":" & D.IdentNumber))
        Assert.Equal({"M11:1", "M12:2", "M21:1", "M22:2"}, Devices.SelectMany(Function(D) D.ModuleItem).Select(Function(M) M.Name & ":" & M.Slot))
    End Sub

    ''' <summary>
    ''' The registry tool as clsTCI starts it: one RCF file argument. Mono keeps its registry as
    ''' folders under MONO_REGISTRY_PATH (key names in lower case).
    ''' </summary>
    Private Shared Function RunRegTool(ByVal RegistryPath As String, ByVal GUID As String, ByVal PN() As String, ByVal DP() As String, Optional ByVal Copyright As String = "Copyright 2018 by CALVEDEX GmbH") As Integer
        Dim Rcf As String = Path.Combine(NewFolder(), "IO-Link Device Tool - RCF.xml")
        Dim X = <RegistryCommandFile xmlns="http://www.calvedex.com/RCF/2016/08">
                    <DocumentInfo Version="1.0" Copyright=<%= Copyright %>/>
                    <Tool GUID=<%= GUID %> PID="/opt/tool/IO-Link Device Tool - PID.xml" EXE="/opt/tool/IO-Link Device Tool.exe" uninstall="False"/>
                    <PN_Devices><%= From I In PN Select <PN_Device id=<%= I %>/> %></PN_Devices>
                    <DP_Devices><%= From I In DP Select <DP_Device id=<%= I %>/> %></DP_Devices>
                </RegistryCommandFile>
        X.Save(Rcf)
        Dim S As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "IO-Link Device Tool - Reg.exe") & """ """ & Rcf & """") With {.UseShellExecute = False}
        S.EnvironmentVariables("MONO_REGISTRY_PATH") = RegistryPath
        Using P As Process = Process.Start(S)
            P.WaitForExit()
            ' A command file that was read is deleted, a rejected one is left.
            Assert.NotEqual(P.ExitCode = 0, File.Exists(Rcf))
            Return P.ExitCode
        End Using
    End Function

    <Fact>
    Public Sub RegistryTool_RegistersTheToolAndItsMasters()
        Dim Reg As String = NewFolder()
        Dim TCI As String = Path.Combine(Reg, "LocalMachine", "software", "profibus international", "tci")
        Const GUID As String = "{65B51B44-6AD1-41BE-8D4A-57834C667F5C}"

        Assert.Equal(0, RunRegTool(Reg, GUID, {"0x014F-0x0A01", "0x014F-0x0A02"}, {"0x0B8F"}))
        Assert.Contains("/opt/tool/IO-Link Device Tool.exe", File.ReadAllText(Path.Combine(TCI, "tools", GUID.ToLower, "values.xml")))
        Assert.True(Directory.Exists(Path.Combine(TCI, "pn-devices", "0x014f-0x0a02", GUID.ToLower)))
        Assert.True(Directory.Exists(Path.Combine(TCI, "dp-devices", "0x0b8f", GUID.ToLower)))

        ' A shorter list removes the masters no longer listed.
        Assert.Equal(0, RunRegTool(Reg, GUID, {"0x014F-0x0A01"}, {}))
        Assert.True(Directory.Exists(Path.Combine(TCI, "pn-devices", "0x014f-0x0a01", GUID.ToLower)))
        Assert.False(Directory.Exists(Path.Combine(TCI, "pn-devices", "0x014f-0x0a02")))
        Assert.False(Directory.Exists(Path.Combine(TCI, "dp-devices", "0x0b8f")))
    End Sub

    ''' <summary>
    ''' A command file the tool rejects (here another copyright) changes nothing, also when there is
    ''' no Tools key, and ends with an error code.
    ''' </summary>
    <Fact>
    Public Sub RegistryTool_RejectedCommandFileChangesNothing()
        Dim Reg As String = NewFolder()
        Dim Other As String = Path.Combine(Reg, "LocalMachine", "software", "profibus international", "tci", "pn-devices", "0x014f-0x0a01", "{other}")
        Directory.CreateDirectory(Other)
        Assert.Equal(9, RunRegTool(Reg, "{65B51B44-6AD1-41BE-8D4A-57834C667F5C}", {}, {}, "Copyright 2018 by Another GmbH"))
        Assert.True(Directory.Exists(Other))
    End Sub

    ''' <summary>
    ''' /TCI_Uninstall: clsTCI writes the command file and starts the registry tool from beside
    ''' itself, which removes the tool's keys and the TCI branch, and keeps the vendor key's other entries.
    ''' </summary>
    <Fact>
    Public Sub TCI_UninstallRemovesTheToolThroughTheRegistryTool()
        Dim Reg As String = NewFolder()
        Const GUID As String = "{65B51B44-6AD1-41BE-8D4A-57834C667F5C}"
        Assert.Equal(0, RunRegTool(Reg, GUID, {"0x014F-0x0A01"}, {}))
        Dim Vendor As String = Path.Combine(Reg, "LocalMachine", "software", "profibus international")
        Directory.CreateDirectory(Path.Combine(Vendor, "other"))
        IOLDT_C.modCommon.PathUserData = NewFolder()
        Directory.CreateDirectory(Path.Combine(IOLDT_C.modCommon.PathUserData, "Temp"))
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Reg)
        Dim TCI As New IOLDT_T.clsTCI(New IOLDT_P.clsIni(Path.Combine(IOLDT_C.modCommon.PathUserData, "ini.xml")))
        TCI.Uninstall(GUID)
        Assert.False(Directory.Exists(Path.Combine(Vendor, "tci")))
        Assert.True(Directory.Exists(Path.Combine(Vendor, "other")))
    End Sub

    ''' <summary>
    ''' /TCI_Install: a PROFIBUS master is registered by its TCI device id, the id a tool call
    ''' names it by, as a PROFINET master is.
    ''' </summary>
    <Fact>
    Public Sub TCI_InstallRegistersAProfibusMasterByItsTCIDeviceId()
        Dim Reg As String = NewFolder()
        Const GUID As String = "{65B51B44-6AD1-41BE-8D4A-57834C667F5C}"
        Dim MC As New IOLDT_MC.clsMasterCatalog(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Devices", "Master"), IOLDT_C.clsText.e_Language.en)
        MC.MasterTypes(0).FieldbusInterface.type = IOLDT_C.modCommNetProfile.eFBCommNetProfile.PROFIBUS
        MC.MasterTypes(0).FieldbusInterface.TCIInterface.deviceId = "0x0B8F"
        IOLDT_C.modCommon.PathUserData = NewFolder()
        Directory.CreateDirectory(Path.Combine(IOLDT_C.modCommon.PathUserData, "Temp"))
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Reg)
        Assert.True(New IOLDT_T.clsTCI(New IOLDT_P.clsIni(Path.Combine(IOLDT_C.modCommon.PathUserData, "ini.xml"))).Install(MC, GUID))
        Assert.True(Directory.Exists(Path.Combine(Reg, "LocalMachine", "software", "profibus international", "tci", "dp-devices", "0x0b8f", GUID.ToLower)))
    End Sub

    ''' <summary>
    ''' /TCI_Debug: a call in debug mode keeps a copy of its TPF in PathUserData\Temp; the replay
    ''' (the path as the main window builds it) reads that copy and keeps it for the next one.
    ''' </summary>
    <Fact>
    Public Sub TCI_DebugReplayReadsTheKeptCopyAndKeepsIt()
        IOLDT_C.modCommon.PathUserData = NewFolder()
        Dim Kept As String = Path.Combine(IOLDT_C.modCommon.PathUserData, "Temp", "call.tpf")
        Directory.CreateDirectory(Path.GetDirectoryName(Kept))
        Dim Tpf As String = Path.Combine(NewFolder(), "call.tpf")
        Dim X = <InvocationInterface xmlns:prim="urn:prim">
                    <prim:DocumentInfo Version="1.0"/>
                    <General DisplayNameES="Engineering" ProjectRelatedPath=<%= Path.GetDirectoryName(Tpf) %>/>
                </InvocationInterface>
        X.Save(Tpf)
        Dim Ini As New IOLDT_P.clsIni(Path.Combine(IOLDT_C.modCommon.PathUserData, "ini.xml"))
        Ini.TCI_Debug = True
        Dim TCI As New IOLDT_T.clsTCI(Ini)
        Assert.True(TCI.ReadTPF("/""" & Tpf & """"))
        Assert.False(File.Exists(Tpf))
        Assert.True(TCI.ReadTPF("/" & IOLDT_C.modCommon.PathUserData & "\Temp\call.tpf"))
        Assert.True(File.Exists(Kept))
    End Sub

End Class
