''' <summary>
''' IOLDT_CIUDP against the master stand-in on a loopback address of its own: the scan finds it,
''' the CI goes online, reads its master info and a device's parameters; no master gives the
''' connect timeout. The tool side listens on UDP port 2000 (one clsLLI_UDP for the process).
''' </summary>
Public Class CiUdpTests
    Private Shared ReadOnly Lli As New Lazy(Of IOLDT_CIUDP.clsLLI_UDP)(
        Function()
            Dim l As New IOLDT_CIUDP.clsLLI_UDP
            l.Open()
            Return l
        End Function)

    <Fact>
    Public Sub Scan_FindsTheMaster_CiGoesOnlineAndReadsTheDevice()
        Using master As New StandIn("--udp", "127.0.0.2", "1:0x7FFE:0x000001")
            Dim found As New Concurrent.BlockingCollection(Of CI_LLI.clsMasterDiscoveryList)
            Lli.Value.LLI_MasterDiscoveryGetReq("127.0.0.2", New CI_LLI.clsMasterDiscoveryList, Sub(l As CI_LLI.clsMasterDiscoveryList) found.Add(l))
            Dim list As CI_LLI.clsMasterDiscoveryList = Nothing
            Assert.True(found.TryTake(list, 5000))
            Dim m As CI_LLI.clsMasterDiscoveryGet = Assert.Single(list.MasterDiscoveryGet)
            Assert.Equal({"127.0.0.2", "0x7FFF", "0x000042", "1.3.0"}, {m.IPAddress, m.VendorID, m.DeviceID, m.Version})

            Dim udp As New IOLDT_CIUDP.clsCI_UDP(m.IPAddress, Lli.Value, "V3")
            Dim answers As New Concurrent.BlockingCollection(Of String)
            Dim Answer = Function() As String
                             Dim a As String = Nothing
                             Return If(answers.TryTake(a, 3000), a, "no answer")
                         End Function
            udp.IOL_ConnectReq(m.IPAddress, 0, 3, Sub(ByRef e As CI.eError) answers.Add("connect " & CInt(e)), Nothing, Nothing)
            Assert.Equal("connect 0", Answer())
            udp.IOL_GetMasterInfoReq(Sub(ByRef mi As CI_LLI.clsMasterInfo, ByRef e As CI.eError) answers.Add(mi.VendorId & " " & mi.DeviceId & " " & mi.MasterConfigState))
            Assert.Equal("0x7FFF 0x000042 32", Answer())
            Dim rc As CI.IOL_ReadCon = Sub(p As UInteger, i As Integer, s As Integer, ByRef d() As Byte, ByRef code As UShort, ByRef e As CI.eError) _
                answers.Add(BitConverter.ToString(d) & ":" & Hex(code))
            udp.IOL_ReadReq(1, 0, 0, rc)
            Assert.Equal("00-00-14-00-11-10-08-7F-FE-00-00-01-00-00-00-00:0", Answer())
            udp.IOL_ReadReq(1, 24, 0, rc)
            Assert.Equal(":8011", Answer())
            udp.IOL_DisconnectReq()
        End Using
    End Sub

    <Fact>
    Public Sub Connect_NoMasterAtTheAddress_TimesOut()
        Dim udp As New IOLDT_CIUDP.clsCI_UDP("127.0.0.3", Lli.Value, "V3")
        Dim result As New Concurrent.BlockingCollection(Of CI.eError)
        udp.IOL_ConnectReq("127.0.0.3", 0, 3, Sub(ByRef e As CI.eError) result.Add(e), Sub(ByRef e As CI.eError) result.Add(e), Nothing)
        Dim err As CI.eError
        Assert.True(result.TryTake(err, 8000))
        Assert.Equal(CI.eError.timeout, err)
        Assert.False(udp.IOL_IsConnected())
    End Sub

    <Fact>
    Public Sub Connect_MasterHeldByAnotherTool_ReportsTheRefusal()
        Using master As New StandIn("--udp", "127.0.0.5")
            Using other As New Net.Sockets.UdpClient(New Net.IPEndPoint(Net.IPAddress.Parse("127.0.0.6"), 0))
                other.Send({5, 0, 2, &H99, 0}, 5, "127.0.0.5", 1999)
            End Using
            Threading.Thread.Sleep(200)
            Dim udp As New IOLDT_CIUDP.clsCI_UDP("127.0.0.5", Lli.Value, "V3")
            Dim result As New Concurrent.BlockingCollection(Of String)
            udp.IOL_ConnectReq("127.0.0.5", 0, 3, Sub(ByRef e As CI.eError) result.Add("connect " & CInt(e)), Sub(ByRef e As CI.eError) result.Add("disconnect " & CInt(e)), Nothing)
            Dim a As String = Nothing
            Assert.True(result.TryTake(a, 3000))
            Assert.Equal("disconnect " & CInt(CI.eError.master_error), a)
        End Using
    End Sub

    <Fact>
    Public Sub Receive_OneByteDatagram_IsDroppedAndTheMasterInfoStillArrives()
        Using master As New StandIn("--udp", "127.0.0.4", "1:0x7FFE:0x000001")
            Dim l As IOLDT_CIUDP.clsLLI_UDP = Lli.Value
            Using c As New Net.Sockets.UdpClient
                c.Send({1}, 1, "127.0.0.1", 2000)
            End Using
            Threading.Thread.Sleep(200)
            Dim got As String = "no answer"
            l.LLI_GetMasterInfoReq("127.0.0.4", Sub(ByRef cr As String, ByRef mi As CI_LLI.clsMasterInfo, ByRef e As CI.eError) got = mi.DeviceId & " " & CInt(e))
            Assert.Equal("0x000042 0", got)
        End Using
    End Sub

    ''' <summary>Test helper: a discovery answer without the master-info block (262 bytes) from the
    ''' master with this MAC's last byte at this address.</summary>
    Private Shared Sub ShortDiscoveryAnswer(ByVal Mac As Byte, ByVal Address As String)
        Dim r(261) As Byte
        r(0) = 6 : r(1) = 1 : r(2) = 2 : r(3) = &H96 : r(11) = Mac
        Net.IPAddress.Parse(Address).GetAddressBytes.CopyTo(r, 12)
        Using c As New Net.Sockets.UdpClient
            c.Send(r, r.Length, "127.0.0.1", 2000)
        End Using
    End Sub

    <Fact>
    Public Sub Scan_BroadcastRefused_TheMasterThatAnsweredIsStillAsked()
        ' Without another network than loopback the broadcast can't be sent.
        Using master As New StandIn("--udp", "127.0.0.7")
            Dim found As New Concurrent.BlockingCollection(Of CI_LLI.clsMasterDiscoveryList)
            Lli.Value.LLI_MasterDiscoveryGetReq("255.255.255.255", New CI_LLI.clsMasterDiscoveryList, Sub(l As CI_LLI.clsMasterDiscoveryList) found.Add(l))
            ShortDiscoveryAnswer(7, "127.0.0.7")
            Dim list As CI_LLI.clsMasterDiscoveryList = Nothing
            Assert.True(found.TryTake(list, 6000))
            Assert.Equal("0x000042", Assert.Single(list.MasterDiscoveryGet).DeviceID)
        End Using
    End Sub

    <Fact>
    Public Sub Scan_TwoMastersShareAnAddress_TheScanEndsWithBoth()
        Dim found As New Concurrent.BlockingCollection(Of CI_LLI.clsMasterDiscoveryList)
        Lli.Value.LLI_MasterDiscoveryGetReq("127.0.0.8", New CI_LLI.clsMasterDiscoveryList, Sub(l As CI_LLI.clsMasterDiscoveryList) found.Add(l))
        ShortDiscoveryAnswer(1, "127.0.0.8")
        ShortDiscoveryAnswer(2, "127.0.0.8")
        Dim list As CI_LLI.clsMasterDiscoveryList = Nothing
        Dim boxes As Integer = 0
        For i As Integer = 1 To 60
            If found.TryTake(list, 100) Then Exit For
            For Each f As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToArray
                f.Invoke(Sub() f.Close()) ' the message about the shared address
                boxes += 1
            Next
        Next
        Assert.NotNull(list)
        Assert.Equal(1, boxes)
        Assert.Equal({True, True}, list.MasterDiscoveryGet.Select(Function(m) m.multipleIP).ToArray)
    End Sub

    ''' <summary>Test helper: a UDP master behind the CI_LLI calls that answers on a thread of its
    ''' own: CONNECT, DISCONNECT and IDLE ok, GETPORTCONFIG with result 1, READPROCESSOUTPUTS of
    ''' one port with the output byte &H55, DSCONTENTSETSTART with a buffer of 256 and segments of 4
    ''' bytes, and the last DSCONTENTSET with SetResult; it keeps each segment's length.</summary>
    Private Class UdpMaster
        Inherits ServedLinkDouble
        Public ReadOnly Segments As New Concurrent.ConcurrentQueue(Of Integer)
        Public SetResult As Byte = 0

        Protected Overrides Sub Serve(ByVal f() As Byte)
            Dim r() As Byte = Nothing
            Select Case f(3)
                Case &H99, &H9A, &H9B
                    r = {6, 0, 2, f(3), 0, 0}
                Case &H10
                    r = New Byte() {37, 0, 2, &H10, f(4), 1}.Concat(New Byte(30) {}).ToArray
                Case &HD
                    r = {6, 0, 2, &HD, f(4), &H55}
                Case &H18
                    r = {10, 0, 2, &H18, f(4), 0, 0, 1, 4, 0}
                Case &H17
                    Segments.Enqueue(f(6) + f(7) * 256)
                    If f(5) >= 128 Then r = {6, 0, 2, &H17, f(4), SetResult}
            End Select
            If r IsNot Nothing Then Rec("127.0.0.9", r, CI.eError.ok)
        End Sub
    End Class

    ''' <summary>Test helper: a clsCI_UDP gone online with the master; the connect's answer is
    ''' taken from answers.</summary>
    Private Shared Function Connected(ByVal link As UdpMaster, ByVal answers As Concurrent.BlockingCollection(Of String)) As IOLDT_CIUDP.clsCI_UDP
        Dim udp As New IOLDT_CIUDP.clsCI_UDP("127.0.0.9", link, "V3")
        udp.IOL_ConnectReq("127.0.0.9", 0, 3, Sub(ByRef e As CI.eError) answers.Add("connect " & CInt(e)), Nothing, Nothing)
        Dim a As String = Nothing
        Assert.True(answers.TryTake(a, 3000))
        Assert.Equal("connect 0", a)
        Return udp
    End Function

    <Fact>
    Public Sub GetPortConfig_MasterAnswersAnError_IsAMasterError()
        Dim answers As New Concurrent.BlockingCollection(Of String)
        Dim udp As IOLDT_CIUDP.clsCI_UDP = Connected(New UdpMaster, answers)
        udp.IOL_GetPortConfigReq(1, Sub(p As UInteger, ByRef pc As CI.clsPortConfig, ByRef e As CI.eError) answers.Add(p & " " & CInt(e)))
        Dim a As String = Nothing
        Assert.True(answers.TryTake(a, 3000))
        Assert.Equal("1 " & CInt(CI.eError.master_error), a)
        udp.IOL_DisconnectReq()
    End Sub

    <Fact>
    Public Sub ReadOutputs_OnePort_ReportsThatPort()
        Dim answers As New Concurrent.BlockingCollection(Of String)
        Dim udp As IOLDT_CIUDP.clsCI_UDP = Connected(New UdpMaster, answers)
        udp.IOL_ReadProcessDataOutputsReq(2, Sub(ByRef pd() As CI.clsProcessData, ByRef e As CI.eError) answers.Add(pd(0).Port & " " & BitConverter.ToString(pd(0).data)))
        Dim a As String = Nothing
        Assert.True(answers.TryTake(a, 3000))
        Assert.Equal("2 55", a)
        udp.IOL_DisconnectReq()
    End Sub

    <Fact>
    Public Sub DataStorageDownload_GoesOutInTheMastersSegmentLength()
        Dim answers As New Concurrent.BlockingCollection(Of String)
        Dim link As New UdpMaster
        Dim udp As IOLDT_CIUDP.clsCI_UDP = Connected(link, answers)
        udp.IOL_DSContentSetReq(1, New Byte(9) {}, Sub(p As UInteger, ByRef e As CI.eError) answers.Add(p & " " & CInt(e)))
        Dim a As String = Nothing
        Assert.True(answers.TryTake(a, 3000))
        Assert.Equal("1 0", a)
        Assert.Equal({4, 4, 2}, link.Segments.ToArray)
        udp.IOL_DisconnectReq()
    End Sub

    <Fact>
    Public Sub DataStorageDownload_MasterRefusesIt_IsAMasterError()
        Dim answers As New Concurrent.BlockingCollection(Of String)
        Dim udp As IOLDT_CIUDP.clsCI_UDP = Connected(New UdpMaster With {.SetResult = 1}, answers)
        udp.IOL_DSContentSetReq(1, New Byte(9) {}, Sub(p As UInteger, ByRef e As CI.eError) answers.Add(p & " " & CInt(e)))
        Dim a As String = Nothing
        Assert.True(answers.TryTake(a, 3000))
        Assert.Equal("1 " & CInt(CI.eError.master_error), a)
        udp.IOL_DisconnectReq()
    End Sub
End Class
