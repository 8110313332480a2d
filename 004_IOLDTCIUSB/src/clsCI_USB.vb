' Serializes IO-Link master requests on one connection so that only one request is outstanding
' with the device at a time. Each request is handed to clsCI_UDP_Comm to be sent and is carried
' over the CI_LLI link. Each public request method sends at once when the per-CommRef queue is
' empty; otherwise it appends a clsQueueElement holding its parameters and confirmation delegate.
' A dummy element at the queue head marks the request in flight, and ServiceInWork stays True
' until LLI_ReceiveCon sees a non-idle response. Execute then drops that dummy, dispatches the
' next element behind a fresh dummy, and queue changes are made while holding Mut.
Imports System.Threading
Public Class clsCI_USB
    Implements IOLDT_CI.CI

    ''' <summary>
    ''' Sends and decodes the frames; it is built with Me so that it can reach back into this
    ''' object.
    ''' </summary>
    Private UDP As clsCI_UDP_Comm
    Private LLI As IOLDT_CI.CI_LLI
    Private ProtocolRevision As String
    Private CommRef As String
    Private baudrate As UInteger

    ''' <summary>
    ''' Guards Queues and their contents across the request methods, Execute and the data-storage
    ''' segment callbacks. Each method pairs its WaitOne with a ReleaseMutex on the same thread.
    ''' </summary>
    Dim Mut As New Mutex
    ''' <summary>
    ''' Grows by one slot for each new CommRef that Q is asked for; entries are never removed, only
    ''' their Queue is cleared.
    ''' </summary>
    Dim Queues() As clsQueue = {}
    ''' <summary>
    ''' True while a request sent to the device still awaits its response. It is raised by the
    ''' direct-send branches and by PutDummyFirst, and cleared by LLI_ReceiveCon on any non-idle
    ''' frame. While it is True, Execute returns without touching the queue.
    ''' </summary>
    Dim ServiceInWork As Boolean = False

    ''' <summary>
    ''' Set only by Execute itself, just before it calls itself, to undo the second WaitOne.
    ''' </summary>
    Dim ExeDummy As Boolean = False
    ''' <summary>
    ''' Keeps the connection parameters and builds the UDP layer at once; no connection is opened
    ''' until IOL_ConnectReq.
    ''' </summary>
    Sub New(ByVal pCommRef As String, ByVal pBaudrate As UInteger, ByRef pLLI As IOLDT_CI.CI_LLI, ByVal pProtocolRevision As String)
        ProtocolRevision = pProtocolRevision
        CommRef = pCommRef
        baudrate = pBaudrate
        LLI = pLLI
        UDP = New clsCI_UDP_Comm(CommRef, LLI, Me, pProtocolRevision)

    End Sub

    ''' <summary>
    ''' Finds the queue for CommRef by linear search, or appends a new one if none matches. The
    ''' empty string is matched like any other key, so a request made before IOL_ConnectReq still
    ''' gets a queue under "".
    ''' </summary>
    Private Function Q(ByVal CommRef As String) As clsQueue
        For i As Integer = 0 To Queues.Length - 1
            If Queues(i).CommRef = CommRef Then
                Return Queues(i)
            End If
        Next
        ' ReDim Preserve to the old Length adds exactly one slot, which the next two lines fill,
        ' so the new queue is always the last element.
        ReDim Preserve Queues(Queues.Length)
        Queues(Queues.Length - 1) = New clsQueue
        Queues(Queues.Length - 1).CommRef = CommRef

        Return Queues(Queues.Length - 1)
    End Function
    ''' <summary>
    ''' Per-connection holder; the request methods use its Queue, which holds clsQueueElement
    ''' objects in arrival order, with a dummy at the head while a request is in flight.
    ''' </summary>
    Friend Class clsQueue
        Public CommRef As String = ""

        Public IdleConReceived As Integer = 0
        Public IdleLost As Integer = 0
        Public isConnected As Boolean = False
        Public IOL_DisconnectCon As IOLDT_CI.CI.IOL_DisconnectCon = Nothing
        Public Queue As New Queue()
    End Class
    ''' <summary>
    ''' One pending request. Only the fields that match CommCommand are filled; Execute reads just
    ''' those when it dispatches the element.
    ''' </summary>
    Friend Class clsQueueElement
        Public CommRef As String = ""
        Public CommCommand As IOLDT_CI.CI.eCommCommand = 155
        Public Port As UInteger = 0
        Public TimeOut As Byte = 0

        Public DSCommand As IOLDT_CI.CI.eDSCommand = 3
        Public Counter As Byte = 0
        Public Content() As Byte = {}

        Public SegmentLength As Integer = 0
        Public MaxBufferLength As Integer = 0
        Public index As Integer = 0
        Public subindex As Integer = 0

        Public Command As IOLDT_CI.CI.eCommand = 0
        Public CycleTime As UInteger = 0
        Public PC As IOLDT_CI.CI.clsPortConfig = Nothing

        Public data() As Byte = Nothing
        Public ProcessData() As Byte = Nothing


        Public IOL_ConnectCon As IOLDT_CI.CI.IOL_ConnectCon
        Public IOL_DisconnectCon As IOLDT_CI.CI.IOL_DisconnectCon
        Public IOL_DSCommandCon As IOLDT_CI.CI.IOL_DSCommandCon

        Public IOL_DSContentGetCon As IOLDT_CI.CI.IOL_DSContentGetCon
        Public IOL_DSContentGetIndication As clsCI_UDP_Comm.IOL_DSContentGetIndication
        Public IOL_DSContentSetCon As IOLDT_CI.CI.IOL_DSContentSetCon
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


    End Class
    ''' <summary>
    ''' Advances the queue after a response. If the head is the dummy for the finished request, it
    ''' is removed and Execute calls itself to dispatch the following element. A real element is
    ''' sent through UDP after PutDummyFirst has marked it as in flight. An empty queue only
    ''' releases Mut.
    ''' </summary>
    Public Sub Execute() Implements IOLDT_CI.CI.Execute

        ' This check runs before Mut is taken, so a call made while a request is outstanding
        ' returns without waiting on the mutex.
        If ServiceInWork Then
            'wenn da bin ich noch beschäftigt ...
            Exit Sub
        End If

        ' The recursive call from the dummy case arrives with Mut already held. Mutex is
        ' reentrant, so its extra acquisition is released at once. Exactly one ReleaseMutex has
        ' to run per acquisition, and
        ' System.Threading.Mutex must be released on the thread that acquired it.
        Mut.WaitOne()
        If ExeDummy Then
            ExeDummy = False
            Mut.ReleaseMutex()
        End If
        ' Example: the queue holds [dummy, GetMode] after a read finished. The outer call dequeues
        ' dummy and recurses; the inner call dequeues GetMode, leaves [dummy] and sends GetMode.
        If Q(CommRef).Queue.Count > 0 Then

            Dim El As clsQueueElement = Q(CommRef).Queue.Dequeue()
            ' Only a real request gets a new dummy in front; a dequeued dummy is simply dropped
            ' before the recursive call.
            If El.CommCommand <> IOLDT_CI.CI.eCommCommand.dummy Then
                PutDummyFirst(El)
            End If

            ' Each case below forwards the stored parameters and delegates to the matching UDP
            ' method. It then releases the single Mut acquisition held by this call level.
            Select Case El.CommCommand

                Case IOLDT_CI.CI.eCommCommand.CMD_IOL_DSCommandReq
                    UDP.IOL_DSCommandReq(El.Port, El.DSCommand, El.IOL_DSCommandCon)
                    Mut.ReleaseMutex()

                Case IOLDT_CI.CI.eCommCommand.CMD_IOL_DSContentGetReq
                    UDP.IOL_DSContentGetReq(El.Port, El.Content, El.IOL_DSContentGetIndication, El.IOL_DSContentGetCon)
                    Mut.ReleaseMutex()

                Case IOLDT_CI.CI.eCommCommand.CMD_IOL_DSContentSetReq

                    ' A queued set request starts the segmented transfer; its later segments come
                    ' back through IOL_DSContentSetReq1 via the stored start delegate.
                    UDP.IOL_DSContentSetStartReq(El.Port, El.Content, El.IOL_DSContentSetStartCon, El.IOL_DSContentSetCon)
                    Mut.ReleaseMutex()

                Case IOLDT_CI.CI.eCommCommand.CMD_IOL_DSContentSetDataReq
                    UDP.IOL_DSContentSetDataReq(El.Port, El.Counter, El.Content, El.SegmentLength, El.MaxBufferLength, El.IOL_DSContentSetStartCon, El.IOL_DSContentSetCon)
                    Mut.ReleaseMutex()

                Case IOLDT_CI.CI.eCommCommand.CMD_IOL_GetMasterInfoReq
                    UDP.IOL_GetMasterInfoReq(El.IOL_GetMasterInfoCon)
                    Mut.ReleaseMutex()

                Case IOLDT_CI.CI.eCommCommand.CMD_IOL_GetModeReq
                    UDP.IOL_GetModeReq(El.Port, El.IOL_GetModeCon)
                    Mut.ReleaseMutex()

                Case IOLDT_CI.CI.eCommCommand.CMD_IOL_GetPortConfigReq
                    UDP.IOL_GetPortConfigReq(El.Port, El.IOL_GetPortConfigCon)
                    Mut.ReleaseMutex()

                Case IOLDT_CI.CI.eCommCommand.CMD_IOL_ReadReq
                    UDP.IOL_ReadReq(El.Port, El.index, El.subindex, El.IOL_ReadCon)
                    Mut.ReleaseMutex()

                Case IOLDT_CI.CI.eCommCommand.CMD_IOL_ReadProcessDataInputsReq
                    UDP.IOL_ReadProcessDataInputsReq(El.Port, El.IOL_ReadProcessDataInputsCon)
                    Mut.ReleaseMutex()

                Case IOLDT_CI.CI.eCommCommand.CMD_IOL_ReadProcessDataOutputsReq
                    UDP.IOL_ReadProcessDataOutputsReq(El.Port, El.IOL_ReadProcessDataOutputsCon)
                    Mut.ReleaseMutex()

                Case IOLDT_CI.CI.eCommCommand.CMD_IOL_SetCommandReq
                    UDP.IOL_SetCommandReq(El.Port, El.Command, El.CycleTime, El.IOL_SetCommandCon)
                    Mut.ReleaseMutex()

                Case IOLDT_CI.CI.eCommCommand.CMD_IOL_SetPortConfigReq
                    UDP.IOL_SetPortConfigReq(El.Port, El.PC, El.IOL_SetPortConfigCon)
                    Mut.ReleaseMutex()

                Case IOLDT_CI.CI.eCommCommand.CMD_IOL_WriteReq
                    UDP.IOL_WriteReq(El.Port, El.index, El.subindex, El.data, El.IOL_WriteCon)
                    Mut.ReleaseMutex()

                Case IOLDT_CI.CI.eCommCommand.CMD_IOL_WriteProcessDataOutputsReq
                    UDP.IOL_WriteProcessDataOutputsReq(El.Port, El.ProcessData, El.IOL_WriteProcessDataOutputsCon)
                    Mut.ReleaseMutex()

                ' The recursive call dequeues the next element. ExeDummy makes it release one of
                ' the two acquisitions, and its own branch releases the other.
                Case IOLDT_CI.CI.eCommCommand.dummy
                    ExeDummy = True
                    Execute()

            End Select
        Else
            Mut.ReleaseMutex()
        End If

    End Sub
    ''' <summary>
    ''' Queue has no way to insert at the front, so the remaining elements are copied out, the queue
    ''' is cleared, and they are re-enqueued behind a new dummy in their original order.
    ''' </summary>
    Private Sub PutDummyFirst(ByVal El As clsQueueElement)
        Dim Rest() As Object = Q(CommRef).Queue.ToArray()
        Dim QE As New clsQueueElement
        QE.CommRef = CommRef
        QE.CommCommand = IOLDT_CI.CI.eCommCommand.dummy
        Q(CommRef).Queue.Clear()
        Q(CommRef).Queue.Enqueue(QE)
        For Each O As Object In Rest
            Q(CommRef).Queue.Enqueue(O)
        Next
        ' A data-storage data segment whose Content is longer than SegmentLength leaves
        ' ServiceInWork unchanged. Example: 300 bytes with a 128-byte segment leaves it unchanged,
        ' while 100 bytes raises it. Every other command raises it.
        If El.CommCommand <> IOLDT_CI.CI.eCommCommand.CMD_IOL_DSContentSetDataReq OrElse El.Content.Length <= El.SegmentLength Then
            ServiceInWork = True
        End If
    End Sub
    ''' <summary>
    ''' Entry point for frames from the LLI link. Data must hold at least four bytes, since byte 3
    ''' is read as the command code.
    ''' </summary>
    Private Sub LLI_ReceiveCon(ByRef CommRef As String, ByRef Data() As Byte, ByRef err As IOLDT_CI.CI.eError)

        ' Idle confirmations do not end the outstanding request; any other command code frees
        ' Execute to move on.
        If Data(3) <> IOLDT_CI.CI.eCommCommand.CMD_IOL_IdleCon Then
            ServiceInWork = False
        End If

        ' The frame is decoded by the UDP layer, which invokes the confirmation delegate passed
        ' with the request.
        UDP.Receive(Data)

    End Sub
    ''' <summary>
    ''' Switches this object to pCommRef, drops that connection's pending requests and opens the
    ''' link. The outcome is reported synchronously through d before returning.
    ''' </summary>
    Public Sub IOL_ConnectReq(ByVal pCommRef As String, ByVal pBaudrate As UInteger, ByVal TimeOut As Byte, ByVal d As IOLDT_CI.CI.IOL_ConnectCon, ByVal dis As IOLDT_CI.CI.IOL_DisconnectCon, ByVal MCSind As IOLDT_CI.CI.IOL_MasterInfoIndication) Implements IOLDT_CI.CI.IOL_ConnectReq
        CommRef = pCommRef
        baudrate = pBaudrate
        IOL_ConnectReq_d = d
        ' The UDP layer keeps its own CommRef, so it is updated with this object's copy.
        UDP.CommRef = pCommRef
        IOL_ConnectReq_dis = dis
        ' Pending requests for the new CommRef are dropped before connecting. This runs
        ' under Mut.
        Mut.WaitOne()
        Q(CommRef).Queue.Clear()
        Mut.ReleaseMutex()
        ' Binds this object's receive and disconnect handlers to the link; every later response
        ' and disconnect for CommRef arrives through them.
        Dim err As IOLDT_CI.CI.eError = LLI.LLI_Connect(CommRef, baudrate, ProtocolRevision, AddressOf LLI_ReceiveCon, AddressOf LLI_DisconnectCon)
        IOL_ConnectReq_d.Invoke(err)
    End Sub
    ''' <summary>
    ''' Connect confirmation from the most recent IOL_ConnectReq; it is invoked once there with the
    ''' LLI_Connect result.
    ''' </summary>
    Dim IOL_ConnectReq_d As IOLDT_CI.CI.IOL_ConnectCon
    ''' <summary>
    ''' Disconnect notification stored by IOL_ConnectReq; LLI_DisconnectCon invokes it when it is
    ''' set.
    ''' </summary>
    Dim IOL_ConnectReq_dis As IOLDT_CI.CI.IOL_DisconnectCon


    ''' <summary>
    ''' Forwards a link disconnect to the caller's handler, if one has been registered.
    ''' IOL_ReadProcessDataInputsReq also calls it directly to report a wrong-state error.
    ''' </summary>
    Private Sub LLI_DisconnectCon(ByRef CommRef As String, ByRef err As IOLDT_CI.CI.eError)
        If Not IsNothing(IOL_ConnectReq_dis) Then
            IOL_ConnectReq_dis.Invoke(err)
        End If
    End Sub
    ''' <summary>
    ''' Does nothing until a CommRef has been set. Otherwise it clears pending requests and gives an
    ''' outstanding one up to one second before closing the link, which is closed either way.
    ''' </summary>
    Public Sub IOL_DisconnectReq() Implements IOLDT_CI.CI.IOL_DisconnectReq

        If CommRef <> "" Then
            Mut.WaitOne()
            Q(CommRef).Queue.Clear()
            Mut.ReleaseMutex()
            If ServiceInWork Then
                Thread.Sleep(1000)
                If ServiceInWork Then

                End If
            End If
            LLI.LLI_Disconnect(CommRef)

        End If
    End Sub
    ''' <summary>
    ''' Request methods below share this pattern under Mut. With entries already queued, the request
    ''' is appended and Execute sends it later. With an empty queue, a dummy is enqueued as the
    ''' in-flight marker, ServiceInWork is raised and the request goes straight to UDP.
    ''' </summary>
    Public Sub IOL_DSCommandReq(ByVal Port As UInteger, ByVal DSCommand As IOLDT_CI.CI.eDSCommand, ByVal d As IOLDT_CI.CI.IOL_DSCommandCon) Implements IOLDT_CI.CI.IOL_DSCommandReq
        Mut.WaitOne()
        If Q(CommRef).Queue.Count > 0 Then
            Dim QE As New clsQueueElement
            QE.CommCommand = IOLDT_CI.CI.eCommCommand.CMD_IOL_DSCommandReq
            QE.CommRef = CommRef
            QE.Port = Port
            QE.DSCommand = DSCommand
            QE.IOL_DSCommandCon = d
            Q(CommRef).Queue.Enqueue(QE)
        Else
            Dim QE As New clsQueueElement
            QE.CommRef = CommRef
            QE.CommCommand = IOLDT_CI.CI.eCommCommand.dummy
            ' Raised before the send, so a response handled during the send cannot be followed by
            ' a stale True.
            ServiceInWork = True
            Q(CommRef).Queue.Enqueue(QE)
            UDP.IOL_DSCommandReq(Port, DSCommand, d)

        End If

        Mut.ReleaseMutex()
    End Sub
    ''' <summary>
    ''' Reads data storage in segments; every segment is reported to IOL_DSContentGetReq1, which
    ''' decides when the transfer is finished.
    ''' </summary>
    Public Sub IOL_DSContentGetReq(ByVal Port As UInteger, ByVal d As IOLDT_CI.CI.IOL_DSContentGetCon) Implements IOLDT_CI.CI.IOL_DSContentGetReq
        Mut.WaitOne()
        If Q(CommRef).Queue.Count > 0 Then
            Dim QE As New clsQueueElement
            QE.CommCommand = IOLDT_CI.CI.eCommCommand.CMD_IOL_DSContentGetReq
            QE.CommRef = CommRef
            QE.Port = Port
            ' The queued element carries an empty Content array, while the direct send passes
            ' Nothing; Execute forwards whatever the element holds.
            QE.Content = {}
            QE.IOL_DSContentGetCon = d
            QE.IOL_DSContentGetIndication = AddressOf IOL_DSContentGetReq1
            Q(CommRef).Queue.Enqueue(QE)
        Else
            Dim QE As New clsQueueElement
            QE.CommRef = CommRef
            QE.CommCommand = IOLDT_CI.CI.eCommCommand.dummy
            ServiceInWork = True
            Q(CommRef).Queue.Enqueue(QE)
            UDP.IOL_DSContentGetReq(Port, Nothing, AddressOf IOL_DSContentGetReq1, d)
        End If
        Mut.ReleaseMutex()
    End Sub
    ''' <summary>
    ''' Called once per received data-storage segment. Only a counter of 128 or more, or a nonzero
    ''' err, ends the transfer. That call hands Data to the caller with err and then calls Execute to
    ''' start the next queued request. Earlier segments are not passed on from here.
    ''' </summary>
    Private Sub IOL_DSContentGetReq1(ByVal Port As UInteger, ByVal Counter As Byte, ByVal Data() As Byte, ByVal d As IOLDT_CI.CI.IOL_DSContentGetCon, ByRef err As IOLDT_CI.CI.eError)
        ' A nonzero err ends the transfer at once with the segment received so far. Execute then
        ' dispatches the next queued request.
        If err <> 0 Then
            d.Invoke(Port, Data, err)
            Execute()
        ElseIf Counter >= 128 Then
            d.Invoke(Port, Data, 0)
            Execute()
        End If
    End Sub
    ''' <summary>
    ''' Writes data storage. The start request goes out now or from the queue, and each further
    ''' segment is driven by IOL_DSContentSetReq1.
    ''' </summary>
    Public Sub IOL_DSContentSetReq(ByVal Port As UInteger, ByRef Content() As Byte, ByVal d As IOLDT_CI.CI.IOL_DSContentSetCon) Implements IOLDT_CI.CI.IOL_DSContentSetReq


        Mut.WaitOne()
        If Q(CommRef).Queue.Count > 0 Then
            Dim QE As New clsQueueElement
            QE.CommCommand = IOLDT_CI.CI.eCommCommand.CMD_IOL_DSContentSetReq
            QE.CommRef = CommRef
            QE.Port = Port
            QE.Counter = &HFF
            QE.Content = Content
            QE.IOL_DSContentSetCon = d
            QE.IOL_DSContentSetStartCon = AddressOf IOL_DSContentSetReq1

            Q(CommRef).Queue.Enqueue(QE)
        Else
            Dim QE As New clsQueueElement
            QE.CommRef = CommRef
            QE.CommCommand = IOLDT_CI.CI.eCommCommand.dummy
            ServiceInWork = True
            Q(CommRef).Queue.Enqueue(QE)
            UDP.IOL_DSContentSetStartReq(Port, Content, AddressOf IOL_DSContentSetReq1, d)
        End If
        Mut.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Called after the start request and after each data segment. A counter of 128 or more, other
    ''' than 255, ends the transfer; a lower counter or 255 schedules the next segment.
    ''' </summary>
    Private Sub IOL_DSContentSetReq1(ByVal Port As UInteger, ByVal Counter As Byte, ByVal Content() As Byte, ByVal SegmentLength As Integer, ByVal MaxBufferLength As Integer, ByVal d As IOLDT_CI.CI.IOL_DSContentSetCon, ByRef err As IOLDT_CI.CI.eError)
        If err = 0 Then
            ' Example: 130 invokes d with success, while 255 or 5 falls through to send another
            ' segment. And is not short-circuited here, but both operands are plain comparisons.
            If Counter >= 128 And Counter <> 255 Then
                d.Invoke(Port, err)
            Else
                Mut.WaitOne()
                ' The next segment joins the same queue as other requests, so requests enqueued
                ' meanwhile are sent before it.
                If Q(CommRef).Queue.Count > 0 Then
                    Dim QE As New clsQueueElement
                    QE.CommCommand = IOLDT_CI.CI.eCommCommand.CMD_IOL_DSContentSetDataReq
                    QE.CommRef = CommRef
                    QE.Port = Port
                    QE.Counter = Counter
                    QE.Content = Content
                    QE.SegmentLength = SegmentLength
                    QE.MaxBufferLength = MaxBufferLength
                    QE.IOL_DSContentSetCon = d
                    QE.IOL_DSContentSetStartCon = AddressOf IOL_DSContentSetReq1
                    Q(CommRef).Queue.Enqueue(QE)
                Else
                    Dim QE As New clsQueueElement
                    QE.CommRef = CommRef
                    QE.CommCommand = IOLDT_CI.CI.eCommCommand.dummy
                    ' Same rule as in PutDummyFirst: only a segment that holds all remaining
                    ' Content makes Execute wait for a response.
                    If Content.Length <= SegmentLength Then
                        ServiceInWork = True
                    End If
                    Q(CommRef).Queue.Enqueue(QE)
                    UDP.IOL_DSContentSetDataReq(Port, Counter, Content, SegmentLength, MaxBufferLength, AddressOf IOL_DSContentSetReq1, d)
                End If
                Mut.ReleaseMutex()
            End If
        Else
            ' Any nonzero err ends the write and reports it; no further segment is queued.
            d.Invoke(Port, err)
        End If
    End Sub

    ''' <summary>
    ''' Takes no port, so the queued element fills only the delegate.
    ''' </summary>
    Public Sub IOL_GetMasterInfoReq(ByVal d As IOLDT_CI.CI.IOL_GetMasterInfoCon) Implements IOLDT_CI.CI.IOL_GetMasterInfoReq
        Mut.WaitOne()
        If Q(CommRef).Queue.Count > 0 Then
            Dim QE As New clsQueueElement
            QE.CommCommand = IOLDT_CI.CI.eCommCommand.CMD_IOL_GetMasterInfoReq
            QE.CommRef = CommRef
            QE.IOL_GetMasterInfoCon = d
            Q(CommRef).Queue.Enqueue(QE)
        Else
            Dim QE As New clsQueueElement
            QE.CommRef = CommRef
            QE.CommCommand = IOLDT_CI.CI.eCommCommand.dummy
            ServiceInWork = True
            Q(CommRef).Queue.Enqueue(QE)
            UDP.IOL_GetMasterInfoReq(d)

        End If


        Mut.ReleaseMutex()

    End Sub
    ''' <summary>
    ''' Same queue-or-send pattern as IOL_DSCommandReq.
    ''' </summary>
    Public Sub IOL_GetModeReq(ByVal Port As UInteger, ByVal d As IOLDT_CI.CI.IOL_GetModeCon) Implements IOLDT_CI.CI.IOL_GetModeReq
        Mut.WaitOne()
        If Q(CommRef).Queue.Count > 0 Then
            Dim QE As New clsQueueElement
            QE.CommCommand = IOLDT_CI.CI.eCommCommand.CMD_IOL_GetModeReq
            QE.CommRef = CommRef
            QE.Port = Port
            QE.IOL_GetModeCon = d
            Q(CommRef).Queue.Enqueue(QE)
        Else
            Dim QE As New clsQueueElement
            QE.CommRef = CommRef
            QE.CommCommand = IOLDT_CI.CI.eCommCommand.dummy
            ServiceInWork = True
            Q(CommRef).Queue.Enqueue(QE)
            UDP.IOL_GetModeReq(Port, d)

        End If

        Mut.ReleaseMutex()
    End Sub
    ''' <summary>
    ''' Same queue-or-send pattern; only Port and the delegate travel with the element.
    ''' </summary>
    Public Sub IOL_GetPortConfigReq(ByVal Port As UInteger, ByVal d As IOLDT_CI.CI.IOL_GetPortConfigCon) Implements IOLDT_CI.CI.IOL_GetPortConfigReq
        Mut.WaitOne()
        If Q(CommRef).Queue.Count > 0 Then
            Dim QE As New clsQueueElement
            QE.CommCommand = IOLDT_CI.CI.eCommCommand.CMD_IOL_GetPortConfigReq
            QE.CommRef = CommRef
            QE.Port = Port
            QE.IOL_GetPortConfigCon = d
            Q(CommRef).Queue.Enqueue(QE)
        Else
            Dim QE As New clsQueueElement
            QE.CommRef = CommRef
            QE.CommCommand = IOLDT_CI.CI.eCommCommand.dummy
            ServiceInWork = True
            Q(CommRef).Queue.Enqueue(QE)
            UDP.IOL_GetPortConfigReq(Port, d)

        End If

        Mut.ReleaseMutex()
    End Sub
    ''' <summary>
    ''' Asks the link directly with the current CommRef, bypassing the queue and Mut.
    ''' </summary>
    Public Function IOL_IsConnected() As Boolean Implements IOLDT_CI.CI.IOL_IsConnected

        Return LLI.LLI_IsConnected(CommRef)

    End Function
    ''' <summary>
    ''' Unlike the other request methods, this one checks the UDP result when sending directly.
    ''' </summary>
    Public Sub IOL_ReadProcessDataInputsReq(ByVal Port As UInteger, ByVal d As IOLDT_CI.CI.IOL_ReadProcessDataInputsCon) Implements IOLDT_CI.CI.IOL_ReadProcessDataInputsReq
        Mut.WaitOne()
        If Q(CommRef).Queue.Count > 0 Then
            Dim QE As New clsQueueElement
            QE.CommCommand = IOLDT_CI.CI.eCommCommand.CMD_IOL_ReadProcessDataInputsReq
            QE.CommRef = CommRef
            QE.Port = Port
            QE.IOL_ReadProcessDataInputsCon = d
            Q(CommRef).Queue.Enqueue(QE)
        Else
            Dim QE As New clsQueueElement
            QE.CommRef = CommRef
            QE.CommCommand = IOLDT_CI.CI.eCommCommand.dummy
            ServiceInWork = True
            Q(CommRef).Queue.Enqueue(QE)
            Dim err As IOLDT_CI.CI.eError = UDP.IOL_ReadProcessDataInputsReq(Port, d)
            ' A wrong-state result empties the queue, including the dummy just added, and reports
            ' the error through the disconnect handler while Mut is still held.
            If err = IOLDT_CI.CI.eError.Err_WrongState Then
                Q(CommRef).Queue.Clear()
                LLI_DisconnectCon(CommRef, err)
            End If
        End If

        Mut.ReleaseMutex()
    End Sub
    ''' <summary>
    ''' Same queue-or-send pattern as IOL_DSCommandReq.
    ''' </summary>
    Public Sub IOL_ReadProcessDataOutputsReq(ByVal Port As UInteger, ByVal d As IOLDT_CI.CI.IOL_ReadProcessDataOutputsCon) Implements IOLDT_CI.CI.IOL_ReadProcessDataOutputsReq
        Mut.WaitOne()
        If Q(CommRef).Queue.Count > 0 Then
            Dim QE As New clsQueueElement
            QE.CommCommand = IOLDT_CI.CI.eCommCommand.CMD_IOL_ReadProcessDataOutputsReq
            QE.CommRef = CommRef
            QE.Port = Port
            QE.IOL_ReadProcessDataOutputsCon = d
            Q(CommRef).Queue.Enqueue(QE)
        Else
            Dim QE As New clsQueueElement
            QE.CommRef = CommRef
            QE.CommCommand = IOLDT_CI.CI.eCommCommand.dummy
            ServiceInWork = True
            Q(CommRef).Queue.Enqueue(QE)
            UDP.IOL_ReadProcessDataOutputsReq(Port, d)

        End If

        Mut.ReleaseMutex()

    End Sub
    ''' <summary>
    ''' Index and subindex are stored in the element so that Execute passes the same values to
    ''' UDP.IOL_ReadReq.
    ''' </summary>
    Public Sub IOL_ReadReq(ByVal Port As UInteger, ByVal Index As Integer, ByVal subindex As Integer, ByVal d As IOLDT_CI.CI.IOL_ReadCon) Implements IOLDT_CI.CI.IOL_ReadReq
        Mut.WaitOne()
        If Q(CommRef).Queue.Count > 0 Then
            Dim QE As New clsQueueElement
            QE.CommCommand = IOLDT_CI.CI.eCommCommand.CMD_IOL_ReadReq
            QE.CommRef = CommRef
            QE.Port = Port
            QE.index = Index
            QE.subindex = subindex
            QE.IOL_ReadCon = d
            Q(CommRef).Queue.Enqueue(QE)
        Else
            Dim QE As New clsQueueElement
            QE.CommRef = CommRef
            QE.CommCommand = IOLDT_CI.CI.eCommCommand.dummy
            ServiceInWork = True
            Q(CommRef).Queue.Enqueue(QE)
            UDP.IOL_ReadReq(Port, Index, subindex, d)
        End If


        Mut.ReleaseMutex()
    End Sub
    ''' <summary>
    ''' Command and CycleTime travel together in the element and reach UDP.IOL_SetCommandReq
    ''' unchanged.
    ''' </summary>
    Public Sub IOL_SetCommandReq(ByVal Port As UInteger, ByVal Command As IOLDT_CI.CI.eCommand, ByVal CycleTime As UInteger, ByVal d As IOLDT_CI.CI.IOL_SetCommandCon) Implements IOLDT_CI.CI.IOL_SetCommandReq
        Mut.WaitOne()
        If Q(CommRef).Queue.Count > 0 Then
            Dim QE As New clsQueueElement
            QE.CommCommand = IOLDT_CI.CI.eCommCommand.CMD_IOL_SetCommandReq
            QE.CommRef = CommRef
            QE.Port = Port
            QE.Command = Command
            QE.CycleTime = CycleTime
            QE.IOL_SetCommandCon = d
            Q(CommRef).Queue.Enqueue(QE)
        Else
            Dim QE As New clsQueueElement
            QE.CommRef = CommRef
            QE.CommCommand = IOLDT_CI.CI.eCommCommand.dummy
            ServiceInWork = True
            Q(CommRef).Queue.Enqueue(QE)
            UDP.IOL_SetCommandReq(Port, Command, CycleTime, d)
        End If

        Mut.ReleaseMutex()
    End Sub
    ''' <summary>
    ''' The element keeps a reference to PC, not a copy, so changes the caller makes before dispatch
    ''' are sent.
    ''' </summary>
    Public Sub IOL_SetPortConfigReq(ByVal Port As UInteger, ByRef PC As IOLDT_CI.CI.clsPortConfig, ByVal d As IOLDT_CI.CI.IOL_SetPortConfigCon) Implements IOLDT_CI.CI.IOL_SetPortConfigReq
        Mut.WaitOne()
        If Q(CommRef).Queue.Count > 0 Then
            Dim QE As New clsQueueElement
            QE.CommCommand = IOLDT_CI.CI.eCommCommand.CMD_IOL_SetPortConfigReq
            QE.CommRef = CommRef
            QE.Port = Port
            QE.PC = PC
            QE.IOL_SetPortConfigCon = d
            Q(CommRef).Queue.Enqueue(QE)
        Else
            Dim QE As New clsQueueElement
            QE.CommRef = CommRef
            QE.CommCommand = IOLDT_CI.CI.eCommCommand.dummy
            ServiceInWork = True
            Q(CommRef).Queue.Enqueue(QE)
            UDP.IOL_SetPortConfigReq(Port, PC, d)
        End If

        Mut.ReleaseMutex()
    End Sub
    ''' <summary>
    ''' The ProcessData array is stored by reference in the queued element and read only when
    ''' Execute sends it.
    ''' </summary>
    Public Sub IOL_WriteProcessDataOutputsReq(ByVal Port As UInteger, ByRef ProcessData() As Byte, ByVal d As IOLDT_CI.CI.IOL_WriteProcessDataOutputsCon) Implements IOLDT_CI.CI.IOL_WriteProcessDataOutputsReq
        Mut.WaitOne()
        If Q(CommRef).Queue.Count > 0 Then
            Dim QE As New clsQueueElement
            QE.CommCommand = IOLDT_CI.CI.eCommCommand.CMD_IOL_WriteProcessDataOutputsReq
            QE.CommRef = CommRef
            QE.Port = Port
            QE.ProcessData = ProcessData
            QE.IOL_WriteProcessDataOutputsCon = d
            Q(CommRef).Queue.Enqueue(QE)
        Else
            Dim QE As New clsQueueElement
            QE.CommRef = CommRef
            QE.CommCommand = IOLDT_CI.CI.eCommCommand.dummy
            ServiceInWork = True
            Q(CommRef).Queue.Enqueue(QE)
            UDP.IOL_WriteProcessDataOutputsReq(Port, ProcessData, d)
        End If

        Mut.ReleaseMutex()
    End Sub
    ''' <summary>
    ''' The data array is stored by reference in the queued element and read only when Execute sends
    ''' it.
    ''' </summary>
    Public Sub IOL_WriteReq(ByVal Port As UInteger, ByVal Index As Integer, ByVal subindex As Integer, ByRef data() As Byte, ByVal d As IOLDT_CI.CI.IOL_WriteCon) Implements IOLDT_CI.CI.IOL_WriteReq
        Mut.WaitOne()
        If Q(CommRef).Queue.Count > 0 Then
            Dim QE As New clsQueueElement
            QE.CommCommand = IOLDT_CI.CI.eCommCommand.CMD_IOL_WriteReq
            QE.CommRef = CommRef
            QE.Port = Port
            QE.index = Index
            QE.subindex = subindex
            QE.data = data
            QE.IOL_WriteCon = d
            Q(CommRef).Queue.Enqueue(QE)
        Else
            Dim QE As New clsQueueElement
            QE.CommRef = CommRef
            QE.CommCommand = IOLDT_CI.CI.eCommCommand.dummy
            ServiceInWork = True
            Q(CommRef).Queue.Enqueue(QE)
            UDP.IOL_WriteReq(Port, Index, subindex, data, d)
        End If

        Mut.ReleaseMutex()
    End Sub
    ''' <summary>
    ''' Event handlers are registered on the UDP layer directly, outside the queue and Mut.
    ''' </summary>
    Public Sub IOL_EventRegister(ByVal d As IOLDT_CI.CI.IOL_EventIndication) Implements IOLDT_CI.CI.IOL_EventRegister
        UDP.IOL_EventRegister(d)

    End Sub
    WriteOnly Property CI_MasterPorts() As IOLDT_CI.CI.clsCIMasterPort() Implements IOLDT_CI.CI.CI_MasterPorts
        Set(ByVal value As IOLDT_CI.CI.clsCIMasterPort())

        End Set
    End Property
End Class
