' Stand-in for the SQL Server Management Objects (SMO) that the project uses, with only the members
' it calls. Everything is read through System.Data.SqlClient from the SQL Server stand-in
' (stubs/SqlServer), with SQLite's own catalog: sqlite_master and the table_info and
' foreign_key_list pragmas of schema dbo.
Imports System.Collections.Specialized
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports Microsoft.SqlServer.Management.Common

Namespace Microsoft.SqlServer.Management.Common
    Public Class ServerConnection
        Public ReadOnly Property ConnectionString As String
        Public ReadOnly Property Login As String

        Public Sub New(ByVal serverInstance As String, ByVal userName As String, ByVal password As String)
            ConnectionString = New SqlConnectionStringBuilder With {.DataSource = serverInstance, .UserID = userName, .Password = password}.ConnectionString
            Login = userName
        End Sub

        ''' <summary>
        ''' Runs one query in a database of this server and returns all of its rows.
        ''' </summary>
        Friend Function Query(ByVal sDatabase As String, ByVal sSql As String) As List(Of Object())
            Dim oRows As New List(Of Object())
            Using oDb As New SqlConnection(New SqlConnectionStringBuilder(ConnectionString) With {.InitialCatalog = sDatabase}.ConnectionString),
                  oCmd As New SqlCommand(sSql, oDb)
                oDb.Open()
                Using oDr As SqlDataReader = oCmd.ExecuteReader()
                    While oDr.Read()
                        Dim oRow(oDr.FieldCount - 1) As Object
                        oDr.GetValues(oRow)
                        oRows.Add(oRow)
                    End While
                End Using
            End Using
            Return oRows
        End Function
    End Class
End Namespace

Namespace Microsoft.SqlServer.Management.Smo
    ''' <summary>
    ''' A list that Refresh fills again from the server.
    ''' </summary>
    Public Class SmoCollection(Of T)
        Inherits List(Of T)
        Private ReadOnly poLoad As Func(Of IEnumerable(Of T))

        Friend Sub New(ByVal oLoad As Func(Of IEnumerable(Of T)))
            poLoad = oLoad
        End Sub

        Public Sub Refresh()
            Dim oItems As List(Of T) = poLoad().ToList()
            Clear()
            AddRange(oItems)
        End Sub
    End Class

    Public Class Server
        Public ReadOnly Property ConnectionContext As ServerConnection
        Public ReadOnly Property Databases As SmoCollection(Of Database)

        Public Sub New(ByVal oConnection As ServerConnection)
            ConnectionContext = oConnection
            Databases = New SmoCollection(Of Database)(Function() From r In oConnection.Query("", "SELECT name FROM sys.databases") Select New Database(Me, CStr(r(0))))
        End Sub

        ''' <summary>
        ''' Does nothing: the stand-in reads every field when it lists.
        ''' </summary>
        Public Sub SetDefaultInitFields(ByVal oType As Type, ByVal ParamArray sFields As String())
        End Sub
    End Class

    Public Class Database
        Public ReadOnly Property Name As String
        Public ReadOnly Property Tables As SmoCollection(Of Table)
        Public ReadOnly Property Schemas As New List(Of Schema) From {New Schema}
        Public ReadOnly Property Users As New List(Of User)

        Public Sub New(ByVal oServer As Server, ByVal sName As String)
            Name = sName
            Users.Add(New User With {.Name = oServer.ConnectionContext.Login})
            Tables = New SmoCollection(Of Table)(
                Function()
                    Dim oObjects As List(Of Object()) = oServer.ConnectionContext.Query(sName, "SELECT type, name, tbl_name, sql FROM dbo.sqlite_master")
                    Dim oKeys As List(Of Object()) = oServer.ConnectionContext.Query(sName, "SELECT m.name, f.[table] FROM dbo.sqlite_master m, pragma_foreign_key_list(m.name, 'dbo') f WHERE m.type = 'table' AND f.seq = 0")
                    Return From r In oObjects Where CStr(r(0)) = "table" Select New Table(oServer.ConnectionContext, sName, CStr(r(1)), CStr(r(3)), oObjects, oKeys)
                End Function)
        End Sub
    End Class

    Public Class Table
        Private ReadOnly psSql As String
        Private ReadOnly poTriggers As New List(Of Object())
        Public ReadOnly Property Name As String
        Public ReadOnly Property Schema As String = "dbo"
        Public ReadOnly Property IsSystemObject As Boolean
        Public Property FileGroup As String = ""
        Public ReadOnly Property Columns As SmoCollection(Of Column)
        Public ReadOnly Property ForeignKeys As New List(Of ForeignKey)
        Public ReadOnly Property Indexes As New List(Of Index)

        Friend Sub New(ByVal oConnection As ServerConnection, ByVal sDatabase As String, ByVal sName As String, ByVal sSql As String, ByVal oObjects As List(Of Object()), ByVal oKeys As List(Of Object()))
            Name = sName
            psSql = sSql
            IsSystemObject = sName.StartsWith("sqlite_")
            For Each r As Object() In oObjects.Where(Function(o) CStr(o(2)) = sName And Not Convert.IsDBNull(o(3)))
                If CStr(r(0)) = "index" Then Indexes.Add(New Index With {.Name = CStr(r(1)), .Sql = CStr(r(3))})
                If CStr(r(0)) = "trigger" Then poTriggers.Add(r)
            Next
            For Each r As Object() In oKeys.Where(Function(o) CStr(o(0)) = sName)
                ForeignKeys.Add(New ForeignKey With {.ReferencedTable = CStr(r(1))})
            Next
            ' Identity: the one column of an INTEGER PRIMARY KEY.
            Columns = New SmoCollection(Of Column)(
                Function() From r In oConnection.Query(sDatabase, "SELECT m.name, p.name, upper(p.type) = 'INTEGER' AND p.pk = 1 AND (SELECT COUNT(*) FROM pragma_table_info(m.name, 'dbo') WHERE pk > 0) = 1 FROM dbo.sqlite_master m, pragma_table_info(m.name, 'dbo') p WHERE m.type = 'table' ORDER BY p.cid")
                           Where CStr(r(0)) = sName Select New Column With {.Name = CStr(r(1)), .Identity = CLng(r(2)) = 1})
        End Sub

        ''' <summary>
        ''' The CREATE statement as the server stores it, named [dbo].[name], then its indexes and
        ''' triggers as the options ask, each ending with a semicolon.
        ''' </summary>
        Public Function Script(ByVal oOptions As ScriptingOptions) As StringCollection
            Dim oScript As New StringCollection
            oScript.Add(Create(psSql, Name, oOptions) & OnFileGroup(FileGroup) & ";")
            If oOptions.Indexes Then
                For Each i As Index In Indexes
                    oScript.Add(Create(i.Sql, i.Name, oOptions) & OnFileGroup(i.FileGroup) & ";")
                Next
            End If
            If oOptions.Triggers Then
                For Each r As Object() In poTriggers
                    oScript.Add(Create(CStr(r(3)), CStr(r(1)), oOptions) & ";")
                Next
            End If
            Return oScript
        End Function

        Private Shared Function Create(ByVal sSql As String, ByVal sName As String, ByVal oOptions As ScriptingOptions) As String
            Return Regex.Replace(sSql, "^CREATE\s+((?:UNIQUE\s+)?(?:TABLE|INDEX|TRIGGER))\s+(?:IF\s+NOT\s+EXISTS\s+)?(""[^""]*""|\[[^\]]*\]|`[^`]*`|[^\s(]+)",
                                 Function(m) "CREATE " & m.Groups(1).Value & If(oOptions.IncludeIfNotExists, " IF NOT EXISTS", "") & " [dbo].[" & sName.Replace("]", "]]") & "]",
                                 RegexOptions.IgnoreCase)
        End Function

        Private Shared Function OnFileGroup(ByVal sFileGroup As String) As String
            Return If(sFileGroup = "", "", " ON [" & sFileGroup.Replace("]", "]]") & "]")
        End Function
    End Class

    Public Class Column
        Public Property Name As String
        Public Property Identity As Boolean
    End Class

    Public Class ForeignKey
        Public Property ReferencedTable As String
    End Class

    Public Class Index
        Public Property Name As String
        Public Property FileGroup As String = ""
        Friend Property Sql As String
    End Class

    Public Class Schema
        Public Function Script(ByVal oOptions As ScriptingOptions) As StringCollection
            Return New StringCollection From {"CREATE SCHEMA [dbo]"}
        End Function
    End Class

    Public Class User
        Public Property Name As String

        Public Function Script(ByVal oOptions As ScriptingOptions) As StringCollection
            Dim sName As String = "[" & Name.Replace("]", "]]") & "]"
            Return New StringCollection From {"CREATE USER " & sName & " FOR LOGIN " & sName}
        End Function
    End Class

    Public Class StoredProcedure
    End Class

    Public Class ScriptingOptions
        Public Property Triggers As Boolean
        Public Property ExtendedProperties As Boolean
        Public Property DriAll As Boolean
        Public Property NoCollation As Boolean
        Public Property IncludeIfNotExists As Boolean
        Public Property Indexes As Boolean
        Public Property PrimaryObject As Boolean
    End Class
End Namespace
