' Replays a script written by Export, running it batch by batch over the given SqlConnection,
' which it opens if closed.
Option Strict On
Imports SqlExporter.Common.Exceptions
Imports System.Data.SqlClient
Imports System.IO
Public Class Import
    Private psFile As String
    Private poDb As SqlConnection
    Public Sub New(ByVal sFile As String, ByVal oDb As SqlConnection)
        psFile = sFile
        poDb = oDb
    End Sub
    Public Sub DoWork(Optional ByVal oLog As StreamWriter = Nothing)
        ' Using closes the file even when a failed batch raises ImportException.
        Using oSR As New System.IO.StreamReader(psFile)
            Dim s As String = ""
            While Not oSR.EndOfStream
                Dim s1 As String = oSR.ReadLine()
                ' Lines are gathered until one reads exactly GO, which sends the gathered text as
                ' one batch. Lines after the last GO are never run.
                If s1 = "GO" Then
                    Try
                        If poDb.State = ConnectionState.Closed Then poDb.Open()
                        Dim oCmd As New SqlCommand(s, poDb)
                        oCmd.ExecuteNonQuery()
                    Catch exc As Exception
                        ' With a log, a failed batch is recorded and the import goes on. Without
                        ' one, it stops with an ImportException.
                        If oLog IsNot Nothing Then
                            oLog.WriteLine(exc.Message)
                        Else
                            Throw New ImportException(exc.Message)
                        End If
                    Finally
                        s = ""
                    End Try
                Else
                    s &= s1 & Environment.NewLine
                End If
            End While
        End Using
    End Sub
End Class
