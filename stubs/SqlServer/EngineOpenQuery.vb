' SQL Server stand-in: OPENQUERY(<linked server>, '...') for the indexing linked server (the
' Windows Indexing Service that the search page queries through a linked server). It stands in
' for that indexer: it walks the SCOPE() folders on disk, keeps files whose name matches the
' LIKE pattern and, with CONTAINS('phrase'), whose text holds the phrase, and puts the columns
' the query asks for (Directory, FileName, Rank, Write, Size, Characterization) in a temp table.

Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Friend Module EngineOpenQuery
    Private ReadOnly Known As String() = {"Directory", "FileName", "Rank", "Write", "Size", "Characterization", "Path"}
    Private ReadOnly KnownTypes As String() = {"NVARCHAR COLLATE NOCASE", "NVARCHAR COLLATE NOCASE", "INT", "DATETIME", "BIGINT", "NVARCHAR COLLATE NOCASE", "NVARCHAR COLLATE NOCASE"}

    Private Class Hit
        Public Directory As String
        Public FullPath As String
        Public Info As FileInfo
        Public Rank As Integer
        Public Text As String
    End Class

    ''' <summary>Runs the indexer query and returns the name of the temp table that holds its rows.</summary>
    Friend Function Materialize(s As SqlSession, linkedServer As String, query As String) As String
        Dim server As String = EngineFunctions.ToText(s.Scalar("SELECT Description FROM tblFMLookup WHERE LookupCat='AppSettings' AND LookupKey='LinkedServerID'"))
        If Not linkedServer.Equals(server.Trim(), StringComparison.OrdinalIgnoreCase) Then
            Throw New SqlServerError("Could not find server '" & linkedServer & "' in sys.servers. Verify that the correct server name was specified.", 7202)
        End If
        Dim m As Match = Regex.Match(query, "^\s*SELECT\s+(?<cols>.+?)\s+FROM\s+SCOPE\s*\(\s*(?:'(?<scope>(?:[^']|'')*)')?\s*\)(?<rest>.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not m.Success Then Throw New SqlServerError("The OLE DB provider for linked server '" & linkedServer & "' could not parse the query: " & query, 7321)
        ' columns, in the order asked
        Dim cols As New List(Of Integer)
        For Each c As String In m.Groups("cols").Value.Split(","c)
            Dim k As Integer = Array.FindIndex(Known, Function(x) x.Equals(c.Trim(), StringComparison.OrdinalIgnoreCase))
            If k < 0 Then Throw New SqlServerError("The indexer stand-in does not know the column '" & c.Trim() & "'.", 7321)
            cols.Add(k)
        Next
        ' scope folders: DEEP TRAVERSAL OF "path"[, "path"]; none = every root
        Dim scopes As New List(Of String)
        Dim scopeText As String = m.Groups("scope").Value.Replace("''", "'")
        ' Every scope folder is searched recursively here, even one written with SHALLOW
        ' TRAVERSAL, which the Indexing Service limits to the folder itself.
        For Each p As Match In Regex.Matches(scopeText, """([^""]*)""")
            scopes.Add(p.Groups(1).Value)
        Next
        If scopes.Count = 0 Then
            Dim roots As ResultSet = s.Query("SELECT RootPath FROM tblFMRoots", Nothing)
            For Each r As Object() In roots.Rows
                If Not EngineFunctions.IsNull(r(0)) Then scopes.Add(CStr(r(0)))
            Next
        End If
        ' conditions
        Dim rest As String = m.Groups("rest").Value
        Dim likes As New List(Of String)
        For Each p As Match In Regex.Matches(rest, "FileName\s+LIKE\s+'((?:[^']|'')*)'", RegexOptions.IgnoreCase)
            likes.Add(p.Groups(1).Value.Replace("''", "'"))
        Next
        Dim phrase As String = Nothing
        Dim cm As Match = Regex.Match(rest, "CONTAINS\s*\(\s*(?:\w+\s*,\s*)?'((?:[^']|'')*)'\s*\)", RegexOptions.IgnoreCase)
        If cm.Success Then phrase = cm.Groups(1).Value.Replace("''", "'").Trim().Trim(""""c).Trim()

        Dim hits As New List(Of Hit)
        Dim seen As New HashSet(Of String)
        For Each scope As String In scopes
            ' files in the scope folder get its path as written; sub-folders add "\name"
            Dim prefix As String = scope
            While prefix.Length > 1 AndAlso (prefix.EndsWith("\") OrElse prefix.EndsWith("/"))
                prefix = prefix.Substring(0, prefix.Length - 1)
            End While
            Walk(DiskPath(prefix), scope, prefix, likes, phrase, hits, seen)
        Next

        Dim t As String = s.NewTempName("oq_")
        Dim defs As New List(Of String)
        For Each k As Integer In cols
            defs.Add(SqlTranslator.Quote(Known(k)) & " " & KnownTypes(k))
        Next
        s.RunSqlite("CREATE TEMP TABLE """ & t & """ (" & String.Join(", ", defs) & ")")
        Using tx As Microsoft.Data.Sqlite.SqliteTransaction = s.Cn.BeginTransaction()
            Using cmd As Microsoft.Data.Sqlite.SqliteCommand = s.Cn.CreateCommand()
                cmd.Transaction = tx
                Dim names As New List(Of String)
                For i As Integer = 0 To cols.Count - 1
                    names.Add("$p" & i.ToString(CultureInfo.InvariantCulture))
                    cmd.Parameters.Add(New Microsoft.Data.Sqlite.SqliteParameter(names(i), DBNull.Value))
                Next
                cmd.CommandText = "INSERT INTO temp.""" & t & """ VALUES (" & String.Join(", ", names) & ")"
                For Each h As Hit In hits
                    For i As Integer = 0 To cols.Count - 1
                        cmd.Parameters(i).Value = ColumnValue(h, Known(cols(i)))
                    Next
                    cmd.ExecuteNonQuery()
                Next
            End Using
            tx.Commit()
        End Using
        Return t
    End Function

    Private Function DiskPath(p As String) As String
        If Path.DirectorySeparatorChar = "/"c Then Return p.Replace("\"c, "/"c)
        Return p
    End Function

    Private Sub Walk(disk As String, shown As String, prefix As String, likes As List(Of String), phrase As String, hits As List(Of Hit), seen As HashSet(Of String))
        If Not Directory.Exists(disk) Then Return
        Dim files As String() = {}
        Dim dirs As String() = {}
        Try
            files = Directory.GetFiles(disk)
            dirs = Directory.GetDirectories(disk)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
        End Try
        Array.Sort(files, StringComparer.OrdinalIgnoreCase)
        Array.Sort(dirs, StringComparer.OrdinalIgnoreCase)
        For Each f As String In files
            Dim full As String = Path.GetFullPath(f)
            If Not seen.Add(full) Then Continue For
            Dim name As String = Path.GetFileName(f)
            Dim ok As Boolean = True
            For Each l As String In likes
                If Not EngineFunctions.LikeMatch(l, name) Then ok = False
            Next
            If Not ok Then Continue For
            Dim h As New Hit With {.Directory = shown, .FullPath = full, .Info = New FileInfo(f), .Text = ReadText(f)}
            If Not String.IsNullOrEmpty(phrase) Then
                ' Rank here is the case-insensitive count of phrase occurrences, and it stays 0
                ' without CONTAINS, unlike the Indexing Service's 0 to 1000 relevance score.
                h.Rank = CountOf(h.Text, phrase)
                If h.Rank = 0 Then Continue For
            End If
            hits.Add(h)
        Next
        For Each d As String In dirs
            Dim sub1 As String = prefix & "\" & Path.GetFileName(d)
            Walk(d, sub1, sub1, likes, phrase, hits, seen)
        Next
    End Sub

    Private Function CountOf(text As String, phrase As String) As Integer
        Dim n As Integer = 0
        Dim i As Integer = text.IndexOf(phrase, StringComparison.OrdinalIgnoreCase)
        While i >= 0
            n += 1
            i = text.IndexOf(phrase, i + phrase.Length, StringComparison.OrdinalIgnoreCase)
        End While
        Return n
    End Function

    ''' <summary>The file read as text; "" for a binary or very large file.</summary>
    Private Function ReadText(f As String) As String
        Try
            Dim fi As New FileInfo(f)
            ' Files over 20 MB, or with a zero byte in their first 8000 bytes, get empty text
            ' here. CONTAINS never finds them and their Characterization is empty, whereas the
            ' Indexing Service reads document formats such as Office files through its filters.
            If fi.Length > 20 * 1024 * 1024 Then Return ""
            Dim bytes As Byte() = File.ReadAllBytes(f)
            Dim probe As Integer = Math.Min(bytes.Length, 8000)
            For i As Integer = 0 To probe - 1
                If bytes(i) = 0 Then Return ""
            Next
            Using r As New StreamReader(New MemoryStream(bytes), Encoding.UTF8, True)
                Return r.ReadToEnd()
            End Using
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            Return ""
        End Try
    End Function

    Private Function ColumnValue(h As Hit, col As String) As Object
        Select Case col
            Case "Directory"
                Return h.Directory
            Case "FileName"
                Return h.Info.Name
            Case "Path"
                Return h.Directory & "\" & h.Info.Name
            Case "Rank"
                Return CLng(h.Rank)
            Case "Write"
                Return h.Info.LastWriteTime.ToString(EngineFunctions.IsoFormat, CultureInfo.InvariantCulture)
            Case "Size"
                Return h.Info.Length
            Case Else
                Dim c As String = Regex.Replace(h.Text, "\s+", " ").Trim()
                If c.Length > 200 Then c = c.Substring(0, 200)
                Return c
        End Select
    End Function
End Module
