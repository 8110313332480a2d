''' <summary>
''' Drives one master board through ClsElneroNet. Every request is synchronous: it sends a mailbox
''' and then polls the board until a confirmation handler sets a result field. Handlers run only
''' inside ELNEROBoardPoll, so they run on the caller's thread.
''' </summary>
Public Class ClsDPFNL

    Private Config As clsProject.s_Device.s_IOL_Master_Ports

#Region "Variables and Constants"

    Private Const MAX_STRING_LEN As Integer = 255

    Private BoardName As String
    Private m_Handle As UShort
    Private bConnected As Boolean
    Private MasterAddress As Byte
    Private Baudrate As Integer
    Private bInRing As Boolean
    Private bSimulateControl As Boolean

    Private bReadProcessInputs As Boolean
    Private bReadProcessOutputs As Boolean

    ''' <summary>
    ''' Each confirmation field uses 0 for waiting, 1 for success and -1 for failure. A request
    ''' clears its field and then polls until a handler sets it. ELNEROErrorEvent sets all of them
    ''' to -1, so every pending wait ends.
    ''' </summary>
    Private m_LoadBusParResponse As Integer
    Private m_InitDpMasterResponse As Integer
    Private m_Dpv1InitiateResponse As Integer
    Private m_ReadConfirmation As Integer
    Private m_WriteConfirmation As Integer
    Private m_LoadSlaveParConfirmation As Integer
    Private m_StartDataExConfirmation As Integer
    Private m_StartDataExCounter As Integer
    Private m_GetDiagConfirmation As Integer
    Private MyReceiveData() As Byte

    Private ActualInputOffset As Integer
    Private ActualOutputOffset As Integer

    Private m_bVerbindung(125) As Boolean
    Private m_iLenDataUnit(125) As Integer

    Public Enum e_FNL_Baudrate As Integer
        BAUD_9K6 = 0        ' 9.6 kBit/Sek
        BAUD_19K2 = 1       '19.2 kBit/Sek
        BAUD_93K = 2        '93.75 kBit/Sek
        BAUD_187K = 3       '187 kBit/Sek
        BAUD_500K = 4       '500 kBit/Sek
        BAUD_1500K = 5      '1500 kBit/Sek
        BAUD_3M = 6         '3 MBit/Sek
        BAUD_6M = 7         '6 MBit/Sek
        BAUD_12M = 8        '12 MBit/Sek
        BAUD_45K45 = 9      '45.45 kBit/Sek
        BAUD_31K25 = 10     '31.25 kBit/Sek
    End Enum

#Region "Unused Constants / Enums"
    Private Enum e_FNL_Language
        L_GERMAN = 0
        L_ENGLISH = 1
    End Enum

    Private Enum e_FNL_cmd_codes
        CM_CON = &H80
        CM_LOCALFDL = &H7
        CM_DP = &H8
        CM_EVNT = &H42
    End Enum

    Private Enum e_FNL_conf_result
        SUCCESS = 0
        BAD_PARAMETER = 1
        NOT_POSSIBLE = 2
        STATE_CONFLICT = 7
        MSAC_ERROR = 9
        DATA_LOW = &H20
        DATA_HIGH = &H30
        SHORT_ACK = &H82
        NO_RESOURCE = &H83
        INTERFACE_FAULT = &HC1
        RESOURCE_SAP = &HC2
        NO_ANSWER = &HC3
    End Enum

    Private Enum e_FNL_error_codes
        SUCCESS = 0
        DEVICE_NOT_DEFINED = 1
        ETHERNET_CONNECTION_FAILURE = 2
    End Enum
#End Region

    Private Enum e_FNL_function_code
        ' Master Mode
        INIT_DP_MASTER = &H0
        LOAD_SLAVE_PARAMETERS = &H1
        START_DATA_EXCHANGE = &H2
        STOP_DATA_EXCHANGE = &H3
        OUTPUTS_ARE_OK = &H4
        DO_FREEZE = &H5
        DO_SYNC = &H6
        ACTIVATE_SLAVE = &H7
        CHANGE_USER_PRM_DATA = &H8
        GET_SLAVE_DIAG = &H9
        LOAD_BUS_PARAMETER = &HA

        MODE_CHANGED_TO_CLEAR = &HB
        DDLM_REQUESTER_INIT = &H20 ' 32 DDLM Requestor Initialization
        DDLM_START_SEQ_REQ = &H21 ' 33 DDLM Start Sequence
        DDLM_DOWNLOAD_REQ = &H22 ' 34 DDLM Download Request
        ' Master DDLM Functions
        DDLM_READ_CLIENT = &H40 ' 64
        DDLM_WRITE_CLIENT = &H41 ' 65
        DDLM_INITIATE_CLIENT = &H43 ' 67
        DDLM_ABORT_CLIENT = &H44 ' 68
        DDLM_CLOSED_CLIENT = &H45 ' 69
        DDLM_DATA_TRANSPORT_CLIENT = &H46 ' 70
        ' DDLM DPV1 Server
        INIT_DPE_SERVER = &H50 ' 80

        DDLM_INITIATE_SERVER = &H53 ' 83

        SLAVE_DIAG = &H60
        DATA_EXCHANGE = &H61
        READ_INPUTS = &H62
        READ_OUTPUTS = &H63
        SET_PRM = &H64
        CHECK_CFG = &H65
        GET_CFG = &H66
        GLOBAL_CONTROL = &H67
        SET_SLAVE_ADDRESS = &H68
        GET_LIVE_LIST = &H43
        ' Read/Write to not yet used DPV1 Slave
        SRD_REQUEST = &HF0
    End Enum

    Private Enum e_FNL_phy_events
        NOT_SYN = 1 'LIFEEVENT
        TIME_OUT = 2
        DUPLICATE_ADDRESS = 3  'LIFEEVENT
        IN_RING = 4     'LIFEEVENT
        OUT_OF_RING = 5 'LIFEEVENT
        FAULTY_TRANSCEIVER = 7 'LIFEEVENT
    End Enum

