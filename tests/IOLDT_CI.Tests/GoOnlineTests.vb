''' <summary>
''' A master going online over IOLDT_CIUSB's queue (one request on the wire), as IOLDT_M's
''' go-online chain uses it, and a device's process-data read from the master stand-in's serial port.
''' </summary>
Public Class GoOnlineTests

    ''' <summary>Test helper: a master behind the CI_LLI calls that answers each telegram in turn on
    ''' a thread of its own, as the serial port's thread hands them on: GETMASTERINFO (vendor
    ''' 0x7FFF, device 0x000042), GETPORTCONFIG from and SETPORTCONFIG into its port store. The
    ''' last port's GETPORTCONFIG confirmation is handed on twice, as it reaches the go-online chain
    ''' twice through clsCI_USB's queue. PortError is the error code of its GETPORTCONFIG answers.</summary>
    Private Class SerialMaster
        Inherits ServedLinkDouble
        Public ReadOnly Commands As New Concurrent.ConcurrentQueue(Of Byte)
        Public PortError As Byte
        Private ReadOnly Ports(3)() As Byte

        Public Sub New()
            For p As Integer = 0 To 3
                Ports(p) = New Byte(30) {}
            Next
        End Sub

        Protected Overrides Sub Serve(ByVal f() As Byte)
            Commands.Enqueue(f(3))
            Dim r() As Byte
            Select Case f(3)
                Case &H67
                    r = {20, 0, 2, &H67, 0, Asc("1"), Asc("0"), Asc("0"), Asc("S"), Asc("E"), 0, &H7F, &HFF, 0, 0, &H42, Asc("1"), 3, Asc("0"), 0}
                Case &H10
                    r = New Byte() {37, 0, 2, &H10, f(4), PortError}.Concat(Ports(f(4))).ToArray
                Case &HF
                    Ports(f(4)) = f.Skip(6).ToArray
                    r = {6, 0, 2, &HF, f(4), 0}
            End Select
            Rec("COM9", r, CI.eError.ok)
            If f(3) = &H10 AndAlso f(4) = 3 Then
                Threading.Thread.Sleep(50)
                Rec("COM9", r, CI.eError.ok)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' A master whose ports are all inactive takes the project's configuration: each port is
    ''' cleared once and written once (8 SETPORTCONFIG for 4 ports), and the master is online once.
    ''' </summary>
    <Fact>
    Public Sub GoOnline_WritesEachPortOnceAndReportsOnlineOnce()
        Dim link As New SerialMaster
        GoOnline(link, Sub(M, Results)
                           Dim First As IOLDT_M.Master_Interface.eGoOnlineResult
                           Assert.True(Results.TryTake(First, 5000))
                           Assert.Equal(IOLDT_M.Master_Interface.eGoOnlineResult.isOnline, First)
                           Threading.Thread.Sleep(1000)
                           Assert.Equal(0, Results.Count)
                           Assert.Equal(8, link.Commands.Where(Function(C) C = &HF).Count)
                       End Sub)
    End Sub

    ''' <summary>
    ''' Every port's configuration read fails: the try ends once, as not available, and the master's
    ''' config state goes back to 0.
    ''' </summary>
    <Fact>
    Public Sub GoOnline_FailingPortReads_EndTheTryOnce()
        GoOnline(New SerialMaster With {.PortError = 1}, Sub(M, Results)
                                                              Dim First As IOLDT_M.Master_Interface.eGoOnlineResult
                                                              Assert.True(Results.TryTake(First, 5000))
                                                              Assert.Equal(IOLDT_M.Master_Interface.eGoOnlineResult.MasterNotAvailable, First)
                                                              Threading.Thread.Sleep(1000)
                                                              Assert.Equal(0, Results.Count)
                                                              Assert.Equal(0, M.MasterConfigState)
                                                          End Sub)
    End Sub

    ''' <summary>Test helper: a master of the shipped catalog on the serial master link goes online;
    ''' Check gets the master and the results as they come.</summary>
    Private Shared Sub GoOnline(ByVal link As SerialMaster, ByVal Check As Action(Of IOLDT_M.clsMaster, Concurrent.BlockingCollection(Of IOLDT_M.Master_Interface.eGoOnlineResult)))
        Dim Dir As String = Path.Combine(Path.GetTempPath(), "IOLDT_CI_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Dir)
        Try
            For Each F As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Devices", "Master"))
                File.Copy(F, Path.Combine(Dir, Path.GetFileName(F)))
            Next
            Dim MC As New IOLDT_MC.clsMasterCatalog(Dir, IOLDT_C.clsText.e_Language.en)
            Dim usb As New IOLDT_CIUSB.clsCI_USB("COM9", 0, link, "V2")
            Dim M As New IOLDT_M.clsMaster(MC.GetMasterType("0x7FFF", "0x000042"), usb, link, Nothing, "SUB_TOPOL_M001")
            M.MasterInstanceData.UniqueDeviceIdentifier = "COM9"
            M.MasterInstanceData.CommRef = "COM9"
            Dim Results As New Concurrent.BlockingCollection(Of IOLDT_M.Master_Interface.eGoOnlineResult)
            Dim G As New IOLDT_M.clsMasterGoOnline(M, Nothing, Nothing)
            G.GoOnline(Sub(R) Results.Add(R), Nothing, Nothing)
            Check(M, Results)
        Finally
            Directory.Delete(Dir, True)
        End Try
    End Sub

    ''' <summary>
    ''' A port's process-data input answer from the serial master: 6 bytes of header and valid
    ''' flag around the device's 2 input bytes.
    ''' </summary>
    <Fact>
    Public Sub ProcessDataInput_IsTheDataWithoutTheValidFlag()
        Using master As New StandIn("--pty", "1:0x7FFE:0x000001:2:1")
            ' the pty itself, unlinked, so that no parallel scan of the listed ports opens it
            Dim port As String = master.Lines.Single(Function(l) l.StartsWith("pty ")).Split(" "c)(1)
            Dim usb As New IOLDT_CIUSB.clsCI_USB(port, 0, New IOLDT_CIUSB.clsLLI_USB(Nothing, Nothing), "V2")
            usb.IOL_ConnectReq(port, 921600, 3, Sub(ByRef e As CI.eError) Return, Nothing, Nothing)
            Dim Got As New Concurrent.BlockingCollection(Of CI.clsProcessData)
            usb.IOL_ReadProcessDataInputsReq(1, Sub(ByRef PD() As CI.clsProcessData, ByRef e As CI.eError) Got.Add(PD(0)))
            Dim D As CI.clsProcessData = Nothing
            Assert.True(Got.TryTake(D, 3000))
            Assert.Equal(2, D.data.Length)
            Assert.True(D.PDvalid)
            usb.IOL_DisconnectReq()
        End Using
    End Sub
End Class
