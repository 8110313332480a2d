' Drives an IO-Link master reached over a USB subnet. Each request builds a ClsTHeader block,
' hands it to the subnet's SendBlock under this master's serial number, then blocks in
' WaitOnResponse until ReceiveBlock sets the confirmation flag for that request. ReceiveBlock
' handles every reply: it stores the block in ReceiveData, records mode state, sets flags and
' appends readable text to sTemp, which ReadMessages hands out and clears. Requests clear their
' flag before sending and read their answer from the shared ReceiveData afterwards, so they have
' to run one at a time. The abstract ClsTopSubnet builds the master objects from the project's
' device list, keys them by path name and resolves GetDevice lookups through them.
Imports System.Xml.Serialization
Imports System.IO

Public Class ClsTopMasterUSB
    Inherits ClsTopMaster

    ''' <summary>
    ''' Set together with the inherited mySubNet in InitializeTopology; every command and poll in
    ''' this class goes through this reference.
    ''' </summary>
    Private mySubnetUSB As ClsTopSubnet
    ''' <summary>
    ''' Taken from the Name passed to InitializeTopology and passed as the id on every SendBlock and
    ''' PollForResult call.
    ''' </summary>
    Private mySerialNumber As String
    ''' <summary>
    ''' Filled only by a 103 reply in ReceiveBlock; GetInterfaceVersion blanks it before each
    ''' request so that a failed request never returns an old version.
    ''' </summary>
    Private InterfaceVersion As String
    ''' <summary>
    ''' Replaced by every block ReceiveBlock receives, so after a wait it holds the last reply,
    ''' which callers read as the answer to their own request.
    ''' </summary>
    Public ReceiveData As New ClsTHeader
    ''' <summary>
    ''' Each flag below is cleared by a request just before sending and set by ReceiveBlock for
    ''' matching reply codes: read 9 and 6, write 8 and 7, mode 1 and 14, version 103, read inputs
    ''' 10 and 13, write outputs 11. WaitOnResponse watches it by reference.
    ''' </summary>
    Private m_bReadConfirmation As Boolean
    Private m_bWriteConfirmation As Boolean
    Private m_bModeConfirmation As Boolean
    Private m_bGetVersionConfirmation As Boolean
    Private m_bReadInputsConfirmation As Boolean
    Private m_bWriteOutputsConfirmation As Boolean
    ''' <summary>
    ''' Updated only by a 14 reply, together with ActualBaudrate; IOLM_GetMode copies both out after
    ''' its wait succeeds.
    ''' </summary>
    Private bSensorConnected As Boolean
    Private ActualBaudrate As Byte

    Public Overrides Function InitializeTopology(ByVal Name As String, ByRef T As clsProject, ByVal subnet As ClsTopSubnet, ByRef ActualDevice As clsProject.s_Device) As Boolean
        mySubnetUSB = subnet
        mySubNet = subnet
        mySerialNumber = Name
    End Function

    Public Overrides Function GoOnline() As Boolean
        GoOnline = mySubnetUSB.GoOnline(mySerialNumber)
    End Function

    Public Overrides Function GoOffline() As Boolean
        ' Resets each port listed in the device's IOL_Master_Ports, numbered from 0, before the
        ' subnet takes this serial number offline; reset results are ignored and True is always
        ' returned.
        For I As Integer = 0 To Invokation.IOL_Master_Ports.Length - 1
            IOLM_Reset(I)
        Next I
        mySubnetUSB.GoOffline(mySerialNumber)
        GoOffline = True
    End Function

    Public Overrides Function GetConfig(ByVal Port As Integer) As clsProject.s_Device.s_IOL_Master_Ports
        ' These defaults (both pins IOLINK, blank IDs) are what the caller gets if the connect or
        ' mode query fails or no sensor reports connected.
        GetConfig = New clsProject.s_Device.s_IOL_Master_Ports
        GetConfig.Pin2.PortType = clsProject.e_iolink_modes.IOLINK
        GetConfig.Pin4.PortType = clsProject.e_iolink_modes.IOLINK
        GetConfig.Pin2.VendorID = ""
        GetConfig.Pin2.DeviceID = ""
        GetConfig.Pin4.VendorID = ""
        GetConfig.Pin4.DeviceID = ""
        ' Requests the IOLM_Connect mode with cycle-time byte 0 first; if that is not confirmed
        ' the defaults above are returned.
        If IOLM_Connect(Port, 0) = False Then
            Exit Function
        End If
        Dim baudrate As Byte
        ' This local hides the field of the same name; IOLM_GetMode fills it through its ByRef
        ' argument.
        Dim bSensorConnected As Boolean = False
        Dim loopCount As Integer = 0
        ' Queries the mode at most five times, sleeping 200 ms after each try, so a sensor not
        ' reported connected within about one second leaves the defaults. A failed query ends the
        ' function at once.
        While (loopCount < 5 And bSensorConnected = False)
            If IOLM_GetMode(Port, bSensorConnected, baudrate) = False Then
                Exit Function
            End If
            loopCount += 1
            System.Threading.Thread.Sleep(200)
        End While
        If bSensorConnected = False Then Exit Function
        ' Bytes of index 0, subindex 0 are used by position: 2 for the minimum cycle time, 7 and 8
        ' for the vendor ID, 9 to 11 for the device ID.
        Dim Value() As Byte = ReadParameter(Port, 0, 0)
        If IsNothing(Value) = False Then
            GetConfig.Pin2.PortType = clsProject.e_iolink_modes.NC
            GetConfig.Pin4.PortType = clsProject.e_iolink_modes.IOLINK
            ' Two bytes, high first: 0x01 and 0x2F give 1*256+47 = 303.
            GetConfig.Pin4.VendorID = Value(7) * 256 + Value(8)
            ' Three bytes, high first: 0x00, 0x01, 0x02 give 0*65536+1*256+2 = 258.
            GetConfig.Pin4.DeviceID = Value(9) * 256 * 256 + Value(10) * 256 + Value(11)
            Dim dt As Integer = 0
            ' The top two bits of byte 2 pick an offset and step, and the low six bits a
            ' multiplier. 0x45 (01 000101) takes case 1: 6400+400*5 = 8400; 0x0A takes case 0:
            ' 100*10 = 1000.
            Select Case (Value(2) >> 6)
                Case 0
                    dt = 100 * (Value(2) And &H3F)
                Case 1
                    dt = 6400 + 400 * (Value(2) And &H3F)
                Case 2
                    dt = 32000 + 1600 * (Value(2) And &H3F)
                Case 3
                    dt = 134400 + 6400 * (Value(2) And &H3F)
            End Select
            GetConfig.Pin4.MinCycleTime = dt.ToString
        Else
            GetConfig.Pin2.PortType = clsProject.e_iolink_modes.NC
            GetConfig.Pin4.PortType = clsProject.e_iolink_modes.IOLINK
        End If

    End Function

    ''' <summary>
    ''' Set-mode command 1 with the cycle time in Data(0) and mode byte 1 in Data(1). Data is a Byte
    ''' array, so a CycleTime above 255 overflows and the Catch shows the message and returns False.
    ''' </summary>
    Public Function IOLM_Connect(ByVal Port As Integer, ByVal CycleTime As Integer) As Boolean
        Dim Command As New ClsTHeader
        Dim ret As Boolean
        Try
            Command.Length = 8
            Command.Type = 2
            Command.Command = 1
            Command.Port = Port
            Command.Data = New Byte(2) {}
            Command.Data(0) = CycleTime
            Command.Data(1) = 1
            Command.Data(2) = 0 'reserved
            ' Cleared before sending so a confirmation left from an earlier mode request cannot
            ' end the wait at once; any 1 or 14 reply sets it.
            m_bModeConfirmation = False
            ret = mySubnetUSB.SendBlock(mySerialNumber, Command)
            If ret = True Then
                IOLM_Connect = WaitOnResponse(m_bModeConfirmation)
            Else
                IOLM_Connect = False
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            IOLM_Connect = False
        End Try
    End Function

    ''' <summary>
    ''' Same command-1 block as IOLM_Connect, with mode byte 5 and cycle-time byte 0; Data(2) stays
    ''' 0 from the allocation.
    ''' </summary>
    Public Function IOLM_FallBack(ByVal Port As Integer) As Boolean
        Dim Command As New ClsTHeader
        Dim ret As Boolean
        Try
            Command.Length = 7
            Command.Type = 2
            Command.Command = 1
            Command.Port = Port
            Command.Data = New Byte(2) {}
            Command.Data(0) = 0
            Command.Data(1) = 5
            m_bModeConfirmation = False
            ret = mySubnetUSB.SendBlock(mySerialNumber, Command)
            If ret = True Then
                IOLM_FallBack = WaitOnResponse(m_bModeConfirmation)
            Else
                IOLM_FallBack = False
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            IOLM_FallBack = False
        End Try
    End Function

    ''' <summary>
    ''' Mode byte 0 with cycle-time byte 0; GoOffline calls this for every configured port.
    ''' </summary>
    Public Overridable Function IOLM_Reset(ByVal Port As Integer) As Boolean
        Dim Command As New ClsTHeader
        Dim ret As Boolean
        Try
            Command.Length = 8
            Command.Type = 2
            Command.Command = 1
            Command.Port = Port
            Command.Data = New Byte(2) {}
            Command.Data(0) = 0
            Command.Data(1) = 0
            Command.Data(2) = 0
            m_bModeConfirmation = False
            ret = mySubnetUSB.SendBlock(mySerialNumber, Command)
            If ret = True Then
                IOLM_Reset = WaitOnResponse(m_bModeConfirmation)
            Else
                IOLM_Reset = False
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            IOLM_Reset = False
        End Try
    End Function

    ''' <summary>
    ''' Sends command 14 and, once the mode flag is set, copies out the connected state and baudrate
    ''' ReceiveBlock stored. The ByRef outputs are left untouched when False is returned.
    ''' </summary>
    Public Function IOLM_GetMode(ByVal Port As Integer, ByRef SensorConnected As Boolean, ByRef Baudrate As Byte) As Boolean
        Dim Command As New ClsTHeader
        Dim ret As Boolean

        Try
            Command.Length = 5
            Command.Type = 2
            Command.Command = 14
            Command.Port = Port
            Command.Data = New Byte(0) {}
            m_bModeConfirmation = False
            ret = mySubnetUSB.SendBlock(mySerialNumber, Command)
            If ret = True Then
                If WaitOnResponse(m_bModeConfirmation) = True Then
                    SensorConnected = bSensorConnected
                    Baudrate = ActualBaudrate
                    IOLM_GetMode = True
                Else
                    IOLM_GetMode = False
                End If
            Else
                IOLM_GetMode = False
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            IOLM_GetMode = False
        End Try
    End Function

    Private Enum e_PortState
        Reset
        IOLink
        IOLinkWithoutWakeup
        SIOin
        SIOout
    End Enum

    ''' <summary>
    ''' WriteProcessOutputs calls this with True only after a confirmed write.
    ''' </summary>
    Public Function IOLM_SetOutputsValid(ByVal Port As Integer, ByVal Valid As Boolean) As Boolean
        Dim Command As New ClsTHeader
        Dim ret As Boolean
        Try
            Command.Length = 7
            Command.Type = 2
            Command.Command = 1
            Command.Port = Port
            Command.Data = New Byte(2) {}
            Command.Data(0) = 0
            If Valid = True Then
                Command.Data(1) = 6 'set output valid
            Else
                Command.Data(1) = 7 'Set Outputs invalid
            End If
            m_bModeConfirmation = False
            ret = mySubnetUSB.SendBlock(mySerialNumber, Command)
            If ret = True Then
                IOLM_SetOutputsValid = WaitOnResponse(m_bModeConfirmation)
            Else
                IOLM_SetOutputsValid = False
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            IOLM_SetOutputsValid = False
        End Try
    End Function

    ''' <summary>
    ''' Command 101 on port 0, split low byte first: 0x1234 gives Data(0)=0x34 and Data(1)=0x12. No
    ''' flag is awaited, and a send failure is not reported.
    ''' </summary>
    Public Sub IOLM_SetTraceFilter(Filter As UShort)
        Dim T As New ClsTHeader
        T.Data = New Byte(1) {}
        T.Length = 7
        T.Command = 101
        T.Port = 0
        T.Type = 2
        T.Data(0) = Filter Mod 256
        T.Data(1) = Int(Filter / 256)
        mySubnetUSB.SendBlock(mySerialNumber, T)
    End Sub

    ''' <summary>
    ''' Command-1 block with mode byte 3; as in IOLM_Connect, a cycle time above 255 ends in the
    ''' Catch.
    ''' </summary>
    Public Function IOLM_SIOInput(ByVal Port As Integer, ByVal CycleTime As Integer) As Boolean
        Dim Command As New ClsTHeader
        Dim ret As Boolean
        Try
            Command.Length = 7
            Command.Type = 2
            Command.Command = 1
            Command.Port = Port
            Command.Data = New Byte(2) {}
            Command.Data(0) = CycleTime
            Command.Data(1) = 3
            m_bModeConfirmation = False
            ret = mySubnetUSB.SendBlock(mySerialNumber, Command)
            If ret = True Then
                IOLM_SIOInput = WaitOnResponse(m_bModeConfirmation)
            Else
                IOLM_SIOInput = False
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            IOLM_SIOInput = False
        End Try
    End Function

    ''' <summary>
    ''' Mode byte 4; otherwise the same as IOLM_SIOInput, confirmed by the shared mode flag.
    ''' </summary>
    Public Function IOLM_SIOOutput(ByVal Port As Integer, ByVal CycleTime As Integer) As Boolean
        Dim Command As New ClsTHeader
        Dim ret As Boolean
        Try
            Command.Length = 7
            Command.Type = 2
            Command.Command = 1
            Command.Port = Port
            Command.Data = New Byte(2) {}
            Command.Data(0) = CycleTime
            Command.Data(1) = 4
            m_bModeConfirmation = False
            ret = mySubnetUSB.SendBlock(mySerialNumber, Command)
            If ret = True Then
                IOLM_SIOOutput = WaitOnResponse(m_bModeConfirmation)
            Else
                IOLM_SIOOutput = False
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            IOLM_SIOOutput = False
        End Try
    End Function

    ''' <summary>
    ''' Returns the parameter bytes, or Nothing on send failure, timeout or any reply but 9.
    ''' LastComError is reset to success first, so only a 6 reply or an abort seen by ReceiveBlock
    ''' leaves another code.
    ''' </summary>
    Public Overrides Function ReadParameter(ByVal Port As Integer, ByVal Index As Integer, ByVal Subindex As Integer) As Byte()
        Dim Command As New ClsTHeader
        Command.Length = 8
        Command.Command = 2
        Command.Port = Port
        Command.Type = 2
        Command.Data = New Byte(2) {}
        Command.Index = Index
        Command.SubIndex = Subindex
        LastComError = ClsIIolinkCommunication.eIOL_Error.IOL_SUCCESS
        m_bReadConfirmation = False
        If mySubnetUSB.SendBlock(mySerialNumber, Command) = True Then
            If WaitOnResponse(m_bReadConfirmation) = True Then
                Select Case ReceiveData.Command
                    Case 5
                        Return Nothing
                    Case 9
                        Dim ret() As Byte
                        ' Data(0) is the byte count, and the value follows it: Data = {3, 10, 20,
                        ' 30} returns {10, 20, 30}. A count of 0 gives an empty array, not
                        ' Nothing.
                        ReDim ret(ReceiveData.Data(0) - 1)
                        For I As Integer = 0 To ReceiveData.Data(0) - 1
                            ret(I) = ReceiveData.Data(I + 1)
                        Next I
                        Return ret
                    Case 6
                        Dim RE As Long
                        ' The error code is two bytes, high first: 0x80 and 0x11 give 32785, cast
                        ' to eIOL_Error.
                        RE = ReceiveData.Data(0)
                        RE = RE * 256
                        RE = RE + ReceiveData.Data(1)
                        LastComError = CType(RE, ClsIIolinkCommunication.eIOL_Error)
                        Return Nothing
                    Case Else
                        Return Nothing
                End Select
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The value travels in ParamData. Reply 8 means success, 7 carries a two-byte error code
    ''' decoded as in ReadParameter, and 5 or anything else returns False.
    ''' </summary>
    Public Overrides Function WriteParameter(ByVal Port As Integer, ByVal Index As Integer, ByVal Subindex As Integer, ByVal Bytes() As Byte) As Boolean
        Dim Command As New ClsTHeader
        Command.Data = New Byte(250) {}
        Command.Index = Index
        Command.SubIndex = Subindex
        Command.ParamData = Bytes
        Command.Command = 3
        Command.Port = Port
        Command.Type = 2
        LastComError = ClsIIolinkCommunication.eIOL_Error.IOL_SUCCESS
        m_bWriteConfirmation = False
        If mySubnetUSB.SendBlock(mySerialNumber, Command) = True Then
            If WaitOnResponse(m_bWriteConfirmation) = True Then
                Select Case ReceiveData.Command
                    Case 5
                        Return False
                    Case 8
                        Return True
                    Case 7
                        Dim RE As Long
                        RE = ReceiveData.Data(0)
                        RE = RE * 256
                        RE = RE + ReceiveData.Data(1)
                        LastComError = CType(RE, ClsIIolinkCommunication.eIOL_Error)
                        Return False
                    Case Else
                        Return False
                End Select
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Pin 2 is addressed by adding 8 to the port, so port 1 pin 2 goes out as 9; any other pin
    ''' uses the port as given.
    ''' </summary>
    Public Overrides Function ReadProcessInputs(ByVal Port As Integer, ByVal Pin As Integer) As Byte()
        Dim Command As New ClsTHeader
        Command.Data = New Byte(0) {}
        Command.Length = 6
        Command.Command = 10
        Command.Type = 2
        If Pin = 2 Then
            Command.Port = Port + 8
        Else
            Command.Port = Port
        End If
        m_bReadInputsConfirmation = False
        If mySubnetUSB.SendBlock(mySerialNumber, Command) = True Then
            If WaitOnResponse(m_bReadInputsConfirmation) = True Then
                Dim ret() As Byte
                ' Copies the reply bytes into a new array for the caller; if the 10 reply came
                ' while data was marked invalid, ReceiveBlock has already zeroed them.
                ReDim ret(ReceiveData.Data.Length - 1)
                For I As Integer = 0 To ReceiveData.Data.Length - 1
                    ret(I) = ReceiveData.Data(I)
                Next I
                Return ret
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Copies the outputs into a 251-byte buffer and sets Length to 6 plus their count, so 4 bytes
    ''' give 10. More than 251 bytes throws IndexOutOfRangeException, and Nothing throws
    ''' NullReferenceException; neither is caught here.
    ''' </summary>
    Public Function IOLM_WriteProcessOutputs(ByVal Port As Integer, ByVal Bytes() As Byte) As Boolean
        Dim Command As New ClsTHeader
        Command.Data = New Byte(250) {}
        For I As Integer = 0 To Bytes.Length - 1
            Command.Data(I) = Bytes(I)
        Next I
        Command.Length = 6 + Bytes.Length
        Command.Command = 11
        Command.Port = Port
        Command.Type = 2
        m_bWriteOutputsConfirmation = False
        If mySubnetUSB.SendBlock(mySerialNumber, Command) = True Then
            If WaitOnResponse(m_bWriteOutputsConfirmation) = True Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The outputs are marked valid only after the write is confirmed; a failed write skips that
    ''' request and returns False.
    ''' </summary>
    Public Overrides Function WriteProcessOutputs(ByVal Port As Integer, ByVal Bytes() As Byte) As Boolean
        Dim ret As Boolean
        ret = IOLM_WriteProcessOutputs(Port, Bytes)
        If ret = True Then
            ret = IOLM_SetOutputsValid(Port, True)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Command 103 on port 0; ReceiveBlock builds the string and sets the flag only when the reply
    ''' carries data, so a reply without data ends in a timeout and "".
    ''' </summary>
    Public Overridable Function GetInterfaceVersion() As String
        Dim Command As New ClsTHeader
        InterfaceVersion = ""
        Command.Data = New Byte(1) {}
        Command.Length = 5
        Command.Command = 103
        Command.Port = 0
        Command.Type = 2
        m_bGetVersionConfirmation = False
        If mySubnetUSB.SendBlock(mySerialNumber, Command) = True Then
            If WaitOnResponse(m_bGetVersionConfirmation) = True Then
                Return InterfaceVersion
            Else
                Return ""
            End If
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Command 13; Pin is not used here. It shares the read-inputs flag, which reply 13 sets.
    ''' </summary>
    Public Overrides Function ReadProcessOutputs(ByVal Port As Integer, ByVal Pin As Integer) As Byte()
        Dim Command As New ClsTHeader
        Command.Data = New Byte(0) {}
        Command.Length = 6
        Command.Command = 13
        Command.Type = 2
        Command.Port = Port
        m_bReadInputsConfirmation = False
        If mySubnetUSB.SendBlock(mySerialNumber, Command) = True Then
            If WaitOnResponse(m_bReadInputsConfirmation) = True Then
                Dim ret() As Byte
                ReDim ret(ReceiveData.Data.Length - 1)
                For I As Integer = 0 To ReceiveData.Data.Length - 1
                    ret(I) = ReceiveData.Data(I)
                Next I
                Return ret
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Polls the subnet once, then returns the text appended to sTemp since the last call and
    ''' clears it.
    ''' </summary>
    Public Function ReadMessages() As String
        mySubnetUSB.PollForResult(mySerialNumber)
        ReadMessages = sTemp
        sTemp = ""
    End Function

    ''' <summary>
    ''' The flag is passed ByRef to the field, so each check sees whether ReceiveBlock has set it. A
    ''' negative PollForResult returns False at once; otherwise it checks up to 202 times with 201
    ''' sleeps of 20 ms, about four seconds, before giving up.
    ''' </summary>
    Private Function WaitOnResponse(ByRef bTestVar As Boolean) As Boolean
        Dim myTimeout As Integer = 0
        While True
            If mySubnetUSB.PollForResult(mySerialNumber) < 0 Then
                Return False
            End If
            If bTestVar = True Then Return True
            If myTimeout > 200 Then Return False
            System.Threading.Thread.Sleep(20)
            myTimeout = myTimeout + 1
        End While
    End Function

    ''' <summary>
    ''' Class-level log built by ReceiveBlock and drained by ReadMessages; Dim at class level makes
    ''' it private.
    ''' </summary>
    Dim sTemp As String = ""

    ''' <summary>
    ''' Returns 1 for most handled replies, 0 for events, and the default 0 for codes 10, 100, 103
    ''' and any unknown code, which assign no result.
    ''' </summary>
    Public Function ReceiveBlock(ByVal Command As ClsTHeader) As Integer
        ' Static, so it keeps its value for this instance across calls. It starts True and only
        ' event blocks change it, deciding whether later 10 replies are logged "+" or zeroed and
        ' logged "-".
        Static bDataFirst As Boolean = True
        ReceiveData = Command
        Dim I As Integer
        Dim sTail As String, sTemp2 As String, NewLine As String
        NewLine = ""
        ' A log ending in "." gets a line break before the set-mode and get-mode lines, the only
        ' cases that use NewLine.
        If sTemp <> "" Then
            If Right(sTemp, 1) = "." Then NewLine = vbCrLf
        End If
        Select Case ReceiveData.Command
            Case 1 'setmode done
                sTemp = sTemp & NewLine & msg("SetmodeDone") & vbCrLf
                m_bModeConfirmation = True
                ReceiveBlock = 1
            Case 14 'GetmodeDone
                sTemp = sTemp & NewLine & msg("GetmodeDone") & vbCrLf
                m_bModeConfirmation = True
                ' Any nonzero Data(3) counts as connected; Data(2) is kept as the baudrate.
                bSensorConnected = (ReceiveData.Data(3) <> 0)
                ActualBaudrate = ReceiveData.Data(2)
                ReceiveBlock = 1
            Case 4 'event
                ' Data(3) of an event switches input handling: 64 marks later input data as
                ' rejected, 0 as accepted, and other values change nothing.
                Select Case ReceiveData.Data(3)
                    Case 64 'single
                        bDataFirst = False
                    Case 0 'multiple
                        bDataFirst = True
                End Select
                sTemp = sTemp & msg("GotEvent") & " : "
                ' Dumps Length-5 bytes as two-digit hex, padded by the "0" prefix, so 10 prints as
                ' "0A".
                For I = 0 To ReceiveData.Length - 6
                    sTemp = sTemp & Right("0" & Hex(ReceiveData.Data(I)), 2) & " "
                Next I
                sTemp = sTemp & vbCrLf
                ReceiveBlock = 0
            Case 5
                sTemp = sTemp & msg("GotAbort") & vbCrLf
                ' An abort sets no flag, so a waiting request still ends only on its own reply or
                ' timeout, but the abort code stays in LastComError.
                LastComError = ClsIIolinkCommunication.eIOL_Error.IOL_ERROR_COM_ABORT
                ReceiveBlock = 1
            Case 6 'read error
                sTemp = sTemp & msg("GotReadError") & vbCrLf
                m_bReadConfirmation = True
                ReceiveBlock = 1
            Case 7 'write error
                sTemp = sTemp & msg("GotWriteError") & vbCrLf
                m_bWriteConfirmation = True
                ReceiveBlock = 1
            Case 8 'write done
                sTemp = sTemp & msg("GotWriteConfirmation") & vbCrLf
                m_bWriteConfirmation = True
                ReceiveBlock = 1
            Case 9 'read done
                sTemp = sTemp & msg("GotReadConfirmation") & vbCrLf
                m_bReadConfirmation = True
                ReceiveBlock = 1
            Case 10
                ' When rejected, each byte is zeroed in place, so ReadProcessInputs returns zeros
                ' instead of the rejected values.
                If bDataFirst = True Then
                    sTemp = sTemp & "+"
                Else
                    'Pindata rejected because qualifier invalid
                    sTemp = sTemp & "-"
                    If Not IsNothing(ReceiveData.Data) Then
                        For I = 0 To ReceiveData.Data.Length - 1
                            ReceiveData.Data(I) = 0
                        Next I
                    End If
                End If
                ' Set in both branches, so a rejected reply still ends the read wait.
                m_bReadInputsConfirmation = True
            Case 13
                sTemp = sTemp & vbCrLf & msg("GotReadProcessOutputs") & vbCrLf
                m_bReadInputsConfirmation = True
                ReceiveBlock = 1
            Case 11
                sTemp = sTemp & vbCrLf & msg("GotWriteProcessOutputs") & vbCrLf
                m_bWriteOutputsConfirmation = True
                ReceiveBlock = 1
            Case 12
                sTemp = sTemp & vbCrLf & msg("GotTransferProcessData") & vbCrLf
                ReceiveBlock = 1
            Case 100
                sTemp2 = ""
                ' Builds text from Length-5 bytes, dropping 0, 10 and 13 so each trace entry stays
                ' on one log line.
                For I = 0 To ReceiveData.Length - 6
                    Select Case ReceiveData.Data(I)
                        Case 0, 10, 13
                        Case Else
                            sTemp2 = sTemp2 & Chr(ReceiveData.Data(I))
                    End Select
                Next I
                sTail = Right(sTemp, 1)
                ' Breaks a run of "." or "+" markers before the trace line.
                If sTail = "." Or sTail = "+" Then sTemp = sTemp & vbCrLf
                ' The four-letter tag and the character after it are dropped, keeping at most 30
                ' characters: "SEND 01 02" becomes "T: 01 02".
                If Mid(sTemp2, 1, 4) = "SEND" Then 'if trace output
                    sTemp = sTemp & "T: " & (Mid(sTemp2, 6, 30) & vbCrLf)
                ElseIf Mid(sTemp2, 1, 4) = "RECV" Then
                    sTemp = sTemp & "R: " & (Mid(sTemp2, 6, 30) & vbCrLf)
                Else
                    sTemp = sTemp & "# " & sTemp2 & vbCrLf
                End If
            Case 103
                If IsNothing(ReceiveData.Data) = False Then
                    m_bGetVersionConfirmation = True
                    ' The three data bytes are taken as characters, so 0x31, 0x30, 0x32 give
                    ' "1.0.2".
                    InterfaceVersion = Chr(ReceiveData.Data(0)) & "." & Chr(ReceiveData.Data(1)) & "." & Chr(ReceiveData.Data(2))
                End If
        End Select
    End Function

