''' <summary>
''' The master scan over UDP goes to the address the settings hold; the master it finds is put
''' into the project with its address, which the project file keeps.
''' </summary>
Public Class ScanTests

    <Fact>
    Public Sub Scan_AtTheSettingsAddress_FindsTheMaster_ProjectKeepsItsAddress()
        Dim Root As String = Path.Combine(Path.GetTempPath(), "IOLDT_Scan_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(Root, "IO-Link"))
        Directory.CreateDirectory(Path.Combine(Root, "Master"))
        For Each F As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Devices", "Master"))
            File.Copy(F, Path.Combine(Root, "Master", Path.GetFileName(F)))
        Next
        Dim Ini As New IOLDT_P.clsIni(Path.Combine(Root, "ini.xml"))
        Assert.Equal("255.255.255.255", Ini.ScanAddress)
        Ini.ScanAddress = "127.0.0.1"
        Ini.Write_Ini()

        Using New StandIn("--udp", "127.0.0.1")
            Dim LLI As New IOLDT_CIUDP.clsLLI_UDP
            Assert.True(LLI.Open())
            Dim Found As New Concurrent.BlockingCollection(Of IOLDT_CI.CI_LLI.clsMasterDiscoveryList)
            LLI.LLI_MasterDiscoveryGetReq(New IOLDT_P.clsIni(Path.Combine(Root, "ini.xml")).ScanAddress, New IOLDT_CI.CI_LLI.clsMasterDiscoveryList, Sub(L As IOLDT_CI.CI_LLI.clsMasterDiscoveryList) Found.Add(L))
            Dim List As IOLDT_CI.CI_LLI.clsMasterDiscoveryList = Nothing
            Assert.True(Found.TryTake(List, 5000))
            Dim DF As IOLDT_CI.CI_LLI.clsMasterDiscoveryGet = Assert.Single(List.MasterDiscoveryGet)

            Dim MC As New IOLDT_MC.clsMasterCatalog(Path.Combine(Root, "Master"), IOLDT_C.clsText.e_Language.en)
            Dim DC As New IOLDT_DC.clsDeviceCatalog(Path.Combine(Root, "IO-Link"), IOLDT_C.clsText.e_Language.en)
            Dim P As New IOLDT_P.clsProject(MC, MC, DC, DC, LLI, Nothing, Root, AddressOf IOLDT_C.modCommon.msg, "en")
            Dim Id As String = P.CreateNewMaster(DF.VendorID, DF.DeviceID, "SUB_TOPOL", DF)
            P.FileName = Path.Combine(Root, "Plant.xml")
            P.Changed = True
            Assert.Equal(P.FileName, P.Save(Nothing, False, False, ""))
            ' The program's own version as ToolVersion (under the test host the entry assembly is another one).
            File.WriteAllText(P.FileName, System.Text.RegularExpressions.Regex.Replace(File.ReadAllText(P.FileName), "ToolVersion=""[^""]*""", "ToolVersion=""4.0.0"""), System.Text.Encoding.Unicode)

            Dim Q As New IOLDT_P.clsProject(MC, MC, DC, DC, LLI, Nothing, Root, AddressOf IOLDT_C.modCommon.msg, "en")
            Dim Update As Boolean
            Q.OpenProject(P.FileName, IOLDT_D.Device_Interface.eUserRole.Specialist, Update)
            Dim M As IOLDT_M.Master_Interface = Q.GetMaster(Id)
            Assert.Equal({"127.0.0.1", DF.MACAddress}, {M.MasterInstanceData.IPAddress, M.MasterInstanceData.MACAddress})
        End Using
    End Sub
End Class
