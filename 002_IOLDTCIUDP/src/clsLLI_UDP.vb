Option Strict On
Option Explicit On

Imports System.Threading
Imports IOLDT_C.modCommon
Imports IOLDT_CI
Imports System.Timers

Public Class clsLLI_UDP
    Implements CI_LLI

    ''' <summary>
    ''' m_Server is bound to local port 2000 in Open and is read only by the Receive thread; all
    ''' outgoing requests go through m_Client to port 1999 on the remote side.
    ''' </summary>
    Private m_Server As System.Net.Sockets.UdpClient 'Used for receiving broadcast packets
    Private m_Client As System.Net.Sockets.UdpClient

    ''' <summary>
    ''' Serializes Send calls on m_Client, which are made from the caller's thread and from the
    ''' discovery timer's thread pool thread.
    ''' </summary>
    Private Mut As New System.Threading.Mutex

    ''' <summary>
    ''' Holds one entry per CommRef registered through LLI_Connect; Receive routes incoming
    ''' telegrams to the entry whose CommRef equals the sender's address string.
    ''' </summary>
    Private Connections() As clsConnection = {}
    ''' <summary>
    ''' Not Nothing while a GetMasterInfo request is waiting; Receive clears it after delivering a
    ''' reply, and LLI_GetMasterInfoReq polls it to detect that.
    ''' </summary>
    Private LLI_GetMasterInfoCon As CI_LLI.LLI_GetMasterInfoCon = Nothing
    Private LLI_MasterDiscoveryBlinkCon As CI_LLI.LLI_MasterDiscoveryBlinkCon
    Private IOLMaster As New CI_LLI.clsMasterDiscoveryList
    ''' <summary>
    ''' Index in IOLMaster.MasterDiscoveryGet where the entries found by the current discovery
    ''' start; entries below it came with the caller's list and are neither deduplicated nor
    ''' queried.
    ''' </summary>
    Private ixNew As Integer = 0
    ''' <summary>
    ''' Holds the replies gathered by Receive during the current discovery window, possibly several
    ''' per master because each request is sent more than once.
    ''' </summary>
    Private UdpIOLMaster() As CI_LLI.clsMasterDiscoveryGet = {}
    Private d_LLI_MasterDiscoveryGetCon As CI_LLI.LLI_MasterDiscoveryGetCon
    Private timerMasterDiscovery As System.Timers.Timer
    Private LLI_MasterDiscoverySetCon As CI_LLI.LLI_MasterDiscoverySetCon
    ''' <summary>
    ''' Set after a receive error so that only the first failure of a run shows a message box; the
    ''' next successful receive clears it.
    ''' </summary>
    Private ConnectionLost As Boolean = False

    ''' <summary>
    ''' Open must succeed before any request method, since they all use m_Client and replies arrive
    ''' only through the Receive thread it starts. If port 2000 is already bound, the UdpClient
    ''' constructor throws and Open returns False without starting the thread.
    ''' </summary>
    Public Function Open() As Boolean Implements CI_LLI.Open
        'create client
        Try
            m_Client = New System.Net.Sockets.UdpClient
            m_Server = New System.Net.Sockets.UdpClient(2000)
        Catch ex As System.Exception
            Return False
        End Try


        'start receiving  thread
        Try
            ' The thread runs in the background so that the endless Receive loop does not keep the
            ' process alive.
            Dim readThread As New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf Receive)) With {.IsBackground = True}
            readThread.Start()
        Catch ex As System.Exception
            Return False
        End Try

        Return True
    End Function


    ''' <summary>
    ''' Always returns True; nothing about the outcome of OpenFirewall is reported.
    ''' </summary>
    Public Function Install() As Boolean Implements CI_LLI.Install
        'Install Servicefile in Windows Firewall
        Dim firewall As New clsFirewall
        firewall.OpenFirewall()

        Return True
    End Function


    ''' <summary>
    ''' Rejects a CommRef that is already registered with LLIadrRef; otherwise it appends it, and
    ''' since the success path has no Return the result is the enum's zero value. Nothing is sent on
    ''' the network here.
    ''' </summary>
    Public Function LLI_Connect(ByVal CommRef As String, ByVal baudrate As UInteger, ByVal ProtocolRevision As String, ByVal drec As CI_LLI.LLI_ReceiveCon, ByVal ddis As CI_LLI.LLI_DisconnectCon) As CI.eError Implements CI_LLI.LLI_Connect

        'Check connection reference
        For i As Integer = 0 To Connections.Length - 1
            If (Connections(i).CommRef = CommRef) Then
                Return CI.eError.LLIadrRef
            End If
        Next

        'add connection
        ReDim Preserve Connections(Connections.Length)
        ' ReDim Preserve grew the array by one, so the new slot is the last index.
        Connections(Connections.Length - 1) = New clsConnection
        Connections(Connections.Length - 1).CommRef = CommRef
        Connections(Connections.Length - 1).LLI_ReceiveCon = drec
        Connections(Connections.Length - 1).LLI_DisconnectCon = ddis

    End Function

    ''' <summary>
    ''' Removes only the first entry with a matching CommRef; an unknown CommRef leaves the list
    ''' unchanged, and the disconnect callback is not called here.
    ''' </summary>
    Public Sub LLI_Disconnect(ByVal CommRef As String) Implements CI_LLI.LLI_Disconnect
        For i As Integer = 0 To Connections.Length - 1
            If (Connections(i).CommRef = CommRef) Then
                ' A new array: the receive thread goes on with the one it read.
                Dim Rest As New List(Of clsConnection)(Connections)
                Rest.RemoveAt(i)
                Connections = Rest.ToArray
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sends a 5-byte GetMasterInfo telegram and waits for Receive to answer through d. The wait
    ''' polls 21 times at 50 ms, about 1.05 s; Receive sets LLI_GetMasterInfoCon to Nothing after
    ''' calling d, which ends the loop. If the field is still set, d is called here instead with
    ''' DeviceId "none" and eError.timeout, so d is called in both cases. Only one request can be
    ''' pending, because the field holds a single callback.
    ''' </summary>
    Public Sub LLI_GetMasterInfoReq(ByVal CommRef as String, ByVal d As CI_LLI.LLI_GetMasterInfoCon) Implements CI_LLI.LLI_GetMasterInfoReq
        LLI_GetMasterInfoCon = d

        ' Header layout shared by all telegrams: bytes 0 and 1 are the total length little-endian
        ' (5 + 0*256 = 5), byte 2 is the telegram type and byte 3 the command.
        Dim b() As Byte = {5, 0, CI.eTelType.e2, CI.eCommCommand.Int_GetMasterInfo, 0}

        Dim RemoteIpEndPoint As New System.Net.IPEndPoint(System.Net.IPAddress.Parse(CommRef), 1999)
        Mut.WaitOne()
        Try
            m_Client.Send(b, b.Length, RemoteIpEndPoint)
            DebugPrint("Send", b)
        Finally
            Mut.ReleaseMutex()
        End Try

        ' err is set when the reply has already been handled, so Not err means the wait timed out.
        Dim err As Boolean = False

        For i As Integer = 0 To 20
            If IsNothing(LLI_GetMasterInfoCon) Then
                err = True
                Exit For
            End If
            Thread.Sleep(50)
        Next

        If Not err Then
            LLI_GetMasterInfoCon = Nothing
            Dim new_MasterInfo = New CI_LLI.clsMasterInfo
            new_MasterInfo.DeviceId = "none"
            d.Invoke(CommRef, New_MasterInfo, CI.eError.timeout)
        End If
    End Sub

    Private Sub DebugPrint(ByVal Text As String, ByRef request() As Byte)
        Dim cmd As String
        Dim timeStamp As DateTime = Now

        cmd = ""

        If IsNothing(request) Then Exit Sub
        ' Needs at least 4 bytes because byte 3 holds the command code.
        If request.Length <= 3 Then Exit Sub

        Dim x As Integer = CType(request(3), Integer)
        Try
            Dim com As CI.eCommCommand = CType(x, CI.eCommCommand)

            cmd = com.ToString()
            cmd = cmd & " " & DebugPrintDecode(Text, com, request)
        Catch ex As System.Exception
            cmd = "unknown"
        End Try
    End Sub

    ''' <summary>
    ''' Adds decoded fields for a few command types only; other commands give an empty string.
    ''' </summary>
    Private Function DebugPrintDecode(ByVal req As String, ByVal cmd As CI.eCommCommand, ByRef request() As Byte) As String
        DebugPrintDecode = ""
        Select Case req
            Case "Receive"
                Select Case cmd
                    Case CI.eCommCommand.Int_TelegramIndication

                        ' Little-endian length from bytes 10 and 11; for example, 0x34 and 0x12
                        ' give 0x1234.
                        Dim DataLengthPD As Integer = CType(request(10) + &H100 * request(11), Integer)

                        DebugPrintDecode = DebugPrintDecode & " 0x" & HEX4(DataLengthPD)

                        'Port
                        DebugPrintDecode = DebugPrintDecode & " Port " & CType(request(4), Integer).ToString


                        Select Case request(6)
                            Case &HC0 'Coming
                                DebugPrintDecode = DebugPrintDecode & " comming"
                            Case &H80  'Going
                                DebugPrintDecode = DebugPrintDecode & " going"
                            Case Else
                                DebugPrintDecode = DebugPrintDecode & " ???"
                        End Select

                    Case CI.eCommCommand.Int_DevcieEvent

                        'Port
                        DebugPrintDecode = DebugPrintDecode & " Port " & CType(request(4), Integer).ToString

                        'Result
                        DebugPrintDecode = DebugPrintDecode & " Result " & CType(request(5), Integer).ToString

                        Dim Connected As Boolean = request(9) > 0
                        DebugPrintDecode = DebugPrintDecode & " Connected " & Connected.ToString

                        ' VID is big-endian over bytes 10 and 11, and DID is big-endian over bytes
                        ' 12 to 14; for example, DID bytes 0x01, 0x02, 0x03 give 65536 + 512 + 3 =
                        ' 66051.
                        Dim VID As Integer = CType(request(10) * 256 + request(11), Integer)
                        DebugPrintDecode = DebugPrintDecode & " VID " & VID.ToString

                        Dim DID As Integer = CType(request(12) * 256 * 256 + request(13) * 256 + request(14), Integer)
                        DebugPrintDecode = DebugPrintDecode & " DID " & DID.ToString

                End Select

            Case "Send"
                Select Case cmd
                    Case CI.eCommCommand.Int_Comm

                End Select


        End Select


    End Function

    ''' <summary>
    ''' Reports only whether CommRef is registered through LLI_Connect; no traffic is exchanged.
    ''' </summary>
    Public Function LLI_IsConnected(ByVal CommRef as String) As Boolean Implements CI_LLI.LLI_IsConnected
        'Check connection reference
        For i As Integer = 0 To Connections.Length - 1
            If (Connections(i).CommRef = CommRef) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Fire and forget: the confirmation reaches d later from Receive when the master answers with
    ''' eMasterDiscoveryBlink, with the sender's address as CommRef.
    ''' </summary>
    Public Sub LLI_MasterDiscoveryBlinkReq(ByVal CommRef as String, d As CI_LLI.LLI_MasterDiscoveryBlinkCon) Implements CI_LLI.LLI_MasterDiscoveryBlinkReq
        LLI_MasterDiscoveryBlinkCon = d
        Dim b() As Byte = {5, 0, CI.eTelType.e2, CI.eCommCommand.Int_MasterDiscoveryBlink, 0}
        Dim RemoteIpEndPoint As New System.Net.IPEndPoint(System.Net.IPAddress.Parse(CommRef), 1999)
        Mut.WaitOne()
        Try
            m_Client.Send(b, b.Length, RemoteIpEndPoint)
            DebugPrint("Send", b)
        Finally
            Mut.ReleaseMutex()
        End Try

    End Sub

    ''' <summary>
    ''' Starts discovery and returns at once; the results come through d from the timer thread.
    ''' pIOLMasters is extended in place, so its existing entries are kept and only the entries
    ''' added from ixNew on are processed. The request goes out three times, and the duplicate
    ''' replies this produces are merged in LLI_MasterDiscoveryGetReq2 after the 2.5 s timer fires.
    ''' </summary>
    Public Sub LLI_MasterDiscoveryGetReq(ByVal CommRef As String, ByRef pIOLMasters As CI_LLI.clsMasterDiscoveryList, d As CI_LLI.LLI_MasterDiscoveryGetCon) Implements CI_LLI.LLI_MasterDiscoveryGetReq
        d_LLI_MasterDiscoveryGetCon = d
        IOLMaster = Nothing
        IOLMaster = pIOLMasters
        ixNew = IOLMaster.MasterDiscoveryGet.Length
        ReDim UdpIOLMaster(-1)
        ' For the limited broadcast address, each of the three rounds also sends to every local
        ' directed broadcast address from GetAllSubnets, so masters on every attached IPv4 network
        ' are reached.
        If CommRef = "255.255.255.255" Then
            Dim AllSubnets() As String = GetAllSubnets()
            For j As Integer = 0 To 2
                For Each strSubnet As String In AllSubnets
                    LLI_MasterDiscoveryGetReq1(strSubnet)
                Next
                LLI_MasterDiscoveryGetReq1(CommRef)
                System.Threading.Thread.Sleep(20)
            Next
        Else
            ' A specific address gets three unicast sends, at 0 ms, after about 20 ms and after
            ' about 120 ms.
            LLI_MasterDiscoveryGetReq1(CommRef)
            System.Threading.Thread.Sleep(20)
            LLI_MasterDiscoveryGetReq1(CommRef)
            System.Threading.Thread.Sleep(100)
            LLI_MasterDiscoveryGetReq1(CommRef)
        End If

        ' The timer fires once (AutoReset is False); replies that arrive after it fires are not
        ' merged into this round's list.
        timerMasterDiscovery = New System.Timers.Timer
        AddHandler timerMasterDiscovery.Elapsed, AddressOf LLI_MasterDiscoveryGetReq2
        timerMasterDiscovery.Interval = 2500
        timerMasterDiscovery.AutoReset = False
        timerMasterDiscovery.Start()

    End Sub

    ''' <summary>
    ''' Builds a 43-byte request: 6 header bytes, the 36 ASCII bytes of the identifier at offset 6,
    ''' and one trailing zero byte, so 6 + 36 + 1 = 43 matches the length in byte 0. Send errors,
    ''' including an unparsable address, are swallowed so that one bad subnet does not stop the
    ''' others.
    ''' </summary>
    Private Sub LLI_MasterDiscoveryGetReq1(ByVal IPAdr As String)
        Try
            Dim b() As Byte = {43, 0, CI.eTelType.e2, CI.eCommCommand.Int_MasterDiscoveryGet, 0, 16}

            Dim Identifier() As Byte = System.Text.Encoding.ASCII.GetBytes("IO-Link-Device-Tool-Device-Discovery")
            ' The new upper bound b.Length + Identifier.Length gives a length of 6 + 36 + 1; the
            ' extra last byte stays zero.
            ReDim Preserve b(b.Length + Identifier.Length + 1 - 1)
            System.Array.ConstrainedCopy(Identifier, 0, b, 6, Identifier.Length)

            Dim RemoteIpEndPoint As New System.Net.IPEndPoint(System.Net.IPAddress.Parse(IPAdr), 1999)
            Mut.WaitOne()
            Try
                m_Client.Send(b, b.Length, RemoteIpEndPoint)
                DebugPrint("Send", b)
            Finally
                Mut.ReleaseMutex()
            End Try
        Catch ex As System.Exception

        End Try

    End Sub


    ''' <summary>
    ''' Runs on a thread pool thread once the discovery window ends. It merges the collected replies
    ''' into the caller's list, flags masters that share an IP address, then asks each new master
    ''' that lacks a DeviceID for its master info; IOL_MasterDiscoveryGetReq3 finishes the job.
    ''' </summary>
    Private Sub LLI_MasterDiscoveryGetReq2(ByVal sender As Object, ByVal e As ElapsedEventArgs)
        timerMasterDiscovery.Enabled = False
        Beep()

        For ix As Integer = 0 To UdpIOLMaster.Length - 1
            Dim foundInList As Boolean = False
            ' A reply counts as a duplicate only when both its IP and its MAC match an entry
            ' already added in this round.
            For j As Integer = ixNew To IOLMaster.MasterDiscoveryGet.Length - 1
                If IOLMaster.MasterDiscoveryGet(j).IPAddress = UdpIOLMaster(ix).IPAddress And
                   IOLMaster.MasterDiscoveryGet(j).MACAddress = UdpIOLMaster(ix).MACAddress Then

                    foundInList = True
                    Exit For
                End If
            Next

            If Not foundInList Then
                ReDim Preserve IOLMaster.MasterDiscoveryGet(IOLMaster.MasterDiscoveryGet.Length)
                IOLMaster.MasterDiscoveryGet(IOLMaster.MasterDiscoveryGet.Length - 1) = UdpIOLMaster(ix)
            End If
        Next

        ' After deduplication by IP and MAC, two entries with the same IP differ in MAC, meaning
        ' two masters claim one address; both are flagged and skipped for master info.
        For i As Integer = ixNew To IOLMaster.MasterDiscoveryGet.Length - 2
            For j As Integer = (i + 1) To IOLMaster.MasterDiscoveryGet.Length - 1
                If IOLMaster.MasterDiscoveryGet(j).IPAddress = IOLMaster.MasterDiscoveryGet(i).IPAddress Then
                    MsgBox(msg("SameIPAddress", "Same IP address is used by multiple IO-Link masters. Please solve this problem first.") & vbCrLf & "IP: " & IOLMaster.MasterDiscoveryGet(i).IPAddress & " MAC: " & IOLMaster.MasterDiscoveryGet(i).MACAddress & " | IP: " & IOLMaster.MasterDiscoveryGet(j).IPAddress & " MAC: " & IOLMaster.MasterDiscoveryGet(j).MACAddress, MsgBoxStyle.Critical, cTitel)
                    IOLMaster.MasterDiscoveryGet(i).multipleIP = True
                    IOLMaster.MasterDiscoveryGet(j).multipleIP = True
                End If
            Next
        Next

        Dim noInfo As Boolean = False

        For j As Integer = ixNew To IOLMaster.MasterDiscoveryGet.Length - 1
            If Not IOLMaster.MasterDiscoveryGet(j).multipleIP Then
                If IOLMaster.MasterDiscoveryGet(j).DeviceID = "" Then
                    ' Each call blocks for up to about 1.05 s, so the queries run one after
                    ' another, and each one calls IOL_MasterDiscoveryGetReq3 with either the reply
                    ' or a "none" timeout.
                    LLI_GetMasterInfoReq(IOLMaster.MasterDiscoveryGet(j).IPAddress, AddressOf IOL_MasterDiscoveryGetReq3)
                    noInfo = True
                End If
            End If
        Next

        ' There is nothing to query (every new entry came as a 277-byte reply with a DeviceID, or
        ' is flagged), so the final step is called directly; "" matches no entry's IP.
        If Not noInfo Then
            IOL_MasterDiscoveryGetReq3("", Nothing, CType(0, CI.eError))
        End If
    End Sub

    ''' <summary>
    ''' Called once per master info answer or timeout. It copies the info into the entry with the
    ''' same IP and invokes the discovery callback only when every new, unflagged entry has a
    ''' DeviceID; a timeout stores "none", which counts as done.
    ''' </summary>
    Private Sub IOL_MasterDiscoveryGetReq3(ByRef CommRef As String, ByRef MasterInfo As CI_LLI.clsMasterInfo, ByRef err As CI.eError)
        Dim ready As Boolean = True
        Dim count As Integer = 0

        For j As Integer = ixNew To IOLMaster.MasterDiscoveryGet.Length - 1
            If IsNothing(IOLMaster.MasterDiscoveryGet(j)) Then
                count += 1
            Else
                If CommRef = IOLMaster.MasterDiscoveryGet(j).IPAddress Then
                    ' "none" is the marker that LLI_GetMasterInfoReq sets on timeout.
                    If MasterInfo.DeviceId = "none" Then
                        IOLMaster.MasterDiscoveryGet(j).noMasterInfo = True
                        IOLMaster.MasterDiscoveryGet(j).DeviceID = MasterInfo.DeviceId
                    Else
                        IOLMaster.MasterDiscoveryGet(j).DeviceID = MasterInfo.DeviceId
                        IOLMaster.MasterDiscoveryGet(j).VendorID = MasterInfo.VendorId
                        IOLMaster.MasterDiscoveryGet(j).Version = MasterInfo.RevisionFirmware
                        IOLMaster.MasterDiscoveryGet(j).IOStackRevision = MasterInfo.RevisionIOLStack
                        IOLMaster.MasterDiscoveryGet(j).MasterConfigStatus = MasterInfo.MasterConfigState
                        IOLMaster.MasterDiscoveryGet(j).noMasterInfo = False
                    End If

                End If
                If IOLMaster.MasterDiscoveryGet(j).DeviceID = "" And Not IOLMaster.MasterDiscoveryGet(j).multipleIP Then
                    ready = False
                End If
            End If
        Next

        ' Shrinks the array by the number of Nothing slots found, removing that many slots from
        ' its end.
        ReDim Preserve IOLMaster.MasterDiscoveryGet(IOLMaster.MasterDiscoveryGet.Length - 1 - count)

        If ready Then d_LLI_MasterDiscoveryGetCon.Invoke(IOLMaster)

    End Sub

    ''' <summary>
    ''' Builds a 261-byte telegram, so the length field 5 + 1*256 = 261 matches ReDim b(260).
    ''' Layout: MAC at 5 to 10, IP at 11 to 14, mask at 15 to 18, DHCP flag at 19, write-name flag
    ''' at 20, and the name as UTF-8 from 21. The name has room for 261 - 21 = 240 bytes; a longer
    ''' name makes ConstrainedCopy throw before anything is sent. CommRef is where the telegram
    ''' goes, while DiscoverySet.IPAddress is the address being written.
    ''' </summary>
    Public Sub LLI_MasterDiscoverySetReq(ByVal CommRef As String, ByRef DiscoverySet As CI_LLI.clsMasterDiscoverySet, d As CI_LLI.LLI_MasterDiscoverySetCon) Implements CI_LLI.LLI_MasterDiscoverySetReq
        LLI_MasterDiscoverySetCon = d
        Dim b() As Byte = {5, 1, CI.eTelType.e2, CI.eCommCommand.Int_MasterDiscoverySet, 0}

        ReDim Preserve b(260)
        GetMACBytes(b, 5, DiscoverySet.MACAddress)
        ' Port 0 plays no part here; the endpoint serves only to get the address bytes in network
        ' order.
        Dim RemoteIpEndPoint As New System.Net.IPEndPoint(System.Net.IPAddress.Parse(DiscoverySet.IPAddress), 0)
        Dim WinSockAdr() As Byte = RemoteIpEndPoint.Address.GetAddressBytes
        System.Array.ConstrainedCopy(WinSockAdr, 0, b, 11, 4)
        RemoteIpEndPoint = New System.Net.IPEndPoint(System.Net.IPAddress.Parse(DiscoverySet.NetworkMask), 0)
        WinSockAdr = RemoteIpEndPoint.Address.GetAddressBytes
        System.Array.ConstrainedCopy(WinSockAdr, 0, b, 15, 4)
        If DiscoverySet.DHCPenabled Then
            b(19) = 1
        Else
            b(19) = 0
        End If
        If DiscoverySet.WriteNetworkName Then b(20) = 1
        WinSockAdr = System.Text.Encoding.UTF8.GetBytes(DiscoverySet.NetworkName)
        System.Array.ConstrainedCopy(WinSockAdr, 0, b, 21, WinSockAdr.Length)

        RemoteIpEndPoint = New System.Net.IPEndPoint(System.Net.IPAddress.Parse(CommRef), 1999)
        Mut.WaitOne()
        Try
            m_Client.Send(b, b.Length, RemoteIpEndPoint)
            DebugPrint("Send", b)
        Finally
            Mut.ReleaseMutex()
        End Try

    End Sub

    ''' <summary>
    ''' Parses colon-separated hex groups; for example, "00:1A:2B:3C:4D:5E" gives 0x00, 0x1A and so
    ''' on up to 0x5E at b(offset) to b(offset + 5). With fewer than six groups, the remaining bytes
    ''' repeat the last group, since once no colon is left, a stays unchanged.
    ''' </summary>
    Private Sub GetMACBytes(ByRef b() As Byte, ByVal offset As Integer, ByVal MAC As String)
        Dim a As String = MAC
        For i As Integer = 0 To 5
            Dim j As Integer = InStr(a, ":")
            If j > 0 Then
                b(offset + i) = CByte(Val("&H" & Mid(a, 1, j - 1)))
                a = Mid(a, j + 1)
            Else
                b(offset + i) = CByte(Val("&H" & a))
            End If
        Next
    End Sub


    ''' <summary>
    ''' Sends Data as it is, so the caller builds the whole telegram including its header. Errors
    ''' are shown in a message box, and the result is the enum's zero value because there is no
    ''' Return.
    ''' </summary>
    Public Function LLI_SendReq(ByVal CommRef as String, ByRef Data() As Byte) As CI.eError Implements CI_LLI.LLI_SendReq
        Try
            Dim RemoteIpEndPoint As New System.Net.IPEndPoint(System.Net.IPAddress.Parse(CommRef.ToString), 1999)
            m_Client.Send(Data, Data.Length, RemoteIpEndPoint)
            DebugPrint("Send", Data)
        Catch ex As System.Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, cTitel)
        End Try

    End Function

    ''' <summary>
    ''' Runs forever on the background thread. Each datagram is checked for a minimal header and
    ''' then dispatched by its command byte: discovery replies are collected, blink and set
    ''' confirmations go to their stored callbacks, a pending GetMasterInfo gets its parsed reply,
    ''' and everything else goes to the registered connection whose CommRef equals the sender
    ''' address.
    ''' </summary>
    Private Sub Receive()
        While (True)
            Dim ReceivedData() As Byte
            ' The receive call overwrites this endpoint with the sender's address and port.
            Dim RemoteIpEndPoint As New System.Net.IPEndPoint(System.Net.IPAddress.Any, 2000)

            Try
                'blocks until a client has connected to the server
                ReceivedData = m_Server.Receive(RemoteIpEndPoint)
                ConnectionLost = False
            Catch ex As System.Exception
                If Not ConnectionLost Then
                    MsgBox(msg("ReceiveException", "Exception with receive: ") & ex.Message, vbInformation, cTitel)
                End If
                ReceivedData = Nothing
                ConnectionLost = True
            End Try

            If Not IsNothing(ReceivedData) Then

                DebugPrint("Receive", ReceivedData)

                ' A telegram is valid when it is at least 5 bytes long, bytes 0 and 1 read
                ' little-endian equal the datagram length, and the type byte is 2 or 3; for
                ' example, a 20-byte reply must start with 20, 0.
                If ReceivedData.Length < 5 OrElse ((ReceivedData(0) + ReceivedData(1) * 256) <> ReceivedData.Length) OrElse
                (ReceivedData(2) <> 2 And ReceivedData(2) <> 3) Then
                    WriteLog("UDP communication: non valid telegram: " & GetHexStr(ReceivedData), eWriteLog.Err)
                Else
                    ' Enum.Parse on the numeric string also accepts codes that have no named
                    ' member; those fall to Case Else.
                    Dim command As CI.eCommCommand = CType(CInt(System.Enum.Parse(GetType(CI.eCommCommand), CStr(ReceivedData(3)))), CI.eCommCommand)
                    Select Case command
                        Case CI.eCommCommand.eMasterDiscoveryGet
                            Dim hexStr As String = ""
                            For i As Integer = 0 To ReceivedData.Length - 1
                                hexStr = hexStr & HEX2(ReceivedData(i))
                            Next

                            ' A 262-byte reply carries only address data, while a 277-byte reply
                            ' adds version, vendor, device and stack data. So DeviceID stays empty
                            ' for 262-byte replies and is fetched later with GetMasterInfo.
                            If ReceivedData.Length = 262 Or ReceivedData.Length = 277 Then
                                ReDim Preserve UdpIOLMaster(UdpIOLMaster.Length)
                                UdpIOLMaster(UdpIOLMaster.Length - 1) = New CI_LLI.clsMasterDiscoveryGet
                                With UdpIOLMaster(UdpIOLMaster.Length - 1)
                                    .IPAddress = ReceivedData(12).ToString & "." & ReceivedData(13).ToString & "." & ReceivedData(14).ToString & "." & ReceivedData(15).ToString
                                End With
                                With UdpIOLMaster(UdpIOLMaster.Length - 1)
                                    .SubnetMask = ReceivedData(16).ToString & "." & ReceivedData(17).ToString & "." & ReceivedData(18).ToString & "." & ReceivedData(19).ToString
                                End With

                                With UdpIOLMaster(UdpIOLMaster.Length - 1)
                                    .MACAddress = HEX2(ReceivedData(6)) & ":" & HEX2(ReceivedData(7)) & ":" & HEX2(ReceivedData(8)) & ":" & HEX2(ReceivedData(9)) & ":" & HEX2(ReceivedData(10)) & ":" & HEX2(ReceivedData(11))
                                End With
                                ' Reads the full 240-byte field from offset 21, so any padding
                                ' bytes stay in NameOfStation.
                                UdpIOLMaster(UdpIOLMaster.Length - 1).NameOfStation = System.Text.Encoding.ASCII.GetString(ReceivedData, 21, 240)
                                UdpIOLMaster(UdpIOLMaster.Length - 1).IPAddressMode = CType(ReceivedData(20), CI_LLI.eIPAddressMode)
                                UdpIOLMaster(UdpIOLMaster.Length - 1).UniqueDeviceIdentifier = UdpIOLMaster(UdpIOLMaster.Length - 1).MACAddress


                                If ReceivedData.Length = 277 Then
                                    With UdpIOLMaster(UdpIOLMaster.Length - 1)
                                        .Version = Chr(ReceivedData(262)) & "." & Chr(ReceivedData(263)) & "." & Chr(ReceivedData(264))
                                    End With
                                    ' For example, bytes 0x01 and 0x2A give Hex(298) = "12A",
                                    ' which is padded to "0x012A"; DeviceID does the same with
                                    ' three bytes and six digits.
                                    UdpIOLMaster(UdpIOLMaster.Length - 1).VendorID = "0x" & Right("0000" & Hex(ReceivedData(268) * &H100 + ReceivedData(269)).ToString, 4)
                                    UdpIOLMaster(UdpIOLMaster.Length - 1).DeviceID = "0x" & Right("000000" & Hex(ReceivedData(270) * &H10000 + ReceivedData(271) * &H100 + ReceivedData(272)).ToString, 6)

                                    With UdpIOLMaster(UdpIOLMaster.Length - 1)
                                        .IOStackRevision = Chr(ReceivedData(273)) & "." & Chr(ReceivedData(274)) & "." & Chr(ReceivedData(275))
                                    End With
                                    UdpIOLMaster(UdpIOLMaster.Length - 1).MasterConfigStatus = ReceivedData(276)
                                End If

                            Else
                                WriteLog("UDP communication: MASTERDISCOVERYGET illegal respone: " & GetHexStr(ReceivedData), eWriteLog.Err)
                            End If

                        Case CI.eCommCommand.eMasterDiscoveryBlink
                            If Not IsNothing(LLI_MasterDiscoveryBlinkCon) Then LLI_MasterDiscoveryBlinkCon.Invoke(RemoteIpEndPoint.Address.ToString, CType(0, CI.eError))

                        Case CI.eCommCommand.eMasterDiscoverySet
                            If Not IsNothing(LLI_MasterDiscoverySetCon) Then LLI_MasterDiscoverySetCon.Invoke(RemoteIpEndPoint.Address.ToString, CType(0, CI.eError))

                        Case CI.eCommCommand.Int_GetMasterInfo
                            ' A GetMasterInfo reply is taken as the answer to the pending request
                            ' whenever one is waiting, whoever sent it; otherwise it is forwarded
                            ' like any other telegram.
                            If Not IsNothing(LLI_GetMasterInfoCon) Then
                                ' Layout of the 20-byte reply: firmware characters at 5 to 7,
                                ' vendor at 11 and 12, device at 13 to 15, IO-Link stack
                                ' characters at 16 to 18, and config state at 19.
                                If ReceivedData.Length = 20 Then
                                    Dim request As String = ""
                                    For i As Integer = 0 To ReceivedData.Length - 1
                                        request = request & HEX2(ReceivedData(i))
                                    Next

                                    Dim masterinfo As New CI_LLI.clsMasterInfo
                                    masterinfo.DeviceId = "0x" & Right("000000" & Hex(ReceivedData(13) * &H10000 + ReceivedData(14) * &H100 + ReceivedData(15)).ToString, 6)
                                    masterinfo.VendorId = "0x" & Right("0000" & Hex(ReceivedData(11) * &H100 + ReceivedData(12)).ToString, 4)
                                    With masterinfo
                                        .RevisionFirmware = Chr(ReceivedData(5)) & "." & Chr(ReceivedData(6)) & "." & Chr(ReceivedData(7))
                                    End With
                                    With masterinfo
                                        .RevisionIOLStack = Chr(ReceivedData(16)) & "." & Chr(ReceivedData(17)) & "." & Chr(ReceivedData(18))
                                    End With
                                    masterinfo.MasterConfigState = ReceivedData(19)

                                    LLI_GetMasterInfoCon.Invoke(RemoteIpEndPoint.Address.ToString, masterinfo, CType(0, CI.eError))
                                    ' Clearing the callback is what ends the polling loop in
                                    ' LLI_GetMasterInfoReq.
                                    LLI_GetMasterInfoCon = Nothing
                                Else
                                    WriteLog("UDP communication: GETMASTERINFO illegal respone: " & GetHexStr(ReceivedData), eWriteLog.Err)
                                End If

                            Else
                                For Each Connection As clsConnection In Connections
                                    If (Connection.CommRef = RemoteIpEndPoint.Address.ToString) Then
                                        Connection.LLI_ReceiveCon.Invoke(RemoteIpEndPoint.Address.ToString, ReceivedData, CType(0, CI.eError))
                                        Exit For
                                    End If
                                Next

                            End If

                        Case Else

                            ' handle all other receiving telegrams
                            For Each Connection As clsConnection In Connections
                                ' The match is on the string form of the sender address, so a
                                ' CommRef must be written the way IPAddress.ToString writes it.
                                ' Only the first matching connection receives the telegram, and
                                ' telegrams from unregistered senders are dropped.
                                If (Connection.CommRef = RemoteIpEndPoint.Address.ToString) Then
                                    Connection.LLI_ReceiveCon.Invoke(RemoteIpEndPoint.Address.ToString, ReceivedData, CType(0, CI.eError))
                                    Exit For
                                End If
                            Next

                    End Select

                End If

            End If
        End While
    End Sub

    Private Function GetAllSubnets() As String()
        Dim ArrLocalIPAddressesSubnets() As String = {}
        For Each nics As System.Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()

            With nics
                Select Case .NetworkInterfaceType
                    Case System.Net.NetworkInformation.NetworkInterfaceType.Loopback
                    Case System.Net.NetworkInformation.NetworkInterfaceType.Tunnel

                    Case Else
                        Dim Name As String = .NetworkInterfaceType.ToString 'Get NICs name & description

                        Dim stat As String = .OperationalStatus.ToString 'Get NICs status
                        Dim initialDisplay As String = .Description
                        If stat = "Up" Then
                            Dim ipProps As System.Net.NetworkInformation.UnicastIPAddressInformationCollection = .GetIPProperties().UnicastAddresses
                            For Each ipaddr As System.Net.NetworkInformation.UnicastIPAddressInformation In ipProps
                                Dim Name3 As System.Net.IPAddress = ipaddr.Address
                                If ipaddr.Address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                                    Dim a() As Byte = ipaddr.IPv4Mask.GetAddressBytes() 'Subnet mask
                                    For j As Integer = 0 To a.Length - 1
                                        a(j) = CType(a(j) Xor CType(255, Byte), Byte)
                                    Next

                                    Dim b() As Byte = ipaddr.Address.GetAddressBytes() 'IP address

                                    Dim Subnet As String = ""
                                    For i As Integer = 0 To a.Length - 1
                                        b(i) = CType(a(i) Or b(i), Byte)
                                        Subnet = Subnet & Val(b(i))
                                        If i < a.Length - 1 Then Subnet = Subnet & "."
                                    Next

                                    ReDim Preserve ArrLocalIPAddressesSubnets(ArrLocalIPAddressesSubnets.Length)
                                    ArrLocalIPAddressesSubnets(ArrLocalIPAddressesSubnets.Length - 1) = Subnet
                                End If
                            Next
                        End If

                End Select
            End With

        Next

        Return ArrLocalIPAddressesSubnets
    End Function


    ''' <summary>
    ''' Holds one registration per CommRef made by LLI_Connect, with the callbacks that Receive uses
    ''' for telegrams from that address.
    ''' </summary>
    Friend Class clsConnection
        Public CommRef As String = ""
        Public LLI_ReceiveCon As CI_LLI.LLI_ReceiveCon = Nothing
        Public LLI_DisconnectCon As CI_LLI.LLI_DisconnectCon = Nothing
        Public close As Boolean = False
    End Class

End Class
