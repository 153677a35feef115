Namespace FormulaParser

Partial Class FormMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents ButtonGo As System.Windows.Forms.Button
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents ButtonSaveToFiles As System.Windows.Forms.Button
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPageCells As System.Windows.Forms.TabPage
    Friend WithEvents TabPageFC As System.Windows.Forms.TabPage
    Friend WithEvents DataGridCells As System.Windows.Forms.DataGrid
    Friend WithEvents DataGridFC As System.Windows.Forms.DataGrid
    Friend WithEvents dsCell As Cell
    Friend WithEvents dsFormulaCompIdLookup As FormulaCompIdLookup
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents DataGridTableStyle1 As System.Windows.Forms.DataGridTableStyle
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ButtonGo = New System.Windows.Forms.Button
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog
        Me.ButtonSaveToFiles = New System.Windows.Forms.Button
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.TabPageCells = New System.Windows.Forms.TabPage
        Me.DataGridCells = New System.Windows.Forms.DataGrid
        Me.dsCell = New FormulaParser.Cell
        Me.TabPageFC = New System.Windows.Forms.TabPage
        Me.DataGridFC = New System.Windows.Forms.DataGrid
        Me.dsFormulaCompIdLookup = New FormulaParser.FormulaCompIdLookup
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.DataGridTableStyle1 = New System.Windows.Forms.DataGridTableStyle
        Me.TabControl1.SuspendLayout()
        Me.TabPageCells.SuspendLayout()
        CType(Me.DataGridCells, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dsCell, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageFC.SuspendLayout()
        CType(Me.DataGridFC, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dsFormulaCompIdLookup, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'ButtonGo
        '
        Me.ButtonGo.Location = New System.Drawing.Point(24, 16)
        Me.ButtonGo.Name = "ButtonGo"
        Me.ButtonGo.Size = New System.Drawing.Size(88, 23)
        Me.ButtonGo.TabIndex = 0
        Me.ButtonGo.Text = "Parse Excel"
        '
        'ButtonSaveToFiles
        '
        Me.ButtonSaveToFiles.Location = New System.Drawing.Point(120, 16)
        Me.ButtonSaveToFiles.Name = "ButtonSaveToFiles"
        Me.ButtonSaveToFiles.Size = New System.Drawing.Size(88, 23)
        Me.ButtonSaveToFiles.TabIndex = 1
        Me.ButtonSaveToFiles.Text = "Save to File"
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControl1.Controls.Add(Me.TabPageCells)
        Me.TabControl1.Controls.Add(Me.TabPageFC)
        Me.TabControl1.Location = New System.Drawing.Point(0, 48)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(504, 272)
        Me.TabControl1.TabIndex = 2
        '
        'TabPageCells
        '
        Me.TabPageCells.Controls.Add(Me.DataGridCells)
        Me.TabPageCells.Location = New System.Drawing.Point(4, 22)
        Me.TabPageCells.Name = "TabPageCells"
        Me.TabPageCells.Size = New System.Drawing.Size(496, 246)
        Me.TabPageCells.TabIndex = 0
        Me.TabPageCells.Text = "Cells"
        '
        'DataGridCells
        '
        Me.DataGridCells.DataMember = "Table1"
        Me.DataGridCells.DataSource = Me.dsCell
        Me.DataGridCells.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataGridCells.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.DataGridCells.Location = New System.Drawing.Point(0, 0)
        Me.DataGridCells.Name = "DataGridCells"
        Me.DataGridCells.Size = New System.Drawing.Size(496, 246)
        Me.DataGridCells.TabIndex = 0
        Me.DataGridCells.TableStyles.AddRange(New System.Windows.Forms.DataGridTableStyle() {Me.DataGridTableStyle1})
        '
        'dsCell
        '
        Me.dsCell.DataSetName = "Cell"
        Me.dsCell.Locale = New System.Globalization.CultureInfo("en-US")
        '
        'TabPageFC
        '
        Me.TabPageFC.Controls.Add(Me.Panel2)
        Me.TabPageFC.Location = New System.Drawing.Point(4, 22)
        Me.TabPageFC.Name = "TabPageFC"
        Me.TabPageFC.Size = New System.Drawing.Size(288, 94)
        Me.TabPageFC.TabIndex = 1
        Me.TabPageFC.Text = "Formula Components"
        '
        'DataGridFC
        '
        Me.DataGridFC.DataMember = ""
        Me.DataGridFC.DataSource = Me.dsFormulaCompIdLookup.ComponentLookup
        Me.DataGridFC.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataGridFC.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.DataGridFC.Location = New System.Drawing.Point(0, 0)
        Me.DataGridFC.Name = "DataGridFC"
        Me.DataGridFC.Size = New System.Drawing.Size(288, 94)
        Me.DataGridFC.TabIndex = 0
        '
        'dsFormulaCompIdLookup
        '
        Me.dsFormulaCompIdLookup.DataSetName = "FormulaCompIdLookup"
        Me.dsFormulaCompIdLookup.Locale = New System.Globalization.CultureInfo("en-US")
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.DataGridFC)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel2.Location = New System.Drawing.Point(0, 0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(288, 94)
        Me.Panel2.TabIndex = 0
        '
        'DataGridTableStyle1
        '
        Me.DataGridTableStyle1.DataGrid = Me.DataGridCells
        Me.DataGridTableStyle1.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.DataGridTableStyle1.MappingName = ""
        Me.DataGridTableStyle1.RowHeaderWidth = 45
        '
        'FormMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(504, 318)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.ButtonSaveToFiles)
        Me.Controls.Add(Me.ButtonGo)
        Me.Name = "FormMain"
        Me.Text = "Formula Parser"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPageCells.ResumeLayout(False)
        CType(Me.DataGridCells, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dsCell, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageFC.ResumeLayout(False)
        CType(Me.DataGridFC, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dsFormulaCompIdLookup, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class

End Namespace
