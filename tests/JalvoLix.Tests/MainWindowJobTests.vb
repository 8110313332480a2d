''' <summary>
''' Jobs of the main window run from its menus and trees in the running program, on input the
''' test makes (see GuiSession). Points are in the main window's coordinates.
''' </summary>
Public Class MainWindowJobTests

    ''' <summary>A device description of the test's own, stamped by the program's own stamp writer.</summary>
    Friend Shared Function WriteIODD(dir As String, Optional variables As String = "") As String
        Dim src = Path.Combine(dir, "src.xml"), iodd = Path.Combine(dir, "Test-Sensor-20200101-IODD1.0.1.xml")
        File.WriteAllText(src, "<?xml version=""1.0"" encoding=""utf-8""?>
<IODevice xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns=""http://www.io-link.com/IODD/2009/11"">
  <DocumentInfo version=""1.0.1"" releaseDate=""2020-01-01"" copyright="""" />
  <ProfileBody>
    <DeviceIdentity vendorId=""335"" vendorName=""ELNERO TE GmbH"" deviceId=""4711"">
      <VendorText textId=""TI_VendorText"" />
      <DeviceFamily textId=""TI_DeviceFamily"" />
      <DeviceVariantCollection>
        <DeviceVariant productId=""TS-1"">
          <ProductName textId=""TI_ProductName"" />
          <ProductText textId=""TI_ProductText"" />
        </DeviceVariant>
      </DeviceVariantCollection>
    </DeviceIdentity>
    <DeviceFunction>
      <VariableCollection>
        <StdVariableRef id=""V_VendorName"" />
        <StdVariableRef id=""V_ProductName"" />" & variables & "
      </VariableCollection>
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
      <Text id=""TI_ProductName"" value=""Test Sensor TS-1"" />
      <Text id=""TI_ProductText"" value=""A sensor for the test"" />
    </PrimaryLanguage>
  </ExternalTextCollection>
</IODevice>
")
        Dim crc As UInteger
        Assert.Equal(clsErr.Code.ok, New clsCRC().WriteStamp(src, iodd, False, crc, True))
        File.Delete(src)
        Return iodd
    End Function

    Friend Shared Sub Import(s As GuiSession, file As String)
        s.Click(88, 14)     ' Options
        s.Click(184, 120)   ' Import device description
        Assert.NotNull(s.WaitForWindow("^File name:$"))
        s.XDoTool("type --delay 20 """ & file & """")
        s.XDoTool("key Return")
        Assert.True(s.WaitForNoWindow("^File name:$"))
    End Sub

    <Fact>
    Public Sub ImportedDeviceDescriptionIsCopiedThenDeletedAndABrokenStampIsRefused()
        Dim dir = Path.Combine(Path.GetTempPath(), "jalvolix-iodd-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Using s As New GuiSession
            Try
                Dim iodd = WriteIODD(dir)
                Dim copied = Path.Combine(s.AppDir, "Devices", "IO-Link", Path.GetFileName(iodd))
                Dim catalog = Path.Combine(s.AppDir, "Devices", "IO-Link Device Tool Catalog.xml")
                s.InstallDemoAndLogIn()

                Import(s, iodd)
                Assert.True(GuiSession.WaitUntil(Function() File.Exists(copied) AndAlso File.ReadAllText(catalog).Contains("Test Sensor TS-1")))

                s.WidenCatalog()
                s.Click(1105, 390, 3)   ' the device in the catalog tree, context menu
                s.Click(1034, 402)      ' Delete
                Assert.True(GuiSession.WaitUntil(Function() Not File.Exists(copied) AndAlso Not File.ReadAllText(catalog).Contains("Test Sensor TS-1")))

                File.WriteAllText(iodd, File.ReadAllText(iodd).Replace("A sensor for the test", "A changed sensor"))
                Import(s, iodd)
                Assert.NotNull(s.WaitForMessage("Error with import IODD '" & iodd))
                s.XDoTool("key Return")
                Assert.False(File.Exists(copied))
                Assert.True(s.AppRunning)
            Finally
                Directory.Delete(dir, True)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub DeviceDescriptionFoundWithoutACatalogFileIsCatalogued()
        Using s As New GuiSession
            Dim catalog = Path.Combine(s.AppDir, "Devices", "IO-Link Device Tool Catalog.xml")
            File.Delete(catalog)
            WriteIODD(Path.Combine(s.AppDir, "Devices", "IO-Link"))
            Assert.True(s.Run("/DEMO").WaitForExit(60000), "install run did not end")
            Assert.Contains("Test Sensor TS-1", XDocument.Load(catalog).ToString())    ' a catalog the next start reads
        End Using
    End Sub

    ''' <summary>A recent project file that fails to load is not saved over, and it leaves the recent list.</summary>
    <Fact>
    Public Sub RecentProjectThatFailsToLoadIsNotSavedOver()
        Using s As New GuiSession
            Assert.True(s.Run("/DEMO").WaitForExit(60000), "install run did not end")
            Dim other = Path.Combine(s.AppDir, "Projects", "Other.xml"), plant = Path.Combine(s.AppDir, "Projects", "Plant.xml")
            File.WriteAllText(other, "<Notes>other</Notes>")
            File.WriteAllText(plant, "<Notes>keep me</Notes>")
            Dim ini = Path.Combine(s.AppDir, "IO-Link Device Tool INI.xml")
            File.WriteAllText(ini, File.ReadAllText(ini).Replace("<Projects_SA />", "<Projects_SA /><ProjectsLastOpen><ProjectLastOpen Path=""" & other &
                              """ /><ProjectLastOpen Path=""" & plant & """ /></ProjectsLastOpen>"), Text.Encoding.Unicode)
            s.Run("")
            s.LogIn()
            s.Click(28, 14)     ' File
            s.Click(80, 156)    ' 2 Plant.xml
            Assert.NotNull(s.WaitForMessage("The project file has an unknown format."))
            s.XDoTool("key Return")
            s.Click(28, 14)
            s.Click(66, 84)     ' Save
            s.XDoTool("key Escape")
            Assert.Equal("<Notes>keep me</Notes>", File.ReadAllText(plant))
            s.Click(28, 14)
            s.Click(60, 40)     ' New, which writes the INI: only the other project is left in the recent list
            Assert.True(GuiSession.WaitUntil(Function() Not File.ReadAllText(ini).Contains(plant)))
            Assert.Contains(other, File.ReadAllText(ini))
        End Using
    End Sub

    Private Shared Sub ChangeLogin(s As GuiSession, password As String)
        s.Click(88, 14)     ' Options
        s.Click(138, 68)    ' Change login
        Assert.NotNull(s.WaitForWindow("^Log In$"))
        s.Click(601, 349)   ' Maintenance
        s.Click(635, 425)   ' Password
        s.XDoTool("type --delay 20 " & password)
        s.XDoTool("key Return")
    End Sub

    <Fact>
    Public Sub LoginChangeRefusesAWrongPasswordAndTakesTheRightOne()
        Using s As New GuiSession
            s.InstallDemoAndLogIn()
            Assert.NotNull(s.WaitForWindow("^Operator$"))   ' the role in the toolbar

            ChangeLogin(s, "wrong")
            Assert.NotNull(s.WaitForMessage("Wrong password."))
            s.XDoTool("key Return")
            s.Click(507, 469)   ' Cancel: the role stays
            Assert.True(s.WaitForNoWindow("^Log In$"))
            Assert.NotNull(s.WaitForWindow("^Operator$"))
            Assert.Equal("", s.XDoTool("search --name ""^Maintenance$"""))

            ChangeLogin(s, "maintain")                        ' the INI's Maintenance password
            Assert.True(s.WaitForNoWindow("^Log In$"))
            Assert.NotNull(s.WaitForWindow("^Maintenance$"))
        End Using
    End Sub

    <Fact>
    Public Sub ExitAsksToSaveOnceAndSaveAsRefusesADeviceDescriptionName()
        Using s As New GuiSession
            s.InstallDemoAndLogIn()
            s.Click(28, 14)     ' File
            s.Click(83, 134)    ' Properties
            s.Click(588, 94)    ' Project name
            s.XDoTool("type --delay 20 ""My Plant""")
            s.Click(28, 14)
            s.Click(60, 163)    ' Exit
            Assert.NotNull(s.WaitForWindow("^Yes$"))    ' Save the project?
            s.XDoTool("key Return")
            Assert.NotNull(s.WaitForWindow("^Save project$"))
            s.XDoTool("key ctrl+a")
            s.XDoTool("type --delay 20 Plant-IODD1.0.1.xml")
            s.XDoTool("key Return")
            Assert.NotNull(s.WaitForMessage("This name is reserved for device descriptions"))
            s.XDoTool("key Return")
            Assert.NotNull(s.WaitForWindow("^Yes$"))    ' Exit without saving?
            s.XDoTool("key Return")
            For i = 1 To 40
                If Not s.AppRunning Then Exit For
                System.Threading.Thread.Sleep(250)
            Next
            Assert.False(s.AppRunning)
            Assert.Empty(Directory.GetFiles(Path.Combine(s.AppDir, "Projects")))
        End Using
    End Sub

    <Fact>
    Public Sub PCInterfaceDraggedOntoTheTopologyIsSavedWithTheProject()
        Using s As New GuiSession
            s.InstallDemoAndLogIn()
            s.WidenCatalog()
            s.Drag(1094, 230, 102, 395)     ' ELNERO USB IO-Link Master onto the empty topology
            Assert.NotNull(s.WaitForWindow("^Search interfaces$"))  ' the master's panel
            s.Click(28, 14)     ' File
            s.Click(60, 163)    ' Exit
            Assert.NotNull(s.WaitForWindow("^Yes$"))    ' Save the project?
            s.XDoTool("key Return")
            Assert.NotNull(s.WaitForWindow("^Save project$"))
            s.XDoTool("key ctrl+a")
            s.XDoTool("type --delay 20 Plant.xml")
            s.XDoTool("key Return")
            For i = 1 To 40
                If Not s.AppRunning Then Exit For
                System.Threading.Thread.Sleep(250)
            Next
            modCommon.Project = New clsProject
            Assert.Equal(0, modCommon.Project.LoadProjectFile(Path.Combine(s.AppDir, "Projects", "Plant.xml")))
            Assert.Equal({"ELNERO USB IO-Link Master"}, modCommon.Project.Devices.Select(Function(d) d.CatalogInfo.ProductName))
        End Using
    End Sub

    <Fact>
    Public Sub LanguageGermanRelabelsTheMainWindow()
        Using s As New GuiSession
            s.InstallDemoAndLogIn()
            s.Click(88, 14)                 ' Options
            s.Hover(126, 39)                ' Language
            s.Hover(365, 39)
            s.Click(393, 63)                ' German
            Assert.NotNull(s.WaitForWindow("^Katalog$"))
            Assert.NotNull(s.WaitForWindow("^Topologie$"))
            Assert.NotNull(s.WaitForWindow("^Bediener$"))
        End Using
    End Sub

    <Fact>
    Public Sub NewClearsATopologyOfTwoMasters()
        Using s As New GuiSession
            s.InstallDemoAndLogIn()
            s.WidenCatalog()
            s.Drag(1094, 230, 102, 395)     ' ELNERO USB IO-Link Master onto the empty topology, twice
            s.Drag(1094, 230, 102, 395)
            s.Click(28, 14)     ' File
            s.Click(60, 40)     ' New
            s.ClickControl("^No$")          ' Save the project? No
            Assert.True(s.WaitForNoWindow("^No$", True))
            System.Threading.Thread.Sleep(2000)
            Assert.True(s.AppRunning)
            Assert.NotNull(s.WaitForWindow("^IO-Link Device Tool$", True))   ' the new project's title
            Assert.True(s.WaitForNoWindow("^Search interfaces$", True))       ' no master panel left
        End Using
    End Sub

End Class
