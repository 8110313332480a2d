''' <summary>
''' IOLDT_CICS: going online through the FDT communication server, and the server's XML answers
''' turned into the events the device connections wait on.
''' </summary>
Public Class CiCsTests

    <Fact>
    Public Sub Connect_WithoutCommServer_ReportsLoadingThroughDisconnect()
        Dim cs As New IOLDT_CICS.clsCI_CS("IOLDT.NoSuchCommServer", "0x000001", "0x014F", "master1", CI.eBuscategory.Parallel)
        cs.CI_MasterPorts = {New CI.clsCIMasterPort With {.Slot = 1, .SubSlot = 1}}
        Dim connected As Boolean = False
        Dim disErr As CI.eError = CI.eError.success
        cs.IOL_ConnectReq("dev1", 0, 3, Sub(ByRef e As CI.eError) connected = True, Sub(ByRef e As CI.eError) disErr = e, Nothing)
        Assert.False(connected)
        Assert.Equal(CI.eError.Loading, disErr)
        Assert.False(cs.IOL_IsConnected())
    End Sub

    <Fact>
    Public Sub Connect_ThroughCommServerStandIn_ReadsThePortsDeviceIndex0AndIsdu()
        ' the stand-in's gateway head: a device 0x7FFE/0x000001 on its port 0 (DP subslot 1)
        Environment.SetEnvironmentVariable("FDT_GATEWAY", "0:0x7FFE:0x000001")
        Dim cs As New IOLDT_CICS.clsCI_CS("IOLDT.FdtCommServer", "0x000001", "0x014F", "master1", CI.eBuscategory.busCategoryDPV1)
        cs.CI_MasterPorts = {New CI.clsCIMasterPort With {.Slot = 1, .SubSlot = 1, .PortMode = CI.eConfiguredMode.PortModeDEVICECOMREADY},
                             New CI.clsCIMasterPort With {.Slot = 1, .SubSlot = 2, .PortMode = CI.eConfiguredMode.PortModeDEVICECOMREADY}}
        Dim err As CI.eError = CI.eError.Loading
        cs.IOL_ConnectReq("dev1", 0, 3, Sub(ByRef e As CI.eError) err = e, Sub(ByRef e As CI.eError) err = e, Nothing)
        Assert.Equal(CI.eError.none, err)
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
