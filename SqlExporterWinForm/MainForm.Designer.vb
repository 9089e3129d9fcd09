<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtIstanza = New System.Windows.Forms.TextBox()
        Me.txtUsername = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.MaskedTextBox()
        Me.btnEsporta = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.lblPercentuale = New System.Windows.Forms.Label()
        Me.ddlDatabase = New System.Windows.Forms.ComboBox()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.ProgressBar = New System.Windows.Forms.ProgressBar()
        Me.btnSfogliaExport = New System.Windows.Forms.Button()
        Me.txtSavePath = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.chkIndexes = New System.Windows.Forms.CheckBox()
        Me.chkNoLock = New System.Windows.Forms.CheckBox()
        Me.chkUtenti = New System.Windows.Forms.CheckBox()
        Me.chkStruttura = New System.Windows.Forms.CheckBox()
        Me.chkDati = New System.Windows.Forms.CheckBox()
        Me.Import = New System.Windows.Forms.GroupBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.btnImporta = New System.Windows.Forms.Button()
        Me.btnSfoglia = New System.Windows.Forms.Button()
        Me.txtImport = New System.Windows.Forms.TextBox()
        Me.moBackgroundWorker = New System.ComponentModel.BackgroundWorker()
        Me.btnTables = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.Import.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(25, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(48, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Instance"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(18, 43)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(55, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Username"
        '
        'txtIstanza
        '
        Me.txtIstanza.Location = New System.Drawing.Point(91, 13)
        Me.txtIstanza.Name = "txtIstanza"
        Me.txtIstanza.Size = New System.Drawing.Size(186, 20)
        Me.txtIstanza.TabIndex = 2
        '
        'txtUsername
        '
        Me.txtUsername.Location = New System.Drawing.Point(91, 40)
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(186, 20)
        Me.txtUsername.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(20, 70)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(53, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Password"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(91, 67)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(186, 20)
        Me.txtPassword.TabIndex = 5
        '
        'btnEsporta
        '
        Me.btnEsporta.Location = New System.Drawing.Point(202, 330)
        Me.btnEsporta.Name = "btnEsporta"
        Me.btnEsporta.Size = New System.Drawing.Size(75, 23)
        Me.btnEsporta.TabIndex = 6
        Me.btnEsporta.Text = "Export"
        Me.btnEsporta.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.btnTables)
        Me.GroupBox1.Controls.Add(Me.lblPercentuale)
        Me.GroupBox1.Controls.Add(Me.ddlDatabase)
        Me.GroupBox1.Controls.Add(Me.btnCancel)
        Me.GroupBox1.Controls.Add(Me.ProgressBar)
        Me.GroupBox1.Controls.Add(Me.btnSfogliaExport)
        Me.GroupBox1.Controls.Add(Me.txtSavePath)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.btnEsporta)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.txtPassword)
        Me.GroupBox1.Controls.Add(Me.txtIstanza)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.txtUsername)
        Me.GroupBox1.Controls.Add(Me.GroupBox2)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(290, 393)
        Me.GroupBox1.TabIndex = 7
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Export"
        '
        'lblPercentuale
        '
        Me.lblPercentuale.AutoSize = True
        Me.lblPercentuale.Location = New System.Drawing.Point(137, 376)
        Me.lblPercentuale.Name = "lblPercentuale"
        Me.lblPercentuale.Size = New System.Drawing.Size(0, 13)
        Me.lblPercentuale.TabIndex = 19
        '
        'ddlDatabase
        '
        Me.ddlDatabase.FormattingEnabled = True
        Me.ddlDatabase.Location = New System.Drawing.Point(91, 94)
        Me.ddlDatabase.Name = "ddlDatabase"
        Me.ddlDatabase.Size = New System.Drawing.Size(129, 21)
        Me.ddlDatabase.TabIndex = 18
        '
        'btnCancel
        '
        Me.btnCancel.Enabled = False
        Me.btnCancel.Location = New System.Drawing.Point(121, 330)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 17
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'ProgressBar
        '
        Me.ProgressBar.Location = New System.Drawing.Point(7, 359)
        Me.ProgressBar.Name = "ProgressBar"
        Me.ProgressBar.Size = New System.Drawing.Size(270, 14)
        Me.ProgressBar.TabIndex = 16
        '
        'btnSfogliaExport
        '
        Me.btnSfogliaExport.Location = New System.Drawing.Point(251, 119)
        Me.btnSfogliaExport.Name = "btnSfogliaExport"
        Me.btnSfogliaExport.Size = New System.Drawing.Size(26, 23)
        Me.btnSfogliaExport.TabIndex = 3
        Me.btnSfogliaExport.Text = "..."
        Me.btnSfogliaExport.UseVisualStyleBackColor = True
        '
        'txtSavePath
        '
        Me.txtSavePath.Location = New System.Drawing.Point(91, 121)
        Me.txtSavePath.Name = "txtSavePath"
        Me.txtSavePath.Size = New System.Drawing.Size(154, 20)
        Me.txtSavePath.TabIndex = 10
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(17, 124)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(56, 13)
        Me.Label5.TabIndex = 9
        Me.Label5.Text = "Save path"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(20, 97)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(53, 13)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "Database"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.chkIndexes)
        Me.GroupBox2.Controls.Add(Me.chkNoLock)
        Me.GroupBox2.Controls.Add(Me.chkUtenti)
        Me.GroupBox2.Controls.Add(Me.chkStruttura)
        Me.GroupBox2.Controls.Add(Me.chkDati)
        Me.GroupBox2.Location = New System.Drawing.Point(7, 147)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(270, 177)
        Me.GroupBox2.TabIndex = 15
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Opzioni"
        '
        'chkIndexes
        '
        Me.chkIndexes.AutoSize = True
        Me.chkIndexes.Location = New System.Drawing.Point(6, 113)
        Me.chkIndexes.Name = "chkIndexes"
        Me.chkIndexes.Size = New System.Drawing.Size(92, 17)
        Me.chkIndexes.TabIndex = 16
        Me.chkIndexes.Text = "Script indexes"
        Me.chkIndexes.UseVisualStyleBackColor = True
        '
        'chkNoLock
        '
        Me.chkNoLock.AutoSize = True
        Me.chkNoLock.Location = New System.Drawing.Point(6, 90)
        Me.chkNoLock.Name = "chkNoLock"
        Me.chkNoLock.Size = New System.Drawing.Size(225, 17)
        Me.chkNoLock.TabIndex = 15
        Me.chkNoLock.Text = "Add 'WITH (NOLOCK)' in select statement"
        Me.chkNoLock.UseVisualStyleBackColor = True
        '
        'chkUtenti
        '
        Me.chkUtenti.AutoSize = True
        Me.chkUtenti.Enabled = False
        Me.chkUtenti.Location = New System.Drawing.Point(6, 67)
        Me.chkUtenti.Name = "chkUtenti"
        Me.chkUtenti.Size = New System.Drawing.Size(86, 17)
        Me.chkUtenti.TabIndex = 14
        Me.chkUtenti.Text = "Export Users"
        Me.chkUtenti.UseVisualStyleBackColor = True
        '
        'chkStruttura
        '
        Me.chkStruttura.AutoSize = True
        Me.chkStruttura.Location = New System.Drawing.Point(6, 19)
        Me.chkStruttura.Name = "chkStruttura"
        Me.chkStruttura.Size = New System.Drawing.Size(102, 17)
        Me.chkStruttura.TabIndex = 12
        Me.chkStruttura.Text = "Export Structure"
        Me.chkStruttura.UseVisualStyleBackColor = True
        '
        'chkDati
        '
        Me.chkDati.AutoSize = True
        Me.chkDati.Location = New System.Drawing.Point(6, 43)
        Me.chkDati.Name = "chkDati"
        Me.chkDati.Size = New System.Drawing.Size(82, 17)
        Me.chkDati.TabIndex = 13
        Me.chkDati.Text = "Export Data"
        Me.chkDati.UseVisualStyleBackColor = True
        '
        'Import
        '
        Me.Import.Controls.Add(Me.Label6)
        Me.Import.Controls.Add(Me.TextBox1)
        Me.Import.Controls.Add(Me.btnImporta)
        Me.Import.Controls.Add(Me.btnSfoglia)
        Me.Import.Controls.Add(Me.txtImport)
        Me.Import.Location = New System.Drawing.Point(12, 411)
        Me.Import.Name = "Import"
        Me.Import.Size = New System.Drawing.Size(292, 84)
        Me.Import.TabIndex = 8
        Me.Import.TabStop = False
        Me.Import.Text = "Import - To be completed soon..."
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(6, 52)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(53, 13)
        Me.Label6.TabIndex = 4
        Me.Label6.Text = "Database"
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(65, 49)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(126, 20)
        Me.TextBox1.TabIndex = 3
        '
        'btnImporta
        '
        Me.btnImporta.Location = New System.Drawing.Point(202, 47)
        Me.btnImporta.Name = "btnImporta"
        Me.btnImporta.Size = New System.Drawing.Size(75, 23)
        Me.btnImporta.TabIndex = 2
        Me.btnImporta.Text = "Import"
        Me.btnImporta.UseVisualStyleBackColor = True
        '
        'btnSfoglia
        '
        Me.btnSfoglia.Location = New System.Drawing.Point(251, 18)
        Me.btnSfoglia.Name = "btnSfoglia"
        Me.btnSfoglia.Size = New System.Drawing.Size(26, 23)
        Me.btnSfoglia.TabIndex = 1
        Me.btnSfoglia.Text = "..."
        Me.btnSfoglia.UseVisualStyleBackColor = True
        '
        'txtImport
        '
        Me.txtImport.Location = New System.Drawing.Point(7, 20)
        Me.txtImport.Name = "txtImport"
        Me.txtImport.Size = New System.Drawing.Size(238, 20)
        Me.txtImport.TabIndex = 0
        '
        'moBackgroundWorker
        '
        Me.moBackgroundWorker.WorkerReportsProgress = True
        Me.moBackgroundWorker.WorkerSupportsCancellation = True
        '
        'btnTables
        '
        Me.btnTables.Location = New System.Drawing.Point(226, 92)
        Me.btnTables.Name = "btnTables"
        Me.btnTables.Size = New System.Drawing.Size(51, 23)
        Me.btnTables.TabIndex = 20
        Me.btnTables.Text = "Tables"
        Me.btnTables.UseVisualStyleBackColor = True
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(317, 507)
        Me.Controls.Add(Me.Import)
        Me.Controls.Add(Me.GroupBox1)
        Me.Name = "MainForm"
        Me.Text = "Sql Exporter"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.Import.ResumeLayout(False)
        Me.Import.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtIstanza As System.Windows.Forms.TextBox
    Friend WithEvents txtUsername As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.MaskedTextBox
    Friend WithEvents btnEsporta As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Import As System.Windows.Forms.GroupBox
    Friend WithEvents btnImporta As System.Windows.Forms.Button
    Friend WithEvents btnSfoglia As System.Windows.Forms.Button
    Friend WithEvents txtImport As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtSavePath As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents btnSfogliaExport As System.Windows.Forms.Button
    Friend WithEvents chkUtenti As System.Windows.Forms.CheckBox
    Friend WithEvents chkDati As System.Windows.Forms.CheckBox
    Friend WithEvents chkStruttura As System.Windows.Forms.CheckBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents moBackgroundWorker As System.ComponentModel.BackgroundWorker
    Friend WithEvents ProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents ddlDatabase As System.Windows.Forms.ComboBox
    Friend WithEvents lblPercentuale As System.Windows.Forms.Label
    Friend WithEvents chkIndexes As System.Windows.Forms.CheckBox
    Friend WithEvents chkNoLock As System.Windows.Forms.CheckBox
    Friend WithEvents btnTables As System.Windows.Forms.Button

End Class