End Class

''' <summary>
''' Abstract transport for a group of masters: subclasses provide online/offline, connect, SendBlock
''' and PollForResult keyed by an id string, while this base builds and indexes the master objects.
''' </summary>
Public MustInherit Class ClsTopSubnet
        ''' <summary>
        ''' Keyed by the device's Path.Name, which ClsTopMasterUSB also keeps as the serial number
        ''' it sends with.
        ''' </summary>
        Public Master As New Dictionary(Of String, ClsTopMaster) '(BusAddress, Device)
        Public Name As String
        Public Invokation As clsProject.s_Device
        Public myCPU As ClsTopCPU

        Public MustOverride Function GoOnline() As Boolean
        Public MustOverride Function GoOnline(ByVal SerialNumber As String) As Boolean
        Public MustOverride Function GoOffline() As Boolean
        Public MustOverride Function GoOffline(ByVal SerialNumber As String) As Boolean
        Public MustOverride Function Connect(ByRef Device As ClsTopMaster) As Boolean
        Public MustOverride Function Disconnect(ByRef Device As ClsTopMaster) As Boolean
        Public MustOverride Function SendBlock(ByVal id As String, ByVal Command As ClsTHeader) As Boolean
        Public MustOverride Function PollForResult(ByVal id As String) As Integer
        ''' <summary>
        ''' Rebuilds Master from scratch on each call.
        ''' </summary>
        Public Overridable Function InitializeTopology(ByRef T As clsProject, ByVal cpu As ClsTopCPU, ByRef actualDevice As clsProject.s_Device) As Boolean
            Master.Clear()
            myCPU = cpu
            For I As Integer = T.Devices.GetLowerBound(0) To T.Devices.GetUpperBound(0)
                Dim D As clsProject.s_Device = T.Devices(I)
                ' Only devices on this subnet (SubSystem equal to Name) with a device name and no
                ' LocalBS are taken.
                If D.Path.SubSystem = Name And D.Path.Device <> "" And D.Path.LocalBS = "" Then
                    ' The key is DeviceId followed by VendorId with no separator: "0x0201" and
                    ' "0x0378" give "0x02010x0378".
                    Dim myVendorID As String = D.CatalogInfo.DeviceId & D.CatalogInfo.VendorId
                    Dim myDevice As ClsTopMaster
                    Select Case myVendorID
                        Case "0x0B19"
                            myDevice = New ClsBAL0x0B1A
                        Case "0x0B1A", "0x02010x0378", "0x02020x0378"
                            myDevice = New ClsBAL0x0B1A
                        Case "0x0B1B"
                            myDevice = New ClsBAL0x0B1B
                        Case "0x0B3D"
                            myDevice = New ClsVALDALIO0x0B3D
                        Case "0x0B8F"
                            myDevice = New ClsIM_Valdalio_Cube67_0xB8F
                        Case "0x0C2F"
                            myDevice = New ClsIM_Valdalio_MVK_0x0C2F
                        Case "0x0CA3"
                            myDevice = New ClsIM_Valdalio_MVK_0x0C2F
                        Case "0x025E0x012F"
                            myDevice = New ClsIM_Valdalio_Cube20PN_0x25E
                        Case "0x020E0x012F"
                            myDevice = New ClsIM_Valdalio_Cube20PN_0x25E
                        ' Unknown keys create nothing, and the device is skipped without error.
                        Case Else
                            myDevice = Nothing
                    End Select
                    If Not myDevice Is Nothing Then
                        ' Invokation is set before InitializeTopology; ClsTopMasterUSB later reads
                        ' its IOL_Master_Ports in GoOffline.
                        myDevice.Invokation = T.Devices(I)
                        myDevice.InitializeTopology(D.Path.Name, T, Me, actualDevice)
                        ' Add throws ArgumentException if two devices on this subnet share a
                        ' Path.Name.
                        Master.Add(D.Path.Name, myDevice)
                        D.Config.Master = myDevice
                    End If
                End If
                D = Nothing
            Next I
            Return True
        End Function
        Public Sub New()
            Master.Clear()
        End Sub
        ''' <summary>
        ''' Unknown device names give Nothing; when ref names an LBS module, the master's own
        ''' GetDevice resolves it.
        ''' </summary>
        Public Overridable Function GetDevice(ByVal ref As clsProject.s_Device.s_TopoTreeview) As ClsTopMaster
            If Master.ContainsKey(ref.Device) Then
                If ref.LBSModule = "" Then
                    Return Master(ref.Device)
                Else
                    Return Master(ref.Device).GetDevice(ref)
                End If
            Else
                Return Nothing
            End If
        End Function

    End Class
