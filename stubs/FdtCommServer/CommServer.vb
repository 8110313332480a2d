' Stand-in for the FDT communication server (the communication DTM of a PROFIBUS DP / PROFINET IO
' master) that JalvoLix (Mod_CS_TCI) and IOLDT_CICS (ClsCSTCI) create with
' CreateObject(<CommServer-ProgID>) and use through Fdt100.IFdtCommunication, with one gateway
' head behind it (clsGatewayHead, configured by the environment variable FDT_GATEWAY). Mono's
' CreateObject finds a class carrying a ProgId in an assembly beside the program; the build copies
' this library beside both programs. Requests are answered through the caller's
' IFdtCommunicationEvents once the calling thread waits for them (pumping messages and sleeping),
' as a COM server's answers reach it through its message loop.

<ComVisible(True), ProgId("IOLDT.FdtCommServer")>
Public Class CommServer
    Implements Fdt100.IFdtCommunication

    Public Const BusCategoryDP As String = "036D1499-387B-11D4-86E1-00E0987270B9"
    Public Const BusCategoryPN As String = "DFC98364-DAB8-493B-BB92-23B3F92FEBCD"
    Private Const DataTypes As String = "x-schema:FDTDataTypesSchema.xml"

    ''' <summary>The gateway head, one for the process: its devices keep what was written to them.</summary>
    Private Shared mHead As clsGatewayHead
    Public Shared ReadOnly Property Head As clsGatewayHead
        Get
            If mHead Is Nothing Then mHead = New clsGatewayHead(Environment.GetEnvironmentVariable("FDT_GATEWAY"))
            Return mHead
        End Get
    End Property

    Private ReadOnly Connections As New Dictionary(Of String, Fdt100.IFdtCommunicationEvents)
    Private Shared Count As Integer = 0

    Public Function GetSupportedProtocols() As String Implements Fdt100.IFdtCommunication.GetSupportedProtocols
        Return "<FDT><BusCategory busCategory=""" & BusCategoryDP & """/><BusCategory busCategory=""" & BusCategoryPN & """/></FDT>"
    End Function

    Public Function ConnectRequest(ByVal callback As Fdt100.IFdtCommunicationEvents, ByVal invokeId As String, ByVal protocolId As String, ByVal xmlConnectRequest As String) As Boolean Implements Fdt100.IFdtCommunication.ConnectRequest
        Dim req As XmlElement = Request(xmlConnectRequest)
        If req.LocalName <> "ConnectRequest" OrElse Not {BusCategoryDP, BusCategoryPN}.Contains(UCase(protocolId)) Then Return False
        Threading.Interlocked.Increment(Count)
        Dim cr As String = "cr" & Count
        SyncLock Connections
            Connections(cr) = callback
        End SyncLock
        Dim answer As String = Response(req, "<ConnectResponse communicationReference=""" & cr & """/>")
        Send(Sub() callback.OnConnectResponse(invokeId, answer))
        Return True
    End Function

    Public Function DisconnectRequest(ByVal invokeId As String, ByVal xmlDisconnectRequest As String) As Boolean Implements Fdt100.IFdtCommunication.DisconnectRequest
        Dim req As XmlElement = Request(xmlDisconnectRequest)
        Dim cr As String = req.GetAttribute("communicationReference")
        Dim callback As Fdt100.IFdtCommunicationEvents = Nothing
        SyncLock Connections
            If Not Connections.TryGetValue(cr, callback) Then Return False
            Connections.Remove(cr)
        End SyncLock
        Dim answer As String = Response(req, "<DisconnectResponse communicationReference=""" & cr & """/>")
        Send(Sub() callback.OnDisconnectResponse(invokeId, answer))
        Return True
    End Function

    ''' <summary>Read and write requests of a connection, carried to the gateway head's records.</summary>
    Public Function TransactionRequest(ByVal invokeId As String, ByVal xmlTransactionRequest As String) As Boolean Implements Fdt100.IFdtCommunication.TransactionRequest
        Dim req As XmlElement = Request(xmlTransactionRequest)
        Dim callback As Fdt100.IFdtCommunicationEvents = Nothing
        SyncLock Connections
            If Not Connections.TryGetValue(req.GetAttribute("communicationReference"), callback) Then Return False
        End SyncLock
        Dim slot As Integer = CInt(Val(req.GetAttribute("slot"))), index As Integer = CInt(Val(req.GetAttribute("index")))
        Dim body As String, err As String
        Select Case req.LocalName
            Case "ReadRequest"
                Dim data() As Byte = {}
                err = Head.ReadRecord(slot, index, data)
                body = If(err = "", "<ReadResponse errorCode=""0""><fdt:CommunicationData byteArray=""" & String.Concat(data.Select(Function(b) b.ToString("X2"))) & """/></ReadResponse>",
                                    "<ReadResponse><ResponseError errorCode1=""" & err & """/><fdt:CommunicationData byteArray=""""/></ReadResponse>")
            Case "WriteRequest"
                Dim hex As String = CType(req.GetElementsByTagName("CommunicationData", DataTypes)(0), XmlElement).GetAttribute("byteArray")
                Dim data(hex.Length \ 2 - 1) As Byte
                For i As Integer = 0 To data.Length - 1
                    data(i) = Convert.ToByte(hex.Substring(2 * i, 2), 16)
                Next
                err = Head.WriteRecord(slot, index, data)
                body = If(err = "", "<WriteResponse errorCode=""0""/>", "<WriteResponse><ResponseError errorCode1=""" & err & """/></WriteResponse>")
            Case Else
                Return False
        End Select
        Dim answer As String = Response(req, body)
        Send(Sub() callback.OnTransactionResponse(invokeId, answer))
        Return True
    End Function

    Private Shared Function Request(ByVal xml As String) As XmlElement
        Dim doc As New XmlDocument With {.XmlResolver = Nothing}
        doc.LoadXml(xml)
        Return doc.DocumentElement.ChildNodes.OfType(Of XmlElement).First
    End Function

    ''' <summary>An answer in the request's schema.</summary>
    Private Shared Function Response(ByVal req As XmlElement, ByVal body As String) As String
        Return "<?xml version=""1.0""?><FDT xmlns=""" & req.NamespaceURI & """ xmlns:fdt=""" & DataTypes & """>" & body & "</FDT>"
    End Function

    ''' <summary>
    ''' Calls the caller back from a thread of its own once the calling thread waits (at the
    ''' latest after 2 s), so that the answer never comes before the caller has taken its request
    ''' as sent.
    ''' </summary>
    Private Shared Sub Send(ByVal answer As Action)
        Dim caller As Threading.Thread = Threading.Thread.CurrentThread
        Dim t As New Threading.Thread(Sub()
                                          Dim limit As DateTime = Now.AddSeconds(2)
                                          Do While (caller.ThreadState And Threading.ThreadState.WaitSleepJoin) = 0 AndAlso Now < limit
                                              Threading.Thread.Sleep(1)
                                          Loop
                                          answer()
                                      End Sub) With {.IsBackground = True}
        t.Start()
    End Sub
End Class
