''' <summary>
''' Base class for one connection to an IO-Link master. Derived classes supply the transport.
''' LastComError only holds what was last assigned to it; nothing in this class resets it
''' between calls.
''' </summary>
Public MustInherit Class ClsIIolinkCommunication

    Private m_LastError As eIOL_Error

    Property LastComError As eIOL_Error
        Get
            Return m_LastError
        End Get
        Set(value As eIOL_Error)
            m_LastError = value
        End Set
    End Property

    ''' <summary>
    ''' Every error code has the high bit of a 16-bit value set (0x8011 to 0xFFF0), and
    ''' IOL_SUCCESS is zero, so any nonzero value means failure.
    ''' </summary>
    Public Enum eIOL_Error
        IOL_SUCCESS = &H0
        'OPERATION COMPLETE NO ERROR Operation completed with no errors
        IOL_ERROR_INDEX_NOT_AVAILABLE = &H8011
        'INVALID INDEX !!! wrong index value
        IOL_ERROR_SUBIDX_NOTAVAIL = &H8012
        'INVALID SUBINDEX !!! wrong subindex value
        IOL_ERROR_SERV_NOTAVAIL = &H8020
        ' SERVICE NOT AVAILABLE Service cannot be processed
        IOL_ERROR_SERV_NOTAVAIL_LOCCTRL = &H8021
        'SERVICE NOT AVAILABLE LOCAL CONTROL Service temporary not available, local parameter access
        IOL_ERROR_SERV_NOTAVAIL_DEVCTRL = &H8022
        'SERVICE NOT AVAILABLE DEVICE CONTROL Service temporary not available, device control
        IOL_ERROR_ACCESS_DENIED = &H8023
        'ACCESS DENIED Index not available
        IOL_ERROR_PAR_VALOUTOFRNG = &H8030
        ' INVALID PARAMETER VALUE Write service: Parameter value out of range
        IOL_ERROR_PAR_VALGTLIM = &H8031
        'INVALID PARAMETER VALUE GT Write service: Parameter value above limit
        IOL_ERROR_PAR_VALLTLIM = &H8032
        'INVALID PARAMETER VALUE LT Write service: Parameter value below limit
        IOL_ERROR_VAL_LENOVRRUN = &H8033
        'INVALID LENGTH OVERRUN Write service: Parameter length overrun
        IOL_ERROR_VAL_LENUNDRUN = &H8034
        'INVALID LENGTH UNDERRUN Write service: Parameter length underrun
        IOL_ERROR_FUNC_NOTAVAIL = &H8035
        'FUNCTION NOT AVAILABLE Service is temporarily not available
        IOL_ERROR_FUNC_UNAVAILTEMP = &H8036
        'FUNCTION UNAVAILABLE TEMPORARY Service temporarily not available
        IOL_ERROR_PAR_SETINVALID = &H8040
        'PARAMETER SET INVALID Write service: Invalid parameter set
        IOL_ERROR_PAR_SETINCONSIST = &H8041
        'PARAMETER SET INCONSIST Write service: Inconsistent parameter set
        IOL_ERROR_APP_DEVFAULT = &H8081
        'APPLICATION DEVICE FAULT Device reports internal fault
        IOL_ERROR_APP_DEVNOTRDY = &H8082
        'APPLICATION DEVICE NOT READY Device not ready
        IOL_ERROR_COM_ABORT = &HFFF0
        'COMMUNICATION ABORT Transmission aborted
    End Enum

    ''' <summary>
    ''' Index and Subindex address one parameter of the device on Port.
    ''' IOL_ERROR_INDEX_NOT_AVAILABLE and IOL_ERROR_SUBIDX_NOTAVAIL refer to these two
    ''' arguments.
    ''' </summary>
    MustOverride Function ReadParameter(Port As Integer, Index As Integer, Subindex As Integer) As Byte()

    MustOverride Function WriteParameter(Port As Integer, Index As Integer, Subindex As Integer, Bytes() As Byte) As Boolean

    MustOverride Function GetConfig(Port As Integer) As clsProject.s_Device.s_IOL_Master_Ports

    ''' <summary>
    ''' Only the read calls take a Pin. WriteProcessOutputs passes the whole output block for
    ''' the port.
    ''' </summary>
    MustOverride Function ReadProcessInputs(Port As Integer, Pin As Integer) As Byte()

    MustOverride Function WriteProcessOutputs(Port As Integer, Bytes() As Byte) As Boolean

    MustOverride Function ReadProcessOutputs(Port As Integer, Pin As Integer) As Byte()

    MustOverride Function GoOnline() As Boolean

    MustOverride Function GoOffline() As Boolean

End Class
