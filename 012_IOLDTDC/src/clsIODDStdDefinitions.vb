' Loads the standard-definitions XML from element 0 of the passed array into the Friend fields:
' namespace attributes, document info, datatypes, variables, error types, events and per-language
' texts. Every further array element is read as a separate external text document, and each one
' adds one language. A private clsIODD instance parses the nested datatype, access-right and
' record-item parts. The three Get functions then search the filled arrays. ReadIODDStdDef must
' run before any lookup: until it has run, or when a collection has no elements, that array stays
' Nothing and the lookups return an empty structure.
Imports System.IO
Imports IOLDT_IODI
Imports IOLDT_C
Imports IOLDT_C.modCommon
Imports IOLDT_C.modErr
Public Class clsIODDStdDefinitions
    Friend xmlnsxsi As String
    Friend xmlns As String
    Friend xsischemaLocation As String
    Friend DocumentInfo As clsIODD.s_DocumentInfo
    ''' <summary>
    ''' Grows by one slot per Datatype element and stays Nothing when the XML has none.
    ''' </summary>
    Friend DatatypeCollection() As clsIODD.s_Datatype
    Friend VariableCollection As clsIODD.s_VariableCollection
    Friend ErrorTypeCollection As clsIODD.s_ErrorTypeCollection
    Friend EventCollection As clsIODD.s_EventCollection
    Friend ExternalTextCollection As clsXML.s_ExternalTextCollection
    ''' <summary>
    ''' Helper that reads nested datatype, datatype reference, access-right and record-item parts
    ''' using the same backslash path format as xLib.
    ''' </summary>
    Private IOD As New clsIODD
    ''' <summary>
    ''' sStdDef(0) must hold the standard-definitions XML, and elements 1 onward are external text
    ''' documents; the array itself is only read.
    ''' </summary>
    Friend Sub ReadIODDStdDef(ByRef sStdDef As String())
        Dim i, n As Integer

        Dim xml As String
        Dim Path As String
        Dim ErrType As clsErr.Code = clsErr.Code.Ok
        xml = sStdDef(0)
        Path = "IODDStandardDefinitions"
        xmlnsxsi = xLib.XmlGetValue(xml, Path, "xmlns:xsi")
        xmlns = xLib.XmlGetValue(xml, Path, "xmlns")
        xsischemaLocation = xLib.XmlGetValue(xml, Path, "xsi:schemaLocation")

        Path = "IODDStandardDefinitions\DocumentInfo"
        DocumentInfo.version = xLib.XmlGetValue(xml, Path, "version")
        DocumentInfo.releaseDate = xLib.XmlGetValue(xml, Path, "releaseDate")
        DocumentInfo.copyright = xLib.XmlGetValue(xml, Path, "copyright")

        Path = "IODDStandardDefinitions\DatatypeCollection\Datatype"
        ' Indexed elements are addressed as Name(i) with a zero-based i, so the count returned
        ' here bounds every path built in the loop below.
        n = xLib.XmlGetNumberOfElements(xml, Path)
        For i = 0 To n - 1
            ' ReDim Preserve keeps earlier entries while adding one slot; when n is 0 the loop is
            ' skipped and the array is left as it was.
            ReDim Preserve DatatypeCollection(i)
            Path = "IODDStandardDefinitions\DatatypeCollection\Datatype(" & CStr(i) & ")"
            IOD.ReadIODDDatatype(xml, Path, DatatypeCollection(i))
        Next

        Path = "IODDStandardDefinitions\VariableCollection\Variable"
        n = xLib.XmlGetNumberOfElements(xml, Path)
        For i = 0 To n - 1
            ReDim Preserve VariableCollection.Variable(i)
            With VariableCollection.Variable(i)
                Path = "IODDStandardDefinitions\VariableCollection\Variable(" & CStr(i) & ")"
                .id = xLib.XmlGetValue(xml, Path, "id")
                ' Val yields 0 for a missing or non-numeric attribute, so a variable without an
                ' index reads as index 0.
                .index = Val(xLib.XmlGetValue(xml, Path, "index"))
                .accessRights = IOD.GetAccessRights(xml, Path, "accessRights")
                .defaultValue = xLib.XmlGetValue(xml, Path, "defaultValue")
                .dynamic = xLib.StrToBool(xLib.XmlGetValue(xml, Path, "dynamic"), False)
                .mandatory = xLib.StrToBool(xLib.XmlGetValue(xml, Path, "mandatory"), False)
                .modifiesOtherVariables = xLib.StrToBool(xLib.XmlGetValue(xml, Path, "modifiesOtherVariables"), False)

                ' Datatype gets the child element path, whereas DatatypeRef and RecordItemInfo get
                ' the variable path itself and find their children inside clsIODD.
                IOD.ReadIODDDatatype(xml, Path & "\Datatype", .Datatype)
                IOD.ReadIODDDatatypeRef(xml, Path, .DatatypeRef)
                IOD.ReadIODDRecordItemInfos(xml, Path, .RecordItemInfo)
                .Name.textId = xLib.XmlGetValue(xml, Path & "\Name", "textId")
                .Description.textId = xLib.XmlGetValue(xml, Path & "\Description", "textId")

            End With
        Next

        Path = "IODDStandardDefinitions\ErrorTypeCollection\ErrorType"
        n = xLib.XmlGetNumberOfElements(xml, Path)
        For i = 0 To n - 1
            ReDim Preserve ErrorTypeCollection.ErrorType(i)
            Path = "IODDStandardDefinitions\ErrorTypeCollection\ErrorType(" & CStr(i) & ")"
            With ErrorTypeCollection.ErrorType(i)
                ' As with index, a missing additionalCode becomes 0 through Val.
                .additionalCode = Val(xLib.XmlGetValue(xml, Path, "additionalCode"))

                .Name.textId = xLib.XmlGetValue(xml, Path & "\Name", "textId")
                .Description.textId = xLib.XmlGetValue(xml, Path & "\Description", "textId")
            End With
        Next

        Path = "IODDStandardDefinitions\EventCollection\Event"
        n = xLib.XmlGetNumberOfElements(xml, Path)
        For i = 0 To n - 1
            ReDim Preserve EventCollection._Event(i)
            Path = "IODDStandardDefinitions\EventCollection\Event(" & CStr(i) & ")"
            With EventCollection._Event(i)
                ' Missing codes also become 0, so GetStdEvent(0) can return such an entry.
                .code = Val(xLib.XmlGetValue(xml, Path, "code"))
                .type = xLib.XmlGetValue(xml, Path, "type")
                .mode = xLib.XmlGetValue(xml, Path, "mode")

                .Name.textId = xLib.XmlGetValue(xml, Path & "\Name", "textId")
                .Description.textId = xLib.XmlGetValue(xml, Path & "\Description", "textId")
            End With
        Next

        Dim j, k, m As Integer
        Path = "IODDStandardDefinitions\ExternalTextCollection\PrimaryLanguage"

        ' Slot 0 is reserved for the primary language, and embedded and external languages follow
        ' from index 1.
        ReDim Preserve ExternalTextCollection.Language(0)
        ' Enum.Parse throws when the xml:lang value is not a name of e_Language, which stops the
        ' whole read at this point.
        ExternalTextCollection.Language(0).xmllang = System.Enum.Parse(GetType(clsText.e_Language), xLib.XmlGetValue(xml, Path, "xml:lang"))

        Path = "IODDStandardDefinitions\ExternalTextCollection\PrimaryLanguage\Text"
        n = xLib.XmlGetNumberOfElements(xml, Path)
        For j = 0 To n - 1
            ReDim Preserve ExternalTextCollection.Language(0).Text(j)
            Path = "IODDStandardDefinitions\ExternalTextCollection\PrimaryLanguage\Text(" & CStr(j) & ")"
            With ExternalTextCollection.Language(0).Text(j)
                .id = xLib.XmlGetValue(xml, Path, "id")
                .value = xLib.XmlGetValue(xml, Path, "value")
            End With
        Next

        Path = "IODDStandardDefinitions\ExternalTextCollection\Language"
        n = xLib.XmlGetNumberOfElements(xml, Path)
        ' j runs from 1 to n so that Language(j) sits after the primary language, while the XML
        ' element index is j - 1; with two Language elements, slot 1 reads Language(0) and slot 2
        ' reads Language(1).
        For j = 1 To n
            ReDim Preserve ExternalTextCollection.Language(j)
            Path = "IODDStandardDefinitions\ExternalTextCollection\Language(" & CStr(j - 1) & ")"
            ExternalTextCollection.Language(j).xmllang = System.Enum.Parse(GetType(clsText.e_Language), xLib.XmlGetValue(xml, Path, "xml:lang"))

            Path = "IODDStandardDefinitions\ExternalTextCollection\Language(" & CStr(j - 1) & ")\Text"
            m = xLib.XmlGetNumberOfElements(xml, Path)
            For k = 0 To m - 1
                ReDim Preserve ExternalTextCollection.Language(j).Text(k)
                Path = "IODDStandardDefinitions\ExternalTextCollection\Language(" & CStr(j - 1) & ")\Text(" & CStr(k) & ")"
                With ExternalTextCollection.Language(j).Text(k)
                    .id = xLib.XmlGetValue(xml, Path, "id")
                    .value = xLib.XmlGetValue(xml, Path, "value")
                End With
            Next

        Next

        Dim xt As String
        Dim lx As clsText.e_Language
        Dim bl As Boolean

        ' Each extra document contributes exactly one language, taken from its
        ' ExternalTextDocument\Language element.
        For j = 1 To sStdDef.Length - 1
            xt = sStdDef(j)
            Path = "ExternalTextDocument\Language"
            lx = System.Enum.Parse(GetType(clsText.e_Language), xLib.XmlGetValue(xt, Path, "xml:lang"))
            bl = False
            ' If the language is already present (primary, embedded, or from an earlier document),
            ' the error message is shown and the document's texts are skipped; the scan does not
            ' stop at the first match.
            For k = 0 To ExternalTextCollection.Language.Length - 1
                If ExternalTextCollection.Language(k).xmllang = lx Then
                    MsgBox("system error 1001: ReadIODDStdDef", vbCritical, cTitel)
                    bl = True
                End If
            Next
            If bl = False Then
                ' Appends one slot at the end: with the primary language and two embedded
                ' languages (length 3), this document becomes Language(3).
                ReDim Preserve ExternalTextCollection.Language(ExternalTextCollection.Language.Length)
                k = ExternalTextCollection.Language.Length - 1
                ExternalTextCollection.Language(k).xmllang = lx

                ' Path still holds ExternalTextDocument\Language at this point, so this counts its
                ' Text children; inside the loop Path is rebuilt with the index.
                Path = Path & "\Text"
                n = xLib.XmlGetNumberOfElements(xt, Path)
                For i = 0 To n - 1
                    ReDim Preserve ExternalTextCollection.Language(k).Text(i)
                    Path = "ExternalTextDocument\Language\Text(" & CStr(i) & ")"
                    ExternalTextCollection.Language(k).Text(i).id = xLib.XmlGetValue(xt, Path, "id")
                    ExternalTextCollection.Language(k).Text(i).value = xLib.XmlGetValue(xt, Path, "value")
                Next

            End If

        Next

    End Sub
    ''' <summary>
    ''' Linear search that returns the first variable whose id equals VarId; when nothing was loaded
    ''' or nothing matches, the function falls through and returns the default structure.
    ''' </summary>
    Friend Function GetStdVariable(ByVal VarId As String) As clsIODD.s_Variable
        Dim i As Integer
        If Not IsNothing(VariableCollection.Variable) Then
            For i = 0 To VariableCollection.Variable.Length - 1
                If VariableCollection.Variable(i).id = VarId Then
                    Return VariableCollection.Variable(i)
                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' Same first-match search on additionalCode, with the default structure returned when no entry
    ''' matches.
    ''' </summary>
    Friend Function GetStdErrorType(ByVal additionalCode As UInt32) As clsIODD.s_ErrorType
        Dim i As Integer
        If Not IsNothing(ErrorTypeCollection.ErrorType) Then
            For i = 0 To ErrorTypeCollection.ErrorType.Length - 1
                If ErrorTypeCollection.ErrorType(i).additionalCode = additionalCode Then
                    Return ErrorTypeCollection.ErrorType(i)
                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' Same first-match search on code; an unmatched code returns an empty s_Event.
    ''' </summary>
    Friend Function GetStdEvent(ByVal code As UInt32) As clsIODD.s_Event
        Dim i As Integer
        If Not IsNothing(EventCollection._Event) Then
            For i = 0 To EventCollection._Event.Length - 1
                If EventCollection._Event(i).code = code Then
                    Return EventCollection._Event(i)
                End If
            Next
        End If
    End Function
End Class
