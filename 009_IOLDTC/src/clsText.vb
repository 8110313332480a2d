' Loads a per-language caption table from an XML file, serves translated strings by text id, and
' writes the table back to the same file. The constructor reads every Text element into the Texts
' array. Getmsg looks up an id and returns the current language, then English, then the default;
' an id it does not find is appended, so the table grows as the UI asks for captions. SetLanguage
' and SetLanguageCMS walk forms, menus, grids and context menus, build dotted ids from control
' names, and route each caption through Getmsg. A later WriteTexts call saves these additions,
' including ids that were never in the file.
#Region "Imports"
Imports System.Xml
#End Region

Public Class clsText

#Region "Declarations"

    ''' <summary>
    ''' One table row per text id. The text array is indexed by the numeric e_Language value and is
    ''' sized to NbLng slots, so it only covers en through es.
    ''' </summary>
    Private Class clsTextElement
        Public textId As String = ""
        Public defaultText As String = ""
        Public text() As String
        Public isNew As Boolean = False                    'Text wird in XML Datei generiert
        Public excluded As Boolean = False                 'Text wird in XML Datei als Excluded markiert; in der Software wird der erste noch verfügbare Text angezeigt
        Public isDefaultNotEqual As Boolean = False        'Flag wird bei der Übersetzung generiert. Default (Englisch) hat sich geändert
    End Class

    ''' <summary>
    ''' Members take implicit values 0 to 11 and none is 1000. Only values below NbLng have a stored
    ''' text column, so any later language reads English or the default text.
    ''' </summary>
    Public Enum e_Language
        en                      'Englisch
        de                      'Deutsch
        fr                      'Französisch
        it                      'Italienische
        es                      'Spanisch
        pt                      'Portugiesisch
        gr                      'Griechisch
        tr                      'Türkisch
        ja                      'Japanisch
        ko                      'Koreanisch
        ru                      'Russisch
        zh                      'China
        none = 1000
    End Enum

    Public vLanguage As e_Language = e_Language.en
    ''' <summary>
    ''' Language's setter fills this only on its first assignment, while it still holds none. After
    ''' that it keeps the first language ever set.
    ''' </summary>
    Public vLanguageBeforeChange As e_Language = e_Language.none          'Wird in Sub New auf .none und in Property Language auf die aktuelle Sprache gesetzt
    ''' <summary>
    ''' Number of text columns per entry, covering en, de, fr, it and es (0 to 4). Getmsg uses it to
    ''' decide whether the current language has a column at all.
    ''' </summary>
    Private Const NbLng As Integer = 5
    ''' <summary>
    ''' Starts empty so a missing file still gives a usable table. Getmsg grows it one slot at a
    ''' time with ReDim Preserve.
    ''' </summary>
    Private Texts() As clsTextElement = {}
    Private vFileName_Text As String

#End Region

#Region "Properties"

    Public Property Language() As e_Language
        Get
            Return vLanguage
        End Get
        Set(ByVal _Language As e_Language)
            vLanguage = _Language
            If vLanguageBeforeChange = e_Language.none Then vLanguageBeforeChange = _Language
        End Set
    End Property

#End Region

#Region "Members: Application Language"

    ''' <summary>
    ''' Sets only the .NET culture and UI culture, independently of vLanguage. Only en and de have
    ''' their own cultures; every other value falls back to en-US.
    ''' </summary>
    Public Sub SwitchApplicationLanguage(ByVal L As e_Language)
        Select Case L
            Case e_Language.en
                My.Application.ChangeCulture("en-US")
                My.Application.ChangeUICulture("en-US")
            Case e_Language.de
                My.Application.ChangeCulture("de-DE")
                My.Application.ChangeUICulture("de-DE")
            Case Else
                My.Application.ChangeCulture("en-US")
                My.Application.ChangeUICulture("en-US")
        End Select
    End Sub

#End Region

