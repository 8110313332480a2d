''' <summary>
''' Stand-in for the IO-Link masters that IOLDT (002 UDP, 004 serial) and JalvoLix
''' (ClsTopSubnetTCP, ClsTopSubnetUSB) reach: a UDP master on a given address, port 1999, that
''' answers to the sender's port 2000, and a serial master on a pseudo-terminal, optionally linked
''' under a serial port name (/dev/ttyUSB...) that SerialPort.GetPortNames lists. Devices on the
''' ports come from the command line:
'''   IOLMaster.exe [--udp address] [--pty [link]] [port:vendorId:deviceId[:in:out]]...
''' </summary>
Module modMain
    <DllImport("libc")> Private Function posix_openpt(ByVal flags As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function grantpt(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function unlockpt(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function ptsname(ByVal fd As Integer) As IntPtr
    End Function
    <DllImport("libc", EntryPoint:="open")> Private Function open_(ByVal path As String, ByVal flags As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function tcgetattr(ByVal fd As Integer, ByVal termios() As Byte) As Integer
    End Function
    <DllImport("libc")> Private Sub cfmakeraw(ByVal termios() As Byte)
    End Sub
    <DllImport("libc")> Private Function tcsetattr(ByVal fd As Integer, ByVal action As Integer, ByVal termios() As Byte) As Integer
    End Function
    <DllImport("libc")> Private Function read(ByVal fd As Integer, ByVal buf() As Byte, ByVal n As IntPtr) As IntPtr
    End Function
    <DllImport("libc")> Private Function write(ByVal fd As Integer, ByVal buf() As Byte, ByVal n As IntPtr) As IntPtr
    End Function
    <DllImport("libc")> Private Function symlink(ByVal target As String, ByVal path As String) As Integer
    End Function
    <DllImport("libc")> Private Function unlink(ByVal path As String) As Integer
    End Function

    Private Const UdpMasterPort As Integer = 1999  ' the programs send here ...
    Private Const UdpToolPort As Integer = 2000    ' ... and listen here
    Private Link As String = ""

    Function Main(ByVal args() As String) As Integer
        Dim udp As String = Nothing, pty As Boolean = False
        Dim devices As New List(Of Integer())
        Try
            For i As Integer = 0 To args.Length - 1
                Select Case args(i)
                    Case "--udp" : i += 1 : udp = args(i)
                    Case "--pty"
                        pty = True
                        If i + 1 < args.Length AndAlso args(i + 1).StartsWith("/") Then i += 1 : Link = args(i)
                    Case Else : devices.Add(args(i).Split(":"c).Select(Function(s) CInt(Number(s))).ToArray)
                End Select
            Next
        Catch ex As Exception
            Console.Error.WriteLine("usage: IOLMaster.exe [--udp address] [--pty [/dev/ttyUSBn]] [port:vendorId:deviceId[:inLength:outLength]]...")
            Return 1
        End Try
        If udp Is Nothing AndAlso Not pty Then udp = "127.0.0.1"
        For Each d As Integer() In devices
            Console.WriteLine("port " & d(0) & ": device 0x" & Hex(d(1)).PadLeft(4, "0"c) & " 0x" & Hex(d(2)).PadLeft(6, "0"c))
        Next

        ' The UDP master and the serial master as the master catalog describes them.
        If udp IsNot Nothing Then StartUdp(NewMaster({&H7FFF, &H42}, devices), udp)
        If pty Then StartPty(NewMaster({&H7FFF, &H43}, devices))
        AddHandler Console.CancelKeyPress, Sub() RemoveLink()
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
        Return 0
    End Function

    Private Function Number(ByVal s As String) As Long
        If s.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then Return Convert.ToInt64(s.Substring(2), 16)
        Return CLng(s)
    End Function

    Private Function NewMaster(ByVal id() As Integer, ByVal devices As List(Of Integer())) As clsMaster
        Dim m As New clsMaster(id(0), id(1), 4)
        For Each d As Integer() In devices
            m.AddDevice(d(0), d(1), d(2), If(d.Length > 3, d(3), 2), If(d.Length > 4, d(4), 1))
        Next
        Return m
    End Function

    ''' <summary>Takes whole telegrams off the front of a byte stream (length in its first two bytes).</summary>
    Private Iterator Function Frames(ByVal pending As List(Of Byte)) As IEnumerable(Of Byte())
        While pending.Count >= 2
            Dim n As Integer = pending(0) + 256 * pending(1)
            If n < 5 Then pending.RemoveAt(0) : Continue While
            If pending.Count < n Then Exit While
            Dim f() As Byte = pending.Take(n).ToArray
            pending.RemoveRange(0, n)
            Yield f
        End While
    End Function

    Private Sub StartUdp(ByVal m As clsMaster, ByVal address As String)
        Dim ip As Net.IPAddress = Net.IPAddress.Parse(address)
        m.IP = ip.GetAddressBytes
        Array.Copy(m.IP, 1, m.MAC, 3, 3)
        m.MAC(1) = &H49
        Dim sock As New Net.Sockets.UdpClient(New Net.IPEndPoint(ip, UdpMasterPort))
        Console.WriteLine("udp " & address & ":" & UdpMasterPort & " master 0x" & Hex(m.VendorId) & " 0x" & Hex(m.DeviceId).PadLeft(6, "0"c))
        Dim t As New Threading.Thread(
            Sub()
                Do
                    Dim from As New Net.IPEndPoint(Net.IPAddress.Any, 0)
                    Dim pending As New List(Of Byte)(sock.Receive(from))
                    Dim answerTo As New Net.IPEndPoint(from.Address, UdpToolPort)
                    SyncLock m
                        For Each f As Byte() In Frames(pending)
                            For Each a As Byte() In m.Handle(f, from.Address.ToString)
                                sock.Send(a, a.Length, answerTo)
                            Next
                        Next
                    End SyncLock
                Loop
            End Sub) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub StartPty(ByVal m As clsMaster)
        Dim fd As Integer = posix_openpt(&H102) ' O_RDWR | O_NOCTTY
        grantpt(fd) : unlockpt(fd)
        Dim name As String = Marshal.PtrToStringAnsi(ptsname(fd))
        ' Keep the terminal side open and raw, so a program closing the port leaves the pty usable.
        Dim slave As Integer = open_(name, &H102)
        Dim tio(255) As Byte
        tcgetattr(slave, tio) : cfmakeraw(tio) : tcsetattr(slave, 0, tio)
        If Link <> "" Then
            unlink(Link) ' a link left by an earlier run
            If symlink(name, Link) <> 0 Then Console.Error.WriteLine("cannot link " & Link) : Link = ""
        End If
        Console.WriteLine("pty " & name & If(Link <> "", " link " & Link, "") & " master 0x" & Hex(m.VendorId) & " 0x" & Hex(m.DeviceId).PadLeft(6, "0"c))
        Dim t As New Threading.Thread(
            Sub()
                Dim pending As New List(Of Byte)
                Dim buf(4095) As Byte
                Do
                    Dim n As Integer = read(fd, buf, New IntPtr(buf.Length)).ToInt32
                    If n <= 0 Then Threading.Thread.Sleep(10) : Continue Do
                    pending.AddRange(buf.Take(n))
                    SyncLock m
                        For Each f As Byte() In Frames(pending)
                            For Each a As Byte() In m.Handle(f, name)
                                write(fd, a, New IntPtr(a.Length))
                            Next
                        Next
                    End SyncLock
                Loop
            End Sub) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub RemoveLink()
        If Link <> "" Then unlink(Link)
    End Sub
End Module
