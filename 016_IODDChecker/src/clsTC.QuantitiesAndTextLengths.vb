' Checks a parsed IODD against size limits and returns one result per test case. The data comes in
' through D: the parsed model in D.IOD, the raw XML in D.XMLstr and the file name in D.FileName.
' Quantities checks element counts and id lengths. LengthOfTexts checks text lengths, with a limit
' that depends on which element refers to each text id. Each test builds a fresh result, adds one
' error and one indented message line per violation, then puts the test name at the front of the
' message. CheckTooManyNumberSVVR serves Quantities, and GetKindOfReference serves LengthOfTexts.
Option Strict On
Imports System.IO


Partial Public Class clsTC

    ''' <summary>
    ''' Runs every quantity check in a fixed order over D.IOD. A failed check never stops the later
    ''' ones, so one call reports every limit that is exceeded. Optional arrays such as Datatypes,
    ''' Variables, StdVariableRefs, menus and menu refs are skipped, or counted as zero, when they
    ''' are Nothing. Each violation adds one to myErrors and one line to myErrorsMsg.
    ''' </summary>
    Function Quantities(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult
        ' verification of quantities
        ' size of copyright attribute in element DocumentInfo is not greater than 255 characters.
        ' maximum number of processData in element ProcessDataCollection is 8.
        ' maximum number of datatypes in element DatatypeCollection is 255.
        ' maximum number of variables including StdVariableRef, DirectParameterOverlay and Variable is 1024.
        ' maximum number of menus in element MenuCollection is 255.
        ' maximum number of entries in Menu is 64.
        ' maximum number of single values is 255.
        ' maximum number of value ranges is 32.
        ' maximum number of languages is 185.

        Dim Result As New clsTestCases.sResult
        ' Used only at the end, when the summary message is built.
        Dim TestCaseName As String = "test case : ""Quantities"" : "

        Dim n As Integer
        Dim nVar As Integer 'Variablen
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim m As Integer ' RecordItem
        Dim nMembers As Integer


        ' length of file name is not greater than 255 characters
        If GetFile(D.FileName).Length > 255 Then
            Result.myErrors = Result.myErrors + 1
            ' Each error begins on a new line indented by two spaces, so the final message is a
            ' heading followed by one line per error.
            Result.myErrorsMsg = Result.myErrorsMsg & vbCrLf & "  "
            Result.myErrorsMsg = Result.myErrorsMsg & "error : length of filename exceeds 255 characters"
        End If

        ' maximum number of DeviceVariants in element Devicevariantcollection is 255
        If (D.IOD.ProfileBody.DeviceIdentity.DeviceVariantCollection.Length > 255) Then
            Result.myErrors = Result.myErrors + 1
            Result.myErrorsMsg = Result.myErrorsMsg & vbCrLf & "  "
            ' The string that xlib.GLC returns for the offending element's XPath is written before
            ' the error text on the same line.
            Result.myErrorsMsg = Result.myErrorsMsg & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceIdentity/iodd:DeviceVariantCollection", "", "", "")
            Result.myErrorsMsg = Result.myErrorsMsg & "error : number of DeviceVariants exceeds 255"
        End If

        ' size of copyright attribute in element DocumentInfo is not greater than 255 characters
        If (D.IOD.DocumentInfo.copyright.Length > 255) Then
            Result.myErrors = Result.myErrors + 1
            Result.myErrorsMsg = Result.myErrorsMsg & vbCrLf & "  "
            Result.myErrorsMsg = Result.myErrorsMsg & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:DocumentInfo", "", "", "copyright")
            Result.myErrorsMsg = Result.myErrorsMsg & "error : length of DocumentInfo/@copyright exceeds 255 characters"
        End If

        ' maximum number of processData in element ProcessDataCollection is 8
        If (D.IOD.ProfileBody.DeviceFunction.ProcessDataCollection.Length > 8) Then
            Result.myErrors = Result.myErrors + 1
            Result.myErrorsMsg = Result.myErrorsMsg & vbCrLf & "  "
            Result.myErrorsMsg = Result.myErrorsMsg & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:ProcessDataCollection", "", "", "")
            Result.myErrorsMsg = Result.myErrorsMsg & "error : number of ProcessData elements exceeds 8"
        End If

        ' maximum number of datatype in element DatatypeCollection is 255.
        If (Not IsNothing(D.IOD.ProfileBody.DeviceFunction.DatatypeCollection)) Then
            If (D.IOD.ProfileBody.DeviceFunction.DatatypeCollection.Length > 255) Then
                Result.myErrors = Result.myErrors + 1
                Result.myErrorsMsg = Result.myErrorsMsg & vbCrLf & "  "
                Result.myErrorsMsg = Result.myErrorsMsg & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:DatatypeCollection", "", "", "")
                Result.myErrorsMsg = Result.myErrorsMsg & "error : number of Datatypes exceeds 255"
            End If
            ' Id lengths are checked for every datatype even when the count check above has
            ' already failed, so one oversized collection can add several errors.
            For n = 0 To D.IOD.ProfileBody.DeviceFunction.DatatypeCollection.Length - 1
                If (D.IOD.ProfileBody.DeviceFunction.DatatypeCollection(n).id.Length > 64) Then
                    Result.myErrors = Result.myErrors + 1
                    Result.myErrorsMsg = Result.myErrorsMsg & vbCrLf & "  "
                    Result.myErrorsMsg = Result.myErrorsMsg & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:DatatypeCollection/iodd:Datatype[@id=""" & D.IOD.ProfileBody.DeviceFunction.DatatypeCollection(n).id & """]", "", "", "")
                    Result.myErrorsMsg = Result.myErrorsMsg & "error : length of Datatype@id exceeds 64 characters"
                End If
            Next
        End If

        ' maximum number of variables including StdVariableRef, DirectParameterOverlay and Variable is 1024.

        ' add quantity : StdVariableRef
        nVar = 0
        ' The variable limit counts three sources together, and a Nothing array adds nothing. For
        ' example, 3 StdVariableRefs, an overlay with xsitype set and 1020 Variables give 1024,
        ' which passes; one more Variable gives 1025 and one error.
        If (Not IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef)) Then
            nVar = nVar + D.IOD.ProfileBody.DeviceFunction.VariableCollection.StdVariableRef.Length
        End If
        ' add quantity : DirectParameterOverlay
        If (Not IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.xsitype)) Then
            nVar = nVar + 1
        End If
        ' add quantity : Variable
        If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable) Then
            nVar = nVar + D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable.Length
        End If
        If nVar > 1024 Then
            Result.myErrors = Result.myErrors + 1
            Result.myErrorsMsg = Result.myErrorsMsg & vbCrLf & "  "
            Result.myErrorsMsg = Result.myErrorsMsg & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection", "", "", "")
            Result.myErrorsMsg = Result.myErrorsMsg & "error : number of variables including StdVariableRef and DirectParameterOverlay exceeds 1024"
        End If


        ' size of Variable/@id is not greater than 64 characters.
        If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable) Then
            ' Each id longer than 64 characters gives its own error. The id is placed in the XPath
            ' predicate, so the location names that Variable.
            For i = 0 To D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable.Length - 1
                If (D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable(i).id.Length > 64) Then
                    Result.myErrors = Result.myErrors + 1
                    Result.myErrorsMsg = Result.myErrorsMsg & vbCrLf & "  "
                    Result.myErrorsMsg = Result.myErrorsMsg & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:Variable[@id=""" & D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable(i).id & """]", "", "", "")
                    Result.myErrorsMsg = Result.myErrorsMsg & "error : length of Variable/@id exceeds 64 characters"
                End If
            Next
        End If

        ' maximum number of single values is 255.
        ' maximum number of value ranges is 32.
        If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.DatatypeCollection) Then
            ' The helper only answers yes or no, so the message names both limits and cannot say
            ' which one was exceeded.
            For n = 0 To D.IOD.ProfileBody.DeviceFunction.DatatypeCollection.Length - 1
                If CheckTooManyNumberSVVR(D.IOD.ProfileBody.DeviceFunction.DatatypeCollection(n)) Then
                    Result.myErrors = Result.myErrors + 1
                    Result.myErrorsMsg = Result.myErrorsMsg & vbCrLf & "  "
                    Result.myErrorsMsg = Result.myErrorsMsg & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:DatatypeCollection/iodd:Datatype[@id=""" & D.IOD.ProfileBody.DeviceFunction.DatatypeCollection(n).id & """]", "", "", "")
                    Result.myErrorsMsg = Result.myErrorsMsg & "error : number of SingleValues exceeds 255 or number of ValueRanges exceeds 32"
                End If
            Next
        End If
        If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay) Then
            With D.IOD
                ' The overlay's own datatype goes through the same helper as the entries of the
                ' shared collection.
                If CheckTooManyNumberSVVR(D.IOD.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype) Then
                    Result.myErrors = Result.myErrors + 1
                    Result.myErrorsMsg = Result.myErrorsMsg & vbCrLf & "  "
                    Result.myErrorsMsg = Result.myErrorsMsg & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:DatatypeCollection/iodd:Datatype[@id=""" & D.IOD.ProfileBody.DeviceFunction.VariableCollection.DirectParameterOverlay.Datatype.id & """]", "", "", "")
                    Result.myErrorsMsg = Result.myErrorsMsg & "error : number of SingleValues exceeds 256 or number of ValueRanges exceeds 32"
                End If
            End With
        End If
        If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable) Then
            For n = 0 To D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable.Length - 1
                ' Each Variable's inline Datatype is checked, and the location is built from the
                ' Variable's id. A Nothing Datatype makes the helper return False.
                If CheckTooManyNumberSVVR(D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable(n).Datatype) Then
                    Result.myErrors = Result.myErrors + 1
                    Result.myErrorsMsg = Result.myErrorsMsg & vbCrLf & "  "
                    Result.myErrorsMsg = Result.myErrorsMsg & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:VariableCollection/iodd:Variable[@id=""" & D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable(n).id & """]", "", "", "")
                    Result.myErrorsMsg = Result.myErrorsMsg & "error : number of SingleValues exceeds 255 or number of ValueRanges exceeds 32"
                End If
            Next
        End If

        ' maximum number of menus in element MenuCollection is 255.
        If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection) Then
            If (D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection.Length > 255) Then
                Result.myErrors = Result.myErrors + 1
                Result.myErrorsMsg = Result.myErrorsMsg & vbCrLf & "  "
                Result.myErrorsMsg = Result.myErrorsMsg & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection", "", "", "")
                Result.myErrorsMsg = Result.myErrorsMsg & "error : number of Menus exceeds 255"
            End If
        End If

        ' maximum number of entries in Menu is 64.
        If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection) Then
            For n = 0 To D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection.Length - 1
                ' Reset for each menu so that counts from one menu do not carry into the next.
                nMembers = 0
                ' A menu's entries are its MenuRef, VariableRef and RecordItemRef arrays added
                ' together. For example, 40 + 20 + 5 = 65 is over 64 and gives one error for that
                ' menu, located by its id.
                If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection(n).MenuRef) Then nMembers = nMembers + D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection(n).MenuRef.Length
                If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection(n).VariableRef) Then nMembers = nMembers + D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection(n).VariableRef.Length
                If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection(n).RecordItemRef) Then nMembers = nMembers + D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection(n).RecordItemRef.Length

                If nMembers > 64 Then
                    Result.myErrors = Result.myErrors + 1
                    Result.myErrorsMsg = Result.myErrorsMsg & vbCrLf & "  "
                    Result.myErrorsMsg = Result.myErrorsMsg & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[@id=""" & D.IOD.ProfileBody.DeviceFunction.UserInterface.MenuCollection(n).id & """]", "", "", "")
                    Result.myErrorsMsg = Result.myErrorsMsg & "error : number of elements in menu (VariableRef+RecordItemRef+MenuRef) exceeds 64"
                End If
            Next
        End If

        ' TextID
        If IsNothing(D.IOD.ExternalTextCollection.Language(0).Text) = False Then
        ' Id lengths are checked only for the texts of the first entry in Language, and the error
        ' location points at PrimaryLanguage.
        For m = 0 To D.IOD.ExternalTextCollection.Language(0).Text.Length - 1
            If D.IOD.ExternalTextCollection.Language(0).Text(m).id.Length > 64 Then
                Result.myErrors = Result.myErrors + 1
                Result.myErrorsMsg = Result.myErrorsMsg & vbCrLf & "  "
                Result.myErrorsMsg = Result.myErrorsMsg & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ExternalTextCollection/iodd:PrimaryLanguage/iodd:Text[@id=""" & D.IOD.ExternalTextCollection.Language(0).Text(m).id _
                                                                    & """]", "", "", "")
                Result.myErrorsMsg = Result.myErrorsMsg & "error : length of @textId exceeds 64 characters"
            End If
        Next
        End If


        ' maximum number of languages is 185 
        Dim num_of_languages As Integer = D.IOD.ExternalTextCollection.Language.Length
        ' Languages are the entries parsed into ExternalTextCollection plus the files that
        ' GetLanguageFiles returns for this file name; a Nothing array adds none. For example, 1 +
        ' 185 = 186 is over 185 and gives an error with no XML location.
        Dim files() As FileInfo = D.IOD.GetLanguageFiles(D.FileName)
        If (Not IsNothing(files)) Then
            num_of_languages = num_of_languages + files.Length
        End If
        If num_of_languages > 185 Then
            Result.myErrors = Result.myErrors + 1
            Result.myErrorsMsg = Result.myErrorsMsg & vbCrLf & "  "
            Result.myErrorsMsg = Result.myErrorsMsg & "error : number of languages exceeds 185"
        End If

        ' With no errors and no warnings, the message is replaced by the prefix and "ok". With
        ' warnings only, the warning text gets the prefix. Otherwise the error text gets the
        ' prefix and any warning text is left as it is. The code here never raises myWarnings.
        If (Result.myErrors = 0) And (Result.myWarnings = 0) Then
            Result.myErrorsMsg = TestCaseName & "ok"
        ElseIf (Result.myErrors = 0) Then
            Result.myWarningsMsg = TestCaseName & "warnings occured" & Result.myWarningsMsg
        Else
            Result.myErrorsMsg = TestCaseName & "errors occured" & Result.myErrorsMsg
        End If

        Return (Result)

    End Function
    ''' <summary>
    ''' Returns True when the datatype itself, its SimpleDatatype, or the SimpleDatatype of any
    ''' RecordItem holds more than 255 SingleValues or more than 32 ValueRanges. A Nothing datatype
    ''' returns False. For example, a datatype with no values of its own but one record item whose
    ''' SimpleDatatype has 33 ValueRanges returns True.
    ''' </summary>
    Private Function CheckTooManyNumberSVVR(ByRef DT As clsIODD.s_Datatype) As Boolean
        ' check the number of Single values and value ranges
        Dim sv As Integer
        Dim vr As Integer
        Dim RecItem As clsIODD.s_RecordItem

        If Not IsNothing(DT) Then

            ' max SingleValues
            sv = 255
            ' max ValueRanges
            vr = 32

            Dim bsv As Boolean
            Dim bvr As Boolean
            bsv = False
            bvr = False

            ' datatype
            If Not IsNothing(DT.SingleValue) Then
                If DT.SingleValue.Length > sv Then
                    bsv = True
                End If
            End If
            If Not IsNothing(DT.ValueRange) Then
                If DT.ValueRange.Length > vr Then
                    bvr = True
                End If
            End If

            ' check special types
            If Not IsNothing(DT.SimpleDatatype) Then
                ' number of values for simpledatatype
                If Not IsNothing(DT.SimpleDatatype.SingleValue) Then
                    If DT.SimpleDatatype.SingleValue.Length > sv Then
                        bsv = True
                    End If
                End If
                If Not IsNothing(DT.SimpleDatatype.ValueRange) Then
                    If DT.SimpleDatatype.ValueRange.Length > vr Then
                        bvr = True
                    End If
                End If
            End If

            ' number of values for recorditem
            If Not IsNothing(DT.RecordItem) Then
                ' For record items, only their SimpleDatatype is examined, not values placed on
                ' the item itself.
                For Each RecItem In DT.RecordItem
                    ' check special types
                    If Not IsNothing(RecItem.SimpleDatatype) Then
                        ' number of values for simpledatatype
                        If Not IsNothing(RecItem.SimpleDatatype.SingleValue) Then
                            If RecItem.SimpleDatatype.SingleValue.Length > sv Then
                                bsv = True
                            End If
                        End If
                        If Not IsNothing(RecItem.SimpleDatatype.ValueRange) Then
                            If RecItem.SimpleDatatype.ValueRange.Length > vr Then
                                bvr = True
                            End If
                        End If
                    End If
                Next
            End If

            ' One flag is enough to report, so the caller cannot tell which limit was broken.
            Return (bsv Or bvr)
        End If
        Return False
    End Function

    ''' <summary>
    ''' First checks vendorName, then picks a text collection based on the file name. For each
    ''' language it classifies every Text id with GetKindOfReference and compares the value length
    ''' with the limit for that kind. The limits are 255 for names of variables, record items and
    ''' datatypes; 64 for device name, family, vendor text and product names; 255 for descriptions;
    ''' 1024 for ProductText; and 1024 for VendorURL, with a warning above 255.
    ''' </summary>
    Function LengthOfTexts(ByRef D As clsTestCases.s_GD) As clsTestCases.sResult
        ' verification of lenghts of texts
        ' size of text pattern in element Name for Variable and RecordItem is not greater than 255 characters.
        ' size of text pattern in element Name for DeviceVariant, DeviceFamily and VendorText is 64 characters.
        ' size of text pattern in element Description is not greater than 255 characters, for DeviceVariant not greater than 1024 characters.

        Dim Result As New clsTestCases.sResult
        Dim TestCaseName As String = "test case : ""LengthOfTexts"" : "

        Dim k As Integer

        ' Checked before any text collection is chosen, so it runs for language files as well.
        If D.IOD.ProfileBody.DeviceIdentity.vendorName.Length > 64 Then
            Result.myErrors = Result.myErrors + 1
            Result.myErrorsMsg = Result.myErrorsMsg & vbCrLf & "  "
            Result.myErrorsMsg = Result.myErrorsMsg & xlib.GLC(D.XMLstr, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceIdentity", "", "", "vendorName")
            Result.myErrorsMsg = Result.myErrorsMsg & "error : length of vendorName shall not exceed 64 characters"
        End If

        ' preparing
        'Load External text
        Dim IODD As New clsIODD

        ' Passed to ToLongMsg and warningVendorURL, and True only when this call read the texts
        ' from a language file.
        Dim bLangFileLoaded As Boolean = False
        Dim ExTextCollection As clsIODD.s_ExternalTextCollection = Nothing

        ' The match ignores case because of UCase. A name such as "Sensor-IODD1.1.xml" uses the
        ' texts already parsed in D.IOD, and "Sensor-IODD1.1-de.xml" is read as a language file.
        ' Any other name leaves the collection Nothing, so only vendorName is checked.
        If InStr(UCase(D.FileName), "-IODD1.1.XML") > 0 Then
            ' not a language files
            ExTextCollection = D.IOD.ExternalTextCollection

        ElseIf InStr(UCase(D.FileName), "-IODD1.1-") > 0 Then
            ' language file
            If IODD.ReadIODDLang(D.FileName, 0) <> clsErr.Code.ok Then
                Result.myErrors = Result.myErrors + 1
                ' Returns at once. This message replaces any earlier one, while myErrors still
                ' counts a vendorName error if there was one.
                Result.myErrorsMsg = TestCaseName & "system error reading IODD"
                Return (Result)
            End If
            ExTextCollection = IODD.ExternalTextCollection
            bLangFileLoaded = True

        Else
            ExTextCollection = Nothing
        End If

        ' checks ...
        If Not IsNothing(ExTextCollection) Then
            If Not IsNothing(ExTextCollection.Language) Then
                For k = 0 To ExTextCollection.Language.Length - 1

                    If Not IsNothing(ExTextCollection.Language(k).Text) Then
                        For Each T As clsIODD.s_Text In ExTextCollection.Language(k).Text
                            ' Ids are resolved against D.IOD, so the texts of a language file are
                            ' classified by where the main document refers to them.
                            Select Case GetKindOfReference(D, T.id)
                                Case e_KindOfReference.VariableName
                                    ' text pattern in element Name is not greater than 255 characters for Variable and RecordItem.
                                    If Not T.value.Length <= 255 Then
                                        ToLongMsg(D, Result, bLangFileLoaded, T.id, k, "Text", "VariableName or RecordItemName text", 255)
                                    End If
                                Case e_KindOfReference.VendorText, e_KindOfReference.DeviceFamily, e_KindOfReference.DeviceName, e_KindOfReference.NameOfVariant
                                    ' text pattern is not greater than 64 characters for DeviceName, DeviceFamily, VendorText and names of variants.
                                    If Not T.value.Length <= 64 Then
                                        ToLongMsg(D, Result, bLangFileLoaded, T.id, k, "Text", "DeviceName or DeviceFamily text", 64)
                                    End If
                                Case e_KindOfReference.Description
                                    ' text pattern in element Description is not greater than 255 characters.
                                    If Not T.value.Length <= 255 Then
                                        ToLongMsg(D, Result, bLangFileLoaded, T.id, k, "Text", "Description", 255)
                                    End If
                                Case e_KindOfReference.DescriptionOfVariant
                                    ' text pattern in element Description is not greater than 1024 characters.
                                    If Not (T.value.Length <= 1024) Then
                                        ToLongMsg(D, Result, bLangFileLoaded, T.id, k, "Text", "DeviceVariant/Description", 1024)
                                    End If
                                Case e_KindOfReference.VendorURL
                                    ' text pattern in element VendorURL is not greater than 1024 characters.
                                    If (T.value.Length > 1024) Then
                                        ToLongMsg(D, Result, bLangFileLoaded, T.id, k, "Text", "VendorURL", 1024)
                                    End If
                                    ' more than 255 characters gives a warning
                                    If (T.value.Length >= 256) And (T.value.Length <= 1024) Then
                                        warningVendorURL(D, Result, bLangFileLoaded, T.id, k, "Text", "VendorURL")
                                    End If
                                Case Else
                                    ' unknown reference
                            End Select
                        Next
                    End If

                    ' redefined texts
                    If Not IsNothing(ExTextCollection.Language(k).TextRedefine) Then
                        ' Redefined texts are not classified, so each one is held to 255
                        ' characters whatever refers to it.
                        For Each T As clsIODD.s_TextRedefine In ExTextCollection.Language(k).TextRedefine
                            ' text pattern in element Name is not greater than 255 characters for Variable and RecordItem.
                            If Not T.value.Length <= 255 Then
                                ToLongMsg(D, Result, bLangFileLoaded, T.id, k, "TextRedefine", "VariableName or RecordItemName text", 255)
                            End If
                        Next
                    End If
                Next
            End If
        End If

        ' Same summary rule as at the end of Quantities.
        If (Result.myErrors = 0) And (Result.myWarnings = 0) Then
            Result.myErrorsMsg = TestCaseName & "ok"
        ElseIf (Result.myErrors = 0) Then
            Result.myWarningsMsg = TestCaseName & "warnings occured" & Result.myWarningsMsg
        Else
            Result.myErrorsMsg = TestCaseName & "errors occured" & Result.myErrorsMsg
        End If

        Return (Result)
    End Function

    ''' <summary>
    ''' Finds what refers to TID, and the first match wins. The search order is: Variables (Name,
    ''' Description, then their inline record items), DatatypeCollection entries (Name, then record
    ''' item Name and Description), the DeviceIdentity fields, and last each DeviceVariant.
    ''' </summary>
    Private Function GetKindOfReference(ByRef D As clsTestCases.s_GD, ByVal TID As String) As e_KindOfReference
        ' return kind of textId which is referred
        Dim VariableName As clsIODD.s_Variable
        Dim RI As clsIODD.s_RecordItem
        Dim DT As clsIODD.s_Datatype
        Dim DTRI As clsIODD.s_RecordItem

        ' variable
        If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable) Then
            For Each VariableName In D.IOD.ProfileBody.DeviceFunction.VariableCollection.Variable
                If (VariableName.Name.textId = TID) Then Return (e_KindOfReference.VariableName)
                If (VariableName.Description.textId = TID) Then Return (e_KindOfReference.Description)
                ' Datatype record item
                If Not IsNothing(VariableName.Datatype) Then
                    If Not IsNothing(VariableName.Datatype.RecordItem) Then
                        For Each RI In VariableName.Datatype.RecordItem
                            If (RI.Name.textId = TID) Then Return (e_KindOfReference.VariableName)
                            If (RI.Description.textId = TID) Then Return (e_KindOfReference.Description)
                        Next
                    End If
                End If
            Next
        End If

        ' datatype
        If Not IsNothing(D.IOD.ProfileBody.DeviceFunction.DatatypeCollection) Then
            For Each DT In D.IOD.ProfileBody.DeviceFunction.DatatypeCollection
                ' A datatype's Name is classed as VariableName, so it shares the 255-character
                ' limit.
                If (DT.Name.textId = TID) Then Return (e_KindOfReference.VariableName)
                ' Datatype record item
                If Not IsNothing(DT.RecordItem) Then
                    For Each DTRI In DT.RecordItem
                        If (DTRI.Name.textId = TID) Then Return (e_KindOfReference.VariableName)
                        If (DTRI.Description.textId = TID) Then Return (e_KindOfReference.Description)
                    Next
                End If
            Next
        End If
        If (D.IOD.ProfileBody.DeviceIdentity.DeviceName.textId = TID) Then Return (e_KindOfReference.DeviceName)
        If (D.IOD.ProfileBody.DeviceIdentity.DeviceFamily.textId = TID) Then Return (e_KindOfReference.DeviceFamily)
        If (D.IOD.ProfileBody.DeviceIdentity.VendorText.textId = TID) Then Return (e_KindOfReference.VendorText)
        If (D.IOD.ProfileBody.DeviceIdentity.VendorUrl.textId = TID) Then Return (e_KindOfReference.VendorURL)
        ' device variant
        Dim Var As clsIODD.s_DeviceVariant
        For Each Var In D.IOD.ProfileBody.DeviceIdentity.DeviceVariantCollection
            ' Product names are classed as DeviceName, which gives them the 64-character limit,
            ' and ProductText as DescriptionOfVariant, which gives it the 1024-character limit.
            If (Var.ProductName.textId = TID) Then Return (e_KindOfReference.DeviceName)
            If (Var.ProductText.textId = TID) Then Return (e_KindOfReference.DescriptionOfVariant)
        Next

        ' An id that nothing refers to falls back to Description, so its text is still held to 255
        ' characters.
        Return e_KindOfReference.Description

    End Function
End Class
