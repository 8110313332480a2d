' Loads the standard unit definitions XML from element 0 of the passed array into namespace
' attributes, document info, a unit table and per-language texts. Each further array element is
' read as an external text document and appends one language. GetUnitDef then looks units up by
' their code string, so ReadIODDUnitDef must run first; before that, UnitCollection is Nothing and
' every lookup returns an empty s_Unit.
Imports System.IO
Imports IOLDT_IODI
Imports IOLDT_C
Imports IOLDT_C.modCommon
Imports IOLDT_C.modErr
Public Class clsIODDStdUnitDefinitions
    Friend xmlnsxsi As String
    Friend xmlns As String
    Friend xsischemaLocation As String
    Friend DocumentInfo As clsIODD.s_DocumentInfo
    Friend ExternalTextCollection As clsXML.s_ExternalTextCollection
    ''' <summary>
    ''' Grows by one slot per Unit element; it stays Nothing when the file has none, which
    ''' GetUnitDef checks before searching.
    ''' </summary>
    Friend UnitCollection() As s_Unit
    Private IOD As New clsIODD
    ''' <summary>
    ''' sStdUDef(0) is the unit definition XML, and elements 1 onward are external text documents.
    ''' </summary>
    Friend Sub ReadIODDUnitDef(ByRef sStdUDef As String())
        Dim i As Integer
        Dim xml As String
        Dim Path As String
        xml = sStdUDef(0)
        Path = "IODDStandardUnitDefinitions"
        xmlnsxsi = xLib.XmlGetValue(xml, Path, "xmlns:xsi")
        xmlns = xLib.XmlGetValue(xml, Path, "xmlns")
        xsischemaLocation = xLib.XmlGetValue(xml, Path, "xsi:schemaLocation")

        Path = "IODDStandardUnitDefinitions\DocumentInfo"
        DocumentInfo.version = xLib.XmlGetValue(xml, Path, "version")
        DocumentInfo.releaseDate = xLib.XmlGetValue(xml, Path, "releaseDate")
        DocumentInfo.copyright = xLib.XmlGetValue(xml, Path, "copyright")

        Path = "IODDStandardUnitDefinitions\UnitCollection\Unit"
        Dim n As Integer = xLib.XmlGetNumberOfElements(xml, Path)
        For i = 0 To n - 1
            ReDim Preserve UnitCollection(i)
            With UnitCollection(i)
                Path = "IODDStandardUnitDefinitions\UnitCollection\Unit(" & CStr(i) & ")"
                ' Code is kept as text, so lookups compare strings; "1001" and "01001" are
                ' different units.
                .Code = xLib.XmlGetValue(xml, Path, "code")
                .Abbr = xLib.XmlGetValue(xml, Path, "abbr")
                .textId = xLib.XmlGetValue(xml, Path, "textId")
            End With

        Next

        Dim j, k, m As Integer
        Path = "IODDStandardUnitDefinitions\ExternalTextCollection\PrimaryLanguage"

        ' Slot 0 holds the primary language, and the embedded Language elements start at index 1.
        ReDim Preserve ExternalTextCollection.Language(0)
        ' Enum.Parse throws if xml:lang is not a name of e_Language, which ends the read here.
        ExternalTextCollection.Language(0).xmllang = System.Enum.Parse(GetType(clsText.e_Language), xLib.XmlGetValue(xml, Path, "xml:lang"))

        Path = "IODDStandardUnitDefinitions\ExternalTextCollection\PrimaryLanguage\Text"
        n = xLib.XmlGetNumberOfElements(xml, Path)
        For j = 0 To n - 1
            ReDim Preserve ExternalTextCollection.Language(0).Text(j)
            Path = "IODDStandardUnitDefinitions\ExternalTextCollection\PrimaryLanguage\Text(" & CStr(j) & ")"
            With ExternalTextCollection.Language(0).Text(j)
                .id = xLib.XmlGetValue(xml, Path, "id")
                .value = xLib.XmlGetValue(xml, Path, "value")
            End With
        Next

        Path = "IODDStandardUnitDefinitions\ExternalTextCollection\Language"
        n = xLib.XmlGetNumberOfElements(xml, Path)
        ' Array slot j maps to XML element j - 1, keeping slot 0 for the primary language.
        For j = 1 To n
            ReDim Preserve ExternalTextCollection.Language(j)
            Path = "IODDStandardUnitDefinitions\ExternalTextCollection\Language(" & CStr(j - 1) & ")"
            ExternalTextCollection.Language(j).xmllang = System.Enum.Parse(GetType(clsText.e_Language), xLib.XmlGetValue(xml, Path, "xml:lang"))

            Path = "IODDStandardUnitDefinitions\ExternalTextCollection\Language(" & CStr(j - 1) & ")\Text"
            m = xLib.XmlGetNumberOfElements(xml, Path)
            For k = 0 To m - 1
                ReDim Preserve ExternalTextCollection.Language(j).Text(k)
                Path = "IODDStandardUnitDefinitions\ExternalTextCollection\Language(" & CStr(j - 1) & ")\Text(" & CStr(k) & ")"
                With ExternalTextCollection.Language(j).Text(k)
                    .id = xLib.XmlGetValue(xml, Path, "id")
                    .value = xLib.XmlGetValue(xml, Path, "value")
                End With
            Next

        Next

        Dim xt As String
        Dim lx As clsText.e_Language
        Dim bl As Boolean

        For j = 1 To sStdUDef.Length - 1
            xt = sStdUDef(j)
            Path = "ExternalTextDocument\Language"
            lx = System.Enum.Parse(GetType(clsText.e_Language), xLib.XmlGetValue(xt, Path, "xml:lang"))
            bl = False
            ' A language already loaded shows the error message and causes this document to be
            ' skipped instead of overwriting the existing texts.
            For k = 0 To ExternalTextCollection.Language.Length - 1
                If ExternalTextCollection.Language(k).xmllang = lx Then
                    MsgBox("system error 1001: ReadIODDUnitDef", vbCritical, cTitel)
                    bl = True
                End If
            Next
            If bl = False Then
                ' The new language goes into a slot appended after all existing ones, and k then
                ' indexes it.
                ReDim Preserve ExternalTextCollection.Language(ExternalTextCollection.Language.Length)
                k = ExternalTextCollection.Language.Length - 1
                ExternalTextCollection.Language(k).xmllang = lx

                ' Path is still ExternalTextDocument\Language here, so this counts the document's
                ' Text elements.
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
    ''' Returns the first unit whose Code equals the argument; a Nothing code, an unloaded table or
    ''' no match returns a default s_Unit with all fields Nothing.
    ''' </summary>
    Friend Function GetUnitDef(ByVal Code As String) As clsIODDStdUnitDefinitions.s_Unit
        Dim i As Integer
        If Not IsNothing(Code) Then
            If Not IsNothing(UnitCollection) Then
                For i = 0 To UnitCollection.Length - 1
                    If UnitCollection(i).Code = Code Then
                        Return UnitCollection(i)
                    End If
                Next
            End If
        End If

    End Function
    ''' <summary>
    ''' One unit row, filled from the code, abbr and textId attributes of a Unit element.
    ''' </summary>
    Friend Structure s_Unit
        Dim Code As String
        Dim Abbr As String
        Dim textId As String
    End Structure
End Class
