<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucProjectProperties
    Inherits System.Windows.Forms.UserControl

    'UserControl überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.TP_Project = New System.Windows.Forms.TabPage
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.lbl_Description = New System.Windows.Forms.Label
        Me.tb_Version = New System.Windows.Forms.TextBox
        Me.lbl_Version = New System.Windows.Forms.Label
        Me.tb_ProjectName = New System.Windows.Forms.TextBox
        Me.lbl_ProjectName = New System.Windows.Forms.Label
        Me.tb_Description = New System.Windows.Forms.TextBox
        Me.tb_Created = New System.Windows.Forms.TextBox
        Me.tb_Organization = New System.Windows.Forms.TextBox
        Me.tb_Company = New System.Windows.Forms.TextBox
        Me.tb_Author = New System.Windows.Forms.TextBox
        Me.lbl_Organization = New System.Windows.Forms.Label
        Me.lbl_Company = New System.Windows.Forms.Label
        Me.lbl_Created = New System.Windows.Forms.Label
        Me.lbl_Author = New System.Windows.Forms.Label
        Me.TP_Changes = New System.Windows.Forms.TabPage
        Me.cmd_c_fix = New System.Windows.Forms.Button
        Me.cmd_c_Next = New System.Windows.Forms.Button
        Me.cmd_c_Last = New System.Windows.Forms.Button
        Me.cmd_c_First = New System.Windows.Forms.Button
        Me.cmd_c_Latest = New System.Windows.Forms.Button
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.lbl_c_Description = New System.Windows.Forms.Label
        Me.tb_c_Version = New System.Windows.Forms.TextBox
        Me.lbl_c_Version = New System.Windows.Forms.Label
        Me.tb_c_ProjectName = New System.Windows.Forms.TextBox
        Me.lbl_c_ProjectName = New System.Windows.Forms.Label
        Me.tb_c_Description = New System.Windows.Forms.TextBox
        Me.tb_c_Changed = New System.Windows.Forms.TextBox
        Me.tb_c_Organization = New System.Windows.Forms.TextBox
        Me.tb_c_Company = New System.Windows.Forms.TextBox
        Me.tb_c_Author = New System.Windows.Forms.TextBox
        Me.lbl_c_Organization = New System.Windows.Forms.Label
        Me.lbl_c_Company = New System.Windows.Forms.Label
        Me.lbl_c_Changed = New System.Windows.Forms.Label
        Me.lbl_c_Author = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.TabControl1.SuspendLayout()
        Me.TP_Project.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.TP_Changes.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControl1.Controls.Add(Me.TP_Project)
        Me.TabControl1.Controls.Add(Me.TP_Changes)
        Me.TabControl1.Location = New System.Drawing.Point(4, 4)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(550, 402)
        Me.TabControl1.TabIndex = 1
        Me.TabControl1.TabStop = False
        '
        'TP_Project
        '
        Me.TP_Project.Controls.Add(Me.Panel1)
        Me.TP_Project.Controls.Add(Me.tb_Version)
        Me.TP_Project.Controls.Add(Me.lbl_Version)
        Me.TP_Project.Controls.Add(Me.tb_ProjectName)
        Me.TP_Project.Controls.Add(Me.lbl_ProjectName)
        Me.TP_Project.Controls.Add(Me.tb_Description)
        Me.TP_Project.Controls.Add(Me.tb_Created)
        Me.TP_Project.Controls.Add(Me.tb_Organization)
        Me.TP_Project.Controls.Add(Me.tb_Company)
        Me.TP_Project.Controls.Add(Me.tb_Author)
        Me.TP_Project.Controls.Add(Me.lbl_Organization)
        Me.TP_Project.Controls.Add(Me.lbl_Company)
        Me.TP_Project.Controls.Add(Me.lbl_Created)
        Me.TP_Project.Controls.Add(Me.lbl_Author)
        Me.TP_Project.Location = New System.Drawing.Point(4, 22)
        Me.TP_Project.Name = "TP_Project"
        Me.TP_Project.Padding = New System.Windows.Forms.Padding(3)
        Me.TP_Project.Size = New System.Drawing.Size(542, 376)
        Me.TP_Project.TabIndex = 0
        Me.TP_Project.Text = "Projektbeschreibung"
        Me.TP_Project.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel1.Controls.Add(Me.lbl_Description)
        Me.Panel1.Location = New System.Drawing.Point(359, 92)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(177, 29)
        Me.Panel1.TabIndex = 26
        '
        'lbl_Description
        '
        Me.lbl_Description.AutoSize = True
        Me.lbl_Description.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_Description.Location = New System.Drawing.Point(3, 2)
        Me.lbl_Description.Name = "lbl_Description"
        Me.lbl_Description.Size = New System.Drawing.Size(104, 13)
        Me.lbl_Description.TabIndex = 20
        Me.lbl_Description.Text = "Projektbeschreibung"
        '
        'tb_Version
        '
        Me.tb_Version.Location = New System.Drawing.Point(446, 37)
        Me.tb_Version.Name = "tb_Version"
        Me.tb_Version.Size = New System.Drawing.Size(90, 20)
        Me.tb_Version.TabIndex = 3
        '
        'lbl_Version
        '
        Me.lbl_Version.AutoSize = True
        Me.lbl_Version.Location = New System.Drawing.Point(356, 40)
        Me.lbl_Version.Name = "lbl_Version"
        Me.lbl_Version.Size = New System.Drawing.Size(42, 13)
        Me.lbl_Version.TabIndex = 24
        Me.lbl_Version.Text = "Version"
        '
        'tb_ProjectName
        '
        Me.tb_ProjectName.Location = New System.Drawing.Point(136, 9)
        Me.tb_ProjectName.Name = "tb_ProjectName"
        Me.tb_ProjectName.Size = New System.Drawing.Size(400, 20)
        Me.tb_ProjectName.TabIndex = 1
        '
        'lbl_ProjectName
        '
        Me.lbl_ProjectName.AutoSize = True
        Me.lbl_ProjectName.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_ProjectName.Location = New System.Drawing.Point(-3, 12)
        Me.lbl_ProjectName.Name = "lbl_ProjectName"
        Me.lbl_ProjectName.Size = New System.Drawing.Size(101, 13)
        Me.lbl_ProjectName.TabIndex = 22
        Me.lbl_ProjectName.Text = "Projektbezeichnung"
        '
        'tb_Description
        '
        Me.tb_Description.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.tb_Description.Location = New System.Drawing.Point(0, 121)
        Me.tb_Description.Multiline = True
        Me.tb_Description.Name = "tb_Description"
        Me.tb_Description.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tb_Description.Size = New System.Drawing.Size(537, 249)
        Me.tb_Description.TabIndex = 7
        '
        'tb_Created
        '
        Me.tb_Created.Location = New System.Drawing.Point(446, 65)
        Me.tb_Created.Name = "tb_Created"
        Me.tb_Created.Size = New System.Drawing.Size(90, 20)
        Me.tb_Created.TabIndex = 5
        '
        'tb_Organization
        '
        Me.tb_Organization.Location = New System.Drawing.Point(136, 93)
        Me.tb_Organization.Name = "tb_Organization"
        Me.tb_Organization.Size = New System.Drawing.Size(214, 20)
        Me.tb_Organization.TabIndex = 6
        '
        'tb_Company
        '
        Me.tb_Company.Location = New System.Drawing.Point(136, 63)
        Me.tb_Company.Name = "tb_Company"
        Me.tb_Company.Size = New System.Drawing.Size(214, 20)
        Me.tb_Company.TabIndex = 4
        '
        'tb_Author
        '
        Me.tb_Author.Location = New System.Drawing.Point(136, 37)
        Me.tb_Author.Name = "tb_Author"
        Me.tb_Author.Size = New System.Drawing.Size(214, 20)
        Me.tb_Author.TabIndex = 2
        '
        'lbl_Organization
        '
        Me.lbl_Organization.AutoSize = True
        Me.lbl_Organization.Location = New System.Drawing.Point(0, 96)
        Me.lbl_Organization.Name = "lbl_Organization"
        Me.lbl_Organization.Size = New System.Drawing.Size(66, 13)
        Me.lbl_Organization.TabIndex = 3
        Me.lbl_Organization.Text = "Organisation"
        '
        'lbl_Company
        '
        Me.lbl_Company.AutoSize = True
        Me.lbl_Company.Location = New System.Drawing.Point(0, 68)
        Me.lbl_Company.Name = "lbl_Company"
        Me.lbl_Company.Size = New System.Drawing.Size(32, 13)
        Me.lbl_Company.TabIndex = 2
        Me.lbl_Company.Text = "Firma"
        '
        'lbl_Created
        '
        Me.lbl_Created.AutoSize = True
        Me.lbl_Created.Location = New System.Drawing.Point(356, 68)
        Me.lbl_Created.Name = "lbl_Created"
        Me.lbl_Created.Size = New System.Drawing.Size(37, 13)
        Me.lbl_Created.TabIndex = 1
        Me.lbl_Created.Text = "erstellt"
        '
        'lbl_Author
        '
        Me.lbl_Author.AutoSize = True
        Me.lbl_Author.Location = New System.Drawing.Point(0, 40)
        Me.lbl_Author.Name = "lbl_Author"
        Me.lbl_Author.Size = New System.Drawing.Size(44, 13)
        Me.lbl_Author.TabIndex = 0
        Me.lbl_Author.Text = "Ersteller"
        '
        'TP_Changes
        '
        Me.TP_Changes.Controls.Add(Me.cmd_c_fix)
        Me.TP_Changes.Controls.Add(Me.cmd_c_Next)
        Me.TP_Changes.Controls.Add(Me.cmd_c_Last)
        Me.TP_Changes.Controls.Add(Me.cmd_c_First)
        Me.TP_Changes.Controls.Add(Me.cmd_c_Latest)
        Me.TP_Changes.Controls.Add(Me.Panel2)
        Me.TP_Changes.Controls.Add(Me.tb_c_Version)
        Me.TP_Changes.Controls.Add(Me.lbl_c_Version)
        Me.TP_Changes.Controls.Add(Me.tb_c_ProjectName)
        Me.TP_Changes.Controls.Add(Me.lbl_c_ProjectName)
        Me.TP_Changes.Controls.Add(Me.tb_c_Description)
        Me.TP_Changes.Controls.Add(Me.tb_c_Changed)
        Me.TP_Changes.Controls.Add(Me.tb_c_Organization)
        Me.TP_Changes.Controls.Add(Me.tb_c_Company)
        Me.TP_Changes.Controls.Add(Me.tb_c_Author)
        Me.TP_Changes.Controls.Add(Me.lbl_c_Organization)
        Me.TP_Changes.Controls.Add(Me.lbl_c_Company)
        Me.TP_Changes.Controls.Add(Me.lbl_c_Changed)
        Me.TP_Changes.Controls.Add(Me.lbl_c_Author)
        Me.TP_Changes.Location = New System.Drawing.Point(4, 22)
        Me.TP_Changes.Name = "TP_Changes"
        Me.TP_Changes.Size = New System.Drawing.Size(542, 376)
        Me.TP_Changes.TabIndex = 2
        Me.TP_Changes.Text = "Änderungen"
        Me.TP_Changes.UseVisualStyleBackColor = True
        '
        'cmd_c_fix
        '
        Me.cmd_c_fix.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmd_c_fix.Location = New System.Drawing.Point(393, 341)
        Me.cmd_c_fix.Name = "cmd_c_fix"
        Me.cmd_c_fix.Size = New System.Drawing.Size(142, 31)
        Me.cmd_c_fix.TabIndex = 45
        Me.cmd_c_fix.Text = "festschreiben"
        Me.cmd_c_fix.UseVisualStyleBackColor = True
        '
        'cmd_c_Next
        '
        Me.cmd_c_Next.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmd_c_Next.Location = New System.Drawing.Point(197, 341)
        Me.cmd_c_Next.Name = "cmd_c_Next"
        Me.cmd_c_Next.Size = New System.Drawing.Size(54, 31)
        Me.cmd_c_Next.TabIndex = 44
        Me.cmd_c_Next.TabStop = False
        Me.cmd_c_Next.Text = ">>>"
        Me.cmd_c_Next.UseVisualStyleBackColor = True
        '
        'cmd_c_Last
        '
        Me.cmd_c_Last.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmd_c_Last.Location = New System.Drawing.Point(137, 341)
        Me.cmd_c_Last.Name = "cmd_c_Last"
        Me.cmd_c_Last.Size = New System.Drawing.Size(54, 31)
        Me.cmd_c_Last.TabIndex = 43
        Me.cmd_c_Last.TabStop = False
        Me.cmd_c_Last.Text = "<<<"
        Me.cmd_c_Last.UseVisualStyleBackColor = True
        '
        'cmd_c_First
        '
        Me.cmd_c_First.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmd_c_First.Location = New System.Drawing.Point(0, 341)
        Me.cmd_c_First.Name = "cmd_c_First"
        Me.cmd_c_First.Size = New System.Drawing.Size(129, 31)
        Me.cmd_c_First.TabIndex = 42
        Me.cmd_c_First.TabStop = False
        Me.cmd_c_First.Text = "erste Änderung"
        Me.cmd_c_First.UseVisualStyleBackColor = True
        '
        'cmd_c_Latest
        '
        Me.cmd_c_Latest.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmd_c_Latest.Location = New System.Drawing.Point(257, 340)
        Me.cmd_c_Latest.Name = "cmd_c_Latest"
        Me.cmd_c_Latest.Size = New System.Drawing.Size(130, 32)
        Me.cmd_c_Latest.TabIndex = 7
        Me.cmd_c_Latest.TabStop = False
        Me.cmd_c_Latest.Text = "letzte Änderung"
        Me.cmd_c_Latest.UseVisualStyleBackColor = True
        '
        'Panel2
        '
        Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel2.Controls.Add(Me.lbl_c_Description)
        Me.Panel2.Location = New System.Drawing.Point(359, 90)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(177, 29)
        Me.Panel2.TabIndex = 40
        '
        'lbl_c_Description
        '
        Me.lbl_c_Description.AutoSize = True
        Me.lbl_c_Description.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_c_Description.Location = New System.Drawing.Point(3, 2)
        Me.lbl_c_Description.Name = "lbl_c_Description"
        Me.lbl_c_Description.Size = New System.Drawing.Size(85, 13)
        Me.lbl_c_Description.TabIndex = 20
        Me.lbl_c_Description.Text = "Änderungsgrund"
        '
        'tb_c_Version
        '
        Me.tb_c_Version.Location = New System.Drawing.Point(446, 35)
        Me.tb_c_Version.Name = "tb_c_Version"
        Me.tb_c_Version.Size = New System.Drawing.Size(90, 20)
        Me.tb_c_Version.TabIndex = 2
        '
        'lbl_c_Version
        '
        Me.lbl_c_Version.AutoSize = True
        Me.lbl_c_Version.Location = New System.Drawing.Point(356, 38)
        Me.lbl_c_Version.Name = "lbl_c_Version"
        Me.lbl_c_Version.Size = New System.Drawing.Size(42, 13)
        Me.lbl_c_Version.TabIndex = 38
        Me.lbl_c_Version.Text = "Version"
        '
        'tb_c_ProjectName
        '
        Me.tb_c_ProjectName.Location = New System.Drawing.Point(136, 7)
        Me.tb_c_ProjectName.Name = "tb_c_ProjectName"
        Me.tb_c_ProjectName.ReadOnly = True
        Me.tb_c_ProjectName.Size = New System.Drawing.Size(400, 20)
        Me.tb_c_ProjectName.TabIndex = 37
        Me.tb_c_ProjectName.TabStop = False
        '
        'lbl_c_ProjectName
        '
        Me.lbl_c_ProjectName.AutoSize = True
        Me.lbl_c_ProjectName.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_c_ProjectName.Location = New System.Drawing.Point(-3, 10)
        Me.lbl_c_ProjectName.Name = "lbl_c_ProjectName"
        Me.lbl_c_ProjectName.Size = New System.Drawing.Size(101, 13)
        Me.lbl_c_ProjectName.TabIndex = 36
        Me.lbl_c_ProjectName.Text = "Projektbezeichnung"
        '
        'tb_c_Description
        '
        Me.tb_c_Description.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.tb_c_Description.Location = New System.Drawing.Point(0, 119)
        Me.tb_c_Description.Multiline = True
        Me.tb_c_Description.Name = "tb_c_Description"
        Me.tb_c_Description.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tb_c_Description.Size = New System.Drawing.Size(537, 217)
        Me.tb_c_Description.TabIndex = 6
        '
        'tb_c_Changed
        '
        Me.tb_c_Changed.Location = New System.Drawing.Point(446, 63)
        Me.tb_c_Changed.Name = "tb_c_Changed"
        Me.tb_c_Changed.Size = New System.Drawing.Size(90, 20)
        Me.tb_c_Changed.TabIndex = 4
        '
        'tb_c_Organization
        '
        Me.tb_c_Organization.Location = New System.Drawing.Point(136, 91)
        Me.tb_c_Organization.Name = "tb_c_Organization"
        Me.tb_c_Organization.Size = New System.Drawing.Size(214, 20)
        Me.tb_c_Organization.TabIndex = 5
        '
        'tb_c_Company
        '
        Me.tb_c_Company.Location = New System.Drawing.Point(136, 61)
        Me.tb_c_Company.Name = "tb_c_Company"
        Me.tb_c_Company.Size = New System.Drawing.Size(214, 20)
        Me.tb_c_Company.TabIndex = 3
        '
        'tb_c_Author
        '
        Me.tb_c_Author.Location = New System.Drawing.Point(136, 35)
        Me.tb_c_Author.Name = "tb_c_Author"
        Me.tb_c_Author.Size = New System.Drawing.Size(214, 20)
        Me.tb_c_Author.TabIndex = 1
        '
        'lbl_c_Organization
        '
        Me.lbl_c_Organization.AutoSize = True
        Me.lbl_c_Organization.Location = New System.Drawing.Point(0, 94)
        Me.lbl_c_Organization.Name = "lbl_c_Organization"
        Me.lbl_c_Organization.Size = New System.Drawing.Size(66, 13)
        Me.lbl_c_Organization.TabIndex = 30
        Me.lbl_c_Organization.Text = "Organisation"
        '
        'lbl_c_Company
        '
        Me.lbl_c_Company.AutoSize = True
        Me.lbl_c_Company.Location = New System.Drawing.Point(0, 66)
        Me.lbl_c_Company.Name = "lbl_c_Company"
        Me.lbl_c_Company.Size = New System.Drawing.Size(32, 13)
        Me.lbl_c_Company.TabIndex = 29
        Me.lbl_c_Company.Text = "Firma"
        '
        'lbl_c_Changed
        '
        Me.lbl_c_Changed.AutoSize = True
        Me.lbl_c_Changed.Location = New System.Drawing.Point(356, 66)
        Me.lbl_c_Changed.Name = "lbl_c_Changed"
        Me.lbl_c_Changed.Size = New System.Drawing.Size(37, 13)
        Me.lbl_c_Changed.TabIndex = 28
        Me.lbl_c_Changed.Text = "erstellt"
        '
        'lbl_c_Author
        '
        Me.lbl_c_Author.AutoSize = True
        Me.lbl_c_Author.Location = New System.Drawing.Point(0, 38)
        Me.lbl_c_Author.Name = "lbl_c_Author"
        Me.lbl_c_Author.Size = New System.Drawing.Size(44, 13)
        Me.lbl_c_Author.TabIndex = 27
        Me.lbl_c_Author.Text = "Ersteller"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(3, 2)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(138, 17)
        Me.Label7.TabIndex = 20
        Me.Label7.Text = "Projektbeschreibung"
        '
        'ucProjectProperties
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.TabControl1)
        Me.Name = "ucProjectProperties"
        Me.Size = New System.Drawing.Size(557, 406)
        Me.TabControl1.ResumeLayout(False)
        Me.TP_Project.ResumeLayout(False)
        Me.TP_Project.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.TP_Changes.ResumeLayout(False)
        Me.TP_Changes.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TP_Project As System.Windows.Forms.TabPage
    Friend WithEvents tb_Description As System.Windows.Forms.TextBox
    Friend WithEvents tb_Created As System.Windows.Forms.TextBox
    Friend WithEvents tb_Organization As System.Windows.Forms.TextBox
    Friend WithEvents tb_Company As System.Windows.Forms.TextBox
    Friend WithEvents tb_Author As System.Windows.Forms.TextBox
    Friend WithEvents lbl_Organization As System.Windows.Forms.Label
    Friend WithEvents lbl_Company As System.Windows.Forms.Label
    Friend WithEvents lbl_Created As System.Windows.Forms.Label
    Friend WithEvents lbl_Author As System.Windows.Forms.Label
    Friend WithEvents TP_Changes As System.Windows.Forms.TabPage
    Friend WithEvents tb_ProjectName As System.Windows.Forms.TextBox
    Friend WithEvents lbl_ProjectName As System.Windows.Forms.Label
    Friend WithEvents tb_Version As System.Windows.Forms.TextBox
    Friend WithEvents lbl_Version As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents lbl_Description As System.Windows.Forms.Label
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents lbl_c_Description As System.Windows.Forms.Label
    Friend WithEvents tb_c_Version As System.Windows.Forms.TextBox
    Friend WithEvents lbl_c_Version As System.Windows.Forms.Label
    Friend WithEvents tb_c_ProjectName As System.Windows.Forms.TextBox
    Friend WithEvents lbl_c_ProjectName As System.Windows.Forms.Label
    Friend WithEvents tb_c_Description As System.Windows.Forms.TextBox
    Friend WithEvents tb_c_Changed As System.Windows.Forms.TextBox
    Friend WithEvents tb_c_Organization As System.Windows.Forms.TextBox
    Friend WithEvents tb_c_Company As System.Windows.Forms.TextBox
    Friend WithEvents tb_c_Author As System.Windows.Forms.TextBox
    Friend WithEvents lbl_c_Organization As System.Windows.Forms.Label
    Friend WithEvents lbl_c_Company As System.Windows.Forms.Label
    Friend WithEvents lbl_c_Changed As System.Windows.Forms.Label
    Friend WithEvents lbl_c_Author As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents cmd_c_First As System.Windows.Forms.Button
    Friend WithEvents cmd_c_Latest As System.Windows.Forms.Button
    Friend WithEvents cmd_c_Next As System.Windows.Forms.Button
    Friend WithEvents cmd_c_Last As System.Windows.Forms.Button
    Friend WithEvents cmd_c_fix As System.Windows.Forms.Button

End Class
