' Manages connections and read/write transactions to devices through a COM object implementing
' Fdt100.IFdtCommunication, which GoOnline creates from Project.TCI_CS_ProgID. ConnectRequest
' registers one ClsCr per device key in CRs, and TCI_ReadReq and TCI_WriteReq look that entry up
' and forward to it. Each ClsCr sends XML built by modFDTSchemaProfibus or modFDTSchemaProfinet,
' then loops on Application.DoEvents until its clsFDTCallback parses the asynchronous XML reply
' and raises an event that changes Zustand. GoOnline must succeed before any request, because
' every call goes through the shared TCIProgObject.
#Region " Imports "

Imports Fdt100

Imports System.Runtime.InteropServices
Imports System.Data
Imports System.IO
Imports System.Xml

#End Region

Public Class ClsCSTCI

    ''' <summary>
    ''' One connection per device: it holds the addressing given to ConnectRequest, the reference
    ''' returned on open, and the Zustand state that its callback handlers change while Connect,
    ''' ReadReq and WriteReq poll it.
    ''' </summary>
    Private Class ClsCr
        ''' <summary>
        ''' Empty until callback_ConnectionOpen stores the communicationReference from the connect
        ''' reply; read, write and disconnect requests then embed it.
        ''' </summary>
        Public myCR As String = ""
        Public Zustand As eZustand = eZustand.eCLOSE
        Public BusAddress As String
        Public buscat As String
        Public devid As String
        Public vendorid As String
        Public deviceid As String
        Public devicename As String
        ''' <summary>
        ''' WithEvents binds the handlers below to this instance's own callback object, which
        ''' Connect hands to ConnectRequest, so each reply reaches the ClsCr that sent the request.
        ''' </summary>
        Public WithEvents callback As New clsFDTCallback
        Private bReadConfirmation As Boolean
        Private bWriteConfirmation As Boolean
        ''' <summary>
        ''' Copy of the last read payload, returned by ReadReq; Nothing when the reply carried no
        ''' bytes.
        ''' </summary>
        Private RecData As Byte()
        ''' <summary>
        ''' Error value handed back through ErrResult when a transaction ends in eTRANSACTIONERROR.
        ''' </summary>
        Private ParamResult As Integer

        ''' <summary>
        ''' Does not wait for the reply: Zustand becomes eCLOSE if the request is accepted and
        ''' eERROR if refused, and an exception from the request leaves Zustand unchanged.
        ''' </summary>
        Public Function Disconnect(ByRef ProgObject As Fdt100.IFdtCommunication) As Boolean
            Try
                Dim ret As Boolean
                ' The schema is chosen as in Connect.
                If buscat = "036D1499-387B-11D4-86E1-00E0987270B9" Then
                    ret = ProgObject.DisconnectRequest(myUUID, modFDTSchemaProfibus.XMLDisconnectRequest(BusAddress, myCR))
                Else
                    ret = ProgObject.DisconnectRequest(myUUID, modFDTSchemaProfinet.XMLDisconnectRequest(BusAddress, myCR))
                End If
                If ret Then
                    Zustand = eZustand.eCLOSE
                Else
                    Zustand = eZustand.eERROR
                End If
            Catch ex As Exception
            End Try
        End Function

        ''' <summary>
        ''' Blocks, pumping messages every 50 ms, until a callback moves Zustand out of eCONNECTING;
        ''' eCLOSE (from an error reply or an abort) gives False, and any other state, normally
        ''' eOPEN, gives True.
        ''' </summary>
        Public Function Connect(ByRef progobject As Fdt100.IFdtCommunication) As Boolean
            ' Any state other than eCLOSE or eERROR sends no request and reports success.
            If Zustand = eZustand.eCLOSE OrElse Zustand = eZustand.eERROR Then
                Dim res As Boolean
                If buscat = "036D1499-387B-11D4-86E1-00E0987270B9" Then
                    ' The fixed category string picks the Profibus builder, which takes only
                    ' address and device key; every other category also sends device id, vendor id
                    ' and name.
                    res = progobject.ConnectRequest(callback, myUUID, buscat, modFDTSchemaProfibus.XMLConnectRequest(BusAddress, devid))
                Else
                    res = progobject.ConnectRequest(callback, myUUID, buscat, modFDTSchemaProfinet.XMLConnectRequest(BusAddress, devid, deviceid, vendorid, devicename))
                End If
                If res Then
                    Zustand = eZustand.eCONNECTING
                    ' The loop has no time limit; it ends only when a handler changes Zustand.
                    While Zustand = eZustand.eCONNECTING
                        DoingEvents = True
                        ' DoEvents keeps the message loop running while waiting for the callback
                        ' that changes Zustand.
                        Application.DoEvents()
                        DoingEvents = False
                        Threading.Thread.Sleep(50)
                    End While
                    If Zustand = eZustand.eCLOSE Then
                        Return False
                    Else
                        Return True
                    End If
                Else
                    Zustand = eZustand.eERROR
                    Return False
                End If
            Else
                Return True
            End If

        End Function

        ''' <summary>
        ''' Sends one read and waits, polling every 20 ms, for callback_ReadResponse or
        ''' callback_ReadError. ErrResult is 0 with the data on success, ParamResult after an error
        ''' reply, and -1 when the request is refused or the state leaves eTRANSACTION some other
        ''' way, e.g. an abort setting eCLOSE.
        ''' </summary>
        Public Function ReadReq(ByRef progobject As Fdt100.IFdtCommunication, ByVal Slot As Integer, ByVal subSlot As Integer, ByVal Index As Integer, ByRef ErrResult As Integer) As Byte()
            Dim strReadRequest As String
            ' Cleared before sending so a confirmation left from an earlier read cannot end this
            ' wait.
            bReadConfirmation = False
            If buscat = "036D1499-387B-11D4-86E1-00E0987270B9" Then
                ' The Profibus request has no subSlot, so subSlot is ignored on this path.
                strReadRequest = modFDTSchemaProfibus.XMLReadRequest(myCR, Slot, Index)
            Else
                strReadRequest = modFDTSchemaProfinet.XMLReadRequest(myCR, Slot, subSlot, Index)
            End If
            If Not progobject.TransactionRequest(myUUID, strReadRequest) Then
                Zustand = eZustand.eTRANSACTIONERROR : ErrResult = -1 : Return Nothing
            Else
                Zustand = eZustand.eTRANSACTION
            End If
            ' Exits on the confirmation flag or on any state change away from eTRANSACTION.
            While Not bReadConfirmation And Zustand = eZustand.eTRANSACTION
                DoingEvents = True
                Application.DoEvents()
                DoingEvents = False
                Threading.Thread.Sleep(20)
            End While
            If Zustand = eZustand.eOPEN Then
                ErrResult = 0 : Return RecData
            ElseIf Zustand = eZustand.eTRANSACTIONERROR Then
                ErrResult = ParamResult : Return Nothing
            Else
                ErrResult = -1 : Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Same send-and-wait pattern as ReadReq; it returns True only when callback_WriteResponse
        ''' set eOPEN. daten must not be Nothing, since its Length is read to build the request.
        ''' </summary>
        Public Function WriteReq(ByRef progobject As Fdt100.IFdtCommunication, ByVal Slot As Integer, ByVal subSlot As Integer, ByVal Index As Integer, ByVal daten() As Byte, ByRef ErrResult As Integer) As Boolean
            Dim strWriteRequest As String
            bWriteConfirmation = False
            If buscat = "036D1499-387B-11D4-86E1-00E0987270B9" Then
                strWriteRequest = modFDTSchemaProfibus.XMLWriteRequest(myCR, Slot, Index, daten, daten.Length)
            Else
                strWriteRequest = modFDTSchemaProfinet.XMLWriteRequest(myCR, Slot, subSlot, Index, daten, daten.Length)
            End If
            If Not progobject.TransactionRequest(myUUID, strWriteRequest) Then
                Zustand = eZustand.eTRANSACTIONERROR : ErrResult = -1 : Return False
            Else
                Zustand = eZustand.eTRANSACTION
            End If
            While Not bWriteConfirmation And Zustand = eZustand.eTRANSACTION
                DoingEvents = True
                Application.DoEvents()
                DoingEvents = False
                Threading.Thread.Sleep(20)
            End While
            If Zustand = eZustand.eOPEN Then
                ErrResult = 0 : Return True
            ElseIf Zustand = eZustand.eTRANSACTIONERROR Then
                ErrResult = ParamResult : Return False
            Else
                ErrResult = -1 : Return False
            End If
        End Function


        ''' <summary>
        ''' Reached on an abort, a disconnect reply, or a CommunicationError reply; eCLOSE makes
        ''' Connect return False and a pending read or write end with ErrResult -1.
        ''' </summary>
        Private Sub callback_ConnectionDisconnect() Handles callback.ConnectionDisconnect
            Zustand = eZustand.eCLOSE
        End Sub

        'Open
        Private Sub callback_ConnectionOpen(ByVal CR As String) Handles callback.ConnectionOpen
            ' The myCR stored next is what later read, write and disconnect requests send as
            ' communicationReference.
            Zustand = eZustand.eOPEN
            myCR = CR
        End Sub

        Private Sub callback_ReadError(ByVal Errorcode As String) Handles callback.ReadError
            ' Code "80c200" maps to &HC2 and every other code to &HFFFFFFFF; ReadReq returns this
            ' value through ErrResult.
            If Errorcode = "80c200" Then
                ParamResult = &HC2
                bReadConfirmation = True
            Else
                ParamResult = &HFFFFFFFF
                bReadConfirmation = True
            End If
            Zustand = eZustand.eTRANSACTIONERROR
        End Sub

        Private Sub callback_ReadResponse(ByVal data() As Byte) Handles callback.ReadResponse
            Zustand = eZustand.eOPEN
            ' A zero-length payload leaves RecData as Nothing, so such a read returns Nothing with
            ' ErrResult 0.
            If data.GetLength(0) > 0 Then
                Dim i As Integer
                Dim lf As Integer = data.GetLength(0)
                ReDim RecData(lf - 1)
                For i = 0 To lf - 1
                    RecData(i) = data(i)
                Next
            Else
                RecData = Nothing
            End If
            ParamResult = 0
            bReadConfirmation = True
        End Sub

        ''' <summary>
        ''' Unlike reads, no code is mapped: every write error gives ParamResult &amp;HFFFFFFFF.
        ''' </summary>
        Private Sub callback_WriteError(ByVal Errorcode As String) Handles callback.WriteError
            ParamResult = &HFFFFFFFF
            bWriteConfirmation = True
            Zustand = eZustand.eTRANSACTIONERROR
        End Sub

        Private Sub callback_WriteResponse() Handles callback.WriteResponse
            bWriteConfirmation = True
            Zustand = eZustand.eOPEN
        End Sub

    End Class

    ''' <summary>
    ''' Connect and the transaction methods set eCONNECTING or eTRANSACTION before waiting; the
    ''' callback handlers move the state to eOPEN, eCLOSE or eTRANSACTIONERROR.
    ''' </summary>
    Private Enum eZustand
        eCLOSE = 0
        eCONNECTING = 1
        eOPEN = 2
        eTRANSACTION = 3
        eTRANSACTIONERROR = 4
        eCLOSING = 5
        eERROR = 6
    End Enum

    ''' <summary>
    ''' An unknown Device sets ErrResult -1 and returns 0. For a known device the Boolean result is
    ''' converted to Integer, so success comes back as -1, the VB value of True, and failure as 0.
    ''' </summary>
    Public Function TCI_WriteReq(ByVal Device As String, ByVal Slot As Integer, ByVal subSlot As Integer, ByVal Index As Integer, ByRef bytes() As Byte, ByRef ErrResult As Integer) As Integer
        If IsNothing(CRs) Then ErrResult = -1 : Exit Function
        If CRs.ContainsKey(Device) Then
            Return CRs(Device).WriteReq(TCIProgObject, Slot, subSlot, Index, bytes, ErrResult)
        Else
            ErrResult = -1 : Exit Function
        End If
    End Function

    ''' <summary>
    ''' An unknown Device, or no dictionary, gives Nothing with ErrResult -1.
    ''' </summary>
    Public Function TCI_ReadReq(ByVal Device As String, ByVal Slot As Integer, ByVal subSlot As Integer, ByVal Index As Integer, ByRef ErrResult As Integer) As Byte()
        If IsNothing(CRs) Then ErrResult = -1 : Return Nothing
        If CRs.ContainsKey(Device) Then
            Return CRs(Device).ReadReq(TCIProgObject, Slot, subSlot, Index, ErrResult)
        Else
            ErrResult = -1 : Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Keyed by the DevRef passed to ConnectRequest; DisconnectRequest removes one entry and
    ''' GoOffline clears them all.
    ''' </summary>
    Private CRs As New Dictionary(Of String, ClsCr)
    ''' <summary>
    ''' Constant identifier passed as the first argument of every request to TCIProgObject.
    ''' </summary>
    Private Const myUUID As String = "5b8e92c9-6585-4e5c-97ba-71babc45c81e"
    ''' <summary>
    ''' Set by GoOnline and copied into each new ClsCr, where it decides which schema module that
    ''' connection uses.
    ''' </summary>
    Private Buscategory As String = ""
    Private TCIProgObject As Fdt100.IFdtCommunication

    ''' <summary>
    ''' The ClsCr is created only on the first call for a DevRef; later calls reuse it and ignore
    ''' the new address and ids, and Connect returns True at once unless that connection is eCLOSE
    ''' or eERROR.
    ''' </summary>
    Public Function ConnectRequest(ByVal DevRef As String, ByRef Addr As String, ByVal dName As String, ByVal dId As String, ByVal vId As String) As Boolean
        If Not CRs.ContainsKey(DevRef) Then
            Dim cr As New ClsCr
            cr.BusAddress = Addr
            cr.devid = DevRef
            cr.buscat = Buscategory
            cr.devicename = dName
            cr.deviceid = dId
            cr.vendorid = vId
            CRs.Add(DevRef, cr)
        End If
        Return CRs(DevRef).Connect(TCIProgObject)
    End Function

    ''' <summary>
    ''' Always returns True; the entry is removed even if the disconnect request fails.
    ''' </summary>
    Public Function DisconnectRequest(ByVal DevRef As String) As Boolean
        If Not IsNothing(CRs) AndAlso CRs.ContainsKey(DevRef) Then
            CRs(DevRef).Disconnect(TCIProgObject)
            CRs.Remove(DevRef)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Creates the COM object once and checks, ignoring case, that its GetSupportedProtocols XML
    ''' has a BusCategory row matching cat; if not, the object is released and False returned. Once
    ''' the object exists it returns True without checking cat, yet still stores cat for later
    ''' connections.
    ''' </summary>
    Public Function GoOnline(ByVal cat As String) As Boolean
        Buscategory = cat
        If IsNothing(TCIProgObject) Then
            Dim ds As New DataSet
            On Error Resume Next
            ' If creation fails, TCIProgObject stays Nothing and False is returned, so the next
            ' call tries again.
            TCIProgObject = CreateObject(Project.TCI_CS_ProgID)
            If Err.Number > 0 Then Return False
            On Error GoTo 0
            Dim stringReader As TextReader
            Dim protocols As String = TCIProgObject.GetSupportedProtocols.ToString
            stringReader = New StringReader(protocols)

            ds.Clear()
            ' DTD processing is off and no resolver is set, so the returned XML cannot pull in
            ' external content.
            ds.ReadXml(XmlReader.Create(stringReader, New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Ignore, .XmlResolver = Nothing}))           ' Now Read ds from the stringReader object
            stringReader.Close()

            If Not IsNothing(TCIProgObject) Then
                Dim result As Boolean = False
                Dim dr As DataRow
                For Each dr In ds.Tables("BusCategory").Rows
                    If UCase(dr("busCategory").ToString) = UCase(cat) Then
                        result = True : Exit For
                    End If
                Next
                If result = True Then
                    Return True
                Else
                    TCIProgObject = Nothing
                    Return False
                End If

            Else
                Return False
            End If
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Sends a disconnect for each connection not already eCLOSE or eCLOSING, without waiting for
    ''' replies, then forgets all connections; TCIProgObject itself stays created.
    ''' </summary>
    Public Function GoOffline() As Boolean
        If Not IsNothing(CRs) Then
            For Each CR As ClsCr In CRs.Values
                If Not IsNothing(CRs) AndAlso (Not CR.Zustand = eZustand.eCLOSE And Not CR.Zustand = eZustand.eCLOSING) Then
                    CR.Disconnect(TCIProgObject)
                End If
            Next
            CRs.Clear()
        End If
        Return True
    End Function

