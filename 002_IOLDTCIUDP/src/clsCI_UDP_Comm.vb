Imports System.Timers
Imports IOLDT_C

''' <summary>
''' Talks to an IO-Link master over a byte-telegram link. Each IOL_…Req method stores the caller's
''' callback, builds a telegram and sends it through PrepareRetry, which also arms a timeout. The
''' link layer then hands each incoming telegram to Receive. Receive checks the length, stops the
''' timer, calls the stored callback and calls QueueHandler.Execute so the next queued request can
''' be sent. If no answer arrives, timerTimeoutTick reports a timeout to the same callback instead.
''' Every telegram keeps its 16-bit length in bytes 0 (low) and 1 (high), a telegram type in byte 2,
''' the command code in byte 3 and the port in byte 4.
''' </summary>
Public Class clsCI_UDP_Comm
    ''' <summary>
    ''' Link layer that every outgoing telegram goes through; LLI_SendReq is always called with
    ''' CommRef to choose the connection.
    ''' </summary>
    Private LLI As IOLDT_CI.CI_LLI
    ''' <summary>
    ''' Chooses the telegram type byte in IOL_GetPortConfigReq. In Receive it decides whether
    ''' GETPORTCONFIG answers are checked for UniqueID and SA: "V1" and "V2" skip them, and any
    ''' other value enables them.
    ''' </summary>
    Private ProtocolRevision As String
    ''' <summary>
    ''' Its Execute is called after a confirmation has been handed to its callback, so the next
    ''' queued request only leaves once the current one is answered. Timeouts and indications do not
    ''' call it.
    ''' </summary>
    Private QueueHandler As IOLDT_CI.CI
    Public CommRef As String
    ''' <summary>
    ''' Called at the end of timerTimeoutTick after a timeout has been reported, except when the
    ''' timed-out request was a connect.
    ''' </summary>
    Public TimeOut As D_Timeout = Nothing
    ''' <summary>
    ''' Used as a one-shot timer. PrepareRetry enables it and timerTimeoutTick disables it first
    ''' thing. Every accepted confirmation in Receive disables it, so only a request that stays
    ''' unanswered for cTimeout ms reaches timerTimeoutTick.
    ''' </summary>
    Private timerTimeout As New System.Timers.Timer
    ''' <summary>
    ''' Last telegram sent. Its byte 3 tells timerTimeoutTick which callback gets the timeout,
    ''' CheckEstimatedCommand compares answers with it, and it is resent on a retry.
    ''' </summary>
    Private lastCommand As Byte() = Nothing ' used in retry
    ''' <summary>
    ''' Port of the last request, passed back to the port-specific callbacks when a timeout is
    ''' reported. IOL_GetMasterInfoReq sets it to 255.
    ''' </summary>
    Private lastPort As UInteger = Nothing
    ''' <summary>
    ''' Passed to PrepareRetry by every request. At 0, the first expiry of the timer reports the
    ''' timeout directly without resending.
    ''' </summary>
    Private Const cRetries As Integer = 0
    ''' <summary>
    ''' Timeout per attempt in milliseconds (5.5 s), applied to the timer in the constructor.
    ''' </summary>
    Private Const cTimeout As Integer = 5500
    ''' <summary>
    ''' Number of resends left for the current request. PrepareRetry loads it and timerTimeoutTick
    ''' counts it down.
    ''' </summary>
    Private retryCounter As Integer = 0

    ''' <summary>
    ''' Stores the shared link layer and queue handler. It wires the timer's Elapsed event to
    ''' timerTimeoutTick and leaves the timer off until the first request arms it. The timer runs on
    ''' its own thread, so timerTimeoutTick may run alongside Receive.
    ''' </summary>
    Public Sub New(pCommRef As String, ByRef pLLI As IOLDT_CI.CI_LLI, ByRef pQueueHandler As IOLDT_CI.CI, pProtocolRevision As String)
        LLI = pLLI
        ProtocolRevision = pProtocolRevision
        QueueHandler = pQueueHandler
        CommRef = pCommRef
        AddHandler timerTimeout.Elapsed, AddressOf Me.timerTimeoutTick
        timerTimeout.Interval = cTimeout
        timerTimeout.Enabled = False
    End Sub

