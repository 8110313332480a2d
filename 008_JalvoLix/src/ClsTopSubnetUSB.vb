Imports System.Threading
Imports System.IO.Ports
Imports System.IO
''' <summary>
'''
'''     Dies ist die Standard-Topology, die als Lokaler-USB-Bus-Master für den Deprecated-DTM verwendet werden kann.
'''
''' </summary>
'''
Public Class ClsTopSubnetUSB
    Inherits ClsTopSubnet
    ''' <summary>
    ''' Shared between callers and the receive thread: 0 makes ThreadProc sleep, 1 makes it poll,
    ''' and GoOffline sets 2 to stop it. The thread sets 3 when it ends, normally or through an
    ''' exception.
    ''' </summary>
    Private Shared ThreadState As Integer
    Private Enum enumParity
        None = 0
        Odd = 1
        Even = 2
    End Enum
    ''' <summary>
    ''' One5 and Two both have the value 2; only One is passed below.
    ''' </summary>
    Private Enum enumStopBits As Byte
        One = 1
        One5 = 2
        Two = 2
    End Enum

    ''' <summary>
    ''' Length holds the telegram length read from the last header. UpdateData marks that the header
    ''' has been read but the rest had not arrived yet.
    ''' </summary>
    Private Class CUSBPort
        Public DeviceOpened As Boolean
        Public Handle As IntPtr
        Public Length As Integer = 0
        Public UpdateData As Boolean = False
        ''' <summary>
        ''' Holds 301 bytes; ThreadProc drops any header announcing more.
        ''' </summary>
        Public ReceiveBuffer(300) As Byte
        Public BlockReceived As Boolean = False
        Public themaster As ClsTopMasterUSB
        Public isVirtualComPort As Boolean
        Public Baudrate As Int64

    End Class
    ''' <summary>
    ''' Shared, so every instance drives one port. The latest InitializeTopology replaces the port
    ''' object, and each constructor call replaces ComPort and FTDI.
    ''' </summary>
    Private Shared myUSBPort As CUSBPort
    Private Shared ComPort As System.IO.Ports.SerialPort
    Private Shared FTDI As clsFTDI_D2XX
    ''' <summary>
    ''' Reads a 5-byte header, takes the telegram length from bytes 0 and 1, and passes the whole
    ''' telegram to the master once the rest is available. If the rest is missing, the header stays
    ''' in ReceiveBuffer and UpdateData makes later passes wait only for the remaining Length minus
    ''' 5 bytes.
    ''' </summary>
    Public Shared Sub ThreadProc()
        Dim firstrun As Boolean = True

        '
        ' Der Usb-Thread ist unwichtig. Wenn er beim Beenden nicht mitmacht, so stört das nicht (Scheduling des Garbage-Collectors).
        '
        Try
            While ThreadState < 2
                If ThreadState = 0 Then
                    Thread.Sleep(10)
                Else
                    '
                    ' Es sieht so aus, als ob aktuell manchmal der USB-Paket-Empfang (usbhub.sys Bug) nicht ordnungsgemäß abläuft.
                    ' Diese Kommunikation scheint nur relevant zu sein, solange die Treiber sehr alt sind.
                    '
                    If firstrun Then
                        firstrun = False
                    End If
                    '
                    ' Hier laufen die Fehler auf: Scheinbar liefert der Usb-Hub eine "Device Busy" zurück,
                    ' obwohl kein Fehler vorliegen dürfte. Jedoch ist dieses Verhalten offensichtlich in
                    ' alten Addons so.
                    ' Werden die modernen Analyzer-Addons angesprochen, entfällt die Notwendigkeit der "Device-Busy"-Abfrage.
                    '
                    If Not myUSBPort.isVirtualComPort Then
                        ' A non-zero modem status shows a message box on this thread on every pass
                        ' for as long as it lasts.
                        If FTDI.Get_USB_Device_Modem_Status(myUSBPort.Handle) <> 0 Then
                            MsgBox(msg("AccessToInterfaceDenied"), MsgBoxStyle.Critical)
                        End If
                    End If
                    Dim AvailableData As Integer
                    If Not myUSBPort.isVirtualComPort Then
                        AvailableData = FTDI.Get_USB_Device_Queue_Status(myUSBPort.Handle)
                    Else
                        AvailableData = ComPort.BytesToRead
                    End If

                    If myUSBPort.UpdateData = False Then
                        '
                        ' Im Statement oberhalb wird bereits ein Recheck durchgeführt, so dass hier der Check der Berücksichtigung
                        ' des Recheck-Parameters unterlassen werden kann.
                        '
                        If AvailableData < 5 Then
                            ' With fewer than 5 bytes nothing is read, and the bytes stay queued
                            ' for the next pass.
                            myUSBPort.Length = 0
                            '
                            ' Header lesen
                            '
                        Else
                            Dim lCount As Integer
                            If myUSBPort.isVirtualComPort Then
                                ComPort.Read(myUSBPort.ReceiveBuffer, 0, 5)
                            Else
                                lCount = FTDI.Read_Data_Bytes(myUSBPort.Handle, myUSBPort.ReceiveBuffer, 0, 5)
                            End If

                            ' For example, header bytes 0x0C and 0x00 give Length 12, so 7 more
                            ' bytes must follow.
                            myUSBPort.Length = myUSBPort.ReceiveBuffer(0) + 256 * myUSBPort.ReceiveBuffer(1)
                            AvailableData -= 5
                            If myUSBPort.Length < 5 OrElse myUSBPort.Length > myUSBPort.ReceiveBuffer.Length Then
                                ' a length below the header's own 5 bytes or beyond the buffer is no telegram:
                                ' the header is dropped, as on the UDP route
                                myUSBPort.Length = 0
                            ElseIf AvailableData >= myUSBPort.Length - 5 Then
                                '
                                ' Rest lesen
                                '
                                If myUSBPort.isVirtualComPort Then
                                    ' a 5-byte telegram has no more bytes; a read of none would wait for the next byte under Mono
                                    If myUSBPort.Length > 5 Then ComPort.Read(myUSBPort.ReceiveBuffer, 5, myUSBPort.Length - 5)
                                Else
                                    lCount = FTDI.Read_Data_Bytes(myUSBPort.Handle, myUSBPort.ReceiveBuffer, 5, myUSBPort.Length - 5)
                                End If

                                ' FillReceiveBlock copies Length minus 5 payload bytes, starting
                                ' at position 5.
                                myUSBPort.themaster.ReceiveBlock(FillReceiveBlock(myUSBPort.ReceiveBuffer, myUSBPort.Length))
                            Else
                                myUSBPort.UpdateData = True
                            End If
                        End If
                    Else
                        ' Second phase: the header from an earlier pass is still in bytes 0 to 4,
                        ' and its length already passed the range check.
                        If AvailableData >= myUSBPort.Length - 5 Then
                            '
                            ' Rest lesen
                            '
                            If myUSBPort.isVirtualComPort Then
                                ComPort.Read(myUSBPort.ReceiveBuffer, 5, myUSBPort.Length - 5)
                            Else
                                Dim lCount As Integer = FTDI.Read_Data_Bytes(myUSBPort.Handle, myUSBPort.ReceiveBuffer, 5, myUSBPort.Length - 5)
                            End If
                            myUSBPort.UpdateData = False
                            myUSBPort.themaster.ReceiveBlock(FillReceiveBlock(myUSBPort.ReceiveBuffer, myUSBPort.Length))
                        Else
                            myUSBPort.UpdateData = True
                        End If
                    End If
                    ' Sleep(0) only yields the time slice, so the loop keeps polling while
                    ' ThreadState is 1.
                    Thread.Sleep(0)
                End If
            End While
            ' Setting 3 lets GoOffline's wait loop end before its limit.
            ThreadState = 3
            Thread.Sleep(200)
        Catch
            ThreadState = 3
        End Try
    End Sub
    ''' <summary>
    ''' The device whose path name equals the CPU's name becomes master 0 with a new shared port. A
    ''' serial number starting with "COM" or listed by SerialPort.GetPortNames selects the
    ''' serial-port route; any other is opened through D2XX.
    ''' </summary>
    Public Overloads Overrides Function InitializeTopology(ByRef T As clsProject, ByVal cpu As ClsTopCPU, ByRef actualDevice As clsProject.s_Device) As Boolean
        Master.Clear()
        Me.myCPU = cpu
        For i As Integer = T.Devices.GetLowerBound(0) To T.Devices.GetUpperBound(0)
            With T.Devices(i)
                If .Path.Name = cpu.Name Then
                    Dim dev As New ClsTopMasterUSB()
                    dev.Invokation = T.Devices(i)
                    dev.InitializeTopology(dev.Invokation.Config.SerialNumber, T, Me, actualDevice)
                    myUSBPort = New CUSBPort()
                    Master.Add(0, dev)
                    myUSBPort.themaster = dev
                    If Mid(.Config.SerialNumber, 1, 3) = "COM" OrElse SerialPort.GetPortNames.Contains(.Config.SerialNumber) Then
                        myUSBPort.isVirtualComPort = True
                    Else
                        myUSBPort.isVirtualComPort = False
                    End If
                    ' The baud rate comes from the product name. SendBlock also uses it to choose
                    ' between one write and byte-wise writes.
                    myUSBPort.Baudrate = modCommon.Custom.VCPBaudrate(dev.Invokation.CatalogInfo.ProductName)
                End If
            End With
        Next
    End Function
    Public Overloads Overrides Function GetDevice(ByVal ref As clsProject.s_Device.s_TopoTreeview) As ClsTopMaster
        Return Master.Item(0)
    End Function
    ''' <summary>
    ''' Asks the thread to stop and waits at most about 100 ms, ten sleeps of 10 ms, for it to set
    ''' 3. On Error Resume Next keeps a failing close from ending the method, and the port is marked
    ''' closed in every case.
    ''' </summary>
    Public Overloads Overrides Function GoOffline(ByVal SerialNumber As String) As Boolean

        If myUSBPort.DeviceOpened = True Then
            If ThreadState < 2 Then
                ThreadState = 2
                Dim wd As Integer = 10
                While ThreadState = 2 And wd > 0
                    Thread.Sleep(10)
                    wd -= 1
                End While
            End If

            On Error Resume Next
            If Not myUSBPort.isVirtualComPort Then
                FTDI.Close_USB_Device(myUSBPort.Handle)
            Else
                ComPort.Close()
            End If
        End If
        myUSBPort.DeviceOpened = False
        Return True
    End Function
    ''' <summary>
    ''' Returns True at once when the port is already open. Both routes set ThreadState to 1 and
    ''' start a new ThreadProc thread on success.
    ''' </summary>
    Public Overloads Overrides Function GoOnline(ByVal SerialNumber As String) As Boolean
        If myUSBPort.DeviceOpened = True Then
            Return True
        End If
        If Not myUSBPort.isVirtualComPort Then
            ' An empty serial number opens the first device by description at 19200 baud; a given
            ' serial number opens that device at 921600 baud. A handle of -1 means the open
            ' failed.
            If SerialNumber = "" Then
                myUSBPort.Handle = FTDI.Open_USB_Device_By_Description("USB <-> Serial")
            Else
                myUSBPort.Handle = FTDI.Open_USB_Device_By_Serial_Number(SerialNumber)
            End If

            If myUSBPort.Handle <> New IntPtr(-1) Then
                myUSBPort.DeviceOpened = True
                FTDI.Reset_USB_Device(myUSBPort.Handle)
                FTDI.Purge_USB_Device(myUSBPort.Handle)
                If SerialNumber = "" Then
                    FTDI.Set_USB_Device_Characteristics(myUSBPort.Handle, 19200, 8, enumStopBits.One, enumParity.None, 0, 0, 0)
                Else
                    FTDI.Set_USB_Device_Characteristics(myUSBPort.Handle, 921600, 8, enumStopBits.One, enumParity.None, 0, 0, 0)
                End If
                ' The receive thread reads a D2XX device as it reads the virtual COM port.
                ThreadState = 1
                Dim d2xx_thread As New System.Threading.Thread(AddressOf ThreadProc)
                d2xx_thread.Start()
                Return True
            Else
                myUSBPort.DeviceOpened = False
                Return False
            End If
        End If

        ' Serial-port route: 8 data bits, no parity, one stop bit, no handshake and no timeouts,
        ' at the baud rate from InitializeTopology.
        ComPort.PortName = SerialNumber
        ComPort.BaudRate = myUSBPort.Baudrate
        ComPort.DataBits = 8
        ComPort.Parity = Parity.None
        Try : ComPort.ParityReplace = 63 : Catch ex As NotImplementedException : End Try ' Mono has no setter; the default stays
        ComPort.StopBits = StopBits.One
        ComPort.Handshake = Handshake.None
        ComPort.ReadBufferSize = 4096
        ComPort.ReadTimeout = -1
        Try : ComPort.ReceivedBytesThreshold = 1 : Catch ex As NotImplementedException : End Try
        ComPort.RtsEnable = False
        ComPort.WriteBufferSize = 200
        ComPort.WriteTimeout = -1
        Try : ComPort.DiscardNull = False : Catch ex As NotImplementedException : End Try
        ComPort.DtrEnable = False
        ' DeviceOpened is set before Open and reset if Open throws, so a failed open returns False
        ' with the flag cleared.
        myUSBPort.DeviceOpened = True
        ' Closing first lets a port left open by an earlier call be reopened with these settings.
        ComPort.Close()
        Try
            ComPort.Open()
            ThreadState = 1
            Dim usb_thread As New System.Threading.Thread(AddressOf ThreadProc)
            usb_thread.Start()
        Catch ex As Exception
            myUSBPort.DeviceOpened = False
            Return False
        End Try
        Return True
    End Function

    Public Sub New()
        FTDI = New clsFTDI_D2XX()
        ComPort = New System.IO.Ports.SerialPort()
    End Sub

    ''' <summary>
    ''' Sends only while the port is open and, for D2XX, while the modem status reads 0; True is
    ''' returned in every case. Above 230400 baud, each byte goes out alone with a 10 ms pause, so a
    ''' 20-byte telegram takes at least 200 ms.
    ''' </summary>
    Public Overloads Overrides Function SendBlock(ByVal id As String, ByVal Command As ClsTHeader) As Boolean
        Dim cmd As Byte() = Command.ConvertStructToString()
        Dim m As String = "SEND: (" & cmd.Length & ") "
        For j As Integer = 0 To cmd.Length - 1
            m &= Hex(cmd(j)) & " "
        Next

        If myUSBPort.DeviceOpened = True Then
            If myUSBPort.isVirtualComPort OrElse FTDI.Get_USB_Device_Modem_Status(myUSBPort.Handle) = 0 Then
                If myUSBPort.Baudrate <= 230400 Then
                    If myUSBPort.isVirtualComPort Then
                        ComPort.Write(cmd, 0, cmd.Length)
                    Else
                        FTDI.Write_Data_Bytes(myUSBPort.Handle, cmd)
                    End If
                Else
                    For i As Int16 = 0 To cmd.Length - 1
                        Dim m1() As Byte = New Byte(0) {}
                        m1(0) = cmd(i)
                        If myUSBPort.isVirtualComPort Then
                            ' A write error on the serial port jumps to L0, which ends the send
                            ' without raising an exception.
                            On Error GoTo L0
                            ComPort.Write(m1, 0, m1.Length)
                        Else
                            FTDI.Write_Data_Bytes(myUSBPort.Handle, m1)
                        End If
                        System.Threading.Thread.Sleep(10)
                    Next
                End If

            End If
        End If
