''' <summary>
''' Stand-in for an IO-Link master (the UDP master and the USB/serial master that IOLDT's 002/004
''' and JalvoLix's ClsTopSubnetTCP/ClsTopSubnetUSB talk to). This is its telegram handler:
''' [length lo][length hi][type][command][port][data], answered from the master's own state.
''' Layouts follow the programs' encoders and decoders (clsCI_UDP_Comm, clsLLI_UDP, clsLLI_USB,
''' ClsTopMasterUSB).
''' </summary>
Public Class clsMaster

    Public Class clsPort
        Public VendorId As Integer = 0
        Public DeviceId As Integer = 0
        Public InLength As Integer = 2
        Public OutLength As Integer = 1
        ' configured mode (GETPORTCONFIG [7]) and the rest of the port configuration as set
        Public Config(36) As Byte
        Public Mode As Byte = 0            ' GETMODE: 0 NC, 1 IO-Link, 3 SIO in, 4 SIO out
        Public CycleCode As Byte = 0
        Public Since As DateTime = Now
        Public Outputs() As Byte = {}
        Public Isdu As New Dictionary(Of Integer, Byte())  ' key index * 256 + subindex
        Public ReadOnly Property Device As Boolean
            Get
                Return VendorId <> 0
            End Get
        End Property
    End Class

    Public VendorId As Integer
    Public DeviceId As Integer
    Public Firmware As String = "130"
    Public Stack As String = "110"
    Public MAC() As Byte = {2, 0, 0, 0, 0, 0}
    Public IP() As Byte = {127, 0, 0, 1}
    Public Mask() As Byte = {255, 0, 0, 0}
    Public DHCP As Boolean = False
    Public Name As String = "iolmaster"
    Public Ports() As clsPort
    Public Client As String = ""           ' the tool connected (CONNECT), if any
    Private TraceFilter As Integer = 0

    Public Sub New(ByVal pVendorId As Integer, ByVal pDeviceId As Integer, ByVal PortCount As Integer)
        VendorId = pVendorId
        DeviceId = pDeviceId
        ReDim Ports(PortCount - 1)
        For i As Integer = 0 To PortCount - 1
            Ports(i) = New clsPort
        Next
    End Sub

    ''' <summary>
    ''' Puts a device on a port: its ISDU store gets the direct parameter page (index 0), vendor
    ''' name (16), product ID (19) and serial number (21); the port starts in IO-Link mode.
    ''' </summary>
    Public Sub AddDevice(ByVal Port As Integer, ByVal pVendorId As Integer, ByVal pDeviceId As Integer, ByVal InLength As Integer, ByVal OutLength As Integer)
        Dim p As clsPort = Ports(Port)
        p.VendorId = pVendorId : p.DeviceId = pDeviceId
        p.InLength = InLength : p.OutLength = OutLength
        ReDim p.Outputs(OutLength - 1)
        p.Isdu = DeviceIsdu(Port, pVendorId, pDeviceId, InLength, OutLength)
        Dim page() As Byte = p.Isdu(0)
        p.Config(7) = 1 : p.Config(8) = &H11
        p.Config(14) = page(7) : p.Config(15) = page(8)
        p.Config(16) = page(9) : p.Config(17) = page(10) : p.Config(18) = page(11)
        p.Config(35) = CByte(InLength) : p.Config(36) = CByte(OutLength)
        SetMode(p, 1)
    End Sub

    Private Sub SetMode(ByVal p As clsPort, ByVal Mode As Byte)
        If Mode <> p.Mode Then p.Since = Now
        p.Mode = Mode
    End Sub

    ''' <summary>The master-info block (GETMASTERINFO bytes 5..19).</summary>
    Private Function MasterInfo() As Byte()
        Dim b As New List(Of Byte)(Text.Encoding.ASCII.GetBytes(Firmware & "IO"))
        b.Add(0)
        b.Add(CByte(VendorId >> 8)) : b.Add(CByte(VendorId And 255))
        b.Add(CByte(DeviceId >> 16 And 255)) : b.Add(CByte(DeviceId >> 8 And 255)) : b.Add(CByte(DeviceId And 255))
        b.AddRange(Text.Encoding.ASCII.GetBytes(Stack))
        b.Add(CByte(If(Client = "", 0, 32)))            ' toolConnected while a tool holds the CONNECT
        Return b.ToArray
    End Function

    Private Shared Function Frame(ByVal Type As Byte, ByVal Command As Byte, ByVal Port As Byte, ByVal ParamArray Data() As Byte) As Byte()
        Dim n As Integer = 5 + Data.Length
        Dim f(n - 1) As Byte
        f(0) = CByte(n And 255) : f(1) = CByte(n >> 8) : f(2) = Type : f(3) = Command : f(4) = Port
        Array.Copy(Data, 0, f, 5, Data.Length)
        Return f
    End Function

    ''' <summary>
    ''' Answers one telegram from a sender (IP address or port name); returns the telegrams to
    ''' send back, none for a telegram that has no answer.
    ''' </summary>
    Public Function Handle(ByVal f() As Byte, ByVal Sender As String) As List(Of Byte())
        Dim out As New List(Of Byte())
        Dim t As Byte = f(2), cmd As Byte = f(3), port As Byte = f(4)
        Dim n As Integer = f(0) + 256 * f(1)
        If TraceFilter <> 0 AndAlso cmd <> 101 Then
            out.Add(Frame(t, 100, 0, Text.Encoding.ASCII.GetBytes("RECV " & BitConverter.ToString(f).Replace("-", " "))))
        End If
        Dim p As clsPort = Nothing
        If port < Ports.Length Then p = Ports(port) Else If port >= 8 AndAlso port - 8 < Ports.Length Then p = Ports(port - 8)
        Select Case cmd
            Case &H96 ' MASTERDISCOVERYGET: network settings, name and the master-info block
                Dim d(271) As Byte
                Array.Copy(MAC, 0, d, 1, 6) : Array.Copy(IP, 0, d, 7, 4) : Array.Copy(Mask, 0, d, 11, 4)
                d(15) = CByte(1 Or 2 Or 4 Or 16 Or If(DHCP, 8, 0))
                Dim nm() As Byte = Text.Encoding.ASCII.GetBytes(Name)
                Array.Copy(nm, 0, d, 16, Math.Min(nm.Length, 240))
                Array.Copy(MasterInfo, 0, d, 257, 15)
                out.Add(Frame(t, cmd, 0, d))
            Case &H97 ' MASTERDISCOVERYSET: for this MAC, IP, mask, DHCP and (when flagged) name
                If n >= 21 AndAlso MAC.SequenceEqual(f.Skip(5).Take(6)) Then
                    IP = f.Skip(11).Take(4).ToArray
                    Mask = f.Skip(15).Take(4).ToArray
                    DHCP = f(19) = 1
                    If f(20) = 1 Then Name = Text.Encoding.UTF8.GetString(f, 21, n - 21).TrimEnd(Chr(0))
                    out.Add(Frame(t, cmd, 0, 0))
                End If
            Case &H98 ' MASTERDISCOVERYBLINK
                Console.WriteLine("blink " & Name)
                out.Add(Frame(t, cmd, 0))
            Case &H99 ' CONNECT: one tool at a time
                Dim refused As Boolean = Client <> "" AndAlso Client <> Sender
                If Not refused Then Client = Sender
                out.Add(Frame(t, cmd, 0, CByte(If(refused, 1, 0))))
            Case &H9A ' DISCONNECT
                If Client = Sender Then Client = ""
                out.Add(Frame(t, cmd, 0, 0))
            Case &H9B ' IDLE
                out.Add(Frame(t, cmd, 0, 0))
            Case &H67 ' GETMASTERINFO
                out.Add(Frame(t, cmd, 0, MasterInfo))
            Case 103  ' version (JalvoLix): the firmware revision
                out.Add(Frame(t, cmd, 0, Text.Encoding.ASCII.GetBytes(Firmware)))
            Case 101  ' trace filter (JalvoLix), no answer
                TraceFilter = f(5) + 256 * f(6)
            Case &H10 ' GETPORTCONFIG
                If p Is Nothing Then Exit Select
                Dim c() As Byte = CType(p.Config.Clone, Byte())
                c(0) = 37 : c(1) = 0 : c(2) = t : c(3) = cmd : c(4) = port : c(5) = 0
                out.Add(c)
            Case &HF  ' SETPORTCONFIG: kept as given; the configured mode sets the port mode
                If p Is Nothing OrElse n < 37 Then Exit Select
                Array.Copy(f, p.Config, 37)
                Select Case f(7)
                    Case 0 : SetMode(p, 0)
                    Case 3, 4, 5 : SetMode(p, f(7))
                    Case Else : SetMode(p, 1)
                End Select
                out.Add(Frame(t, cmd, port, 0))
            Case 1    ' set mode / SETCOMMAND: [5] cycle time, [6] mode or command
                If p Is Nothing Then Exit Select
                Select Case If(n > 6, f(6), CByte(0))
                    Case 0 : SetMode(p, 0)
                    Case 1, 2, 8 : SetMode(p, 1)
                    Case 3, 5 : SetMode(p, 3)
                    Case 4 : SetMode(p, 4)
                End Select
                p.CycleCode = f(5)
                out.Add(Frame(t, cmd, port, 0))
            Case &HE  ' GETMODE
                If p Is Nothing Then Exit Select
                Dim present As Byte = 0
                If p.Device Then present = CByte(If(p.Mode = 1, &HFF, If(p.Mode = 0, 0, 3)))
                Dim d() As Byte = {p.Mode, p.CycleCode, 1, present,
                    CByte(p.VendorId >> 8), CByte(p.VendorId And 255), CByte(p.DeviceId >> 16 And 255), CByte(p.DeviceId >> 8 And 255), CByte(p.DeviceId And 255)}
                out.Add(Frame(t, cmd, port, d))
            Case 2    ' ISDU read: [5..6] index, [7] subindex -> 9 [len][data] or 6 [error]
                If p Is Nothing OrElse n < 8 Then Exit Select
                Dim index As Integer = f(5) + 256 * f(6)
                Dim err As Integer = IsduError(p, index, f(7))
                If err <> 0 Then
                    out.Add(Frame(t, 6, port, CByte(err >> 8), CByte(err And 255)))
                Else
                    Dim v() As Byte = p.Isdu(index * 256 + f(7))
                    out.Add(Frame(t, 9, port, {CByte(v.Length)}.Concat(v).ToArray))
                End If
            Case 3    ' ISDU write: [5..6] index, [7] subindex, [8] length, data -> 8 or 7 [error]
                If p Is Nothing OrElse n < 9 Then Exit Select
                Dim index As Integer = f(5) + 256 * f(6)
                Dim err As Integer = 0
                If Not p.Device OrElse p.Mode <> 1 Then
                    err = &H8020
                ElseIf index = 0 Then
                    err = &H8023                        ' the direct parameter page is read-only here
                Else
                    p.Isdu(index * 256 + f(7)) = f.Skip(9).Take(Math.Min(f(8), n - 9)).ToArray
                End If
                If err <> 0 Then out.Add(Frame(t, 7, port, CByte(err >> 8), CByte(err And 255))) Else out.Add(Frame(t, 8, port))
            Case &HA  ' process-data inputs: per port the data and a valid byte (0 valid); 255 all ports
                If port = 255 Then
                    Dim d As New List(Of Byte)
                    For Each q As clsPort In Ports
                        Dim v() As Byte = InputCounter(q.Since, q.InLength)
                        d.Add(CByte(v.Length + 1)) : d.AddRange(v) : d.Add(CByte(If(q.Device And q.Mode = 1, 0, 1)))
                    Next
                    out.Add(Frame(t, cmd, port, d.ToArray))
                ElseIf p IsNot Nothing Then
                    If port >= 8 Then ' pin 2 of the port (JalvoLix): a digital input switching each second
                        out.Add(Frame(t, cmd, port, CByte(Now.Second Mod 2), 0))
                    Else
                        out.Add(Frame(t, cmd, port, InputCounter(p.Since, p.InLength).Concat({CByte(If(p.Device And p.Mode = 1, 0, 1))}).ToArray))
                    End If
                End If
            Case &HB  ' process-data outputs written: as many bytes as the device has
                If p Is Nothing Then Exit Select
                Dim k As Integer = Math.Min(p.OutLength, n - 5)
                If k > 0 Then Array.Copy(f, 5, p.Outputs, 0, k)
                out.Add(Frame(t, cmd, port))
            Case &HD  ' process-data outputs read back; 255 all ports, [len][data] each
                If port = 255 Then
                    Dim d As New List(Of Byte)
                    For Each q As clsPort In Ports
                        d.Add(CByte(q.Outputs.Length)) : d.AddRange(q.Outputs)
                    Next
                    out.Add(Frame(t, cmd, port, d.ToArray))
                ElseIf p IsNot Nothing Then
                    out.Add(Frame(t, cmd, port, p.Outputs))
                End If
            Case Else
                Console.WriteLine("no answer to command " & cmd & " from " & Sender)
        End Select
        Return out
    End Function

    ''' <summary>
    ''' 0 when the read can be answered; else the IO-Link error: no device in IO-Link mode 80 20,
    ''' index missing 80 11, subindex missing 80 12.
    ''' </summary>
    Private Function IsduError(ByVal p As clsPort, ByVal Index As Integer, ByVal Subindex As Integer) As Integer
        If Not p.Device OrElse p.Mode <> 1 Then Return &H8020
        If p.Isdu.ContainsKey(Index * 256 + Subindex) Then Return 0
        If p.Isdu.Keys.Any(Function(k) k \ 256 = Index) Then Return &H8012
        Return &H8011
    End Function
End Class