#Region "receive (response, request)"
    ''' <summary>
    ''' Set True on entry to Receive and back to False for indications, which need no reply, and
    ''' again when Receive finishes.
    ''' </summary>
    Dim NewRequest As Boolean = False
    ''' <summary>
    ''' Entry point for every telegram from the master. It dispatches on the command code in byte 3.
    ''' Confirmations check their length, stop the timer, fill the callback registered by the
    ''' matching IOL_…Req and advance the queue. Indications (events, master status, disconnect)
    ''' only call their callback. A telegram that fails its length check is logged and dropped; the
    ''' request then stays pending until a valid answer or the timeout. A Nothing telegram is
    ''' ignored.
    ''' </summary>
    Public Sub Receive(ByRef request() As Byte)
        If IsNothing(request) Then Exit Sub
        ' According to IO-Link 1.0 specification:
        ' The IO-Link Master Application Layer shall handle service requests one after the other meanwhile the IO-
        ' Link Device Application Layer is able to handle an arbitrarily number of service requests in parallel.
        NewRequest = True

        ' Byte 3 is turned into its decimal text and parsed back into the enum. A numeric string
        ' parses even when no member has that value, and such a value falls through to Case Else
        ' below.
        Dim commCommand As IOLDT_CI.CI.eCommCommand = CType([Enum].Parse(GetType(IOLDT_CI.CI.eCommCommand), request(3).ToString), IOLDT_CI.CI.eCommCommand)
        ' Con
        Select Case commCommand
            ' Disconnect confirmation: exactly 6 bytes. It is treated as an indication, so the
            ' callback is told ok but the queue is not advanced.
            Case IOLDT_CI.CI.eCommCommand.DisconnectCon
                NewRequest = False ' no further response expected
                If request.Length <> 6 Then
                    Log("DISCONNECT illegal telegram", request)
                    Exit Select
                End If
                timerTimeout.Enabled = False
                If Not IsNothing(D_IOL_DisConnectCon) Then D_IOL_DisConnectCon(IOLDT_CI.CI.eError.ok)

            ' Unsolicited event: exactly 12 bytes. Byte 4 is the port, bytes 5–7 are instance,
            ' mode and type, byte 8 is the process-data-valid flag, byte 9 is 255 for a
            ' master-generated event, and bytes 10–11 are the event code. The timer is left alone
            ' because no request is waiting for it.
            Case IOLDT_CI.CI.eCommCommand.EventInd
                NewRequest = False ' no further response expected
                If request.Length <> 12 Then
                    Log("EventInd illegal telegram", request)
                    Exit Select
                End If
                Dim Event1 As New IOLDT_CI.CI.clsEvent
                Event1.Port = request(4)
                Event1.Instance = CType(request(5), IOLDT_CI.CI.eEventInstance)
                Event1.Mode = CType(request(6), IOLDT_CI.CI.eEventMode)
                Event1.Type = CType(request(7), IOLDT_CI.CI.eEventType)
                Event1.PDValid = (request(8) = 0) ' 0 means valid, 1 not valid
                Event1.LocalGenerated = (request(9) = 255)
                ' The event code is little-endian: byte 10 is the low byte. For example, 0x34 and
                ' 0x12 give 0x1234.
                Event1.EventCode = CUShort(request(10) + request(11) * 256)
                ' The telegram carries no timestamp, so the local receive time is used.
                Event1.appeared = Now
                If Not IsNothing(D_IOL_EventIndication) Then D_IOL_EventIndication(CUInt(Event1.Port), Event1)

            ' Unsolicited master status: exactly 6 bytes, with the status in byte 5. Only the
            ' callback stored by IOL_ConnectReq is informed.
            Case IOLDT_CI.CI.eCommCommand.MasterInfoIndication
                NewRequest = False ' no further response expected
                If request.Length <> 6 Then
                    Log("MASTERINFOINDICATION illegal telegram", request)
                    Exit Select
                End If
                Dim MasterStatus As Byte = request(5)
                If Not IsNothing(D_IOL_MCSIndication) Then D_IOL_MCSIndication(MasterStatus)

            ' Connect confirmation: exactly 6 bytes, result in byte 5, where 0 means success. A
            ' wrong length is dropped without a log entry.
            Case IOLDT_CI.CI.eCommCommand.ConnectCon
                If request.Length <> 6 Then
                    Exit Select
                End If
                ' CheckEstimatedCommand only returns False for the port mismatches it lists. A
                ' connect answer following a connect request therefore always passes.
                If CheckEstimatedCommand(request, lastCommand) Then
                    timerTimeout.Enabled = False
                    If request(5) = 0 Then
                        If Not IsNothing(D_IOL_ConnectCon) Then
                            D_IOL_ConnectCon(IOLDT_CI.CI.eError.ok)
                            ' As in every confirmation below, the queue is advanced only when a
                            ' callback is registered. Without one, the next request is not sent
                            ' from here.
                            QueueHandler.Execute()
                        End If
                    Else
                        Log("CONNECT failed", request)
                        ' A failed connect reports master_error and does not advance the queue.
                        If Not IsNothing(D_IOL_ConnectCon) Then D_IOL_ConnectCon(IOLDT_CI.CI.eError.master_error)
                    End If
                Else
                    Log("CONNECT illegal response", request)
                End If

            ' Idle confirmation: exactly 6 bytes, no result byte read.
            Case IOLDT_CI.CI.eCommCommand.IdleCon
                If request.Length <> 6 Then
                    Log("IDLE illegal response", request)
                    Exit Select
                End If
                timerTimeout.Enabled = False
                If Not IsNothing(D_IOL_IdleCon) Then
                    D_IOL_IdleCon(IOLDT_CI.CI.eError.ok)
                    QueueHandler.Execute()
                End If

            ' Input process data comes in two layouts, chosen by the port in byte 4. Below 255 it
            ' is one port. Otherwise the telegram holds one block per port.
            Case IOLDT_CI.CI.eCommCommand.ReadProcessDataInputsCon
                Dim readPort As UInteger = request(4)
                If readPort < 255 Then ' one port
                    ' Single-port layout: byte 0 is the total length, data starts at byte 5, and
                    ' the last telegram byte is the valid flag. With byte 0 = 9, ilen is 3: data
                    ' is in bytes 5–7 and the flag in byte 8.
                    If request.Length < 6 OrElse request(0) < 5 OrElse request.Length < request(0) Then
                        Log("READPROCESSDATA illegal response", request)
                        Exit Select
                    End If
                    timerTimeout.Enabled = False
                    Dim PData(0) As IOLDT_CI.CI.clsProcessData
                    PData(0) = New IOLDT_CI.CI.clsProcessData
                    Dim ilen As Integer = request(0) - 6 ' service data unit
                    PData(0).data = New Byte(ilen - 1) {}
                    Array.ConstrainedCopy(request, 5, PData(0).data, 0, ilen)
                    PData(0).Port = readPort
                    PData(0).PDvalid = (request(request.Length - 1) = 0) ' 0 means valid, 1 not valid
                    If Not IsNothing(D_IOL_ReadProcessDataInputsCon) Then
                        D_IOL_ReadProcessDataInputsCon(PData, IOLDT_CI.CI.eError.ok)
                        QueueHandler.Execute()
                    End If
                ElseIf request.Length >= 7 Then
                    timerTimeout.Enabled = False
                    Dim PData(-1) As IOLDT_CI.CI.clsProcessData
                    Dim finished As Boolean = False
                    Dim inp As Integer = 5
                    readPort = 0 ' port inside requested range
                    Do
                        Dim Length As Integer = request(inp)
                        ' The length byte counts the flag too, so 0 is rejected, and the block
                        ' must fit inside the telegram. For example, at inp = 5 with Length = 3,
                        ' data is bytes 6–7, the flag is byte 8, and the next block starts at 9.
                        If Length < 1 OrElse request.Length < inp + Length + 1 Then Exit Do ' inconsistent telegram
                        ' The result array grows by one element per parsed block.
                        ReDim Preserve PData(PData.Length)
                        PData(PData.Length - 1) = New IOLDT_CI.CI.clsProcessData
                        ReDim PData(PData.Length - 1).data(Length - 2)
                        Array.ConstrainedCopy(request, inp + 1, PData(PData.Length - 1).data, 0, Length - 1)
                        PData(PData.Length - 1).PDvalid = (request(inp + Length) = 0) ' 0 means valid, 1 not valid
                        PData(PData.Length - 1).Port = readPort
                        inp = inp + (Length + 1)
                        readPort += 1
                        ' The loop counts as finished only when the last block ends exactly at the
                        ' telegram end. Leaving through Exit Do leaves finished False, and the
                        ' telegram is logged instead of delivered.
                        If inp > request.Length - 1 Then finished = True
                    Loop Until finished
                    If finished Then ' all ports
                        If Not IsNothing(D_IOL_ReadProcessDataInputsCon) Then
                            D_IOL_ReadProcessDataInputsCon(PData, IOLDT_CI.CI.eError.ok)
                            QueueHandler.Execute()
                        End If
                    Else
                        Log("READPROCESSDATA illegal response", request)
                        Exit Select
                    End If
                Else
                    Log("READPROCESSDATA illegal response", request)
                End If

            ' Output process data has three layouts. Type byte 2 with a single port is raw data.
            ' Type 2 with all ports is blocks of a length byte followed by data. Any other type
            ' byte uses blocks of a length byte, data and a flag byte.
            Case IOLDT_CI.CI.eCommCommand.ReadProcessDataOutputsCon ' readProcessOutputs
                ' Single-port case: the 16-bit length in bytes 0–1 minus the 5 header bytes gives
                ' the data size. A length of 8 means 3 data bytes at 5–7. There is no valid flag.
                If request(2) = 2 And request(4) < 255 Then 'One byte per port as io
                    If request.Length < 5 OrElse request(0) + request(1) * 256 < 5 OrElse request.Length < request(0) + request(1) * 256 Then
                        Log("READPROCESSOUTPUTS illegal response", request)
                        Exit Select
                    End If
                    timerTimeout.Enabled = False
                    Dim readPort As UInteger = request(4)
                    Dim Length As Integer = request(0) + request(1) * 256 - 5
                    Dim PData(0) As IOLDT_CI.CI.clsProcessData
                    PData(0) = New IOLDT_CI.CI.clsProcessData
                    ReDim PData(0).data(Length - 1)
                    Array.ConstrainedCopy(request, 5, PData(0).data, 0, Length)
                    PData(0).Port = readPort
                    PData(0).PDvalid = True ' not given in request, assume True
                    If Not IsNothing(D_IOL_ReadProcessDataOutputsCon) Then
                        D_IOL_ReadProcessDataOutputsCon(PData, IOLDT_CI.CI.eError.ok)
                        QueueHandler.Execute()
                    End If
                ElseIf request(2) = 2 Then ' at least One byte per port for IO
                    If request.Length < 6 Then
                        Log("READPROCESSOUTPUTS illegal response", request)
                        Exit Select
                    End If
                    timerTimeout.Enabled = False
                    Dim readPort As UInteger = request(4)
                    Dim PData(-1) As IOLDT_CI.CI.clsProcessData
                    Dim finished As Boolean = False
                    Dim inp As Integer = 5
                    readPort = 0 ' port inside requested range
                    Do
                        ' Here the length byte counts data only, so a length of 0 gives an empty
                        ' data array for that port instead of ending the loop.
                        Dim Length As Integer = request(inp)
                        If request.Length < inp + 1 + Length Then Exit Do ' inconsistent telegram
                        ReDim Preserve PData(PData.Length)
                        PData(PData.Length - 1) = New IOLDT_CI.CI.clsProcessData
                        With PData(PData.Length - 1)
                            ReDim .data(Length - 1)
                            Array.ConstrainedCopy(request, inp + 1, .data, 0, Length)
                            .PDvalid = True ' no flag given, assume True
                            .Port = readPort
                        End With
                        inp = inp + (Length + 1)
                        readPort += CType(1, UInteger)
                        If inp > request.Length - 1 Then finished = True
                    Loop Until finished
                    If finished Then ' all ports
                        If Not IsNothing(D_IOL_ReadProcessDataOutputsCon) Then
                            D_IOL_ReadProcessDataOutputsCon(PData, IOLDT_CI.CI.eError.ok)
                            QueueHandler.Execute()
                        End If
                    Else
                        Log("READPROCESSOUTPUTS illegal response", request)
                    End If
                Else
                    If request.Length < 7 Then
                        Log("READPROCESSOUTPUTS illegal response", request)
                        Exit Select
                    End If
                    timerTimeout.Enabled = False
                    Dim readPort As UInteger = request(4)
                    Dim PData(-1) As IOLDT_CI.CI.clsProcessData
                    Dim finished As Boolean = False
                    Dim inp As Integer = 5
                    readPort = 0 ' port inside requested range
                    Do
                        Dim Length As Integer = request(inp)
                        ' Each block needs its length byte, Length data bytes and a trailing flag
                        ' byte. That is why the step below is Length + 2.
                        If request.Length < inp + Length + 2 Then Exit Do ' inconsistent telegram
                        ReDim Preserve PData(PData.Length)
                        PData(PData.Length - 1) = New IOLDT_CI.CI.clsProcessData
                        With PData(PData.Length - 1)
                            ReDim .data(Length - 1)
                            Array.ConstrainedCopy(request, inp + 1, .data, 0, Length)
                            .PDvalid = (request(inp + 1 + Length) = 0) ' 0 means valid, 1 not valid
                            .Port = readPort
                        End With
                        inp = inp + (Length + 2)
                        readPort += CType(1, UInteger)
                        If inp > request.Length - 1 Then finished = True
                    Loop Until finished
                    If finished Then ' all ports
                        If Not IsNothing(D_IOL_ReadProcessDataOutputsCon) Then
                            D_IOL_ReadProcessDataOutputsCon(PData, IOLDT_CI.CI.eError.ok)
                            QueueHandler.Execute()
                        End If
                    Else
                        Log("READPROCESSOUTPUTS illegal response", request)
                    End If
                End If

            ' Master info answer: 20 or 21 bytes. Fixed offsets: firmware revision characters 5–7,
            ' device type characters 8–9, vendor ID 11–12, device ID 13–15, stack revision 16–18,
            ' configuration state 19.
            Case IOLDT_CI.CI.eCommCommand.GetMasterInfoCon
                If request.Length <> 20 And request.Length <> 21 Then
                    Log("GETMASTERINFO illegal response", request)
                    Exit Select
                End If
                timerTimeout.Enabled = False
                Dim Data As String = ""
                For cnt As Integer = 0 To request.Length - 1
                    Data = Data & HEX2(request(cnt))
                Next
                Dim MasterInfo As New IOLDT_CI.CI_LLI.clsMasterInfo
                ' Both IDs are big-endian and shown as zero-padded hex. Bytes 0x00, 0x12, 0x34
                ' give "0x001234", and vendor bytes 0x12, 0x34 give "0x1234".
                MasterInfo.DeviceId = "0x" & Right("000000" & Hex(request(13) * 256 * 256 + request(14) * 256 + request(15)).ToString, 6)
                MasterInfo.VendorId = "0x" & Right("0000" & Hex(request(11) * 256 + request(12)).ToString, 4)
                MasterInfo.RevisionFirmware = Chr(request(5)) & "." & Chr(request(6)) & "." & Chr(request(7))
                MasterInfo.MasterConfigState = request(19)
                ' A middle stack-revision byte below 5 is taken as a number and turned into its
                ' digit character: 3 becomes "3". Larger values are used as a character as they
                ' are.
                If request(17) < 5 Then
                    MasterInfo.RevisionIOLStack = Chr(request(16)) & "." & Chr(request(17) + Asc("0")) & "." & Chr(request(18))
                Else
                    MasterInfo.RevisionIOLStack = Chr(request(16)) & "." & Chr(request(17)) & "." & Chr(request(18))
                End If
                MasterInfo.DeviceTypeUSBV1 = Chr(request(8)) & Chr(request(9))
                ' repair wrong answers from master
                If MasterInfo.DeviceId = "0x000000" Then
                    MasterInfo.RevisionIOLStack = MasterInfo.RevisionFirmware ' master does not give back RevisionIOLStack
                    If MasterInfo.VendorId = "0x014F" Then
                        Select Case MasterInfo.DeviceTypeUSBV1
                            Case "SE" : MasterInfo.DeviceId = "0x000001"
                            Case "DE" : MasterInfo.DeviceId = "0x000002"
                            Case "TS" : MasterInfo.DeviceId = "0x000003"
                        End Select
                    End If
                    If MasterInfo.VendorId = "0x0378" Then
                        Select Case MasterInfo.DeviceTypeUSBV1
                            Case "SE" : MasterInfo.DeviceId = "0x000001"
                        End Select
                    End If
                End If
                If Not IsNothing(d_IOL_GetMasterInfoCon) Then
                    d_IOL_GetMasterInfoCon(MasterInfo, IOLDT_CI.CI.eError.ok)
                    QueueHandler.Execute()
                End If

            ' Port configuration answer: 37, 42 or 45 bytes. Port in byte 4, result in byte 5 (0
            ' is success), then the same field offsets that IOL_SetPortConfigReq writes.
            Case IOLDT_CI.CI.eCommCommand.GetPortConfigCon
                If request.Length <> 37 And request.Length <> 42 And request.Length <> 45 Then
                    Log("GETPORTCONFIG illegal response", request)
                    Exit Select
                End If
                timerTimeout.Enabled = False
                Dim PortConfig As IOLDT_CI.CI.clsPortConfig
                PortConfig = New IOLDT_CI.CI.clsPortConfig
                Dim recPort As Byte = request(4)
                Dim recErrorcode As Byte = request(5)
                If recErrorcode = 0 Then '  0 = success
                    PortConfig.ModeDetails = request(6)
                    PortConfig.ConfiguredMode = CType(request(7), IOLDT_CI.CI.eConfiguredMode)
                    PortConfig.ConfiguredRevisionId = CType(request(8), IOLDT_IODI.iIODI.eIOLRevision)
                    PortConfig.DSConfigure = CType(request(9), IOLDT_CI.CI.eDSConfigure)
                    PortConfig.InspectionLevel = CType(request(13), IOLDT_CI.CI.eInspectionLevel)
                    PortConfig.InputLength = request(35)
                    PortConfig.OutputLength = request(36)
                    ' Only the low nibble of the inspection level selects which identity fields
                    ' are read. For 0x12 the nibble is 2, so vendor ID, device ID and serial
                    ' number are all read.
                    Select Case (CInt(PortConfig.InspectionLevel) And &HF)
                        Case 1 '  Type compatible V1.0 Device
                            PortConfig.VendorID = request(14) * 256 + request(15)
                            PortConfig.DeviceID = request(16) * 256 * 256 + request(17) * 256 + request(18)
                            PortConfig.SerialNumber = "" ' not supplied
                        Case 2 '  Type compatible V1.1 Device
                            PortConfig.VendorID = request(14) * 256 + request(15)
                            PortConfig.DeviceID = request(16) * 256 * 256 + request(17) * 256 + request(18)
                            ' The array has 17 elements but only 16 bytes are copied. The last
                            ' element stays 0 and is decoded along with the rest.
                            Dim snr(16) As Byte
                            Array.ConstrainedCopy(request, 19, snr, 0, 16)
                            PortConfig.SerialNumber = System.Text.Encoding.UTF8.GetChars(snr)
                        Case Else ' no checks
                            PortConfig.VendorID = 0
                            PortConfig.DeviceID = 0
                            PortConfig.SerialNumber = "" ' not supplied
                    End Select
                    ' From protocol revisions other than V1/V2, the unique ID (big-endian bytes
                    ' 36–39) and SA (byte 40) are read. This needs telegram type 3 or a 42-byte
                    ' answer, and more than 40 bytes in all.
                    Select Case ProtocolRevision
                        Case "V1"
                        Case "V2"
                        Case Else
                            If (request(2) = 3 Or request.Length = 42) AndAlso request.Length > 40 Then
                                PortConfig.UniqueID = request(36) * 256 * 256 * 256 + request(37) * 256 * 256 + request(38) * 256 + request(39)
                                PortConfig.SA = request(40)
                            End If
                    End Select
                    If Not IsNothing(d_IOL_GetPortConfigCon) Then
                        d_IOL_GetPortConfigCon(recPort, PortConfig, IOLDT_CI.CI.eError.ok)
                        QueueHandler.Execute()
                    End If
                ElseIf Not IsNothing(d_IOL_GetPortConfigCon) Then
                    d_IOL_GetPortConfigCon(recPort, PortConfig, IOLDT_CI.CI.eError.master_error)
                    QueueHandler.Execute()
                End If

            ' Set-port-config and set-command confirmations: exactly 6 bytes, with only the port
            ' read. The callback always gets ok.
            Case IOLDT_CI.CI.eCommCommand.SetPortConfigCon
                If request.Length <> 6 Then
                    Log("SETPORTCONFIG illegal response", request)
                    Exit Select
                End If
                timerTimeout.Enabled = False
                Dim recPort = request(4)
                If Not IsNothing(d_IOL_SetPortConfigCon) Then
                    d_IOL_SetPortConfigCon(recPort, IOLDT_CI.CI.eError.ok)
                    QueueHandler.Execute()
                End If

            Case IOLDT_CI.CI.eCommCommand.SetCommandCon
                If request.Length <> 6 Then
                    Log("SETCOMMAND illegal response", request)
                    Exit Select
                End If
                timerTimeout.Enabled = False
                Dim recPort = request(4)
                If Not IsNothing(d_IOL_SetCommandCon) Then
                    d_IOL_SetCommandCon(recPort, IOLDT_CI.CI.eError.ok)
                    QueueHandler.Execute()
                End If

            ' Mode answer: 14 bytes in the older layout. The 15-byte layout inserts a result byte
            ' at 5 and shifts every later field up by one. The callback's own error is always ok;
            ' the master's result travels in PortMode.result.
            Case IOLDT_CI.CI.eCommCommand.GetModeCon
                If request.Length <> 14 And request.Length <> 15 Then
                    Log("GETMODE illegal response", request)
                    Exit Select
                End If
                timerTimeout.Enabled = False
                Dim recPort As Byte
                Dim PortMode As New IOLDT_CI.CI.clsPortMode
                If request.Length = 14 Then 'for older master interface first catch this case: standard response
                    recPort = request(4)
                    PortMode.result = IOLDT_CI.CI.eError.ok
                    PortMode.ActualMode = CType(request(5), IOLDT_CI.CI.eMode)
                    ' Byte 6 (byte 7 in the long layout) is a cycle-time code, converted by
                    ' clsPortMode.GetCycleTime.
                    PortMode.MasterCycleTime = PortMode.GetCycleTime(request(6))
                    PortMode.CurrentBaudrate = CType(request(7), IOLDT_CI.CI.eCOM)
                    PortMode.DeviceConnected = CType(request(8), IOLDT_CI.CI.eDeviceConnected)
                    PortMode.VendorId = CUShort(request(9) * 256 + request(10))
                    PortMode.DeviceId = request(11) * 256 * 256 + request(12) * 256 + request(13)
                Else
                    ' WSMaster assumed case
                    recPort = request(4)
                    PortMode.result = CType(request(5), IOLDT_CI.CI.eError)
                    PortMode.ActualMode = CType(request(6), IOLDT_CI.CI.eMode)
                    PortMode.MasterCycleTime = PortMode.GetCycleTime(request(7))
                    PortMode.CurrentBaudrate = CType(request(8), IOLDT_CI.CI.eCOM)
                    PortMode.DeviceConnected = CType(request(9), IOLDT_CI.CI.eDeviceConnected)
                    PortMode.VendorId = CUShort(request(10) * 256 + request(11))
                    PortMode.DeviceId = request(12) * 256 * 256 + request(13) * 256 + request(14)
                End If
                If Not IsNothing(d_IOL_GetModeCon) Then
                    d_IOL_GetModeCon(recPort, PortMode, IOLDT_CI.CI.eError.ok)
                    QueueHandler.Execute()
                End If

            ' Read answer: byte 5 is the data length and the data starts at byte 6. Index and
            ' subindex are not in the answer, so the values saved by IOL_ReadReq are reported.
            Case IOLDT_CI.CI.eCommCommand.ReadConnectCon
                If request.Length < 6 OrElse request.Length < 6 + request(5) Then
                    Log("ALREADCON illegal response", request)
                    Exit Select
                End If
                timerTimeout.Enabled = False
                Dim recPort As Byte = request(4)
                Dim PortLength = request(5)
                Dim PortData() As Byte
                ReDim PortData(PortLength - 1)
                Array.ConstrainedCopy(request, 6, PortData, 0, PortData.Length)
                If Not IsNothing(d_IOL_ReadCon) Then
                    d_IOL_ReadCon(recPort, d_RWC_1.Index, d_RWC_1.Subindex, PortData, 0, IOLDT_CI.CI.eError.ok)
                    QueueHandler.Execute()
                End If

            ' Read error: exactly 7 bytes, with a big-endian device error code in bytes 5–6. The
            ' callback gets empty data, that code and transport status ok, so the failure is shown
            ' only by the code argument.
            Case IOLDT_CI.CI.eCommCommand.ReadConnectErr
                If request.Length <> 7 Then
                    Log("ALREADERR illegal response", request)
                    Exit Select
                End If
                Log("ALREADERR", request)
                timerTimeout.Enabled = False
                Dim recPort As Byte = request(4)
                Dim PortData() As Byte
                PortData = New Byte() {}
                Dim recErrorcode As UShort = request(5) * 256 + request(6)
                If Not IsNothing(d_IOL_ReadCon) Then
                    d_IOL_ReadCon(recPort, d_RWC_1.Index, d_RWC_1.Subindex, PortData, recErrorcode, IOLDT_CI.CI.eError.ok)
                    QueueHandler.Execute()
                End If

            ' Write answer: 5 or 7 bytes. Index and subindex again come from d_RWC_1, with device
            ' error code 0.
            Case IOLDT_CI.CI.eCommCommand.WriteConnectCon
                If request.Length <> 5 And request.Length <> 7 Then
                    Log("ALWRITECON illegal response", request)
                    Exit Select
                End If
                timerTimeout.Enabled = False
                Dim recPort As Byte = request(4)
                If Not IsNothing(D_IOL_WriteCon) Then
                    D_IOL_WriteCon(recPort, d_RWC_1.Index, d_RWC_1.Subindex, 0, IOLDT_CI.CI.eError.ok)
                    QueueHandler.Execute()
                End If

            ' Write error: exactly 7 bytes, with a big-endian error code in bytes 5–6 passed as
            ' the device error while the transport status stays ok.
            Case IOLDT_CI.CI.eCommCommand.WriteConnectErr
                If request.Length <> 7 Then
                    Log("ALWRITEERR illegal response", request)
                    Exit Select
                End If
                timerTimeout.Enabled = False
                Dim recPort As Byte = request(4)
                Dim PortData() As Byte
                PortData = New Byte() {}
                Dim recErrorcode As UShort = request(5) * 256 + request(6)
                If Not IsNothing(D_IOL_WriteCon) Then
                    D_IOL_WriteCon(recPort, d_RWC_1.Index, d_RWC_1.Subindex, recErrorcode, IOLDT_CI.CI.eError.ok)
                    QueueHandler.Execute()
                End If

            ' An abort is only logged. The timer is not stopped and no callback runs, so the
            ' pending request ends through the timeout handling.
            Case IOLDT_CI.CI.eCommCommand.AbortInd
                Log("AbortInd", request)
                If request.Length <> 5 Then Log("AbortInd illegal telegram", request)

            ' Accepts either a 6-byte short answer or at least 8 bytes. Lengths 7 and below 6 are
            ' rejected.
            Case IOLDT_CI.CI.eCommCommand.DSContentGetCon
                If request.Length <> 6 And request.Length < 8 Then
                    Log("DSCONTENTGET illegal telegram", request)
                    Exit Select
                End If
                timerTimeout.Enabled = False
                Dim recPort As Byte = request(4)
                ' A 6-byte answer ends the transfer. The indication gets counter 0xFF and no data,
                ' and the queue is advanced.
                If request(0) = 6 And request(1) = 0 Then
                    Dim Counter = request(5)
                    If Not IsNothing(D_IOL_DSContentGetIndication) Then
                        D_IOL_DSContentGetIndication_1.GetIndication(recPort, &HFF, Nothing, D_IOL_DSContentGetIndication, IOLDT_CI.CI.eError.ok)
                        QueueHandler.Execute()
                    End If
                Else
                    If request.Length < 8 Then
                        Log("DSCONTENTGET illegal telegram", request)
                        Exit Select
                    End If
                    Dim Counter = request(5)
                    ' Long answer: counter in byte 5, segment size in bytes 6–7 (little-endian),
                    ' data from byte 8. If fewer data bytes arrived than announced, the rest of
                    ' Content stays zero.
                    Dim maxpacket = request(6) + request(7) * 256
                    Dim Content As Byte() = New Byte(maxpacket - 1) {}
                    If request.Length >= maxpacket + 8 Then
                        Array.ConstrainedCopy(request, 8, Content, 0, maxpacket)
                    ElseIf request.Length > 8 Then
                        Array.ConstrainedCopy(request, 8, Content, 0, request.Length - 8)
                    End If
                    If Not IsNothing(D_IOL_DSContentGetIndication) Then
                        ' Segments are appended to the buffer set up in IOL_DSContentGetReq, so
                        ' each indication sees all content received so far. This branch does not
                        ' advance the queue; the final confirmation delegate is handed to the
                        ' indication instead.
                        If IsNothing(D_IOL_DSContentGetIndication_1.Content) Then D_IOL_DSContentGetIndication_1.Content = New Byte() {}
                        Dim ContentLength As Integer = D_IOL_DSContentGetIndication_1.Content.Length
                        ReDim Preserve D_IOL_DSContentGetIndication_1.Content(D_IOL_DSContentGetIndication_1.Content.Length + Content.Length - 1)
                        Array.ConstrainedCopy(Content, 0, D_IOL_DSContentGetIndication_1.Content, ContentLength, Content.Length)
                        D_IOL_DSContentGetIndication_1.GetIndication(recPort, Counter, D_IOL_DSContentGetIndication_1.Content, D_IOL_DSContentGetIndication, IOLDT_CI.CI.eError.ok)
                    End If
                End If

            ' Start-of-write answer: exactly 10 bytes. Byte 5 is the result; bytes 6–7 and 8–9 are
            ' the master's buffer length and segment length, both little-endian. These, with the
            ' counter and content stored by IOL_DSContentSetStartReq, are passed on in the same
            ' order as IOL_DSContentSetDataReq's parameters.
            Case IOLDT_CI.CI.eCommCommand.DSContentSetStartCon
                If request.Length <> 10 Then
                    Log("DSCONTENTSETSTART illegal telegram", request)
                    Exit Select
                End If
                timerTimeout.Enabled = False
                Dim recPort As Byte = request(4)
                Dim recErrorcode As Byte = request(5)
                Dim recErrorValue_shared As IOLDT_CI.CI.eError
                If recErrorcode = 0 Then
                    recErrorValue_shared = IOLDT_CI.CI.eError.ok
                Else
                    recErrorValue_shared = IOLDT_CI.CI.eError.master_error
                End If

                Dim maxbufferlength = request(6) + request(7) * 256
                Dim ContentSegmentLength = request(8) + request(9) * 256
                If Not IsNothing(D_IOL_DSContentSetStartCon_1.SetStartCon) Then
                    D_IOL_DSContentSetStartCon_1.SetStartCon(recPort, D_IOL_DSContentSetStartCon_1.Counter, D_IOL_DSContentSetStartCon_1.Content, ContentSegmentLength, maxbufferlength, D_IOL_DSContentSetStartCon_1.SetCon, recErrorValue_shared)
                    QueueHandler.Execute()
                End If

            ' Segment-written answer: exactly 6 bytes. The callback gets the remaining content,
            ' counter and sizes saved by IOL_DSContentSetDataReq, with byte 5 mapped to ok or
            ' master_error.
            Case IOLDT_CI.CI.eCommCommand.DSContentSetCon
                If request.Length <> 6 Then
                    Log("DSCONTENTSET illegal telegram", request)
                    Exit Select
                End If
                timerTimeout.Enabled = False
                Dim recPort As Byte = request(4)
                Dim recErrorcode As Byte = request(5)
                If Not IsNothing(D_IOL_DSContentSetStartCon_1.SetStartCon) Then
                    D_IOL_DSContentSetStartCon_1.SetStartCon(recPort, D_IOL_DSContentSetStartCon_1.Counter, D_IOL_DSContentSetStartCon_1.Content, D_IOL_DSContentSetStartCon_1.SegmentLength, D_IOL_DSContentSetStartCon_1.MaxBufferLength, D_IOL_DSContentSetStartCon_1.SetCon, If(recErrorcode = 0, IOLDT_CI.CI.eError.ok, IOLDT_CI.CI.eError.master_error))
                    QueueHandler.Execute()
                End If

            ' Data storage command confirmation: exactly 6 bytes, with only the port read.
            Case IOLDT_CI.CI.eCommCommand.DSCommandCon
                If request.Length <> 6 Then
                    Log("DSCOMMAND illegal telegram", request)
                    Exit Select
                End If
                timerTimeout.Enabled = False
                Dim recPort As Byte = request(4)
                If Not IsNothing(D_IOL_DSCommandCon) Then
                    D_IOL_DSCommandCon(recPort, IOLDT_CI.CI.eError.ok)
                    QueueHandler.Execute()
                End If

            ' Write-process-data confirmation: any length of at least 5 bytes, with only the port
            ' read.
            Case IOLDT_CI.CI.eCommCommand.WriteProcessDataCon
                If request.Length < 5 Then
                    Log("DSCOMMAND illegal telegram", request)
                    Exit Select
                End If
                timerTimeout.Enabled = False
                Dim recPort As Byte = request(4)
                If Not IsNothing(d_IOL_WriteProcessDataCon) Then
                    d_IOL_WriteProcessDataCon(CUInt(recPort), IOLDT_CI.CI.eError.ok)
                    QueueHandler.Execute()
                End If

            ' An unknown command code is logged, and the queue is advanced so later requests are
            ' still sent.
            Case Else
                Log("unexpected response", request)
                QueueHandler.Execute()
        End Select
        NewRequest = False ' ready
    End Sub
