' Checks a device description against the standard definitions held in D.IODStdDef: standard
' variable references, standard error type references, and device events. Each public function
' builds its own sResult. For each finding it adds one to myErrors or myWarnings and appends a new
' indented line: location text from xlib.GLC followed by the message. It then puts a summary
' header in front of the collected text. StdDefRef reads both the raw XML (D.XMLstr through xlib)
' and the parsed model D.IOD. It hands SingleValue checks to CheckSingleValueV_SystemCommand,
' which writes into the same result passed ByRef.
Imports System.Xml.XPath
Imports System.Xml.Schema
Imports System.Reflection

Imports IODDChecker.clsTestCases.sResult

Partial Public Class clsTC



    ''' <summary>
    ''' Makes two passes. The first walks every variable of the standard definitions, finds the XML
    ''' StdVariableRef with the same id and applies the rules chosen by that id; an unreferenced
    ''' variable is checked for being mandatory or having its index taken. The second pass reports
    ''' any StdVariableRef whose id is not a standard variable.
    ''' </summary>
    Public Function StdDefRef(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult

        Dim r As New clsTestCases.sResult
        ' The prefix is used only at the end, when the summary header is written.
        Dim mStr = "test case : ""StdVariableRef"" : "

        ' Computed once; it feeds both the mandatory-variable rule and the V_SystemCommand rule
        ' after the loop.
        Dim HasISDU = CheckISDU(D)

        ' Set only when a V_SystemCommand reference is found, and read by the mandatory check
        ' after the loop.
        Dim bfound As Boolean = False

        For Each s In D.IODStdDef.VariableCollection.Variable

            Dim i = "IODevice\ProfileBody\DeviceFunction\VariableCollection\StdVariableRef"
            ' The number of StdVariableRef elements in the XML is counted again for each standard
            ' variable. The path uses the backslash form that xlib expects here, not the XPath
            ' form used for GLC.
            Dim n = xlib.XmlGetNumberOfElements(D.XMLstr, i)

            ' b tells the code after the inner loop whether the XML references this standard
            ' variable at all.
            Dim b = False
            For j = 0 To n - 1
                ' Addresses the j-th element, e.g. j=2 gives "...\StdVariableRef(2)", so its id
                ' attribute can be read.
                i = "IODevice\ProfileBody\DeviceFunction\VariableCollection\StdVariableRef(" & CStr(j) & ")"
                Dim id = xlib.XmlGetValue(D.XMLstr, i, "id")
                If id = s.id Then
                    b = True
                    ' Takes the parsed counterpart of the XML element with the same id. If no
                    ' parsed entry matches, vref stays a new empty structure with a Nothing id. In
                    ' that case the DirectParameters and DeviceAccessLocks branches, which need
                    ' vref.id = id, are skipped and the Else branch runs.
                    Dim vref As New clsIODD.s_StdVariableRef
                    For k = 0 To D.IOD.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef.Length - 1
                        If D.IOD.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(k).id = id Then
                            vref = D.IOD.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef(k)
                            Exit For
                        End If
                    Next


                    ' The branches are tested in order and only the first matching id is handled.
                    If id = "V_ApplicationSpecificTag" Then
                        'ApplicationSpecifictag shall have a fixedRestrictionLength > 15
                        Dim strFixedLengthRestriction = xlib.XmlGetValue(D.XMLstr, i, "fixedLengthRestriction")
                        ' A missing attribute is not checked. Val turns the text into a number:
                        ' "12" gives 12 and is reported, "16" passes, and text with no leading
                        ' number gives 0 and is reported.
                        If strFixedLengthRestriction = "" Then
                            'nothing to check
                        ElseIf Val(strFixedLengthRestriction) < 16 Then
                            r.myErrors += 1 : r.myErrorsMsg &= vbCrLf : r.myErrorsMsg &= "  "
                            r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef", "id", s.id, "fixedLengthRestriction")
                            r.myErrorsMsg &= "error : V_ApplicationSpecificTag @fixedLengthRestriction shall be > 15"
                        End If

                    ElseIf id = "V_SystemCommand" Then
                        'SystemCommand
                        bfound = True
                        ' For V_SystemCommand, the reference's own StdSingleValueRef and
                        ' SingleValue arrays are checked against the standard command values.
                        Me.CheckSingleValueV_SystemCommand(D, id, vref.StdSingleValueRef, vref.SingleValue, r)


                    ElseIf (vref.id = "V_DirectParameters_1") And (id = "V_DirectParameters_1") Then
                        'check for standard SingleValues, ValueRange, StdValueRangeRef

                        If IsNothing(vref.StdRecordItemRef) Then
                            'already reported
                        Else
                            ' Only subindex 16 may carry value definitions, and it is checked with
                            ' the SystemCommand rules. On any other subindex, a SingleValue,
                            ' ValueRange or reference to either is an error. Because of the
                            ' ElseIf, such an item is not also reported for a missing
                            ' defaultValue.
                            For Each w In vref.StdRecordItemRef
                                If w.subindex = 16 Then 'V_SystemCommand
                                    Me.CheckSingleValueV_SystemCommand(D, id, w.StdSingleValueRef, w.SingleValue, r)
                                ElseIf (Not IsNothing(w.SingleValue)) Or (Not IsNothing(w.ValueRange)) Or (Not IsNothing(w.StdValueRangeRef)) Or (Not IsNothing(w.StdSingleValueRef)) Then
                                    r.myErrors += 1 : r.myErrorsMsg &= vbCrLf : r.myErrorsMsg &= "  "
                                    ' The XPath selects the item by variable id and subindex, e.g.
                                    ' subindex 5 gives [@subindex="5"].
                                    r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & id & """]/iodd:StdRecordItemRef[@subindex=""" & CStr(w.subindex) & """]", "", "", "")
                                    r.myErrorsMsg &= "error : StdRecordItemRef with definition or reference of singeValue or ValueRange are only allowed with subindex 16 (SystemCommand)"
                                ElseIf IsNothing(w.defaultValue) Then
                                    r.myErrors += 1 : r.myErrorsMsg &= vbCrLf : r.myErrorsMsg &= "  "
                                    r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & id & """]/iodd:StdRecordItemRef[@subindex=""" & CStr(w.subindex) & """]", "", "", "")
                                    r.myErrorsMsg &= "error : StdRecordItemRef shall have a defaultValue or shall be deleted"
                                End If
                            Next


                        End If

                    ElseIf (vref.id = "V_DirectParameters_2") And (id = "V_DirectParameters_2") Then
                        'check for standard SingleValues
                        If IsNothing(vref.StdRecordItemRef) Then
                            'already reported
                        Else
                            ' Every record item is run through the SystemCommand value rules. The
                            ' id passed here matches no named case in the helper, so its location
                            ' paths begin at "/iodd:StdSingleValueRef".
                            For Each w In vref.StdRecordItemRef
                                Me.CheckSingleValueV_SystemCommand(D, id, w.StdSingleValueRef, w.SingleValue, r)
                            Next
                        End If
                    ElseIf (vref.id = "V_DeviceAccessLocks") And (id = "V_DeviceAccessLocks") Then
                        'check for defaultValue and (no) singleValue or ValueRange
                        If IsNothing(vref.StdRecordItemRef) Then
                            'already reported
                        Else
                            ' The two checks are separate Ifs, so one item can produce two errors:
                            ' one for value definitions and one for a missing defaultValue.
                            For Each w In vref.StdRecordItemRef
                                If (Not IsNothing(w.SingleValue)) Or (Not IsNothing(w.StdSingleValueRef)) Or (Not IsNothing(w.ValueRange)) Or (Not IsNothing(w.StdValueRangeRef)) Then
                                    r.myErrors += 1 : r.myErrorsMsg &= vbCrLf : r.myErrorsMsg &= "  "
                                    r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & id & """]/iodd:StdRecordItemRef[@subindex=""" & CStr(w.subindex) & """]", "", "", "")
                                    r.myErrorsMsg &= "error : SingleValue or ValueRange not allowed"
                                End If
                                If IsNothing(w.defaultValue) Then
                                    r.myErrors += 1 : r.myErrorsMsg &= vbCrLf : r.myErrorsMsg &= "  "
                                    r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & id & """]/iodd:StdRecordItemRef[@subindex=""" & CStr(w.subindex) & """]", "", "", "")
                                    r.myErrorsMsg &= "error : defaultValue should be defined"
                                End If
                            Next
                        End If
                    Else
                        ' Any other standard variable may have neither record item references nor
                        ' value definitions. Each of the two rules adds its own error.
                        If Not IsNothing(vref.StdRecordItemRef) Then
                            'StdRedordItemRef is not allowed
                            r.myErrors += 1 : r.myErrorsMsg &= vbCrLf : r.myErrorsMsg &= "  "
                            r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & id & """]/iodd:StdRecordItemRef", "", "", "")
                            r.myErrorsMsg &= "error : StdRecordItemRef not allowed"
                        End If

                        If (Not IsNothing(vref.SingleValue)) Or _
                            (Not IsNothing(vref.StdSingleValueRef)) Or _
                            (Not IsNothing(vref.ValueRange)) Or _
                            (Not IsNothing(vref.StdValueRangeRef)) Then
                            'SignleValue ord ValueRange not allowed
                            r.myErrors += 1 : r.myErrorsMsg &= vbCrLf : r.myErrorsMsg &= "  "
                            r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & id & """]", "", "", "")
                            r.myErrorsMsg &= "error : SingleValue or ValueRange not allowed"
                        End If
                    End If
                    ' Only the first XML element with this id is examined; further elements with
                    ' the same id are not visited.
                    Exit For
                End If
            Next
            ' For an unreferenced variable: if it is mandatory and its index is below 2, it is
            ' always required. A mandatory variable with a higher index, e.g. 16, is required only
            ' when HasISDU is true. Otherwise a device Variable using the same index is reported.
            If Not b Then
                'Variable not referenced
                'is id reserved?
                If s.mandatory And (s.index < 2 Or HasISDU) Then
                    r.myErrors += 1 : r.myErrorsMsg &= vbCrLf : r.myErrorsMsg &= "  "
                    r.myErrorsMsg &= "error : StdVariableRef id=" & s.id & " is missing"
                ElseIf Not IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable) Then
                    Dim f = False
                    For Each v In D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable
                        If v.index = s.index Then
                            f = True : Exit For
                        End If
                    Next
                    If f Then
                        r.myErrors += 1 : r.myErrorsMsg &= vbCrLf : r.myErrorsMsg &= "  "
                        r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:Variable", "index", s.index.ToString, "index")

                        r.myErrorsMsg &= "error : index " & s.index & " is reserved for StdVariableRef id=" & s.id
                    End If
                End If
            End If

        Next

        ' True if either the blockParameter or the dataStorage feature flag is set.
        Dim hasBlock = (D.IOD.ProfileBody.DeviceFunction.Features.blockParameter Or D.IOD.ProfileBody.DeviceFunction.Features.dataStorage)

        ' All three conditions must hold: ISDU present, a block or data storage feature, and no
        ' V_SystemCommand reference found in the first pass.
        If HasISDU And hasBlock And (Not bfound) Then
            'SystemCommand mandatory if ISDU supported
            r.myErrors += 1 : r.myErrorsMsg &= vbCrLf : r.myErrorsMsg &= "  "
            r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef", "", "", "")

            r.myErrorsMsg &= "error : V_SystemCommand is mandatory for devices supporting ISDU"
        End If

        ' Reverse check: each referenced id must exist among the standard variables. A Nothing
        ' array means no references, so nothing is reported.
        If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef) Then
            For Each s In D.IOD.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef
                Dim b = False : For Each s2 In D.IODStdDef.VariableCollection.Variable
                    If s2.id = s.id Then
                        b = True : Exit For
                    End If
                Next
                If Not b Then
                    r.myErrors += 1 : r.myErrorsMsg &= vbCrLf : r.myErrorsMsg &= "  "
                    r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef", "id", s.id.ToString, "id")
                    r.myErrorsMsg &= "error : id=" & s.id & " is not a standard variable"
                End If
            Next
        End If

        ' With no errors and no warnings, myErrorsMsg becomes just "ok". With warnings only, the
        ' header goes in front of myWarningsMsg. With errors, the header goes in front of
        ' myErrorsMsg, and any warning lines stay without a header.
        If (r.myErrors = 0 And r.myWarnings = 0) Then
            r.myErrorsMsg = mStr & "ok"
        ElseIf r.myErrors = 0 Then
            r.myWarningsMsg = mStr & "warnings occured" & r.myWarningsMsg
        Else
            r.myErrorsMsg = mStr & "errors occured" & r.myErrorsMsg
        End If

        Return r
    End Function

    ''' <summary>
    ''' Checks value references and value definitions against the standard SystemCommand datatype.
    ''' Either array may be Nothing, in which case its check is skipped. Findings are added to the
    ''' caller's r.
    ''' </summary>
    Private Sub CheckSingleValueV_SystemCommand(ByRef D As clsTestCases.s_GD, ByVal vid As String, ByRef StdSVRef() As clsIODD.s_StdSingleValueRef, ByRef SV() As clsIODD.s_SingleValue, ByRef r As clsTestCases.sResult)

        'based on V_SystemCommand

        Dim dt As New clsIODD.s_Datatype

        ' There is no Exit For, so if several datatypes have this id the last one is kept.
        For i = 0 To D.IODStdDef.DatatypeCollection.Length - 1
            If D.IODStdDef.DatatypeCollection(i).id = "STD_D_SystemCommand" Then
                dt = D.IODStdDef.DatatypeCollection(i)
            End If
        Next
        Dim xpath As String

        ' Picks the XPath prefix for the location text. Any other vid gives an empty prefix.
        Select Case vid
            Case "V_SystemCommand" : xpath = "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef"
            Case "V_DirectParameters_1" : xpath = "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef/iodd:StdRecordItemRef"
            Case Else
                xpath = ""
        End Select

        If Not IsNothing(StdSVRef) Then
            For Each stdSv In StdSVRef
                Dim bfound = False
                ' A reference is valid if its value equals any SingleValue of the standard
                ' datatype; all values are compared even after a match.
                For Each v In dt.SingleValue
                    If v.value = stdSv.value Then
                        bfound = True
                    End If
                Next
                If Not bfound Then
                    r.myErrors += 1 : r.myErrorsMsg &= vbCrLf : r.myErrorsMsg &= "  "
                    r.myErrorsMsg &= xlib.GLC(D.XMLstr, xpath & "/iodd:StdSingleValueRef", "value", stdSv.value, "")

                    r.myErrorsMsg &= "error : StdVSingleValueRef : SingleValue is not existing"
                End If
            Next
        End If
        If Not IsNothing(SV) Then
            For Each sValue In SV
                ' Val gives a Double, so the ranges are inclusive bounds. For example, "40" is
                ' reserved (error), "100" is a profile value (warning), "129" must use
                ' StdSingleValueRef (error) and "200" is accepted. Values matching no case, such
                ' as 300 or 63.5, add nothing.
                Select Case Val(sValue.value)
                    Case 0.0 To 63.0, 131.0 To 159.0
                        r.myErrors += 1 : r.myErrorsMsg &= vbCrLf : r.myErrorsMsg &= "  "
                        r.myErrorsMsg &= xlib.GLC(D.XMLstr, xpath & "/iodd:SingleValue", "value", sValue.value, "")
                        r.myErrorsMsg &= "error : SingleValue is reserved"
                    Case 64.0 To 127.0
                        r.myWarnings += 1 : r.myWarningsMsg &= vbCrLf : r.myWarningsMsg &= "  "
                        r.myWarningsMsg &= xlib.GLC(D.XMLstr, xpath & "/iodd:SingleValue", "value", sValue.value, "")
                        r.myWarningsMsg &= "Warning : SingleValue is reserved for profiles. . Take care, that the command is defined within a profile released by the IO-Link Community."
                    Case 128.0 To 130.0
                        r.myErrors += 1 : r.myErrorsMsg &= vbCrLf : r.myErrorsMsg &= "  "
                        r.myErrorsMsg &= xlib.GLC(D.XMLstr, xpath & "/iodd:SingleValue", "value", sValue.value, "")
                        r.myErrorsMsg &= "error : SingleValue is defined in StandardDefinitions. Please use StdSingleValueRef"
                    Case 160.0 To 255.0 'nothing
                End Select
            Next
        End If

    End Sub

    ''' <summary>
    ''' Each StdErrorTypeRef is valid only if some standard ErrorType has the same additionalCode.
    ''' No other attribute is compared.
    ''' </summary>
    Public Function ErrorTypeCollection(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult

        Dim r As New clsTestCases.sResult
        Dim mStr = "test case : ""ErrorTypeCollection"" : "
        ' A Nothing array means no references, so the test ends as "ok" unless something else is
        ' recorded.
        If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.ErrorTypeCollection.StdErrorTypeRef) Then
            For Each e In D.IOD.ProfileBody.DeviceFunction.ErrorTypeCollection.StdErrorTypeRef
                Dim b = False
                For Each s In D.IODStdDef.ErrorTypeCollection.ErrorType
                    If e.additionalCode = s.additionalCode Then
                        b = True
                        Exit For
                    End If
                Next
                If Not b Then
                    r.myErrors += 1 : r.myErrorsMsg &= vbCrLf : r.myErrorsMsg &= "  "
                    r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ErrorTypeCollection/iodd:StdErrorTypeRef", "additionalCode", e.additionalCode.ToString, "")
                    r.myErrorsMsg &= "error : No standard error type with @additionalCode='" & e.additionalCode & "'"
                End If
            Next
        End If
        If (r.myErrors = 0 And r.myWarnings = 0) Then
            r.myErrorsMsg = mStr & "ok"
        ElseIf r.myErrors = 0 Then
            r.myWarningsMsg = mStr & "warnings occured" & r.myWarningsMsg
        Else
            r.myErrorsMsg = mStr & "errors occured" & r.myErrorsMsg
        End If

        Return r
    End Function

    ''' <summary>
    ''' Checks events in two parts. Each StdEventRef code must exist among the standard events, and
    ''' each device-defined Event code must lie in an allowed range.
    ''' </summary>
    Public Function EventCollection(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult

        Dim r As New clsTestCases.sResult
        Dim mStr = "test case : ""EventCollection"" : "
        If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.EventCollection.StdEventRef) Then
            For Each e In D.IOD.ProfileBody.DeviceFunction.EventCollection.StdEventRef
                Dim b = False
                For Each s In D.IODStdDef.EventCollection._Event
                    If s.code = e.code Then
                        b = True
                        Exit For
                    End If
                Next
                If Not b Then
                    r.myErrors += 1 : r.myErrorsMsg &= vbCrLf : r.myErrorsMsg &= "  "
                    r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:EventCollection/iodd:StdEventRef", "code", e.code.ToString, "")
                    r.myErrorsMsg &= "error : No standard event with @code='" & e.code & "'"
                End If
            Next
        End If
        ' Device events are judged by code range only and are not compared with the standard list.
        If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.EventCollection._Event) Then
            For Each s In D.IOD.ProfileBody.DeviceFunction.EventCollection._Event
                ' Codes 6144–6399 and 36000–36351 pass, 45056–49151 give a warning, and every
                ' other code is an error. For example, 40000 falls between the allowed and profile
                ' ranges and is reported as an error.
                If (s.code >= 6144 And s.code <= 6399) Or (s.code >= 36000 And s.code <= 36351) Then
                    'allowed
                ElseIf s.code >= 45056 And s.code <= 49151 Then
                    r.myWarnings += 1 : r.myWarningsMsg &= vbCrLf : r.myWarningsMsg &= "  "
                    r.myWarningsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:EventCollection/iodd:Event", "code", s.code.ToString, "")
                    r.myWarningsMsg &= "warning : Event @code='" & s.code & "' reserved for Profiles."
                Else
                    r.myErrors += 1 : r.myErrorsMsg &= vbCrLf : r.myErrorsMsg &= "  "
                    r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:EventCollection/iodd:Event", "code", s.code.ToString, "")
                    r.myErrorsMsg &= "error : Event @code='" & s.code & "' not allowed. Only 6144-6399 and 36000-36351 are allowed."
                End If
            Next
        End If
        ' The same summary logic as in StdDefRef: the header goes in front of the error text if
        ' there are errors, otherwise in front of the warning text, or the result becomes "ok".
        If (r.myErrors = 0 And r.myWarnings = 0) Then
            r.myErrorsMsg = mStr & "ok"
        ElseIf r.myErrors = 0 Then
            r.myWarningsMsg = mStr & "warnings occured" & r.myWarningsMsg
        Else
            r.myErrorsMsg = mStr & "errors occured" & r.myErrorsMsg
        End If


        Return r
    End Function

End Class
