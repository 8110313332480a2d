' Runs four IODD validation test cases, each taking the shared s_GD by reference and returning an
' sResult with error and warning counts and accumulated message text. Each check walks parsed
' collections (device variables, menu references, text languages) and compares them with reference
' data: standard definitions, the unit table, the textId attributes found in the raw XML, or a
' second document read from disk. Every violation increments a counter and appends a line, usually
' prefixed with the location string that xlib.GLC builds from D.XMLstr. All four finish with the
' same summary step. ExternalTextRef replaces D.IOD with a freshly read object, so the caller's D
' holds that object after the call.
Imports System.Xml
Imports System.IO

Partial Public Class clsTC

#Region "Group12: Structure existence and content"

    ''' <summary>
    ''' Reports as an error each device Variable id that also appears among the standard definition
    ''' variables, and does the same for the single DirectParameterOverlay id. The searches are
    ''' linear, and Exit For stops at the first match, so each device id yields at most one error.
    ''' </summary>
    Public Function StdNamesNotUsed(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult
        Dim r As New clsTestCases.sResult
        Dim work As String = "test case : ""Conflict with standard definition names"" : "
        Dim found As Boolean
        Dim v As clsIODD.s_Variable
        Dim vg As clsIODD.s_Variable
        Dim founddpo As Boolean
        Dim vgdpo As clsIODD.s_Variable

        ' For Each over a Nothing array would throw, so a device with no Variable elements skips
        ' this part.
        If IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable) = False Then
            For Each v In D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable
                found = False
                For Each vg In D.IODStdDef.VariableCollection.Variable
                    If (vg.id = v.id) Then
                        found = True
                        Exit For
                    End If
                Next
                If found Then
                    r.myErrors += 1
                    r.myErrorsMsg &= vbCrLf
                    r.myErrorsMsg &= "  "
                    ' GLC receives the XML text, the element path and the id attribute/value pair
                    ' that identify the offending element, and its result comes before the error
                    ' text on the same line.
                    r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:Variable", "id", v.id, "")
                    r.myErrorsMsg &= "error : id " & v.id & " is a standard definition name"
                End If
            Next
        End If

        If IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay) = False Then
            ' DirectParameterOverlay is a single element rather than an array, so only its one id
            ' is searched for among the standard variables.
            With D.IOD
                founddpo = False
                For Each vgdpo In D.IODStdDef.VariableCollection.Variable
                    If vgdpo.id = .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.id Then
                        founddpo = True
                        Exit For
                    End If
                Next
                If founddpo Then
                    r.myErrors += 1
                    r.myErrorsMsg &= vbCrLf
                    r.myErrorsMsg &= "  "
                    r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:DirectParameterOverlay", "id", .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.id, "")
                    r.myErrorsMsg &= "error : id " & .ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.id & " is a standard definition name"
                End If
            End With
        End If

        ' This function never increments myWarnings, so the result is either "ok" or the "errors
        ' occured" heading followed by the collected error lines.
        If (r.myErrors = 0 And r.myWarnings = 0) Then
            r.myErrorsMsg = work & "ok"
        Else
            If (r.myErrors = 0) Then
                ' When errors exist, the heading goes only on myErrorsMsg and any warnings text is
                ' left without it. For example, two errors give work & "errors occured" followed
                ' by two lines, each starting with CRLF and two spaces.
                r.myWarningsMsg = work & "warnings occured" & r.myWarningsMsg
            Else
                r.myErrorsMsg = work & "errors occured" & r.myErrorsMsg
            End If
        End If
        Return r
    End Function

    ''' <summary>
    ''' Checks every unitCode given on a menu's VariableRef and RecordItemRef entries against the
    ''' Code values in D.IODUnits.UnitCollection. Each code that is not found is one error.
    ''' </summary>
    Public Function UnitCode(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult
        Dim r As New clsTestCases.sResult
        Dim work As String = "test case : ""UnitCode"" : "
        Dim uir As clsIODD.s_UIVariableRef
        Dim uvfound As Boolean
        Dim u As clsIODDUnits.s_Unit
        Dim uirir As clsIODD.s_UIRecordItemRef
        Dim uvfoundir As Boolean
        Dim vu As clsIODDUnits.s_Unit
        Dim m As clsIODD.s_Menu

        For Each m In D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection
            If IsNothing(m.VariableRef) = False Then
                For Each uir In m.VariableRef
                    ' An empty unitCode means the reference carries no unit, so it is not looked
                    ' up and cannot produce an error.
                    If uir.unitCode <> "" Then
                        uvfound = False
                        For Each u In D.IODUnits.UnitCollection
                            If u.Code = uir.unitCode Then
                                uvfound = True
                                Exit For
                            End If
                        Next
                        If uvfound = False Then
                            r.myErrors += 1
                            r.myErrorsMsg &= vbCrLf
                            r.myErrorsMsg &= "  "
                            ' The menu id in the path predicate narrows the location to the right
                            ' menu, the VariableRef is picked by its variableId, and "unitCode"
                            ' names the attribute that is reported.
                            r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[@id=""" & m.id & """]/iodd:VariableRef", "variableId", uir.variableId, "unitCode")
                            r.myErrorsMsg &= "error : " & uir.unitCode & " is not a valid unit code"
                        End If
                    End If
                Next
            End If
            If IsNothing(m.RecordItemRef) = False Then
                For Each uirir In m.RecordItemRef
                    If uirir.unitCode <> "" Then
                        uvfoundir = False
                        For Each vu In D.IODUnits.UnitCollection
                            If vu.Code = uirir.unitCode Then
                                uvfoundir = True
                                Exit For
                            End If
                        Next
                        If uvfoundir = False Then
                            r.myErrors += 1
                            r.myErrorsMsg &= vbCrLf
                            r.myErrorsMsg &= "  "
                            ' A variable can have several RecordItemRef entries in one menu, so
                            ' the path selects by variableId and the subindex picks the exact
                            ' item.
                            r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[@id=""" & m.id & """]/iodd:RecordItemRef[@variableId=""" & uirir.variableId & """]", "subindex", uirir.subindex, "unitCode")
                            r.myErrorsMsg &= "error : " & uirir.unitCode & " is not a valid unit code"

                        End If
                    End If
                Next
            End If
        Next

        If (r.myErrors = 0 And r.myWarnings = 0) Then
            r.myErrorsMsg = work & "ok"
        Else
            If (r.myErrors = 0) Then
                r.myWarningsMsg = work & "warnings occured" & r.myWarningsMsg
            Else
                r.myErrorsMsg = work & "errors occured" & r.myErrorsMsg
            End If
        End If
        Return r
    End Function

    ''' <summary>
    ''' Checks the text collection of the IODD itself. The primary language must be "en", every Text
    ''' id in every language must be referenced by some textId attribute in the raw XML, and ids of
    ''' the first language missing from another language give warnings. Language codes and
    ''' TextRedefine ids are also validated.
    ''' </summary>
    Public Function InternalTextRef(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult
        Dim m As New clsTestCases.sResult
        Dim work As String = "test case : ""ExternalTextCollection"" : "
        Dim xpath As String
        Dim s As IO.TextReader
        Dim Reader As XmlReader
        Dim l As clsIODD.s_Language
        Dim tf As Boolean
        Dim t As clsIODD.s_Text
        Dim TextIdUsed() As String
        Dim stmp As String
        Dim fa As Boolean
        Dim li As Integer
        Dim l2 As clsIODD.s_Language
        Dim t1 As clsIODD.s_Text
        Dim t2 As clsIODD.s_Text
        Dim i As Integer
        Dim l3 As clsIODD.s_Language
        Dim TextRedefineOK As Boolean
        Dim l4 As clsIODD.s_Language
        Dim l5 As clsIODD.s_TextRedefine
        Dim s0 As String
        Dim sc As String

        ' XmlGetValue takes this backslash-separated path without namespace prefixes, unlike the
        ' namespaced XPath strings given to GLC.
        xpath = "IODevice\ExternalTextCollection\PrimaryLanguage"

        s0 = xlib.XmlGetValue(D.XMLstr, xpath, "xml:lang")
        If (s0 <> "en") Then
            m.myErrors += 1
            m.myErrorsMsg &= vbCrLf
            m.myErrorsMsg &= "  "
            m.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ExternalTextCollection/iodd:PrimaryLanguage", "", "", "xml:lang")
            m.myErrorsMsg &= "error : PrimaryLanguage shall be xml:lang='en'"
        End If

        ' ReDim to -1 gives a zero-length array, so Length starts at 0 for the append idiom below.
        ' If the XML has no textId attributes at all, every Text id is reported as unused.
        ReDim TextIdUsed(-1)
        s = New IO.StringReader(D.XMLstr)
        Reader = New XmlTextReader(s)
        ' With no resolver set, the reader does not fetch external DTDs or entities while scanning
        ' the string.
        DirectCast(Reader, XmlTextReader).XmlResolver = Nothing
        With Reader
            While .Read
                If .NodeType = XmlNodeType.Element Then
                    ' MoveToNextAttribute visits the current element's attributes in turn, and the
                    ' next Read moves on from the attribute to the next node. An attribute named
                    ' exactly textId on any element counts, and repeated values are stored again.
                    If .AttributeCount > 0 Then
                        While .MoveToNextAttribute
                            If .Name = "textId" Then
                                ' Grows the array by one. At length 0, ReDim Preserve (0) gives
                                ' length 1 and the value goes to index 0.
                                ReDim Preserve TextIdUsed(TextIdUsed.Length)
                                TextIdUsed(TextIdUsed.Length - 1) = .Value
                            End If
                        End While
                    End If
                End If
            End While
            .Close()
        End With
        s.Close()

        ' Every language is scanned, the primary one included, so an unreferenced id present in
        ' three languages gives three errors.
        For Each l In D.IOD.ExternalTextCollection.Language
            If IsNothing(l.Text) = False Then
                For Each t In l.Text
                    tf = False
                    stmp = ""
                    For Each stmp In TextIdUsed
                        If stmp = t.id Then
                            tf = True
                            Exit For
                        End If
                    Next
                    If (tf = False) Then
                        m.myErrors += 1
                        m.myErrorsMsg &= vbCrLf
                        m.myErrorsMsg &= "  "
                        ' A language reported as "en" is located under PrimaryLanguage and any
                        ' other under Language, which matches the PrimaryLanguage check above.
                        If (l.xmllang = "en") Then
                            m.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ExternalTextCollection/iodd:PrimaryLanguage/iodd:Text", "id", t.id.ToString, "")
                        Else
                            m.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ExternalTextCollection/iodd:Language/iodd:Text", "id", t.id.ToString, "")
                        End If
                        m.myErrorsMsg &= "error : Text id=" & t.id & " is not used"
                    End If
                Next
            End If
        Next

        ' Language(0) is the reference set. For each later language, each of its Text ids must
        ' appear in that language, and each missing one is a warning without a location. A later
        ' language with no Text elements gives no warnings at all.
        If IsNothing(D.IOD.ExternalTextCollection.Language(0).Text) = False Then
        For li = 1 To D.IOD.ExternalTextCollection.Language.Length - 1
            l2 = D.IOD.ExternalTextCollection.Language(li)
            For Each t1 In D.IOD.ExternalTextCollection.Language(0).Text
                fa = False
                If IsNothing(l2.Text) = False Then
                    For Each t2 In l2.Text
                        If t1.id = t2.id Then
                            fa = True
                            Exit For
                        End If
                    Next
                    If (fa = False) Then
                        m.myWarnings += 1
                        ' Line breaks are added only between warnings, so the first warning
                        ' follows the heading directly without one.
                        If m.myWarnings > 1 Then
                            m.myWarningsMsg &= vbCrLf
                        End If
                        m.myWarningsMsg &= "  "
                        m.myWarningsMsg &= "warning : Text id=" & t1.id & " is not translated to '" & l2.xmllang & "'"
                    End If
                End If
            Next
        Next
        End If

        'iso code:
        'http://www.loc.gov/standards/iso639-2/php/code_list.php
        '(iso639-1 automatically verified)
        For i = 1 To D.IOD.ExternalTextCollection.Language.Length - 1
            ' Index 0 is skipped because its code was already required to be "en". Length is
            ' tested first: "deu" is an error, while a two-letter code that CheckISOLanguage
            ' rejects is only a warning.
            l3 = D.IOD.ExternalTextCollection.Language(i)
            If (l3.xmllang.Length <> 2) Then
                m.myErrors += 1
                m.myErrorsMsg &= vbCrLf
                m.myErrorsMsg &= "  "
                m.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ExternalTextCollection/iodd:Language", "lang", l3.xmllang, "")
                m.myErrorsMsg &= "error : Language code shall consist of exactly 2 letters"
            ElseIf CheckISOLanguage(l3.xmllang) = False Then
                m.myWarnings += 1
                m.myWarningsMsg &= vbCrLf
                m.myWarningsMsg &= "  "
                m.myWarningsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ExternalTextCollection/iodd:Language", "lang", l3.xmllang, "")
                m.myWarningsMsg &= "warning : '" & l3.xmllang & "' is not a valid ISO 639-1 language code"
            End If
        Next

        For Each l4 In D.IOD.ExternalTextCollection.Language
            If Not IsNothing(l4.TextRedefine) Then
                For Each l5 In l4.TextRedefine
                    TextRedefineOK = True
                    ' Not applies to the comparison, so any id not starting with the prefix is
                    ' rejected. The suffix must then be exactly one of "1" to "16":
                    ' "STD_TN_DeviceSpecific_7" passes, while "_07" and "_17" fail.
                    If Not InStr(l5.id, "STD_TN_DeviceSpecific_") = 1 Then
                        TextRedefineOK = False
                    Else
                        sc = Mid(l5.id, Len("STD_TN_DeviceSpecific_") + 1)
                        Select Case sc
                            Case "1", "2", "3", "4", "5", "6", "7", "8", "9", "10", "11", "12", "13", "14", "15", "16"

                            Case Else
                                TextRedefineOK = False
                        End Select
                    End If
                    If Not TextRedefineOK Then
                        m.myErrors += 1
                        m.myErrorsMsg &= vbCrLf
                        m.myErrorsMsg &= "  "
                        If (l4.xmllang = "en") Then
                            m.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ExternalTextCollection/iodd:PrimaryLanguage/iodd:TextRedefine", "id", l5.id.ToString, "")
                        Else
                            m.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ExternalTextCollection/iodd:Language/iodd:TextRedefine", "id", l5.id.ToString, "")
                        End If
                        m.myErrorsMsg &= "error : TextRedefine id='" & l5.id & "' is not allowed. Only 'STD_TN_DeviceSpecific_1..16' are allowed."
                    End If
                Next
            End If
        Next

        If (m.myErrors = 0 And m.myWarnings = 0) Then
            m.myErrorsMsg = work & "ok"
        Else
            If (m.myErrors = 0) Then
                m.myWarningsMsg = work & "warnings occured" & m.myWarningsMsg
            Else
                m.myErrorsMsg = work & "errors occured" & m.myErrorsMsg
            End If
        End If
        Return m
    End Function


    ''' <summary>
    ''' Validates an external text document against an IODD. D.IOD is reloaded from
    ''' D.FileNameParent, and IODParent is read from D.FileName through ReadIODDLang. The checks
    ''' cover IODParent's language codes, the overlap of its first language with the IODD languages,
    ''' Text ids in both directions between the two first languages, and TextRedefine ids.
    ''' </summary>
    Public Function ExternalTextRef(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult
        Dim m As New clsTestCases.sResult
        Dim work As String = "test case : ""External text document"" : "
        Dim IODParent As clsIODD
        Dim il As Integer
        Dim l As clsIODD.s_Language
        Dim l0 As clsIODD.s_Language
        Dim tLinkOK As Boolean
        Dim t0 As clsIODD.s_Text
        Dim t As clsIODD.s_Text
        Dim tLinkOK0 As Boolean
        Dim t0m As clsIODD.s_Text
        Dim t0mp As clsIODD.s_Text
        Dim l00 As clsIODD.s_Language
        Dim TextRedefineOK As Boolean
        Dim l0mrtr As clsIODD.s_TextRedefine
        Dim s0mrtrid As String

        'Extract IODparent
        D.IOD = New clsIODD
        Dim afc() As clsIODD.s_AssociatedFiles = Nothing
        ' The file named by FileNameParent is looked up relative to the path GetPathWithSlash
        ' derives from D.FileName. Any code other than ok ends the test at once with one error,
        ' and the message is replaced rather than appended.
        If D.IOD.ReadIODDForCheck(GetPathWithSlash(D.FileName) & D.FileNameParent, afc) <> clsErr.Code.ok Then
            m.myErrors += 1
            m.myErrorsMsg = work & "system error reading IODD"
            Return m
        End If
        IODParent = New clsIODD
        If (IODParent.ReadIODDLang(D.FileName, 0) <> clsErr.Code.ok) Then
            m.myErrors += 1
            m.myErrorsMsg = work & "system error reading IODD"
            Return m
        End If

        ' Unlike InternalTextRef, this loop starts at index 0, so every language of the document
        ' read into IODParent is checked: codes of any length other than 2 are errors, and
        ' two-letter codes rejected by CheckISOLanguage are warnings.
        For il = 0 To IODParent.ExternalTextCollection.Language.Length - 1
            l = IODParent.ExternalTextCollection.Language(il)
            If (l.xmllang.Length <> 2) Then
                m.myErrors += 1
                m.myErrorsMsg &= vbCrLf
                m.myErrorsMsg &= "  "
                m.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:ExternalTextDocument/iodd:Language", "lang", l.xmllang, "")
                m.myErrorsMsg &= "error : Language code shall consist of exactly 2 letters"
            ElseIf CheckISOLanguage(l.xmllang) = False Then
                m.myWarnings += 1
                m.myWarningsMsg &= vbCrLf
                m.myWarningsMsg &= "  "
                m.myWarningsMsg &= xlib.GLC(D.XMLstr, "/iodd:ExternalTextDocument/iodd:Language", "lang", l.xmllang, "")
                m.myWarningsMsg &= "warning : '" & l.xmllang & "' is not a valid ISO 639-1 language code"
            End If
        Next

        'Compare xml:lang shall not be included
        For Each l0 In D.IOD.ExternalTextCollection.Language
            ' Only IODParent's first language is compared, but against every IODD language. Each
            ' match is one error with no location prefix.
            If (IODParent.ExternalTextCollection.Language(0).xmllang = l0.xmllang) Then
                m.myErrors += 1
                m.myErrorsMsg &= vbCrLf
                m.myErrorsMsg &= "  "
                m.myErrorsMsg &= "error : language '" & l0.xmllang & "' is included in IODD, not allowed in external document"
            End If
        Next

        'Compare Text@id: all matching ids in IODevice\lang shall be used in ExternalTextDocument\lang
        If IsNothing(IODParent.ExternalTextCollection.Language(0).Text) = False Then
        ' Each Text id in IODParent's first language must exist in the IODD's first language. If
        ' the IODD's first language has no Text elements, every id checked here is an error.
        For Each t0 In IODParent.ExternalTextCollection.Language(0).Text
            tLinkOK = False
            If IsNothing(D.IOD.ExternalTextCollection.Language(0).Text) = False Then
                For Each t In D.IOD.ExternalTextCollection.Language(0).Text
                    If t.id = t0.id Then
                        tLinkOK = True
                        Exit For
                    End If
                Next
            End If
            If Not tLinkOK Then
                m.myErrors += 1
                m.myErrorsMsg &= vbCrLf
                m.myErrorsMsg &= "  "
                m.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:ExternalTextDocument/iodd:Language/iodd:Text", "id", t0.id, "id")
                m.myErrorsMsg &= "error : Text id=" & t0.id & " is not used"
            End If
        Next
        End If

        'Compare Text@id: all matching ids in ExternalTextDocument\lang shall be translated in IODevice\lang
        If IsNothing(D.IOD.ExternalTextCollection.Language(0).Text) = False Then
            ' In the reverse direction, an IODD first-language id absent from IODParent's first
            ' language is only a warning, with no location prefix.
            For Each t0m In D.IOD.ExternalTextCollection.Language(0).Text
                tLinkOK0 = False
                If IsNothing(IODParent.ExternalTextCollection.Language(0).Text) = False Then
                    For Each t0mp In IODParent.ExternalTextCollection.Language(0).Text
                        If t0m.id = t0mp.id Then
                            tLinkOK0 = True
                            Exit For
                        End If
                    Next
                End If
                If Not tLinkOK0 Then
                    m.myWarnings += 1
                    m.myWarningsMsg &= vbCrLf
                    m.myWarningsMsg &= "  "
                    m.myWarningsMsg &= "warning : Text id=" & t0m.id & " is not translated"
                End If
            Next
        End If

        'Check Text:redefine
        For Each l00 In IODParent.ExternalTextCollection.Language
            ' Uses the same allowed set as InternalTextRef, STD_TN_DeviceSpecific_ with an exact
            ' suffix of 1 to 16, across all of IODParent's languages.
            If Not IsNothing(l00.TextRedefine) Then
                For Each l0mrtr In l00.TextRedefine
                    TextRedefineOK = True
                    If Not InStr(l0mrtr.id, "STD_TN_DeviceSpecific_") = 1 Then
                        TextRedefineOK = False
                    Else
                        s0mrtrid = Mid(l0mrtr.id, Len("STD_TN_DeviceSpecific_") + 1)
                        Select Case s0mrtrid
                            Case "1", "2", "3", "4", "5", "6", "7", "8", "9", "10", "11", "12", "13", "14", "15", "16"

                            Case Else
                                TextRedefineOK = False
                        End Select
                    End If
                    If Not TextRedefineOK Then
                        m.myErrors += 1
                        m.myErrorsMsg &= vbCrLf
                        m.myErrorsMsg &= "  "
                        m.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:ExternalTextDocument/iodd:Language/iodd:TextRedefine", "id", l0mrtr.id.ToString, "")
                        m.myErrorsMsg &= "error : TextRedefine id='" & l0mrtr.id & "' is not allowed. Only 'STD_TN_DeviceSpecific_1..16' are allowed"
                    End If
                Next
            End If
        Next

        ' Early returns above skip this step and leave only the system error message. Otherwise
        ' "ok" is set when nothing was found, and the heading is prefixed as in the other test
        ' cases.
        If (m.myErrors = 0 And m.myWarnings = 0) Then
            m.myErrorsMsg = work & "ok"
        Else
            If (m.myErrors = 0) Then
                m.myWarningsMsg = work & "warnings occured" & m.myWarningsMsg
            Else
                m.myErrorsMsg = work & "errors occured" & m.myErrorsMsg
            End If
        End If

        Return m
    End Function


#End Region
End Class
