' Adapts a Device_Interface to the iIODI and iIODI_direct interfaces. It maps the device's enums
' to the interface's enums, resolves item names to index and subindex, and turns the connection's
' callback-based requests into blocking calls. Each blocking call first clears a flag in a private
' field. It then sends the request with a callback that stores the answer and sets the flag, and
' polls that flag with short sleeps until it is set or the poll count runs out. Named reads,
' writes and commands go through GetAddress and then the index-based overloads, which keep the
' variable instances in vDev current and notify through the ParameterChanged delegate after a
' write.
Imports IOLDT_CI
Imports IOLDT_IODI
Imports IOLDT_DC

Partial Public Class clsIODI
    Implements iIODI
    Implements iIODI_direct

    ''' <summary>
    ''' The device whose connection (DCI), variable instances, process data instances and event
    ''' queue the members here work on.
    ''' </summary>
    Private vDev As Device_Interface
    Public Delegate Sub ParameterChanged()
    ''' <summary>
    ''' Invoked after each successful WriteVariable; it may be Nothing, and then no notification is
    ''' made.
    ''' </summary>
    Private vParameterChanged As ParameterChanged

    Public Sub New(ByRef Dev As Device_Interface, ByRef dlgParameterChanged As ParameterChanged)
        vDev = Dev
        vParameterChanged = dlgParameterChanged
    End Sub
    ''' <summary>
    ''' Builds a snapshot from the device's current settings. An enum value with no counterpart
    ''' falls back to NOCOMM, rw, the observer role or block mode, and OnlineParAccess is always na.
    ''' </summary>
    Public Function GetPortState() As IOLDT_IODI.iIODI.clsPortState Implements IOLDT_IODI.iIODI.GetPortState
        Dim res As New IOLDT_IODI.iIODI.clsPortState
        Dim CommState As IOLDT_CI.CI.eDeviceConnected = vDev.DCI.IOL_GetCommState
        Select Case CommState
            Case IOLDT_CI.CI.eDeviceConnected.COM
                res.CommState = IOLDT_IODI.iIODI.eCommState.COM
            Case IOLDT_CI.CI.eDeviceConnected.SIO
                res.CommState = IOLDT_IODI.iIODI.eCommState.SIO
            Case Else
                res.CommState = IOLDT_IODI.iIODI.eCommState.NOCOMM
        End Select
        Select Case vDev.PDAccess
            Case Device_Interface.ePDAccess.na
                res.PDAccess = IOLDT_IODI.iIODI.ePDAccess.na
            Case Device_Interface.ePDAccess.ro
                res.PDAccess = IOLDT_IODI.iIODI.ePDAccess.ro
            Case Device_Interface.ePDAccess.rw
                res.PDAccess = IOLDT_IODI.iIODI.ePDAccess.rw
            Case Else
                res.PDAccess = IOLDT_IODI.iIODI.ePDAccess.rw
        End Select
        res.OnlineParAccess = IOLDT_IODI.iIODI.eOnlineParAccess.na
        Select Case vDev.UserRole
            Case Device_Interface.eUserRole.ObservationRole
                res.UserRole = IOLDT_IODI.iIODI.eUserRole.userObservatorRole
            Case Device_Interface.eUserRole.SpecialistRole
                res.UserRole = IOLDT_IODI.iIODI.eUserRole.userSpecialistRole
            Case Device_Interface.eUserRole.MaintenanceRole
                res.UserRole = IOLDT_IODI.iIODI.eUserRole.userMaintenanceRole
            Case Else
                res.UserRole = IOLDT_IODI.iIODI.eUserRole.userObservatorRole
        End Select
        ' The same device language fills both language fields.
        res.Language = vDev.Language
        res.IODDLanguage = vDev.Language
        Select Case vDev.WriteMode
            Case Device_Interface.eWriteMode.block
                res.WriteMode = IOLDT_IODI.iIODI.eWriteMode.block
            Case Device_Interface.eWriteMode.direct
                res.WriteMode = IOLDT_IODI.iIODI.eWriteMode.direct
            Case Else
                res.WriteMode = IOLDT_IODI.iIODI.eWriteMode.block
        End Select
        ' DeviceType is read here without a check, so a device type must be loaded before this is
        ' called.
        res.IODD = vDev.DeviceType.UsedIODD
        res.DeviceID = vDev.DeviceType.ProfileBody.DeviceIdentity.deviceId
        res.VendorID = vDev.DeviceType.ProfileBody.DeviceIdentity.vendorId
        res.ProductID = vDev.VariantProductId
        res.IOLRevision = vDev.DeviceType.IOLCommNetProfile.IOLRevision
        Return res
    End Function
    ''' <summary>
    ''' Values other than block and direct leave the device's write mode as it was.
    ''' </summary>
    Public Sub SetWriteMode(ByVal WriteMode As IOLDT_IODI.iIODI.eWriteMode) Implements IOLDT_IODI.iIODI.SetWriteMode
        Select Case WriteMode
            Case IOLDT_IODI.iIODI.eWriteMode.block
                vDev.WriteMode = Device_Interface.eWriteMode.block
            Case IOLDT_IODI.iIODI.eWriteMode.direct
                vDev.WriteMode = Device_Interface.eWriteMode.direct
            Case Else
                Exit Sub
        End Select
    End Sub
    ''' <summary>
    ''' The oldest event the master reported for the device's port (the master puts them into the
    ''' device's event queue), its code in hex with the name and description of the device
    ''' type's or the standard events; Nothing when none is waiting.
    ''' </summary>
    Public Function ReadEvent() As IOLDT_IODI.iIODI.clsEvent Implements IOLDT_IODI.iIODI.ReadEvent
        Dim E As CI.clsEvent
        ' The count check and the dequeue share one lock, so code that also locks the queue cannot
        ' take the item between them.
        SyncLock vDev.EventQueue
            If vDev.EventQueue.Count = 0 Then Return Nothing
            E = vDev.EventQueue.Dequeue
        End SyncLock
        Dim R As New iIODI.clsEvent With {.Mode = E.Mode.ToString, .Type = E.Type.ToString, .PDValid = E.PDValid, .Code = "0x" & IOLDT_C.modCommon.HEX4(E.EventCode),
                                          .Name = "", .Description = "", .appeared = E.appeared}
        ' Without a loaded device type the standard events are searched; otherwise only the device
        ' type's own event collection is. The first entry with a matching code gives the name and
        ' description, and with no match both stay empty strings.
        Dim Events() As clsDeviceType.clsEvent = If(IsNothing(vDev.DeviceType), vDev.StdEventCollection, vDev.DeviceType.ProfileBody.DeviceFunction.EventCollection)
        If Not IsNothing(Events) Then
            For Each T As clsDeviceType.clsEvent In Events
                If T.code = E.EventCode Then
                    R.Name = T.Name
                    R.Description = T.Description
                    Exit For
                End If
            Next
        End If
        Return R
    End Function
    ''' <summary>
    ''' Callback for the inputs request: copies the first entry's data and valid flag into the
    ''' fields ReadProcessData reads after WaitProcessData. When the answer is Nothing,
    ''' ReadProcessData_Data stays Nothing and the wait runs to its end.
    ''' </summary>
    Private Sub ReadProcessDataIn(ByRef ProcessData() As CI.clsProcessData, ByRef err As CI.eError)
        If Not IsNothing(ProcessData) Then
            ReadProcessData_Data = ProcessData(0).data
            ReadProcessData_Flag = ProcessData(0).PDvalid
        Else
        End If
    End Sub
    ''' <summary>
    ''' Callback for the outputs request, filling the same fields as ReadProcessDataIn.
    ''' </summary>
    Private Sub ReadProcessDataOut(ByRef ProcessData() As CI.clsProcessData, ByRef err As CI.eError)
        If Not IsNothing(ProcessData) Then
            ReadProcessData_Data = ProcessData(0).data
            ReDim Preserve ReadProcessData_Data(ReadProcessData_Data.Length - 1)
            ReadProcessData_Flag = ProcessData(0).PDvalid
        Else
        End If
    End Sub
    ''' <summary>
    ''' Shared by both process data callbacks. ReadProcessData sets the data to Nothing before each
    ''' request, and Nothing means no answer yet.
    ''' </summary>
    Private ReadProcessData_Data() As Byte
    Private ReadProcessData_Flag As Boolean
    Public Function WriteProcessDataOutput(ByVal Outputs() As Byte, ByVal PDvalid As Boolean) As IOLDT_IODI.iIODI.eIODIError Implements IOLDT_IODI.iIODI.WriteProcessDataOutput
        Dim i As Integer

        ' The flag must be cleared before the request, or a flag left True by an earlier write
        ' would end the wait at once.
        WriteProcessDataOutput_Flag = False
        vDev.DCI.IOL_WriteProcessDataOutputsReq(Outputs, AddressOf WriteProcessDataOutput1)
        ' 21 polls of 20 ms, so about 420 ms pass before TimeOut is returned. An error the
        ' callback reports is returned as internalError.
        For i = 0 To 20
            If WriteProcessDataOutput_Flag = True Then Exit For
            Threading.Thread.Sleep(20)
        Next
        If WriteProcessDataOutput_Flag = True Then Return If(WriteProcessDataOutput_Err = CI.eError.no_error, IOLDT_IODI.iIODI.eIODIError.no_error, IOLDT_IODI.iIODI.eIODIError.internalError)
        Return IOLDT_IODI.iIODI.eIODIError.TimeOut
    End Function
    ''' <summary>
    ''' Written by WriteProcessDataOutput1, error first and flag last.
    ''' </summary>
    Private WriteProcessDataOutput_Flag As Boolean
    Private WriteProcessDataOutput_Err As CI.eError
    Private Sub WriteProcessDataOutput1(ByVal Port As UInteger, ByRef err As CI.eError)
        WriteProcessDataOutput_Err = err
        WriteProcessDataOutput_Flag = True
    End Sub
    ''' <summary>
    ''' A name GetAddress cannot resolve, for whatever reason, returns Variable_Not_Found with
    ''' ItemValue set to an empty value, state no_error and Err 0. Otherwise the index-based
    ''' overload does the read.
    ''' </summary>
    Public Function ReadVariable(ByVal ItemName As String, ByRef ItemValue As iIODI.clsItemValue, ByVal ReadFromDevice As Boolean) As iIODI.eIODIError Implements iIODI.ReadVariable
        Dim e As IOLDT_IODI.iIODI.eIODIError
        Dim index As Integer
        Dim subindex As Integer
        e = GetAddress(ItemName, index, subindex)
        If e <> IOLDT_IODI.iIODI.eIODIError.no_error Then
            ItemValue.Err = 0
            ItemValue.state = IOLDT_IODI.iIODI.e_VariableState.no_error
            ItemValue.value = ""
            Return IOLDT_IODI.iIODI.eIODIError.Variable_Not_Found
        Else
            Return ReadVariable(index, subindex, ItemValue, ReadFromDevice)
        End If
    End Function
    ''' <summary>
    ''' Fields of the index-based ReadVariable: the flag marks an answer, the token names the
    ''' request the answer must belong to, and the error code and data hold that answer.
    ''' </summary>
    Private ReadVariable_Flag As Boolean = False
    Private ReadVariable_Token As Object
    Private ReadVariable_IOLEC As System.UInt16 = 0
    Private ReadVariable_Data() As Byte
    Private sync As Boolean = False
    ''' <summary>
    ''' Stores the answer without its transport error, so only the device's error code reaches
    ''' PutReadResult.
    ''' </summary>
    Private Sub ReadVariable1(ByVal Port As UInteger, ByVal Index As Integer, ByVal subindex As Integer, ByRef data() As Byte, ByRef IOL_ErrorCode As UInt16, ByRef err As CI.eError)
        ReadVariable_Data = data
        ReadVariable_IOLEC = IOL_ErrorCode
        ReadVariable_Flag = True
    End Sub

    ''' <summary>
    ''' Any failure to resolve the name is returned as Var_Modify_access_deniedError rather than as
    ''' the GetAddress error.
    ''' </summary>
    Public Function WriteVariable(ByVal ItemName As String, ByRef ItemValue As String, ByVal direct As Boolean, Optional ByVal DisableAutoUpload As Boolean = False) As iIODI.eIODIError Implements iIODI.WriteVariable
        Dim e As iIODI.eIODIError
        Dim index As Integer
        Dim subindex As Integer
        e = GetAddress(ItemName, index, subindex)
        If e <> iIODI.eIODIError.no_error Then
            Return IOLDT_IODI.iIODI.eIODIError.Var_Modify_access_deniedError
        Else
            Return WriteVariable(index, subindex, ItemValue, direct, DisableAutoUpload)
        End If
    End Function
    ''' <summary>
    ''' Any failure to resolve the name is returned as Recorditem_Not_Found.
    ''' </summary>
    Public Function Command(ByVal ItemName As String, ByRef ItemValue As String, Optional ByVal DisableAutoUpload As Boolean = False) As iIODI.eIODIError Implements iIODI.Command
        Dim e As iIODI.eIODIError
        Dim index As Integer
        Dim subindex As Integer
        e = GetAddress(ItemName, index, subindex)
        If e <> iIODI.eIODIError.no_error Then
            Return IOLDT_IODI.iIODI.eIODIError.Recorditem_Not_Found
        Else
            Return Command(index, subindex, ItemValue, DisableAutoUpload)
        End If
    End Function
    ''' <summary>
    ''' Resolves a name in one of three forms, tested in this order. Var.Item picks a record item by
    ''' its TextId, Var(n) picks array element n as subindex n, and a plain name means the whole
    ''' variable at subindex 0. Because the dot is tested first, A.B(1) is taken as record item
    ''' B(1). Index is set as soon as the variable is found, even when a later check fails. Example:
    ''' for Arr(3), ( is at 4 and ) at 6, so the text is Mid(ItemName, 5, 6 - 4 - 1) = 3 and
    ''' Subindex = 3.
    ''' </summary>
    Private Function GetAddress(ByVal ItemName As String, ByRef Index As Integer, ByRef Subindex As Integer) As iIODI.eIODIError
        Dim i As Integer
        Dim ss As String
        Dim VarName As String
        Dim Var As clsDeviceType.clsVariable
        Dim si As Integer
        Dim RecordItem As clsDeviceType.clsVariable
        Dim RI As clsDeviceType.clsRecordItem
        If InStr(ItemName, ".") > 0 Then
            VarName = Mid(ItemName, 1, InStr(ItemName, ".") - 1)
            ss = Mid(ItemName, InStr(ItemName, ".") + 1)
            Var = vDev.DeviceType.ProfileBody.DeviceFunction.GetVariable(VarName)
            If IsNothing(Var) Then Return IOLDT_IODI.iIODI.eIODIError.Variable_Not_Found
            Index = Var.index
            ' Only a record type has named items; any other type with a dotted name returns
            ' no_record.
            If Var.Datatype.ComplexDataTypeT <> clsDeviceType.eComplexDataType.RecordT Then Return IOLDT_IODI.iIODI.eIODIError.no_record
            For si = 0 To Var.Datatype.RecordItem.Length - 1
                RI = Var.Datatype.RecordItem(si)
                ' The first item whose TextId equals the text after the dot gives the subindex.
                If RI.TextId = ss Then
                    Subindex = RI.subindex
                    Return IOLDT_IODI.iIODI.eIODIError.no_error
                End If
            Next
            Return IOLDT_IODI.iIODI.eIODIError.Recorditem_Not_Found
        ElseIf InStr(ItemName, "(") > 0 Then
            ' A missing ) gives InStr 0, which is below the position of (, so it is a syntax error
            ' as well.
            If InStr(ItemName, ")") < InStr(ItemName, "(") Then Return IOLDT_IODI.iIODI.eIODIError.SyntaxError
            VarName = Mid(ItemName, 1, InStr(ItemName, "(") - 1)
            ss = Mid(ItemName, InStr(ItemName, "(") + 1, InStr(ItemName, ")") - InStr(ItemName, "(") - 1)
            ' The number must be numeric and at least 1, so Arr(0) gives NoNumber_Or_SizeZero. The
            ' upper bound is the length of the type's RecordItem array: with 4 entries Arr(4)
            ' passes and Arr(5) gives Recorditem_Not_Found.
            If Not IsNumeric(ss) Then Return IOLDT_IODI.iIODI.eIODIError.NoNumber_Or_SizeZero
            If Val(ss) <= 0 Then Return IOLDT_IODI.iIODI.eIODIError.NoNumber_Or_SizeZero
            RecordItem = vDev.DeviceType.ProfileBody.DeviceFunction.GetVariable(VarName)
            If IsNothing(RecordItem) Then Return IOLDT_IODI.iIODI.eIODIError.Variable_Not_Found
            Index = RecordItem.index
            If RecordItem.Datatype.ComplexDataTypeT <> clsDeviceType.eComplexDataType.ArrayT Then Return IOLDT_IODI.iIODI.eIODIError.no_array
            If Val(ss) > RecordItem.Datatype.RecordItem.Length Then Return IOLDT_IODI.iIODI.eIODIError.Recorditem_Not_Found
            Subindex = CInt(Val(ss))
            Return IOLDT_IODI.iIODI.eIODIError.no_error
        Else
            VarName = ItemName
            Var = vDev.DeviceType.ProfileBody.DeviceFunction.GetVariable(VarName)
            If IsNothing(Var) Then Return IOLDT_IODI.iIODI.eIODIError.Variable_Not_Found
            Index = Var.index
            Subindex = 0
            Return IOLDT_IODI.iIODI.eIODIError.no_error
        End If
    End Function
    ''' <summary>
    ''' True only when the connection exists and reports COM or SIO; device reads in ReadVariable
    ''' and in the direct read are gated on it.
    ''' </summary>
    Private Function ParComm() As Boolean
        If IsNothing(vDev.DCI) = True Then Return False
        If vDev.DCI.IOL_GetCommState() = CI.eDeviceConnected.COM Or vDev.DCI.IOL_GetCommState() = CI.eDeviceConnected.SIO Then
            Return True
        Else
        End If
        Return False
    End Function
    ''' <summary>
    ''' Reports whether the variable at index and subindex is the condition of any menu's UIRef
    ''' entry or any process data entry, comparing the variable type's id and the subindex; the
    ''' first match returns True. VariableInstance(index) must exist, since its varType is read for
    ''' each comparison.
    ''' </summary>
    Private Function isConditionVar(ByVal index As Integer, ByVal subindex As Integer) As Boolean
        Dim i As Integer
        Dim k As Integer
        Dim j As Integer
        Dim pDataVar As clsDeviceType.clsProcessData
        Dim Menu As clsDeviceType.clsMenu
        If Not IsNothing(vDev.DeviceType.ProfileBody.DeviceFunction.UserInterface.MenuCollection) Then
            For i = 0 To vDev.DeviceType.ProfileBody.DeviceFunction.UserInterface.MenuCollection.Length - 1
                Menu = vDev.DeviceType.ProfileBody.DeviceFunction.UserInterface.MenuCollection(i)
                If Not IsNothing(Menu.UIRef) Then
                    For j = 0 To Menu.UIRef.Length - 1
                        If Menu.UIRef(j).Condition.variableId = vDev.VariableInstance(index).varType.id Then
                            If Menu.UIRef(j).Condition.subindex = subindex Then
                                Return True
                            End If
                        End If
                    Next
                End If

                Menu = Nothing
            Next
        End If

        If Not IsNothing(vDev.DeviceType.ProfileBody.DeviceFunction.ProcessDataCollection) Then
            For k = 0 To vDev.DeviceType.ProfileBody.DeviceFunction.ProcessDataCollection.Length - 1
                pDataVar = vDev.DeviceType.ProfileBody.DeviceFunction.ProcessDataCollection(k)
                If pDataVar.Condition.variableId = vDev.VariableInstance(index).varType.id Then
                    If pDataVar.Condition.subindex = subindex Then
                        Return True
                    End If
                End If
                pDataVar = Nothing
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Blocking raw read for iIODI_direct. It returns 0 with the data on success, and 999 with no
    ''' connection, a device error code or a transport error. It also returns 999 when no answer
    ''' comes within 251 polls of 20 ms, about 5 s plus DoEvents time. A fresh token per call lets
    ''' the lambda drop answers to an earlier, timed-out request, so they cannot set this call's
    ''' flag or data.
    ''' </summary>
    Private Function iIODI_direct_ReadVariable(ByVal Index As Integer, ByVal Subindex As Integer, ByRef Data() As Byte) As System.UInt16 Implements iIODI_direct.ReadVariable
        Dim i As Integer
        If IsNothing(vDev.DCI) = True Then Return 999
        If vDev.DCI.IOL_GetCommState() = CI.eDeviceConnected.COM Or vDev.DCI.IOL_GetCommState() = CI.eDeviceConnected.SIO Then
            If ParComm() = True Then
                ReadVariableDirect_Flag = False
                Dim token As New Object
                ReadVariableDirect_Token = token
                vDev.DCI.IOL_ReadReq(Index, Subindex, Sub(Port As UInteger, Idx As Integer, si As Integer, ByRef d() As Byte, ByRef ec As UInt16, ByRef er As CI.eError)
                                                          If token Is ReadVariableDirect_Token Then ReadVariableDirect1(Port, Idx, si, d, ec, er)
                                                      End Sub)
                For i = 0 To 250
                    If ReadVariableDirect_Flag = True Then
                        Data = ReadVariableDirect_Data
                        If ReadVariableDirect_IOLEC = 0 And ReadVariableDirect_EC = CI.eError.no_error Then
                            Data = ReadVariableDirect_Data
                            Return 0
                        Else
                            Data = Nothing
                            Return 999
                        End If
                    End If
                    ' DoEvents keeps the Windows Forms message loop running during the wait.
                    System.Windows.Forms.Application.DoEvents()
                    Threading.Thread.Sleep(20)
                Next
            Else
                Return 999
            End If
        Else
            Return 999
        End If
        Return 999
    End Function
    ''' <summary>
    ''' Answer fields of the direct read, written by ReadVariableDirect1 with the flag last.
    ''' </summary>
    Private ReadVariableDirect_Flag As Boolean = False
    Private ReadVariableDirect_Token As Object
    Private ReadVariableDirect_Data() As Byte
    Private ReadVariableDirect_IOLEC As System.UInt16
    Private ReadVariableDirect_EC As IOLDT_CI.CI.eError
    Private Sub ReadVariableDirect1(ByVal Port As UInteger, ByVal Index As Integer, ByVal subindex As Integer, ByRef data() As Byte, ByRef IOL_ErrorCode As UInt16, ByRef err As CI.eError)
        ReadVariableDirect_Data = data
        ReadVariableDirect_IOLEC = IOL_ErrorCode
        ReadVariableDirect_EC = err
        ReadVariableDirect_Flag = True
    End Sub

    ''' <summary>
    ''' Answer fields of the direct write: the flag marks the answer, and the code holds the
    ''' device's error code or 999.
    ''' </summary>
    Private WriteVariableDirectSync As Boolean = False
    Private WriteVariableDirectErr As System.UInt16 = 0
    ''' <summary>
    ''' Blocking raw write for iIODI_direct, with the same wait of 251 polls of 20 ms. The result is
    ''' the device's error code from WriteVariableDirect1, 0 for success, or 999 when there is no
    ''' connection, the transport reports an error or no answer arrives. The index-based
    ''' WriteVariable relies on 999 to tell a timeout from a device refusal.
    ''' </summary>
    Public Function WriteVariable(ByVal Index As Integer, ByVal Subindex As Integer, ByVal Data() As Byte) As System.UInt16 Implements iIODI_direct.WriteVariable
        Dim i As Integer
        If IsNothing(vDev.DCI) = True Then Return 999
        If vDev.DCI.IOL_GetCommState() = CI.eDeviceConnected.COM Or vDev.DCI.IOL_GetCommState() = CI.eDeviceConnected.SIO Then
            WriteVariableDirectSync = False
            vDev.DCI.IOL_WriteReq(Index, Subindex, Data, AddressOf WriteVariableDirect1)
            For i = 0 To 250
                If WriteVariableDirectSync = True Then Return WriteVariableDirectErr
                System.Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(20)
            Next
            Return 999
        Else
            Return 999
        End If
    End Function
    ''' <summary>
    ''' A transport error replaces the device's code with 999, which callers report as timeout.
    ''' </summary>
    Private Sub WriteVariableDirect1(ByVal Port As UInteger, ByVal Index As Integer, ByVal subindex As Integer, ByRef IOL_ErrorCode As UInt16, ByRef err As CI.eError)
        WriteVariableDirectErr = IOL_ErrorCode
        If err <> CI.eError.no_error Then
            WriteVariableDirectErr = 999
        End If
        WriteVariableDirectSync = True
    End Sub

    ''' <summary>
    ''' Reads the value the instance holds, after fetching it from the device when ReadFromDevice
    ''' is set. A device error marks the item (or the whole value) as a read error.
    ''' </summary>
    Public Function ReadVariable(ByVal Index As Integer, ByVal Subindex As Integer, ByRef ItemValue As iIODI.clsItemValue, ByVal ReadFromDevice As Boolean) As iIODI.eIODIError Implements iIODI.ReadVariable
        ' The instance and its slot must exist before any device traffic; a missing slot gives
        ' Recorditem_Not_Found.
        If IsNothing(vDev.VariableInstance(Index)) Then Return iIODI.eIODIError.Variable_Not_Found
        Dim IVs As clsVariableInstanceValue = vDev.VariableInstance(Index).Value
        If IsNothing(IVs(Subindex)) Then Return iIODI.eIODIError.Recorditem_Not_Found
        If ReadFromDevice Then
            ' Without a connection, a device read is reported as timeout, the same as no answer.
            If Not ParComm() Then Return iIODI.eIODIError.timeout
            ReadVariable_Flag = False
            Dim token As New Object
            ReadVariable_Token = token
            ' The token check drops answers to an earlier timed-out read, so a late callback
            ' cannot overwrite this read's flag or data.
            vDev.DCI.IOL_ReadReq(Index, Subindex, Sub(Port As UInteger, Idx As Integer, si As Integer, ByRef d() As Byte, ByRef ec As UInt16, ByRef er As CI.eError)
                                                      If token Is ReadVariable_Token Then ReadVariable1(Port, Idx, si, d, ec, er)
                                                  End Sub)
            For i As Integer = 0 To 250
                If ReadVariable_Flag Then Exit For
                System.Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(20)
            Next
            If Not ReadVariable_Flag Then Return iIODI.eIODIError.timeout
            ' The error flag passed here is the device's error code being nonzero, and the
            ' answer's data is stored with it.
            IVs.PutReadResult(Subindex, ReadVariable_IOLEC <> 0, ReadVariable_IOLEC, ReadVariable_Data)
        End If
        ' Without a device read the cached slot is returned as it is; a Nothing value comes back
        ' as an empty string.
        ItemValue.value = If(IVs(Subindex).Value, "")
        ItemValue.state = IVs(Subindex).State
        ItemValue.Err = IVs(Subindex).Err
        Return iIODI.eIODIError.no_error
    End Function

    ''' <summary>
    ''' Puts the value into the instance as changed. Direct writes go to the device at once (a
    ''' record item of a variable without subindex access as the whole variable) and, unless
    ''' DisableAutoUpload is set, read back the device's values when the variable modifies others.
    ''' </summary>
    Public Function WriteVariable(ByVal Index As Integer, ByVal Subindex As Integer, ByRef ItemValue As String, ByVal direct As Boolean, Optional ByVal DisableAutoUpload As Boolean = False) As iIODI.eIODIError Implements iIODI.WriteVariable
        Dim VI As clsVariableInstance = vDev.VariableInstance(Index)
        If IsNothing(VI) Then Return iIODI.eIODIError.Variable_Not_Found
        If IsNothing(VI.Value(Subindex)) Then Return iIODI.eIODIError.Recorditem_Not_Found
        ' The slot is updated and marked changed before the write, so GetInstanceBytes encodes the
        ' new item within the whole value. Example: setting item 2 of a record without subindex
        ' access writes the whole record, with the new item 2, to subindex 0.
        VI.Value(Subindex).Value = ItemValue
        VI.Value(Subindex).State = e_VariableState.changed
        If direct Then
            Dim whole As Boolean = Subindex = 0 Or Not VI.subindexAccessSupported
            Dim e As UShort = WriteVariable(Index, If(whole, 0, Subindex), If(whole, VI.Value.GetInstanceBytes, VI.Value(Subindex).GetBytes))
            ' 999 covers no connection, transport errors and no answer, and is reported as timeout
            ' without touching the slot's state. Any other code goes to PutState, and a nonzero
            ' one is returned as an access denial.
            If e = 999 Then Return iIODI.eIODIError.timeout
            VI.Value(Subindex).PutState(e)
            If e <> 0 Then Return iIODI.eIODIError.Var_Modify_access_deniedError
            If VI.varType.modifiesOtherVariables And Not DisableAutoUpload Then vDev.Upload()
        End If
        ' Reached only on success, so the delegate fires after each successful write, buffered or
        ' direct.
        If Not IsNothing(vParameterChanged) Then vParameterChanged.Invoke()
        Return iIODI.eIODIError.no_error
    End Function

    ''' <summary>
    ''' A command is a button value written to the device at once.
    ''' </summary>
    Public Function Command(ByVal Index As Integer, ByVal Subindex As Integer, ByRef ItemValue As String, Optional ByVal DisableAutoUpload As Boolean = False) As iIODI.eIODIError Implements iIODI.Command
        Return WriteVariable(Index, Subindex, ItemValue, True, DisableAutoUpload)
    End Function

    ''' <summary>
    ''' Reads inputs and outputs from the device (about 420 ms each at most) and decodes them into
    ''' the process data instances; the items are their values, whole value first.
    ''' </summary>
    Public Function ReadProcessData() As iIODI.clsProcessData Implements iIODI.ReadProcessData
        Dim PD As New iIODI.clsProcessData
        ' The data field is cleared before each request because WaitProcessData stops on a
        ' non-Nothing value; left holding the input bytes, it would end the output wait at once.
        ' If no answer comes, that side's bytes stay Nothing and so do its items.
        ReadProcessData_Data = Nothing
        vDev.DCI.IOL_ReadProcessDataInputsReq(AddressOf ReadProcessDataIn)
        WaitProcessData()
        PD.Inputs = ReadProcessData_Data
        PD.PDInputValid = ReadProcessData_Flag
        PD.InputItems = ProcessDataItems(vDev.ProcessDataInputInstance, PD.Inputs)
        ReadProcessData_Data = Nothing
        vDev.DCI.IOL_ReadProcessDataOutputsReq(AddressOf ReadProcessDataOut)
        WaitProcessData()
        PD.Outputs = ReadProcessData_Data
        PD.PDOutputValid = ReadProcessData_Flag
        PD.OutputItems = ProcessDataItems(vDev.ProcessDataOutputInstance, PD.Outputs)
        Return PD
    End Function
    ''' <summary>
    ''' Polls 21 times at 20 ms, about 420 ms at most, without DoEvents.
    ''' </summary>
    Private Sub WaitProcessData()
        For i As Integer = 0 To 20
            If Not IsNothing(ReadProcessData_Data) Then Exit For
            Threading.Thread.Sleep(20)
        Next
    End Sub
    ''' <summary>
    ''' Decodes the bytes into the instance, so the instance keeps the last values read, then
    ''' returns each slot's value in the instance's order. A missing instance or missing data gives
    ''' Nothing.
    ''' </summary>
    Private Function ProcessDataItems(ByVal VI As clsVariableInstance, ByVal data() As Byte) As String()
        If IsNothing(VI) OrElse IsNothing(data) Then Return Nothing
        VI.Value.PutInstanceBytes(data)
        Return VI.Value.InstanceItemValues.Select(Function(IV) IV.Value).ToArray
    End Function

    ''' <summary>
    ''' The items in the order ReadProcessData gives them (whole value first) are put into the
    ''' output instance, encoded and written.
    ''' </summary>
    Public Function WriteProcessDataOutput(ByVal OutputItems() As String, ByVal PDvalid As Boolean) As iIODI.eIODIError Implements iIODI.WriteProcessDataOutput
        ' Extra items are ignored, and missing ones keep the instance's current values: 3 items
        ' for 5 slots set slots 0 to 2 only. The byte overload then gives no_error, internalError
        ' or TimeOut.
        Dim IVs() As clsVariableInstanceItemValue = vDev.ProcessDataOutputInstance.Value.InstanceItemValues
        For i As Integer = 0 To Math.Min(OutputItems.Length, IVs.Length) - 1
            IVs(i).Value = OutputItems(i)
        Next
        Return WriteProcessDataOutput(vDev.ProcessDataOutputInstance.Value.GetInstanceBytes, PDvalid)
    End Function

End Class
