' Stand-in for System.Data.OleDb: carries the project's Access SQL out on SQLite (Microsoft.Data.Sqlite).

''' <summary>
''' One Access statement, or a saved query run by name (CommandType.StoredProcedure). Parameters
''' bind by position, in the order the query's parameters first appear; their names don't matter.
''' </summary>
Public Class OleDbCommand
    Private ReadOnly cmdtext As String
    Private ReadOnly cn As OleDbConnection

    Public Property CommandType As Global.System.Data.CommandType = Global.System.Data.CommandType.Text
    Public ReadOnly Property Parameters As New OleDbParameterCollection

    Public Sub New()
    End Sub

    Public Sub New(cmdText As String, connection As OleDbConnection)
        Me.cmdtext = cmdText
        Me.cn = connection
    End Sub

    ' DDL gives 0, other statements the rows they matched
    Public Function ExecuteNonQuery() As Integer
        Return run().affected
    End Function

    ' Every row is read at once, so a reader left open never holds SQLite up
    Public Function ExecuteReader() As OleDbDataReader
        Return run()
    End Function

    Private Function run() As OleDbDataReader
        If cn Is Nothing Then Throw New InvalidOperationException("The command has no connection.")
        Return cn.run(cmdtext, CommandType, Parameters.values)
    End Function
End Class

Public Class OleDbParameterCollection
    Friend ReadOnly items As New List(Of OleDbParameter)

    Public Function AddWithValue(parameterName As String, value As Object) As OleDbParameter
        Dim p As New OleDbParameter With {.ParameterName = parameterName, .Value = value}
        items.Add(p)
        Return p
    End Function

    Public Sub Clear()
        items.Clear()
    End Sub

    Friend Function values() As List(Of Object)
        Dim v As New List(Of Object)
        For Each p In items
            ' like Jet, a parameter given no value at all can't run
            If p.Value Is Nothing Then Throw New InvalidOperationException("Parameter " & p.ParameterName & " has no default value.")
            v.Add(p.Value)
        Next
        Return v
    End Function
End Class

Public Class OleDbParameter
    Public Property ParameterName As String
    Public Property Value As Object
End Class
