Option Explicit On

Imports System.Threading
Imports System.IO.Ports

Imports IOLDT_C.modCommon

Public Class ClsLLI_USB_COMPORT

    Public DeviceOpened As Boolean = False
    Private LogText As String
    Private Const WriteLogToFile As Boolean = False
    Private myUSBPort As clsUSBPort
    Private ComPort As SerialPort = Nothing
    Private Mut As Mutex
    Private vUsbCommRevision As String


    Sub New(ByVal CommRef As String, ByVal baudrate As UInteger, ByVal UsbCommRevision As String, ByRef d As CI_LLI.LLI_ReceiveCon, ByRef dis As CI_LLI.LLI_DisconnectCon)

        MyBase.New()

        ' --- This class init function fills the "USBPort" object with the required communication parameters.
        myUSBPort = New clsUSBPort()
        myUSBPort.CommRef = CommRef
        If baudrate > 0 Then myUSBPort.Baudrate = baudrate
        myUSBPort.ReceiveBlock = d
        myUSBPort.Disconnect = dis


        ' --- clear the Send Queue
        Call SendQueue.Clear()

        LogText = ""
        vUsbCommRevision = UsbCommRevision

    End Sub


    Public Function GoOnline() As Boolean


        ' --- Retrieve  the variables from "USBPort" 
        If DeviceOpened Then Return True


        If IsNothing(ComPort) Then
            ComPort = New SerialPort
        End If


        Mut = Nothing
        Mut = New Mutex

        ComPort.PortName = myUSBPort.CommRef
        ComPort.BaudRate = CInt(myUSBPort.Baudrate)
        ComPort.DataBits = 8

        ComPort.Parity = Parity.None
        ' ParityReplace, ReceivedBytesThreshold and DiscardNull are set to their defaults; Mono
        ' does not implement their setters, so there they keep the defaults they already have.
        Try : ComPort.ParityReplace = CByte(Asc("?")) : Catch ex As NotImplementedException : End Try

        ComPort.StopBits = StopBits.One
        ComPort.Handshake = Handshake.None

        ComPort.ReadBufferSize = 128000
        ComPort.ReadTimeout = SerialPort.InfiniteTimeout

        Try : ComPort.ReceivedBytesThreshold = 1 : Catch ex As NotImplementedException : End Try

        ComPort.RtsEnable = False
        ComPort.WriteBufferSize = 200
        ComPort.WriteTimeout = SerialPort.InfiniteTimeout

        Try : ComPort.DiscardNull = False : Catch ex As NotImplementedException : End Try
        ComPort.DtrEnable = False

        ' Set before Open and cleared again if Open or the thread start throws.
        DeviceOpened = True

        Try

            Call ComPort.Open()

            ' Set before the thread starts; a 2 or 3 left from an earlier session would end the
            ' new loop at once.
            ThreadState = 1

            ' --- generate a thread to cyclically receive new data
            Dim myNewThread As New Thread(AddressOf ThreadProc) With {.IsBackground = True}

            myNewThread.Start()

        Catch ex As Exception
            DeviceOpened = False
            Return False
        End Try


        Return True

    End Function

    
