' Validates the user-interface menus of an IODD document: menu conditions, button references and
' the screen format of menu variables. Each public test walks D.IOD's MenuCollection, adds error
' lines to a fresh sResult, and finally prefixes the message with the test name and either "ok",
' "warnings occured" or "errors occured". Each error line starts with a line break and two spaces,
' then the text that xlib.GLC returns for an XPath into D.XMLstr, then the error text. Buttons
' sends each button reference through buttonTest, which stops at the first failing rule;
' MenuCondition checks through a recursive walk that every user role reaching a conditional menu
' also shows the condition variable.
Partial Public Class clsTC

	''' <summary>
	''' Checks a menu reference's accessRightRestriction against the accessRights of the variable it
	''' refers to. A restriction may keep or narrow the variable's rights but never widen or change
	''' them: "ro" allows only "ro", "wo" only "wo", and "rw" allows "rw", "ro" or "wo". For
	''' example, rights "ro" with restriction "rw" counts one error. Any other accessRights value is
	''' never flagged. A subindex of 0 means a VariableRef; a larger one means a RecordItemRef.
	''' </summary>
	Private Sub AccessRightRestrictionTest(ByRef D As clsTestCases.s_GD,
										   ByRef r As clsTestCases.sResult,
										   ByVal AccessRightRestriction As String,
										   ByVal AccessRights As String,
										   ByVal VarId As String,
										   ByVal MenuId As String,
										   ByVal subindex As Integer
										   )
		Dim err As Boolean
		Dim R2 As clsIODD.s_VariableU
		Select Case AccessRightRestriction
			' An empty restriction means the reference inherits the variable's rights, so there is
			' nothing to compare.
			Case ""
			Case Else
				err = False
				Select Case AccessRights
					Case "ro"
						If ("ro" <> AccessRightRestriction) And ("" <> AccessRightRestriction) Then err = True
					Case "wo"
						If ("wo" <> AccessRightRestriction) And ("" <> AccessRightRestriction) Then err = True
					Case "rw"
						If ("rw" <> AccessRightRestriction) And ("ro" <> AccessRightRestriction) And ("wo" <> AccessRightRestriction) And ("" <> AccessRightRestriction) Then err = True
				End Select

				If err = True Then
					r.myErrors += 1
					r.myErrorsMsg += vbCrLf
					r.myErrorsMsg += "  "
					' The XPath used to locate the error depends on the reference kind: a
					' VariableRef is found by its variableId attribute, a RecordItemRef by its
					' subindex within the refs carrying that variableId.
					If subindex = 0 Then
						r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[@id=""" & MenuId & """]/iodd:VariableRef", "variableId", VarId, "accessRightRestriction")
					Else
						r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[@id=""" & MenuId & """]/iodd:RecordItemRef[@variableId=""" & VarId & """]", "subindex", CStr(subindex), "accessRightRestriction")
					End If

					r.myErrorsMsg &= "error : accessRightRestriction " & AccessRightRestriction & " not allowed. Refers to " & VarId & " accessRights : " & AccessRights
				End If
		End Select

		' The second check applies only to whole "rw" variables. A record shown read-only while
		' one of its items is restricted to "wo" is contradictory and counts as a separate error.
		' Only woRI decides the result.
		If (subindex = 0) And (AccessRights = "rw") Then
			R2 = GetVariableUFromRef(D, VarId, 0)

			Dim roRI As Boolean = False
			Dim woRI As Boolean = False
			If IsNothing(R2.Datatype.RecordItem) = False Then
				For Each RI As clsIODD.s_RecordItem In R2.Datatype.RecordItem
					If RI.accessRightRestriction = "ro" Then roRI = True
					If RI.accessRightRestriction = "wo" Then woRI = True
				Next
			End If

			If ((AccessRightRestriction = "ro") And (woRI = True)) Then
				r.myErrors += 1
				r.myErrorsMsg += vbCrLf
				r.myErrorsMsg += "  "
				r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[@id=""" & MenuId & """]/iodd:VariableRef", "variableId", VarId, "accessRightRestriction")
				r.myErrorsMsg &= "error : accessRightRestriction '" & AccessRightRestriction & "' in confict to accessRightRestriction of RecordItems. Refers to " & VarId
			End If
		End If

	End Sub


	''' <summary>
	''' Runs TestCondition and the user-role check for every MenuRef whose Condition names a
	''' variable. MenuRefs with an empty variableId have no condition and are skipped.
	''' </summary>
	Public Function MenuCondition(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult
		Dim r As New clsTestCases.sResult
		Dim tname As String = "test case : ""Menu Condition"" : "

		Dim Condition As New clsIODD.s_Condition
		For Each M As clsIODD.s_Menu In D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection
			If IsNothing(M.MenuRef) = False Then
				For Each rMenuRef As clsIODD.s_MenuRef In M.MenuRef
					If rMenuRef.Condition.variableId <> "" Then
						TestCondition(D, r, rMenuRef.Condition, True, M.id, rMenuRef.menuId)
						CheckUsageConditionInUserRole(D, r, M, rMenuRef)
					End If
				Next
			End If
		Next

		' The same summary pattern appears in every test. If there are errors, only the error
		' message gets the header, even when warnings exist as well.
		If r.myErrors = 0 And r.myWarnings = 0 Then
			r.myErrorsMsg = tname & "ok"
		Else
			If r.myErrors = 0 Then
				r.myWarningsMsg = tname & "warnings occured" & r.myWarningsMsg
			Else
				r.myErrorsMsg = tname & "errors occured" & r.myErrorsMsg
			End If
		End If

		Return r
	End Function


	''' <summary>
	''' Reports an error when a conditionally referenced menu can be reached in a user role in which
	''' no menu shows the condition variable. The first walk finds the roles in which the menu
	''' holding the MenuRef is reachable. The loop then ORs together the roles of every menu that
	''' displays the condition variable: by VariableRef when the condition's subindex is 0,
	''' otherwise by a RecordItemRef with the same variableId and subindex. Example: the menu is
	''' reachable by Maintenance, but the variable is shown only in an Observer menu, so usedInMaR
	''' is True, checkMaR is False, and one error is counted.
	''' </summary>
	Private Sub CheckUsageConditionInUserRole(ByRef D As clsTestCases.s_GD, ByRef r As clsTestCases.sResult, ByRef Menu As clsIODD.s_Menu, ByRef MenuRef As clsIODD.s_MenuRef)
		Dim usedInOpR As Boolean = False
		Dim usedInMaR As Boolean = False
		Dim usedInSpR As Boolean = False
		Dim recursion As Integer = 0
		CheckUsageConditionInUserRole1(D, Menu, usedInOpR, usedInMaR, usedInSpR, recursion)

		Dim checkOpR As Boolean = False
		Dim checkMaR As Boolean = False
		Dim checkSpR As Boolean = False

		' The counter is reset before each walk started in the loop below, so every walk has its
		' own budget of 10000 calls.
		recursion = 0
		' If no menu displays the variable, all check flags stay False. The result is then an
		' error whenever the conditional menu is used in any role.
		If IsNothing(D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection) = False Then
			For Each m2 As clsIODD.s_Menu In D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection
				If MenuRef.Condition.subindex = 0 Then
					If IsNothing(m2.VariableRef) = False Then
						For Each rVR As clsIODD.s_UIVariableRef In m2.VariableRef
							If rVR.variableId = MenuRef.Condition.variableId Then
								recursion = 0
								CheckUsageConditionInUserRole1(D, m2, checkOpR, checkMaR, checkSpR, recursion)

							End If
						Next
					End If
				Else
					If IsNothing(m2.RecordItemRef) = False Then
						For Each rRIR As clsIODD.s_UIRecordItemRef In m2.RecordItemRef
							If (rRIR.variableId = MenuRef.Condition.variableId) And (rRIR.subindex = MenuRef.Condition.subindex) Then
								recursion = 0
								CheckUsageConditionInUserRole1(D, m2, checkOpR, checkMaR, checkSpR, recursion)
							End If
						Next
					End If
				End If
			Next
		End If

		' There is at most one error per MenuRef, however many roles fail.
		If ((usedInOpR = True) And (checkOpR = False)) Or ((usedInMaR = True) And (checkMaR = False)) Or ((usedInSpR = True) And (checkSpR = False)) Then
			r.myErrors += 1
			r.myErrorsMsg += vbCrLf
			r.myErrorsMsg += "  "
			' Empty attribute arguments are passed, so the location is the Condition element
			' itself.
			r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[@id=""" & Menu.id & """]/iodd:MenuRef[@menuId=""" & MenuRef.menuId & """]/iodd:Condition[@variableId=""" & MenuRef.Condition.variableId & """]", "", "", "")
			r.myErrorsMsg &= "error : Condition variables shall appear as VariableRef or RecordItemRef at least in a read-only way in a menu which is referenced in the same user role"
		End If
	End Sub

	''' <summary>
	''' Walks upward from Menu to every menu that references it through a MenuRef. A flag is set for
	''' each role menu set whose diagnosis, identification, observation or parameter menu id equals
	''' a menu on that path. The flags are only ever set to True, so results from several calls
	''' accumulate in the caller's variables.
	''' </summary>
	Private Sub CheckUsageConditionInUserRole1(ByRef D As clsTestCases.s_GD, ByRef Menu As clsIODD.s_Menu, ByRef usedInOpR As Boolean, ByRef usedInMaR As Boolean, ByRef usedInSpR As Boolean, ByRef recursion As Integer)
		recursion += 1
		If recursion > 10000 Then Exit Sub
		With D.IOD
			If .ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet.diagnosisMenuId = Menu.id Then usedInOpR = True
			If .ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet.identificationMenuId = Menu.id Then usedInOpR = True
			If .ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet.observationMenuId = Menu.id Then usedInOpR = True
			If .ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet.parameterMenuId = Menu.id Then usedInOpR = True

			If .ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet.diagnosisMenuId = Menu.id Then usedInMaR = True
			If .ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet.identificationMenuId = Menu.id Then usedInMaR = True
			If .ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet.observationMenuId = Menu.id Then usedInMaR = True
			If .ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet.parameterMenuId = Menu.id Then usedInMaR = True

			If .ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.diagnosisMenuId = Menu.id Then usedInSpR = True
			If .ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.identificationMenuId = Menu.id Then usedInSpR = True
			If .ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.observationMenuId = Menu.id Then usedInSpR = True
			If .ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.parameterMenuId = Menu.id Then usedInSpR = True

			For Each m2 As clsIODD.s_Menu In .ProfileBody.DeviceFunction.UserInterface.MenuCollection
				If m2.id <> Menu.id Then
					If IsNothing(m2.MenuRef) = False Then
						For Each rMR As clsIODD.s_MenuRef In m2.MenuRef
							' A parent that references the same menu several times is walked once
							' per reference.
							If rMR.menuId = Menu.id Then
								CheckUsageConditionInUserRole1(D, m2, usedInOpR, usedInMaR, usedInSpR, recursion)
							End If
						Next
					End If
				End If
			Next

		End With
	End Sub


	''' <summary>
	''' For each VariableRef or RecordItemRef that carries a buttonValue, reports any scaling or
	''' format attribute alongside it, then runs buttonTest. References without a buttonValue are
	''' not buttons and are ignored.
	''' </summary>
	Public Function Buttons(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult
		Dim r As New clsTestCases.sResult
		Dim tname As String = "test case : ""Buttons"" : "

		For Each M As clsIODD.s_Menu In D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection
			'..................................................................
			'	Treade now variableRef
			'..................................................................
			If IsNothing(M.VariableRef) = False Then
				For Each rVR As clsIODD.s_UIVariableRef In M.VariableRef
					If IsNothing(rVR.buttonValue) = False Then
						' The constant False term only begins the Or chain, so any one of the four
						' attributes being present triggers the error.
						If True = False _
							Or IsNothing(rVR.displayFormat) = False _
							Or IsNothing(rVR.gradient) = False _
							Or IsNothing(rVR.offset) = False _
							Or IsNothing(rVR.unitCode) = False Then
							buttonErr(D, r, M, rVR.variableId, 0, "variableId", rVR.variableId, "", "error : If element 'Button' exists @gradient, @offset, @unitCode and @displayFormat are not allowed")
						End If

						buttonTest(D, r, M, rVR.variableId, 0, rVR.displayFormat, rVR.accessRightRestriction, rVR.buttonValue, "buttonValue", rVR.buttonValue)
					End If
				Next
			End If
			'..................................................................
			'	Treade now RecordItemRef
			'..................................................................
			If IsNothing(M.RecordItemRef) = False Then
				For Each rRIR As clsIODD.s_UIRecordItemRef In M.RecordItemRef
					If IsNothing(rRIR.buttonValue) = False Then
						If True = False _
							Or IsNothing(rRIR.displayFormat) = False _
							Or IsNothing(rRIR.gradient) = False _
							Or IsNothing(rRIR.offset) = False _
							Or IsNothing(rRIR.unitCode) = False Then
							' The subindex is passed as the attribute to look for, so the error
							' points at the RecordItemRef with that subindex.
							buttonErr(D, r, M, rRIR.variableId, rRIR.subindex, "subindex", CStr(rRIR.subindex), "", "error : If element 'Button' exists @gradient, @offset, @unitCode and @displayFormat are not allowed")
						End If

						buttonTest(D, r, M, rRIR.variableId, rRIR.subindex, rRIR.displayFormat, rRIR.accessRightRestriction, rRIR.buttonValue, "subindex", CStr(rRIR.subindex))
					End If
				Next
			End If

		Next

		If r.myErrors = 0 And r.myWarnings = 0 Then
			r.myErrorsMsg = tname & "ok"
		Else
			If r.myErrors = 0 Then
				r.myWarningsMsg = tname & "warnings occured" & r.myWarningsMsg
			Else
				r.myErrorsMsg = tname & "errors occured" & r.myErrorsMsg
			End If
		End If

		Return r
	End Function

	''' <summary>
	''' The access check runs on its own and may add an error. After it, the rules form a chain in
	''' which only the first failing rule is reported: no whole records, no arrays, buttonValue from
	''' 0 to 255, within the variable's range, a defined single value, not used as a condition,
	''' shown nowhere except as a button, and a record that allows subindex access. whereAttr and
	''' whereAttrFind are not read here.
	''' </summary>
	Private Sub buttonTest(ByRef D As clsTestCases.s_GD,
									 ByRef r As clsTestCases.sResult,
									 ByRef Menu As clsIODD.s_Menu,
									 ByVal varid As String,
									 ByVal subindex As Integer,
									 ByVal displayFormat As String,
									 ByVal accessRightRestriction As String,
									 ByVal buttonValue As String,
									 ByVal whereAttr As String,
									 ByVal whereAttrFind As String
									 )
		Dim im As Boolean = False
		Dim v As clsIODD.s_VariableU

		Select Case accessRightRestriction
			' Without a restriction, the rights come from the referenced variable or record item
			' itself, looked up with the given subindex.
			Case ""
				v = GetVariableUFromRef(D, varid, subindex)
				Select Case v.accessRights
					Case "wo"
					Case Else
						im = True
				End Select
			Case Else
				Select Case accessRightRestriction
					Case "wo"
					Case Else
						im = True
				End Select
		End Select
		If im = True Then buttonErr(D, r, Menu, varid, subindex, "variableId", varid, "displayFormat", "error : Referenced item shall have accessRights 'wo'")

		' The type test always uses the whole variable (subindex 0), because record and array
		' types belong to the parent variable.
		Dim x As clsIODD.s_VariableU = GetVariableUFromRef(D, varid, 0)

		If (x.Datatype.xsitype = "RecordT") And (subindex = 0) Then
			buttonErr(D, r, Menu, varid, subindex, "buttonValue", buttonValue, "", "error : buttons allowed with RecordItems but not with Records")
		Else
			If GetVariableUFromRef(D, varid, 0).Datatype.xsitype = "ArrayT" Then
				buttonErr(D, r, Menu, varid, subindex, "buttonValue", buttonValue, "", "error : buttons not allowed with arrays")
			Else


				' Val reads the leading number and yields 0 when there is none. For example, "300"
				' fails this rule, while a non-numeric value such as "abc" passes it as 0 and
				' reaches the later checks.
				If (Val(buttonValue) < 0) Or (Val(buttonValue) > 255) Then
					buttonErr(D, r, Menu, varid, subindex, "buttonValue", buttonValue, "", "error : buttonValue '" & buttonValue & "' not in value range of 0 to 255")
				Else
					If CheckValueInRange(D, varid, subindex, buttonValue, False) = False Then
						buttonErr(D, r, Menu, varid, subindex, "buttonValue", buttonValue, "", "error : buttonValue '" & buttonValue & "' not in value range of '" & varid & "'")
					Else
						If CheckIsSingleValue(D, varid, subindex, buttonValue) = False Then
							buttonErr(D, r, Menu, varid, subindex, "buttonValue", buttonValue, "", "error : buttonValue '" & buttonValue & "' not defined as single value with '" & varid & "'")
						Else
							If CheckIsNotUsedAsCondition(D, varid, subindex) = False Then
								buttonErr(D, r, Menu, varid, subindex, "buttonValue", buttonValue, "", "error : Variable or RecordItem which is referenced for button usage shall not be used as condition")
							Else
								If CheckIsNotDisplayedOtherwise(D, varid, subindex) = False Then
									buttonErr(D, r, Menu, varid, subindex, "buttonValue", buttonValue, "", "error : Variable or RecordItem which is referenced for button usage shall only be displayed as a button")
								Else
									Dim OK As Boolean = False
									' This point is reached for a RecordT only when subindex is
									' not 0, since subindex 0 was rejected earlier. So this rule
									' concerns record items used as buttons.
									OK = (GetVariableUFromRef(D, varid, 0).Datatype.xsitype = "RecordT")
									OK = OK And (GetVariableUFromRef(D, varid, 0).Datatype.subindexAccessSupported = False)
									If OK = True Then
										buttonErr(D, r, Menu, varid, subindex, "buttonValue", buttonValue, "", "error : Variable with type='RecordT' where RecordItems are referenced as button shall have subindexAccessSupported='true'")
									End If
								End If
							End If
						End If
					End If
				End If
			End If
		End If

	End Sub

	''' <summary>
	''' Counts one error and appends its location and text. subindex arrives as text and is
	''' converted back with CDbl; a value above 0 selects the RecordItemRef path, and 0 selects the
	''' VariableRef path. When whereAttr is "buttonValue", the Button child element is located
	''' instead of the reference.
	''' </summary>
	Private Sub buttonErr(ByRef D As clsTestCases.s_GD,
									 ByRef r As clsTestCases.sResult,
									 ByRef Menu As clsIODD.s_Menu,
									 ByVal varid As String,
									 ByVal subindex As String,
									 ByVal whereAttr As String,
									 ByVal whereAttrFind As String,
									 ByVal FindAttr As String,
									 ByVal errorText As String
									 )
		Dim sWhere As String
		r.myErrors += 1
		r.myErrorsMsg += vbCrLf
		r.myErrorsMsg += "  "
		sWhere = ""
		If whereAttr = "buttonValue" Then sWhere = "/iodd:Button"
		If CDbl(subindex) > 0 Then
			r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[@id=""" & Menu.id & """]/iodd:RecordItemRef[@variableId=""" & varid & """]" & sWhere, whereAttr, whereAttrFind, FindAttr)
		Else
			r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[@id=""" & Menu.id & """]/iodd:VariableRef[@variableId=""" & varid & """]" & sWhere, whereAttr, whereAttrFind, FindAttr)
		End If

		r.myErrorsMsg &= errorText
	End Sub

	''' <summary>
	''' Returns False as soon as any MenuRef Condition names exactly this variableId and subindex. A
	''' condition on a record item therefore does not match the whole variable, and the reverse
	''' holds too.
	''' </summary>
	Private Function CheckIsNotUsedAsCondition(ByRef D As clsTestCases.s_GD,
											  variableId As String,
											  subindex As Integer
											) As Boolean
		If IsNothing(D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection) = False Then
			For Each M As clsIODD.s_Menu In D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection
				If IsNothing(M.MenuRef) = False Then
					For Each R As clsIODD.s_MenuRef In M.MenuRef
						If (R.Condition.variableId = variableId) And (R.Condition.subindex = subindex) Then Return False
					Next
				End If
			Next
		End If
		Return True
	End Function

	''' <summary>
	''' Returns False if the variable is shown anywhere other than as a button. Any VariableRef to
	''' it without a buttonValue matches, whatever the subindex. For record items, a RecordItemRef
	''' with the same subindex and no buttonValue also matches. The reference under test has a
	''' buttonValue, so it never matches itself.
	''' </summary>
	Private Function CheckIsNotDisplayedOtherwise(ByRef D As clsTestCases.s_GD,
											  variableId As String,
											  subindex As Integer
											) As Boolean
		If IsNothing(D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection) = False Then
			For Each M As clsIODD.s_Menu In D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection
				If IsNothing(M.VariableRef) = False Then
					For Each rVR As clsIODD.s_UIVariableRef In M.VariableRef
						If (variableId = rVR.variableId) And (IsNothing(rVR.buttonValue) = True) Then Return False
					Next
				End If
				If subindex > 0 Then
					If IsNothing(M.RecordItemRef) = False Then
						For Each rRIR As clsIODD.s_UIRecordItemRef In M.RecordItemRef
							If (variableId = rRIR.variableId) And (rRIR.subindex = subindex) And (IsNothing(rRIR.buttonValue) = True) Then Return False
						Next
					End If
				End If
			Next
		End If
		Return True
	End Function

	''' <summary>
	''' Passes each VariableRef with its whole variable, and each RecordItemRef with the record item
	''' found by its subindex, to MenuFormat1. The e_RefType value tells MenuFormat1 which kind of
	''' reference it has.
	''' </summary>
	Public Function MenuFormat(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult
		Dim r As New clsTestCases.sResult
		Dim tname As String = "test case : ""Menu variable screen format"" : "

		Dim x As clsIODD.s_VariableU

		For Each M As clsIODD.s_Menu In D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection
			If IsNothing(M.VariableRef) = False Then
				For Each rVR As clsIODD.s_UIVariableRef In M.VariableRef
					x = GetVariableUFromRef(D, rVR.variableId, 0)
					MenuFormat1(r, rVR, x, D, e_RefType.VariableRef)
				Next
			End If
			If IsNothing(M.RecordItemRef) = False Then
				For Each rRIR As clsIODD.s_UIRecordItemRef In M.RecordItemRef
					x = GetVariableUFromRef(D, rRIR.variableId, rRIR.subindex)
					MenuFormat1(r, rRIR, x, D, e_RefType.RecordItemRef)
				Next
			End If

		Next
		If r.myErrors = 0 And r.myWarnings = 0 Then
			r.myErrorsMsg = tname & "ok"
		Else
			If r.myErrors = 0 Then
				r.myWarningsMsg = tname & "warnings occured" & r.myWarningsMsg
			Else
				r.myErrorsMsg = tname & "errors occured" & r.myErrorsMsg
			End If
		End If

		Return r
	End Function


End Class
