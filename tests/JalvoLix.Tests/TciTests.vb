''' <summary>
''' TCI invocation after a full install: an engineering tool's TPF (a BNI DP head at bus address 5,
''' or a BNI PN head, with its module items and the communication server's ProgID) and its GSD or
''' GSDML, given on the command line. The BNI panel reads its ports through the FDT communication
''' server stand-in, whose gateway head has the devices of FDT_GATEWAY on its ports.
''' </summary>
Public Class TciTests

    Private Const Gsd As String = "#Profibus_DP|GSD_Revision = 5|Vendor_Name = ""Stand-in""|Model_Name = ""BNI DP IO-Link master""|" &
        "Ident_Number = 0x0B1A|Bitmap_Device = ""BNI""|Module = ""Head"" 0x00|1|EndModule|Module = ""Input_NO"" 0x00|2|EndModule|" &
        "Module = ""IOL_IO_2/1byte"" 0xC0,0x00,0x01|11|EndModule"
    Private Const Gsdml As String = "<ISO15745Profile><ProfileBody><DeviceIdentity VendorID=""0x0378"" DeviceID=""0x0202""/><ApplicationProcess><ModuleList>" &
        "<ModuleItem ID=""H"" ModuleIdentNumber=""0x00000001""/><ModuleItem ID=""I"" ModuleIdentNumber=""0x00000002""/><ModuleItem ID=""L"" ModuleIdentNumber=""0x0000000B""/>" &
        "</ModuleList></ApplicationProcess></ProfileBody></ISO15745Profile>"

    ''' <summary>A full install, then a TPF and (unless GsdMissing) its GSD (Pn: a PN head's GSDML) in a project folder of the ES.</summary>
    Private Shared Function InstallAndWriteTpf(s As GuiSession, Optional GsdMissing As Boolean = False, Optional Pn As Boolean = False) As String
        s.Env("FDT_GATEWAY") = "5:0x7FFE:0x000001 6:0x7FFE:0x000002:4:2"
        Assert.True(s.Run("/ELNERO.EN").WaitForExit(60000), "install run did not end")
        Dim es = Path.Combine(s.AppDir, "es")
        Directory.CreateDirectory(es)
        Dim gsdFile = Path.Combine(es, If(Pn, "BNI.xml", "BNI.gsd"))
        If Not GsdMissing Then File.WriteAllText(gsdFile, If(Pn, Gsdml, Gsd.Replace("|", vbCrLf)))
        ' slot 0 (PN: 0-1) the head, the next 8 the ports' pin 4 (ports 0-3 inputs, 4-7 IO-Link), the last 8 their pin 2
        Dim p = If(Pn, 2, 1)
        Dim modules As New Text.StringBuilder
        For slot = 0 To 15 + p
            modules.Append("<ModuleItem Name=""M" & slot & """ ModuleReference=""M" & slot & """ IsSelected=""false""><ParameterList>" &
                           "<ParameterItem Name=""IdentNumber"" Value=""0x" & If(slot < p, 1, If(slot >= p + 4 And slot <= p + 7, 11, 2)).ToString("X8") & """/>" &
                           "<ParameterItem Name=""Slot"" Value=""" & slot & """/></ParameterList></ModuleItem>")
        Next
        Dim head = If(Pn, "<ParameterItem Name=""IdentNumber"" Value=""0x0202""/><ParameterItem Name=""VendorID"" Value=""0x0378""/><ParameterItem Name=""IPAddress"" Value=""192.168.1.5""/>",
                      "<ParameterItem Name=""IdentNumber"" Value=""0x0B1A""/>")
        Dim tpf = Path.Combine(es, "TPF_BNI.xml")
        File.WriteAllText(tpf, "<?xml version=""1.0"" encoding=""utf-8""?><InvocationInterface>" &
            "<General CurrentLanguage=""en"" ProjectRelatedPath=""" & es & """ CommServer-ProgID=""IOLDT.FdtCommServer"" BusCategory=""" & If(Pn, "DFC98364-DAB8-493B-BB92-23B3F92FEBCD", "036D1499-387B-11D4-86E1-00E0987270B9") & """ PlcID=""1"" PlcName=""PLC1""/>" &
            "<SubsystemItem ID=""1"" Name=""PROFIBUS_1""><DeviceList><DeviceItem DeviceReference=""5"" DeviceCommReference=""5"" Name=""BNI DP"" IsSelected=""true""><ParameterList>" &
            "<ParameterItem Name=""BusAddress"" Value=""5""/>" & head & "<ParameterItem Name=""UsedConfigFile"" Value=""" & gsdFile & """/>" &
            "</ParameterList><ModuleList>" & modules.ToString & "</ModuleList></DeviceItem></DeviceList></SubsystemItem></InvocationInterface>")
        Return tpf
    End Function

    <Theory>
    <InlineData(False, "6:32766:1:2", "7:32766:2:4")>
    <InlineData(True, "7:32766:1:2", "8:32766:2:4")>
    Public Sub Tpf_OpensTheBniThroughTheCommServer_ReadConfigurationPlacesThePortsDevices(Pn As Boolean, Port5 As String, Port6 As String)
        Using s As New GuiSession
            Dim tpf = InstallAndWriteTpf(s, Pn:=Pn)
            s.Run(tpf)
            s.LogIn()
            ' the TPF is moved into TPF\; the BNI panel is open on the selected head
            Assert.True(File.Exists(Path.Combine(s.AppDir, "TPF", "TPF_BNI.xml")))
            Assert.False(File.Exists(tpf))
            Assert.NotNull(s.WaitForWindow("^Config$"))
            s.Click(77, 42)       ' Go online
            s.Click(208, 42)      ' Read configuration
            Assert.NotNull(s.WaitForWindow("^Compare configuration$"))
            Dim takeOver = s.WaitForWindow("^Take over device type")
            s.XDoTool("mousemove --window " & takeOver & " 10 10 click 1")
            Assert.True(s.WaitForNoWindow("^Compare configuration$"))
            s.Click(20, 42)       ' Save
            Dim prj = Path.Combine(Path.GetDirectoryName(tpf), "IO-Link Device Tool", "IO-Link Device Tool Project.xml")
            For i = 1 To 20
                If File.Exists(prj) Then Exit For
                Threading.Thread.Sleep(500)
            Next
            ' the devices the head reports on its ports 5 and 6 (none on 4 and 7) are placed there
            Dim ports = XDocument.Load(prj).Descendants().Where(Function(e) e.Name.LocalName = "Pin4" AndAlso CStr(e.Attribute("IOLname")) <> "").
                Select(Function(e) CStr(e.Attribute("SlotNumber")) & ":" & CStr(e.Attribute("VendorID")) & ":" & CStr(e.Attribute("DeviceID")) & ":" & CStr(e.Attribute("NbOfInputDataIOLD")))
            Assert.Equal({Port5, Port6}, ports)
        End Using
    End Sub

    <Fact>
    Public Sub ServerAbort_RaisesTheDisconnectThatEndsAWait()
        Dim cb As New clsFDTCallback
        Dim closed As Boolean = False
        AddHandler cb.ConnectionDisconnect, Sub() closed = True
        cb.OnAbort("cr1")
        Assert.True(closed)
    End Sub

    <Fact>
    Public Sub Gsd_CompactModules_GiveTheirDataLengths()
        Dim gsdFile = Path.Combine(Path.GetTempPath(), "JalvoLix_" & Guid.NewGuid.ToString("N") & ".gsd")
        ' 0x13: 4 bytes input; 0x61: 2 words output
        File.WriteAllText(gsdFile, (Gsd & "|Module = ""4 bytes in"" 0x13|12|EndModule|Module = ""2 words out"" 0x61|13|EndModule").Replace("|", vbCrLf))
        Try
            Dim g As New ClsGSD
            Assert.Equal(0, g.Import(gsdFile, ""))
            Assert.Equal({4, 0}, {g.GetModule(12).NbOfInputData, g.GetModule(12).NbOfOutputData})
            Assert.Equal({0, 4}, {g.GetModule(13).NbOfInputData, g.GetModule(13).NbOfOutputData})
        Finally
            File.Delete(gsdFile)
        End Try
    End Sub

    <Fact>
    Public Sub Tpf_AlreadyInTheTpfFolder_IsReadWhereItLies()
        Using s As New GuiSession
            Dim tpf = Path.Combine(s.AppDir, "TPF", "TPF_BNI.xml")
            File.Move(InstallAndWriteTpf(s), tpf)
            s.Run(tpf)
            s.LogIn()
            Assert.NotNull(s.WaitForWindow("^Config$"))
            Assert.Contains("IOLDT.FdtCommServer", File.ReadAllText(tpf))
        End Using
    End Sub

    <Fact>
    Public Sub Tpf_NamingAMissingGsd_IsRefusedAndTheProgramEnds()
        Using s As New GuiSession
            Dim tpf = InstallAndWriteTpf(s, GsdMissing:=True)
            Dim app = s.Run(tpf)
            ' the program's message, then it ends before its login
            Dim ok = s.WaitForMessage("UsedConfigFile not available")
            Assert.NotNull(ok)
            s.XDoTool("mousemove --window " & ok & " 5 5 click 1")
            Assert.True(app.WaitForExit(20000), "the program did not end")
            Assert.False(Directory.Exists(Path.Combine(s.AppDir, "es", "IO-Link Device Tool")))
        End Using
    End Sub
End Class
