' Loads an IO-Link standard unit definition XML file into the public fields of clsIODDUnits, and
' separately writes a fixed TCI program interface description file. ReadIODDUnitDef reads the
' whole file as one string and takes every value through xLib by backslash-separated element
' paths, with zero-based indexes in parentheses. It fills the namespace attributes, DocumentInfo,
' the unit array and the text collection in that order, then appends any language files that
' clsIODD.GetLanguageFiles returns. clsPID.Write_Ini shares no state with it and builds its
' document only from constants and the Custom vendor values.
Imports System.IO
Imports System.Xml
Imports JalvoLix.clsIODD
Imports System.Security.Cryptography
Imports System.Text
Public Class clsIODDUnits
    ''' <summary>
    ''' Used only to locate the extra language files that belong to the definition file.
    ''' </summary>
    Dim IOD As New clsIODD
    Dim Checker As New clsCRC
    ''' <summary>
    ''' Die Namespace Parameter. Kannst sie beim auslesen auch ignorieren.
    ''' </summary>
    ''' <remarks></remarks>
    Public xmlnsxsi As String
    Public xmlns As String
    Public xsischemaLocation As String
    ''' <summary>
    ''' DocumentInfo. Nicht erforderlich auslesen.
    ''' </summary>
    ''' <remarks></remarks>
    Public DocumentInfo As clsIODD.s_DocumentInfo
    ''' <summary>
    ''' Die Übersetzungen. Erforderlich. In Language(0) nur die Default Übersetzungen.
    ''' </summary>
    ''' <remarks></remarks>
    Public ExternalTextCollection As clsIODD.s_ExternalTextCollection
    ''' <summary>
    ''' Die Units von Codes. Erforderlich.
    ''' </summary>
    ''' <remarks></remarks>
    Public UnitCollection() As s_Unit
    ''' <summary>
    ''' Definiertes Struct für eine Unit.
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure s_Unit
        ''' <summary>
        ''' Each field is copied as a raw string from the code, abbr and textId attributes of one
        ''' Unit element, with no conversion or check.
        ''' </summary>
        Dim Code As String
        Dim Abbr As String
        Dim textId As String
    End Structure
    ''' <summary>
    ''' Liest die TCI-Unit-Def aus dem Pfad der Datei IODDUnitDef_File.
    ''' </summary>
    ''' <param name="IODDUnitDef_File">Beliebiger Pfad.</param>
    ''' <returns>Fehlercode.</returns>
    ''' <remarks></remarks>
    Public Function ReadIODDUnitDef(IODDUnitDef_File As String) As clsErr.Code
        ' Or evaluates both tests, so either an empty path or a Dir lookup that finds nothing
        ' returns fileNotFound before any field is changed.
        If Dir(IODDUnitDef_File) = "" Or IODDUnitDef_File = "" Then Return clsErr.Code.fileNotFound
        Dim Files() As IO.FileInfo
        ' xLib parses this string on every call rather than a loaded DOM, so each value lookup
        ' rescans the text.
        Dim Xml As String = My.Computer.FileSystem.ReadAllText(IODDUnitDef_File)
        Dim path As String = "IODDStandardUnitDefinitions"
        Dim NumOfElements As Integer
        xmlnsxsi = xLib.XmlGetValue(Xml, path, "xmlns:xsi")
        xmlns = xLib.XmlGetValue(Xml, path, "xmlns")
        xsischemaLocation = xLib.XmlGetValue(Xml, path, "xsi:schemaLocation")
        'DocumentInfo
        path += "\DocumentInfo"
        DocumentInfo.version = xLib.XmlGetValue(Xml, path, "version")
        Dim ts As String = xLib.XmlGetValue(Xml, path, "releaseDate")
        ' A missing releaseDate attribute is replaced by a fixed fallback date string, so
        ' DocumentInfo.releaseDate is never left empty.
        If ts = "" Then DocumentInfo.releaseDate = "1-1-2000" Else DocumentInfo.releaseDate = ts
        DocumentInfo.copyright = xLib.XmlGetValue(Xml, path, "copyright")
        'UnitCollection
        path = "IODDStandardUnitDefinitions\UnitCollection\Unit"
        ' The array grows by one slot per Unit element, so three units end as UnitCollection(0) to
        ' (2); with zero units the loop does not run and the field keeps whatever value it already
        ' had.
        NumOfElements = xLib.XmlGetNumberOfElements(Xml, path)
        For i = 0 To NumOfElements - 1
            ReDim Preserve UnitCollection(i)
            With UnitCollection(i)
                path = "IODDStandardUnitDefinitions\UnitCollection\Unit(" & i & ")"
                .Code = xLib.XmlGetValue(Xml, path, "code")
                .Abbr = xLib.XmlGetValue(Xml, path, "abbr")
                .textId = xLib.XmlGetValue(Xml, path, "textId")
            End With
        Next i
        'ExternalTextCollection
        path = "IODDStandardUnitDefinitions\ExternalTextCollection\PrimaryLanguage"
        ' Slot 0 is reserved for the primary language, so it is sized before the loop below fills
        ' its texts.
        ReDim Preserve Me.ExternalTextCollection.Language(0)
        Me.ExternalTextCollection.Language(0).xmllang = xLib.XmlGetValue(Xml, path, "xml:lang")
        path = "IODDStandardUnitDefinitions\ExternalTextCollection\PrimaryLanguage\Text"
        NumOfElements = xLib.XmlGetNumberOfElements(Xml, path)
        For j = 0 To NumOfElements - 1
            ReDim Preserve Me.ExternalTextCollection.Language(0).Text(j)
            path = "IODDStandardUnitDefinitions\ExternalTextCollection\PrimaryLanguage\Text(" & j & ")"
            With ExternalTextCollection.Language(0).Text(j)
                .id = xLib.XmlGetValue(Xml, path, "id")
                .value = xLib.XmlGetValue(Xml, path, "value")
            End With
        Next j
        path = "IODDStandardUnitDefinitions\ExternalTextCollection\Language"
        NumOfElements = xLib.XmlGetNumberOfElements(Xml, path)
        ' The loop counter is one ahead of the XML index, so the XML elements Language(0) and
        ' Language(1) land in Language(1) and Language(2) behind the primary language.
        For i = 1 To NumOfElements
            ReDim Preserve Me.ExternalTextCollection.Language(i)
            path = "IODDStandardUnitDefinitions\ExternalTextCollection\Language(" & i - 1 & ")"
            Me.ExternalTextCollection.Language(i).xmllang = xLib.XmlGetValue(Xml, path, "xml:lang")
            path = "IODDStandardUnitDefinitions\ExternalTextCollection\Language(" & i - 1 & ")\Text"
            ' Each language has its own text count, read separately from the counter of the outer
            ' loop.
            Dim NumOfj As Integer = xLib.XmlGetNumberOfElements(Xml, path)
            For j = 0 To NumOfj - 1
                ReDim Preserve Me.ExternalTextCollection.Language(i).Text(j)
                path = "IODDStandardUnitDefinitions\ExternalTextCollection\Language(" & i - 1 & ")\Text(" & j & ")"
                With ExternalTextCollection.Language(i).Text(j)
                    .id = xLib.XmlGetValue(Xml, path, "id")
                    .value = xLib.XmlGetValue(Xml, path, "value")
                End With
            Next j
        Next i
        'Files einlesen
        Files = IOD.GetLanguageFiles(IODDUnitDef_File)
        ' Nothing means no extra language files, and the method then returns ok with only the
        ' languages from the definition file.
        If IsNothing(Files) = False Then
            For i = 0 To Files.Length - 1
                Dim FileXml As String = My.Computer.FileSystem.ReadAllText(Files(i).FullName)
                path = "ExternalTextDocument\Language"
                Dim lang As String = xLib.XmlGetValue(FileXml, path, "xml:lang")
                Dim NewLangFile As Boolean = False
                ' The file's xml:lang is compared with every language loaded so far, including
                ' those appended from earlier files.
                For j = 0 To Me.ExternalTextCollection.Language.Length - 1
                    If Me.ExternalTextCollection.Language(j).xmllang = lang Then
                        ' A duplicate language stops the whole method at once, so the remaining
                        ' files are skipped while languages already appended stay in the
                        ' collection.
                        Return clsErr.Code.langExist
                    End If
                Next j
                If NewLangFile = False Then
                    ' Resizing to the current Length adds one slot, so the new language always
                    ' sits at Length - 1.
                    ReDim Preserve Me.ExternalTextCollection.Language(Me.ExternalTextCollection.Language.Length)
                    Me.ExternalTextCollection.Language(Me.ExternalTextCollection.Language.Length - 1).xmllang = lang
                    ' The path here has no index and serves only for counting; the loop rebuilds
                    ' it with the index for each Text element.
                    path = path & "\Text"
                    NumOfElements = xLib.XmlGetNumberOfElements(FileXml, path)
                    For k = 0 To NumOfElements - 1
                        ReDim Preserve Me.ExternalTextCollection.Language(Me.ExternalTextCollection.Language.Length - 1).Text(k)
                        path = "ExternalTextDocument\Language\Text(" & k & ")"
                        With ExternalTextCollection.Language(Me.ExternalTextCollection.Language.Length - 1).Text(k)
                            .id = xLib.XmlGetValue(FileXml, path, "id")
                            .value = xLib.XmlGetValue(FileXml, path, "value")
                        End With
                    Next k
                End If
            Next i
        End If
        ' Reached only after every language file was appended without a duplicate.
        Return clsErr.Code.ok
    End Function
End Class

''' <summary>
''' Writes a fixed ProgramInterface document into the application directory and overwrites any
''' earlier copy.
''' </summary>
Public Class clsPID

    ''' <summary>
    ''' Writes the TCI ProgramInterface description file of the tool
    ''' </summary>
    Public Sub Write_Ini()
        'Write ini
        Dim Path As String = My.Application.Info.DirectoryPath & "\IO-Link Device Tool PID.xml"
        ' The parameterless UTF8Encoding writes no byte-order mark, and the writer declares UTF-8
        ' in the XML header.
        Dim enc As New System.Text.UTF8Encoding()
        Dim tw As XmlTextWriter
        Try
            ' Any exception while the file is created, not only a lack of rights, shows the rights
            ' message and leaves without writing anything.
            tw = New XmlTextWriter(Path, enc)
        Catch ex As Exception
            MsgBox("Error Write PID: Not enough rights. You have to be Main User or Administrator", MsgBoxStyle.Critical)
            Exit Sub
        End Try
        With tw
            ' Child elements are indented by four spaces per level.
            .Formatting = Formatting.Indented
            .Indentation = 4
            'write xml header
            .WriteStartDocument()

            .WriteStartElement("ProgramInterface")

            .WriteAttributeString("xmlns", "http://www.profibus.com/TCI/2006/03/PID")
            .WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
            .WriteAttributeString("xmlns:prim", "http://www.profibus.com/TCI/2006/03/Primitives")
            .WriteAttributeString("xsi:schemaLocation", "http://www.profibus.com/TCI/2006/03/PID TCI-PID-V1.1.xsd")

            .WriteStartElement("prim:DocumentInfo")
            .WriteAttributeString("Version", "1.1")
            .WriteEndElement() 'end of element DocumentInfo [prim=Primitives]

            ' General holds two ToolDescription entries with the same tool name, English and
            ' German, then InvocationPrefix; every WriteStartElement needs a matching
            ' WriteEndElement in this order.
            .WriteStartElement("General")
            .WriteAttributeString("VendorName", Custom.VendorName)

            .WriteStartElement("ToolDescription")
            .WriteAttributeString("ToolName", Custom.VendorAbbr & " IO-Link Device Tool")
            .WriteAttributeString("ToolDescription", "Configures IO-Link Devices")
            .WriteAttributeString("xml:lang", "en")
            .WriteEndElement() 'end of ToolDescription Element

            .WriteStartElement("ToolDescription")
            .WriteAttributeString("ToolName", Custom.VendorAbbr & " IO-Link Device Tool")
            .WriteAttributeString("ToolDescription", "Konfiguration von IO-Link Devices")
            .WriteAttributeString("xml:lang", "de")
            .WriteEndElement() 'end of ToolDescription Element
            .WriteStartElement("InvocationPrefix")
            .WriteAttributeString("Name", "/")
            .WriteEndElement() 'end of InvocationPrefix Element
            .WriteEndElement() 'end of General Element

            ' The conformance class is written with exactly one optional feature as its child.
            .WriteStartElement("ConformanceClass")
            .WriteAttributeString("Name", "C3")
            .WriteStartElement("OptionalFeature")
            .WriteAttributeString("Name", "UsesMultipleDeviceInformation")
            .WriteEndElement() 'end of OptionalFeature Element
            .WriteEndElement() 'end of ConformanceClass Element


            .WriteEndElement() 'end of ProgramInterface Element

            ' Close flushes the buffered output and releases the file, so without it the document
            ' could stay incomplete or locked.
            .Close()
        End With
        tw = Nothing
    End Sub
End Class
