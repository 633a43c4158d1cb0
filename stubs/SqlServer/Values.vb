' Values and types of the SQL Server stand-in (see Program.vb): the kinds of values sent to the
' client, T-SQL variables and their conversions, date text, and the SQLite functions that give
' SQL Server's errors (divide by zero, bad conversion to an integer).
Imports System.Globalization
Imports Mono.Data.Sqlite

' How a column goes over TDS: INTN(4/8), DECIMALN, FLTN(8), BITN, DATETIMN, NVARCHAR.
Public Enum ValueKind
    Runtime     ' no declared type: decided from the values
    Int4
    Int8
    Dec
    Float
    Bit
    DateTime
    Text
End Enum

' A T-SQL variable or sp_executesql parameter.
Public Class Variable
    Public Name As String
    Public TypeName As String
    Public Scale As Integer
    Public Value As Object  ' Nothing for NULL; otherwise Long, Double or String

    Public Sub New(name As String, typeName As String, Optional scale As Integer = 0, Optional value As Object = Nothing)
        Me.Name = name
        Me.TypeName = typeName
        Me.Scale = scale
        Me.Value = value
    End Sub
End Class

' One result set: column names, SQLite declared types ("" for expressions) and the rows.
Public Class ResultSet
    Public Names As New List(Of String)
    Public DeclTypes As New List(Of String)
    Public Rows As New List(Of Object())
End Class

' The end of a statement: a DONE token with a row count.
Public Class DoneInfo
    Public Count As Long
    Public CurCmd As Integer   ' 0xC1 select, 0xC3 insert, 0xC4 delete, 0xC5 update
End Class

Public Module Values
    Public ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    Private ReadOnly DateFormats As String() = {
        "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd",
        "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss", "yyyyMMdd HH:mm:ss.FFFFFFF", "yyyyMMdd HH:mm:ss",
        "yyyyMMdd HH:mm", "yyyyMMdd"}

    ' Kind of a SQLite declared type ("REAL DECIMAL(18,2)", "TEXT DATETIME", "NVARCHAR(50)", "INT"...)
    ' or of a T-SQL type name.
    Public Function KindOfDeclType(decl As String) As ValueKind
        Dim d As String = If(decl, "").ToUpperInvariant()
        If d = "" Then Return ValueKind.Runtime
        If d.Contains("DATE") OrElse d.Contains("TIME") Then Return ValueKind.DateTime
        If d.Contains("CHAR") OrElse d.Contains("TEXT") OrElse d.Contains("CLOB") OrElse d.StartsWith("SYSNAME") OrElse
           d.StartsWith("XML") OrElse d.StartsWith("UNIQUEIDENTIFIER") Then Return ValueKind.Text
        If d.Contains("DEC") OrElse d.Contains("NUMERIC") OrElse d.Contains("MONEY") Then Return ValueKind.Dec
        If d.Contains("BIGINT") Then Return ValueKind.Int8
        If d.Contains("INT") Then Return ValueKind.Int4
        If d.Contains("BIT") Then Return ValueKind.Bit
        If d.Contains("FLOA") OrElse d.Contains("REAL") OrElse d.Contains("DOUB") Then Return ValueKind.Float
        Return ValueKind.Runtime
    End Function

    ' Precision and scale of a decimal type: "(p,s)" in the declaration, else 18,0 (money 19,4).
    Public Sub DecimalSize(decl As String, ByRef precision As Integer, ByRef scale As Integer)
        precision = 18 : scale = 0
        If decl.ToUpperInvariant().Contains("MONEY") Then precision = 19 : scale = 4
        Dim open As Integer = decl.IndexOf("("c)
        Dim close As Integer = decl.IndexOf(")"c)
        If open < 0 OrElse close < open Then Return
        Dim parts As String() = decl.Substring(open + 1, close - open - 1).Split(","c)
        precision = Math.Max(1, Math.Min(38, CInt(Val(parts(0)))))
        scale = If(parts.Length > 1, Math.Max(0, Math.Min(precision, CInt(Val(parts(1))))), 0)
    End Sub

    Public Function TryParseDate(s As String, ByRef d As Date) As Boolean
        Return Date.TryParseExact(s.Trim(), DateFormats, Inv, DateTimeStyles.None, d)
    End Function

    ' 'yyyyMMdd HH:mm:ss.fff', 'yyyy-MM-dd' and the like become 'yyyy-MM-dd HH:mm:ss.fff'.
    Public Function NormalizeDateText(s As String) As String
        Dim d As Date
        If TryParseDate(s, d) Then Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv)
        Return s
    End Function

    Public Function ToText(v As Object) As String
        If TypeOf v Is Double Then Return CDbl(v).ToString("R", Inv)
        If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", Inv)
        If TypeOf v Is Byte() Then Return "0x" & BitConverter.ToString(CType(v, Byte())).Replace("-", "")
        Return Convert.ToString(v, Inv)
    End Function

    ' Value assigned to a variable of the given T-SQL type, converted as SQL Server converts it.
    ' decimal(p,s) rounds to s places; a text that is not a number raises SQL Server's error.
    Public Function Coerce(v As Object, typeName As String, scale As Integer) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
        Dim kind As ValueKind = KindOfDeclType(typeName)
        Select Case kind
            Case ValueKind.Int4, ValueKind.Int8, ValueKind.Bit
                Dim l As Long
                If TypeOf v Is String Then
                    Dim s As String = CStr(v).Trim()
                    If s = "" Then
                        l = 0
                    ElseIf Not Long.TryParse(s, NumberStyles.Integer, Inv, l) Then
                        Throw New TsqlException(245, "Conversion failed when converting the nvarchar value '" & s & "' to data type " & typeName.ToLowerInvariant() & ".")
                    End If
                ElseIf TypeOf v Is Double Then
                    l = CLng(Math.Truncate(CDbl(v)))
                ElseIf TypeOf v Is Boolean Then
                    l = If(CBool(v), 1, 0)
                Else
                    l = Convert.ToInt64(v, Inv)
                End If
                If kind = ValueKind.Bit AndAlso l <> 0 Then l = 1
                Return l
            Case ValueKind.Dec, ValueKind.Float
                Dim d As Double
                If TypeOf v Is String Then
                    If Not Double.TryParse(CStr(v).Trim(), NumberStyles.Float, Inv, d) Then
                        Throw New TsqlException(8114, "Error converting data type nvarchar to " & typeName.ToLowerInvariant() & ".")
                    End If
                Else
                    d = Convert.ToDouble(v, Inv)
                End If
                If kind = ValueKind.Dec Then d = Math.Round(d, scale, MidpointRounding.AwayFromZero)
                Return d
            Case ValueKind.DateTime
                Return NormalizeDateText(ToText(v))
            Case ValueKind.Text
                Return ToText(v)
        End Select
        Return v
    End Function
