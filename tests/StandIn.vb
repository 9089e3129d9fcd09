Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' Starts the SQL Server stand-in once, on a free port over a new data folder, and builds the
''' databases that the tests export and import.
''' </summary>
Public Module StandIn
    Public Const LOGIN As String = "exporter"
    Public Const PASSWORD As String = "s3cret"
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "sqlexporter-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Instance As String = "127.0.0.1," & SqlServerStandIn.SqlServer.Start(0, Folder, LOGIN, PASSWORD)

    ''' <summary>
    ''' A parent and a child table (created first, with a foreign key), identity columns, an
    ''' index, text with a quote and a line break, a NULL, a datetime, a bit and a float.
    ''' </summary>
    Public Sub NewDatabase(ByVal sDatabase As String)
        Execute(sDatabase, "CREATE TABLE [dbo].[Child] ([Id] INTEGER PRIMARY KEY, [ParentId] INTEGER REFERENCES [Parent] ([Id]), [Note] NVARCHAR(50));" & vbLf &
                "CREATE TABLE [dbo].[Parent] ([Id] INTEGER PRIMARY KEY, [Name] NVARCHAR(50), [Born] DATETIME, [Active] BIT, [Score] FLOAT);" & vbLf &
                "CREATE INDEX [dbo].[IX_Parent_Name] ON [Parent] ([Name]);" & vbLf &
                "INSERT INTO [dbo].[Parent] VALUES (1, 'O''Brien' || CHAR(13) || CHAR(10) || 'line2', '2024-01-05 10:03:07', 1, 1.5), (2, NULL, NULL, 0, NULL);" & vbLf &
                "INSERT INTO [dbo].[Child] VALUES (1, 1, 'first');")
    End Sub

    Public Function Connect(ByVal sDatabase As String) As SqlConnection
        Return New SqlConnection(New SqlConnectionStringBuilder With {.DataSource = Instance, .UserID = LOGIN, .Password = PASSWORD, .InitialCatalog = sDatabase}.ConnectionString)
    End Function

    Public Sub Execute(ByVal sDatabase As String, ByVal sSql As String)
        Using oDb As SqlConnection = Connect(sDatabase), oCmd As New SqlCommand(sSql, oDb)
            oDb.Open()
            oCmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Every row of a table, each value with its type, one line a row.
    ''' </summary>
    Public Function Rows(ByVal sDatabase As String, ByVal sTable As String) As String
        Dim sRows As String = ""
        Using oDb As SqlConnection = Connect(sDatabase), oCmd As New SqlCommand("SELECT * FROM [dbo].[" & sTable & "] ORDER BY 1", oDb)
            oDb.Open()
            Using oDr As SqlDataReader = oCmd.ExecuteReader()
                While oDr.Read()
                    For i As Integer = 0 To oDr.FieldCount - 1
                        sRows &= oDr(i).GetType().Name & ":" & oDr(i).ToString() & "|"
                    Next
                    sRows &= vbLf
                End While
            End Using
        End Using
        Return sRows
    End Function

    ''' <summary>
    ''' Exports structure and data as the window's worker does, and returns the script's path.
    ''' </summary>
    Public Function ExportScript(ByVal sDatabase As String, ByVal bIndexes As Boolean, ByVal oTables As ArrayList, ByVal oFileGroups As Hashtable) As String
        Dim oExport As New SqlExporter.Common.Export(LOGIN, PASSWORD, Instance, sDatabase)
        Assert.Null(oExport.meException)
        oExport.msSavePath = Path.Combine(Folder, sDatabase & Guid.NewGuid().ToString("N") & ".sql")
        oExport.mbSaveStruct = True
        oExport.mbSaveData = True
        oExport.mbIndexes = bIndexes
        oExport.mbNoLock = True
        oExport.moTableExport = oTables
        oExport.moFileGroups = oFileGroups
        oExport.Save()
        Assert.Null(oExport.meException)
        Return oExport.msSavePath
    End Function
End Module
