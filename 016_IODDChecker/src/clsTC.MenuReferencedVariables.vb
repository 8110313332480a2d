' Checks how the menus of an IODD user interface refer to variables, and returns error and warning
' counts with located messages in a clsTestCases.sResult. MenuReferencedVariables walks each
' menu's RecordItemRef and VariableRef entries and resolves each one through GetVariableUFromRef.
' For the ProcessData union variables it matches the reference against entries of
' ProcessDataCollection, narrowed by the conditions that parent menus place on the ProcessData
' condition variable. GetMenuConditionValueAccordingPDCondition gathers those conditions: its
' recursive helper climbs the MenuRef links and marks a chain as never shown when two levels ask
' for different values. The two GetGLC helpers raise a counter and append an XPath-located line,
' and the caller then appends its message text. AccessRightRestriction walks the same references
' and passes each menu restriction and the variable's access rights to AccessRightRestrictionTest.
Partial Public Class clsTC

    ''' <summary>
    ''' Errors and warnings are counted in r as they are found, and a title line is put in front
    ''' only at the end. D carries both the parsed IODD (D.IOD) and its XML text (D.XMLstr), which
    ''' is used to locate each finding.
    ''' </summary>
    Public Function MenuReferencedVariables(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult
        Dim r As New clsTestCases.sResult
        Const myTitle As String = "test case : ""Menu references"" : "
        Dim myVarU As clsIODD.s_VariableU
        Dim myVarPD As clsIODD.s_VariableU

        ' Every menu is visited once. Record item references are checked first and then variable
        ' references, so messages for one menu appear in that order.
        For Each Menu As clsIODD.s_Menu In D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection
            If Not IsNothing(Menu.RecordItemRef) Then
                For Each VRef As clsIODD.s_UIRecordItemRef In Menu.RecordItemRef
                    ' The first lookup uses subindex 0 to get the whole variable, so its datatype
                    ' decides which rule applies. A second lookup fetches the record item.
                    myVarU = GetVariableUFromRef(D, VRef.variableId, 0)
                    If myVarU.Datatype.xsitype = "RecordT" Then
                        myVarU = GetVariableUFromRef(D, VRef.variableId, VRef.subindex)
                        ' The code treats a returned subindex of 0 as a failed item lookup. GetGLC
                        ' appends the location first, and the error text follows it on the same
                        ' line.
                        If myVarU.subindex = 0 Then
                            MenuReferencedVariables_GetGLC(D, Menu, VRef, r)
                            r.myErrorsMsg &= "error : subindex " & VRef.subindex & " not found"
                        End If
                    ElseIf myVarU.Datatype.xsitype = "ProcessDataInUnionT" Or myVarU.Datatype.xsitype = "ProcessDataOutUnionT" Then
                        ' Union-typed references are accepted only for these two fixed variable
                        ' ids; any other id falls through to the error below.
                        If myVarU.id = "V_ProcessDataInput" Or myVarU.id = "V_ProcessDataOutput" Then
                            'get condition for PD, only first is taken into account
                            Dim mcValue() As s_MCValue
                            ' Only the condition of element 0 of ProcessDataCollection is read, so
                            ' the collection must hold at least one entry.
                            Dim cPD As clsIODD.s_Condition = D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection(0).Condition
                            ' This starts mcValue as an empty array rather than Nothing. Without
                            ' it, mcValue.Length would throw whenever the ProcessData condition
                            ' has no variableId.
                            ReDim mcValue(-1)
                            If cPD.variableId <> "" Then
                                mcValue = GetMenuConditionValueAccordingPDCondition(D, Menu, cPD)
                            End If
                            'define all condition, if no condition are defined for this variable
                            If mcValue.Length = 0 Then
                                ' No parent menu limits the ProcessData condition, so one
                                ' synthetic "all" entry makes the loop below check every
                                ' ProcessData.
                                ReDim mcValue(0)
                                mcValue(0).result = e_MCResult.all
                            End If

                            ' Each gathered entry is handled on its own, so a menu reached through
                            ' several parents may be checked, and may report, more than once.
                            For Each mc As s_MCValue In mcValue
                                Select Case mc.result
                                    Case e_MCResult.all
                                        ' Only subindexPDfound decides the outcome: one matching
                                        ' ProcessData is enough to avoid the error after the loop.
                                        Dim subindexPDfound As Boolean = False
                                        Dim subindexPDnotfound As Boolean = False
                                        ' The In or Out variable id of each ProcessData is used,
                                        ' chosen by whether the menu refers to the input or the
                                        ' output union.
                                        For Each PD As clsIODD.s_ProcessData In D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection
                                            Dim PDid As String
                                            If myVarU.id = "V_ProcessDataInput" Then
                                                PDid = PD.ProcessDataIn.id
                                            Else
                                                PDid = PD.ProcessDataOut.id
                                            End If
                                            myVarPD = GetVariableUFromRef(D, PDid, 0)
                                            If myVarPD.Datatype.xsitype = "RecordT" Then
                                                myVarPD = GetVariableUFromRef(D, PDid, VRef.subindex)
                                                MenuFormat1(r, VRef, myVarPD, D, e_RefType.RecordItemRef)
                                                If myVarPD.subindex = 0 Then
                                                    ' A missing item here is only a warning, because
                                                    ' other ProcessData variants may carry it. For
                                                    ' example, with three ProcessData entries where only
                                                    ' one record has the subindex, this gives two
                                                    ' warnings and no error.
                                                    MenuReferencedVariables_GetGLC_Warning(D, Menu, VRef, r)
                                                    r.myWarningsMsg &= "warning : For ProcessData '" & PDid & "' subindex " & VRef.subindex & " is not found. Secure that conditions are handled correctly to match menu and ProcessData"
                                                    subindexPDnotfound = True
                                                Else
                                                    subindexPDfound = True
                                                End If
                                            Else
                                                ' A ProcessData variable that is not a record cannot
                                                ' hold a record item. It gets a warning and counts
                                                ' as no match.
                                                MenuReferencedVariables_GetGLC_Warning(D, Menu, VRef, r)
                                                r.myWarningsMsg &= "warning : RecordItemRef: ProcessData '" & PDid & "' xsi:type isn't RecordT. Secure that conditions are handled correctly to match menu and ProcessData"
                                                subindexPDnotfound = True
                                            End If
                                        Next
                                        ' The error is raised once per reference, only when no
                                        ' ProcessData record held the subindex.
                                        If subindexPDfound = False Then 'no match at all -> GLC
                                            MenuReferencedVariables_GetGLC(D, Menu, VRef, r)
                                            r.myErrorsMsg &= "error : no match with any ProcessData"
                                        End If
                                    Case e_MCResult.PDequal
                                        For Each PD As clsIODD.s_ProcessData In D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection
                                            ' Only ProcessData whose own condition value equals
                                            ' the parent menu's value are checked. CDbl needs a
                                            ' numeric condition value on every entry visited.
                                            If CDbl(PD.Condition.value) = mc.Value Then
                                                Dim PDid As String
                                                If myVarU.id = "V_ProcessDataInput" Then
                                                    PDid = PD.ProcessDataIn.id
                                                Else
                                                    PDid = PD.ProcessDataOut.id
                                                End If
                                                myVarPD = GetVariableUFromRef(D, PDid, 0)
                                                If myVarPD.Datatype.xsitype = "RecordT" Then
                                                    myVarPD = GetVariableUFromRef(D, PDid, VRef.subindex)
                                                    MenuFormat1(r, VRef, myVarPD, D, e_RefType.RecordItemRef)
                                                    If myVarPD.subindex = 0 Then
                                                        ' Under a fixed condition value the matching
                                                        ' ProcessData must hold the item, so a miss here is
                                                        ' an error rather than the warning used in the "all"
                                                        ' case.
                                                        MenuReferencedVariables_GetGLC(D, Menu, VRef, r)
                                                        r.myErrorsMsg &= "error : For ProcessData '" & PDid & "' subindex " & VRef.subindex & " is not found. Secure that conditions are handled correctly to match menu and ProcessData"
                                                    Else
                                                        ' This leaves the ProcessData loop at the first
                                                        ' match, so later entries with the same condition
                                                        ' value are not examined.
                                                        Exit For
                                                    End If
                                                Else
                                                    MenuReferencedVariables_GetGLC(D, Menu, VRef, r)
                                                    r.myErrorsMsg &= "error : RecordItemRef: ProcessData '" & PDid & "' xsi:type isn't RecordT. Secure that conditions are handled correctly to match menu and ProcessData"
                                                End If
                                            End If
                                        Next
                                    ' The helper marked this menu chain as needing two different
                                    ' values of the same condition variable. Only a warning with
                                    ' the chain path is reported.
                                    Case e_MCResult.never
                                        r.myWarnings += 1
                                        r.myWarningsMsg &= vbCrLf & "  "
                                        ' The XPath is built inline here without a unitCode
                                        ' variant, unlike GetGLC_Warning. The message text follows
                                        ' the located line.
                                        r.myWarningsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[@id=""" & Menu.id & """]/iodd:RecordItemRef[@variableId=""" & VRef.variableId & """ and @subindex=""" & VRef.subindex & """]", "", "", "")
                                        r.myWarningsMsg &= "warning : In Menu hierarchy '" & mc.MenuPath & "' 2 different condition value with the same condition reference. Menu will never be shown."
                                End Select
                            Next

                        Else
                            ' The helper is reused so the location includes the RecordItemRef's
                            ' variableId, subindex and, if set, its unitCode.
                            MenuReferencedVariables_GetGLC(D, Menu, VRef, r)
                            r.myErrorsMsg &= "error : RecordItemRef xsi:type= ProcessDataInUnionT or ProcessDataOutUnionT only allowed with V_ProcessDataInput or V_ProcessDataOutput"
                        End If
                    Else
                        MenuReferencedVariables_GetGLC(D, Menu, VRef, r)
                        r.myErrorsMsg &= "error : RecordItemRef only allowed with variables with xsi:type= RecordT, ProcessDataInUnionT, ProcessDataOutUnionT"
                    End If
                Next
            End If
            ' Variable references are checked only when they point at a ProcessData union.
            ' References of any other datatype add nothing here.
            If Not IsNothing(Menu.VariableRef) Then
                For Each VRef As clsIODD.s_UIVariableRef In Menu.VariableRef
                    myVarU = GetVariableUFromRef(D, VRef.variableId, 0)
                    If myVarU.Datatype.xsitype = "ProcessDataInUnionT" Or myVarU.Datatype.xsitype = "ProcessDataOutUnionT" Then
                        If myVarU.id = "V_ProcessDataInput" Or myVarU.id = "V_ProcessDataOutput" Then
                            'get condition for PD, only first is taken into account
                            Dim mcValue() As s_MCValue
                            ' This is the same first-entry condition lookup and empty-array start
                            ' as in the record item branch. It needs at least one ProcessData.
                            Dim cPD As clsIODD.s_Condition = D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection(0).Condition
                            ReDim mcValue(-1)
                            If cPD.variableId <> "" Then
                                mcValue = GetMenuConditionValueAccordingPDCondition(D, Menu, cPD)
                            End If
                                'define all condition, if no condition are defined for this variable
                                If mcValue.Length = 0 Then
                                    ReDim mcValue(0)
                                    mcValue(0).result = e_MCResult.all
                                End If

                                For Each mc As s_MCValue In mcValue
                                    Select Case mc.result
                                        Case e_MCResult.all
                                            ' Under "all", each ProcessData's In or Out variable
                                            ' is looked up whole and passed to MenuFormat1 as a
                                            ' VariableRef. No found or not-found tally is kept
                                            ' here.
                                            For Each PD As clsIODD.s_ProcessData In D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection
                                                Dim PDid As String
                                                If myVarU.id = "V_ProcessDataInput" Then
                                                    PDid = PD.ProcessDataIn.id
                                                Else
                                                    PDid = PD.ProcessDataOut.id
                                                End If
                                                myVarPD = GetVariableUFromRef(D, PDid, 0)
                                                MenuFormat1(r, VRef, myVarPD, D, e_RefType.VariableRef)
                                            Next
                                        Case e_MCResult.PDequal
                                            For Each PD As clsIODD.s_ProcessData In D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection
                                                ' Only ProcessData whose condition value equals the
                                                ' parent menu's value are formatted. There is no
                                                ' early exit, so all equal entries are checked.
                                                If CDbl(PD.Condition.value) = mc.Value Then
                                                    Dim PDid As String
                                                    If myVarU.id = "V_ProcessDataInput" Then
                                                        PDid = PD.ProcessDataIn.id
                                                    Else
                                                        PDid = PD.ProcessDataOut.id
                                                    End If
                                                    myVarPD = GetVariableUFromRef(D, PDid, 0)
                                                    MenuFormat1(r, VRef, myVarPD, D, e_RefType.VariableRef)
                                                End If
                                            Next
                                        Case e_MCResult.never
                                            r.myWarnings += 1
                                            r.myWarningsMsg &= vbCrLf & "  "
                                            ' The located XPath selects the VariableRef by
                                            ' variableId alone, because a variable reference has
                                            ' no subindex.
                                            r.myWarningsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[@id=""" & Menu.id & """]/iodd:VariableRef[@variableId=""" & VRef.variableId & """]", "", "", "")
                                            r.myWarningsMsg &= "warning : In Menu hierarchy '" & mc.MenuPath & "' 2 different condition value with the same condition reference. Menu will never be shown."
                                    End Select
                                Next
                        Else
                            ' This is written inline because the GetGLC helpers take a
                            ' s_UIRecordItemRef and build a RecordItemRef path.
                            r.myErrors += 1
                            r.myErrorsMsg &= vbCrLf & "  "
                            r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[@id=""" & Menu.id & """]/iodd:VariableRef[@variableId=""" & VRef.variableId & """]", "", "", "")
                            r.myErrorsMsg &= "error : VariableRef xsi:type= ProcessDataInUnionT or ProcessDataOutUnionT only allowed with V_ProcessDataInput or V_ProcessDataOutput"
                        End If
                    End If
                Next
            End If
        Next

        ' Exactly one header is set. The ok text goes into myErrorsMsg, and warnings get a header
        ' only when there are no errors. With 1 error and 2 warnings, only myErrorsMsg gets
        ' "errors occured", and myWarningsMsg keeps its raw lines.
        If r.myErrors = 0 And r.myWarnings = 0 Then
            r.myErrorsMsg = myTitle & "ok"
        ElseIf r.myErrors = 0 Then
            r.myWarningsMsg = myTitle & "warnings occured" & r.myWarningsMsg
        Else
            r.myErrorsMsg = myTitle & "errors occured" & r.myErrorsMsg
        End If
        Return r
    End Function

    ''' <summary>
    ''' Counts one error and appends a newline, an indent and the result of xlib.GLC for this
    ''' RecordItemRef's XPath. The caller must append its message text right after.
    ''' </summary>
    Private Sub MenuReferencedVariables_GetGLC(ByRef D As clsTestCases.s_GD, ByRef Menu As clsIODD.s_Menu, ByRef VRef As clsIODD.s_UIRecordItemRef, ByRef r As clsTestCases.sResult)
        r.myErrors += 1
        r.myErrorsMsg &= vbCrLf & "  "
        ' The unitCode attribute name and value are passed to xlib.GLC only when the reference
        ' carries one. Otherwise empty strings are passed.
        If VRef.unitCode = "" Then
            r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[@id=""" & Menu.id & """]/iodd:RecordItemRef[@variableId=""" & VRef.variableId & """ and @subindex=""" & VRef.subindex & """]", "", "", "")
        Else
            r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[@id=""" & Menu.id & """]/iodd:RecordItemRef[@variableId=""" & VRef.variableId & """ and @subindex=""" & VRef.subindex & """]", "unitCode", VRef.unitCode, "")
        End If
    End Sub
    ''' <summary>
    ''' This mirrors MenuReferencedVariables_GetGLC but counts a warning and writes to
    ''' myWarningsMsg.
    ''' </summary>
    Private Sub MenuReferencedVariables_GetGLC_Warning(ByRef D As clsTestCases.s_GD, ByRef Menu As clsIODD.s_Menu, ByRef VRef As clsIODD.s_UIRecordItemRef, ByRef r As clsTestCases.sResult)
        r.myWarnings += 1
        r.myWarningsMsg &= vbCrLf & "  "
        If VRef.unitCode = "" Then
            r.myWarningsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[@id=""" & Menu.id & """]/iodd:RecordItemRef[@variableId=""" & VRef.variableId & """ and @subindex=""" & VRef.subindex & """]", "", "", "")
        Else
            r.myWarningsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[@id=""" & Menu.id & """]/iodd:RecordItemRef[@variableId=""" & VRef.variableId & """ and @subindex=""" & VRef.subindex & """]", "unitCode", VRef.unitCode, "")
        End If
    End Sub

    ''' <summary>
    ''' Returns an empty array when no menu refers to Menu with a condition on the ProcessData
    ''' condition variable.
    ''' </summary>
    Private Function GetMenuConditionValueAccordingPDCondition(ByRef D As clsTestCases.s_GD, Menu As clsIODD.s_Menu, PDCondition As clsIODD.s_Condition) As s_MCValue()
        ' The array starts with length 0 so the helper can grow it with ReDim Preserve, and so
        ' callers can test Length for "no conditions".
        Dim mcValue(-1) As s_MCValue
        GetMenuConditionValueAccordingPDCondition1(D, Menu, PDCondition, mcValue)
        Return mcValue
    End Function
    ''' <summary>
    ''' Walks up the menu hierarchy: for each menu whose MenuRef points at Menu with a condition on
    ''' the ProcessData condition variable it appends one entry, and for every menu whose MenuRef
    ''' points at Menu it repeats the search for that parent. The MenuRef graph must be free of cycles or
    ''' this recursion never ends.
    ''' </summary>
    Private Sub GetMenuConditionValueAccordingPDCondition1(ByRef D As clsTestCases.s_GD, Menu As clsIODD.s_Menu, PDCondition As clsIODD.s_Condition, ByRef MCValue() As s_MCValue)
        ' Every menu in the collection is scanned to find the parents of Menu, meaning the menus
        ' with a MenuRef naming Menu.id.
        For Each MenuAll As clsIODD.s_Menu In D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection
            If Not IsNothing(MenuAll.MenuRef) Then
                For Each mr As clsIODD.s_MenuRef In MenuAll.MenuRef
                    If mr.menuId = Menu.id Then
                        ' A MenuRef whose condition names another variable or subindex adds no
                        ' entry, so it does not limit which ProcessData is checked.
                        If mr.Condition.variableId = PDCondition.variableId And mr.Condition.subindex = PDCondition.subindex Then
                        ' This grows the array by one: with n entries, ReDim to upper bound n
                        ' gives n+1.
                        ReDim Preserve MCValue(MCValue.Length)
                        'default value defined to all -1
                        MCValue(MCValue.Length - 1).Value = -1
                        ' These defaults are replaced in both branches below. Only MenuPath may
                        ' keep the two-level "parent/child" form.
                        MCValue(MCValue.Length - 1).result = e_MCResult.all
                        MCValue(MCValue.Length - 1).MenuPath = MenuAll.id & "/" & Menu.id
                            Dim never As Boolean = False
                            ' The new entry is also visited, but its result is still "all", so
                            ' only earlier PDequal entries can make this chain "never".
                            For Each mc As s_MCValue In MCValue
                                If mc.result = e_MCResult.PDequal And mc.Value <> CDbl(mr.Condition.value) Then
                                    'Pruef ob nachfogelemente MCValue alternativ haben
                                    If InStr(mc.MenuPath, Menu.id) > 0 Then
                                        ' This extends the earlier entry's path up one level. For
                                        ' example, "M_B/X" with Menu.id "M_B" and parent "M_A"
                                        ' becomes "M_A/M_B" plus Mid from the first "/", giving
                                        ' "M_A/M_B/X".
                                        MCValue(MCValue.Length - 1).MenuPath = MenuAll.id & "/" & Menu.id & Mid(mc.MenuPath, InStr(mc.MenuPath, "/"))
                                        never = True
                                    End If
                                End If
                            Next
                            If never = True Then
                                ' The stored value is rounded to an integer by CInt, while
                                ' comparisons elsewhere use CDbl.
                                MCValue(MCValue.Length - 1).Value = CInt(mr.Condition.value)
                                MCValue(MCValue.Length - 1).result = e_MCResult.never
                            Else
                                MCValue(MCValue.Length - 1).Value = CInt(mr.Condition.value)
                                MCValue(MCValue.Length - 1).result = e_MCResult.PDequal
                            End If
                        End If
                        ' The climb continues through every parent, even when this MenuRef's
                        ' condition did not match, so conditions set higher up are still
                        ' collected. For example, X under M_B with value 2, under M_A with value
                        ' 1, yields PDequal 2 "M_B/X" then never 1 "M_A/M_B/X".
                        GetMenuConditionValueAccordingPDCondition1(D, MenuAll, PDCondition, MCValue)
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each variable reference is tested against the whole variable's access rights with subindex
    ''' 0. Each record item reference is tested against the rights returned for its own subindex.
    ''' </summary>
    Public Function AccessRightRestriction(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult
        Dim r As New clsTestCases.sResult
        Const myTitle As String = "test case : ""accessRightRestriction in menu"" : "
        Dim myVarU As clsIODD.s_VariableU

        For Each Menu As clsIODD.s_Menu In D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection
            If Not IsNothing(Menu.VariableRef) Then
                For Each VRef As clsIODD.s_UIVariableRef In Menu.VariableRef
                    myVarU = GetVariableUFromRef(D, VRef.variableId, 0)
                    AccessRightRestrictionTest(D, r, VRef.accessRightRestriction, myVarU.accessRights, VRef.variableId, Menu.id, 0)
                Next
            End If
            If Not IsNothing(Menu.RecordItemRef) Then
                For Each VRef As clsIODD.s_UIRecordItemRef In Menu.RecordItemRef
                    ' The lookup uses the item's subindex, so the access rights passed on come
                    ' from whatever GetVariableUFromRef returns for that item.
                    myVarU = GetVariableUFromRef(D, VRef.variableId, VRef.subindex)
                    AccessRightRestrictionTest(D, r, VRef.accessRightRestriction, myVarU.accessRights, VRef.variableId, Menu.id, VRef.subindex)
                Next
            End If
        Next

        ' This builds the summary the same way as MenuReferencedVariables: "ok" in myErrorsMsg, or
        ' one header on the warning or error text.
        If r.myErrors = 0 And r.myWarnings = 0 Then
            r.myErrorsMsg = myTitle & "ok"
        ElseIf r.myErrors = 0 Then
            r.myWarningsMsg = myTitle & "warnings occured" & r.myWarningsMsg
        Else
            r.myErrorsMsg = myTitle & "errors occured" & r.myErrorsMsg
        End If
        Return r
    End Function

End Class
