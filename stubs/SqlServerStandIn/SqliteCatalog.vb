' SqlServerStandIn: a small stand-in that plays SQL Server for this project's tests and example.
' It is not a real SQL Server: this part runs every statement in SQLite (one file per catalog),
' after translating the few T-SQL forms this project sends, and maps SQLite failures to
' SQL Server error numbers.
Imports Mono.Data.Sqlite

''' <summary>One statement's outcome: a result set (Columns not Nothing) and/or a row count (-1 = none).</summary>
Friend Class StatementResult
    Public Columns As List(Of String), Declared As List(Of String)
    Public Rows As New List(Of Object())
    Public Affected As Long = -1
    Public Command As Integer ' DONE CurCmd: 0xC1 select, 0xC3 insert, 0xC4 delete, 0xC5 update
End Class

''' <summary>A connection's SQLite database, named after the LOGIN7 initial catalog.</summary>
Friend Class SqliteCatalog
    Implements IDisposable

    Private Shared ReadOnly Locks As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly mConn As SqliteConnection, mLock As Object
    Private Const Opt = RegexOptions.IgnoreCase Or RegexOptions.Compiled
    Private Const MaxChars = "1073741823" ' nvarchar(max)

    ' SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[' + @p + N']') AND type in (N'U')
    Private Shared ReadOnly LookupRx As New Regex("^\s*SELECT\s+\*\s+FROM\s+sys\.objects\s+WHERE\s+object_id\s*=\s*OBJECT_ID\s*\(\s*N?'\[dbo\]\.\['\s*\+\s*(@\w+)\s*\+\s*N?'\]'\s*\)\s+AND\s+type\s+in\s*\(\s*N?'U'\s*\)\s*;?\s*$", Opt)
    Private Shared ReadOnly Rewrites As String(,) = {
        {"\[dbo\]\.|\bdbo\.", ""},
        {"\b(NON)?CLUSTERED\b", ""},
        {"\bWITH\s*\([^()]*\)", ""},
        {"\b(TEXTIMAGE_ON|ON)\s*\[PRIMARY\]", ""},
        {"\(\s*max\s*\)", "(" & MaxChars & ")"}}
    ' A sized character column in CREATE TABLE: case-insensitive like the default collation, and its length enforced.
    Private Shared ReadOnly ColumnRx As New Regex("(\[[^\]]+\]|\b\w+)\s+(\[?n?(?:var)?char\]?)\s*\(\s*(\d+)\s*\)", Opt)

    Public Sub New(folder As String, catalog As String)
        ' Catalog names are turned into file names by replacing every character other than a word
        ' character or hyphen with an underscore, so names such as "a b" and "a_b" share one
        ' database here, unlike SQL Server, which keeps them apart.
        Dim file = Path.Combine(folder, Regex.Replace(catalog, "[^\w\-]", "_") & ".sqlite")
        SyncLock Locks
            If Not Locks.TryGetValue(file, mLock) Then mLock = New Object : Locks(file) = mLock
        End SyncLock
        Dim cs As New SqliteConnectionStringBuilder With {.DataSource = file}
        mConn = New SqliteConnection(cs.ConnectionString)
        mConn.Open()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mConn.Dispose()
    End Sub

    ''' <summary>Runs each statement of the batch in order (all under the catalog's lock), reporting each one.</summary>
    Public Sub Run(sql As String, values As Dictionary(Of String, Object), report As Action(Of StatementResult))
        SyncLock mLock
            For Each st In Translate(sql)
                Dim r As New StatementResult
                Dim verb = Regex.Match(st, "^\s*(\w+)").Groups(1).Value.ToUpperInvariant
                r.Command = If(verb = "SELECT", &HC1, If(verb = "INSERT", &HC3, If(verb = "DELETE", &HC4, If(verb = "UPDATE", &HC5, 0))))
                Try
                    Using cmd = mConn.CreateCommand()
                        cmd.CommandText = st
                        ' String literals are blanked before the scan for @names, so an @ inside
                        ' quotes needs no value.
                        For Each m As Match In Regex.Matches(Regex.Replace(st, "'([^']|'')*'", "''"), "@\w+")
                            If cmd.Parameters.Contains(m.Value) Then Continue For
                            Dim v As Object = Nothing
                            If Not values.TryGetValue(m.Value, v) Then Throw New TdsError(137, 15, "Must declare the scalar variable """ & m.Value & """.")
                            cmd.Parameters.Add(New SqliteParameter(m.Value, v))
                        Next
                        Using rd = cmd.ExecuteReader()
                            If rd.FieldCount > 0 Then
                                r.Columns = New List(Of String) : r.Declared = New List(Of String)
                                For i = 0 To rd.FieldCount - 1
                                    r.Columns.Add(rd.GetName(i))
                                    r.Declared.Add(If(rd.GetDataTypeName(i), ""))
                                Next
                                While rd.Read()
                                    Dim row(rd.FieldCount - 1) As Object
                                    rd.GetValues(row)
                                    r.Rows.Add(row)
                                End While
                            End If
                            If verb = "SELECT" Then r.Affected = r.Rows.Count
                            If r.Command > &HC1 Then r.Affected = rd.RecordsAffected
                        End Using
                    End Using
                Catch ex As SqliteException
                    ' The first failing statement ends the whole batch here, whereas SQL Server,
                    ' for statement-level errors such as a duplicate key, skips only that
                    ' statement and goes on with the rest of the batch.
                    Throw MapError(ex)
                End Try
                report(r)
            Next
        End SyncLock
    End Sub

    ''' <summary>Splits a batch at top-level semicolons and rewrites the T-SQL-only parts outside string literals.</summary>
    Private Shared Function Translate(sql As String) As List(Of String)
        Dim list As New List(Of String)
        Dim m = LookupRx.Match(sql)
        If m.Success Then ' the table-exists lookup, answered from SQLite's catalog
            ' The lookup answers with just four columns, while SQL Server's sys.objects returns
            ' many more.
            list.Add("SELECT name, 1 AS schema_id, 'U' AS type, 'USER_TABLE' AS type_desc FROM sqlite_master WHERE type = 'table' AND name = " & m.Groups(1).Value & " COLLATE NOCASE")
            Return list
        End If
        Dim st As New StringBuilder, code As New StringBuilder, i = 0
        Dim flush = Sub()
                        Dim s = code.ToString
                        For k = 0 To Rewrites.GetLength(0) - 1
                            s = Regex.Replace(s, Rewrites(k, 0), Rewrites(k, 1), RegexOptions.IgnoreCase)
                        Next
                        st.Append(s) : code.Clear()
                    End Sub
        Dim finish = Sub()
                         flush()
                         Dim s = st.ToString
                         ' NOCASE in SQLite folds only ASCII letters, so non-ASCII text compares
                         ' case-sensitively here, unlike a case-insensitive SQL Server collation.
                         If Regex.IsMatch(s, "^\s*CREATE\s+TABLE\b", RegexOptions.IgnoreCase) Then s = ColumnRx.Replace(s, AddressOf SizedColumn)
                         If s.Trim.Length > 0 Then list.Add(s)
                         st.Clear()
                     End Sub
        While i < sql.Length
            Dim c = sql(i), nxt = If(i + 1 < sql.Length, sql(i + 1), " "c)
            If c = "'"c Then
                Dim j = i + 1
                While j < sql.Length AndAlso (sql(j) <> "'"c OrElse (j + 1 < sql.Length AndAlso sql(j + 1) = "'"c))
                    j += If(sql(j) = "'"c, 2, 1)
                End While
                j = Math.Min(j, sql.Length - 1)
                ' N'...' is a plain literal in SQLite
                If code.Length > 0 AndAlso Char.ToUpperInvariant(code(code.Length - 1)) = "N"c AndAlso (code.Length = 1 OrElse Not (Char.IsLetterOrDigit(code(code.Length - 2)) OrElse code(code.Length - 2) = "_"c)) Then code.Length -= 1
                flush()
                st.Append(sql, i, j - i + 1)
                i = j + 1
            ElseIf c = "["c Then
                Dim j = sql.IndexOf("]"c, i)
                If j < 0 Then j = sql.Length - 1
                code.Append(sql, i, j - i + 1)
                i = j + 1
            ElseIf c = "-"c AndAlso nxt = "-"c Then
                Dim j = sql.IndexOf(ControlChars.Lf, i)
                i = If(j < 0, sql.Length, j)
            ElseIf c = "/"c AndAlso nxt = "*"c Then
                Dim j = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(j < 0, sql.Length, j + 2)
                code.Append(" "c)
            ElseIf c = ";"c Then
                finish()
                i += 1
            Else
                code.Append(c)
                i += 1
            End If
        End While
        finish()
        Return list
    End Function

    Private Shared Function SizedColumn(m As Match) As String
        Dim col = m.Groups(1).Value, size = m.Groups(3).Value
        If col.ToUpperInvariant = "AS" Then Return m.Value
        Dim s = String.Format("{0} {1}({2}) COLLATE NOCASE", col, m.Groups(2).Value, size)
        If size <> MaxChars Then s &= String.Format(" CONSTRAINT [len_{0}] CHECK (length({1}) <= {2})", col.Trim("["c, "]"c), col, size)
        Return s
    End Function

    ''' <summary>SQLite failures as the SQL Server errors a client would see.</summary>
    Private Function MapError(ex As SqliteException) As TdsError
        Dim msg = ex.Message, m = Regex.Match(msg, "UNIQUE constraint failed: (\w+)\.")
        If m.Success Then ' named after the table's PRIMARY KEY constraint when the failing columns are its columns
            Dim table = m.Groups(1).Value, kind = "UNIQUE KEY", name = "UQ_" & table
            Dim cols = Function(s As String) String.Join(",", Regex.Matches(Regex.Replace(s, "\s(ASC|DESC)\b", "", RegexOptions.IgnoreCase), "\w+(?=\]?\s*(,|$))").Cast(Of Match).Select(Function(x) x.Value.ToLowerInvariant).OrderBy(Function(x) x))
            Using cmd = mConn.CreateCommand()
                cmd.CommandText = "SELECT sql FROM sqlite_master WHERE type = 'table' AND name = @table"
                cmd.Parameters.Add(New SqliteParameter("@table", table))
                Dim pk = Regex.Match(Convert.ToString(cmd.ExecuteScalar()), "(?:CONSTRAINT\s+\[?(\w+)\]?\s+)?PRIMARY\s+KEY\s*\(([^)]*)\)", RegexOptions.IgnoreCase)
                If pk.Success AndAlso cols(pk.Groups(2).Value.Trim) = cols(msg.Substring(m.Index + 26).Trim) Then
                    kind = "PRIMARY KEY" : name = If(pk.Groups(1).Success, pk.Groups(1).Value, "PK_" & table)
                End If
            End Using
            Return New TdsError(2627, 14, String.Format("Violation of {0} constraint '{1}'. Cannot insert duplicate key in object 'dbo.{2}'.", kind, name, table))
        End If
        m = Regex.Match(msg, "NOT NULL constraint failed: (\w+)\.(\w+)")
        If m.Success Then Return New TdsError(515, 16, String.Format("Cannot insert the value NULL into column '{0}', table 'dbo.{1}'; column does not allow nulls.", m.Groups(2).Value, m.Groups(1).Value))
        If msg.Contains("CHECK constraint failed: len_") Then Return New TdsError(8152, 16, "String or binary data would be truncated.")
        m = Regex.Match(msg, "no such table: (\S+)")
        If m.Success Then Return New TdsError(208, 16, "Invalid object name '" & m.Groups(1).Value & "'.")
        m = Regex.Match(msg, "no such column: (\S+)")
        If m.Success Then Return New TdsError(207, 16, "Invalid column name '" & m.Groups(1).Value & "'.")
        m = Regex.Match(msg, "table (\S+) already exists")
        If m.Success Then Return New TdsError(2714, 16, "There is already an object named '" & m.Groups(1).Value & "' in the database.")
        m = Regex.Match(msg, "near ""(.*?)"": syntax error")
        If m.Success Then Return New TdsError(102, 15, "Incorrect syntax near '" & m.Groups(1).Value & "'.")
        ' Any SQLite failure not matched above becomes error 50000, where SQL Server would raise
        ' its own specific number.
        Return New TdsError(50000, 16, "SQLite: " & msg.Replace(vbCrLf, " ").Replace(vbLf, " "))
    End Function
End Class
