' Writes the fixed lines that frame each table's section in the export script: marker comments, GO
' batch separators and IDENTITY_INSERT switches.
Option Strict On
Imports System.IO
Public Module Functions
    Private Const PRE_COMMENT As String = "-- BEGIN WRITE --"
    Private Const POST_COMMENT As String = "-- END WRITE --"
    Private Const LINE_COMMENT As String = "----------------------------------------------------------------------"
    Public Sub WriteBegin(ByVal sTableName As String, ByVal oStreamWriter As StreamWriter)
        oStreamWriter.WriteLine(LINE_COMMENT)
        oStreamWriter.WriteLine(PRE_COMMENT & " Start table " & sTableName)
    End Sub
    Public Sub WriteEnd(ByVal sTableName As String, ByVal oStreamWriter As StreamWriter)
        ' GO on a line of its own is what Import.DoWork splits batches on, so each table's
        ' structure runs as a separate batch.
        oStreamWriter.WriteLine("GO")
        oStreamWriter.WriteLine(POST_COMMENT & " Finish table " & sTableName)
        oStreamWriter.WriteLine(LINE_COMMENT)
        oStreamWriter.WriteLine()
    End Sub

    ''' <summary>
    ''' The table name is written exactly as given, so the caller brackets it.
    ''' </summary>
    Public Sub WriteIdentityOff(ByVal sTableName As String, ByVal oStreamWriter As StreamWriter)
        oStreamWriter.WriteLine("SET IDENTITY_INSERT " + sTableName + " OFF")
    End Sub
    Public Sub WriteIdentityOn(ByVal sTableName As String, ByVal oStreamWriter As StreamWriter)
        ' Lets rows with explicit identity values be inserted. WriteIdentityOff reverses it after
        ' the table's data.
        oStreamWriter.WriteLine("SET IDENTITY_INSERT " + sTableName + " ON")
    End Sub
    Public Sub WriteGo(ByVal oStreamWriter As StreamWriter)
        oStreamWriter.WriteLine("GO")
    End Sub
End Module
