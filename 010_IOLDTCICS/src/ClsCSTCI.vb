' Keeps one connection object per device reference string and routes parameter reads and writes
' from the main application to the FDT communication object that GoOnline creates from the
' configured ProgID. GoOnline must run first, because it sets TCIProgObject and the bus category.
' ConnectRequest then adds and connects a device entry, TCI_ReadReq and TCI_WriteReq use it, and
' DisconnectRequest or GoOffline remove it. Each entry builds its XML request with the Profibus or
' the Profinet schema module, chosen by the bus category. It then pumps Windows messages until its
' own clsFDTCallback handlers change its state or set a confirmation flag.
Imports System.Data
Imports System.Windows.Forms
Imports Fdt100
Public Class ClsCSTCI
    'Purpose: Startet einen TCI-Process per CreateObjekt und stellt TCI_ReadReq 
    '         bzw. TCI_WriteReq für den Zugriff durch die mainApp zur Verfügung.
    '         Dient als Dispatcher zwischen den geöffneten Kanälen aus mainApp
    '         und TCI_ReadReq/TCI_WriteReq

    ''' <summary>
    ''' Writes an byte array to an connected device
    ''' </summary>
    ''' <param name="Device">Communication reference for the device object</param>
    ''' <param name="Slot">Slot number of SDC</param>
    ''' <param name="Index">Index of addressed PQA parameter</param>
    ''' <param name="bytes">(ref) Reply byte-array from slave-device</param>
    ''' <param name="ErrResult">(ref) TCI-error number (0 = no error)</param>
    ''' <returns>The function returns the contents of the ErrResult parameter</returns>
    ''' <remarks>The function can be used to write IODD-Parameters or SDC-Parameters from range F000-FFFF</remarks>
    Public Function TCI_WriteReq(ByVal Device As String, ByVal Slot As Integer, ByVal subSlot As Integer, _
                       ByVal Index As Integer, ByRef bytes() As Byte, _
                       ByRef ErrResult As Integer) As Integer
        ' Both an unknown device and a missing dictionary give -1, returned and stored in
        ' ErrResult alike.
        If IsNothing(CRs) Then ErrResult = -1 : Return ErrResult
        If CRs.ContainsKey(Device) Then
            ' With the shown callbacks a write yields only 0 (confirmed) or -1: an immediate
            ' rejection, a WriteError or a disconnect during the wait.
            CRs(Device).WriteReq(TCIProgObject, Slot, subSlot, Index, bytes, ErrResult)
        Else
            ErrResult = -1
        End If
        Return ErrResult
    End Function
    ''' <summary>
    ''' Reads from an connected device; ProfISafe constants are preset
    ''' </summary>
    ''' <param name="Device">Communication reference for the device object</param>
    ''' <param name="Slot">Slot number of SDC</param>
    ''' <param name="Index">Index of addressed PQA parameter</param>
    ''' <param name="ErrResult">(ref)TCI-error number (0 = no error)</param>
    ''' <returns>Reply byte-array from slave-device</returns>
    ''' <remarks>The function can be used to read PQA's or SDC-Parameters for the range F000-FFFF.
    ''' </remarks>
    Public Function TCI_ReadReq(ByVal Device As String, ByVal Slot As Integer, ByVal subSlot As Integer, _
                           ByVal Index As Integer, ByRef ErrResult As Integer) As Byte()
        If IsNothing(CRs) Then ErrResult = -1 : Return Nothing
        If CRs.ContainsKey(Device) Then
            ' ErrResult becomes 0 with the received bytes, &HC2 when the device reports error
            ' string "80c200", or -1 otherwise; every error returns Nothing.
            Return CRs(Device).ReadReq(TCIProgObject, Slot, subSlot, Index, ErrResult)
        Else
            ErrResult = -1
            Return Nothing
        End If
    End Function

    Public Function ConnectRequest(ByVal DeviceCommReference As String, ByRef Addr As String, ByVal NameOfStation As String, ByVal DeviceId As String, ByVal VendorId As String) As Boolean
        ' An existing entry is reused unchanged, so repeating the call with a new address or ids
        ' for the same reference has no effect on them.
        If Not CRs.ContainsKey(DeviceCommReference) Then
            Dim cr As New ClsCr
            cr.BusAddress = Addr
            cr.devid = DeviceCommReference
            ' Buscategory comes from GoOnline; if it is still empty, the entry takes the Profinet
            ' branch in every request.
            cr.buscat = Buscategory
            cr.devicename = NameOfStation
            cr.deviceid = DeviceId
            cr.vendorid = VendorId
            CRs.Add(DeviceCommReference, cr)
        End If
        ' Connect returns True at once if the entry is already connecting or open.
        Return CRs(DeviceCommReference).Connect(TCIProgObject)
    End Function

    Public Function DisconnectRequest(ByVal DevRef As String) As Boolean
        If Not IsNothing(CRs) Then
            If CRs.ContainsKey(DevRef) Then
                ' The disconnect result is not checked; the entry is removed in any case and the
                ' function always reports True.
                CRs(DevRef).Disconnect(TCIProgObject)
                CRs.Remove(DevRef)
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Holds the state of one device connection. Its own callback instance is passed with the
    ''' connect request, so the responses for this connection arrive in its handlers and change
    ''' Zustand, the flags and RecData that the waiting methods poll.
    ''' </summary>
    Private Class ClsCr

        ''' <summary>
        ''' Communication reference received in ConnectionOpen; every later read, write and
        ''' disconnect XML carries it.
        ''' </summary>
        Public myCR As String = ""
        Public Zustand As eZustand = eZustand.eCLOSE
        Public BusAddress As String
        Public buscat As String
        Public devid As String
        Public vendorid As String
        Public deviceid As String
        Public devicename As String
        Public WithEvents callback As New clsFDTCallback

        ''' <summary>
        ''' Cleared before each request and set by the matching response or error handler; they end
        ''' the wait loop together with a change of Zustand.
        ''' </summary>
        Private bReadConfirmation As Boolean
        Private bWriteConfirmation As Boolean
        Private RecData() As Byte
        Private ParamResult As Integer

        Public Function Disconnect(ByRef ProgObject As IFdtCommunication) As Boolean
            Try
                Dim ret As Boolean
                ' Only the Profibus category value selects the Profibus disconnect schema. Every
                ' other value uses the Profinet one.
                If buscat = "036D1499-387B-11D4-86E1-00E0987270B9" Then
                    ret = ProgObject.DisconnectRequest(myUUID, modFDTSchemaProfibus.XMLDisconnectRequest(BusAddress, myCR).ToString)
                Else
                    ret = ProgObject.DisconnectRequest(myUUID, modFDTSchemaProfinet.XMLDisconnectRequest(BusAddress, myCR).ToString)
                End If
                ' A successful request only marks the entry closed here; the later disconnect
                ' callback also sets eCLOSE.
                If ret Then
                    Zustand = eZustand.eCLOSE
                Else
                    Zustand = eZustand.eERROR
                End If
            Catch ex As Exception
            End Try
        End Function

        Public Function Connect(ByRef progobject As IFdtCommunication) As Boolean
            'Sonderfall Connecting
            If Zustand <> eZustand.eCLOSE AndAlso Zustand <> eZustand.eERROR Then
                ' Any state other than closed or error counts as connected, so no second connect
                ' request is sent.
                Return True
            End If
            Dim retval As Boolean
            If buscat = "036D1499-387B-11D4-86E1-00E0987270B9" Then
                ' The Profibus connect XML takes only the address and device reference; the
                ' Profinet one also carries device id, vendor id and station name.
                retval = progobject.ConnectRequest(callback, myUUID, buscat,
                                                       modFDTSchemaProfibus.XMLConnectRequest(BusAddress, devid))
            Else
                retval = progobject.ConnectRequest(callback, myUUID, buscat,
                        modFDTSchemaProfinet.XMLConnectRequest(BusAddress, devid, deviceid, vendorid, devicename))
            End If
            If retval Then
                Zustand = eZustand.eCONNECTING
                ' Has no timeout: it ends only when OnConnectResponse or OnAbort raises an event
                ' that moves Zustand away from eCONNECTING. Application.DoEvents lets those
                ' callbacks run on this thread, and DoingEvents tells other code that messages are
                ' being pumped.
                While Zustand = eZustand.eCONNECTING
                    DoingEvents = True
                    Application.DoEvents()
                    DoingEvents = False
                    Threading.Thread.Sleep(50)
                End While
                ' Only eCLOSE counts as failure; eOPEN or any other state reached during the wait
                ' returns True.
                If Zustand = eZustand.eCLOSE Then
                    Return False
                Else
                    Return True
                End If
            Else
                Zustand = eZustand.eERROR
                Return False
            End If
        End Function
        Public Function ReadReq(ByRef progobject As IFdtCommunication, ByVal Slot As Integer, ByVal subSlot As Integer, ByVal Index As Integer, ByRef ErrResult As Integer) As Byte()
            bReadConfirmation = False
            Dim reqStr As String
            If buscat = "036D1499-387B-11D4-86E1-00E0987270B9" Then
                ' The Profibus read XML has no subslot, so subSlot is used only on Profinet.
                reqStr = modFDTSchemaProfibus.XMLReadRequest(myCR, Slot, Index)
            Else
                reqStr = modFDTSchemaProfinet.XMLReadRequest(myCR, Slot, subSlot, Index)
            End If
            ' A rejected request returns -1 at once without waiting for a callback.
            If Not progobject.TransactionRequest(myUUID, reqStr) Then
                Zustand = eZustand.eTRANSACTIONERROR
                ErrResult = -1
                Return Nothing
            End If
            Zustand = eZustand.eTRANSACTION
            ' Polls every 20 ms until a read handler sets the flag or any handler, including a
            ' disconnect, moves the state off eTRANSACTION.
            While Not bReadConfirmation And Zustand = eZustand.eTRANSACTION
                DoingEvents = True
                Application.DoEvents()
                DoingEvents = False
                Threading.Thread.Sleep(20)
            End While
            ' Example: ReadError("80c200") sets ParamResult to &HC2 (194) and eTRANSACTIONERROR,
            ' so ErrResult becomes 194 and Nothing is returned.
            If Zustand = eZustand.eOPEN Then
                ErrResult = 0 'Ok
                ' RecData is Nothing when the response held zero bytes, even though ErrResult is
                ' 0.
                Return RecData
            Else
                If Zustand = eZustand.eTRANSACTIONERROR Then
                    ErrResult = ParamResult
                    Return Nothing
                Else
                    ErrResult = -1
                    Return Nothing
                End If
            End If
        End Function
        Public Function WriteReq(ByRef progobject As IFdtCommunication, ByVal Slot As Integer, ByVal subSlot As Integer, ByVal Index As Integer, ByVal daten() As Byte, ByRef ErrResult As Integer) As Boolean
            bWriteConfirmation = False
            Dim reqStr As String
            If buscat = "036D1499-387B-11D4-86E1-00E0987270B9" Then
                ' As with reads, only the Profinet request carries the subslot.
                reqStr = modFDTSchemaProfibus.XMLWriteRequest(myCR, Slot, Index, daten, daten.Length)
            Else
                reqStr = modFDTSchemaProfinet.XMLWriteRequest(myCR, Slot, subSlot, Index, daten, daten.Length)
            End If
            If Not progobject.TransactionRequest(myUUID, reqStr) Then
                Zustand = eZustand.eTRANSACTIONERROR
                ErrResult = -1
                Return False
            End If
            Zustand = eZustand.eTRANSACTION
            ' The same wait as in ReadReq, but ended by the write flag.
            While Not bWriteConfirmation And Zustand = eZustand.eTRANSACTION
                DoingEvents = True
                Application.DoEvents()
                DoingEvents = False
                Threading.Thread.Sleep(20)
            End While
            If Zustand = eZustand.eOPEN Then
                ErrResult = 0 'Ok
                Return True
            Else
                If Zustand = eZustand.eTRANSACTIONERROR Then
                    ErrResult = ParamResult
                    Return False
                Else
                    ErrResult = -1
                    Return False
                End If
            End If
        End Function
        Private Sub callback_ConnectionDisconnect() Handles callback.ConnectionDisconnect
            ' Also ends a pending read or write wait; the caller then gets -1 because the state is
            ' neither eOPEN nor eTRANSACTIONERROR.
            Zustand = eZustand.eCLOSE
        End Sub

        Private Sub callback_ConnectionOpen(ByVal CR As String) Handles callback.ConnectionOpen
            Zustand = eZustand.eOPEN
            myCR = CR
        End Sub

        Private Sub callback_ReadError(ByVal Errorcode As String) Handles callback.ReadError
            ' Only this exact lower-case string maps to &HC2; every other code becomes -1.
            If Errorcode = "80c200" Then
                ParamResult = &HC2
                bReadConfirmation = True
            Else
                ParamResult = -1
                bReadConfirmation = True
            End If
            Zustand = eZustand.eTRANSACTIONERROR
        End Sub

        Private Sub callback_ReadResponse(ByVal data() As Byte) Handles callback.ReadResponse
            Zustand = eZustand.eOPEN
            ' Copies the bytes into a new array of the same length; an empty reply leaves RecData
            ' as Nothing.
            If data.GetLength(0) > 0 Then
                Dim myLen As Integer = data.GetLength(0)
                ReDim RecData(myLen - 1)
                For ctr = 0 To myLen - 1
                    RecData(ctr) = data(ctr)
                Next
            Else
                RecData = Nothing
            End If
            ParamResult = 0
            bReadConfirmation = True
        End Sub

        Private Sub callback_WriteError(ByVal Errorcode As String) Handles callback.WriteError
            ' The error code string is ignored, so every write error reaches the caller as -1.
            ParamResult = -1
            bWriteConfirmation = True
            Zustand = eZustand.eTRANSACTIONERROR
        End Sub

        Private Sub callback_WriteResponse() Handles callback.WriteResponse
            bWriteConfirmation = True
            Zustand = eZustand.eOPEN
        End Sub
    End Class
    ''' <summary>
    ''' The category is stored even when already online. In that case the function returns True
    ''' without checking the category against the supported protocols.
    ''' </summary>
    Public Function GoOnline(ByVal cat As String) As Boolean
        Buscategory = cat
        If IsNothing(TCIProgObject) Then
            Dim TCIDs As New DataSet
            On Error Resume Next
            ' On Error Resume Next turns a failed CreateObject into a False result instead of an
            ' exception.
            TCIProgObject = CreateObject(TCI_CS_ProgID)
            If Err.Number > 0 Then
                Return False
            End If
            On Error GoTo 0
            ' The supported protocols arrive as XML, which is read into a DataSet with DTD
            ' processing off and no resolver.
            Dim OutString As String = TCIProgObject.GetSupportedProtocols.ToString
            Dim trea As New IO.StringReader(OutString)
            TCIDs.Clear()
            Dim xset As New System.Xml.XmlReaderSettings
            xset.DtdProcessing = System.Xml.DtdProcessing.Prohibit
            xset.XmlResolver = Nothing
            TCIDs.ReadXml(System.Xml.XmlReader.Create(trea, xset))
            trea.Close()
            If Not IsNothing(TCIProgObject) Then
                'Das Protokol kann verwendet werden
                Dim f As Boolean = False
                Dim r As Data.DataRow
                For Each r In TCIDs.Tables("BusCategory").Rows
                    ' The category matches case-insensitively against the busCategory column of
                    ' the BusCategory table.
                    If UCase(r("busCategory").ToString) = UCase(cat) Then
                        f = True
                        Exit For
                    End If
                Next
                If f Then
                    Return True
                End If
                ' Drops the object, so the next GoOnline creates it anew and checks again.
                TCIProgObject = Nothing
                Return False
            Else
                Return False
            End If
        Else
            Return True
        End If
    End Function

    Public Function GoOffline() As Boolean
        If Not IsNothing(CRs) Then
            Dim Cr As ClsCr
            For Each Cr In CRs.Values
                If Not IsNothing(CRs) Then
                    ' Only entries not closed or closing get a disconnect request; all entries are
                    ' removed afterwards, but TCIProgObject stays, so a later GoOnline returns
                    ' True at once.
                    If Not (Cr.Zustand = eZustand.eCLOSE Or Cr.Zustand = eZustand.eCLOSING) Then
                        Cr.Disconnect(TCIProgObject)
                    End If
                End If
            Next
            CRs.Clear()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Passed unchanged as the second argument of every ConnectRequest, DisconnectRequest and
    ''' TransactionRequest call.
    ''' </summary>
    Const myUUID As String = "5b8e92c9-6585-4e5c-97ba-71babc45c81e"
    Private Buscategory As String = ""
    Private TCIProgObject As IFdtCommunication
    ''' <summary>
    ''' Keyed by the exact device communication reference string given to ConnectRequest.
    ''' </summary>
    Private CRs As New Dictionary(Of String, ClsCr)
    ''' <summary>
    ''' eCLOSE is the value of a new entry and the only state after which Connect reports failure.
    ''' </summary>
    Private Enum eZustand
        eCLOSE = 0
        eCONNECTING
        eOPEN 'is also Response-Command
        eTRANSACTION
        eTRANSACTIONERROR
        eCLOSING
        eERROR
    End Enum

End Class
