Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo
Imports SqlExporter.WinForm

' The windows share one display and one settings file.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class MainFormTests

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
        AddHandler oTimer.Tick, Sub()
                                    oTimer.Stop()
                                    Dim oForm As MainForm = Application.OpenForms.OfType(Of MainForm)().Single()
                                    oForm.txtIstanza.Text = Instance
                                    oForm.txtUsername.Text = LOGIN
                                    oForm.txtPassword.Text = PASSWORD
                                    oForm.Close()
                                End Sub
        oTimer.Start()
        GetType(MainForm).Assembly.EntryPoint.Invoke(Nothing, New Object() {New String() {}})

        SqlExporter.WinForm.My.MySettings.Default.Reload()
        Using oForm As New MainForm
            oForm.Show()
            Assert.Equal({Instance, LOGIN, PASSWORD}, {oForm.txtIstanza.Text, oForm.txtUsername.Text, oForm.txtPassword.Text})
        End Using
    End Sub

    <Fact>
    Public Sub TheDatabaseListShowsEachDatabaseOnce()
        NewDatabase("listed")
        Using oForm As MainForm = Connected()
            Dim oDropDown As MethodInfo = GetType(MainForm).GetMethod("ddlDatabase_DropDown", BindingFlags.NonPublic Or BindingFlags.Instance)
            oDropDown.Invoke(oForm, New Object() {oForm.ddlDatabase, EventArgs.Empty})
            oDropDown.Invoke(oForm, New Object() {oForm.ddlDatabase, EventArgs.Empty})
            Dim sNames As List(Of String) = oForm.ddlDatabase.Items.Cast(Of String)().ToList()
            Assert.Contains("listed", sNames)
            Assert.Equal(sNames.Distinct().Count(), sNames.Count)
        End Using
    End Sub

    <Fact>
    Public Sub TheTablesDialogTicksEveryTable_AndItsChoiceReachesTheScript()
        NewDatabase("chosen")
        Dim oDatabase As New Database(New Server(New ServerConnection(Instance, LOGIN, PASSWORD)), "chosen")
        oDatabase.Tables.Refresh()
        Using oTables As New Tables(oDatabase)
            Assert.Equal({"Child", "Parent"}, oTables.moTableExport.Cast(Of String)().OrderBy(Function(s) s))
            oTables.Show()
            For Each oRow As DataGridViewRow In oTables.grdTables.Rows
                If CStr(oRow.Cells(1).Value) = "Child" Then oRow.Cells(0).Value = False Else oRow.Cells(2).Value = "FG2"
            Next
            oTables.btnOK.PerformClick()
            Dim sScript As String = File.ReadAllText(ExportScript("chosen", False, oTables.moTableExport, oTables.moTableFileGroup))
            Assert.DoesNotContain("[dbo].[Child]", sScript)
            Assert.Contains("[Score] FLOAT) ON [FG2];", sScript)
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
            oForm.btnImporta.PerformClick()
        End Using
        Assert.Equal("", Rows("target", "Imported"))
    End Sub
End Class
