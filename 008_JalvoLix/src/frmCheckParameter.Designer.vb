<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCheckParameter
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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
        Me.DGV_Parameter = New System.Windows.Forms.DataGridView
        Me.C_Parameter = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Access = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.C_Default = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.C_ParValue = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.C_ParDevValue = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.C_Unit = New System.Windows.Forms.DataGridViewTextBoxColumn
        CType(Me.DGV_Parameter, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'DGV_Parameter
        '
        Me.DGV_Parameter.AllowUserToAddRows = False
        Me.DGV_Parameter.AllowUserToDeleteRows = False
        Me.DGV_Parameter.AllowUserToResizeRows = False
        Me.DGV_Parameter.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DGV_Parameter.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGV_Parameter.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.C_Parameter, Me.Access, Me.C_Default, Me.C_ParValue, Me.C_ParDevValue, Me.C_Unit})
        Me.DGV_Parameter.Location = New System.Drawing.Point(1, 1)
        Me.DGV_Parameter.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.DGV_Parameter.MultiSelect = False
        Me.DGV_Parameter.Name = "DGV_Parameter"
        Me.DGV_Parameter.RowHeadersVisible = False
        Me.DGV_Parameter.RowTemplate.Height = 24
        Me.DGV_Parameter.Size = New System.Drawing.Size(657, 381)
        Me.DGV_Parameter.TabIndex = 1
        '
        'C_Parameter
        '
        Me.C_Parameter.HeaderText = "Name"
        Me.C_Parameter.MinimumWidth = 244
        Me.C_Parameter.Name = "C_Parameter"
        Me.C_Parameter.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.C_Parameter.Width = 244
        '
        'Access
        '
        Me.Access.HeaderText = "R/W"
        Me.Access.MinimumWidth = 40
        Me.Access.Name = "Access"
        Me.Access.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Access.Width = 40
        '
        'C_Default
        '
        Me.C_Default.HeaderText = "Voreinstellung"
        Me.C_Default.MinimumWidth = 100
        Me.C_Default.Name = "C_Default"
        Me.C_Default.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'C_ParValue
        '
        Me.C_ParValue.HeaderText = "Wert(Proj)"
        Me.C_ParValue.MinimumWidth = 100
        Me.C_ParValue.Name = "C_ParValue"
        Me.C_ParValue.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'C_ParDevValue
        '
        Me.C_ParDevValue.HeaderText = "Wert(Gerät)"
        Me.C_ParDevValue.MinimumWidth = 100
        Me.C_ParDevValue.Name = "C_ParDevValue"
        '
        'C_Unit
        '
        Me.C_Unit.HeaderText = "Einheit"
        Me.C_Unit.MinimumWidth = 50
        Me.C_Unit.Name = "C_Unit"
        Me.C_Unit.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.C_Unit.Width = 50
        '
        'frmCheckParameter
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(659, 383)
        Me.Controls.Add(Me.DGV_Parameter)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.Name = "frmCheckParameter"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Abweichung von Projektierung und Gerät"
        CType(Me.DGV_Parameter, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents DGV_Parameter As System.Windows.Forms.DataGridView
    Friend WithEvents C_Parameter As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Access As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents C_Default As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents C_ParValue As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents C_ParDevValue As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents C_Unit As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
