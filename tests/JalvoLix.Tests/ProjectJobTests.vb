''' <summary>
''' The rules the main window's project and catalog jobs rest on, through the program's own
''' classes (the program's text file sits beside the test assembly, as beside the exe).
''' </summary>
Public Class ProjectJobTests

    <Fact>
    Public Sub RecentProjectsKeepNewestFirstAndAtMostFive()
        Dim ini As New ClsIni
        For i = 1 To 6
            ini.AddLastOpen("p" & i & ".xml")
        Next
        Assert.Equal({"p6.xml", "p5.xml", "p4.xml", "p3.xml", "p2.xml"}, ini.DTini.ProjectsLastOpen)
        ini.AddLastOpen("p3.xml")
        Assert.Equal({"p3.xml", "p6.xml", "p5.xml", "p4.xml", "p2.xml"}, ini.DTini.ProjectsLastOpen)
        ini.DeleteLastOpen(1)
        Assert.Equal({"p3.xml", "p5.xml", "p4.xml", "p2.xml"}, ini.DTini.ProjectsLastOpen)
    End Sub

    <Fact>
    Public Sub UserManagementKeepsThePasswordsAndValidityTimeInTheIni()
        Dim iniFile = Path.Combine(Path.GetDirectoryName(GetType(ClsIni).Assembly.Location), "IO-Link Device Tool INI.xml")
        Dim f As New frmUserManagement
        Try
            f.init()
            f.tbPw1.Text = "op1" : f.tbPwW1.Text = "op1"
            f.tbPw2.Text = "mt2" : f.tbPwW2.Text = "mt2"
            f.tbPw3.Text = "sp3" : f.tbPwW3.Text = "sp3"
            f.UpDownTime.Value = 5
            f.Show()
            f.cmdQuit0.PerformClick()
            Assert.False(f.Visible)

            Dim back As New ClsIni
            back.Read_Ini()
            Assert.Equal({"op1", "mt2", "sp3"}, {back.DTini.PW_ObserverRole, back.DTini.PW_MaintenanceRole, back.DTini.PW_SpecialistRole})
            Assert.Equal(5L, back.DTini.PW_Time)
        Finally
            f.Dispose()
            File.Delete(iniFile)
        End Try
    End Sub

    <Fact>
    Public Sub XmlReaderTellsApartTwoTextsOfTheSameLength()
        Dim x As New clsXML
        Dim a = "<A v=""1"" />", b = "<A v=""2"" />"
        Assert.Equal("1", x.XmlGetValue(a, "A", "v"))
        Assert.Equal("2", x.XmlGetValue(b, "A", "v"))
    End Sub

    <Fact>
    Public Sub XmlPathBelowSelfClosingRootIsNotFound()
        Dim x As New clsXML
        Dim t = Tasks.Task.Run(Function() x.XmlGetElementString("<A/>", "A\B"))
        Assert.True(t.Wait(TimeSpan.FromSeconds(10)), "the path search does not end")
        Assert.Equal("", t.Result)
    End Sub

    <Fact>
    Public Sub XmlFindValuePassesOverASiblingWithoutTheSearchedAttribute()
        Dim x As New clsXML
        Dim s = "<L><T v=""1"" /><T id=""b"" v=""2"" /></L>"
        Assert.Equal("2", x.XmlFindValue(s, "L\T", "id", "b", "v"))
    End Sub

    <Fact>
    Public Sub XmlAttributeValueOfAMatchedNodeWithoutTheAttributeIsEmpty()
        Assert.Equal("", New clsXML().GetAttributeValue("<L><T id=""b"" /></L>", "//T", "id", "b", "v"))
    End Sub

    <Fact>
    Public Sub TextsOfALanguageTheDescriptionLacksAreThePrimaryLanguageOnes()
        Dim etc As New clsIODD.s_ExternalTextCollection
        etc.Language = {New clsIODD.s_Language With {.xmllang = "en", .Text = {New clsIODD.s_Text With {.id = "TI_Name", .value = "Sensor"}}},
                        New clsIODD.s_Language With {.xmllang = "fr", .Text = {New clsIODD.s_Text With {.id = "TI_Name", .value = "Capteur"}}}}
        Dim lang = modCommon.INI.DTini.Language
        modCommon.INI.DTini.Language = clsText.e_Language.de
        Try
            Dim iod As New clsIODD
            Assert.Equal("Sensor", iod.GetInternationalText("TI_Name", etc))
            iod.SetInternationalText("TI_Name", "Sonde", etc)
            Assert.Equal({"Sonde", "Capteur"}, {etc.Language(0).Text(0).value, etc.Language(1).Text(0).value})
        Finally
            modCommon.INI.DTini.Language = lang
        End Try
    End Sub

    <Fact>
    Public Sub SavedProjectOpensAgainWithTheSameTopology()
        Dim dir = Path.Combine(Path.GetTempPath(), "jalvolix-prj-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            Dim file = Path.Combine(dir, "MyProject_001.xml")
            modCommon.Project = New clsProject With {.ProjectRelatedPath = file}
            Dim cpu As New clsProject.s_Device
            cpu.Path.CPU = "CPU_PC_014F_USBIOLM#1"
            cpu.Path.Name = cpu.Path.CPU
            cpu.CatalogInfo.VendorId = "335"
            cpu.CatalogInfo.ProductName = "ELNERO USB IO-Link Master"
            cpu.Config.SerialNumber = "COM3"
            ReDim cpu.IOL_Master_Ports(0)
            cpu.IOL_Master_Ports(0) = New clsProject.s_Device.s_IOL_Master_Ports
            modCommon.Project.Devices = {cpu}
            modCommon.Project.WriteProjectFile()

            modCommon.Project = New clsProject
            Assert.Equal(0, modCommon.Project.LoadProjectFile(file))
            Dim back = modCommon.Project.GetDevice("CPU_PC_014F_USBIOLM#1")
            Assert.NotNull(back)
            Assert.Equal("335", back.CatalogInfo.VendorId)
            Assert.Equal("COM3", back.Config.SerialNumber)
            Assert.Single(modCommon.Project.Devices)
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    ''' <summary>The device read from the test IODD, with the given variables, written into dir.</summary>
    Private Shared Function ReadDevice(dir As String, Optional variables As String = "") As clsDevice
        modCommon.TempPath = Path.Combine(dir, "temp")
        Dim dev As New clsDevice
        Assert.Equal(clsErr.Code.ok, dev.IODDRead(MainWindowJobTests.WriteIODD(dir, variables)).Code)
        Return dev
    End Function

    <Fact>
    Public Sub DeviceDescriptionReadsWithTheShippedStandardDefinitions()
        Dim dir = Path.Combine(Path.GetTempPath(), "jalvolix-read-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            Dim dev As clsDevice = ReadDevice(dir)
            Dim v = dev.GetVariable("V_ProductName")
            Assert.Equal(18, CInt(v.index))
            Assert.Equal("Product name", dev.GetText(v.Name.textId))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    ''' <summary>
    ''' Device bytes are big-endian and record bit offsets count from the end of the record: an
    ''' 8-bit item at bit 4 straddles two bytes, a Float32 item takes the bytes above it.
    ''' </summary>
    <Fact>
    Public Sub RecordItemsGoToAndFromTheDeviceBytesAtTheirBitOffsets()
        Dim dir = Path.Combine(Path.GetTempPath(), "jalvolix-rec-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            Dim dev As clsDevice = ReadDevice(dir,
                "<Variable id=""V_Rec"" index=""80"" accessRights=""rw""><Datatype xsi:type=""RecordT"" bitLength=""48"">" &
                "<RecordItem subindex=""1"" bitOffset=""4""><SimpleDatatype xsi:type=""UIntegerT"" bitLength=""8"" /><Name textId=""TI_ProductName"" /></RecordItem>" &
                "<RecordItem subindex=""2"" bitOffset=""16""><SimpleDatatype xsi:type=""Float32T"" /><Name textId=""TI_ProductName"" /></RecordItem>" &
                "</Datatype><Name textId=""TI_ProductName"" /></Variable>")
            Dim DT As New clsDataTypes, b() As Byte = Nothing
            dev.VariableValue("V_Rec", 1, False) = "171"
            dev.VariableValue("V_Rec", 2, False) = "1.5"
            DT.ReadBytesFromVar(b, dev("V_Rec"), dev)
            Assert.Equal(New Byte() {&H3F, &HC0, 0, 0, &HA, &HB0}, b)

            DT.WriteBytesToVar(dev, dev("V_Rec"), New Byte() {&HC0, &H40, 0, 0, &H5, &HA0}, True)
            Assert.Equal({"90", "-3"}, {dev.VariableValue("V_Rec", 1, True), dev.VariableValue("V_Rec", 2, True)})
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    ''' <summary>
    ''' A TimeT second count below &amp;H9DFF4400 counts from 2036-02-07 06:28:16, where the count
    ''' from 1900 wraps: 2040-01-01 is sent as &amp;H0754FD00.
    ''' </summary>
    <Fact>
    Public Sub TimeAfter2036ReadFromTheDeviceShowsItsOwnDate()
        Dim dir = Path.Combine(Path.GetTempPath(), "jalvolix-time-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            Dim dev As clsDevice = ReadDevice(dir,
                "<Variable id=""V_Time"" index=""81"" accessRights=""rw""><Datatype xsi:type=""TimeT"" /><Name textId=""TI_ProductName"" /></Variable>")
            Dim DT As New clsDataTypes, b() As Byte = Nothing
            DT.WriteBytesToVar(dev, dev("V_Time"), New Byte() {&H7, &H54, &HFD, 0, &H80, 0, 0, 0}, True)
            Assert.Equal("2040-01-01 00:00:00.500", dev.VariableValue("V_Time", 0, True))
            dev.VariableValue("V_Time", 0, False) = dev.VariableValue("V_Time", 0, True)
            DT.ReadBytesFromVar(b, dev("V_Time"), dev)
            Assert.Equal(New Byte() {&H7, &H54, &HFD, 0, &H80, 0, 0, 0}, b)
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

End Class
