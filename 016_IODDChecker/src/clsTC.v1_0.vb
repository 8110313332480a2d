Option Strict On


Imports sResult = IODDChecker.clsTestCases.sResult	' Damit verkürze ich "IODDChecker.clsTestCases.sResult" auf "sResult"
Imports s_GD = IODDChecker.clsTestCases.s_GD	' Damit verkürze ich "IODDChecker.clsTestCases.s_GD" auf "s_GD"
Imports s_Variable = IODDChecker.clsIODD.s_Variable	' Damit verkürze ich "IODDChecker.clsIODD.s_Variable" auf "s_Variable"



Partial Public Class clsTC

#Region "TestCases : DatatypeRef in Datatypes (see also VariableCollection)"

	''' <summary>
	''' Checks the accessRightRestriction of each record item against the accessRights of the
	''' element that owns the record. Variables and the overlay get both the range check and the
	''' subindexAccessSupported check. Process data gets only the range check, with "ro" fixed as
	''' the parent right. The counters and messages in r start at zero and empty, and the owner
	''' checks add to them in order.
	''' </summary>
	Function AccessRightRestrictionRecordItems(ByRef D As s_GD) As sResult

		' result
		Dim r As New sResult
		' This title is put in front of the final message in both the ok and the failure cases.
		Dim t As String = "test case : ""accessRightRestriction in RecordItems"" : "


		' v, vu, ri, dt and ri2 are shared by the variable pass and the DirectParameterOverlay
		' pass below, so vu is reused between them.
		Dim v As s_Variable
		Dim vu As clsIODD.s_VariableU
		Dim ri As clsIODD.s_RecordItem
		Dim dt As clsIODD.s_Datatype
		Dim ri2 As clsIODD.s_RecordItem


		' Without this guard the For Each would run over a Nothing collection when the description
		' has no Variable elements.
		If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable) Then
			For Each v In D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable
				' An empty datatypeId means the variable carries its own Datatype element. Any
				' other value names an entry in DatatypeCollection.
				If v.DatatypeRef.datatypeId = "" Then
					' Datatype ist direkt im Variable-Element eingebettet
					If v.Datatype.xsitype = "RecordT" Then
						' RecordItems sind direkt im Datatype-Element eingebettet
						vu = GetVariableUFromVariable(D.IOD, v)
						' The inline Datatype may have no RecordItem array, so it is tested before
						' looping.
						If Not IsNothing(vu.Datatype.RecordItem) Then
							For Each ri In vu.Datatype.RecordItem
								' The range check gets the path of the inline Datatype. The
								' subindexAccessSupported check below gets a path narrowed to the
								' single RecordItem by its subindex.
								AccessRightRestrictionRITest(D.XMLstr, r, ri.accessRightRestriction, v.accessRights, v.id, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:Variable[@id=""" & v.id & """]/iodd:Datatype")
								' The subindexAccessSupported flag comes from the same inline
								' datatype that owns the record items.
								AccessRightRestrictionWithNoSASRITest(D.XMLstr, r, ri.accessRightRestriction, v.accessRights, v.id, ri.subindex, vu.Datatype.subindexAccessSupported, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:Variable[@id=""" & v.id & """]/iodd:Datatype/iodd:RecordItem[@subindex=""" & ri.subindex & """]")
							Next ri
						End If
					End If
				Else
					' Datatype wird mir DatatypeRef referenziert; Datatype-Element aus DatatypeCollection suchen
					For Each dt In D.IOD.ProfileBody.DeviceFunction.DatatypeCollection
						' The collection is searched linearly by id. A datatype that matches but
						' is not RecordT does not stop the search.
						If dt.id = v.DatatypeRef.datatypeId Then
							' Datatype-Element gefunden
							If dt.xsitype = "RecordT" Then
								' aha, es ist ein RecordT ; alle RecordItems untersuchen
								For Each ri2 In dt.RecordItem
									' For referenced datatypes both checks report at the
									' variable's DatatypeRef element, not at the shared datatype.
									' This is because one collection datatype can be used by
									' several variables that have different accessRights.
									AccessRightRestrictionRITest(D.XMLstr, r, ri2.accessRightRestriction, v.accessRights, v.id, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:Variable[@id=""" & v.id & """]/iodd:DatatypeRef")
									' The record items are tested against the referencing
									' variable's accessRights and the referenced datatype's
									' subindexAccessSupported.
									AccessRightRestrictionWithNoSASRITest(D.XMLstr, r, ri2.accessRightRestriction, v.accessRights, v.id, ri2.subindex, dt.subindexAccessSupported, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:Variable[@id=""" & v.id & """]/iodd:DatatypeRef")
								Next ri2
								' Searching ends at the first matching RecordT datatype, so a
								' later entry with the same id is not checked for this variable.
								Exit For
							End If
						End If
					Next dt
				End If
			Next v
		End If

		' The overlay counts as present unless both its datatypeId and its inline xsitype are
		' Nothing. A structure that was never filled leaves them that way, while a filled one
		' holds a string in at least one of them.
		If Not (IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.DatatypeRef.datatypeId) And IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype.xsitype)) Then
			' DirectParameterOverlay gefunden
			With D.IOD
				' This uses the same inline-or-referenced split as for variables, with the
				' overlay's own accessRights and id as the parent values.
				If .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.DatatypeRef.datatypeId = "" Then
					' Datatype ist direkt im Variable-Element eingebettet
					If .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype.xsitype = "RecordT" Then
						' RecordItems sind direkt im Datatype-Element eingebettet
						vu = GetVariableUFromDirectParameterOverlay(D.IOD, D.IOD.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay)
						' This guard against a missing RecordItem array matches the one in the
						' variable branch.
						If Not IsNothing(vu.Datatype.RecordItem) Then
							For Each ri In vu.Datatype.RecordItem
								' Paths for the overlay have no id predicate because the overlay
								' occurs at most once in the collection.
								AccessRightRestrictionRITest(D.XMLstr, r, ri.accessRightRestriction, .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.accessRights, .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.id, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:DirectParameterOverlay/iodd:Datatype")
								AccessRightRestrictionWithNoSASRITest(D.XMLstr, r, ri.accessRightRestriction, .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.accessRights, .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.id, ri.subindex, vu.Datatype.subindexAccessSupported, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:DirectParameterOverlay/iodd:Datatype/iodd:RecordItem[@subindex=""" & ri.subindex & """]")
							Next ri
						End If
					End If
				Else
					' Datatype wird über DatatypeRef referenziert; Datatype-Element aus DatatypeCollection suchen
					For Each dt In D.IOD.ProfileBody.DeviceFunction.DatatypeCollection
						' Only the first matching RecordT datatype is checked, as in the variable
						' branch.
						If dt.id = .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.DatatypeRef.datatypeId Then
							' Datatype-Element gefunden
							If dt.xsitype = "RecordT" Then
								' aha, es ist ein RecordT ; alle RecordItems untersuchen
								For Each ri2 In dt.RecordItem
									' The parent accessRights of the overlay are used exactly as a
									' variable's would be.
									AccessRightRestrictionRITest(D.XMLstr, r, ri2.accessRightRestriction, .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.accessRights, .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.id, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:DirectParameterOverlay/iodd:DatatypeRef")
									AccessRightRestrictionWithNoSASRITest(D.XMLstr, r, ri2.accessRightRestriction, .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.accessRights, .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.id, ri2.subindex, dt.subindexAccessSupported, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:DirectParameterOverlay/iodd:DatatypeRef")
								Next ri2
								' This leaves the datatype search after the first matching RecordT
								' datatype.
								Exit For
							End If
						End If
					Next dt
				End If
			End With
		End If


		' ProcessDataCollection

		If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection) Then
			' In and Out keep separate loop variables, so both halves of each ProcessData entry
			' are handled in the same pass.
			Dim pd As clsIODD.s_ProcessData
			Dim vuIn As clsIODD.s_VariableU
			Dim riIn As clsIODD.s_RecordItem
			Dim dtIn As clsIODD.s_Datatype
			Dim riIn2 As clsIODD.s_RecordItem
			Dim vuOut As clsIODD.s_VariableU
			Dim riOut As clsIODD.s_RecordItem
			Dim dtOut As clsIODD.s_Datatype
			Dim riOut2 As clsIODD.s_RecordItem
			' Each ProcessData entry is checked independently. The In and Out halves follow the
			' same inline-or-referenced logic as the variables.
			For Each pd In D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection
				' ProcessDataIn
				If pd.ProcessDataIn.DatatypeRef.datatypeId = "" Then
					' Datatype ist direkt im Variable-Element eingebettet
					If pd.ProcessDataIn.Datatype.xsitype = "RecordT" Then
						' RecordItems sind direkt im Datatype-Element eingebettet
						vuIn = GetVariableUFromPD(D.IOD, pd.ProcessDataIn)
						' An inline process-data RecordT may have no items, so this guards against
						' looping over Nothing.
						If Not IsNothing(vuIn.Datatype.RecordItem) Then
							For Each riIn In vuIn.Datatype.RecordItem
								' Process data has no accessRights attribute here, so "ro" is
								' passed. Under the rules in AccessRightRestrictionRITest only
								' "ro" or an empty restriction then passes, and "wo" or "rw" on an
								' item becomes an error.
								AccessRightRestrictionRITest(D.XMLstr, r, riIn.accessRightRestriction, "ro", pd.ProcessDataIn.id, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData[@id=""" & pd.id & """]/iodd:ProcessDataIn/iodd:Datatype")
							Next riIn
						End If
					End If
				Else
					' Datatype wird mir DatatypeRef referenziert; Datatype-Element aus DatatypeCollection suchen
					For Each dtIn In D.IOD.ProfileBody.DeviceFunction.DatatypeCollection
						' The search in DatatypeCollection matches the ProcessDataIn reference by
						' id.
						If dtIn.id = pd.ProcessDataIn.DatatypeRef.datatypeId Then
							' Datatype-Element gefunden
							If dtIn.xsitype = "RecordT" Then
								' aha, es ist ein RecordT ; alle RecordItems untersuchen
								For Each riIn2 In dtIn.RecordItem
									' The error is reported at the ProcessDataIn DatatypeRef of
									' the ProcessData selected by its id.
									AccessRightRestrictionRITest(D.XMLstr, r, riIn2.accessRightRestriction, "ro", pd.ProcessDataIn.id, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData[@id=""" & pd.id & """]/iodd:ProcessDataIn/iodd:DatatypeRef")
								Next riIn2
								' Only the first matching RecordT datatype is checked.
								Exit For
							End If
						End If
					Next dtIn
				End If
				' ProcessDataOut
				If pd.ProcessDataOut.DatatypeRef.datatypeId = "" Then
					' Datatype ist direkt im Variable-Element eingebettet
					If pd.ProcessDataOut.Datatype.xsitype = "RecordT" Then
						' RecordItems sind direkt im Datatype-Element eingebettet
						vuOut = GetVariableUFromPD(D.IOD, pd.ProcessDataOut)
						' This guards the inline ProcessDataOut record array in the same way as
						' the In side.
						If Not IsNothing(vuOut.Datatype.RecordItem) Then
							For Each riOut In vuOut.Datatype.RecordItem
								' ProcessDataOut is also checked against the fixed "ro" parent
								' right, the same as ProcessDataIn.
								AccessRightRestrictionRITest(D.XMLstr, r, riOut.accessRightRestriction, "ro", pd.ProcessDataOut.id, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData[@id=""" & pd.id & """]/iodd:ProcessDataOut/iodd:Datatype")
							Next riOut
						End If
					End If
				Else
					' Datatype wird mir DatatypeRef referenziert; Datatype-Element aus DatatypeCollection suchen
					For Each dtOut In D.IOD.ProfileBody.DeviceFunction.DatatypeCollection
						' The search in DatatypeCollection matches the ProcessDataOut reference by
						' id.
						If dtOut.id = pd.ProcessDataOut.DatatypeRef.datatypeId Then
							' Datatype-Element gefunden
							If dtOut.xsitype = "RecordT" Then
								' aha, es ist ein RecordT ; alle RecordItems untersuchen
								For Each riOut2 In dtOut.RecordItem
									' The error is reported at the ProcessDataOut DatatypeRef of
									' this ProcessData.
									AccessRightRestrictionRITest(D.XMLstr, r, riOut2.accessRightRestriction, "ro", pd.ProcessDataOut.id, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection/iodd:ProcessData[@id=""" & pd.id & """]/iodd:ProcessDataOut/iodd:DatatypeRef")
								Next riOut2
								' This ends the search after the first matching RecordT datatype.
								Exit For
							End If
						End If
					Next dtOut
				End If
			Next pd
		End If


		' test result
		If r.myErrors = 0 And r.myWarnings = 0 Then
			' When nothing was found, the error message field carries the "ok" text, so callers
			' read a status from myErrorsMsg even on success.
			r.myErrorsMsg = t & "ok"
		ElseIf r.myErrors = 0 Then
			' With warnings only, the collected warning lines, each starting with a line break,
			' follow the header, e.g. "...: warnings occured" followed by one line per warning.
			r.myWarningsMsg = t & "warnings occured" & r.myWarningsMsg
		Else
			' When there are errors, only the error message gets the header. Any warning lines
			' stay in myWarningsMsg without a title.
			r.myErrorsMsg = t & "errors occured" & r.myErrorsMsg
		End If
		' return result
		Return r
	End Function

	''' <summary>
	''' Adds one error to r when a non-empty restriction is outside what the parent access right
	''' allows. With "ro" only "ro" is allowed, with "wo" only "wo", and with "rw" any of "ro", "wo"
	''' or "rw". For example, parent "ro" with restriction "rw" counts one error. A parent value
	''' other than the three listed never produces an error.
	''' </summary>
	Private Sub AccessRightRestrictionRITest(ByRef XMLstr As String, ByRef r As sResult, ByVal AccessRightRestriction As String, ByVal AccessRights As String, ByVal VarId As String, ByVal GLC_Pfad As String)

		' An empty restriction means the item inherits the parent right, so there is nothing to
		' check.
		Select Case AccessRightRestriction
			Case ""
			Case Else
				' Prüfen, ob ob der accessRightRestriction-Wert im erlaubten Bereich liegt
				Dim bError As Boolean = False
				' The Select on the parent right has no Case Else, so bError stays False for
				' unknown or empty accessRights.
				Select Case AccessRights
					Case "ro"
						If Not AccessRightRestriction = "ro" And Not AccessRightRestriction = "" Then bError = True
					Case "wo"
						If Not AccessRightRestriction = "wo" And Not AccessRightRestriction = "" Then bError = True
					Case "rw"
						If Not AccessRightRestriction = "rw" And Not AccessRightRestriction = "ro" And Not AccessRightRestriction = "wo" And Not AccessRightRestriction = "" Then bError = True
				End Select
				If bError Then
					' The text returned by xlib.GLC for the path, given "accessRights" as its last
					' argument, is put in front of the error text on a new indented line.
					r.myErrors += 1 : r.myErrorsMsg &= vbCrLf & "  " & xlib.GLC(XMLstr, GLC_Pfad, "", "", "accessRights") : r.myErrorsMsg &= "error : accessRightRestriction " & AccessRightRestriction & " not allowed."
				End If
		End Select

	End Sub

	''' <summary>
	''' Warns when a record whose datatype has subindexAccessSupported False gives an item the "wo"
	''' restriction under a "rw" parent. For example, parent "rw" with item "wo" and flag False adds
	''' one warning, while the same item with flag True adds nothing. It never adds errors.
	''' </summary>
	Private Sub AccessRightRestrictionWithNoSASRITest(ByRef XMLstr As String, ByRef r As sResult, ByVal AccessRightRestriction As String, ByVal AccessRights As String, ByVal VarId As String, ByVal subindex As Byte, ByVal subindexAccessSupported As Boolean, ByVal GLC_Pfad As String)
		' Wenn der Wert für @subindexAccessSupported dieses Datatypes "false" ist, dann darf für accessRightRestriction der Wert "wo" nicht vorkommen.
		' Wenn es einen Wert == "wo" gibt, Warning ausgeben
		If subindexAccessSupported = False Then
			' A "wo" restriction under a "ro" or "wo" parent is not warned about here. That
			' combination is already handled by the range check.
			If AccessRights = "rw" And AccessRightRestriction = "wo" Then
				' The message location comes from xlib.GLC with the given path and an empty last
				' argument.
				r.myWarnings += 1 : r.myWarningsMsg &= vbCrLf & "  " & xlib.GLC(XMLstr, GLC_Pfad, "", "", "") : r.myWarningsMsg &= "warning : accessRightRestriction='wo' with subindexAccessSupported='false'."
			End If
		End If
	End Sub

