' SQL Server stand-in: the T-SQL built-in functions, LIKE, '+' and value typing that SQLite lacks
' or does differently. They stand in for SQL Server's own functions and its data type rules.

Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Friend Module EngineFunctions
    Friend Const IsoFormat As String = "yyyy-MM-dd HH:mm:ss.fff"
    Private ReadOnly LikeCache As New System.Collections.Concurrent.ConcurrentDictionary(Of String, Regex)
    Private ReadOnly IsoRegex As New Regex("^\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}(\.\d{1,7})?$", RegexOptions.Compiled)
    Private ReadOnly DateLiteral As New Regex("^\s*\d{1,2}[ -][A-Za-z]{3,9}[ -]\d{4}(\s+\d{1,2}:\d{2}(:\d{2}(\.\d+)?)?\s*([AaPp][Mm])?)?\s*$", RegexOptions.Compiled)

    Friend Sub Register(cn As SqliteConnection)
        cn.CreateFunction(Of Object, Object, Object)("tsql_add", Function(a, b) TsqlAdd(a, b), True)
        cn.CreateFunction(Of Object, Object)("tsql_len", Function(a) If(IsNull(a), Nothing, CObj(CLng(ToText(a).TrimEnd(" "c).Length))), True)
        cn.CreateFunction(Of Object, Object)("tsql_reverse", Function(a) If(IsNull(a), Nothing, CObj(StrReverse(ToText(a)))), True)
        cn.CreateFunction(Of Object, Object, Object)("tsql_charindex", Function(a, b) CharIndex(a, b, 1L), True)
        cn.CreateFunction(Of Object, Object, Object, Object)("tsql_charindex", Function(a, b, c) CharIndex(a, b, c), True)
        cn.CreateFunction(Of Object, Object, Object)("tsql_left", Function(a, n) LeftRight(a, n, True), True)
        cn.CreateFunction(Of Object, Object, Object)("tsql_right", Function(a, n) LeftRight(a, n, False), True)
        cn.CreateFunction(Of Object)("tsql_getdate", Function() CObj(Date.Now.ToString(IsoFormat, CultureInfo.InvariantCulture)), False)
        cn.CreateFunction(Of Object, Object)("tsql_todate", Function(a) ToIsoDate(a), True)
        cn.CreateFunction(Of Object, Object, Object)("like", Function(p, s) TsqlLike(p, s, Nothing), True)
        cn.CreateFunction(Of Object, Object, Object, Object)("like", Function(p, s, e) TsqlLike(p, s, e), True)
    End Sub

    Friend Function IsNull(v As Object) As Boolean
        Return v Is Nothing OrElse TypeOf v Is DBNull
    End Function

    Private Function IsNumber(v As Object) As Boolean
        Return TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Double OrElse TypeOf v Is Decimal OrElse TypeOf v Is Boolean
    End Function

    Friend Function ToText(v As Object) As String
        If TypeOf v Is Double Then Return CDbl(v).ToString(CultureInfo.InvariantCulture)
        If TypeOf v Is Byte() Then Return Encoding.UTF8.GetString(CType(v, Byte()))
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>T-SQL '+': numbers add, strings concatenate, NULL gives NULL.</summary>
    Friend Function TsqlAdd(a As Object, b As Object) As Object
        If IsNull(a) OrElse IsNull(b) Then Return Nothing
        If IsNumber(a) AndAlso IsNumber(b) Then
            ' Two integers are added as 64-bit values. SQL Server adds two int values as int and
            ' raises an arithmetic overflow error past 2147483647. Here the larger sum is returned
            ' instead.
            If (TypeOf a Is Long OrElse TypeOf a Is Integer) AndAlso (TypeOf b Is Long OrElse TypeOf b Is Integer) Then Return Convert.ToInt64(a) + Convert.ToInt64(b)
            ' Decimal operands are added as Double, so exact decimal arithmetic is lost. For
            ' example, 0.1 + 0.2 gives 0.30000000000000004, where SQL Server's decimal addition
            ' gives 0.3.
            Return Convert.ToDouble(a, CultureInfo.InvariantCulture) + Convert.ToDouble(b, CultureInfo.InvariantCulture)
        End If
        If IsNumber(a) OrElse IsNumber(b) Then
            ' number + string: SQL Server converts the string to the number's type
            Dim s As String = ToText(If(IsNumber(a), b, a))
            Dim l As Long, d As Double
            Dim n As Object = If(IsNumber(a), a, b)
            If (TypeOf n Is Long OrElse TypeOf n Is Integer) AndAlso Long.TryParse(s.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, l) Then Return Convert.ToInt64(n) + l
            ' An int plus '1.5' gives the Double 2.5 here. SQL Server fails that conversion with
            ' error 245.
            If Double.TryParse(s.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return Convert.ToDouble(n, CultureInfo.InvariantCulture) + d
            Throw New SqlServerError("Conversion failed when converting the nvarchar value '" & s & "' to data type int.", 245)
        End If
        Return ToText(a) & ToText(b)
    End Function

    Private Function CharIndex(needle As Object, hay As Object, start As Object) As Object
        If IsNull(needle) OrElse IsNull(hay) Then Return Nothing
        Dim s As Integer = 0
        If Not IsNull(start) Then s = Math.Max(0, CInt(Convert.ToInt64(start)) - 1)
        Dim h As String = ToText(hay)
        If s > h.Length Then Return 0L
        Return CLng(h.IndexOf(ToText(needle), s, StringComparison.OrdinalIgnoreCase) + 1)
    End Function

    Private Function LeftRight(a As Object, n As Object, isLeft As Boolean) As Object
        If IsNull(a) OrElse IsNull(n) Then Return Nothing
        Dim s As String = ToText(a)
        Dim k As Long = Convert.ToInt64(n)
        If k < 0 Then k = 0 ' SQL Server raises error 536 here; the stand-in gives ''
        If k > s.Length Then k = s.Length
        Return If(isLeft, s.Substring(0, CInt(k)), s.Substring(s.Length - CInt(k)))
    End Function

    ''' <summary>T-SQL LIKE: % _ [abc] [^abc], case-insensitive.</summary>
    Friend Function TsqlLike(pattern As Object, value As Object, escape As Object) As Object
        If IsNull(pattern) OrElse IsNull(value) Then Return Nothing
        Dim p As String = ToText(pattern)
        Dim esc As String = If(IsNull(escape), "", ToText(escape))
        Dim re As Regex = LikeCache.GetOrAdd(esc & ChrW(0) & p, Function(k) New Regex(LikeToRegex(p, esc), RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant))
        Return If(re.IsMatch(ToText(value)), 1L, 0L)
    End Function

    Friend Function LikeMatch(pattern As String, value As String) As Boolean
        Return CLng(TsqlLike(pattern, value, Nothing)) = 1L
    End Function

    Private Function LikeToRegex(p As String, esc As String) As String
        Dim sb As New StringBuilder("^")
        Dim i As Integer = 0
        While i < p.Length
            Dim c As Char = p(i)
            If esc.Length = 1 AndAlso c = esc(0) AndAlso i + 1 < p.Length Then
                sb.Append(Regex.Escape(p(i + 1).ToString()))
                i += 2
                Continue While
            End If
            Select Case c
                Case "%"c
                    sb.Append(".*")
                Case "_"c
                    sb.Append(".")
                Case "["c
                    Dim j As Integer = p.IndexOf("]"c, i + 2)
                    If j < 0 Then
                        sb.Append("\[")
                    Else
                        Dim body As String = p.Substring(i + 1, j - i - 1)
                        Dim neg As Boolean = body.StartsWith("^")
                        If neg Then body = body.Substring(1)
                        Dim cls As New StringBuilder(If(neg, "[^", "["))
                        For k As Integer = 0 To body.Length - 1
                            Dim ch As Char = body(k)
                            If ch = "-"c AndAlso k > 0 AndAlso k < body.Length - 1 Then
                                cls.Append("-")
                            ElseIf ch = "\"c OrElse ch = "]"c OrElse ch = "["c OrElse ch = "^"c OrElse ch = "-"c Then
                                cls.Append("\").Append(ch)
                            Else
                                cls.Append(ch)
                            End If
                        Next
                        sb.Append(cls.Append("]").ToString())
                        i = j
                    End If
                Case Else
                    sb.Append(Regex.Escape(c.ToString()))
            End Select
            i += 1
        End While
        Return sb.Append("$").ToString()
    End Function

    ''' <summary>A string literal in SQLQuotes' date form ('5 Mar 2024', '5 Mar 2024 02:07:09 PM') as the ISO text dates are stored in; Nothing when it is not one.</summary>
    Friend Function DateLiteralToIso(s As String) As String
        If s.Length > 40 OrElse Not DateLiteral.IsMatch(s) Then Return Nothing
        Dim d As Date
        If Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, d) Then Return d.ToString(IsoFormat, CultureInfo.InvariantCulture)
        Return Nothing
    End Function

    Private Function ToIsoDate(v As Object) As Object
        If IsNull(v) Then Return Nothing
        Try
            Return CDate(ParseDate(v)).ToString(IsoFormat, CultureInfo.InvariantCulture)
        Catch ex As FormatException
            Throw New SqlServerError("Conversion failed when converting date and/or time from character string.", 241)
        End Try
    End Function

    ''' <summary>A value as it is bound to SQLite.</summary>
    Friend Function ToSqliteValue(v As Object) As Object
        If v Is Nothing Then Return DBNull.Value
        If TypeOf v Is Date Then Return CDate(v).ToString(IsoFormat, CultureInfo.InvariantCulture)
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        ' Decimal values are bound as Double, so precision beyond about 15 significant digits is
        ' lost. SQL Server's decimal type keeps that precision.
        If TypeOf v Is Decimal Then Return CDbl(CDec(v))
        If TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then Return Convert.ToInt64(v)
        If TypeOf v Is Single Then Return CDbl(CSng(v))
        If TypeOf v Is Guid Then Return v.ToString()
        Return v
    End Function

    ''' <summary>The SQL Server type of a result column, from its declared type or else from its values.</summary>
    ''' <summary>The type SQL Server gives an expression whose type shows in its form (CAST, COUNT, a literal...); Nothing when it does not.</summary>
    Friend Function StaticType(e As Microsoft.SqlServer.TransactSql.ScriptDom.ScalarExpression) As ColType?
        While TypeOf e Is Microsoft.SqlServer.TransactSql.ScriptDom.ParenthesisExpression
            e = CType(e, Microsoft.SqlServer.TransactSql.ScriptDom.ParenthesisExpression).Expression
        End While
        Dim dt As Microsoft.SqlServer.TransactSql.ScriptDom.DataTypeReference = Nothing
        If TypeOf e Is Microsoft.SqlServer.TransactSql.ScriptDom.CastCall Then dt = CType(e, Microsoft.SqlServer.TransactSql.ScriptDom.CastCall).DataType
        If TypeOf e Is Microsoft.SqlServer.TransactSql.ScriptDom.ConvertCall Then dt = CType(e, Microsoft.SqlServer.TransactSql.ScriptDom.ConvertCall).DataType
        If dt IsNot Nothing Then
            Select Case dt.Name.BaseIdentifier.Value.ToUpperInvariant()
                Case "INT", "SMALLINT", "TINYINT" : Return ColType.Int
                Case "BIGINT" : Return ColType.BigInt
                Case "BIT" : Return ColType.Bit
                Case "DATETIME", "DATE", "SMALLDATETIME", "DATETIME2" : Return ColType.DateTime
                ' CAST or CONVERT to DECIMAL, NUMERIC, MONEY or REAL reaches the client as a
                ' Double. SqlClient would give a Decimal, or a Single for REAL. SMALLINT and
                ' TINYINT come back as Int32 rather than Int16 and Byte.
                Case "FLOAT", "REAL", "DECIMAL", "NUMERIC", "MONEY" : Return ColType.Float
                Case Else : Return ColType.NVarChar
            End Select
        End If
        If TypeOf e Is Microsoft.SqlServer.TransactSql.ScriptDom.StringLiteral Then Return ColType.NVarChar
        If TypeOf e Is Microsoft.SqlServer.TransactSql.ScriptDom.IntegerLiteral Then Return ColType.Int
        If TypeOf e Is Microsoft.SqlServer.TransactSql.ScriptDom.FunctionCall Then
            Select Case CType(e, Microsoft.SqlServer.TransactSql.ScriptDom.FunctionCall).FunctionName.Value.ToUpperInvariant()
                Case "COUNT", "LEN", "CHARINDEX", "DATALENGTH" : Return ColType.Int
                Case "GETDATE", "SYSDATETIME" : Return ColType.DateTime
                ' SQL Server types SCOPE_IDENTITY as numeric(38,0), so SqlClient returns a
                ' Decimal. Here the client gets an Int32, or an Int64 when the value does not fit.
                Case "SCOPE_IDENTITY" : Return ColType.Int
                Case "ORIGINAL_LOGIN", "SUSER_SNAME", "REVERSE", "USER_NAME" : Return ColType.NVarChar
            End Select
        End If
        If TypeOf e Is Microsoft.SqlServer.TransactSql.ScriptDom.LeftFunctionCall OrElse TypeOf e Is Microsoft.SqlServer.TransactSql.ScriptDom.RightFunctionCall Then Return ColType.NVarChar
        Return Nothing
    End Function

    Friend Function ColumnType(decl As String, rows As List(Of Object()), col As Integer, hint As ColType?) As ColType
        Dim d As String = decl
        Dim p As Integer = d.IndexOf("("c)
        If p >= 0 Then d = d.Substring(0, p)
        d = d.Trim()
        Select Case d
            Case "INT", "SMALLINT", "TINYINT"
                Return If(FitsInt(rows, col), ColType.Int, ColType.BigInt)
            Case "BIGINT"
                Return ColType.BigInt
            Case "BIT"
                Return ColType.Bit
            Case "DATETIME", "DATE", "SMALLDATETIME", "DATETIME2"
                Return ColType.DateTime
            Case "FLOAT", "DECIMAL", "NUMERIC", "MONEY", "DOUBLE"
                Return ColType.Float
            ' UNIQUEIDENTIFIER columns reach the client as strings, where SqlClient returns Guid
            ' values.
            Case "NVARCHAR", "VARCHAR", "NCHAR", "CHAR", "NTEXT", "UNIQUEIDENTIFIER", "SYSNAME"
                Return ColType.NVarChar
        End Select
        If hint.HasValue Then Return If(hint.Value = ColType.Int AndAlso Not FitsInt(rows, col), ColType.BigInt, hint.Value)
        ' no declared type: look at the values
        Dim anyLong As Boolean = False, anyDouble As Boolean = False, anyText As Boolean = False, allIso As Boolean = True
        For Each r As Object() In rows
            Dim v As Object = r(col)
            If TypeOf v Is Long Then
                anyLong = True
            ElseIf TypeOf v Is Double Then
                anyDouble = True
            ElseIf TypeOf v Is String Then
                anyText = True
                If Not IsoRegex.IsMatch(CStr(v)) Then allIso = False
            End If
        Next
        ' A column with no declared type is judged by its values. If every value is text in the
        ' ISO form, the column comes back as DateTime, even where SQL Server would send nvarchar.
        If anyText Then Return If(allIso AndAlso Not anyLong AndAlso Not anyDouble, ColType.DateTime, ColType.NVarChar)
        If anyDouble Then Return ColType.Float
        If anyLong Then Return If(FitsInt(rows, col), ColType.Int, ColType.BigInt)
        If d = "INTEGER" Then Return ColType.Int
        If d = "REAL" Then Return ColType.Float
        Return ColType.NVarChar
    End Function

    Private Function FitsInt(rows As List(Of Object()), col As Integer) As Boolean
        For Each r As Object() In rows
            If TypeOf r(col) Is Long Then
                Dim l As Long = CLng(r(col))
                If l > Integer.MaxValue OrElse l < Integer.MinValue Then Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>A SQLite value as the client gets it for the column type.</summary>
    Friend Function ToClientValue(v As Object, t As ColType) As Object
        If IsNull(v) Then Return DBNull.Value
        Try
            Select Case t
                Case ColType.Int
                    Return Convert.ToInt32(v, CultureInfo.InvariantCulture)
                Case ColType.BigInt
                    Return Convert.ToInt64(v, CultureInfo.InvariantCulture)
                Case ColType.Float
                    Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
                Case ColType.Bit
                    If TypeOf v Is String Then
                        Dim s As String = CStr(v).Trim()
                        If s.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return True
                        If s.Equals("false", StringComparison.OrdinalIgnoreCase) Then Return False
                    End If
                    Return Convert.ToDouble(v, CultureInfo.InvariantCulture) <> 0
                Case ColType.DateTime
                    Return ParseDate(v)
                Case Else
                    Return ToText(v)
            End Select
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
            Throw New SqlServerError("Conversion failed when converting the value '" & ToText(v) & "' to data type " & t.ToString().ToLowerInvariant() & ".", 245)
        End Try
    End Function

    Friend Function ParseDate(v As Object) As Object
        If TypeOf v Is Date Then Return v
        Dim s As String = ToText(v).Trim()
        Dim d As Date
        If Date.TryParseExact(s, New String() {IsoFormat, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss.FFFFFFF"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        If Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Throw New FormatException()
    End Function

    ''' <summary>An exception as the SQL Server error the client sees.</summary>
    Friend Function ToSqlServerError(ex As Exception) As SqlServerError
        If TypeOf ex Is SqlServerError Then Return CType(ex, SqlServerError)
        Dim sq As SqliteException = TryCast(ex, SqliteException)
        If sq Is Nothing Then
            If ex.InnerException IsNot Nothing AndAlso (TypeOf ex.InnerException Is SqlServerError OrElse TypeOf ex.InnerException Is SqliteException) Then Return ToSqlServerError(ex.InnerException)
            Return New SqlServerError(ex.Message, 50000)
        End If
        Dim m As String = sq.Message
        Dim q As Match = Regex.Match(m, "^SQLite Error \d+: '(.*)'\.?$", RegexOptions.Singleline)
        If q.Success Then m = q.Groups(1).Value
        Dim mm As Match
        mm = Regex.Match(m, "^no such table: (?:\w+\.)?(.+)$")
        If mm.Success Then Return New SqlServerError("Invalid object name '" & mm.Groups(1).Value & "'.", 208)
        mm = Regex.Match(m, "^no such column: (?:[^.]+\.)?(.+)$")
        If mm.Success Then Return New SqlServerError("Invalid column name '" & mm.Groups(1).Value & "'.", 207)
        mm = Regex.Match(m, "^ambiguous column name: (?:[^.]+\.)?(.+)$")
        If mm.Success Then Return New SqlServerError("Ambiguous column name '" & mm.Groups(1).Value & "'.", 209)
        mm = Regex.Match(m, "^UNIQUE constraint failed: (\w+)\.")
        ' Every SQLite uniqueness failure becomes error 2627 with an invented constraint name
        ' UQ_<table>. For a unique index, SQL Server instead raises 2601, naming the real index.
        If mm.Success Then Return New SqlServerError("Violation of UNIQUE KEY constraint 'UQ_" & mm.Groups(1).Value & "'. Cannot insert duplicate key in object 'dbo." & mm.Groups(1).Value & "'.", 2627)
        mm = Regex.Match(m, "^NOT NULL constraint failed: (\w+)\.(\w+)")
        If mm.Success Then Return New SqlServerError("Cannot insert the value NULL into column '" & mm.Groups(2).Value & "', table 'dbo." & mm.Groups(1).Value & "'; column does not allow nulls. INSERT fails.", 515)
        If m.StartsWith("Conversion failed when converting date") Then Return New SqlServerError(m, 241)
        If m.StartsWith("Conversion failed when converting") Then Return New SqlServerError(m, 245)
        mm = Regex.Match(m, "^near ""(.*)"": syntax error")
        If mm.Success Then Return New SqlServerError("Incorrect syntax near '" & mm.Groups(1).Value & "'.", 102)
        mm = Regex.Match(m, "^table (\w+) already exists")
        If mm.Success Then Return New SqlServerError("There is already an object named '" & mm.Groups(1).Value & "' in the database.", 2714)
        Return New SqlServerError(m, 50000)
    End Function
End Module
