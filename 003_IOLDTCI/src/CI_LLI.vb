''' <summary>
''' Declares the low-level interface a transport implements to reach IO-Link masters, each addressed
''' by a communication reference string. A caller connects with LLI_Connect, passing delegates for
''' received bytes and for disconnection. Afterwards LLI_SendReq sends a raw telegram and returns
''' only a CI.eError; received bytes reach the caller through the LLI_ReceiveCon given at connect
''' time. Master info, discovery, network settings and blinking each pair a request method with a
''' confirmation delegate. The nested classes carry the data these confirmations hand back.
''' </summary>
Public Interface CI_LLI
    ''' <summary>
    ''' actual has no initializer and so takes 0, one below newerAvailable.
    ''' </summary>
    Enum eOutOfDate
        actual
        newerAvailable = 1
        updateRequired = 2
        outOfDate = 3
        IOLMmissing = 4
        NotSupported = 5
        NoDriver = 6
        FirmwareUpdateRequiredNotSupportedNotValid = 7
        ' The names the USB transport uses
        notset = actual : FirmwareUpdateRequired = updateRequired
        ''' <summary>
        ''' These aliases share values with the members above: notset equals actual (0) and
        ''' MasterNotSupported equals NotSupported (5). Such pairs cannot be told apart at run time.
        ''' </summary>
        FirmwareUpdateRequiredNotSupported = outOfDate : MasterNotSupported = NotSupported
    End Enum
    ''' <summary>
    ''' The values are single bits, so modes combine with Or and are tested with And; NAME_RW and
    ''' NAME_RO both use bit 16.
    ''' </summary>
    Enum eIPAddressMode
        RW = 1
        MASK = 2
        DHCP = 4
        DHCP_SET = 8
        NAME_RW = 16
        NAME_RO = 16
        DefinedByDD = 32
    End Enum

    ''' <summary>
    ''' CommRef comes back with the confirmation, so one handler can serve several masters.
    ''' </summary>
    Delegate Sub LLI_GetMasterInfoCon(ByRef CommRef As String, ByRef MasterInfo As clsMasterInfo, ByRef err As CI.eError)
    Class clsMasterInfo
        Public RevisionFirmware As String = ""
        Public RevisionIOLStack As String = ""
        Public VendorId As String = ""
        Public DeviceId As String = ""
        Public DeviceTypeUSBV1 As String = ""
        Public MasterConfigState As Byte = 0
    End Class

    Class clsMasterDiscoveryList
        ''' <summary>
        ''' New clsMasterDiscoveryGet(-1) {} builds a zero-length array rather than Nothing, so a
        ''' list with no masters found can be looped over and reports Length 0.
        ''' </summary>
        Public MasterDiscoveryGet As clsMasterDiscoveryGet() = New clsMasterDiscoveryGet(-1) {}
    End Class
    Class clsMasterDiscoveryGet
        Public DiscoveryProtocolRevision As Byte = &H10
        Public MACAddress As String = ""
        Public IPAddress As String = ""
        Public SubnetMask As String = ""
        Public IPAddressMode As eIPAddressMode = 0
        Public WriteNetworkName As Boolean = False
        Public NameOfStation As String = ""
        Public UniqueDeviceIdentifier As String = ""
        Public DeviceID As String = ""
        Public VendorID As String = ""
        Public ProductName As String = ""
        Public Version As String = ""
        Public IOStackRevision As String = ""
        Public FW_OutOfDate As eOutOfDate = eOutOfDate.actual
        Public SerialNumber As String = ""
        Public TypeInfo As String = ""
        Public COMPort As String = ""
        Public USB_DeviceId As String = ""
        Public MasterConfigStatus As Byte = 0
        Public CommunicationServerProgID As String = ""
        Public found As Boolean = False
        Public multipleIP As Boolean = False
        Public noMasterInfo As Boolean = False
        Public BusCategory As String = ""
        ''' <summary>
        ''' Copies every field except FW_OutOfDate and CommunicationServerProgID, which keep the
        ''' target's own values; a field added to the class is copied only if it is added here too.
        ''' </summary>
        Sub CopyFrom(ByRef DF As clsMasterDiscoveryGet)
            Me.DiscoveryProtocolRevision = DF.DiscoveryProtocolRevision
            Me.MACAddress = DF.MACAddress
            Me.IPAddress = DF.IPAddress
            Me.SubnetMask = DF.SubnetMask
            Me.IPAddressMode = DF.IPAddressMode
            Me.WriteNetworkName = DF.WriteNetworkName
            Me.NameOfStation = DF.NameOfStation
            Me.UniqueDeviceIdentifier = DF.UniqueDeviceIdentifier
            Me.DeviceID = DF.DeviceID
            Me.VendorID = DF.VendorID
            Me.ProductName = DF.ProductName
            Me.Version = DF.Version
            Me.IOStackRevision = DF.IOStackRevision
            Me.SerialNumber = DF.SerialNumber
            Me.TypeInfo = DF.TypeInfo
            Me.COMPort = DF.COMPort
            Me.USB_DeviceId = DF.USB_DeviceId
            Me.MasterConfigStatus = DF.MasterConfigStatus
            Me.found = DF.found
            Me.noMasterInfo = DF.noMasterInfo
            Me.multipleIP = DF.multipleIP
            Me.BusCategory = DF.BusCategory
        End Sub
    End Class
    Class clsMasterDiscoverySet
        Public MACAddress As String = ""
        Public IPAddress As String = ""
        Public NetworkMask As String = ""
        Public DHCPenabled As Boolean = False
        Public WriteNetworkName As Boolean = False
        Public NetworkName As String = ""
    End Class
    Delegate Sub LLI_MasterDiscoveryGetCon(ByVal MastersFound As clsMasterDiscoveryList)
    ''' <summary>
    ''' The masters found arrive in the clsMasterDiscoveryList passed to the confirmation delegate.
    ''' </summary>
    Sub LLI_MasterDiscoveryGetReq(ByVal CommRef As String, ByRef IOLMasters As clsMasterDiscoveryList, ByVal d As LLI_MasterDiscoveryGetCon)
    Delegate Sub LLI_MasterDiscoverySetCon(ByVal CommRef As String, ByRef err As CI.eError)
    Sub LLI_MasterDiscoverySetReq(ByVal CommRef As String, ByRef DiscoverySet As clsMasterDiscoverySet, ByVal d As LLI_MasterDiscoverySetCon)
    Delegate Sub LLI_MasterDiscoveryBlinkCon(ByVal CommRef As String, ByRef err As CI.eError)
    Sub LLI_MasterDiscoveryBlinkReq(ByVal CommRef As String, ByVal d As LLI_MasterDiscoveryBlinkCon)

    Delegate Sub LLI_ReceiveCon(ByRef CommRef As String, ByRef Data As Byte(), ByRef err As CI.eError)
    Delegate Sub LLI_DisconnectCon(ByRef CommRef As String, ByRef err As CI.eError)
    ''' <summary>
    ''' The result is returned at once, while later incoming bytes go to drec and loss of the link
    ''' goes to ddis, both keyed by CommRef.
    ''' </summary>
    Function LLI_Connect(ByVal CommRef As String, ByVal baudrate As UInteger, ByVal ProtocolRevision As String, ByVal drec As LLI_ReceiveCon, ByVal ddis As LLI_DisconnectCon) As CI.eError
    Sub LLI_Disconnect(ByVal CommRef As String)
    Function LLI_IsConnected(ByVal CommRef As String) As Boolean
    Sub LLI_GetMasterInfoReq(ByVal CommRef As String, ByVal d As LLI_GetMasterInfoCon)

    'Sends a request to the IO-Link master
    Function LLI_SendReq(ByVal CommRef As String, ByRef Data As Byte()) As CI.eError


    Function Open() As Boolean
    Function Install() As Boolean

End Interface
