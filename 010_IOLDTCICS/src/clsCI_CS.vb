' Bridges an IO-Link style communication interface to a TCI communication server. A background
' worker, started by the constructor, loops forever and serves three queues in priority order:
' process-data reads, identity polls of index 0, and caller parameter reads and writes. While
' isConnected is True, the worker also queues new process-data reads and identity polls on its own
' timers. CI_MasterPorts must be set before connecting, because it sizes the per-port DPP1 and PD
' caches that the worker and the request methods index by port number. IOL_ConnectReq sets
' isConnected and IOL_DisconnectReq clears it; when the worker sees it False, it empties all
' queues and re-initializes on the next connect. Queued requests are answered through their
' delegates on the worker thread, while mode and process-data requests answer at once from the
' cached state.
Imports IOLDT_C.modCommon
Imports System.Threading
Imports System.Windows.Forms

Public Class clsCI_CS
    Implements IOLDT_CI.CI

#Region "Attribute"
    ''' <summary>
    ''' Written by connect and disconnect on the caller's thread and read by the worker on every
    ''' pass; it switches timer-driven polling on and off.
    ''' </summary>
    Private isConnected As Boolean = False
    ''' <summary>
    ''' Server wrapper used for going online and offline, connecting, and raw index reads; it is
    ''' also handed to iTCICOMM for parameter access.
    ''' </summary>
    Private iTCI As New ClsCSTCI

    ''' <summary>
    ''' Built in the constructor for the bus category; it carries out every parameter read and write
    ''' the worker issues.
    ''' </summary>
    Private iTCICOMM As clsCS_Comm
    Private iDeviceId As String
    Private iVendorId As String
    Private iNameOfStation As String
    ''' <summary>
    ''' Indexed by port number, from 0 to Length - 1. Each entry supplies the Slot, SubSlot,
    ''' configured input and output lengths and PortMode that the worker uses for that port.
    ''' </summary>
    Private iCIMasterPort() As IOLDT_CI.CI.clsCIMasterPort
    ''' <summary>
    ''' Stored by IOL_ConnectReq and passed as the first argument of every server call.
    ''' </summary>
    Private iDeviceCommReference As String
    ''' <summary>
    ''' Stored by IOL_ConnectReq. The worker invokes it with CommLoss when an identity read returns
    ''' &amp;HFFF0.
    ''' </summary>
    Private D_IOL_DisconnectCon As IOLDT_CI.CI.IOL_DisconnectCon = Nothing
    ''' <summary>
    ''' Chooses between reading process data per port (Parallel) and once per slot, and picks the
    ''' identifier passed to GoOnline.
    ''' </summary>
    Private iBuscategory As IOLDT_CI.CI.eBuscategory
    ''' <summary>
    ''' Queue1 holds process-data reads, Queue2 identity polls and Queue3 caller reads and writes.
    ''' Texecute serves them in that priority. Callers fill Queue3 from their own threads, so it is
    ''' synchronized.
    ''' </summary>
    Private Queue1 As New Queue
    Private Queue2 As New Queue
    Private Queue3 As Queue = Queue.Synchronized(New Queue)
    ''' <summary>
    ''' Set by IOL_EventRegister and may be Nothing. The worker checks it before raising the locally
    ''' generated device-lost events (number 16).
    ''' </summary>
    Private D_IOL_EventIndication As IOLDT_CI.CI.IOL_EventIndication
    ''' <summary>
    ''' One entry per master port, recreated whenever CI_MasterPorts is assigned.
    ''' </summary>
    Private PD() As clsProcessData
    Private DPP1() As clsDPP1

#Region " ProcessData"
    ''' <summary>
    ''' Caches the last raw index 200 (&amp;HC8) answer for one port together with its input and
    ''' output slices. A valid byte of 0 means valid, and the request methods turn it into PDvalid =
    ''' True.
    ''' </summary>
    Private Class clsProcessData

        ''' <summary>
        ''' Parse never reads its argument, so the layout is chosen only from the length of data.
        ''' </summary>
        Enum ePDIndexStructure
            none
            Cube67PB
            Cube67PN
        End Enum

        Public data() As Byte = Nothing
        Public PDIn() As Byte
        Public PDInValid As Byte = 0
        Public PDOut() As Byte
        Public PDOutValid As Byte = 0
        Public ConfigErrorIn As Boolean = False
        Public ConfigErrorOut As Boolean = False

        ''' <summary>
        ''' Byte 0 is the input length n. The layout is chosen by total length. With exactly n+1
        ''' bytes there are inputs only. If the length equals n+1+byte(n+1)+1, byte n+1 is an output
        ''' length m followed by m output bytes. Otherwise byte n+1 is the input valid byte, byte
        ''' n+2 is m, outputs start at n+3 and the output valid byte sits at n+m+3. Example
        ''' {2,a,b,0,1,c,0}: 7 is not 2+1+0+1, so PDIn = {a,b}, PDInValid = 0, PDOut = {c} and
        ''' PDOutValid = data(6) = 0.
        ''' </summary>
        Public Sub Parse(ByVal PDIndexStructure As ePDIndexStructure)
            If Not IsNothing(data) Then
                Dim lInLen As Integer = data(0)
                Dim lOutLen As Integer
                If data.Length = lInLen + 1 Then
                    ReDim PDIn(lInLen - 1)
                    Array.ConstrainedCopy(data, 1, PDIn, 0, lInLen)
                    PDInValid = 0
                    PDOut = Nothing
                    PDOutValid = 0
                ElseIf data.Length = lInLen + 1 + data(lInLen + 1) + 1 Then
                    ReDim PDIn(lInLen - 1)
                    Array.ConstrainedCopy(data, 1, PDIn, 0, lInLen)
                    PDInValid = 0
                    lOutLen = data(lInLen + 1)
                    ReDim PDOut(lOutLen - 1)
                    Array.ConstrainedCopy(data, lInLen + 2, PDOut, 0, lOutLen)
                    PDOutValid = 0
                ElseIf data.Length >= lInLen + 2 Then
                    ReDim PDIn(lInLen - 1)
                    Array.ConstrainedCopy(data, 1, PDIn, 0, lInLen)
                    PDInValid = data(lInLen + 1)
                    If data.Length >= lInLen + 3 Then
                        lOutLen = data(lInLen + 2)
                        ' When the declared outputs do not fit, PDOut and PDOutValid keep their
                        ' values from the previous parse.
                        If data.Length >= lInLen + 2 + lOutLen + 2 Then
                            ReDim PDOut(lOutLen - 1)
                            Array.ConstrainedCopy(data, lInLen + 3, PDOut, 0, lOutLen)
                            PDOutValid = data(lInLen + 2 + lOutLen + 1)
                        End If
                    Else
                        PDOut = Nothing
                        PDOutValid = 0
                    End If
                End If
            Else
                PDIn = Nothing
                PDOut = Nothing
                PDInValid = 0
                PDOutValid = 0
            End If
        End Sub

        ''' <summary>
        ''' With data set to Nothing, Parse takes its empty branch and clears both slices and both
        ''' valid bytes.
        ''' </summary>
        Public Sub Clear()
            data = Nothing
            Parse(ePDIndexStructure.none)
        End Sub
    End Class
#End Region

#Region " DPP1"
    ''' <summary>
    ''' Holds one port's identity answer from index 0: the raw bytes, the decoded IDs and lengths,
    ''' and the IDs from the previous poll (Last*) for change detection. DeviceLost marks that an
    ''' Appears event was raised and its Disappears is still pending.
    ''' </summary>
    Private Class clsDPP1
        Public isOnline As Boolean = False
        Public DeviceLost As Boolean = False
        Public LastDeviceID As Integer = 0
        Public LastVendorID As Integer = 0
        Public data() As Byte = Nothing
        Public DeviceID As Integer = 0
        Public VendorID As Integer = 0
        Public RevisionID As Byte = 0
        Public PDInLen As Integer = 0
        Public PDOutLen As Integer = 0
        ''' <summary>
        ''' Sets isOnline even when no data arrived, so IOL_GetModeReq stops waiting after the first
        ''' poll. Only a 16-byte answer is decoded, as big-endian fields: bytes 7 and 8 give
        ''' VendorID, for example 1 and 2 give 2 + 1*256 = 258, and bytes 9 to 11 give DeviceID. Any
        ''' other length zeroes every decoded field.
        ''' </summary>
        Public Sub ParseData()
            isOnline = True
            If Not IsNothing(data) AndAlso data.Length = 16 Then
                VendorID = data(8) + data(7) * 256
                DeviceID = data(11) + data(10) * 256 + data(9) * 256 * 256
                RevisionID = data(4)
                PDInLen = data(5)
                PDOutLen = data(6)
            Else
                DeviceID = 0
                VendorID = 0
                RevisionID = 0
                PDInLen = 0
                PDOutLen = 0
            End If
        End Sub
        ''' <summary>
        ''' Also resets isOnline, which makes IOL_GetModeReq wait again for a fresh poll of this
        ''' port.
        ''' </summary>
        Public Sub Clear()
            isOnline = False
            DeviceLost = False
            LastDeviceID = 0
            LastVendorID = 0
            data = Nothing
            DeviceID = 0
            VendorID = 0
            RevisionID = 0
            PDInLen = 0
            PDOutLen = 0
        End Sub
    End Class
