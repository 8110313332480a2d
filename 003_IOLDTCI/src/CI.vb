Public Interface CI

    ''' <summary>
    ''' Values are explicit and not sequential. Any numeric conversion depends on them, so members
    ''' may be reordered but must keep their numbers.
    ''' </summary>
    Enum eConfiguredMode
        NC = 0
        IOLINK_OP = 12
        IOLINK_FALLBACK = 13
        IOLINK_PO = 1
        IOLINK_PO_FALLBACK = 10
        IOLINK_OP_FALLBACK = 11
        SIO_INPUT = 3
        SIO_OUTPUT = 4
        SIO_INOUT = 5
        ' The names the master, project, tool-calling and main parts use, by meaning
        inactive = NC : DISABLED = NC : portNotUse = NC : Not_Configured = NC : Not_Used = NC
        PortDeactivated = NC : AllDeActivated = NC : DeactivatedIOL = NC : Undefined = NC
        standardInput = SIO_INPUT : DI = SIO_INPUT : Digital_Input = SIO_INPUT : DIC_Input = SIO_INPUT
        Digital_Input_Module = SIO_INPUT
        standardOutput = SIO_OUTPUT : [DO] = SIO_OUTPUT : Digital_Output = SIO_OUTPUT
        SIO = SIO_INOUT
        IOL_COM1 = IOLINK_PO : IOL_COM2 = IOLINK_OP : IOL_COM3 = IOLINK_FALLBACK
        IOL_Visit = IOLINK_PO_FALLBACK : SIO_and_IOL = IOLINK_OP_FALLBACK
        IOL_MANUAL = IOLINK_OP : ManualConfiguration = IOLINK_OP : ConfPort = IOLINK_OP
        ReadParamAndConfigPort = IOLINK_OP : PortModeDEVICECOMREADY = IOLINK_OP : IO_Link = IOLINK_OP
        IOL_AUTOSTART = IOLINK_PO : AutoIdentification = IOLINK_PO : IOL_Auto = IOLINK_PO
        IOL_Automatic = IOLINK_PO
        Auto_SIO = IOLINK_FALLBACK : IO_Link_SIO = IOLINK_FALLBACK
        IOLNonStandardPort = 20
        Comm_Error = 21
        EventCapture = 22
        Safety = 23
        smartSensorMode1 = 24
        DEVICEINPUT16bytes = 25
    End Enum
    ''' <summary>
    ''' Details of the vendor-specific port modes that have none.
    ''' </summary>
    Enum eConfiguredModeDetails
        Not_Used_No_Details = 0
        Comm_Error_No_Details = 0
    End Enum
    Enum eDSState
        unknown = 0
        empty = 1
        valid = 2
        Disabled = 3
        None = unknown
    End Enum
    ''' <summary>
    ''' Mixes small status values (0, 1, 2) with &amp;H80 and &amp;HFF. Compare by equality, not by
    ''' bit tests, because &amp;HFF contains &amp;H80.
    ''' </summary>
    Enum eDeviceConnected
        nc = 0
        preoperate = &H80
        operate = &HFF
        unknown = 1
        noMasterConnection = 2
        SIO = 3
        ' The names the master, device and main parts use
        NotConnected = nc : not_Connected = nc : [None] = nc : No = nc : offline = nc
        Initialized = unknown : UNDEFINED = unknown
        tryToConnect = preoperate : inComing = preoperate
        online = operate : COM = operate : Yes = operate
        noBaudrate = noMasterConnection
    End Enum
    ''' <summary>
    ''' The numbers match the DSCOMMAND note in eCommCommand: 1 upload, 2 download, 3 clear.
    ''' </summary>
    Enum eDSCommand
        UPLOAD = 1
        DOWNLOAD = 2
        CLEAR = 3
        DSDownloadNewDataStorage = DOWNLOAD
    End Enum
    ''' <summary>
    ''' ENABLED is &amp;H81 Or &amp;H82, so it carries both the UPLOAD and DOWNLOAD bits. DISABLED
    ''' is the only value without &amp;H80.
    ''' </summary>
    Enum eDSConfigure
        DISABLED = 0
        ENABLED = &H83
        UPLOAD = &H81
        DOWNLOAD = &H82
        ' The vendor names of the tool-calling part and the master part, by meaning
        UNDEFINED = DISABLED : NoStorage = DISABLED : ConfigDisabled = DISABLED : NA_Dummy = DISABLED
        Upload_and_Download = ENABLED : downloadAndStore = ENABLED : ActivatedByMaster = ENABLED
        RestoreParallel_En_DS_Incompatible_Dev = ENABLED : Auto_Detect = ENABLED
        Download_active = ENABLED : AutoBackupUseIfAvailable = ENABLED
        DSCMinVerifyDSSize = ENABLED : DSCMinVerify = ENABLED : DSCMaxVerifyDSSize = ENABLED
        Download_inactive = UPLOAD : DownloadDisabled = UPLOAD
        UploadDisabled = DOWNLOAD
    End Enum
    ''' <summary>
    ''' ALL is 0, so it cannot be found with a bit test against the other types.
    ''' </summary>
    Enum eEventType
        [ERR] = &H30
        [WARNING] = &H20
        [MESSAGE] = &H10
        [ALL] = &H0
        IOLInformation = [MESSAGE]
    End Enum
    ''' <summary>
    ''' APPEARS is SINGLESHOT Or DISAPPEARS (&amp;H40 Or &amp;H80 = &amp;HC0).
    ''' </summary>
    Enum eEventMode
        SINGLESHOT = &H40
        APPEARS = &HC0
        DISAPPEARS = &H80
    End Enum
    Enum eCOM
        COM1 = 0
        COM2 = 1
        COM3 = 2
    End Enum
    Enum eEventInstance
        UNKNOWN = 0
        PHL = 1
        DL = 2
        AL = 3
        APP = 4
        IOLMaster = 5
    End Enum

    Enum eMode
        NC = 0

        IOLINK = 1

        SIO_INPUT = 3
        SIO_OUTPUT = 4
        SIO_INOUT = 5
        SIO_MODE = SIO_INOUT

    End Enum
    ''' <summary>
    ''' DIAG and INVERT take the implicit values 1 and 2. P and N are separate high bits (&amp;H80,
    ''' &amp;H40) and can be combined with a low value in the Byte ModeDetails of clsPortConfig.
    ''' </summary>
    Enum eModeDetails
        NORMAL = 0
        DIAG
        INVERT
        P = &H80
        N = &H40
        Automatic = NORMAL : Cycle_Time = NORMAL
    End Enum

    Class clsCIMasterPort
        Public PortMode As eConfiguredMode = eConfiguredMode.NC
        Public ModeDetails As eModeDetails = eModeDetails.NORMAL
        Public Slot As Integer = 0
        Public SubSlot As Integer = 0
        Public NbOfInputData As Integer = 0
        Public NbOfOutputData As Integer = 0
    End Class

    Class clsPortMode
        Public result As eError
        Public ActualMode As eMode
        Public MasterCycleTime As Integer
        Public CurrentBaudrate As eCOM
        Public DeviceConnected As eDeviceConnected
        Public VendorId As Integer
        Public DeviceId As Integer

        Public Function GetCycleTime(ByVal DPP2 As Byte) As Integer
            Dim Result As Integer
            Dim multiplicator As Integer
            Dim offset As Integer
            ' The top two bits of DPP2 pick the time band and the low six bits the multiplier. A
            ' Byte shifted right by 6 is always 0 to 3, so the four cases cover every input and no
            ' Case Else is needed.
            Select Case (DPP2 >> 6)
                Case 0
                    multiplicator = 100 : offset = 0
                Case 1
                    multiplicator = 400 : offset = 6400
                Case 2
                    multiplicator = 1600 : offset = 32000
                Case 3
                    multiplicator = 6400 : offset = 134400
            End Select
            ' Example: DPP2 = &H45 gives band 1 and multiplier 5, so 6400 + 400 * 5 = 8400. Each
            ' offset is where the previous band ends: 64 * 100 = 6400, 6400 + 64 * 400 = 32000,
            ' and 32000 + 64 * 1600 = 134400.
            Result = offset + multiplicator * (DPP2 And &H3F)
            Return Result
        End Function
        ''' <summary>
        ''' Inverse of GetCycleTime, rounding down to the step of the band. Example: 8500 falls in
        ''' the second band, (8500 - 6400) \ 400 = 5, and adding 64 gives &amp;H45, which decodes
        ''' back to 8400.
        ''' </summary>
        Public Function GetCycleTimeCode(ByVal MS As Integer) As Byte
            Dim Result As Integer
            Dim base As Integer
            Select Case MS
                ' Integer division truncates toward zero, so MS from -99 to -1 gives 0. MS of -100
                ' or below makes Result negative, and the Byte conversion then raises an
                ' OverflowException.
                Case Is < 6400
                    base = 0 : Result = (MS \ 100)
                Case Is < 32000
                    base = 1 : Result = (MS - 6400) \ 400
                Case Is < 134400
                    base = 2 : Result = (MS - 32000) \ 1600
                ' 537600 is the largest value a code can hold: 134400 + 63 * 6400. Anything above
                ' it saturates to &HFF.
                Case Is <= 6400 * 63 + 134400
                    base = 3 : Result = (MS - 134400) \ 6400
                Case Else
                    base = 3 : Result = 63
            End Select
            If Result > 63 Then Result = 63
            ' Puts the band number into the top two bits, matching the shift in GetCycleTime.
            Result += base * 64
            Return CType(Result, Byte)
        End Function
    End Class

    ''' <summary>
    ''' Command byte of a telegram (a Byte, so that telegrams can be built from it).
    ''' </summary>
    Enum eCommCommand As Byte
        GETMASTERINFO = &H67
        MASTERINFOINDICATION = &H69

        SETPORTCONFIG = &HF

        SETCOMMAND = &H1
        '8R1:0=Restart Master | 5=Fallback IoL Dev| 6=Mark output data as valid|7=Mark output data as invalid | 8=Operate [MASTER]

        GETPORTCONFIG = &H10

        GETMODE = &HE

        DSCOMMAND = &H15
        '8R1:0= 1:DS_UPLOAD, 2: DS_DOWNLOAD, 3: DS_CLEAR

        DSCONTENTGET = &H16

        DSCONTENTSETSTART = &H18

        DSCONTENTSET = &H17

        ALREADREQ = &H2
        ALREADCON = &H9
        ALREADERR = &H6

        ALWRITEREQ = &H3
        ALWRITECON = &H8
        ALWRITEERR = &H7

        AbortInd = &H5

        EventInd = &H4

        READPROCESSDATA = &HA

        WRITEPROCESSDATA = &HB

        TRANSFERROCESSDATA = &HC

        READPROCESSOUTPUTS = &HD

        MASTERDISCOVERYBLINK = &H98
        MASTERDISCOVERYSET = &H97
        MASTERDISCOVERYGET = &H96


        CONNECT = &H99
        DISCONNECT = &H9A
        IDLE = &H9B

        DUMMY = &HFF

        ' The names the UDP and USB transports use: requests, confirmations and the tags of their
        ' request queues are the telegram's command byte
        ConnectReq = CONNECT : ConnectCon = CONNECT : IOL_Connect = CONNECT
        DisconnectReq = DISCONNECT : DisconnectCon = DISCONNECT
        IdleReq = IDLE : IdleCon = IDLE : IOL_Idle = IDLE : CMD_IOL_IdleCon = IDLE
        GetMasterInfoReq = GETMASTERINFO : GetMasterInfoCon = GETMASTERINFO : GetMasterInfoRes = GETMASTERINFO
        IOL_GetMasterInfo = GETMASTERINFO : CMD_IOL_GetMasterInfoReq = GETMASTERINFO : Int_GetMasterInfo = GETMASTERINFO
        CommNotificationIndln_Master_ConfigStatus = MASTERINFOINDICATION
        GetModeReq = GETMODE : GetModeCon = GETMODE : IOL_GetMode = GETMODE : CMD_IOL_GetModeReq = GETMODE
        GetPortConfigReq = GETPORTCONFIG : GetPortConfigCon = GETPORTCONFIG : IOL_GetPortConfig = GETPORTCONFIG
        CMD_IOL_GetPortConfigReq = GETPORTCONFIG
        SetPortConfigReq = SETPORTCONFIG : SetPortConfigCon = SETPORTCONFIG : IOL_SetPortConfig = SETPORTCONFIG
        CMD_IOL_SetPortConfigReq = SETPORTCONFIG
        SetCommandReq = SETCOMMAND : SetCommandCon = SETCOMMAND : IOL_SetCommand = SETCOMMAND
        CMD_IOL_SetCommandReq = SETCOMMAND
        ReadParamReq = ALREADREQ : IOL_Read = ALREADREQ : CMD_IOL_ReadReq = ALREADREQ
        ReadConnectCon = ALREADCON : ReadConnectErr = ALREADERR
        WriteParamReq = ALWRITEREQ : IOL_Write = ALWRITEREQ : CMD_IOL_WriteReq = ALWRITEREQ
        WriteConnectCon = ALWRITECON : WriteConnectErr = ALWRITEERR
        ReadProcessDataInputsReq = READPROCESSDATA : ReadProcessDataInputsCon = READPROCESSDATA
        IOL_ReadProcessDataInputs = READPROCESSDATA : CMD_IOL_ReadProcessDataInputsReq = READPROCESSDATA
        WriteProcessDataReq = WRITEPROCESSDATA : WriteProcessDataCon = WRITEPROCESSDATA
        IOL_WriteProcessDataOutputs = WRITEPROCESSDATA : CMD_IOL_WriteProcessDataOutputsReq = WRITEPROCESSDATA
        ReadProcessDataOutputsReq = READPROCESSOUTPUTS : ReadProcessDataOutputsCon = READPROCESSOUTPUTS
        IOL_ReadProcessDataOutputs = READPROCESSOUTPUTS : CMD_IOL_ReadProcessDataOutputsReq = READPROCESSOUTPUTS
        DSCommandReq = DSCOMMAND : DSCommandCon = DSCOMMAND : IOL_DSCommand = DSCOMMAND : CMD_IOL_DSCommandReq = DSCOMMAND
        DSContentGetReq = DSCONTENTGET : DSContentGetCon = DSCONTENTGET : IOL_DSContentGet = DSCONTENTGET
        CMD_IOL_DSContentGetReq = DSCONTENTGET
        DSContentSetReq = DSCONTENTSET : DSContentSetCon = DSCONTENTSET : IOL_DSContentSetData = DSCONTENTSET
        CMD_IOL_DSContentSetDataReq = DSCONTENTSET
        DSContentSetStartReq = DSCONTENTSETSTART : DSContentSetStartCon = DSCONTENTSETSTART
        IOL_DSContentSetStart = DSCONTENTSETSTART : CMD_IOL_DSContentSetReq = DSCONTENTSETSTART
        Int_MasterDiscoveryGet = MASTERDISCOVERYGET : eMasterDiscoveryGet = MASTERDISCOVERYGET
        Int_MasterDiscoverySet = MASTERDISCOVERYSET : eMasterDiscoverySet = MASTERDISCOVERYSET
        Int_MasterDiscoveryBlink = MASTERDISCOVERYBLINK : eMasterDiscoveryBlink = MASTERDISCOVERYBLINK
        ' names of the UDP transport's telegram log: an event and a mode telegram received
        Int_TelegramIndication = EventInd : Int_DevcieEvent = GETMODE
        ' commands no telegram carries here
        GetEventReq = &HFB
        CommNotificationIndShutDown = &HFC
        Int_Comm = &HFD
    End Enum

    ''' <summary>
    ''' Type byte of a telegram: 3 for the GETPORTCONFIG of revision V3, else 2.
    ''' </summary>
    Enum eTelType As Byte
        e2 = 2
        e3 = 3
    End Enum

    ''' <summary>
    ''' Based on UShort so that the 16-bit codes from &amp;H8000 upward fit without a sign.
    ''' IOL_ErrorCode in IOL_ReadCon and IOL_WriteCon has the same type.
    ''' </summary>
    Enum eIOL_Error As UShort
        'Codes and meanings defined in IOL-systemservice Master Errors
        SUCCESS = 0     'No error has occurred

        AL_INDEX_NOT_AVAILABLE = &H8011    'Attempt to write an element with an index not existing within an IOL device.
        AL_SUBIDX_NOTAVAIL = &H8012    'Attempt to write an element with a subindex not existing or not available within an IOL device.

        AL_SERV_NOTAVAIL = &H8020    'Attempt to write whether the IOL device nor the master / port support the service or the IOL device temporarily does not offer th service
        AL_SERV_NOTAVAIL_LOCCTRL = &H8021    'Attempt to write whether the service is not available due to local control (e.g. operating panel of the IOL device)
        AL_SERV_NOTAVAIL_DEVCTRL = &H8022    'Attempt to write whether the service is not available due to device control (e.g. by PLC system or other peer entities).
        AL_ACCESS_DENIED = &H8023    'Attempt to write whether the IOL device does not allow the read or write access to the massage, subindex or data element.

        AL_PAR_VALOUTOFRNG = &H8030    'Attempt to write, if a parameter value is outside the range?  of this specific IOL device.
        AL_PAR_VALGTLIM = &H8031    'Attempt to write, if a parameter value is greater than defined by the limit values.
        AL_PAR_VALLTLIM = &H8032    'Attempt to write, if a parameter value is less than defined by the limit values.

        AL_VAL_LENOVRRUN = &H8033    'Attempt to write, if the data length of a parameter value is longer than specified.
        AL_VAL_LENUNDRUN = &H8034    'Attempt to write, if the data length of a parameter value is shorter than specified.

        AL_FUNC_NOTAVAIL = &H8035    'Attempt to write, which is temporarily or generally not available.
        AL_FUNC_UNAVAILTEMP = &H8036    'Attempt to write, which is temporarily or generally not available within the IOL device due to local operations, which is temporarily or generally not available due to operational state.

        AL_PAR_SETINVALID = &H8040    'Attempt to write, whether a parameter value being greater than the upper limit, is less than the lower limit, or is generally invalid within the IOL device. The parameter set was rejected.
        AL_PAR_SETINCONSIST = &H8041    'Attempt to write, if a parameter set is consistency checked and if the parameter set is inconsistent within the IOL device. The parameter set was rejected.

        AL_APP_DEVFAULT = &H8081    'Attempt to write an error detected by the application within the IOL device due to a specific reason not listed.
        AL_APP_DEVNOTRDY = &H8082    'Attempt to write, if the operating state of the IOL device does not allow reading or writing data.

        ELNERO_COM_ABORT = &HFFF0    'Attempt to write, whether the IOL StackLayer or IOL master has aborted the communication due to time out

        DE_COMM_ERR = &H1000    'Attempt to write, whether an IOL devices reports the error.
        DE_I_SERVICE_TIMEOUT = &H1100    'Attempt to write, whether an IOL device reports the error.
        DE_ERROR_M_ISDU_CHECKSUM = &H5600    'Attempt to write, whether an IOL device reports checksum error within a M-sequence.
        DE_M_ISDU_ILLEGAL = &H5700    'Attempt to write, whether the IOL device detects an illegal or unexpected M-sequence type 

    End Enum

    ''' <summary>
    ''' Every failure is negative and OK is the only zero, so a sign test separates success from
    ''' failure. CONNECTION_EXISTING is -12 although it is listed among smaller codes.
    ''' </summary>
    Enum eError
        WRONG_COMMAND = -11
        WRONG_PARAMETER = -10
        WRONG_DEVICE = -9
        NO_EVENT = -8
        UNKNOWN_HANDLE = -7
        UART_TIMEOUT = -6
        CONNECTION_LOST = -5
        CONNECTION_EXISTING = -12
        OUT_OF_MEMORY = -4
        DEVICE_TIMEOUT = -3
        DEVICE_NOT_AVAILABLE = -2
        INTERNAL_ERROR = -1
        OK = 0
        ' The names the transports and upper parts use: every success is 0, every failure has its
        ' own negative value
        success = 0 : none = 0 : no_error = 0 : NOERROR = 0 : IOL_NO_ERROR = 0
        timeout = -13
        master_error = -14
        LLIadrRef = -15
        UDPNotConnected = -16
        UDPDisconnected = -17
        Err_WrongState = -18
        errPortInUse = -19
        errDeviceNotAvailable = -20
        errDeviceDisconnected = -21
        ReceiveFail = -22
        CommLoss = -23
        Loading = -24
    End Enum

    Enum eInspectionLevel
        NONE = 0                'No inspection at all.
        COMPATIBLE = 1           'Vendor ID and Device ID are accepted for compatible devices. (Device ID defines device behaviour). Type, serial number, revision and function ID are checked and accepted when different
        IDENTICAL = 2            'Vendor ID, device ID, type, serial number, revision and function ID have to be identical.
        ' The names the master, tool-calling and main parts use, by meaning
        noCheck = NONE : NO_CHECK = NONE : No_Vendor_ID_or_DeviceID_check = NONE
        CheckCompatible = COMPATIBLE : TypeCompatibility = COMPATIBLE : TYPE_COMP = COMPATIBLE
        CompatibleOrIdentical = COMPATIBLE
        CheckIdentical = IDENTICAL : IdentityCheck = IDENTICAL : TYPE_IDENT = IDENTICAL
    End Enum

    ''' <summary>
    ''' The flags are powers of two and may be combined. COMERROR (255) sets every bit and so
    ''' matches every flag test, so check it by equality first.
    ''' </summary>
    Enum eMasterConfigState
        none = 0
        plcConnected = 1
        plcConfigured = 2
        plcExclusive = 4
        toolExclusive = 8
        plcConnectFailed = 16
        toolConnected = 32
        COMERROR = 255
    End Enum

    ''' <summary>
    ''' Parallel is PROFINET; Serial, Profibus and DPV1 are PROFIBUS DP; MC has a bus of its own.
    ''' </summary>
    Enum eBuscategory
        PN
        DP
        busCategoryMC
        Parallel = PN
        Serial = DP : Profibus = DP : busCategoryDPV1 = DP
    End Enum

    'Event cmd received
    Delegate Sub IOL_EventIndication(ByVal Port As UInteger, ByRef evt As clsEvent)

    Class clsEvent
        Public Number As UShort         'ident for acknowlegding
        Public Port As UShort
        Public EventCode As UShort
        Public Instance As eEventInstance
        Public Mode As eEventMode
        Public Type As eEventType
        Public PDValid As Boolean
        Public LocalGenerated As Boolean
        Public appeared As DateTime
    End Class


    'Masters report their state by the master information indication
    Delegate Sub IOL_MasterInfoIndication(ByRef MasterConfigState As Byte)

    Delegate Sub IOL_ConnectCon(ByRef err As eError)
    Delegate Sub IOL_DisconnectCon(ByRef err As eError)

    ''' <summary>
    ''' Returns nothing itself; results come back only through the three delegates passed in.
    ''' </summary>
    Sub IOL_ConnectReq(ByVal CommRef As String, ByVal baudrate As UInteger, ByVal TimeOut As Byte, ByVal d As IOL_ConnectCon, ByVal dis As IOL_DisconnectCon, ByVal MCSind As IOL_MasterInfoIndication)
    Sub IOL_DisconnectReq()

    'GETMASTERINFO------------------------------------------------------------------------
    Delegate Sub IOL_GetMasterInfoCon(ByRef MasterInfo As CI_LLI.clsMasterInfo, ByRef err As eError)
    Function IOL_IsConnected() As Boolean
    'SETPORTCONFIG------------------------------------------------------------------------
    Sub IOL_GetMasterInfoReq(ByVal d As IOL_GetMasterInfoCon)
    Sub IOL_SetPortConfigReq(ByVal Port As UInteger, ByRef PC As clsPortConfig, ByVal d As IOL_SetPortConfigCon)
    Sub IOL_SetCommandReq(ByVal Port As UInteger, ByVal Command As eCommand, ByVal CycleTime As UInteger, ByVal d As IOL_SetCommandCon)

    Class clsPortConfig
        Public ModeDetails As Byte
        Public ConfiguredMode As eConfiguredMode = eConfiguredMode.NC
        Public ConfiguredRevisionId As IOLDT_IODI.iIODI.eIOLRevision = IOLDT_IODI.iIODI.eIOLRevision.Revision_V11
        Public DSConfigure As eDSConfigure = eDSConfigure.DISABLED
        Public InspectionLevel As eInspectionLevel = eInspectionLevel.NONE
        Public VendorID As Integer = 0
        Public DeviceID As Integer = 0
        Public SerialNumber As String = ""
        Public InputLength As Integer = 32
        Public OutputLength As Integer = 32
        Public UniqueID As UInteger = 0
        Public SA As Byte = 0
        ''' <summary>
        ''' Restores the field initializer defaults, except SA, which keeps its value. Assigning
        ''' Nothing to the numeric fields sets them to 0.
        ''' </summary>
        Public Sub Clear()
            ModeDetails = Nothing
            ConfiguredMode = eConfiguredMode.NC
            ConfiguredRevisionId = IOLDT_IODI.iIODI.eIOLRevision.Revision_V11
            DSConfigure = eDSConfigure.DISABLED
            InspectionLevel = eInspectionLevel.NONE
            VendorID = Nothing
            DeviceID = Nothing
            SerialNumber = ""
            InputLength = 32
            OutputLength = 32
            UniqueID = Nothing
        End Sub
    End Class

    'SETCOMMAND---------------------------------------------------------------------------
    Enum eCommand
        ''' <summary>
        ''' The numbers follow the SETCOMMAND note in eCommCommand: 0, 5, 6, 7, 8. The values 1 to 4
        ''' have no member.
        ''' </summary>
        [RESTART] = 0          'MASTER
        [FALLBACK] = 5         'MASTER IO-Link Only
        [PD_OUT_VALID] = 6     'MASTER IO-Link Only
        [PD_OUT_INVALID] = 7   'MASTER IO-Link Only
        [OPERATE] = 8          'MASTER
        IOL_Command_Deviceoperate = [OPERATE]
    End Enum
    Delegate Sub IOL_SetPortConfigCon(ByVal Port As UInteger, ByRef err As eError)
    Delegate Sub IOL_SetCommandCon(ByVal Port As UInteger, ByVal err As eError)

    'GETPORTCONFIG------------------------------------------------------------------------

    Sub IOL_GetPortConfigReq(ByVal Port As UInteger, ByVal d As IOL_GetPortConfigCon)

    Delegate Sub IOL_GetPortConfigCon(ByVal Port As UInteger, ByRef PC As clsPortConfig, ByRef err As eError)


    'GETMODE ------------------------------------------------------------------------------

    Sub IOL_GetModeReq(ByVal Port As UInteger, ByVal d As IOL_GetModeCon)

    Delegate Sub IOL_GetModeCon(ByVal Port As UInteger, ByRef PortMode As clsPortMode, ByRef err As eError)


    'DSCOMMAND----------------------------------------------------------------------------

    Sub IOL_DSCommandReq(ByVal Port As UInteger, ByVal DSCommand As eDSCommand, ByVal d As IOL_DSCommandCon)

    Delegate Sub IOL_DSCommandCon(ByVal Port As UInteger, ByRef err As eError)


    'DSCONTENTGET-------------------------------------------------------------------------

    Sub IOL_DSContentGetReq(ByVal Port As UInteger, ByVal d As IOL_DSContentGetCon)

    Delegate Sub IOL_DSContentGetCon(ByVal Port As UInteger, ByRef Data As Byte(), ByRef err As eError)


    'DSCONTENTSET-------------------------------------------------------------------------

    Sub IOL_DSContentSetReq(ByVal Port As UInteger, ByRef Content As Byte(), ByVal d As IOL_DSContentSetCon)

    Delegate Sub IOL_DSContentSetCon(ByVal Port As UInteger, ByRef err As eError)


    'ALREADREQ----------------------------------------------------------------------------


    'ALWRITEREQ----------------------------------------------------------------------------

    Sub IOL_ReadReq(ByVal Port As UInteger, ByVal Index As Integer, ByVal subindex As Integer, ByVal d As IOL_ReadCon)

    ''' <summary>
    ''' IOL_ErrorCode is a UShort like eIOL_Error and can be cast to it. err is the separate eError
    ''' status of the call.
    ''' </summary>
    Delegate Sub IOL_ReadCon(ByVal Port As UInteger, ByVal Index As Integer, ByVal subindex As Integer, ByRef data As Byte(), ByRef IOL_ErrorCode As UShort, ByRef err As eError)

    Sub IOL_WriteReq(ByVal Port As UInteger, ByVal Index As Integer, ByVal subindex As Integer, ByRef data As Byte(), ByVal d As IOL_WriteCon)

    Delegate Sub IOL_WriteCon(ByVal Port As UInteger, ByVal Index As Integer, ByVal subindex As Integer, ByRef IOL_ErrorCode As UShort, ByRef err As eError)


    Sub IOL_ReadProcessDataInputsReq(ByVal Port As UInteger, ByVal d As IOL_ReadProcessDataInputsCon)

    Delegate Sub IOL_ReadProcessDataInputsCon(ByRef ProcessData As clsProcessData(), ByRef err As eError)

    Class clsProcessData
        Public Port As UInteger = 0
        Public data() As Byte = Nothing
        Public PDvalid As Boolean = False
    End Class

    Sub IOL_ReadProcessDataOutputsReq(ByVal Port As UInteger, ByVal d As IOL_ReadProcessDataOutputsCon)

    Delegate Sub IOL_ReadProcessDataOutputsCon(ByRef ProcessData As clsProcessData(), ByRef err As eError)

    Sub IOL_WriteProcessDataOutputsReq(ByVal Port As UInteger, ByRef ProcessData As Byte(), ByVal d As IOL_WriteProcessDataOutputsCon)

    Delegate Sub IOL_WriteProcessDataOutputsCon(ByVal Port As UInteger, ByRef err As eError)





    Sub IOL_EventRegister(ByVal d As IOL_EventIndication)

    Sub Execute()

    WriteOnly Property CI_MasterPorts() As clsCIMasterPort()

End Interface
