' Checks one RecordT datatype definition from a parsed IODD against a set of rules and records
' each finding in the shared result r. Each finding raises an error or warning count and appends a
' message that starts with a location found by xlib.GLC. The checks run in this order: total
' length and subindex order; a per-item layout of offset and length, sorted by bitOffset, used to
' find overlaps and a declared length that is too short; then each RecordItem for EventT use,
' integer octet alignment, ValueRange and SingleValue rules. Items that point to another datatype
' get their length from the device's DatatypeCollection through GetSimpleDataTypeBitlength.
Partial Public Class clsTC
    ''' <summary>
    ''' Returns at once for any type other than RecordT. D supplies the XML text used for locating
    ''' messages and the datatype collection, and GLC_Pfad is the path of this datatype. r is ByRef,
    ''' so counts and messages added here reach the caller and build on what is already there.
    ''' </summary>
    Private Sub CheckRecordT(ByRef D As clsTestCases.s_GD, ByVal DT As clsIODD.s_Datatype, ByVal GLC_Pfad As String, ByVal ID As String, ByRef r As clsTestCases.sResult)
        ' TC_42: RecordT Subindex increasing in ascending order
        ' TC_48: The RecordT bitoffset MUST be unique and gapless
        ' TC_49: The RecordT bitLength MUST be unique and gapless
        ' TC_148: EventT may only be used as a subindex 0 value for SimpleDatatype with @xsi:type="V_DetailedDeviceStatus" in RecordItem
        ' TC_311: For V_boolean all valid SingleValues must be in the range of the bitLength
        ' TC_549: UIntegerT and IntegerT with a length of >= 58 bit shall always be aligned on one side of an octet boundary
        ' TC_550: It is highly recommended for UIntegerT and IntegerT with a length of >= 8 bit to align always on one side of an octet boundary
        ' TC_551: It is highly recommended for UIntegerT and IntegerT with a length of < 8 bit not to cross octet boundaries
        If DT.xsitype <> "RecordT" Then Exit Sub
        ' The extra "bitLength" argument to GLC points the location at that attribute rather than
        ' at the element.
        If DT.bitLength > 1856 Then
            r.myErrors += 1 : r.myErrorsMsg &= vbCrLf
            r.myErrorsMsg &= "  " & xlib.GLC(D.XMLstr, GLC_Pfad, , , "bitLength")
            r.myErrorsMsg &= "error : RecordT @bitLength shall not exceed 1856 Bit"
        End If
        ' n holds the previous subindex and starts at 0. Only a strictly smaller value is
        ' reported, so repeated subindexes pass. For example, 1, 3, 2 flags the item with subindex
        ' 2 because 2 < 3.
        Dim n As Integer = 0
        For Each i As clsIODD.s_RecordItem In DT.RecordItem
            If i.subindex < n Then
                r.myErrors += 1 : r.myErrorsMsg &= vbCrLf
                r.myErrorsMsg &= "  " & xlib.GLC(D.XMLstr, GLC_Pfad & "/iodd:RecordItem[@subindex=""" & i.subindex & """]")
                r.myErrorsMsg &= "error : Subindex shall have increasing order"
            End If
            n = i.subindex
        Next


        ' f holds one layout entry per RecordItem, in document order, with the length resolved
        ' either from the inline SimpleDatatype or from the referenced datatype.
        Dim f(DT.RecordItem.Length - 1) As sRecordLayout
        For i = 0 To DT.RecordItem.Length - 1
            f(i).bitOffset = DT.RecordItem(i).bitOffset
            ' An empty datatypeId means the item defines its type inline.
            If DT.RecordItem(i).DatatypeRef.datatypeId = "" Then
                f(i).bitLength = GetSimpleDataTypeBitlength(DT.RecordItem(i).SimpleDatatype.xsitype,
                                                            DT.RecordItem(i).SimpleDatatype.bitLength,
                                                            DT.RecordItem(i).SimpleDatatype.fixedLength)
            Else
                ' The length stays 0 when no collection entry has a matching id. If several
                ' entries match, the last one wins.
                f(i).bitLength = 0
                For k = 0 To D.IOD.ProfileBody.DeviceFunction.DatatypeCollection.Length - 1
                    With D.IOD
                        If .ProfileBody.DeviceFunction.DatatypeCollection(k).id = DT.RecordItem(i).DatatypeRef.datatypeId Then
                            f(i).bitLength = GetSimpleDataTypeBitlength(.ProfileBody.DeviceFunction.DatatypeCollection(k).xsitype,
                                                                        .ProfileBody.DeviceFunction.DatatypeCollection(k).bitLength,
                                                                        .ProfileBody.DeviceFunction.DatatypeCollection(k).fixedLength)
                        End If
                    End With
                Next
            End If
            f(i).subindex = DT.RecordItem(i).subindex
        Next i
        ' fi is a copy of the offsets used as sort keys. Array.Sort(keys, items) reorders f in
        ' step, so after the sort f runs in ascending bitOffset order whatever the subindex order
        ' was.
        Dim fi(f.Length - 1) As Integer
        For i = 0 To f.Length - 1
            fi(i) = f(i).bitOffset
        Next i
        Array.Sort(fi, f)
        ' Only neighbours in offset order are compared. Equal offsets are reported, and so is an
        ' item whose end passes the next start. For example, offset 0 length 8 followed by offset
        ' 4 gives 0+8 > 4. Equal offsets with a nonzero length trigger both messages.
        For i = 0 To f.Length - 2
            If f(i).bitOffset = f(i + 1).bitOffset Then
                r.myErrors += 1 : r.myErrorsMsg &= vbCrLf
                r.myErrorsMsg &= "  " & xlib.GLC(D.XMLstr, GLC_Pfad & "/iodd:RecordItem[@subindex=""" & f(i).subindex & """]")
                r.myErrorsMsg &= "error : bitOffset of RecordItem overlaps other RecordItem"
            End If
            If f(i).bitOffset + f(i).bitLength > f(i + 1).bitOffset Then
                r.myErrors += 1 : r.myErrorsMsg &= vbCrLf
                r.myErrorsMsg &= "  " & xlib.GLC(D.XMLstr, GLC_Pfad & "/iodd:RecordItem[@subindex=""" & f(i).subindex & """]")
                r.myErrorsMsg &= "error : bitOffset of RecordItem overlaps other RecordItem"
            End If
        Next
        ' After the sort the last entry has the highest offset, and its end must fit in the
        ' declared length. For example, a last item at offset 16 with length 8 needs a bitLength
        ' of at least 24.
        If DT.bitLength < f(f.Length - 1).bitOffset + f(f.Length - 1).bitLength Then
            r.myErrors += 1 : r.myErrorsMsg &= vbCrLf
            r.myErrorsMsg &= "  " & xlib.GLC(D.XMLstr, GLC_Pfad)
            r.myErrorsMsg &= "error : bitLength is less than calculated bitLength"
        End If

        ' ii is the shared counter of the For ii loops below, and r1 holds the ValueRange
        ' currently tested for overlap.
        Dim ii As Integer
        Dim r1 As clsIODD.s_ValueRange
        For Each i As clsIODD.s_RecordItem In DT.RecordItem
            ' TC_148: EventT may only be used as a subindex 0 value for SimpleDatatype with @xsi:type="V_DetailedDeviceStatus" in RecordItem
            If i.SimpleDatatype.xsitype = "EventT" Then
                r.myErrors += 1 : r.myErrorsMsg &= vbCrLf
                r.myErrorsMsg &= "  " & xlib.GLC(D.XMLstr, GLC_Pfad & "/iodd:RecordItem[@subindex=""" & i.subindex & """]")
                r.myErrorsMsg &= "error : EventT only allowed with V_DetailedDeviceStatus"
            End If

            ' TC_549: UIntegerT and IntegerT with a length of >= 58 bit shall always be aligned on one side of an octet boundary
            ' TC_550: It is highly recommended for UIntegerT and IntegerT with a length of >= 8 bit to align always on one side of an octet boundary
            ' TC_551: It is highly recommended for UIntegerT and IntegerT with a length of < 8 bit not to cross octet boundaries
            If i.SimpleDatatype.xsitype = "IntegerT" Or i.SimpleDatatype.xsitype = "UIntegerT" Then
                ' These alignment tests use only the inline SimpleDatatype length and offset.
                ' Items that use DatatypeRef have an empty inline type and are skipped.
                If i.SimpleDatatype.bitLength > 57 Then
                    ' "Aligned on one side" means the start or the end lies on a multiple of 8. An
                    ' error needs both to be misaligned. Offset 3 with length 60 ends at 63, and
                    ' 63 Mod 8 = 7, so it is reported. Offset 4 with length 60 ends at 64, and 64
                    ' Mod 8 = 0, so it passes.
                    If i.bitOffset Mod 8 > 0 And ((i.bitOffset + i.SimpleDatatype.bitLength) Mod 8) > 0 Then
                        r.myErrors += 1 : r.myErrorsMsg &= vbCrLf
                        r.myErrorsMsg &= "  " & xlib.GLC(D.XMLstr, GLC_Pfad & "/iodd:RecordItem[@subindex=""" & i.subindex & """]")
                        r.myErrorsMsg &= "error : UIntegerT and IntegerT with a length of >= 58 bit shall always be aligned on one side of an octet boundary"
                    End If
                End If
                ' The same alignment test, but only a warning, for lengths 8 to 57.
                If i.SimpleDatatype.bitLength >= 8 And i.SimpleDatatype.bitLength < 58 Then
                    If i.bitOffset Mod 8 > 0 And ((i.bitOffset + i.SimpleDatatype.bitLength) Mod 8) > 0 Then
                        r.myWarnings += 1 : r.myWarningsMsg &= vbCrLf
                        r.myWarningsMsg &= "  " & xlib.GLC(D.XMLstr, GLC_Pfad & "/iodd:RecordItem[@subindex=""" & i.subindex & """]")
                        r.myWarningsMsg &= "warning : It is highly recommended for UIntegerT and IntegerT with a length of >= 8 bit to align always on one side of an octet boundary"
                    End If
                End If
                If i.SimpleDatatype.bitLength < 8 Then
                    ' Integer division by 8 gives the octet index of the first bit and of the last
                    ' bit. Offset 6 with length 4 gives 0 and 9\8 = 1, so it crosses. Offset 4
                    ' with length 4 gives 0 and 7\8 = 0, so it stays in one octet.
                    If i.bitOffset \ 8 <> (i.bitOffset + i.SimpleDatatype.bitLength - 1) \ 8 Then
                        r.myWarnings += 1 : r.myWarningsMsg &= vbCrLf
                        r.myWarningsMsg &= "  " & xlib.GLC(D.XMLstr, GLC_Pfad & "/iodd:RecordItem[@subindex=""" & i.subindex & """]")
                        r.myWarningsMsg &= "warning : It is highly recommended for UIntegerT and IntegerT with a length of < 8 bit not to cross octet boundaries"
                    End If
                End If
            End If

            ' Each bound must fit the datatype's own limits as judged by
            ' CheckValueInDatatypeRange. The bounds are then compared in the way the xsitype calls
            ' for, so a range with lower = upper = 5 is also an error.
            If Not IsNothing(i.SimpleDatatype.ValueRange) Then
                For Each v In i.SimpleDatatype.ValueRange
                    ' A fresh wrapper is built for every range, and it carries only the fields
                    ' CheckValueInDatatypeRange receives here.
                    Dim vdt As New clsIODD.s_VariableU
                    vdt.Datatype.xsitype = i.SimpleDatatype.xsitype
                    vdt.Datatype.bitLength = i.SimpleDatatype.bitLength
                    vdt.Datatype.fixedLength = i.SimpleDatatype.fixedLength
                    vdt.Datatype.SingleValue = i.SimpleDatatype.SingleValue
                    vdt.Datatype.ValueRange = i.SimpleDatatype.ValueRange
                    If Not CheckValueInDatatypeRange(vdt, v.lowerValue) Then
                        r.myErrors += 1 : r.myErrorsMsg &= vbCrLf
                        r.myErrorsMsg &= "  " & xlib.GLC(D.XMLstr, GLC_Pfad & "/iodd:RecordItem[@subindex=""" & i.subindex & """]/iodd:SimpleDatatype/iodd:ValueRange[@lowerValue=""" & v.lowerValue & """]")
                        r.myErrorsMsg &= "error : lowerValue out of range"
                    End If
                    If Not CheckValueInDatatypeRange(vdt, v.upperValue) Then
                        r.myErrors += 1 : r.myErrorsMsg &= vbCrLf
                        r.myErrorsMsg &= "  " & xlib.GLC(D.XMLstr, GLC_Pfad & "/iodd:RecordItem[@subindex=""" & i.subindex & """]/iodd:SimpleDatatype/iodd:ValueRange[@upperValue=""" & v.upperValue & """]")
                        r.myErrorsMsg &= "error : upperValue out of range"
                    End If
                    If CompGtEq(v.lowerValue, v.upperValue, vdt.Datatype.xsitype) Then
                        r.myErrors += 1 : r.myErrorsMsg &= vbCrLf
                        r.myErrorsMsg &= "  " & xlib.GLC(D.XMLstr, GLC_Pfad & "/iodd:RecordItem[@subindex=""" & i.subindex & """]/iodd:SimpleDatatype/iodd:ValueRange[@upperValue=""" & v.upperValue & """]")
                        r.myErrorsMsg &= "error : ValueRange lowerValue >= upperValue"
                    End If
                Next v
            End If

            ' TC_311
            Dim sdt As clsIODD.s_SimpleDatatype = i.SimpleDatatype
            ' Makes sdt.ValueRange an empty array when it is Nothing, so the loops over
            ' sdt.ValueRange.Length below run zero times instead of failing.
            If IsNothing(sdt.ValueRange) Then ReDim sdt.ValueRange(-1)
            If Not IsNothing(i.SimpleDatatype.ValueRange) Then
                ' Every range r1 is tested against every other range. A lower or upper bound of r2
                ' lying inside r1, inclusive, counts as an overlap. Ranges 0-10 and 5-20 are
                ' reported from both sides. Ranges that only touch, such as 0-5 and 5-9, also
                ' count. Range 5-6 inside 0-10 is caught only while r1 is 0-10.
                For iiii = 0 To i.SimpleDatatype.ValueRange.Length - 1
                    r1 = i.SimpleDatatype.ValueRange(iiii)
                    Dim lOverlap As Boolean = False
                    For ii = 0 To sdt.ValueRange.Length - 1
                        Dim r2 As clsIODD.s_ValueRange = sdt.ValueRange(ii)
                        If iiii <> ii Then
                            If CompLtEq(r2.lowerValue, r1.upperValue, sdt.xsitype) And CompGtEq(r2.lowerValue, r1.lowerValue, sdt.xsitype) Then lOverlap = True
                            If CompLtEq(r2.upperValue, r1.upperValue, sdt.xsitype) And CompGtEq(r2.upperValue, r1.lowerValue, sdt.xsitype) Then lOverlap = True
                        End If
                    Next ii
                    If lOverlap Then
                        r.myErrors += 1 : r.myErrorsMsg &= vbCrLf
                        r.myErrorsMsg &= "  " & xlib.GLC(D.XMLstr, GLC_Pfad & "/iodd:RecordItem[@subindex=""" & i.subindex & """]/iodd:SimpleDatatype/iodd:ValueRange[@upperValue=""" & r1.upperValue & """]")
                        r.myErrorsMsg &= "error : overlapping ValueRanges"
                    End If
                Next
            End If

            ' Each SingleValue is checked for three things: fitting the datatype, duplicates among
            ' the other SingleValues, and falling inside any ValueRange.
            If Not IsNothing(i.SimpleDatatype.SingleValue) Then
                Dim x As String
                Dim y As String
                Dim sOLD As String
                For iiii = 0 To i.SimpleDatatype.SingleValue.Length - 1
                    Dim rr1 As clsIODD.s_SingleValue = i.SimpleDatatype.SingleValue(iiii)
                    ' Unlike vdt above, this wrapper also carries encoding.
                    Dim r2 As New clsIODD.s_VariableU
                    r2.Datatype.bitLength = i.SimpleDatatype.bitLength
                    r2.Datatype.encoding = i.SimpleDatatype.encoding
                    r2.Datatype.fixedLength = i.SimpleDatatype.fixedLength
                    r2.Datatype.SingleValue = i.SimpleDatatype.SingleValue
                    r2.Datatype.ValueRange = i.SimpleDatatype.ValueRange
                    r2.Datatype.xsitype = i.SimpleDatatype.xsitype
                    If Not CheckValueInDatatypeRange(r2, rr1.value) Then
                        r.myErrors += 1 : r.myErrorsMsg &= vbCrLf
                        r.myErrorsMsg &= "  " & xlib.GLC(D.XMLstr, GLC_Pfad & "/iodd:RecordItem[@subindex=""" & i.subindex & """]/iodd:SimpleDatatype/iodd:SingleValue[@value=""" & rr1.value & """]", , , "value")
                        r.myErrorsMsg &= "error : SingleValue out of range"
                    End If
                    ' Values are compared as strings. For BooleanT both sides are first passed
                    ' through GetNormalizedBooleanValue, so different spellings of the same truth
                    ' value count as duplicates.
                    For ii = 0 To i.SimpleDatatype.SingleValue.Length - 1
                        Dim rr2 As clsIODD.s_SingleValue = i.SimpleDatatype.SingleValue(ii)
                        If iiii <> ii Then
                            y = rr2.value : x = rr1.value
                            If i.SimpleDatatype.xsitype = "BooleanT" Then
                                y = GetNormalizedBooleanValue(y)
                                x = GetNormalizedBooleanValue(x)
                            End If
                            If y = x Then
                                ' The message is built without its leading spaces and searched for
                                ' in the errors collected so far. A duplicate pair is met once
                                ' from each side, and when both raw values are identical the text
                                ' matches, so it is added only once.
                                sOLD = xlib.GLC(D.XMLstr, GLC_Pfad & "/iodd:RecordItem[@subindex=""" & i.subindex & """]/iodd:SimpleDatatype/iodd:SingleValue[@value=""" & rr1.value & """]", , , "value")
                                sOLD &= "error : SingleValues with the same value"
                                If InStr(r.myErrorsMsg, sOLD) = 0 Then
                                    r.myErrors += 1 : r.myErrorsMsg &= vbCrLf
                                    r.myErrorsMsg &= "  " & sOLD
                                End If
                            End If
                        End If
                    Next ii
                    ' A SingleValue inside any ValueRange, bounds included, is an error. For
                    ' example, value 5 with range 0-10. The loop reads sdt.ValueRange, which the
                    ' step above keeps from being Nothing.
                    If Not IsNothing(i.SimpleDatatype.ValueRange) Then
                        Dim lOverlap As Boolean = False
                        For ii = 0 To sdt.ValueRange.Length - 1
                            Dim r3 As clsIODD.s_ValueRange = sdt.ValueRange(ii)
                            If CompLtEq(rr1.value, r3.upperValue, sdt.xsitype) And CompGtEq(rr1.value, r3.lowerValue, sdt.xsitype) Then lOverlap = True
                        Next ii
                        If lOverlap Then
                            r.myErrors += 1 : r.myErrorsMsg &= vbCrLf
                            r.myErrorsMsg &= "  " & xlib.GLC(D.XMLstr, GLC_Pfad & "/iodd:RecordItem[@subindex=""" & i.subindex & """]/iodd:SimpleDatatype/iodd:SingleValue[@value=""" & rr1.value & """]", , , "value")
                            r.myErrorsMsg &= "error : SingleValue overlaps with ValueRange"
                        End If
                    End If
                Next iiii
            End If
        Next

    End Sub
End Class
