Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo
Imports SqlExporter.WinForm

' The windows share one display and one settings file.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' These tests create real windows and work them through their controls, pumping messages wherever
''' an event must run.
''' </summary>
Public Class MainFormTests

    ''' <summary>
    ''' This returns a shown window with the instance, login and password typed in; the caller
    ''' disposes it.
    ''' </summary>
    Private Shared Function Connected() As MainForm
        Dim oForm As New MainForm
        oForm.Show()
        oForm.txtIstanza.Text = Instance
        oForm.txtUsername.Text = LOGIN
        oForm.txtPassword.Text = PASSWORD
        Return oForm
    End Function

    <Fact>
    Public Sub TheTypedConnectionIsBackAtTheNextStart()
        ' Starts the program through its entry point, types the connection and closes the window.
        Dim oTimer As New Timer With {.Interval = 200}
        ' The tick comes once the entry point has opened the window and started its message loop;
        ' the timer stops first, so the handler runs only once.
        AddHandler oTimer.Tick, Sub()
                                    oTimer.Stop()
                                    ' Single fails unless exactly one MainForm is open.
                                    Dim oForm As MainForm = Application.OpenForms.OfType(Of MainForm)().Single()
                                    oForm.txtIstanza.Text = Instance
                                    oForm.txtUsername.Text = LOGIN
                                    oForm.txtPassword.Text = PASSWORD
                                    ' Closing the window ends the message loop, so the Invoke
                                    ' below returns.
                                    oForm.Close()
                                End Sub
        oTimer.Start()
        ' This call blocks while the program runs, and Main receives an empty argument array.
        GetType(MainForm).Assembly.EntryPoint.Invoke(Nothing, New Object() {New String() {}})

        ' Reload reads the settings file again, so the values the program saved on closing are
        ' seen.
        SqlExporter.WinForm.My.MySettings.Default.Reload()
        ' The stored password must differ from the typed one, yet the next window must still show
        ' it.
        Assert.DoesNotContain(PASSWORD, CStr(SqlExporter.WinForm.My.MySettings.Default.Item("SETT_PASSWORD")))
        Using oForm As New MainForm
            oForm.Show()
            Assert.Equal({Instance, LOGIN, PASSWORD}, {oForm.txtIstanza.Text, oForm.txtUsername.Text, oForm.txtPassword.Text})
        End Using
    End Sub

    <Fact>
    Public Sub TheDatabaseListShowsEachDatabaseOnce()
        NewDatabase("listed")
        Using oForm As MainForm = Connected()
            ' The handler is private, so it is reached by reflection; it is called twice, as two
            ' drop-downs would call it.
            Dim oDropDown As MethodInfo = GetType(MainForm).GetMethod("ddlDatabase_DropDown", BindingFlags.NonPublic Or BindingFlags.Instance)
            oDropDown.Invoke(oForm, New Object() {oForm.ddlDatabase, EventArgs.Empty})
            oDropDown.Invoke(oForm, New Object() {oForm.ddlDatabase, EventArgs.Empty})
            Dim sNames As List(Of String) = oForm.ddlDatabase.Items.Cast(Of String)().ToList()
            Assert.Contains("listed", sNames)
            ' The second call must not add the names a second time.
            Assert.Equal(sNames.Distinct().Count(), sNames.Count)
        End Using
    End Sub

    <Fact>
    Public Sub TheTablesDialogTicksEveryTable_AndItsChoiceReachesTheScript()
        NewDatabase("chosen")
        Dim oDatabase As New Database(New Server(New ServerConnection(Instance, LOGIN, PASSWORD)), "chosen")
        ' The table list is loaded before the dialog reads it.
        oDatabase.Tables.Refresh()
        Using oTables As New Tables(oDatabase)
            ' Before the dialog is shown, every table is already chosen; the names are sorted
            ' because their order isn't fixed.
            Assert.Equal({"Child", "Parent"}, oTables.moTableExport.Cast(Of String)().OrderBy(Function(s) s))
            oTables.Show()
            For Each oRow As DataGridViewRow In oTables.grdTables.Rows
                ' Child is unticked, and every other row gets file group FG2.
                If CStr(oRow.Cells(oTables.colTable.Index).Value) = "Child" Then oRow.Cells(oTables.colExport.Index).Value = False Else oRow.Cells(oTables.colFileGroup.Index).Value = "FG2"
            Next
            oTables.btnOK.PerformClick()
            ' After OK, the dialog's two collections must reflect the grid: Child is left out and
            ' Parent is placed in FG2.
            Dim sScript As String = File.ReadAllText(ExportScript("chosen", False, oTables.moTableExport, oTables.moTableFileGroup))
            Assert.DoesNotContain("[dbo].[Child]", sScript)
            Assert.Contains("[Score] FLOAT) ON [FG2];", sScript)
        End Using
    End Sub

    ''' <summary>
    ''' Picks the database, clicks Export (and Cancel if asked), and waits for the end message,
    ''' which a timer closes. Returns the script, or "" when none was written.
    ''' </summary>
    Private Shared Function ExportThroughTheWindow(ByVal oForm As MainForm, ByVal sDatabase As String, ByVal bCancel As Boolean) As String
        ' Adding the name directly avoids querying the server for the list.
        oForm.ddlDatabase.Items.Add(sDatabase)
        oForm.ddlDatabase.SelectedItem = sDatabase
        ' The file name is unique, so a script left by an earlier export can't pass for this one.
        oForm.txtSavePath.Text = Path.Combine(Folder, sDatabase & Guid.NewGuid().ToString("N") & ".sql")
        oForm.chkStruttura.Checked = True
        oForm.chkDati.Checked = True
        ' On the UI thread, the timer closes every other open form, such as the end message, which
        ' would otherwise wait for a click.
        Using oTimer As New Timer With {.Interval = 100}
            AddHandler oTimer.Tick, Sub()
                                        For Each oMessage As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot oForm).ToList()
                                            oMessage.Close()
                                        Next
                                    End Sub
            oTimer.Start()
            oForm.btnEsporta.PerformClick()
            If bCancel Then oForm.btnCancel.PerformClick()
            ' Export stays disabled until the run ends; DoEvents keeps the timer and the window's
            ' events running meanwhile.
            While Not oForm.btnEsporta.Enabled
                Application.DoEvents()
            End While
        End Using
        ' An empty string means a cancelled run left no file.
        Return If(File.Exists(oForm.txtSavePath.Text), File.ReadAllText(oForm.txtSavePath.Text), "")
    End Function

    <Fact>
    Public Sub ExportWritesTheChosenDatabase_AfterAnother_AndCancelStopsIt()
        NewDatabase("first")
        ' With 100000 rows, the export runs long enough for Cancel to arrive before the last row.
        Execute("second", "CREATE TABLE [dbo].[Other] ([Id] INTEGER PRIMARY KEY); WITH RECURSIVE n(x) AS (SELECT 1 UNION ALL SELECT x + 1 FROM n WHERE x < 100000) INSERT INTO [dbo].[Other] SELECT x FROM n;")
        Using oForm As MainForm = Connected()
            Assert.Contains("INSERT INTO [dbo].[Parent]", ExportThroughTheWindow(oForm, "first", False))
            ' A second export from the same window must write the newly chosen database, not the
            ' first one.
            Assert.Contains("VALUES (100000)", ExportThroughTheWindow(oForm, "second", False))
            ' After Cancel, there is either no file or one without the last row.
            Assert.DoesNotContain("VALUES (100000)", ExportThroughTheWindow(oForm, "second", True))
        End Using
    End Sub

    <Fact>
    Public Sub ImportRunsTheScriptInTheChosenDatabase()
        Dim sScript As String = Path.Combine(Folder, "import.sql")
        File.WriteAllText(sScript, "CREATE TABLE [dbo].[Imported] ([Id] INTEGER)" & vbLf & "GO" & vbLf)
        Using oForm As MainForm = Connected()
            oForm.ddlDatabase.Items.Add("target")
            oForm.ddlDatabase.SelectedItem = "target"
            oForm.txtImport.Text = sScript
            ' The form is disposed right after this click, so the table must already exist when
            ' the click returns.
            oForm.btnImporta.PerformClick()
        End Using
        ' An empty table gives "", while a missing table makes Rows throw.
        Assert.Equal("", Rows("target", "Imported"))
    End Sub
End Class
