' SQL Server stand-in: one client connection speaking TDS 7.x as a SQL Server does: PRELOGIN
' (no encryption), LOGIN7, SQL batches, RPC sp_executesql and attention.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Serves one client on its own thread: whole TDS messages are read, PRELOGIN and LOGIN7 are
''' answered, SQL batches and sp_executesql RPCs run through one session of the shared engine, and
''' each reply is split into packets of the negotiated size. Unlike SQL Server, it offers no
''' encryption and no MARS.
''' </summary>
Friend Class TdsConnection

    Private Const ServerName As String = "SQLSTANDIN"

    Private ReadOnly _client As TcpClient
    Private ReadOnly _stream As NetworkStream
    Private ReadOnly _engine As SqlEngine
    Private ReadOnly _spid As UShort
    Private _session As SqlSession
    Private _packetSize As Integer = 4096

    Public Sub New(client As TcpClient, engine As SqlEngine, spid As UShort)
        _client = client
        _client.NoDelay = True
        _stream = client.GetStream()
        _engine = engine
        _spid = spid
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte, status As Byte
                Dim msg As Byte() = ReadMessage(type, status)
                If msg Is Nothing Then Exit Do
                ' RESETCONNECTION / RESETCONNECTIONSKIPTRAN: a pooled connection handed out again
                Dim reset As Boolean = (status And &H18) <> 0
                If reset AndAlso _session IsNot Nothing Then
                    _session.Dispose()
                    _session = _engine.OpenSession()
                End If
                Select Case type
                    Case &H12 : PreLogin()
                    Case &H10 : Login(msg)
                    Case &H1 : Batch(msg, reset)
                    Case &H3 : Rpc(msg, reset)
                    ' Attention is answered with a DONE carrying the attention flag. A batch runs
                    ' to its end on this thread before the next message is read, so no running
                    ' statement is ever cancelled, unlike SQL Server.
                    Case &H6
                        Dim w As New TdsWriter()
                        w.Done(&HFD, TdsWriter.DoneAttn, 0, 0)
                        Send(w.ToArray())
                    Case Else
                        Dim w As New TdsWriter()
                        ' Other request types, such as bulk load or transaction manager requests,
                        ' get an error here, while SQL Server carries them out.
                        w.Error(New SqlServerError("The stand-in does not support TDS message type " & type & ".", 40000), ServerName, "")
                        w.Done(&HFD, TdsWriter.DoneError, 0, 0)
                        Send(w.ToArray())
                End Select
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As Exception
            Console.Error.WriteLine("TDS connection " & _spid & ": " & ex.ToString())
        Finally
            If _session IsNot Nothing Then _session.Dispose()
            _client.Close()
        End Try
    End Sub

    ' ---- packets ----------------------------------------------------------------------------

    Private Function ReadExact(buf As Byte(), count As Integer) As Boolean
        Dim got As Integer = 0
        While got < count
            Dim n As Integer = _stream.Read(buf, got, count - got)
            If n <= 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ''' <summary>Reads packets up to end-of-message; type and status come from the first packet.</summary>
    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim ms As New MemoryStream()
        Dim header(7) As Byte
        Dim first As Boolean = True
        Do
            If Not ReadExact(header, 8) Then Return Nothing
            If first Then type = header(0) : status = header(1) : first = False
            Dim length As Integer = (CInt(header(2)) << 8) Or header(3)
            If length < 8 Then Throw New IOException("bad TDS packet length")
            Dim body(length - 9) As Byte
            If Not ReadExact(body, length - 8) Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (header(1) And &H1) <> 0 Then Exit Do
        Loop
        Return ms.ToArray()
    End Function

    ''' <summary>Sends a reply (packet type 4) split to the negotiated packet size.</summary>
    Private Sub Send(data As Byte())
        Dim chunk As Integer = _packetSize - 8
        Dim offset As Integer = 0
        Dim packetId As Integer = 1
        Do
            Dim n As Integer = Math.Min(chunk, data.Length - offset)
            Dim last As Boolean = offset + n >= data.Length
            Dim pkt(n + 7) As Byte
            pkt(0) = 4
            pkt(1) = CByte(If(last, 1, 0))
            pkt(2) = CByte((n + 8) >> 8) : pkt(3) = CByte((n + 8) And &HFF)
            pkt(4) = CByte(_spid >> 8) : pkt(5) = CByte(_spid And &HFF)
            pkt(6) = CByte(packetId And &HFF) : pkt(7) = 0
            Buffer.BlockCopy(data, offset, pkt, 8, n)
            _stream.Write(pkt, 0, pkt.Length)
            offset += n : packetId += 1
            If last Then Exit Do
        Loop
        _stream.Flush()
    End Sub

    ' ---- login ------------------------------------------------------------------------------

    Private Sub PreLogin()
        ' options: VERSION, ENCRYPTION = ENCRYPT_NOT_SUP, INSTOPT, THREADID, MARS = off
        Dim opts As Byte()() = {
            New Byte() {16, 0, 16, 0, 0, 0},
            New Byte() {2},
            New Byte() {0},
            New Byte() {},
            New Byte() {0}}
        Dim tokens As Byte() = {0, 1, 2, 3, 4}
        Dim w As New TdsWriter()
        Dim offset As Integer = tokens.Length * 5 + 1
        For i As Integer = 0 To tokens.Length - 1
            w.U8(tokens(i))
            w.U8(offset >> 8) : w.U8(offset)
            w.U8(opts(i).Length >> 8) : w.U8(opts(i).Length)
            offset += opts(i).Length
        Next
        w.U8(&HFF)
        For Each o As Byte() In opts : w.Bytes(o) : Next
        Send(w.ToArray())
    End Sub

    Private Sub Login(msg As Byte())
        ' TDS version: the client's, as long as it is 7.2 .. 7.4 (LOGINACK has it high byte first)
        Dim ver As UInteger = BitConverter.ToUInt32(msg, 4)
        If (ver >> 24) < &H72UI OrElse (ver >> 24) > &H74UI Then ver = &H74000004UI
        Dim verBytes As Byte() = {CByte(ver >> 24), CByte((ver >> 16) And &HFF), CByte((ver >> 8) And &HFF), CByte(ver And &HFF)}

        Dim requested As Integer = BitConverter.ToInt32(msg, 8)
        Dim newSize As Integer = If(requested <= 0, 4096, Math.Max(512, Math.Min(32767, requested)))

        Dim dbOffset As Integer = BitConverter.ToUInt16(msg, 68)
        Dim dbLength As Integer = BitConverter.ToUInt16(msg, 70)
        Dim database As String = If(dbLength > 0, Encoding.Unicode.GetString(msg, dbOffset, dbLength * 2), "master")

        ' Any login succeeds: the user name and password in LOGIN7 are never read, and the
        ' database name is echoed back unchecked. SQL Server authenticates and rejects an unknown
        ' database.
        _session = _engine.OpenSession()

        Dim w As New TdsWriter()
        w.EnvChangeString(1, database, "master")
        w.EnvChangeBytes(7, TdsWriter.Collation, New Byte() {})
        w.LoginAck(verBytes)
        w.EnvChangeString(4, newSize.ToString(), _packetSize.ToString())
        w.Done(&HFD, TdsWriter.DoneFinal, 0, 0)
        Send(w.ToArray())
        _packetSize = newSize
    End Sub

    ' ---- requests ---------------------------------------------------------------------------

    ''' <summary>Length of the ALL_HEADERS section at the start of a batch or RPC (TDS 7.2+).</summary>
    Private Shared Function HeadersLength(msg As Byte()) As Integer
        If msg.Length < 4 Then Return 0
        Dim total As Integer = BitConverter.ToInt32(msg, 0)
        Return If(total >= 4 AndAlso total <= msg.Length, total, 0)
    End Function

    Private Sub Batch(msg As Byte(), reset As Boolean)
        Dim start As Integer = HeadersLength(msg)
        Dim sql As String = Encoding.Unicode.GetString(msg, start, msg.Length - start)
        Dim w As New TdsWriter()
        If reset Then w.EnvChangeBytes(18, New Byte() {}, New Byte() {})
        WriteResults(w, Execute(sql, Nothing), False)
        Send(w.ToArray())
    End Sub

    Private Sub Rpc(msg As Byte(), reset As Boolean)
        Dim w As New TdsWriter()
        If reset Then w.EnvChangeBytes(18, New Byte() {}, New Byte() {})
        Dim call_ As TdsRpcCall = Nothing
        Dim results As List(Of StatementResult)
        Try
            call_ = TdsRpcCall.Parse(msg, HeadersLength(msg))
        Catch ex As SqlServerError
            results = New List(Of StatementResult) From {New StatementResult With {.Error = ex}}
        End Try
        If call_ Is Nothing Then
            ' parameters could not be read: the error above is the reply
        ElseIf call_.IsExecuteSql AndAlso call_.Values.Count > 0 Then
            Dim sql As String = Convert.ToString(call_.Values(0))
            Dim params As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For i As Integer = 2 To call_.Values.Count - 1
                Dim name As String = call_.Names(i)
                If Not name.StartsWith("@") Then name = "@" & name
                ' Parameters are passed in by value only, and no RETURNVALUE token is sent back
                ' for output parameters, as SQL Server would send.
                params(name) = call_.Values(i)
            Next
            results = Execute(sql, params)
        Else
            ' Every procedure other than sp_executesql fails with 2812, including ones SQL Server
            ' provides, such as sp_prepare or sp_execute.
            results = New List(Of StatementResult) From {
                New StatementResult With {.Error = New SqlServerError("Could not find stored procedure '" & call_.ProcName & "'.", 2812) With {.Severity = 16, .State = 62}}}
        End If
        WriteResults(w, results, True)
        Send(w.ToArray())
    End Sub

    Private Function Execute(sql As String, params As Dictionary(Of String, Object)) As List(Of StatementResult)
        Try
            Return _session.ExecuteBatch(sql, params)
        Catch ex As SqlServerError
            Return New List(Of StatementResult) From {New StatementResult With {.Error = ex}}
        Catch ex As Exception
            Return New List(Of StatementResult) From {New StatementResult With {.Error = New SqlServerError(ex.Message, 50000)}}
        End Try
    End Function

    ''' <summary>Result sets, row counts and errors as DONE (batch) or DONEINPROC + DONEPROC (RPC) tokens.</summary>
    Private Sub WriteResults(w As TdsWriter, results As List(Of StatementResult), inProc As Boolean)
        Dim token As Byte = CByte(If(inProc, &HFF, &HFD))
        Dim failed As Boolean = False
        For i As Integer = 0 To results.Count - 1
            Dim r As StatementResult = results(i)
            Dim more As Integer = If(inProc OrElse i < results.Count - 1, TdsWriter.DoneMore, TdsWriter.DoneFinal)
            If r.Error IsNot Nothing Then
                w.Error(r.Error, ServerName, If(inProc, "sp_executesql", ""))
                w.Done(token, TdsWriter.DoneError Or more, TdsWriter.CmdOther, 0)
                failed = True
                Exit For
            ElseIf r.Rows IsNot Nothing AndAlso r.Rows.Columns.Count > 0 Then
                w.ResultSet(r.Rows)
                w.Done(token, TdsWriter.DoneCount Or more, TdsWriter.CmdSelect, r.Rows.Rows.Count)
            ElseIf r.RowCount >= 0 Then
                w.Done(token, TdsWriter.DoneCount Or more, TdsWriter.CmdOther, r.RowCount)
            Else
                w.Done(token, more, TdsWriter.CmdOther, 0)
            End If
        Next
        If inProc Then
            w.ReturnStatus(If(failed, 1, 0))
            w.Done(&HFE, If(failed, TdsWriter.DoneError, TdsWriter.DoneFinal), &HE0, 0)
        ElseIf results.Count = 0 Then
            w.Done(&HFD, TdsWriter.DoneFinal, 0, 0)
        End If
    End Sub

End Class
