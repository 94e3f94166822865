' SQL Server stand-in: turns one T-SQL statement or expression (a ScriptDom fragment) into SQLite
' SQL. It stands in for SQL Server's dialect: N'' literals, [names], TOP, '+', the built-in
' functions, @variables, table variables, PIVOT, DELETE alias FROM ... JOIN and OPENQUERY.

Imports System.Globalization
Imports System.Text
Imports Microsoft.SqlServer.TransactSql.ScriptDom

Friend Class SqlTranslator
    Private ReadOnly S As SqlSession
    Private Tokens As IList(Of TSqlParserToken)
    Private ReadOnly Starts As New Dictionary(Of Integer, List(Of TSqlFragment))
    Private ReadOnly Active As New HashSet(Of TSqlFragment)

    ' T-SQL function name -> SQLite function name
    Private Shared ReadOnly FunctionMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"LEN", "tsql_len"}, {"ISNULL", "ifnull"}, {"CHARINDEX", "tsql_charindex"}, {"REVERSE", "tsql_reverse"},
        {"GETDATE", "tsql_getdate"}, {"SYSDATETIME", "tsql_getdate"}, {"SUBSTRING", "substr"},
        {"LEFT", "tsql_left"}, {"RIGHT", "tsql_right"}}

    Friend Sub New(session As SqlSession)
        S = session
    End Sub

    Friend Function Translate(f As TSqlFragment) As String
        Tokens = f.ScriptTokenStream
        f.Accept(New Collector(Me))
        Return Emit(f)
    End Function

    Private Sub AddNode(n As TSqlFragment)
        If n.FirstTokenIndex < 0 Then Return
        Dim l As List(Of TSqlFragment) = Nothing
        If Not Starts.TryGetValue(n.FirstTokenIndex, l) Then
            l = New List(Of TSqlFragment)
            Starts(n.FirstTokenIndex) = l
        End If
        l.Add(n)
    End Sub

    ''' <summary>Finds the nodes that need more than token-by-token translation.</summary>
    Private Class Collector
        Inherits TSqlFragmentVisitor
        Private ReadOnly T As SqlTranslator
        Sub New(t As SqlTranslator)
            Me.T = t
        End Sub
        Public Overrides Sub Visit(node As BinaryExpression)
            If node.BinaryExpressionType = BinaryExpressionType.Add Then T.AddNode(node)
        End Sub
        Public Overrides Sub Visit(node As QuerySpecification)
            If node.TopRowFilter IsNot Nothing Then T.AddNode(node)
        End Sub
        Public Overrides Sub Visit(node As SelectSetVariable)
            T.AddNode(node)
        End Sub
        Public Overrides Sub Visit(node As ExpressionWithSortOrder)
            T.AddNode(node)
        End Sub
        Public Overrides Sub Visit(node As CastCall)
            T.AddNode(node)
        End Sub
        Public Overrides Sub Visit(node As ConvertCall)
            T.AddNode(node)
        End Sub
        Public Overrides Sub Visit(node As ExistsPredicate)
            T.AddNode(node)
        End Sub
        Public Overrides Sub Visit(node As PivotedTableReference)
            T.AddNode(node)
        End Sub
        Public Overrides Sub Visit(node As OpenQueryTableReference)
            T.AddNode(node)
        End Sub
    End Class

    Private Function Emit(f As TSqlFragment) As String
        Return EmitRange(f.FirstTokenIndex, f.LastTokenIndex)
    End Function

    Private Function EmitRange(first As Integer, last As Integer) As String
        Dim sb As New StringBuilder
        Dim i As Integer = first
        While i <= last
            Dim node As TSqlFragment = Nothing
            Dim l As List(Of TSqlFragment) = Nothing
            If Starts.TryGetValue(i, l) Then
                For Each n As TSqlFragment In l
                    If Not Active.Contains(n) AndAlso n.LastTokenIndex <= last AndAlso (node Is Nothing OrElse n.LastTokenIndex > node.LastTokenIndex) Then node = n
                Next
            End If
            If node IsNot Nothing Then
                Active.Add(node)
                sb.Append(" ").Append(EmitNode(node)).Append(" ")
                Active.Remove(node)
                i = node.LastTokenIndex + 1
            Else
                i = EmitToken(i, last, sb)
            End If
        End While
        Return sb.ToString()
    End Function

    Private Function EmitNode(n As TSqlFragment) As String
        If TypeOf n Is BinaryExpression Then
            Dim b As BinaryExpression = CType(n, BinaryExpression)
            Return "tsql_add(" & Emit(b.FirstExpression) & ", " & Emit(b.SecondExpression) & ")"
        ElseIf TypeOf n Is QuerySpecification Then
            Dim q As QuerySpecification = CType(n, QuerySpecification)
            Dim top As TopRowFilter = q.TopRowFilter
            ' TOP becomes a plain LIMIT, so TOP n PERCENT keeps n rows here and WITH TIES is
            ' ignored, unlike in SQL Server.
            Return EmitRange(q.FirstTokenIndex, top.FirstTokenIndex - 1) & " " & EmitRange(top.LastTokenIndex + 1, q.LastTokenIndex) & " LIMIT " & Emit(top.Expression)
        ElseIf TypeOf n Is SelectSetVariable Then
            Return Emit(CType(n, SelectSetVariable).Expression)
        ElseIf TypeOf n Is ExpressionWithSortOrder Then
            Dim e As ExpressionWithSortOrder = CType(n, ExpressionWithSortOrder)
            Dim tail As String = EmitRange(e.Expression.LastTokenIndex + 1, e.LastTokenIndex)
            If TypeOf e.Expression Is IntegerLiteral Then Return Emit(e.Expression) & tail
            Return Emit(e.Expression) & " COLLATE NOCASE " & tail
        ElseIf TypeOf n Is CastCall Then
            Return EmitCast(CType(n, CastCall).Parameter, CType(n, CastCall).DataType)
        ElseIf TypeOf n Is ConvertCall Then
            ' The CONVERT style argument is ignored here, whereas SQL Server uses it to choose the
            ' date or number format.
            Return EmitCast(CType(n, ConvertCall).Parameter, CType(n, ConvertCall).DataType)
        ElseIf TypeOf n Is ExistsPredicate Then
            ' ScriptDom leaves the EXISTS keyword out of the predicate's tokens
            Return "EXISTS " & EmitRange(n.FirstTokenIndex, n.LastTokenIndex)
        ElseIf TypeOf n Is PivotedTableReference Then
            Return EmitPivot(CType(n, PivotedTableReference))
        ElseIf TypeOf n Is OpenQueryTableReference Then
            Dim o As OpenQueryTableReference = CType(n, OpenQueryTableReference)
            Dim t As String = EngineOpenQuery.Materialize(S, o.LinkedServer.Value, o.Query.Value)
            Return "temp.""" & t & """" & If(o.Alias IsNot Nothing, " AS " & Quote(o.Alias.Value), "")
        End If
        Return Emit(n)
    End Function

    ''' <summary>PIVOT (agg(v) FOR p IN ([a],[b])) AS x  ->  (SELECT others, agg(CASE WHEN p='a' THEN v END) AS "a", ... FROM source GROUP BY others) AS x</summary>
    Private Function EmitPivot(p As PivotedTableReference) As String
        Dim src As String = Emit(p.TableReference)
        Dim cols As New List(Of String)
        Using cmd As Microsoft.Data.Sqlite.SqliteCommand = S.NewCommand("SELECT * FROM " & src & " LIMIT 0")
            Using rd As Microsoft.Data.Sqlite.SqliteDataReader = cmd.ExecuteReader()
                For i As Integer = 0 To rd.FieldCount - 1
                    cols.Add(rd.GetName(i))
                Next
            End Using
        End Using
        Dim pivotCol As String = LastPart(p.PivotColumn)
        Dim valueCol As String = LastPart(p.ValueColumns(0))
        Dim others As New List(Of String)
        For Each c As String In cols
            If Not c.Equals(pivotCol, StringComparison.OrdinalIgnoreCase) AndAlso Not c.Equals(valueCol, StringComparison.OrdinalIgnoreCase) Then others.Add(Quote(c))
        Next
        Dim agg As String = p.AggregateFunctionIdentifier.Identifiers(p.AggregateFunctionIdentifier.Identifiers.Count - 1).Value
        Dim sb As New StringBuilder("(SELECT ")
        For Each o As String In others
            sb.Append(o).Append(", ")
        Next
        For i As Integer = 0 To p.InColumns.Count - 1
            Dim v As String = p.InColumns(i).Value
            Dim lit As String
            Dim num As Double
            If Double.TryParse(v, NumberStyles.Float, CultureInfo.InvariantCulture, num) Then lit = v Else lit = "'" & v.Replace("'", "''") & "'"
            If i > 0 Then sb.Append(", ")
            sb.Append(agg).Append("(CASE WHEN ").Append(Quote(pivotCol)).Append(" = ").Append(lit).Append(" THEN ").Append(Quote(valueCol)).Append(" END) AS ").Append(Quote(v))
        Next
        sb.Append(" FROM ").Append(src)
        If others.Count > 0 Then sb.Append(" GROUP BY ").Append(String.Join(", ", others))
        sb.Append(")")
        If p.Alias IsNot Nothing Then sb.Append(" AS ").Append(Quote(p.Alias.Value))
        Return sb.ToString()
    End Function

    ''' <summary>CAST/CONVERT: to a date as ISO text, to bit as 0/1, else to SQLite's matching type.</summary>
    Private Function EmitCast(e As ScalarExpression, dt As DataTypeReference) As String
        Dim name As String = dt.Name.BaseIdentifier.Value.ToUpperInvariant()
        Dim inner As String = Emit(e)
        Select Case name
            Case "DATETIME", "DATE", "SMALLDATETIME", "DATETIME2"
                Return "tsql_todate(" & inner & ")"
            Case "BIT"
                Return "(CASE WHEN (" & inner & ") IS NULL THEN NULL WHEN lower(CAST((" & inner & ") AS TEXT)) IN ('true','1') THEN 1 WHEN lower(CAST((" & inner & ") AS TEXT)) IN ('false','0') THEN 0 ELSE (" & inner & ") <> 0 END)"
            Case "INT", "BIGINT", "SMALLINT", "TINYINT"
                Return "CAST(" & inner & " AS INTEGER)"
            ' DECIMAL, NUMERIC and MONEY become floating-point REAL here, so the exact precision
            ' and scale SQL Server keeps are lost.
            Case "FLOAT", "REAL", "DECIMAL", "NUMERIC", "MONEY"
                Return "CAST(" & inner & " AS REAL)"
        End Select
        ' Character casts ignore the declared length here, so CAST('abcdef' AS VARCHAR(3)) stays
        ' 'abcdef' instead of SQL Server's 'abc'.
        Return "CAST(" & inner & " AS TEXT)"
    End Function

    Private Shared Function LastPart(c As ColumnReferenceExpression) As String
        Dim ids As IList(Of Identifier) = c.MultiPartIdentifier.Identifiers
        Return ids(ids.Count - 1).Value
    End Function

    Friend Shared Function Quote(name As String) As String
        Return """" & name.Replace("""", """""") & """"
    End Function

    Private Function NextSignificant(i As Integer, last As Integer) As Integer
        Dim j As Integer = i + 1
        While j <= last AndAlso IsSpace(Tokens(j))
            j += 1
        End While
        Return j
    End Function

    Private Function PrevSignificant(i As Integer) As Integer
        Dim j As Integer = i - 1
        While j >= 0 AndAlso IsSpace(Tokens(j))
            j -= 1
        End While
        Return j
    End Function

    Private Shared Function IsSpace(t As TSqlParserToken) As Boolean
        Return t.TokenType = TSqlTokenType.WhiteSpace OrElse t.TokenType = TSqlTokenType.SingleLineComment OrElse t.TokenType = TSqlTokenType.MultilineComment
    End Function

    Private Function MatchingParen(open As Integer, last As Integer) As Integer
        Dim depth As Integer = 0
        For j As Integer = open To last
            If Tokens(j).TokenType = TSqlTokenType.LeftParenthesis Then depth += 1
            If Tokens(j).TokenType = TSqlTokenType.RightParenthesis Then
                depth -= 1
                If depth = 0 Then Return j
            End If
        Next
        Return last
    End Function

    ''' <summary>Writes token i; returns the index of the next token to write.</summary>
    Private Function EmitToken(i As Integer, last As Integer, sb As StringBuilder) As Integer
        Dim t As TSqlParserToken = Tokens(i)
        Dim text As String = t.Text
        Select Case t.TokenType
            Case TSqlTokenType.WhiteSpace
                sb.Append(text)
            Case TSqlTokenType.SingleLineComment, TSqlTokenType.MultilineComment
                sb.Append(" ")
            Case TSqlTokenType.EndOfFile, TSqlTokenType.Semicolon, TSqlTokenType.Exists
                sb.Append(" ")
            Case TSqlTokenType.UnicodeStringLiteral, TSqlTokenType.AsciiStringLiteral
                If t.TokenType = TSqlTokenType.UnicodeStringLiteral Then text = text.Substring(1)
                Dim p As Integer = PrevSignificant(i)
                If p >= 0 AndAlso Tokens(p).TokenType = TSqlTokenType.As Then
                    ' AS 'alias'
                    sb.Append(Quote(text.Substring(1, text.Length - 2).Replace("''", "'")))
                Else
                    Dim iso As String = EngineFunctions.DateLiteralToIso(text.Substring(1, text.Length - 2).Replace("''", "'"))
                    If iso IsNot Nothing Then sb.Append("'" & iso & "'") Else sb.Append(text)
                End If
            Case TSqlTokenType.QuotedIdentifier
                If text.StartsWith("[") Then
                    sb.Append(Quote(text.Substring(1, text.Length - 2).Replace("]]", "]")))
                Else
                    sb.Append(text)
                End If
            Case TSqlTokenType.Variable
                sb.Append(VariableText(text))
            Case Else
                Dim up As String = text.ToUpperInvariant()
                Select Case up
                    ' Login and user names are fixed values here rather than the caller's actual
                    ' login and database user.
                    Case "SYSTEM_USER", "SESSION_USER"
                        sb.Append("'sa'")
                        Return i + 1
                    Case "CURRENT_USER"
                        sb.Append("'dbo'")
                        Return i + 1
                    Case "CURRENT_TIMESTAMP"
                        sb.Append("tsql_getdate()")
                        Return i + 1
                End Select
                If t.TokenType = TSqlTokenType.Identifier OrElse t.TokenType = TSqlTokenType.Left OrElse t.TokenType = TSqlTokenType.Right Then
                    Dim j As Integer = NextSignificant(i, last)
                    If j <= last AndAlso Tokens(j).TokenType = TSqlTokenType.LeftParenthesis Then
                        Dim close As Integer = MatchingParen(j, last)
                        Select Case up
                            Case "SCOPE_IDENTITY"
                                sb.Append(LiteralOf(S.ScopeIdentity))
                                Return close + 1
                            Case "ORIGINAL_LOGIN", "SUSER_SNAME", "SUSER_NAME"
                                sb.Append("'sa'")
                                Return close + 1
                            Case "USER_NAME"
                                sb.Append("'dbo'")
                                Return close + 1
                        End Select
                        Dim mapped As String = Nothing
                        If FunctionMap.TryGetValue(up, mapped) Then
                            sb.Append(mapped)
                            Return i + 1
                        End If
                    End If
                End If
                sb.Append(text)
        End Select
        Return i + 1
    End Function

    Private Function VariableText(name As String) As String
        If name.StartsWith("@@") Then
            Select Case name.ToUpperInvariant()
                Case "@@ROWCOUNT"
                    Return S.RowCountValue.ToString(CultureInfo.InvariantCulture)
                Case "@@IDENTITY"
                    ' @@IDENTITY gives the same session value as SCOPE_IDENTITY() here. In SQL
                    ' Server it also sees identity values generated in other scopes, such as an
                    ' insert made by a trigger.
                    Return LiteralOf(S.ScopeIdentity)
                Case "@@ERROR", "@@TRANCOUNT"
                    ' Both are fixed at 0 here, whereas SQL Server reports the last statement's
                    ' error number and the count of open transactions.
                    Return "0"
                Case "@@VERSION"
                    Return "'Microsoft SQL Server (stand-in on SQLite)'"
                Case "@@SERVERNAME"
                    ' The server name is fixed here instead of being the instance's configured
                    ' name.
                    Return "'localhost'"
            End Select
            ' Other system functions that SQL Server offers, such as @@SPID or @@FETCH_STATUS,
            ' raise error 102 here.
            Throw New SqlServerError("Incorrect syntax near '" & name & "'.", 102)
        End If
        Dim tv As String = Nothing
        If S.TableVars.TryGetValue(name, tv) Then Return "temp.""" & tv & """"
        If Not S.Vars.ContainsKey(name) Then Throw New SqlServerError("Must declare the scalar variable """ & name & """.", 137)
        Return name.ToLowerInvariant()
    End Function

    Private Shared Function LiteralOf(v As Object) As String
        v = EngineFunctions.ToSqliteValue(v)
        If EngineFunctions.IsNull(v) Then Return "NULL"
        If TypeOf v Is Long Then Return CLng(v).ToString(CultureInfo.InvariantCulture)
        If TypeOf v Is Double Then Return CDbl(v).ToString("R", CultureInfo.InvariantCulture)
        Return "'" & EngineFunctions.ToText(v).Replace("'", "''") & "'"
    End Function

    ''' <summary>DELETE alias FROM t alias JOIN ... WHERE ...  ->  DELETE FROM t WHERE rowid IN (SELECT alias.rowid FROM ... WHERE ...)</summary>
    Friend Shared Function DeleteSql(s As SqlSession, st As DeleteStatement) As String
        Dim spec As DeleteSpecification = st.DeleteSpecification
        Dim tr As New SqlTranslator(s)
        If spec.FromClause Is Nothing Then Return tr.Translate(st)
        tr.Tokens = st.ScriptTokenStream
        st.Accept(New Collector(tr))
        Dim targetName As String
        If TypeOf spec.Target Is NamedTableReference Then
            targetName = CType(spec.Target, NamedTableReference).SchemaObject.BaseIdentifier.Value
        Else
            targetName = CType(spec.Target, VariableTableReference).Variable.Name
        End If
        Dim realTable As String = Nothing
        Dim aliasName As String = Nothing
        Dim finder As New TableFinder
        spec.FromClause.Accept(finder)
        For Each t As TableReferenceWithAlias In finder.Found
            Dim aName As String = If(t.Alias IsNot Nothing, t.Alias.Value, Nothing)
            Dim tName As String
            If TypeOf t Is NamedTableReference Then
                tName = CType(t, NamedTableReference).SchemaObject.BaseIdentifier.Value
            ElseIf TypeOf t Is VariableTableReference Then
                tName = CType(t, VariableTableReference).Variable.Name
            Else
                Continue For
            End If
            If aName IsNot Nothing AndAlso aName.Equals(targetName, StringComparison.OrdinalIgnoreCase) Then
                realTable = tName : aliasName = aName : Exit For
            End If
            If aName Is Nothing AndAlso tName.Equals(targetName, StringComparison.OrdinalIgnoreCase) Then
                realTable = tName : aliasName = tName : Exit For
            End If
        Next
        If realTable Is Nothing Then realTable = targetName : aliasName = targetName
        Dim realSql As String = If(realTable.StartsWith("@"), tr.VariableText(realTable), Quote(realTable))
        Dim aliasSql As String = If(aliasName.StartsWith("@"), tr.VariableText(aliasName), Quote(aliasName))
        Dim sql As String = "DELETE FROM " & realSql & " WHERE rowid IN (SELECT " & aliasSql & ".rowid " & tr.Emit(spec.FromClause)
        If spec.WhereClause IsNot Nothing Then sql &= " " & tr.Emit(spec.WhereClause)
        Return sql & ")"
    End Function

    Private Class TableFinder
        Inherits TSqlFragmentVisitor
        Public Found As New List(Of TableReferenceWithAlias)
        Public Overrides Sub Visit(node As NamedTableReference)
            Found.Add(node)
        End Sub
        Public Overrides Sub Visit(node As VariableTableReference)
            Found.Add(node)
        End Sub
    End Class
End Class
