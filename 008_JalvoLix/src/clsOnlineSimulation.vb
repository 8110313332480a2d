' Simulates an IO-Link master without hardware: a fixed port layout, a per-port parameter store
' and a distance sensor that moves on every input read for ports configured as device "335_1".
' Each public call first sleeps a fixed time and pumps the message loop, watched by a busy flag
' that reports re-entry. Parameters live in the inherited Param store, keyed by port, index,
' subindex and byte. ReadParameter and WriteParameter give each supported index a fixed byte
' length and copy through ReadParameter1 and WriteParameter1. ReadProcessInputs runs one Sim_335_1
' step, which uses cam thresholds and the basing point from Param and the output bytes set by
' WriteProcessOutputs or a teach write. GetConfig must run first, because every device key is
' built from Config.
Imports System.Threading
Public Class clsOnlineSimulation
    Inherits ClsTopMasterUSB

    ''' <summary>
    ''' Holds ports 0 to 7. Only SetPortConfigToDefault fills it, and every request builds its
    ''' device key "VendorID_DeviceID" from the Pin4 entry here.
    ''' </summary>
    Private Config(7) As clsProject.s_Device.s_IOL_Master_Ports
    ''' <summary>
    ''' Is set only around the sleep and DoEvents in each public call. DoEvents can dispatch an
    ''' event that calls back into this class; that nested call then finds the flag set, shows the
    ''' error box and still carries on.
    ''' </summary>
    Private IamBusy As Boolean = False
    ''' <summary>
    ''' Delay in milliseconds that every public call adds, to mimic bus traffic.
    ''' </summary>
    Const TimeForComm As Integer = 50
    ''' <summary>
    ''' Parameter indexes the "335_1" device answers on subindex 0. Read and write cast the Integer
    ''' index to this enum, so an index without a matching member falls to Case Else, apart from the
    ''' literal 102 and 103 cases.
    ''' </summary>
    Private Enum e_Var_335_1
        V_DirectParameterPage1 = 0
        V_StdDirectParameterRef = 1
        V_VendorName = 16
        V_ProductName = 18
        V_ProductIdStp = 19
        V_SerialNumber = 21
        V_HardwareRevision = 22
        V_FirmwareRevision = 23
        V_ApplicationSpecificName = 24
        V_LastEvent = 33
        V_ProcessDataIn = 40
        V_ProcessDataOut = 41
        V_ProductName1 = 100
        V_ProductId = 101

        V_CamMode = 200
        V_Cam1 = 201
        V_Cam2 = 202
        V_Cam3 = 203
        V_Cam4 = 204
        V_Hysteresis = 205
        V_MeasurementMode = 209
        V_BasingPoint = 210
        V_Status = 211
        V_Teach = 212

        V_Date = 213
        V_Time = 214
        V_DateTime = 215
        V_OctetString = 216
        V_Condition = 217
        V_mm_inch = 218
    End Enum
    ''' <summary>
    ''' Wraps one byte array, so each port keeps its own process data of any length.
    ''' </summary>
    Structure s_data
        Dim Data() As Byte
    End Structure
    ''' <summary>
    ''' Sim_335_1 creates input arrays with 4 bytes and output arrays with 2 bytes on first use.
    ''' </summary>
    Dim InputData(7) As s_data
    Dim OutputData(7) As s_data

    ''' <summary>
    ''' Rebuilds the defaults for all eight ports on every call, so any earlier change to Config is
    ''' lost; Port must be 0 to 7.
    ''' </summary>
    Public Overrides Function GetConfig(Port As Integer) As clsProject.s_Device.s_IOL_Master_Ports
        SetPortConfigToDefault()
        GetConfig = Config(Port)

    End Function
    ''' <summary>
    ''' Sets all ports to NC first. Ports 0, 2, 4, 5 and 7 then become IO-Link device "335"/"1" with
    ''' pin 2 as digital input. Ports 1, 3 and 6 stay NC, so their parameter and process requests
    ''' return Nothing or False.
    ''' </summary>
    Private Sub SetPortConfigToDefault()
        Dim j As Integer
        For j = 0 To 7
            Me.Config(j) = New clsProject.s_Device.s_IOL_Master_Ports
            Config(j).Pin4.PortDef = CStr(clsProject.ePortDefinition.NC)
            Config(j).Pin2.PortDef = CStr(clsProject.ePortDefinition.NC)

            Config(j).Pin4.PortType = clsProject.e_iolink_modes.NC
            Config(j).Pin2.PortType = clsProject.e_iolink_modes.NC
            Config(j).Pin4.VendorID = ""
            Config(j).Pin4.DeviceID = ""

        Next
        Config(0).Pin4.PortType = clsProject.e_iolink_modes.IOLINK
        Config(0).Pin4.PortDef = CStr(clsProject.ePortDefinition.IOLINK)
        Config(0).Pin4.VendorID = "335"
        Config(0).Pin4.DeviceID = "1"
        Config(0).Pin2.PortDef = CStr(clsProject.ePortDefinition.DI)

        Config(2).Pin4.PortType = clsProject.e_iolink_modes.IOLINK
        Config(2).Pin4.PortDef = CStr(clsProject.ePortDefinition.IOLINK)
        Config(2).Pin4.VendorID = "335"
        Config(2).Pin4.DeviceID = "1"
        Config(2).Pin2.PortDef = CStr(clsProject.ePortDefinition.DI)

        Config(4).Pin4.PortType = clsProject.e_iolink_modes.IOLINK
        Config(4).Pin4.PortDef = CStr(clsProject.ePortDefinition.IOLINK)
        Config(4).Pin4.VendorID = "335"
        Config(4).Pin4.DeviceID = "1"
        Config(4).Pin2.PortDef = CStr(clsProject.ePortDefinition.DI)

        Config(5).Pin4.PortType = clsProject.e_iolink_modes.IOLINK
        Config(5).Pin4.PortDef = CStr(clsProject.ePortDefinition.IOLINK)
        Config(5).Pin4.VendorID = "335"
        Config(5).Pin4.DeviceID = "1"
        Config(5).Pin2.PortDef = CStr(clsProject.ePortDefinition.DI)

        Config(7).Pin4.PortType = clsProject.e_iolink_modes.IOLINK
        Config(7).Pin4.PortDef = CStr(clsProject.ePortDefinition.IOLINK)
        Config(7).Pin4.VendorID = "335"
        Config(7).Pin4.DeviceID = "1"
        Config(7).Pin2.PortDef = CStr(clsProject.ePortDefinition.DI)

    End Sub

    ''' <summary>
    ''' Works only for key "335_1". On subindex 0 it returns a fixed number of bytes per index,
    ''' mostly copied from Param. Index 0 with subindex 1 yields 16 zero bytes. Every other
    ''' subindex, unknown index or other device key returns Nothing.
    ''' </summary>
    Public Overrides Function ReadParameter(Port As Integer, Index As Integer, Subindex As Integer) As Byte()
        Dim DeviceKey As String = Config(Port).Pin4.VendorID & "_" & Config(Port).Pin4.DeviceID

        Dim index1 As e_Var_335_1 = Index
        If IamBusy Then
            MsgBox("System Error: Conflict in ReadParameter", MsgBoxStyle.Critical)
        End If
        IamBusy = True
        Thread.Sleep(TimeForComm)
        ' DoingEvents is True only while DoEvents runs.
        DoingEvents = True
        My.Application.DoEvents()
        DoingEvents = False
        IamBusy = False

        LastComError = eIOL_Error.IOL_ERROR_INDEX_NOT_AVAILABLE
        Select Case DeviceKey
            Case "335_1"
                If Subindex = 0 Then
                    Select Case index1
                        Case e_Var_335_1.V_DirectParameterPage1
                            ' Page 1 is rewritten into Param on every read, so the 16 returned
                            ' bytes are always these constants.
                            Param(Port, Index, Subindex, 0) = 0 'Master CMD
                            Param(Port, Index, Subindex, 1) = 0 'Master Cycle time
                            Param(Port, Index, Subindex, 2) = 25
                            Param(Port, Index, Subindex, 3) = 3 'Fehler in der Spezifikation w2 * [message handler] vendor ID 2
                            Param(Port, Index, Subindex, 4) = 16 'was wrong Fehler in der Spezifikation  [message handler] vendor ID 1
                            Param(Port, Index, Subindex, 5) = 131 'Device ID 3
                            Param(Port, Index, Subindex, 6) = 16 'Device ID 2
                            Param(Port, Index, Subindex, 7) = 0 'Device ID 1
                            Param(Port, Index, Subindex, 8) = 0 'function ID
                            Param(Port, Index, Subindex, 9) = 0 'function ID
                            Param(Port, Index, Subindex, 10) = 0 'physical ID
                            Param(Port, Index, Subindex, 11) = 0 'physical ID
                            Param(Port, Index, Subindex, 12) = 0 'System Command
                            Param(Port, Index, Subindex, 13) = 0 'possible  SystemCommand
                            Param(Port, Index, Subindex, 14) = 0
                            Param(Port, Index, Subindex, 15) = 0 'Device Access Locks
                            ReadParameter = ReadParameter1(Port, Index, Subindex, 16)
                        Case e_Var_335_1.V_StdDirectParameterRef
                            ReadParameter = ReadParameter1(Port, Index, Subindex, 16)
                        Case e_Var_335_1.V_VendorName
                            ReadParameter = ReadParameter1(Port, Index, Subindex, 64)
                        Case e_Var_335_1.V_ProductName
                            ReadParameter = ReadParameter1(Port, Index, Subindex, 64)
                        Case e_Var_335_1.V_ProductIdStp
                            ' Built from a fixed string rather than Param, so the result is always
                            ' these 19 UTF-8 bytes. A write to this index is stored, up to 64
                            ' bytes, but never shows on a read.
                            Dim str1 As String = "SampleDevice-000001"
                            Dim myEncoder As System.Text.Encoding = System.Text.Encoding.UTF8
                            Dim temp() As Byte = myEncoder.GetBytes(str1)
                            ReadParameter = temp
                        Case e_Var_335_1.V_SerialNumber
                            Dim MyByte As Byte
                            MyByte = Asc("S")
                            Param(Port, Index, Subindex, 0) = MyByte
                            MyByte = Asc("N")
                            Param(Port, Index, Subindex, 1) = MyByte
                            ' ASCII digit of the port counted from one: port 0 gives 49, "1", and
                            ' port 7 gives 56, "8". Bytes 3 to 15 keep whatever was written
                            ' earlier.
                            MyByte = 48 + Port + 1
                            Param(Port, Index, Subindex, 2) = MyByte
                            ReadParameter = ReadParameter1(Port, Index, Subindex, 16)
                        Case e_Var_335_1.V_HardwareRevision
                            ReadParameter = ReadParameter1(Port, Index, Subindex, 64)
                        Case e_Var_335_1.V_FirmwareRevision
                            ReadParameter = ReadParameter1(Port, Index, Subindex, 64)

                        Case e_Var_335_1.V_ApplicationSpecificName
                            ReadParameter = ReadParameter1(Port, Index, Subindex, 20)
                        Case e_Var_335_1.V_LastEvent
                            ReadParameter = ReadParameter1(Port, Index, Subindex, 3)

                        Case e_Var_335_1.V_ProcessDataIn
                            ReadParameter = ReadParameter1(Port, Index, Subindex, 4)

                        Case e_Var_335_1.V_ProcessDataOut
                            ReadParameter = ReadParameter1(Port, Index, Subindex, 2)
                        Case e_Var_335_1.V_ProductName1
                            ReadParameter = ReadParameter1(Port, Index, Subindex, 30)
                        Case e_Var_335_1.V_ProductId
                            ReadParameter = ReadParameter1(Port, Index, Subindex, 20)
                        Case 102, 103
                            Stop
                            ReadParameter = ReadParameter1(Port, Index, Subindex, 3)
                        Case e_Var_335_1.V_CamMode
                            ReadParameter = ReadParameter1(Port, Index, Subindex, 1)
                        Case e_Var_335_1.V_Cam1, e_Var_335_1.V_Cam2, e_Var_335_1.V_Cam3, e_Var_335_1.V_Cam4
                            ReadParameter = ReadParameter1(Port, Index, Subindex, 2)

                        Case e_Var_335_1.V_Hysteresis
                            ReadParameter = ReadParameter1(Port, Index, Subindex, 8)
                        Case e_Var_335_1.V_MeasurementMode
                            ReadParameter = ReadParameter1(Port, Index, Subindex, 1)
                        Case e_Var_335_1.V_BasingPoint
                            ReadParameter = ReadParameter1(Port, Index, Subindex, 2)
                        Case e_Var_335_1.V_Status
                            ReadParameter = ReadParameter1(Port, Index, Subindex, 1)
                        Case e_Var_335_1.V_Teach
                            Stop
                        Case e_Var_335_1.V_Date
                            ' Builds an 8-byte big-endian stamp from local time. The upper 4 bytes
                            ' are whole seconds since 1900-01-01, of which only the low 32 bits
                            ' are kept. The lower 4 bytes are the milliseconds as a binary
                            ' fraction of a second.
                            Dim dat() As Byte = New Byte(7) {}
                            Dim now1 As Date = Now
                            Dim dat1 As Date = DateTime.Parse("1900-01-01 0:00:00")
                            Dim SecondsSince1900 As Long = DateDiff(DateInterval.Second, dat1, now1)

                            For k1 As Integer = 0 To 3
                                ' Fills from the end backwards, so the most significant byte lands
                                ' in dat(0).
                                dat(3 - k1) = SecondsSince1900 And 255
                                SecondsSince1900 >>= 8
                            Next
                            Dim Uebertrag As ULong
                            Uebertrag = now1.Millisecond
                            ' 4294967.296 × 1000 = 2^32, so the fraction spans the full 32-bit
                            ' range. For example, 500 ms gives 2147483648, which is bytes 80 00 00
                            ' 00.
                            Uebertrag = 4294967.296 * Uebertrag
                            For k1 As Integer = 0 To 3
                                dat(7 - k1) = Uebertrag And 255
                                Uebertrag >>= 8
                            Next

                            For k1 As Integer = 0 To 7
                                Param(Port, Index, Subindex, k1) = dat(k1)
                            Next
                            ReadParameter = ReadParameter1(Port, Index, Subindex, 8)
                        Case e_Var_335_1.V_Time
                            Dim dat() As Byte = New Byte(7) {}
                            ' Reverses the stored big-endian bytes, so BitConverter reads them
                            ' correctly on a little-endian host. The loop further down reverses
                            ' them back before storing.
                            For k2 As Integer = 0 To 7
                                dat(7 - k2) = Param(Port, Index, Subindex, k2)
                            Next
                            Dim RawTime As ULong = BitConverter.ToUInt64(dat, 0)
                            ' 1431655765.333 is 2^32 / 3, so each read advances the stored value
                            ' by a third of the low-32-bit range. When the low part overflows, the
                            ' carry moves into the upper bytes.
                            RawTime = CULng(RawTime + 1431655765.3333333)
                            dat = BitConverter.GetBytes(RawTime)
                            For k2 As Integer = 0 To 7
                                Param(Port, Index, Subindex, k2) = dat(7 - k2)
                            Next

                            ReadParameter = ReadParameter1(Port, Index, Subindex, 8)
                        Case e_Var_335_1.V_DateTime
                            ReadParameter = ReadParameter1(Port, Index, Subindex, 16)
                        Case e_Var_335_1.V_OctetString
                            ReadParameter = ReadParameter1(Port, Index, Subindex, 10)

                        Case e_Var_335_1.V_Condition
                            ReadParameter = ReadParameter1(Port, Index, Subindex, 1)

                        Case e_Var_335_1.V_mm_inch
                            ReadParameter = ReadParameter1(Port, Index, Subindex, 1)


                        Case Else
                            LastComError = eIOL_Error.IOL_ERROR_INDEX_NOT_AVAILABLE
                            Return Nothing

                    End Select

                End If
                ' Checked after the subindex 0 block, so it runs only for subindex 1. It does not
                ' read Param.
                If Index = 0 And Subindex = 1 Then
                    Dim TempByte(15) As Byte
                    ReadParameter = TempByte
                End If

            Case Else
        End Select


    End Function

    ''' <summary>
    ''' Always returns exactly Length bytes from Param, whether or not they were ever written. Only
    ''' the write paths and Sim_335_1 change Param.
    ''' </summary>
    Private Function ReadParameter1(Port As Integer, Index As Integer, Subindex As Integer, Length As Integer) As Byte()
        Dim ByteArray(Length - 1) As Byte
        For k As Integer = 0 To Length - 1
            ByteArray(k) = Param(Port, Index, Subindex, k)
        Next
        ReadParameter1 = ByteArray
    End Function


    ''' <summary>
    ''' Mirrors ReadParameter. Stores bytes only for key "335_1" and subindex 0, and returns True
    ''' only when WriteParameter1 accepted the array. Indexes 0, 40 and 41 are accepted but store
    ''' nothing and return False.
    ''' </summary>
    Public Overrides Function WriteParameter(Port As Integer, Index As Integer, Subindex As Integer, Bytes() As Byte) As Boolean
        If IamBusy Then
            MsgBox("System Error: Conflict in WriteParameter", MsgBoxStyle.Critical)
        End If
        IamBusy = True
        Thread.Sleep(TimeForComm)
        DoingEvents = True
        My.Application.DoEvents()
        DoingEvents = False
        IamBusy = False

        Dim DeviceKey As String = Config(Port).Pin4.VendorID & "_" & Config(Port).Pin4.DeviceID
        Dim index1 As e_Var_335_1 = Index
        WriteParameter = False
        Select Case DeviceKey
            Case "335_1"
                If Subindex = 0 Then
                    Select Case index1
                        Case e_Var_335_1.V_StdDirectParameterRef
                            WriteParameter = WriteParameter1(Port, Index, Subindex, Bytes, 16)

                        Case e_Var_335_1.V_VendorName
                            WriteParameter = WriteParameter1(Port, Index, Subindex, Bytes, 64)
                        Case e_Var_335_1.V_ProductName
                            WriteParameter = WriteParameter1(Port, Index, Subindex, Bytes, 64)
                        Case e_Var_335_1.V_ProductIdStp
                            WriteParameter = WriteParameter1(Port, Index, Subindex, Bytes, 64)
                        Case e_Var_335_1.V_SerialNumber

                            WriteParameter = WriteParameter1(Port, Index, Subindex, Bytes, 16)
                        Case e_Var_335_1.V_HardwareRevision
                            WriteParameter = WriteParameter1(Port, Index, Subindex, Bytes, 64)

                        Case e_Var_335_1.V_FirmwareRevision
                            WriteParameter = WriteParameter1(Port, Index, Subindex, Bytes, 64)

                        Case e_Var_335_1.V_ApplicationSpecificName
                            WriteParameter = WriteParameter1(Port, Index, Subindex, Bytes, 20)
                        Case e_Var_335_1.V_LastEvent
                            WriteParameter = WriteParameter1(Port, Index, Subindex, Bytes, 3)

                        Case e_Var_335_1.V_ProcessDataIn
                        Case e_Var_335_1.V_ProcessDataOut
                        Case e_Var_335_1.V_ProductName1
                            WriteParameter = WriteParameter1(Port, Index, Subindex, Bytes, 30)
                        Case e_Var_335_1.V_ProductId
                            WriteParameter = WriteParameter1(Port, Index, Subindex, Bytes, 20)
                        Case 102, 103
                            Stop
                            WriteParameter = WriteParameter1(Port, Index, Subindex, Bytes, 3)

                        Case e_Var_335_1.V_CamMode
                            WriteParameter = WriteParameter1(Port, Index, Subindex, Bytes, 1)
                            ' 207 is 11001111b, so this clears bits 4-5 of the status byte. The
                            ' new CamMode value then goes there: Bytes(0) = 2 gives 2 << 4 = 32.
                            Param(Port, 211, 0, 0) = Param(Port, 211, 0, 0) And 207
                            Param(Port, 211, 0, 0) = Param(Port, 211, 0, 0) Or (Bytes(0) And 3) << 4
                        Case e_Var_335_1.V_Cam1, e_Var_335_1.V_Cam2, e_Var_335_1.V_Cam3, e_Var_335_1.V_Cam4

                            WriteParameter = WriteParameter1(Port, Index, Subindex, Bytes, 2)

                        Case e_Var_335_1.V_Hysteresis
                            WriteParameter = WriteParameter1(Port, Index, Subindex, Bytes, 8)
                        Case e_Var_335_1.V_MeasurementMode
                            WriteParameter = WriteParameter1(Port, Index, Subindex, Bytes, 1)
                            ' 63 clears bits 6-7 of the status byte, which then take the low two
                            ' bits of the measurement mode.
                            Param(Port, 211, 0, 0) = Param(Port, 211, 0, 0) And 63
                            Param(Port, 211, 0, 0) = Param(Port, 211, 0, 0) Or (Bytes(0) And 3) << 6

                        Case e_Var_335_1.V_BasingPoint
                            WriteParameter = WriteParameter1(Port, Index, Subindex, Bytes, 2)
                        Case e_Var_335_1.V_Status
                            WriteParameter = WriteParameter1(Port, Index, Subindex, Bytes, 1)
                            ' Reverse mapping of the two writes above. For example, &H60 gives
                            ' CamMode (6 And 3) = 2 and MeasurementMode 1.
                            Param(Port, 200, 0, 0) = CByte(Bytes(0) >> 4) And 3
                            Param(Port, 209, 0, 0) = CByte(Bytes(0) >> 6) And 3
                        Case e_Var_335_1.V_Teach
                            ' Stores no parameter. It resizes the outputs to exactly two bytes,
                            ' keeping what was there, and sets bit 7. The next Sim_335_1 step sees
                            ' this as a teach edge. The bit stays set until the outputs are
                            ' written again, so a second teach needs it cleared first. The result
                            ' stays False.
                            ReDim Preserve OutputData(Port).Data(1)
                            OutputData(Port).Data(0) = OutputData(Port).Data(0) Or &H80
                        Case e_Var_335_1.V_Date
                            WriteParameter = WriteParameter1(Port, Index, Subindex, Bytes, 8)
                        Case e_Var_335_1.V_Time
                            WriteParameter = WriteParameter1(Port, Index, Subindex, Bytes, 8)
                        Case e_Var_335_1.V_DateTime
                            WriteParameter = WriteParameter1(Port, Index, Subindex, Bytes, 16)
                        Case e_Var_335_1.V_OctetString
                            WriteParameter = WriteParameter1(Port, Index, Subindex, Bytes, 10)
                        Case e_Var_335_1.V_Condition
                            WriteParameter = WriteParameter1(Port, Index, Subindex, Bytes, 1)

                        Case e_Var_335_1.V_mm_inch
                            WriteParameter = WriteParameter1(Port, Index, Subindex, Bytes, 1)

                        Case e_Var_335_1.V_DirectParameterPage1
                        Case Else
                            Return False
                    End Select
                    ' Subindex 0 always leaves here; any other subindex returns False.
                    Exit Function
                End If
            Case Else
        End Select
    End Function

    ''' <summary>
    ''' Returns False and stores nothing when Bytes is Nothing or longer than Length. A shorter
    ''' array overwrites only its own bytes, and the rest keep earlier values. An empty array
    ''' returns True and changes nothing.
    ''' </summary>
    Private Function WriteParameter1(Port As Integer, Index As Integer, Subindex As Integer, Bytes() As Byte, Length As Integer) As Boolean
        WriteParameter1 = False
        If Not IsNothing(Bytes) AndAlso Bytes.Length <= Length Then
            For k As Integer = 0 To Bytes.Length - 1
                Param(Port, Index, Subindex, k) = Bytes(k)
                WriteParameter1 = True
            Next
            WriteParameter1 = True
        End If
    End Function

    ''' <summary>
    ''' Only pin 4 of a "335_1" port returns data; all other cases return Nothing.
    ''' </summary>
    Public Overrides Function ReadProcessOutputs(Port As Integer, Pin As Integer) As Byte()
        If IamBusy Then
            MsgBox("System Error: Conflict in ReadProcessOutputs", MsgBoxStyle.Critical)
        End If
        IamBusy = True
        Thread.Sleep(TimeForComm)
        DoingEvents = True
        My.Application.DoEvents()
        DoingEvents = False
        IamBusy = False
        ' Simulate the device behavior if there is an Device with IO-LINK


        If Pin = 4 Then
            Dim DeviceKey As String = Config(Port).Pin4.VendorID & "_" & Config(Port).Pin4.DeviceID

            Select Case DeviceKey
                Case "335_1"
                    If IsNothing(OutputData(Port).Data) Then
                        ReDim OutputData(Port).Data(1)
                    End If
                    ' Returns the internal array itself, not a copy, so the caller sees later
                    ' changes made by teach or WriteProcessOutputs.
                    ReadProcessOutputs = OutputData(Port).Data
                    ' The length always equals the array, so this copy never fails. A later read
                    ' of index 41 returns the first two bytes.
                    WriteParameter1(Port, 41, 0, OutputData(Port).Data, OutputData(Port).Data.Length)
                Case Else
                    Return Nothing
            End Select
        Else
            Return Nothing
        End If


    End Function

    ''' <summary>
    ''' Accepts any port with no device or length check, and keeps the caller's array by reference.
    ''' Sim_335_1 reads output bytes 0 and 1, so a simulated port needs at least two bytes here.
    ''' </summary>
    Public Overrides Function WriteProcessOutputs(Port As Integer, Bytes() As Byte) As Boolean
        If IamBusy Then
            MsgBox("System Error: Conflict in WriteProcessOutputs", MsgBoxStyle.Critical)
        End If
        IamBusy = True
        Thread.Sleep(TimeForComm)
        DoingEvents = True
        My.Application.DoEvents()
        DoingEvents = False
        IamBusy = False
        OutputData(Port).Data = Bytes
        Return True
    End Function

    Public Overrides Function ReadProcessInputs(Port As Integer, Pin As Integer) As Byte()
        If IamBusy Then
            MsgBox("System Error: Conflict in ReadProcessinputs", MsgBoxStyle.Critical)
        End If
        IamBusy = True
        Thread.Sleep(TimeForComm)
        DoingEvents = True
        My.Application.DoEvents()
        DoingEvents = False
        IamBusy = False

        ' ONLINE is inherited state; while it is False, no simulation step runs.
        If Not ONLINE Then
            Return Nothing

        End If
        ' Simulate the device behavior if there is an Device with IO-LINK
        If Pin = 4 Then
            Dim DeviceKey As String = Config(Port).Pin4.VendorID & "_" & Config(Port).Pin4.DeviceID

            Select Case DeviceKey
                Case "335_1"
                    ' Advances the simulation exactly one step per read, so the sensor moves as
                    ' fast as the caller polls.
                    Sim_335_1(Port)
                    ReadProcessInputs = InputData(Port).Data
                    ' Copies the fresh inputs to index 40, so reading that parameter returns the
                    ' same 4 bytes.
                    WriteParameter1(Port, 40, 0, InputData(Port).Data, InputData(Port).Data.Length)
                Case Else
                    Return Nothing
            End Select
        Else
            Return Nothing
        End If

    End Function


    ''' <summary>
    ''' Builds the 4 input bytes. Bytes 0-1 hold the raw distance with cam flags in the high nibble,
    ''' and bytes 2-3 hold the distance relative to the basing point. It also updates LastEvent and
    ''' the status byte, and handles teach.
    ''' </summary>
    Private Sub Sim_335_1(Port As Integer)
        Static Abstand(7) As Integer
        Static Diff(7) As Integer
        ' Static and not per port: when one port reaches an end, the direction reverses for every
        ' port.
        Static Change As Integer = 10
        If IsNothing(InputData(Port).Data) Then
            ReDim InputData(Port).Data(3)
            Abstand(Port) = 0
        End If
        If IsNothing(OutputData(Port).Data) Then
            ReDim OutputData(Port).Data(1)
        End If
        ' The distance moves in steps of 10 between 0 and 1600. Going up, 1590 becomes 1600; the
        ' next step gives 1610, which is clamped to 1600 and reverses Change. So each end value
        ' appears twice.
        Abstand(Port) += Change
        If Abstand(Port) > 1600 Then
            Abstand(Port) = 1600
            Change = -10
        End If
        If Abstand(Port) < 0 Then
            Abstand(Port) = 0
            Change = 10
        End If
        ' Stored big-endian. The maximum 1600 is &H0640, so byte 0 stays below 16 and its high
        ' nibble is free for the cam flags.
        InputData(Port).Data(0) = CByte(Abstand(Port) \ 256)
        InputData(Port).Data(1) = CByte(Abstand(Port) Mod 256)

        ' Basing point from index 210, read as a signed 16-bit value: 65535 becomes -1.
        Dim Zero As Long = Param(Port, 210, 0, 0) * 256 + Param(Port, 210, 0, 1)
        If Zero >= 32768.0 Then
            Zero = -(65536.0 - Zero)
        End If
        ' Low 12 bits of the outputs, read as a signed 12-bit offset. For example, &H0FFF is 4095,
        ' which becomes -1.
        Dim ZeroUebertrag As Long = (OutputData(Port).Data(0) And &HF) * 256 + OutputData(Port).Data(1)
        If ZeroUebertrag >= 2048.0 Then
            ZeroUebertrag = -(4096.0 - ZeroUebertrag)
        End If

        ' For example, distance 800, basing point 300 and no offset give 500, bytes 01 F4.
        ' Distance 100 with basing point 300 gives -200, which wraps to 65336, bytes FF 38.
        Diff(Port) = Abstand(Port) - Zero + ZeroUebertrag
        If Diff(Port) < 0 Then
            Diff(Port) = 65536.0 + Diff(Port)
        End If
        InputData(Port).Data(2) = CByte(Diff(Port) \ 256)
        InputData(Port).Data(3) = CByte(Diff(Port) Mod 256)
        For k As Integer = 0 To 3
            ' Cam thresholds come from indexes 201-204 as unsigned big-endian values. They are
            ' compared with the raw distance, not with the relative value.
            Dim Cam As Integer = Param(Port, 201 + k, 0, 0) * 256 + Param(Port, 201 + k, 0, 1)
            If Abstand(Port) >= Cam Then
                InputData(Port).Data(0) = InputData(Port).Data(0) Or 2 ^ (k + 4)
            End If
            ' Only cam 4 sets LastEvent, to one of two fixed 3-byte entries depending on whether
            ' it is reached.
            If k = 3 Then
                If Abstand(Port) >= Cam Then
                    Param(Port, 33, 0, 0) = 3
                    Param(Port, 33, 0, 1) = &HE9
                    Param(Port, 33, 0, 2) = 84
                Else
                    Param(Port, 33, 0, 0) = 3
                    Param(Port, 33, 0, 1) = &HEA
                    Param(Port, 33, 0, 2) = 84
                End If
            End If
        Next

        ' Rebuilt every step from the four cam flags. This replaces any mode bits that CamMode or
        ' MeasurementMode wrote into bits 4-7.
        Param(Port, 211, 0, 0) = (InputData(Port).Data(0) And &HF0) >> 4


        'Teach with output bit 7
        Static TeachActive(7) As Boolean
        ' Teach acts on the rising edge of output bit 7: the current distance, without cam flags,
        ' becomes the basing point once and shows in the relative value from the next read.
        ' TeachActive is Static and kept per port, so each port detects its own edge.
        If (OutputData(Port).Data(0) And &H80) Then

            If Not TeachActive(Port) Then
                ' The mask keeps the distance's high byte intact, because it never exceeds 6.
                Param(Port, 210, 0, 0) = (InputData(Port).Data(0) And &HF)
                Param(Port, 210, 0, 1) = InputData(Port).Data(1)

            End If

            TeachActive(Port) = True
        Else
            TeachActive(Port) = False
        End If

    End Sub

    ''' <summary>
    ''' Only reports success; this and the next two methods change no state.
    ''' </summary>
    Public Overrides Function GoOffline() As Boolean
        Return True
    End Function

    Public Overrides Function GoOnline() As Boolean
        ' True -> OK 
        'False -> Port not free
        Return True
    End Function

    Public Overrides Function IOLM_Reset(port As Integer) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Returns a fixed version string.
    ''' </summary>
    Public Overrides Function GetInterfaceVersion() As String
        Return "1.0.6"
    End Function
End Class
