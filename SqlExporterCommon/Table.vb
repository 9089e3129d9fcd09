' Writes one table's part of the export script. SaveStructure emits its SMO creation script framed
' by the Functions markers. SaveData reads every row through the shared SqlConnection and writes
' one INSERT statement per row. Names are bracketed with closing brackets doubled, and values
' become literals according to their .NET type.
Imports Microsoft.SqlServer.Management.Smo
Imports System.IO
Imports System.Data.SqlClient
Public Class Table
    Private poTable As Microsoft.SqlServer.Management.Smo.Table
    Private poDb As SqlConnection
    Public Sub New(ByVal oTable As Microsoft.SqlServer.Management.Smo.Table, ByVal oDb As SqlConnection)
        poTable = oTable
        poDb = oDb
    End Sub
    Public Sub SaveStructure(ByVal oScriptOptions As ScriptingOptions, ByVal oStreamWriter As StreamWriter, ByVal sFileGroup As String)
        WriteBegin(poTable.Name, oStreamWriter)
        ' An empty sFileGroup keeps the table's own filegroup. Otherwise the table and each of its
        ' indexes are set to it. No Alter is called, so only the generated script changes.
        If sFileGroup <> "" Then
            poTable.FileGroup = sFileGroup
            For Each i As Index In poTable.Indexes
                i.FileGroup = sFileGroup
            Next
        End If
        For Each s As String In poTable.Script(oScriptOptions)
            oStreamWriter.WriteLine(s)
        Next
        WriteEnd(poTable.Name, oStreamWriter)
    End Sub
    Public Sub SaveData(ByVal bNoLock As Boolean, ByVal oStreamWriter As StreamWriter)
        Dim bIsIdentity As Boolean = False
        poTable.Columns.Refresh()
        For Each oColumn As Column In poTable.Columns
            If oColumn.Identity Then bIsIdentity = True
        Next
        ' With an identity column, IDENTITY_INSERT is switched on so that the stored identity
        ' values are inserted as they are.
        If bIsIdentity Then
            WriteIdentityOn("[" & poTable.Schema.Replace("]", "]]") & "].[" & poTable.Name.Replace("]", "]]") & "]", oStreamWriter)
        End If
        ' The column list follows the SMO column order while the values follow SELECT *, so both
        ' rely on the same order. Names are bracketed with ] doubled; for example, a]b becomes
        ' [a]]b].
        Dim sInsert As String = "INSERT INTO [" & poTable.Schema.Replace("]", "]]") & "].[" & poTable.Name.Replace("]", "]]") & "] ("
        For Each oColumn As Column In poTable.Columns
            sInsert &= "[" & oColumn.Name.Replace("]", "]]") & "], "
        Next
        ' Drops the trailing comma and space left by the loop.
        sInsert = sInsert.Substring(0, sInsert.Length - 2)
        sInsert &= ") VALUES ("
        Dim sSelect As String = "SELECT * FROM [" & poTable.Schema.Replace("]", "]]") & "].[" & poTable.Name.Replace("]", "]]") & "]"
        If bNoLock Then
            sSelect &= " WITH (NOLOCK) "
        End If
        Dim oCmd As New SqlCommand(sSelect, poDb)
        Dim oDr As SqlDataReader = oCmd.ExecuteReader()
        Dim i As Integer
        i = 0
        While oDr.Read()
            Dim sValues As String = ""
            Dim j As Integer
            For j = 0 To oDr.FieldCount - 1
                Dim o As Object = oDr(j)
                If Convert.IsDBNull(o) Then
                    sValues &= "NULL"
                ElseIf o.GetType Is GetType(SqlTypes.SqlString) Or o.GetType Is GetType(String) Then
                    ' Unicode literals, so that no character is lost to the server's code page.
                    ' Quotes are doubled, and CR and LF become CHAR() concatenations. Without
                    ' this, a line break inside a value would reach the script, and a value
                    ' line reading GO would split the batch on replay. For example, it's
                    ' becomes N'it''s'.
                    sValues &= "N'" & o.ToString.Replace("'", "''").Replace(vbCr, "' + CHAR(13) + N'").Replace(vbLf, "' + CHAR(10) + N'") & "'"
                ElseIf o.GetType Is GetType(SqlTypes.SqlInt16) Or o.GetType Is GetType(SqlTypes.SqlInt32) Or o.GetType Is GetType(SqlTypes.SqlInt64) Or o.GetType Is GetType(Int64) Or o.GetType Is GetType(Int32) Or o.GetType Is GetType(Int16) Then
                    sValues &= o.ToString.Replace(",", ".")
                ElseIf o.GetType Is GetType(SqlTypes.SqlBoolean) Or o.GetType Is GetType(Boolean) Then
                    If CBool(o) Then
                        sValues &= "1"
                    Else
                        sValues &= "0"
                    End If
                ElseIf o.GetType Is GetType(DateTime) Then
                    Dim s As String
                    ' Written as year-month-day hours:minutes:seconds for convert style 102,
                    ' without zero padding. Fractions of a second are not written.
                    s = o.Year & "-" & o.Month & "-" & o.Day & " " & o.Hour & ":" & o.Minute & ":" & o.Second
                    s = "convert(datetime, '" & s & "', 102)"
                    sValues &= s
                ElseIf o.GetType Is GetType(Decimal) Or o.GetType Is GetType(Double) Then
                    ' A comma produced by the current culture becomes a point. For example,
                    ' "1,5" becomes 1.5. A Double is written in full ("R"), so that it reads
                    ' back the same.
                    sValues &= If(TypeOf o Is Double, CDbl(o).ToString("R"), o.ToString).Replace(",", ".")
                Else
                    ' Any other type, such as a byte array, stops the export, and Export.Save
                    ' stores the exception.
                    Throw New Exception("Tipo " & o.GetType.ToString & " non gestito")
                End If
                sValues &= ", "
            Next
            sValues = sValues.Substring(0, sValues.Length - 2)
            i += 1
            oStreamWriter.WriteLine(sInsert & sValues & ")")
            ' i counts rows since the last GO, so a GO follows every 201 rows and keeps each batch
            ' bounded.
            If i > 200 Then
                oStreamWriter.WriteLine("GO" & Environment.NewLine)
                i = 0
            End If
        End While
        ' The reader is closed before anything else runs on poDb, since the next table's query
        ' uses the same connection.
        oDr.Close()
        WriteGo(oStreamWriter)
        ' A session allows IDENTITY_INSERT on for only one table at a time, so it is switched off
        ' before the next table.
        If bIsIdentity Then
            WriteIdentityOff("[" & poTable.Schema.Replace("]", "]]") & "].[" & poTable.Name.Replace("]", "]]") & "]", oStreamWriter)
        End If
    End Sub
End Class
