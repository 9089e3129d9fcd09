<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Tables
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.grdTables = New System.Windows.Forms.DataGridView()
        Me.colExport = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colTable = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colFileGroup = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnOK = New System.Windows.Forms.Button()
        CType(Me.grdTables, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grdTables
        '
        Me.grdTables.AllowUserToAddRows = False
        Me.grdTables.AllowUserToDeleteRows = False
        Me.grdTables.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colExport, Me.colTable, Me.colFileGroup})
        Me.grdTables.Location = New System.Drawing.Point(12, 12)
        Me.grdTables.Name = "grdTables"
        Me.grdTables.RowHeadersVisible = False
        Me.grdTables.Size = New System.Drawing.Size(360, 300)
        Me.grdTables.TabIndex = 0
        '
        'colExport
        '
        Me.colExport.HeaderText = "Export"
        Me.colExport.Name = "colExport"
        Me.colExport.Width = 50
        '
        'colTable
        '
        Me.colTable.HeaderText = "Table"
        Me.colTable.Name = "colTable"
        Me.colTable.ReadOnly = True
        Me.colTable.Width = 170
        '
        'colFileGroup
        '
        Me.colFileGroup.HeaderText = "FileGroup"
        Me.colFileGroup.Name = "colFileGroup"
        Me.colFileGroup.Width = 120
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(297, 318)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 1
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'Tables
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(384, 351)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.grdTables)
        Me.Name = "Tables"
        Me.Text = "Tables"
        CType(Me.grdTables, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents grdTables As System.Windows.Forms.DataGridView
    Friend WithEvents colExport As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents colTable As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colFileGroup As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents btnOK As System.Windows.Forms.Button

End Class