#End Region

#Region "helpers"
    ''' <summary>
    ''' Checks an answer against the last telegram sent. It returns False only in two cases. The
    ''' first is a read or write parameter request answered on another port by an abort or by that
    ''' request's con or err. The second is an answer with the request's own code to one of the
    ''' listed port requests but for another port. Every other pairing returns True. Only the
    ''' connect confirmation calls it.
    ''' </summary>
    Private Function CheckEstimatedCommand(request As Byte(), lastCommand As Byte()) As Boolean
        Dim lastCommCommand As IOLDT_CI.CI.eCommCommand = CType([Enum].Parse(GetType(IOLDT_CI.CI.eCommCommand), lastCommand(3).ToString), IOLDT_CI.CI.eCommCommand)
        Dim commCommand As IOLDT_CI.CI.eCommCommand = CType([Enum].Parse(GetType(IOLDT_CI.CI.eCommCommand), request(3).ToString), IOLDT_CI.CI.eCommCommand)
        If lastCommCommand <> commCommand Then
            Select Case lastCommCommand
                Case IOLDT_CI.CI.eCommCommand.ReadParamReq
                    Select Case commCommand
                        Case IOLDT_CI.CI.eCommCommand.AbortInd, IOLDT_CI.CI.eCommCommand.ReadConnectErr, IOLDT_CI.CI.eCommCommand.ReadConnectCon
                            If request(4) <> lastCommand(4) Then
                                Log("unexpected " & lastCommCommand.ToString & " response: Request on port " & request(4).ToString & " Response on port: " & lastCommand(4).ToString)
                                Return False
                            End If
                    End Select
                Case IOLDT_CI.CI.eCommCommand.WriteParamReq
                    Select Case commCommand
                        Case IOLDT_CI.CI.eCommCommand.AbortInd, IOLDT_CI.CI.eCommCommand.WriteConnectCon, IOLDT_CI.CI.eCommCommand.WriteConnectErr
                            If request(4) <> lastCommand(4) Then
                                Log("unexpected " & lastCommCommand.ToString & " response: Request on port " & request(4).ToString & " Response on port: " & lastCommand(4).ToString)
                                Return False
                            End If
                    End Select
            End Select
        Else
            Select Case lastCommCommand
                Case IOLDT_CI.CI.eCommCommand.SetCommandReq, IOLDT_CI.CI.eCommCommand.GetModeReq, IOLDT_CI.CI.eCommCommand.SetPortConfigReq, IOLDT_CI.CI.eCommCommand.DSCommandReq, _
                    IOLDT_CI.CI.eCommCommand.DSContentGetReq, IOLDT_CI.CI.eCommCommand.DSContentSetReq, IOLDT_CI.CI.eCommCommand.DSContentSetStartReq
                    If request(4) <> lastCommand(4) Then
                        Log("unexpected " & lastCommCommand.ToString & " response: Request on port " & request(4).ToString & " Response on port: " & lastCommand(4).ToString)
                        Return False
                    End If
            End Select
        End If
        Return True
    End Function

    ''' <summary>
    ''' Every message is logged as an error with a fixed prefix. When a telegram is given, its hex
    ''' dump is appended.
    ''' </summary>
    Private Sub Log(text As String, Optional ByRef request As Byte() = Nothing)
        ' log error
        Dim requestStr As String = ""
        If Not IsNothing(request) Then
            requestStr = ": " & GetHexStr(request)
        End If
        WriteLog("UDP communication error: " & text & requestStr, modCommon.eWriteLog.Error)
    End Sub

    ''' <summary>
    ''' Runs on a timer thread when cTimeout passes without a confirmation. With resends left, it
    ''' re-arms the timer and sends lastCommand again. If that send fails, the re-armed timer fires
    ''' once more. With none left, the timeout goes to the callback of the request type in byte 3 of
    ''' lastCommand.
    ''' </summary>
    Private Sub timerTimeoutTick(sender As Object, e As ElapsedEventArgs)
        ' Switched off first so the timer fires only once per arming.
        timerTimeout.Enabled = False
        If retryCounter > 0 Then
            retryCounter -= 1
            timerTimeout.Enabled = True
            Dim err As IOLDT_CI.CI.eError = LLI.LLI_SendReq(CommRef, lastCommand)
            If err = IOLDT_CI.CI.eError.ok Then Exit Sub
        Else
            ' A direct cast gives the same enum value as the Enum.Parse used in Receive.
            Dim lastCommCommand As IOLDT_CI.CI.eCommCommand = CType(lastCommand(3), IOLDT_CI.CI.eCommCommand)
            Select Case lastCommCommand
                Case IOLDT_CI.CI.eCommCommand.ConnectReq ' 153
                    Log("Connect timeout")
                    If Not IsNothing(D_IOL_ConnectCon) Then
                        D_IOL_ConnectCon(IOLDT_CI.CI.eError.timeout)
                    End If
                Case IOLDT_CI.CI.eCommCommand.DisconnectReq ' 154
                    If Not IsNothing(D_IOL_DisConnectCon) Then
                        D_IOL_DisConnectCon(IOLDT_CI.CI.eError.timeout)
                    End If

                Case IOLDT_CI.CI.eCommCommand.ReadProcessDataInputsReq
                    Log("Read process input data timeout")
                    If Not IsNothing(D_IOL_ReadProcessDataInputsCon) Then D_IOL_ReadProcessDataInputsCon(Nothing, IOLDT_CI.CI.eError.timeout)
                Case IOLDT_CI.CI.eCommCommand.ReadProcessDataOutputsReq
                    Log("Read process output data timeout")
                    If Not IsNothing(D_IOL_ReadProcessDataOutputsCon) Then D_IOL_ReadProcessDataOutputsCon(Nothing, IOLDT_CI.CI.eError.timeout)

                Case IOLDT_CI.CI.eCommCommand.GetMasterInfoReq
                    Log("Get master info timeout")
                    If Not IsNothing(d_IOL_GetMasterInfoCon) Then d_IOL_GetMasterInfoCon(Nothing, IOLDT_CI.CI.eError.timeout)

                Case IOLDT_CI.CI.eCommCommand.GetPortConfigReq
                    Log("Get port config")
                    If Not IsNothing(d_IOL_GetPortConfigCon) Then d_IOL_GetPortConfigCon(lastPort, Nothing, IOLDT_CI.CI.eError.timeout)

                Case IOLDT_CI.CI.eCommCommand.SetPortConfigReq
                    Log("Set port config timeout")
                    If Not IsNothing(d_IOL_SetPortConfigCon) Then d_IOL_SetPortConfigCon(lastPort, IOLDT_CI.CI.eError.timeout)

                Case IOLDT_CI.CI.eCommCommand.SetCommandReq
                    Log("Port command timeout")
                    If Not IsNothing(d_IOL_SetCommandCon) Then d_IOL_SetCommandCon(lastPort, IOLDT_CI.CI.eError.timeout)

                Case IOLDT_CI.CI.eCommCommand.GetModeReq
                    Log("Get port mode timeout")
                    If Not IsNothing(d_IOL_GetModeCon) Then d_IOL_GetModeCon(lastPort, Nothing, IOLDT_CI.CI.eError.timeout)

                Case IOLDT_CI.CI.eCommCommand.ReadParamReq
                    ' Index and subindex are read back from the sent telegram only for the log
                    ' (index little-endian in bytes 5–6). Bytes 0x10, 0x00, 0x02 log "16.2". The
                    ' callback itself gets 0 and 0.
                    Dim Index As Integer = lastCommand(5) + 256 * lastCommand(6)
                    Dim SubIndex As Integer = lastCommand(7)
                    Log("Read request from " & (Index).ToString & "." & SubIndex.ToString & " timeout")
                    If Not IsNothing(d_IOL_ReadCon) Then d_IOL_ReadCon(lastPort, 0, 0, Nothing, 0, IOLDT_CI.CI.eError.timeout)

                Case IOLDT_CI.CI.eCommCommand.WriteParamReq
                    Dim Index As Integer = lastCommand(5) + 256 * lastCommand(6)
                    Dim SubIndex As Integer = lastCommand(7)
                    Log("Write request to " & Index.ToString & "." & SubIndex.ToString & " timeout")
                    If Not IsNothing(D_IOL_WriteCon) Then D_IOL_WriteCon(lastPort, 0, 0, 0, IOLDT_CI.CI.eError.timeout)

                Case IOLDT_CI.CI.eCommCommand.DSContentGetReq
                    Log("Data storage content get timeout")
                    ' Same end-of-transfer form as the short DSContentGet answer: counter 0xFF and
                    ' no data, but with timeout.
                    If Not IsNothing(D_IOL_DSContentGetIndication) Then D_IOL_DSContentGetIndication_1.GetIndication(lastPort, &HFF, Nothing, D_IOL_DSContentGetIndication, IOLDT_CI.CI.eError.timeout)

                Case IOLDT_CI.CI.eCommCommand.DSContentSetStartReq
                    Log("Start data storage content write timeout")
                    If Not IsNothing(D_IOL_DSContentSetStartCon_1.SetStartCon) Then D_IOL_DSContentSetStartCon_1.SetStartCon(lastPort, 0, Nothing, 0, 0, D_IOL_DSContentSetStartCon_1.SetCon, IOLDT_CI.CI.eError.timeout)

                Case IOLDT_CI.CI.eCommCommand.DSContentSetReq
                    Log("Data storage content write timeout")
                    If Not IsNothing(D_IOL_DSContentSetStartCon_1.SetStartCon) Then D_IOL_DSContentSetStartCon_1.SetStartCon(lastPort, 0, Nothing, 0, 0, D_IOL_DSContentSetStartCon_1.SetCon, IOLDT_CI.CI.eError.timeout)

                Case IOLDT_CI.CI.eCommCommand.DSCommandReq
                    Log("Data storage command timeout")
                    If Not IsNothing(D_IOL_DSCommandCon) Then D_IOL_DSCommandCon(lastPort, IOLDT_CI.CI.eError.timeout)

                Case IOLDT_CI.CI.eCommCommand.WriteProcessDataReq
                    Log("Write process data timeout")
                    If Not IsNothing(d_IOL_WriteProcessDataCon) Then d_IOL_WriteProcessDataCon(lastPort, IOLDT_CI.CI.eError.timeout)

                ' An event request times out silently, but TimeOut is still raised below.
                Case IOLDT_CI.CI.eCommCommand.GetEventReq

                Case Else
                    Log("communication error: unexpected timeout: " & lastCommCommand.ToString)
            End Select
            ' Both operands of And are evaluated; a connect timeout never raises TimeOut. Timeouts
            ' do not call QueueHandler.Execute, so TimeOut is the only further notice.
            If Not IsNothing(TimeOut) And Not (lastCommCommand = IOLDT_CI.CI.eCommCommand.ConnectReq) Then
                TimeOut() ' inform CONF
            End If
        End If
    End Sub
#End Region

#Region "Req (Port)"

    ''' <summary>
    ''' Stores the connect, disconnect and master-status callbacks for Receive and timerTimeoutTick.
    ''' It then sends a 26-byte telegram: header with port 0, the timeout value in byte 5, and the
    ''' 19-character ASCII tool name in bytes 6–24. Byte 25 stays 0.
    ''' </summary>
    Public Function IOL_ConnectReq(TimeOut As Byte, d As IOLDT_CI.CI.IOL_ConnectCon, dis As IOLDT_CI.CI.IOL_DisconnectCon, MCSIndication As IOLDT_CI.CI.IOL_MasterInfoIndication) As IOLDT_CI.CI.eError
        D_IOL_ConnectCon = d
        D_IOL_DisConnectCon = dis
        D_IOL_MCSIndication = MCSIndication
        ' IOLDT_CI.CI.eCommCommand.ConnectReq ' 153
        Dim command As Byte() = (New Byte() {26, 0, 2, 153, 0})
        ' Grows the 5-byte header to 26 bytes so bytes 5–25 exist. The name copy below would throw
        ' if the text were longer than 20 bytes.
        ReDim Preserve command(25)
        command(5) = TimeOut
        Dim timeoutText() As Byte = System.Text.Encoding.ASCII.GetBytes("IO-Link-Device-Tool")
        Array.ConstrainedCopy(timeoutText, 0, command, 6, timeoutText.Length)
        Return PrepareRetry(command, 0, cRetries) ' default port
    End Function

    ''' <summary>
    ''' Shared by nearly every request. It records the telegram and port for retry and timeout
    ''' reporting, then arms the timer before sending, so an answer that arrives quickly finds the
    ''' timer running and can stop it. The timer stays armed even when the send fails, so the caller
    ''' gets a timeout callback as well as the error.
    ''' </summary>
    Private Function PrepareRetry(Command As Byte(), plastPort As UInteger, Retries As Integer) As IOLDT_CI.CI.eError
        ' preparing retry handling
        Me.lastCommand = Command
        Me.lastPort = plastPort
        retryCounter = Retries
        timerTimeout.Enabled = True
        ' send
        Return LLI.LLI_SendReq(CommRef, Command)
    End Function

    ''' <summary>
    ''' Header-only telegram for port 0; its answer is handled as an indication in Receive.
    ''' </summary>
    Public Function IOL_DisconnectReq(d As IOLDT_CI.CI.IOL_DisconnectCon) As IOLDT_CI.CI.eError
        D_IOL_DisConnectCon = d
        ' IOLDT_CI.CI.eCommCommand.DisconnectReq ' 154
        Return PrepareRetry(New Byte() {5, 0, 2, 154, 0}, 0, cRetries)
    End Function

    Public Function IOL_IdleReq(d As IOL_IdleCon) As IOLDT_CI.CI.eError
        D_IOL_IdleCon = d
        ' IOLDT_CI.CI.eCommCommand.IdleReq '155
        Return PrepareRetry(New Byte() {5, 0, 2, 155, 0}, 0, cRetries)
    End Function

    ''' <summary>
    ''' Starts a data storage read. The accumulator is replaced and seeded with the caller's
    ''' Content, so later segments are appended after it. The indication receives each step and the
    ''' final confirmation delegate.
    ''' </summary>
    Public Function IOL_DSContentGetReq(Port As UInteger, Content As Byte(), di As IOL_DSContentGetIndication, d As IOLDT_CI.CI.IOL_DSContentGetCon) As IOLDT_CI.CI.eError
        D_IOL_DSContentGetIndication = d
        D_IOL_DSContentGetIndication_1 = New clsDSContentGet
        D_IOL_DSContentGetIndication_1.Content = Content
        D_IOL_DSContentGetIndication_1.GetIndication = di
        Return PrepareRetry(New Byte() {5, 0, 2, &H16, Port}, Port, cRetries)
    End Function

    ''' <summary>
    ''' Prepares the state for the start answer. Counter 255 marks that no segment has been sent
    ''' yet. The existing object is updated rather than replaced, so fields not set here keep their
    ''' earlier values.
    ''' </summary>
    Public Function IOL_DSContentSetStartReq(Port As UInteger, Content As Byte(), di As IOL_DSContentSetStartCon, d As IOLDT_CI.CI.IOL_DSContentSetCon) As IOLDT_CI.CI.eError
        D_IOL_DSContentSetStartCon_1.Content = Content
        D_IOL_DSContentSetStartCon_1.Counter = 255
        D_IOL_DSContentSetStartCon_1.SetCon = d
        D_IOL_DSContentSetStartCon_1.SetStartCon = di
        Return PrepareRetry(New Byte() {5, 0, 2, &H18, Port}, Port, cRetries)
    End Function

    ''' <summary>
    ''' Sends one segment of Content and leaves the rest in the ByRef Content for the next call.
    ''' Intermediate segments count 0, 1, 2…; the last one gets the high bit: 128 when it is the
    ''' only segment, otherwise previous + 129. For 900 bytes with SegmentLength 400, counters are
    ''' 0, 1, then 130, with 500 and 100 bytes left after the first two calls.
    ''' </summary>
    Public Function IOL_DSContentSetDataReq(Port As UInteger, Counter As Byte, ByRef Content As Byte(), SegmentLength As Integer, MaxBufferLength As Integer, di As IOL_DSContentSetStartCon, d As IOLDT_CI.CI.IOL_DSContentSetCon) As IOLDT_CI.CI.eError
        Dim Command As Byte()
        Dim Segment As Byte()
        If Content.Length > SegmentLength Then
            ReDim Segment(SegmentLength - 1)
            Array.ConstrainedCopy(Content, 0, Segment, 0, SegmentLength)
            ' Moves the unsent tail to the front of the same array (Array copy handles the
            ' overlap), then shrinks the array to that tail.
            Array.ConstrainedCopy(Content, SegmentLength, Content, 0, Content.Length - SegmentLength)
            ReDim Preserve Content(Content.Length - SegmentLength - 1)
            If Counter = 255 Then Counter = 0 Else Counter += CByte(1)
        Else
            ReDim Segment(Content.Length - 1)
            Array.ConstrainedCopy(Content, 0, Segment, 0, Content.Length)
            Content = New Byte() {}
            If Counter = 255 Then Counter = 128 Else Counter += CByte(129)
        End If
        ' A fresh state object holds the remainder and sizes. DSContentSetCon in Receive hands
        ' these back to the callback to drive the next segment.
        D_IOL_DSContentSetStartCon_1 = New clsDSContentSetStart
        D_IOL_DSContentSetStartCon_1.Counter = Counter
        D_IOL_DSContentSetStartCon_1.Content = Content
        D_IOL_DSContentSetStartCon_1.SegmentLength = SegmentLength
        D_IOL_DSContentSetStartCon_1.MaxBufferLength = MaxBufferLength
        D_IOL_DSContentSetStartCon_1.SetCon = d
        D_IOL_DSContentSetStartCon_1.SetStartCon = di
        Dim err As IOLDT_CI.CI.eError
        ' Header length is 8 + segment size, split little-endian over bytes 0–1. A 400-byte
        ' segment gives 408 = 0x98, 0x01. Bytes 6–7 repeat the segment size.
        Command = (New Byte() {(8 + Segment.Length) Mod 256, (8 + Segment.Length) \ 256, 2, &H17, Port})
        ReDim Preserve Command(7 + Segment.Length)
        Command(5) = Counter
        Command(6) = CByte(Segment.Length Mod 256)
        Command(7) = CByte(Segment.Length \ 256)
        Array.ConstrainedCopy(Segment, 0, Command, 8, Segment.Length)
        Me.lastCommand = Command
        Me.lastPort = Port
        retryCounter = 0
        ' InStr = 1 means CommRef starts with "COM". Only there are intermediate segments sent
        ' without arming the timer; the last segment is always timed.
        If Not (InStr(CommRef, "COM") = 1 And Counter < 128) Then ' not if COM and applicationcontentsetmode
            timerTimeout.Enabled = True
        End If
        err = LLI.LLI_SendReq(CommRef, Command)
        If err = IOLDT_CI.CI.eError.ok Then
            ' After an intermediate segment is sent, the callback is called at once with ok so the
            ' next segment can go out without waiting for a confirmation.
            If Counter < 128 Then
                If Not IsNothing(D_IOL_DSContentSetStartCon_1.SetStartCon) Then
                    D_IOL_DSContentSetStartCon_1.SetStartCon(Port, D_IOL_DSContentSetStartCon_1.Counter, D_IOL_DSContentSetStartCon_1.Content, D_IOL_DSContentSetStartCon_1.SegmentLength, D_IOL_DSContentSetStartCon_1.MaxBufferLength, D_IOL_DSContentSetStartCon_1.SetCon, IOLDT_CI.CI.eError.ok)
                    QueueHandler.Execute() ' next request can execute
                End If
            End If
        End If
        Return err
    End Function

    ''' <summary>
    ''' Master-wide request sent on port 0 in the telegram, but recorded as port 255 for timeout
    ''' reporting.
    ''' </summary>
    Public Function IOL_GetMasterInfoReq(d As IOLDT_CI.CI.IOL_GetMasterInfoCon) As IOLDT_CI.CI.eError
        d_IOL_GetMasterInfoCon = d
        Return PrepareRetry(New Byte() {5, 0, 2, 103, 0}, 255, cRetries)
    End Function

    Public Function IOL_GetModeReq(Port As UInteger, d As IOLDT_CI.CI.IOL_GetModeCon) As IOLDT_CI.CI.eError
        d_IOL_GetModeCon = d
        Return PrepareRetry(New Byte() {5, 0, 2, 14, Port}, Port, cRetries)
    End Function

    ''' <summary>
    ''' Byte 2 asks for telegram type 2 or 3 depending on ProtocolRevision. Receive checks the same
    ''' byte to decide whether a unique ID follows.
    ''' </summary>
    Public Function IOL_GetPortConfigReq(Port As UInteger, d As IOLDT_CI.CI.IOL_GetPortConfigCon) As IOLDT_CI.CI.eError
        Dim revision As Byte
        Select Case ProtocolRevision
            Case "V1", "V2"
                revision = 2
            Case "V3"
                revision = 3
            Case Else
                revision = 2 'default for in_between statii
        End Select
        d_IOL_GetPortConfigCon = d
        Return PrepareRetry(New Byte() {5, 0, revision, 16, Port}, Port, cRetries)
    End Function

    ''' <summary>
    ''' SETPORTCONFIG: the same 37-byte layout as the GETPORTCONFIG answer, byte 5 (the answer's
    ''' result) 0: [6] mode details, [7] mode, [8] revision, [9] data storage, [13] inspection level,
    ''' [14..15] vendor ID, [16..18] device ID, [19..34] serial number, [35] input, [36] output length.
    ''' </summary>
    Public Function IOL_SetPortConfigReq(Port As UInteger, ByRef PC As IOLDT_CI.CI.clsPortConfig, d As IOLDT_CI.CI.IOL_SetPortConfigCon) As IOLDT_CI.CI.eError
        ' Builds a 37-byte telegram. Unset bytes, including 5 and 10–12, stay 0.
        d_IOL_SetPortConfigCon = d
        Dim Command(36) As Byte
        Command(0) = 37 : Command(2) = IOLDT_CI.CI.eTelType.e2 : Command(3) = IOLDT_CI.CI.eCommCommand.SETPORTCONFIG : Command(4) = CByte(Port)
        Command(6) = PC.ModeDetails
        Command(7) = CByte(PC.ConfiguredMode)
        Command(8) = CByte(PC.ConfiguredRevisionId)
        Command(9) = CByte(PC.DSConfigure)
        Command(13) = CByte(PC.InspectionLevel)
        ' IDs are written big-endian. VendorID 0x1234 gives 0x12, 0x34; DeviceID 0x123456 gives
        ' 0x12, 0x34, 0x56.
        Command(14) = CByte((PC.VendorID \ 256) And &HFF) : Command(15) = CByte(PC.VendorID And &HFF)
        Command(16) = CByte((PC.DeviceID \ 65536) And &HFF) : Command(17) = CByte((PC.DeviceID \ 256) And &HFF)
        Command(18) = CByte(PC.DeviceID And &HFF)
        ' A Nothing serial number is sent as empty. UTF-8 bytes beyond 16 are cut off, and shorter
        ' serials leave the rest zero.
        Dim snr() As Byte = System.Text.Encoding.UTF8.GetBytes(If(PC.SerialNumber, ""))
        Array.ConstrainedCopy(snr, 0, Command, 19, Math.Min(snr.Length, 16))
        Command(35) = CByte(PC.InputLength)
        Command(36) = CByte(PC.OutputLength)
        Return PrepareRetry(Command, Port, cRetries)
    End Function

    ''' <summary>
    ''' SETCOMMAND: [5] cycle time code, [6] command (as in JalvoLix's set-mode telegram).
    ''' </summary>
    Public Function IOL_SetCommandReq(Port As UInteger, Command As IOLDT_CI.CI.eCommand, CycleTime As UInteger, d As IOLDT_CI.CI.IOL_SetCommandCon) As IOLDT_CI.CI.eError
        d_IOL_SetCommandCon = d
        ' The cycle time is sent as a one-byte code produced by clsPortMode.GetCycleTimeCode.
        Dim Code As Byte = (New IOLDT_CI.CI.clsPortMode).GetCycleTimeCode(CInt(CycleTime))
        Return PrepareRetry(New Byte() {7, 0, IOLDT_CI.CI.eTelType.e2, IOLDT_CI.CI.eCommCommand.SETCOMMAND, CByte(Port), Code, CByte(Command)}, Port, cRetries)
    End Function

    ''' <summary>
    ''' DSCOMMAND: [5] 1 upload, 2 download, 3 clear.
    ''' </summary>
    Public Function IOL_DSCommandReq(Port As UInteger, DSCommand As IOLDT_CI.CI.eDSCommand, d As IOLDT_CI.CI.IOL_DSCommandCon) As IOLDT_CI.CI.eError
        D_IOL_DSCommandCon = d
        Return PrepareRetry(New Byte() {6, 0, IOLDT_CI.CI.eTelType.e2, IOLDT_CI.CI.eCommCommand.DSCOMMAND, CByte(Port), CByte(DSCommand)}, Port, cRetries)
    End Function

    ''' <summary>
    ''' Port 255 asks for every port; Receive then parses the block layout.
    ''' </summary>
    Public Function IOL_ReadProcessDataInputsReq(Port As UInteger, d As IOLDT_CI.CI.IOL_ReadProcessDataInputsCon) As IOLDT_CI.CI.eError
        D_IOL_ReadProcessDataInputsCon = d
        Return PrepareRetry(New Byte() {5, 0, 2, 10, Port}, Port, cRetries)
    End Function

    Public Function IOL_ReadProcessDataOutputsReq(Port As UInteger, d As IOLDT_CI.CI.IOL_ReadProcessDataOutputsCon) As IOLDT_CI.CI.eError
        D_IOL_ReadProcessDataOutputsCon = d
        Return PrepareRetry(New Byte() {5, 0, 2, 13, Port}, Port, cRetries)
    End Function

    ''' <summary>
    ''' The answer does not carry index and subindex, so they are saved in d_RWC_1 for Receive.
    ''' Index goes little-endian into bytes 5–6: 0x0110 becomes 0x10, 0x01.
    ''' </summary>
    Public Function IOL_ReadReq(Port As UInteger, Index As Integer, subindex As Integer, d As IOLDT_CI.CI.IOL_ReadCon) As IOLDT_CI.CI.eError
        d_IOL_ReadCon = d
        d_RWC_1 = New clsReadWrite
        d_RWC_1.Index = Index
        d_RWC_1.Subindex = subindex
        Dim Command As Byte() = (New Byte() {8, 0, 2, 2, Port})
        ReDim Preserve Command(7)
        Command(5) = CByte(Index Mod 256)
        Command(6) = CByte(Index \ 256)
        Command(7) = CByte(subindex)
        Return PrepareRetry(Command, Port, cRetries)
    End Function

    Public Function IOL_WriteProcessDataOutputsReq(Port As UInteger, ByRef ProcessData As Byte(), d As IOLDT_CI.CI.IOL_WriteProcessDataOutputsCon) As IOLDT_CI.CI.eError
        d_IOL_WriteProcessDataCon = d
        ' Total length is 5 header bytes plus the data, written to byte 0 only; byte 1 stays 0.
        Dim Command As Byte() = (New Byte() {5 + ProcessData.Length, 0, 2, 11, Port})
        ReDim Preserve Command(4 + ProcessData.Length)
        Array.ConstrainedCopy(ProcessData, 0, Command, 5, ProcessData.Length)
        Return PrepareRetry(Command, Port, cRetries)
    End Function

    ''' <summary>
    ''' Builds a write telegram: length 9 + n little-endian, index little-endian in 5–6, subindex in
    ''' 7, data length in 8, data from 9. For data of Nothing it returns -1 cast to eError without
    ''' sending, arming the timer or storing the callback.
    ''' </summary>
    Public Function IOL_WriteReq(Port As UInteger, Index As Integer, subindex As Integer, ByRef data() As Byte, d As IOLDT_CI.CI.IOL_WriteCon) As IOLDT_CI.CI.eError
        ' in case of unsupported master config method (RS232)
        If Not IsNothing(data) Then
            D_IOL_WriteCon = d
            d_RWC_1 = New clsReadWrite
            d_RWC_1.Index = Index
            d_RWC_1.Subindex = subindex
            Dim Command As Byte() = (New Byte() {(data.Length + 9) Mod 256, (data.Length + 9) \ 256, 2, 3, Port})
            ReDim Preserve Command(8 + data.Length)
            Command(5) = CByte(Index Mod 256)
            Command(6) = CByte(Index \ 256)
            Command(7) = CByte(subindex)
            Command(8) = CByte(data.Length)
            Array.ConstrainedCopy(data, 0, Command, 9, data.Length)
            Return PrepareRetry(Command, Port, cRetries)
        Else
            Return CType(-1, IOLDT_CI.CI.eError)
        End If
    End Function

    ''' <summary>
    ''' Only stores the event callback used by Receive. No Return runs, so the result is the enum's
    ''' default value.
    ''' </summary>
    Public Function IOL_EventRegister(d As IOLDT_CI.CI.IOL_EventIndication) As IOLDT_CI.CI.eError
        D_IOL_EventIndication = d
    End Function

    ''' <summary>
    ''' Accumulates the content of a data storage read across segment answers. Also holds the
    ''' indication that each answer is passed to.
    ''' </summary>
    Private Class clsDSContentGet
        Public Content As Byte()
        Public GetIndication As IOL_DSContentGetIndication
        Sub New()
            Content = New Byte() {}
            GetIndication = Nothing
        End Sub
    End Class
    ''' <summary>
    ''' Carries data storage write state from one segment to the next: counter, remaining content,
    ''' sizes and both callbacks.
    ''' </summary>
    Private Class clsDSContentSetStart
        Public Counter As Byte
        Public SegmentLength As Integer
        Public MaxBufferLength As Integer
        Public Content As Byte()
        Public SetCon As IOLDT_CI.CI.IOL_DSContentSetCon
        Public SetStartCon As IOL_DSContentSetStartCon
        Sub New()
            ' 0xFF is the counter value that IOL_DSContentSetDataReq treats as "no segment sent
            ' yet".
            Counter = &HFF
            SegmentLength = 0
            MaxBufferLength = 0
            Content = Nothing
            SetCon = Nothing
            SetStartCon = Nothing
        End Sub
    End Class
    ''' <summary>
    ''' Index and subindex of the pending read or write, reported back because the master's answers
    ''' omit them.
    ''' </summary>
    Private Class clsReadWrite
        Public Index As Integer
        Public Subindex As Integer
        Sub New()
            Index = 0
            Subindex = 0
        End Sub
    End Class

#End Region

#Region "callbackptr"
#Region "Port"
    ' IOL-Con
    Public Delegate Sub D_Timeout()
    ''' <summary>
    ''' Called for each data storage read segment with the content gathered so far. The final
    ''' confirmation delegate is passed along for it to use.
    ''' </summary>
    Public Delegate Sub IOL_DSContentGetIndication(Port As UInteger, Counter As Byte, Data As Byte(), d As IOLDT_CI.CI.IOL_DSContentGetCon, ByRef err As IOLDT_CI.CI.eError)
    ''' <summary>
    ''' Parameters match IOL_DSContentSetDataReq's (without its indication), so a handler can send
    ''' the next segment with the values it receives.
    ''' </summary>
    Public Delegate Sub IOL_DSContentSetStartCon(Port As UInteger, Counter As Byte, Content As Byte(), SegmentLength As Integer, MaxBufferLength As Integer, d As IOLDT_CI.CI.IOL_DSContentSetCon, ByRef err As IOLDT_CI.CI.eError)
    Public Delegate Sub IOL_IdleCon(ByRef err As IOLDT_CI.CI.eError)

    ''' <summary>
    ''' One stored callback per confirmation type. Each is overwritten by the matching request, so
    ''' only the most recent caller of each kind is informed.
    ''' </summary>
    Private D_IOL_ConnectCon As IOLDT_CI.CI.IOL_ConnectCon
    Private D_IOL_MCSIndication As IOLDT_CI.CI.IOL_MasterInfoIndication
    Private D_IOL_DisConnectCon As IOLDT_CI.CI.IOL_DisconnectCon
    Private D_IOL_IdleCon As IOL_IdleCon
    Private D_IOL_DSCommandCon As IOLDT_CI.CI.IOL_DSCommandCon
    Private D_IOL_DSContentGetIndication As IOLDT_CI.CI.IOL_DSContentGetCon
    ''' <summary>
    ''' Replaced by IOL_DSContentGetReq at the start of each read; it starts empty so Receive can
    ''' append to it.
    ''' </summary>
    Private D_IOL_DSContentGetIndication_1 As New clsDSContentGet

    ''' <summary>
    ''' Updated by IOL_DSContentSetStartReq and replaced by every IOL_DSContentSetDataReq.
    ''' </summary>
    Private D_IOL_DSContentSetStartCon_1 As New clsDSContentSetStart

    Private d_IOL_GetMasterInfoCon As IOLDT_CI.CI.IOL_GetMasterInfoCon
    Private d_IOL_GetModeCon As IOLDT_CI.CI.IOL_GetModeCon
    Private d_IOL_GetPortConfigCon As IOLDT_CI.CI.IOL_GetPortConfigCon
    Private D_IOL_ReadProcessDataInputsCon As IOLDT_CI.CI.IOL_ReadProcessDataInputsCon
    Private D_IOL_ReadProcessDataOutputsCon As IOLDT_CI.CI.IOL_ReadProcessDataOutputsCon
    Private d_IOL_ReadCon As IOLDT_CI.CI.IOL_ReadCon
    ''' <summary>
    ''' Replaced by IOL_ReadReq and IOL_WriteReq, and read by the read/write answers in Receive.
    ''' </summary>
    Private d_RWC_1 As New clsReadWrite
    Private d_IOL_SetCommandCon As IOLDT_CI.CI.IOL_SetCommandCon
    Private d_IOL_SetPortConfigCon As IOLDT_CI.CI.IOL_SetPortConfigCon
    Private d_IOL_WriteProcessDataCon As IOLDT_CI.CI.IOL_WriteProcessDataOutputsCon
    Private D_IOL_WriteCon As IOLDT_CI.CI.IOL_WriteCon
    Private D_IOL_EventIndication As IOLDT_CI.CI.IOL_EventIndication
#End Region
#End Region

End Class
