' Part of the SQL Server stand-in: the data, in an SQLite database made fresh from Schema.sql at each start.
' SQL text runs in SQLite after the rewrites below; a procedure that Schema.sql defines runs its body;
' any other procedure call is recorded in the table ProcCall and answered with its own input.

Public Class Database
    Private ReadOnly connection As SqliteConnection
    Private ReadOnly gate As New Object()
    Private ReadOnly procedures As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly numbers As New Dictionary(Of String, Long)(StringComparer.OrdinalIgnoreCase)
    Private callNo As Integer

    ''' <summary>Schema.sql: batches separated by GO lines; a batch CREATE PROCEDURE name @p ... AS body defines a procedure.</summary>
    Public Sub New(schema As String)
        connection = New SqliteConnection("Data Source=:memory:")
        connection.Open()
        For Each batch In Regex.Split(schema, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            Dim code = Regex.Replace(batch, "^\s*--.*$", "", RegexOptions.Multiline).Trim()
            Dim proc = Regex.Match(code, "^CREATE\s+PROC(?:EDURE)?\s+([\w.\[\]]+)(.*?)\bAS\b(.*)$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            If proc.Success Then
                procedures(Bare(proc.Groups(1).Value)) = proc.Groups(3).Value
            ElseIf code <> "" Then
                Run(code, New List(Of RpcParam))
            End If
        Next
    End Sub

    Private Shared Function Bare(name As String) As String
        Return name.Split("."c).Last().Trim().Trim("["c, "]"c) ' SQL Server ignores blanks around a name
    End Function

    Public Function ExecuteSql(sql As String, params As List(Of RpcParam)) As Outcome
        SyncLock gate
            Return Run(Rewrite(sql), params)
        End SyncLock
    End Function

    Public Function ExecuteProcedure(name As String, params As List(Of RpcParam)) As Outcome
        SyncLock gate
            Dim outcome As Outcome
            Dim body As String = Nothing
            If procedures.TryGetValue(Bare(name), body) Then
                outcome = Run(Rewrite(body), params)
            Else
                outcome = Record(Bare(name), params)
            End If
            For i = 0 To params.Count - 1
                If params(i).IsOutput Then outcome.Outputs.Add(New KeyValuePair(Of Integer, RpcParam)(i, params(i)))
            Next
            Return outcome
        End SyncLock
    End Function

    ''' <summary>A procedure that the stand-in doesn't hold: journal it, answer its input as one row, number new documents.</summary>
    Private Function Record(name As String, params As List(Of RpcParam)) As Outcome
        callNo += 1
        Dim journal = params.Select(Function(p) New RpcParam With {.Name = p.Name, .Value = p.Value}).ToList()
        If journal.Count = 0 Then journal.Add(New RpcParam With {.Value = DBNull.Value})
        For i = 0 To journal.Count - 1
            Run("INSERT INTO ProcCall (CallNo, ProcName, Ordinal, ParamName, ParamValue) VALUES (@c, @n, @o, @p, @v)", New List(Of RpcParam) From {
                New RpcParam With {.Name = "@c", .Value = CLng(callNo)}, New RpcParam With {.Name = "@n", .Value = name},
                New RpcParam With {.Name = "@o", .Value = CLng(If(params.Count = 0, 0, i + 1))},
                New RpcParam With {.Name = "@p", .Value = If(journal(i).Name, CObj(DBNull.Value))},
                New RpcParam With {.Name = "@v", .Value = If(IsNull(journal(i).Value), DBNull.Value, TokenWriter.AsText(journal(i).Value))}})
        Next
        Dim rs As New ResultSet()
        For Each p In params
            rs.Columns.Add(p.Name.TrimStart("@"c))
        Next
        rs.Rows.Add(params.Select(Function(p) p.Value).ToArray())
        Dim outcome As New Outcome With {.RowsAffected = 1}
        If params.Count > 0 Then outcome.ResultSets.Add(rs)
        For Each p In params
            If p.IsOutput AndAlso p.IsNumeric AndAlso (IsNull(p.Value) OrElse CDbl(p.Value) = 0) Then
                Dim key = name & "|" & p.Name
                numbers(key) = If(numbers.ContainsKey(key), numbers(key), 0) + 1
                p.Value = numbers(key)
            End If
        Next
        Return outcome
    End Function

    Private Shared Function IsNull(value As Object) As Boolean
        Return value Is Nothing OrElse TypeOf value Is DBNull
    End Function

    Public Sub BeginTransaction(session As Integer, depth As Integer)
        SyncLock gate
            Run("SAVEPOINT s" & session & "_" & depth, New List(Of RpcParam))
        End SyncLock
    End Sub

    Public Sub EndTransaction(session As Integer, depth As Integer, commit As Boolean)
        Dim name = "s" & session & "_" & depth
        SyncLock gate
            Try
                If Not commit Then Run("ROLLBACK TO " & name, New List(Of RpcParam))
                Run("RELEASE " & name, New List(Of RpcParam))
            Catch ex As SqliteException
                ' Already released with an outer savepoint of another session.
            End Try
        End SyncLock
    End Sub

    Private Function Run(sql As String, params As List(Of RpcParam)) As Outcome
        Dim outcome As New Outcome()
        Using cmd As New SqliteCommand(sql, connection)
            For Each name In Regex.Matches(sql, "(?<![@\w])@\w+").Cast(Of Match)().Select(Function(m) m.Value).Distinct(StringComparer.OrdinalIgnoreCase)
                Dim p = params.FirstOrDefault(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
                cmd.Parameters.AddWithValue(name, ToSqlite(If(p Is Nothing, DBNull.Value, p.Value)))
            Next
            Using reader = cmd.ExecuteReader()
                Do
                    If reader.FieldCount > 0 Then outcome.ResultSets.Add(ReadSet(reader))
                Loop While reader.NextResult()
                outcome.RowsAffected = reader.RecordsAffected
            End Using
        End Using
        Return outcome
    End Function

    Private Shared Function ReadSet(reader As SqliteDataReader) As ResultSet
        Dim rs As New ResultSet()
        For i = 0 To reader.FieldCount - 1
            rs.Columns.Add(reader.GetName(i))
            Try
                rs.ColumnTypes.Add(reader.GetFieldType(i))
            Catch ex As Exception
                rs.ColumnTypes.Add(GetType(String))
            End Try
        Next
        Do While reader.Read()
            Dim row(reader.FieldCount - 1) As Object
            For i = 0 To reader.FieldCount - 1
                Try
                    row(i) = reader.GetValue(i)
                    If TypeOf row(i) Is Single Then row(i) = reader.GetDouble(i) ' REAL columns come as Single: keep the double
                Catch ex As Exception ' a declared type that the stored text doesn't fit: hand the text on
                    row(i) = reader.GetString(i)
                End Try
            Next
            rs.Rows.Add(row)
        Loop
        Return rs
    End Function

    Private Shared Function ToSqlite(value As Object) As Object
        If TypeOf value Is Boolean Then Return If(CBool(value), 1L, 0L)
        If TypeOf value Is DateTime Then Return TokenWriter.AsText(value)
        Return value
    End Function

    Private Shared Function R(pattern As String, replacement As String) As KeyValuePair(Of Regex, String)
        Return New KeyValuePair(Of Regex, String)(New Regex(pattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline), replacement)
    End Function

    ''' <summary>The T-SQL forms that the code's given SQL uses, each with the SQLite form it becomes; applied in order.</summary>
    Private Shared ReadOnly Rewrites As KeyValuePair(Of Regex, String)() = {
        R("\bisnull\s*\(", "ifnull("), ' isnull(a, b)
        R("\bgetdate\s*\(\s*\)", "datetime('now', 'localtime')"), ' getdate()
        R("\bdbo\.", ""), ' the owner prefix dbo.
        R("\bif\s+object_id\s*\(\s*'tempdb\.\.#(\w+)'\s*\)\s+is\s+not\s+null\s+drop\s+table\s+#(\w+)", "drop table if exists $2;"), ' if object_id('tempdb..#T') is not null drop table #T
        R("(?<=\b(?:into|from)\s+)#(\w+)", "$1"), ' a temporary table #T (into #T, from #T) is a plain table T here
        R("\bselect\s+((?:(?!\b(?:from|into)\b).)+?)\s+into\s+(\w+)\s+from\b", "; create table $2 as select $1 from"), ' select ... into T from ...
        R("\bdelete\s+(?!from\b)(\w+)\s+from\s+((?:(?!\bwhere\b).)*?\b\1\s+(?:as\s+)?(?!where\b)(\w+)(?:(?!\bwhere\b).)*?)\s+where\s+(.+?)(?=\s+(?:insert|update|delete|drop|create)\b|\s*;|\s*$)", "; delete from $1 where rowid in (select $3.rowid from $2 where $4);"), ' delete T from ... T as A ... where ... (T aliased)
        R("\bdelete\s+(?!from\b)(\w+)\s+from\s+((?:(?!\bwhere\b).)*?)\s+where\s+(.+?)(?=\s+(?:insert|update|delete|drop|create)\b|\s*;|\s*$)", "; delete from $1 where rowid in (select $1.rowid from $2 where $3);"), ' delete T from ... T ... where ...
        R("\bdelete\s+(?!from\b)(\w+)\s+where\b", "delete from $1 where"), ' delete T where ... (no FROM)
        R("\bselect\s+@@identity\b", "; select last_insert_rowid()"), ' insert ... select @@Identity
        R("\bconvert\s*\(\s*varchar\s*\(\s*\d+\s*\)\s*,\s*([^,()]+?)\s*,\s*103\s*\)", "strftime('%d/%m/%Y', $1)"), ' Convert(varchar(n), x, 103): dd/mm/yyyy
        R("\bconvert\s*\(\s*varchar\s*\(\s*\d+\s*\)\s*,\s*([^,()]+?)\s*,\s*108\s*\)", "strftime('%H:%M:%S', $1)"), ' Convert(varchar(n), x, 108): hh:mm:ss
        R("\bfrom\s+((?:(?!\bwhere\b).)*?)\s*,\s*(\w+)\s+(\w+)\s+where\s+((?:(?!\bwhere\b).)*?)(\w+\.\w+)\s*\*=\s*\3\.(\w+)", "from $1 left join $2 $3 on $5 = $3.$6 where $4 1=1"), ' old outer join A.x *= B.y (B the last table of the FROM list)
        R("\bfrom\s+((?:(?!\bwhere\b).)*?)\s*,\s*(\w+)\s+(\w+)\s+where\s+((?:(?!\bwhere\b).)*?)\b\3\.(\w+)\s*=\*\s*(\w+\.\w+)", "from $1 left join $2 $3 on $3.$5 = $6 where $4 1=1"), ' old outer join B.y =* A.x (B the last table of the FROM list)
        R("(?<=[^\s;])\s+(?=(?:update\s+\w+\s+set|delete\s+from)\s)", "; ") ' statements of one batch run together without ';'
    }

    ''' <summary>Turns the T-SQL forms that the code's given SQL uses into SQLite's.</summary>
    Public Shared Function Rewrite(sql As String) As String
        For Each rewriteRule In Rewrites
            sql = rewriteRule.Key.Replace(sql, rewriteRule.Value)
        Next
        Return UpdateFrom(sql)
    End Function

    ''' <summary>Where a keyword stands outside brackets and quotes, from a position on; -1 if nowhere.</summary>
    Private Shared Function TopLevel(sql As String, keyword As String, start As Integer) As Integer
        Dim depth = 0
        Dim quoted = False
        For i = start To sql.Length - 1
            Dim c = sql(i)
            If c = "'"c Then quoted = Not quoted
            If quoted Then Continue For
            If c = "("c Then depth += 1
            If c = ")"c Then depth -= 1
            If depth = 0 AndAlso String.Compare(sql, i, keyword, 0, keyword.Length, True) = 0 AndAlso
               (Not Char.IsLetter(keyword(0)) OrElse ((i = 0 OrElse Not Char.IsLetterOrDigit(sql(i - 1))) AndAlso
                (i + keyword.Length = sql.Length OrElse Not Char.IsLetterOrDigit(sql(i + keyword.Length))))) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' update T set c = e [, ...] from T as A join ... where w: SQL Server updates the rows of T that A stands for.
    ''' SQLite gets: update T set c = (select e from ... where (w) and A.rowid = T.rowid) where rowid in (select A.rowid from ... where w).
    ''' </summary>
    Private Shared Function UpdateFrom(sql As String) As String
        Dim head = Regex.Match(sql, "^\s*update\s+(\w+)\s+set\s+", RegexOptions.IgnoreCase)
        If Not head.Success Then Return sql
        Dim target = head.Groups(1).Value
        Dim fromAt = TopLevel(sql, "from", head.Length)
        If fromAt < 0 Then Return sql
        Dim whereAt = TopLevel(sql, "where", fromAt)
        Dim source = If(whereAt < 0, sql.Substring(fromAt + 4), sql.Substring(fromAt + 4, whereAt - fromAt - 4))
        Dim condition = If(whereAt < 0, "1", sql.Substring(whereAt + 5))
        Dim aliasMatch = Regex.Match(source, "(?<![\w.])" & target & "\s+(?:as\s+)?(?!left\b|inner\b|join\b|on\b|where\b)(\w+)", RegexOptions.IgnoreCase)
        If Not aliasMatch.Success Then Return sql
        Dim a = aliasMatch.Groups(1).Value
        Dim assignments As New List(Of String)
        Dim setClause = sql.Substring(head.Length, fromAt - head.Length)
        Dim comma = TopLevel(setClause, ",", 0)
        Do
            Dim part = If(comma < 0, setClause, setClause.Substring(0, comma))
            Dim eq = part.IndexOf("="c)
            assignments.Add(part.Substring(0, eq).Trim() & " = (SELECT " & part.Substring(eq + 1).Trim() & " FROM " & source &
                            " WHERE (" & condition & ") AND " & a & ".rowid = " & target & ".rowid)")
            If comma < 0 Then Exit Do
            setClause = setClause.Substring(comma + 1)
            comma = TopLevel(setClause, ",", 0)
        Loop
        Return "UPDATE " & target & " SET " & String.Join(", ", assignments) & " WHERE rowid IN (SELECT " & a & ".rowid FROM " & source & " WHERE " & condition & ")"
    End Function
End Class
