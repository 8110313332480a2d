' Implements a low-level communication interface for masters attached over USB serial (COM) ports.
' Connections holds one entry per port name, and each entry wraps a ClsLLI_USB_COMPORT whose
' receive and disconnect callbacks point back to this class, so every frame passes through Receive
' before it reaches a client callback. Master-info requests share one callback slot,
' LLI_GetMasterInfoCon, which Receive fills from the answer frame and then clears. Discovery lists
' Plug and Play entities through WMI, or probes serial ports when WMI fails, and briefly connects
' to each candidate. It polls vMasterInfoCR for the answer and hands the finished list to the
' caller's callback.
Imports System.Management

Public Class clsLLI_USB
    Implements IOLDT_CI.CI_LLI
#Region "Types"
    ''' <summary>
    ''' One entry per port name: the open port object plus the client callbacks that Receive and
    ''' Disconnect forward to.
    ''' </summary>
    Friend Class clsConnection
        Public CommRef As String = ""
        Public USBPORT As ClsLLI_USB_COMPORT
        Public LLI_DisconnectCon As IOLDT_CI.CI_LLI.LLI_DisconnectCon = Nothing
        Public LLI_ReceiveCon As IOLDT_CI.CI_LLI.LLI_ReceiveCon = Nothing
        Public close As Boolean = False
    End Class
#End Region

