
''' <summary>
''' Reading a master's configuration in the running demo (its simulated USB master reports vendor
''' 335, device 1 on port 0) and the device panel of what it takes over (see GuiSession).
''' </summary>
Public Class MasterScanTests

    ''' <summary>A device description for the simulated device, its index 200 as an 8-bit parameter.</summary>
    Private Shared Function WriteLevelIODD(dir As String) As String
        Dim src = Path.Combine(dir, "src.xml"), iodd = Path.Combine(dir, "Test-Level-20200101-IODD1.0.1.xml")
        File.WriteAllText(src, "<?xml version=""1.0"" encoding=""utf-8""?>
<IODevice xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns=""http://www.io-link.com/IODD/2009/11"">
  <DocumentInfo version=""1.0.1"" releaseDate=""2020-01-01"" copyright="""" />
  <ProfileBody>
    <DeviceIdentity vendorId=""335"" vendorName=""ELNERO TE GmbH"" deviceId=""1"">
      <VendorText textId=""TI_VendorText"" />
      <DeviceFamily textId=""TI_DeviceFamily"" />
      <DeviceVariantCollection>
        <DeviceVariant productId=""SampleDevice-000001"">
          <ProductName textId=""TI_ProductName"" />
          <ProductText textId=""TI_ProductText"" />
        </DeviceVariant>
      </DeviceVariantCollection>
    </DeviceIdentity>
    <DeviceFunction>
      <VariableCollection>
        <Variable id=""V_Level"" index=""200"" accessRights=""rw"" defaultValue=""5"">
          <Datatype xsi:type=""UIntegerT"" bitLength=""8"" />
          <Name textId=""TI_Level"" />
        </Variable>
      </VariableCollection>
      <ProcessDataCollection>
        <ProcessData id=""P_ProcessData"">
          <ProcessDataIn id=""PDI_Data"" bitLength=""8""><Datatype xsi:type=""UIntegerT"" bitLength=""8"" /><Name textId=""TI_PDI"" /></ProcessDataIn>
          <ProcessDataOut id=""PDO_Data"" bitLength=""8""><Datatype xsi:type=""UIntegerT"" bitLength=""8"" /><Name textId=""TI_PDO"" /></ProcessDataOut>
        </ProcessData>
      </ProcessDataCollection>
      <UserInterface>
        <MenuCollection>
          <Menu id=""M_Parameter""><Name textId=""TI_Menu"" /><VariableRef variableId=""V_Level"" /></Menu>
        </MenuCollection>
        <ObserverRoleMenuSet><ParameterMenu menuId=""M_Parameter"" /></ObserverRoleMenuSet>
        <MaintenanceRoleMenuSet><ParameterMenu menuId=""M_Parameter"" /></MaintenanceRoleMenuSet>
        <SpecialistRoleMenuSet><ParameterMenu menuId=""M_Parameter"" /></SpecialistRoleMenuSet>
      </UserInterface>
    </DeviceFunction>
  </ProfileBody>
  <Stamp crc=""""><Checker name=""x"" version=""V1"" /></Stamp>
  <CommNetworkProfile xsi:type=""IOLinkCommNetworkProfileT"" iolinkRevision=""V1.0"">
    <TransportLayers><PhysicalLayer physics=""2"" baudrate=""COM2"" minCycleTime=""2300"" sioSupported=""true"" /></TransportLayers>
  </CommNetworkProfile>
  <ExternalTextCollection>
    <PrimaryLanguage xml:lang=""en"">
      <Text id=""TI_VendorText"" value=""ELNERO TE GmbH"" />
      <Text id=""TI_DeviceFamily"" value=""Test sensors"" />
      <Text id=""TI_ProductName"" value=""Test Level TL-1"" />
      <Text id=""TI_ProductText"" value=""A level sensor for the test"" />
      <Text id=""TI_Level"" value=""Level"" />
      <Text id=""TI_Menu"" value=""Settings"" />
      <Text id=""TI_PDI"" value=""Level in"" />
      <Text id=""TI_PDO"" value=""Level out"" />
    </PrimaryLanguage>
  </ExternalTextCollection>
</IODevice>
")
        Dim crc As UInteger
        Assert.Equal(clsErr.Code.ok, New clsCRC().WriteStamp(src, iodd, False, crc, True))
        File.Delete(src)
        Return iodd
    End Function

    ''' <summary>The USB master onto the topology, online, Read configuration.</summary>
    Private Shared Sub ReadConfigurationOfANewMaster(s As GuiSession)
        s.WidenCatalog()
        s.Drag(1094, 230, 102, 395)     ' ELNERO USB IO-Link Master onto the empty topology
        s.Click(77, 42)                 ' Go online
        ReadConfiguration(s)
    End Sub

    Private Shared Sub ReadConfiguration(s As GuiSession)
        s.Click(302, 42)
        Assert.NotNull(s.WaitForWindow("^Compare configuration$", True))
    End Sub

    <Fact>
    Public Sub ReadConfigurationCanBeCancelledAndReadAgain()
        Using s As New GuiSession
            s.InstallDemoAndLogIn()
            ReadConfigurationOfANewMaster(s)
            s.ClickControl("^Cancel$")
            Assert.True(s.WaitForNoWindow("^Compare configuration$", True))
            ReadConfiguration(s)    ' the main window takes the click again
        End Using
    End Sub

    <Fact>
    Public Sub GenericDeviceTakenOverMatchesTheNextScan()
        Using s As New GuiSession
            s.InstallDemoAndLogIn()
            ReadConfigurationOfANewMaster(s)
            s.ClickControl("^Take over")    ' the device without a description, as a generic one
            Assert.True(s.WaitForNoWindow("^Compare configuration$", True))
            ReadConfiguration(s)
            ' The port matches the project: nothing to take over (an "Unknown" device would offer it).
            Assert.NotNull(s.WaitForWindow("^Cancel$", True))
            Assert.Equal("", s.XDoTool("search --onlyvisible --name ""^Take over"""))
        End Using
    End Sub

    <Fact>
    Public Sub ParameterEditRefusesAValueOutsideItsEightBits()
        Dim dir = Path.Combine(Path.GetTempPath(), "jalvolix-level-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Using s As New GuiSession
            Try
                s.InstallDemoAndLogIn()
                MainWindowJobTests.Import(s, WriteLevelIODD(dir))
                ReadConfigurationOfANewMaster(s)
                s.ClickControl("^Take over")
                Assert.True(s.WaitForNoWindow("^Compare configuration$", True))
                s.Click(272, 42)            ' Go offline
                s.Click(150, 113)           ' the taken-over device: its panel
                s.Click(433, 62)            ' Parameter
                s.Click(885, 131, 3)        ' Level, value cell: the edit menu
                s.XDoTool("type --delay 50 300")
                s.XDoTool("key Return")
                s.ClickControl("^OK$")      ' Input out of range
                Assert.True(s.WaitForNoWindow("^OK$", True))
                Assert.True(s.AppRunning)

                s.Click(28, 14)             ' File
                s.Click(60, 84)             ' Save
                Assert.NotNull(s.WaitForWindow("^Save project$"))
                s.XDoTool("key ctrl+a")
                s.XDoTool("type --delay 20 Plant.xml")
                s.XDoTool("key Return")
                Assert.True(s.WaitForNoWindow("^Save project$", True))
                Dim saved = File.ReadAllText(Path.Combine(s.AppDir, "Projects", "Plant.xml"))
                Assert.Matches("id=""V_Level""[^>]*value=""5""", saved)     ' the old value stays
            Finally
                Directory.Delete(dir, True)
            End Try
        End Using
    End Sub

End Class
