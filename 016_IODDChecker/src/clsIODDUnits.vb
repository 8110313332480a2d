''' <summary>
''' Loads a unit definition XML file into public fields: root namespace attributes, document info,
''' one s_Unit per Unit element, and an external text collection. Slot 0 of that collection holds
''' the PrimaryLanguage texts, and later slots hold the Language elements in document order.
''' ReadIODDUnitDef then appends one slot for each language file that IOD.GetLanguageFiles returns
''' for the same path. Every value comes from an xLib path lookup on file text that is read once.
''' The returned code reports a missing file, a language that is already loaded, or success.
''' </summary>
Public Class clsIODDUnits

    Public xmlnsxsi As String
    Public xmlns As String
    Public xsischemaLocation As String

    ''' <summary>
    ''' Filled from the DocumentInfo element's attributes; releaseDate is always assigned, with a
    ''' fixed default when the attribute is absent.
    ''' </summary>
    Public DocumentInfo As clsIODD.s_DocumentInfo
    Public ExternalTextCollection As clsIODD.s_ExternalTextCollection
    ''' <summary>
    ''' Entry a holds the a-th Unit element; it is only resized inside the read loop, so a file
    ''' without Unit elements leaves the array as it was before the call.
    ''' </summary>
    Public UnitCollection() As s_Unit

    ''' <summary>
    ''' Used here only to get the language files that belong to the unit file.
    ''' </summary>
    Dim IOD As New clsIODD
    Dim Checker As New clsCRC

    ''' <summary>
    ''' Attribute strings exactly as read; no conversion or validation is done on them.
    ''' </summary>
    Public Structure s_Unit
        Dim Code As String
        Dim Abbr As String
        Dim textId As String
    End Structure

    ''' <summary>
    ''' Fields are written in place while reading, so on a langExist return they already hold
    ''' everything read up to that point.
    ''' </summary>
    Public Function ReadIODDUnitDef(ByVal IODDUnitDef_File As String) As clsErr.Code
        Dim XMLstr As String
        Dim Path As String
        Dim Count, a, b, i, j As Integer

        ' Dir$ gives an empty result when no file matches the path; Or evaluates both comparisons
        ' before deciding.
        If Dir$(IODDUnitDef_File) = "" Or IODDUnitDef_File = "" Then Return clsErr.Code.fileNotFound
        ' The whole file is read once, and every lookup below works on this same string.
        XMLstr = My.Computer.FileSystem.ReadAllText(IODDUnitDef_File)

        'Get IODDstandardDefinitions
        Path = "IODDStandardUnitDefinitions"
        xmlnsxsi = xLib.XmlGetValue(XMLstr, Path, "xmlns:xsi")
        xmlns = xLib.XmlGetValue(XMLstr, Path, "xmlns")
        xsischemaLocation = xLib.XmlGetValue(XMLstr, Path, "xsi:schemaLocation")

        'Get DocumentInfo
        Path = "IODDStandardUnitDefinitions\DocumentInfo"
        DocumentInfo.version = xLib.XmlGetValue(XMLstr, Path, "version")
        ' The releaseDate attribute is read as text first so the missing case can be told apart
        ' before conversion.
        Dim sDate As String = xLib.XmlGetValue(XMLstr, Path, "releaseDate")
        If sDate = "" Then
            DocumentInfo.releaseDate = CDate("1-1-2000")
        Else
            ' CDate follows the current culture, and a non-empty text it cannot parse throws;
            ' nothing here catches that, so the exception leaves the method.
            DocumentInfo.releaseDate = CDate(sDate)
        End If
        DocumentInfo.copyright = xLib.XmlGetValue(XMLstr, Path, "copyright")

        'Get UnitCollection\Unit
        Path = "IODDStandardUnitDefinitions\UnitCollection\Unit"
        ' Unit(a) in the path selects the a-th same-named Unit element, counted from zero.
        Count = xLib.XmlGetNumberOfElements(XMLstr, Path)
        For a = 0 To Count - 1
            ' Grows the array by one slot per element and keeps the entries already filled.
            ReDim Preserve UnitCollection(a)
            Path = "IODDStandardUnitDefinitions\UnitCollection\Unit(" & a & ")"
            UnitCollection(a).Code = xLib.XmlGetValue(XMLstr, Path, "code")
            UnitCollection(a).Abbr = xLib.XmlGetValue(XMLstr, Path, "abbr")
            UnitCollection(a).textId = xLib.XmlGetValue(XMLstr, Path, "textId")
        Next

        'Get ExternalTextCollection\Language  
        Path = "IODDStandardUnitDefinitions\ExternalTextCollection\PrimaryLanguage"
        ' Slot 0 is reserved for the primary language, so Language elements read later start at
        ' slot 1.
        ReDim Preserve ExternalTextCollection.Language(0)
        ExternalTextCollection.Language(0).xmllang = xLib.XmlGetValue(XMLstr, Path, "xml:lang")

        'Get TextCollection\Text
        Path = "IODDStandardUnitDefinitions\ExternalTextCollection\PrimaryLanguage\Text"
        ' Each primary-language Text contributes its id and value attributes in document order.
        Count = xLib.XmlGetNumberOfElements(XMLstr, Path)
        For a = 0 To Count - 1
            ReDim Preserve ExternalTextCollection.Language(0).Text(a)
            Path = "IODDStandardUnitDefinitions\ExternalTextCollection\PrimaryLanguage\Text(" & a & ")"
            ExternalTextCollection.Language(0).Text(a).id = xLib.XmlGetValue(XMLstr, Path, "id")
            ExternalTextCollection.Language(0).Text(a).value = xLib.XmlGetValue(XMLstr, Path, "value")
        Next

        'Get ExternalTextCollection\Language  
        Path = "IODDStandardUnitDefinitions\ExternalTextCollection\Language"
        Count = xLib.XmlGetNumberOfElements(XMLstr, Path)
        ' Array slot a holds XML element Language(a - 1); with two Language elements, XML indexes
        ' 0 and 1 land in slots 1 and 2.
        For a = 1 To Count
            ReDim Preserve ExternalTextCollection.Language(a)
            Path = "IODDStandardUnitDefinitions\ExternalTextCollection\Language(" & a - 1 & ")"
            ExternalTextCollection.Language(a).xmllang = xLib.XmlGetValue(XMLstr, Path, "xml:lang")

            'Get TextCollection\Text
            Path = "IODDStandardUnitDefinitions\ExternalTextCollection\Language(" & a - 1 & ")\Text"
            ' j counts the Text children of this one Language element, and i selects each of them
            ' in turn.
            j = xLib.XmlGetNumberOfElements(XMLstr, Path)
            For i = 0 To j - 1
                ReDim Preserve ExternalTextCollection.Language(a).Text(i)
                Path = "IODDStandardUnitDefinitions\ExternalTextCollection\Language(" & a - 1 & ")\Text(" & i & ")"
                ExternalTextCollection.Language(a).Text(i).id = xLib.XmlGetValue(XMLstr, Path, "id")
                ExternalTextCollection.Language(a).Text(i).value = xLib.XmlGetValue(XMLstr, Path, "value")
            Next

        Next

        Dim ChkLLFiles() As System.IO.FileInfo = IOD.GetLanguageFiles(IODDUnitDef_File)
        ' Without language files the collection keeps only what the unit file itself contained.
        If IsNothing(ChkLLFiles) = False Then
            For a = 0 To ChkLLFiles.Length - 1
                Dim str As String
                str = My.Computer.FileSystem.ReadAllText(ChkLLFiles(a).FullName)
                Dim Element, AddedLang As String
                Dim LangExists As Boolean
                Dim l, NrOfTags As Integer
                Element = "ExternalTextDocument\Language"
                ' The xml:lang of the language file's Language element decides both the duplicate
                ' check and the new slot's tag.
                AddedLang = xLib.XmlGetValue(str, Element, "xml:lang")
                LangExists = False
                ' Compares against every language gathered so far, including the primary one and
                ' those added from earlier files in this loop.
                For l = 0 To ExternalTextCollection.Language.Length - 1
                    If ExternalTextCollection.Language(l).xmllang = AddedLang Then
                        'language exists
                        Return clsErr.Code.langExist
                    End If
                Next

                If LangExists = False Then
                    'language could be added
                    ReDim Preserve ExternalTextCollection.Language(ExternalTextCollection.Language.Length)
                    l = ExternalTextCollection.Language.Length - 1
                    ExternalTextCollection.Language(l).xmllang = AddedLang
                    Element = Element & "\Text"

                    ' Element is the Language\Text path here, so this counts that file's Text
                    ' elements.
                    NrOfTags = xLib.XmlGetNumberOfElements(str, Element)
                    For m As Integer = 0 To NrOfTags - 1
                        ReDim Preserve ExternalTextCollection.Language(l).Text(m)
                        ' The path is rebuilt from the base each time so the index m is not
                        ' appended onto an earlier one.
                        Element = "ExternalTextDocument\Language\Text(" & m & ")"
                        ExternalTextCollection.Language(l).Text(m).id = xLib.XmlGetValue(str, Element, "id")
                        ExternalTextCollection.Language(l).Text(m).value = xLib.XmlGetValue(str, Element, "value")
                    Next
                End If
            Next
        End If
        ' Reached after all language files are appended, or when there are none.
        Return clsErr.Code.ok
    End Function

End Class
