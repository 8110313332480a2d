' Validates one StdVariableRef of a device description against the standard variable it names and
' adds an error or warning, with the location text from xlib.GLC, to r for each rule it breaks.
' CheckStdVariableRef first looks up the standard variable by id in D.IODStdDef and resolves its
' datatype. That datatype then drives every later check: which attributes are allowed, whether
' values fit through CheckValueInDatatypeRange, and how CompLtEq and CompGtEq compare values. The
' ValueRanges and SingleValues of the reference and of its datatype are merged into one list to
' test for overlaps. For record variables, each StdRecordItemRef is checked the same way against
' the item datatype that GetVariableUFromStdVariableRefRecordItem returns.
Partial Public Class clsTC
    Private Sub CheckStdVariableRef(ByRef D As clsTestCases.s_GD, ByVal SVR As clsIODD.s_StdVariableRef, ByRef r As clsTestCases.sResult)
        'standard variable
        Dim v As New clsIODD.s_Variable
        ' Records whether any standard variable carries SVR.id, because v still holds the last
        ' visited entry when the loop ends without a match.
        Dim matched As Boolean = False
        ' After Exit For, v keeps the matched entry, so every later check reads v.Datatype from
        ' this search.
        For Each v In D.IODStdDef.VariableCollection.Variable
            If v.id = SVR.id Then
                matched = True
                ' With an empty datatypeId no lookup is made, and v.Datatype stays as the standard
                ' definition holds it.
                If v.DatatypeRef.datatypeId = "" Then Exit For

                ' The first datatype whose id equals the reference wins; if none matches,
                ' v.Datatype is left unchanged.
                For Each dt As clsIODD.s_Datatype In D.IODStdDef.DatatypeCollection
                    If v.DatatypeRef.datatypeId = dt.id Then
                        v.Datatype = dt
                        Exit For
                    End If
                Next
                Exit For
            End If
        Next
        ' An id with no standard variable ends the check silently, with no error or warning added
        ' to r.
        If Not matched Then Exit Sub

        'check for fixedLengthRestriction
        If SVR.fixedLengthRestriction <> "" Then
            ' The three empty Case branches are the allowed types; any other xsitype, including an
            ' empty one, falls to Case Else and counts as one error.
            Select Case v.Datatype.xsitype
                Case "StringT"
                Case "OctetStringT"
                Case "ArrayT"
                Case Else
                    r.myErrors += 1 : r.myErrorsMsg &= vbNewLine
                    r.myErrorsMsg &= "  "
                    r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & SVR.id & """]", "", "", "")
                    r.myErrorsMsg &= "error : @fixedLengthRestriction only allowed with StringT, OctetStringT and ArrayT"
            End Select
        End If
        'check for defaultvalue
        If SVR.defaultValue <> "" Then
            ' The RecordT test and the union-type test below are independent, so one defaultValue
            ' can add at most one error from each.
            If v.Datatype.xsitype = "RecordT" Then
                r.myErrors += 1 : r.myErrorsMsg &= vbNewLine
                r.myErrorsMsg &= "  "
                r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & SVR.id & """]", "", "", "")
                r.myErrorsMsg &= "error : @defaultValue not allowed with RecordT"
            End If
            If v.Datatype.xsitype = "ProcessDataInUnionT" Or v.Datatype.xsitype = "ProcessDataOutUnionT" Then
                r.myErrors += 1 : r.myErrorsMsg &= vbNewLine
                r.myErrorsMsg &= "  "
                r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & SVR.id & """]", "", "", "")
                r.myErrorsMsg &= "error : @defaultValue not allowed with V_ProcessDataIn and V_ProcessDataOut"
            End If
        End If

        'valueRanges: check proper setting of lowerValue and upperValue
        '   against datatype value range
        If Not IsNothing(SVR.ValueRange) Then
            ' Each ValueRange is tested on its own: lowerValue and upperValue are each checked
            ' against the datatype's limits, then against each other.
            For Each sV As clsIODD.s_ValueRange In SVR.ValueRange
                ' CheckValueInDatatypeRange takes a VariableU, so a fresh one is filled with only
                ' the resolved datatype of the standard variable.
                Dim valV As New clsIODD.s_VariableU
                valV.Datatype = v.Datatype
                If Not CheckValueInDatatypeRange(valV, sV.lowerValue) = True Then
                    'error found
                    r.myErrors += 1 : r.myErrorsMsg &= vbNewLine
                    r.myErrorsMsg &= "  "
                    r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & SVR.id & """]/iodd:ValueRange[@lowerValue=""" & sV.lowerValue & """]", "", "", "")
                    r.myErrorsMsg &= "error : lowerValue out of range"
                End If
                If Not CheckValueInDatatypeRange(valV, sV.upperValue) = True Then
                    'error found
                    r.myErrors += 1 : r.myErrorsMsg &= vbNewLine
                    r.myErrorsMsg &= "  "
                    r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & SVR.id & """]/iodd:ValueRange[@upperValue=""" & sV.upperValue & """]", "", "", "")
                    r.myErrorsMsg &= "error : upperValue out of range"
                End If
                ' Equal bounds count as an error too: lowerValue 5 with upperValue 5 is reported
                ' here, because the test is greater-or-equal rather than greater.
                If CompGtEq(sV.lowerValue, sV.upperValue, valV.Datatype.xsitype) Then
                    'error found
                    r.myErrors += 1 : r.myErrorsMsg &= vbNewLine
                    r.myErrorsMsg &= "  "
                    r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & SVR.id & """]/iodd:ValueRange[@lowerValue=""" & sV.lowerValue & """]", "", "", "")
                    r.myErrorsMsg &= "error : ValueRange lowerValue >= upperValue"
                End If
            Next
        End If

        'valueRanges reference (follows only for standard variables)
        Dim refValueRange() As clsIODD.s_ValueRange = v.Datatype.ValueRange
        ' ReDim to -1 gives a zero-length array, so the Length-based growth below works when the
        ' datatype has no ranges.
        If IsNothing(refValueRange) Then ReDim refValueRange(-1)
        'check if defined and add to "valueRanges"
        If Not IsNothing(SVR.ValueRange) Then
            For Each sV As clsIODD.s_ValueRange In SVR.ValueRange
                ' ReDim Preserve allocates a new array one slot longer; for example, Length 2
                ' becomes upper bound 2 and Length 3, and slot Length-1 = 2 takes the new entry.
                ' Because a new array is made, the datatype's own ValueRange array is not changed.
                ReDim Preserve refValueRange(refValueRange.Length)
                refValueRange(refValueRange.Length - 1) = sV
            Next
        End If

        If Not IsNothing(v.Datatype.SingleValue) Then
            ' Each SingleValue joins the list as a range whose lowerValue and upperValue are the
            ' same, so single values and ranges are tested for overlap by one rule.
            For Each sV As clsIODD.s_SingleValue In v.Datatype.SingleValue
                ReDim Preserve refValueRange(refValueRange.Length)
                refValueRange(refValueRange.Length - 1).lowerValue = sV.value
                refValueRange(refValueRange.Length - 1).upperValue = sV.value
            Next
        End If

        If Not IsNothing(SVR.SingleValue) Then
            For Each sV As clsIODD.s_SingleValue In SVR.SingleValue
                If SVR.id = "V_SystemCommand" Then
                    ' A value that is not a whole number gets no warning here; the range check
                    ' below reports it. Both bounds are inclusive, so 64 and 127 each raise
                    ' the warning.
                    Dim sysCmd As Integer
                    If Integer.TryParse(sV.value, sysCmd) AndAlso sysCmd >= 64 And sysCmd <= 127 Then
                        'warnings
                        r.myWarnings += 1 : r.myWarningsMsg &= vbNewLine
                        r.myWarningsMsg &= "  "
                        r.myWarningsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & SVR.id & """]/iodd:SingleValue[@value=""" & sV.value & """]", "", "", "")
                        r.myWarningsMsg &= "warning : SystemCommand 64 to 127 are reserved for Profiles"
                    End If
                End If

                ' Reference SingleValues are added after the SystemCommand warning check, so a
                ' warned value is still part of the overlap test.
                ReDim Preserve refValueRange(refValueRange.Length)
                refValueRange(refValueRange.Length - 1).lowerValue = sV.value
                refValueRange(refValueRange.Length - 1).upperValue = sV.value
            Next
        End If

        Dim tValueRange As New clsIODD.s_ValueRange
        Dim tValueRange2 As New clsIODD.s_ValueRange
        'check for overlapping valueranges
        Dim found As Boolean = False
        ' Every ordered pair (i, j) with i different from j is visited. A pair is flagged when j's
        ' lower or upper bound lies between i's bounds, inclusive. For example, with [0,10] and
        ' [5,20], 5 lies within [0,10]. A range inside a wider one, such as [10,20] within
        ' [0,100], is caught when i is the wider range. Two equal SingleValues also match each
        ' other.
        For i As Integer = 0 To refValueRange.Length - 1
            tValueRange = refValueRange(i)
            For j As Integer = 0 To refValueRange.Length - 1
                tValueRange2 = refValueRange(j)
                If Not i = j Then
                    If CompLtEq(tValueRange2.lowerValue, tValueRange.upperValue, v.Datatype.xsitype) And CompGtEq(tValueRange2.lowerValue, tValueRange.lowerValue, v.Datatype.xsitype) Then
                        found = True
                    End If
                    If CompLtEq(tValueRange2.upperValue, tValueRange.upperValue, v.Datatype.xsitype) And CompGtEq(tValueRange2.upperValue, tValueRange.lowerValue, v.Datatype.xsitype) Then
                        found = True
                    End If
                End If
                ' Both loops stop at the first overlap, so a single error is reported however many
                ' pairs overlap.
                If found = True Then Exit For
            Next
            If found = True Then Exit For
        Next
        ' The error names only the StdVariableRef, not which ranges or values collide.
        If found = True Then
            'error found
            r.myErrors += 1 : r.myErrorsMsg &= vbNewLine
            r.myErrorsMsg &= "  "
            r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & SVR.id & """]", "", "", "")
            r.myErrorsMsg &= "error : overlapping ValueRanges or SingleValues"
        End If

        'check if singleValue is out of Datatypes Valuerange
        If Not IsNothing(SVR.SingleValue) Then
            ' Only the reference's SingleValues are checked here. The datatype's own SingleValues
            ' entered the overlap list above but are not range-checked again.
            For i As Integer = 0 To SVR.SingleValue.Length - 1
                Dim SingleValue As clsIODD.s_SingleValue = SVR.SingleValue(i)
                Dim valV As New clsIODD.s_VariableU
                valV.Datatype = v.Datatype
                If Not CheckValueInDatatypeRange(valV, SingleValue.value) = True Then
                    'error found
                    r.myErrors += 1 : r.myErrorsMsg &= vbNewLine
                    r.myErrorsMsg &= "  "
                    r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & SVR.id & """]/iodd:SingleValue[@value=""" & SingleValue.value & """]", "", "", "")
                    r.myErrorsMsg &= "error : SingleValue out of range"
                End If

                'Datatype.ValueRange check for single values overlapping datatype valuerange
                Dim DTValueRanges() As clsIODD.s_ValueRange = v.Datatype.ValueRange
                If Not IsNothing(DTValueRanges) Then
                    Dim overlap As Boolean = False
                    ' The loop does not stop at the first hit, but overlap is a flag, so each
                    ' SingleValue adds at most one error here.
                    For Each DTV As clsIODD.s_ValueRange In DTValueRanges
                        If CompLtEq(SingleValue.value, DTV.upperValue, v.Datatype.xsitype) And CompGtEq(SingleValue.value, DTV.lowerValue, v.Datatype.xsitype) Then
                            overlap = True
                        End If
                    Next
                    If overlap = True Then
                        'error found
                        r.myErrors += 1 : r.myErrorsMsg &= vbNewLine
                        r.myErrorsMsg &= "  "
                        r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & SVR.id & """]/iodd:SingleValue[@value=""" & SingleValue.value & """]", "", "", "")
                        r.myErrorsMsg &= "error : SingleValue '" & SingleValue.value & "' overlaps with ValueRange or SingleValue"
                    End If
                End If
            Next
        End If

        'stdrecorditems are only allowed in standarddefinitions
        If Not IsNothing(SVR.StdRecordItemRef) Then
            'stdrecorditemref
            For i As Integer = 0 To SVR.StdRecordItemRef.Length - 1
                Dim StdRIref As clsIODD.s_StdRecordItemRef = SVR.StdRecordItemRef(i)
                'must be reference to a recordt
                If v.Datatype.xsitype <> "RecordT" Then
                    'error found
                    r.myErrors += 1 : r.myErrorsMsg &= vbNewLine
                    r.myErrorsMsg &= "  "
                    r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & SVR.id & """]/iodd:StdRecordItemRef[@subindex=""" & StdRIref.subindex & """]", "", "", "")
                    r.myErrorsMsg &= "error : StdRecordItemRef only allowed with standard variable with xsi:type RecordT"
                    Exit For
                End If
                'must not references refer to same subindex
                For j As Integer = 0 To i - 1
                    If Not i = j Then
                        If SVR.StdRecordItemRef(j).subindex = SVR.StdRecordItemRef(i).subindex Then
                            'error found
                            r.myErrors += 1 : r.myErrorsMsg &= vbNewLine
                            r.myErrorsMsg &= "  "
                            r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & SVR.id & """]/iodd:StdRecordItemRef[@subindex=""" & StdRIref.subindex & """]", "", "", "")
                            r.myErrorsMsg &= "error : StdRecordItemRef not unique"
                        End If
                    End If
                Next

                ' IsNothing is false for an empty string, so an empty defaultValue is still passed
                ' to the range check.
                If Not IsNothing(StdRIref.defaultValue) Then
                    'check for correct range as defaultvalue
                    Dim VariableU As clsIODD.s_VariableU = GetVariableUFromStdVariableRefRecordItem(D, SVR, StdRIref.subindex)
                    If Not CheckValueInDatatypeRange(VariableU, StdRIref.defaultValue) = True Then
                        'error found
                        r.myErrors += 1 : r.myErrorsMsg &= vbNewLine
                        r.myErrorsMsg &= "  "
                        r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & SVR.id & """]/iodd:StdRecordItemRef[@subindex=""" & StdRIref.subindex & """]", "", "", "")
                        r.myErrorsMsg &= "error : StdRecordItemRef/SingleValue out of range"
                    End If
                End If

                'single values
                If Not IsNothing(StdRIref.SingleValue) Then
                    ' Each item SingleValue is range-checked against the item datatype, then
                    ' tested against this item's own ValueRanges, inclusive at both ends.
                    For j As Integer = 0 To StdRIref.SingleValue.Length - 1
                        Dim singleValue As clsIODD.s_SingleValue = StdRIref.SingleValue(j)
                        'check if in range
                        Dim VariableU As clsIODD.s_VariableU = GetVariableUFromStdVariableRefRecordItem(D, SVR, StdRIref.subindex)
                        If Not CheckValueInDatatypeRange(VariableU, singleValue.value) = True Then
                            'error found
                            r.myErrors += 1 : r.myErrorsMsg &= vbNewLine
                            r.myErrorsMsg &= "  "
                            r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & SVR.id & """]/iodd:StdRecordItemRef[@subindex=""" & StdRIref.subindex & """]/iodd:SingleValue[@value=""" & singleValue.value & """]", "", "", "")
                            r.myErrorsMsg &= "error : StdRecordItemRef/SingleValue out of range"
                        End If
                        'check for overlapping with valueRange ranges
                        Dim VariableRanges() As clsIODD.s_ValueRange = StdRIref.ValueRange
                        ' An item without ValueRanges skips the overlap test, and its SingleValues
                        ' are only range-checked.
                        If Not IsNothing(VariableRanges) Then
                            Dim overlap As Boolean = False
                            For Each extRange As clsIODD.s_ValueRange In VariableRanges
                                If CompLtEq(singleValue.value, extRange.upperValue, VariableU.Datatype.xsitype) And CompGtEq(singleValue.value, extRange.lowerValue, VariableU.Datatype.xsitype) Then
                                    overlap = True
                                End If
                            Next
                            If overlap = True Then
                                'error found
                                r.myErrors += 1 : r.myErrorsMsg &= vbNewLine
                                r.myErrorsMsg &= "  "
                                r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & SVR.id & """]/iodd:StdRecordItemRef[@subindex=""" & StdRIref.subindex & """]/iodd:SingleValue[@value=""" & singleValue.value & """]", "", "", "")
                                r.myErrorsMsg &= "error : StdRecordItemRef/SingleValue overlaps with StdRecordItemRef/ValueRange"
                            End If
                        End If
                    Next
                End If
                'valueRanges
                If Not IsNothing(StdRIref.ValueRange) Then
                    ' Each item ValueRange gets the same three checks as the variable-level
                    ' ranges: lower in range, upper in range, then lower below upper.
                    For j As Integer = 0 To StdRIref.ValueRange.Length - 1
                        Dim extValueRange As clsIODD.s_ValueRange = StdRIref.ValueRange(j)
                        'on lowerValue
                        Dim VariableU As clsIODD.s_VariableU = GetVariableUFromStdVariableRefRecordItem(D, SVR, StdRIref.subindex)
                        If Not CheckValueInDatatypeRange(VariableU, extValueRange.lowerValue) = True Then
                            'error found
                            r.myErrors += 1 : r.myErrorsMsg &= vbNewLine
                            r.myErrorsMsg &= "  "
                            r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & SVR.id & """]/iodd:StdRecordItemRef[@subindex=""" & StdRIref.subindex & """]/iodd:ValueRange[@lowerValue=""" & extValueRange.lowerValue & """]", "", "", "")
                            r.myErrorsMsg &= "error : StdRecordItemRef/ValueRange/@lowerValue out of range"
                        End If
                        'on upperValue
                        If Not CheckValueInDatatypeRange(VariableU, extValueRange.upperValue) = True Then
                            'error found
                            r.myErrors += 1 : r.myErrorsMsg &= vbNewLine
                            r.myErrorsMsg &= "  "
                            r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & SVR.id & """]/iodd:StdRecordItemRef[@subindex=""" & StdRIref.subindex & """]/iodd:ValueRange[@upperValue=""" & extValueRange.upperValue & """]", "", "", "")
                            r.myErrorsMsg &= "error : StdRecordItemRef/ValueRange/@upperValue out of range"
                        End If
                        ' Greater-or-equal here too, so equal bounds such as 3 and 3 are reported,
                        ' although the message text mentions only greater-than.
                        If CompGtEq(extValueRange.lowerValue, extValueRange.upperValue, VariableU.Datatype.xsitype) Then
                            'error found
                            r.myErrors += 1 : r.myErrorsMsg &= vbNewLine
                            r.myErrorsMsg &= "  "
                            r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & SVR.id & """]/iodd:StdRecordItemRef[@subindex=""" & StdRIref.subindex & """]/iodd:ValueRange[@lowerValue=""" & extValueRange.lowerValue & """]", "", "", "")
                            r.myErrorsMsg &= "error : StdRecordItemRef/valueRange/@lowerValue > StdRecordItemRef/valueRange/@upperValue"
                        End If
                    Next
                End If

                'check singleValues and valueRange against the datatypeRef
                Dim refRIValueRange() As clsIODD.s_ValueRange = {}
                If Not IsNothing(StdRIref.ValueRange) Then
                    For Each sV As clsIODD.s_ValueRange In StdRIref.ValueRange
                        ReDim Preserve refRIValueRange(refRIValueRange.Length)
                        refRIValueRange(refRIValueRange.Length - 1) = sV
                    Next
                End If

                ' SingleValues are again stored as ranges with equal bounds so the pair test below
                ' covers them.
                If Not IsNothing(StdRIref.SingleValue) Then
                    For Each sV As clsIODD.s_SingleValue In StdRIref.SingleValue
                        ReDim Preserve refRIValueRange(refRIValueRange.Length)
                        refRIValueRange(refRIValueRange.Length - 1).lowerValue = sV.value
                        refRIValueRange(refRIValueRange.Length - 1).upperValue = sV.value
                    Next
                End If

                Dim tRIValueRange As New clsIODD.s_ValueRange
                Dim tRIValueRange2 As New clsIODD.s_ValueRange
                'check for overlapping valueranges
                Dim FF As Boolean = False
                ' The same pairwise inclusive-endpoint test as for the variable, using the item
                ' datatype's xsitype for each comparison.
                For k As Integer = 0 To refRIValueRange.Length - 1
                    tRIValueRange = refRIValueRange(k)
                    For j As Integer = 0 To refRIValueRange.Length - 1
                        tRIValueRange2 = refRIValueRange(j)
                        If Not k = j Then
                            ' Called once for every ordered pair, so the lookup cost grows with
                            ' the square of the number of item values.
                            Dim VariableU As clsIODD.s_VariableU = GetVariableUFromStdVariableRefRecordItem(D, SVR, StdRIref.subindex)
                            If CompLtEq(tRIValueRange2.lowerValue, tRIValueRange.upperValue, VariableU.Datatype.xsitype) And CompGtEq(tRIValueRange2.lowerValue, tRIValueRange.lowerValue, VariableU.Datatype.xsitype) Then
                                FF = True
                            End If
                            If CompLtEq(tRIValueRange2.upperValue, tRIValueRange.upperValue, VariableU.Datatype.xsitype) And CompGtEq(tRIValueRange2.upperValue, tRIValueRange.lowerValue, VariableU.Datatype.xsitype) Then
                                FF = True
                            End If
                        End If
                        If FF = True Then Exit For
                    Next
                    ' One overlap stops the search, so each StdRecordItemRef adds at most one
                    ' overlap error.
                    If FF = True Then Exit For
                Next
                If FF = True Then
                    'error found
                    r.myErrors += 1 : r.myErrorsMsg &= vbNewLine
                    r.myErrorsMsg &= "  "
                    ' The error points at the StdRecordItemRef by subindex and does not name the
                    ' colliding values.
                    r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & SVR.id & """]/iodd:StdRecordItemRef[@subindex=""" & StdRIref.subindex & """]", "", "", "")
                    r.myErrorsMsg &= "error : overlapping ValueRanges or SingleValues"
                End If
            Next
        End If

    End Sub
End Class