#End Region

#Region " QueueElement"
    ''' <summary>
    ''' One unit of work for the worker. The values in use are &amp;HA (process-data read, Queue1),
    ''' &amp;H2 (parameter read, Queue2 and Queue3) and &amp;H3 (write, Queue3). CallBack holds the
    ''' IOL_ReadCon or IOL_WriteCon to answer with.
    ''' </summary>
    Private Class clsQueueElement
        Public CommCommand As IOLDT_CI.CI.eCommCommand = &H9B

        Public Port As Integer
        Public Index As Integer
        Public Subindex As Integer
        Public data() As Byte
        Public CallBack As Object
    End Class

#End Region

#End Region

#Region "Comm Cycle Thread"

    ''' <summary>
    ''' Each pass handles at most one element, taking Queue1 before Queue2 before Queue3, and sleeps
    ''' 1 ms when all three are empty. After that, if connected, it checks the two timers that feed
    ''' Queue1 and Queue2. A backlog of more than four elements lengthens the matching timer
    ''' interval, and nothing ever shortens it again. All callbacks and events are invoked from this
    ''' thread.
    ''' </summary>
    Private Sub Texecute()
        Dim lWait1 As Boolean = True
        Dim lMS As Long = GetNowMS()
        Dim lTickCI As Long = lMS
        Dim lTickPD As Long = lMS
        ' Interval in ms between identity polls. Each tick polls a single port, so with four ports
        ' each port is polled every 4 × lWaitPD ms.
        Dim lWaitPD As Integer = 1000
        Dim lWaitPDMax As Integer = 2000
        ' Interval in ms between rounds of process-data reads. lWaitCIMin is its upper limit,
        ' despite the name.
        Dim lWaitCIMax As Integer = 3000
        Dim lWaitCIMin As Integer = 4000
        ' Round-robin index of the next port to poll for identity.
        Dim lPort As Integer = 0
        Dim lResult As Integer
        Do
            If Queue1.Count > 0 Then
                ' A Queue1 backlog adds 100 ms to the process-data interval, up to 4000 ms.
                If Queue1.Count > 4 Then
                    lWaitCIMax += 100
                    If lWaitCIMax > lWaitCIMin Then lWaitCIMax = lWaitCIMin
                End If
                Dim processDataRead As clsQueueElement = Queue1.Dequeue
                Select Case processDataRead.CommCommand
                    ' Only &HA is ever placed in Queue1, by the scheduler further down.
                    Case &HA
                        lResult = 0
                        If iBuscategory = IOLDT_CI.CI.eBuscategory.Parallel Then
                            ' lResult 0 means success, 1 no device and -1 a server error, as the
                            ' log texts below show. The data is parsed regardless of the result.
                            PD(processDataRead.Port).data = iTCI.TCI_ReadReq(iDeviceCommReference, iCIMasterPort(processDataRead.Port).Slot, iCIMasterPort(processDataRead.Port).SubSlot, &HC8, lResult)
                            PD(processDataRead.Port).Parse(clsProcessData.ePDIndexStructure.Cube67PN)
                            Select Case lResult
                                Case 0
                                    DPrint("ReadProcessData Port " & CStr(processDataRead.Port), PD(processDataRead.Port).data)
                                Case 1
                                    WriteLog("Read Process Data: Port " & processDataRead.Port.ToString & " failed : no device ", IOLDT_C.modCommon.eWriteLog.TraceError)
                                    DPrint("ReadProcessData Port " & CStr(processDataRead.Port) & " failed : no device ")
                                Case -1
                                    WriteLog("Read Process Data: Port " & processDataRead.Port.ToString & " failed : CS error", IOLDT_C.modCommon.eWriteLog.TraceError)
                                    DPrint("ReadProcessData Port " & CStr(processDataRead.Port) & " failed : CS error")
                            End Select
                        Else
                            ' One read per slot returns the combined process data of all ports on
                            ' that slot, which the code below splits among them.
                            Dim lRes() As Byte = iTCI.TCI_ReadReq(iDeviceCommReference, iCIMasterPort(processDataRead.Port).Slot, iCIMasterPort(processDataRead.Port).SubSlot, &HC8, lResult)
                            Select Case lResult
                                Case 0
                                    DPrint("ReadProcessData Slot " & CStr(iCIMasterPort(processDataRead.Port).Slot), lRes)
                                Case 1
                                    WriteLog("Read Process Data: Slot " & iCIMasterPort(processDataRead.Port).Slot & " failed : no device ", IOLDT_C.modCommon.eWriteLog.TraceError)
                                    DPrint("ReadProcessData Slot " & CStr(iCIMasterPort(processDataRead.Port).Slot) & " failed : no device ")
                                Case -1
                                    WriteLog("Read Process Data: Slot " & iCIMasterPort(processDataRead.Port).Slot & " failed : CS error", IOLDT_C.modCommon.eWriteLog.TraceError)
                                    DPrint("ReadProcessData Slot " & CStr(iCIMasterPort(processDataRead.Port).Slot) & " failed : CS error")
                            End Select
                            Dim lRes1(-1) As Byte
                            Dim lRes2(-1) As Byte
                            Dim lInLen As Integer
                            Dim lOutLen As Integer
                            ' The block is split into all input bytes (lRes1) and all output bytes
                            ' (lRes2). Byte 0 is the input length n and byte n+1 the output
                            ' length. Either part stays empty when the block is too short for it.
                            If Not IsNothing(lRes) Then
                                lInLen = lRes(0)
                                If lRes.Length > lInLen Then
                                    ReDim lRes1(lInLen - 1)
                                    Array.ConstrainedCopy(lRes, 1, lRes1, 0, lInLen)
                                End If
                                If (lRes.Length > lInLen + 1) Then
                                    lOutLen = lRes(lInLen + 1)
                                    If lRes.Length > lInLen + 1 + lOutLen Then
                                        ReDim lRes2(lOutLen - 1)
                                        Array.ConstrainedCopy(lRes, lInLen + 2, lRes2, 0, lOutLen)
                                    End If
                                End If
                            End If
                            Dim lPortIn As Integer = 0
                            Dim lPortOut As Integer = 0
                            ' Ports on the same slot take consecutive slices sized by their
                            ' configured lengths. For example, ports with 2 and 1 input bytes and
                            ' lRes1 = {a,b,c} receive {a,b} and {c}. The offsets advance for ports
                            ' without a device as well, so later ports keep their positions.
                            For lSlot As Integer = 0 To iCIMasterPort.Length - 1
                                If iCIMasterPort(lSlot).Slot = iCIMasterPort(processDataRead.Port).Slot Then
                                    If DPP1(lSlot).VendorID <> 0 Then
                                        ' The raw block is stored so that the read request
                                        ' methods, which first check PD.data, see data for this
                                        ' port.
                                        PD(lSlot).data = lRes
                                        PD(lSlot).PDInValid = 0
                                        ReDim PD(lSlot).PDIn(iCIMasterPort(lSlot).NbOfInputData - 1)
                                        ' When the configured input length runs past the received
                                        ' inputs, the port gets an empty slice and ConfigErrorIn
                                        ' is set.
                                        If lRes1.Length - lPortIn - iCIMasterPort(lSlot).NbOfInputData >= 0 Then
                                            Array.ConstrainedCopy(lRes1, lPortIn, PD(lSlot).PDIn, 0, iCIMasterPort(lSlot).NbOfInputData)
                                            PD(lSlot).ConfigErrorIn = False
                                        Else
                                            ReDim PD(lSlot).PDIn(-1)
                                            PD(lSlot).ConfigErrorIn = True
                                        End If
                                        PD(lSlot).PDOutValid = 0
                                        ReDim PD(lSlot).PDOut(iCIMasterPort(lSlot).NbOfOutputData - 1)
                                        If lRes2.Length - lPortOut - iCIMasterPort(lSlot).NbOfOutputData >= 0 Then
                                            Array.ConstrainedCopy(lRes2, lPortOut, PD(lSlot).PDOut, 0, iCIMasterPort(lSlot).NbOfOutputData)
                                            PD(lSlot).ConfigErrorOut = False
                                        Else
                                            ReDim PD(lSlot).PDOut(-1)
                                            PD(lSlot).ConfigErrorOut = True
                                        End If
                                    Else
                                        ' A port with no identified device gets empty slices and
                                        ' cleared flags.
                                        ReDim PD(lSlot).PDIn(-1)
                                        ReDim PD(lSlot).PDOut(-1)
                                        PD(lSlot).ConfigErrorIn = False
                                        PD(lSlot).ConfigErrorOut = False
                                        PD(lSlot).PDInValid = 0
                                        PD(lSlot).PDOutValid = 0
                                    End If
                                    lPortIn = lPortIn + iCIMasterPort(lSlot).NbOfInputData
                                    lPortOut = lPortOut + iCIMasterPort(lSlot).NbOfOutputData
                                End If
                            Next
                        End If
                    Case Else
                        Stop
                End Select
            ElseIf Queue2.Count > 0 Then
                ' A Queue2 backlog adds 500 ms to the identity poll interval, up to 2000 ms.
                If Queue2.Count > 4 Then
                    lWaitPD += 500
                    If lWaitPD > lWaitPDMax Then lWaitPD = lWaitPDMax
                End If
                Dim identityPoll As clsQueueElement = Queue2.Dequeue
                Select Case identityPoll.CommCommand
                    Case &H2
                        DPrint("ReadReq DPP1 Port " & CStr(identityPoll.Port))
                        Dim lErrcode As UShort = iTCICOMM.ReadParameter(iTCI, iDeviceCommReference, iCIMasterPort(identityPoll.Port).Slot, iCIMasterPort(identityPoll.Port).SubSlot, identityPoll.Index, identityPoll.Subindex, DPP1(identityPoll.Port).data)
                        Select Case lErrcode
                            ' &HFFF0 is treated as loss of the connection: the worker goes offline
                            ' itself, then reports CommLoss through the disconnect callback, but
                            ' only if one was stored on connect.
                            Case &HFFF0
                                WriteLog("Read DPP1 Port " & identityPoll.Port & " failed", IOLDT_C.modCommon.eWriteLog.TraceError)
                                DPrint("Read DPP1 failed Port " & CStr(identityPoll.Port))
                                If Not IsNothing(D_IOL_DisconnectCon) Then
                                    IOL_DisconnectReq()
                                    D_IOL_DisconnectCon.Invoke(IOLDT_CI.CI.eError.CommLoss)
                                End If
                            Case Else
                                If lErrcode <> 0 Then
                                    ' Any other nonzero code means no device answered. Clearing
                                    ' data makes ParseData zero the IDs.
                                    DPP1(identityPoll.Port).data = Nothing
                                    DPrint("ReadCon DPP1 Port " & CStr(identityPoll.Port) & " no device found")
                                Else
                                    DPrint("ReadCon DPP1 Port " & CStr(identityPoll.Port), DPP1(identityPoll.Port).data)
                                End If

                                DPP1(identityPoll.Port).ParseData()
                                ' When a previously seen device returns nothing, the read is
                                ' repeated once before the result is used for change detection.
                                If IsNothing(DPP1(identityPoll.Port).data) AndAlso (DPP1(identityPoll.Port).LastVendorID > 0 And DPP1(identityPoll.Port).LastDeviceID > 0) Then
                                    lErrcode = iTCICOMM.ReadParameter(iTCI, iDeviceCommReference, iCIMasterPort(identityPoll.Port).Slot, iCIMasterPort(identityPoll.Port).SubSlot, identityPoll.Index, identityPoll.Subindex, DPP1(identityPoll.Port).data)
                                    DPP1(identityPoll.Port).ParseData()
                                    WriteLog("DPP1 Read Error: 0x" + HEX4(lErrcode) + " on: Slot: " + iCIMasterPort(identityPoll.Port).Slot.ToString + " Subslot: " + iCIMasterPort(identityPoll.Port).SubSlot.ToString, IOLDT_C.modCommon.eWriteLog.TraceError)
                                    DPrint("Read Error DPP1 Port " & CStr(identityPoll.Port))
                                End If
                                ' Case 1: a device is present again after a loss was reported. The
                                ' worker waits 1 s, during which no queue is served, and then
                                ' raises Disappears for the Device Lost event.
                                If DPP1(identityPoll.Port).LastVendorID = 0 And DPP1(identityPoll.Port).VendorID > 0 And DPP1(identityPoll.Port).DeviceLost Then
                                    DPrint("Device Lost disappears was detected on Port " & CStr(identityPoll.Port))
                                    Application.DoEvents()
                                    Thread.Sleep(1000)
                                    Application.DoEvents()
                                    DPP1(identityPoll.Port).DeviceLost = False
                                    Dim lEvent As New IOLDT_CI.CI.clsEvent
                                    lEvent.Instance = IOLDT_CI.CI.eEventInstance.IOLMaster
                                    lEvent.Type = IOLDT_CI.CI.eEventType.IOLInformation
                                    lEvent.Mode = IOLDT_CI.CI.eEventMode.Disappears
                                    lEvent.LocalGenerated = True
                                    lEvent.Number = 16
                                    lEvent.EventCode = 16
                                    lEvent.PDValid = True
                                    lEvent.Port = identityPoll.Port
                                    lEvent.appeared = Now()
                                    If IsNothing(D_IOL_EventIndication) = False Then
                                        D_IOL_EventIndication.Invoke(identityPoll.Port, lEvent)
                                    End If
                                ElseIf DPP1(identityPoll.Port).LastVendorID > 0 And DPP1(identityPoll.Port).VendorID = 0 Then
                                    DPrint("Device Lost appears was detected on Port " & CStr(identityPoll.Port))
                                    DPP1(identityPoll.Port).DeviceLost = True
                                    Dim lEvent As New IOLDT_CI.CI.clsEvent
                                    lEvent.Instance = IOLDT_CI.CI.eEventInstance.IOLMaster
                                    lEvent.Type = IOLDT_CI.CI.eEventType.IOLInformation
                                    lEvent.Mode = IOLDT_CI.CI.eEventMode.Appears
                                    lEvent.LocalGenerated = True
                                    lEvent.Number = 16
                                    lEvent.EventCode = 16
                                    lEvent.PDValid = True
                                    lEvent.Port = identityPoll.Port
                                    lEvent.appeared = Now()
                                    If IsNothing(D_IOL_EventIndication) = False Then
                                        D_IOL_EventIndication.Invoke(identityPoll.Port, lEvent)
                                    End If
                                ElseIf DPP1(identityPoll.Port).LastVendorID > 0 And DPP1(identityPoll.Port).VendorID > 0 And (Not (DPP1(identityPoll.Port).LastVendorID = DPP1(identityPoll.Port).VendorID) Or (Not (DPP1(identityPoll.Port).LastDeviceID = DPP1(identityPoll.Port).DeviceID))) Then
                                    DPP1(identityPoll.Port).data = Nothing
                                    DPP1(identityPoll.Port).ParseData()
                                    DPrint("Device changed. Device lost was sent because change before device lost was detected" & CStr(identityPoll.Port))
                                    Application.DoEvents()
                                    Thread.Sleep(1000)
                                    Application.DoEvents()
                                    DPP1(identityPoll.Port).DeviceLost = True
                                    Dim lEvent As New IOLDT_CI.CI.clsEvent
                                    lEvent.Instance = IOLDT_CI.CI.eEventInstance.IOLMaster
                                    lEvent.Type = IOLDT_CI.CI.eEventType.IOLInformation
                                    lEvent.Mode = IOLDT_CI.CI.eEventMode.Appears
                                    lEvent.LocalGenerated = True
                                    lEvent.Number = 16
                                    lEvent.EventCode = 16
                                    lEvent.PDValid = True
                                    lEvent.Port = identityPoll.Port
                                    lEvent.appeared = Now()
                                    If IsNothing(D_IOL_EventIndication) = False Then
                                        D_IOL_EventIndication.Invoke(identityPoll.Port, lEvent)
                                    End If
                                End If
                                ' The IDs are stored after every non-fatal poll, so each
                                ' comparison is against the immediately preceding poll.
                                DPP1(identityPoll.Port).LastVendorID = DPP1(identityPoll.Port).VendorID
                                DPP1(identityPoll.Port).LastDeviceID = DPP1(identityPoll.Port).DeviceID
                        End Select
                    Case Else
                        Stop
                End Select
            Else
                ' Caller requests are served only when both polling queues are empty.
                If Queue3.Count > 0 Then
                    ' MsgBox is modal on this worker thread, so all polling stops until it is
                    ' closed. Afterwards lWaitPD is 4000 ms and lWaitCIMax is five times its value
                    ' (3000 becomes 15000 ms), both above their caps. While lWaitPD stays above its
                    ' cap the backlog is not reported again; only a later backlog in Queue2 or
                    ' Queue1 brings them back to their caps.
                    If Queue3.Count > 200 AndAlso lWaitPD <= lWaitPDMax Then
                        MsgBox("System Overflow in TCI Communication Server", MsgBoxStyle.Critical, "")
                        lWaitPD = 2 * lWaitPDMax
                        lWaitCIMax = 5 * lWaitCIMax
                    End If
                    Dim callerRequest As clsQueueElement = Queue3.Dequeue
                    Select Case callerRequest.CommCommand
                        Case &H2
                            DPrint("ReadReq Port " & CStr(callerRequest.Port) & " | " & CStr(callerRequest.Index) & " | " & CStr(callerRequest.Subindex))
                            ' The read starts with an empty buffer. The callback always receives
                            ' eError.none, and failures show up only in the error code.
                            Dim data(-1) As Byte
                            Dim lErrcode As UShort = iTCICOMM.ReadParameter(iTCI, iDeviceCommReference, iCIMasterPort(callerRequest.Port).Slot, iCIMasterPort(callerRequest.Port).SubSlot, callerRequest.Index, callerRequest.Subindex, data)
                            Select Case lErrcode
                                Case 0
                                    DPrint("ReadCon", data)
                                Case Else
                                    Dim lstr As String = "Parameter Read Error: 0x" + HEX4(lErrcode) + " on: Slot: " + iCIMasterPort(callerRequest.Port).Slot.ToString + " Subslot: " + iCIMasterPort(callerRequest.Port).SubSlot.ToString + " Index: " + callerRequest.Index.ToString + " Subindex: " + callerRequest.Subindex.ToString
                                    WriteLog(lstr, IOLDT_C.modCommon.eWriteLog.TraceError)
                                    DPrint(lstr)
                            End Select
                            ' The callback runs on the worker thread, and CallBack must hold an
                            ' IOL_ReadCon, as IOL_ReadReq stores.
                            CType(callerRequest.CallBack, IOLDT_CI.CI.IOL_ReadCon).Invoke(callerRequest.Port, callerRequest.Index, callerRequest.Subindex, data, lErrcode, IOLDT_CI.CI.eError.none)
                        Case &H3
                            DPrint("WriteReq Port " & CStr(callerRequest.Port) & " | " & CStr(callerRequest.Index) & " | " & CStr(callerRequest.Subindex))
                            Dim lerror As UShort = iTCICOMM.WriteParameter(iTCI, iDeviceCommReference, iCIMasterPort(callerRequest.Port).Slot, iCIMasterPort(callerRequest.Port).SubSlot, callerRequest.Index, callerRequest.Subindex, callerRequest.data)
                            Select Case lerror
                                Case 0
                                    DPrint("WriteCon Port " & CStr(callerRequest.Port) & " ok")
                                Case Else
                                    Dim lstr As String = "Parameter Write Error: 0x" + HEX4(lerror) + " on: Slot: " + iCIMasterPort(callerRequest.Port).Slot.ToString + " Subslot: " + iCIMasterPort(callerRequest.Port).SubSlot.ToString + " Index: " + callerRequest.Index.ToString + " Subindex: " + callerRequest.Subindex.ToString
                                    WriteLog(lstr, IOLDT_C.modCommon.eWriteLog.TraceError)
                                    DPrint(lstr)
                            End Select
                            ' The callback runs on the worker thread, and CallBack must hold an
                            ' IOL_WriteCon, as IOL_WriteReq stores.
                            CType(callerRequest.CallBack, IOLDT_CI.CI.IOL_WriteCon).Invoke(callerRequest.Port, callerRequest.Index, callerRequest.Subindex, lerror, IOLDT_CI.CI.eError.none)
                        Case Else
                            Stop
                    End Select
                Else
                    Thread.Sleep(1)
                End If
            End If
            If isConnected Then
                lMS = GetNowMS()
                ' On the first connected pass the tick values are set back in time. lMS - lTickCI
                ' becomes lWaitCIMax + 1, so process data is scheduled on this same pass, and lMS
                ' - lTickPD becomes lWaitPD - 100, so the first identity poll follows after about
                ' 100 ms. Both caches are cleared first, so that first process-data round finds no
                ' devices and queues nothing.
                If lWait1 Then
                    lWait1 = False
                    lTickPD = lMS - lWaitPD + 100
                    lTickCI = lMS - lWaitCIMax - 1
                    For i As Integer = 0 To iCIMasterPort.Length - 1
                        DPP1(i).Clear()
                        PD(i).Clear()
                    Next
                End If
                If (lMS - lTickCI > lWaitCIMax) Then
                    lTickCI = lMS
                    ' Queues one read for each port that has an identified device.
                    If iBuscategory = IOLDT_CI.CI.eBuscategory.Parallel Then
                        For i As Integer = 0 To iCIMasterPort.Length - 1
                            If DPP1(i).VendorID <> 0 Then
                                Dim lQueueElementCI As New clsQueueElement
                                lQueueElementCI.CommCommand = &HA
                                lQueueElementCI.Port = i
                                Queue1.Enqueue(lQueueElementCI)
                            End If
                        Next
                    Else
                        ' Queues one read for each run of consecutive ports that share a slot,
                        ' using the first port with a device. The Queue1 handler then fills every
                        ' port of that slot.
                        Dim lSlot As Integer = 0
                        For i As Integer = 0 To iCIMasterPort.Length - 1
                            If DPP1(i).VendorID <> 0 Then
                                If Not lSlot = iCIMasterPort(i).Slot Then
                                    lSlot = iCIMasterPort(i).Slot
                                    Dim lQueueElementCI As New clsQueueElement
                                    lQueueElementCI.CommCommand = &HA
                                    lQueueElementCI.Port = i
                                    Queue1.Enqueue(lQueueElementCI)
                                End If
                            End If
                        Next
                    End If
                End If
                ' Identity polls go only to ports in DEVICECOMREADY mode, but lPort advances
                ' either way, so a skipped port still uses up its time slot.
                If lMS - lTickPD > lWaitPD Then
                    lTickPD = lMS
                    If iCIMasterPort(lPort).PortMode = IOLDT_CI.CI.eConfiguredMode.PortModeDEVICECOMREADY Then
                        Dim lQueueElementPD As New clsQueueElement
                        lQueueElementPD.CommCommand = &H2
                        lQueueElementPD.Port = lPort
                        lQueueElementPD.Index = 0
                        lQueueElementPD.Subindex = 0
                        Queue2.Enqueue(lQueueElementPD)
                    End If
                    lPort += 1
                    If lPort = iCIMasterPort.Length Then lPort = 0
                End If
            Else
                ' Pending requests are dropped without invoking their callbacks, and lWait1 makes
                ' the next connect run the first-pass initialization again.
                lWait1 = True
                lPort = 0
                Queue1.Clear()
                Queue2.Clear()
                Queue3.Clear()
            End If
        Loop

    End Sub

    ''' <summary>
    ''' DateTime ticks are 100 ns units, so dividing by 10000 gives milliseconds.
    ''' </summary>
    Private Function GetNowMS() As Long
        Return Date.UtcNow.Ticks \ 10000
    End Function

    ''' <summary>
    ''' Returns the last five digits of the millisecond count, zero-padded; for example, a count
    ''' ending in 1234567 gives "34567".
    ''' </summary>
    Private Function GetNowMS5() As String
        Dim lStr As String = (Date.UtcNow.Ticks \ 10000).ToString
        lStr = "00000" + lStr
        Return Right(lStr, 5)
    End Function

#End Region

#Region "Public Interfaces"

    ''' <summary>
    ''' Stores the connection settings and starts the worker at once, before any ports are set. The
    ''' worker touches no port data until isConnected becomes True. Because it is a background
    ''' thread, it does not keep the process alive.
    ''' </summary>
    Public Sub New(ByVal pTCI_CS_ProgID As String, ByVal DeviceId As String, ByVal VendorId As String, ByVal NameOfStation As String, ByVal Buscategory As IOLDT_CI.CI.eBuscategory)
        MyBase.New()
        TCI_CS_ProgID = pTCI_CS_ProgID
        iDeviceId = DeviceId
        iVendorId = VendorId
        iNameOfStation = NameOfStation
        iBuscategory = Buscategory
        iTCICOMM = New clsCS_Comm(iBuscategory)
        Try
            Dim lThreadExec As New Thread(AddressOf Texecute) With {.IsBackground = True}
            lThreadExec.Start()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Maps the bus category to the fixed identifier that GoOnline expects. Any other category
    ''' yields an empty string.
    ''' </summary>
    Private Function GetBusID(ByVal Buscategory As IOLDT_CI.CI.eBuscategory) As String
        Select Case Buscategory
            Case IOLDT_CI.CI.eBuscategory.Serial
                Return "036D1499-387B-11D4-86E1-00E0987270B9"
            Case IOLDT_CI.CI.eBuscategory.Parallel
                Return "DFC98364-DAB8-493B-BB92-23B3F92FEBCD"
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Goes online and then connects to the station. On success it sets isConnected, which starts
    ''' the worker's polling, and invokes d. If connecting fails after going online, it goes offline
    ''' again. Any failure invokes dis with Loading. Both callbacks run on the caller's thread
    ''' before this method returns.
    ''' </summary>
    Public Sub IOL_ConnectReq(ByVal CommRef As String, ByVal baudrate As UInteger, ByVal TimeOut As Byte, _
ByVal d As IOLDT_CI.CI.IOL_ConnectCon, ByVal dis As IOLDT_CI.CI.IOL_DisconnectCon, ByVal MCSind As IOLDT_CI.CI.IOL_MasterInfoIndication) _
Implements IOLDT_CI.CI.IOL_ConnectReq
        iDeviceCommReference = CommRef
        D_IOL_DisconnectCon = dis
        'reset master data
        For Each lObjectDPP1 As clsDPP1 In DPP1
            lObjectDPP1.Clear()
        Next
        DPrint("Connect Request")
        If iTCI.GoOnline(GetBusID(iBuscategory)) Then
            If iTCI.ConnectRequest(CommRef, "0", iNameOfStation, iDeviceId, iVendorId) Then
                isConnected = True
                DPrint("Connect ok")
                d.Invoke(IOLDT_CI.CI.eError.none)
                Exit Sub
            End If
            iTCI.GoOffline()
        End If
        isConnected = False
        dis.Invoke(IOLDT_CI.CI.eError.Loading)
        DPrint("Connect failed")
    End Sub

    ''' <summary>
    ''' The worker notices the cleared flag on its next pass and then empties all queues.
    ''' </summary>
    Public Sub IOL_DisconnectReq() Implements IOLDT_CI.CI.IOL_DisconnectReq
        DPrint("Disconnect Request")
        iTCI.GoOffline()
        isConnected = False
    End Sub

    Public Sub IOL_EventRegister(ByVal d As IOLDT_CI.CI.IOL_EventIndication) _
Implements IOLDT_CI.CI.IOL_EventRegister
        D_IOL_EventIndication = d
    End Sub

    ''' <summary>
    ''' Waits for the first identity poll of the port, checking every 10 ms for up to
    ''' DPP1.Length*100 + 1 rounds (about 4 s with four ports), and then answers from the cache even
    ''' if no poll arrived. The mode is always reported as SIO_MODE. A device counts as connected
    ''' only when data exists and both IDs are nonzero. Nothing is invoked while no ports are set.
    ''' </summary>
    Public Sub IOL_GetModeReq(ByVal Port As UInteger, ByVal d As IOLDT_CI.CI.IOL_GetModeCon) Implements IOLDT_CI.CI.IOL_GetModeReq
        Dim lModeInfo As New IOLDT_CI.CI.clsPortMode
        If Not IsNothing(DPP1) Then
            Dim lTrigger As Integer
            For lTrigger = 0 To DPP1.Length * 100
                If DPP1(Port).isOnline Then Exit For
                Thread.Sleep(10)
                Application.DoEvents()
            Next
            If Not IsNothing(DPP1(Port).data) AndAlso (DPP1(Port).VendorID <> 0 And DPP1(Port).DeviceID <> 0) Then
                lModeInfo.ActualMode = IOLDT_CI.CI.eMode.SIO_MODE
                lModeInfo.DeviceConnected = IOLDT_CI.CI.eDeviceConnected.Yes
                lModeInfo.VendorId = DPP1(Port).VendorID
                lModeInfo.DeviceId = DPP1(Port).DeviceID
                d.Invoke(Port, lModeInfo, IOLDT_CI.CI.eError.none)
            Else
                lModeInfo.ActualMode = IOLDT_CI.CI.eMode.SIO_MODE
                lModeInfo.DeviceConnected = IOLDT_CI.CI.eDeviceConnected.No
                lModeInfo.VendorId = 0
                lModeInfo.DeviceId = 0
                d.Invoke(Port, lModeInfo, IOLDT_CI.CI.eError.none)
            End If
        End If
    End Sub

    Public Function IOL_IsConnected() As Boolean Implements IOLDT_CI.CI.IOL_IsConnected
        Return isConnected
    End Function

    ''' <summary>
    ''' Port 255 (Byte.MaxValue) and ports without cached inputs are answered with an empty array.
    ''' Otherwise the array holds one copy of the port's inputs.
    ''' </summary>
    Public Sub IOL_ReadProcessDataInputsReq(ByVal Port As UInteger, ByVal d As IOLDT_CI.CI.IOL_ReadProcessDataInputsCon) Implements IOLDT_CI.CI.IOL_ReadProcessDataInputsReq
        Dim data(-1) As IOLDT_CI.CI.clsProcessData

        Dim lProcessPort As Integer
        If Port = Byte.MaxValue Then
            lProcessPort = 0
        ElseIf Not IsNothing(PD(Port).data) AndAlso Not IsNothing(PD(Port).PDIn) Then
            ' Grows the empty array to exactly one element.
            ReDim data(data.Length)
            data(data.Length - 1) = New IOLDT_CI.CI.clsProcessData
            With data(data.Length - 1)
                ReDim .data(PD(Port).PDIn.Length - 1)
                If Not iCIMasterPort(Port).NbOfInputData = PD(Port).PDIn.Length Then
                    ' ConfigErrorIn keeps a length mismatch from being logged again on each
                    ' request until a process-data read resets the flag.
                    If Not PD(Port).ConfigErrorIn Then
                        WriteLog("Port: " & Port.ToString & " Configured In Length (" & iCIMasterPort(Port).NbOfInputData & ") <> Length in Index 200 (" & PD(Port).PDIn.Length & ")", IOLDT_C.modCommon.eWriteLog.TraceError)
                        PD(Port).ConfigErrorIn = True
                    End If
                End If
                Array.ConstrainedCopy(PD(Port).PDIn, 0, .data, 0, PD(Port).PDIn.Length)
                .PDvalid = (PD(Port).PDInValid = 0)
                .Port = Port
            End With
        End If
        d.Invoke(data, IOLDT_CI.CI.eError.none)
    End Sub

    ''' <summary>
    ''' Unlike the inputs, the callback is skipped entirely for port 255 and for ports without
    ''' cached data. When data exists but no outputs were parsed, it receives Nothing.
    ''' </summary>
    Public Sub IOL_ReadProcessDataOutputsReq(ByVal Port As UInteger, ByVal d As IOLDT_CI.CI.IOL_ReadProcessDataOutputsCon) Implements IOLDT_CI.CI.IOL_ReadProcessDataOutputsReq
        Dim data(-1) As IOLDT_CI.CI.clsProcessData
        Dim lProcessPort As Integer
        If Port = Byte.MaxValue Then
            lProcessPort = 0
        Else
            ReDim data(0)
            data(0) = New IOLDT_CI.CI.clsProcessData
            With data(0)
                If Not IsNothing(PD(Port).data) Then
                    If Not IsNothing(PD(Port).PDOut) Then
                        ReDim .data(PD(Port).PDOut.Length - 1)
                        If Not iCIMasterPort(Port).NbOfOutputData = PD(Port).PDOut.Length Then
                            If Not PD(Port).ConfigErrorOut Then
                                WriteLog("Port: " & Port.ToString & " Configured Out Length (" & iCIMasterPort(Port).NbOfOutputData & ") <> Length in Index 200 (" & PD(Port).PDOut.Length & ")", IOLDT_C.modCommon.eWriteLog.TraceError)
                                PD(Port).ConfigErrorOut = True
                            End If
                        End If
                        Array.ConstrainedCopy(PD(Port).PDOut, 0, .data, 0, PD(Port).PDOut.Length)
                        .PDvalid = (PD(Port).PDOutValid = 0)
                        .Port = Port
                        d.Invoke(data, IOLDT_CI.CI.eError.none)
                    Else
                        d.Invoke(Nothing, IOLDT_CI.CI.eError.none)
                    End If
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Index 0, subindex 0 is answered at once from the identity cache on the caller's thread, with
    ''' error 0. Every other read is queued and answered later on the worker thread.
    ''' </summary>
    Public Sub IOL_ReadReq(ByVal Port As UInteger, ByVal Index As Integer, ByVal subindex As Integer, ByVal d As IOLDT_CI.CI.IOL_ReadCon) Implements IOLDT_CI.CI.IOL_ReadReq
        If Index = 0 And subindex = 0 Then
            d.Invoke(Port, Index, subindex, DPP1(Port).data, 0, IOLDT_CI.CI.eError.none)
        Else
            Dim lQueueElement As New clsQueueElement
            lQueueElement.CommCommand = &H2
            lQueueElement.Port = Port
            lQueueElement.Index = Index
            lQueueElement.Subindex = subindex
            lQueueElement.CallBack = d
            Queue3.Enqueue(lQueueElement)
        End If
    End Sub

    ''' <summary>
    ''' Stores a reference to the caller's array, not a copy, so any change the caller makes to it
    ''' before the worker sends it is written.
    ''' </summary>
    Public Sub IOL_WriteReq(ByVal Port As UInteger, ByVal Index As Integer, ByVal subindex As Integer, ByRef data() As Byte, ByVal d As IOLDT_CI.CI.IOL_WriteCon) Implements IOLDT_CI.CI.IOL_WriteReq
        Dim lQueueElement As New clsQueueElement
        lQueueElement.CommCommand = &H3
        lQueueElement.Port = Port
        lQueueElement.Index = Index
        lQueueElement.Subindex = subindex
        lQueueElement.data = data
        lQueueElement.CallBack = d
        Queue3.Enqueue(lQueueElement)
    End Sub

#Region "Not supported commands"

    ''' <summary>
    ''' Defines the port count and resets both caches to fresh objects. It must be assigned before
    ''' connecting and before any request, because every method here indexes DPP1, PD and
    ''' iCIMasterPort by port.
    ''' </summary>
    Public WriteOnly Property CI_MasterPorts() As IOLDT_CI.CI.clsCIMasterPort() Implements IOLDT_CI.CI.CI_MasterPorts
        Set(ByVal Value As IOLDT_CI.CI.clsCIMasterPort())
            iCIMasterPort = Value
            ReDim DPP1(iCIMasterPort.Length - 1)
            ReDim PD(iCIMasterPort.Length - 1)
            For i As Integer = 0 To iCIMasterPort.Length - 1
                DPP1(i) = New clsDPP1
                PD(i) = New clsProcessData
            Next
        End Set
    End Property

    ''' <summary>
    ''' Like every other empty member in this region, returns without doing anything and never
    ''' invokes a callback.
    ''' </summary>
    Public Sub Execute() Implements IOLDT_CI.CI.Execute

    End Sub

    Public Sub IOL_SetCommandReq(ByVal Port As UInteger, ByVal Command As IOLDT_CI.CI.eCommand, ByVal CycleTime As UInteger, ByVal d As IOLDT_CI.CI.IOL_SetCommandCon) Implements IOLDT_CI.CI.IOL_SetCommandReq

    End Sub

    Public Sub IOL_SetPortConfigReq(ByVal Port As UInteger, ByRef PC As IOLDT_CI.CI.clsPortConfig, ByVal d As IOLDT_CI.CI.IOL_SetPortConfigCon) Implements IOLDT_CI.CI.IOL_SetPortConfigReq
    End Sub

    Public Sub IOL_WriteProcessDataOutputsReq(ByVal Port As UInteger, ByRef ProcessData() As Byte, ByVal d As IOLDT_CI.CI.IOL_WriteProcessDataOutputsCon) Implements IOLDT_CI.CI.IOL_WriteProcessDataOutputsReq
    End Sub

    Public Sub IOL_GetPortConfigReq(ByVal Port As UInteger, ByVal d As IOLDT_CI.CI.IOL_GetPortConfigCon) Implements IOLDT_CI.CI.IOL_GetPortConfigReq

    End Sub

    Public Sub IOL_DSCommandReq(ByVal Port As UInteger, ByVal DSCommand As IOLDT_CI.CI.eDSCommand, ByVal d As IOLDT_CI.CI.IOL_DSCommandCon) Implements IOLDT_CI.CI.IOL_DSCommandReq

    End Sub

    Public Sub IOL_DSContentGetReq(ByVal Port As UInteger, ByVal d As IOLDT_CI.CI.IOL_DSContentGetCon) Implements IOLDT_CI.CI.IOL_DSContentGetReq

    End Sub

    Public Sub IOL_DSContentSetReq(ByVal Port As UInteger, ByRef Content() As Byte, ByVal d As IOLDT_CI.CI.IOL_DSContentSetCon) Implements IOLDT_CI.CI.IOL_DSContentSetReq

    End Sub

    Public Sub IOL_GetMasterInfoReq(ByVal d As IOLDT_CI.CI.IOL_GetMasterInfoCon) Implements IOLDT_CI.CI.IOL_GetMasterInfoReq

    End Sub

#End Region

#End Region

End Class
