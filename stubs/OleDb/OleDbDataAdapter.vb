' Stand-in for System.Data.OleDb: carries the project's Access SQL out on SQLite (Microsoft.Data.Sqlite).

''' <summary>
''' Fills a DataSet table from one SELECT, with Access's column names and types.
''' </summary>
Public Class OleDbDataAdapter
    Private ReadOnly sql As String
    Private ReadOnly cn As OleDbConnection

    Public Sub New(selectCommandText As String, selectConnection As OleDbConnection)
        sql = selectCommandText
        cn = selectConnection
    End Sub

    ' adds the rows to srcTable, creating it or its missing columns; gives the rows added
    Public Function Fill(dataSet As DataSet, srcTable As String) As Integer
        Dim r As OleDbDataReader = cn.run(sql, CommandType.Text, New List(Of Object))
        Dim dt As DataTable = dataSet.Tables(srcTable)
        If dt Is Nothing Then dt = dataSet.Tables.Add(srcTable)
        For i As Integer = 0 To r.names.Length - 1
            If Not dt.Columns.Contains(r.names(i)) Then dt.Columns.Add(r.names(i), r.types(i))
        Next
        For Each row In r.rows
            Dim dr As DataRow = dt.NewRow
            For i As Integer = 0 To r.names.Length - 1
                dr(r.names(i)) = row(i)
            Next
            dt.Rows.Add(dr)
        Next
        Return r.rows.Count
    End Function
End Class
