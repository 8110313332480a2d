' Implements the CI interface over a UDP link. Each public request packs its arguments into a
' queue element and enqueues it under the current CommRef. A background worker thread takes one
' element at a time and passes it, with its confirmation delegates, to a clsCI_UDP_Comm instance.
' ServiceInWork stops the worker from starting the next element until Execute or Disconnect clears
' it, and while connected the worker also sends idle requests and tears the link down after too
' many silent windows. IOL_ConnectReq must run first so that CommRef, the callbacks and the timing
' are set.
Imports IOLDT_CI

Public Class clsCI_UDP
    Implements CI


    ''' <summary>
    ''' The protocol object that receives every dequeued request; it is given this instance and the
    ''' protocol revision when it is built.
    ''' </summary>
    Private UDP As clsCI_UDP_Comm
    ''' <summary>
    ''' Low-level link, connected and disconnected by CommRef and fed back through LLI_ReceiveCon.
    ''' </summary>
    Dim LLI As CI_LLI

    Dim ProtocolRevision As String
    ''' <summary>
    ''' Key for both the queue lookup in Q and the LLI calls; IOL_ConnectReq replaces the
    ''' constructor value, and from then on the worker drains the queue under the new key.
    ''' </summary>
    Dim CommRef As String

    ''' <summary>
    ''' Idle confirmations counted since the last supervision window; the worker reads and zeroes it
    ''' once per window.
    ''' </summary>
    Dim IdleConReceived As Integer = 0
    ''' <summary>
    ''' Consecutive supervision windows without an idle confirmation; it is also zeroed whenever the
    ''' worker dequeues any element, including an idle request.
    ''' </summary>
    Dim IdleLost As Integer = 0
    Dim ConnectionTimeOut As Byte
    ''' <summary>
    ''' Supervision window length in milliseconds, compared against UtcNow ticks divided by 10000;
    ''' stays 1000 until IOL_ConnectReq derives it from the timeout.
    ''' </summary>
    Dim ConnectionTime As Integer
    ''' <summary>
    ''' Set only by ConnectCon on success; cleared by Disconnect and by the supervision loop, and
    ''' gates both idle requests and the window checks.
    ''' </summary>
    Dim Connected As Boolean = False

    ''' <summary>
    ''' Held around every enqueue, the worker's dequeue check and Disconnect, so that a queue is
    ''' never changed while another thread reads it; each WaitOne is paired with a ReleaseMutex on
    ''' the same thread.
    ''' </summary>
    Dim Mut As New Threading.Mutex

    ''' <summary>
    ''' True from the moment the worker dequeues an element until Execute or Disconnect resets it;
    ''' while it is set, the worker only runs the connection supervision.
    ''' </summary>
    Dim ServiceInWork As Boolean = False

    ''' <summary>
    ''' Starts with zero elements; Q appends one clsQueue per distinct CommRef.
    ''' </summary>
    Dim Queues(-1) As clsQueue


    Public Sub New(ByVal pCommRef As String, ByRef pLLI As CI_LLI, ByVal pProtocolRevision As String)
        ProtocolRevision = pProtocolRevision
        CommRef = pCommRef
        LLI = pLLI
        ' The comm object gets the constructor CommRef here; IOL_ConnectReq later overwrites
        ' UDP.CommRef as well.
        UDP = New clsCI_UDP_Comm(CommRef, LLI, Me, pProtocolRevision)
        ConnectionTimeOut = 1
        ConnectionTime = 1000
        Connected = False
        Dim Thread_ As Threading.Thread
        Try
            ' A background thread, so that the worker loop does not keep the process alive.
            Thread_ = New Threading.Thread(AddressOf Texecute) With {.IsBackground = True}
            Thread_.Start()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Returns the queue for CommRef, creating and appending it on first use, so it never returns
    ''' Nothing. The array grows by one per new CommRef and is searched linearly. The worker thread
    ''' and the callers both call it, so one at a time.
    ''' </summary>
    Private Function Q(ByVal CommRef As String) As clsQueue
        SyncLock QLock
            For i As Integer = 0 To Queues.Length - 1
                If Queues(i).CommRef = CommRef Then
                    Return Queues(i)
                End If
            Next i
            ' With an empty array, Queues.Length is 0, so this ReDim gives a one-element array and
            ' the new queue lands at index 0.
            ReDim Preserve Queues(Queues.Length)
            Queues(Queues.Length - 1) = New clsQueue
            Queues(Queues.Length - 1).CommRef = CommRef
            Return Queues(Queues.Length - 1)
        End SyncLock
    End Function
    ''' <summary>
    ''' Locks only the Queues array, separately from Mut, which guards the contents of the
    ''' individual queues.
    ''' </summary>
    Private ReadOnly QLock As New Object


    ''' <summary>
    ''' Clears ServiceInWork so the worker's next pass may dequeue another element;
    ''' IOL_DSContentGetReq1 calls it when a content transfer ends.
    ''' </summary>
    Public Sub Execute() Implements CI.Execute
        If ServiceInWork Then
        End If
        ServiceInWork = False
    End Sub

    ''' <summary>
    ''' Worker loop started by the constructor; it never returns and polls about once per
    ''' millisecond.
    ''' </summary>
    Private Sub Texecute()
        Dim IdleOK As Boolean = False
        ' UtcNow.Ticks are 100 ns units, so dividing by 10000 gives milliseconds; t1 marks the
        ' start of the current supervision window.
        Dim t As Long = DateTime.UtcNow.Ticks \ 10000
        Dim t1 As Long = t
        Dim qe As clsQueueElement
        While True
            If Not ServiceInWork Then
                Mut.WaitOne()
                ' Only the first element is taken per pass, so requests go out strictly in enqueue
                ' order, one at a time.
                If Q(CommRef).Queue.Count > 0 Then
                    Dim err As CI.eError
                    ServiceInWork = True
                    qe = Q(CommRef).Queue.Dequeue
                    ' The mutex is released before dispatch, so callers can keep enqueuing while
                    ' the UDP request is sent.
                    Mut.ReleaseMutex()
                    IdleLost = 0
                    Select Case qe.CommCommand
                        Case CI.eCommCommand.IOL_Connect
                            IdleLost = 0
                            UDP.IOL_ConnectReq(qe.TimeOut, qe.IOL_ConnectCon, qe.IOL_DisconnectCon, qe.IOL_MCSIndication)
                        Case CI.eCommCommand.IOL_Idle
                            UDP.IOL_IdleReq(qe.IOL_IdleCon)
                        Case CI.eCommCommand.IOL_DSCommand
                            UDP.IOL_DSCommandReq(qe.Port, qe.DSCommand, qe.IOL_DSCommandCon)
                        Case CI.eCommCommand.IOL_DSContentGet
                            UDP.IOL_DSContentGetReq(qe.Port, qe.Content, qe.IOL_DSContentGetIndication, qe.IOL_DSContentGetCon)
                        Case CI.eCommCommand.IOL_DSContentSetStart
                            UDP.IOL_DSContentSetStartReq(qe.Port, qe.Content, qe.IOL_DSContentSetStartCon, qe.IOL_DSContentSetCon)
                        Case CI.eCommCommand.IOL_DSContentSetData
                            UDP.IOL_DSContentSetDataReq(qe.Port, qe.Counter, qe.Content, qe.SegmentLength, qe.MaxBufferLength, qe.IOL_DSContentSetStartCon, qe.IOL_DSContentSetCon)
                        Case CI.eCommCommand.IOL_GetMasterInfo
                            UDP.IOL_GetMasterInfoReq(qe.IOL_GetMasterInfoCon)
                        Case CI.eCommCommand.IOL_GetMode
                            UDP.IOL_GetModeReq(qe.Port, qe.IOL_GetModeCon)
                        Case CI.eCommCommand.IOL_GetPortConfig
                            UDP.IOL_GetPortConfigReq(qe.Port, qe.IOL_GetPortConfigCon)
                        Case CI.eCommCommand.IOL_Read
                            UDP.IOL_ReadReq(qe.Port, qe.index, qe.subindex, qe.IOL_ReadCon)
                        Case CI.eCommCommand.IOL_ReadProcessDataInputs
                            UDP.IOL_ReadProcessDataInputsReq(qe.Port, qe.IOL_ReadProcessDataInputsCon)
                        Case CI.eCommCommand.IOL_ReadProcessDataOutputs
                            UDP.IOL_ReadProcessDataOutputsReq(qe.Port, qe.IOL_ReadProcessDataOutputsCon)
                        Case CI.eCommCommand.IOL_SetCommand
                            UDP.IOL_SetCommandReq(qe.Port, qe.Command, qe.CycleTime, qe.IOL_SetCommandCon)
                        Case CI.eCommCommand.IOL_SetPortConfig
                            UDP.IOL_SetPortConfigReq(qe.Port, qe.PC, qe.IOL_SetPortConfigCon)
                        Case CI.eCommCommand.IOL_Write
                            UDP.IOL_WriteReq(qe.Port, qe.index, qe.subindex, qe.data, qe.IOL_WriteCon)
                        Case CI.eCommCommand.IOL_WriteProcessDataOutputs
                            UDP.IOL_WriteProcessDataOutputsReq(qe.Port, qe.ProcessData, qe.IOL_WriteProcessDataOutputsCon)
                    End Select

                Else
                    ' The empty-queue branch must release too, because the worker took the mutex
                    ' before the Count check.
                    Mut.ReleaseMutex()
                    ' An idle request is sent only after a supervision window has granted IdleOK,
                    ' and only when nothing else is queued.
                    If IdleOK Then
                        IdleOK = False
                        If Connected Then
                            IOL_IdleReq(AddressOf IOL_IdleCon)
                        End If
                    End If
                End If
            End If
            If Connected Then
                t = DateTime.UtcNow.Ticks \ 10000
                ' Example: TimeOut 2 gives ConnectionTime 1500, so a window closes once more than
                ' 1500 ms have passed since t1.
                If t - t1 > ConnectionTime Then

                    t1 = t
                    ' Any idle confirmation during the window counts as alive, and zeroes the loss
                    ' count.
                    If IdleConReceived > 0 Then
                        IdleConReceived = 0
                        IdleLost = 0
                        IdleOK = True
                    Else
                        IdleLost += 1
                        ' IdleLost reaches 1, 2 and 3 with another idle attempt allowed each time;
                        ' the fourth silent window in a row takes this branch.
                        If IdleLost > 3 Then
                            Connected = False
                            IdleLost = 0
                            ' The caller is told first, then the UDP session is closed and the LLI
                            ' link dropped; Connected is already False, so the checks stop.
                            If Not IsNothing(IOL_ConnectReq_dis) Then
                                IOL_ConnectReq_dis(CI.eError.UDPNotConnected)
                            End If
                            UDP.IOL_DisconnectReq(Nothing)
                            LLI.LLI_Disconnect(CommRef)
                        Else
                            IdleOK = True
                        End If
                    End If
                End If
            Else
                ' While disconnected, t1 tracks the current time, so the first window after a
                ' connect starts fresh instead of expiring at once.
                t = DateTime.UtcNow.Ticks \ 10000
                t1 = t
            End If
            Threading.Thread.Sleep(1)
        End While
    End Sub

    ''' <summary>
    ''' Used only by the worker itself to queue an idle element; nothing else in this class enqueues
    ''' idle requests.
    ''' </summary>
    Private Sub IOL_IdleReq(ByVal d As clsCI_UDP_Comm.IOL_IdleCon)
        Mut.WaitOne()
        Dim qe As New clsQueueElement
        qe.CommCommand = CI.eCommCommand.IOL_Idle
        qe.CommRef = CommRef
        qe.IOL_IdleCon = d
        Q(CommRef).Queue.Enqueue(qe)
        Mut.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Counts confirmations rather than setting a flag; the next supervision window consumes and
    ''' zeroes the count.
    ''' </summary>
    Private Sub IOL_IdleCon(ByRef err As CI.eError)
        IdleConReceived += 1
    End Sub

    ''' <summary>
    ''' Registered as the LLI receive callback in IOL_ConnectReq; every received datagram goes
    ''' straight to the comm object.
    ''' </summary>
    Private Sub LLI_ReceiveCon(ByRef CommRef As String, ByRef Data() As Byte, ByRef err As CI.eError)
        UDP.Receive(Data)
    End Sub

    Dim IOL_ConnectReq_d As CI.IOL_ConnectCon
    Dim IOL_ConnectReq_dis As CI.IOL_DisconnectCon
    Dim IOL_MCSIndication As CI.IOL_MasterInfoIndication
    ''' <summary>
    ''' Stores the caller's callbacks, derives the window length, opens the LLI link and queues the
    ''' connect element; the caller hears of the result only through d or dis.
    ''' </summary>
    Public Overloads Sub IOL_ConnectReq(ByVal pCommRef As String, ByVal baudrate As UInteger, ByVal TimeOut As Byte, ByVal d As CI.IOL_ConnectCon, ByVal dis As CI.IOL_DisconnectCon, ByVal MCSind As CI.IOL_MasterInfoIndication) Implements CI.IOL_ConnectReq
        CommRef = pCommRef
        IOL_ConnectReq_d = d
        IOL_ConnectReq_dis = dis
        IOL_MCSIndication = MCSind

        UDP.CommRef = pCommRef
        ConnectionTimeOut = TimeOut
        If ConnectionTimeOut = 0 Then
            ConnectionTimeOut = 1
        End If
        ' ConnectionTimeOut is a Byte with 0 mapped to 1, so windows range from 500 ms (TimeOut 0
        ' or 1) to 254500 ms (TimeOut 255); e.g. TimeOut 3 gives 2500.
        ConnectionTime = ConnectionTimeOut * 1000 - 500
        LLI.LLI_Connect(CommRef, 0, ProtocolRevision, AddressOf LLI_ReceiveCon, Nothing)
        Mut.WaitOne()
        Dim qe As New clsQueueElement
        qe.CommCommand = CI.eCommCommand.IOL_Connect
        qe.CommRef = CommRef
        qe.TimeOut = TimeOut
        ' The queued element carries this class's own handlers, not the caller's, so the local
        ' state changes before the caller's delegates run.
        qe.IOL_ConnectCon = AddressOf ConnectCon
        qe.IOL_DisconnectCon = AddressOf DisConnectCon
        qe.IOL_MCSIndication = AddressOf MCSIndication
        Q(CommRef).Queue.Enqueue(qe)
        Mut.ReleaseMutex()

    End Sub

    ''' <summary>
    ''' On success the comm object's timeout is routed to UDPTimeOut; on failure the local teardown
    ''' runs before the caller's disconnect delegate.
    ''' </summary>
    Private Sub ConnectCon(ByRef err As CI.eError)
        If err = CI.eError.OK Then
            Connected = True
            UDP.TimeOut = New clsCI_UDP_Comm.D_Timeout(AddressOf UDPTimeOut)
            IOL_ConnectReq_d(err)
        Else
            Disconnect()
            If Not IsNothing(IOL_ConnectReq_dis) Then
                IOL_ConnectReq_dis(err)
            End If
        End If
    End Sub


    Private Sub DisConnectCon(ByRef err As CI.eError)
        Disconnect()
        If Not IsNothing(IOL_ConnectReq_dis) Then
            IOL_ConnectReq_dis(err)
        End If
    End Sub

    Private Sub MCSIndication(ByRef MCS As Byte)
        If Not IsNothing(IOL_MCSIndication) Then
            IOL_MCSIndication(MCS)
        End If
    End Sub



    ''' <summary>
    ''' Clears the current CommRef's queue, so pending requests are dropped without their
    ''' confirmations being called, and frees the worker for later elements.
    ''' </summary>
    Private Sub Disconnect()
        Mut.WaitOne()
        Connected = False
        LLI.LLI_Disconnect(CommRef)
        Q(CommRef).Queue.Clear()
        ServiceInWork = False
        Mut.ReleaseMutex()
    End Sub


    ''' <summary>
    ''' Shared by a comm-level timeout and IOL_DisconnectReq; both report UDPDisconnected to the
    ''' caller.
    ''' </summary>
    Private Sub UDPTimeOut()
        Disconnect()
        If Not IsNothing(IOL_ConnectReq_dis) Then
            IOL_ConnectReq_dis(CI.eError.UDPDisconnected)
        End If
    End Sub


    ''' <summary>
    ''' Sends the disconnect over UDP first, then runs the same local teardown and notification as a
    ''' timeout.
    ''' </summary>
    Public Sub IOL_DisconnectReq() Implements CI.IOL_DisconnectReq
        If Not CommRef = "" Then
            UDP.IOL_DisconnectReq(Nothing)
            UDPTimeOut()
        End If
    End Sub

    ''' <summary>
    ''' Like the other public requests below, it only enqueues under Mut; the UDP send happens later
    ''' on the worker thread, and d is called from the comm object's confirmation path.
    ''' </summary>
    Public Sub IOL_DSCommandReq(ByVal Port As UInteger, ByVal DSCommand As CI.eDSCommand, ByVal d As CI.IOL_DSCommandCon) Implements CI.IOL_DSCommandReq
        Mut.WaitOne()
        Dim qe As New clsQueueElement
        qe.CommCommand = CI.eCommCommand.IOL_DSCommand
        qe.CommRef = CommRef
        qe.Port = Port
        qe.DSCommand = DSCommand
        qe.IOL_DSCommandCon = d
        Q(CommRef).Queue.Enqueue(qe)
        Mut.ReleaseMutex()
    End Sub

    Public Sub IOL_DSContentGetReq(ByVal Port As UInteger, ByVal d As CI.IOL_DSContentGetCon) Implements CI.IOL_DSContentGetReq
        Mut.WaitOne()
        Dim qe As New clsQueueElement
        qe.CommCommand = CI.eCommCommand.IOL_DSContentGet
        qe.CommRef = CommRef
        qe.Port = Port
        ' The element starts with an empty buffer; it is handed to the comm object with the
        ' element.
        ReDim qe.Content(-1)
        qe.IOL_DSContentGetCon = d
        ' Received segments come back through IOL_DSContentGetReq1, which decides when the
        ' caller's d is called.
        qe.IOL_DSContentGetIndication = AddressOf IOL_DSContentGetReq1
        Q(CommRef).Queue.Enqueue(qe)
        Mut.ReleaseMutex()
    End Sub

    Private Sub IOL_DSContentGetReq1(ByVal Port As UInteger, ByVal Counter As Byte, ByVal Data() As Byte, ByVal d As CI.IOL_DSContentGetCon, ByRef err As CI.eError)
        ' Only a counter of 128 or more, or a nonzero err, calls d and frees the worker via
        ' Execute. Lower counters return without doing anything.
        If err <> CI.eError.OK Then
            d(Port, Data, err)
            Execute()
        ElseIf Counter >= 128 Then
            d(Port, Data, CI.eError.OK)
            Execute()
        End If
    End Sub

    Public Sub IOL_DSContentSetReq(ByVal Port As UInteger, ByRef Content() As Byte, ByVal d As CI.IOL_DSContentSetCon) Implements CI.IOL_DSContentSetReq
        Mut.WaitOne()
        Dim qe As New clsQueueElement
        qe.CommCommand = CI.eCommCommand.IOL_DSContentSetStart
        qe.CommRef = CommRef
        qe.Port = Port
        ' 255 marks the start step; IOL_DSContentSetReq1 treats it as "keep going" even though it
        ' is at least 128.
        qe.Counter = 255
        qe.Content = Content
        qe.IOL_DSContentSetCon = d
        qe.IOL_DSContentSetStartCon = AddressOf IOL_DSContentSetReq1
        Q(CommRef).Queue.Enqueue(qe)
        Mut.ReleaseMutex()
    End Sub
    ''' <summary>
    ''' Continuation for both the start and each data segment: every successful step queues the next
    ''' data element with the counter, content and lengths the comm object reported. Example:
    ''' counter 255 or 0 to 127 queues another segment, 128 to 254 ends the transfer, and any error
    ''' ends it at once.
    ''' </summary>
    Private Sub IOL_DSContentSetReq1(ByVal Port As UInteger, ByVal Counter As Byte, ByVal Content() As Byte, ByVal SegmentLength As Integer, ByVal MaxBufferLength As Integer, ByVal d As CI.IOL_DSContentSetCon, ByRef err As CI.eError)
        If err = CI.eError.OK Then
            Dim t As DateTime = Now
            Dim ts As String = t.Second & ":" & t.Millisecond
            If Counter >= 128 And Counter <> 255 Then
                d(Port, err)
                Exit Sub
            End If
            Mut.WaitOne()
            Dim qe As New clsQueueElement
            qe.CommCommand = CI.eCommCommand.IOL_DSContentSetData
            qe.CommRef = CommRef
            qe.Port = Port
            qe.Counter = Counter
            qe.Content = Content
            qe.SegmentLength = SegmentLength
            qe.MaxBufferLength = MaxBufferLength
            qe.IOL_DSContentSetCon = d
            ' Points back to this method, so each segment's confirmation queues the following one.
            qe.IOL_DSContentSetStartCon = AddressOf IOL_DSContentSetReq1
            Q(CommRef).Queue.Enqueue(qe)
            Mut.ReleaseMutex()
        Else
            d(Port, err)
        End If


    End Sub

    Public Sub IOL_GetMasterInfoReq(ByVal d As CI.IOL_GetMasterInfoCon) Implements CI.IOL_GetMasterInfoReq
        Mut.WaitOne()
        Dim qe As New clsQueueElement
        qe.CommCommand = CI.eCommCommand.IOL_GetMasterInfo
        qe.CommRef = CommRef
        qe.IOL_GetMasterInfoCon = d
        Q(CommRef).Queue.Enqueue(qe)
        Mut.ReleaseMutex()
    End Sub

    Public Sub IOL_GetModeReq(ByVal Port As UInteger, ByVal d As CI.IOL_GetModeCon) Implements CI.IOL_GetModeReq
        Mut.WaitOne()
        Dim qe As New clsQueueElement
        qe.CommCommand = CI.eCommCommand.IOL_GetMode
        qe.CommRef = CommRef
        qe.Port = Port
        qe.IOL_GetModeCon = d
        Q(CommRef).Queue.Enqueue(qe)
        Mut.ReleaseMutex()
    End Sub

    Public Sub IOL_GetPortConfigReq(ByVal Port As UInteger, ByVal d As CI.IOL_GetPortConfigCon) Implements CI.IOL_GetPortConfigReq
        Mut.WaitOne()
        Dim qe As New clsQueueElement
        qe.CommCommand = CI.eCommCommand.IOL_GetPortConfig
        qe.CommRef = CommRef
        qe.Port = Port
        qe.IOL_GetPortConfigCon = d
        Q(CommRef).Queue.Enqueue(qe)
        Mut.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Answers from the LLI link state for CommRef, not from the Connected flag that the idle
    ''' supervision keeps.
    ''' </summary>
    Public Function IOL_IsConnected() As Boolean Implements CI.IOL_IsConnected
        Return LLI.LLI_IsConnected(CommRef)
    End Function

    Public Sub IOL_ReadProcessDataInputsReq(ByVal Port As UInteger, ByVal d As CI.IOL_ReadProcessDataInputsCon) Implements CI.IOL_ReadProcessDataInputsReq
        Mut.WaitOne()
        Dim qe As New clsQueueElement
        qe.CommCommand = CI.eCommCommand.IOL_ReadProcessDataInputs
        qe.CommRef = CommRef
        qe.Port = Port
        qe.IOL_ReadProcessDataInputsCon = d
        Q(CommRef).Queue.Enqueue(qe)
        Mut.ReleaseMutex()
    End Sub

    Public Sub IOL_ReadProcessDataOutputsReq(ByVal Port As UInteger, ByVal d As CI.IOL_ReadProcessDataOutputsCon) Implements CI.IOL_ReadProcessDataOutputsReq
        Mut.WaitOne()
        Dim qe As New clsQueueElement
        qe.CommCommand = CI.eCommCommand.IOL_ReadProcessDataOutputs
        qe.CommRef = CommRef
        qe.Port = Port
        qe.IOL_ReadProcessDataOutputsCon = d
        Q(CommRef).Queue.Enqueue(qe)
        Mut.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Index and subindex go to the element unchanged; the worker passes them to UDP.IOL_ReadReq in
    ''' the same order.
    ''' </summary>
    Public Sub IOL_ReadReq(ByVal Port As UInteger, ByVal Index As Integer, ByVal subindex As Integer, ByVal d As CI.IOL_ReadCon) Implements CI.IOL_ReadReq
        Mut.WaitOne()
        Dim qe As New clsQueueElement
        qe.CommCommand = CI.eCommCommand.IOL_Read
        qe.CommRef = CommRef
        qe.Port = Port
        qe.index = Index
        qe.subindex = subindex
        qe.IOL_ReadCon = d
        Q(CommRef).Queue.Enqueue(qe)
        Mut.ReleaseMutex()
    End Sub

    Public Sub IOL_SetCommandReq(ByVal Port As UInteger, ByVal Command As CI.eCommand, ByVal CycleTime As UInteger, ByVal d As CI.IOL_SetCommandCon) Implements CI.IOL_SetCommandReq
        Mut.WaitOne()
        Dim qe As New clsQueueElement
        qe.CommCommand = CI.eCommCommand.IOL_SetCommand
        qe.CommRef = CommRef
        qe.Port = Port
        qe.Command = Command
        qe.CycleTime = CycleTime
        qe.IOL_SetCommandCon = d
        Q(CommRef).Queue.Enqueue(qe)
        Mut.ReleaseMutex()
    End Sub

    Public Sub IOL_SetPortConfigReq(ByVal Port As UInteger, ByRef PC As CI.clsPortConfig, ByVal d As CI.IOL_SetPortConfigCon) Implements CI.IOL_SetPortConfigReq
        Mut.WaitOne()
        Dim qe As New clsQueueElement
        qe.CommCommand = CI.eCommCommand.IOL_SetPortConfig
        qe.CommRef = CommRef
        qe.Port = Port
        qe.PC = PC
        qe.IOL_SetPortConfigCon = d
        Q(CommRef).Queue.Enqueue(qe)
        Mut.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' The array reference is stored in the element and passed to the comm object when the worker
    ''' reaches it.
    ''' </summary>
    Public Sub IOL_WriteProcessDataOutputsReq(ByVal Port As UInteger, ByRef ProcessData() As Byte, ByVal d As CI.IOL_WriteProcessDataOutputsCon) Implements CI.IOL_WriteProcessDataOutputsReq
        Mut.WaitOne()
        Dim qe As New clsQueueElement
        qe.CommCommand = CI.eCommCommand.IOL_WriteProcessDataOutputs
        qe.CommRef = CommRef
        qe.Port = Port
        qe.ProcessData = ProcessData
        qe.IOL_WriteProcessDataOutputsCon = d
        Q(CommRef).Queue.Enqueue(qe)
        Mut.ReleaseMutex()
    End Sub

    Public Sub IOL_WriteReq(ByVal Port As UInteger, ByVal Index As Integer, ByVal subindex As Integer, ByRef data() As Byte, ByVal d As CI.IOL_WriteCon) Implements CI.IOL_WriteReq
        Mut.WaitOne()
        Dim qe As New clsQueueElement
        qe.CommCommand = CI.eCommCommand.IOL_Write
        qe.CommRef = CommRef
        qe.Port = Port
        qe.index = Index
        qe.subindex = subindex
        qe.data = data
        qe.IOL_WriteCon = d
        Q(CommRef).Queue.Enqueue(qe)
        Mut.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Bypasses the queue: the event callback is handed to the comm object directly and at once.
    ''' </summary>
    Public Sub IOL_EventRegister(ByVal d As CI.IOL_EventIndication) Implements CI.IOL_EventRegister
        UDP.IOL_EventRegister(d)
    End Sub

    Public WriteOnly Property CI_MasterPorts() As CI.clsCIMasterPort() Implements CI.CI_MasterPorts
        Set(ByVal value() As CI.clsCIMasterPort)

        End Set
    End Property

    ''' <summary>
    ''' One per CommRef; the worker and Disconnect use only CommRef and Queue.
    ''' </summary>
    Friend Class clsQueue
        Public CommRef As String = ""
        Public IdleConReceived As Integer = 0
        Public IdleLost As Integer = 0
        Public isConnected As Boolean = False
        Public IOL_DisconnectCon As IOLDT_CI.CI.IOL_DisconnectCon = Nothing

        ''' <summary>
        ''' Non-generic FIFO of clsQueueElement objects, read and changed only under Mut.
        ''' </summary>
        Public Queue As New Queue
    End Class

    ''' <summary>
    ''' One element carries fields for every request kind; only those that Texecute's Select Case
    ''' passes on for the element's CommCommand are used.
    ''' </summary>
    Friend Class clsQueueElement
        Public CommRef As String = ""
        Public CommCommand As CI.eCommCommand = CI.eCommCommand.IOL_Idle
        Public Port As UInteger = 0
        Public TimeOut As Byte = 0
        Public DSCommand As IOLDT_CI.CI.eDSCommand = CI.eDSCommand.DSDownloadNewDataStorage
        ''' <summary>
        ''' Segment counter for content set data elements; the start element uses 255.
        ''' </summary>
        Public Counter As Byte = 0
        Public Content(-1) As Byte
        Public SegmentLength As Integer = 0
        Public MaxBufferLength As Integer = 0
        Public index As Integer = 0
        Public subindex As Integer = 0
        Public Command As CI.eCommand = CI.eCommand.IOL_Command_Deviceoperate
        Public CycleTime As UInteger = 0
        Public PC As CI.clsPortConfig = Nothing
        Public data() As Byte = Nothing
        Public ProcessData() As Byte = Nothing
        Public IOL_ConnectCon As IOLDT_CI.CI.IOL_ConnectCon
        Public IOL_DisconnectCon As IOLDT_CI.CI.IOL_DisconnectCon
        Public IOL_MCSIndication As CI.IOL_MasterInfoIndication

        Public IOL_DSCommandCon As IOLDT_CI.CI.IOL_DSCommandCon


        Public IOL_DSContentGetCon As IOLDT_CI.CI.IOL_DSContentGetCon
        ''' <summary>
        ''' Per-segment callback from the comm object, distinct from the caller's final
        ''' IOL_DSContentGetCon.
        ''' </summary>
        Public IOL_DSContentGetIndication As clsCI_UDP_Comm.IOL_DSContentGetIndication

        Public IOL_DSContentSetCon As IOLDT_CI.CI.IOL_DSContentSetCon
        ''' <summary>
        ''' Continuation called by the comm object after each content set step; it decides whether
        ''' another data element is queued.
        ''' </summary>
        Public IOL_DSContentSetStartCon As clsCI_UDP_Comm.IOL_DSContentSetStartCon

        Public IOL_GetMasterInfoCon As IOLDT_CI.CI.IOL_GetMasterInfoCon
        Public IOL_GetModeCon As IOLDT_CI.CI.IOL_GetModeCon
        Public IOL_GetPortConfigCon As IOLDT_CI.CI.IOL_GetPortConfigCon

        Public IOL_ReadCon As IOLDT_CI.CI.IOL_ReadCon
        Public IOL_ReadProcessDataInputsCon As IOLDT_CI.CI.IOL_ReadProcessDataInputsCon
        Public IOL_ReadProcessDataOutputsCon As IOLDT_CI.CI.IOL_ReadProcessDataOutputsCon
        Public IOL_SetCommandCon As IOLDT_CI.CI.IOL_SetCommandCon
        Public IOL_SetPortConfigCon As IOLDT_CI.CI.IOL_SetPortConfigCon
        Public IOL_WriteCon As IOLDT_CI.CI.IOL_WriteCon
        Public IOL_WriteProcessDataOutputsCon As IOLDT_CI.CI.IOL_WriteProcessDataOutputsCon
        Public IOL_IdleCon As IOLDT_CIUDP.clsCI_UDP_Comm.IOL_IdleCon

    End Class

End Class
