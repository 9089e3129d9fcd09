''' <summary>
''' Lets the user tick the tables to export and give each a filegroup. moTableExport starts with
''' every user table, so an export that never shows this dialog writes them all.
''' </summary>
Public Class Tables

    Public moTableExport As New ArrayList
    Public moTableFileGroup As New Hashtable
    Public msDatabase As String

    Public Sub New(ByVal oDatabase As Microsoft.SqlServer.Management.Smo.Database)
        InitializeComponent()
        msDatabase = oDatabase.Name
        ' The same tables that Export writes: no system objects and no dtproperties.
        For Each oTable As Microsoft.SqlServer.Management.Smo.Table In oDatabase.Tables
            If Not oTable.IsSystemObject And oTable.Name <> "dtproperties" Then
                moTableExport.Add(oTable.Name)
                grdTables.Rows.Add(True, oTable.Name, "")
            End If
        Next
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        grdTables.EndEdit()
        moTableExport.Clear()
        moTableFileGroup.Clear()
        For Each oRow As DataGridViewRow In grdTables.Rows
            If CBool(oRow.Cells(colExport.Index).Value) Then
                moTableExport.Add(oRow.Cells(colTable.Index).Value)
            End If
            If oRow.Cells(colFileGroup.Index).Value & "" <> "" Then
                moTableFileGroup.Add(oRow.Cells(colTable.Index).Value, oRow.Cells(colFileGroup.Index).Value)
            End If
        Next
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Close()
    End Sub
End Class
