''' <summary>
''' The scope page of the IO-Link device panel with the demo's simulated device (vendor 335,
''' device 1: distance, cam flags and relative distance in 4 input bytes, teach and offset in 2
''' output bytes), described by a device description of the test's own.
''' </summary>
Public Class ScopeTests

    Friend Shared Function WriteSensorIODD(dir As String) As String
        Dim src = Path.Combine(dir, "src.xml"), iodd = Path.Combine(dir, "ELNERO-Distance-20200101-IODD1.0.1.xml")
        Dim items = "<RecordItem subindex=""1"" bitOffset=""16""><SimpleDatatype xsi:type=""UIntegerT"" bitLength=""12""><ValueRange lowerValue=""0"" upperValue=""1600"" /></SimpleDatatype><Name textId=""TI_Distance"" /></RecordItem>"
        For k = 1 To 4
            items &= "<RecordItem subindex=""" & (k + 1) & """ bitOffset=""" & (27 + k) & """><SimpleDatatype xsi:type=""BooleanT"" /><Name textId=""TI_Cam" & k & """ /></RecordItem>"
        Next
        items &= "<RecordItem subindex=""6"" bitOffset=""0""><SimpleDatatype xsi:type=""IntegerT"" bitLength=""16"" /><Name textId=""TI_Relative"" /></RecordItem>"
        File.WriteAllText(src, "<?xml version=""1.0"" encoding=""utf-8""?>
<IODevice xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns=""http://www.io-link.com/IODD/2009/11"">
  <DocumentInfo version=""1.0.1"" releaseDate=""2020-01-01"" copyright="""" />
  <ProfileBody>
    <DeviceIdentity vendorId=""335"" vendorName=""ELNERO TE GmbH"" deviceId=""1"">
      <VendorText textId=""TI_VendorText"" />
      <DeviceFamily textId=""TI_DeviceFamily"" />
      <DeviceVariantCollection>
        <DeviceVariant productId=""DS-1"" hardwareRevision=""1"" firmwareRevision=""1"">
          <ProductName textId=""TI_ProductName"" />
          <ProductText textId=""TI_ProductText"" />
        </DeviceVariant>
      </DeviceVariantCollection>
    </DeviceIdentity>
    <DeviceFunction>
      <VariableCollection>
        <StdVariableRef id=""V_VendorName"" />
        <StdVariableRef id=""V_ProductName"" />
        <Variable id=""V_Cam1"" index=""201"" accessRights=""rw"" defaultValue=""800""><Datatype xsi:type=""UIntegerT"" bitLength=""16"" /><Name textId=""TI_Cam1"" /></Variable>
      </VariableCollection>
      <ProcessDataCollection>
        <ProcessData id=""P_Data"">
          <ProcessDataIn id=""PDI"" bitLength=""32""><Datatype xsi:type=""RecordT"" bitLength=""32"">" & items & "</Datatype><Name textId=""TI_PDI"" /></ProcessDataIn>
          <ProcessDataOut id=""PDO"" bitLength=""16""><Datatype xsi:type=""RecordT"" bitLength=""16"">
            <RecordItem subindex=""1"" bitOffset=""15""><SimpleDatatype xsi:type=""BooleanT"" /><Name textId=""TI_Teach"" /></RecordItem>
            <RecordItem subindex=""2"" bitOffset=""0""><SimpleDatatype xsi:type=""IntegerT"" bitLength=""12"" /><Name textId=""TI_Offset"" /></RecordItem>
          </Datatype><Name textId=""TI_PDO"" /></ProcessDataOut>
        </ProcessData>
      </ProcessDataCollection>
    </DeviceFunction>
  </ProfileBody>
  <Stamp crc=""""><Checker name=""x"" version=""V1"" /></Stamp>
  <CommNetworkProfile xsi:type=""IOLinkCommNetworkProfileT"" iolinkRevision=""V1.0"">
    <TransportLayers><PhysicalLayer physics=""2"" baudrate=""COM2"" minCycleTime=""2300"" sioSupported=""true"" /></TransportLayers>
  </CommNetworkProfile>
  <ExternalTextCollection>
    <PrimaryLanguage xml:lang=""en"">
      <Text id=""TI_VendorText"" value=""ELNERO TE GmbH"" />
      <Text id=""TI_DeviceFamily"" value=""Distance sensors"" />
      <Text id=""TI_ProductName"" value=""Distance Sensor DS-1"" />
      <Text id=""TI_ProductText"" value=""The demo's simulated sensor"" />
      <Text id=""TI_PDI"" value=""Inputs"" /><Text id=""TI_PDO"" value=""Outputs"" />
      <Text id=""TI_Distance"" value=""Distance"" /><Text id=""TI_Relative"" value=""Relative distance"" />
      <Text id=""TI_Cam1"" value=""Cam 1"" /><Text id=""TI_Cam2"" value=""Cam 2"" /><Text id=""TI_Cam3"" value=""Cam 3"" /><Text id=""TI_Cam4"" value=""Cam 4"" />
      <Text id=""TI_Teach"" value=""Teach"" /><Text id=""TI_Offset"" value=""Offset"" />
    </PrimaryLanguage>
  </ExternalTextCollection>
</IODevice>
")
        Dim crc As UInteger
        Assert.Equal(clsErr.Code.ok, New clsCRC().WriteStamp(src, iodd, False, crc, True))
        File.Delete(src)
        Return iodd
    End Function

    ''' <summary>A project with the demo's USB master and the sensor on its port 0, written to file.</summary>
    Friend Shared Function WriteProject(iodd As String, file As String) As clsProject.s_Device
        modCommon.TempPath = Path.Combine(Path.GetDirectoryName(file), "temp")
        Dim cpu As New clsProject.s_Device
        cpu.Path.CPU = "CPU_PC_014F_USBIOLM#1"
        cpu.Path.Name = cpu.Path.CPU
        cpu.CatalogInfo.VendorId = "335"
        cpu.CatalogInfo.ProductName = "ELNERO USB IO-Link Master"
        ReDim cpu.IOL_Master_Ports(0)
        cpu.IOL_Master_Ports(0) = New clsProject.s_Device.s_IOL_Master_Ports
        cpu.IOL_Master_Ports(0).Pin4.IOLname = "IOL_335_1"
        cpu.IOL_Master_Ports(0).Pin4.VendorID = "335"
        cpu.IOL_Master_Ports(0).Pin4.DeviceID = "1"
        Dim dev As New clsProject.s_Device
        dev.Path.CPU = cpu.Path.CPU
        dev.Path.IOLink = "IOL_" & cpu.Path.CPU & "_0"
        dev.Path.Name = dev.Path.IOLink
        Assert.Equal(clsErr.Code.ok, dev.IOD1.IODDRead(iodd).Code)
        dev.CatalogInfo.LoadFromDevice(dev.IOD1, 0, New FileInfo(iodd))
        modCommon.Project = New clsProject With {.ProjectRelatedPath = file, .Simulation = True}
        modCommon.Project.Devices = {cpu, dev}
        modCommon.Project.WriteProjectFile()
        Return dev
    End Function

    ''' <summary>
    ''' A channel chosen through the config dialog, Run: the scope polls the simulated master by
    ''' itself, two samples apart differ, Pause stops it, and the saved project holds the channel.
    ''' </summary>
    <Fact>
    Public Sub RunRecordsTheChosenChannelUntilPauseAndTheProjectSavesIt()
        Dim dir = Path.Combine(Path.GetTempPath(), "jalvolix-scope-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim panel As New ucDT_IODTgen
        Try
            Dim file = Path.Combine(dir, "Scope_001.xml")
            Dim dev = WriteProject(WriteSensorIODD(dir), file)
            modCommon.ONLINE = True
            panel.D = dev
            panel.imaster = New clsOnlineSimulation
            panel.imaster.GetConfig(dev.Config.Port)
            Dim scope = panel.UcScope1
            scope.New1(panel)
            scope.GoOnline(True)

            scope.FillConfig()
            scope.ConfigForm.cbA1.SelectedItem = "Distance"
            scope.ConfigForm.cbD1.SelectedItem = "Cam 1"
            scope.TakeConfig()
            Assert.Equal("Distance", scope.PD(dev.Scope.Analog1).Text)
            Assert.Equal({0.0F, 1600.0F}, {dev.Scope.Analog1min, dev.Scope.Analog1max})

            scope.RunScope()
            Pump(Function() scope.Samples.Count >= 4)
            Assert.NotEqual(scope.Samples(0)(0), scope.Samples(3)(0))
            scope.PauseScope()
            Dim n = scope.Samples.Count
            Pump(Function() False, 600)
            Assert.Equal(n, scope.Samples.Count)

            modCommon.Project.WriteProjectFile()
            Dim x As New Xml.XmlDocument
            x.Load(file)
            Dim saved = x.GetElementsByTagName("Scope")(0).Attributes
            Assert.Equal(CStr(dev.Scope.Analog1), saved("Analog1").Value)
            Assert.Equal(CStr(dev.Scope.Digital1), saved("Digital1").Value)
            Assert.Equal("1600", saved("Analog1max").Value)
        Finally
            modCommon.ONLINE = False
            panel.Dispose()
            Directory.Delete(dir, True)
        End Try
    End Sub

    ''' <summary>
    ''' In the running program (demo, simulation): the project opened, the sensor's panel online,
    ''' Run with no channel chosen is refused with the program's message.
    ''' </summary>
    <Fact>
    Public Sub ScopeInTheRunningProgram_RunWithNoChannel_GivesTheProgramsMessage()
        Dim dir = Path.Combine(Path.GetTempPath(), "jalvolix-scopegui-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Using s As New GuiSession
            Try
                s.InstallDemoAndLogIn()
                Dim iodd = Path.Combine(s.AppDir, "Devices", "IO-Link", "ELNERO-Distance-20200101-IODD1.0.1.xml")
                File.Copy(WriteSensorIODD(dir), iodd)
                Dim prj = Path.Combine(s.AppDir, "Projects", "Scope_001.xml")
                WriteProject(iodd, prj)
                s.Click(28, 14)     ' File
                s.Click(65, 61)     ' Open
                Assert.NotNull(s.WaitForWindow("^File name:$"))
                s.XDoTool("type --delay 20 """ & prj & """")
                s.XDoTool("key Return")
                Assert.True(s.WaitForNoWindow("^File name:$"))
                Threading.Thread.Sleep(2000)
                s.Click(133, 113)   ' the sensor in the topology
                s.Click(87, 42)     ' Online
                Threading.Thread.Sleep(2000)
                s.Click(494, 62)    ' Scope page
                s.Click(297, 88)    ' Run
                Assert.NotNull(s.WaitForMessage("No channel is chosen"))
                s.XDoTool("key Return")
            Finally
                Directory.Delete(dir, True)
            End Try
        End Using
    End Sub

    Private Shared Sub Pump(done As Func(Of Boolean), Optional ms As Integer = 5000)
        Dim t = Stopwatch.StartNew()
        While t.ElapsedMilliseconds < ms AndAlso Not done()
            Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

End Class
