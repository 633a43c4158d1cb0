' T-SQL to SQLite rewriting of the SQL Server stand-in (see Program.vb). Only what SQLite lacks
' is rewritten; everything else is passed to SQLite as written:
'   (NOLOCK) / WITH (NOLOCK) hints and dbo. prefixes are dropped; sys.databases is a temp table;
'   string + string becomes ||, decided by the operand types; isnull -> ifnull, len -> length,
'   substring -> substr, getdate() -> local time text, convert/cast -> CAST with SQLite types;
'   TOP n -> LIMIT n; a / b raises "Divide by zero" like SQL Server; prefixes in an INSERT column
'   list are dropped; @variables are lower-cased so they bind case-insensitively.

Public Module Translator

    Public Const NowSql As String = "strftime('%Y-%m-%d %H:%M:%f','now','localtime')"

    Private ReadOnly Hints As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "NOLOCK", "READUNCOMMITTED", "READPAST", "ROWLOCK", "UPDLOCK", "HOLDLOCK", "PAGLOCK", "TABLOCK"}
    Private ReadOnly TextFunctions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "upper", "lower", "substring", "substr", "replace", "ltrim", "rtrim", "trim", "left", "right", "char",
        "nchar", "concat", "stuff", "format", "space", "replicate", "reverse", "strftime"}
    Private ReadOnly NumericFunctions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "count", "count_big", "sum", "avg", "len", "length", "abs", "round", "floor", "ceiling", "charindex",
        "datediff", "datepart", "year", "month", "day", "power", "sqrt", "sign"}

    ' Rewrites a statement or expression. conditionMode marks string literals COLLATE NOCASE so
    ' that comparisons of variables with literals ignore case, as SQL Server does.
    Public Function Translate(source As List(Of Token), eng As Engine, Optional conditionMode As Boolean = False) As List(Of Token)
        Dim list As New List(Of Token)(source)
        RemoveHintsAndPrefixes(list)
        RewriteConcatenation(list, eng)
        RewriteFunctions(list)
        RewriteTop(list)
        RewriteDivision(list)
        If list.Count > 0 AndAlso list(0).IsWord("INSERT") Then StripInsertColumnPrefixes(list)
        For i As Integer = list.Count - 1 To 0 Step -1
            Dim t As Token = list(i)
            If t.Kind = TokKind.Var Then
                If t.Text.Equals("@@rowcount", StringComparison.OrdinalIgnoreCase) Then
                    list(i) = New Token(TokKind.Num, eng.LastRowCount.ToString())
                ElseIf t.Text.Equals("@@identity", StringComparison.OrdinalIgnoreCase) Then
                    list(i) = New Token(TokKind.Op, "last_insert_rowid()")
                Else
                    list(i) = New Token(TokKind.Var, t.Text.ToLowerInvariant())
                End If
            ElseIf conditionMode AndAlso t.Kind = TokKind.Str Then
                ' SQLite NOCASE folds only ASCII letters, so 'É' and 'é' still differ here, though
                ' a case-insensitive SQL Server collation treats them as equal.
                list.Insert(i + 1, New Token(TokKind.Op, "COLLATE NOCASE"))
            End If
        Next
        Return list
    End Function

    Private Sub RemoveHintsAndPrefixes(list As List(Of Token))
        Dim i As Integer = 0
        While i < list.Count
            Dim t As Token = list(i)
            If t.IsOp("(") AndAlso i + 2 < list.Count AndAlso list(i + 1).Kind = TokKind.Word AndAlso
               Hints.Contains(list(i + 1).Text) AndAlso list(i + 2).IsOp(")") Then
                list.RemoveRange(i, 3)
                If i > 0 AndAlso list(i - 1).IsWord("WITH") Then list.RemoveAt(i - 1) : i -= 1
                Continue While
            End If
            If t.Kind = TokKind.Word AndAlso t.Text.Equals("dbo", StringComparison.OrdinalIgnoreCase) AndAlso
               i + 1 < list.Count AndAlso list(i + 1).IsOp(".") Then
                list.RemoveRange(i, 2)
                Continue While
            End If
            If t.IsWord("sys") AndAlso i + 2 < list.Count AndAlso list(i + 1).IsOp(".") AndAlso list(i + 2).IsWord("databases") Then
                list.RemoveRange(i, 3)
                list.Insert(i, New Token(TokKind.Word, Engine.SysDatabasesTable))
            End If
            i += 1
        End While
    End Sub

    ' ---- string concatenation -----------------------------------------------------------------
    ' "+" becomes "||" when one operand is text and the other is not a number, as in SQL Server.

    Private Enum Cls
        Unknown
        Text
        Number
    End Enum

    Private Sub RewriteConcatenation(list As List(Of Token), eng As Engine)
        Dim columns As Dictionary(Of String, String) = Nothing
        For i As Integer = 1 To list.Count - 2
            If Not list(i).IsOp("+") Then Continue For
            If columns Is Nothing Then columns = eng.ColumnsOfTables(list)
            Dim l As Cls = ClassifyLeft(list, i - 1, eng, columns)
            Dim r As Cls = ClassifyRight(list, i + 1, eng, columns)
            If (l = Cls.Text AndAlso r <> Cls.Number) OrElse (r = Cls.Text AndAlso l <> Cls.Number) Then
                list(i) = New Token(TokKind.Op, "||")
            End If
        Next
    End Sub

    Private Function ClassifyLeft(list As List(Of Token), j As Integer, eng As Engine, columns As Dictionary(Of String, String)) As Cls
        Dim t As Token = list(j)
        Dim start As Integer = j
        Dim result As Cls
        If t.IsOp(")") Then
            Dim k As Integer = FindOpen(list, j)
            If k < 0 Then Return Cls.Unknown
            If k > 0 AndAlso list(k - 1).Kind = TokKind.Word AndAlso Not list(k - 1).Quoted Then
                start = k - 1
                result = ClassifyFunction(list, k - 1, eng, columns)
            Else
                start = k
                result = ClassifyRange(list, k + 1, j - 1, eng, columns)
            End If
        ElseIf t.Kind = TokKind.Word Then
            If j >= 2 AndAlso list(j - 1).IsOp(".") Then start = j - 2
            result = ClassifyColumn(t.Text, columns)
        Else
            result = ClassifyAtom(t, eng)
        End If
        ' Left-associative chains: a + b + c, where a + b was already made a concatenation.
        If start > 0 AndAlso list(start - 1).IsOp("||") Then Return Cls.Text
        Return result
    End Function

    Private Function ClassifyRight(list As List(Of Token), j As Integer, eng As Engine, columns As Dictionary(Of String, String)) As Cls
        If j >= list.Count Then Return Cls.Unknown
        Dim t As Token = list(j)
        If t.IsOp("(") Then
            Dim k As Integer = FindClose(list, j)
            If k < 0 Then Return Cls.Unknown
            Return ClassifyRange(list, j + 1, k - 1, eng, columns)
        End If
        If t.Kind = TokKind.Word Then
            If j + 1 < list.Count AndAlso list(j + 1).IsOp("(") Then Return ClassifyFunction(list, j, eng, columns)
            If j + 2 < list.Count AndAlso list(j + 1).IsOp(".") Then Return ClassifyColumn(list(j + 2).Text, columns)
            Return ClassifyColumn(t.Text, columns)
        End If
        Return ClassifyAtom(t, eng)
    End Function

    Private Function ClassifyAtom(t As Token, eng As Engine) As Cls
        Select Case t.Kind
            Case TokKind.Str : Return Cls.Text
            Case TokKind.Num : Return Cls.Number
            Case TokKind.Var
                Dim v As Variable = eng.FindVariable(t.Text)
                If v Is Nothing Then Return Cls.Unknown
                Return ClassifyType(v.TypeName)
        End Select
        If t.IsOp("||") Then Return Cls.Text
        Return Cls.Unknown
    End Function

    Private Function ClassifyType(typeName As String) As Cls
        Dim n As String = typeName.ToLowerInvariant()
        If n.Contains("char") OrElse n.Contains("text") OrElse n = "xml" OrElse n = "sysname" Then Return Cls.Text
        If n.Contains("int") OrElse n.Contains("dec") OrElse n.Contains("num") OrElse n.Contains("money") OrElse
           n.Contains("float") OrElse n.Contains("real") OrElse n = "bit" Then Return Cls.Number
        Return Cls.Unknown
    End Function

    Private Function ClassifyColumn(name As String, columns As Dictionary(Of String, String)) As Cls
        Dim decl As String = Nothing
        If Not columns.TryGetValue(name, decl) Then Return Cls.Unknown
        Select Case Values.KindOfDeclType(decl)
            Case ValueKind.Text : Return Cls.Text
            Case ValueKind.Int4, ValueKind.Int8, ValueKind.Dec, ValueKind.Float, ValueKind.Bit : Return Cls.Number
        End Select
        Return Cls.Unknown
    End Function

    Private Function ClassifyFunction(list As List(Of Token), nameIndex As Integer, eng As Engine, columns As Dictionary(Of String, String)) As Cls
        Dim name As String = list(nameIndex).Text
        Dim open As Integer = nameIndex + 1
        Dim close As Integer = FindClose(list, open)
        If close < 0 Then Return Cls.Unknown
        Select Case name.ToLowerInvariant()
            Case "isnull", "ifnull", "coalesce", "max", "min", "nullif"
                Return ClassifyRange(list, open + 1, ArgumentEnd(list, open + 1, close), eng, columns)
            Case "convert"
                Return ClassifyType(list(open + 1).Text)
            Case "cast"
                For k As Integer = open + 1 To close - 1
                    If list(k).IsWord("AS") Then Return ClassifyType(list(k + 1).Text)
                Next
        End Select
        If TextFunctions.Contains(name) Then Return Cls.Text
        If NumericFunctions.Contains(name) Then Return Cls.Number
        Return Cls.Unknown
    End Function

    ' Type class of the expression in list(a..b): a subquery by its first column, otherwise by
    ' an existing concatenation or its first operand.
    Private Function ClassifyRange(list As List(Of Token), a As Integer, b As Integer, eng As Engine, columns As Dictionary(Of String, String)) As Cls
        If a > b Then Return Cls.Unknown
        If list(a).IsWord("SELECT") Then
            Dim k As Integer = a + 1
            If k <= b AndAlso list(k).IsWord("TOP") Then k += If(list(k + 1).IsOp("("), 4, 2)
            If k <= b AndAlso list(k).IsWord("DISTINCT") Then k += 1
            Return ClassifyRange(list, k, ArgumentEnd(list, k, b + 1), eng, columns)
        End If
        Dim depth As Integer = 0
        For k As Integer = a To b
            If list(k).IsOp("(") Then depth += 1
            If list(k).IsOp(")") Then depth -= 1
            If depth = 0 AndAlso list(k).IsOp("||") Then Return Cls.Text
        Next
        Return ClassifyRight(list, a, eng, columns)
    End Function

    ' Last index of the argument starting at a: before the next "," or FROM at depth 0, or limit.
    Private Function ArgumentEnd(list As List(Of Token), a As Integer, limit As Integer) As Integer
        Dim depth As Integer = 0
        For k As Integer = a To limit - 1
            If list(k).IsOp("(") Then depth += 1
            If list(k).IsOp(")") Then depth -= 1
            If depth = 0 AndAlso (list(k).IsOp(",") OrElse list(k).IsWord("FROM")) Then Return k - 1
        Next
        Return limit - 1
    End Function

    ' ---- functions ------------------------------------------------------------------------------

    Private Sub RewriteFunctions(list As List(Of Token))
        For i As Integer = list.Count - 2 To 0 Step -1
            Dim t As Token = list(i)
            If t.Kind <> TokKind.Word OrElse t.Quoted OrElse Not list(i + 1).IsOp("(") Then Continue For
            Dim close As Integer = FindClose(list, i + 1)
            If close < 0 Then Continue For
            Select Case t.Text.ToLowerInvariant()
                Case "isnull" : list(i) = New Token(TokKind.Word, "ifnull")
                ' SQLite length counts trailing spaces while SQL Server LEN ignores them, so
                ' len('ab  ') gives 4 here and 2 in SQL Server.
                Case "len" : list(i) = New Token(TokKind.Word, "length")
                Case "substring" : list(i) = New Token(TokKind.Word, "substr")
                Case "getdate", "sysdatetime", "current_timestamp"
                    If close = i + 2 Then
                        list.RemoveRange(i, 3)
                        list.Insert(i, New Token(TokKind.Op, NowSql))
                    End If
                Case "scope_identity"
                    If close = i + 2 Then
                        list.RemoveRange(i, 3)
                        list.Insert(i, New Token(TokKind.Op, "last_insert_rowid()"))
                    End If
                Case "convert"
                    ' convert(type[(n)], expr[, style])
                    Dim typeName As String = list(i + 2).Text
                    Dim scale As Integer = TypeScale(list, i + 3)
                    ' The style argument of convert is dropped, so convert(varchar, d, 103) gives
                    ' the same text as convert(varchar, d), unlike SQL Server, where the style
                    ' picks the output format.
                    Dim comma As Integer = ArgumentEnd(list, i + 2, close) + 1
                    If comma >= close Then Continue For
                    Dim exprEnd As Integer = ArgumentEnd(list, comma + 1, close)
                    Dim expr As List(Of Token) = list.GetRange(comma + 1, exprEnd - comma)
                    list.RemoveRange(i, close - i + 1)
                    list.InsertRange(i, CastTokens(expr, typeName, scale))
                Case "cast"
                    ' cast(expr AS type[(n)])
                    Dim asAt As Integer = -1
                    Dim depth As Integer = 0
                    For k As Integer = i + 2 To close - 1
                        If list(k).IsOp("(") Then depth += 1
                        If list(k).IsOp(")") Then depth -= 1
                        If depth = 0 AndAlso list(k).IsWord("AS") Then asAt = k
                    Next
                    If asAt < 0 Then Continue For
                    Dim expr As List(Of Token) = list.GetRange(i + 2, asAt - i - 2)
                    Dim typeName As String = list(asAt + 1).Text
                    Dim scale As Integer = TypeScale(list, asAt + 2)
                    list.RemoveRange(i, close - i + 1)
                    list.InsertRange(i, CastTokens(expr, typeName, scale))
            End Select
        Next
    End Sub

    ' Scale of "(p, s)" at index k of a decimal type, 0 when absent.
    Private Function TypeScale(list As List(Of Token), k As Integer) As Integer
        If k >= 0 AndAlso k + 4 < list.Count AndAlso list(k).IsOp("(") AndAlso list(k + 2).IsOp(",") Then
            Return CInt(Val(list(k + 3).Text))
        End If
        Return 0
    End Function

    Private Function CastTokens(expr As List(Of Token), typeName As String, scale As Integer) As List(Of Token)
        Dim result As New List(Of Token)
        Dim n As String = typeName.ToLowerInvariant()
        Dim inner As String = JoinSql(expr)
        Dim sql As String
        If n.Contains("int") Then
            sql = "CAST(tsql_checkint(" & inner & ", '" & n & "') AS INTEGER)"
        ElseIf n.Contains("char") OrElse n.Contains("text") OrElse n = "sysname" OrElse n = "xml" Then
            ' The length in varchar(n) is not applied: convert(varchar(3), 'abcdef') keeps all six
            ' characters here, while SQL Server gives 'abc'.
            sql = "CAST(" & inner & " AS TEXT)"
        ElseIf n = "float" OrElse n = "real" Then
            sql = "CAST(" & inner & " AS REAL)"
        ElseIf n.Contains("dec") OrElse n.Contains("num") OrElse n.Contains("money") Then
            ' Decimal casts go through REAL and round(), so results carry floating-point precision
            ' and no overflow error comes from a too-small precision, unlike SQL Server's exact
            ' decimal type.
            sql = "round(CAST(" & inner & " AS REAL), " & scale & ")"
        Else
            ' Any other type, such as date, datetime or uniqueidentifier, leaves the expression
            ' unconverted in parentheses, while SQL Server converts it.
            sql = "(" & inner & ")"
        End If
        ' Kept as tokens so that later passes still see the expression's parts.
        result.AddRange(Tokenize(sql))
        Return result
    End Function

    ' ---- TOP -> LIMIT ----------------------------------------------------------------------------

    Private Sub RewriteTop(list As List(Of Token))
        For i As Integer = list.Count - 1 To 0 Step -1
            ' Only TOP after SELECT is rewritten; UPDATE TOP (n) and DELETE TOP (n) reach SQLite
            ' unchanged.
            If Not list(i).IsWord("SELECT") Then Continue For
            Dim j As Integer = i + 1
            If j < list.Count AndAlso (list(j).IsWord("DISTINCT") OrElse list(j).IsWord("ALL")) Then j += 1
            If j + 1 >= list.Count OrElse Not list(j).IsWord("TOP") Then Continue For
            Dim count As Token
            If list(j + 1).IsOp("(") Then
                count = list(j + 2)
                list.RemoveRange(j, 4)
            Else
                count = list(j + 1)
                list.RemoveRange(j, 2)
            End If
            If j < list.Count AndAlso list(j).IsWord("PERCENT") Then
                Throw New TsqlException(50000, "TOP ... PERCENT is not supported by this SQL Server stand-in.")
            End If
            ' The SELECT ends at the ")" that closes its enclosing parenthesis, or at the end.
            Dim e As Integer = list.Count
            Dim depth As Integer = 0
            For k As Integer = i + 1 To list.Count - 1
                If list(k).IsOp("(") Then depth += 1
                If list(k).IsOp(")") Then
                    If depth = 0 Then e = k : Exit For
                    depth -= 1
                End If
            Next
            list.Insert(e, count)
            list.Insert(e, New Token(TokKind.Word, "LIMIT"))
        Next
    End Sub

    ' ---- division by zero ----------------------------------------------------------------------
    ' a / b becomes a / tsql_divisor(b); tsql_divisor raises error 8134 when b is 0.

    Private Sub RewriteDivision(list As List(Of Token))
        Dim i As Integer = 0
        While i < list.Count - 1
            If list(i).IsOp("/") Then
                Dim a As Integer = i + 1
                Dim b As Integer = a
                If list(b).IsOp("-") OrElse list(b).IsOp("+") Then b += 1
                If b < list.Count Then
                    If list(b).IsOp("(") Then
                        b = FindClose(list, b)
                    ElseIf list(b).Kind = TokKind.Word AndAlso b + 1 < list.Count AndAlso list(b + 1).IsOp("(") Then
                        b = FindClose(list, b + 1)
                    Else
                        While b + 2 < list.Count AndAlso list(b + 1).IsOp(".") : b += 2 : End While
                    End If
                End If
                If b >= a AndAlso b < list.Count Then
                    list.Insert(b + 1, New Token(TokKind.Op, ")"))
                    list.Insert(a, New Token(TokKind.Op, "("))
                    list.Insert(a, New Token(TokKind.Word, "tsql_divisor"))
                End If
            End If
            i += 1
        End While
    End Sub

    ' insert into t (a.Descricao, a.Definicao) -> insert into t (Descricao, Definicao)
    Private Sub StripInsertColumnPrefixes(list As List(Of Token))
        Dim k As Integer = 1
        If k < list.Count AndAlso list(k).IsWord("INTO") Then k += 1
        k += 1
        While k + 1 < list.Count AndAlso list(k).IsOp(".") : k += 2 : End While
        If k >= list.Count OrElse Not list(k).IsOp("(") OrElse (k + 1 < list.Count AndAlso list(k + 1).IsWord("SELECT")) Then Return
        Dim close As Integer = FindClose(list, k)
        For m As Integer = close - 1 To k + 2 Step -1
            If list(m).IsOp(".") AndAlso list(m - 1).Kind = TokKind.Word Then
                list.RemoveRange(m - 1, 2)
                m -= 1
            End If
        Next
    End Sub
End Module
