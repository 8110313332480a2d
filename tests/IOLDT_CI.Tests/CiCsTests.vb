''' <summary>
''' IOLDT_CICS: going online through the FDT communication server, and the server's XML answers
''' turned into the events the device connections wait on.
''' </summary>
Public Class CiCsTests

    ''' <summary>
    ''' A comm-server master (Data\Master) as the program opens it from a project file: made by
    ''' IOLDT_P with its server's data and its ports on slot 1, subslots 1 to 4 (as a tool call
    ''' gives them), saved, and opened on a catalog of its own. The folders are removed.
    ''' </summary>
    Private Shared Function ProjectMaster(ByVal ProgID As String) As IOLDT_M.Master_Interface
        Dim Root As String = Path.Combine(Path.GetTempPath(), "IOLDT_CS_" & Guid.NewGuid.ToString("N"))
        Dim Bin As String = AppDomain.CurrentDomain.BaseDirectory
        Dim NewProject = Function(Dir As String, Files As IEnumerable(Of String)) As IOLDT_P.clsProject
                             Directory.CreateDirectory(Path.Combine(Dir, "Master"))
                             Directory.CreateDirectory(Path.Combine(Dir, "IO-Link"))
                             For Each F As String In Files
                                 File.Copy(F, Path.Combine(Dir, "Master", Path.GetFileName(F)))
                             Next
                             Dim MC As New IOLDT_MC.clsMasterCatalog(Path.Combine(Dir, "Master"), IOLDT_C.clsText.e_Language.en)
                             Dim DC As New IOLDT_DC.clsDeviceCatalog(Path.Combine(Dir, "IO-Link"), IOLDT_C.clsText.e_Language.en)
                             Return New IOLDT_P.clsProject(MC, MC, DC, DC, Nothing, Nothing, Dir, AddressOf IOLDT_C.modCommon.msg, "en")
                         End Function
        Try
            Dim Made As IOLDT_P.clsProject = NewProject(Path.Combine(Root, "made"), Directory.GetFiles(Path.Combine(Bin, "Data", "Master")).Concat(
                From F In {"IOLDT-logo.png", "IOLDT-UDPMaster4.png"} Select Path.Combine(Bin, "Devices", "Master", F)))
            Dim DF As New CI_LLI.clsMasterDiscoveryGet With {.CommunicationServerProgID = ProgID, .NameOfStation = "master1", .IPAddress = "dev1", .MACAddress = "00-02-71-00-00-01"}
            Dim M As IOLDT_M.Master_Interface = Made.GetMaster(Made.CreateNewMaster("0x7FFF", "0x000044", "SUB_PN001", DF))
            For r As Integer = 0 To M.GetNbOfPorts - 1
                M.IOL_Master_Port_byRow(r).Slot = 1
                M.IOL_Master_Port_byRow(r).SubSlot = r + 1
                M.IOL_Master_Port_byRow(r).PortMode = CI.eConfiguredMode.PortModeDEVICECOMREADY
            Next
            Made.FileName = Path.Combine(Root, "Plant.xml")
            Made.Save(Nothing, False, False, "")
            Dim Opened As IOLDT_P.clsProject = NewProject(Path.Combine(Root, "opened"), {})
            Dim Update As Boolean
            Opened.OpenProject(Made.FileName, IOLDT_D.Device_Interface.eUserRole.Specialist, Update)
            Return Opened.GetMaster(Opened.GetMasterKey(0))
        Finally
            Directory.Delete(Root, True)
        End Try
    End Function

    <Fact>
    Public Sub Connect_WithoutCommServer_ReportsLoadingThroughDisconnect()
        Dim cs As CI = ProjectMaster("IOLDT.NoSuchCommServer").MCI
        Dim connected As Boolean = False
        Dim disErr As CI.eError = CI.eError.success
        cs.IOL_ConnectReq("dev1", 0, 3, Sub(ByRef e As CI.eError) connected = True, Sub(ByRef e As CI.eError) disErr = e, Nothing)
        Assert.False(connected)
        Assert.Equal(CI.eError.Loading, disErr)
        Assert.False(cs.IOL_IsConnected())
    End Sub

    <Fact>
    Public Sub Connect_ThroughCommServerStandIn_ReadsThePortsDeviceIndex0AndIsdu()
        ' the stand-in's gateway head: a device 0x7FFE/0x000001 on its port 0 (DP subslot 1);
        ' the master from the project file goes online as the master window's Online does (IOLDT_M)
        Environment.SetEnvironmentVariable("FDT_GATEWAY", "0:0x7FFE:0x000001")
        Dim Master As IOLDT_M.Master_Interface = ProjectMaster("IOLDT.FdtCommServer")
        Dim cs As CI = Master.MCI
        Dim Result As IOLDT_M.Master_Interface.eGoOnlineResult = IOLDT_M.Master_Interface.eGoOnlineResult.ConnectionFailed
        Dim G As New IOLDT_M.clsMasterGoOnline(Master, Nothing, Nothing)
        G.GoOnline(Sub(R) Result = R, Sub(ByRef e As CI.eError) Return, Nothing)
        Assert.Equal(IOLDT_M.Master_Interface.eGoOnlineResult.isOnline, Result)
        Assert.True(cs.IOL_IsConnected())

        Dim answers As New Concurrent.BlockingCollection(Of String)
        Dim mc As CI.IOL_GetModeCon = Sub(p As UInteger, ByRef m As CI.clsPortMode, ByRef e As CI.eError) answers.Add((m.DeviceConnected = CI.eDeviceConnected.Yes) & " " & Hex(m.VendorId) & " " & Hex(m.DeviceId))
        Dim rc As CI.IOL_ReadCon = Sub(p As UInteger, i As Integer, s As Integer, ByRef d() As Byte, ByRef code As UShort, ByRef e As CI.eError) _
            answers.Add(If(d Is Nothing, "none", BitConverter.ToString(d)) & ":" & Hex(code))
        Dim Answer = Function() As String
                         Dim a As String = Nothing
                         Return If(answers.TryTake(a, 10000), a, "no answer")
                     End Function
        ' the identity poll reads index 0 through index 255 (busy until the device has answered)
        cs.IOL_GetModeReq(0, mc)
        Assert.Equal("True 7FFE 1", Answer())
        cs.IOL_ReadReq(0, 0, 0, rc)
        Assert.Equal("00-00-14-00-11-10-08-7F-FE-00-00-01-00-00-00-00:0", Answer())
        ' an index the device lacks, and a port without a device
        cs.IOL_ReadReq(0, 24, 0, rc)
        Assert.Equal(":8011", Answer())
        cs.IOL_GetModeReq(1, mc)
        Assert.Equal("False 0 0", Answer())
        cs.IOL_DisconnectReq()
        Assert.False(cs.IOL_IsConnected())
    End Sub

    ''' <summary>
    ''' More than 200 caller reads pending: the worker reports the backlog once (its message box,
    ''' closed here), and the reads go on being answered.
    ''' </summary>
    <Fact>
    Public Sub CallerReads_Over200Pending_ReportTheBacklogOnce()
        Environment.SetEnvironmentVariable("FDT_GATEWAY", "0:0x7FFE:0x000001")
        Dim Master As IOLDT_M.Master_Interface = ProjectMaster("IOLDT.FdtCommServer")
        Call New IOLDT_M.clsMasterGoOnline(Master, Nothing, Nothing).GoOnline(Sub(R) Return, Sub(ByRef e As CI.eError) Return, Nothing)
        Dim answered As Integer = 0
        For i As Integer = 1 To 205
            Master.MCI.IOL_ReadReq(0, 24, 0, Sub(p As UInteger, x As Integer, s As Integer, ByRef d() As Byte, ByRef code As UShort, ByRef e As CI.eError) Threading.Interlocked.Increment(answered))
        Next
        Dim boxes As Integer = 0
        Dim Until As Date = Now.AddSeconds(60)
        While answered < 10 AndAlso Now < Until
            Dim Box As Windows.Forms.Form = Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToArray.FirstOrDefault(Function(F) F.GetType.Name = "MessageBoxForm")
            If Not IsNothing(Box) Then
                boxes += 1
                Box.Invoke(Sub() Box.Close())
            End If
            Threading.Thread.Sleep(50)
        End While
        Assert.Equal(1, boxes)
        Assert.True(answered >= 10)
        Master.MCI.IOL_DisconnectReq()
    End Sub

    Private Const Head As String = "<?xml version=""1.0""?><FDT xmlns=""x-schema:FDTProfinetIOCommunicationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"">"

    <Fact>
    Public Sub ServerAnswers_RaiseOpenDataErrorAndDisconnect()
        Dim cb As New IOLDT_CICS.clsFDTCallback
        Dim seen As New List(Of String)
        AddHandler cb.ConnectionOpen, Sub(cr) seen.Add("open " & cr)
        AddHandler cb.ConnectionDisconnect, Sub() seen.Add("closed")
        AddHandler cb.ReadResponse, Sub(d) seen.Add("data " & BitConverter.ToString(d))
        AddHandler cb.ReadError, Sub(code) seen.Add("readerr " & code)
        AddHandler cb.WriteResponse, Sub() seen.Add("written")
        AddHandler cb.WriteError, Sub(code) seen.Add("writeerr " & code)

        cb.OnConnectResponse("i", Head & "<ConnectResponse communicationReference=""cr-7"" /></FDT>")
        cb.OnTransactionResponse("i", Head & "<ReadResponse errorCode=""0""><fdt:CommunicationData byteArray=""08FE4A0A"" /></ReadResponse></FDT>")
        cb.OnTransactionResponse("i", Head & "<ReadResponse><ResponseError errorCode1=""80c200"" /><fdt:CommunicationData byteArray="""" /></ReadResponse></FDT>")
        cb.OnTransactionResponse("i", Head & "<WriteResponse errorCode=""00"" /></FDT>")
        cb.OnTransactionResponse("i", Head & "<WriteResponse><ResponseError errorCode1=""80b0"" /></WriteResponse></FDT>")
        cb.OnConnectResponse("i", Head & "<CommunicationError communicationReference=""cr-7"" /></FDT>")
        Assert.Equal({"open cr-7", "data 08-FE-4A-0A", "readerr 80c200", "written", "writeerr 80b0", "closed"}, seen)
    End Sub
End Class
