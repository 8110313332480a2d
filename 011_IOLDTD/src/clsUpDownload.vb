' Copies parameter variables between the device and their VariableInstance values: Upload reads
' each listed variable and Download writes them, both over vD.DCI. Every request is followed by a
' wait that polls the shared SyncFlag. SyncFlag is set to waiting before the request and replaced
' by the callback's result, and 601 polls of 10 ms give about 6 s per request. UpDownActive stops
' a second transfer from starting while one runs, unless UpDownActiveOverride is set, and each
' exit after it is set clears it again. Progress goes through the optional delegate, is driven by
' clsProgress and is reset to 0 at the end.
Imports IOLDT_CI
Imports IOLDT_DC
Imports IOLDT_IODI

Partial Public Class clsUpDownload
    Private DownloadAll As Boolean = False

    Private vD As Device_Interface
    ''' <summary>
    ''' Results of Upload and Download. waiting marks a request still in flight in SyncFlag and is
    ''' never returned as a result.
    ''' </summary>
    Public Enum eErr
        ok = 0 ' Parameter download successful
        noValues = 1
        noConnection = 2
        noChangedValues = 3
        blockParamCommitFailed = 4 'Committing block parameter: write access to data storage index 2 subindex 0 failed 
        blockParamFailed = 8
        ParamDownloadStartFailed = 5
        TimeOut = 6
        modifiesOtherVariables = 7  'returns 0x80 0x23: modifies other parameters
        ParamUploadStartFailed = 8  'returns 0x80 0x21: Application error
        ParamUploadEndFailed = 9    'returns 0x80 0x22: Function temporary unavailable
        blockContainsEmpty = 10     ' Cannot execute download. The download block contains empty values.
        busy = 11                   ' Is returned if another up- or download is already running
        waiting = 255
        retrigger = 256
        ' The names the device window uses. Nothing here returns the two cancel values.
        None = ok : NoVariablesRW = noValues : NothingVariablesRW = blockContainsEmpty
        BlockParameterizationFailed = blockParamFailed : BlockParameterizationDLStartFailed = ParamDownloadStartFailed
        UploadStartFailed = ParamUploadStartFailed : UploadEndFailed = ParamUploadEndFailed
        Canceled = 12 : Canceled_Variable_State = 13

    End Enum

    ''' <summary>
    ''' Shared by every wait: set to waiting before a request, then to the callback's result when
    ''' the answer arrives.
    ''' </summary>
    Private SyncFlag As eErr = eErr.ok
    Private UpDownActive As Boolean = False
    Private UpDownActiveOverride As Boolean = False
    Private vProgress As Device_Interface.dlgProgress
    Private P As New clsProgress
    Public Sub New(ByRef D As Device_Interface, ByRef pProgress As Device_Interface.dlgProgress)
        vD = D
        vProgress = pProgress
    End Sub
    Private Sub Progress(ByVal value As Integer)
        If IsNothing(vProgress) = False Then vProgress(value)
    End Sub
    ''' <summary>
    ''' Turns a counter into a percentage of vMax, rounded to Integer and capped at 100, and
    ''' advances the counter on each read. Example: Init(1, 3) gives 33, 67, 100, then 100 again; a
    ''' Max of 0 is taken as 100.
    ''' </summary>
    Private Class clsProgress
        Private vCounter As Integer = 0
        Private vMax As Integer = 100
        Public Sub Init(ByVal Counter As Integer, ByVal Max As Integer)
            vCounter = Counter
            vMax = Max
            If vMax = 0 Then vMax = 100
        End Sub
        Public Function Value() As Integer
            Dim p As Integer
            If vMax = 0 Then vMax = 100
            p = 100 / vMax * vCounter
            If p > 100 Then p = 100
            vCounter += 1
            Return p
        End Function

    End Class
    Private Function ParComm() As Boolean
        If IsNothing(vD.DCI) = True Then Return False
        If vD.DCI.IOL_GetCommState() = CI.eDeviceConnected.COM Or vD.DCI.IOL_GetCommState() = CI.eDeviceConnected.SIO Then
            Return True
        Else
        End If
        Return False
    End Function
    Private Sub Download1(ByVal Port As UInteger, ByVal Index As Integer, ByVal subindex As Integer, ByRef IOL_ErrorCode As UInt16, ByRef err As CI.eError)
        If (err <> CI.eError.no_error) Or (IOL_ErrorCode <> 0) Then SyncFlag = eErr.ParamDownloadStartFailed Else SyncFlag = eErr.ok
    End Sub
    Private Sub Download3(ByVal Port As UInteger, ByVal Index As Integer, ByVal subindex As Integer, ByRef IOL_ErrorCode As UInt16, ByRef err As CI.eError)
        If (err <> CI.eError.no_error) Or (IOL_ErrorCode <> 0) Then SyncFlag = eErr.blockParamCommitFailed Else SyncFlag = eErr.ok
    End Sub
    ''' <summary>
    ''' Reads every variable GetVariableListForTransfer returns into its instance through Upload1;
    ''' an empty list returns ok without touching the device. For devices not at revision V1_0_1
    ''' that support blockParameter, the reads are bracketed by writes of 1 and 2 to index 2
    ''' subindex 0. The closing write is also sent, without waiting, when a read fails or times out.
    ''' </summary>
    Public Function Upload(ByVal VarListType As Device_Interface.eVarListType, Optional ByRef varlist() As Device_Interface.sVarList = Nothing) As eErr
        Dim i As Integer
        Dim time As Integer
        If UpDownActive = True And UpDownActiveOverride = False Then Return eErr.busy
        UpDownActive = True
        Dim pVarList() As Device_Interface.sVarList = vD.GetVariableListForTransfer(VarListType, varlist)
        If pVarList.Length = 0 Then
            UpDownActive = False
            Return eErr.ok
        End If
        P.Init(1, pVarList.Length)
        SyncFlag = eErr.waiting

        Dim data() As Byte
        If vD.DeviceType.IOLCommNetProfile.IOLRevision <> iIODI.eIOLRevision.V1_0_1 Then
            If vD.DeviceType.ProfileBody.DeviceFunction.Features.blockParameter = True Then
                If IsNothing(vD.DCI) = True Then
                    UpDownActive = False
                    Return eErr.noConnection
                End If
                data = New Byte() {1}
                vD.DCI.IOL_WriteReq(2, 0, data, AddressOf Upload2)
                ' A For loop left without Exit ends with time = -1, so time < 0 below means all
                ' 601 polls passed with no answer.
                For time = 600 To 0 Step -1
                    System.Windows.Forms.Application.DoEvents()
                    Threading.Thread.Sleep(10)
                    Select Case SyncFlag
                        Case eErr.ok
                            Exit For
                        Case eErr.blockParamFailed
                            UpDownActive = False
                            Return SyncFlag
                        Case eErr.waiting
                        Case Else
                            UpDownActive = False
                            Return SyncFlag
                    End Select
                Next
                If time < 0 Then
                    UpDownActive = False
                    Return eErr.TimeOut
                Else
                End If
            End If
        End If

        ' The connection is checked before each read, and a loss returns noConnection without the
        ' closing write.
        For i = 0 To pVarList.Length - 1
            If ParComm() = False Then
                Progress(0)
                UpDownActive = False
                Return eErr.noConnection
            End If
            Progress(P.Value)

            SyncFlag = eErr.waiting
            vD.DCI.IOL_ReadReq(pVarList(i).index, pVarList(i).subindex, AddressOf Upload1)
            For time = 600 To 0 Step -1
                System.Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(10)
                ' Any result other than ok or TimeOut ends the upload after the closing write.
                Select Case SyncFlag
                    Case eErr.ok
                        Exit For
                    Case eErr.TimeOut
                        Exit For
                    Case eErr.waiting
                    Case Else
                        EndBlockUpload()
                        UpDownActive = False
                        Return SyncFlag
                End Select
            Next
            If time < 0 Then
                EndBlockUpload()
                UpDownActive = False
                Return eErr.TimeOut
            Else
            End If
        Next
        ' Upload3 reports a failed closing write as ParamUploadEndFailed. The progress display is
        ' reset on every exit from here on.
        SyncFlag = eErr.waiting
        If vD.DeviceType.IOLCommNetProfile.IOLRevision <> iIODI.eIOLRevision.V1_0_1 Then
            If vD.DeviceType.ProfileBody.DeviceFunction.Features.blockParameter = True Then
                data = New Byte() {2}
                vD.DCI.IOL_WriteReq(2, 0, data, AddressOf Upload3)
                For time = 600 To 0 Step -1
                    System.Windows.Forms.Application.DoEvents()
                    Threading.Thread.Sleep(10)
                    Select Case SyncFlag
                        Case eErr.ok
                            Progress(0)
                            Exit For
                        Case eErr.waiting
                        Case Else
                            If SyncFlag = eErr.ParamUploadEndFailed Then
                                Progress(0)
                                UpDownActive = False
                                Return SyncFlag
                            Else
                                Progress(0)
                                UpDownActive = False
                                Return SyncFlag
                            End If
                    End Select
                Next
                Progress(0)
                If time < 0 Then
                    UpDownActive = False
                    Return eErr.TimeOut
                End If

            End If
        End If
        Progress(0)
        UpDownActive = False
        Return eErr.ok
    End Function
    Private Sub Upload2(ByVal Port As UInteger, ByVal Index As Integer, ByVal subindex As Integer, ByRef IOL_ErrorCode As UInt16, ByRef err As CI.eError)
        If (err <> CI.eError.no_error) Or (IOL_ErrorCode <> 0) Then SyncFlag = eErr.blockParamFailed Else SyncFlag = eErr.ok
    End Sub
    Private Sub Upload3(ByVal Port As UInteger, ByVal Index As Integer, ByVal subindex As Integer, ByRef IOL_ErrorCode As UInt16, ByRef err As CI.eError)
        If (err <> CI.eError.no_error) Or (IOL_ErrorCode <> 0) Then SyncFlag = eErr.ParamUploadEndFailed Else SyncFlag = eErr.ok
    End Sub
    ''' <summary>
    ''' Sends the closing write of a block upload without waiting; EndBlockUploadDone ignores its
    ''' answer, so the caller's own result is returned unchanged.
    ''' </summary>
    Private Sub EndBlockUpload()
        If vD.DeviceType.IOLCommNetProfile.IOLRevision <> iIODI.eIOLRevision.V1_0_1 Then
            If vD.DeviceType.ProfileBody.DeviceFunction.Features.blockParameter = True Then
                vD.DCI.IOL_WriteReq(2, 0, New Byte() {2}, AddressOf EndBlockUploadDone)
            End If
        End If
    End Sub
    Private Sub EndBlockUploadDone(ByVal Port As UInteger, ByVal Index As Integer, ByVal subindex As Integer, ByRef IOL_ErrorCode As UInt16, ByRef err As CI.eError)
    End Sub

    ''' <summary>
    ''' Writes every listed variable to the device. For devices not at revision V1_0_1 that
    ''' support blockParameter, the writes are bracketed by writing 3 (download start) and then 5
    ''' (download store, with data storage) or 4 (download end) to index 2 subindex 0. Each write's
    ''' result goes to the variable's state; a lost connection or a timeout ends the download.
    ''' </summary>
    Public Function Download(ByVal VarListType As Device_Interface.eVarListType) As eErr
        ' These checks run in this order and return before UpDownActive is set: busy, an empty
        ' list (noChangedValues for the changed list, else noValues), then no connection.
        If UpDownActive = True And UpDownActiveOverride = False Then Return eErr.busy
        Dim pVarList() As Device_Interface.sVarList = vD.GetVariableListForTransfer(VarListType)
        If pVarList.Length = 0 Then Return If(VarListType = Device_Interface.eVarListType.changed, eErr.noChangedValues, eErr.noValues)
        If ParComm() = False Then Return eErr.noConnection
        UpDownActive = True
        P.Init(1, pVarList.Length)
        Dim block As Boolean = vD.DeviceType.IOLCommNetProfile.IOLRevision <> iIODI.eIOLRevision.V1_0_1 And vD.DeviceType.ProfileBody.DeviceFunction.Features.blockParameter
        Dim res As eErr = eErr.ok
        If block Then res = WriteAndWait(2, 0, New Byte() {3}, AddressOf Download1)
        For i As Integer = 0 To pVarList.Length - 1
            ' The first result other than ok stops the loop and skips the closing write, so that
            ' result is returned as it is.
            If res <> eErr.ok Then Exit For
            Progress(P.Value)
            Dim IVs As clsVariableInstanceValue = vD.VariableInstance(pVarList(i).index).Value
            ' Subindex 0 sends the whole instance encoded; any other subindex sends only that
            ' item's bytes.
            res = WriteAndWait(pVarList(i).index, pVarList(i).subindex, If(pVarList(i).subindex = 0, IVs.GetInstanceBytes, IVs(pVarList(i).subindex).GetBytes), AddressOf Download2)
        Next
        If block And res = eErr.ok Then res = WriteAndWait(2, 0, New Byte() {If(vD.DeviceType.ProfileBody.DeviceFunction.Features.dataStorage, 5, 4)}, AddressOf Download3)
        Progress(0)
        UpDownActive = False
        Return res
    End Function
    ''' <summary>
    ''' Sends one write and returns the first result its callback puts into SyncFlag, or TimeOut
    ''' after 601 polls of 10 ms, about 6 s. The callback decides the result: Download1 and
    ''' Download3 turn any error into their own failure value, and Download2 turns a transport error
    ''' into noConnection.
    ''' </summary>
    Private Function WriteAndWait(ByVal Index As Integer, ByVal Subindex As Integer, ByVal data() As Byte, ByVal d As CI.IOL_WriteCon) As eErr
        SyncFlag = eErr.waiting
        vD.DCI.IOL_WriteReq(Index, Subindex, data, d)
        For time As Integer = 600 To 0 Step -1
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(10)
            If SyncFlag <> eErr.waiting Then Return SyncFlag
        Next
        Return eErr.TimeOut
    End Function
    ''' <summary>
    ''' The device's answer to one variable write marks the written slots (all of them for the
    ''' whole value); a transport error ends the download.
    ''' </summary>
    Private Sub Download2(ByVal Port As UInteger, ByVal Index As Integer, ByVal subindex As Integer, ByRef IOL_ErrorCode As UInt16, ByRef err As CI.eError)
        ' A device error code reaches the slots through PutState but still gives ok, so the next
        ' variable is written.
        If err <> CI.eError.no_error Then
            SyncFlag = eErr.noConnection
            Exit Sub
        End If
        For Each IV As clsVariableInstanceItemValue In vD.VariableInstance(Index).Value.InstanceItemValues
            If subindex = 0 Or IV.subindex = subindex Then IV.PutState(IOL_ErrorCode)
        Next
        SyncFlag = eErr.ok
    End Sub
    ''' <summary>
    ''' Puts one read answer into the variable: a device or transport error marks it (or the item)
    ''' as a read error. A transport error gives TimeOut, which moves on to the next variable.
    ''' </summary>
    Private Sub Upload1(ByVal Port As UInteger, ByVal Index As Integer, ByVal subindex As Integer, ByRef data() As Byte, ByRef IOL_ErrorCode As UInt16, ByRef err As CI.eError)
        vD.VariableInstance(Index).Value.PutReadResult(subindex, err <> CI.eError.no_error Or IOL_ErrorCode <> 0, IOL_ErrorCode, data)
        SyncFlag = If(err = CI.eError.no_error, eErr.ok, eErr.TimeOut)
    End Sub

End Class
