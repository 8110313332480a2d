' Defines the contract through which the program works with one connected device. It covers the
' device's identity (generic ids, owning master and port, chosen variant), the user role and
' language, variable instances and process data, and transfers such as Download, Upload,
' UploadDynamic and WriteChanged, each reporting an eErr. Variable transfers are described by
' sVarList entries, and eVarListType picks the kind of list. Callers hand in progress,
' parameter-changed and write-mode-changed callbacks through write-only delegate properties, so
' the interface gives no way to read them back.
Imports System.Xml
Imports IOLDT_C
Imports IOLDT_CI
Imports IOLDT_DC
Imports IOLDT_IODI
Imports IOLDT_DC.clsDeviceType
Imports IOLDT_D.clsUpDownload

Public Interface Device_Interface

    Enum eUserRole
        ''' <summary>
        ''' As the only base member at 0, SpecialistRole is what an eUserRole field holds before
        ''' anything is assigned to it.
        ''' </summary>
        SpecialistRole = 0
        MaintenanceRole
        ObservationRole
        NotAccepted
        ' The names the main program and the vendor readers use. No role (login cancelled) is
        ' not 0, so it never counts as a specialist.
        Specialist = SpecialistRole : eEngineer = SpecialistRole : configuration = SpecialistRole
        Maintenance = MaintenanceRole : MaintenanceEngineer = MaintenanceRole
        ''' <summary>
        ''' [Operator] is bracketed because Operator is a Visual Basic keyword; Operator_ is a
        ''' separate alias with the same value, 2.
        ''' </summary>
        Observer = ObservationRole : [Operator] = ObservationRole : Operator_ = ObservationRole : Customer = ObservationRole
        Undefined = NotAccepted : [None] = NotAccepted
    End Enum

    'Interfaces relating to a connected device
    Enum eWriteMode
        block = 0
        direct = 1
    End Enum

    ''' <summary>
    ''' Identity of a device known only by its ids; New starts with zero ids, an empty product id
    ''' and revision V11.
    ''' </summary>
    Class clsGenericDevice
        Public vendorId As Integer
        Public deviceId As Integer
        Public productId As String
        Public revisionId As iIODI.eIOLRevision

        Public Sub New()
            vendorId = 0
            deviceId = 0
            productId = ""
            revisionId = iIODI.eIOLRevision.V11
        End Sub

        ''' <summary>
        ''' Builds the text from msg's unknown word, then the revision, then 0x plus HEX4 of the
        ''' vendor id and 0x plus HEX6 of the device id, joined by " - ".
        ''' </summary>
        Public Function GetGenericName() As String

            Dim txt As String

            txt = msg("Unknown", "unknown") & " "
            ' A revision other than V11 or V10 adds no revision text.
            Select Case revisionId
                Case iIODI.eIOLRevision.V11
                    txt &= "V1.1 "
                Case iIODI.eIOLRevision.V10
                    txt &= "V1.0 "
            End Select

            txt &= "0x" & HEX4(vendorId) & " - "
            txt &= "0x" & HEX6(deviceId)

            ' The product id and its separator appear only when the id is non-empty.
            If productId <> "" Then
                txt &= " - " & productId
            End If
            Return txt
        End Function
    End Class

    ''' <summary>
    ''' Ties the device to a master, port and pin; New sets only the text fields and PortId, leaving
    ''' MasterConfigStatus at 0 and PDAccess at na.
    ''' </summary>
    Class clsMyMaster
        Public ProjectId As String = ""
        Public CommRef As String = ""
        Public Name As String = ""
        Public PortName As String = ""
        Public PinName As String = ""
        Public PortId As Integer = 0
        Public MasterConfigStatus As Byte
        Public PDAccess As ePDAccess = ePDAccess.na

        Public Sub New(pProjectId As String, pCommref As String, pName As String, pPortName As String, pPinName As String, pPortId As Integer)
            ProjectId = pProjectId
            CommRef = pCommref
            Name = pName
            PortName = pPortName
            PinName = pPinName
            PortId = pPortId
        End Sub

        Function GetMyMasterText() As String
            GetMyMasterText = Name & " " & GetMyMasterAbbrText()
        End Function
        Function GetMyMasterAbbrText() As String
            ' Val reads the number starting at the 12th character of ProjectId, so
            ' "ABCDEFGHIJK42x" gives "( 42 ) [PortName|PinName]", and a ProjectId of 11 characters
            ' or fewer gives "( 0 )".
            GetMyMasterAbbrText = "( " & CInt(Val(Mid(ProjectId, 12))) & " ) " & "[" & PortName & "|" & PinName & "]"
        End Function
    End Class

    ''' <summary>
    ''' Describes one variable, by index and subindex, as handed out by GetVariableListForTransfer
    ''' and GetVariableForTransfer.
    ''' </summary>
    Structure sVarList
        Dim index As Integer
        Dim subindex As Integer
        Dim accessRights As clsIODD.eAccessRights
        Dim subindexAccessSupported As Boolean
        Dim dynamic As Boolean
        Dim state As e_VariableState
        Dim modifiesOtherVariables As Boolean
        Dim [delete] As Boolean
    End Structure

    Enum eVarListType
        readable = 0
        rw_withoutEmpty = 1
        rw_withEmpty = 2
        wo = 3
        changed = 4
        [dynamic] = 5
        writeError = 6
    End Enum

    Enum ePDAccess
        na = 0
        ro = 1
        rw = 2
    End Enum

    ''' <summary>
    ''' Holds one integer array per menu section; New gives each an empty array, because ReDim with
    ''' upper bound -1 yields length 0, so callers can read Length before anything is stored.
    ''' </summary>
    Class clsMenuCollapseStates
        Public ProcessData() As Integer
        Public Identification() As Integer
        Public Observation() As Integer
        Public Parameter() As Integer
        Public Diagnosis() As Integer

        Public Sub New()
            ReDim ProcessData(-1)
            ReDim Identification(-1)
            ReDim Observation(-1)
            ReDim Parameter(-1)
            ReDim Diagnosis(-1)
        End Sub
    End Class

    ReadOnly Property ProjectId As String
    Property Selected As Boolean

    ReadOnly Property DCI As Device_Comm_Interface
    Property UserRole As eUserRole

    ReadOnly Property DeviceType As clsDeviceType
    ReadOnly Property GenericDevice As clsGenericDevice

    ReadOnly Property StdEventCollection As clsDeviceType.clsEvent()
    ReadOnly Property StdErrorCollection As clsDeviceType.clsErrorType()
    Function GetErrorText(ErrorCode As UInt32) As String
    ReadOnly Property EventQueue As Queue(Of CI.clsEvent)

    ReadOnly Property VariantName As String
    ReadOnly Property VariantProductId As String

    ReadOnly Property VariantDescription As String

    ReadOnly Property VariantPicture As System.Drawing.Image

    ReadOnly Property VariantIcon As System.Drawing.Image

    ReadOnly Property VariantConnection As clsConnection


    ReadOnly Property VariableInstance(index As Integer) As clsVariableInstance

    ''' <summary>
    ''' varlist is optional and ByRef, so the method may replace a passed array; when omitted it is
    ''' Nothing.
    ''' </summary>
    Function GetVariableListForTransfer(VariableListType As eVarListType, Optional ByRef varlist() As sVarList = Nothing) As sVarList()
    Function GetVariableForTransfer(Index As Integer, Subindex As Integer) As sVarList

    Function PutRWVariableInstanceItemValues(ByRef VariableInstanceItemValues() As clsVariableInstanceItemValue) As Boolean

    Property ActivePDIndex As Integer

    ReadOnly Property ProcessDataInputInstance As clsVariableInstance
    ReadOnly Property ProcessDataOutputInstance As clsVariableInstance


    Property MenuCollapseStates As clsMenuCollapseStates

    Sub ResetToFactorySettings()

    ReadOnly Property MyMaster As clsMyMaster
    Sub WriteAsXML(ByRef XMLobj As XmlTextWriter)

    ReadOnly Property IODI As iIODI
    ReadOnly Property IODI_direct As iIODI_direct

    Property WriteMode As eWriteMode

    Property Language As String

    Property PDAccess As ePDAccess


    Function Download() As eErr
    Function CheckEmptyRW() As eErr
    Function WriteChanged() As eErr
    Function Upload() As eErr
    Function UploadDynamic() As eErr

    Delegate Sub dlgProgress(value As Integer)
    WriteOnly Property CBProgressValue As dlgProgress

    Delegate Sub dlgParameterChanged()
    WriteOnly Property CBParameterChanged As dlgParameterChanged

    Delegate Sub dlgWriteModeChanged(ByVal WriteMode As eWriteMode)
    WriteOnly Property CBWriteModeChanged As dlgWriteModeChanged


End Interface
