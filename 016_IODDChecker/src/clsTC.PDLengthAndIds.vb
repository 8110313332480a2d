' Validates the process-data part of a parsed IODD device description held in D. CheckPDLength
' takes one ProcessDataIn or ProcessDataOut and compares its declared bitLength with the size
' derived from its inline or globally referenced datatype, adding errors to a result the caller
' owns. PDUniqueId and PDExistForV_ProcessDataX are standalone test cases: each starts a fresh
' sResult, counts errors, and then puts a label and an ok/warnings/errors summary in front of the
' message. Every error line is built the same way: an XPath to the offending element is passed to
' xlib.GLC over D.XMLstr, and its return value is placed before the error text.
Option Strict Off
Option Explicit On

Partial Public Class clsTC

    ''' <summary>
    ''' Appends to r but never adds the label or summary, so the calling test must do that. PDName
    ''' is the element name, such as ProcessDataIn, and is used both in the XPath and in the message
    ''' text; PD supplies the id that selects the parent ProcessData.
    ''' </summary>
    Private Sub CheckPDLength(ByRef D As clsTestCases.s_GD, ByVal PDName As String, ByVal PD As clsIODD.s_ProcessData, ByVal PDIO As clsIODD.s_ProcessDataIO, ByRef r As clsTestCases.sResult)

        ' A length passes if it is below 16 or a whole number of bytes. For example, 12 passes, 16
        ' and 24 pass, and 20 fails because 20 Mod 8 = 4.
        If Not (PDIO.bitLength < 16 Or PDIO.bitLength Mod 8 = 0) Then   '16..n*8 bits
            r.myErrors += 1
            r.myErrorsMsg &= vbCrLf
            r.myErrorsMsg &= "  "
            ' The XPath picks the PDName child of the ProcessData with this id, and the last
            ' argument names its bitLength attribute as the point to report.
            r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData[@id=""" & PD.id & """]/iodd:" & PDName, "", "", "bitLength")
            r.myErrorsMsg &= "error : " & PDName & ": length of processdata shall be 0..15 or n*8"
        End If

        '.Datatype in PDxx
        If (PDIO.DatatypeRef.datatypeId = "") Then

            ' An empty DatatypeRef id means the datatype is defined inline, so its xsitype decides
            ' how the expected size is derived.
            Select Case PDIO.Datatype.xsitype

                Case "RecordT"
                    ' A record is not summed from its members here; only its own declared
                    ' bitLength is compared.
                    If (PDIO.bitLength <> PDIO.Datatype.bitLength) Then
                        r.myErrors += 1
                        r.myErrorsMsg &= vbCrLf
                        r.myErrorsMsg &= "  "
                        r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData[@id=""" & PD.id & """]/iodd:" & PDName, "", "", "bitLength")
                        r.myErrorsMsg &= "error : " & PDName & ": bitLength doesn't match to the bitLength of RecordT"
                    End If

                Case "ArrayT"

                    ' An inline array whose element type is also inline gets its expected size as
                    ' element size times count.
                    If (PDIO.Datatype.DatatypeRef.datatypeId = "") Then
                        ' For example, an 8-bit element with count 4 expects a bitLength of 32.
                        ' Any other value is reported.
                        If (PDIO.bitLength <> GetSimpleDataTypeBitlength(PDIO.Datatype.SimpleDatatype.xsitype, PDIO.Datatype.SimpleDatatype.bitLength, PDIO.Datatype.SimpleDatatype.fixedLength) * PDIO.Datatype.count) Then
                            r.myErrors += 1
                            r.myErrorsMsg &= vbCrLf
                            r.myErrorsMsg &= "  "
                            r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData[@id=""" & PD.id & """]/iodd:" & PDName, "", "", "bitLength")
                            r.myErrorsMsg &= "error : " & PDName & ": bitLength doesn't match to the calculated bitLength"
                        End If
                    Else
                        'cross check in global datatype
                        Dim gdt As clsIODD.s_Datatype
                        Dim sizeGdt As Integer

                        ' The element type is looked up by id in the global DatatypeCollection. If
                        ' the collection is Nothing, or no id matches, nothing is checked and no
                        ' error is raised.
                        If (Not IsNothing(D.IOD.ProfileBody.DeviceFunction.DatatypeCollection)) Then
                            For Each gdt In D.IOD.ProfileBody.DeviceFunction.DatatypeCollection
                                ' The loop does not stop at the first match, so each global
                                ' datatype with the same id is compared and can add its own error.
                                If gdt.id = PDIO.Datatype.DatatypeRef.datatypeId Then
                                    sizeGdt = GetSimpleDataTypeBitlength(gdt.xsitype, gdt.bitLength, gdt.fixedLength)
                                    If PDIO.bitLength <> sizeGdt * PDIO.Datatype.count Then
                                        r.myErrors += 1
                                        r.myErrorsMsg &= vbCrLf
                                        r.myErrorsMsg &= "  "
                                        r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData[@id=""" & PD.id & """]/iodd:" & PDName, "", "", "bitLength")
                                        r.myErrorsMsg &= "error : " & PDName & ": bitLength doesn't match to the calculated bitLength"
                                    End If
                                End If
                            Next
                        End If

                    End If

                Case Else
                    ' For simple types, GetSimpleDataTypeBitlength derives the size from xsitype,
                    ' bitLength and fixedLength, and the declared length must equal it exactly.
                    If (PDIO.bitLength <> GetSimpleDataTypeBitlength(PDIO.Datatype.xsitype, PDIO.Datatype.bitLength, PDIO.Datatype.fixedLength)) Then
                        r.myErrors += 1
                        r.myErrorsMsg &= vbCrLf
                        r.myErrorsMsg &= "  "
                        r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData[@id=""" & PD.id & """]/iodd:" & PDName, "", "", "bitLength")
                        r.myErrorsMsg &= "error : " & PDName & ": bitLength doesn't match to the calculated bitLength"
                    End If

            End Select
        Else

            'cross check in global datatype
            Dim DT As clsIODD.s_Datatype
            Dim DT1 As clsIODD.s_Datatype
            Dim sizeDT As Integer

            ' Referenced datatype: the same three cases (record, array, simple) are applied to the
            ' matching global definition instead of an inline one. An unresolved reference passes
            ' silently.
            If (Not IsNothing(D.IOD.ProfileBody.DeviceFunction.DatatypeCollection)) Then
                For Each DT In D.IOD.ProfileBody.DeviceFunction.DatatypeCollection
                    If DT.id = PDIO.DatatypeRef.datatypeId Then
                        Select Case DT.xsitype
                            Case "RecordT"
                                If PDIO.bitLength <> DT.bitLength Then
                                    r.myErrors += 1
                                    r.myErrorsMsg &= vbCrLf
                                    r.myErrorsMsg &= "  "
                                    r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData[@id=""" & PD.id & """]/iodd:" & PDName, "", "", "bitLength")
                                    r.myErrorsMsg &= "error : " & PDName & ": bitLength doesn't match to the bitLength of RecordT"
                                End If
                            Case "ArrayT"
                                ' The global array's element type may again be inline or a further
                                ' reference, so one more level of lookup may be needed.
                                If (DT.DatatypeRef.datatypeId = "") Then
                                    'inline type definition
                                    If (PDIO.bitLength <> GetSimpleDataTypeBitlength(DT.SimpleDatatype.xsitype, DT.SimpleDatatype.bitLength, DT.SimpleDatatype.fixedLength) * DT.count) Then
                                        r.myErrors += 1
                                        r.myErrorsMsg &= vbCrLf
                                        r.myErrorsMsg &= "  "
                                        r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData[@id=""" & PD.id & """]/iodd:" & PDName, "", "", "bitLength")
                                        r.myErrorsMsg &= "error : " & PDName & ": bitLength doesn't match to the calculated bitLength"
                                    End If
                                Else
                                    'cross check in global datatype
                                    If (Not IsNothing(D.IOD.ProfileBody.DeviceFunction.DatatypeCollection)) Then
                                        ' A second loop variable is used because DT still holds
                                        ' the outer array definition, which supplies count.
                                        For Each DT1 In D.IOD.ProfileBody.DeviceFunction.DatatypeCollection
                                            If DT1.id = DT.DatatypeRef.datatypeId Then
                                                sizeDT = GetSimpleDataTypeBitlength(DT1.xsitype, DT1.bitLength, DT1.fixedLength)
                                                If PDIO.bitLength <> sizeDT * DT.count Then  'bitLength=atomicsize * count
                                                    r.myErrors += 1
                                                    r.myErrorsMsg &= vbCrLf
                                                    r.myErrorsMsg &= "  "
                                                    r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData[@id=""" & PD.id & """]/iodd:" & PDName, "", "", "bitLength")
                                                    r.myErrorsMsg &= "error : " & PDName & ": bitLength doesn't match to the calculated bitLength"
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            Case Else
                                If PDIO.bitLength <> GetSimpleDataTypeBitlength(DT.xsitype, DT.bitLength, DT.fixedLength) Then
                                    r.myErrors += 1
                                    r.myErrorsMsg &= vbCrLf
                                    r.myErrorsMsg &= "  "
                                    r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData[@id=""" & PD.id & """]/iodd:" & PDName, "", "", "bitLength")
                                    r.myErrorsMsg &= "error : " & PDName & ": bitLength doesn't match to the calculated bitLength"
                                End If

                        End Select
                    End If
                Next
            End If
        End If
    End Sub

    Public Function PDUniqueId(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult

        Dim result As New clsTestCases.sResult
        Dim label As String
        Dim PD As clsIODD.s_ProcessData
        ' Declaring the upper bound as -1 gives a zero-length array, so Ids.Length starts at 0 and
        ' the grow-by-one pattern below works from the first id.
        Dim Ids(-1) As String
        Dim dupFlag As Boolean
        Dim i, j As Integer

        label = "test case : ""ProcessData Id Namespace"" : "

        If (Not IsNothing(D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection)) Then
            For Each PD In D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection

                'PD id
                If (PD.id = "") Then
                    result.myErrors += 1
                    result.myErrorsMsg &= vbCrLf
                    result.myErrorsMsg &= "  "
                    ' With no id to locate the element, the XPath selects a ProcessData whose id
                    ' attribute is empty.
                    result.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData[@id=""""]", "", "", "")
                    result.myErrorsMsg &= "error : ProcessData must have an id"
                Else
                    ' Since the upper bound becomes the old length, the array grows by exactly one
                    ' slot, and the new id goes into the last index.
                    ReDim Preserve Ids(Ids.Length)
                    Ids(Ids.Length - 1) = PD.id
                End If
                'PDIN id
                If (PD.ProcessDataIn.bitLength > 0) Then
                    ' An id is required and collected only when the part has a positive bitLength;
                    ' zero-length parts are ignored entirely.
                    If (PD.ProcessDataIn.id = "") Then
                        result.myErrors += 1
                        result.myErrorsMsg &= vbCrLf
                        result.myErrorsMsg &= "  "
                        result.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData[@id=""" & PD.id & """]/iodd:ProcessDataIn", "", "", "")
                        result.myErrorsMsg &= "error : ProcessDataIn must have an id"
                    Else
                        ReDim Preserve Ids(Ids.Length)
                        Ids(Ids.Length - 1) = PD.ProcessDataIn.id
                    End If
                End If
                'PDOUT id
                If (PD.ProcessDataOut.bitLength > 0) Then
                    If (PD.ProcessDataOut.id = "") Then
                        result.myErrors += 1
                        result.myErrorsMsg &= vbCrLf
                        result.myErrorsMsg &= "  "
                        result.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData[@id=""" & PD.id & """]/iodd:ProcessDataOut", "", "", "")
                        result.myErrorsMsg &= "error : ProcessDataOut must have an id"
                    Else
                        ReDim Preserve Ids(Ids.Length)
                        Ids(Ids.Length - 1) = PD.ProcessDataOut.id
                    End If
                End If

            Next
        End If

        '//////////////////////////////////////
        '   check if any id is defined more the once
        '//////////////////////////////////////

        dupFlag = False
        ' All ProcessData, ProcessDataIn and ProcessDataOut ids share one namespace, and every
        ' pair is compared. For example, with ids P1, In1, P1, the match is i=0, j=2. Empty ids
        ' were never collected, so missing ids cannot count as duplicates.
        For i = 0 To Ids.Length - 1
            For j = 0 To Ids.Length - 1
                If i <> j Then
                    If (Ids(i) = Ids(j)) Then
                        dupFlag = True
                        Exit For
                    End If
                End If
            Next
            If dupFlag Then
                ' The search ends at the first duplicate, so one error is reported no matter how
                ' many ids repeat.
                Exit For
            End If
        Next

        If (dupFlag) Then
            result.myErrors += 1
            result.myErrorsMsg &= vbCrLf
            result.myErrorsMsg &= "  "
            result.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection", "", "", "")
            result.myErrorsMsg &= "error : Id of ProcessData, ProcessDataIn, ProcessDataOut not unique"
        End If


        ' On success the whole message is replaced by label plus ok. Otherwise the label and
        ' status are put in front of the accumulated detail lines, which already start with a line
        ' break.
        If result.myErrors = 0 And result.myWarnings = 0 Then
            result.myErrorsMsg = label & "ok"
        ElseIf result.myErrors = 0 Then
            result.myWarningsMsg = label & "warnings occured" & result.myWarningsMsg
        Else
            result.myErrorsMsg = label & "errors occured" & result.myErrorsMsg
        End If

        ' Assigning to the function name sets the return value.
        PDUniqueId = result

    End Function

    Public Function PDExistForV_ProcessDataX(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult

        Dim result As New clsTestCases.sResult
        Dim label As String
        Dim PD As clsIODD.s_ProcessData
        Dim PDIn, PDOut As Boolean
        Dim V As clsIODD.s_StdVariableRef

        label = "test case : ""ProcessData and V_ProcessDataInput/Output"" : "

        PDIn = False
        PDOut = False
        If (Not IsNothing(D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection)) Then
            For Each PD In D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection
                ' Val converts bitLength to a number. The flags are set if any ProcessData in the
                ' collection has nonzero input or output, not per entry.
                If Val(PD.ProcessDataIn.bitLength) > 0 Then
                    PDIn = True
                End If
                If Val(PD.ProcessDataOut.bitLength) > 0 Then
                    PDOut = True
                End If
            Next

        End If

        ' StdVariableRef is optional in the description, so a missing collection means no
        ' references to check.
        If (Not IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef)) Then    'optional

            For Each V In D.IOD.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef
                ' Only the exact ids V_ProcessDataInput and V_ProcessDataOutput are tested. Each
                ' matching reference without the corresponding process data adds one error.
                If V.id = "V_ProcessDataInput" And PDIn = False Then
                    result.myErrors += 1
                    result.myErrorsMsg &= vbCrLf
                    result.myErrorsMsg &= "  "
                    result.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & V.id & """]", "", "", "")
                    result.myErrorsMsg &= "error : V_ProcessDataInput defined without ProcessDataIn"
                End If

                ' Uses the output flag the same way the input flag is used above.
                If V.id = "V_ProcessDataOutput" And PDOut = False Then
                    result.myErrors += 1
                    result.myErrorsMsg &= vbCrLf
                    result.myErrorsMsg &= "  "
                    result.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & V.id & """]", "", "", "")
                    result.myErrorsMsg &= "error : V_ProcessDataOutput defined without ProcessDataOut"
                End If

            Next
        End If

        ' Same summary rule as in PDUniqueId: ok replaces the message, and otherwise the label is
        ' placed in front of the details.
        If result.myErrors = 0 And result.myWarnings = 0 Then
            result.myErrorsMsg = label & "ok"
        ElseIf result.myErrors = 0 Then
            result.myWarningsMsg = label & "warnings occured" & result.myWarningsMsg
        Else
            result.myErrorsMsg = label & "errors occured" & result.myErrorsMsg
        End If

        ' Returns the result through the function name, just as PDUniqueId does.
        PDExistForV_ProcessDataX = result

    End Function


End Class