#End Region

    ''' <summary>
    ''' Stores the board name, master address and baud code for later use by ConnectBoard,
    ''' LoadBusParameter and InitDPMaster; nothing is sent to the board here, and the function
    ''' always returns True.
    ''' </summary>
    Public Function SetParameter(Board As String, Address As Integer, Baud As Integer) As Boolean
        ' A new board name closes the current connection and marks the class disconnected, so the
        ' next GoOnline connects to it.
        If BoardName <> Board Then
            If bConnected Then
                ClsElneroNet.DisconnectBoardEx(m_Handle)
            End If
            bConnected = False
        End If
        BoardName = Board
        ' CByte raises an OverflowException for an address outside 0 to 255, before the address
        ' and baud code are stored.
        MasterAddress = CByte(Address)
        Baudrate = Baud
        Return True
    End Function

    ''' <summary>
    ''' connects the board and starts the ring if it is not already in ring status 
    ''' </summary>
    ''' <param name="wasInitialized"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GoOnline(ByRef wasInitialized As Boolean) As Boolean
        ' Starting at 0 means an already connected board skips ConnectBoard and goes on as if the
        ' connect had succeeded.
        Dim ErrorCode As Integer = 0
        If bConnected = False Then
            ErrorCode = ConnectBoard()
            ' After a fresh connect the ring flag is cleared, so the start sequence below always
            ' runs, even if an earlier session left bInRing set.
            bInRing = False
        End If
        ' On a failed connect bConnected stays False, so the next GoOnline tries ConnectBoard
        ' again.
        If ErrorCode = 0 Then bConnected = True
        ' The start sequence is reset, bus parameters, master init, then wait for the in-ring
        ' event. Each step runs only while every earlier step returned 0, so the first nonzero
        ' code is the one kept.
        If bInRing = False Then
            If ErrorCode = 0 Then
                ErrorCode = ClsElneroNet.ResetBoardEx(m_Handle)
            End If
            If ErrorCode = 0 Then
                ErrorCode = LoadBusParameter()
            End If
            If ErrorCode = 0 Then
                ErrorCode = InitDPMaster()
            End If
            If ErrorCode = 0 Then
                ErrorCode = WaitForInRing()
            End If
            ' wasInitialized only reports that the start sequence was attempted; whether it worked
            ' is given by the return value.
            wasInitialized = True
        Else
            wasInitialized = False
        End If
        If ErrorCode <> 0 Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' connects to a defice using the DEV_REF as index, which normally is the device's dip-switch value
    ''' </summary>
    ''' <param name="DevRef"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ConnectRequest(DevRef As String) As Boolean
        Dim Diag As Byte()
        Dim DiagCode As Integer

        ' An address already marked connected returns at once, without any board traffic.
        If m_bVerbindung(DevRef) Then
            Return True
        End If
        ' Once data exchange has started, the connection is judged from slave diagnosis instead of
        ' a DPV1 initiate. Byte 3 of the diagnosis must equal this master's address; for example,
        ' with master 2 and Diag(3) = 2, the slave is marked connected.
        If bSimulateControl Then
            m_bVerbindung(DevRef) = False
            Diag = Me.GetDiag(DevRef, DiagCode)
            If DiagCode = 0 Then
                If Diag(3) = MasterAddress Then
                    m_bVerbindung(DevRef) = True
                    Return True
                Else
                    Return False
                End If
            End If
            Return False
        End If
        ' DPV1_Initiate returns True on failure, so negating it gives True for a successful
        ' connection.
        Return Not (DPV1_Initiate(DevRef))
    End Function
    ''' <summary>
    ''' Disconnects the slave
    ''' </summary>
    ''' <param name="DevRef"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DisconnectRequest(DevRef As String) As Boolean
        ' In the data exchange mode no abort is sent and the connection flag is left as it is.
        If bSimulateControl Then
            Return True
        End If
        Return AbortRequest(DevRef)
    End Function

    ''' <summary>
    ''' Sends a stop ring request to the board
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub GoOffline()
        ' The result code of StopELNEROMaster is discarded, so callers get no feedback from going
        ' offline.
        StopELNEROMaster()
    End Sub

    ''' <summary>
    ''' Constructor for ring status and connection status
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        Dim i As Integer
        bConnected = False
        bInRing = False
        bReadProcessInputs = False
        bReadProcessOutputs = False

        ' Every slot of the 126-entry connection table, one per slave address 0 to 125, starts out
        ' not connected.
        For i = 0 To 125
            m_bVerbindung(i) = False
        Next
        ' Requests start in DPV1 mode; only a successful StartDataExchange switches to the Layer 2
        ' path.
        bSimulateControl = False
    End Sub

    ''' <summary>
    ''' Stops the ring and closes all open connections
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function StopELNEROMaster() As Integer
        Dim i As Integer
        Dim lResult As Integer = 0
        ' With no board connected nothing is sent and 0 is returned.
        If bConnected Then
            ' Open connections are aborted only while the ring is running, because each abort must
            ' wait for its confirmation through polling.
            If bInRing Then
                For i = 0 To 125
                    If m_bVerbindung(i) Then
                        lResult = AbortRequest(i)
                    End If
                Next
            End If
            ' lResult is overwritten at each step, so the returned code is that of
            ' DisconnectBoardEx.
            lResult = ClsElneroNet.ResetBoardEx(m_Handle)
            lResult = ClsElneroNet.DisconnectBoardEx(m_Handle)
        End If
        ' bInRing is left unchanged here; GoOnline clears it when it reconnects, so the ring is
        ' started again.
        bConnected = False
        Return lResult
    End Function

    ''' <summary>
    ''' Creates a communication event with just a string message. The XML-Output for it is deactivated.
    ''' </summary>
    ''' <param name="Message"></param>
    ''' <remarks></remarks>
    Private Sub FNLMessage(ByRef Message As String)
        ' Nothing to do

    End Sub

    Private Function LastErrorMessage(Lang As UInt16) As String

        Dim ErrMess As String
        ErrMess = Space(MAX_STRING_LEN)
        ClsElneroNet.VBGetELNEROErrorMessage(m_Handle, Lang, ErrMess, MAX_STRING_LEN)
        LastErrorMessage = RTrim(ErrMess)
    End Function

    ''' <summary>
    ''' Connects the MRP-Board 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ConnectBoard() As Integer
        Dim lResult As Integer

        ' m_Handle is handed to the library with the board name. Every later call uses it, and
        ' ELNEROBoardPoll copies it before checking for messages.
        lResult = ClsElneroNet.ConnectBoardEx(BoardName, 0, m_Handle)
        ' ---- Reset board (this stops a running ring DP-Master) ----
        If lResult = 0 Then
            lResult = ClsElneroNet.ResetBoardEx(m_Handle)
        End If
        ' Returns the first nonzero library code, or 0 when both the connect and the reset
        ' succeed.
        Return lResult

    End Function

    ''' <summary>
    ''' Loads the bus parameters into the board for starting the ring
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function LoadBusParameter() As Integer
        Dim MailBox As New ClsElneroNet.TBusParameter
        Dim lResult As Integer

        ' Service &HA in group 8 is the bus parameter request. ELNEROBoardPoll routes its reply,
        ' with command code 136 and sub code 10, to LoadBusParametersCon.
        MailBox.Header.Service = &HA
        MailBox.Header.Group = &H8


        ' The baud code from SetParameter goes into a single byte; CByte raises an
        ' OverflowException for codes above 255.
        MailBox.Baudrate = CByte(Baudrate)
        MailBox.SlotTime = 4000
        MailBox.MinTsdr = 55
        MailBox.MaxTsdr = 1000
        MailBox.Tqui = 0
        MailBox.Tset = 30
        MailBox.Gap = 10
        MailBox.HSA = &H7E

        MailBox.MaxRetry = 8


        lResult = ClsElneroNet.VBSendRequestBlockBusPar(m_Handle, MailBox)
        ' On a failed send, ELNEROErrorEvent sets every result field to -1 and the library code is
        ' returned unchanged.
        If lResult <> 0 Then
            ELNEROErrorEvent()
            Return lResult
        End If

        ' The field is cleared after sending. This still works because confirmations are handled
        ' only inside ELNEROBoardPoll, which has not yet run.
        m_LoadBusParResponse = 0

        ' Each pass handles at most one received block, and any block that arrives meanwhile, such
        ' as a physical event, is handled too. A nonzero poll code ends the wait with -1.
        Do While m_LoadBusParResponse = 0
            If Not PollResult() Then
                Return -1
            End If
        Loop
        ' Returns 0 only when LoadBusParametersCon stored 1; a failed confirmation or a later
        ' error event gives -1.
        If m_LoadBusParResponse = 1 Then
            Return 0
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Checks the result of the load bus parameters request and setes the response variable for the confirm
    ''' </summary>
    ''' <param name="MailBox"></param>
    ''' <remarks></remarks>
    Private Sub LoadBusParametersCon(ByRef MailBox As ClsElneroNet.TBusParameter)

        ' A header result of 0 means success; any other value is stored as -1, which ends the wait
        ' in LoadBusParameter.
        If MailBox.Header.Result = 0 Then
            m_LoadBusParResponse = 1
        Else
            m_LoadBusParResponse = -1
        End If
    End Sub

    ''' <summary>
    ''' Initializes the board as master 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function InitDPMaster() As Integer
        Dim MailBox As New ClsElneroNet.TInitDPMaster
        Dim lResult As Integer
        ' Service 0 in group 8 is the master init request, confirmed under sub code 0 through
        ' InitDPMasterCon.
        MailBox.Header.Service = 0
        MailBox.Header.Group = 8
        MailBox.Baudrate = CByte(Baudrate)
        MailBox.DataControlTime = 2000
        MailBox.EnableClass2Server = 0
        MailBox.ErrorActionFlag = 0

        MailBox.HardwareRelease = 0
        MailBox.SoftwareRelease = 0
        ' The board joins the bus with the station address given to SetParameter. ConnectRequest
        ' later compares diagnosis byte 3 with this same address.
        MailBox.ThisStation = MasterAddress

        lResult = ClsElneroNet.VBSendRequestBlockInitMaster(m_Handle, MailBox)
        If lResult <> 0 Then
            ELNEROErrorEvent()
            Return lResult
        End If

        ' Cleared after sending, like the other result fields; the wait ends when InitDPMasterCon
        ' or an error event replaces the 0.
        m_InitDpMasterResponse = 0
        Do While m_InitDpMasterResponse = 0
            ' ------ Give board poll time (This should be called regularly from the main program) -----
            If Not PollResult() Then
                Return -1
            End If
        Loop
        ' On success the offset cursors restart at 0 for inputs and 1000 for outputs.
        ' LoadSlaveParameter then assigns slave offsets from these values afresh after each ring
        ' start.
        If m_InitDpMasterResponse = 1 Then
            ActualInputOffset = 0
            ActualOutputOffset = 1000
            Return 0
        Else
            Return -1
        End If
    End Function

    Private Sub InitDPMasterCon(ByRef MailBox As ClsElneroNet.TInitDPMaster)

        ' Result 0 sets 1, and anything else sets -1; InitDPMaster then resets the offset cursors
        ' only on 1.
        If MailBox.Header.Result = 0 Then
            m_InitDpMasterResponse = 1
        Else
            m_InitDpMasterResponse = -1
        End If
    End Sub
    ''' <summary>
    ''' Waits ofr the ring status to change into ring
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function WaitForInRing() As Integer
        Dim ErrorCode As Integer

        ' Polls ELNEROBoardPoll directly rather than PollResult, so the first nonzero poll code is
        ' returned to GoOnline as is. The loop ends when PhysicalEventCon handles an IN_RING
        ' event.
        Do While bInRing = False
            ErrorCode = ELNEROBoardPoll()
            If ErrorCode <> 0 Then
                Return ErrorCode
            End If
        Loop
        Return 0
    End Function


    ''' <summary>
    ''' Intiate connection request 
    ''' </summary>
    ''' <param name="address"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DPV1_Initiate(address As Integer) As Boolean
        ' The Boolean is inverted compared with other requests: True means the initiate failed and
        ' False means it succeeded.
        Dim MailBox As New ClsElneroNet.TDDLMInitiateReq
        Dim lResult As Integer

        MailBox.Header.Service = &H43
        MailBox.Header.Group = 8

        ' Connection handles are &H80 plus the slave address; for example, address 5 gives handle
        ' 133. The confirmation handlers subtract 128 to get back to 5. CByte raises an
        ' OverflowException for addresses above 127.
        MailBox.Handle = CByte(&H80 + (address))
        MailBox.RemAdd = CByte(address)
        MailBox.SendTimeOut = 500
        MailBox.FeaturesSupported = 1
        MailBox.ProfileFeaturesSupported = 0
        MailBox.ProfileIdentNumber = &H9700


        ' The additional address parameter block is a fixed 251-byte array, and only its first
        ' four bytes are filled.
        MailBox.AddAddrParam = New Byte(250) {}
        MailBox.AddAddrParam(0) = 0
        MailBox.AddAddrParam(1) = 2
        MailBox.AddAddrParam(2) = 0
        MailBox.AddAddrParam(3) = 2

        lResult = ClsElneroNet.VBSendRequestBlockInitiate(m_Handle, MailBox)
        If lResult <> 0 Then
            ELNEROErrorEvent()
            Return True
        End If

        ' Cleared after sending. DDLMInitiateCon sets it to 1, while a failed confirmation,
        ' AbortCon or an error event sets it to -1.
        m_Dpv1InitiateResponse = 0

        Do While m_Dpv1InitiateResponse = 0
            If Not PollResult() Then
                Return True
            End If
        Loop
        ' A result of 1 means connected, so False is returned. Every other outcome returns True.
        If m_Dpv1InitiateResponse = 1 Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Checks the message if the connection was successful and connects the data unit to the confirm response variable
    ''' </summary>
    ''' <param name="MailBox"></param>
    ''' <remarks></remarks>
    Private Sub DDLMInitiateCon(ByRef MailBox As ClsElneroNet.TDDLMInitiateCon)
        ' This handler is the only place that marks a slave connected.
        If MailBox.Header.Result = 0 Then
            ' Handle minus 128 recovers the slave address from the &H80-based handle scheme. For
            ' example, handle 133 sets entry 5.
            m_bVerbindung(MailBox.Handle - 128) = True ' verbunden
            ' The maximum data unit length stored here becomes the request length that DP_Read
            ' sends to this slave.
            m_iLenDataUnit(MailBox.Handle - 128) = MailBox.maxLenDataUnit
            m_Dpv1InitiateResponse = 1
        Else
            ' On failure the connection table is left untouched; only the result field reports the
            ' error.
            FNLMessage("Error in DDLMInitiateReqCon")
            m_Dpv1InitiateResponse = -1
        End If
    End Sub
    ''' <summary>
    ''' Disconnects the slave
    ''' </summary>
    ''' <param name="address"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function AbortRequest(address As Integer) As Boolean
        Dim MailBox As New ClsElneroNet.TDDLMAbort
        Dim lResult As Integer

        MailBox.Header.Service = &H44
        MailBox.Header.Group = 8

        ' Uses the same &H80 plus address handle as DPV1_Initiate, so AbortCon can clear the
        ' matching table entry.
        MailBox.Handle = CByte(&H80 + (address))
        MailBox.Instance = 0
        MailBox.Subnet = 0
        MailBox.DummyData = New Byte(250) {}
        lResult = ClsElneroNet.VBSendRequestBlockAbort(m_Handle, MailBox)
        If lResult <> 0 Then
            ELNEROErrorEvent()
            Return False
        End If
        ' ------ Wait for DDLMAbort.con
        Do While m_bVerbindung(address)
            If Not PollResult() Then
                Return False
            End If
        Loop
        ' True reflects only that the flag dropped; a nonzero abort result is not passed to the
        ' caller.
        Return True
    End Function

    ''' <summary>
    ''' Checks the message if the disconnection was successful and disconnects the data unit from the confirm response variable
    ''' </summary>
    ''' <param name="MailBox"></param>
    ''' <remarks></remarks>
    Private Sub AbortCon(ByRef MailBox As ClsElneroNet.TDDLMAbort)

        ' A failed abort is only logged, and the connection is still marked closed below.
        If MailBox.Header.Result <> 0 Then
            FNLMessage("Error in DDLMAbortClientReqCon")
        End If
        ' MyReceiveData becomes a two-byte array with the first dummy byte. A DP_Read that is
        ' ended by this abort reports that byte as its error code.
        ReDim MyReceiveData(1)
        MyReceiveData(0) = MailBox.DummyData(0)

        ' Setting the initiate and read fields to -1 ends a pending ConnectRequest or DP_Read. A
        ' pending DP_Write stops instead through its own check of the connection flag.
        m_Dpv1InitiateResponse = -1

        m_ReadConfirmation = -1
        m_bVerbindung(MailBox.Handle - 128) = False ' nicht verbunden
    End Sub
    ''' <summary>
    ''' Checks the message if the disconnection was successful and disconnects the data unit from the confirm response variable
    ''' </summary>
    ''' <param name="MailBox"></param>
    ''' <remarks></remarks>
    Private Sub ClosedCon(ByRef MailBox As ClsElneroNet.TDDLMAbort)

        ' Unlike AbortCon, this handler leaves every result field alone and only clears the
        ' connection flag. A pending DP_Write stops because its loop condition tests that flag.
        If MailBox.Header.Result <> 0 Then
            FNLMessage("Error, DDLMCloseClientReq")
        End If
        m_bVerbindung(MailBox.Handle - 128) = False ' nicht verbunden
    End Sub

    ''' <summary>
    ''' Reads data from a slave
    ''' </summary>
    ''' <param name="address"></param>
    ''' <param name="slot"></param>
    ''' <param name="Index"></param>
    ''' <returns>a byte array containing the parameter data from the slave</returns>
    ''' <remarks></remarks>
    Public Function DP_Read(address As Integer, Slot As Integer, Index As Integer, ByRef ErrResult As Integer) As Byte()
        FNLMessage("ReadRequest, Addresse:" & address & " Slot:" & Slot & " Index:" & Index)
        ' After data exchange has started, reads go as a Layer 2 SRD frame with four data bytes:
        ' marker &H5E, slot, index and a trailing &HEB. The reply is routed by its first data byte
        ' to ReadConLayer2.
        If bSimulateControl Then
            Dim Layer2 As New ClsElneroNet.TLayer2
            Dim lResult As Integer
            Layer2.Header.Service = &HF0
            Layer2.Header.Group = 8
            Layer2.DA = CByte(address)
            Layer2.SSAP = 51
            Layer2.DSAP = 51
            Layer2.Mode = 1
            Layer2.Length = 4
            Layer2.Data = New Byte(250) {}
            Layer2.Data(0) = &H5E
            Layer2.Data(1) = CByte(Slot)
            Layer2.Data(2) = CByte(Index)
            Layer2.Data(3) = &HEB
            ' Cleared before sending, so ELNEROErrorEvent on a failed send leaves -1.
            m_ReadConfirmation = 0
            lResult = ClsElneroNet.VBSendRequestBlockLayer2(m_Handle, Layer2)
            If lResult <> 0 Then
                ELNEROErrorEvent()
                ErrResult = -1
                Return Nothing
            End If
        Else
            ' DPV1 read through the connection opened by DPV1_Initiate. The reply under sub code
            ' 64 is passed to ReadCon.
            Dim MailBox As New ClsElneroNet.TDDLMParameter
            Dim lResult As Integer

            MailBox.Header.Service = &H40
            MailBox.Header.Group = 8

            MailBox.Handle = CByte(&H80 + (address))
            MailBox.SlotNumber = CByte(Slot)
            MailBox.Index = CByte(Index)
            ' The requested length is the data unit size stored at initiate. For an address never
            ' initiated, the entry is still 0.
            MailBox.Length = CByte(m_iLenDataUnit(address))
            MailBox.data = New Byte(250) {}

            m_ReadConfirmation = 0
            lResult = ClsElneroNet.VBSendRequestBlockParameter(m_Handle, MailBox)
            If lResult <> 0 Then
                ELNEROErrorEvent()
                ErrResult = -1
                Return Nothing
            End If
        End If

        ' Both branches share this wait, because ReadCon and ReadConLayer2 both report through
        ' m_ReadConfirmation.
        Do While m_ReadConfirmation = 0
            If Not PollResult() Then
                ErrResult = -1
                Return Nothing
            End If
        Loop
        If m_ReadConfirmation = 1 Then
            ErrResult = 0
            Return MyReceiveData
        Else
            ' On failure, byte 0 of MyReceiveData is the error code. Depending on the source, it
            ' is the Index from ReadCon, Data(2) from ReadConLayer2 or the dummy byte from
            ' AbortCon. For example, a rejected read of index 7 gives ErrResult 7.
            ErrResult = MyReceiveData(0)
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Checks if the request was successful and copies the received data into the return data array
    ''' </summary>
    ''' <param name="MailBox"></param>
    ''' <remarks></remarks>
    Private Sub ReadCon(ByRef MailBox As ClsElneroNet.TDDLMParameter)

        Dim i As Integer
        ' Exactly Length bytes are copied from the mailbox into a new MyReceiveData array, which
        ' DP_Read then returns as is.
        If MailBox.Header.Result = 0 Then
            ' A successful confirmation with zero length gives an empty array.
            If MailBox.Length > 0 Then
                ReDim MyReceiveData(MailBox.Length - 1)

                For i = 0 To MailBox.Length - 1
                    MyReceiveData(i) = MailBox.data(i)
                Next
                m_ReadConfirmation = 1
            Else
                MyReceiveData = New Byte() {}
                m_ReadConfirmation = 1
            End If
        Else
            ' Any result other than 0, 9 among them, gives Index as the only byte and confirmation -1.
            ReDim MyReceiveData(0)
            MyReceiveData(0) = MailBox.Index
            m_ReadConfirmation = -1
        End If

    End Sub


    Private Sub ReadConLayer2(ByRef MailBox As ClsElneroNet.TLayer2)
        Dim i As Integer
        ' Marker &HDE flags an error reply, and its Data(2) byte becomes the error code that
        ' DP_Read reports.
        If MailBox.Data(0) = &HDE Then 'Error in Layer2Con
            ReDim MyReceiveData(0)
            MyReceiveData(0) = MailBox.Data(2)
            m_ReadConfirmation = -1
        Else
            ' A good reply holds its payload length in Data(3), with the payload starting at
            ' Data(4). For example, Length 8 and Data(3) = 4 give a 4-byte result taken from
            ' Data(4) to Data(7).
            ReDim MyReceiveData(MailBox.Data(3) - 1)
            For i = 4 To MailBox.Length - 1
                MyReceiveData(i - 4) = MailBox.Data(i)
            Next
            m_ReadConfirmation = 1
        End If
    End Sub

    ''' <summary>
    ''' Writes data to a slave
    ''' </summary>
    ''' <param name="address"></param>
    ''' <param name="slot"></param>
    ''' <param name="Index"></param>
    ''' <param name="Daten"></param>
    ''' <remarks></remarks>
    Public Sub DP_Write(address As Integer, Slot As Integer, Index As Integer, Daten As Byte(), ByRef ErrResult As Integer)
        Dim i As Integer
        Dim lResult As Integer
        FNLMessage("WriteRequest, Addresse:" & address & " Slot:" & Slot & " Index:" & Index)
        ' In data exchange mode, writes go as a Layer 2 frame made of marker &H5F, slot, index,
        ' byte count, then the data. The reply is routed by marker &H5F or &HDF to WriteConLayer2.
        If bSimulateControl Then
            Dim Layer2 As New ClsElneroNet.TLayer2
            Layer2.Header.Service = &HF0
            Layer2.Header.Group = 8
            Layer2.DA = CByte(address)
            Layer2.SSAP = 51
            Layer2.DSAP = 51
            Layer2.Mode = 1
            ' The frame length is the data count plus 4. For example, 2 data bytes give Length 6,
            ' in Data(0) to Data(5).
            Layer2.Length = CByte(3 + Daten.Length + 1)
            Layer2.Data = New Byte(250) {}
            Layer2.Data(0) = &H5F
            Layer2.Data(1) = CByte(Slot)
            Layer2.Data(2) = CByte(Index)
            Layer2.Data(3) = CByte(Daten.Length)
            For i = 0 To Daten.Length - 1
                Layer2.Data(4 + i) = Daten(i)
            Next
            m_WriteConfirmation = 0
            lResult = ClsElneroNet.VBSendRequestBlockLayer2(m_Handle, Layer2)
            If lResult <> 0 Then
                ELNEROErrorEvent()
                ErrResult = -1
                Exit Sub
            End If
        Else
            Dim MailBox As New ClsElneroNet.TDDLMParameter

            MailBox.Header.Service = &H41
            MailBox.Header.Group = 8

            MailBox.Handle = CByte(&H80 + (address))
            MailBox.SlotNumber = CByte(Slot)
            MailBox.Index = CByte(Index)
            ' The write length is the caller's data count, not the stored data unit size used by
            ' DP_Read.
            MailBox.Length = CByte(Daten.Length)
            MailBox.data = New Byte(250) {}
            For i = 0 To Daten.Length - 1
                MailBox.data(i) = Daten(i)
            Next

            m_WriteConfirmation = 0

            lResult = ClsElneroNet.VBSendRequestBlockParameter(m_Handle, MailBox)
            If lResult <> 0 Then
                ELNEROErrorEvent()
                ErrResult = -1
                Exit Sub
            End If
        End If

        ' The wait also ends when the slave's connection flag drops, through AbortCon or
        ' ClosedCon. If the address is not marked connected at all, the loop does not run and
        ' ErrResult becomes -1.
        Do While (m_WriteConfirmation = 0) And m_bVerbindung(address)
            If Not PollResult() Then
                ErrResult = -1
                Exit Sub
            End If
        Loop
        ' Outcomes in order: confirmed success gives 0, a lost connection gives -1, and otherwise
        ' the error byte stored by WriteCon or WriteConLayer2 is returned.
        If m_WriteConfirmation = 1 Then
            ErrResult = 0
        ElseIf m_bVerbindung(address) = False Then
            ErrResult = -1
        Else
            ErrResult = MyReceiveData(0)
        End If
    End Sub
    ''' <summary>
    ''' Checks the message if the write request was successful and sets the write confirm response variable
    ''' </summary>
    ''' <param name="MailBox"></param>
    ''' <remarks></remarks>
    Private Sub WriteCon(ByRef MailBox As ClsElneroNet.TDDLMParameter)

        ' Result 9 and every other nonzero result store the request's Index byte as the error code
        ' and set -1.
        If MailBox.Header.Result = 0 Then
            m_WriteConfirmation = 1
        ElseIf MailBox.Header.Result = &H9 Then
            ReDim MyReceiveData(0)
            MyReceiveData(0) = MailBox.Index
            m_WriteConfirmation = -1
        Else
            ReDim MyReceiveData(0)
            MyReceiveData(0) = MailBox.Index
            m_WriteConfirmation = -1
        End If

    End Sub


    Private Sub WriteConLayer2(ByRef MailBox As ClsElneroNet.TLayer2)

        ' Marker &HDF flags a failed write; Data(2) is stored as the error code. Any other reply
        ' routed here counts as success.
        If MailBox.Data(0) = &HDF Then 'Error in Layer2Con
            ReDim MyReceiveData(0)
            MyReceiveData(0) = MailBox.Data(2)
            m_WriteConfirmation = -1
        Else
            m_WriteConfirmation = 1
        End If
    End Sub


    ''' <summary>
    ''' Loads the slave configuration parameters into the board
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadSlaveParameter(Addresse As Integer, Prm As List(Of Integer), Cfg As List(Of Integer), IdentNumber As Integer, inlen As Integer, outlen As Integer, ByRef InOffset As Integer, ByRef OutOffset As Integer) As Boolean

        Dim i As Integer
        Dim lResult As Integer
        Dim MailBox As New ClsElneroNet.TLoadSlaveParameters

        ' Service 1 in group 8 loads one slave's parameters; the confirmation under sub code 1
        ' goes to LoadSlaveParamCon.
        MailBox.Header.Service = 1
        MailBox.Header.Group = 8

        MailBox.SlaveAddress = CByte(Addresse)
        MailBox.IdentNumber = CUShort(IdentNumber)

        MailBox.SLFlag = &H80
        MailBox.WDFact1 = 100
        MailBox.WDFact2 = 10
        MailBox.FreezeRequested = 0
        MailBox.SyncRequested = 0

        MailBox.MinSlaveInterval = 250
        MailBox.GroupIdent = 0
        MailBox.MaxDiagLength = 70

        ' (x + 1) And &HFFFE rounds an odd cursor up to the next even value and keeps an even one.
        ' For example, after a first slave with 3 input bytes at offset 0, the cursor is 3, so the
        ' next slave starts at 4.
        ActualInputOffset = (ActualInputOffset + 1) And &HFFFE
        ActualOutputOffset = (ActualOutputOffset + 1) And &HFFFE
        MailBox.OffsetInputs = CShort(ActualInputOffset)
        MailBox.OffsetOutputs = CShort(ActualOutputOffset)
        ' The assigned offsets go back to the caller, and each cursor then advances by this
        ' slave's length. The next call places its slave after this area.
        InOffset = ActualInputOffset
        OutOffset = ActualOutputOffset
        ActualInputOffset += inlen
        ActualOutputOffset += outlen

        MailBox.UserPrmLength = CByte(Prm.Count)
        MailBox.ConfigLength = CByte(Cfg.Count)

        ' The shared buffer holds the Cfg bytes first and the Prm bytes right after them.
        ' UserPrmLength and ConfigLength tell the board where one part ends.
        MailBox.ConfigAndUserPrmData = New Byte(250) {}
        For i = 0 To Cfg.Count - 1
            MailBox.ConfigAndUserPrmData(i) = CByte(Cfg(i))
        Next
        For i = 0 To Prm.Count - 1
            MailBox.ConfigAndUserPrmData(Cfg.Count + i) = CByte(Prm(i))
            If (i = 0) Then
                ' Only the first Prm byte has bit 2 cleared; for example, &H0C becomes &H08. All
                ' other bytes are copied unchanged.
                MailBox.ConfigAndUserPrmData(Cfg.Count + i) = CByte(MailBox.ConfigAndUserPrmData(Cfg.Count + i) And &HFB)
            End If
        Next

        ' Cleared before sending, and set back to 0 after a send error, which undoes the -1 from
        ' ELNEROErrorEvent.
        m_LoadSlaveParConfirmation = 0
        lResult = ClsElneroNet.VBSendRequestBlockSlavePar(m_Handle, MailBox)
        If lResult <> 0 Then
            ELNEROErrorEvent()
            m_LoadSlaveParConfirmation = 0
            Return False
        End If

        Do While m_LoadSlaveParConfirmation = 0
            ' ------ Give board poll time
            If Not PollResult() Then
                Return False
            End If
        Loop
        ' True only when LoadSlaveParamCon stored 1.
        If m_LoadSlaveParConfirmation = 1 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Verifies the response from the "load slave parameters" request
    ''' </summary>
    ''' <param name="MailBox"></param>
    ''' <remarks></remarks>
    Private Sub LoadSlaveParamCon(ByRef MailBox As ClsElneroNet.TLoadSlaveParameters)

        If MailBox.Header.Result = 0 Then
            m_LoadSlaveParConfirmation = 1
        Else
            FNLMessage("Error, Load Slave Parameters")
            m_LoadSlaveParConfirmation = -1
        End If
    End Sub

    ''' <summary>
    ''' Starts data exchange  
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function StartDataExchange() As Boolean

        ' Requests use the DPV1 path while a start is in progress and after it fails; the Layer 2
        ' path is enabled only on success below.
        bSimulateControl = False
        Dim MailBox As New ClsElneroNet.TMailboxData
        Dim lResult As Integer
        MailBox.Header.Service = 2 ' StartDataExchange
        MailBox.Header.Group = 8
        MailBox.data = New Byte(250) {}

        lResult = ClsElneroNet.VBSendRequestBlockData(m_Handle, MailBox)
        If lResult <> 0 Then
            ELNEROErrorEvent()
            Return False
        End If

        ' On success StartDataExchangeCon does not set this field; it sends OUTPUTS_ARE_OK
        ' instead. The wait therefore spans two confirmations and ends in OutputsAreOKCon.
        m_StartDataExConfirmation = 0 ' wait

        ' Resetting the counter gives each start its own budget of OUTPUTS_ARE_OK resends.
        m_StartDataExCounter = 0
        Do While m_StartDataExConfirmation = 0
            ' ------ Give board poll time
            If Not PollResult() Then
                Return False
            End If
        Loop
        If m_StartDataExConfirmation = 1 Then
            bSimulateControl = True
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Verifies the response from the start data exchange request and starts the process data area
    ''' </summary>
    ''' <param name="MailBox"></param>
    ''' <remarks></remarks>
    Private Sub StartDataExchangeCon(ByRef MailBox As ClsElneroNet.TMailboxData)
        If MailBox.Header.Result = 0 Then
            Dim j As Integer
            Dim MyMailBox As ClsElneroNet.TMailboxData
            Dim Status As Integer
            Dim newBuffer As String

            ' Both branches append a zero character, and j runs from 0 to 2000 inclusive, so the
            ' buffer is 2001 zero characters. It is written at process data offset 0 before
            ' outputs are declared OK.
            newBuffer = ""
            j = 0
            Do
                If (j >= 1030 And j < 1034) Then
                    newBuffer = newBuffer & Chr(&H0)
                Else
                    newBuffer = newBuffer & Chr(&H0)
                End If
                j += 1
            Loop While j <= 2000

            Status = ClsElneroNet.PutProcessDataEx(m_Handle, 0, CUShort(newBuffer.Length), newBuffer, 0)
            If Status <> 0 Then
                ELNEROErrorEvent()
                Exit Sub
            End If
            ' Service 4 is OUTPUTS_ARE_OK. It is sent from inside the poll, and its confirmation
            ' is handled by OutputsAreOKCon on a later poll.
            MyMailBox = New ClsElneroNet.TMailboxData
            MyMailBox.Header.Service = 4
            MyMailBox.Header.Group = 8
            MyMailBox.data = New Byte(250) {}
            Status = ClsElneroNet.VBSendRequestBlockData(m_Handle, MyMailBox)
            If Status <> 0 Then
                ELNEROErrorEvent()
                m_StartDataExConfirmation = -1
            End If
        Else
            FNLMessage("Error, Outputs Are OK")
            m_StartDataExConfirmation = -1
        End If
    End Sub

    ''' <summary>
    ''' Checks the response and sends the "outputs are ok" to the board until the slave accepts it
    ''' </summary>
    ''' <param name="MailBox"></param>
    ''' <remarks></remarks>
    Private Sub OutputsAreOKCon(ByRef MailBox As ClsElneroNet.TMailboxData)
        ' Result 0 completes StartDataExchange.
        If MailBox.Header.Result = 0 Then
            m_StartDataExConfirmation = 1
        ElseIf (MailBox.Header.Result = &H2) Then

            ' Result 2 makes this handler sleep 200 ms on the polling thread and resend, up to 10
            ' times. The 11th refusal gives -1, after 11 sleeps, which is 2.2 s spent sleeping.
            Threading.Thread.Sleep(200)
            If m_StartDataExCounter < 10 Then
                m_StartDataExCounter += 1
                Dim MyMailBox As New ClsElneroNet.TMailboxData
                MyMailBox.Header.Service = 4
                MyMailBox.Header.Group = 8
                MyMailBox.data = New Byte(250) {}
                Dim lResult As Integer = ClsElneroNet.VBSendRequestBlockData(m_Handle, MyMailBox)
                If lResult <> 0 Then
                    ELNEROErrorEvent()
                    m_StartDataExConfirmation = -1
                End If
            Else
                m_StartDataExConfirmation = -1
            End If
        Else
            m_StartDataExConfirmation = -1
        End If
    End Sub

    ''' <summary>
    ''' Checks if the slave is available using the get diag data request
    ''' </summary>
    ''' <param name="Address"></param>
    ''' <param name="ErrResult"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDiag(Address As Integer, ByRef ErrResult As Integer) As Byte()
        Dim lResult As Integer
        Dim MailBox As New ClsElneroNet.TGetDiag
        ' Service &H60 requests slave diagnosis; the reply under sub code 96 goes to GetDiag_con.
        MailBox.Header.Service = &H60
        MailBox.Header.Group = 8
        MailBox.Station = CByte(Address)

        lResult = ClsElneroNet.VBSendRequestBlockDiag(m_Handle, MailBox)
        If lResult <> 0 Then
            ELNEROErrorEvent()
            ErrResult = -1
            Return Nothing
        End If

        ' Cleared only after a successful send. On a failed send the function has already
        ' returned, with the field left at -1.
        m_GetDiagConfirmation = 0
        Do While m_GetDiagConfirmation = 0
            ' ------ Give board poll time
            If Not PollResult() Then
                ErrResult = -1
                Return Nothing
            End If
        Loop
        If m_GetDiagConfirmation = 1 Then
            ErrResult = 0
            Return MyReceiveData
        End If
        ' On failure byte 0 carries either the header result or 255 for an empty diagnosis, as set
        ' by GetDiag_con.
        ErrResult = MyReceiveData(0)
        Return Nothing
    End Function
    Private Sub GetDiag_con(ByRef MailBox As ClsElneroNet.TGetDiag)

        Dim i As Integer
        ' Only the results e_FNL_conf_result names DATA_LOW and DATA_HIGH count as a delivered
        ' diagnosis. Result 0 takes the failure branch below.
        If MailBox.Header.Result = &H20 Or MailBox.Header.Result = &H30 Then
            If MailBox.Length > 0 Then
                ReDim MyReceiveData(MailBox.Length - 1)
                For i = 0 To MailBox.Length - 1
                    MyReceiveData(i) = MailBox.Data(i)
                Next
                m_GetDiagConfirmation = 1
            Else
                ReDim MyReceiveData(0)
                ' An empty diagnosis is reported as error byte 255, the value of MAX_STRING_LEN.
                MyReceiveData(0) = MAX_STRING_LEN
                m_GetDiagConfirmation = -1
            End If
        Else
            ReDim MyReceiveData(0)
            MyReceiveData(0) = MailBox.Header.Result
            m_GetDiagConfirmation = -1
        End If
    End Sub

    ''' <summary>
    ''' Polling function triggers the board poll and returns TRUE if the message poll was successfull.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PollResult() As Boolean
        Dim MessageCode As Integer
        MessageCode = ELNEROBoardPoll()
        ' True only for poll code 0. Every wait loop that uses PollResult stops with failure on
        ' any other code.
        If MessageCode = 0 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' clears all confirm responses in case of an error
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ELNEROErrorEvent()
        ' Runs on failed sends and on failed receive-block fetches in ELNEROBoardPoll. Setting
        ' every field to -1 ends whichever wait is running, even one unrelated to the error.
        m_LoadBusParResponse = -1
        m_InitDpMasterResponse = -1
        m_Dpv1InitiateResponse = -1
        m_ReadConfirmation = -1
        m_WriteConfirmation = -1
        m_LoadSlaveParConfirmation = -1
        m_StartDataExConfirmation = -1
        m_GetDiagConfirmation = -1
    End Sub
    ''' <summary>
    ''' Physical event: updates the ring status
    ''' </summary>
    ''' <param name="Service"></param>
    ''' <remarks></remarks>
    Private Sub PhysicalEventCon(ByRef Service As Byte)
        Select Case Service
            Case e_FNL_phy_events.NOT_SYN
                bInRing = False
            ' TIME_OUT leaves the ring status unchanged, and so does any event code not listed.
            Case e_FNL_phy_events.TIME_OUT
            Case e_FNL_phy_events.DUPLICATE_ADDRESS
                bInRing = False
            Case e_FNL_phy_events.IN_RING
                bInRing = True
            Case e_FNL_phy_events.OUT_OF_RING
                bInRing = False
            Case e_FNL_phy_events.FAULTY_TRANSCEIVER
                bInRing = False
        End Select
    End Sub

    ''' <summary>
    ''' Polls the MRP board to check for new events
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ELNEROBoardPoll() As Integer
        Dim lResult As Integer
        Dim HandleNr As UShort = m_Handle
        Dim CmdCode As Integer
        Dim SubCmdCode As Integer
        Dim Len1 As Integer
        Dim i As Integer

        ' At most one received block is handled per call, so each wait loop iteration processes
        ' one message.
        lResult = ClsElneroNet.VBCheckReceiveBlock(HandleNr, CmdCode, SubCmdCode)
        ' ------ no error ------
        If (lResult = 0) And (CmdCode <> &HFFFF) And (SubCmdCode <> &HFFFF) Then 'reveived message type 8
            FNLMessage("ELNEROBoardPoll: Group:" & CmdCode & "  Service:" & SubCmdCode)
            ' Command code 194 carries physical events and 136 carries service confirmations,
            ' which are sorted by their sub code.
            Select Case CmdCode ' ------ Group must be 8
                Case 194 ' FNL_EVENT_DESCR-200e6000-c2 ' PHY
                    Dim MyMailBox As New ClsElneroNet.TMailboxData
                    lResult = ClsElneroNet.VBGetReceiveBlockData(m_Handle, MyMailBox, Len1, 240)
                    ' The header's Service byte carries the physical event code, which drives
                    ' bInRing.
                    PhysicalEventCon(MyMailBox.Header.Service)

                Case 136 ' FNL_EVENT_DESCR-200e6000-88
                    Select Case SubCmdCode 'FNL Service
                        Case 10 ' LOAD_BUS_PARAMETER-200e6000-88-a
                            Dim MailBox As New ClsElneroNet.TBusParameter
                            lResult = ClsElneroNet.VBGetReceiveBlockBusPar(m_Handle, MailBox, Len1, 240)
                            ' The same pattern holds for each confirmation: a good fetch calls the
                            ' matching handler, and a failed fetch sets every result field to -1.
                            ' Its nonzero code is also returned, so PollResult fails.
                            If lResult = 0 Then
                                LoadBusParametersCon(MailBox)
                            Else
                                ELNEROErrorEvent()
                            End If
                        Case 0 ' INIT_DP_MASTER-200e6000-88-0
                            Dim MailBox As New ClsElneroNet.TInitDPMaster
                            lResult = ClsElneroNet.VBGetReceiveBlockInitMaster(m_Handle, MailBox, Len1, 240)
                            If lResult = 0 Then
                                InitDPMasterCon(MailBox)
                            Else
                                ELNEROErrorEvent()
                            End If
                        Case 1 ' LOAD_SLAVE_PARAMETER-200e6000-88-1
                            Dim MailBox As New ClsElneroNet.TLoadSlaveParameters
                            lResult = ClsElneroNet.VBGetReceiveBlockSlavePar(m_Handle, MailBox, Len1, 240)
                            If lResult = 0 Then
                                LoadSlaveParamCon(MailBox)
                            Else
                                ELNEROErrorEvent()
                            End If
                        Case 2 ' START_DATA_EXCHANGE-200e6000-88-2
                            Dim MailBox As New ClsElneroNet.TMailboxData
                            lResult = ClsElneroNet.VBGetReceiveBlockData(m_Handle, MailBox, Len1, 240)
                            If lResult = 0 Then
                                StartDataExchangeCon(MailBox)
                            Else
                                ELNEROErrorEvent()
                            End If
                        Case 4 ' OUTPUTS_ARE_OK-200e6000-88-4
                            Dim MailBox As New ClsElneroNet.TMailboxData
                            lResult = ClsElneroNet.VBGetReceiveBlockData(m_Handle, MailBox, Len1, 240)
                            If lResult = 0 Then
                                OutputsAreOKCon(MailBox)
                            Else
                                ELNEROErrorEvent()
                            End If
                        Case 67 '&H43 ' DDLM_INITIATE_CLIENT-200e6000-88-43
                            Dim MailBox As New ClsElneroNet.TDDLMInitiateCon
                            lResult = ClsElneroNet.VBGetReceiveBlockInitiate(m_Handle, MailBox, Len1, 240)
                            If lResult = 0 Then
                                DDLMInitiateCon(MailBox)
                            Else
                                ELNEROErrorEvent()
                            End If
                        Case 64 '&H40 ' DDLM_READ_CLIENT-200e6000-88-40 ' Leseauftraege nach Index
                            Dim MailBox As New ClsElneroNet.TDDLMParameter
                            lResult = ClsElneroNet.VBGetReceiveBlockParameter(m_Handle, MailBox, Len1, 240)
                            If lResult = 0 Then
                                ' The hex dump is built only for successful reads and is then
                                ' discarded by FNLMessage.
                                If MailBox.Header.Result = 0 Then
                                    Dim strl As String

                                    strl = "Readcon:" & Len1 & " "
                                    strl = strl & Hex(MailBox.Header.Service) & " "
                                    strl = strl & Hex(MailBox.Header.Group) & " "
                                    strl = strl & Hex(MailBox.Header.Result) & " "
                                    strl = strl & Hex(MailBox.Header.CommandID) & " "

                                    For i = 0 To MailBox.Length - 1
                                        strl = strl & Hex(MailBox.data(i)) & " "
                                    Next
                                    FNLMessage(strl)
                                End If
                                ReadCon(MailBox)
                            Else
                                ELNEROErrorEvent()
                            End If

                        Case 65 '&H41 ' DDLM_WRITE_CLIENT-200e6000-88-41 ' Schreibauftraege nach Index
                            Dim MailBox As New ClsElneroNet.TDDLMParameter
                            lResult = ClsElneroNet.VBGetReceiveBlockParameter(m_Handle, MailBox, Len1, 240)
                            If lResult = 0 Then
                                WriteCon(MailBox)
                            Else
                                ELNEROErrorEvent()
                            End If
                        Case 68 '&H44 ' DDLM_ABORT_CLIENT-200e6000-88-44 ' DDLM Client Abort
                            Dim MailBox As New ClsElneroNet.TDDLMAbort
                            lResult = ClsElneroNet.VBGetReceiveBlockAbort(m_Handle, MailBox, Len1, 240)
                            If lResult = 0 Then
                                AbortCon(MailBox)
                            Else
                                ELNEROErrorEvent()
                            End If
                        Case 69 '&H45 ' DDLM_CLOSED_CLIENT-200e6000-88-45 ' The client connection was closed
                            Dim MailBox As New ClsElneroNet.TDDLMAbort
                            lResult = ClsElneroNet.VBGetReceiveBlockAbort(m_Handle, MailBox, Len1, 240)
                            If lResult = 0 Then
                                ClosedCon(MailBox)
                            Else
                                ELNEROErrorEvent()
                            End If

                        Case 96 '&H60 ' SLAVE_DIAG-200e6000-88-60
                            Dim MailBox As New ClsElneroNet.TGetDiag
                            lResult = ClsElneroNet.VBGetReceiveBlockDiag(m_Handle, MailBox, Len1, 240)
                            If lResult = 0 Then
                                GetDiag_con(MailBox)
                            Else
                                ELNEROErrorEvent()
                            End If
                        Case &HF0 ' SRD_REQUEST-200e6000-88-f0
                            Dim Mailbox As New ClsElneroNet.TLayer2
                            lResult = ClsElneroNet.VBGetReceiveBlockLayer2(m_Handle, Mailbox, Len1, 240)
                            If lResult = 0 Then

                                ' Layer 2 replies are routed by their first data byte. &H5E and
                                ' &HDE go to the read handler, and &H5F and &HDF go to the write
                                ' handler. Any other marker is ignored, and a pending read or
                                ' write keeps waiting.
                                Select Case Mailbox.Data(0)
                                    Case &H5E ' PROFIsafe_ReadRequest-200e6000-88-f0-94-5e
                                        ReadConLayer2(Mailbox)
                                    Case &H5F ' PROFIsafe_WriteRequest-200e6000-88-f0-95-5f
                                        WriteConLayer2(Mailbox)
                                    Case &HDE ' ReadErrorPositive -200e6000-88-f0-ef-de
                                        ReadConLayer2(Mailbox)
                                    Case &HDF ' ReadErrorNegative -200e6000-88-f0-25-df
                                        WriteConLayer2(Mailbox)
                                    Case Else

                                End Select

                            Else
                                ELNEROErrorEvent()
                            End If
                        Case Else
                            Dim MailBox As New ClsElneroNet.TMailboxData
                            ' The unknown block is still fetched so it is removed. The message box
                            ' then blocks the calling thread, and so any wait loop, until it is
                            ' dismissed.
                            lResult = ClsElneroNet.VBGetReceiveBlockData(m_Handle, MailBox, Len1, 240)
                            MsgBox("Unknown Message:" & Str(CmdCode) & "  " & Str(SubCmdCode))
                    End Select
                Case Else
                    Dim MailBox As New ClsElneroNet.TMailboxData
                    lResult = ClsElneroNet.VBGetReceiveBlockData(m_Handle, MailBox, Len1, 240)
                    MsgBox("Unknown Message:" & Str(CmdCode) & "  " & Str(SubCmdCode))
            End Select
        End If
        ' Returns the last library code from this call. After a successful fetch and handler run,
        ' that code is 0.
        ELNEROBoardPoll = lResult
    End Function

#Region "Outputs Data"

    ''' <summary>
    ''' Writes process data to the board buffer
    ''' </summary>
    ''' <param name="bytes"></param>
    ''' <param name="offset"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WriteProcessData(ByRef bytes As Byte(), offset As Integer) As Boolean
        Dim i As Integer
        Dim Status As Integer
        Dim newBuffer As String

        newBuffer = ""
        ' Each byte becomes one character through Chr, in order, to build the string that
        ' PutProcessDataEx takes.
        For i = 0 To bytes.Length - 1
            newBuffer &= Chr(bytes(i))
        Next
        ' A zero character is appended, but only the data bytes are written; for example, 4
        ' bytes at offset 1000 cover offsets 1000 to 1003.
        newBuffer &= Chr(0)

        ' The offset is converted with CUShort, which raises an OverflowException outside 0 to
        ' 65535. Offsets come from LoadSlaveParameter's OutOffset, which starts at 1000.
        Status = ClsElneroNet.PutProcessDataEx(Me.m_Handle, CUShort(offset), CUShort(newBuffer.Length - 1), newBuffer, 0)

        ' True only when PutProcessDataEx returns 0.
        If Status = 0 Then
            Return True
        Else
            Return False
        End If
    End Function


#End Region

End Class
