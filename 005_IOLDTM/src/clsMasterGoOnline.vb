' Runs the go-online sequence for one master as a chain of completion callbacks. It connects,
' checks the master's identity, reads every port's configuration and compares it with the tool's
' ports. Then it either writes the tool configuration to the master or takes the master's
' configuration into the tool. cbResult, stored by GoOnline, carries the single outcome, and the
' failure and cancel paths set MasterConfigState back to 0. mp collects the master's port
' configurations across the GoOnline3 replies, and OnlineCnt counts set-port-config replies across
' Online4 and Online5. Dialog texts come through msg and the wait cursor through cursor.
Imports IOLDT_CI
Imports IOLDT_MC
Imports IOLDT_IODI
Imports IOLDT_C

Public Class clsMasterGoOnline
    Private IOLM As Master_Interface
    Private Cont As New IOLDT_C.clsContinue
    Private msg As D_msg
    Private cursor As D_Cursor
    ''' <summary>
    ''' Set on each GoOnline call and used by every later step to report the result.
    ''' </summary>
    Private cbResult As Master_Interface.dlg_MasterGoOnlineCon
    ''' <summary>
    ''' Master-side port configurations, one slot per port. GoOnline2 reallocates it with empty
    ''' slots, GoOnline3 fills it, and a failed port reply sets it to Nothing.
    ''' </summary>
    Private mp() As Master_Interface.clsIOL_Master_Port
    ''' <summary>
    ''' Reset to 0 before the clearing round and again before the writing round.
    ''' </summary>
    Private OnlineCnt As Integer = 0

    Public Sub New(ByVal pIOLM As Master_Interface, _
                                        ByRef pmsg As D_msg, _
                                        ByRef pCursor As D_Cursor)
        IOLM = pIOLM
        msg = pmsg
        cursor = pCursor
    End Sub

    'possible cursor values:  wait, arrow
    'delegate from call to this class
    Public Delegate Sub D_Cursor(ByVal WaitCursor As Boolean)
    Private Sub SetCursor(ByVal WaitCursor As Boolean)
        ' The cursor delegate is optional; without it, the cursor is left as it is.
        If Not IsNothing(cursor) Then
            cursor.Invoke(WaitCursor)
        End If
    End Sub

    'TextId: id string, which identifies this text
    'DefaultText: text which shall be used in case the id is not stored in a resource
    'delegate from call to this class
    Public Delegate Function D_msg(ByVal TextId As String, ByVal DefaultText As String) As String

    Public Sub GoOnline(ByRef d As Master_Interface.dlg_MasterGoOnlineCon, _
                        ByRef dis As CI.IOL_DisconnectCon, _
                        ByRef MCSind As CI.IOL_MasterInfoIndication)

        cbResult = d
        ' Every try starts from state 0, which is also pushed to the devices through the property
        ' setter.
        IOLM.MasterConfigState = 0

        If IOLM.MasterInstanceData.UniqueDeviceIdentifier = "" Then
            cbResult.Invoke(Master_Interface.eGoOnlineResult.NoMasterAssigned)
            Exit Sub
        End If

        ' Ethernet masters are addressed by IP address, all others by CommRef. GoOnline1 receives
        ' the connect result.
        If Not IOLM.MCI.IOL_IsConnected Then
            If IOLM.MasterType.FieldbusInterface.MasterToolCommunication.type = clsMasterType.eMasterToolCommunicationType.ethernet Then
                IOLM.MCI.IOL_ConnectReq(IOLM.MasterInstanceData.IPAddress, IOLM.MasterType.FieldbusInterface.baudrate, 3, AddressOf GoOnline1, dis, MCSind)
            Else
                IOLM.MCI.IOL_ConnectReq(IOLM.MasterInstanceData.CommRef, IOLM.MasterType.FieldbusInterface.baudrate, 3, AddressOf GoOnline1, dis, MCSind)
            End If
        End If

    End Sub

    Private Sub GoOnline1(ByRef err As CI.eError)

        If err = CI.eError.NOERROR Then

            ' Ethernet and communication-server masters skip the master info and port comparison.
            ' They are reported online right away with config state 36.
            If IOLM.MasterType.FieldbusInterface.MasterToolCommunication.type = clsMasterType.eMasterToolCommunicationType.ethernet Or IOLM.MasterType.FieldbusInterface.MasterToolCommunication.type = clsMasterType.eMasterToolCommunicationType.CS Then
                'for ioknight
                IOLM.MasterConfigState = 36
                cbResult.Invoke(Master_Interface.eGoOnlineResult.isOnline)
            Else
                ' Other master types continue with the identity check in GoOnline2.
                IOLM.MCI.IOL_GetMasterInfoReq(AddressOf GoOnline2)
            End If

        Else

            IOLM.MasterConfigState = 0
            cbResult.Invoke(Master_Interface.eGoOnlineResult.ConnectionFailed)

        End If


    End Sub

    ''' <summary>
    ''' Only a master whose vendor and device ids match the master type goes on. Its reported config
    ''' state is kept for the dialog choice in GoOnline31.
    ''' </summary>
    Private Sub GoOnline2(ByRef MasterInfo As CI_LLI.clsMasterInfo, _
                                                    ByRef err As CI.eError)

        If err <> CI.eError.NOERROR Then
            cbResult.Invoke(Master_Interface.eGoOnlineResult.MasterNotAvailable)
            IOLM.MasterConfigState = 0

            Exit Sub
        End If

        If (IOLM.MasterType.DeviceIdentity.vendorId = MasterInfo.VendorId) And _
            (IOLM.MasterType.DeviceIdentity.deviceId = MasterInfo.DeviceId) Then

            IOLM.MasterConfigState = MasterInfo.MasterConfigState

            ' Fresh empty slots let GoOnline3 tell which ports have already answered.
            ReDim mp(IOLM.GetNbOfPorts - 1)

            For i = 0 To mp.Length - 1
                ' One request per tool port, numbered from 0. GoOnline3 places each reply by its
                ' port number, so reply order does not matter.
                IOLM.MCI.IOL_GetPortConfigReq(CUInt(i), AddressOf GoOnline3)
            Next

        Else
            cbResult.Invoke(Master_Interface.eGoOnlineResult.MasterChanged)
            IOLM.MasterConfigState = 0

        End If

    End Sub

    Private Sub GoOnline3(ByVal Port As UInt32, _
                                ByRef PC As CI.clsPortConfig, _
                                ByRef err As CI.eError)
        ' After a failed port the try has ended: the other ports' replies are not taken.
        If IsNothing(mp) Then Exit Sub
        If err <> CI.eError.NOERROR Then
            mp = Nothing
            IOLM.MasterConfigState = 0
            cbResult.Invoke(Master_Interface.eGoOnlineResult.MasterNotAvailable)
            Exit Sub
        End If

        ' A port that has answered already is not taken again, so a repeated reply cannot start
        ' the comparison a second time.
        If Port < mp.Length AndAlso Not IsNothing(mp(Port)) Then Exit Sub
        ' fInit stays True only if every slot is filled after this reply, so the comparison starts
        ' on the last reply, whichever port sends it.
        Dim fInit As Boolean = True

        For i = 0 To mp.Length - 1
            If Port = i Then
                mp(Port) = New Master_Interface.clsIOL_Master_Port
                mp(Port).PortMode = PC.ConfiguredMode
                mp(Port).PortModeDetails = PC.ModeDetails
                mp(Port).ConfiguredRevisionID = PC.ConfiguredRevisionId
                mp(Port).DSconfigure = PC.DSConfigure
                mp(Port).InspectionLevel = PC.InspectionLevel
                mp(Port).ConfiguredDeviceID = PC.DeviceID
                mp(Port).ConfiguredVendorID = PC.VendorID

                ' The serial number is cut at the first Chr(0). For "AB12" & Chr(0) & "xx", InStr
                ' gives 5 and Mid keeps the first 4 characters, "AB12".
                If InStr(PC.SerialNumber, Chr(0)) > 0 Then
                    mp(i).ConfiguredSerialNumber = Mid(PC.SerialNumber, 1, InStr(PC.SerialNumber, Chr(0)) - 1)
                Else
                    mp(Port).ConfiguredSerialNumber = PC.SerialNumber
                End If

                mp(Port).SerialNumber = mp(Port).ConfiguredSerialNumber

                mp(Port).NbOfInputData = PC.InputLength
                mp(Port).NbOfOutputData = PC.OutputLength
                mp(Port).UniqueId = PC.UniqueID
                mp(Port).SA = PC.SA

            End If

            If IsNothing(mp(i)) Then
                fInit = False
            End If
        Next

        If Not fInit Then Exit Sub

        ' GoOnline31 is handed to Cont instead of being called from inside this reply handler.
        Cont.CallContinue(AddressOf GoOnline31)

    End Sub

    Private Enum eCompPortResult As Integer
        equal
        notEqual
        initial
    End Enum

    ''' <summary>
    ''' Chooses by the comparison result and the low three bits of MasterConfigState (MCSmask 7).
    ''' For state 8, 8 And 7 = 0, so a difference offers Yes to write, No to read or Cancel. For
    ''' state 5, 5 And 7 = 5, so only read or cancel is offered. All master ports inactive means
    ''' writing without asking; equal configurations report online with no changes.
    ''' </summary>
    Private Sub GoOnline31()
        Dim PortCompResult As eCompPortResult = comparePortConfig(mp)
        Dim Result As MsgBoxResult = MsgBoxResult.Cancel
        Dim SyncConfig As Boolean = False
        Dim MCSmask As Byte = 7


        If (PortCompResult = eCompPortResult.notEqual) And _
            ((IOLM.MasterConfigState And MCSmask) = 0) Then
            ' The wait cursor is off while the dialog is open and back on after any answer that
            ' does not cancel.
            SetCursor(False)

            Result = MsgBox(msg.Invoke("SyncConfig", "Synchronize configuration: Write configuration shown in the tool to the master?" & vbNewLine & _
                                        "Yes:  Configuration which is shown in the tool is written to the master" & vbNewLine & _
                                        "No:   Configuration is read from master"), _
                                    MsgBoxStyle.YesNoCancel, cTitel)
            If Result = MsgBoxResult.Cancel Then
                cbResult.Invoke(Master_Interface.eGoOnlineResult.Canceled)
                IOLM.MasterConfigState = 0
                Exit Sub
            End If
            ' Yes writes the tool configuration; No falls through to the read branch.
            SyncConfig = (Result = MsgBoxResult.Yes)
            SetCursor(True)

        ElseIf (PortCompResult = eCompPortResult.notEqual) And _
               ((IOLM.MasterConfigState And MCSmask) <> 0) Then
            SetCursor(False)

            Result = MsgBox(msg.Invoke("ReadMasterConfig", "Configurations in tool and master are different. Configuration can be read from master." & vbNewLine & _
                                       "Note: If configuration is set from the PLC, the tool can only read and is not allowed to change the configuration." & vbNewLine & _
                                       "Do you want to read the configuration?"), _
                                MsgBoxStyle.YesNo, cTitel)
            If Result = MsgBoxResult.No Then
                cbResult.Invoke(Master_Interface.eGoOnlineResult.Canceled)
                IOLM.MasterConfigState = 0
                Exit Sub
            End If
            SyncConfig = False
            SetCursor(True)

        ElseIf (PortCompResult = eCompPortResult.initial) Then
            SyncConfig = True
        Else
            cbResult.Invoke(Master_Interface.eGoOnlineResult.isOnline)
            Exit Sub
        End If

        If SyncConfig Then
            'write tool configuration to master
            OnlineCnt = 0

            ' Writing takes two rounds. This first round sets every port to inactive with zero ids
            ' and lengths, and Online4 sends the tool's real configuration only after all ports
            ' have answered.
            Dim pc As New CI.clsPortConfig

            pc.ConfiguredMode = CI.eConfiguredMode.inactive
            pc.ModeDetails = 0
            pc.ConfiguredRevisionId = iIODI.eIOLRevision.V10
            pc.DeviceID = 0
            pc.DSConfigure = CI.eDSConfigure.downloadAndStore
            pc.InputLength = 0
            pc.InspectionLevel = CI.eInspectionLevel.noCheck
            pc.OutputLength = 0
            pc.SerialNumber = ""
            pc.VendorID = 0
            pc.UniqueID = 0

            For i = 0 To IOLM.GetNbOfPorts - 1
                IOLM.MCI.IOL_SetPortConfigReq(CUInt(i), pc, AddressOf Online4)
            Next
        Else
            'read online configuration from master 
            Dim ccfg As New clsCheckIOLConfig
            ' p serves both as the id for IOL_Master_Port and as the index into mp, so this relies
            ' on the tool's port ids matching their positions.
            For p = 0 To IOLM.GetNbOfPorts - 1

                'set port cfg of master port
                IOLM.IOL_Master_Port(p).PortMode = mp(p).PortMode
                IOLM.IOL_Master_Port(p).ConfiguredRevisionID = mp(p).ConfiguredRevisionID
                IOLM.IOL_Master_Port(p).ConfiguredDeviceID = mp(p).ConfiguredDeviceID
                IOLM.IOL_Master_Port(p).DSconfigure = mp(p).DSconfigure
                IOLM.IOL_Master_Port(p).NbOfInputData = mp(p).NbOfInputData
                IOLM.IOL_Master_Port(p).InspectionLevel = mp(p).InspectionLevel
                IOLM.IOL_Master_Port(p).PortModeDetails = mp(p).PortModeDetails
                IOLM.IOL_Master_Port(p).NbOfOutputData = mp(p).NbOfOutputData
                IOLM.IOL_Master_Port(p).ConfiguredSerialNumber = mp(p).ConfiguredSerialNumber
                IOLM.IOL_Master_Port(p).ConfiguredVendorID = mp(p).ConfiguredVendorID

                ' After ten configured fields are copied from the master snapshot, TakeOver is
                ' called with the port and its number.
                ccfg.TakeOver(IOLM.IOL_Master_Port(p), IOLM.IOL_Master_Port(p), p, IOLM, DCtg_BL)

            Next
            ' The read path sends nothing to the master, so online is reported as soon as the loop
            ' ends.
            cbResult.Invoke(Master_Interface.eGoOnlineResult.isOnline)
        End If

    End Sub


    Private Sub Online4(ByVal Port As UInt32, ByRef err As CI.eError)
        If err <> CI.eError.NOERROR Then
            IOLM.MasterConfigState = 0
            cbResult.Invoke(Master_Interface.eGoOnlineResult.ConnectionFailed)
        End If

        ' Every reply is counted, error or not. Only the reply that brings OnlineCnt to
        ' GetNbOfPorts (the fourth on a four-port master) starts the second round.
        OnlineCnt += 1
        If OnlineCnt <> IOLM.GetNbOfPorts Then Exit Sub
        ' Reset so Online5 counts the second round from zero.
        OnlineCnt = 0

        For p = 0 To IOLM.GetNbOfPorts - 1

            'transfer port cfg to DL instance
            Dim pc As New IOLDT_CI.CI.clsPortConfig
            pc.ConfiguredMode = IOLM.IOL_Master_Port(p).PortMode
            pc.ModeDetails = IOLM.IOL_Master_Port(p).PortModeDetails
            pc.ConfiguredRevisionId = IOLM.IOL_Master_Port(p).ConfiguredRevisionID
            pc.DeviceID = IOLM.IOL_Master_Port(p).ConfiguredDeviceID
            pc.DSConfigure = IOLM.IOL_Master_Port(p).DSconfigure
            pc.InputLength = IOLM.IOL_Master_Port(p).NbOfInputData
            pc.InspectionLevel = IOLM.IOL_Master_Port(p).InspectionLevel
            pc.OutputLength = IOLM.IOL_Master_Port(p).NbOfOutputData
            pc.SerialNumber = IOLM.IOL_Master_Port(p).ConfiguredSerialNumber
            pc.VendorID = IOLM.IOL_Master_Port(p).ConfiguredVendorID
            ' This round also carries the tool port's UniqueId and SA.
            pc.UniqueID = IOLM.IOL_Master_Port(p).UniqueId
            pc.SA = IOLM.IOL_Master_Port(p).SA

            IOLM.MCI.IOL_SetPortConfigReq(CUInt(p), pc, AddressOf Online5)

        Next

    End Sub
    Private Sub Online5(ByVal Port As UInt32, ByRef err As CI.eError)
        If err <> CI.eError.NOERROR Then
            IOLM.MasterConfigState = 0

            cbResult.Invoke(Master_Interface.eGoOnlineResult.ConnectionFailed)
        End If

        OnlineCnt += 1
        ' isOnline is reported once the second round's replies reach the port count.
        If OnlineCnt <> IOLM.GetNbOfPorts Then Exit Sub

        cbResult.Invoke(Master_Interface.eGoOnlineResult.isOnline)

    End Sub

    ''' <summary>
    ''' Returns initial when every master port is inactive, including for an empty array. Otherwise
    ''' it returns notEqual at the first difference, checked port by port, and equal if there is
    ''' none. Vendor, device and revision ids are compared only when the master's inspection level
    ''' is not noCheck.
    ''' </summary>
    Private Function comparePortConfig(ByRef mp() As Master_Interface.clsIOL_Master_Port) As eCompPortResult

        Dim pInit As Boolean = True

        'check if all ports are cleared
        For i = 0 To mp.Length - 1
            If mp(i).PortMode <> CI.eConfiguredMode.inactive Then
                pInit = False
                Exit For
            End If
        Next

        If pInit Then
            Return eCompPortResult.initial
        End If


        For i = 0 To mp.Length - 1

            If mp(i).InspectionLevel <> IOLM.IOL_Master_Port(i).InspectionLevel Then
                Return eCompPortResult.notEqual
            End If

            If mp(i).InspectionLevel <> CI.eInspectionLevel.noCheck Then
                'check vendor id, deviceid and revision
                If mp(i).ConfiguredDeviceID <> IOLM.IOL_Master_Port(i).ConfiguredDeviceID Then
                    Return eCompPortResult.notEqual
                End If

                If mp(i).ConfiguredVendorID <> IOLM.IOL_Master_Port(i).ConfiguredVendorID Then
                    Return eCompPortResult.notEqual
                End If

                ' A noDevice revision from the master is changed to V10 inside mp itself, and a
                ' tool port with a noDevice revision accepts any master revision. Example: master
                ' noDevice and tool V10 become V10 = V10, which counts as equal.
                If mp(i).ConfiguredRevisionID = iIODI.eIOLRevision.noDevice Then mp(i).ConfiguredRevisionID = iIODI.eIOLRevision.V10
                If (mp(i).ConfiguredRevisionID <> IOLM.IOL_Master_Port(i).ConfiguredRevisionID) And _
                    (IOLM.IOL_Master_Port(i).ConfiguredRevisionID <> iIODI.eIOLRevision.noDevice) Then
                    Return eCompPortResult.notEqual
                End If
            End If

            ' Only the low four bits of the inspection level decide whether the serial number is
            ' compared.
            If ((mp(i).InspectionLevel And &HF) = iIODI.eInspectionLevel.VendorIdDeviceIdSerial) Then
                'check serial number
                If mp(i).ConfiguredSerialNumber <> IOLM.IOL_Master_Port(i).ConfiguredSerialNumber Then
                    Return eCompPortResult.notEqual
                End If
            End If

            If mp(i).DSconfigure <> IOLM.IOL_Master_Port(i).DSconfigure Then
                Return eCompPortResult.notEqual
            End If


            If mp(i).PortMode <> IOLM.IOL_Master_Port(i).PortMode Then
                Return eCompPortResult.notEqual
            End If

            If mp(i).PortModeDetails <> IOLM.IOL_Master_Port(i).PortModeDetails Then
                Return eCompPortResult.notEqual
            End If

            ' Data lengths count only for modes outside this list; for these five modes, differing
            ' lengths are ignored.
            Select Case mp(i).PortMode


                Case CI.eConfiguredMode.inactive, CI.eConfiguredMode.standardInput, CI.eConfiguredMode.standardOutput, _
                        CI.eConfiguredMode.smartSensorMode1, CI.eConfiguredMode.DEVICEINPUT16bytes

                Case Else
                    If mp(i).NbOfInputData <> IOLM.IOL_Master_Port(i).NbOfInputData Then
                        Return eCompPortResult.notEqual
                    End If
                    If mp(i).NbOfOutputData <> IOLM.IOL_Master_Port(i).NbOfOutputData Then
                        Return eCompPortResult.notEqual
                    End If

            End Select

            ' UniqueId is compared for every port, whatever its mode or inspection level.
            If mp(i).UniqueId <> IOLM.IOL_Master_Port(i).UniqueId Then
                Return eCompPortResult.notEqual
            End If

        Next


        Return eCompPortResult.equal

    End Function
End Class