L0:
        Return True
    End Function
    ''' <summary>
    ''' The receive thread hands each block to the master. -1 when the port is closed or that
    ''' thread has ended, so a wait for an answer gives up at once.
    ''' </summary>
    Public Overloads Overrides Function PollForResult(ByVal id As String) As Integer
        If Not myUSBPort.DeviceOpened OrElse ThreadState >= 2 Then Return -1
        Return 0
    End Function

    ''' <summary>
    ''' Decodes the header as the UDP route does, but the payload size comes only from the header
    ''' length, and Length does not bound the copy. ThreadProc passes only lengths from 5 up to the
    ''' buffer size; at 5 the payload is empty.
    ''' </summary>
    Private Shared Function FillReceiveBlock(ByVal data As Byte(), ByVal Length As Integer) As ClsTHeader
        Dim n As String = "RECV: " & TimeString & "(" & Length & ") "
        For i As Integer = 0 To Length - 1
            n &= Hex(data(i)) & " "
        Next

        Dim block As New ClsTHeader()
        block.Length = data(1) * 256 + data(0)
        block.Type = data(2)
        block.Command = data(3)
        block.Port = data(4)
        ReDim block.Data(block.Length - 5 - 1)
        For i As Integer = 0 To block.Length - 5 - 1
            block.Data(i) = data(5 + i)
        Next
        Return block
    End Function
    ''' <summary>
    ''' The parameterless overloads, Connect and Disconnect have no work on this subnet and report
    ''' True.
    ''' </summary>
    Public Overloads Overrides Function GoOffline() As Boolean

        Return True
    End Function
    Public Overloads Overrides Function GoOnline() As Boolean

        Return True
    End Function
    Public Overloads Overrides Function Connect(ByRef Device As ClsTopMaster) As Boolean

        Return True
    End Function
    Public Overloads Overrides Function Disconnect(ByRef Device As ClsTopMaster) As Boolean

        Return True
    End Function
End Class
