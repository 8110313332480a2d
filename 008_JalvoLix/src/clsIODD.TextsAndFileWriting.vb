' Loads menu references from an IODD document, keeps a list of associated files, looks up and sets
' texts per language, and writes IODD and language XML files. Texts live in an
' s_ExternalTextCollection whose Language(0) entry serves as the fallback for every lookup and as
' the place where new texts are added. WriteIODD and WriteIODDAsElement both delegate the device
' body to WriteIODDAsElement1, while WriteIODDLang writes a single language from
' ExternalTextCollection. The language used for reading and setting texts comes from
' INI.DTini.Language.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports system.string

Partial Public Class clsIODD

    '---------------------------------------------------------------
    '' xmlns specifies the namespace name
    '---------------------------------------------------------------

    ' + Variable Declaration +

#Region "Functions"

    ''' <summary>
    ''' Appends one s_UIRef per MenuRef found under Path, so UIRef must already be an array
    ''' (possibly empty) because its Length is read before each grow; existing entries are kept and
    ''' the function always returns True.
    ''' </summary>
    Private Function ReadIODDMenuRefs1(ByRef sIODD As String, ByVal Path As String, ByRef UIRef() As s_UIRef) As Boolean

        ' Sub to read a menu references into the UIRef structure
        Dim Node As String
        Dim NodeCount, i, iMenuId As Integer
        Dim sTmp As String


        ' UIMenuRef
        Node = Path & "\MenuRef"
        NodeCount = xLib.XmlGetNumberOfElements(sIODD, Node)
        For i = 0 To NodeCount - 1
            ' Grows the array by one element so the With block below fills the new last slot.
            ReDim Preserve UIRef(UIRef.Length)
            Node = Path & "\MenuRef" & "(" & i & ")"
            With UIRef(UIRef.Length - 1)
                .type = e_UIRef.MenuRef
                .menuId = xLib.XmlGetValue(sIODD, Node, "menuId")

                .Condition.variableId = xLib.XmlGetValue(sIODD, Node & "\Condition", "variableId")
                .Condition.subindex = Val(xLib.XmlGetValue(sIODD, Node & "\Condition", "subindex"))
                .Condition.value = xLib.XmlGetValue(sIODD, Node & "\Condition", "value")

                ' The extra condition details are read only when a variableId was found.
                If .Condition.variableId <> "" Then ReadIODDCondition(sIODD, Node, .Condition)

                ' Get the row and column from there menu
                .Zeile = 0 : .Spalte = 0
                ' Takes the number after the first "Menu(" in the node path and adds one, because
                ' the path index is zero-based while XPath positions start at 1; for example a
                ' path containing "Menu(2)" gives Menu[3].
                iMenuId = Val(Mid(Node, InStr(Node, "Menu(") + 5)) + 1

                ' Selects the MenuRef with the same menuId inside that Menu and returns its
                ' position text, which the next two lines parse.
                sTmp = xLib.GLC(sIODD, "/iodd:IODevice/iodd:ProfileBody/iodd:DeviceFunction/iodd:UserInterface/iodd:MenuCollection/iodd:Menu[" & iMenuId & "]/iodd:MenuRef[@menuId=""" & .menuId & """]", "", "", "")


                ' Val reads digits from the sixth character and stops at the first non-numeric
                ' one, which yields the row.
                .Zeile = Val(Mid(sTmp, 6))
                ' The column is read seven characters after the start of the word "column", i.e.
                ' past the word and one separator.
                .Spalte = Val(Mid(sTmp, InStr(sTmp, "column") + 7))
            End With
        Next

        Return True

    End Function

    ''' <summary>
    ''' Appends an entry for a non-empty file name, creating the array when it is Nothing, and
    ''' records either the supplied error code or the result of an existence check.
    ''' </summary>
    Private Sub AddToAssociatedFiles(ByVal file As String, ByRef AssociatedFiles() As s_AssociatedFiles, ByVal errorcode As clsErr.Code)

        ' Add a file name to the AssociatedFiles array
        Dim lCount As Integer


        If file = "" Then Exit Sub

        If IsNothing(AssociatedFiles) Then
            ReDim Preserve AssociatedFiles(0)
        Else
            ReDim Preserve AssociatedFiles(AssociatedFiles.Length)
        End If

        lCount = AssociatedFiles.Length - 1

        AssociatedFiles(lCount).Name = file


        ' Only when the caller reports no error is the file checked on disk; Dir returns an empty
        ' string when it does not exist, which is stored as fileNotFound.
        If errorcode = clsErr.Code.ok Then
            If Dir(file) = "" Or file = "" Then

                AssociatedFiles(lCount).errorcode = clsErr.Code.fileNotFound
            Else
                AssociatedFiles(lCount).errorcode = clsErr.Code.ok
            End If
        Else
            ' A non-ok code from the caller is kept as is, without looking at the disk.
            AssociatedFiles(lCount).errorcode = errorcode
        End If


    End Sub

    ''' <summary>
    ''' Finds language files next to an IODD file, i.e. files in the same folder whose name is the
    ''' IODD name plus a seven-character suffix.
    ''' </summary>
    Public Function GetLanguageFiles(ByVal IODD_File As String) As IO.FileInfo()
        Dim sFile As String
        Dim cntr As Integer
        Dim aFiles() As IO.FileInfo

        sFile = GetFile(IODD_File)
        ' Drops the last four characters (the extension) and adds a wildcard; for example
        ' "Sensor.xml" becomes "Sensor-???????.xml", where each ? matches one character.
        sFile = Left(sFile, sFile.Length - 4) & "-???????.xml"
        With My.Computer.FileSystem.GetFiles(GetPath(IODD_File), FileIO.SearchOption.SearchTopLevelOnly, sFile)
            ' The result has as many slots as search hits; with no hits this creates an empty
            ' array.
            ReDim aFiles(.Count - 1)
            cntr = 0
            For i As Integer = 0 To .Count - 1
                ' Each hit is stored at its own index from the search result, so the slot of a hit
                ' equal to IODD_File stays Nothing.
                If .Item(i) <> IODD_File Then
                    aFiles(i) = My.Computer.FileSystem.GetFileInfo(.Item(i))
                    cntr = cntr + 1
                End If
            Next

        End With
        Return aFiles
    End Function
    ''' <summary>
    ''' Returns a text for the configured language, falling back first to the Language(0) set and
    ''' then to an empty string; ETC.Language must contain at least one entry.
    ''' </summary>
    Public Function GetInternationalText(ByVal TextId As String, ByRef ETC As s_ExternalTextCollection) As String

        ' RETURN THE CORRECT LANGUEGE STENCE


        Dim sCultureINFO As String
        ' Unknown language settings are treated as English.
        Select Case INI.DTini.Language
            Case clsText.e_Language.en : sCultureINFO = "en"
            Case clsText.e_Language.de : sCultureINFO = "de"
            Case clsText.e_Language.fr : sCultureINFO = "fr"
            Case clsText.e_Language.it : sCultureINFO = "it"
            Case clsText.e_Language.es : sCultureINFO = "es"
            Case Else
                sCultureINFO = "en"
        End Select
        Dim language As s_Language = ETC.Language(0)
        Dim text As s_Text
        Dim xtext As s_Text
        If sCultureINFO <> "en" Then
            ' FIND CORRECT LANGUAGE CODING
            For Each language In ETC.Language
                If language.xmllang = sCultureINFO Then Exit For
            Next
            ' When the loop runs to the end without a match, language holds the last entry, so it
            ' is reset to Language(0) here.
            If language.xmllang <> sCultureINFO Then language = ETC.Language(0)
        End If
        '  FIND THE TEXT ID and RETURN VALUE
        For Each text In language.Text
            If text.id = TextId Then Return text.value
        Next
        '  IF NOT FOUND RETURN THE OEM "EN" TEXT
        For Each xtext In ETC.Language(0).Text
            If xtext.id = TextId Then Return xtext.value
        Next
        Return ""

    End Function
    ''' <summary>
    ''' Updates a text in the configured language if it exists there, else in Language(0), else
    ''' appends it to Language(0).
    ''' </summary>
    Public Sub SetInternationalText(ByVal TextId As String, ByVal value As String, ByRef ETC As s_ExternalTextCollection)

        ' SET THE INTERNATIONAL string AS DETERMINED BY CULTURE INFORMATION

        Dim sCultureINFO As String
        Select Case INI.DTini.Language
            Case clsText.e_Language.en : sCultureINFO = "en"
            Case clsText.e_Language.de : sCultureINFO = "de"
            Case clsText.e_Language.fr : sCultureINFO = "fr"
            Case clsText.e_Language.it : sCultureINFO = "it"
            Case clsText.e_Language.es : sCultureINFO = "es"
            Case Else
                sCultureINFO = "en"
        End Select
        ' With no languages yet, an English entry with an empty text list is created so the
        ' lookups below have a Language(0) to use.
        If IsNothing(ETC.Language) Then
            ReDim ETC.Language(0)
            ETC.Language(0) = New s_Language
            ETC.Language(0).xmllang = "en"
            ReDim ETC.Language(0).Text(-1)
        End If

        Dim language As s_Language = ETC.Language(0)
        Dim i, lc As Integer

        If sCultureINFO <> "en" Then
            ' FIND CORRECT LANGUAGE CODING
            For Each language In ETC.Language
                If language.xmllang = sCultureINFO Then Exit For
            Next
            If language.xmllang <> sCultureINFO Then language = ETC.Language(0)
        End If

        ' LOOK FOR VALUES IN CULTURE INFO
        For i = 0 To language.Text.Length - 1
            If language.Text(i).id = TextId Then
                language.Text(i).value = value
                Exit Sub
            End If
        Next


        ' LOOK FOR VALUES IN INVARIANT INFORMATION
        For lc = 0 To (ETC.Language(0).Text.Length - 1)
            If ETC.Language(0).Text(lc).id = TextId Then
                ETC.Language(0).Text(lc).value = value
                Exit Sub
            End If
        Next

        ' ADD IF NOT FOUND
        ReDim Preserve ETC.Language(0).Text(ETC.Language(0).Text.Length)
        ETC.Language(0).Text(ETC.Language(0).Text.Length - 1).id = TextId
        ETC.Language(0).Text(ETC.Language(0).Text.Length - 1).value = value

    End Sub


    ''' <summary>
    ''' Replaces IODD_File with a freshly written, indented UTF-8 IODD document; a failure to delete
    ''' or create the file returns accessDenied, and a run that reaches the end sets no return
    ''' value, so the result is the default value of clsErr.Code.
    ''' </summary>
    Public Function WriteIODD(ByRef IODD_File As String, ByVal Languages() As String) As clsErr.Code

        Dim x As System.Xml.XmlTextWriter
        Dim utf8 As System.Text.UTF8Encoding


        ' Delete the existing file
        Try
            If Dir(IODD_File) <> "" Then
                Kill(IODD_File)
            End If
        Catch
            Return clsErr.Code.accessDenied
        End Try

        ' Create a file
        utf8 = New System.Text.UTF8Encoding()
        Try
            x = New XmlTextWriter(IODD_File, utf8)
        Catch
            Return clsErr.Code.accessDenied
        End Try



        ' Write the IODevice information
        With x
            .Formatting = System.Xml.Formatting.Indented
            .Indentation = 4 ' 4 spaces
            .WriteStartDocument()
            .WriteStartElement("IODevice")
            .WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
            .WriteAttributeString("xmlns", "http://www.io-link.com/IODD/2009/11")
            .WriteAttributeString("xsi:schemaLocation", "http://www.io-link.com/IODD/2009/11 IODD1.0.1.xsd")
            ' The device content between the root attributes and the Stamp comes from
            ' WriteIODDAsElement1, which also gets the list of languages.
            WriteIODDAsElement1(x, Languages)

            With x
                .WriteStartElement("Stamp")
                .WriteAttributeString("crc", "0")
                .WriteStartElement("Checker")
                .WriteAttributeString("name", "")
                .WriteAttributeString("version", "V0.0.0")
                .WriteEndElement()

                ' Close the IODevice and File
                .WriteEndElement()
                .WriteEndElement()
                .Close()
            End With
        End With
        x = Nothing

    End Function

    ''' <summary>
    ''' Writes one language from ExternalTextCollection into its own external text document; if that
    ''' language is not found the file is deleted again and noLanguage is returned.
    ''' </summary>
    Public Function WriteIODDLang(ByRef IODD_LangFile As String, ByVal Language As String) As clsErr.Code

        Dim x As System.Xml.XmlTextWriter
        Dim utf8 As System.Text.UTF8Encoding

        ' Delete the existing file
        Try
            If Dir(IODD_LangFile) <> "" Then
                Kill(IODD_LangFile)
            End If
        Catch
            Return clsErr.Code.accessDenied
        End Try

        ' Create a file
        utf8 = New System.Text.UTF8Encoding()
        Try
            x = New XmlTextWriter(IODD_LangFile, utf8)
        Catch
            Return clsErr.Code.accessDenied
        End Try



        ' Write the IODevice information
        With x
            .Formatting = System.Xml.Formatting.Indented
            .Indentation = 4 ' 4 spaces
            .WriteStartDocument()
            .WriteStartElement("ExternalTextDocument")
            .WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
            .WriteAttributeString("xmlns", "http://www.io-link.com/IODD/2009/11")
            .WriteAttributeString("xsi:schemaLocation", "http://www.io-link.com/IODD/2009/11 IODD1.0.1.xsd")

            .WriteStartElement("DocumentInfo")
            .WriteAttributeString("version", DocumentInfo.version)
            .WriteAttributeString("releaseDate", xLib.DateToXMLDate(DocumentInfo.releaseDate))
            .WriteAttributeString("copyright", DocumentInfo.copyright)
            .WriteEndElement()

            Dim i, j, x1 As Integer

            ' Stays noLanguage unless a matching language is written below.
            WriteIODDLang = clsErr.Code.noLanguage
            ' Search the requested language
            If Not IsNothing(ExternalTextCollection.Language) Then
                ' The search starts at index 1, so the Language(0) entry is never written here and
                ' asking for it gives noLanguage.
                For x1 = 1 To ExternalTextCollection.Language.Length - 1
                    ' Language codes are compared without regard to case, so "DE" matches an entry
                    ' stored as "de"; only the first match is written.
                    If LCase(Language) = LCase(ExternalTextCollection.Language(x1).xmllang) Then
                        .WriteStartElement("Language")
                        i = x1
                        .WriteAttributeString("xml:lang", ExternalTextCollection.Language(i).xmllang)
                        For x2 As Integer = 0 To ExternalTextCollection.Language(x1).Text.Length - 1
                            .WriteStartElement("Text")
                            j = x2
                            .WriteAttributeString("id", ExternalTextCollection.Language(i).Text(j).id)
                            .WriteAttributeString("value", ExternalTextCollection.Language(i).Text(j).value)
                            .WriteEndElement()
                        Next
                        .WriteEndElement()
                        WriteIODDLang = clsErr.Code.ok
                        Exit For
                    End If
                Next
            End If

            .WriteStartElement("Stamp")
            .WriteAttributeString("crc", "0")
            .WriteStartElement("Checker")
            .WriteAttributeString("name", "")
            .WriteAttributeString("version", "V0.0")
            .WriteEndElement()

            ' Close the IODevice and File
            .WriteEndElement()
            .WriteEndElement()
            .Close()
        End With
        x = Nothing

        ' The writer is already closed, so the file can be deleted when no language was written.
        If WriteIODDLang <> clsErr.Code.ok Then Kill(IODD_LangFile)

    End Function
    ''' <summary>
    ''' Writes the IODevice element into a writer supplied by the caller, with no namespace
    ''' attributes, declaration or Stamp and without languages; it returns no explicit value, so the
    ''' result is False.
    ''' </summary>
    Public Function WriteIODDAsElement(ByRef x As System.Xml.XmlWriter) As Boolean

        ' Write the IODevice information
        x.WriteStartElement("IODevice")
        WriteIODDAsElement1(x, Nothing)
        x.WriteEndElement()


    End Function
#End Region

End Class
