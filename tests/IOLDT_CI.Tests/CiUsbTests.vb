''' <summary>
''' IOLDT_CIUSB: the CI over a serial master (queue of one request on the wire) and the port open
''' path.
''' </summary>
Public Class CiUsbTests

    ''' <summary>Test helper: a master behind the CI_LLI calls, answering ISDU reads from its own
    ''' index store (unknown index: error 80 11) when the test says so.</summary>
    Private Class MasterLink
        Inherits LinkDouble
        Public Sent As New List(Of Byte())
        Public Answered As Integer = 0
        Public Store As New Dictionary(Of Integer, Byte())

        Public Sub AnswerNext()
            Dim f() As Byte = Sent(Answered)
            Answered += 1
            Dim reply() As Byte
            Dim index As Integer = f(5) + 256 * f(6)
            If f(3) = 2 AndAlso Store.ContainsKey(index) Then
                reply = {CByte(6 + Store(index).Length), 0, 2, 9, f(4), CByte(Store(index).Length)}
                reply = reply.Concat(Store(index)).ToArray
            Else
                reply = {7, 0, 2, 6, f(4), &H80, &H11}
            End If
            Rec("COM7", reply, CI.eError.ok)
        End Sub

        Protected Overrides Sub Take(ByVal Data() As Byte)
            Sent.Add(Data)
        End Sub
    End Class

    <Fact>
    Public Sub Isdu_SecondRequestWaitsForFirstAnswer_ErrorCodePassedOn()
        Dim link As New MasterLink
        link.Store(&H10) = System.Text.Encoding.ASCII.GetBytes("ACME")
        Dim usb As New IOLDT_CIUSB.clsCI_USB("COM7", 0, DirectCast(link, CI_LLI), "V2")
        Dim connectErr As CI.eError = CI.eError.Loading
        usb.IOL_ConnectReq("COM7", 921600, 3, Sub(ByRef e As CI.eError) connectErr = e, Nothing, Nothing)
        Assert.Equal(CI.eError.success, connectErr)

        Dim got As New List(Of String)
        Dim cb As CI.IOL_ReadCon = Sub(p As UInteger, i As Integer, s As Integer, ByRef d() As Byte, ByRef code As UShort, ByRef e As CI.eError) _
            got.Add(p & "/" & Hex(i) & ":" & System.Text.Encoding.ASCII.GetString(d) & ":" & Hex(code))
        usb.IOL_ReadReq(1, &H10, 0, cb)
        usb.IOL_ReadReq(1, &H1234, 2, cb)
        ' One request on the wire; the index goes little-endian after the port.
        Assert.Equal(1, link.Sent.Count)
        Assert.Equal(New Byte() {8, 0, 2, 2, 1, &H10, 0, 0}, link.Sent(0))

        link.AnswerNext()
        Assert.Equal({"1/10:ACME:0"}, got)
        Assert.Equal(New Byte() {8, 0, 2, 2, 1, &H34, &H12, 2}, link.Sent(1))
        link.AnswerNext()
        Assert.Equal({"1/10:ACME:0", "1/1234::8011"}, got)
    End Sub

    <Fact>
    Public Sub Isdu_RequestAfterQueuedOnes_WaitsForTheAnswerOnTheWire()
        Dim link As New MasterLink
        Dim usb As New IOLDT_CIUSB.clsCI_USB("COM7", 0, DirectCast(link, CI_LLI), "V2")
        usb.IOL_ConnectReq("COM7", 921600, 3, Sub(ByRef e As CI.eError) Return, Nothing, Nothing)
        Dim got As Integer = 0
        Dim cb As CI.IOL_ReadCon = Sub(p As UInteger, i As Integer, s As Integer, ByRef d() As Byte, ByRef code As UShort, ByRef e As CI.eError) got += 1
        usb.IOL_ReadReq(1, &H10, 0, cb)
        usb.IOL_ReadReq(1, &H11, 0, cb)
        usb.IOL_ReadReq(1, &H12, 0, cb)
        link.AnswerNext()
        link.AnswerNext()
        ' The third request went out from the queue and is not answered yet: a fourth one waits.
        usb.IOL_ReadReq(1, &H13, 0, cb)
        Assert.Equal(3, link.Sent.Count)
        link.AnswerNext()
        Assert.Equal(New Byte() {8, 0, 2, 2, 1, &H13, 0, 0}, link.Sent(3))
        link.AnswerNext()
        Assert.Equal(4, got)
    End Sub

    <Fact>
    Public Sub Connect_PortThatCannotOpen_ReportsDeviceNotAvailable()
        Dim lli As New IOLDT_CIUSB.clsLLI_USB(Nothing, Nothing)
        Dim usb As New IOLDT_CIUSB.clsCI_USB("/dev/ttyIOLDT-none", 0, DirectCast(lli, CI_LLI), "V2")
        Dim connectErr As CI.eError = CI.eError.success
        usb.IOL_ConnectReq("/dev/ttyIOLDT-none", 921600, 3, Sub(ByRef e As CI.eError) connectErr = e, Nothing, Nothing)
        Assert.Equal(CI.eError.errDeviceNotAvailable, connectErr)
        Assert.False(usb.IOL_IsConnected())
        Dim frame() As Byte = {5, 0, 2, &HE, 0}
        Assert.Equal(CI.eError.errDeviceDisconnected, lli.LLI_SendReq("/dev/ttyIOLDT-none", frame))
    End Sub
