' SQL Server stand-in: the T-SQL engine. It stands in for the database server's query processor:
' it parses each T-SQL batch (ScriptDom), runs the control flow itself (IF, BEGIN...END, DECLARE,
' SET, SELECT @x = ..., table variables) and runs every other statement on SQLite after
' translating it (EngineTranslate.vb, EngineFunctions.vb, EngineSchema.vb, EngineOpenQuery.vb).

Imports System.Globalization
Imports System.IO
Imports Microsoft.Data.Sqlite
Imports Microsoft.SqlServer.TransactSql.ScriptDom

''' <summary>One SQLite database file that T-SQL sessions share.</summary>
Public Class SqlEngine
    Friend ReadOnly ConnectionString As String

    ''' <summary>Opens (creating if missing) the SQLite database file; when the file is new, runs schemaFile (T-SQL) into it.</summary>
    Public Sub New(databaseFile As String, schemaFile As String)
        Dim isNew As Boolean = Not File.Exists(databaseFile)
        Dim b As New SqliteConnectionStringBuilder()
        b.DataSource = databaseFile
        b.Mode = SqliteOpenMode.ReadWriteCreate
        b.DefaultTimeout = 60
        ConnectionString = b.ToString()
        Using s As SqlSession = OpenSession()
            s.RunSqlite("PRAGMA journal_mode=WAL")
            If isNew AndAlso Not String.IsNullOrEmpty(schemaFile) Then
                Dim res As List(Of StatementResult) = s.ExecuteBatch(File.ReadAllText(schemaFile), Nothing)
                For Each r As StatementResult In res
                    If r.Error IsNot Nothing Then
                        s.Dispose()
                        SqliteConnection.ClearAllPools()
                        Try
                            File.Delete(databaseFile)
                        Catch
                        End Try
                        Throw New InvalidOperationException("schema.sql failed at line " & r.Error.LineNumber & ": " & r.Error.Message)
                    End If
                Next
            End If
        End Using
    End Sub

    ''' <summary>One per client connection.</summary>
    Public Function OpenSession() As SqlSession
        Return New SqlSession(Me)
    End Function
End Class

''' <summary>A client connection: its SQLite connection, variables, table variables, SCOPE_IDENTITY and @@ROWCOUNT.</summary>
Public Class SqlSession
    Implements IDisposable

    Friend ReadOnly Engine As SqlEngine
    Friend ReadOnly Cn As SqliteConnection
    Friend Vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Friend TableVars As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Friend TempTables As New List(Of String)
    Friend RowCountValue As Integer
    Friend ScopeIdentity As Object = DBNull.Value
    Private NoCount As Boolean
    Private Results As List(Of StatementResult)
    Private TempSeq As Integer
    Private Shared ReadOnly TraceSql As Boolean = Environment.GetEnvironmentVariable("SQLSTANDIN_TRACE") = "1"

    Friend Sub New(engine As SqlEngine)
        Me.Engine = engine
        Cn = New SqliteConnection(engine.ConnectionString)
        Cn.Open()
        RunSqlite("PRAGMA busy_timeout=30000")
        RunSqlite("PRAGMA synchronous=NORMAL")
        EngineFunctions.Register(Cn)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Cn.Dispose()
    End Sub

    ''' <summary>Runs a T-SQL batch; one StatementResult per statement the client sees; an error ends the batch.</summary>
    Public Function ExecuteBatch(sql As String, parameters As Dictionary(Of String, Object)) As List(Of StatementResult)
        Results = New List(Of StatementResult)
        Vars.Clear()
        NoCount = False
        ScopeIdentity = DBNull.Value
        RowCountValue = 0
        If parameters IsNot Nothing Then
            For Each kv As KeyValuePair(Of String, Object) In parameters
                Dim n As String = kv.Key
                If Not n.StartsWith("@") Then n = "@" & n
                Vars(n) = If(kv.Value, DBNull.Value)
            Next
        End If
        Dim errors As IList(Of ParseError) = Nothing
        Dim parser As New TSql160Parser(True)
        Dim script As TSqlFragment = parser.Parse(New StringReader(sql), errors)
        If errors IsNot Nothing AndAlso errors.Count > 0 Then
            ' Only the first parse error reaches the client, and it always has number 102. SQL
            ' Server reports each error with its own number, for example 156 for a syntax error
            ' near a keyword.
            Dim e As New SqlServerError(errors(0).Message, 102)
            e.LineNumber = errors(0).Line
            Results.Add(New StatementResult With {.Error = e})
            LogError(e, sql)
            Return Results
        End If
        Dim current As TSqlStatement = Nothing
        Try
            For Each b As TSqlBatch In CType(script, TSqlScript).Batches
                For Each st As TSqlStatement In b.Statements
                    current = st
                    RunStatement(st)
                Next
            Next
        Catch ex As Exception
            Dim e As SqlServerError = EngineFunctions.ToSqlServerError(ex)
            If current IsNot Nothing AndAlso e.LineNumber <= 1 Then e.LineNumber = Math.Max(1, current.StartLine)
            Results.Add(New StatementResult With {.Error = e})
            LogError(e, sql)
        Finally
            For Each t As String In TempTables
                Try
                    RunSqlite("DROP TABLE IF EXISTS temp.""" & t & """")
                Catch
                End Try
            Next
            TempTables.Clear()
            TableVars.Clear()
        End Try
        Return Results
    End Function

    ''' <summary>Writes an error the client gets, with its batch, to stderr (the stand-in's log).</summary>
    Private Shared Sub LogError(e As SqlServerError, sql As String)
        If sql.Length > 4000 Then sql = sql.Substring(0, 4000) & " ..."
        Console.Error.WriteLine(Date.Now.ToString("HH:mm:ss", CultureInfo.InvariantCulture) & " [error " & e.Number & "] " & e.Message & " | " & sql.Replace(vbCr, " ").Replace(vbLf, " "))
    End Sub

    Friend Function NewTempName(prefix As String) As String
        TempSeq += 1
        Dim n As String = prefix & TempSeq.ToString(CultureInfo.InvariantCulture)
        TempTables.Add(n)
        Return n
    End Function

    ''' <summary>
    ''' Some statements are accepted here without doing anything. BEGIN TRANSACTION and COMMIT open
    ''' and close no transaction, unlike SQL Server. USE switches no database, and PRINT sends no
    ''' message. Any statement with no branch here, such as WHILE, EXEC or ROLLBACK, throws error
    ''' 50000, where SQL Server would run it.
    ''' </summary>
    Private Sub RunStatement(st As TSqlStatement)
        If TypeOf st Is BeginEndBlockStatement Then
            For Each s As TSqlStatement In CType(st, BeginEndBlockStatement).StatementList.Statements
                RunStatement(s)
            Next
        ElseIf TypeOf st Is IfStatement Then
            Dim ifs As IfStatement = CType(st, IfStatement)
            Dim v As Object = Scalar("SELECT CASE WHEN " & Translate(ifs.Predicate) & " THEN 1 ELSE 0 END")
            If Convert.ToInt64(v) = 1 Then
                RunStatement(ifs.ThenStatement)
            ElseIf ifs.ElseStatement IsNot Nothing Then
                RunStatement(ifs.ElseStatement)
            End If
        ElseIf TypeOf st Is DeclareVariableStatement Then
            For Each d As DeclareVariableElement In CType(st, DeclareVariableStatement).Declarations
                Dim v As Object = DBNull.Value
                If d.Value IsNot Nothing Then v = Scalar("SELECT " & Translate(d.Value))
                Vars(d.VariableName.Value) = v
            Next
        ElseIf TypeOf st Is DeclareTableVariableStatement Then
            Dim body As DeclareTableVariableBody = CType(st, DeclareTableVariableStatement).Body
            Dim t As String = NewTempName("tv_")
            RunSqlite(EngineSchema.CreateTableSql("temp.""" & t & """", body.Definition, Me, False))
            TableVars(body.VariableName.Value) = t
        ElseIf TypeOf st Is SetVariableStatement Then
            Dim sv As SetVariableStatement = CType(st, SetVariableStatement)
            Dim name As String = sv.Variable.Name
            If Not Vars.ContainsKey(name) Then Throw New SqlServerError("Must declare the scalar variable """ & name & """.", 137)
            Dim v As Object = Scalar("SELECT " & Translate(sv.Expression))
            Vars(name) = Assign(Vars(name), v, sv.AssignmentKind)
            RowCountValue = 1
        ElseIf TypeOf st Is PredicateSetStatement Then
            Dim ps As PredicateSetStatement = CType(st, PredicateSetStatement)
            If (ps.Options And SetOptions.NoCount) = SetOptions.NoCount Then NoCount = ps.IsOn
        ElseIf TypeOf st Is SetIdentityInsertStatement OrElse TypeOf st Is SetOnOffStatement _
            OrElse TypeOf st Is BeginTransactionStatement OrElse TypeOf st Is CommitTransactionStatement _
            OrElse TypeOf st Is UseStatement OrElse TypeOf st Is PrintStatement Then
            ' nothing to do on SQLite
        ElseIf TypeOf st Is TryCatchStatement Then
            Dim tc As TryCatchStatement = CType(st, TryCatchStatement)
            Try
                For Each s As TSqlStatement In tc.TryStatements.Statements
                    RunStatement(s)
                Next
            Catch ex As Exception When TypeOf ex Is SqliteException OrElse TypeOf ex Is SqlServerError
                For Each s As TSqlStatement In tc.CatchStatements.Statements
                    RunStatement(s)
                Next
            End Try
        ElseIf TypeOf st Is CreateTableStatement Then
            Dim ct As CreateTableStatement = CType(st, CreateTableStatement)
            Dim name As String = ct.SchemaObjectName.BaseIdentifier.Value
            RunSqlite(EngineSchema.CreateTableSql("""" & name & """", ct.Definition, Me, True))
            For Each trg As String In EngineSchema.BitTriggers(name, ct.Definition)
                RunSqlite(trg)
            Next
        ElseIf TypeOf st Is CreateViewStatement Then
            Dim cv As CreateViewStatement = CType(st, CreateViewStatement)
            RunSqlite("CREATE VIEW """ & cv.SchemaObjectName.BaseIdentifier.Value & """ AS " & Translate(cv.SelectStatement.QueryExpression))
        ElseIf TypeOf st Is SelectStatement Then
            RunSelect(CType(st, SelectStatement))
        ElseIf TypeOf st Is InsertStatement OrElse TypeOf st Is UpdateStatement OrElse TypeOf st Is DeleteStatement _
            OrElse TypeOf st Is CreateIndexStatement OrElse TypeOf st Is DropTableStatement OrElse TypeOf st Is DropViewStatement Then
            Dim sql As String
            If TypeOf st Is DeleteStatement Then
                sql = SqlTranslator.DeleteSql(Me, CType(st, DeleteStatement))
            Else
                sql = Translate(st)
            End If
            Dim n As Integer = NonQuery(sql)
            If TypeOf st Is InsertStatement OrElse TypeOf st Is UpdateStatement OrElse TypeOf st Is DeleteStatement Then
                RowCountValue = n
                ' SCOPE_IDENTITY takes the SQLite rowid after any insert that adds a row, even
                ' into a table with no identity column. SQL Server leaves it NULL for such a
                ' table.
                If TypeOf st Is InsertStatement AndAlso n > 0 Then ScopeIdentity = Scalar("SELECT last_insert_rowid()")
                If Not NoCount Then Results.Add(New StatementResult With {.RowCount = n})
            End If
        Else
            Throw New SqlServerError("The stand-in does not support the statement " & st.GetType().Name & ".", 50000)
        End If
    End Sub

    Private Shared Function Assign(old As Object, v As Object, kind As AssignmentKind) As Object
        If kind = AssignmentKind.Equals Then Return v
        If kind = AssignmentKind.AddEquals Then Return EngineFunctions.TsqlAdd(old, v)
        ' Only = and += are handled. SQL Server also supports -=, *=, /= and the other compound
        ' assignments, which throw here.
        Throw New SqlServerError("Compound assignment is not supported by the stand-in.", 50000)
    End Function

    Private Sub RunSelect(st As SelectStatement)
        Dim qs As QuerySpecification = TryCast(st.QueryExpression, QuerySpecification)
        If qs IsNot Nothing AndAlso qs.SelectElements.Count > 0 AndAlso TypeOf qs.SelectElements(0) Is SelectSetVariable Then
            ' SELECT @x = expr, ... FROM ...: each row assigns; the last row wins
            Dim rs As ResultSet = Query(Translate(st.QueryExpression), Nothing)
            For Each row As Object() In rs.Rows
                For i As Integer = 0 To qs.SelectElements.Count - 1
                    Dim sv As SelectSetVariable = CType(qs.SelectElements(i), SelectSetVariable)
                    If Not Vars.ContainsKey(sv.Variable.Name) Then Throw New SqlServerError("Must declare the scalar variable """ & sv.Variable.Name & """.", 137)
                    Vars(sv.Variable.Name) = Assign(Vars(sv.Variable.Name), EngineFunctions.ToSqliteValue(row(i)), sv.AssignmentKind)
                Next
            Next
            RowCountValue = rs.Rows.Count
            Return
        End If
        Dim result As ResultSet = Query(Translate(st), FirstSpec(st.QueryExpression))
        RowCountValue = result.Rows.Count
        Results.Add(New StatementResult With {.Rows = result})
    End Sub

    Private Shared Function FirstSpec(q As QueryExpression) As QuerySpecification
        While q IsNot Nothing
            If TypeOf q Is QuerySpecification Then Return CType(q, QuerySpecification)
            If TypeOf q Is BinaryQueryExpression Then
                q = CType(q, BinaryQueryExpression).FirstQueryExpression
            ElseIf TypeOf q Is QueryParenthesisExpression Then
                q = CType(q, QueryParenthesisExpression).QueryExpression
            Else
                Return Nothing
            End If
        End While
        Return Nothing
    End Function

    Friend Function Translate(f As TSqlFragment) As String
        Return New SqlTranslator(Me).Translate(f)
    End Function

    Friend Function NewCommand(sql As String) As SqliteCommand
        Dim cmd As SqliteCommand = Cn.CreateCommand()
        If TraceSql Then Console.Error.WriteLine("[sqlite] " & sql)
        cmd.CommandText = sql
        cmd.CommandTimeout = 600
        For Each kv As KeyValuePair(Of String, Object) In Vars
            If sql.IndexOf(kv.Key, StringComparison.OrdinalIgnoreCase) >= 0 Then
                cmd.Parameters.AddWithValue(kv.Key.ToLowerInvariant(), EngineFunctions.ToSqliteValue(kv.Value))
            End If
        Next
        Return cmd
    End Function

    Friend Sub RunSqlite(sql As String)
        Using cmd As SqliteCommand = NewCommand(sql)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Friend Function NonQuery(sql As String) As Integer
        Using cmd As SqliteCommand = NewCommand(sql)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Friend Function Scalar(sql As String) As Object
        Using cmd As SqliteCommand = NewCommand(sql)
            Dim v As Object = cmd.ExecuteScalar()
            Return If(v, DBNull.Value)
        End Using
    End Function

    ''' <summary>Runs a query and types its columns as SQL Server would send them.</summary>
    Friend Function Query(sql As String, spec As QuerySpecification) As ResultSet
        Dim rs As New ResultSet
        Dim decl As New List(Of String)
        Dim raw As New List(Of Object())
        Using cmd As SqliteCommand = NewCommand(sql)
            Using rd As SqliteDataReader = cmd.ExecuteReader()
                For i As Integer = 0 To rd.FieldCount - 1
                    rs.Columns.Add(New ResultColumn With {.Name = rd.GetName(i)})
                    Dim d As String = ""
                    Try
                        d = rd.GetDataTypeName(i)
                    Catch
                    End Try
                    decl.Add(If(d, "").ToUpperInvariant())
                Next
                While rd.Read()
                    Dim row(rd.FieldCount - 1) As Object
                    rd.GetValues(row)
                    raw.Add(row)
                End While
            End Using
        End Using
        ' SQL Server gives an unnamed computed column no name
        If spec IsNot Nothing AndAlso spec.SelectElements.Count = rs.Columns.Count Then
            For i As Integer = 0 To rs.Columns.Count - 1
                Dim se As SelectScalarExpression = TryCast(spec.SelectElements(i), SelectScalarExpression)
                If se Is Nothing OrElse se.ColumnName IsNot Nothing Then Continue For
                Dim ex As ScalarExpression = se.Expression
                While TypeOf ex Is ParenthesisExpression
                    ex = CType(ex, ParenthesisExpression).Expression
                End While
                If TypeOf ex Is ColumnReferenceExpression Then
                    Dim ids As IList(Of Identifier) = CType(ex, ColumnReferenceExpression).MultiPartIdentifier.Identifiers
                    rs.Columns(i).Name = ids(ids.Count - 1).Value
                Else
                    rs.Columns(i).Name = ""
                End If
            Next
        End If
        For i As Integer = 0 To rs.Columns.Count - 1
            Dim hint As ColType? = Nothing
            If spec IsNot Nothing AndAlso spec.SelectElements.Count = rs.Columns.Count AndAlso TypeOf spec.SelectElements(i) Is SelectScalarExpression Then
                hint = EngineFunctions.StaticType(CType(spec.SelectElements(i), SelectScalarExpression).Expression)
            End If
            rs.Columns(i).Type = EngineFunctions.ColumnType(decl(i), raw, i, hint)
        Next
        For Each r As Object() In raw
            Dim row(r.Length - 1) As Object
            For i As Integer = 0 To r.Length - 1
                row(i) = EngineFunctions.ToClientValue(r(i), rs.Columns(i).Type)
            Next
            rs.Rows.Add(row)
        Next
        Return rs
    End Function
End Class
