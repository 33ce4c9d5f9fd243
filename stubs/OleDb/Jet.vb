' Stand-in for System.Data.OleDb: carries the project's Access SQL out on SQLite (Microsoft.Data.Sqlite).
Imports System.Globalization
Imports System.Text
Imports Microsoft.Data.Sqlite

''' <summary>
''' Access (Jet) SQL on SQLite. Saved queries are kept in the table MSysQueries, named relationships
''' in MSysRelationships and enforced by triggers; Jet column types become SQLite declared types that
''' OleDbDataReader maps back to Access's .NET types. Statements are tokenised, so string literals
''' and bracketed names are never taken apart.
''' </summary>
Friend Module jet
    Friend Const datefmt As String = "yyyy-MM-dd HH:mm:ss"

    Friend Enum tk
        word
        bracket
        str
        num
        sym
        raw         ' SQLite text the translation puts in
    End Enum

    Friend Class token
        Public kind As tk
        Public text As String
        Public pos As Integer

        Public Sub New(kind As tk, text As String, pos As Integer)
            Me.kind = kind
            Me.text = text
            Me.pos = pos
        End Sub

        Public Function isw(w As String) As Boolean
            Return kind = tk.word AndAlso String.Equals(text, w, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Function iss(s As String) As Boolean
            Return kind = tk.sym AndAlso text = s
        End Function

        Public Function isname() As Boolean
            Return kind = tk.word OrElse kind = tk.bracket
        End Function
    End Class

    ' a statement ready for SQLite, with its Access parameter names in binding order
    Friend Class translated
        Public sql As String
        Public params As New List(Of String)
    End Class

    Private Class relation
        Public name, table, reftable As String
        Public cols As New List(Of String)
        Public refcols As New List(Of String)
    End Class

    ''' <summary>
    ''' TOP is not in this set, so in SELECT TOP n it is taken for an Access parameter name and
    ''' bound to a value, whereas Jet reads SELECT TOP n as a limit on the rows returned.
    ''' </summary>
    Private ReadOnly keywords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "DISTINCT", "ALL", "FROM", "WHERE", "AND", "OR", "NOT", "NULL", "IS", "IN", "LIKE", "BETWEEN",
        "ORDER", "BY", "ASC", "DESC", "GROUP", "HAVING", "INNER", "LEFT", "RIGHT", "OUTER", "JOIN", "ON", "AS",
        "INSERT", "INTO", "VALUES", "UPDATE", "SET", "DELETE", "UNION", "EXISTS"}

    Friend Function tokenize(sql As String) As List(Of token)
        Dim toks As New List(Of token)
        Dim i As Integer = 0
        While i < sql.Length
            Dim c As Char = sql(i)
            Dim st As Integer = i
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "["c Then
                Dim e As Integer = sql.IndexOf("]"c, i + 1)
                If e < 0 Then Throw New InvalidOperationException("Syntax error: no closing ] in " & sql)
                toks.Add(New token(tk.bracket, sql.Substring(i + 1, e - i - 1), st))
                i = e + 1
            ElseIf c = "'"c OrElse c = """"c Then
                ' a string literal; Jet takes double quotes too, and a doubled quote inside
                Dim sb As New StringBuilder
                i += 1
                Do
                    If i >= sql.Length Then Throw New InvalidOperationException("Syntax error: unterminated string in " & sql)
                    If sql(i) = c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = c Then
                        sb.Append(c)
                        i += 2
                    ElseIf sql(i) = c Then
                        i += 1
                        Exit Do
                    Else
                        sb.Append(sql(i))
                        i += 1
                    End If
                Loop
                toks.Add(New token(tk.str, sb.ToString, st))
            ElseIf Char.IsLetterOrDigit(c) OrElse c = "_"c Then
                While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse
                                               (Char.IsDigit(c) AndAlso sql(i) = "."c))
                    i += 1
                End While
                toks.Add(New token(If(Char.IsDigit(c), tk.num, tk.word), sql.Substring(st, i - st), st))
            Else
                Dim two As String = If(i + 1 < sql.Length, sql.Substring(i, 2), "")
                If two = "<>" OrElse two = "<=" OrElse two = ">=" Then
                    toks.Add(New token(tk.sym, two, st))
                    i += 2
                Else
                    toks.Add(New token(tk.sym, c.ToString, st))
                    i += 1
                End If
            End If
        End While
        Return toks
    End Function

    Private Function render(t As token) As String
        Select Case t.kind
            Case tk.bracket
                Return "[" & t.text & "]"
            Case tk.str
                Return "'" & t.text.Replace("'", "''") & "'"
            Case Else
                Return t.text
        End Select
    End Function

    Friend Function emit(toks As IEnumerable(Of token)) As String
        Dim sb As New StringBuilder
        Dim prev As token = Nothing
        For Each t In toks
            If prev IsNot Nothing AndAlso Not t.iss(".") AndAlso Not prev.iss(".") Then sb.Append(" "c)
            sb.Append(render(t))
            prev = t
        Next
        Return sb.ToString
    End Function

    Private Function q(name As String) As String
        Return "[" & name & "]"
    End Function

    ' ---------- SQLite helpers ----------

    Private Function exec(db As SqliteConnection, sql As String, ParamArray args() As Object) As Integer
        Using cmd As SqliteCommand = db.CreateCommand()
            cmd.CommandText = sql
            For k As Integer = 0 To args.Length - 1
                cmd.Parameters.AddWithValue("@p" & k, args(k))
            Next
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Private Function query(db As SqliteConnection, sql As String, ParamArray args() As Object) As List(Of Object())
        Dim rows As New List(Of Object())
        Using cmd As SqliteCommand = db.CreateCommand()
            cmd.CommandText = sql
            For k As Integer = 0 To args.Length - 1
                cmd.Parameters.AddWithValue("@p" & k, args(k))
            Next
            Using r As SqliteDataReader = cmd.ExecuteReader()
                While r.Read()
                    Dim row(r.FieldCount - 1) As Object
                    r.GetValues(row)
                    rows.Add(row)
                End While
            End Using
        End Using
        Return rows
    End Function

    ' the hidden tables that hold saved queries and named relationships
    Friend Sub prepare(db As SqliteConnection)
        ' no wait for the disk after each statement, as the statements run one by one
        exec(db, "PRAGMA synchronous = OFF")
        ' no automatic index, so a query that gives no order returns rows in stored order, as Jet does
        exec(db, "PRAGMA automatic_index = OFF")
        exec(db, "CREATE TABLE IF NOT EXISTS MSysQueries (Name TEXT COLLATE NOCASE PRIMARY KEY, Body TEXT)")
        exec(db, "CREATE TABLE IF NOT EXISTS MSysRelationships (Name TEXT COLLATE NOCASE PRIMARY KEY, " &
                 "TableName TEXT COLLATE NOCASE, Cols TEXT, RefTable TEXT COLLATE NOCASE, RefCols TEXT)")
    End Sub

    Private Function tablenames(db As SqliteConnection) As HashSet(Of String)
        Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each row In query(db, "SELECT name FROM sqlite_master WHERE type = 'table'")
            names.Add(CStr(row(0)))
        Next
        Return names
    End Function

    ' the columns of a table; pk gives only its primary key's, in key order
    Private Function columnsof(db As SqliteConnection, table As String, Optional pk As Boolean = False) As List(Of String)
        Dim rows As List(Of Object()) = query(db, "SELECT name, pk FROM pragma_table_info(@p0) ORDER BY pk", table)
        Return rows.Where(Function(r) Not pk OrElse CLng(r(1)) > 0).Select(Function(r) CStr(r(0))).ToList
    End Function

    ' ---------- running a statement ----------

    Friend Function querytext(db As SqliteConnection, name As String) As String
        Dim rows As List(Of Object()) = query(db, "SELECT Body FROM MSysQueries WHERE Name = @p0", name.Trim)
        If rows.Count = 0 Then Throw New InvalidOperationException("The Microsoft Access database engine cannot find the input table or query '" & name.Trim & "'.")
        Return CStr(rows(0)(0))
    End Function

    Friend Function run(cn As OleDbConnection, sql As String, values As List(Of Object)) As OleDbDataReader
        Dim db As SqliteConnection = cn.db
        Dim toks As List(Of token) = tokenize(sql)
        If toks.Count > 0 AndAlso toks(toks.Count - 1).iss(";") Then toks.RemoveAt(toks.Count - 1)
        If toks.Count < 2 Then Throw New InvalidOperationException("Invalid SQL statement: " & sql)
        If toks(0).isw("CREATE") OrElse toks(0).isw("DROP") OrElse toks(0).isw("ALTER") Then
            cn.cache.Clear()
            Dim what As String = toks(0).text.ToUpperInvariant & " " & toks(1).text.ToUpperInvariant
            Select Case what
                Case "CREATE PROCEDURE"
                    Dim a As Integer = toks.FindIndex(3, Function(t) t.isw("AS"))
                    If a < 0 OrElse a + 1 >= toks.Count Then Throw New InvalidOperationException("Syntax error in CREATE PROCEDURE: " & sql)
                    If query(db, "SELECT 1 FROM MSysQueries WHERE Name = @p0", toks(2).text).Count > 0 Then
                        Throw New InvalidOperationException("Object '" & toks(2).text & "' already exists.")
                    End If
                    exec(db, "INSERT INTO MSysQueries (Name, Body) VALUES (@p0, @p1)", toks(2).text, sql.Substring(toks(a + 1).pos).Trim)
                Case "DROP PROCEDURE"
                    If exec(db, "DELETE FROM MSysQueries WHERE Name = @p0", toks(2).text) = 0 Then
                        Throw New InvalidOperationException("The Microsoft Access database engine cannot find the input table or query '" & toks(2).text & "'.")
                    End If
                Case "CREATE TABLE"
                    createtable(db, toks)
                Case "DROP TABLE"
                    Dim rels As List(Of Object()) = query(db, "SELECT Name FROM MSysRelationships WHERE TableName = @p0 OR RefTable = @p0", toks(2).text)
                    If rels.Count > 0 Then Throw New InvalidOperationException("Cannot delete a table that participates in one or more relationships (" & CStr(rels(0)(0)) & ").")
                    exec(db, "DROP TABLE " & q(toks(2).text))
                Case "ALTER TABLE"
                    altertable(db, toks)
                Case Else
                    ' Only the five forms above are carried out. CREATE INDEX, DROP INDEX, CREATE
                    ' VIEW and other DDL that Jet accepts throw NotSupportedException here.
                    Throw New NotSupportedException("The OleDb stand-in does not carry out: " & sql)
            End Select
            Return New OleDbDataReader(0)
        End If

        Dim tr As translated = Nothing
        If Not cn.cache.TryGetValue(sql, tr) Then
            tr = translate(db, toks)
            cn.cache(sql) = tr
        End If
        If values.Count < tr.params.Count Then Throw New InvalidOperationException("No value given for one or more required parameters.")
        Using cmd As SqliteCommand = db.CreateCommand()
            cmd.CommandText = tr.sql
            For k As Integer = 0 To tr.params.Count - 1
                Dim v As Object = values(k)
                ' dates as sortable text
                If TypeOf v Is DateTime Then v = CDate(v).ToString(datefmt, CultureInfo.InvariantCulture)
                cmd.Parameters.AddWithValue("@p" & k, v)
            Next
            Using r As SqliteDataReader = cmd.ExecuteReader()
                Return New OleDbDataReader(r)
            End Using
        End Using
    End Function

    ' ---------- DML and SELECT ----------

    Friend Function translate(db As SqliteConnection, toks As List(Of token)) As translated
        Dim res As New translated
        ' DELETE * FROM t / DELETE t.* FROM t  ->  DELETE FROM t
        If toks(0).isw("DELETE") Then
            Dim f As Integer = toks.FindIndex(Function(t) t.isw("FROM"))
            If f > 1 Then toks.RemoveRange(1, f - 1)
        End If
        ' UPDATE t SET t.col = ...  ->  SET col = ...
        If toks(0).isw("UPDATE") Then
            Dim s As Integer = toks.FindIndex(Function(t) t.isw("SET"))
            Dim depth As Integer = 0
            Dim i As Integer = s
            While s > 0 AndAlso i < toks.Count AndAlso Not (depth = 0 AndAlso toks(i).isw("WHERE"))
                If toks(i).iss("(") Then depth += 1
                If toks(i).iss(")") Then depth -= 1
                If depth = 0 AndAlso (i = s OrElse toks(i).iss(",")) AndAlso i + 3 < toks.Count AndAlso toks(i + 2).iss(".") Then toks.RemoveRange(i + 1, 2)
                i += 1
            End While
        End If

        aliascolumns(toks)

        ' names that are no parameter: the tables in the statement, their columns and the aliases
        Dim tables As HashSet(Of String) = tablenames(db)
        Dim known As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To toks.Count - 1
            If toks(i).isname AndAlso tables.Contains(toks(i).text) Then
                known.Add(toks(i).text)
                If seen.Add(toks(i).text) Then known.UnionWith(columnsof(db, toks(i).text))
                If i + 1 < toks.Count AndAlso toks(i + 1).kind = tk.word AndAlso Not keywords.Contains(toks(i + 1).text) Then known.Add(toks(i + 1).text)
            ElseIf toks(i).isw("AS") AndAlso i + 1 < toks.Count AndAlso toks(i + 1).isname Then
                known.Add(toks(i + 1).text)
            End If
        Next

        ' an Access parameter: a name that is nothing else (no function, keyword, table, column or alias);
        ' bound in order of first appearance
        Dim outt As New List(Of token)
        For i As Integer = 0 To toks.Count - 1
            Dim t As token = toks(i)
            Dim nxt As token = If(i + 1 < toks.Count, toks(i + 1), Nothing)
            Dim dotted As Boolean = (i > 0 AndAlso toks(i - 1).iss(".")) OrElse (nxt IsNot Nothing AndAlso nxt.iss("."))
            ' A word followed by ( is passed on unchanged as a function call. A Jet function that
            ' SQLite lacks, such as Nz, therefore fails when SQLite prepares the statement,
            ' whereas Jet evaluates it.
            Dim func As Boolean = t.kind = tk.word AndAlso nxt IsNot Nothing AndAlso nxt.iss("(")
            If t.isname AndAlso Not dotted AndAlso Not func AndAlso Not known.Contains(t.text) AndAlso
               (t.kind = tk.bracket OrElse Not keywords.Contains(t.text)) Then
                Dim k As Integer = res.params.FindIndex(Function(p) String.Equals(p, t.text, StringComparison.OrdinalIgnoreCase))
                If k < 0 Then
                    res.params.Add(t.text)
                    k = res.params.Count - 1
                End If
                t = New token(tk.raw, "@p" & k & " COLLATE NOCASE", t.pos)   ' Jet compares text ignoring case
            End If
            outt.Add(t)
        Next
        res.sql = emit(outt)
        Return res
    End Function

    ' A table.column in a select list gets the column's name as alias, as Access names it: SQLite would
    ' call a column of a parenthesised join Name:1, and matches a UNION's ORDER BY only by alias.
    Private Sub aliascolumns(toks As List(Of token))
        Dim i As Integer = 0
        While i < toks.Count
            If Not toks(i).isw("SELECT") Then
                i += 1
                Continue While
            End If
            i += 1
            If i < toks.Count AndAlso (toks(i).isw("DISTINCT") OrElse toks(i).isw("ALL")) Then i += 1
            Dim start As Integer = i
            Dim depth As Integer = 0
            Do
                If i = toks.Count OrElse (depth = 0 AndAlso (toks(i).iss(",") OrElse toks(i).iss(")") OrElse toks(i).iss(";") OrElse
                                                            toks(i).isw("FROM") OrElse toks(i).isw("UNION"))) Then
                    Dim n As Integer = i - start
                    If n = 3 AndAlso toks(start).isname AndAlso toks(start + 1).iss(".") AndAlso toks(start + 2).isname Then
                        toks.InsertRange(i, {New token(tk.word, "AS", -1), New token(tk.bracket, toks(i - 1).text, -1)})
                        i += 2
                    End If
                    If i = toks.Count OrElse Not toks(i).iss(",") Then Exit Do
                    start = i + 1
                ElseIf toks(i).iss("(") Then
                    depth += 1
                ElseIf toks(i).iss(")") Then
                    depth -= 1
                End If
                i += 1
            Loop
        End While
    End Sub

    ' ---------- DDL ----------

    ' the items of a parenthesised list that starts after the "(" at start, split at its top-level commas
    Private Function splitlist(toks As List(Of token), start As Integer) As List(Of List(Of token))
        Dim items As New List(Of List(Of token)) From {New List(Of token)}
        Dim depth As Integer = 0
        For i As Integer = start To toks.Count - 1
            Dim t As token = toks(i)
            If t.iss(")") AndAlso depth = 0 Then Return items
            If t.iss("(") Then depth += 1
            If t.iss(")") Then depth -= 1
            If t.iss(",") AndAlso depth = 0 Then
                items.Add(New List(Of token))
            Else
                items(items.Count - 1).Add(t)
            End If
        Next
        Throw New InvalidOperationException("Syntax error: missing ) in " & emit(toks))
    End Function

    ' the names of "( a, b )" at toks(i), moving i past it
    Private Function namelist(toks As List(Of token), ByRef i As Integer) As List(Of String)
        Dim names As List(Of String) = splitlist(toks, i + 1).Select(Function(it) it(0).text).ToList
        i = toks.FindIndex(i, Function(t) t.iss(")")) + 1
        Return names
    End Function

    ' Jet column type -> SQLite declared type that OleDbDataReader.nettype maps back; text compares
    ' ignoring case, as in Jet
    Private Function columntype(jettype As String, size As String) As String
        Select Case jettype.ToUpperInvariant
            Case "COUNTER"
                ' A Counter here is always the table's primary key, which Jet does not require. A
                ' table with a Counter beside another PRIMARY KEY column or constraint is refused
                ' by SQLite, while Jet creates it.
                Return "INTEGER PRIMARY KEY AUTOINCREMENT"
            Case "TEXT"
                Return "TEXT" & size & " COLLATE NOCASE"
            Case "MEMO"
                Return "LONGTEXT COLLATE NOCASE"
            Case "SMALLINT", "SHORT"
                Return "SMALLINT"
            Case "INTEGER", "LONG"
                Return "INTEGER"
            Case "SINGLE", "REAL"
                Return "REAL"
            Case "DATE", "DATETIME"
                Return "DATETIME"
            Case Else
                ' Jet also accepts types such as DOUBLE, CURRENCY, BIT and BYTE; any type not
                ' listed above throws NotSupportedException here.
                Throw New NotSupportedException("The OleDb stand-in has no field type " & jettype)
        End Select
    End Function

    ' CREATE TABLE t (col type[(size)] [NOT NULL] [PRIMARY KEY], ..., CONSTRAINT n FOREIGN KEY (col) REFERENCES p)
    Private Sub createtable(db As SqliteConnection, toks As List(Of token))
        Dim table As String = toks(2).text
        If Not toks(3).iss("(") Then Throw New InvalidOperationException("Syntax error in CREATE TABLE statement.")
        Dim defs As New List(Of String)
        Dim rels As New List(Of relation)
        For Each item In splitlist(toks, 4)
            If item(0).isw("CONSTRAINT") AndAlso item(2).isw("FOREIGN") Then
                Dim r As New relation With {.name = item(1).text, .table = table}
                Dim i As Integer = 4
                r.cols = namelist(item, i)
                r.reftable = item(i + 1).text
                i += 2
                ' no column list: the referenced table's primary key
                If i < item.Count AndAlso item(i).iss("(") Then r.refcols = namelist(item, i)
                rels.Add(r)
            ElseIf item(0).isw("CONSTRAINT") OrElse item(0).isw("PRIMARY") OrElse item(0).isw("UNIQUE") Then
                defs.Add(emit(item))
            Else
                Dim i As Integer = 2
                Dim size As String = ""
                If i < item.Count AndAlso item(i).iss("(") Then
                    Dim e As Integer = item.FindIndex(i, Function(t) t.iss(")"))
                    size = emit(item.GetRange(i, e - i + 1)).Replace(" ", "")
                    i = e + 1
                End If
                Dim rest As List(Of token) = item.Skip(i).ToList
                ' a Counter is SQLite's autoincrement key, which carries PRIMARY KEY itself
                If item(1).isw("COUNTER") Then rest.RemoveAll(Function(t) t.isw("PRIMARY") OrElse t.isw("KEY"))
                defs.Add(q(item(0).text) & " " & columntype(item(1).text, size) & If(rest.Count > 0, " " & emit(rest), ""))
            End If
        Next
        exec(db, "CREATE TABLE " & q(table) & " (" & String.Join(", ", defs) & ")")
        For Each r In rels
            addrelation(db, r)
        Next
    End Sub

    ' ALTER TABLE t DROP CONSTRAINT n: a relationship of t, which can then no longer hold up a DROP TABLE
    Private Sub altertable(db As SqliteConnection, toks As List(Of token))
        ' Only DROP CONSTRAINT of a relationship that createtable recorded is carried out. ALTER
        ' TABLE ADD throws NotSupportedException here, whereas Jet adds the column or constraint.
        ' Dropping a named primary key or unique constraint reports a missing CHECK constraint
        ' here, whereas Jet drops it.
        If toks.Count <> 6 OrElse Not toks(3).isw("DROP") OrElse Not toks(4).isw("CONSTRAINT") Then
            Throw New NotSupportedException("The OleDb stand-in does not carry out: " & emit(toks))
        End If
        Dim name As String = toks(5).text
        If exec(db, "DELETE FROM MSysRelationships WHERE Name = @p0 AND TableName = @p1", name, toks(2).text) = 0 Then
            Throw New InvalidOperationException("CHECK constraint '" & name & "' does not exist.")
        End If
        For Each ev In {"INSERT", "UPDATE", "DELETE"}
            exec(db, "DROP TRIGGER IF EXISTS " & q("MSysRel_" & name & "_" & ev))
        Next
    End Sub

    ' records a relationship and enforces it as Jet does: a child row needs its parent, a parent with
    ' children can't be deleted
    Private Sub addrelation(db As SqliteConnection, r As relation)
        If r.refcols.Count = 0 Then r.refcols = columnsof(db, r.reftable, pk:=True)
        If r.refcols.Count <> r.cols.Count Then Throw New InvalidOperationException("Relationship to " & r.reftable & " needs the columns of its primary key.")
        If query(db, "SELECT 1 FROM MSysRelationships WHERE Name = @p0", r.name).Count > 0 Then
            Throw New InvalidOperationException("Relationship '" & r.name & "' already exists.")
        End If
        exec(db, "INSERT INTO MSysRelationships (Name, TableName, Cols, RefTable, RefCols) VALUES (@p0, @p1, @p2, @p3, @p4)",
             r.name, r.table, String.Join(",", r.cols), r.reftable, String.Join(",", r.refcols))
        Dim ks As IEnumerable(Of Integer) = Enumerable.Range(0, r.cols.Count)
        Dim given As String = String.Join(" AND ", r.cols.Select(Function(c) "NEW." & q(c) & " IS NOT NULL"))
        Dim parent As String = String.Join(" AND ", ks.Select(Function(k) "p." & q(r.refcols(k)) & " = NEW." & q(r.cols(k))))
        Dim child As String = String.Join(" AND ", ks.Select(Function(k) "c." & q(r.cols(k)) & " = OLD." & q(r.refcols(k))))
        For Each ev In {"INSERT", "UPDATE"}
            exec(db, "CREATE TRIGGER " & q("MSysRel_" & r.name & "_" & ev) & " BEFORE " & ev & " ON " & q(r.table) &
                     " WHEN " & given & " AND NOT EXISTS (SELECT 1 FROM " & q(r.reftable) & " p WHERE " & parent & ")" &
                     " BEGIN SELECT RAISE(ABORT, 'You cannot add or change a record because a related record is required in table ''" &
                     r.reftable & "''.'); END")
        Next
        ' Only deleting a parent row that has children is blocked. An UPDATE that changes a
        ' referenced key of such a parent goes through here, whereas Jet refuses it unless the
        ' relationship cascades updates.
        exec(db, "CREATE TRIGGER " & q("MSysRel_" & r.name & "_DELETE") & " BEFORE DELETE ON " & q(r.reftable) &
                 " WHEN EXISTS (SELECT 1 FROM " & q(r.table) & " c WHERE " & child & ")" &
                 " BEGIN SELECT RAISE(ABORT, 'The record cannot be deleted or changed because table ''" &
                 r.table & "'' includes related records.'); END")
    End Sub
End Module