End Class

Public Class CiUsbSerialTests
    <Fact>
    Public Sub SerialMaster_FoundByTheScan_MasterInfoIsduReadWrite_OverThePort()
        Dim port As String = StandIn.PortName(1)
        Using master As New StandIn("--pty", port, "1:0x7FFE:0x000001")
            ' Without WMI the scan asks the ports the system lists and keeps the catalog's masters.
            Dim MC As New IOLDT_MC.clsMasterCatalog(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Devices", "Master"), IOLDT_C.clsText.e_Language.en)
            Dim lli As CI_LLI = New IOLDT_CIUSB.clsLLI_USB(MC, MC)
            Dim found As CI_LLI.clsMasterDiscoveryList = Nothing
            lli.LLI_MasterDiscoveryGetReq("", New CI_LLI.clsMasterDiscoveryList, Sub(l As CI_LLI.clsMasterDiscoveryList) found = l)
            Dim m As CI_LLI.clsMasterDiscoveryGet = Assert.Single(found.MasterDiscoveryGet, Function(f) f.COMPort = port)
            Assert.Equal({"0x7FFF", "0x000043", "IOLDT USB Master 4 Port"}, {m.VendorID, m.DeviceID, m.ProductName})

            Dim usb As New IOLDT_CIUSB.clsCI_USB(port, 0, lli, MC.GetMasterType(m.VendorID, m.DeviceID).FieldbusInterface.MasterToolCommunication.revision)
            Dim connectErr As CI.eError = CI.eError.Loading
            usb.IOL_ConnectReq(port, 921600, 3, Sub(ByRef e As CI.eError) connectErr = e, Nothing, Nothing)
            Assert.Equal(CI.eError.success, connectErr)
            Assert.True(usb.IOL_IsConnected())

            Dim answers As New Concurrent.BlockingCollection(Of String)
            usb.IOL_GetMasterInfoReq(Sub(ByRef mi As CI_LLI.clsMasterInfo, ByRef e As CI.eError) answers.Add(mi.VendorId & " " & mi.DeviceId & " " & mi.RevisionFirmware))
            Dim rc As CI.IOL_ReadCon = Sub(p As UInteger, i As Integer, s As Integer, ByRef d() As Byte, ByRef code As UShort, ByRef e As CI.eError) _
                answers.Add(System.Text.Encoding.ASCII.GetString(d) & ":" & Hex(code))
            Dim Answer = Function() As String
                             Dim a As String = Nothing
                             Return If(answers.TryTake(a, 3000), a, "no answer")
                         End Function
            Assert.Equal("0x7FFF 0x000043 1.3.0", Answer())
            ' The 5-byte write confirmation is taken at once, not after the next telegram.
            Dim w() As Byte = System.Text.Encoding.ASCII.GetBytes("AB")
            usb.IOL_WriteReq(1, 24, 0, w, Sub(p As UInteger, i As Integer, s As Integer, ByRef code As UShort, ByRef e As CI.eError) answers.Add("written " & Hex(code)))
            Assert.Equal("written 0", Answer())
            usb.IOL_ReadReq(1, 24, 0, rc)
            Assert.Equal("AB:0", Answer())
            usb.IOL_DisconnectReq()
            Assert.False(usb.IOL_IsConnected())
        End Using
    End Sub
End Class
