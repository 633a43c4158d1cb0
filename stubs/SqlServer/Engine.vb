' Batch execution of the SQL Server stand-in (see Program.vb): runs the statements of a T-SQL
' batch on one SQLite connection. DECLARE, SET and IF/ELSE are interpreted here, with variable
' values bound as SQLite parameters; SELECT, INSERT, UPDATE, DELETE, CREATE and DROP are
' translated (Translator.vb) and run by SQLite. The results go to a list of ResultSet and
' DoneInfo objects that the session turns into TDS tokens.
Imports System.IO
Imports Mono.Data.Sqlite

' The data folder: one SQLite file per database, <name>.db; names are case-insensitive.
Public Module Store
    Public DataDir As String
    Private ReadOnly CreateLock As New Object

    Public Function ListDatabases() As List(Of String)
        Dim names As List(Of String) = Directory.GetFiles(DataDir, "*.db").Select(Function(f) Path.GetFileNameWithoutExtension(f)).ToList()
        names.Sort(StringComparer.OrdinalIgnoreCase)
        If Not names.Contains("master", StringComparer.OrdinalIgnoreCase) Then names.Insert(0, "master")
        Return names
    End Function

    ' The database's name as stored, or Nothing when there is no such database.
    Public Function FindDatabase(name As String) As String
        Return ListDatabases().FirstOrDefault(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function Open(name As String) As SqliteConnection
        ' Mono.Data.Sqlite sets the journal mode on every Open (DELETE unless told), so WAL is
        ' given here: readers and one writer can then work at the same time.
        Dim conn As New SqliteConnection("Data Source=" & Path.Combine(DataDir, name & ".db") & ";Journal Mode=WAL;Default Timeout=30")
        conn.Open()
        Using cmd As SqliteCommand = conn.CreateCommand()
            cmd.CommandText = "PRAGMA busy_timeout=30000"
            cmd.ExecuteNonQuery()
        End Using
        Return conn
    End Function

    ' Creates an empty database file and returns its name.
    Public Function CreateDatabase(name As String) As String
        If name = "" OrElse name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse name.Contains("..") Then
            Throw New TsqlException(102, "Incorrect syntax near '" & name & "'.")
        End If
        SyncLock CreateLock
            If FindDatabase(name) IsNot Nothing AndAlso File.Exists(Path.Combine(DataDir, FindDatabase(name) & ".db")) Then
                Throw New TsqlException(1801, "Database '" & name & "' already exists. Choose a different database name.")
            End If
            Open(name).Dispose()
        End SyncLock
        Return name
    End Function
End Module

Public Class Engine
    Public Const SysDatabasesTable As String = "tsql_sys_databases"

    Public ReadOnly DbName As String
    Public ReadOnly Conn As SqliteConnection
    Public LastRowCount As Long

    Private ReadOnly vars As New Dictionary(Of String, Variable)(StringComparer.OrdinalIgnoreCase)
    Private output As List(Of Object)
    ' table name -> (column name -> SQLite declared type), reloaded when the schema changes
    Private tables As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
    Private schemaVersion As Long = -1

    Public Sub New(dbName As String)
        Me.DbName = dbName
        Me.Conn = Store.Open(dbName)
    End Sub

    ' Runs a batch. Results are appended to output as they come; an error is thrown as a
    ' TsqlException and ends the batch (what was already produced stays in output).
    Public Sub Run(sql As String, params As IEnumerable(Of Variable), output As List(Of Object))
        Me.output = output
        vars.Clear()
        If params IsNot Nothing Then
            For Each p As Variable In params
                vars(p.Name) = p
            Next
        End If
        RefreshSchema()
        For Each s As Stmt In Parser.Parse(sql)
            Exec(s)
        Next
    End Sub

    Public Function FindVariable(name As String) As Variable
        Dim v As Variable = Nothing
        vars.TryGetValue(name, v)
        Return v
    End Function

    Private Sub Exec(s As Stmt)
        Select Case s.Kind
            Case "IF"
                If CLng(EvalScalar(s.Cond, True)) = 1 Then
                    Exec(s.ThenPart)
                ElseIf s.ElsePart IsNot Nothing Then
                    Exec(s.ElsePart)
                End If
            Case "BLOCK"
                For Each inner As Stmt In s.Body
                    Exec(inner)
                Next
            Case "DECLARE" : DoDeclare(s.Toks)
            Case "SET" : DoSet(s.Toks)
            Case "SELECT" : DoSelect(s.Toks)
            Case "INSERT", "UPDATE", "DELETE" : DoChange(s.Toks)
            Case "CREATE" : DoCreate(s.Toks)
            Case "DROP", "ALTER" : DoDefinition(s.Toks)
            Case "EXEC" : DoExec(s.Toks)
            ' Unlike SQL Server, a ROLLBACK here undoes nothing: BEGIN opens no transaction, so
            ' SQLite has already committed each earlier statement on its own and those changes
            ' stay.
            Case "BEGIN", "COMMIT", "ROLLBACK", "PRINT"
                ' transactions and PRINT: accepted and ignored
            Case Else
                Throw New TsqlException(102, "Incorrect syntax near '" & s.Toks(0).Text & "'.")
        End Select
    End Sub

    ' declare @a as int = expr, @b nvarchar(max)
    Private Sub DoDeclare(toks As List(Of Token))
        Dim i As Integer = 1
        While i < toks.Count
            If toks(i).Kind <> TokKind.Var OrElse i + 1 >= toks.Count Then Throw SyntaxError(toks(i))
            Dim name As String = toks(i).Text
            i += 1
            If toks(i).IsWord("AS") Then i += 1
            If i >= toks.Count OrElse toks(i).Kind <> TokKind.Word OrElse toks(i).IsWord("TABLE") OrElse toks(i).IsWord("CURSOR") Then
                Throw New TsqlException(50000, "This kind of DECLARE is not supported by the SQL Server stand-in.")
            End If
            Dim v As New Variable(name, toks(i).Text.ToLowerInvariant())
            i += 1
            If i < toks.Count AndAlso toks(i).IsOp("(") Then
                Dim close As Integer = FindClose(toks, i)
                If close - i = 4 Then v.Scale = CInt(Val(toks(i + 3).Text))
                i = close + 1
            End If
            If i < toks.Count AndAlso toks(i).IsOp("=") Then
                Dim e As Integer = i + 1
                Dim depth As Integer = 0
                While e < toks.Count AndAlso Not (depth = 0 AndAlso toks(e).IsOp(","))
                    If toks(e).IsOp("(") Then depth += 1
                    If toks(e).IsOp(")") Then depth -= 1
                    e += 1
                End While
                v.Value = Coerce(EvalScalar(toks.GetRange(i + 1, e - i - 1)), v.TypeName, v.Scale)
                i = e
            End If
            vars(name) = v
            If i < toks.Count AndAlso toks(i).IsOp(",") Then i += 1
        End While
    End Sub

    ' set @x = expr; other SET options (NOCOUNT, ANSI_NULLS...) are accepted and ignored.
    Private Sub DoSet(toks As List(Of Token))
        If toks.Count < 2 OrElse toks(1).Kind <> TokKind.Var Then Return
        If toks.Count < 4 OrElse Not toks(2).IsOp("=") Then Throw SyntaxError(If(toks.Count > 2, toks(2), toks(1)))
        Dim v As Variable = FindVariable(toks(1).Text)
        If v Is Nothing Then Throw UndeclaredVariable(toks(1).Text)
        v.Value = Coerce(EvalScalar(toks.GetRange(3, toks.Count - 3)), v.TypeName, v.Scale)
    End Sub

    Private Sub DoSelect(toks As List(Of Token))
        Dim list As List(Of Token) = Translate(toks, Me)
        If list.Any(Function(t) t.IsWord(SysDatabasesTable)) Then FillSysDatabases()
        Dim rs As New ResultSet()
        Try
            Using cmd As SqliteCommand = Command(list), r As SqliteDataReader = cmd.ExecuteReader()
                For i As Integer = 0 To r.FieldCount - 1
                    rs.Names.Add(ColumnName(r.GetName(i)))
                    rs.DeclTypes.Add(r.GetDataTypeName(i))
                Next
                While r.Read()
                    Dim row(r.FieldCount - 1) As Object
                    For i As Integer = 0 To r.FieldCount - 1
                        Dim v As Object = r.GetValue(i)
                        row(i) = If(TypeOf v Is DBNull, Nothing, v)
                    Next
                    rs.Rows.Add(row)
                End While
            End Using
        Catch ex As SqliteException
            Throw MapError(ex)
        End Try
        output.Add(rs)
        Done(rs.Rows.Count, &HC1)
    End Sub

    ' SQL Server names a result column only after a column or an alias; SQLite names
    ' expressions by their text, which becomes "" here.
    Private Shared Function ColumnName(name As String) As String
        If name = "" OrElse Not (Char.IsLetter(name(0)) OrElse name(0) = "_"c) Then Return ""
        For Each c As Char In name
            If Not (Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "#"c OrElse c = "$"c) Then Return ""
        Next
        Return name
    End Function

    Private Sub DoChange(toks As List(Of Token))
        Dim n As Integer = ExecuteNonQuery(Translate(toks, Me))
        Done(n, If(toks(0).IsWord("INSERT"), &HC3, If(toks(0).IsWord("DELETE"), &HC4, &HC5)))
    End Sub

    Private Sub Done(count As Long, curCmd As Integer)
        LastRowCount = count
        output.Add(New DoneInfo With {.Count = count, .CurCmd = curCmd})
    End Sub

    Private Sub DoExec(toks As List(Of Token))
        Dim name As String = If(toks.Count > 1, toks(1).Text, "")
        For k As Integer = 2 To toks.Count - 2
            If toks(k).IsOp(".") Then name = toks(k + 1).Text Else Exit For
        Next
        ' Only sp_updatestats is accepted, and it does nothing here, whereas SQL Server refreshes
        ' statistics; any other procedure, including system ones SQL Server has, fails with error
        ' 2812, and the arguments are never read.
        If name.Equals("sp_updatestats", StringComparison.OrdinalIgnoreCase) Then Return
        Throw New TsqlException(2812, "Could not find stored procedure '" & name & "'.")
    End Sub

    Private Sub DoCreate(toks As List(Of Token))
        If toks.Count > 2 AndAlso toks(1).IsWord("DATABASE") Then
            Store.CreateDatabase(toks(2).Text)
        ElseIf toks.Count > 3 AndAlso toks(1).IsWord("TABLE") Then
            CreateTable(Translate(toks, Me))
        Else
            DoDefinition(toks)
        End If
    End Sub

    ' CREATE INDEX, DROP, ALTER TABLE ... ADD: passed on without CLUSTERED/NONCLUSTERED.
    Private Sub DoDefinition(toks As List(Of Token))
        Dim list As List(Of Token) = Translate(toks, Me)
        list.RemoveAll(Function(t) t.IsWord("CLUSTERED") OrElse t.IsWord("NONCLUSTERED"))
        If list.Count > 4 AndAlso list(0).IsWord("ALTER") AndAlso list(1).IsWord("TABLE") AndAlso list(3).IsWord("ADD") Then
            Dim dates As New List(Of String)
            ExecuteNonQuery("ALTER TABLE " & list(2).ToSql() & " ADD COLUMN " & ColumnDefinition(list.GetRange(4, list.Count - 4), dates))
        Else
            ExecuteNonQuery(list)
        End If
        RefreshSchema()
    End Sub

    ' CREATE TABLE with SQL Server types turned into SQLite declarations that keep the type
    ' name (see ColumnType), text columns COLLATE NOCASE, IDENTITY as AUTOINCREMENT, and
    ' triggers that store datetime values as 'yyyy-MM-dd HH:mm:ss.fff'.
    Private Sub CreateTable(toks As List(Of Token))
        Dim name As String = toks(2).Text
        Dim open As Integer = 3
        Dim close As Integer = If(toks(open).IsOp("("), FindClose(toks, open), -1)
        If close < 0 Then Throw SyntaxError(toks(open))
        Dim defs As New List(Of String)
        Dim dates As New List(Of String)
        Dim start As Integer = open + 1
        Dim depth As Integer = 0
        For k As Integer = open + 1 To close
            If toks(k).IsOp("(") Then depth += 1
            If toks(k).IsOp(")") Then depth -= 1
            If (depth = 0 AndAlso toks(k).IsOp(",")) OrElse k = close Then
                Dim item As List(Of Token) = toks.GetRange(start, k - start)
                If item.Count > 0 Then
                    If item(0).IsWord("CONSTRAINT") OrElse item(0).IsWord("PRIMARY") OrElse item(0).IsWord("UNIQUE") OrElse
                       item(0).IsWord("FOREIGN") OrElse item(0).IsWord("CHECK") Then
                        item.RemoveAll(Function(t) t.IsWord("CLUSTERED") OrElse t.IsWord("NONCLUSTERED"))
                        defs.Add(JoinSql(item))
                    Else
                        defs.Add(ColumnDefinition(item, dates))
                    End If
                End If
                start = k + 1
            End If
        Next
        Dim q As String = Quote(name)
        ExecuteNonQuery("CREATE " & If(name.StartsWith("#"), "TEMP ", "") & "TABLE " & q & " (" & String.Join(", ", defs) & ")")
        If dates.Count > 0 Then
            Dim sets As String = String.Join(", ", dates.Select(Function(c) Quote(c) & " = " & NormalizedDateSql(Quote(c))))
            Dim cols As String = String.Join(", ", dates.Select(Function(c) Quote(c)))
            ExecuteNonQuery("CREATE TRIGGER " & Quote(name & "__dates_insert") & " AFTER INSERT ON " & q &
                            " BEGIN UPDATE " & q & " SET " & sets & " WHERE rowid = NEW.rowid; END")
            ExecuteNonQuery("CREATE TRIGGER " & Quote(name & "__dates_update") & " AFTER UPDATE OF " & cols & " ON " & q &
                            " BEGIN UPDATE " & q & " SET " & sets & " WHERE rowid = NEW.rowid; END")
        End If
        RefreshSchema()
    End Sub

    Private Shared Function Quote(name As String) As String
        Return """" & name.Replace("""", """""") & """"
    End Function

    ' SQLite expression turning 'yyyyMMdd HH:mm:ss.fff', 'yyyy-MM-dd' etc. into
    ' 'yyyy-MM-dd HH:mm:ss.fff'; other text is kept as it is.
    Private Shared Function NormalizedDateSql(c As String) As String
        Return "coalesce(strftime('%Y-%m-%d %H:%M:%f', CASE WHEN " & c & " GLOB '[0-9][0-9][0-9][0-9][0-9][0-9][0-9][0-9]*' THEN substr(" &
               c & ",1,4)||'-'||substr(" & c & ",5,2)||'-'||substr(" & c & ",7,2)||substr(" & c & ",9) ELSE " & c & " END), " & c & ")"
    End Function

    ' "name type[(n)] [IDENTITY(1,1)] [NOT NULL] [DEFAULT (...)] ..." as a SQLite column.
    Private Shared Function ColumnDefinition(item As List(Of Token), dates As List(Of String)) As String
        Dim k As Integer = 2
        Dim args As String = ""
        If k < item.Count AndAlso item(k).IsOp("(") Then
            Dim c As Integer = FindClose(item, k)
            args = JoinSql(item.GetRange(k + 1, c - k - 1)).Replace(" ", "")
            k = c + 1
        End If
        Dim isText As Boolean = False, isDate As Boolean = False, identity As Boolean = False
        Dim type As String = ColumnType(item(1).Text, args, isText, isDate)
        Dim rest As New List(Of Token)
        While k < item.Count
            Dim t As Token = item(k)
            If t.IsWord("IDENTITY") Then
                identity = True
                If k + 1 < item.Count AndAlso item(k + 1).IsOp("(") Then k = FindClose(item, k + 1)
            ElseIf t.IsWord("COLLATE") Then
                k += 1
            ElseIf t.IsWord("CLUSTERED") OrElse t.IsWord("NONCLUSTERED") OrElse t.IsWord("ROWGUIDCOL") Then
                ' dropped
            ElseIf t.IsWord("DEFAULT") AndAlso k + 1 < item.Count AndAlso item(k + 1).Text = Translator.NowSql Then
                rest.AddRange(Tokenize("DEFAULT (" & item(k + 1).Text & ")"))
                k += 1
            Else
                rest.Add(t)
            End If
            k += 1
        End While
        If identity Then
            For m As Integer = rest.Count - 2 To 0 Step -1
                If rest(m).IsWord("PRIMARY") AndAlso rest(m + 1).IsWord("KEY") Then rest.RemoveRange(m, 2)
            Next
            ' The IDENTITY seed and increment are ignored, so IDENTITY(100,5) numbers rows 1, 2, 3
            ' here rather than 100, 105, 110 as in SQL Server, and the column always becomes the
            ' table's primary key.
            type = "INTEGER PRIMARY KEY AUTOINCREMENT"
        End If
        If isDate Then dates.Add(item(0).Text)
        Return (item(0).ToSql() & " " & type & " " & JoinSql(rest) & If(isText, " COLLATE NOCASE", "")).Trim()
    End Function

    ' SQL Server type -> SQLite declaration. The declared name is kept where it gives the right
    ' SQLite affinity, so results can be typed from it: decimal(18,2) -> "REAL DECIMAL(18,2)"
    ' (REAL affinity), datetime -> "TEXT DATETIME" (TEXT affinity, ISO text).
    Private Shared Function ColumnType(typeName As String, args As String, ByRef isText As Boolean, ByRef isDate As Boolean) As String
        Dim n As String = typeName.ToUpperInvariant()
        Dim size As String = If(args = "" OrElse args.Equals("max", StringComparison.OrdinalIgnoreCase), "", "(" & args & ")")
        Select Case n
            Case "CHAR", "VARCHAR", "NCHAR", "NVARCHAR", "TEXT", "NTEXT"
                ' SQLite does not enforce the length, so a VARCHAR(10) column here stores 50
                ' characters, whereas SQL Server rejects the insert with a truncation error.
                isText = True : Return n & size
            Case "SYSNAME" : isText = True : Return "NVARCHAR(128)"
            Case "XML" : isText = True : Return "NVARCHAR"
            Case "UNIQUEIDENTIFIER" : isText = True : Return "NCHAR(36)"
            ' With REAL affinity the value is kept as a binary floating-point number, not as SQL
            ' Server's exact decimal, so sums of values such as 0.1 can differ in their last
            ' digits.
            Case "DECIMAL", "NUMERIC" : Return "REAL DECIMAL(" & If(args = "", "18,0", args) & ")"
            Case "MONEY" : Return "REAL DECIMAL(19,4)"
            Case "SMALLMONEY" : Return "REAL DECIMAL(10,4)"
            ' SQL Server's REAL is single precision, but here both types are stored as SQLite's
            ' 8-byte floats, so a REAL column keeps more digits than it would in SQL Server.
            Case "FLOAT", "REAL" : Return "FLOAT"
            Case "DATETIME", "DATETIME2", "SMALLDATETIME", "DATE", "DATETIMEOFFSET"
                ' A DATE column keeps a time part here, unlike SQL Server: through the trigger,
                ' '2020-01-31' is stored as '2020-01-31 00:00:00.000'.
                isDate = True : Return "TEXT DATETIME"
            ' No range is checked, so 300 goes into a TINYINT column here, where SQL Server raises
            ' an arithmetic overflow error.
            Case "INT", "SMALLINT", "TINYINT" : Return "INT"
        End Select
        Return n & size
    End Function

    Private Sub FillSysDatabases()
        ExecuteNonQuery("CREATE TEMP TABLE IF NOT EXISTS " & SysDatabasesTable & " (name TEXT COLLATE NOCASE, database_id INTEGER)")
        ExecuteNonQuery("DELETE FROM " & SysDatabasesTable)
        Dim names As List(Of String) = Store.ListDatabases()
        For i As Integer = 0 To names.Count - 1
            Using cmd As SqliteCommand = Conn.CreateCommand()
                ' database_id is the name's position in the sorted list, so it shifts whenever a
                ' database is added, and master gets 1 only when it sorts first; in SQL Server
                ' each database keeps its id and master is always 1.
                cmd.CommandText = "INSERT INTO " & SysDatabasesTable & " VALUES (@n, " & (i + 1) & ")"
                cmd.Parameters.Add(New SqliteParameter("@n", names(i)))
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ' ---- SQLite access -------------------------------------------------------------------------

    ' Value of a T-SQL expression, computed by SQLite as "SELECT expr". For an IF condition,
    ' 1 when it is true and 0 when it is false or unknown.
    Private Function EvalScalar(expr As List(Of Token), Optional condition As Boolean = False) As Object
        Dim list As List(Of Token) = Translate(expr, Me, condition)
        If condition Then
            list.Insert(0, New Token(TokKind.Word, "CASE WHEN"))
            list.Add(New Token(TokKind.Word, "THEN 1 ELSE 0 END"))
        End If
        list.Insert(0, New Token(TokKind.Word, "SELECT"))
        If list.Any(Function(t) t.IsWord(SysDatabasesTable)) Then FillSysDatabases()
        Try
            Using cmd As SqliteCommand = Command(list), r As SqliteDataReader = cmd.ExecuteReader()
                If r.Read() AndAlso Not r.IsDBNull(0) Then Return r.GetValue(0)
            End Using
        Catch ex As SqliteException
            Throw MapError(ex)
        End Try
        Return Nothing
    End Function

    ' A SQLite command for the tokens, with every @variable bound to its current value.
    Private Function Command(list As List(Of Token)) As SqliteCommand
        Dim cmd As SqliteCommand = Conn.CreateCommand()
        cmd.CommandText = JoinSql(list)
        Dim bound As New HashSet(Of String)
        For Each t As Token In list
            If t.Kind = TokKind.Var AndAlso bound.Add(t.Text) Then
                Dim v As Variable = FindVariable(t.Text)
                If v Is Nothing Then cmd.Dispose() : Throw UndeclaredVariable(t.Text)
                cmd.Parameters.Add(New SqliteParameter(t.Text, If(v.Value, DBNull.Value)))
            End If
        Next
        Return cmd
    End Function

    Private Function ExecuteNonQuery(list As List(Of Token)) As Integer
        Try
            Using cmd As SqliteCommand = Command(list)
                Return cmd.ExecuteNonQuery()
            End Using
        Catch ex As SqliteException
            Throw MapError(ex)
        End Try
    End Function

    Private Function ExecuteNonQuery(sql As String) As Integer
        Try
            Using cmd As SqliteCommand = Conn.CreateCommand()
                cmd.CommandText = sql
                Return cmd.ExecuteNonQuery()
            End Using
        Catch ex As SqliteException
            Throw MapError(ex)
        End Try
    End Function

    Private Sub RefreshSchema()
        Dim version As Long
        Using cmd As SqliteCommand = Conn.CreateCommand()
            cmd.CommandText = "PRAGMA schema_version"
            version = Convert.ToInt64(cmd.ExecuteScalar())
        End Using
        If version = schemaVersion Then Return
        tables.Clear()
        Dim names As New List(Of String)
        Using cmd As SqliteCommand = Conn.CreateCommand()
            cmd.CommandText = "SELECT name FROM sqlite_master WHERE type = 'table'"
            Using r As SqliteDataReader = cmd.ExecuteReader()
                While r.Read() : names.Add(r.GetString(0)) : End While
            End Using
        End Using
        For Each name As String In names
            Dim cols As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Using cmd As SqliteCommand = Conn.CreateCommand()
                cmd.CommandText = "PRAGMA table_info(" & Quote(name) & ")"
                Using r As SqliteDataReader = cmd.ExecuteReader()
                    While r.Read() : cols(r.GetString(1)) = Convert.ToString(r.GetValue(2)) : End While
                End Using
            End Using
            tables(name) = cols
        Next
        schemaVersion = version
    End Sub

    ' Columns (name -> declared type) of the tables named in the tokens.
    Public Function ColumnsOfTables(toks As List(Of Token)) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each t As Token In toks
            Dim cols As Dictionary(Of String, String) = Nothing
            If t.Kind = TokKind.Word AndAlso tables.TryGetValue(t.Text, cols) Then
                For Each kv As KeyValuePair(Of String, String) In cols
                    If Not result.ContainsKey(kv.Key) Then result(kv.Key) = kv.Value
                Next
            End If
        Next
        Return result
    End Function

    ' ---- errors ---------------------------------------------------------------------------------

    Private Shared Function SyntaxError(t As Token) As TsqlException
        Return New TsqlException(102, "Incorrect syntax near '" & t.Text & "'.")
    End Function

    Private Shared Function UndeclaredVariable(name As String) As TsqlException
        Return New TsqlException(137, "Must declare the scalar variable """ & name & """.")
    End Function

    ' SQLite's message as the SQL Server error the program would have seen.
    Public Shared Function MapError(ex As SqliteException) As TsqlException
        Dim msg As String = ex.Message.Trim()
        Dim nl As Integer = msg.LastIndexOf(ChrW(10))
        If nl >= 0 Then msg = msg.Substring(nl + 1).Trim()
        Dim tag As Integer = msg.IndexOf("tsql:")
        If tag >= 0 Then
            Dim parts As String() = msg.Substring(tag + 5).Split(New Char() {":"c}, 2)
            Return New TsqlException(CInt(parts(0)), parts(1))
        End If
        Dim after As Func(Of String, String) = Function(prefix) msg.Substring(prefix.Length).Trim()
        If msg.StartsWith("no such table: ") Then Return New TsqlException(208, "Invalid object name '" & after("no such table: ") & "'.")
        If msg.StartsWith("no such column: ") Then
            Dim c As String = after("no such column: ")
            Return New TsqlException(207, "Invalid column name '" & c.Substring(c.LastIndexOf("."c) + 1) & "'.")
        End If
        If msg.StartsWith("ambiguous column name: ") Then Return New TsqlException(209, "Ambiguous column name '" & after("ambiguous column name: ") & "'.")
        If msg.StartsWith("NOT NULL constraint failed: ") Then
            Dim tc As String() = after("NOT NULL constraint failed: ").Split("."c)
            Return New TsqlException(515, "Cannot insert the value NULL into column '" & tc(tc.Length - 1) & "', table '" & tc(0) &
                                          "'; column does not allow nulls. INSERT fails.")
        End If
        ' Every SQLite uniqueness failure becomes 2627 with UNIQUE KEY wording, whereas SQL Server
        ' reports a primary key violation with PRIMARY KEY wording and a duplicate in a unique
        ' index as 2601.
        If msg.StartsWith("UNIQUE constraint failed: ") Then Return New TsqlException(2627, "Violation of UNIQUE KEY constraint. Cannot insert duplicate key (" & after("UNIQUE constraint failed: ") & ").", 14)
        If msg.StartsWith("table ") AndAlso msg.EndsWith(" already exists") Then
            Return New TsqlException(2714, "There is already an object named '" & msg.Substring(6, msg.Length - 21).Trim(""""c) & "' in the database.")
        End If
        If msg.StartsWith("near ") Then
            Dim near As String = msg.Substring(5)
            near = near.Substring(0, Math.Max(0, near.IndexOf(":"c))).Trim(""""c)
            Return New TsqlException(102, "Incorrect syntax near '" & near & "'.")
        End If
        Return New TsqlException(50000, msg)
    End Function
End Class
