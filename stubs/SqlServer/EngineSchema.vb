' SQL Server stand-in: CREATE TABLE in T-SQL as a SQLite table. It stands in for SQL Server's
' storage of the schema: IDENTITY -> INTEGER PRIMARY KEY AUTOINCREMENT, computed column ->
' GENERATED ALWAYS AS (...) VIRTUAL, text columns COLLATE NOCASE (SQL Server's default collation
' is case-insensitive), DEFAULT GETDATE(), and bit columns that take 'True'/'False' as SQL Server does.

Imports System.Text
Imports Microsoft.SqlServer.TransactSql.ScriptDom

Friend Module EngineSchema
    Private Function TypeText(dt As DataTypeReference) As String
        Dim name As String = dt.Name.BaseIdentifier.Value.ToUpperInvariant()
        Dim sdt As SqlDataTypeReference = TryCast(dt, SqlDataTypeReference)
        If name = "UNIQUEIDENTIFIER" Then Return "NVARCHAR(36) COLLATE NOCASE"
        Dim args As String = ""
        If sdt IsNot Nothing AndAlso sdt.Parameters.Count > 0 Then
            Dim ps As New List(Of String)
            For Each p As Literal In sdt.Parameters
                If TypeOf p Is MaxLiteral Then ps.Clear() : Exit For
                ps.Add(p.Value)
            Next
            If ps.Count > 0 Then args = "(" & String.Join(",", ps) & ")"
        End If
        If IsText(name) Then Return name & args & " COLLATE NOCASE"
        Return name & args
    End Function

    Private Function IsText(name As String) As Boolean
        Return name.Contains("CHAR") OrElse name = "NTEXT" OrElse name = "TEXT" OrElse name = "SYSNAME"
    End Function

    ''' <summary>CREATE [TEMP] TABLE for a T-SQL table definition.</summary>
    Friend Function CreateTableSql(tableSql As String, def As TableDefinition, s As SqlSession, permanent As Boolean) As String
        Dim parts As New List(Of String)
        For Each c As ColumnDefinition In def.ColumnDefinitions
            Dim sb As New StringBuilder(SqlTranslator.Quote(c.ColumnIdentifier.Value))
            If c.ComputedColumnExpression IsNot Nothing Then
                ' A computed column is always typed as text here, whereas SQL Server derives its
                ' type from the expression.
                sb.Append(" NVARCHAR COLLATE NOCASE GENERATED ALWAYS AS (").Append(s.Translate(c.ComputedColumnExpression)).Append(") VIRTUAL")
                parts.Add(sb.ToString())
                Continue For
            End If
            If c.IdentityOptions IsNot Nothing Then
                ' IDENTITY becomes the primary key here and its seed and increment are ignored. In
                ' SQL Server an IDENTITY column is not a key by itself and starts at its given
                ' seed.
                sb.Append(" INTEGER PRIMARY KEY AUTOINCREMENT")
                parts.Add(sb.ToString())
                Continue For
            End If
            sb.Append(" ").Append(TypeText(c.DataType))
            For Each k As ConstraintDefinition In c.Constraints
                If TypeOf k Is NullableConstraintDefinition Then
                    sb.Append(If(CType(k, NullableConstraintDefinition).Nullable, " NULL", " NOT NULL"))
                ElseIf TypeOf k Is UniqueConstraintDefinition Then
                    sb.Append(If(CType(k, UniqueConstraintDefinition).IsPrimaryKey, " PRIMARY KEY", " UNIQUE"))
                End If
            Next
            If c.DefaultConstraint IsNot Nothing Then sb.Append(" DEFAULT ").Append(DefaultText(c.DefaultConstraint.Expression, s))
            parts.Add(sb.ToString())
        Next
        For Each k As ConstraintDefinition In def.TableConstraints
            Dim u As UniqueConstraintDefinition = TryCast(k, UniqueConstraintDefinition)
            ' Only PRIMARY KEY and UNIQUE table constraints are kept. FOREIGN KEY and CHECK
            ' constraints, which SQL Server enforces, are dropped here, as they are when written
            ' on a column.
            If u Is Nothing Then Continue For
            Dim cols As New List(Of String)
            For Each cs As ColumnWithSortOrder In u.Columns
                Dim ids As IList(Of Identifier) = cs.Column.MultiPartIdentifier.Identifiers
                cols.Add(SqlTranslator.Quote(ids(ids.Count - 1).Value))
            Next
            parts.Add(If(u.IsPrimaryKey, "PRIMARY KEY (", "UNIQUE (") & String.Join(", ", cols) & ")")
        Next
        Return "CREATE " & If(permanent, "", "TEMP ") & "TABLE " & tableSql & " (" & String.Join(", ", parts) & ")"
    End Function

    Private Function DefaultText(e As ScalarExpression, s As SqlSession) As String
        Dim inner As ScalarExpression = e
        While TypeOf inner Is ParenthesisExpression
            inner = CType(inner, ParenthesisExpression).Expression
        End While
        Dim fc As FunctionCall = TryCast(inner, FunctionCall)
        If fc IsNot Nothing AndAlso (fc.FunctionName.Value.Equals("GETDATE", StringComparison.OrdinalIgnoreCase) OrElse fc.FunctionName.Value.Equals("SYSDATETIME", StringComparison.OrdinalIgnoreCase)) Then
            Return "(strftime('%Y-%m-%d %H:%M:%f','now','localtime'))"
        End If
        Return "(" & s.Translate(inner) & ")"
    End Function

    ''' <summary>Triggers that store 'True'/'False' written to a bit column as 1/0, as SQL Server converts them.</summary>
    Friend Function BitTriggers(table As String, def As TableDefinition) As List(Of String)
        Dim l As New List(Of String)
        For Each c As ColumnDefinition In def.ColumnDefinitions
            If c.DataType Is Nothing OrElse Not c.DataType.Name.BaseIdentifier.Value.Equals("BIT", StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim col As String = SqlTranslator.Quote(c.ColumnIdentifier.Value)
            Dim t As String = SqlTranslator.Quote(table)
            Dim body As String = " WHEN typeof(NEW." & col & ")='text' BEGIN UPDATE " & t & " SET " & col & " = CASE WHEN lower(trim(NEW." & col & ")) IN ('true','1') THEN 1 WHEN lower(trim(NEW." & col & ")) IN ('false','0') THEN 0 ELSE NEW." & col & " END WHERE rowid = NEW.rowid; END"
            l.Add("CREATE TRIGGER " & SqlTranslator.Quote("trg_" & table & "_" & c.ColumnIdentifier.Value & "_ins") & " AFTER INSERT ON " & t & body)
            l.Add("CREATE TRIGGER " & SqlTranslator.Quote("trg_" & table & "_" & c.ColumnIdentifier.Value & "_upd") & " AFTER UPDATE OF " & col & " ON " & t & body)
        Next
        Return l
    End Function
End Module