#End Region


#Region "TestCases : Not used Datatypes"

	''' <summary>
	''' Reports each DatatypeCollection entry whose id is not referenced by any variable, other
	''' datatype, the DirectParameterOverlay or process data. As a side effect it also reports
	''' record items that reference their own datatype. The work grows with the number of datatypes
	''' times the number of places searched.
	''' </summary>
	Function NotUsedDataTypes(ByRef D As s_GD) As sResult

		' Die Definition des Datatype-Elemnt's mit der ID iodd:Datatype/@id muss in mindestens einem Name-Element verwendet werden.
		' Es genügt, wenn es irgendeinen Verweis auf den Datatype-Eintrag gibt:
		'  - im VariableCollection-Element z. B. über Element-Attribut iodd:Variable/@datatypeRef
		'  - im RecordT-Element von anderen Datatype-Elementen über iodd:RecordItem/@datatypeRef
		'  - im Array-Element von anderen Datatype-Elementen über iodd:Datatype[xsitype=ArrayT]/@datatypeRef

		' result
		Dim r As New sResult
		' This title is put in front of the final message, the same as in the first test case.
		Dim t As String = "test case : ""Not used Datatypes"" : "

		' Without a DatatypeCollection there is nothing to check, and the result becomes "ok".
		If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.DatatypeCollection) Then
			' dt_used is cleared for every datatype, and any of the four searches below can set
			' it.
			Dim dt_used As Boolean = False
			' Alle DatatypeRefs durchgehen und prüfen, ob die referenzierte Datatype-ID existiert
			For Each dt As clsIODD.s_Datatype In D.IOD.ProfileBody.DeviceFunction.DatatypeCollection
				dt_used = False
				' Datatypes in Variable-Element
				If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable) Then
					' Variables are searched first. A match found here still lets the
					' other-datatype loop run for the circular-reference check.
					For Each v As s_Variable In D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable
						' A reference from the variable's own DatatypeRef counts as use.
						If v.DatatypeRef.datatypeId <> "" Then
							' Datatype wird über DatatypeRef referenziert
							If v.DatatypeRef.datatypeId = dt.id Then
								' This records the match without leaving the loop at once. The
								' check at the end of the variable body then stops the variable
								' search.
								dt_used = True
							End If
						Else
							' RecordItems
							If v.Datatype.xsitype = "RecordT" Then
								' Inline RecordT variables count a use when any record item's
								' DatatypeRef names this id.
								For Each ri As clsIODD.s_RecordItem In v.Datatype.RecordItem
									If ri.DatatypeRef.datatypeId = dt.id Then
										dt_used = True
										Exit For
									End If
								Next ri
							ElseIf v.Datatype.xsitype = "ArrayT" Then
								' An inline ArrayT variable counts as a use when its element
								' DatatypeRef names the id.
								If v.Datatype.DatatypeRef.datatypeId = dt.id Then
									' Datatype wird in ArrayT referenziert
									dt_used = True
									' This Exit For leaves the variable loop, because the array
									' test is not inside a record-item loop.
									Exit For
								End If
							End If
						End If
						' The variable search stops after the first variable that references the
						' id.
						If dt_used Then Exit For
					Next v
				End If


				' Datatypes in anderen Datatypes (RecordT / ArrayT)
				For Each dt2 As clsIODD.s_Datatype In D.IOD.ProfileBody.DeviceFunction.DatatypeCollection
					' RecordItems
					If dt2.xsitype = "RecordT" Then
						' The items of each RecordT datatype are compared with the current id. The
						' same pass also catches a record that contains itself.
						For Each ri As clsIODD.s_RecordItem In dt2.RecordItem
							' This error is raised only when the record item belongs to the
							' datatype that it references, e.g. Datatype id "X" with a RecordItem
							' whose DatatypeRef is "X".
							If dt2.id = dt.id And ri.DatatypeRef.datatypeId = dt.id Then
								' Circular References sind per XSD erlaubt, aber nicht sinnvoll
								r.myErrors += 1 : r.myErrorsMsg &= vbCrLf & "  " & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:DatatypeCollection/iodd:Datatype[@id=""" & dt.id & """]/iodd:RecordItem[@subindex=""" & ri.subindex & """]", "", "", "") : r.myErrorsMsg &= "error : DatatypeRef is circular reference"
							End If
							' The self-reference above also sets dt_used, so a datatype that only
							' refers to itself is not reported as unused.
							If ri.DatatypeRef.datatypeId = dt.id Then
								dt_used = True
								' This stops scanning the items of this record after the first
								' match.
								Exit For
							End If
						Next ri
					ElseIf dt2.xsitype = "ArrayT" Then
						' An ArrayT datatype whose element DatatypeRef names this id counts as a
						' use.
						If dt2.DatatypeRef.datatypeId = dt.id Then
							' Datatype wird in ArrayT referenziert
							dt_used = True
							' This leaves the datatype loop entirely as soon as an array reference
							' is found.
							Exit For
						End If
					End If
					' The datatype loop stops early only when a use is known and the current entry
					' is the datatype itself. Otherwise it keeps running so that later entries are
					' still checked for the self-reference error.
					If dt_used And dt2.id = dt.id Then Exit For
				Next dt2

				' Datatypes in DirectParameterOverlay
				' gibt im DirectParameterOverlay nur ein Datatype-Element und kein RecordT oder ArrayT
				If Not (IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.DatatypeRef.datatypeId) And IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype.xsitype)) Then
					' DirectParameterOverlay gefunden
					With D.IOD
						' The overlay uses the same presence test as in the first test case. A
						' direct DatatypeRef match counts first, and its inline record items are
						' checked only when there is no direct match.
						If .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.DatatypeRef.datatypeId = dt.id Then
							dt_used = True
						Else
							' Only inline RecordT items of the overlay are examined for
							' references.
							If .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype.xsitype = "RecordT" Then
								' The inline RecordItem array may be Nothing, so it is tested
								' before looping.
								If Not IsNothing(.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype.RecordItem) Then
									For Each ri As clsIODD.s_RecordItem In .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype.RecordItem
										' Any overlay record item that references the id counts as
										' a use.
										If ri.DatatypeRef.datatypeId = dt.id Then
											dt_used = True
											' This leaves the overlay item loop after the first
											' match.
											Exit For
										End If
									Next ri
								End If
							End If
						End If
					End With
				End If

				' Datatypes in ProcessDataIn / ProcessDataOut
				If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection) Then
					' Each ProcessData entry is searched on both its In and Out sides. Inline
					' RecordT and ArrayT datatypes are scanned as for variables.
					For Each pd As clsIODD.s_ProcessData In D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection
						' ProcessDataIn
						If pd.ProcessDataIn.DatatypeRef.datatypeId <> "" Then
							' Datatype wird über DatatypeRef referenziert
							If pd.ProcessDataIn.DatatypeRef.datatypeId = dt.id Then
								' A direct DatatypeRef on ProcessDataIn marks the datatype as
								' used.
								dt_used = True
							End If
						Else
							' RecordItems
							If pd.ProcessDataIn.Datatype.xsitype = "RecordT" Then
								' Inline ProcessDataIn record items are scanned for a DatatypeRef
								' that names the id.
								For Each ri As clsIODD.s_RecordItem In pd.ProcessDataIn.Datatype.RecordItem
									' A match on any inline ProcessDataIn record item counts as a
									' use.
									If ri.DatatypeRef.datatypeId = dt.id Then
										dt_used = True
										' This stops the record-item scan after the first match.
										Exit For
									End If
								Next ri
							ElseIf pd.ProcessDataIn.Datatype.xsitype = "ArrayT" Then
								' An inline ProcessDataIn array whose element DatatypeRef names
								' the id counts as a use.
								If pd.ProcessDataIn.Datatype.DatatypeRef.datatypeId = dt.id Then
									' Datatype wird in ArrayT referenziert
									dt_used = True
									' This leaves the whole ProcessData loop, so the Out side is
									' not searched once an In array matches.
									Exit For
								End If
							End If
						End If
						' The Out side is skipped once the In side has already shown a use.
						If dt_used Then Exit For
						' ProcessDataOut
						If pd.ProcessDataOut.DatatypeRef.datatypeId <> "" Then
							' Datatype wird über DatatypeRef referenziert
							If pd.ProcessDataOut.DatatypeRef.datatypeId = dt.id Then
								' A direct DatatypeRef on ProcessDataOut marks the datatype as
								' used.
								dt_used = True
							End If
						Else
							' RecordItems
							If pd.ProcessDataOut.Datatype.xsitype = "RecordT" Then
								' Inline ProcessDataOut record items are scanned in the same way
								' as the In side.
								For Each ri As clsIODD.s_RecordItem In pd.ProcessDataOut.Datatype.RecordItem
									' A match on any inline ProcessDataOut record item counts as a
									' use.
									If ri.DatatypeRef.datatypeId = dt.id Then
										dt_used = True
										' This stops the record-item scan after the first match.
										Exit For
									End If
								Next ri
							ElseIf pd.ProcessDataOut.Datatype.xsitype = "ArrayT" Then
								' An inline ProcessDataOut array whose element DatatypeRef names
								' the id counts as a use.
								If pd.ProcessDataOut.Datatype.DatatypeRef.datatypeId = dt.id Then
									' Datatype wird in ArrayT referenziert
									dt_used = True
									' This leaves the ProcessData loop after an Out array match.
									Exit For
								End If
							End If
						End If
						' This stops the ProcessData search after the first entry that references
						' the id.
						If dt_used Then Exit For
					Next pd
				End If

				' One error is added per unreferenced datatype, reported at its DatatypeCollection
				' entry by id. For example, three unused entries give a myErrors count of three.
				If Not dt_used Then
					r.myErrors += 1 : r.myErrorsMsg &= vbCrLf & "  " & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:DatatypeCollection/iodd:Datatype[@id=""" & dt.id & """]", "", "", "") : r.myErrorsMsg &= "error : Datatype '" & dt.id & "' is not used anywhere"
				End If
			Next dt
		End If


		' test result
		If r.myErrors = 0 And r.myWarnings = 0 Then
			' On success the "ok" status is stored in myErrorsMsg, the same as in the first test
			' case.
			r.myErrorsMsg = t & "ok"
		ElseIf r.myErrors = 0 Then
			' This test only adds errors, so this branch is reached only when the counts start
			' non-zero.
			r.myWarningsMsg = t & "warnings occured" & r.myWarningsMsg
		Else
			' When there are errors, the header is followed by one indented line per unused
			' datatype or self-reference.
			r.myErrorsMsg = t & "errors occured" & r.myErrorsMsg
		End If
		' return result
		Return r
	End Function

#End Region


End Class