#Region "Thread Receive"

    Private ThreadState As Integer


    Public Function GoOffline() As Boolean

        If DeviceOpened Then

            ' --- Stop the thread
            If (ThreadState < 2) Then
                ThreadState = 2
                ' Waits at most 10 × 10 ms for the thread to reach state 3, then the port closes
                ' regardless; a thread already ended skips the wait.
                Dim TimeOut As Integer = 10
                While (ThreadState = 2 And TimeOut > 0)
                    Thread.Sleep(10)
                    TimeOut -= 1
                End While
            End If

            ' --- Close the Port 
            On Error Resume Next
            Call ComPort.Close()

        End If

        DeviceOpened = False

        Return True
    End Function

    Private Sub LogUsbStart()
        LogText = ""
    End Sub

    Private Sub LogUsbMsg(ByVal s As String)

    End Sub


    Private Sub LogUsbMsg_Data(ByVal Bytes() As Byte, ByVal text As String)

        Dim SendString As String
        ' Label fixed to 11 characters, count right-aligned in 3; counts above 999 keep their last
        ' three digits, 1234 shows as 234.
        SendString = Mid(text & "    ", 1, 11)
        SendString &= ": (" & Right("   " & CStr(Bytes.Length), 3) & ") "
        SendString &= DisplayByteString(Bytes, eFormat.Hex, -1)

        Call LogUsbMsg(SendString)

    End Sub

    Private Sub LogUsbStop()

    End Sub

    ''' <summary>
    ''' Returns True while fewer than milliseconds have passed since startTicks.
    ''' </summary>
    Private Function IsTimeUp(ByVal startTicks As Integer, ByVal milliseconds As Integer) As Boolean
        Dim elapsed As UInteger
        Dim nowTicks As UInteger
        ' Subtracting Integer.MinValue keeps tick order in unsigned form: -2147483648 becomes 0, 0
        ' becomes 2147483648.
        Dim startValue As UInteger = CUInt(CLng(startTicks) - Integer.MinValue)

        nowTicks = CUInt(CLng(My.Computer.Clock.TickCount) - Integer.MinValue)
        If startValue <= nowTicks Then
            elapsed = nowTicks - startValue
        Else
            ' After the counter wraps: start 4294967290, now 5 gives 4294967295 - 4294967285 = 10.
            elapsed = UInteger.MaxValue - (startValue - nowTicks)
        End If

        Return CInt(elapsed) < milliseconds
    End Function

    Private enum enumParity

        None = 0
        Odd = 1
        Even = 2

    End enum

    Private enum enumStopBits As Byte

        One = 1
        Two = 2

    End enum


    Private Class clsUSBPort

        Public CommRef As String
        Public Length As Integer = 0
        Public UpdateData As Boolean = False


        Public ReceiveBuffer(300) As Byte
        Public ReceiveBlock As CI_LLI.LLI_ReceiveCon
        Public Disconnect As CI_LLI.LLI_DisconnectCon
        Public BlockReceived As Boolean = False

        Public Baudrate As UInteger = 921600

    End Class


    Public Sub ThreadProc()

        Dim _isfirst As Boolean = True
        Dim TimeOut As Integer = 10     ' 1 To 10 msec
        Dim startTicks As Integer = 0
        Dim availBytes As Integer

        ' ---
        ' --- Dieser Thread wird vom Hauptthread gestartet.
        ' --- Er liest zyklisch Daten aus der SeriellenSchnittstelle.
        ' ---
        LogUsbMsg("Thread started")

        ' ThreadState: 0 pauses, 1 runs, 2 is a stop request from GoOffline, 3 means finished.
        Do While (ThreadState < 2)  ' this is useful for GoOffline 

            If ThreadState = 0 Then   ' Pause
                Thread.Sleep(10)
                GoTo _Cont
            End If

            If _isfirst Then
                _isfirst = False
                LogUsbMsg("Let's start")
            End If


            availBytes = 0
            ' Every exit path releases Mut first; if this thread ends owning it, the next WaitOne
            ' in SendBlock raises AbandonedMutexException.
            Mut.WaitOne()       '  Haben ganz kurz Ruhe vor evt. paralell senden

            If ComPort.IsOpen Then

                ' --- Check if there are new bytes
                Try
                    availBytes = ComPort.BytesToRead
                    ' DtrEnable is written back unchanged; any exception from this block ends the
                    ' loop as a receive failure.
                    Dim dtr As Boolean = ComPort.DtrEnable
                    ComPort.DtrEnable = dtr
                Catch ex As Exception
                    ' --- if an exception occured, we leave the Thread
                    Mut.ReleaseMutex()  '   jetzt wieder senden erlauben
                    Exit Do
                End Try
                Mut.ReleaseMutex()  '   jetzt wieder senden erlauben
            Else
                Mut.ReleaseMutex()  '   jetzt wieder senden erlauben
                Exit Do
            End If

            If availBytes = 0 Then

                ' --- calculate the timeout 
                If startTicks <> 0 AndAlso Not IsTimeUp(startTicks, 100) Then
                    ' TimeOut is 0 right after data arrives; it returns to 10 ms only on an idle
                    ' pass within 100 ms of the last arrival.
                    TimeOut = 10
                End If

                ' --- Thread Sleep
                Thread.Sleep(TimeOut)

            Else

                ' --- some bytes arrived
                startTicks = My.Computer.Clock.TickCount
                TimeOut = 0


                If Not myUSBPort.UpdateData Then

                    ' --- Get the Length and the DeviceID
                    If availBytes < 5 Then
                        myUSBPort.Length = 0
                    Else

                        Mut.WaitOne()

                        ' --- check if there are more than 1 telegram and read the first
                        Try
                            ComPort.Read(myUSBPort.ReceiveBuffer, 0, 5)
                        Catch ex As Exception
                            Mut.ReleaseMutex()  '   jetzt wieder senden erlauben
                            Exit Do
                        End Try

                        Mut.ReleaseMutex()  '   jetzt wieder senden erlauben
                        ' --- Check If the complete Block has been received
                        myUSBPort.Length = myUSBPort.ReceiveBuffer(0) + 256 * myUSBPort.ReceiveBuffer(1)

                        ' --- the length includes the 5 header bytes
                        If myUSBPort.Length < 5 Then
                            Exit Do
                        End If

                        ' ReceiveBuffer starts at 301 bytes and only grows, to at most 65535;
                        ' Preserve keeps the header just read.
                        If myUSBPort.Length > myUSBPort.ReceiveBuffer.Length Then
                            ReDim Preserve myUSBPort.ReceiveBuffer(myUSBPort.Length - 1)
                        End If

                        availBytes = availBytes - 5

                        If availBytes >= myUSBPort.Length - 5 Then

                            Mut.WaitOne()

                            ' --- read the first telegram (a 5-byte telegram has no more bytes; a read of
                            ' none would wait for the next byte under Mono)
                            Try
                                If myUSBPort.Length > 5 Then ComPort.Read(myUSBPort.ReceiveBuffer, 5, myUSBPort.Length - 5)
                            Catch ex As Exception
                                Mut.ReleaseMutex()  '   jetzt wieder senden erlauben
                                Exit Do
                            End Try

                            Mut.ReleaseMutex()  '   jetzt wieder senden erlauben
                            ' A fresh array of exactly Length bytes, since ReceiveBuffer is reused
                            ' and may be longer; the callback runs on this receive thread.
                            Dim received(myUSBPort.Length - 1) As Byte     ' Alle angeforderten (bzw. vorhandenen) Bytes.

                            ' --- Msg Received
                            System.Array.ConstrainedCopy(myUSBPort.ReceiveBuffer, 0, received, 0, myUSBPort.Length)

                            LogUsbMsg_Data(received, "USB Receive")

                            ' --- Leave The Device Event with the received Bytes 
                            Call myUSBPort.ReceiveBlock(myUSBPort.CommRef, received, 0)

                        Else
                            ' The header stays in ReceiveBuffer; the next pass waits only for the
                            ' remaining Length - 5 bytes.
                            myUSBPort.UpdateData = True
                        End If

                    End If
                ElseIf availBytes >= myUSBPort.Length - 5 Then
                    Mut.WaitOne()

                    ' --- read the first telegram
                    Try
                        ComPort.Read(myUSBPort.ReceiveBuffer, 5, myUSBPort.Length - 5)
                    Catch ex As Exception
                        Mut.ReleaseMutex()  '   jetzt wieder senden erlauben
                        Exit Do
                    End Try

                    Mut.ReleaseMutex()  '   jetzt wieder senden erlauben

                    myUSBPort.UpdateData = False

                    Dim received(myUSBPort.Length - 1) As Byte     ' Alle angeforderten (bzw. vorhandenen) Bytes.

                    ' --- Msg Received
                    System.Array.ConstrainedCopy(myUSBPort.ReceiveBuffer, 0, received, 0, myUSBPort.Length)

                    LogUsbMsg_Data(received, "USB Receive")

                    ' --- Leave The Device Event with the received Bytes 
                    Call myUSBPort.ReceiveBlock(myUSBPort.CommRef, received, 0)
                Else
                    myUSBPort.UpdateData = True
                End If

                Thread.Sleep(0)

            End If

_Cont:  '       <--   goto target
        Loop

        ' Leaving in state 1 means the port failed: one second later the port is closed and
        ' Disconnect gets ReceiveFail on this thread. State 2 ends without a callback.
        Select Case ThreadState
            Case 0  ' no Action
            Case 1

                ' --- Leave with an Error 

                ThreadState = 3
                LogUsbMsg("USB receive thread ended")

                Thread.Sleep(1000)

                Try

                    If ComPort.IsOpen Then

                        Call ComPort.Close()

                    End If
                Catch ex As Exception

                End Try

                DeviceOpened = False
                Call myUSBPort.Disconnect(myUSBPort.CommRef, CI.eError.ReceiveFail)

            Case 2

                ' --- leave the thread as told

                ThreadState = 3
                LogUsbMsg("USB receive thread was stopped")
                DeviceOpened = False

        End Select

            ' --- we leave the thread with out cleaning 

    End Sub

#End Region

    Private SendQueue As New Queue
    Private Busy As Boolean = False

    Public Function SendBlock(ByVal Bytes() As Byte) As Boolean
        Dim a As Byte()
        Dim arr() As Byte = Bytes

        ' A call arriving during a send only queues its block and returns True; the running call
        ' sends it.
        SyncLock SendQueue
            If Busy Then
                Call SendQueue.Enqueue(Bytes)
                Return True
            End If

            Busy = True
        End SyncLock

        Do
            LogUsbMsg_Data(arr, "USB Send")

            ' With the device closed, blocks are dropped without error and the queue still drains.
            If DeviceOpened Then

                ' V1 writes one byte every 10 ms while holding Mut, so a 20-byte block takes at
                ' least 200 ms with receiving held off.
                If vUsbCommRevision = "V1" Then
                    ' --- this interface does discard frames. So we have to send byte by byte in Revision1 of this device
                    Mut.WaitOne()

                    For b As Integer = 0 To arr.Length - 1
                        a = New Byte() {arr(b)}
                        Try
                            Call ComPort.Write(a, 0, a.Length) ' --- Wait if port is waiting to send

                        Catch ex As Exception
                            ' A failed write returns False; blocks still queued wait for the next
                            ' call.
                            Busy = False
                            Mut.ReleaseMutex()
                            Exit Do
                        End Try

                        Thread.Sleep(10)
                    Next

                    Mut.ReleaseMutex()

                Else

                    ' --- send all data 
                    Mut.WaitOne()
                    Try
                        Call ComPort.Write(arr, 0, arr.Length) ' --- Wait if port is waiting to send
                    Catch ex As Exception
                        Busy = False
                        Mut.ReleaseMutex()
                        Exit Do
                    End Try
                    Mut.ReleaseMutex()

                End If

            End If

            SyncLock SendQueue
                If SendQueue.Count = 0 Then
                    Busy = False
                    Return True
                End If

                arr = SendQueue.Dequeue()
            End SyncLock

        Loop

        If Busy Then
            Busy = False
            Return True
        Else
            Return False
        End If

    End Function

End Class
