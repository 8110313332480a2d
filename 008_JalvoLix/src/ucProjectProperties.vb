''' <summary>
''' A user control for editing a project's descriptive fields and browsing its list of change
''' entries. Open copies Project.Info and Project.Changes into the text boxes. The TextChanged
''' handlers write each edit back to the shared Project object and flag it as edited. The change
''' handlers always write into the last entry of Project.Changes, so only the last entry is editable
''' and older entries are shown read-only. DoNothing suppresses those write-backs while the
''' navigation buttons refill the boxes, and ViewChanges holds the index of the entry on screen.
''' </summary>
Public Class ucProjectProperties

    ''' <summary>
    ''' Applies the localized captions, looked up by the control's name, when the control first
    ''' loads.
    ''' </summary>
    Private Sub ucProjectProperties_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Texts.SetLanguage(Me.Name, Me)
    End Sub

    ''' <summary>
    ''' Re-applies the captions so a language switch made after loading also reaches this control.
    ''' </summary>
    Public Sub LanguageChanged()
        Texts.SetLanguage(Me.Name, Me)
    End Sub

    ''' <summary>
    ''' Stays False until the first Open finishes, so text filled in before then does not mark the
    ''' project as edited. Nothing here resets it afterwards.
    ''' </summary>
    Private IsOpen As Boolean = False
    ''' <summary>
    ''' Must run before the navigation buttons are used, because it guarantees that Project.Changes
    ''' holds at least one entry.
    ''' </summary>
    Public Sub Open()

        With Project.Info

            tb_ProjectName.Text = .ProjectName
            tb_Author.Text = .Author
            tb_Company.Text = .Company
            tb_Organization.Text = .Organization
            tb_Version.Text = .Version
            tb_Created.Text = .Created
            tb_Description.Text = .Description

        End With

        ' Keeps the read-only project name in the changes section in step with the main name box.
        tb_c_ProjectName.Text = tb_ProjectName.Text

        ' Turns a missing array into an empty one, so the Length checks below work.
        If IsNothing(Project.Changes) Then
            ReDim Project.Changes(-1)
        End If

        ' By default the last entry is shown as editable. If that last entry is completely blank
        ' and an earlier one exists, the earlier one is shown read-only instead, for example entry
        ' 1 of 3.
        If Project.Changes.Length > 0 Then
            With Project.Changes(Project.Changes.Length - 1)
                tb_c_Author.Text = .Author
                tb_c_Company.Text = .Company
                tb_c_Organization.Text = .Organization
                tb_c_Version.Text = .Version
                tb_c_Changed.Text = .Changed
                tb_c_Description.Text = .Description
                SetChanges(True)
                ' If the blank-entry case below applies, this index is overwritten with Length -
                ' 2.
                ViewChanges = Project.Changes.Length - 1

                'Wenn das letzte Change nicht ausgefüllt ist, dann solls blockieren
                If (.Author & .Changed & .Company & .Description & .Organization & .Version) = "" And Project.Changes.Length > 1 Then
                    With Project.Changes(Project.Changes.Length - 2)
                        ' Suppresses the handlers, which would otherwise copy this older entry's
                        ' text into the blank last entry.
                        DoNothing = True
                        tb_c_Author.Text = .Author
                        tb_c_Company.Text = .Company
                        tb_c_Organization.Text = .Organization
                        tb_c_Version.Text = .Version
                        tb_c_Changed.Text = .Changed
                        tb_c_Description.Text = .Description
                        SetChanges(False)
                        ViewChanges = Project.Changes.Length - 2
                        DoNothing = False
                    End With
                End If

            End With
        Else
            ' Seeds the array with one empty entry, so every later indexing of Changes(Length - 1)
            ' or Changes(0) has something to point at.
            ReDim Project.Changes(0)
            Project.Changes(0) = New clsProject.s_Change

            tb_c_Author.Text = ""
            tb_c_Company.Text = ""
            tb_c_Organization.Text = ""
            tb_c_Version.Text = ""
            tb_c_Changed.Text = ""
            tb_c_Description.Text = ""

            SetChanges(True)

            ViewChanges = 0
        End If


        'Ab jetzt...
        IsOpen = True
    End Sub

    ''' <summary>
    ''' Edit True makes the six change fields writable and enables the button that closes the
    ''' current entry.
    ''' </summary>
    Private Sub SetChanges(ByVal Edit As Boolean)
        tb_c_Author.ReadOnly = Not Edit
        tb_c_Company.ReadOnly = Not Edit
        tb_c_Organization.ReadOnly = Not Edit
        tb_c_Version.ReadOnly = Not Edit
        tb_c_Changed.ReadOnly = Not Edit
        tb_c_Description.ReadOnly = Not Edit

        cmd_c_fix.Enabled = Edit
    End Sub

#Region "TextBoxen prüfen"
    ''' <summary>
    ''' Setting the flag is guarded by IsOpen, so the initial fill during the first Open does not
    ''' count as a user edit.
    ''' </summary>
    Private Sub TBChanged()
        'Sobald irgendwas in einer TextBox reingeschrieben/geändert wird,
        'das Projekt als geändert markieren.
        If IsOpen Then
            Project.FlagEdited = True
        End If
    End Sub

    Private Sub tb_ProjectName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tb_ProjectName.TextChanged
        If DoNothing Then Exit Sub

        ' Mirrors the name into the changes section and stores it in Project.Info.
        tb_c_ProjectName.Text = tb_ProjectName.Text
        Project.Info.ProjectName = tb_ProjectName.Text
        TBChanged()
    End Sub

    Private Sub tb_Author_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tb_Author.TextChanged
        If DoNothing Then Exit Sub

        Project.Info.Author = tb_Author.Text
        TBChanged()
    End Sub

    Private Sub tb_Company_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tb_Company.TextChanged
        If DoNothing Then Exit Sub

        Project.Info.Company = tb_Company.Text
        TBChanged()
    End Sub

    Private Sub tb_Organization_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tb_Organization.TextChanged
        If DoNothing Then Exit Sub

        Project.Info.Organization = tb_Organization.Text
        TBChanged()
    End Sub

    Private Sub tb_Version_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tb_Version.TextChanged
        If DoNothing Then Exit Sub

        Project.Info.Version = tb_Version.Text
        TBChanged()
    End Sub

    Private Sub tb_Created_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tb_Created.TextChanged
        If DoNothing Then Exit Sub

        Project.Info.Created = tb_Created.Text
        TBChanged()
    End Sub

    Private Sub tb_Description_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tb_Description.TextChanged
        If DoNothing Then Exit Sub

        Project.Info.Description = tb_Description.Text
        TBChanged()
    End Sub

    Private Sub tb_c_Author_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tb_c_Author.TextChanged
        If DoNothing Then Exit Sub

        ' This writes to the last entry whatever ViewChanges is. It relies on the text boxes being
        ' read-only whenever an older entry is displayed. The same holds for the other five change
        ' handlers.
        Project.Changes(Project.Changes.Length - 1).Author = tb_c_Author.Text
        TBChanged()
    End Sub

    Private Sub tb_c_Company_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tb_c_Company.TextChanged
        If DoNothing Then Exit Sub

        Project.Changes(Project.Changes.Length - 1).Company = tb_c_Company.Text
        TBChanged()
    End Sub

    Private Sub tb_c_Organization_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tb_c_Organization.TextChanged
        If DoNothing Then Exit Sub

        Project.Changes(Project.Changes.Length - 1).Organization = tb_c_Organization.Text
        TBChanged()
    End Sub

    Private Sub tb_c_Version_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tb_c_Version.TextChanged
        If DoNothing Then Exit Sub

        Project.Changes(Project.Changes.Length - 1).Version = tb_c_Version.Text
        TBChanged()
    End Sub

    Private Sub tb_c_Changed_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tb_c_Changed.TextChanged
        If DoNothing Then Exit Sub

        Project.Changes(Project.Changes.Length - 1).Changed = tb_c_Changed.Text
        TBChanged()
    End Sub

    Private Sub tb_c_Description_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tb_c_Description.TextChanged
        If DoNothing Then Exit Sub

        Project.Changes(Project.Changes.Length - 1).Description = tb_c_Description.Text
        TBChanged()
    End Sub
#End Region


    ''' <summary>
    ''' Set to True around programmatic refills of the text boxes, so that the TextChanged handlers
    ''' return without writing anything.
    ''' </summary>
    Private DoNothing As Boolean = False
    ''' <summary>
    ''' Index into Project.Changes of the entry currently displayed. It stays between 0 and Length -
    ''' 1 through the bounds checks in the navigation handlers.
    ''' </summary>
    Private ViewChanges As Integer

    Private Sub cmd_c_First_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_c_First.Click
        With Project.Changes(0)

            DoNothing = True

            tb_c_Author.Text = .Author
            tb_c_Company.Text = .Company
            tb_c_Organization.Text = .Organization
            tb_c_Version.Text = .Version
            tb_c_Changed.Text = .Changed
            tb_c_Description.Text = .Description
            ' The first entry is editable only when it is also the last one, for example when
            ' there is a single entry.
            If Project.Changes.Length > 1 Then
                SetChanges(False)
            Else
                SetChanges(True)
            End If

            ViewChanges = 0

            DoNothing = False

        End With
    End Sub

    ''' <summary>
    ''' Jumps to the newest entry and always makes it editable, since the handlers write there.
    ''' </summary>
    Private Sub cmd_c_Latest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_c_Latest.Click
        With Project.Changes(Project.Changes.Length - 1)

            DoNothing = True

            tb_c_Author.Text = .Author
            tb_c_Company.Text = .Company
            tb_c_Organization.Text = .Organization
            tb_c_Version.Text = .Version
            tb_c_Changed.Text = .Changed
            tb_c_Description.Text = .Description
            SetChanges(True)
            ViewChanges = Project.Changes.Length - 1

            DoNothing = False

        End With
    End Sub

    ''' <summary>
    ''' Steps one entry back, stopping at 0. Any earlier entry is older than the last, so it is
    ''' always shown read-only.
    ''' </summary>
    Private Sub cmd_c_Last_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_c_Last.Click
        If ViewChanges > 0 Then
            ViewChanges = ViewChanges - 1
            With Project.Changes(ViewChanges)

                DoNothing = True

                tb_c_Author.Text = .Author
                tb_c_Company.Text = .Company
                tb_c_Organization.Text = .Organization
                tb_c_Version.Text = .Version
                tb_c_Changed.Text = .Changed
                tb_c_Description.Text = .Description
                SetChanges(False)

                DoNothing = False

            End With
        End If
    End Sub

    ''' <summary>
    ''' Steps one entry forward, stopping at the last index.
    ''' </summary>
    Private Sub cmd_c_Next_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_c_Next.Click
        If ViewChanges < Project.Changes.Length - 1 Then
            ViewChanges = ViewChanges + 1
            With Project.Changes(ViewChanges)

                DoNothing = True

                tb_c_Author.Text = .Author
                tb_c_Company.Text = .Company
                tb_c_Organization.Text = .Organization
                tb_c_Version.Text = .Version
                tb_c_Changed.Text = .Changed
                tb_c_Description.Text = .Description
                ' Editing is enabled only on arrival at the last entry, for example when moving
                ' from index 1 to 2 in an array of three.
                If ViewChanges = Project.Changes.Length - 1 Then
                    SetChanges(True)
                Else
                    SetChanges(False)
                End If

                DoNothing = False

            End With
        End If
    End Sub

    ''' <summary>
    ''' Works only while the last entry is on screen.
    ''' </summary>
    Private Sub cmd_c_fix_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_c_fix.Click
        If ViewChanges = Project.Changes.Length - 1 Then
            With Project.Changes(Project.Changes.Length - 1)
                ' Refuses to close an entry whose six fields are all empty, so at most one blank
                ' entry sits at the end.
                If (.Author & .Changed & .Company & .Description & .Organization & .Version) = "" Then Exit Sub
            End With
            ' Grows the array by one, for example from indexes 0-1 to 0-2, keeping the existing
            ' entries.
            ReDim Preserve Project.Changes(Project.Changes.Length)

            Project.Changes(Project.Changes.Length - 1) = New clsProject.s_Change
            ' Open sees the new blank last entry and so shows the entry just closed, read-only.
            ' The user reaches the blank one with Next or Latest.
            Open()
        End If
    End Sub
End Class
