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

    <Fact>
    Public Sub DeviceDescriptionReadsWithTheShippedStandardDefinitions()
        Dim dir = Path.Combine(Path.GetTempPath(), "jalvolix-read-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            modCommon.TempPath = Path.Combine(dir, "temp")
            Dim dev As New clsDevice
            Assert.Equal(clsErr.Code.ok, dev.IODDRead(MainWindowJobTests.WriteIODD(dir)).Code)
            Dim v = dev.GetVariable("V_ProductName")
            Assert.Equal(18, CInt(v.index))
            Assert.Equal("Product name", dev.GetText(v.Name.textId))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

End Class
