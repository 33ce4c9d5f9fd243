' Stand-in for System.Data.OleDb: carries the project's Access SQL out on SQLite (Microsoft.Data.Sqlite).
Imports System.Data.Common
Imports Microsoft.Data.Sqlite

''' <summary>
''' The Access database file named by Data Source, held as an SQLite file at that path (created when
''' it does not exist yet).
''' </summary>
Public Class OleDbConnection
    Public Property ConnectionString As String = ""

    Friend db As SqliteConnection
    ' Access SQL already turned into SQLite, by statement text; any DDL empties it
    Friend ReadOnly cache As New Dictionary(Of String, jet.translated)

    Public Sub Open()
        If db IsNot Nothing Then Throw New InvalidOperationException("The connection was not closed. The connection's current state is open.")
        Dim csb As New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
        Dim path As Object = Nothing
        If Not csb.TryGetValue("Data Source", path) OrElse CStr(path).Trim = "" Then
            Throw New InvalidOperationException("The connection string names no Data Source.")
        End If
        Dim lite As New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = CStr(path).Trim, .Pooling = False}.ToString)
        lite.Open()
        jet.prepare(lite)
        db = lite
    End Sub

    Public Sub Close()
        If db IsNot Nothing Then db.Dispose()
        db = Nothing
        cache.Clear()
    End Sub

    ' Runs one Access statement, or the saved query of that name, with its values given by position.
    Friend Function run(sql As String, type As Global.System.Data.CommandType, values As List(Of Object)) As OleDbDataReader
        If db Is Nothing Then Throw New InvalidOperationException("The connection is not open.")
        If type = Global.System.Data.CommandType.StoredProcedure Then sql = jet.querytext(db, sql)
        Return jet.run(Me, sql, values)
    End Function
End Class
