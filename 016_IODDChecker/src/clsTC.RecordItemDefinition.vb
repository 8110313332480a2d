' Validates the value restrictions of a single RecordItem's simple datatype in an IODD and adds
' each problem to a shared result. CheckRecordItemDef checks every ValueRange bound and
' SingleValue against the datatype's own range, rejects ranges whose lower bound is not below the
' upper bound, and finds overlapping ranges. It also finds duplicate SingleValues and SingleValues
' that fall inside a ValueRange. Every finding increments r.myErrors and appends an indented line
' to r.myErrorsMsg, prefixed by the text xlib.GLC returns for an XPath built from GLC_Pfad, ID and
' subindex.
Imports System.Windows.Forms

Partial Public Class clsTC

#Region "subs that are called from multiple places"

    ''' <summary>
    ''' r is ByRef so errors accumulate across calls for several RecordItems; the method never
    ''' resets it. D is only read here, for D.XMLstr.
    ''' </summary>
    Private Sub CheckRecordItemDef(ByRef D As clsTestCases.s_GD, _
                                   ByVal DT As clsIODD.s_SimpleDatatype, _
                                   ByVal GLC_Pfad As String, _
                                   ByVal ID As String, _
                                   ByVal subindex As Byte, _
                                   ByRef r As clsTestCases.sResult)

        '--------------------------------------------------------------------------------
        'check value range
        'is value within datatype range
        '--------------------------------------------------------------------------------
        Dim DT0 As clsIODD.s_Datatype
        If Not IsNothing(DT.ValueRange) Then
            For Each t As clsIODD.s_ValueRange In DT.ValueRange
                ' The probe variable carries only the datatype facets, so
                ' CheckValueInDatatypeRange judges each bound against the datatype itself, for
                ' example bitLength or encoding, and not against other ranges.
                Dim v As New clsIODD.s_VariableU
                v.Datatype.fixedLength = DT.fixedLength
                v.Datatype.xsitype = DT.xsitype
                v.Datatype.bitLength = DT.bitLength
                v.Datatype.encoding = DT.encoding

                If Not CheckValueInDatatypeRange(v, t.lowerValue) Then
                    r.myErrors += 1
                    r.myErrorsMsg &= vbNewLine : r.myErrorsMsg &= "  "
                    r.myErrorsMsg &= xlib.GLC(D.XMLstr, GLC_Pfad & "[@id=""" & ID & """]/iodd:Datatype/iodd:RecordItem[@subindex=""" & subindex & """]/iodd:SimpleDatatype/iodd:ValueRange[@lowerValue=""" & t.lowerValue & """]", "", "", "") : r.myErrorsMsg &= "error : lowerValue out of range"
                End If

                If Not CheckValueInDatatypeRange(v, t.upperValue) Then
                    r.myErrors += 1
                    r.myErrorsMsg &= vbNewLine : r.myErrorsMsg &= "  "
                    r.myErrorsMsg &= xlib.GLC(D.XMLstr, GLC_Pfad & "/iodd:RecordItem[@subindex=""" & subindex & """]/iodd:SimpleDatatype/iodd:ValueRange[@upperValue=""" & t.upperValue & """]", "", "", "") : r.myErrorsMsg &= "error : upperValue out of range"
                End If
                ' Equal bounds are also an error, because the test is greater-or-equal: a range of
                ' 5..5 is reported, and 5..3 is reported too.
                If CompGtEq(t.lowerValue, t.upperValue, DT.xsitype) Then
                    r.myErrors += 1
                    r.myErrorsMsg &= vbNewLine : r.myErrorsMsg &= "  "
                    r.myErrorsMsg &= xlib.GLC(D.XMLstr, GLC_Pfad & "/iodd:RecordItem[@subindex=""" & subindex & """]/iodd:SimpleDatatype/iodd:ValueRange[@upperValue=""" & t.upperValue & """]", "", "", "") : r.myErrorsMsg &= "error : ValueRange lowerValue >= upperValue"
                End If
            Next
        End If

        '--------------------------------------------------------------------------------
        'check for overlapping ranges
        '--------------------------------------------------------------------------------
        With DT0

            ' DT0 exists so the inner loop can index an array that is never Nothing. When DT has
            ' no ranges, it is set to an empty array and the loops below do not run.
            .ValueRange = DT.ValueRange
            .SingleValue = DT.SingleValue
            If IsNothing(.ValueRange) Then
                ReDim .ValueRange(-1)
            End If

            If Not IsNothing(DT.ValueRange) Then
                'nach allen überlappenden ranges suchen
                For t0 As Integer = 0 To DT.ValueRange.Length - 1
                    Dim t2 As clsIODD.s_ValueRange = DT.ValueRange(t0)
                    Dim overlap As Boolean = False

                    ' Each range t2 is compared with every other range t1, using inclusive bounds.
                    ' With 0..10 and 5..20, t1 = 5..20 has its lower bound 5 inside 0..10. From
                    ' the other side, t1 = 0..10 has its upper bound 10 inside 5..20. So both
                    ' ranges get their own error. Ranges that only touch, such as 0..10 and
                    ' 10..20, count as overlapping.
                    For t As Integer = 0 To .ValueRange.Length - 1
                        Dim t1 As clsIODD.s_ValueRange = .ValueRange(t)
                        If t0 <> t Then
                            ' VB's And evaluates both comparisons, so CompGtEq runs even when
                            ' CompLtEq is already false.
                            If CompLtEq(t1.lowerValue, t2.upperValue, DT.xsitype) And CompGtEq(t1.lowerValue, t2.lowerValue, DT.xsitype) Then overlap = True
                            If CompLtEq(t1.upperValue, t2.upperValue, DT.xsitype) And CompGtEq(t1.upperValue, t2.lowerValue, DT.xsitype) Then overlap = True
                        End If
                    Next

                    If overlap Then
                        r.myErrors += 1
                        r.myErrorsMsg &= vbNewLine : r.myErrorsMsg &= "  "
                        r.myErrorsMsg &= xlib.GLC(D.XMLstr, GLC_Pfad & "[@id=""" & ID & """]/iodd:Datatype/iodd:RecordItem[@subindex=""" & subindex & """]/iodd:SimpleDatatype/iodd:ValueRange[@upperValue=""" & t2.upperValue & """]", "", "", "") : r.myErrorsMsg &= "error : overlapping ValueRanges"
                    End If

                Next
            End If

            If Not IsNothing(DT.SingleValue) Then
                'is any SV within the range of a VR (or EV)?
                For t0 As Integer = 0 To DT.SingleValue.Length - 1
                    Dim sv As clsIODD.s_SingleValue = DT.SingleValue(t0)

                    ' This is the same datatype-only probe used for the ValueRange bounds, rebuilt
                    ' for each SingleValue.
                    Dim v As New clsIODD.s_VariableU
                    v.Datatype.fixedLength = DT.fixedLength
                    v.Datatype.xsitype = DT.xsitype
                    v.Datatype.bitLength = DT.bitLength
                    v.Datatype.encoding = DT.encoding

                    If Not CheckValueInDatatypeRange(v, sv.value) Then
                        r.myErrors += 1
                        r.myErrorsMsg &= vbNewLine : r.myErrorsMsg &= "  "
                        r.myErrorsMsg &= xlib.GLC(D.XMLstr, GLC_Pfad & "/iodd:RecordItem[@subindex=""" & subindex & """]/iodd:SimpleDatatype/iodd:SingleValue[@value=""" & sv.value & """]", "", "", "value") : r.myErrorsMsg &= "error : SingleValue out of range"
                    End If

                    ' Duplicates are found by plain string equality, so "01" and "1" are treated
                    ' as different values unless the type is BooleanT. For BooleanT, both sides
                    ' first pass through GetNormalizedBooleanValue.
                    For t As Integer = 0 To DT.SingleValue.Length - 1
                        Dim sv1 As clsIODD.s_SingleValue = DT.SingleValue(t)

                        If t0 <> t Then
                            Dim v0 As String = sv1.value
                            Dim v1 As String = sv.value
                            If DT.xsitype = "BooleanT" Then
                                v0 = GetNormalizedBooleanValue(v0)
                                v1 = GetNormalizedBooleanValue(v1)
                            End If
                            If v0 = v1 Then
                                Dim err As String = xlib.GLC(D.XMLstr, GLC_Pfad & "[@id=""" & ID & """]/iodd:Datatype/iodd:RecordItem[@subindex=""" & subindex & """]/iodd:SimpleDatatype/iodd:SingleValue[@value=""" & sv.value & """]", "", "", "value")
                                err &= "error : SingleValues with the same value"
                                ' A pair of duplicates matches twice, once from each side, and
                                ' both times it builds the same message text. The InStr check
                                ' keeps only the first. For the values "1","1","1", one error is
                                ' added.
                                If InStr(r.myErrorsMsg, err) = 0 Then
                                    r.myErrors += 1
                                    r.myErrorsMsg &= vbNewLine : r.myErrorsMsg &= "  "
                                    r.myErrorsMsg &= err
                                End If
                            End If
                        End If
                    Next

                    If Not IsNothing(DT.ValueRange) Then
                        Dim err As Boolean = False
                        ' The bounds are inclusive. A SingleValue of 10 with a range of 0..10 is
                        ' reported, and so is a SingleValue of 0.
                        For Each x As clsIODD.s_ValueRange In DT0.ValueRange
                            If CompLtEq(sv.value, x.upperValue, DT.xsitype) And CompGtEq(sv.value, x.lowerValue, DT.xsitype) Then
                                err = True
                            End If
                        Next
                        ' Only one error is added per SingleValue, however many ranges contain it.
                        If err Then
                            r.myErrors += 1
                            r.myErrorsMsg &= vbNewLine : r.myErrorsMsg &= "  "
                            r.myErrorsMsg &= xlib.GLC(D.XMLstr, GLC_Pfad & "/iodd:RecordItem[@subindex=""" & subindex & """]/iodd:SimpleDatatype/iodd:SingleValue[@value=""" & sv.value & """]", "", "", "value") : r.myErrorsMsg &= "error : SingleValue overlaps with ValueRange"
                        End If
                    End If

                Next
            End If
        End With

    End Sub

#End Region

End Class
