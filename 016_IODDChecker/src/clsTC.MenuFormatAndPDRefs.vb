' Checks how process-data references in an IODD user interface may be formatted. It reports
' duplicate processDataId values and checks each reference's gradient, offset, unitCode and
' displayFormat against the datatype of the process data variable it points to. PDRefCollection
' runs the whole test. It scans for duplicates first, then builds a UI reference object for each
' entry, looks up the variable with GetVariableUFromPD, and passes both to MenuFormat1.
' MenuFormat1 appends counted, located error lines to the shared sResult, and RefType picks the
' XPath it uses, so the same checks also serve menu VariableRef and RecordItemRef entries.
Partial Public Class clsTC

#Region "PQA Collection"


    ''' <summary>
    ''' Runs five independent checks on one reference and appends an error to r for each that fails,
    ''' so one reference can add several errors. For example, a StringT reference with gradient "0"
    ''' and displayFormat "Hex" gets four: scaling on StringT, gradient zero, gradient with Hex, and
    ''' Hex with StringT. VRef is typed Object, so its members are bound late at run time and must
    ''' exist on whatever object is passed.
    ''' </summary>
    Private Sub MenuFormat1(ByRef r As clsTestCases.sResult, ByRef VRef As Object, ByRef VarU As clsIODD.s_VariableU, ByRef D As clsTestCases.s_GD, ByVal RefType As e_RefType)
        Dim myerrMsg As String
        ' The flag starts True and is cleared when a datatype that forbids scaling is found, so
        ' "Not myerr" below means an error.
        Dim myerr As Boolean = True
        ' The datatype check only runs when at least one of gradient, offset or unitCode is set.
        If (VRef.gradient <> "") Or (VRef.offset <> "") Or (VRef.unitCode <> "") Then
            'can commbined with all except BooleanT, StringT, StringT, RecordT, ArrayT(BooleanT, StringT, OctetStringT, TimeT) 
            myerrMsg = ""

            ' Only the listed datatypes produce an error; IntegerT, UIntegerT, Float32T, TimeSpanT
            ' and any type not named here pass silently.
            Select Case VarU.Datatype.xsitype
                Case "BooleanT"
                    myerr = False
                    myerrMsg = "error : @gradient, @offset, @unitCode not allowed with BooleanT"
                Case "StringT"
                    myerr = False
                    myerrMsg = "error : @gradient, @offset, @unitCode not allowed with StringT"
                Case "RecordT"
                    myerr = False
                    myerrMsg = "error : @gradient, @offset, @unitCode not allowed with RecordT"
                Case "ArrayT"
                    ' For arrays the element datatype decides; an element type not listed here
                    ' also passes.
                    Select Case VarU.Datatype.SimpleDatatype.xsitype
                        Case "BooleanT"
                            myerr = False
                            myerrMsg = "error : @gradient, @offset, @unitCode not allowed with ArrayT and SimpleDatatype = BooleanT"
                        Case "StringT"
                            myerr = False
                            myerrMsg = "error : @gradient, @offset, @unitCode not allowed with ArrayT and SimpleDatatype = StringT"
                        Case "OctetStringT"
                            myerr = False
                            myerrMsg = "error : @gradient, @offset, @unitCode not allowed with ArrayT and SimpleDatatype = OctetStringT"
                        Case "TimeT"
                            myerr = False
                            myerrMsg = "error : @gradient, @offset, @unitCode not allowed with ArrayT and SimpleDatatype = TimeT"
                        Case "IntegerT", "UIntegerT", "Float32T", "TimeSpanT"
                            'ok
                    End Select
                Case "OctetStringT"
                    myerr = False
                    myerrMsg = "error : @gradient, @offset, @unitCode not allowed with OctetStringT"
                Case "TimeT"
                    myerr = False
                    myerrMsg = "error : @gradient, @offset, @unitCode not allowed with TimeT"
            End Select

            If Not myerr Then
                ' Each error becomes its own line: CRLF, two spaces of indent, the location text,
                ' then the message.
                With r
                    .myErrors += 1
                    .myErrorsMsg &= Chr(13) & Chr(10)
                    .myErrorsMsg &= "  "
                    ' RefType picks which XPath and key attribute are passed to xlib.GLC to locate
                    ' the element in the message; a RefType not listed adds no location text.
                    Select Case RefType
                        Case e_RefType.VariableRef
                            .myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu/iodd:VariableRef", "variableId", VRef.variableId, "")
                        Case e_RefType.RecordItemRef
                            ' A RecordItemRef is located by its variableId inside the XPath and by
                            ' its subindex as the key, because one variable can have several
                            ' record item refs.
                            .myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu/iodd:RecordItemRef[@variableId=" & Chr(34) & VRef.variableId & Chr(34) & "]", "subindex", VRef.subindex, "")
                        Case e_RefType.ProcessDataRef
                            .myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:ProcessDataRefCollection/iodd:ProcessDataRef", "processDataId", VRef.variableId, "")
                    End Select
                    .myErrorsMsg &= myerrMsg
                End With
            End If
        End If

        ' Val returns 0 for "0", "0.0" and also for text that does not start with a number, so all
        ' of these are reported; "0.5" gives 0.5 and passes.
        If VRef.gradient <> "" And Val(VRef.gradient) = 0 Then
            With r
                .myErrors += 1
                .myErrorsMsg &= Chr(13) & Chr(10)
                .myErrorsMsg &= "  "
                Select Case RefType
                    Case e_RefType.VariableRef
                        .myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu/iodd:VariableRef", "variableId", VRef.variableId, "")
                    Case e_RefType.RecordItemRef
                        .myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu/iodd:RecordItemRef[@variableId=" & Chr(34) & VRef.variableId & Chr(34) & "]", "subindex", VRef.subindex, "")
                    Case e_RefType.ProcessDataRef
                        .myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:ProcessDataRefCollection/iodd:ProcessDataRef", "processDataId", VRef.variableId, "")
                End Select
                .myErrorsMsg &= "error : @gradient='0' is not allowed"
            End With
        End If


        ' Only gradient and offset conflict with Bin and Hex; unitCode alone does not trigger this
        ' error.
        If (VRef.displayFormat = "Bin" Or VRef.displayFormat = "Hex") AndAlso (VRef.gradient <> "" Or VRef.offset <> "") Then
            ' Bin, Hex, StringT are mutual exclusive
            With r
                .myErrors += 1
                .myErrorsMsg &= Chr(13) & Chr(10)
                .myErrorsMsg &= "  "

                Select Case RefType
                    Case e_RefType.VariableRef
                        .myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu/iodd:VariableRef", "variableId", VRef.variableId, "")
                    Case e_RefType.RecordItemRef
                        .myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu/iodd:RecordItemRef[@variableId=" & Chr(34) & VRef.variableId & Chr(34) & "]", "subindex", VRef.subindex, "")
                    Case e_RefType.ProcessDataRef
                        .myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:ProcessDataRefCollection/iodd:ProcessDataRef", "processDataId", VRef.variableId, "")
                End Select
                .myErrorsMsg &= "error : @gradient and @offset is not allowed with @displayFormat Bin or Hex"
            End With
        End If


        'document  chapter 10.8.3 identification and parametrization device access
        '   StringT is mutual exclusive of Hex, Bin and Decimal(replaced by Dec)
        'correct data file replaced to @displayFormat Dec, 
        'Rule 5 : StringT is mutual exclusive with Bin, Hex, Dec
        'correct processdata truncated to @displayForamt Dec,
        If VarU.Datatype.xsitype = "StringT" Then
            ' Any displayFormat starting with "Dec", such as "Dec.2", is rewritten to plain "Dec"
            ' on VRef. The Select below then treats it like Dec and reports it for StringT.
            If Mid(VRef.displayFormat, 1, 3) = "Dec" Then
                VRef.displayFormat = "Dec"
                'correct file
            End If
            Select Case VRef.displayFormat
                Case "Bin", "Hex", "Dec"
                    With r
                        .myErrors += 1
                        .myErrorsMsg &= Chr(13) & Chr(10)
                        .myErrorsMsg &= "  "
                        Select Case RefType
                            Case e_RefType.VariableRef
                                .myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu/iodd:VariableRef", "variableId", VRef.variableId, "")
                            Case e_RefType.RecordItemRef
                                .myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu/iodd:RecordItemRef[@variableId=" & Chr(34) & VRef.variableId & Chr(34) & "]", "subindex", VRef.subindex, "")
                            Case e_RefType.ProcessDataRef
                                .myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:ProcessDataRefCollection/iodd:ProcessDataRef", "processDataId", VRef.variableId, "")
                        End Select
                        .myErrorsMsg &= "error : @displayFormat Bin,Hex,Dec not allowed with StringT"
                    End With
            End Select
        End If

        ' The cycle-time formats are bound to one variable and subindex, and the two conditions
        ' are joined with Or, so a mismatch in either fails. For example, V_DirectParameters_1
        ' with subindex 3 and displayFormat MasterCycleTime is reported.
        Select Case VRef.displayFormat
            Case "MasterCycleTime"
                If VarU.id <> "V_DirectParameters_1" Or VarU.subindex <> 2 Then
                    With r
                        .myErrors += 1
                        .myErrorsMsg &= Chr(13) & Chr(10)
                        .myErrorsMsg &= "  "
                        ' Unlike the Select blocks above, the Else branch here locates every
                        ' RefType other than VariableRef and ProcessDataRef as a RecordItemRef.
                        If RefType = e_RefType.VariableRef Then
                            .myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu/iodd:VariableRef", "variableId", VRef.variableId, "")
                        ElseIf RefType = e_RefType.ProcessDataRef Then
                            .myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:ProcessDataRefCollection/iodd:ProcessDataRef", "processDataId", VRef.variableId, "")
                        Else
                            .myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu/iodd:RecordItemRef[@variableId=" & Chr(34) & VRef.variableId & Chr(34) & "]", "subindex", VRef.subindex, "")
                        End If
                        .myErrorsMsg &= "error : @displayFormat MasterCycleTime only allowed with V_DirectParameters_1 subindex=2"
                    End With
                End If
            Case "MinCycleTime"
                If VarU.id <> "V_DirectParameters_1" Or VarU.subindex <> 3 Then
                    With r
                        .myErrors += 1
                        .myErrorsMsg &= Chr(13) & Chr(10)
                        .myErrorsMsg &= "  "
                        If RefType = e_RefType.VariableRef Then
                            .myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu/iodd:VariableRef", "variableId", VRef.variableId, "")
                        ElseIf RefType = e_RefType.ProcessDataRef Then
                            .myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:ProcessDataRefCollection/iodd:ProcessDataRef", "processDataId", VRef.variableId, "")
                        Else
                            .myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu/iodd:RecordItemRef[@variableId=" & Chr(34) & VRef.variableId & Chr(34) & "]", "subindex", VRef.subindex, "")
                        End If
                        .myErrorsMsg &= "error : @displayFormat MinCycleTime only allowed with V_DirectParameters_1 subindex=3"
                    End With
                End If
        End Select
    End Sub

    'find all duplicates processdataID in ProcessDataRefCollection
    Public Function PDRefCollection(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult
        Dim r As New clsTestCases.sResult
        Dim mytc As String = "test case : ""Process data screen format"" : "
        Dim found As Boolean = False
        Dim str As String = ""
        ' When the collection is Nothing, both passes are skipped and the result reports "ok".
        If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection) Then
            ' Every ordered pair is compared. Each duplicated id is reported once, at its first
            ' occurrence. For example, ids A, B, A, B give two errors, for "A" and "B".
            For i As Integer = 0 To D.IOD.ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection.Length - 1
                ' found is reset for each i, so it only reflects the matches for the current
                ' entry.
                found = False
                For k As Integer = 0 To D.IOD.ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection.Length - 1
                    If i <> k Then
                        If D.IOD.ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(i).processDataId = D.IOD.ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(k).processDataId Then
                            str = D.IOD.ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection(i).processDataId
                            found = True
                            ' An equal entry at a lower index means this id was already reported,
                            ' so this i is dropped. For example, with ids A, A, A, only i=0 keeps
                            ' found set; i=1 and i=2 each meet k=0 first and exit.
                            If k < i Then
                                found = False
                                Exit For
                            End If
                        End If
                    End If
                Next
                If found Then
                    With r
                        .myErrors += 1
                        .myErrorsMsg &= Chr(13) & Chr(10)
                        .myErrorsMsg &= "  "
                        ' The location uses the duplicated id value itself, so all entries sharing
                        ' that id have the same key.
                        .myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:ProcessDataRefCollection/iodd:ProcessDataRef", "processDataId", str, "")
                        .myErrorsMsg &= "error : @processdDataId has to be unique in ProcessDataRefCollection"
                    End With
                End If
            Next

            ' Second pass: each reference is checked against the variable behind its process data.
            Dim u As clsIODD.s_ProcessDataRef
            Dim v As clsIODD.s_VariableU
            For Each u In D.IOD.ProfileBody.DeviceFunction.UserInterface.ProcessDataRefCollection
                ' The reference's ProcessDataInfo attributes are copied into a UI reference
                ' object, so MenuFormat1 can read them under the same member names it uses for
                ' menu references.
                Dim x As New clsIODD.s_UIRef
                x.gradient = u.ProcessDataInfo.gradient
                x.offset = u.ProcessDataInfo.offset
                x.unitCode = u.ProcessDataInfo.unitCode
                x.displayFormat = u.ProcessDataInfo.displayFormat
                ' processDataId goes into variableId because MenuFormat1 reads variableId to build
                ' the ProcessDataRef location.
                x.variableId = u.processDataId

                ' The input and output sides of every process data entry are tested separately. A
                ' reference matching both is checked twice and can report its errors twice, and a
                ' reference matching neither is not checked.
                For j As Integer = 0 To D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection.Length - 1
                    Dim pd As clsIODD.s_ProcessData = D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection(j)
                    If pd.ProcessDataIn.id = u.processDataId Then
                        v = GetVariableUFromPD(D.IOD, pd.ProcessDataIn)  'Find processDataId in PD Collection=in and out
                        MenuFormat1(r, x, v, D, e_RefType.ProcessDataRef)
                    End If
                    If pd.ProcessDataOut.id = u.processDataId Then
                        v = GetVariableUFromPD(D.IOD, pd.ProcessDataOut)
                        MenuFormat1(r, x, v, D, e_RefType.ProcessDataRef)
                    End If
                Next

            Next
        End If

        ' Adds the test-case label to whichever message matters. With no errors and no warnings
        ' the error text becomes just the label plus "ok"; otherwise the label is prefixed to the
        ' warning or error lines already collected.
        If r.myErrors = 0 And r.myWarnings = 0 Then
            r.myErrorsMsg = mytc & "ok"
        ElseIf r.myErrors = 0 Then
            r.myWarningsMsg = mytc & "warnings occured" & r.myWarningsMsg
        Else
            r.myErrorsMsg = mytc & "errors occured" & r.myErrorsMsg
        End If
        Return r
    End Function

#End Region

End Class