#Region "Members: Handling of text file"

    Public Sub New(ByVal FileName_Text As String)
        Dim _Version As String
        Dim _Copyright As String

        vFileName_Text = FileName_Text

        ' If the file is missing, Texts stays empty. Every lookup then adds an isNew entry, and
        ' WriteTexts later creates the file from them.
        If My.Computer.FileSystem.FileExists(vFileName_Text) Then

            Dim Txt As String = My.Computer.FileSystem.ReadAllText(vFileName_Text)

            Dim Path As String = "IOLINK_Device_Tool_Texts"
            Dim _xmlns As String = xLib.XmlGetValue(Txt, Path, "xmlns:xsi")
            Dim _xsi As String = xLib.XmlGetValue(Txt, Path, "xmlns")
            Dim _xsi_schemaLocation As String = xLib.XmlGetValue(Txt, Path, "xsi:schemaLocation")

            Path = "IOLINK_Device_Tool_Texts\DocumentInfo"
            _Version = xLib.XmlGetValue(Txt, Path, "version")
            _Copyright = xLib.XmlGetValue(Txt, Path, "copyright")

            Path = "IOLINK_Device_Tool_Texts\ProgramInfo"
            Dim _Version_Program As String = xLib.XmlGetValue(Txt, Path, "version")

            Path = "IOLINK_Device_Tool_Texts\Texts\Text"
            Dim NbText As Integer = xLib.XmlGetNumberOfElements(Txt, Path)

            ' ReDim with an upper bound of -1 yields a zero-length array, so a file with no Text
            ' elements also leaves an empty table.
            ReDim Texts(NbText - 1)
            For i = 0 To NbText - 1
                Dim NewPath As String = Path & "(" & i & ")"
                Texts(i) = New clsTextElement
                ' Every entry gets NbLng slots even when attributes are absent, so Getmsg and
                ' WriteTexts can index en through es without a bounds check.
                ReDim Texts(i).text(NbLng - 1)
                Texts(i).textId = xLib.XmlGetValue(Txt, NewPath, "textId")
                ' The flags are true only for the exact string "True", which is what
                ' Boolean.ToString produces in WriteTexts, so a written file reads back the same
                ' way.
                Texts(i).excluded = xLib.XmlGetValue(Txt, NewPath, "excluded") = "True"
                Texts(i).isNew = xLib.XmlGetValue(Txt, NewPath, "isNew") = "True"
                Texts(i).isDefaultNotEqual = xLib.XmlGetValue(Txt, NewPath, "isDefaultNotEqual") = "True"
                Texts(i).defaultText = xLib.XmlGetValue(Txt, NewPath, "default")
                Texts(i).text(e_Language.en) = xLib.XmlGetValue(Txt, NewPath, "en")
                Texts(i).text(e_Language.de) = xLib.XmlGetValue(Txt, NewPath, "de")
                Texts(i).text(e_Language.fr) = xLib.XmlGetValue(Txt, NewPath, "fr")
                Texts(i).text(e_Language.it) = xLib.XmlGetValue(Txt, NewPath, "it")
                Texts(i).text(e_Language.es) = xLib.XmlGetValue(Txt, NewPath, "es")
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rewrites the whole file from the in-memory table, so entries added by Getmsg since loading
    ''' are kept. If the writer cannot be created, it shows a message and returns without writing
    ''' anything.
    ''' </summary>
    Public Sub WriteTexts()
        Dim _UTF8 As New System.Text.UTF8Encoding
        Dim _xtw As XmlTextWriter
        Try
            _xtw = New XmlTextWriter(vFileName_Text, _UTF8)
        Catch ex As Exception
            MsgBox("Error Write Ini: Not enough rights. You have to be Main User or Administrator", MsgBoxStyle.Critical)
            Exit Sub
        End Try
        Dim i As Integer

        With _xtw
            .Formatting = Formatting.Indented
            .Indentation = 4
            .WriteStartDocument()
            .WriteStartElement("IOLINK_Device_Tool_Texts")
            .WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
            .WriteAttributeString("xmlns", "http://www.calvedex.com/IOLDT/2013/09")
            .WriteAttributeString("xsi:schemaLocation", "http://www.calvedex.com/IOLDT/2013/09 ELNERO IO-Link Device Tool - Texts.xsd")
            .WriteStartElement("DocumentInfo")
            .WriteAttributeString("version", "4.0")
            .WriteAttributeString("copyright", "ELNERO TE GmbH")
            .WriteEndElement()
            .WriteStartElement("ProgramInfo")
            ' Records the running program's Major.Minor.Build, e.g. 1.2.3, and not the revision
            ' number.
            .WriteAttributeString("version", My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build)
            .WriteEndElement()
            .WriteStartElement("Texts")
            For i = 0 To Texts.Length - 1
                .WriteStartElement("Text")
                .WriteAttributeString("textId", Texts(i).textId)
                .WriteAttributeString("default", Texts(i).defaultText)
                ' Flags are written only when true, and language attributes only when non-empty,
                ' which keeps the file sparse. The constructor turns an absent flag back into
                ' False.
                If Texts(i).isNew Then .WriteAttributeString("isNew", Texts(i).isNew.ToString)
                If Texts(i).isDefaultNotEqual Then .WriteAttributeString("isDefaultNotEqual", Texts(i).isDefaultNotEqual.ToString)
                If Texts(i).excluded Then .WriteAttributeString("excluded", Texts(i).excluded.ToString)
                If Texts(i).text(e_Language.en) <> "" Then .WriteAttributeString("en", Texts(i).text(e_Language.en))
                If Texts(i).text(e_Language.de) <> "" Then .WriteAttributeString("de", Texts(i).text(e_Language.de))
                If Texts(i).text(e_Language.fr) <> "" Then .WriteAttributeString("fr", Texts(i).text(e_Language.fr))
                If Texts(i).text(e_Language.it) <> "" Then .WriteAttributeString("it", Texts(i).text(e_Language.it))
                If Texts(i).text(e_Language.es) <> "" Then .WriteAttributeString("es", Texts(i).text(e_Language.es))
                .WriteEndElement()
            Next
            ' The first call closes Texts and the second closes the root element. Close then
            ' flushes the indented document to disk.
            .WriteEndElement()
            .WriteEndElement()
            .Close()
        End With
        _xtw = Nothing
        FullControlFile(vFileName_Text)
    End Sub

#End Region

#Region "Members: Get & Set Language"

    ''' <summary>
    ''' A linear scan that uses the first entry with a matching id. Fallback order is: current
    ''' language if it has a column and is non-empty, then English, then the stored default.
    ''' Example: with vLanguage = ja (8), the test 8 &lt; 5 fails, so the English text or the
    ''' default is returned.
    ''' </summary>
    Public Function Getmsg(ByVal TextId As String, ByVal DefaultText As String) As String
        For i As Integer = 0 To Texts.Length - 1
            If Texts(i).textId = TextId Then
                ' Callers only overwrite a caption when the result is non-empty, so an excluded id
                ' leaves the control showing its designer text.
                If Texts(i).excluded Then Return ""
                ' When the code's English default differs from the stored one, and English has
                ' been the only language set so far, a second entry with the same textId is
                ' appended once and flagged isDefaultNotEqual. The lookup returns the first match, so
                ' the appended entry is only carried into the file for translators.
                If Texts(i).defaultText <> DefaultText And Language = e_Language.en And Language = vLanguageBeforeChange And Not Texts(i).excluded And Not HasDefaultEntry(TextId, DefaultText) Then
                    ' The For bound was fixed when the loop started, so this appended row is not
                    ' visited again in this call. The return below still reads entry i.
                    ReDim Preserve Texts(Texts.Length)
                    Texts(Texts.Length - 1) = New clsTextElement
                    Texts(Texts.Length - 1).textId = TextId
                    Texts(Texts.Length - 1).defaultText = DefaultText
                    Texts(Texts.Length - 1).isNew = False
                    Texts(Texts.Length - 1).isDefaultNotEqual = True
                    ReDim Texts(Texts.Length - 1).text(NbLng - 1)
                End If
                If vLanguage < NbLng AndAlso Texts(i).text(vLanguage) <> "" Then
                    Return Texts(i).text(vLanguage)
                ElseIf Texts(i).text(e_Language.en) <> "" Then
                    Return Texts(i).text(e_Language.en)
                Else
                    Return Texts(i).defaultText
                End If
            End If
        Next
        ' An id that was not found is appended with isNew = True and no translations, and its code
        ' default is returned. Later calls find this entry and, with all slots empty, return its
        ' defaultText.
        ReDim Preserve Texts(Texts.Length)
        Texts(Texts.Length - 1) = New clsTextElement
        Texts(Texts.Length - 1).textId = TextId
        Texts(Texts.Length - 1).defaultText = DefaultText
        Texts(Texts.Length - 1).isNew = True
        ReDim Texts(Texts.Length - 1).text(NbLng - 1)
        Return DefaultText
    End Function

    ''' <summary>
    ''' Prevents the isDefaultNotEqual entry from being appended again on every lookup. Both id and
    ''' default text must match.
    ''' </summary>
    Private Function HasDefaultEntry(ByVal TextId As String, ByVal DefaultText As String) As Boolean
        For Each t As clsTextElement In Texts
            If t.textId = TextId And t.defaultText = DefaultText Then Return True
        Next
        Return False
    End Function

    'Rekursive Funktion die bei als Parameter übergebenen Container alle Properties Text von Objekten mit Inhalt überschreibt
    Public Sub SetLanguage(ByRef Container As Control)
        ' The container's own Name is the root of every id. Example: frmMain, then a panel pnl,
        ' then a button btnOk gives "frmMain.pnl.btnOk.text".
        SetLanguage1(Container, Container.Name)
    End Sub

    'Rekursive Funktion die bei als Parameter übergebenen Container alle Properties Text von Objekten mit Inhalt überschreibt
    Private Sub SetLanguage1(ByRef Container As Control, ByVal Prefix As String)
        Dim xTextId As String = ""
        Dim xDefaultText As String = ""
        Dim xText As String = ""

        xTextId = Prefix & ".text"
        xDefaultText = Container.Text
        ' Empty captions are skipped entirely, so no lookup happens and no new table entry is
        ' created for them.
        If xDefaultText <> "" Then
            xText = Getmsg(xTextId, xDefaultText)
            If xText <> "" Then Container.Text = xText
        End If

        ' Menu items and grid columns are not in Controls, so they are handled here before the
        ' child controls are walked.
        If TypeName(Container) = "MenuStrip" Then SetLanguageMenuStrip(CType(Container, MenuStrip), Prefix)

        If TypeName(Container) = "DataGridView" Then SetLanguageDataGridView(CType(Container, DataGridView), Prefix)

        For Each c As Control In Container.Controls
            ' TextBox, ComboBox and ToolStripComboBoxControl are not translated, and neither is
            ' anything inside them.
            If TypeName(c) <> "TextBox" And TypeName(c) <> "ComboBox" And TypeName(c) <> "ToolStripComboBoxControl" Then
                Dim xNewPrefix As String
                ' An unnamed control uses its type name instead, e.g. "frmMain.Label". Two unnamed
                ' siblings of the same type therefore share one id.
                If c.Name <> "" Then xNewPrefix = Prefix & "." & c.Name Else xNewPrefix = Prefix & "." & TypeName(c)
                ' The subtree at frmMain.TC, including TC's own caption, is never visited.
                If xNewPrefix <> "frmMain.TC" Then SetLanguage1(c, xNewPrefix)
            End If
        Next
    End Sub

    Private Sub SetLanguageMenuStrip(ByRef MS As MenuStrip, ByVal Prefix As String)
        Dim xTextId As String = ""
        Dim xDefaultText As String = ""
        Dim xText As String = ""

        ' Only ToolStripMenuItem items are translated. Separators and other item types, along with
        ' anything under them, are skipped.
        For Each objItem In MS.Items
            If TypeName(objItem) = "ToolStripMenuItem" Then
                Dim TSI As ToolStripMenuItem = CType(objItem, ToolStripMenuItem)
                ' A top-level item's id is the menu prefix plus its name, e.g.
                ' "frmMain.MS.mnuFile.text". Its children get the prefix "frmMain.MS.mnuFile".
                xTextId = Prefix & "." & TSI.Name & ".text"
                xDefaultText = TSI.Text
                If xDefaultText <> "" Then
                    xText = Getmsg(xTextId, xDefaultText)
                    If xText <> "" Then TSI.Text = xText
                End If
                For Each objItem1 In TSI.DropDownItems
                    If TypeName(objItem1) = "ToolStripMenuItem" Then
                        SetLanguageToolStripItem(CType(objItem1, ToolStripMenuItem), Prefix & "." & TSI.Name)
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Recurses through drop-down levels and adds each item's name to the prefix. Example: mnuOpen
    ''' under mnuFile gives "frmMain.MS.mnuFile.mnuOpen.text".
    ''' </summary>
    Private Sub SetLanguageToolStripItem(ByRef TSI As ToolStripMenuItem, ByVal Prefix As String)
        Dim xTextId As String = ""
        Dim xDefaultText As String = ""
        Dim xText As String = ""

        xTextId = Prefix & "." & TSI.Name & ".text"
        xDefaultText = TSI.Text
        If xDefaultText <> "" Then
            xText = Getmsg(xTextId, xDefaultText)
            If xText <> "" Then TSI.Text = xText
        End If

        For Each item In TSI.DropDownItems
            If TypeName(item) = "ToolStripMenuItem" Then
                SetLanguageToolStripItem(CType(item, ToolStripMenuItem), Prefix & "." & TSI.Name)
            End If
        Next
    End Sub

    Private Sub SetLanguageDataGridView(ByRef DGV As DataGridView, ByVal Prefix As String)
        Dim xTextId As String = ""
        Dim xDefaultText As String = ""
        Dim xText As String = ""

        For Each Col As DataGridViewColumn In DGV.Columns
            ' Ids use the column's index, not its name, e.g. "frmMain.dgv.ColumnHeaderText2".
            ' Inserting or removing a column therefore shifts the ids of the columns after it.
            xTextId = Prefix & ".ColumnHeaderText" & Col.Index.ToString
            xDefaultText = Col.HeaderText
            If xDefaultText <> "" Then
                xText = Getmsg(xTextId, xDefaultText)
                If xText <> "" Then Col.HeaderText = xText
            End If
        Next

    End Sub

    'Für alle ContextMenuStrip Elemente Text aktualisieren
    Public Sub SetLanguageCMS(ByRef Container As Control, ByRef CMS As ContextMenuStrip)
        ' SetLanguage only walks Container.Controls, so a context menu passed here gets its own
        ' pass. Its ids start with the container name, e.g. "frmMain.cmsGrid.mnuCopy.text".
        SetLanguageContextMenuStrip(CMS, Container.Name & "." & CMS.Name)
    End Sub

    'Für alle uebergebene Menuitems Controls setzen
    Private Sub SetLanguageContextMenuStrip(ByRef MS As ContextMenuStrip, ByVal Prefix As String)
        Dim xTextId As String = ""
        Dim xDefaultText As String = ""
        Dim xText As String = ""

        ' Uses the same item rules as SetLanguageMenuStrip, with nested items handled by
        ' SetLanguageToolStripItem under the context-menu prefix.
        For Each objItem In MS.Items
            If TypeName(objItem) = "ToolStripMenuItem" Then
                Dim TSI As ToolStripMenuItem = CType(objItem, ToolStripMenuItem)
                xTextId = Prefix & "." & TSI.Name & ".text"
                xDefaultText = TSI.Text
                If xDefaultText <> "" Then
                    xText = Getmsg(xTextId, xDefaultText)
                    If xText <> "" Then TSI.Text = xText
                End If
                For Each objItem1 In TSI.DropDownItems
                    If TypeName(objItem1) = "ToolStripMenuItem" Then
                        SetLanguageToolStripItem(CType(objItem1, ToolStripMenuItem), Prefix & "." & TSI.Name)
                    End If
                Next
            End If
        Next
    End Sub

#End Region

End Class
