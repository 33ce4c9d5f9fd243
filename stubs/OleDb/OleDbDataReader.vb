' Stand-in for System.Data.OleDb: carries the project's Access SQL out on SQLite (Microsoft.Data.Sqlite).
Imports System.Globalization
Imports Microsoft.Data.Sqlite

''' <summary>
''' The rows of one statement, read in full when it ran, with the .NET types Access gives: Int32 for
''' Counter/Long and counts, Int16 for Integer (smallint), Single, DateTime, String, DBNull for Null.
''' </summary>
Public Class OleDbDataReader
    Friend ReadOnly names As String() = {}
    Friend ReadOnly types As Type() = {}
    Friend ReadOnly rows As New List(Of Object())
    Friend ReadOnly affected As Integer
    Private cur As Integer = -1

    ' what DDL gives: no rows, 0 affected
    Friend Sub New(affected As Integer)
        Me.affected = affected
    End Sub

    Friend Sub New(r As SqliteDataReader)
        Dim n As Integer = r.FieldCount
        ReDim names(n - 1)
        ReDim types(n - 1)
        For i As Integer = 0 To n - 1
            ' SQLite tells apart like-named columns of a parenthesised join as Name:1
            names(i) = Text.RegularExpressions.Regex.Replace(r.GetName(i), ":\d+$", "")
            types(i) = nettype(r.GetDataTypeName(i))
        Next
        ' Jet names a column that comes twice (SELECT * over a join) Table.Column
        Dim schema As DataTable = Nothing
        For i As Integer = 0 To n - 1
            Dim nm As String = names(i)
            If Array.FindAll(names, Function(x) String.Equals(x.Substring(x.IndexOf("."c) + 1), nm, StringComparison.OrdinalIgnoreCase)).Length > 1 Then
                If schema Is Nothing Then schema = r.GetSchemaTable()
                names(i) = schema.Rows(i)("BaseTableName") & "." & nm
            End If
        Next
        While r.Read()
            Dim row(n - 1) As Object
            For i As Integer = 0 To n - 1
                row(i) = fromdb(r.GetValue(i), nettype(r.GetDataTypeName(i)))
                ' a column without a declared type (an expression) takes its values' type
                If types(i) Is GetType(Object) AndAlso row(i) IsNot DBNull.Value Then types(i) = row(i).GetType
            Next
            rows.Add(row)
        End While
        affected = r.RecordsAffected
    End Sub

    Public Function Read() As Boolean
        If cur < rows.Count Then cur += 1
        Return cur < rows.Count
    End Function

    ' the rows were read in full when it ran, so closing only ends the reading
    Public Sub Close()
        cur = rows.Count
    End Sub

    ' by name: exact first, then ignoring case
    Default Public ReadOnly Property Item(name As String) As Object
        Get
            Dim i As Integer = Array.IndexOf(names, name)
            If i < 0 Then i = Array.FindIndex(names, Function(x) String.Equals(x, name, StringComparison.OrdinalIgnoreCase))
            If i < 0 Then Throw New IndexOutOfRangeException(name)
            If cur < 0 OrElse cur >= rows.Count Then Throw New InvalidOperationException("No data exists for the row/column.")
            Return rows(cur)(i)
        End Get
    End Property

    ' the .NET type for a column's declared type as jet.columntype writes it, or for an expression's
    ' value as SQLite names its type (INTEGER, REAL, TEXT)
    Friend Shared Function nettype(decl As String) As Type
        Dim d As String = If(decl, "").ToUpperInvariant
        If d = "SMALLINT" Then Return GetType(Short)
        If d = "INTEGER" Then Return GetType(Integer)
        If d = "DATETIME" Then Return GetType(DateTime)
        If d = "REAL" Then Return GetType(Single)
        If d.EndsWith("TEXT") Then Return GetType(String)
        Return GetType(Object)
    End Function

    Friend Shared Function fromdb(v As Object, t As Type) As Object
        If v Is DBNull.Value OrElse t Is GetType(Object) Then Return v
        Try
            If t Is GetType(DateTime) AndAlso TypeOf v Is String Then Return DateTime.Parse(CStr(v), CultureInfo.InvariantCulture)
            Return Convert.ChangeType(v, t, CultureInfo.InvariantCulture)
        Catch ex As Exception
            ' a value its column's type can't hold comes back as stored
            Return v
        End Try
    End Function
End Class
