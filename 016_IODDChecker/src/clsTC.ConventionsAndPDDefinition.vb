' These test cases validate a parsed IODD device description passed in D. Conventions flags ids
' that begin with the reserved "STD_" prefix. PDCondition checks the Condition elements that
' choose between several ProcessData. PDDefinition checks that ProcessDataIn and ProcessDataOut
' bit lengths agree and that inline Datatype elements carry no id. Each public test builds its own
' sResult and, for each finding, adds one to myErrors and appends a CRLF, two spaces, the text
' returned by xlib.GLC and an error text, then finally puts the test-case name in front of the
' result. The private helpers and TestCondition write into the caller's sResult, which is passed
' ByRef.
Imports System.Math

Partial Public Class clsTC
  ''' <summary>
  ''' Check if varible or datatype  or external text collection or processdata is unambiguously defined. 
  ''' </summary>
  Public Function Conventions(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult

    Dim Res As New clsTestCases.sResult
    ' Header placed in front of the final message, for example: test case : "Conventions" : ok.
    Dim tcName As String = "test case : ""Conventions"" : "
    Dim var As clsIODD.s_Variable
    Dim dtp As clsIODD.s_Datatype
    Dim txt As clsIODD.s_Text
    Dim pd As clsIODD.s_ProcessData
    Dim i As Integer

    ' For Each over a Nothing array throws, so each collection is tested before it is walked; a
    ' missing collection simply yields no findings.
    If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable) Then
      For Each var In D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable
        ' InStr is 1-based and returns 0 when the text is not found or the id is empty, so = 1
        ' matches only ids that start with the prefix: "STD_Foo" gives 1 and is flagged, while
        ' "My_STD_" gives 4 and passes.
        If InStr(var.id, "STD_") = 1 Then
          With Res
            .myErrors = .myErrors + 1
            .myErrorsMsg = .myErrorsMsg & vbCrLf
            .myErrorsMsg = .myErrorsMsg & "  "
            ' xlib.GLC receives the element XPath plus the attribute name and value that pick out
            ' this element; its text comes before the error text on the same line.
            .myErrorsMsg = .myErrorsMsg & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:Variable", "id", var.id, "id")
            .myErrorsMsg = .myErrorsMsg & "error : prefix 'STD_' is reserved for Standard[Unit]Definitions"
          End With
        End If
      Next var
    End If

    If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.DatatypeCollection) Then
      For Each dtp In D.IOD.ProfileBody.DeviceFunction.DatatypeCollection
        If InStr(dtp.id, "STD_") = 1 Then
          With Res
            .myErrors = .myErrors + 1
            .myErrorsMsg = .myErrorsMsg & vbCrLf
            .myErrorsMsg = .myErrorsMsg & "  "
            .myErrorsMsg = .myErrorsMsg & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:DatatypeCollection/iodd:Datatype", "id", dtp.id, "id")
            .myErrorsMsg = .myErrorsMsg & "error : prefix 'STD_' is reserved for Standard[Unit]Definitions"
          End With
        End If
      Next dtp
    End If

    ' Only the first entry of Language is scanned, and the location XPath looks under
    ' PrimaryLanguage.
    If Not IsNothing(D.IOD.ExternalTextCollection.Language(0).Text) Then
      For Each txt In D.IOD.ExternalTextCollection.Language(0).Text
        If InStr(txt.id, "STD_") = 1 Then
          With Res
            .myErrors = .myErrors + 1
            .myErrorsMsg = .myErrorsMsg & vbCrLf
            .myErrorsMsg = .myErrorsMsg & "  "
            .myErrorsMsg = .myErrorsMsg & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ExternalTextCollection/iodd:PrimaryLanguage/iodd:Text", "id", txt.id, "id")
            .myErrorsMsg = .myErrorsMsg & "error : prefix 'STD_' is reserved for Standard[Unit]Definitions"
          End With
        End If
      Next txt
    End If

    If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection) Then
      ' One ProcessData can add up to three errors: one for its own id and one each for its
      ' ProcessDataIn and ProcessDataOut ids.
      For Each pd In D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection
        If InStr(pd.id, "STD_") = 1 Then
          With Res
            .myErrors = .myErrors + 1
            .myErrorsMsg = .myErrorsMsg & vbCrLf
            .myErrorsMsg = .myErrorsMsg & "  "
            .myErrorsMsg = .myErrorsMsg & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData", "id", pd.id, "id")
            .myErrorsMsg = .myErrorsMsg & "error : prefix 'STD_' is reserved for Standard[Unit]Definitions"
          End With
        End If
        If InStr(pd.ProcessDataIn.id, "STD_") = 1 Then
          With Res
            .myErrors = .myErrors + 1
            .myErrorsMsg = .myErrorsMsg & vbCrLf
            .myErrorsMsg = .myErrorsMsg & "  "
            .myErrorsMsg = .myErrorsMsg & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData/iodd:ProcessDataIn", "id", pd.ProcessDataIn.id, "id")
            .myErrorsMsg = .myErrorsMsg & "error : prefix 'STD_' is reserved for Standard[Unit]Definitions"
          End With
        End If
        If InStr(pd.ProcessDataOut.id, "STD_") = 1 Then
          With Res
            .myErrors = .myErrors + 1
            .myErrorsMsg = .myErrorsMsg & vbCrLf
            .myErrorsMsg = .myErrorsMsg & "  "
            .myErrorsMsg = .myErrorsMsg & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData/iodd:ProcessDataOut", "id", pd.ProcessDataOut.id, "id")
            .myErrorsMsg = .myErrorsMsg & "error : prefix 'STD_' is reserved for Standard[Unit]Definitions"
          End With
        End If
      Next pd
    End If

    ' Errors take precedence over warnings. Each collected entry starts with vbCrLf, so after the
    ' header "errors occured" every finding sits on its own line; on success the message is just
    ' the name followed by "ok".
    If Res.myErrors = 0 And Res.myWarnings = 0 Then
      Res.myErrorsMsg = tcName & "ok"
    ElseIf Res.myErrors = 0 Then
      Res.myWarningsMsg = tcName & "warnings occured" & Res.myWarningsMsg
    Else
      Res.myErrorsMsg = tcName & "errors occured" & Res.myErrorsMsg
    End If
    Return Res
  End Function

  ''' <summary>
  ''' Check if Condition only valid with more than one ProcessData and if values are unique and if condition is allowed.
  ''' </summary>
  Public Function PDCondition(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult

    Dim Res As New clsTestCases.sResult
    Dim tcName As String = "test case : ""ProcessData Condition"" : "
    Dim PD As clsIODD.s_ProcessData
    Dim Condition As New clsIODD.s_Condition
    Dim tmpCondition As clsIODD.s_Condition
    Dim flag As Boolean
    Dim i, j As Integer

    ' With exactly one ProcessData, any non-empty condition variableId is an error. An empty
    ' collection falls into the Else branch, finds nothing and leaves Condition empty.
    If D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection.Length = 1 Then
      With D.IOD
        If .ProfileBody.DeviceFunction.ProcessDataCollection(0).Condition.variableId <> "" Then
          With Res
            .myErrors = .myErrors + 1
            .myErrorsMsg = .myErrorsMsg & vbCrLf
            .myErrorsMsg = .myErrorsMsg & "  "
            .myErrorsMsg = .myErrorsMsg & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData/iodd:Condition", "", "", "")
            .myErrorsMsg = .myErrorsMsg & "error : Condition not allowed with one ProcessData"
          End With
        End If
      End With
    Else
      ' The first ProcessData that has a condition becomes the reference, and every later one must
      ' match its variableId and subindex. Example: (V_Sel, 0) and (V_Sel, 0) pass, but (V_Sel, 0)
      ' and (V_Other, 0) give an error at the second one. A ProcessData without a condition is an
      ' error of its own.
      For Each PD In D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection
        ' VB string equality treats Nothing as equal to "", so an absent variableId also counts as
        ' missing here.
        If PD.Condition.variableId = "" Then
          With Res
            .myErrors = .myErrors + 1
            .myErrorsMsg = .myErrorsMsg & vbCrLf
            .myErrorsMsg = .myErrorsMsg & "  "
            .myErrorsMsg = .myErrorsMsg & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData", "id", PD.id, "id")
            .myErrorsMsg = .myErrorsMsg & "error : Condition mandatory, if more than one ProcessData"
          End With
        ElseIf Condition.variableId = "" Then
          ' This reference condition is the one later handed to TestCondition and
          ' CheckUsagePDConditionInAllUserRoles.
          Condition = PD.Condition
        ElseIf Condition.variableId <> PD.Condition.variableId Or _
        Condition.subindex <> PD.Condition.subindex Then
          With Res
            .myErrors = .myErrors + 1
            .myErrorsMsg = .myErrorsMsg & vbCrLf
            .myErrorsMsg = .myErrorsMsg & "  "
            .myErrorsMsg = .myErrorsMsg & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData/iodd:Condition", "", "", "")
            .myErrorsMsg = .myErrorsMsg & "error : condition(variableId and index) has to be equal for all ProcessData"
          End With
        End If
      Next PD
      ' Values are compared only when the earlier checks passed, so they are known to share the
      ' same variable and subindex.
      If Res.myErrors = 0 Then
        flag = False
        tmpCondition = Nothing
        ' Every ordered pair i <> j is compared. Values 0, 1, 1 set the flag at i = 1, j = 2.
        ' However many duplicates exist, at most one error is reported.
        For i = 0 To D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection.Length - 1
          For j = 0 To D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection.Length - 1
            If i <> j Then
              If D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection(i).Condition.value = D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection(j).Condition.value Then
                flag = True
                tmpCondition = D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection(j).Condition
                Exit For
              End If
            End If
          Next
        Next i
        If flag = True Then
          With Res
            .myErrors = .myErrors + 1
            .myErrorsMsg = .myErrorsMsg & vbCrLf
            .myErrorsMsg = .myErrorsMsg & "  "
            .myErrorsMsg = .myErrorsMsg & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData/iodd:Condition", "", "", "")
            .myErrorsMsg = .myErrorsMsg & "error : condition value has to be different for all ProcessData"
          End With
        End If
      End If
    End If

    ' The variable checks run only after all structural checks passed and a reference condition
    ' exists. isMenu = False makes TestCondition report locations under ProcessDataCollection.
    If (Res.myErrors = 0) And (Condition.variableId <> "") Then
      TestCondition(D, Res, Condition, False, "", "")
      CheckUsagePDConditionInAllUserRoles(D, Res, D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection(0), Condition)
    End If

    If Res.myErrors = 0 And Res.myWarnings = 0 Then
      Res.myErrorsMsg = tcName & "ok"
    ElseIf Res.myErrors = 0 Then
      Res.myWarningsMsg = tcName & "warnings occured" & Res.myWarningsMsg
    Else
      Res.myErrorsMsg = tcName & "errors occured" & Res.myErrorsMsg
    End If
    Return Res
  End Function

  ''' <summary>
  ''' Check if condition variable is shared to all user roles as "readOnly" variable.
  ''' </summary>
  Private Sub CheckUsagePDConditionInAllUserRoles(ByRef D As clsTestCases.s_GD, ByRef r As clsTestCases.sResult, ByRef PD As clsIODD.s_ProcessData, ByRef Condition As clsIODD.s_Condition)
    Dim i As Integer
    Dim Ok1 As Boolean = False
    Dim Ok2 As Boolean = False
    Dim Ok3 As Boolean = False
    Dim cnt As Integer = 0

    ' The three flags become True only through CheckUsageConditionInUserRole1. If there is no
    ' MenuCollection, or no menu refers to the condition variable, they stay False and the error
    ' below is raised.
    If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection) Then
      For Each menu As clsIODD.s_Menu In D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection
        ' Subindex 0 stands for the whole variable, so only VariableRef entries are matched. A
        ' non-zero subindex must match a RecordItemRef on both variableId and subindex.
        If Condition.subindex = 0 Then
          If Not IsNothing(menu.VariableRef) Then
            For Each variableRef As clsIODD.s_UIVariableRef In menu.VariableRef
              If variableRef.variableId = Condition.variableId Then
                CheckUsageConditionInUserRole1(D, menu, Ok1, Ok2, Ok3, cnt)
              End If
            Next
          End If
        Else
          If Not IsNothing(menu.RecordItemRef) Then
            For Each recordItemRef As clsIODD.s_UIRecordItemRef In menu.RecordItemRef
              If recordItemRef.variableId = Condition.variableId And recordItemRef.subindex = Condition.subindex Then
                CheckUsageConditionInUserRole1(D, menu, Ok1, Ok2, Ok3, cnt)
              End If
            Next
          End If
        End If
      Next
    End If
    ' An error is raised unless all three flags are True, no matter how many menus matched.
    If ((Ok1 = False) Or (Ok2 = False) Or (Ok3 = False)) Then
      With r
        .myErrors = .myErrors + 1
        .myErrorsMsg = .myErrorsMsg & vbCrLf
        .myErrorsMsg = .myErrorsMsg & "  "
        .myErrorsMsg = .myErrorsMsg & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData/iodd:Condition", "", "", "")
        .myErrorsMsg = .myErrorsMsg & "error : Condition variables shall appear as VariableRef or RecordItemRef at least in a read-only way in all user roles"
      End With
    End If
  End Sub

  ''' <summary>
  ''' Check if condition refer to an existing variable (datatype RecordT, including a record item with this subindex).
  ''' Check if condition value is in the value range of the referred variable.
  ''' </summary>
  Public Sub TestCondition(ByRef D As clsTestCases.s_GD, ByRef r As clsTestCases.sResult, Condition As clsIODD.s_Condition, _
  isMenu As Boolean, menuId As String, refId As String)
    ' v.id stays Nothing when the variable or the subindex could not be resolved; this is the
    ' signal tested just below.
    Dim v As clsIODD.s_VariableU = GetVariableUFromRef(D, Condition.variableId, Condition.subindex)
    Dim dtp As clsIODD.s_Datatype
    Dim ok As Boolean

    If IsNothing(v.id) Then
      ' GetLineOfCondition counts the error and writes the location first, so the text appended
      ' next ends up on the same line.
      GetLineOfCondition(D, r, Condition, isMenu, menuId, refId)
      ' A second lookup with subindex 0 tells the two causes apart: if this also fails, the
      ' variable itself is missing; if it succeeds, only the record item or the datatype is wrong.
      If IsNothing(GetVariableUFromRef(D, Condition.variableId, 0).id) Then
        r.myErrorsMsg &= "error : variable referenced by the condition not found"
      Else
        r.myErrorsMsg &= "error : Datatype of variable referenced by the condition is not 'RecordT' or subindex not found"
      End If

    Else
      'var must have a default value
      If v.defaultValue = "" Then
        ' Each failed check calls GetLineOfCondition separately, so a single condition can add
        ' several errors, for example a missing default value and an out-of-range value.
        GetLineOfCondition(D, r, Condition, isMenu, menuId, refId)
        r.myErrorsMsg &= "error : variable referenced by a condition has to have a default value"
      End If
      'check the datatype of the condition value (variable ref given). UIntegerT, IntegerT, BooleanT allowed for ProcessData, and MenuConditions
      dtp = v.Datatype
      ' ok starts True. The empty Case branches accept a type, and any other type sets ok to
      ' False.
      ok = True

      Select Case dtp.xsitype
        Case "UIntegerT", "IntegerT", "BooleanT"
        Case "RecordT"
          ' The record item is found by its subindex attribute. No item has subindex 0, so the
          ' whole record fails the check.
          Select Case Array.Find(v.Datatype.RecordItem, Function(ri) ri.subindex = v.subindex).SimpleDatatype.xsitype
            Case "UIntegerT", "IntegerT", "BooleanT"
            Case Else
              ok = False
          End Select
        ' For an ArrayT variable, the element type given by SimpleDatatype is what must be an
        ' integer or boolean type.
        Case "ArrayT"
          Select Case v.Datatype.SimpleDatatype.xsitype
            Case "UIntegerT", "IntegerT", "BooleanT"
            Case Else
              ok = False
          End Select
        Case Else
          ok = False
      End Select

      If ok = False Then
        GetLineOfCondition(D, r, Condition, isMenu, menuId, refId)
        ' The message names the variable's outer type, so a rejected record item or array element
        ' is reported as RecordT or ArrayT.
        r.myErrorsMsg &= "error : xsi:type " & dtp.xsitype & " not allowed, allowed : UIntegerT, IntegerT, BooleanT"
      End If

      'Condition value  must be in the allowed value range of the referred variable.
      If CheckValueInRange(D, Condition.variableId, Condition.subindex, Condition.value, True) = False Then
        GetLineOfCondition(D, r, Condition, isMenu, menuId, refId)
        r.myErrorsMsg &= "error : Condition value out of range"
      End If
    End If

  End Sub

  Private Sub GetLineOfCondition(ByRef D As clsTestCases.s_GD, ByRef r As clsTestCases.sResult, Condition As clsIODD.s_Condition, _
    isMenu As Boolean, menuId As String, refId As String)

    With r
      .myErrors = .myErrors + 1
      .myErrorsMsg = .myErrorsMsg & vbCrLf
      .myErrorsMsg = .myErrorsMsg & "  "
      If isMenu Then
        If Condition.subindex > 0 Then
          .myErrorsMsg = .myErrorsMsg & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[@id=""" & menuId & """]/iodd:MenuRef[@menuId=""" & refId & """]/iodd:Condition[@variableId=""" & Condition.variableId & """ and @subindex=""" & Condition.subindex & """]", "value", Condition.value, "")
        Else
          .myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[@id=""" & menuId & """]/iodd:MenuRef[@menuId=""" & refId & """]/iodd:Condition[@variableId=""" & Condition.variableId & """]", "value", Condition.value, "")
        End If
      Else
        .myErrorsMsg = .myErrorsMsg & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData/iodd:Condition[@variableId=""" & Condition.variableId & """]", "value", Condition.value, "")
      End If
    End With

  End Sub


  ''' <summary>
  '''Check if process data concerning uniqueness, missing elements, IO definitions, Array handling
  ''' </summary>
  Public Function PDDefinition(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult

    Dim Res As New clsTestCases.sResult
    Dim tcName As String = "test case : ""ProcessData Definition"" : "
    Dim PDInLength, PDOutLength As String()
    PDInLength = {}
    PDOutLength = {}

    ' Each pass grows both arrays by one slot and fills the last one, so three ProcessData leave
    ' arrays of length 3 that hold the bitLength texts in collection order.
    For Each PD As clsIODD.s_ProcessData In D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection
      ReDim Preserve PDInLength(PDInLength.Length), PDOutLength(PDOutLength.Length)
      PDInLength(PDInLength.Length - 1) = PD.ProcessDataIn.bitLength
      PDOutLength(PDOutLength.Length - 1) = PD.ProcessDataOut.bitLength
    Next

    Dim flag As Boolean

    flag = True

    ' All pairs are compared as strings, so any single mismatch gives one error. With zero or one
    ' ProcessData the loops never compare anything and the flag stays True.
    For i As Integer = 0 To PDInLength.Length - 1
      For j As Integer = 0 To PDInLength.Length - 1
        If i <> j Then
          If PDInLength(i) <> PDInLength(j) Then
            flag = False
          End If
        End If
      Next
    Next i

    If flag = False Then
      With Res
        .myErrors = .myErrors + 1
        .myErrorsMsg = .myErrorsMsg & vbCrLf
        .myErrorsMsg = .myErrorsMsg & "  "
        .myErrorsMsg = .myErrorsMsg & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData/iodd:ProcessDataIn", "", "", "bitLength")
        .myErrorsMsg = .myErrorsMsg & "error : <ProcessDataIn bitLength has to be equal for all ProcessData"
      End With
    End If

    flag = True

    ' Same pairwise comparison for the output lengths, reported separately from the input lengths.
    For i As Integer = 0 To PDOutLength.Length - 1
      For j As Integer = 0 To PDOutLength.Length - 1
        If i <> j Then
          If PDOutLength(i) <> PDOutLength(j) Then
            flag = False
          End If
        End If
      Next
    Next i

    If flag = False Then
      With Res
        .myErrors = .myErrors + 1
        .myErrorsMsg = .myErrorsMsg & vbCrLf
        .myErrorsMsg = .myErrorsMsg & "  "
        .myErrorsMsg = .myErrorsMsg & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData/iodd:ProcessDataOut", "", "", "bitLength")
        .myErrorsMsg = .myErrorsMsg & "error : <ProcessDataOut bitLength has to be equal for all ProcessData"
      End With
    End If

    Dim PDIn, PDOut As clsIODD.s_ProcessData

    ' Length and record checks run for each ProcessData and in both directions; PDName names the
    ' child element, and this name is built into the location XPaths.
    For Each PD In D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection
      CheckPDLength(D, "ProcessDataIn", PD, PD.ProcessDataIn, Res)
      CheckPDRecord(D, "ProcessDataIn", PD, PD.ProcessDataIn, Res)

      CheckPDLength(D, "ProcessDataOut", PD, PD.ProcessDataOut, Res)
      CheckPDRecord(D, "ProcessDataOut", PD, PD.ProcessDataOut, Res)
    Next PD

    For Each PD In D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection
      ' An inline Datatype inside ProcessDataIn or ProcessDataOut must not carry an id; an empty
      ' or absent id passes.
      If PD.ProcessDataIn.Datatype.id <> "" Then
        With Res
          .myErrors = .myErrors + 1
          .myErrorsMsg = .myErrorsMsg & vbCrLf
          .myErrorsMsg = .myErrorsMsg & "  "
          .myErrorsMsg = .myErrorsMsg & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData[@id=""" & PD.id & """]/iodd:ProcessDataIn/iodd:Datatype", "", "", "id")
          .myErrorsMsg = .myErrorsMsg & "error : Datatype @id shall be used only in DatatypeCollection"
        End With
      End If

      If PD.ProcessDataOut.Datatype.id <> "" Then
        With Res
          .myErrors = .myErrors + 1
          .myErrorsMsg = .myErrorsMsg & vbCrLf
          .myErrorsMsg = .myErrorsMsg & "  "
          .myErrorsMsg = .myErrorsMsg & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData[@id=""" & PD.id & """]/iodd:ProcessDataOut/iodd:Datatype", "", "", "id")
          .myErrorsMsg = .myErrorsMsg & "error : Datatype @id shall be used only in DatatypeCollection"
        End With
      End If
    Next PD

    If Res.myErrors = 0 And Res.myWarnings = 0 Then
      Res.myErrorsMsg = tcName & "ok"
    ElseIf Res.myErrors = 0 Then
      Res.myWarningsMsg = tcName & "warnings occured" & Res.myWarningsMsg
    Else
      Res.myErrorsMsg = tcName & "errors occured" & Res.myErrorsMsg
    End If
    Return Res
  End Function

  ''' <summary>
  ''' Only an inline RecordT, meaning no DatatypeRef is given, goes to CheckRecordT. The XPath
  ''' passed along pins the location to this ProcessData id and direction. A datatype reached
  ''' through DatatypeRef is not examined here.
  ''' </summary>
  Private Sub CheckPDRecord(ByRef D As clsTestCases.s_GD, PDName As String, PD As clsIODD.s_ProcessData, PDIO As clsIODD.s_ProcessDataIO, ByRef r As clsTestCases.sResult)

    If (PDIO.DatatypeRef.datatypeId = "") AndAlso (PDIO.Datatype.xsitype = "RecordT") Then
      CheckRecordT(D, PDIO.Datatype, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData[@id=""" & PD.id & """]/iodd:" & PDName & "/iodd:Datatype", PDIO.id, r)
    End If

  End Sub
End Class