#Region "Variables"
    ''' <summary>
    ''' Catalog used by CheckUSBName to look up a device type and compare its first variant name
    ''' with the WMI entity name.
    ''' </summary>
    Private MCTG_UI As IOLDT_C.CatalogUIInterface
    ''' <summary>
    ''' Catalog used to map a match from CheckUSBName, or the reported vendor and device ids, to a
    ''' master type with baud rate, protocol revision and identity.
    ''' </summary>
    Private MCTG_BL As IOLDT_MC.MasterCatalogBLInterface
    '
    Private Connections(-1) As clsConnection

    '
    Private LLI_GetMasterInfoCon As IOLDT_CI.CI_LLI.LLI_GetMasterInfoCon = Nothing
    Private LLI_MasterDiscoveryGetCon As IOLDT_CI.CI_LLI.LLI_MasterDiscoveryGetCon
    ''' <summary>
    ''' Hand-off from LLI_MasterDiscoveryGetReq1 to the discovery loops: vMasterInfo holds the
    ''' parsed answer, and vMasterInfoCR names the port that answered, so a poll can tell that its
    ''' own port replied.
    ''' </summary>
    Private vMasterInfo As IOLDT_CI.CI_LLI.clsMasterInfo = Nothing
    Private vMasterInfoCR As String = ""
    Private LLI_MasterDiscoverySetCon As IOLDT_CI.CI_LLI.LLI_MasterDiscoverySetCon
#End Region


#Region "New..."
    Public Sub New(ByRef pMCTG_UI As IOLDT_C.CatalogUIInterface, ByRef pMCTG_BL As IOLDT_MC.MasterCatalogBLInterface)

        MCTG_UI = pMCTG_UI
        MCTG_BL = pMCTG_BL

    End Sub
#End Region

    ''' <summary>
    ''' Neither step has work to do here, so both report success.
    ''' </summary>
    Private Function Open() As Boolean Implements IOLDT_CI.CI_LLI.Open
        Return True
    End Function
    Private Function Install() As Boolean Implements IOLDT_CI.CI_LLI.Install
        Return True
    End Function

    ''' <summary>
    ''' Looks up the entry by CommRef, or appends a new one wired to this class's Receive and
    ''' Disconnect, then takes the port online. If GoOnline fails, the entry stays in the list and a
    ''' later call reuses it.
    ''' </summary>
    Public Function LLI_Connect(ByVal CommRef As String, _
                                ByVal baudrate As UInt32, _
                                ByVal ProtocolRevision As String, _
                                ByVal drec As IOLDT_CI.CI_LLI.LLI_ReceiveCon, _
                                ByVal ddis As IOLDT_CI.CI_LLI.LLI_DisconnectCon) As IOLDT_CI.CI.eError _
                                Implements IOLDT_CI.CI_LLI.LLI_Connect
        Dim found As Boolean = False
        For i As Integer = 0 To Connections.Length - 1
            ' A known port that is not open is reused. Its receive and disconnect callbacks are
            ' replaced.
            If (Connections(i).CommRef = CommRef) Then
                found = True
                If (Connections(i).USBPORT.DeviceOpened) Then
                    Return IOLDT_CI.CI.eError.errPortInUse
                End If
                Connections(i).LLI_ReceiveCon = drec
                Connections(i).LLI_DisconnectCon = ddis
                Exit For
            End If
        Next
        If (found = False) Then
            ' Grows the array by one slot; for example, a length of 2 becomes indices 0 to 2, and
            ' the new entry goes at index 2.
            ReDim Preserve Connections(Connections.Length)
            Connections(Connections.Length - 1) = New clsConnection
            Connections(Connections.Length - 1).CommRef = CommRef
            Connections(Connections.Length - 1).USBPORT = New ClsLLI_USB_COMPORT(CommRef, baudrate, ProtocolRevision, AddressOf Me.Receive, AddressOf Me.Disconnect)
            Connections(Connections.Length - 1).LLI_ReceiveCon = drec
            Connections(Connections.Length - 1).LLI_DisconnectCon = ddis
        End If

        ' Second pass finds the entry, whether reused or just appended, so both paths share one
        ' GoOnline call.
        For i As Integer = 0 To Connections.Length - 1
            If (Connections(i).CommRef = CommRef) Then
                If Not (Connections(i).USBPORT.GoOnline) Then
                    Return IOLDT_CI.CI.eError.errDeviceNotAvailable
                End If
                Return IOLDT_CI.CI.eError.success
            End If
        Next
        Return IOLDT_CI.CI.eError.errDeviceNotAvailable
    End Function
    ''' <summary>
    ''' Called by the port object when the device drops; the client's disconnect callback is told
    ''' with errDeviceDisconnected.
    ''' </summary>
    Private Sub Disconnect(ByRef CommRef As String, ByRef err As IOLDT_CI.CI.eError)
        For i As Integer = 0 To Connections.Length - 1
            If (Connections(i).CommRef = CommRef) Then
                ' A port opened during discovery stores this same method; it is not called again.
                If (Connections(i).LLI_DisconnectCon.Target Is Me) Then Exit For
                Connections(i).LLI_DisconnectCon(CommRef, IOLDT_CI.CI.eError.errDeviceDisconnected)
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Takes the port offline and removes its entry. For entries [A, B, C], removing B copies C
    ''' into B's slot and shrinks the array to [A, C]. An unknown CommRef changes nothing.
    ''' </summary>
    Public Sub LLI_Disconnect(ByVal CommRef As String) Implements IOLDT_CI.CI_LLI.LLI_Disconnect

        For i As Integer = 0 To Connections.Length - 1
            If (Connections(i).CommRef = CommRef) Then
                Connections(i).USBPORT.GoOffline()
                Connections(i).LLI_DisconnectCon = Nothing
                Connections(i).LLI_ReceiveCon = Nothing
                For j As Integer = i To Connections.Length - 2
                    Connections(j) = Connections(j + 1)
                Next
                ReDim Preserve Connections(Connections.Length - 2)
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    '''  A function that asks the master for information
    '''  on the master type and the firmware version
    ''' </summary>
    ''' <param name="CommRef"></param>
    ''' <param name="d"></param>
    ''' <remarks></remarks>
    Public Sub LLI_GetMasterInfoReq(ByVal CommRef As String, _
                                    ByVal d As IOLDT_CI.CI_LLI.LLI_GetMasterInfoCon) _
                                    Implements IOLDT_CI.CI_LLI.LLI_GetMasterInfoReq
        ' Waits up to 151 × 20 ms, about 3 s, for an earlier request to free the single shared
        ' slot; after that the slot is overwritten. Only one master-info request can be pending
        ' across all ports.
        For i = 0 To 150
            If IsNothing(LLI_GetMasterInfoCon) Then Exit For
            System.Threading.Thread.Sleep(20)
        Next
        ' Receive delivers the next master-info answer to this callback, whichever port it comes
        ' from, and then clears the slot.
        LLI_GetMasterInfoCon = d
        Dim data() As Byte = {&H5, 0, 2, &H67, 0}
        LLI_SendReq(CommRef, data)
    End Sub
    ''' <summary>
    ''' A function that asks the master for the connection status
    ''' </summary>
    ''' <param name="CommRef"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LLI_IsConnected(ByVal CommRef As String) As Boolean Implements IOLDT_CI.CI_LLI.LLI_IsConnected
        For i As Integer = 0 To Connections.Length - 1
            If (Connections(i).CommRef = CommRef) Then
                ' Reports whether the port object is open; an unknown CommRef gives False.
                Return Connections(i).USBPORT.DeviceOpened
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' A function to activate the feedback LED (Not supported)
    ''' </summary>
    ''' <param name="CommRef"></param>
    ''' <param name="d"></param>
    ''' <remarks></remarks>
    Public Sub LLI_MasterDiscoveryBlinkReq(ByVal CommRef As String, _
                                           ByVal d As IOLDT_CI.CI_LLI.LLI_MasterDiscoveryBlinkCon) _
                                           Implements IOLDT_CI.CI_LLI.LLI_MasterDiscoveryBlinkReq
    End Sub
    ''' <summary>
    '''  A function that finds all the USB masters connected to this pc
    '''  
    '''  Rules
    '''   1. Master Found  : The function adds to COMPort all COM numbers the corresponding master
    '''                       next to the COM number will be displayed in ProductName
    '''   
    ''' </summary>
    ''' <param name="CommRef"></param>
    ''' <param name="d"></param>
    ''' <remarks></remarks>
    Public Sub LLI_MasterDiscoveryGetReq(ByVal CommRef As String, ByRef IOLMasters As IOLDT_CI.CI_LLI.clsMasterDiscoveryList, _
                                         ByVal d As IOLDT_CI.CI_LLI.LLI_MasterDiscoveryGetCon) _
                                         Implements IOLDT_CI.CI_LLI.LLI_MasterDiscoveryGetReq
        ' Enumerates every Plug and Play entity. An entity whose name matches a catalog master and
        ' contains "(COM" is added, queried and kept only if its answer fits the catalog.
        ' Unmatched entities whose DeviceID starts with "USB\VID_2843" are listed as unsupported.
        LLI_MasterDiscoveryGetCon = d
        Dim objCol As ManagementObjectCollection
        Dim objQuery As ManagementClass
        Try
            objQuery = New ManagementClass("Win32_PnPEntity")
            objCol = objQuery.GetInstances
        Catch ex As Exception
            ' No WMI here (Mono): the ports the system lists are asked instead.
            ProbeSerialPorts(IOLMasters)
            d(IOLMasters)
            Exit Sub
        End Try

        For Each p As ManagementObject In objCol
            Dim _Name As String = ""
            If Not IsNothing(p.Properties("Name").Value) Then
                _Name = p.Properties("Name").Value.ToString
            End If

            ' Non-empty only when the part of the name before " (COM" equals the first variant
            ' name of a serial catalog device type.
            Dim vid_pid As String = CheckUSBName(_Name)
            If (vid_pid <> "") Then
                If InStr(_Name, "(COM") > 0 Then
                    Dim masterMCTG As IOLDT_MC.clsMasterType
                    masterMCTG = MCTG_BL.GetMasterType(vid_pid)

                    ReDim Preserve IOLMasters.MasterDiscoveryGet(IOLMasters.MasterDiscoveryGet.Length)
                    IOLMasters.MasterDiscoveryGet(IOLMasters.MasterDiscoveryGet.Length - 1) = New IOLDT_CI.CI_LLI.clsMasterDiscoveryGet
                    With IOLMasters.MasterDiscoveryGet(IOLMasters.MasterDiscoveryGet.Length - 1)
                        .UniqueDeviceIdentifier = p.Properties("DeviceID").Value.ToString
                        ' Takes 17 characters from "VID_"; for example, "USB\VID_1234&PID_5678\X"
                        ' gives "VID_1234&PID_5678", which then becomes "VID_1234+PID_5678".
                        .USB_DeviceId = Mid(p.Properties("DeviceID").Value.ToString, InStr(p.Properties("DeviceID").Value.ToString, "VID_"), 17)
                        '--- The c# format VID_0000&PID_0000 includes a & we change it to: +
                        .USB_DeviceId = .USB_DeviceId.Replace("&", "+")

                        ' Serial number is the text after the last "+" up to the next "\". For
                        ' example, "A\VID_1234+PID_5678+SN01\0000" gives "SN01\0000" and then
                        ' "SN01"; Mid is 1-based, so i + 2 starts just after the "+".
                        If .UniqueDeviceIdentifier.Contains("+") Then
                            For i As Integer = .UniqueDeviceIdentifier.Length - 1 To 0 Step -1
                                If (CStr(.UniqueDeviceIdentifier(i)) = "+") Then
                                    .SerialNumber = Mid(.UniqueDeviceIdentifier, i + 2)
                                    .SerialNumber = Mid(.SerialNumber, 1, InStr(.SerialNumber, "\") - 1)
                                    Exit For
                                End If
                            Next
                        Else
                            .SerialNumber = IOLDT_C.modCommon.GetFile(.UniqueDeviceIdentifier)
                        End If

                        ' For the name "USB Master (COM7)", ProductName becomes "USB Master",
                        ' _cname becomes "COM7)", and COMPort becomes "COM7". The COM port also
                        ' fills IPAddress.
                        .ProductName = Mid(_Name, 1, InStr(_Name, " (COM") - 1)
                        Dim _cname As String = Mid(_Name, InStr(_Name, "(COM") + 1)
                        .COMPort = Mid(_cname, 1, InStr(_cname, ")") - 1)
                        .IPAddress = .COMPort
                        .VendorID = masterMCTG.DeviceIdentity.vendorId
                        .DeviceID = masterMCTG.DeviceIdentity.deviceId

                        '--- auslesen der masterinformationen...
                        Dim _err As IOLDT_CI.CI.eError
                        ' errPortInUse means a client already has the port open; the query still
                        ' runs over that connection, but only a connection opened here is closed
                        ' afterwards.
                        _err = LLI_Connect(.COMPort, masterMCTG.FieldbusInterface.baudrate, masterMCTG.FieldbusInterface.MasterToolCommunication.revision, AddressOf Receive, AddressOf Disconnect)
                        Select Case (_err)
                            Case IOLDT_CI.CI.eError.errPortInUse, IOLDT_CI.CI.eError.success

                                LLI_GetMasterInfoReq(.COMPort, AddressOf LLI_MasterDiscoveryGetReq1)
                                Dim _masterinfoPresent As Boolean = False
                                ' Polls 11 times at 20 ms, about 220 ms, for
                                ' LLI_MasterDiscoveryGetReq1 to record this port as the one that
                                ' answered.
                                For j As Integer = 0 To 10
                                    System.Threading.Thread.Sleep(20)
                                    If (vMasterInfoCR = .COMPort) Then
                                        vMasterInfoCR = ""
                                        _masterinfoPresent = True

                                        ' When the master reports no device id, the vendor id
                                        ' falls back to the catalog value, and for the vendor ids
                                        ' listed below the device id is derived from the
                                        ' two-character type code.
                                        If (vMasterInfo.DeviceId = "0x000000") Then
                                            If (vMasterInfo.VendorId = "0x0000") Then
                                                vMasterInfo.VendorId = .VendorID
                                            End If
                                            If (vMasterInfo.VendorId = "0x014F") Then
                                                Select Case True
                                                    Case (vMasterInfo.DeviceTypeUSBV1 = "SE")
                                                        vMasterInfo.DeviceId = "0x000001"
                                                    Case (vMasterInfo.DeviceTypeUSBV1 = "DE")
                                                        vMasterInfo.DeviceId = "0x000002"
                                                    Case (vMasterInfo.DeviceTypeUSBV1 = "TS")
                                                        vMasterInfo.DeviceId = "0x000003"
                                                End Select
                                            End If
                                            If (vMasterInfo.VendorId = "0x0378") Then
                                                Select Case True
                                                    Case (vMasterInfo.DeviceTypeUSBV1 = "SE")
                                                        vMasterInfo.DeviceId = "0x000001"
                                                End Select
                                            End If

                                            .FW_OutOfDate = IOLDT_CI.CI_LLI.eOutOfDate.notset
                                            ' Plain string comparison: "1.0.3" and "1.1.5" sort
                                            ' below "1.2", so an update is required. "1.0.3" also
                                            ' starts with "1.0" and becomes NotSupported. "1.2.0"
                                            ' sorts above "1.2" and stays notset.
                                            If (vMasterInfo.RevisionFirmware < "1.2") Then
                                                .FW_OutOfDate = IOLDT_CI.CI_LLI.eOutOfDate.FirmwareUpdateRequired
                                                If (InStr(vMasterInfo.RevisionFirmware, "1.0") = 1) Then
                                                    .FW_OutOfDate = IOLDT_CI.CI_LLI.eOutOfDate.FirmwareUpdateRequiredNotSupported
                                                End If
                                            End If
                                        End If


                                        ' The entry is kept only if the reported ids, after the
                                        ' fallback above, equal the catalog ids.
                                        If (.DeviceID <> vMasterInfo.DeviceId) Then
                                            _masterinfoPresent = False
                                        End If
                                        If (.VendorID <> vMasterInfo.VendorId) Then
                                            _masterinfoPresent = False
                                        End If

                                        .Version = vMasterInfo.RevisionFirmware
                                        .IOStackRevision = vMasterInfo.RevisionIOLStack
                                        .MasterConfigStatus = vMasterInfo.MasterConfigState
                                        Exit For
                                    End If
                                Next
                                ' Clears the slot only if it still holds this class's own
                                ' callback, meaning the request went unanswered. The next port
                                ' then does not wait 3 s, and a client's pending callback is left
                                ' alone.
                                If (Not IsNothing(LLI_GetMasterInfoCon)) AndAlso (LLI_GetMasterInfoCon.Target Is Me) Then LLI_GetMasterInfoCon = Nothing


                                If (_masterinfoPresent = False) Then
                                    ' Drops the entry appended above, which is always the last
                                    ' one, by shrinking the array length by one.
                                    ReDim Preserve IOLMasters.MasterDiscoveryGet(IOLMasters.MasterDiscoveryGet.Length - 2)
                                End If

                                If (_err = IOLDT_CI.CI.eError.success) Then
                                    LLI_Disconnect(.COMPort)
                                End If

                            Case Else
                                ReDim Preserve IOLMasters.MasterDiscoveryGet(IOLMasters.MasterDiscoveryGet.Length - 2)
                        End Select

                    End With
                End If
            Else
                Dim _deviceId As String = p.Properties("DeviceID").Value.ToString


                If (InStr(_deviceId, "USB\VID_2843") = 1) Then

                    Dim _vid As String = ""
                    ' Takes the four characters after "USB\VID_2843&PID_", which is 17 characters
                    ' long; for example, "...&PID_0201..." gives "0x000201".
                    Dim _pid As String = "0x00" & Mid(_deviceId, 18, 4)
                    Select Case (_pid)
                        Case "0x000201"
                            _vid = "0x0001"
                            CreateNotSupportedMaster(IOLMasters, p, _vid, _pid, IOLDT_CI.CI_LLI.eOutOfDate.MasterNotSupported)

                        Case "0x000202"
                            _vid = "0x013D"
                            CreateNotSupportedMaster(IOLMasters, p, _vid, _pid, IOLDT_CI.CI_LLI.eOutOfDate.MasterNotSupported)

                        Case "0x000203"
                            _vid = "0x001A"
                            CreateNotSupportedMaster(IOLMasters, p, _vid, _pid, IOLDT_CI.CI_LLI.eOutOfDate.MasterNotSupported)

                        Case "0x000204"
                            _vid = "0x0152"
                            CreateNotSupportedMaster(IOLMasters, p, _vid, _pid, IOLDT_CI.CI_LLI.eOutOfDate.MasterNotSupported)

                        Case "0x000206"
                            _vid = "0x0136"
                            CreateNotSupportedMaster(IOLMasters, p, _vid, _pid, IOLDT_CI.CI_LLI.eOutOfDate.MasterNotSupported)

                        Case "0x000707"
                            _vid = "0x014F"
                            CreateNotSupportedMaster(IOLMasters, p, _vid, _pid, IOLDT_CI.CI_LLI.eOutOfDate.MasterNotSupported)

                        ' These ids are listed only when the entity name matches exactly;
                        ' otherwise nothing is added.
                        Case "0x000207", "0x000507"
                            _Name = ""
                            If Not IsNothing(p.Properties("Name").Value) Then
                                _Name = p.Properties("Name").Value.ToString
                            End If
                            If (_Name = "IO-Link USB-Master 2") Then
                                _vid = "0x014F"
                                CreateNotSupportedMaster(IOLMasters, p, _vid, _pid, IOLDT_CI.CI_LLI.eOutOfDate.FirmwareUpdateRequiredNotSupportedNotValid)
                            End If

                        Case "0x000209"
                            _Name = ""
                            If Not IsNothing(p.Properties("Name").Value) Then
                                _Name = p.Properties("Name").Value.ToString
                            End If
                            If (_Name = "IO-Link USB-Master 2") Then
                                _vid = "0x015E"
                                CreateNotSupportedMaster(IOLMasters, p, _vid, _pid, IOLDT_CI.CI_LLI.eOutOfDate.FirmwareUpdateRequiredNotSupportedNotValid)
                            End If

                        ' Any other id under this vendor prefix is still listed as unsupported,
                        ' with a placeholder vendor id.
                        Case Else
                            _vid = "0x????"
                            CreateNotSupportedMaster(IOLMasters, p, _vid, _pid, IOLDT_CI.CI_LLI.eOutOfDate.MasterNotSupported)

                    End Select

                End If
            End If


            ' Each WMI object and the collection and class are disposed once the list is built;
            ' the callback then receives the list on this thread.
            p.Dispose()
        Next
        objCol.Dispose()
        objQuery.Dispose()
        d(IOLMasters)
    End Sub
    ''' <summary>
    ''' Without WMI: opens each port SerialPort.GetPortNames lists (one already open is asked over
    ''' its connection) and keeps those whose master-info answer is a serial master of the catalog.
    ''' </summary>
    Private Sub ProbeSerialPorts(ByRef IOLMasters As IOLDT_CI.CI_LLI.clsMasterDiscoveryList)
        For Each port As String In System.IO.Ports.SerialPort.GetPortNames
            ' A failed connect can leave an entry in Connections, so it is removed before the next
            ' port is tried.
            Dim _err As IOLDT_CI.CI.eError = LLI_Connect(port, 0, "V2", AddressOf Receive, AddressOf Disconnect)
            If _err <> IOLDT_CI.CI.eError.success And _err <> IOLDT_CI.CI.eError.errPortInUse Then
                LLI_Disconnect(port)
                Continue For
            End If
            ' Cleared so that an answer left over from an earlier port is not taken for this one.
            vMasterInfoCR = ""
            LLI_GetMasterInfoReq(port, AddressOf LLI_MasterDiscoveryGetReq1)
            For j As Integer = 0 To 10
                System.Threading.Thread.Sleep(20)
                If vMasterInfoCR = port Then Exit For
            Next
            ' Closes only connections opened by this probe; a port already in use stays open for
            ' its owner.
            If _err = IOLDT_CI.CI.eError.success Then LLI_Disconnect(port)
            If vMasterInfoCR <> port Then
                LLI_GetMasterInfoCon = Nothing ' no answer: the next port gets the slot at once
                Continue For
            End If
            vMasterInfoCR = ""
            ' Keeps only ports whose reported ids map to a catalog master that uses the serial
            ' communication layer.
            Dim masterMCTG As IOLDT_MC.clsMasterType = MCTG_BL.GetMasterType(vMasterInfo.VendorId, vMasterInfo.DeviceId)
            If IsNothing(masterMCTG) OrElse masterMCTG.FieldbusInterface.type <> IOLDT_C.modCommNetProfile.eFBCommNetProfile.SerialComLayer Then Continue For
            ReDim Preserve IOLMasters.MasterDiscoveryGet(IOLMasters.MasterDiscoveryGet.Length)
            IOLMasters.MasterDiscoveryGet(IOLMasters.MasterDiscoveryGet.Length - 1) = New IOLDT_CI.CI_LLI.clsMasterDiscoveryGet
            With IOLMasters.MasterDiscoveryGet(IOLMasters.MasterDiscoveryGet.Length - 1)
                .UniqueDeviceIdentifier = port
                ' The port name stands in for the PnP identifier, so the serial number is derived
                ' from it with the same helper as the WMI path.
                .SerialNumber = IOLDT_C.modCommon.GetFile(port)
                .ProductName = masterMCTG.GetDeviceName
                .COMPort = port
                .IPAddress = port
                .VendorID = vMasterInfo.VendorId
                .DeviceID = vMasterInfo.DeviceId
                .Version = vMasterInfo.RevisionFirmware
                .IOStackRevision = vMasterInfo.RevisionIOLStack
                .MasterConfigStatus = vMasterInfo.MasterConfigState
            End With
        Next
    End Sub

    ''' <summary>
    ''' Appends one entry for a device that cannot be used, filled from the WMI entity plus the
    ''' given ids and status; no connection is opened.
    ''' </summary>
    Private Sub CreateNotSupportedMaster(ByRef IOLMasters As IOLDT_CI.CI_LLI.clsMasterDiscoveryList, _
                                         ByRef p As ManagementObject, _
                                         ByVal VID As String, _
                                         ByVal DID As String, _
                                         ByVal err As IOLDT_CI.CI_LLI.eOutOfDate)
        ReDim Preserve IOLMasters.MasterDiscoveryGet(IOLMasters.MasterDiscoveryGet.Length)
        IOLMasters.MasterDiscoveryGet(IOLMasters.MasterDiscoveryGet.Length - 1) = New IOLDT_CI.CI_LLI.clsMasterDiscoveryGet
        With IOLMasters.MasterDiscoveryGet(IOLMasters.MasterDiscoveryGet.Length - 1)
            .UniqueDeviceIdentifier = p.Properties("DeviceID").Value.ToString
            .USB_DeviceId = Mid(p.Properties("DeviceID").Value.ToString, InStr(p.Properties("DeviceID").Value.ToString, "VID_"), 17)

            Dim _Name As String = ""
            If Not IsNothing(p.Properties("Name").Value) Then
                _Name = p.Properties("Name").Value.ToString
            End If
            ' A name such as "Some Master (COM4)" splits into ProductName "Some Master" and
            ' COMPort "COM4"; a name without a port keeps the whole name and an empty COMPort.
            If InStr(_Name, "COM") > 0 Then
                .ProductName = Mid(_Name, 1, InStr(_Name, " (COM") - 1)
                Dim _cname As String = Mid(_Name, InStr(_Name, "(COM") + 1)
                .COMPort = Mid(_cname, 1, InStr(_cname, ")") - 1)
            Else
                .ProductName = _Name
                .COMPort = ""
            End If

            .IPAddress = .COMPort
            .VendorID = VID
            .DeviceID = DID
            .FW_OutOfDate = err
        End With
    End Sub
    ''' <summary>
    ''' Callback for discovery's own master-info requests. Setting vMasterInfoCR last signals the
    ''' polling loop that vMasterInfo belongs to that port.
    ''' </summary>
    Private Sub LLI_MasterDiscoveryGetReq1(ByRef CommRef As String, ByRef MasterInfo As IOLDT_CI.CI_LLI.clsMasterInfo, ByRef err As IOLDT_CI.CI.eError)
        vMasterInfo = MasterInfo
        vMasterInfoCR = CommRef
    End Sub

    ''' <summary>
    ''' Looks up catalog device type "M_0" and returns it when that type uses the serial
    ''' communication layer and its first variant name equals the entity name before " (COM"; if the
    ''' catalog has no such type it returns "".
    ''' </summary>
    Private Function CheckUSBName(ByVal Name As String) As String

        Dim mtypeId As String = "M_0"
        While (True)
            Dim _mtypeId As String = mtypeId
            Dim catinfo As IOLDT_C.CatalogUIInterface.clsCatalogInfo = MCTG_UI.GetCatalogInfoDeviceType(mtypeId)
            If IsNothing(catinfo) Then Return ""
            If catinfo.FBCommNetworkProfile.CommNetProfile = IOLDT_C.modCommNetProfile.eFBCommNetProfile.SerialComLayer Then
                Dim idx As Integer = InStr(Name, " (COM")
                If idx > 0 Then
                    Dim _name As String = Mid(Name, 1, idx - 1)
                    If (_name = catinfo.DeviceVariant(0).Name) Then
                        Return _mtypeId
                    End If
                End If
            End If
            If (mtypeId = "") Then
                Exit While
            End If
        End While

        Return ""
    End Function


    Public Sub LLI_MasterDiscoverySetReq(ByVal CommRef As String, ByRef DiscoverySet As IOLDT_CI.CI_LLI.clsMasterDiscoverySet, ByVal d As IOLDT_CI.CI_LLI.LLI_MasterDiscoverySetCon) Implements IOLDT_CI.CI_LLI.LLI_MasterDiscoverySetReq

        ' Setting discovery parameters is not offered here; the callback, if given, always
        ' receives errDeviceNotAvailable.
        If Not IsNothing(d) Then
            d(CommRef, IOLDT_CI.CI.eError.errDeviceNotAvailable)
        End If
    End Sub

#Region "Communication"


    ''' <summary>
    ''' A Req operation to send data
    ''' </summary>
    ''' <param name="CommRef"></param>
    ''' <param name="Data"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LLI_SendReq(ByVal CommRef As String, _
                                ByRef Data() As Byte) As IOLDT_CI.CI.eError _
                                Implements IOLDT_CI.CI_LLI.LLI_SendReq

        ' Sends on the matching entry; a closed port or a failed SendBlock reports
        ' errDeviceDisconnected.
        For i As Integer = 0 To Connections.Length - 1
            If (Connections(i).CommRef = CommRef) Then
                If Not Connections(i).USBPORT.DeviceOpened Then
                    Return IOLDT_CI.CI.eError.errDeviceDisconnected
                End If
                If Not Connections(i).USBPORT.SendBlock(Data) Then
                    Return IOLDT_CI.CI.eError.errDeviceDisconnected
                End If
            End If
        Next

        Return IOLDT_CI.CI.eError.success
    End Function

    ''' <summary>
    ''' A Ind operation to receive data
    ''' </summary>
    ''' <param name="CommRef"></param>
    ''' <param name="request"></param>
    ''' <remarks></remarks>
    Private Sub Receive(ByRef CommRef As String, ByRef request() As Byte, ByRef err As IOLDT_CI.CI.eError)
        ' A null frame is how the port object signals an error; otherwise only frames of at least
        ' 5 bytes whose third byte is 2 are handled, and the fourth byte selects the command.
        If Not IsNothing(request) Then
            If ((request.Length >= 5) And (request(2) = 2)) Then
                Dim Command As IOLDT_CI.CI.eCommCommand = &HFF
                ' Enum.Parse accepts the numeric text of the byte, so the command is the enum
                ' value equal to that byte.
                Command = System.Enum.Parse(GetType(IOLDT_CI.CI.eCommCommand), request(3).ToString())

                Select Case Command
                    Case IOLDT_CI.CI.eCommCommand.CommNotificationIndln_Master_ConfigStatus
                        For i As Integer = 0 To Connections.Length - 1
                            If (Connections(i).CommRef = CommRef) Then
                                Exit For
                            End If
                        Next
                    Case IOLDT_CI.CI.eCommCommand.CommNotificationIndShutDown

                    ' With a pending master-info request, the frame is parsed here; without one,
                    ' it goes to the connection's own receive callback.
                    Case IOLDT_CI.CI.eCommCommand.GetMasterInfoRes
                        If Not IsNothing(LLI_GetMasterInfoCon) Then

                            Dim _receivedData As String = ""
                            For i As Integer = 0 To request.Length - 1
                                _receivedData &= IOLDT_C.modCommon.HEX2(request(i))
                            Next

                            Dim _Info As New IOLDT_CI.CI_LLI.clsMasterInfo
                            ' Device id is bytes 13 to 15 read big-endian as 6 hex digits, so 00
                            ' 00 01 gives "0x000001". Vendor id is bytes 11 and 12 as 4 hex
                            ' digits, so 01 4F gives "0x014F".
                            _Info.DeviceId = "0x" & Right("000000" & Hex((request(13) * &H100 * &H100 + request(14) * &H100 + request(15))).ToString, 6)
                            _Info.VendorId = "0x" & Right("0000" & Hex((request(11) * &H100 + request(12))).ToString, 4)
                            ' Bytes 5 to 7 are read as characters, so '1' '2' '0' gives "1.2.0".
                            _Info.RevisionFirmware = Chr(request(5)) & "." & Chr(request(6)) & "." & Chr(request(7))
                            If (request(16) = &H0) And (request(17) = &H0) And (request(18) = &H0) Then
                                _Info.RevisionIOLStack = ""
                            Else
                                ' A middle byte below 5 is a raw number and is turned into its
                                ' digit character; for example, '1', 1, '0' gives "1.1.0".
                                If (request(17) < &H5) Then
                                    _Info.RevisionIOLStack = Chr(request(16)) & "." & Chr(request(17) + 48) & "." & Chr(request(18))
                                Else
                                    _Info.RevisionIOLStack = Chr(request(16)) & "." & Chr(request(17)) & "." & Chr(request(18))
                                End If
                            End If
                            _Info.DeviceTypeUSBV1 = Chr(request(8)) & Chr(request(9))
                            _Info.MasterConfigState = request(19)
                            ' The slot is cleared after the callback runs, which releases any
                            ' LLI_GetMasterInfoReq waiting for it.
                            LLI_GetMasterInfoCon(CommRef, _Info, IOLDT_CI.CI.eError.success)
                            LLI_GetMasterInfoCon = Nothing
                        Else
                            For i As Integer = 0 To Connections.Length - 1
                                If (Connections(i).CommRef = CommRef) Then
                                    Connections(i).LLI_ReceiveCon(CommRef, request, IOLDT_CI.CI.eError.success)
                                    Exit For
                                End If
                            Next

                        End If
                    Case Else
                        For i As Integer = 0 To Connections.Length - 1
                            If (Connections(i).CommRef = CommRef) Then
                                ' A connection opened by discovery has this same method as its
                                ' callback; forwarding to it would send the frame straight back
                                ' here.
                                If (Connections(i).LLI_ReceiveCon.Method.Name = "Receive") Then
                                    Exit For
                                End If
                                Connections(i).LLI_ReceiveCon(CommRef, request, IOLDT_CI.CI.eError.success)
                                Exit For
                            End If
                        Next
                End Select

            End If
        Else
            ' On a disconnect error, the client's disconnect callback is told, if one is set.
            If (err = IOLDT_CI.CI.eError.errDeviceDisconnected) Then
                For i As Integer = 0 To Connections.Length - 1
                    If (Connections(i).CommRef = CommRef) Then
                        If (IsNothing(Connections(i).LLI_DisconnectCon)) Then Exit For
                        Connections(i).LLI_DisconnectCon(CommRef, IOLDT_CI.CI.eError.errDeviceDisconnected)
                        Exit For
                    End If
                Next
            End If
        End If

    End Sub

#End Region

End Class
