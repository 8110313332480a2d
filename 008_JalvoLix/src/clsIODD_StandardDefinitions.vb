''' <summary>
''' Loads an IO-Link standard definitions XML file into the public fields: root namespace
''' attributes, document info, the standard variables and the external texts for every language.
''' ReadIODDStdDef reads the whole file into one string and pulls each value out by a
''' backslash-separated element path with xLib helpers. Nested datatype and record item parsing, and
''' finding extra language files, are handed to a shared clsIODD instance. GetStdVariable only
''' returns data after ReadIODDStdDef has filled VariableCollection, and it searches that collection
''' by id.
''' </summary>
Public Class clsIODD_StandardDefinitions

    Public xmlnsxsi As String
    Public xmlns As String
    Public xsischemaLocation As String
    Public DocumentInfo As clsIODD.s_DocumentInfo
    Public VariableCollection As clsIODD.s_VariableCollection
    Public ExternalTextCollection As clsIODD.s_ExternalTextCollection

    ''' <summary>
    ''' Shared helper that parses datatypes, datatype references and record item infos, and finds
    ''' the extra language files that go with a definitions file.
    ''' </summary>
    Private IOD As New clsIODD
    Private Checker As New clsCRC

    Public Function ReadIODDStdDef(ByVal IODDStdDef_File As String) As clsErr.Code
        Dim LanguageFiles() As System.IO.FileInfo
        Dim Content As String
        Dim KeepWorking As clsErr.Code
        Dim Elements As Integer
        Dim Path As String
        Dim bln_found As Boolean
        Dim NewLanguage As String
        Dim i As Integer
        Dim j As Integer
        Dim CurrentText As Integer
        Dim m As Integer
        Dim k As Integer

        ' A missing file or an empty path returns fileNotFound before anything is read, so the
        ' public fields keep their earlier contents.
        If Dir(IODDStdDef_File) = "" Or IODDStdDef_File = "" Then
            Return clsErr.Code.fileNotFound
        End If

        ' Every query below parses this one string, so the file is read from disk only once.
        Content = My.Computer.FileSystem.ReadAllText(IODDStdDef_File)
        KeepWorking = clsErr.Code.ok

        Path = "IODDStandardDefinitions"
        xmlnsxsi = xLib.XmlGetValue(Content, Path, "xmlns:xsi")
        xmlns = xLib.XmlGetValue(Content, Path, "xmlns")
        xsischemaLocation = xLib.XmlGetValue(Content, Path, "xsi:schemaLocation")
        '---------DocumentInfo Auslesen-------------------
        Path = "IODDStandardDefinitions\DocumentInfo"
        DocumentInfo.version = xLib.XmlGetValue(Content, Path, "version")
        DocumentInfo.releaseDate = xLib.XmlGetValue(Content, Path, "releaseDate")
        DocumentInfo.copyright = xLib.XmlGetValue(Content, Path, "copyright")

        '---------VariableCollection Auslesen-------------------
        Path = "IODDStandardDefinitions\VariableCollection\Variable"
        ' When the file has no Variable elements the loop does not run and
        ' VariableCollection.Variable stays Nothing, which GetStdVariable allows for.
        Elements = xLib.XmlGetNumberOfElements(Content, Path)
        For i = 0 To Elements - 1
            ' The array grows by one slot per element, so after the loop its length equals
            ' Elements.
            ReDim Preserve VariableCollection.Variable(i)
            Path = "IODDStandardDefinitions\VariableCollection\Variable(" & i & ")"
            VariableCollection.Variable(i).id = xLib.XmlGetValue(Content, Path, "id")
            VariableCollection.Variable(i).index = xLib.XmlGetValue(Content, Path, "index")
            VariableCollection.Variable(i).accessRights = xLib.XmlGetValue(Content, Path, "accessRights")
            VariableCollection.Variable(i).defaultValue = xLib.XmlGetValue(Content, Path, "defaultValue")
            VariableCollection.Variable(i).dynamic = xLib.StrToBool(xLib.XmlGetValue(Content, Path, "dynamic"), False)
            VariableCollection.Variable(i).mandatory = xLib.StrToBool(xLib.XmlGetValue(Content, Path, "mandatory"), False)
            ' Datatype gets the child path Variable(i)\Datatype, while DatatypeRef and
            ' RecordItemInfo get the variable's own path and look below it themselves.
            IOD.ReadIODDDatatype(Content, Path & "\Datatype", VariableCollection.Variable(i).Datatype)
            IOD.ReadIODDDatatypeRef(Content, Path, VariableCollection.Variable(i).DatatypeRef)
            IOD.ReadIODDRecordItemInfos(Content, Path, VariableCollection.Variable(i).RecordItemInfo)
            VariableCollection.Variable(i).Name.textId = xLib.XmlGetValue(Content, Path & "\Name", "textId")
            VariableCollection.Variable(i).Description.textId = xLib.XmlGetValue(Content, Path & "\Description", "textId")
        Next

        '---------ExternalTextCollection Auslesen-------------------
        Path = "IODDStandardDefinitions\ExternalTextCollection\PrimaryLanguage"
        ' Slot 0 is kept for the primary language, and every other language is added after it.
        ReDim Preserve ExternalTextCollection.Language(0)
        ExternalTextCollection.Language(0).xmllang = xLib.XmlGetValue(Content, Path, "xml:lang")

        '---------PrimaryLanguage Text Elements---------
        Path = "IODDStandardDefinitions\ExternalTextCollection\PrimaryLanguage\Text"
        Elements = xLib.XmlGetNumberOfElements(Content, Path)
        For j = 0 To Elements - 1
            ReDim Preserve ExternalTextCollection.Language(0).Text(j)

            Path = "IODDStandardDefinitions\ExternalTextCollection\PrimaryLanguage\Text(" & j & ")"
            ExternalTextCollection.Language(0).Text(j).id = xLib.XmlGetValue(Content, Path, "id")
            ExternalTextCollection.Language(0).Text(j).value = xLib.XmlGetValue(Content, Path, "value")
        Next

        '-------other language files---------
        '-----es sind weitere xml files enhalten-----
        Path = "IODDStandardDefinitions\ExternalTextCollection\Language"
        Elements = xLib.XmlGetNumberOfElements(Content, Path)
        ' Slots run from 1, so XML Language element i-1 goes into slot i. For example, two
        ' Language elements fill slots 1 and 2 after the primary language in slot 0.
        For i = 1 To Elements
            ReDim Preserve ExternalTextCollection.Language(i)
            ExternalTextCollection.Language(i).xmllang = xLib.XmlGetValue(Content, "IODDStandardDefinitions\ExternalTextCollection\Language(" & i - 1 & ")", "xml:lang")

            Path = "IODDStandardDefinitions\ExternalTextCollection\Language(" & i - 1 & ")\Text"
            CurrentText = xLib.XmlGetNumberOfElements(Content, Path)
            For k = 0 To CurrentText - 1
                ' A language with no Text elements never enters this loop, so its Text array stays
                ' Nothing.
                ReDim Preserve ExternalTextCollection.Language(i).Text(k)

                Path = "IODDStandardDefinitions\ExternalTextCollection\Language(" & i - 1 & ")\Text(" & k & ")"
                ExternalTextCollection.Language(i).Text(k).id = xLib.XmlGetValue(Content, Path, "id")
                ExternalTextCollection.Language(i).Text(k).value = xLib.XmlGetValue(Content, Path, "value")
            Next
        Next

        'zusätzliche SprachFiles öffnen und die Texte einlesen
        LanguageFiles = IOD.GetLanguageFiles(IODDStdDef_File)
        ' IsNothing covers the case where GetLanguageFiles finds no extra files.
        If Not IsNothing(LanguageFiles) Then
            For m = 0 To LanguageFiles.Length - 1
                'Textfile öffnen
                Content = My.Computer.FileSystem.ReadAllText(LanguageFiles(m).FullName)

                ' Each language file is expected to hold one Language element under the
                ' ExternalTextDocument root.
                Path = "ExternalTextDocument\Language"
                NewLanguage = xLib.XmlGetValue(Content, Path, "xml:lang")

                bln_found = False
                ' The new language code is compared with every language loaded so far. This
                ' includes languages added from earlier files in this loop.
                For j = 0 To ExternalTextCollection.Language.Length - 1
                    If ExternalTextCollection.Language(j).xmllang = NewLanguage Then
                        ' A repeated language stops the whole read with langExist. Languages
                        ' already added stay in the collection, and any files after this one are
                        ' not read.
                        Return clsErr.Code.langExist
                    End If
                Next
                If Not bln_found Then
                    'Sprache kennt noch net die enthaltenen texte auswerten
                    ReDim Preserve ExternalTextCollection.Language(ExternalTextCollection.Language.Length)
                    i = ExternalTextCollection.Language.Length - 1
                    ExternalTextCollection.Language(i).xmllang = NewLanguage

                    ' Path becomes ExternalTextDocument\Language\Text here only to count the
                    ' texts. Each Text element is then read through its own indexed path.
                    Path = Path & "\Text"
                    Elements = xLib.XmlGetNumberOfElements(Content, Path)
                    For CurrentText = 0 To Elements - 1
                        ReDim Preserve ExternalTextCollection.Language(i).Text(CurrentText)

                        Path = "ExternalTextDocument\Language\Text(" & CurrentText & ")"
                        ExternalTextCollection.Language(i).Text(CurrentText).id = xLib.XmlGetValue(Content, Path, "id")
                        ExternalTextCollection.Language(i).Text(CurrentText).value = xLib.XmlGetValue(Content, Path, "value")
                    Next
                End If
            Next
        End If
        ' Success is reported only after all language files have been read without a repeated
        ' language.
        Return clsErr.Code.ok
    End Function

    Public Function GetStdVariable(ByVal VarId As String) As clsIODD.s_Variable
        'sucht aus den Standardvariablen das Element mit der ID VarId
        If Not IsNothing(VariableCollection.Variable) Then
            ' The search is linear and returns the first variable whose id matches VarId.
            For Each s_temp As clsIODD.s_Variable In VariableCollection.Variable
                If s_temp.id = VarId Then
                    Return s_temp
                End If
            Next
        End If
        ' This value is returned when no variables were read or when no id matches VarId.
        Return Nothing
    End Function

End Class
