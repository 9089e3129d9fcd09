Imports System.IO
Imports SqlExporter.Common
Imports SqlExporter.Common.Exceptions

Public Class ExportImportTests
    ''' <summary>
    ''' Each test wraps this array in a new ArrayList, which copies it, so a test that changes its
    ''' list leaves the array unchanged.
    ''' </summary>
    Private Shared ReadOnly BOTH As String() = {"Parent", "Child"}

    <Fact>
    Public Sub Save_WritesParentsFirst_OneInsertARow_IndexesWhenAsked_AndTheFileGroup()
        NewDatabase("shop")
        ' Indexes are on and only Parent gets a file group, so one script carries structure, data
        ' and both options.
        Dim sScript As String = File.ReadAllText(ExportScript("shop", True, New ArrayList(BOTH), New Hashtable From {{"Parent", "FG1"}}))
        ' The range runs from 0 to Child's position, so Parent's CREATE must exist and come before
        ' Child's; if Child were missing, its -1 upper bound would fail the check.
        Assert.InRange(sScript.IndexOf("CREATE TABLE IF NOT EXISTS [dbo].[Parent] ("), 0, sScript.IndexOf("CREATE TABLE IF NOT EXISTS [dbo].[Child] ("))
        ' A single quote is doubled, each CR and LF becomes CHAR() joined with +, the datetime
        ' goes through convert with style 102, the bit becomes 1 and the float 1.5; the trailing
        ' vbLf requires exactly one INSERT per line.
        Assert.Contains("INSERT INTO [dbo].[Parent] ([Id], [Name], [Born], [Active], [Score]) VALUES (1, N'O''Brien' + CHAR(13) + N'' + CHAR(10) + N'line2', convert(datetime, '2024-1-5 10:3:7', 102), 1, 1.5)" & vbLf, sScript)
        ' Every nullable column is written as NULL, while the bit is still written as 0.
        Assert.Contains("INSERT INTO [dbo].[Parent] ([Id], [Name], [Born], [Active], [Score]) VALUES (2, NULL, NULL, 0, NULL)" & vbLf, sScript)
        Assert.Contains("INSERT INTO [dbo].[Child] ([Id], [ParentId], [Note]) VALUES (1, 1, N'first')" & vbLf, sScript)
        ' The script must allow explicit values in Parent's identity column before its rows are
        ' inserted.
        Assert.Contains("SET IDENTITY_INSERT [dbo].[Parent] ON" & vbLf, sScript)
        ' The file group follows the parenthesis that closes Parent's column list.
        Assert.Contains("[Score] FLOAT) ON [FG1];", sScript)
        ' The index is placed in its table's file group as well.
        Assert.Contains("CREATE INDEX IF NOT EXISTS [dbo].[IX_Parent_Name] ON [Parent] ([Name]) ON [FG1];", sScript)

        ' This is the same database with indexes off and no file groups.
        Dim sPlain As String = File.ReadAllText(ExportScript("shop", False, New ArrayList(BOTH), New Hashtable))
        Assert.DoesNotContain("CREATE INDEX", sPlain)
        Assert.DoesNotContain("ON [FG1]", sPlain)

        ' Tables that reference each other can't be ordered, and are still written.
        Execute("cycle", "CREATE TABLE [dbo].[A] ([Id] INTEGER PRIMARY KEY, [BId] INTEGER REFERENCES [B] ([Id])); CREATE TABLE [dbo].[B] ([Id] INTEGER PRIMARY KEY, [AId] INTEGER REFERENCES [A] ([Id]));" &
                "INSERT INTO [dbo].[A] VALUES (1, NULL); INSERT INTO [dbo].[B] VALUES (1, 1);")
        ' Neither A nor B can be placed first, yet the rows of both must be written.
        Dim sCycle As String = File.ReadAllText(ExportScript("cycle", False, New ArrayList({"A", "B"}), New Hashtable))
        Assert.Contains("INSERT INTO [dbo].[A] ([Id], [BId]) VALUES (1, NULL)", sCycle)
        Assert.Contains("INSERT INTO [dbo].[B] ([Id], [AId]) VALUES (1, 1)", sCycle)
    End Sub

    <Fact>
    Public Sub DoWork_ReplaysAnExportIntoANewDatabase()
        NewDatabase("source")
        Dim sScript As String = ExportScript("source", True, New ArrayList(BOTH), New Hashtable From {{"Parent", "FG1"}})
        Using oDb = Connect("copy")
            ' No log writer is passed, so any failing batch would raise an exception.
            Call New Import(sScript, oDb).DoWork()
        End Using
        ' Rows tags each value with its type name and sorts by the first column, so equal strings
        ' mean equal values and types.
        Assert.Equal(Rows("source", "Parent"), Rows("copy", "Parent"))
        Assert.Equal(Rows("source", "Child"), Rows("copy", "Child"))
    End Sub

    <Fact>
    Public Sub DoWork_LogsAFailingBatch_OrRaisesImportExceptionWithoutALog()
        Dim sScript As String = Path.Combine(Folder, "failing.sql")
        ' The script is a single batch, closed by GO, that reads a table that doesn't exist.
        File.WriteAllText(sScript, "SELECT * FROM [dbo].[Missing]" & vbLf & "GO" & vbLf)
        Using oDb = Connect("failing"), oLog As New MemoryStream
            Dim oWriter As New StreamWriter(oLog)
            ' With a writer, the failure goes into the log; the writer must be flushed before the
            ' stream's bytes are read.
            Call New Import(sScript, oDb).DoWork(oWriter)
            oWriter.Flush()
            Assert.Contains("Missing", Text.Encoding.UTF8.GetString(oLog.ToArray()))
            ' Without a writer, the same failure is raised as ImportException.
            Assert.Throws(Of ImportException)(Sub() Call New Import(sScript, oDb).DoWork())
        End Using
    End Sub

    <Fact>
    Public Sub Export_KeepsItsErrors_ABinaryColumnAndAWrongPassword()
        Execute("blobs", "CREATE TABLE [dbo].[Files] ([Data] BLOB); INSERT INTO [dbo].[Files] VALUES (x'0102');")
        Dim oExport As New Export(LOGIN, PASSWORD, Instance, "blobs")
        oExport.msSavePath = Path.Combine(Folder, "blobs.sql")
        oExport.mbSaveData = True
        oExport.moTableExport.Add("Files")
        ' Save does not throw: the error is kept in meException and mbDone is still set.
        oExport.Save()
        Assert.True(oExport.mbDone)
        Assert.Equal("Tipo System.Byte[] non gestito", oExport.meException.Message)

        ' The constructor already connects, so a refused login sets mbDone and meException without
        ' Save being called.
        Dim oRefused As New Export(LOGIN, "wrong", Instance, "blobs")
        Assert.True(oRefused.mbDone)
        Assert.Contains("Login failed for user '" & LOGIN & "'.", oRefused.meException.Message)
    End Sub
End Class
