' Checks a device description file: clsTestCases reads the file text, builds an ordered list of
' test-case keys for the given file type, and TestCase maps each key to a check method that
' returns an sResult holding error and warning counts and messages. Every check receives the same
' s_GD by reference, so whatever one check stores in it is seen by the checks that run after it.
' ReadIODDStructures fills s_GD with the parsed device file, the standard definitions and the unit
' definitions, so any check that reads GD.IOD needs it to have run first. NotUsedVariables reports
' writable, stored variables that no specialist role menu reaches with write access, using the
' recursive menu search CheckVariableUsedRW.
Imports System.Text
Partial Public Class clsTC
#Region "TestCase : 'Not used Variables' : TC_NotUsedVariables"
    ''' <summary>
    ''' Checks three groups of the variable collection in turn: plain Variables, the
    ''' DirectParameterOverlay and the StdVariableRefs. An entry with accessRights "rw" and
    ''' excludedFromDataStorage False must be found by CheckVariableUsedRW from at least one of the
    ''' four specialist role menus (diagnosis, identification, observation, parameter) without an
    ''' "ro" restriction. Each entry that is not found adds one error line.
    ''' </summary>
    Public Function NotUsedVariables(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult
        Dim R As New clsTestCases.sResult
        ' Prefixes the final summary built at the end, giving for example 'test case : "Not used
        ' Variables" : ok'.
        Dim TestCaseName As String = "test case : """ & "Not used Variables" & """ : "
        Dim XMLXpath As String
        Dim bool_ As Boolean

        '############################################################
        'Variable Collection : /Variable
        '    //Is every Variable with accessRights=rw and excludedFromDataStorage = false in Specialist Role UI MenuSets ?
        If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable) Then
            Dim S As clsIODD.s_Variable
            bool_ = False
            For Each S In D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable
                ' Variables that are read-only or excluded from data storage are not searched for
                ' at all, so they never produce an error here.
                If S.accessRights = "rw" And S.excludedFromDataStorage = False Then
                    ' bool_ is reset for each variable and becomes True once any of the four menu
                    ' searches finds a writable reference; all four searches still run after a
                    ' hit.
                    bool_ = False
                    XMLXpath = D.IOD.ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.diagnosisMenuId
                    ' Start = True resets the shared depth counter pos to zero, so each specialist
                    ' menu root is searched from depth 0.
                    If CheckVariableUsedRW(D, XMLXpath, S.id, True) Then bool_ = True

                    XMLXpath = D.IOD.ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.identificationMenuId
                    If CheckVariableUsedRW(D, XMLXpath, S.id, True) Then bool_ = True

                    XMLXpath = D.IOD.ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.observationMenuId
                    If CheckVariableUsedRW(D, XMLXpath, S.id, True) Then bool_ = True

                    XMLXpath = D.IOD.ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.parameterMenuId
                    If CheckVariableUsedRW(D, XMLXpath, S.id, True) Then bool_ = True

                    If Not bool_ Then
                        R.myErrors += 1
                        ' Each error entry starts with a line break and an indent, then the text
                        ' xlib.GLC returns for an XPath that selects this Variable by its id, then
                        ' the error text.
                        R.myErrorsMsg &= vbCrLf & "  " & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:Variable[@id=""" & S.id & """]", "", "", "")
                        R.myErrorsMsg &= "error : Variable '" & S.id & "' with @accessRights='rw' and @excludedFromDataStorage='false' is not used in specialist role or has accessRightRestriction 'ro'"
                    End If
                End If
            Next
        End If

        'DirectParameterOverlay
        If IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.DatatypeRef.datatypeId) And IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype.xsitype) Then

        Else
            ' The overlay is treated as absent only when both its DatatypeRef datatypeId and its
            ' inline Datatype xsitype are Nothing; otherwise it is checked like a single Variable.
            bool_ = False
            Dim IOD As clsIODD = D.IOD
            Dim S As clsIODD.s_VariableU
            ' The VariableU built here supplies the accessRights and excludedFromDataStorage
            ' values tested below, while the menu searches look for the overlay's own id.
            S = GetVariableUFromDirectParameterOverlay(D.IOD, D.IOD.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay)

            If S.accessRights = "rw" And S.excludedFromDataStorage = False Then
                bool_ = False
                XMLXpath = D.IOD.ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.diagnosisMenuId
                If CheckVariableUsedRW(D, XMLXpath, IOD.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.id, True) Then bool_ = True

                XMLXpath = D.IOD.ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.identificationMenuId
                If CheckVariableUsedRW(D, XMLXpath, IOD.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.id, True) Then bool_ = True

                XMLXpath = D.IOD.ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.observationMenuId
                If CheckVariableUsedRW(D, XMLXpath, IOD.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.id, True) Then bool_ = True

                XMLXpath = D.IOD.ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.parameterMenuId
                If CheckVariableUsedRW(D, XMLXpath, IOD.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.id, True) Then bool_ = True

                If Not bool_ Then
                    R.myErrors += 1
                    R.myErrorsMsg &= vbCrLf & "  " & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:DirectParameterOverlay[@id=""" & IOD.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.id & """]", "", "", "")
                    R.myErrorsMsg &= "error : DirectParameterOverlay '" & IOD.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.id & "' with @accessRights='rw' and @excludedFromDataStorage='false' is not used in specialist role or has accessRightRestriction 'ro'"
                End If
            End If
        End If

        'StdVariableRef
        If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef) Then
            bool_ = False
            For Each S As clsIODD.s_StdVariableRef In D.IOD.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef
                Dim VariableU As clsIODD.s_VariableU
                ' The resolved VariableU carries the index, access rights and storage flag that
                ' the following tests read; the menu searches still use the reference's id S.id.
                VariableU = GetVariableUFromStdVariableRef(D, S)
                bool_ = False

                ' For index 12, the StdRecordItemRef list alone can mark the reference as used. If
                ' every listed subindex is 1 or 2, bool_ ends True. The first subindex above 2
                ' sets it to False and stops the scan, for example subindices 1, 2 give True and
                ' 1, 3 give False. An absent or empty list leaves bool_ False.
                If VariableU.index = 12 Then
                    'substdRecordItemRef 
                    If Not IsNothing(S.StdRecordItemRef) Then
                        If S.StdRecordItemRef.Length > 0 Then
                            For Each Sub1 As clsIODD.s_StdRecordItemRef In S.StdRecordItemRef
                                If Sub1.subindex > 2 Then
                                    bool_ = False
                                    Exit For
                                Else
                                    If Sub1.subindex < 3 Then bool_ = True
                                End If
                            Next
                        End If
                    End If

                End If

                ' A True bool_ from the index 12 case cannot be cleared by the menu searches
                ' below, so such a reference is never reported. When accessRights is not "rw" or
                ' the variable is excluded, nothing is reported whatever bool_ holds.
                If VariableU.accessRights = "rw" And VariableU.excludedFromDataStorage = False Then
                    XMLXpath = D.IOD.ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.diagnosisMenuId
                    If CheckVariableUsedRW(D, XMLXpath, S.id, True) Then bool_ = True

                    XMLXpath = D.IOD.ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.identificationMenuId
                    If CheckVariableUsedRW(D, XMLXpath, S.id, True) Then bool_ = True

                    XMLXpath = D.IOD.ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.observationMenuId
                    If CheckVariableUsedRW(D, XMLXpath, S.id, True) Then bool_ = True

                    XMLXpath = D.IOD.ProfileBody.DeviceFunction.UserInterface.SpecialistRoleMenuSet.parameterMenuId
                    If CheckVariableUsedRW(D, XMLXpath, S.id, True) Then bool_ = True

                    If Not bool_ Then
                        ' These three standard variable ids are never reported, even when no
                        ' specialist menu reaches them with write access; every other id adds one
                        ' error.
                        Select Case S.id
                            Case "V_DirectParameters_1"
                            Case "V_DirectParameters_2"
                            Case "V_ProcessDataOutput"
                            Case Else
                                R.myErrors += 1
                                R.myErrorsMsg &= vbCrLf & "  " & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:StdVariableRef[@id=""" & S.id & """]", "", "", "")
                                R.myErrorsMsg &= "error : Standard Variable '" & S.id & "' with @accessRights='rw' and @excludedFromDataStorage='false' is not used in specialist role or has accessRightRestriction 'ro'"
                        End Select
                    End If
                End If
            Next
        End If

        ' No warnings are counted in this test, so the result is either "ok" or the "errors
        ' occured" header followed by the collected entries, each of which already begins with a
        ' line break.
        If R.myErrors = 0 And R.myWarnings = 0 Then
            R.myErrorsMsg = TestCaseName & "ok"
        ElseIf R.myErrors = 0 Then
            R.myWarningsMsg = TestCaseName & "warnings occured" & R.myWarningsMsg
        Else
            R.myErrorsMsg = TestCaseName & "errors occured" & R.myErrorsMsg
        End If

        Return R
    End Function
    ''' <summary>
    ''' Holds the recursion depth of CheckVariableUsedRW as a field on the clsTC instance instead of
    ''' a parameter. Only calls made with Start = True reset it, so it means something only within
    ''' one top-level search.
    ''' </summary>
    Private pos As Integer
    ''' <summary>
    ''' Searches the menu menuId and the menus it refers to for a reference to variableId. A
    ''' VariableRef or a RecordItemRef with no accessRightRestriction, or with "rw", counts as a
    ''' match. Any other restriction, such as "ro", does not. Returns True on the first match.
    ''' </summary>
    Private Function CheckVariableUsedRW(ByRef D As clsTestCases.s_GD, ByVal menuId As String, ByVal variableId As String, ByVal Start As Boolean) As Boolean
        Dim bool_ As Boolean

        If Start Then
            pos = 0
        Else
            pos += 1
        End If
        ' pos is the nesting depth below the last call made with Start = True. At depth ten
        ' the search stops and returns False, so menus that refer to each other cannot recurse
        ' forever.
        If pos > 9 Then
            bool_ = False 'Endless loop
            Return bool_
        End If


        '1. VariableRef
        '2. menuRef

        For Each M As clsIODD.s_Menu In D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection
            If M.id <> menuId Then Continue For
            If Not IsNothing(M.MenuRef) Then
                For Each SubM As clsIODD.s_MenuRef In M.MenuRef
                    ' A hit in any submenu ends the whole search at once without stepping pos
                    ' back, because the next top-level call resets it anyway.
                    If CheckVariableUsedRW(D, SubM.menuId, variableId, False) Then
                        bool_ = True
                        Return bool_
                    End If
                    ' After a submenu returns False the depth is stepped back, so each sibling
                    ' submenu is searched at the same depth, for example two siblings under a root
                    ' both run at pos 1.
                    pos -= 1
                Next
            End If

            If Not IsNothing(M.VariableRef) Then
                For Each SubV As clsIODD.s_UIVariableRef In M.VariableRef
                    If SubV.variableId = variableId Then
                        ' In VB, comparing a string with "" is also true when the string is
                        ' Nothing, so a reference with no accessRightRestriction counts as a
                        ' writable use. Any other value, such as "ro", is passed over and the loop
                        ' goes on to later references.
                        If SubV.accessRightRestriction = "" Then
                            bool_ = True
                            Return bool_
                        End If
                        If SubV.accessRightRestriction = "rw" Then
                            bool_ = True
                            Return bool_
                        End If
                    End If
                Next
            End If
            ' Record item references are matched on the same variableId with the same restriction
            ' rule, so a variable counts as used if a single one of its record items is shown
            ' writable.
            If Not IsNothing(M.RecordItemRef) Then
                For Each SubV As clsIODD.s_UIRecordItemRef In M.RecordItemRef
                    If SubV.variableId = variableId Then
                        If SubV.accessRightRestriction = "" Then
                            bool_ = True
                            Return bool_
                        End If
                        If SubV.accessRightRestriction = "rw" Then
                            bool_ = True
                            Return bool_
                        End If
                    End If
                Next
            End If
        Next

        bool_ = False
        Return bool_
    End Function
#End Region

    ''' <summary>
    ''' Explicit and implicit values give VariableName 0, DeviceName 2, DeviceFamily 3,
    ''' NameOfVariant 4, DescriptionOfVariant 8, Description 5, VendorURL 6, VendorText 7 and other
    ''' 5, so Description and other have the same numeric value.
    ''' </summary>
    Private Enum e_KindOfReference
        VariableName
        DeviceName = 2
        DeviceFamily
        NameOfVariant
        DescriptionOfVariant = 8
        Description = 5
        VendorURL
        VendorText
        other = 5
    End Enum

    ''' <summary>
    ''' Implicit values follow declaration order, giving PDequal 0, all 1 and never 2; s_MCValue
    ''' stores one of these in its result field.
    ''' </summary>
    Private Enum e_MCResult
        PDequal
        all
        never
    End Enum

    Private Enum e_RefType
        RecordItemRef
        VariableRef
        ProcessDataRef
    End Enum

    Private Structure sRecordLayout
        Public bitOffset As Integer
        Public bitLength As Integer
        Public subindex As Integer
    End Structure

    Private Structure s_MCValue
        Public Value As Integer
        Public result As e_MCResult
        Public MenuPath As String
    End Structure

    Private Structure s_PDLayout
        Public bitOffset As Integer
        Public bitLength As Integer
        Public subindex As Integer
    End Structure
