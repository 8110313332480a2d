''' <summary>
''' Reads a standard-definitions XML document whose root is IODDStandardDefinitions into public
''' fields: root namespace attributes, document info, datatypes, variables, error types, events and
''' external texts per language. Locations are built as backslash-separated paths with "(n)" indexes
''' and passed to modMain.xLib helpers, which count elements and read attributes. Datatype, datatype
''' reference and record item parsing is handed to a private clsIODD instance. The primary
''' language's texts go into slot 0 of the language array, other in-file languages follow, and then
''' languages from files found by GetLanguageFiles are appended. ReadIODDStdDef must run before
''' GetStdVariable, which searches the variable array that it fills.
''' </summary>
Public Class clsIODD_StandardDefinitions

#Region "Members"
    Public xmlnsxsi As String
    Public xmlns As String
    Public xsischemaLocation As String
    Public DocumentInfo As clsIODD.s_DocumentInfo
    Public DatatypeCollection() As clsIODD.s_Datatype
    Public VariableCollection As clsIODD.s_VariableCollection
    Public ErrorTypeCollection As clsIODD.s_ErrorTypeCollection
    Public EventCollection As clsIODD.s_EventCollection
    Public ExternalTextCollection As clsIODD.s_ExternalTextCollection
#End Region

    ''' <summary>
    ''' Shared parser helper, used for datatype sections and for finding the extra language files
    ''' that belong to the definitions file.
    ''' </summary>
    Private IOD As New clsIODD
    Private Checker As New clsCRC

    ''' <summary>
    ''' Returns fileNotFound when the path is empty or Dir finds no file, langExist when an extra
    ''' language file repeats a language already loaded, and ok otherwise. Each array grows one
    ''' element per found entry, so a section with zero elements leaves its array as it was before
    ''' the call.
    ''' </summary>
    Public Function ReadIODDStdDef(ByVal IODDStdDef_File As String) As clsErr.Code
        If Dir(IODDStdDef_File) = "" Or IODDStdDef_File = "" Then Return clsErr.Code.fileNotFound
        Dim xmlStr As String = My.Computer.FileSystem.ReadAllText(IODDStdDef_File)
        Dim c, ee, t As Integer
        Dim sPath As String
        Dim ret As clsErr.Code = clsErr.Code.ok

        sPath = "IODDStandardDefinitions"
        'IODDStandardDefinition-Attribute
        xmlnsxsi = modMain.xLib.XmlGetValue(xmlStr, sPath, "xmlns:xsi")
        xmlns = modMain.xLib.XmlGetValue(xmlStr, sPath, "xmlns")
        xsischemaLocation = modMain.xLib.XmlGetValue(xmlStr, sPath, "xsi:schemaLocation")

        'DocumentInfo
        sPath = "IODDStandardDefinitions\DocumentInfo"
        With DocumentInfo
            .version = modMain.xLib.XmlGetValue(xmlStr, sPath, "version")
            ' CDate throws when the attribute is absent or is not a parseable date, which aborts
            ' the whole read at this point.
            .releaseDate = CDate(modMain.xLib.XmlGetValue(xmlStr, sPath, "releaseDate"))
            .copyright = modMain.xLib.XmlGetValue(xmlStr, sPath, "copyright")
        End With

        'DatatypeCollection
        sPath = "IODDStandardDefinitions\DatatypeCollection\Datatype"
        ' The count drives indexed paths, e.g. 3 Datatype elements are read as Datatype(0),
        ' Datatype(1) and Datatype(2).
        c = modMain.xLib.XmlGetNumberOfElements(xmlStr, sPath)
        For ee = 0 To c - 1
            ReDim Preserve DatatypeCollection(ee)
            sPath = "IODDStandardDefinitions\DatatypeCollection\Datatype(" & ee & ")"
            IOD.ReadIODDDatatype(xmlStr, sPath, DatatypeCollection(ee))
        Next ee

        'VariableCollection
        sPath = "IODDStandardDefinitions\VariableCollection\Variable"
        c = modMain.xLib.XmlGetNumberOfElements(xmlStr, sPath)
        For ee = 0 To c - 1
            ReDim Preserve VariableCollection.Variable(ee)
            sPath = "IODDStandardDefinitions\VariableCollection\Variable(" & ee & ")"
            With VariableCollection.Variable(ee)
                .id = modMain.xLib.XmlGetValue(xmlStr, sPath, "id")
                ' Val turns text with no leading number into 0, and CUShort throws an
                ' OverflowException for values above 65535 or below 0.
                .index = CUShort(Val(modMain.xLib.XmlGetValue(xmlStr, sPath, "index")))
                .accessRights = modMain.xLib.XmlGetValue(xmlStr, sPath, "accessRights")
                .defaultValue = modMain.xLib.XmlGetValue(xmlStr, sPath, "defaultValue")
                .dynamic = modMain.xLib.StrToBool(modMain.xLib.XmlGetValue(xmlStr, sPath, "dynamic"), False)
                .mandatory = modMain.xLib.StrToBool(modMain.xLib.XmlGetValue(xmlStr, sPath, "mandatory"), False)
                ' Only the nested Datatype gets a child path; DatatypeRef and RecordItemInfo are
                ' read with the Variable path itself.
                IOD.ReadIODDDatatype(xmlStr, sPath & "\Datatype", .Datatype)
                IOD.ReadIODDDatatypeRef(xmlStr, sPath, .DatatypeRef)
                IOD.ReadIODDRecordItemInfos(xmlStr, sPath, .RecordItemInfo)
                .Name.textId = modMain.xLib.XmlGetValue(xmlStr, sPath & "\Name", "textId")
                .Description.textId = modMain.xLib.XmlGetValue(xmlStr, sPath & "\Description", "textId")
            End With
        Next ee

        'ErrorTypeCollection
        sPath = "IODDStandardDefinitions\ErrorTypeCollection\ErrorType"
        c = modMain.xLib.XmlGetNumberOfElements(xmlStr, sPath)
        For ee = 0 To c - 1
            ReDim Preserve ErrorTypeCollection.ErrorType(ee)
            sPath = "IODDStandardDefinitions\ErrorTypeCollection\ErrorType(" & ee & ")"
            With ErrorTypeCollection.ErrorType(ee)
                ' Val gives 0 when the attribute is missing, and CUInt throws for negative values.
                .additionalCode = CUInt(Val(modMain.xLib.XmlGetValue(xmlStr, sPath, "additionalCode")))
                .Name.textId = modMain.xLib.XmlGetValue(xmlStr, sPath & "\Name", "textId")
                .Description.textId = modMain.xLib.XmlGetValue(xmlStr, sPath & "\Description", "textId")
            End With
        Next ee

        'EventCollection
        sPath = "IODDStandardDefinitions\EventCollection\Event"
        c = modMain.xLib.XmlGetNumberOfElements(xmlStr, sPath)
        For ee = 0 To c - 1
            ReDim Preserve EventCollection._Event(ee)
            sPath = "IODDStandardDefinitions\EventCollection\Event(" & ee & ")"
            With EventCollection._Event(ee)
                ' Same Val/CUInt conversion as additionalCode, so a missing code reads as 0.
                .code = CUInt(Val(modMain.xLib.XmlGetValue(xmlStr, sPath, "code")))
                .type = modMain.xLib.XmlGetValue(xmlStr, sPath, "type")
                .mode = modMain.xLib.XmlGetValue(xmlStr, sPath, "mode")
                .Name.textId = modMain.xLib.XmlGetValue(xmlStr, sPath & "\Name", "textId")
                .Description.textId = modMain.xLib.XmlGetValue(xmlStr, sPath & "\Description", "textId")
            End With
        Next ee

        'ExternalTextCollection
        sPath = "IODDStandardDefinitions\ExternalTextCollection\PrimaryLanguage"
        ' Slot 0 is reserved for the primary language, so the per-language loop below starts at 1.
        ReDim Preserve ExternalTextCollection.Language(0)
        ExternalTextCollection.Language(0).xmllang = modMain.xLib.XmlGetValue(xmlStr, sPath, "xml:lang")

        sPath = "IODDStandardDefinitions\ExternalTextCollection\PrimaryLanguage\Text"
        c = modMain.xLib.XmlGetNumberOfElements(xmlStr, sPath)
        For ee = 0 To c - 1
            ReDim Preserve ExternalTextCollection.Language(0).Text(ee)
            sPath = "IODDStandardDefinitions\ExternalTextCollection\PrimaryLanguage\Text(" & ee & ")"
            With ExternalTextCollection
                With .Language(0).Text(ee)
                    .id = modMain.xLib.XmlGetValue(xmlStr, sPath, "id")
                    .value = modMain.xLib.XmlGetValue(xmlStr, sPath, "value")
                End With
            End With
        Next ee

        sPath = "IODDStandardDefinitions\ExternalTextCollection\Language"
        c = modMain.xLib.XmlGetNumberOfElements(xmlStr, sPath)
        ' The array slot is one ahead of the XML index, e.g. with two Language elements, XML
        ' Language(0) fills slot 1 and Language(1) fills slot 2.
        For ee = 1 To c
            ReDim Preserve ExternalTextCollection.Language(ee)
            sPath = "IODDStandardDefinitions\ExternalTextCollection\Language(" & (ee - 1) & ")"
            ExternalTextCollection.Language(ee).xmllang = modMain.xLib.XmlGetValue(xmlStr, sPath, "xml:lang")

            sPath = "IODDStandardDefinitions\ExternalTextCollection\Language(" & (ee - 1) & ")\Text"
            Dim numOfTexts As Integer = modMain.xLib.XmlGetNumberOfElements(xmlStr, sPath)
            For t = 0 To numOfTexts - 1
                ReDim Preserve ExternalTextCollection.Language(ee).Text(t)
                sPath = "IODDStandardDefinitions\ExternalTextCollection\Language(" & ee - 1 & ")\Text(" & t & ")"
                With ExternalTextCollection
                    With .Language(ee).Text(t)
                        .id = modMain.xLib.XmlGetValue(xmlStr, sPath, "id")
                        .value = modMain.xLib.XmlGetValue(xmlStr, sPath, "value")
                    End With
                End With
            Next t
        Next ee

        'additional language files
        Dim AdditionalLanguageFiles() As System.IO.FileInfo = IOD.GetLanguageFiles(IODDStdDef_File)
        ' Nothing here means there are no additional language files, and this step is skipped.
        If Not IsNothing(AdditionalLanguageFiles) Then
            For ee = 0 To AdditionalLanguageFiles.Length - 1
                Dim extTextStr As String = My.Computer.FileSystem.ReadAllText(AdditionalLanguageFiles(ee).FullName)
                sPath = "ExternalTextDocument\Language"
                Dim lang As String = modMain.xLib.XmlGetValue(extTextStr, sPath, "xml:lang")
                Dim langExists As Boolean = False
                ' The new file's xml:lang is compared with every language loaded so far, including
                ' those from earlier extra files. On the first match the method returns at once,
                ' so languages already appended stay in the array.
                For ff As Integer = 0 To ExternalTextCollection.Language.Length - 1
                    If ExternalTextCollection.Language(ff).xmllang = lang Then
                        Return clsErr.Code.langExist
                    End If
                Next ff
                If Not langExists Then
                    ' Grows the array by one. With the primary language plus two in-file
                    ' languages, the length goes from 3 to 4 and c_ becomes 3.
                    ReDim Preserve ExternalTextCollection.Language(ExternalTextCollection.Language.Length)
                    Dim c_ As Integer = ExternalTextCollection.Language.Length - 1
                    ExternalTextCollection.Language(c_).xmllang = lang
                    ' This combined path is used only to count texts; each per-text path below is
                    ' rebuilt from scratch, so the suffix is never appended twice.
                    sPath = sPath & "\Text"
                    Dim numOfTexts As Integer = modMain.xLib.XmlGetNumberOfElements(extTextStr, sPath)
                    For t = 0 To numOfTexts - 1
                        ReDim Preserve ExternalTextCollection.Language(c_).Text(t)
                        sPath = "ExternalTextDocument\Language\Text(" & t & ")"
                        With ExternalTextCollection
                            .Language(c_).Text(t).id = modMain.xLib.XmlGetValue(extTextStr, sPath, "id")
                            .Language(c_).Text(t).value = modMain.xLib.XmlGetValue(extTextStr, sPath, "value")
                        End With
                    Next t
                End If
            Next ee
        End If

        ' ok is reached only when every extra language was new.
        Return clsErr.Code.ok 'ok
    End Function

    ''' <summary>
    ''' Linear search that returns the first variable whose id equals VarId exactly. It returns
    ''' Nothing when nothing matches or when no variables were read, for example if ReadIODDStdDef
    ''' has not run yet.
    ''' </summary>
    Public Function GetStdVariable(ByVal VarId As String) As clsIODD.s_Variable
        If Not IsNothing(VariableCollection.Variable) Then
            For Each Var As clsIODD.s_Variable In VariableCollection.Variable
                If Var.id = VarId Then Return Var
            Next Var
        End If
        Return Nothing
    End Function
End Class
