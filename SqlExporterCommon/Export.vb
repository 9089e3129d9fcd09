' Scripts a SQL Server database to one text file: optionally its schemas and users, then each
' selected table's structure and rows, ordered so that referenced tables come first. New opens an
' SMO view of the database and a separate SqlConnection. Save then hands each table to
' SqlExporter.Common.Table, together with that connection and the shared StreamWriter. Progress is
' published through msWhat and mnDone. Completion and failure are published through mbDone and
' meException, which New and Save set instead of letting exceptions escape.
Imports System.IO
Imports SqlExporter.Common.Exceptions
Imports System.Data.SqlClient
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common

Public Class Export
    ''' <summary>
    ''' Upper bound on ordering passes, so that a foreign key cycle cannot keep the While loop in
    ''' Save running forever.
    ''' </summary>
    Const MAX_CYCLE As Integer = 1000
    Private poServerConnection As ServerConnection
    Private poServer As Server
    Private poDatabase As Database
    Private poDb As SqlConnection
    Private Property moServerConnection() As ServerConnection
        Get
            Return poServerConnection
        End Get
        Set(ByVal Value As ServerConnection)
            poServerConnection = Value
        End Set
    End Property
    ''' <summary>
    ''' Created on first use from poServerConnection, so the connection must be set before this is
    ''' read, as New does.
    ''' </summary>
    Private ReadOnly Property moServer() As Server
        Get
            If poServer Is Nothing Then
                poServer = New Server(poServerConnection)
            End If
            Return poServer
        End Get
    End Property
    Private Property moDatabase() As Database
        Get
            Return poDatabase
        End Get
        Set(ByVal Value As Database)
            poDatabase = Value
        End Set
    End Property

    Public msSavePath As String = Nothing
    Public mbSaveStruct As Boolean = False
    Public mbSaveData As Boolean = False
    Public mbSaveUsers As Boolean = False
    Public mbNoLock As Boolean = False
    Public mbIndexes As Boolean = False
    Public mbDone As Boolean = False
    Public mnDone As Integer = 0
    Public msWhat As String = ""
    Public meException As Exception = Nothing
    Public moTableExport As New ArrayList
    Public moFileGroups As New Hashtable
    ''' <summary>
    ''' Any failure here is stored in meException with mbDone set, rather than thrown, so the caller
    ''' sees a finished, failed export.
    ''' </summary>
    Public Sub New(ByVal sUsername As String, ByVal sPassword As String, ByVal sInstance As String, ByVal sDatabase As String)
        Try
            moServerConnection = New ServerConnection(sInstance, sUsername, sPassword)
            ' Has SMO load IsSystemObject along with each stored procedure.
            moServer.SetDefaultInitFields(GetType(Microsoft.SqlServer.Management.Smo.StoredProcedure), "IsSystemObject")
            moDatabase = New Database(moServer, sDatabase)
            moDatabase.Tables.Refresh()
            ' A second, plain ADO.NET connection on the same server and database.
            ' Table.SaveData reads the rows through it, and Save closes it.
            poDb = New SqlConnection(moServerConnection.ConnectionString & ";Initial Catalog=" & sDatabase)
            poDb.Open()
        Catch exc As Exception
            mbDone = True
            meException = exc
        End Try
    End Sub
    Public Sub Save()
        ' The parameterless form needs msSavePath set first, and it passes all other option fields
        ' as they stand.
        If msSavePath Is Nothing Then Throw New ArgumentException("msSavePath must be specified before.")
        Save(msSavePath, mbSaveStruct, mbSaveData, mbSaveUsers, mbNoLock, mbIndexes, moTableExport, moFileGroups)
    End Sub
    Public Sub Save(ByVal sPath As String, ByVal bSaveStruct As Boolean, ByVal bSaveData As Boolean, ByVal bSaveUsers As Boolean, ByVal bNoLock As Boolean, ByVal bIndexes As Boolean, ByVal oTableExport As ArrayList, ByVal oFileGroups As Hashtable)
        Dim oFile As FileInfo = Nothing
        Dim oStreamWriter As StreamWriter = Nothing
        Try
            oFile = New FileInfo(sPath)
            oStreamWriter = New StreamWriter(oFile.FullName)
            Dim oDataOptions As New ScriptingOptions
            Dim oStructOptions As New ScriptingOptions
            Dim oMustDo As New Hashtable
            mnDone = 0
            msWhat = ""
            ' Structure scripts carry triggers, extended properties, keys and constraints, no
            ' collation clauses, and an existence check, so rerunning them skips tables already
            ' present.
            oStructOptions.Triggers = True
            oStructOptions.ExtendedProperties = True
            oStructOptions.DriAll = True
            oStructOptions.NoCollation = True
            oStructOptions.IncludeIfNotExists = True
            oStructOptions.Indexes = bIndexes
            oDataOptions.ExtendedProperties = True
            oDataOptions.PrimaryObject = True
            If bSaveUsers Then
                msWhat = "Users"
                For Each oSchema As Schema In moDatabase.Schemas
                    For Each sSchema As String In oSchema.Script(oDataOptions)
                        oStreamWriter.WriteLine(sSchema)
                    Next
                Next
                For Each oUser As User In moDatabase.Users
                    For Each sUser As String In oUser.Script(oDataOptions)
                        oStreamWriter.WriteLine(sUser)
                    Next
                Next
            End If
            If bSaveData Or bSaveStruct Then
                msWhat = "Structure and data, preparing"
                ' nMax counts the tables to order, meaning non-system tables other than
                ' dtproperties. Tables with no foreign keys go straight into oMustDo.
                Dim nMax As Integer = 0
                For Each oTable As Microsoft.SqlServer.Management.Smo.Table In moDatabase.Tables
                    If Not oTable.IsSystemObject And oTable.Name <> "dtproperties" Then
                        If oTable.ForeignKeys.Count = 0 Then
                            oMustDo.Add(oTable.Name, oTable)
                        End If
                        nMax += 1
                    End If
                Next
                Dim sTables(nMax - 1) As String
                Dim i As Integer = 0
                Dim oT As DictionaryEntry
                ' oMustDo now holds only the tables without foreign keys, which head the order. A
                ' Hashtable gives no fixed order among them.
                For Each oT In oMustDo
                    sTables(i) = oT.Key
                    i += 1
                Next
                Dim nCycle As Integer
                nCycle = 0
                ' Each pass places every remaining table whose referenced tables are all placed,
                ' ignoring self-references. For example, with A free, B referencing A and C
                ' referencing B, A starts the list. If C is enumerated before B, one pass places B
                ' and the next places C.
                While oMustDo.Count < nMax And nCycle < MAX_CYCLE
                    For Each oTable As Microsoft.SqlServer.Management.Smo.Table In moDatabase.Tables
                        If Not oTable.IsSystemObject And oTable.Name <> "dtproperties" And Not oMustDo.Contains(oTable.Name) Then
                            Dim bTrouve As Boolean = True
                            For Each oForeignKey As Microsoft.SqlServer.Management.Smo.ForeignKey In oTable.ForeignKeys
                                If oForeignKey.ReferencedTable <> oTable.Name Then
                                    bTrouve = oMustDo.Contains(oForeignKey.ReferencedTable)
                                    If Not bTrouve Then
                                        Exit For
                                    End If
                                End If
                            Next
                            If bTrouve Then
                                oMustDo.Add(oTable.Name, oTable)
                                sTables(i) = oTable.Name
                                i += 1
                            End If
                        End If
                    Next
                    nCycle += 1
                End While
                ' Tables in a cycle are never placed above. They follow the others, so that
                ' they are still written.
                For Each oTable As Microsoft.SqlServer.Management.Smo.Table In moDatabase.Tables
                    If Not oTable.IsSystemObject And oTable.Name <> "dtproperties" And Not oMustDo.Contains(oTable.Name) Then
                        oMustDo.Add(oTable.Name, oTable)
                        sTables(i) = oTable.Name
                        i += 1
                    End If
                Next
                mnDone = 0
                msWhat = "Structure and data, writing"
                For i = 0 To sTables.Length - 1
                    ' Percentage of tables started, taken before table i is written. For example,
                    ' i = 3 of 10 gives 30.
                    mnDone = CInt(100 * i / sTables.Length)
                    ' Only tables named in oTableExport are written. Each gets its filegroup from
                    ' oFileGroups, or an empty string, which leaves the filegroup unchanged.
                    If oTableExport.Contains(sTables(i)) Then
                        Dim sFileGroup As String = ""
                        If oFileGroups.ContainsKey(sTables(i)) Then
                            sFileGroup = oFileGroups(sTables(i))
                        End If
                        ' Each table is scripted through SqlExporter.Common.Table, structure
                        ' before data, so the file creates a table before inserting into it.
                        With New SqlExporter.Common.Table(DirectCast(oMustDo(sTables(i)), Microsoft.SqlServer.Management.Smo.Table), poDb)
                            If bSaveStruct Then
                                .SaveStructure(oStructOptions, oStreamWriter, sFileGroup)
                            End If
                            If bSaveData Then
                                .SaveData(bNoLock, oStreamWriter)
                            End If
                        End With
                    End If
                Next
            End If
        Catch exc As Exception
            ' The exception is kept for the caller instead of being rethrown.
            meException = exc
        Finally
            ' Runs even after an exception, so the file and the connection are closed and
            ' mbDone is always set.
            If oStreamWriter IsNot Nothing Then oStreamWriter.Close()
            If poDb IsNot Nothing Then poDb.Close()
            mbDone = True

        End Try
    End Sub
End Class