End Class

''' <summary>
''' Holds the state for one checked file in GD and the list of keys that TestCase accepts. TC is the
''' clsTC instance whose methods perform most of the checks, so its depth field pos lives as long as
''' this object.
''' </summary>
Public Class clsTestCases
    Public GD As s_GD
    Private TC As New clsTC()
    ''' <summary>
    ''' Shared state passed by reference to every check. XMLstr holds the raw file text read in the
    ''' constructor, while IOD, IODStdDef and IODUnits stay Nothing until ReadIODDStructures assigns
    ''' them.
    ''' </summary>
    Public Structure s_GD
        Dim FileName As String
        Dim FileNameParent As String ' like IODD1.0.xml as FileName => "" or IODD1.1.xml =>  IODevice-***.xml  
        Dim XMLstr As String
        Dim IOD As clsIODD
        Dim IODStdDef As clsIODD_StandardDefinitions
        Dim IODUnits As clsIODDUnits
    End Structure
#Region "Management"
    ''' <summary>
    ''' Holds one check's outcome. Counters start at zero and messages start as empty strings, so
    ''' checks can add to them with += and &amp;= from the start. ReadIODDStructures sets noContinue
    ''' on each error it finds.
    ''' </summary>
    Public Class sResult
        Public myErrors As Integer
        Public myWarnings As Integer
        Public myErrorsMsg As String
        Public myWarningsMsg As String
        Public noContinue As Boolean
        Public Sub New()
            myErrorsMsg = ""
            myWarningsMsg = ""
            myErrors = 0
            myWarnings = 0
            noContinue = False
        End Sub
    End Class
    ''' <summary>
    ''' A Collection keeps insertion order, so the keys are listed in the order they are added below
    ''' for the chosen file type.
    ''' </summary>
    Public TCases As New Collection
    Public Sub New(ByVal pFileName As String, ByVal FileType As clsIODD.eIODDType)
        GD.FileName = pFileName
        ' The whole file is read as text before any parsing, so a missing or unreadable path
        ' throws here in the constructor instead of being reported as a test error.
        GD.XMLstr = My.Computer.FileSystem.ReadAllText(GD.FileName)
        Select Case FileType
            Case clsIODD.eIODDType.ExternalTextDocument
                TCases.Add("TC_FileNameIODDLang")
                TCases.Add("TC_IODDisOK")
                TCases.Add("TC_ExternalTextRef")
                TCases.Add("TC_LengthOfTexts")
                TCases.Add("TC_StampComments")
            Case clsIODD.eIODDType.IODevice
                ' For a device file, TC_ReadIODDStructures comes before the keys whose checks read
                ' GD.IOD, GD.IODStdDef and GD.IODUnits, since only it assigns those fields.
                TCases.Add("TC_FileNameIODD")
                TCases.Add("TC_LinkedFilesConventions")
                TCases.Add("TC_ReadIODDStructures")
                TCases.Add("TC_ProfileHeader")
                TCases.Add("TC_ProductId")
                TCases.Add("TC_StdDefRef")
                TCases.Add("TC_StdNamesNotUsed")
                TCases.Add("TC_VariableDefinition")
                TCases.Add("TC_NotUsedDataTypes")
                TCases.Add("TC_VariableRecordAndArray")
                TCases.Add("TC_AccessRightRestrictionRecordItems")
                TCases.Add("TC_ErrorTypeCollection")
                TCases.Add("TC_EventCollection")
                TCases.Add("TC_MenuSetReferences")
                TCases.Add("TC_MenuReferences")
                TCases.Add("TC_MenuReferencedVariables")
                TCases.Add("TC_MenuReferenceDepth")
                TCases.Add("TC_MenuCondition")
                TCases.Add("TC_MenuFormat")
                TCases.Add("TC_PDRefCollection")
                TCases.Add("TC_NotUsedMenus")
                TCases.Add("TC_AccessRightRestriction")
                TCases.Add("TC_UnitCode")
                TCases.Add("TC_Buttons")

                TCases.Add("TC_PDCondition")
                TCases.Add("TC_PDDefinition")
                TCases.Add("TC_PDExistForV_ProcessDataX")

                TCases.Add("TC_InternalTextRef")
                TCases.Add("TC_ByteAlignment")
                TCases.Add("TC_MinCycleTime")
                TCases.Add("TC_TestConfig")
                TCases.Add("TC_Features")
                TCases.Add("TC_PDUniqueId")
                TCases.Add("TC_NotUsedVariables")

                TCases.Add("TC_Conventions")
                TCases.Add("TC_StampComments")
                TCases.Add("TC_Quantities")
                TCases.Add("TC_LengthOfTexts")
            Case clsIODD.eIODDType.StandardDefinitions
                TCases.Add("TC_FileNameIODDLang")
                TCases.Add("TC_IODDisOK")
                TCases.Add("TC_ExternalTextRef")
            Case clsIODD.eIODDType.StandardUnitDefinitions
                TCases.Add("TC_FileNameIODDLang")
                TCases.Add("TC_IODDisOK")
                TCases.Add("TC_ExternalTextRef")

            ' Any other file type ends the whole application through the End statement, not just
            ' this constructor.
            Case Else
                End
        End Select

    End Sub
    ''' <summary>
    ''' Maps a key to its check and returns that check's sResult. TC_ReadIODDStructures is the only
    ''' key handled by this class itself, and an unknown key returns Nothing. GD is passed ByRef to
    ''' each check, so a check writes straight into this object's GD field.
    ''' </summary>
    Public Function TestCase(ByVal Key As String, ByVal posMessage As Boolean) As sResult

        Select Case Key
            Case "TC_FileNameIODD"
                Return TC.FileNameIODD(GD)
            Case "TC_FileNameIODDLang"
                Return TC.FileNameIODDLang(GD)
            Case "TC_IODDisOK"
                Return TC.IODDisOK(GD)
            Case "TC_LinkedFilesConventions"
                Return TC.LinkedFilesConventions(GD)
            Case "TC_ReadIODDStructures"
                Return ReadIODDStructures(GD)
            Case "TC_ProfileHeader"
                Return TC.ProfileHeader(GD)
            Case "TC_ProductId"
                Return TC.ProductId(GD)
            Case "TC_StdDefRef"
                Return TC.StdDefRef(GD)
            Case "TC_StdNamesNotUsed"
                Return TC.StdNamesNotUsed(GD)
            Case "TC_ErrorTypeCollection"
                Return TC.ErrorTypeCollection(GD)
            Case "TC_EventCollection"
                Return TC.EventCollection(GD)
            Case "TC_InternalTextRef"
                Return TC.InternalTextRef(GD)
            Case "TC_ExternalTextRef"
                Return TC.ExternalTextRef(GD)
            Case "TC_MenuSetReferences"
                Return TC.MenuSetReferences(GD)
            Case "TC_MenuReferences"
                Return TC.MenuReferences(GD)
            Case "TC_MenuReferencedVariables"
                Return TC.MenuReferencedVariables(GD)
            Case "TC_MenuReferenceDepth"
                Return TC.MenuReferenceDepth(GD)
            Case "TC_PDCondition"
                Return TC.PDCondition(GD)
            Case "TC_PDDefinition"
                Return TC.PDDefinition(GD)
            Case "TC_PDExistForV_ProcessDataX"
                Return TC.PDExistForV_ProcessDataX(GD)
            Case "TC_AccessRightRestriction"
                Return TC.AccessRightRestriction(GD)
            Case "TC_MenuCondition"
                Return TC.MenuCondition(GD)
            Case "TC_UnitCode"
                Return TC.UnitCode(GD)
            Case "TC_Buttons"
                Return TC.Buttons(GD)

            Case "TC_VariableDefinition"
                Return TC.VariableDefinition(GD)
            Case "TC_NotUsedDataTypes"
                Return TC.NotUsedDataTypes(GD)
            Case "TC_VariableRecordAndArray"
                Return TC.VariableRecordAndArray(GD)
            Case "TC_AccessRightRestrictionRecordItems"
                Return TC.AccessRightRestrictionRecordItems(GD)
            Case "TC_MenuFormat"
                Return TC.MenuFormat(GD)
            Case "TC_PDRefCollection"
                Return TC.PDRefCollection(GD)
            Case "TC_NotUsedMenus"
                Return TC.NotUsedMenus(GD)
            Case "TC_ByteAlignment"
                Return TC.ByteAlignment(GD)
            Case "TC_MinCycleTime"
                Return TC.MinCycleTime(GD)
            Case "TC_TestConfig"
                Return TC.TestConfig(GD)
            Case "TC_Features"
                Return TC.Features(GD)
            Case "TC_PDUniqueId"
                Return TC.PDUniqueId(GD)
            Case "TC_NotUsedVariables"
                Return TC.NotUsedVariables(GD)

            Case "TC_Conventions"
                Return TC.Conventions(GD)
            Case "TC_StampComments"
                Return TC.StampComments(GD)
            Case "TC_Quantities"
                Return TC.Quantities(GD)
            Case "TC_LengthOfTexts"
                Return TC.LengthOfTexts(GD)

            Case Else
                Return Nothing
        End Select
    End Function