End Module

' tsql_divisor(x): x, or SQL Server's error 8134 when x is zero (SQLite would give NULL).
<SqliteFunction(Name:="tsql_divisor", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class DivisorFunction
    Inherits SqliteFunction

    Public Overrides Function Invoke(args As Object()) As Object
        Dim v As Object = args(0)
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
        Dim d As Double
        If TypeOf v Is String Then
            If Not Double.TryParse(CStr(v), NumberStyles.Float, Values.Inv, d) Then d = 0
        Else
            d = Convert.ToDouble(v, Values.Inv)
        End If
        If d = 0 Then Return New Exception("tsql:8134:Divide by zero error encountered.")
        Return v
    End Function
End Class

' tsql_checkint(x, 'bigint'): x, or SQL Server's conversion error when x is text that is not
' an integer. Used inside CAST(... AS INTEGER) for convert(int/bigint, x).
<SqliteFunction(Name:="tsql_checkint", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class CheckIntFunction
    Inherits SqliteFunction

    Public Overrides Function Invoke(args As Object()) As Object
        Dim v As Object = args(0)
        If TypeOf v Is String Then
            Dim s As String = CStr(v).Trim()
            Dim l As Long
            If s = "" Then Return 0L
            If Long.TryParse(s, NumberStyles.Integer, Values.Inv, l) Then Return l
            Dim typeName As String = Convert.ToString(args(1))
            If typeName = "bigint" Then Return New Exception("tsql:8114:Error converting data type nvarchar to bigint.")
            Return New Exception("tsql:245:Conversion failed when converting the nvarchar value '" & s & "' to data type " & typeName & ".")
        End If
        Return v
    End Function
End Class
