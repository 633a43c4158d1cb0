' T-SQL lexer and statement parser of the SQL Server stand-in (see Program.vb).
' The lexer turns the text into tokens (words, @variables, string literals, numbers, operators);
' the parser splits a batch into statements the way SQL Server does: statements need no ";",
' a new one starts at a statement keyword (SELECT, UPDATE, DECLARE, SET, IF...) outside
' parentheses, and IF/ELSE take one statement or a BEGIN...END block.

Public Enum TokKind
    Word    ' identifier or keyword ([x] and "x" too, with Quoted = True)
    Var     ' @name, @@name
    Str     ' string literal, Text holds the value without quotes (N prefix dropped)
    Num     ' number literal
    Op      ' operator or punctuation; also used for ready-made SQLite text
End Enum

Public Class Token
    Public Kind As TokKind
    Public Text As String
    Public Quoted As Boolean

    Public Sub New(kind As TokKind, text As String, Optional quoted As Boolean = False)
        Me.Kind = kind
        Me.Text = text
        Me.Quoted = quoted
    End Sub

    Public Function IsWord(word As String) As Boolean
        Return Kind = TokKind.Word AndAlso Not Quoted AndAlso String.Equals(Text, word, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function IsOp(op As String) As Boolean
        Return Kind = TokKind.Op AndAlso Text = op
    End Function

    ' The token as SQLite text.
    Public Function ToSql() As String
        Select Case Kind
            Case TokKind.Str
                Return "'" & Text.Replace("'", "''") & "'"
            Case TokKind.Word
                If Quoted OrElse Text.StartsWith("#") Then Return """" & Text.Replace("""", """""") & """"
                Return Text
            Case Else
                Return Text
        End Select
    End Function

    Public Overrides Function ToString() As String
        Return ToSql()
    End Function
End Class

' A statement of a batch. Kind is its first keyword in upper case (EXECUTE becomes EXEC),
' or IF / BLOCK for the compound forms.
Public Class Stmt
    Public Kind As String
    Public Toks As New List(Of Token)
    Public Cond As List(Of Token)
    Public ThenPart As Stmt
    Public ElsePart As Stmt
    Public Body As List(Of Stmt)
End Class

' An error to be reported to the client as a SQL Server error.
Public Class TsqlException
    Inherits Exception
    Public Number As Integer
    Public Severity As Byte = 16
    Public State As Byte = 1

    Public Sub New(number As Integer, message As String, Optional severity As Byte = 16)
        MyBase.New(message)
        Me.Number = number
        Me.Severity = severity
    End Sub
End Class

Public Module Lexer

    Public Function Tokenize(sql As String) As List(Of Token)
        Dim toks As New List(Of Token)
        Dim i As Integer = 0
        Dim n As Integer = sql.Length
        While i < n
            Dim c As Char = sql(i)
            Dim nx As Char = If(i + 1 < n, sql(i + 1), ChrW(0))
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso nx = "-"c Then
                While i < n AndAlso sql(i) <> vbLf : i += 1 : End While
            ElseIf c = "/"c AndAlso nx = "*"c Then
                Dim e As Integer = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(e < 0, n, e + 2)
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso nx = "'"c) Then
                If c <> "'"c Then i += 1
                Dim sb As New System.Text.StringBuilder()
                Dim j As Integer = i + 1
                Dim closed As Boolean = False
                While j < n
                    If sql(j) = "'"c Then
                        If j + 1 < n AndAlso sql(j + 1) = "'"c Then
                            sb.Append("'"c) : j += 2 : Continue While
                        End If
                        closed = True : Exit While
                    End If
                    sb.Append(sql(j)) : j += 1
                End While
                If Not closed Then Throw New TsqlException(105, "Unclosed quotation mark after the character string '" & sb.ToString() & "'.")
                toks.Add(New Token(TokKind.Str, sb.ToString()))
                i = j + 1
            ElseIf c = "["c OrElse c = """"c Then
                Dim close As Char = If(c = "["c, "]"c, """"c)
                ' A bracketed or double-quoted name ends at the first closing ] or ", so ]] or ""
                ' inside it does not stand for one escaped character as it does in SQL Server.
                Dim e As Integer = sql.IndexOf(close, i + 1)
                If e < 0 Then Throw New TsqlException(105, "Unclosed quotation mark after the character string '" & sql.Substring(i + 1) & "'.")
                toks.Add(New Token(TokKind.Word, sql.Substring(i + 1, e - i - 1), True))
                i = e + 1
            ElseIf c = "@"c Then
                Dim j As Integer = i + 1
                While j < n AndAlso (IsWordChar(sql(j)) OrElse sql(j) = "@"c) : j += 1 : End While
                toks.Add(New Token(TokKind.Var, sql.Substring(i, j - i)))
                i = j
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(nx)) Then
                Dim j As Integer = i
                While j < n AndAlso (Char.IsDigit(sql(j)) OrElse sql(j) = "."c) : j += 1 : End While
                If j < n AndAlso (sql(j) = "e"c OrElse sql(j) = "E"c) Then
                    j += 1
                    If j < n AndAlso (sql(j) = "+"c OrElse sql(j) = "-"c) Then j += 1
                    While j < n AndAlso Char.IsDigit(sql(j)) : j += 1 : End While
                End If
                toks.Add(New Token(TokKind.Num, sql.Substring(i, j - i)))
                i = j
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                Dim j As Integer = i
                While j < n AndAlso IsWordChar(sql(j)) : j += 1 : End While
                toks.Add(New Token(TokKind.Word, sql.Substring(i, j - i)))
                i = j
            Else
                Dim two As String = If(i + 1 < n, sql.Substring(i, 2), "")
                If two = ">=" OrElse two = "<=" OrElse two = "<>" OrElse two = "!=" OrElse two = "||" OrElse
                   two = "!<" OrElse two = "!>" OrElse two = "+=" OrElse two = "-=" Then
                    toks.Add(New Token(TokKind.Op, two))
                    i += 2
                Else
                    toks.Add(New Token(TokKind.Op, c.ToString()))
                    i += 1
                End If
            End If
        End While
        Return toks
    End Function

    Private Function IsWordChar(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "#"c OrElse c = "$"c
    End Function

    ' Index of the ")" that closes the "(" at index open, or -1.
    Public Function FindClose(toks As List(Of Token), open As Integer) As Integer
        Dim depth As Integer = 0
        For k As Integer = open To toks.Count - 1
            If toks(k).IsOp("(") Then depth += 1
            If toks(k).IsOp(")") Then
                depth -= 1
                If depth = 0 Then Return k
            End If
        Next
        Return -1
    End Function

    ' Index of the "(" that opens the ")" at index close, or -1.
    Public Function FindOpen(toks As List(Of Token), close As Integer) As Integer
        Dim depth As Integer = 0
        For k As Integer = close To 0 Step -1
            If toks(k).IsOp(")") Then depth += 1
            If toks(k).IsOp("(") Then
                depth -= 1
                If depth = 0 Then Return k
            End If
        Next
        Return -1
    End Function

    Public Function JoinSql(toks As IEnumerable(Of Token)) As String
        Return String.Join(" ", toks.Select(Function(t) t.ToSql()))
    End Function
End Module

Public Class Parser
    Private Shared ReadOnly StartWords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "INSERT", "UPDATE", "DELETE", "DECLARE", "SET", "IF", "ELSE", "BEGIN", "END", "EXEC",
        "EXECUTE", "CREATE", "DROP", "ALTER", "USE", "PRINT", "RETURN", "WHILE", "TRUNCATE", "COMMIT", "ROLLBACK"}

    Private toks As List(Of Token)
    Private p As Integer

    Public Shared Function Parse(sql As String) As List(Of Stmt)
        Dim ps As New Parser()
        ps.toks = Lexer.Tokenize(sql)
        Return ps.ParseList(False)
    End Function

    Private Function Peek() As Token
        Return If(p < toks.Count, toks(p), Nothing)
    End Function

    Private Sub SkipSemicolons()
        While p < toks.Count AndAlso toks(p).IsOp(";") : p += 1 : End While
    End Sub

    Private Function ParseList(inBlock As Boolean) As List(Of Stmt)
        Dim list As New List(Of Stmt)
        Do
            SkipSemicolons()
            If p >= toks.Count Then
                If inBlock Then Throw New TsqlException(102, "Incorrect syntax near 'BEGIN'.")
                Exit Do
            End If
            If inBlock AndAlso toks(p).IsWord("END") Then p += 1 : Exit Do
            list.Add(ParseOne())
        Loop
        Return list
    End Function

    Private Function ParseOne() As Stmt
        SkipSemicolons()
        Dim t As Token = Peek()
        If t Is Nothing Then Throw New TsqlException(102, "Incorrect syntax near the end of the batch.")
        If t.IsWord("IF") Then
            p += 1
            Dim s As New Stmt With {.Kind = "IF", .Cond = ReadUntilStatement()}
            If s.Cond.Count = 0 Then Throw New TsqlException(156, "Incorrect syntax near the keyword 'IF'.")
            s.ThenPart = ParseOne()
            SkipSemicolons()
            If Peek() IsNot Nothing AndAlso Peek().IsWord("ELSE") Then
                p += 1
                s.ElsePart = ParseOne()
            End If
            Return s
        End If
        ' Only BEGIN TRAN and BEGIN TRANSACTION stay plain statements; BEGIN TRY, BEGIN CATCH and
        ' BEGIN DISTRIBUTED TRANSACTION are read as BEGIN...END blocks here, unlike SQL Server.
        If t.IsWord("BEGIN") AndAlso Not (p + 1 < toks.Count AndAlso (toks(p + 1).IsWord("TRAN") OrElse toks(p + 1).IsWord("TRANSACTION"))) Then
            p += 1
            Return New Stmt With {.Kind = "BLOCK", .Body = ParseList(True)}
        End If
        If t.IsWord("ELSE") OrElse t.IsWord("END") Then
            Throw New TsqlException(156, "Incorrect syntax near the keyword '" & t.Text & "'.")
        End If
        ' WHILE is read as a plain statement that stops at the next statement keyword, so its body
        ' becomes a separate statement here, while SQL Server makes WHILE take one statement or a
        ' BEGIN...END block.
        Return ReadSimple()
    End Function

    ' IF condition: the tokens up to the statement that follows it.
    Private Function ReadUntilStatement() As List(Of Token)
        Dim cond As New List(Of Token)
        Dim depth As Integer = 0
        While p < toks.Count
            Dim t As Token = toks(p)
            If depth = 0 AndAlso t.Kind = TokKind.Word AndAlso Not t.Quoted AndAlso StartWords.Contains(t.Text) Then Exit While
            If t.IsOp("(") Then depth += 1
            If t.IsOp(")") Then depth -= 1
            cond.Add(t)
            p += 1
        End While
        Return cond
    End Function

    ' One plain statement: from its keyword up to ";" or the next statement keyword outside
    ' parentheses and CASE...END. INSERT...SELECT, UNION SELECT and UPDATE...SET stay one statement.
    Private Function ReadSimple() As Stmt
        Dim first As Token = toks(p)
        Dim kind As String = If(first.Kind = TokKind.Word, first.Text.ToUpperInvariant(), first.Text)
        If kind = "EXECUTE" Then kind = "EXEC"
        Dim s As New Stmt With {.Kind = kind}
        s.Toks.Add(first)
        p += 1
        Dim depth As Integer = 0, caseDepth As Integer = 0
        Dim seenSet As Boolean = False, seenValues As Boolean = False, seenSelect As Boolean = False
        While p < toks.Count
            Dim t As Token = toks(p)
            If depth = 0 Then
                If t.IsOp(";") Then Exit While
                If t.IsWord("CASE") Then caseDepth += 1
                If t.IsWord("END") AndAlso caseDepth > 0 Then
                    caseDepth -= 1
                ElseIf caseDepth = 0 AndAlso t.Kind = TokKind.Word AndAlso Not t.Quoted AndAlso StartWords.Contains(t.Text) Then
                    Dim prev As Token = s.Toks(s.Toks.Count - 1)
                    Dim continues As Boolean = False
                    ' A CTE is split here: in WITH x AS (SELECT 1) SELECT * FROM x the outer
                    ' SELECT follows ")" and starts a new statement, while SQL Server runs the
                    ' WITH...SELECT as one statement.
                    If t.IsWord("SELECT") Then
                        continues = prev.IsWord("UNION") OrElse prev.IsWord("ALL") OrElse prev.IsWord("EXCEPT") OrElse
                                    prev.IsWord("INTERSECT") OrElse (kind = "INSERT" AndAlso Not seenValues AndAlso Not seenSelect) OrElse
                                    (kind = "CREATE" AndAlso prev.IsWord("AS"))
                        seenSelect = True
                    ElseIf t.IsWord("SET") AndAlso kind = "UPDATE" AndAlso Not seenSet Then
                        continues = True
                        seenSet = True
                    End If
                    If Not continues Then Exit While
                End If
                If t.IsWord("VALUES") Then seenValues = True
            End If
            If t.IsOp("(") Then depth += 1
            If t.IsOp(")") Then depth -= 1
            s.Toks.Add(t)
            p += 1
        End While
        Return s
    End Function
End Class