#End Region
#Region "TestCases"
    ''' <summary>
    ''' Parses the device file and loads the two standard definition files into D. Each failed step
    ''' adds one error and sets noContinue, and the remaining steps still run after a failure, so a
    ''' single call can report several errors.
    ''' </summary>
    Private Function ReadIODDStructures(ByRef D As s_GD) As sResult
        Dim R As New sResult
        Dim TestCaseName As String = "test case : """ & "Read data structures" & """ : "

        'Load Data
        D.IOD = New clsIODD
        Dim Err As New clsErr
        Dim IODeOK As clsErr.Code
        Dim arr_ As clsIODD.s_AssociatedFiles() = Nothing
        IODeOK = D.IOD.ReadIODDForCheck(D.FileName, arr_)
        If IODeOK <> clsErr.Code.ok Then
            R.myErrors += 1
            R.myErrorsMsg &= vbCrLf & "   system error reading IODD :" & Err.Text(IODeOK)
            R.noContinue = True
        End If

        'Namespace defined in xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance"
        If D.IOD.xmlNameSpaces.Length = 0 Then
            R.myErrors += 1
            R.myErrorsMsg &= vbCrLf & "   Namespace definition xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance' required."
            R.noContinue = True
        Else
            ' Or evaluates both sides, but index 0 exists here because Length is at least 1 in
            ' this branch.
            If D.IOD.xmlNameSpaces.Length > 1 Or Not D.IOD.xmlNameSpaces(0) = "xmlns:xsi" Then
                R.myErrors += 1
                R.myErrorsMsg &= vbCrLf & "   Only one namespace definition allowed. Namespace definition xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance' required."
                R.noContinue = True
            End If
        End If

        'Schema location definition in  xsi:schemaLocation="http://www.io-link.com/IODD/2010/10 IODD1.1.xsd" 
        If Not Trim(D.IOD.xsischemaLocation) = "http://www.io-link.com/IODD/2010/10 IODD1.1.xsd" Then
            R.myErrors += 1
            R.myErrorsMsg &= vbCrLf & "   Schema location xsi:schemaLocation='http://www.io-link.com/IODD/2010/10 IODD1.1.xsd' required."
            R.noContinue = True
        End If

        'Encoding  in ' encoding="UTF-8"
        If Not LCase(D.IOD.encoding) = "utf-8" Then
            R.myErrors += 1
            R.myErrorsMsg &= vbCrLf & "   encoding UTF-8 required"
            R.noContinue = True
        End If

        'Load Data
        D.IODStdDef = New clsIODD_StandardDefinitions
        ' The standard definitions are read from a fixed file name under TempPath, not from the
        ' checked file's folder; the unit definitions below are read the same way.
        IODeOK = D.IODStdDef.ReadIODDStdDef(TempPath & "\IODD-StandardDefinitions1.1.xml")
        If IODeOK <> clsErr.Code.ok Then
            R.myErrors += 1
            R.myErrorsMsg &= vbCrLf & "   system error reading IODD StandardDefinitions :" & Err.Text(IODeOK)
            R.noContinue = True
        End If

        'Load Data
        D.IODUnits = New clsIODDUnits
        IODeOK = D.IODUnits.ReadIODDUnitDef(TempPath & "\IODD-StandardUnitDefinitions1.1.xml")
        If IODeOK <> clsErr.Code.ok Then
            R.myErrors += 1
            R.myErrorsMsg &= vbCrLf & "   system error reading IODD StandardUnitDefinitions :" & Err.Text(IODeOK)
            R.noContinue = True
        End If

        If R.myErrors = 0 And R.myWarnings = 0 Then
            R.myErrorsMsg = TestCaseName & "ok"
        ElseIf R.myErrors = 0 Then
            R.myWarningsMsg = TestCaseName & "warnings occured" & R.myWarningsMsg
        Else
            R.myErrorsMsg = TestCaseName & "errors occured" & R.myErrorsMsg
        End If

        Return R
    End Function
#End Region
End Class
