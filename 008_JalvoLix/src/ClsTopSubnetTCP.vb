Imports System.Net.Sockets
Imports System.Net
''' <summary>
'''
'''     Diese Klasse ist der TCP-Gateway-Master des Deprecated-DTM. Er kapselt den gesamten
'''     TCP-Netzwerkzugriff. Er wird notwendig, wenn mehrere Steuerungen für einen Gateway
'''     benötigt werden.
'''
''' </summary>
'''
Public Class ClsTopSubnetTCP
    Inherits ClsTopSubnet

    ''' <summary>
    ''' State per device, kept under a serial number that GoOnline parses as an IP address or treats
    ''' as the placeholder "???.???.???.???".
    ''' </summary>
    Private Class CTCPPort
        Public DeviceOpened As Boolean
        Public themaster As ClsTopMasterUSB
    End Class
    ''' <summary>
    ''' Looked up with Item by GoOffline, GoOnline, SendBlock and PollForResult, so an unknown key
    ''' raises KeyNotFoundException.
    ''' </summary>
    Private myTCPPorts As Dictionary(Of String, CTCPPort) = New Dictionary(Of String, CTCPPort)
    Private InData As Byte()
    ''' <summary>
    ''' Number of valid bytes at the start of m_Receive. GoOnline resets it to 0.
    ''' </summary>
    Private InDataLength As Integer
    ''' <summary>
    ''' Rebuilds the masters from the project: each device whose path name equals the CPU's name
    ''' becomes master 0 and gets a port entry under its serial number. A repeated serial number
    ''' makes Dictionary.Add throw.
    ''' </summary>
    Public Overloads Overrides Function InitializeTopology(ByRef T As clsProject, ByVal cpu As ClsTopCPU, ByRef actualDevice As clsProject.s_Device) As Boolean
        Master.Clear()
        Me.myTCPPorts.Clear()

        Me.myCPU = cpu
        For i As Integer = T.Devices.GetLowerBound(0) To T.Devices.GetUpperBound(0)
            With T.Devices(i)
                If .Path.Name = cpu.Name Then
                    Dim dev As New ClsTopMasterUSB()
                    dev.Invokation = T.Devices(i)
                    dev.InitializeTopology(dev.Invokation.Config.SerialNumber, T, Me, actualDevice)
                    Dim m As New CTCPPort()
                    Master.Add(0, dev)
                    m.themaster = dev
                    myTCPPorts.Add(dev.Invokation.Config.SerialNumber, m)

                End If
            End With
        Next
    End Function
    ''' <summary>
    ''' Ignores ref and returns the master stored under key 0.
    ''' </summary>
    Public Overloads Overrides Function GetDevice(ByVal ref As clsProject.s_Device.s_TopoTreeview) As ClsTopMaster
        Return Master.Item(0)
    End Function
    ''' <summary>
    ''' Both UDP clients are shared by all entries, but they are closed only when this serial
    ''' number's entry is open.
    ''' </summary>
    Public Overloads Overrides Function GoOffline(ByVal SerialNumber As String) As Boolean
        Dim m As CTCPPort = myTCPPorts.Item(SerialNumber)
        If m.DeviceOpened = True Then
            m_Client.Close()
            m_Server.Close()
            m.DeviceOpened = False
            myTCPPorts.Item(SerialNumber) = m

        End If
        Return True
    End Function
    Private Shared IPAddresse As String = ""
    ''' <summary>
    ''' Sends to port 1999 at the device's address and listens on local port 2000. An entry that is
    ''' already open returns True without opening anything.
    ''' </summary>
    Public Overloads Overrides Function GoOnline(ByVal SerialNumber As String) As Boolean

        Dim m As CTCPPort = myTCPPorts.Item(SerialNumber)

        If m.DeviceOpened = True Then
            Return True
        End If
        ' The placeholder asks the user once for the remote address. The Shared IPAddresse keeps
        ' the answer for later calls on every instance.
        If SerialNumber = "???.???.???.???" Then
            If IPAddresse = "" Then
                IPAddresse = InputBox("Bitte remote IP Adresse eingeben", "ELNERO IO-Link Device Tool", "127.0.0.1")
            End If
            SerialNumber = IPAddresse
        End If
        Try

            m_Client = New UdpClient()
            m_Server = New UdpClient(2000)
            m_endpointsend = New IPEndPoint(IPAddress.Parse(SerialNumber), 1999)
            m_endpointreceive = New IPEndPoint(IPAddress.Any, 2000)
            m.DeviceOpened = True
            ' With the placeholder, SerialNumber now holds the entered address, so the Item setter
            ' stores the same CTCPPort object under that address as well.
            myTCPPorts.Item(SerialNumber) = m
            InData = New Byte(500) {}
            InDataLength = 0
            Return True
        Catch
            ' m_Server stays Nothing when its local port is already in use.
            m_Client.Close()
            If Not IsNothing(m_Server) Then m_Server.Close()
            m_Client = Nothing
            m_Server = Nothing
            ' A failure of IPAddress.Parse or of binding port 2000 returns False, clears both
            ' clients and leaves the entry closed.
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Sends the serialised header as one datagram to the endpoint set by GoOnline. A closed entry
    ''' sends nothing, and True is returned either way.
    ''' </summary>
    Public Overloads Overrides Function SendBlock(ByVal id As String, ByVal Command As ClsTHeader) As Boolean
        If myTCPPorts.Item(id).DeviceOpened = True Then
            Dim cmd As Byte() = Command.ConvertStructToString()
            m_Client.Send(cmd, cmd.Length, m_endpointsend)
        End If
        Return True
    End Function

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

    Private m_data As Byte()
    Private m_Receive As Byte()
    Private m_Client As UdpClient
    Private m_Server As UdpClient
    Private m_endpointsend As IPEndPoint
    Private m_endpointreceive As IPEndPoint

    Public Sub New()
        m_data = New Byte(1024) {}
        m_Receive = New Byte(1024) {}
        m_Client = Nothing
        m_Server = Nothing
    End Sub

    ''' <summary>
    ''' Bytes 0 and 1 give the length, low byte first; bytes 2 to 4 give type, command and port. The
    ''' payload is the smallest of header length, Length and array size, minus 5, and never
    ''' negative; for example, length 8 in a 20-byte array gives 3 bytes.
    ''' </summary>
    Public Function FillReceiveBlock(ByVal data As Byte(), ByVal Length As Integer) As ClsTHeader
        Dim block As New ClsTHeader()
        block.Length = data(1) * 256 + data(0)
        block.Type = data(2)
        block.Command = data(3)
        block.Port = data(4)
        Dim count As Integer = Math.Min(CInt(block.Length), Math.Min(Length, data.Length)) - 5
        If count < 0 Then count = 0
        ReDim block.Data(count - 1)
        For i As Integer = 0 To count - 1
            block.Data(i) = data(5 + i)
        Next
        Return block
    End Function
    ''' <summary>
    ''' Each call takes at most one waiting datagram and passes on at most one complete telegram.
    ''' res is never assigned, so the result is always 0.
    ''' </summary>
    Public Overloads Overrides Function PollForResult(ByVal id As String) As Integer
        Dim i As Integer
        Dim res As Integer
        If Me.m_Server.Available > 0 Then
            Dim e As New System.Net.IPEndPoint(System.Net.IPAddress.Any, 0)
            Dim ReceiveBuffer As Byte() = m_Server.Receive(e)
            ' m_Receive holds 1025 bytes, and a datagram that would overflow it is dropped whole.
            If Me.InDataLength + ReceiveBuffer.Length <= m_Receive.Length Then
                For i = 0 To ReceiveBuffer.Length - 1
                    m_Receive(Me.InDataLength) = ReceiveBuffer(i)
                    Me.InDataLength += 1
                Next
            End If
        End If
        ' The telegram length is its first two bytes, low byte first.
        Dim len As Integer = m_Receive(0) + 256 * m_Receive(1)
        ' A length below 5 cannot cover the header, so all buffered bytes are discarded to start
        ' over.
        If Me.InDataLength > 0 AndAlso len < 5 Then
            Me.InDataLength = 0
        End If
        ' For example, with 12 bytes buffered and length 8, bytes 0 to 7 form the telegram, bytes
        ' 8 to 11 move to the front, and InDataLength becomes 4.
        If Me.InDataLength >= len And Me.InDataLength > 0 Then
            Dim t As Byte() = New Byte(len - 1) {}

            For i = 0 To len - 1
                t(i) = m_Receive(i)
            Next

            For i = 0 To Me.InDataLength - len - 1
                m_Receive(i) = m_Receive(i + len)
            Next
            Me.InDataLength -= len

            ' id must be a key of myTCPPorts, and the master of that entry receives the block.
            Me.myTCPPorts(id).themaster.ReceiveBlock(FillReceiveBlock(t, t.Length))
        End If
        Return res
    End Function
End Class
