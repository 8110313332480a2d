' Validates datatype definitions read from an IODD description and collects every problem found
' into a shared result, counting errors and appending located messages. Both routines run the same
' sequence. They reject EventT, then test each ValueRange's bounds against the datatype's own
' limits and against each other, then look for overlapping ranges. Last, they test each
' SingleValue for range, duplicates and falling inside a range. Each message starts with a line
' break and two spaces, followed by the location text returned by xlib.GLC for the XML text and a
' path built from GLC_Pfad. The variable routine also forwards inline record item types to
' CheckRecordItemDef.
Option Strict On
Imports System.Math
Imports System.Windows.Forms


Partial Public Class clsTC
    ''' <summary>
    ''' Acts only when DT is an ArrayT, and every check is applied to DT.SimpleDatatype, the element
    ''' type. r is passed ByRef, so errors add to whatever earlier checks already recorded.
    ''' </summary>
    Private Sub CheckArrayT(ByRef D As clsTestCases.s_GD, DT As clsIODD.s_Datatype, GLC_Pfad As String, ID As String, ByRef r As clsTestCases.sResult)
        If DT.xsitype = "ArrayT" Then
            If DT.SimpleDatatype.xsitype = "EventT" Then
                r.myErrors += 1
                r.myErrorsMsg += vbCrLf
                r.myErrorsMsg += "  "
                r.myErrorsMsg += xlib.GLC(D.XMLstr, GLC_Pfad, "", "", "xsi:type")
                r.myErrorsMsg += "error : EventT only allowed with V_DetailedDeviceStatus"
            End If

            If Not IsNothing(DT.SimpleDatatype.ValueRange) Then
                For Each VR As clsIODD.s_ValueRange In DT.SimpleDatatype.ValueRange
                    ' CheckValueInDatatypeRange takes a s_VariableU, so a wrapper is filled with
                    ' the element type's type name, value lists, bitLength and fixedLength before
                    ' each bound is tested.
                    Dim VU As New clsIODD.s_VariableU
                    VU.Datatype.xsitype = DT.SimpleDatatype.xsitype
                    VU.Datatype.SingleValue = DT.SimpleDatatype.SingleValue
                    VU.Datatype.ValueRange = DT.SimpleDatatype.ValueRange
                    VU.Datatype.bitLength = DT.SimpleDatatype.bitLength
                    VU.Datatype.fixedLength = DT.SimpleDatatype.fixedLength
                    If CheckValueInDatatypeRange(VU, VR.lowerValue) = False Then
                        r.myErrors += 1
                        r.myErrorsMsg += vbCrLf
                        r.myErrorsMsg += "  "
                        r.myErrorsMsg += xlib.GLC(D.XMLstr, GLC_Pfad + "/iodd:ValueRange[@lowerValue=" + Chr(34) + VR.lowerValue + Chr(34) + "]", "", "", "")
                        r.myErrorsMsg += "error : lowerValue out of range"
                    End If
                    If CheckValueInDatatypeRange(VU, VR.upperValue) = False Then
                        r.myErrors += 1
                        r.myErrorsMsg += vbCrLf
                        r.myErrorsMsg += "  "
                        r.myErrorsMsg += xlib.GLC(D.XMLstr, GLC_Pfad + "/iodd:ValueRange[@upperValue=" + Chr(34) + VR.upperValue + Chr(34) + "]", "", "", "")
                        r.myErrorsMsg += "error : upperValue out of range"
                    End If
                    ' The bounds must be strictly ascending, so a range whose lower and upper
                    ' values are equal, such as 5..5, is reported as well as a reversed one.
                    If CompGtEq(VR.lowerValue, VR.upperValue, VU.Datatype.xsitype) = True Then
                        r.myErrors += 1
                        r.myErrorsMsg += vbCrLf
                        r.myErrorsMsg += "  "
                        r.myErrorsMsg += xlib.GLC(D.XMLstr, GLC_Pfad + "/iodd:ValueRange[@upperValue=" + Chr(34) + VR.upperValue + Chr(34) + "]", "", "", "")
                        r.myErrorsMsg += "error : valueRange lowerValue >= upperValue"
                    End If
                Next
            End If

            ' DT1 is given a zero-length ValueRange array when there is none, so the loops over
            ' DT1.SimpleDatatype.ValueRange below never iterate over Nothing.
            Dim DT1 = DT
            If IsNothing(DT1.SimpleDatatype.ValueRange) Then
                ReDim DT1.SimpleDatatype.ValueRange(-1)
            End If

            'check for overlapping value ranges
            If IsNothing(DT.SimpleDatatype.ValueRange) = False Then
                ' ValR1 is flagged when an endpoint of any other range lies inside [ValR1.lower,
                ' ValR1.upper], inclusive at both ends. With 0..10 and 10..20, each range holds an
                ' endpoint of the other, so two errors are reported. With 0..100 and 10..20, only
                ' 0..100 holds the other's endpoints, so only the outer range is reported.
                For i1 = 0 To DT.SimpleDatatype.ValueRange.Length - 1
                    Dim ValR1 = DT.SimpleDatatype.ValueRange(i1)
                    Dim ValueOL As Boolean = False
                    For i2 = 0 To DT1.SimpleDatatype.ValueRange.Length - 1
                        Dim ValR2 = DT1.SimpleDatatype.ValueRange(i2)
                        If i1 <> i2 Then
                            ' Both comparisons are evaluated (And, not AndAlso), and
                            ' CompLtEq/CompGtEq receive the type name so values are compared
                            ' according to the element type.
                            If (CompLtEq(ValR2.lowerValue, ValR1.upperValue, DT1.SimpleDatatype.xsitype) And CompGtEq(ValR2.lowerValue, ValR1.lowerValue, DT1.SimpleDatatype.xsitype)) Then 'overlaping
                                ValueOL = True
                            End If
                            If (CompLtEq(ValR2.upperValue, ValR1.upperValue, DT1.SimpleDatatype.xsitype) And CompGtEq(ValR2.upperValue, ValR1.lowerValue, DT1.SimpleDatatype.xsitype)) Then 'overlaping
                                ValueOL = True
                            End If
                        End If
                    Next
                    ' At most one overlap error per range, however many other ranges it touches.
                    If ValueOL = True Then
                        r.myErrors += 1
                        r.myErrorsMsg += vbCrLf
                        r.myErrorsMsg += "  "
                        r.myErrorsMsg += xlib.GLC(D.XMLstr, GLC_Pfad + "/iodd:ValueRange[@upperValue=" + Chr(34) + ValR1.upperValue + Chr(34) + "]", "", "", "")
                        r.myErrorsMsg += "error : overlapping ValueRanges"
                    End If
                Next
            End If


            If IsNothing(DT.SimpleDatatype.SingleValue) = False Then
                ' For each SingleValue the order is: range check against the element type,
                ' duplicate check against the other SingleValues, then containment in any
                ' ValueRange.
                For i1 = 0 To DT.SimpleDatatype.SingleValue.Length - 1
                    Dim SW1 As clsIODD.s_SingleValue = DT.SimpleDatatype.SingleValue(i1)
                    Dim VU As New clsIODD.s_VariableU
                    VU.Datatype.xsitype = DT.SimpleDatatype.xsitype
                    VU.Datatype.SingleValue = DT.SimpleDatatype.SingleValue
                    VU.Datatype.ValueRange = DT.SimpleDatatype.ValueRange
                    VU.Datatype.bitLength = DT.SimpleDatatype.bitLength
                    VU.Datatype.fixedLength = DT.SimpleDatatype.fixedLength
                    If CheckValueInDatatypeRange(VU, SW1.value) = False Then
                        r.myErrors += 1
                        r.myErrorsMsg += vbCrLf
                        r.myErrorsMsg += "  "
                        r.myErrorsMsg += xlib.GLC(D.XMLstr, GLC_Pfad + "/iodd:SingleValue[@value=" + Chr(34) + SW1.value + Chr(34) + "]", "", "", "value")
                        r.myErrorsMsg += "error : SingleValue out of range"
                    End If

                    ' Every other entry is compared, so a duplicated pair is met twice, once from
                    ' each side.
                    For i2 = 0 To DT.SimpleDatatype.SingleValue.Length - 1
                        Dim SW2 As clsIODD.s_SingleValue = DT.SimpleDatatype.SingleValue(i2)
                        If i1 <> i2 Then
                            Dim sw2V As String = SW2.value
                            Dim sw1V As String = SW1.value
                            ' For BooleanT both values pass through GetNormalizedBooleanValue
                            ' first, so spellings it maps to the same string count as duplicates.
                            If DT.SimpleDatatype.xsitype = "BooleanT" Then
                                sw2V = GetNormalizedBooleanValue(sw2V)
                                sw1V = GetNormalizedBooleanValue(sw1V)
                            End If
                            If sw2V = sw1V Then
                                ' The message is located by value, so all copies of one value
                                ' produce identical text.
                                Dim s As String = xlib.GLC(D.XMLstr, GLC_Pfad + "/iodd:SingleValue[@value=" + Chr(34) + SW1.value + Chr(34) + "]", "", "", "value")
                                s += "error : SingleValues with the same value"
                                ' InStr returns 0 when the text is not yet in the accumulated
                                ' messages. Values "1", "1", "1" therefore give a single error
                                ' rather than six.
                                If InStr(r.myErrorsMsg, s) = 0 Then
                                    r.myErrors += 1
                                    r.myErrorsMsg += vbCrLf
                                    r.myErrorsMsg += "  "
                                    r.myErrorsMsg += s
                                End If
                            End If
                        End If
                    Next

                    ' A SingleValue lying inside any range, endpoints included, gives one error
                    ' for that value, however many ranges contain it.
                    If IsNothing(DT.SimpleDatatype.ValueRange) = False Then
                        Dim overlapsOL As Boolean = False
                        For Each VR As clsIODD.s_ValueRange In DT1.SimpleDatatype.ValueRange
                            If (CompLtEq(SW1.value, VR.upperValue, DT1.SimpleDatatype.xsitype) And CompGtEq(SW1.value, VR.lowerValue, DT1.SimpleDatatype.xsitype)) Then
                                overlapsOL = True
                            End If
                        Next
                        If overlapsOL = True Then
                            r.myErrors += 1
                            r.myErrorsMsg += vbCrLf
                            r.myErrorsMsg += "  "
                            r.myErrorsMsg += xlib.GLC(D.XMLstr, GLC_Pfad + "/iodd:SingleValue[@value=" + Chr(34) + SW1.value + Chr(34) + "]", "", "", "value")
                            r.myErrorsMsg += "error : SingleValue overlaps with ValueRange"
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies the same checks to DT itself, with no type gate. It then passes inline record item
    ''' datatypes on, so ranges and values of a variable's own datatype are validated.
    ''' </summary>
    Private Sub CheckVariableDef(ByRef D As clsTestCases.s_GD, DT As clsIODD.s_Datatype, GLC_Pfad As String, ID As String, ByRef r As clsTestCases.sResult)
        ' EventT is rejected here as well, at the level of the variable's datatype.
        If DT.xsitype = "EventT" Then
            r.myErrors += 1
            r.myErrorsMsg += vbCrLf
            r.myErrorsMsg += "  "
            r.myErrorsMsg += xlib.GLC(D.XMLstr, GLC_Pfad, "", "", "xsi:type")
            r.myErrorsMsg += "error : EventT only allowed with V_DetailedDeviceStatus"
        End If

        If IsNothing(DT.ValueRange) = False Then
            For Each VR As clsIODD.s_ValueRange In DT.ValueRange
                Dim VU As New clsIODD.s_VariableU
                ' Here the whole datatype is placed in the wrapper, rather than the selected
                ' fields copied in CheckArrayT.
                VU.Datatype = DT
                If CheckValueInDatatypeRange(VU, VR.lowerValue) = False Then
                    r.myErrors += 1
                    r.myErrorsMsg += vbCrLf
                    r.myErrorsMsg += "  "
                    r.myErrorsMsg += xlib.GLC(D.XMLstr, GLC_Pfad + "/iodd:ValueRange[@lowerValue=" + Chr(34) + VR.lowerValue + Chr(34) + "]", "", "", "")
                    r.myErrorsMsg += "error : lowerValue out of range"
                End If
                If CheckValueInDatatypeRange(VU, VR.upperValue) = False Then
                    r.myErrors += 1
                    r.myErrorsMsg += vbCrLf
                    r.myErrorsMsg += "  "
                    r.myErrorsMsg += xlib.GLC(D.XMLstr, GLC_Pfad + "/iodd:ValueRange[@upperValue=" + Chr(34) + VR.upperValue + Chr(34) + "]", "", "", "")
                    r.myErrorsMsg += "error : upperValue out of range"
                End If
                ' As in CheckArrayT, equal lower and upper values are reported, not only reversed
                ' ones.
                If CompGtEq(VR.lowerValue, VR.upperValue, VU.Datatype.xsitype) = True Then
                    r.myErrors += 1
                    r.myErrorsMsg += vbCrLf
                    r.myErrorsMsg += "  "
                    r.myErrorsMsg += xlib.GLC(D.XMLstr, GLC_Pfad + "/iodd:ValueRange[@upperValue=" + Chr(34) + VR.upperValue + Chr(34) + "]", "", "", "")
                    r.myErrorsMsg += "error : ValueRange lowerValue >= upperValue"
                End If
            Next
        End If

        ' Guarantees a non-Nothing, possibly empty, ValueRange array on DT1 for the loops that
        ' iterate over it below.
        Dim DT1 = DT
        If IsNothing(DT1.ValueRange) Then
            ReDim DT1.ValueRange(-1)
        End If

        'check for overlapping value ranges
        If IsNothing(DT.ValueRange) = False Then
            ' Same endpoint-containment rule as for arrays: 0..10 and 5..20 flag both ranges,
            ' while a range nested strictly inside another flags only the outer one.
            For i1 = 0 To DT.ValueRange.Length - 1
                Dim ValR1 = DT.ValueRange(i1)
                Dim ValueOL As Boolean = False
                For i2 = 0 To DT1.ValueRange.Length - 1
                    Dim ValR2 = DT1.ValueRange(i2)
                    If i1 <> i2 Then
                        If (CompLtEq(ValR2.lowerValue, ValR1.upperValue, DT1.xsitype) And CompGtEq(ValR2.lowerValue, ValR1.lowerValue, DT1.xsitype)) Then 'overlaping
                            ValueOL = True
                        End If
                        If (CompLtEq(ValR2.upperValue, ValR1.upperValue, DT1.xsitype) And CompGtEq(ValR2.upperValue, ValR1.lowerValue, DT1.xsitype)) Then 'overlaping
                            ValueOL = True
                        End If
                    End If
                Next
                If ValueOL = True Then
                    r.myErrors += 1
                    r.myErrorsMsg += vbCrLf
                    r.myErrorsMsg += "  "
                    ' The overlap message is located through GLC_Pfad followed by an id predicate
                    ' and the Datatype element. The range and out-of-range messages instead append
                    ' directly to GLC_Pfad.
                    r.myErrorsMsg += xlib.GLC(D.XMLstr, GLC_Pfad + "[@id=" + Chr(34) + ID + Chr(34) + "]/iodd:Datatype/iodd:ValueRange[@upperValue=" + Chr(34) + ValR1.upperValue + Chr(34) + "]", "", "", "")
                    r.myErrorsMsg += "error : overlapping ValueRanges"
                End If
            Next
        End If

        If IsNothing(DT.SingleValue) = False Then
            ' Each SingleValue is checked against the datatype's limits, against the other
            ' SingleValues, and against the ValueRanges, in that order.
            For i1 = 0 To DT.SingleValue.Length - 1
                Dim SW1 As clsIODD.s_SingleValue = DT.SingleValue(i1)
                Dim VU As New clsIODD.s_VariableU
                VU.Datatype = DT
                If CheckValueInDatatypeRange(VU, SW1.value) = False Then
                    r.myErrors += 1
                    r.myErrorsMsg += vbCrLf
                    r.myErrorsMsg += "  "
                    r.myErrorsMsg += xlib.GLC(D.XMLstr, GLC_Pfad + "/iodd:SingleValue[@value=" + Chr(34) + SW1.value + Chr(34) + "]", "", "", "")
                    r.myErrorsMsg += "error : SingleValue out of range"
                End If

                For i2 = 0 To DT.SingleValue.Length - 1
                    Dim SW2 As clsIODD.s_SingleValue = DT.SingleValue(i2)
                    If i1 <> i2 Then
                        Dim sw2V As String = SW2.value
                        Dim sw1V As String = SW1.value
                        ' Boolean values are normalized before comparing, so different spellings
                        ' that GetNormalizedBooleanValue maps alike are caught as duplicates.
                        If DT.xsitype = "BooleanT" Then
                            sw2V = GetNormalizedBooleanValue(sw2V)
                            sw1V = GetNormalizedBooleanValue(sw1V)
                        End If
                        If sw2V = sw1V Then
                            ' The duplicate message uses the same id-qualified path as the overlap
                            ' message. Building it before the InStr test lets identical reports of
                            ' one value collapse into one.
                            Dim s As String = xlib.GLC(D.XMLstr, GLC_Pfad + "[@id=" + Chr(34) + ID + Chr(34) + "]/iodd:Datatype/iodd:SingleValue[@value=" + Chr(34) + SW1.value + Chr(34) + "]", "", "", "")
                            s += "error : SingleValues with the same value"
                            If InStr(r.myErrorsMsg, s) = 0 Then
                                r.myErrors += 1
                                r.myErrorsMsg += vbCrLf
                                r.myErrorsMsg += "  "
                                r.myErrorsMsg += s
                            End If
                        End If
                    End If
                Next

                If IsNothing(DT.ValueRange) = False Then
                    Dim overlapsOL As Boolean = False
                    ' Loops over DT1 so the array is never Nothing, though the enclosing test on
                    ' DT already skips this when no ranges exist. Endpoints count as inside.
                    For Each VR As clsIODD.s_ValueRange In DT1.ValueRange
                        If (CompLtEq(SW1.value, VR.upperValue, DT.xsitype) And CompGtEq(SW1.value, VR.lowerValue, DT.xsitype)) Then
                            overlapsOL = True
                        End If
                    Next
                    If overlapsOL = True Then
                        r.myErrors += 1
                        r.myErrorsMsg += vbCrLf
                        r.myErrorsMsg += "  "
                        r.myErrorsMsg += xlib.GLC(D.XMLstr, GLC_Pfad + "/iodd:SingleValue[@value=" + Chr(34) + SW1.value + Chr(34) + "]", "", "", "value")
                        r.myErrorsMsg += "error : SingleValue overlaps with ValueRange"
                    End If
                End If
            Next
        End If

        ' Only record items whose DatatypeRef.datatypeId is empty have their inline SimpleDatatype
        ' checked. CheckRecordItemDef receives the same document, path and ID plus the item's
        ' subindex and adds to the same result, while the other items are not examined here.
        If IsNothing(DT.RecordItem) = False Then
            For i = 0 To DT.RecordItem.Length - 1
                If DT.RecordItem(i).DatatypeRef.datatypeId = "" Then
                    CheckRecordItemDef(D, DT.RecordItem(i).SimpleDatatype, GLC_Pfad, ID, DT.RecordItem(i).subindex, r)
                End If
            Next
        End If
    End Sub

End Class