End Class

''' <summary>
''' Receives the asynchronous replies, parses each XML response into a DataSet and turns it into one
''' of the events ClsCr handles; the name of the first table decides which kind of reply it is.
''' </summary>
Public Class clsFDTCallback
    Implements Fdt100.IFdtCommunicationEvents

    Public Event ConnectionOpen(ByVal CR As String)
    Public Event ConnectionDisconnect()
    Public Event ReadResponse(ByVal data() As Byte)
    Public Event ReadError(ByVal Errorcode As String)
    Public Event WriteResponse()
    Public Event WriteError(ByVal Errorcode As String)

    Private Sub printTable(ByVal dset As DataSet)
        For Each table As DataTable In dset.Tables
            For Each row As DataRow In table.Rows
                For Each column As DataColumn In table.Columns
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' An abort is reported like a disconnect, closing the connection.
    ''' </summary>
    Public Sub OnAbort(ByVal communicationReference As String) Implements Fdt100.IFdtCommunicationEvents.OnAbort
        RaiseEvent ConnectionDisconnect()
    End Sub

    Public Sub OnConnectResponse(ByVal invokeId As String, ByVal response As String) Implements Fdt100.IFdtCommunicationEvents.OnConnectResponse
        Dim stringReader As New StringReader(response)
        Dim ds As New DataSet
        ds.ReadXml(XmlReader.Create(stringReader, New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Ignore, .XmlResolver = Nothing}))
        ' A CommunicationError reply to a connect closes the connection, so Connect returns False.
        If ds.Tables(0).TableName = "CommunicationError" Then
            RaiseEvent ConnectionDisconnect()
        ElseIf ds.Tables(0).TableName = "ConnectResponse" Then
            RaiseEvent ConnectionOpen(ds.Tables("ConnectResponse").Rows(0).Item("communicationReference").ToString)
        End If
    End Sub

    Public Sub OnDisconnectResponse(ByVal invokeId As String, ByVal response As String) Implements Fdt100.IFdtCommunicationEvents.OnDisconnectResponse
        RaiseEvent ConnectionDisconnect()
    End Sub

    Public Sub OnTransactionResponse(ByVal invokeId As String, ByVal response As String) Implements Fdt100.IFdtCommunicationEvents.OnTransactionResponse
        Dim stringReader As New StringReader(response)
        Dim ds As New DataSet
        Dim strvon, strbis, strData As String
        Dim bytecount As Integer
        Dim stateData(100) As Byte
        ds.ReadXml(XmlReader.Create(stringReader, New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Ignore, .XmlResolver = Nothing}))
        If ds.Tables(0).TableName = "CommunicationError" Then
            RaiseEvent ConnectionDisconnect()
        ElseIf ds.Tables(0).TableName = "WriteResponse" Then
            ' An error arrives either as a nested ResponseError element (errorCode1) or as the
            ' response's own errorCode; IsXMLError decides whether it counts.
            If response.Contains("<ResponseError") Then
                If IsXMLError(ds.Tables("ResponseError").Rows(0).Item("errorCode1").ToString) Then
                    RaiseEvent WriteError(ds.Tables("ResponseError").Rows(0).Item("errorCode1"))
                Else
                    RaiseEvent WriteResponse()
                End If
            Else
                If IsXMLError(ds.Tables("WriteResponse").Rows(0).Item("errorCode").ToString) Then
                    RaiseEvent WriteError(ds.Tables("WriteResponse").Rows(0).Item("errorCode"))
                Else
                    RaiseEvent WriteResponse()
                End If
            End If
        ElseIf ds.Tables(0).TableName = "ReadResponse" Then
            If response.Contains("<ResponseError") Then
                If IsXMLError(ds.Tables("ResponseError").Rows(0).Item("errorCode1").ToString) Then
                    RaiseEvent ReadError(ds.Tables("ResponseError").Rows(0).Item("errorCode1"))
                Else
                    ' byteArray holds two hex characters per byte: "0A1F" has length 4, so
                    ' stateData is sized 0 to 1 and becomes {&H0A, &H1F}.
                    strvon = ds.Tables("CommunicationData").Rows(0).Item("byteArray").ToString
                    ReDim stateData(strvon.Length / 2 - 1)
                    For bytecount = 0 To strvon.Length / 2 - 1
                        strbis = Left(strvon, 2) : strvon = Mid(strvon, 3)
                        stateData(bytecount) = CInt("&H" + strbis)
                    Next
                    RaiseEvent ReadResponse(stateData)
                End If
            Else
                If IsXMLError(ds.Tables("ReadResponse").Rows(0).Item("errorCode").ToString) Then
                    RaiseEvent ReadError(ds.Tables("ReadResponse").Rows(0).Item("errorCode"))
                Else
                    strData = ds.Tables("CommunicationData").Rows(0).Item("byteArray").ToString
                    ReDim stateData(strData.Length / 2 - 1)
                    For bytecount = 0 To strData.Length / 2 - 1
                        strvon = Left(strData, 2) : strData = Mid(strData, 3)
                        stateData(bytecount) = CInt("&H" + strvon)
                    Next
                    RaiseEvent ReadResponse(stateData)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Empty, "0" and "00" mean no error; any other text, such as "80c200", counts as an error.
    ''' </summary>
    Private Function IsXMLError(ByVal s As String) As Boolean
        If s = "" Or s = "0" Or s = "00" Then
            Return False
        Else
            Return True
        End If
    End Function
End Class
