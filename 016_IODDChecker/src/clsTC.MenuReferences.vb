' Checks an IODD's user-interface menus and its referenced image files, adding counted errors with
' messages to a result record. Each of the three public test functions creates a fresh result and
' walks either the Observer, Maintenance and Specialist role menu sets or the menu collection read
' from D.IOD. Each then replaces or prefixes the accumulated message with a test-case header.
' Menu-set references pass through MenuRef1 and MenuRef11, and nesting depth through
' MenuReferenceDepth1 and the recursive MenuReferenceDepth11. CheckImage runs its file checks as a
' chain in which each later stage runs only while the result's error count is still zero.
Imports System.IO
Imports System.Xml

Partial Public Class clsTC
    Private a As Integer

    ''' <summary>
    ''' Validates one image file name referenced by the IODD: its extension, its vendor prefix, its
    ''' allowed characters, that the file exists and loads as a bitmap, and its pixel size. GLC is
    ''' placed in front of every message it appends.
    ''' </summary>
    Private Sub CheckImage(ByVal r As clsTestCases.sResult, ByVal IODDPath As String,
                           ByVal fName As String, ByVal fkz As String,
                           ByVal Height As Integer, ByVal Width As Integer, ByVal Scale As Integer, ByVal GLC As String)
        ' The tail of fName is lowercased and compared to fkz, so a mixed-case fkz can never
        ' match; with fkz ".png", "Abc-dev.PNG" passes.
        If LCase(Right(fName, fkz.Length)) <> fkz Then
            r.myErrors += 1
            r.myErrorsMsg &= vbNewLine : r.myErrorsMsg &= "  " : r.myErrorsMsg &= GLC
            r.myErrorsMsg &= "error : filename '" & fName & "' not according to the rules. Has to be *" & fkz

        ElseIf UCase(Mid(fName, 1, InStr(fName, "-"))) <> UCase(Mid(GetFile(IODDPath), 1, InStr(GetFile(IODDPath), "-"))) Then
            ' Reached when the text up to and including the first hyphen differs, ignoring case,
            ' from that of the main IODD file name. For example "ABC-pic.png" matches
            ' "abc-dev-IODD.xml" because both prefixes are "abc-". A name without a hyphen yields
            ' an empty prefix.
            r.myErrors += 1
            r.myErrorsMsg &= vbNewLine : r.myErrorsMsg &= "  " : r.myErrorsMsg &= GLC
            r.myErrorsMsg &= "error : filename '" & fName & "' not according to the rules. " &
                                        "Vendor name part has to be the same as in main IODD filename"
        Else

            ' Characters outside this set are rejected. The extension is removed first, so its dot
            ' is never tested.
            Dim chars = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789-_#"
            ' Drops exactly fkz.Length characters, which the extension check above has already
            ' confirmed to be the extension.
            Dim vendorpart As String = Left(fName, fName.Length - fkz.Length)
            Dim i As Integer
            For i = 0 To vendorpart.Length - 1
                If InStr(chars, vendorpart.Chars(i)) = 0 Then
                    r.myErrors += 1
                    r.myErrorsMsg &= vbNewLine : r.myErrorsMsg &= "  " : r.myErrorsMsg &= GLC
                    r.myErrorsMsg &= "error : not allowed character in '" & fName & "' Allowed: A-Z,a-z,0-9,-,_,#"
                    ' At most one character error is reported per file name.
                    Exit For
                End If
            Next i

            ' Because r is passed in, errors counted before this call also stop the file and size
            ' checks.
            If r.myErrors = 0 Then
                If Not My.Computer.FileSystem.FileExists(GetPathWithSlash(IODDPath) & fName) Then
                    r.myErrors += 1
                    r.myErrorsMsg &= vbNewLine : r.myErrorsMsg &= "  " : r.myErrorsMsg &= GLC
                    r.myErrorsMsg &= "error : file '" & fName & "' is missing. If referenced in IODD it must be available."
                Else

                    Dim bmp As Bitmap = Nothing
                    Try
                        ' A file that exists but cannot be decoded as an image is caught and
                        ' reported below, and bmp stays Nothing.
                        bmp = New Bitmap(GetPathWithSlash(IODDPath) & fName)
                    Catch ex As Exception
                        r.myErrors += 1 : r.myErrorsMsg &= vbNewLine : r.myErrorsMsg &= "  " : r.myErrorsMsg &= GLC
                        r.myErrorsMsg &= "error : read error '" & fName
                    End Try
                    ' A failed load raises the error count, so the size checks never touch a bmp
                    ' that is Nothing.
                    If r.myErrors = 0 Then
                        Select Case Scale
                            Case 1
                                ' Scale 1 requires the exact size, for example 16 x 16 for Height
                                ' = Width = 16.
                                If bmp.Height <> Height Or bmp.Width <> Width Then
                                    r.myErrors += 1
                                    r.myErrorsMsg &= vbNewLine : r.myErrorsMsg &= "  " : r.myErrorsMsg &= GLC
                                    r.myErrorsMsg &= "error : wrong size '" & fName & "' : " & Width & " x " & Height & " pixel required"
                                End If
                            Case 2
                                ' Scale 2 accepts only square images whose side lies between
                                ' Height and Scale*Height. With Height 32 this is 32 to 64: 48 x
                                ' 48 passes, while 64 x 32 and 70 x 70 fail. Width appears only in
                                ' the message, and any other Scale skips the size check.
                                If bmp.Height <> bmp.Width Or bmp.Height < Height Or bmp.Height > Scale * Height Then
                                    r.myErrors += 1
                                    r.myErrorsMsg &= vbNewLine : r.myErrorsMsg &= "  " : r.myErrorsMsg &= GLC
                                    r.myErrorsMsg &= "error : wrong size '" & fName & "' : " & Width & " x " & Height & " up to " &
                                                     Width * Scale & " x " & Height * Scale & " pixel required"
                                End If
                        End Select
                    End If
                    ' Disposing releases the file handle whether or not the size check ran.
                    If bmp IsNot Nothing Then bmp.Dispose()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks that every menu id named by the three role menu sets exists in the menu collection.
    ''' </summary>
    Public Function MenuSetReferences(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult
        Dim r As New clsTestCases.sResult
        Dim Texte As String = "test case : ""User interface menuset references"" : "
        MenuRef1(D, D.IOD.ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet, r, "/iodd:ObserverRoleMenuSet")
        MenuRef1(D, D.IOD.ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet, r, "/iodd:MaintenanceRoleMenuSet")
        MenuRef1(D, D.IOD.ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet, r, "/iodd:SpecialistRoleMenuSet")

        ' With no errors and no warnings, the message becomes just the header plus "ok"; otherwise
        ' the header is put in front of the accumulated warning or error text.
        If r.myErrors = 0 And r.myWarnings = 0 Then
            r.myErrorsMsg = Texte & "ok"
        ElseIf r.myErrors = 0 Then
            r.myWarningsMsg = Texte & "warnings occured" & r.myWarningsMsg
        Else
            r.myErrorsMsg = Texte & "errors occured" & r.myErrorsMsg
        End If
        Return r
    End Function

    ''' <summary>
    ''' MSP is the XPath step for the role menu set, and each of the four menu kinds extends it by
    ''' its own element name.
    ''' </summary>
    Private Sub MenuRef1(ByRef D As clsTestCases.s_GD, ByRef menuSet As clsIODD.s_MenuSet, ByRef r As clsTestCases.sResult, ByVal MSP As String)
        MenuRef11(D, menuSet, r, menuSet.diagnosisMenuId, MSP & "/iodd:DiagnosisMenu")
        MenuRef11(D, menuSet, r, menuSet.identificationMenuId, MSP & "/iodd:IdentificationMenu")
        MenuRef11(D, menuSet, r, menuSet.observationMenuId, MSP & "/iodd:ObservationMenu")
        MenuRef11(D, menuSet, r, menuSet.parameterMenuId, MSP & "/iodd:ParameterMenu")
    End Sub

    Private Sub MenuRef11(ByRef D As clsTestCases.s_GD, ByRef menuSet As clsIODD.s_MenuSet, ByRef r As clsTestCases.sResult, ByVal menuId As String, ByVal MenuSetPath As String)
        ' An empty id means that menu is not set and is not checked.
        If menuId <> "" Then
            Dim menuIdFound As Boolean = False
            For Each m As clsIODD.s_Menu In D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection
                If menuId = m.id Then menuIdFound = True : Exit For
            Next
            If Not menuIdFound Then
                ' The location text comes from xlib.GLC, using the XML string and the
                ' UserInterface path extended by MenuSetPath and the menuId attribute.
                r.myErrors += 1 : r.myErrorsMsg &= vbNewLine : r.myErrorsMsg &= "  " : r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface" & MenuSetPath, "", "", "menuId")
                r.myErrorsMsg &= "error : menuId=" & menuId & " is not defined"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Performs two passes over every MenuRef: menus reached by a reference must have a name
    ''' textId, and every referenced id must exist.
    ''' </summary>
    Public Function MenuReferences(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult
        Dim r As New clsTestCases.sResult
        Dim Texte As String = "test case : ""User interface menu names"" : "

        For Each m As clsIODD.s_Menu In D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection
            If Not IsNothing(m.MenuRef) Then
                For Each mr As clsIODD.s_MenuRef In m.MenuRef
                    For Each m1 As clsIODD.s_Menu In D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection
                        ' Every menu carrying the referenced id is tested, so duplicate ids can
                        ' each add an error for the same reference.
                        If mr.menuId = m1.id AndAlso m1.Name.textId = "" Then
                            r.myErrors += 1 : r.myErrorsMsg &= vbNewLine : r.myErrorsMsg &= "  " : r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu", "id", m1.id, "")
                            r.myErrorsMsg &= "error : menu has to have a name. It's referenced from " & m.id
                        End If
                    Next
                Next
            End If
        Next

        For Each m As clsIODD.s_Menu In D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection
            If Not IsNothing(m.MenuRef) Then
                For Each mr As clsIODD.s_MenuRef In m.MenuRef
                    Dim matchFits As Boolean = False
                    For Each m1 As clsIODD.s_Menu In D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection
                        ' The search does not stop at the first match; one match anywhere is
                        ' enough to accept the reference.
                        If mr.menuId = m1.id Then matchFits = True
                    Next
                    If Not matchFits Then
                        r.myErrors += 1 : r.myErrorsMsg &= vbNewLine : r.myErrorsMsg &= "  " : r.myErrorsMsg &= xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu/iodd:MenuRef", "menuId", mr.menuId, "")
                        r.myErrorsMsg &= "error : invalid reference: menuRef: " & mr.menuId
                    End If
                Next
            End If
        Next

        If r.myErrors = 0 And r.myWarnings = 0 Then
            r.myErrorsMsg = Texte & "ok"
        ElseIf r.myErrors = 0 Then
            r.myWarningsMsg = Texte & "warnings occured" & r.myWarningsMsg
        Else
            r.myErrorsMsg = Texte & "errors occured" & r.myErrorsMsg
        End If
        Return r
    End Function

    ''' <summary>
    ''' Reports menu chains nested deeper than three levels, starting from each of the four menus of
    ''' every role set.
    ''' </summary>
    Public Function MenuReferenceDepth(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult
        Dim r As New clsTestCases.sResult
        Dim Texte As String = "test case : ""Menu nesting depth"" : "

        MenuReferenceDepth1(D, D.IOD.ProfileBody.DeviceFunction.UserInterface.ObserverRoleMenuSet, r, "Observer")
        MenuReferenceDepth1(D, D.IOD.ProfileBody.DeviceFunction.UserInterface.MaintenanceRoleMenuSet, r, "Maintenance")
        MenuReferenceDepth1(D, D.IOD.ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet, r, "Specialist")

        If r.myErrors = 0 And r.myWarnings = 0 Then
            r.myErrorsMsg = Texte & "ok"
        ElseIf r.myErrors = 0 Then
            r.myWarningsMsg = Texte & "warnings occured" & r.myWarningsMsg
        Else
            r.myErrorsMsg = Texte & "errors occured" & r.myErrorsMsg
        End If
        Return r
    End Function

    Private Sub MenuReferenceDepth1(ByRef D As clsTestCases.s_GD, ByRef menuSet As clsIODD.s_MenuSet, ByRef r As clsTestCases.sResult, ByVal MenuSetName As String)
        ' The path starts with the role and menu kind, for example "Observer.Diagnosis: M1/". The
        ' top menu counts as depth 1.
        Dim MenuPath As String = MenuSetName & ".Diagnosis: " & menuSet.diagnosisMenuId & "/"
        MenuReferenceDepth11(D, r, menuSet.diagnosisMenuId, 1, MenuPath, 0)

        MenuPath = MenuSetName & ".Identification: " & menuSet.identificationMenuId & "/"
        MenuReferenceDepth11(D, r, menuSet.identificationMenuId, 1, MenuPath, 0)

        MenuPath = MenuSetName & ".Observation: " & menuSet.observationMenuId & "/"
        MenuReferenceDepth11(D, r, menuSet.observationMenuId, 1, MenuPath, 0)

        MenuPath = MenuSetName & ".Parameter: " & menuSet.parameterMenuId & "/"
        MenuReferenceDepth11(D, r, menuSet.parameterMenuId, 1, MenuPath, 0)
    End Sub

    ''' <summary>
    ''' MenuReferenceDepth11 finds the menu with the given id and recurses into each menu it
    ''' references, with Depth as that menu's level. For the chain M1 to M2 to M3 to M4, M4 is
    ''' reached in the loop at Depth 3, which adds "error : Menu nesting depth &gt; 3 :
    ''' Observer.Diagnosis: M1/M2/M3/M4/".
    ''' </summary>
    Private Sub MenuReferenceDepth11(ByRef D As clsTestCases.s_GD, ByRef r As clsTestCases.sResult,
                                     ByVal menuId As String, ByVal Depth As Integer, ByRef MenuPath As String, ByVal ConditionCount As Integer)
        If menuId <> "" AndAlso Not IsNothing(D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection) Then
            For Each m As clsIODD.s_Menu In D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection
                If menuId = m.id Then
                    ' A menu without references ends the search because it has no children to
                    ' descend into.
                    If IsNothing(m.MenuRef) Then Exit For
                    For Each mref As clsIODD.s_MenuRef In m.MenuRef
                        Dim MemPath As String = MenuPath
                        If Depth = 3 Then
                            r.myErrors += 1 : r.myErrorsMsg &= vbNewLine : r.myErrorsMsg &= "  " : r.myErrorsMsg &= "error : Menu nesting depth > 3 : " & MenuPath & mref.menuId & "/"
                        End If
                        ' Below level 3, child ids are appended to the last error message, so that
                        ' message shows the full too-deep chain.
                        If Depth > 3 Then
                            r.myErrorsMsg &= mref.menuId & "/"
                        Else
                            MenuPath &= mref.menuId & "/"
                        End If
                        ' The limit bounds recursion even for a menu that references itself: a
                        ' call at Depth 9 appends one id and returns without recursing.
                        If Depth > 8 Then
                            Exit For ' runaway recursion detection, XML-Schema ensures that
                        End If
                        ' The count grows for each child whose condition names a variable and is
                        ' passed to that child's recursion.
                        If mref.Condition.variableId <> "" Then ConditionCount += 1
                        ' MenuPath is ByRef and the recursive call appends to it; restoring
                        ' removes this child's and the descendants' ids before the next sibling.
                        MenuReferenceDepth11(D, r, mref.menuId, Depth + 1, MenuPath, ConditionCount)
                        MenuPath = MemPath
                        ' After each child the count restarts at zero, not at its value before
                        ' that child.
                        ConditionCount = 0
                    Next
                    ' Only the first menu with a matching id is descended into.
                    Exit For
                End If
            Next
        End If
    End Sub

End Class
