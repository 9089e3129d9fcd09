''' <summary>
''' A Windows form that exports a SQL Server database to a .sql script and imports a script file
''' into a database, using the instance, login and password typed into it. Those connection boxes
''' are restored at load and stored on close, with the password passed through DPAPI for the current
''' user. Database names and the table selection are read from the server through SMO on demand; the
''' selection lives in oFrmTables and is reused by later exports of the same database. Export
''' gathers its options into a Hashtable for a BackgroundWorker, which runs the export on a separate
''' thread and polls it for progress until it completes or is cancelled.
''' </summary>
Public Class MainForm

    ''' <summary>
    ''' Keys of the Hashtable that btnEsporta_Click fills and moBackgroundWorker_DoWork reads back;
    ''' every member is added once per export and read by the same member, so lookups match by enum
    ''' value.
    ''' </summary>
    Enum eParameters
        Username
        Password
        Istanza
        Database
        SavePath
        ExportStructure
        ExportDati
        ExportUtenti
        NoLock
        Indexes
        Tables
        FileGroups
    End Enum

    ''' <summary>
    ''' Table selection shared by btnTables_Click and btnEsporta_Click; its msDatabase says which
    ''' database it was built for, and its moTableExport and moTableFileGroup go into the export
    ''' parameters.
    ''' </summary>
    Private oFrmTables As Tables

    Private Sub btnEsporta_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEsporta.Click

        Cursor.Current = Cursors.WaitCursor
        ProgressBar.Value = 0

        ' Keeping Export disabled while the worker runs stops a second RunWorkerAsync call on a
        ' busy worker, which would throw; RunWorkerCompleted enables it again.
        btnEsporta.Enabled = False
        btnImporta.Enabled = False
        btnCancel.Enabled = True

        Dim aParameters As New Hashtable

        ' The table selection is built here only if btnTables_Click has not already built one
        ' for the chosen database. It is kept and reused by later exports of that database.
        If oFrmTables Is Nothing OrElse oFrmTables.msDatabase <> ddlDatabase.SelectedItem Then
            Try
                ' Passing a login and password to ServerConnection makes SMO use SQL Server
                ' authentication rather than the Windows account.
                Dim oServerConnection As New Microsoft.SqlServer.Management.Common.ServerConnection(txtIstanza.Text, txtUsername.Text, txtPassword.Text)
                Dim oServer As New Microsoft.SqlServer.Management.Smo.Server(oServerConnection)
                ' This refers to an existing database by its name; the Refresh call below loads
                ' its table list so the Tables dialog has something to offer.
                Dim oDatabase As New Microsoft.SqlServer.Management.Smo.Database(oServer, ddlDatabase.SelectedItem)

                oDatabase.Tables.Refresh()

                oFrmTables = New Tables(oDatabase)
            Catch ex As Exception
                MessageBox.Show("Connection failed." & Environment.NewLine & ex.Message, "Connection", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If

        ' Still Nothing here only when no selection had ever been built and the attempt above
        ' failed; the buttons and cursor go back to the state RunWorkerCompleted would leave.
        If oFrmTables Is Nothing Then
            Cursor.Current = Cursors.Default
            btnEsporta.Enabled = True
            btnImporta.Enabled = True
            btnCancel.Enabled = False
            Exit Sub
        End If

        aParameters.Add(eParameters.Username, txtUsername.Text)
        aParameters.Add(eParameters.Password, txtPassword.Text)
        aParameters.Add(eParameters.Istanza, txtIstanza.Text)
        aParameters.Add(eParameters.Database, ddlDatabase.SelectedItem)
        aParameters.Add(eParameters.SavePath, txtSavePath.Text)
        aParameters.Add(eParameters.ExportStructure, chkStruttura.Checked)
        aParameters.Add(eParameters.ExportDati, chkDati.Checked)
        aParameters.Add(eParameters.ExportUtenti, chkUtenti.Checked)
        aParameters.Add(eParameters.NoLock, chkNoLock.Checked)
        aParameters.Add(eParameters.Indexes, chkIndexes.Checked)

        aParameters.Add(eParameters.Tables, oFrmTables.moTableExport)
        aParameters.Add(eParameters.FileGroups, oFrmTables.moTableFileGroup)
        ' The Hashtable is the worker's only input, arriving in DoWork as e.Argument on a
        ' thread-pool thread.
        moBackgroundWorker.RunWorkerAsync(aParameters)
    End Sub

    Private Sub btnSfogliaExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSfogliaExport.Click

        Dim dlg As New SaveFileDialog()
        ' The part before the bar is the text shown in the type list, the part after is the
        ' pattern the dialog filters on.
        dlg.Filter = "*.sql|*.sql"
        dlg.Title = "Save the file to..."
        dlg.ShowDialog()

        txtSavePath.Text = dlg.FileName

        If Not txtSavePath.Text.EndsWith(".sql") Then
            txtSavePath.Text &= ".sql"
        End If

    End Sub

    Private Sub btnSfoglia_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSfoglia.Click

        Dim dlg As New OpenFileDialog()
        dlg.ShowDialog()

        txtImport.Text = dlg.FileName

    End Sub

    Private Sub btnImporta_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnImporta.Click

        Dim oBuilder As New System.Data.SqlClient.SqlConnectionStringBuilder()
        oBuilder.Password = txtPassword.Text
        ' Keeps the password inside ConnectionString after the connection opens instead of it
        ' being stripped.
        oBuilder.PersistSecurityInfo = True
        oBuilder.UserID = txtUsername.Text
        ' Concatenating with "" turns an unselected (Nothing) item into an empty string, so
        ' InitialCatalog always receives a String.
        oBuilder.InitialCatalog = ddlDatabase.SelectedItem & ""
        oBuilder.DataSource = txtIstanza.Text
        Dim oConnection As New System.Data.SqlClient.SqlConnection(oBuilder.ConnectionString)
        oConnection.Open()

        ' The import runs on the UI thread, so the form does not respond until DoWork returns.
        Dim oImportData As New SqlExporter.Common.Import(txtImport.Text, oConnection)

        Dim writer As New System.IO.StreamWriter("c:\log.txt")
        Try
            oImportData.DoWork(writer)
        Finally
            writer.Close()
            oConnection.Close()
        End Try

    End Sub

    Private Sub moBackgroundWorker_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles moBackgroundWorker.DoWork

        ' Assigning the Object argument straight to a Hashtable, like the property assignments
        ' below, relies on late-bound implicit conversion.
        Dim aParameters As Hashtable = e.Argument

        Dim oExportData As New SqlExporter.Common.Export(aParameters(eParameters.Username), _
                                                  aParameters(eParameters.Password), _
                                                  aParameters(eParameters.Istanza), _
                                                  aParameters(eParameters.Database))
        oExportData.msSavePath = aParameters(eParameters.SavePath)
        oExportData.mbSaveData = aParameters(eParameters.ExportDati)
        oExportData.mbSaveStruct = aParameters(eParameters.ExportStructure)
        oExportData.mbSaveUsers = aParameters(eParameters.ExportUtenti)
        oExportData.mbNoLock = aParameters(eParameters.NoLock)
        oExportData.mbIndexes = aParameters(eParameters.Indexes)
        oExportData.moTableExport = aParameters(eParameters.Tables)
        oExportData.moFileGroups = aParameters(eParameters.FileGroups)

        ' Save runs on its own thread while this loop polls mbDone every 500 ms and reports mnDone
        ' as the percentage. The loop returns after Save sets mbDone, or stops the thread when
        ' Cancel was pressed. Save is not started when the connection failed, so the file is
        ' left as it was and meException keeps that error.
        Dim oThread As New System.Threading.Thread(AddressOf oExportData.Save)
        If oExportData.meException Is Nothing Then oThread.Start()

        While Not oExportData.mbDone
            If moBackgroundWorker.CancellationPending Then
                ' Abort raises ThreadAbortException inside Save; setting e.Cancel marks the result
                ' as cancelled for RunWorkerCompleted.
                oThread.Abort()
                e.Cancel = True
                Exit Sub
            End If
            ' ReportProgress raises ProgressChanged on the UI thread; with the 500 ms sleep, a
            ' Cancel press is noticed within about half a second.
            moBackgroundWorker.ReportProgress(oExportData.mnDone)
            System.Threading.Thread.Sleep(500)
        End While

        If Not oExportData.meException Is Nothing Then
            MessageBox.Show("Export failed." & Environment.NewLine & oExportData.meException.Message, "Export failed...", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub moBackgroundWorker_ProgressChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles moBackgroundWorker.ProgressChanged
        ' Runs on the UI thread, so the progress bar and label can be set directly.
        ProgressBar.Value = e.ProgressPercentage
        lblPercentuale.Text = e.ProgressPercentage & " %"
    End Sub

    Private Sub moBackgroundWorker_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles moBackgroundWorker.RunWorkerCompleted
        ' Called after DoWork returns whether the export finished or was cancelled, since
        ' e.Cancelled is not checked, so the same message appears in both cases.
        Cursor.Current = Cursors.Default
        MessageBox.Show("Export terminated!", "Export", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ProgressBar.Value = 0

        btnEsporta.Enabled = True
        btnImporta.Enabled = True
        btnCancel.Enabled = False

        lblPercentuale.Text = ""
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Only sets CancellationPending; the polling loop in DoWork sees it on its next pass and
        ' aborts the export thread.
        moBackgroundWorker.CancelAsync()
    End Sub

    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' These setting keys are the ones MainForm_Load reads back on the next start.
        My.Settings.Item("SETT_INSTANCE") = txtIstanza.Text
        My.Settings.Item("SETT_USERNAME") = txtUsername.Text
        ' The password is saved encrypted for the current user, never in plain text.
        My.Settings.Item("SETT_PASSWORD") = Convert.ToBase64String(System.Security.Cryptography.ProtectedData.Protect(System.Text.Encoding.UTF8.GetBytes(txtPassword.Text), Nothing, System.Security.Cryptography.DataProtectionScope.CurrentUser))
    End Sub

    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        txtIstanza.Text = My.Settings.Item("SETT_INSTANCE")
        txtUsername.Text = My.Settings.Item("SETT_USERNAME")
        Try
            ' Reverses the chain used in FormClosing: Base64 text to bytes, Unprotect for the same
            ' Windows user with no extra entropy, then UTF-8 back to the password.
            txtPassword.Text = System.Text.Encoding.UTF8.GetString(System.Security.Cryptography.ProtectedData.Unprotect(Convert.FromBase64String(My.Settings.Item("SETT_PASSWORD")), Nothing, System.Security.Cryptography.DataProtectionScope.CurrentUser))
        Catch
            ' Nothing saved yet, or a value that this user cannot decrypt: the password is typed again.
        End Try
    End Sub

    Private Sub ddlDatabase_DropDown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlDatabase.DropDown

        Try
            Dim oServerConnection As New Microsoft.SqlServer.Management.Common.ServerConnection(txtIstanza.Text, txtUsername.Text, txtPassword.Text)
            Dim oServer As New Microsoft.SqlServer.Management.Smo.Server(oServerConnection)

            ' Reloads the database list from the server each time the list is opened, so newly
            ' created databases appear.
            oServer.Databases.Refresh()

            ' Cleared only after Refresh succeeded, so on a connection failure the earlier list
            ' stays in place.
            ddlDatabase.Items.Clear()
            For Each oDatabase As Microsoft.SqlServer.Management.Smo.Database In oServer.Databases
                ddlDatabase.Items.Add(oDatabase.Name)
            Next
        Catch ex As Exception
            MessageBox.Show("Connection failed." & Environment.NewLine & ex.Message, "Connection", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    Private Sub btnTables_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTables.Click

        Try
            Dim oServerConnection As New Microsoft.SqlServer.Management.Common.ServerConnection(txtIstanza.Text, txtUsername.Text, txtPassword.Text)
            Dim oServer As New Microsoft.SqlServer.Management.Smo.Server(oServerConnection)
            Dim oDatabase As New Microsoft.SqlServer.Management.Smo.Database(oServer, ddlDatabase.SelectedItem)

            ' If this or the dialog construction throws, the assignment below never runs and any
            ' earlier selection is kept.
            oDatabase.Tables.Refresh()

            ' Replaces any earlier selection with one for the database now chosen.
            ' btnEsporta_Click then reuses it for that database instead of building its own.
            oFrmTables = New Tables(oDatabase)
            ' Modal; the choices made in the dialog stay in oFrmTables after it closes, ready for
            ' the next export.
            oFrmTables.ShowDialog()

        Catch ex As Exception
            MessageBox.Show("Connection failed." & Environment.NewLine & ex.Message, "Connection", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub
End Class
