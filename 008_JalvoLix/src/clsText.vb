' Loads a multilingual text table from an XML file beside the executable and applies it to form
' captions, controls, strip items and message lookups in the language stored in
' modCommon.INI.DTini.Language. The constructor fills Languages with the declared language names
' and ModuleTexts with one entry per module. Each module holds object/property rows whose Text
' array is indexed by a language's position in Languages. SetLanguage walks a form and passes each
' matched row to SetProperty, SetPropertyToolStrip or SetPropertyMenuStrip, while Getmsg and
' GetIntText resolve single strings. Every lookup falls back to index 0 when the selected
' language's text is empty.
Imports System.Xml

Public Class clsText
    ''' <summary>
    ''' The numeric values are used directly as indexes into each Text array, so they select the
    ''' intended text only if the file declares its Language elements in this same order.
    ''' </summary>
    Enum e_Language
        en = 0
        de = 1
        fr = 2
        it = 3
        es = 4
        pt = 5
        gr = 6
        tr = 7
    End Enum

    ''' <summary>
    ''' One entry per Module element; ObjectTexts grows by one per TextItem, and each Text array has
    ''' one slot per name in Languages, filled from attributes named after those languages.
    ''' </summary>
    Private Structure s_ModuleTexts 'text is always the last parameter and will be filled at script start
        Dim ModuleName As String
        Structure s_ObjectTexts
            Dim ObjectName As String
            Dim ObjectProperty As String
            Dim Text() As String
        End Structure
        Dim ObjectTexts() As s_ObjectTexts
    End Structure

    ''' <summary>
    ''' Language names in file order; a name's position is the column it occupies in every Text
    ''' array. Stays Nothing if the file is missing or declares no languages.
    ''' </summary>
    Public Languages() As String
    Private ModuleTexts() As s_ModuleTexts

    ''' <summary>
    ''' Stores the choice for later text lookups and switches both the formatting culture and the UI
    ''' culture. Only en, de and fr are handled; any other value reaches Stop and changes nothing.
    ''' </summary>
    Sub SwitchApplicationLanguage(ByVal L As e_Language)
        Select Case L
            Case e_Language.en
                modCommon.INI.DTini.Language = e_Language.en
                My.Application.ChangeCulture("en-US")
                My.Application.ChangeUICulture("en-US")
            Case e_Language.de
                modCommon.INI.DTini.Language = e_Language.de
                My.Application.ChangeCulture("de-DE")
                My.Application.ChangeUICulture("de-DE")
            Case e_Language.fr
                modCommon.INI.DTini.Language = e_Language.fr
                My.Application.ChangeCulture("fr-FR")
                My.Application.ChangeUICulture("fr-FR")
            Case Else : Stop
        End Select
    End Sub


    ''' <summary>
    ''' Parses the text file once, appending to Languages and ModuleTexts in document order. If the
    ''' file is missing, an error is shown and both arrays stay Nothing, which Getmsg and
    ''' SetLanguage treat as having no texts.
    ''' </summary>
    Sub New()
        Dim s, s0, s1 As String
        Dim c As Integer
        Dim n, k As Integer

        Dim ts As String = My.Application.Info.DirectoryPath
        Dim ts1 As String = "\IO-Link Device Tool Text.xml"
        Dim x As String = ts + ts1
        ' Dir returns an empty string when no file matches the path.
        If Dir(x) = "" Then
            MsgBox("Error : File with multi lingual texts is not existing!", MsgBoxStyle.Critical)
            Exit Sub
        End If

        Dim XMLText As XmlReader = New XmlTextReader(x) 'assign file to xml reader
        ' With no resolver the reader does not fetch DTDs or external entities referenced by the
        ' file.
        DirectCast(XMLText, XmlTextReader).XmlResolver = Nothing 'do not resolve external entities

        Do While XMLText.Read
            Select Case XMLText.NodeType
                Case XmlNodeType.Element
                    s = XMLText.Name ' Get element name
                    Select Case s

                        ' Container elements carry no data; listing them keeps them out of the
                        ' unknown-element branch.
                        Case "Languages"
                        Case "Texts"
                        Case "MultiLingualText"
                        Case "Language"
                            ' Only the first attribute is inspected, so Name must be the first
                            ' attribute of a Language element. Each name extends Languages by one,
                            ' e.g. en, de, fr receive indexes 0, 1 and 2.
                            XMLText.MoveToNextAttribute()  ' Read attributes
                            If XMLText.Name = "Name" Then
                                If Not IsNothing(Languages) Then
                                    ReDim Preserve Languages(Languages.Length)
                                Else
                                    ReDim Languages(0)
                                End If
                                Languages(Languages.Length - 1) = XMLText.Value
                            Else : MsgBox("Error in tool texts (1)", MsgBoxStyle.Critical)
                            End If

                        Case "Module"
                            ' Appends a new module; every TextItem that follows attaches to this
                            ' last entry until the next Module element.
                            XMLText.MoveToNextAttribute()  ' Read attribute
                            If XMLText.Name = "Name" Then
                                If Not IsNothing(ModuleTexts) Then
                                    ReDim Preserve ModuleTexts(ModuleTexts.Length)
                                Else
                                    ReDim ModuleTexts(0)
                                End If
                                ModuleTexts(ModuleTexts.Length - 1).ModuleName = XMLText.Value
                            Else : MsgBox("Error in tool texts (2)", MsgBoxStyle.Critical)
                            End If

                        ' Rows attach to the most recently read module, so at least one Module
                        ' element must come earlier in the file, otherwise ModuleTexts is still
                        ' Nothing here.
                        Case "TextItem"
                            c = ModuleTexts.Length - 1
                            If Not IsNothing(ModuleTexts(c).ObjectTexts) Then
                                ReDim Preserve ModuleTexts(c).ObjectTexts(ModuleTexts(c).ObjectTexts.Length)
                            Else
                                ReDim ModuleTexts(c).ObjectTexts(0)
                            End If
                            n = ModuleTexts(c).ObjectTexts.Length - 1
                            ' Sizes Text to one slot per language known so far, so all Language
                            ' elements must come before any TextItem; a language declared later
                            ' has no slot in earlier rows.
                            ReDim Preserve ModuleTexts(ModuleTexts.Length - 1).ObjectTexts(n).Text(Languages.Length - 1)
                            If XMLText.AttributeCount > 0 Then  ' Read attributes
                                ' Object and Property name the target; every other attribute must
                                ' be a language name, and its value is stored at that language's
                                ' index. With Languages = en, de an attribute de="..." goes into
                                ' Text(1).
                                Do While XMLText.MoveToNextAttribute()
                                    s0 = XMLText.Name
                                    Select Case s0
                                        Case "Object"
                                            ModuleTexts(ModuleTexts.Length - 1).ObjectTexts(n).ObjectName = XMLText.Value
                                        Case "Property"
                                            ModuleTexts(ModuleTexts.Length - 1).ObjectTexts(n).ObjectProperty = XMLText.Value
                                        Case Else
                                            s1 = ""
                                            ' The loop leaves k at the matching index; if no name
                                            ' matches, s1 stays empty, error (3) is shown and
                                            ' nothing is stored.
                                            For k = 0 To Languages.Length - 1
                                                If XMLText.Name = Languages(k) Then
                                                    s1 = XMLText.Name
                                                    Exit For
                                                End If
                                            Next
                                            If s1 <> "" Then
                                                ModuleTexts(ModuleTexts.Length - 1).ObjectTexts(n).Text(k) = XMLText.Value
                                            Else : MsgBox("Error in tool texts (3)", MsgBoxStyle.Critical)
                                            End If
                                    End Select
                                Loop
                            End If

                        ' Any element not listed above is reported by name and otherwise skipped.
                        Case Else
                            MsgBox("Error in tool texts (4) Element: " & XMLText.Name)
                    End Select
                Case XmlNodeType.EndElement
                Case Else
            End Select
        Loop

        ' Closing the reader releases the file handle.
        XMLText.Close()
        XMLText = Nothing

    End Sub

    ''' <summary>
    ''' Returns the text of the first row in any module whose Object is msg and whose Property
    ''' equals Name, in the selected language or else in Text(0). With no texts loaded or no such
    ''' row, the result is Name wrapped in # signs, e.g. #NoDevice#, so a missing key still yields a
    ''' visible string.
    ''' </summary>
    Function Getmsg(ByVal Name As String) As String
        Dim i, k As Integer
        Getmsg = ""
        If IsNothing(ModuleTexts) Then Return "#" & Name & "#"
        For i = 0 To ModuleTexts.Length - 1
            If IsNothing(ModuleTexts(i).ObjectTexts) Then Continue For
            For k = 0 To ModuleTexts(i).ObjectTexts.Length - 1
                If (ModuleTexts(i).ObjectTexts(k).ObjectName = "msg") And (ModuleTexts(i).ObjectTexts(k).ObjectProperty = Name) Then
                    Getmsg = ModuleTexts(i).ObjectTexts(k).Text(modCommon.INI.DTini.Language)
                    If Getmsg = "" Then Getmsg = ModuleTexts(i).ObjectTexts(k).Text(0) 'default English
                    Exit Function
                End If
            Next
        Next
        Getmsg = "#" & Name & "#"
    End Function

    ''' <summary>
    ''' Chooses the selected-language entry from an array supplied by the caller. If the array is
    ''' shorter than the language index or that entry is empty, element 0 is returned; Nothing gives
    ''' an empty string. E.g. a two-element array with Language = fr (2) returns t(0).
    ''' </summary>
    Function GetIntText(ByVal t() As String) As String
        If Not IsNothing(t) Then
            If t.Length > modCommon.INI.DTini.Language Then
                GetIntText = t(modCommon.INI.DTini.Language)
                If GetIntText = "" Then GetIntText = t(0) 'default English
            Else
                GetIntText = t(0) 'default English
            End If
        Else
            GetIntText = ""
        End If
    End Function

    ''' <summary>
    ''' Finds the module named Modul, then applies each of its rows to the container itself, to
    ''' items of ToolStrips and MenuStrips that are direct children, and to controls found by name
    ''' up to five levels deep. Object names are compared after LCase, so case does not matter.
    ''' Container is typed Object and accessed late-bound, so it must expose Text and Controls.
    ''' </summary>
    Sub SetLanguage(ByVal Modul As String, ByRef Container As Object)
        Dim i, k As Integer
        Dim ModulIdx As Integer = -1
        Dim t1, t2 As String
        If IsNothing(ModuleTexts) Then Exit Sub
        For i = 0 To ModuleTexts.Length - 1
            If ModuleTexts(i).ModuleName = Modul Then
                ModulIdx = i
                Exit For
            End If
        Next

        ' An unknown module or a module without rows leaves the form unchanged.
        If ModulIdx > -1 AndAlso Not IsNothing(ModuleTexts(ModulIdx).ObjectTexts) Then
            For k = 0 To ModuleTexts(ModulIdx).ObjectTexts.Length - 1
                t1 = LCase(ModuleTexts(ModulIdx).ObjectTexts(k).ObjectName)
                ' Resolved once per row for the me and context-menu cases; the Set helpers resolve
                ' the text again themselves.
                t2 = ModuleTexts(ModulIdx).ObjectTexts(k).Text(modCommon.INI.DTini.Language)
                If t2 = "" Then t2 = ModuleTexts(ModulIdx).ObjectTexts(k).Text(0) 'default English

                Select Case t1
                    ' msg rows are skipped here and served through Getmsg.
                    Case "msg" 'this are text for messages
                    Case "me" 'for name of dialog box
                        Container.Text = t2
                    Case Else
                        'main loop for looking for every controlname on the form and all grouped objects
                        For Each cntrl As Control In Container.Controls
                            ' The exact runtime type name is compared, so a MenuStrip does not
                            ' match here and is handled only by the next block.
                            If LCase(cntrl.GetType.Name) = "toolstrip" Then
                                Dim tstrip As ToolStrip = CType(cntrl, ToolStrip)
                                For Each ti As ToolStripItem In tstrip.Items
                                    If t1 = LCase(ti.Name) Then
                                        SetPropertyToolStrip(ModulIdx, k, ti)
                                    End If
                                Next
                            End If

                            If LCase(cntrl.GetType.Name) = "menustrip" Then
                                Dim mstrip As MenuStrip = CType(cntrl, MenuStrip)
                                ' Top-level menu items, their drop-down items and the drop-down
                                ' items of these are searched.
                                For Each ti As ToolStripMenuItem In mstrip.Items
                                    If t1 = LCase(ti.Name) Then
                                        SetPropertyMenuStrip(ModulIdx, k, ti)
                                    Else
                                        ' Second menu level is searched only when the top-level
                                        ' item itself did not match; a third level is reached only
                                        ' through ToolStripMenuItem sub-items.
                                        For Each sti As ToolStripItem In ti.DropDownItems
                                            If t1 = LCase(sti.Name) Then
                                                SetPropertyMenuStrip(ModulIdx, k, sti)
                                            ElseIf TypeOf sti Is ToolStripMenuItem Then
                                                For Each ssti As ToolStripItem In CType(sti, ToolStripMenuItem).DropDownItems
                                                    If t1 = LCase(ssti.Name) Then SetPropertyMenuStrip(ModulIdx, k, ssti)
                                                Next
                                            End If
                                        Next
                                    End If
                                Next
                            End If

                            ' The nested loops descend a fixed depth of five levels below
                            ' Container. A match at one level stops the descent into that
                            ' control's children, controls deeper than five levels are never
                            ' reached, and each control whose name matches receives the text.
                            If t1 = LCase(cntrl.Name) Then 'name of form
                                SetProperty(ModulIdx, k, cntrl)
                            Else : If cntrl.Controls.Count > 0 Then '2. group (hier beginnt ein Zweig)
                                    For Each cntrl1 As Control In cntrl.Controls
                                        If t1 = LCase(cntrl1.Name) Then
                                            SetProperty(ModulIdx, k, cntrl1)
                                        Else : If cntrl1.Controls.Count > 0 Then '3- group
                                                For Each cntrl2 As Control In cntrl1.Controls
                                                    If t1 = LCase(cntrl2.Name) Then '4_ group
                                                        SetProperty(ModulIdx, k, cntrl2)
                                                    Else : If cntrl2.Controls.Count > 0 Then
                                                            For Each cntrl3 As Control In cntrl2.Controls
                                                                If t1 = LCase(cntrl3.Name) Then '5_ group
                                                                    SetProperty(ModulIdx, k, cntrl3)
                                                                Else : If cntrl3.Controls.Count > 0 Then
                                                                        For Each cntrl4 As Control In cntrl3.Controls
                                                                            If t1 = LCase(cntrl4.Name) Then
                                                                                SetProperty(ModulIdx, k, cntrl4)
                                                                            End If
                                                                        Next
                                                                    End If
                                                                End If
                                                            Next
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        End If
                                    Next
                                End If
                            End If

                        Next

                        ' The catalog context menu is not reached through the Controls tree, so
                        ' its top-level items are matched separately when the main form is
                        ' localized. Text is set here regardless of the row's Property.
                        If LCase(Modul) = "frmmain" Then
                            For Each ItemX As ToolStripMenuItem In frmMain.ContextMenuStripCatalog.Items
                                If t1 = LCase(ItemX.Name) Then ItemX.Text = t2
                            Next
                        End If

                End Select
            Next
        End If
    End Sub

    ''' <summary>
    ''' A text property sets Control.Text; other properties are interpreted by control type:
    ''' items(n) on ComboBox, tabpages(key) on TabControl, columns(n) on DataGridView. Property is
    ''' lowercased first, so matching is case-insensitive.
    ''' </summary>
    Private Sub SetProperty(ByVal ModuleIndex As Integer, ByVal ObjectIndex As Integer, ByRef Ctrl As Control)
        Dim txt As String = LCase(ModuleTexts(ModuleIndex).ObjectTexts(ObjectIndex).ObjectProperty)
        Dim s As String = ModuleTexts(ModuleIndex).ObjectTexts(ObjectIndex).Text(modCommon.INI.DTini.Language)
        If s = "" Then s = ModuleTexts(ModuleIndex).ObjectTexts(ObjectIndex).Text(0) 'default English
        Select Case txt
            Case "text"
                Ctrl.Text = s
            Case Else
                Select Case Ctrl.GetType.Name
                    Case "ComboBox"
                        Dim Ctrl1 As ComboBox
                        Ctrl1 = Ctrl
                        Dim Idx As Integer
                        If Mid(txt, 1, 6) = "items(" Then
                            ' Reads at most two characters after the parenthesis: items(3) gives
                            ' Val("3)") = 3 and items(12) gives 12, so only indexes 0 to 99 can be
                            ' addressed, and the item must already exist.
                            Idx = Val(Mid(txt, 7, 2))
                            Ctrl1.Items(Idx) = s
                        End If
                    Case "TabControl"
                        Dim Ctrl1 As TabControl
                        Ctrl1 = CType(Ctrl, TabControl)
                        If Mid(txt, 1, 9) = "tabpages(" Then
                            ' Takes the text between the parentheses as a key: tabpages(tabinfo)
                            ' has length 17, so Mid from position 10 for 7 characters yields
                            ' tabinfo, which is looked up by page name.
                            Dim Idx As String = Mid(txt, 10, Len(txt) - 10)
                            If Not IsNothing(Ctrl1.TabPages(Idx)) Then
                                Ctrl1.TabPages(Idx).Text = s
                            End If
                        End If
                    Case "DataGridView"
                        Dim Ctrl1 As DataGridView
                        Ctrl1 = Ctrl
                        Dim Idx As Integer
                        If Mid(txt, 1, 8) = "columns(" Then
                            ' Same two-character index rule as for ComboBox items, applied to
                            ' column header text.
                            Idx = Val(Mid(txt, 9, 2))
                            Ctrl1.Columns(Idx).HeaderText = s
                        End If
                    Case Else
                        ' Any other control type with a non-text property is reported and left
                        ' unchanged.
                        MsgBox("Controltyp " & Ctrl.GetType.Name & " in clstext is missing", MsgBoxStyle.Critical)
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Supports text, tooltiptext and the first three entries of a ToolStripComboBox; items(0) to
    ''' items(2) on any other item type are ignored without a message, and any other property is
    ''' reported.
    ''' </summary>
    Private Sub SetPropertyToolStrip(ByVal ModuleIndex As Integer, ByVal ObjectIndex As Integer, ByRef Item As ToolStripItem)
        Dim s As String = ModuleTexts(ModuleIndex).ObjectTexts(ObjectIndex).Text(modCommon.INI.DTini.Language)
        If s = "" Then s = ModuleTexts(ModuleIndex).ObjectTexts(ObjectIndex).Text(0) 'default English
        Select Case LCase(ModuleTexts(ModuleIndex).ObjectTexts(ObjectIndex).ObjectProperty)
            Case "text"
                Item.Text = s
            Case "tooltiptext"
                Item.ToolTipText = s
            Case "items(0)"
                Select Case Item.GetType.Name
                    Case "ToolStripComboBox"
                        Dim i As ToolStripComboBox = Item
                        i.Items(0) = s
                End Select
            Case "items(1)"
                Select Case Item.GetType.Name
                    Case "ToolStripComboBox"
                        Dim i As ToolStripComboBox = Item
                        i.Items(1) = s
                End Select
            Case "items(2)"
                Select Case Item.GetType.Name
                    Case "ToolStripComboBox"
                        Dim i As ToolStripComboBox = Item
                        i.Items(2) = s
                End Select
            Case Else
                MsgBox("Item Property " & Item.GetType.Name & "in clstext is missing", MsgBoxStyle.Critical)
        End Select
    End Sub

    ''' <summary>
    ''' Menu items support only the text property; anything else is reported and leaves the item
    ''' unchanged.
    ''' </summary>
    Private Sub SetPropertyMenuStrip(ByVal ModuleIndex As Integer, ByVal ObjectIndex As Integer, ByRef Item As ToolStripMenuItem)
        Dim s As String = ModuleTexts(ModuleIndex).ObjectTexts(ObjectIndex).Text(modCommon.INI.DTini.Language)
        If s = "" Then s = ModuleTexts(ModuleIndex).ObjectTexts(ObjectIndex).Text(0) 'default English
        Dim t1 As String = LCase(ModuleTexts(ModuleIndex).ObjectTexts(ObjectIndex).ObjectProperty)
        Select Case t1
            Case "text"
                Item.Text = s
            Case Else
                MsgBox("Item Property " & Item.GetType.Name & "in clstext is missing", MsgBoxStyle.Critical)
        End Select
    End Sub

End Class
