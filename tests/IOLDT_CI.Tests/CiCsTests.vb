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
