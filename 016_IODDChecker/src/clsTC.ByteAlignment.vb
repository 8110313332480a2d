' Checks a parsed device description against two layout rules and gathers every violation into one
' sResult. It walks four places under ProfileBody.DeviceFunction in a fixed order: the
' DatatypeCollection, each Variable, the DirectParameterOverlay, and the In and Out sides of each
' ProcessData entry. For every RecordT it resolves each record item's type and reports string,
' octet-string, float32, time and time-span items whose bitOffset is not a multiple of 8. The type
' comes from a lookup of the item's DatatypeRef id in the DatatypeCollection, or else from its
' inline SimpleDatatype. For an ArrayT with an inline IntegerT or UIntegerT element it reports bit
' lengths from 58 to 63; the overlay gets only the record check. Each error line carries the text
' xlib.GLC returns for an XPath to the offending node, and a header is prefixed once at the end.
Partial Public Class clsTC

    Public Function ByteAlignment(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult
        ' One result accumulates across all four sections. Each error adds one to myErrors and
        ' appends a newline, two spaces, a location text and the message to myErrorsMsg.
        Dim TeststepResult As New clsTestCases.sResult
        ' Prefix written in front of the final ok, warnings or errors summary.
        Dim TestBezeichnung As String = "test case : ""Byte Alignment"" : "
        ' Resolved xsitype of the current record item, shared by every record loop. It is reset to
        ' an empty string before each reference lookup. An id with no match in the
        ' DatatypeCollection therefore leaves it empty, so the item matches no case and raises no
        ' error.
        Dim Datatype As String = ""
        Dim D_Datatype As Integer = 0
        Dim D_RecordItem As Integer = 0

        ' Without a DatatypeCollection this section is skipped, and the later sections still run.
        If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.DatatypeCollection) Then
            For Each dt_d As clsIODD.s_Datatype In D.IOD.ProfileBody.DeviceFunction.DatatypeCollection
                ' Only RecordT and ArrayT entries are checked; any other xsitype falls through
                ' with no effect.
                Select Case dt_d.xsitype
                    Case "RecordT"
                        ' A RecordT without record items adds nothing.
                        If Not IsNothing(dt_d.RecordItem) Then
                            For Each ri_d As clsIODD.s_RecordItem In dt_d.RecordItem
                                ' A non-empty datatypeId means the item's type is defined
                                ' elsewhere and must be looked up by id. An empty id means the
                                ' inline SimpleDatatype carries the type.
                                If ri_d.DatatypeRef.datatypeId <> "" Then
                                    Datatype = ""
                                    If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.DatatypeCollection) Then
                                        For Each dt As clsIODD.s_Datatype In D.IOD.ProfileBody.DeviceFunction.DatatypeCollection
                                            ' The first entry whose id equals the reference wins.
                                            ' Exit For stops the scan, so later entries with the
                                            ' same id are ignored.
                                            If dt.id = ri_d.DatatypeRef.datatypeId Then
                                                Datatype = dt.xsitype
                                                Exit For
                                            End If
                                        Next
                                    End If
                                Else
                                    Datatype = ri_d.SimpleDatatype.xsitype
                                End If
                                ' Only these five types must start on a byte boundary. Items of
                                ' any other type, or whose type could not be resolved, pass
                                ' unchecked whatever their offset.
                                Select Case Datatype
                                    Case "StringT", "OctetStringT", "Float32T", "TimeT", "TimeSpanT"
                                        ' bitOffset is converted to Integer and tested for a
                                        ' remainder. Offset 12 gives 12 Mod 8 = 4 and is reported,
                                        ' while offset 16 gives 0 and passes.
                                        If CType(ri_d.bitOffset, Integer) Mod 8 > 0 Then
                                            With TeststepResult
                                                .myErrors += 1
                                                .myErrorsMsg += vbNewLine
                                                .myErrorsMsg += "  "
                                                ' The XPath pins the node by the datatype's id and
                                                ' the record item's subindex. The text xlib.GLC
                                                ' returns for it precedes the error message on the
                                                ' same line.
                                                .myErrorsMsg += xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:DatatypeCollection/iodd:Datatype[@id=""" & dt_d.id & """]/iodd:RecordItem[@subindex=""" & ri_d.subindex & """]", "", "", "")
                                                .myErrorsMsg += "error : Record shall be designed with byte alignment for StringT, OctetStringT, Float32T, TimeT, TimeSpanT"
                                            End With
                                        End If
                                End Select
                            Next
                        End If

                    ' Only an array whose element is defined inline is examined; an ArrayT whose
                    ' DatatypeRef has an id passes this check.
                    Case "ArrayT"
                        ' Three conditions must all hold: no DatatypeRef id, an IntegerT or
                        ' UIntegerT inline element, and a bitLength in the closed range 58 to 63.
                        ' For example, bitLength 60 is reported, while 57 and 64 both fail the
                        ' range test and pass.
                        If dt_d.DatatypeRef.datatypeId = "" AndAlso (dt_d.SimpleDatatype.xsitype = "IntegerT" Or dt_d.SimpleDatatype.xsitype = "UIntegerT") _
                        AndAlso (dt_d.SimpleDatatype.bitLength >= 58 And dt_d.SimpleDatatype.bitLength < 64) Then
                            With TeststepResult
                                .myErrors += 1
                                .myErrorsMsg += vbNewLine
                                .myErrorsMsg += "  "
                                ' Here the XPath ends at the SimpleDatatype of the array datatype
                                ' with this id.
                                .myErrorsMsg += xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:DatatypeCollection/iodd:Datatype[@id=""" & dt_d.id & """]/iodd:SimpleDatatype", "", "", "")
                                .myErrorsMsg += "error : With ArrayT UIntegerT and IntegerT with bitLength 58 .. 63 are not permitted"
                            End With
                        End If
                End Select
            Next
        End If

        ' Variables are checked only when the Variable list is present.
        If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable) Then
            For Each v_d As clsIODD.s_Variable In D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable
                ' Only the variable's own inline Datatype is inspected. Its xsitype selects the
                ' same record and array checks used for the DatatypeCollection.
                Select Case v_d.Datatype.xsitype
                    Case "RecordT"
                        If Not IsNothing(v_d.Datatype.RecordItem) Then
                            For Each ri_d As clsIODD.s_RecordItem In v_d.Datatype.RecordItem
                                ' Record item types resolve exactly as in the DatatypeCollection
                                ' pass: by id lookup when a reference is present, otherwise from
                                ' the inline SimpleDatatype.
                                If ri_d.DatatypeRef.datatypeId <> "" Then
                                    Datatype = ""
                                    If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.DatatypeCollection) Then
                                        For Each dt As clsIODD.s_Datatype In D.IOD.ProfileBody.DeviceFunction.DatatypeCollection
                                            If dt.id = ri_d.DatatypeRef.datatypeId Then
                                                Datatype = dt.xsitype
                                                Exit For
                                            End If
                                        Next
                                    End If
                                Else
                                    Datatype = ri_d.SimpleDatatype.xsitype
                                End If
                                Select Case Datatype
                                    Case "StringT", "OctetStringT", "Float32T", "TimeT", "TimeSpanT"
                                        If CType(ri_d.bitOffset, Integer) Mod 8 > 0 Then
                                            With TeststepResult
                                                .myErrors += 1
                                                .myErrorsMsg += vbNewLine
                                                .myErrorsMsg += "  "
                                                ' The location is built from the variable's id and
                                                ' the item's subindex, under
                                                ' VariableCollection/Variable/Datatype.
                                                .myErrorsMsg += xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:Variable[@id=""" & v_d.id & """]/iodd:Datatype/iodd:RecordItem[@subindex=""" & ri_d.subindex & """]", "", "", "")
                                                .myErrorsMsg += "error : Record shall be designed with byte alignment for StringT, OctetStringT, Float32T, TimeT, TimeSpanT"
                                            End With
                                        End If
                                End Select
                            Next
                        End If
                    Case "ArrayT"
                        ' The same inline-only element rule as for collection arrays, applied to
                        ' the variable's own ArrayT.
                        If v_d.Datatype.DatatypeRef.datatypeId = "" AndAlso (v_d.Datatype.SimpleDatatype.xsitype = "IntegerT" Or v_d.Datatype.SimpleDatatype.xsitype = "UIntegerT") _
                        AndAlso (v_d.Datatype.SimpleDatatype.bitLength >= 58 And v_d.Datatype.SimpleDatatype.bitLength < 64) Then
                            With TeststepResult
                                .myErrors += 1
                                .myErrorsMsg += vbNewLine
                                .myErrorsMsg += "  "
                                .myErrorsMsg += xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:Variable[@id=""" & v_d.id & """]/iodd:Datatype/iodd:SimpleDatatype", "", "", "")
                                .myErrorsMsg += "error : With ArrayT UIntegerT and IntegerT with bitLength 58 .. 63 are not permitted"
                            End With
                        End If
                End Select
            Next
        End If

        ' IsNothing yields Booleans, so And is a logical and here. The overlay is skipped only
        ' when both its DatatypeRef id and its inline xsitype are Nothing. If only the reference
        ' is set, the Select below sees no RecordT and nothing is checked.
        If Not (IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.DatatypeRef.datatypeId) And IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype.xsitype)) Then
            With D.IOD
                ' Only a RecordT overlay is examined; there is no ArrayT case for the overlay.
                Select Case .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype.xsitype
                    Case "RecordT"
                        If Not IsNothing(.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype.RecordItem) Then
                            For Each ri_d As clsIODD.s_RecordItem In .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype.RecordItem
                                If ri_d.DatatypeRef.datatypeId <> "" Then
                                    Datatype = ""
                                    If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.DatatypeCollection) Then
                                        For Each dt As clsIODD.s_Datatype In D.IOD.ProfileBody.DeviceFunction.DatatypeCollection
                                            If dt.id = ri_d.DatatypeRef.datatypeId Then
                                                Datatype = dt.xsitype
                                                Exit For
                                            End If
                                        Next
                                    End If
                                Else
                                    Datatype = ri_d.SimpleDatatype.xsitype
                                End If
                                Select Case Datatype
                                    Case "StringT", "OctetStringT", "Float32T", "TimeT", "TimeSpanT"
                                        If CType(ri_d.bitOffset, Integer) Mod 8 > 0 Then
                                            With TeststepResult
                                                .myErrors += 1
                                                .myErrorsMsg += vbNewLine
                                                .myErrorsMsg += "  "
                                                ' The overlay's own id goes into the XPath predicate
                                                ' together with the record item's subindex.
                                                .myErrorsMsg += xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:DirectParameterOverlay[@id=""" & D.IOD.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.id & """]/iodd:Datatype/iodd:RecordItem[@subindex=""" & ri_d.subindex & """]", "", "", "")
                                                .myErrorsMsg += "error : Record shall be designed with byte alignment for StringT, OctetStringT, Float32T, TimeT, TimeSpanT"
                                            End With
                                        End If
                                End Select
                            Next

                        End If
                End Select

            End With
        End If

        ' Each ProcessData entry is checked twice with identical rules, once for its ProcessDataIn
        ' datatype and once for its ProcessDataOut datatype.
        If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection) Then
            For Each pd_d As clsIODD.s_ProcessData In D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection

                'ProcessDataIn

                Select Case pd_d.ProcessDataIn.Datatype.xsitype
                    ' Record items of input process data get the same type resolution and
                    ' byte-boundary test as the other sections.
                    Case "RecordT"
                        If Not IsNothing(pd_d.ProcessDataIn.Datatype.RecordItem) Then
                            For Each ri_d As clsIODD.s_RecordItem In pd_d.ProcessDataIn.Datatype.RecordItem
                                If ri_d.DatatypeRef.datatypeId <> "" Then
                                    Datatype = ""
                                    If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.DatatypeCollection) Then
                                        For Each dt As clsIODD.s_Datatype In D.IOD.ProfileBody.DeviceFunction.DatatypeCollection
                                            If dt.id = ri_d.DatatypeRef.datatypeId Then
                                                Datatype = dt.xsitype
                                                Exit For
                                            End If
                                        Next
                                    End If
                                Else
                                    Datatype = ri_d.SimpleDatatype.xsitype
                                End If
                                Select Case Datatype
                                    Case "StringT", "OctetStringT", "Float32T", "TimeT", "TimeSpanT"
                                        If CType(ri_d.bitOffset, Integer) Mod 8 > 0 Then
                                            With TeststepResult
                                                .myErrors += 1
                                                .myErrorsMsg += vbNewLine
                                                .myErrorsMsg += "  "
                                                ' The path names the input side through the
                                                ' ProcessDataIn step, so a violation on the Out side
                                                ' of the same entry reports a different location.
                                                .myErrorsMsg += xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData[@id=""" & pd_d.id & """]/iodd:ProcessDataIn/iodd:Datatype/iodd:RecordItem[@subindex=""" & ri_d.subindex & """]", "", "", "")
                                                .myErrorsMsg += "error : Record shall be designed with byte alignment for StringT, OctetStringT, Float32T, TimeT, TimeSpanT"
                                            End With
                                        End If
                                End Select
                            Next

                        End If
                    Case "ArrayT"
                        ' This is the element bit-length rule for an input-side ArrayT with an
                        ' inline integer element.
                        If pd_d.ProcessDataIn.Datatype.DatatypeRef.datatypeId = "" AndAlso (pd_d.ProcessDataIn.Datatype.SimpleDatatype.xsitype = "IntegerT" Or pd_d.ProcessDataIn.Datatype.SimpleDatatype.xsitype = "UIntegerT") _
                        AndAlso (pd_d.ProcessDataIn.Datatype.SimpleDatatype.bitLength >= 58 And pd_d.ProcessDataIn.Datatype.SimpleDatatype.bitLength < 64) Then
                            With TeststepResult
                                .myErrors += 1
                                .myErrorsMsg += vbNewLine
                                .myErrorsMsg += "  "
                                .myErrorsMsg += xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData[@id=""" & pd_d.id & """]/iodd:ProcessDataIn/iodd:Datatype/iodd:SimpleDatatype", "", "", "")
                                .myErrorsMsg += "error : With ArrayT UIntegerT and IntegerT with bitLength 58 .. 63 are not permitted"
                            End With
                        End If
                End Select
                'ProcessDataOut

                Select Case pd_d.ProcessDataOut.Datatype.xsitype
                    ' The output side repeats the record check independently, so one ProcessData
                    ' entry can contribute errors from both sides.
                    Case "RecordT"
                        If Not IsNothing(pd_d.ProcessDataOut.Datatype.RecordItem) Then
                            For Each ri_d As clsIODD.s_RecordItem In pd_d.ProcessDataOut.Datatype.RecordItem
                                If ri_d.DatatypeRef.datatypeId <> "" Then
                                    Datatype = ""
                                    If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.DatatypeCollection) Then
                                        For Each dt As clsIODD.s_Datatype In D.IOD.ProfileBody.DeviceFunction.DatatypeCollection
                                            If dt.id = ri_d.DatatypeRef.datatypeId Then
                                                Datatype = dt.xsitype
                                                Exit For
                                            End If
                                        Next
                                    End If
                                Else
                                    Datatype = ri_d.SimpleDatatype.xsitype
                                End If
                                Select Case Datatype
                                    Case "StringT", "OctetStringT", "Float32T", "TimeT", "TimeSpanT"
                                        If CType(ri_d.bitOffset, Integer) Mod 8 > 0 Then
                                            With TeststepResult
                                                .myErrors += 1
                                                .myErrorsMsg += vbNewLine
                                                .myErrorsMsg += "  "
                                                ' The location for the output side uses the
                                                ' ProcessDataOut step with the same ProcessData id.
                                                .myErrorsMsg += xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData[@id=""" & pd_d.id & """]/iodd:ProcessDataOut/iodd:Datatype/iodd:RecordItem[@subindex=""" & ri_d.subindex & """]", "", "", "")
                                                .myErrorsMsg += "error : Record shall be designed with byte alignment for StringT, OctetStringT, Float32T, TimeT, TimeSpanT"
                                            End With
                                        End If
                                End Select
                            Next
                        End If
                    Case "ArrayT"
                        ' For example, an output array of inline UIntegerT with bitLength 63 is
                        ' reported, while one with bitLength 64 passes.
                        If pd_d.ProcessDataOut.Datatype.DatatypeRef.datatypeId = "" AndAlso (pd_d.ProcessDataOut.Datatype.SimpleDatatype.xsitype = "IntegerT" Or pd_d.ProcessDataOut.Datatype.SimpleDatatype.xsitype = "UIntegerT") _
                        AndAlso (pd_d.ProcessDataOut.Datatype.SimpleDatatype.bitLength >= 58 And pd_d.ProcessDataOut.Datatype.SimpleDatatype.bitLength < 64) Then
                            With TeststepResult
                                .myErrors += 1
                                .myErrorsMsg += vbNewLine
                                .myErrorsMsg += "  "
                                .myErrorsMsg += xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData[@id=""" & pd_d.id & """]/iodd:ProcessDataOut/iodd:Datatype/iodd:SimpleDatatype", "", "", "")
                                .myErrorsMsg += "error : With ArrayT UIntegerT and IntegerT with bitLength 58 .. 63 are not permitted"
                            End With
                        End If
                End Select
            Next
        End If

        ' The summary is built only after every section has run. With no errors and no warnings,
        ' the accumulated message is replaced by the header plus ok.
        If TeststepResult.myErrors = 0 And TeststepResult.myWarnings = 0 Then
            TeststepResult.myErrorsMsg = TestBezeichnung & "ok"
        Else
            ' A warnings-only result keeps its text behind a warnings header. Any error takes
            ' precedence, and then only the error message gets a header.
            If TeststepResult.myErrors = 0 Then
                TeststepResult.myWarningsMsg = TestBezeichnung & "warnings occured" & TeststepResult.myWarningsMsg
            Else
                ' The header goes in front of the collected error lines, each of which already
                ' starts with a newline and two spaces, so every error appears on its own indented
                ' line.
                TeststepResult.myErrorsMsg = TestBezeichnung & "errors occured" & TeststepResult.myErrorsMsg
            End If
        End If
        ' The caller receives the counts and the composed messages in one value.
        Return TeststepResult

    End Function

End Class
