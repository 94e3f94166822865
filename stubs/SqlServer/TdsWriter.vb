' SQL Server stand-in: builds the TDS reply tokens (LOGINACK, ENVCHANGE, COLMETADATA, ROW, DONE,
' ERROR, RETURNSTATUS) that a SQL Server sends back, into one byte buffer.
Imports System.IO
Imports System.Text
Imports System.Globalization

''' <summary>
''' Appends reply tokens to one in-memory buffer, building each length-prefixed token in a nested
''' writer first; the connection then splits the result into packets. Unlike SQL Server, the server
''' identity and collation it reports are fixed.
''' </summary>
Friend Class TdsWriter

    ' SQL_Latin1_General_CP1_CI_AS
    Friend Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Const DoneFinal As UShort = &H0
    Public Const DoneMore As UShort = &H1
    Public Const DoneError As UShort = &H2
    Public Const DoneCount As UShort = &H10
    Public Const DoneAttn As UShort = &H20

    Public Const CmdSelect As UShort = &HC1
    Public Const CmdOther As UShort = &HC3

    Private ReadOnly _ms As New MemoryStream()

    Public Function ToArray() As Byte()
        Return _ms.ToArray()
    End Function

    Public Sub U8(b As Integer)
        _ms.WriteByte(CByte(b And &HFF))
    End Sub

    Public Sub U16(v As Integer)
        U8(v) : U8(v >> 8)
    End Sub

    Public Sub I32(v As Integer)
        _ms.Write(BitConverter.GetBytes(v), 0, 4)
    End Sub

    Public Sub I64(v As Long)
        _ms.Write(BitConverter.GetBytes(v), 0, 8)
    End Sub

    Public Sub Bytes(b As Byte())
        _ms.Write(b, 0, b.Length)
    End Sub

    ''' <summary>B_VARCHAR: character count in one byte, then UCS-2.</summary>
    Public Sub BVarChar(s As String)
        If s Is Nothing Then s = ""
        If s.Length > 255 Then s = s.Substring(0, 255)
        U8(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    ''' <summary>US_VARCHAR: character count in two bytes, then UCS-2.</summary>
    Public Sub UsVarChar(s As String)
        If s Is Nothing Then s = ""
        If s.Length > 65535 Then s = s.Substring(0, 65535)
        U16(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    ''' <summary>A token whose body starts with its own two-byte length.</summary>
    Private Sub Sized(token As Byte, body As TdsWriter)
        Dim b As Byte() = body.ToArray()
        U8(token) : U16(b.Length) : Bytes(b)
    End Sub

    Public Sub EnvChangeString(type As Byte, newValue As String, oldValue As String)
        Dim w As New TdsWriter()
        w.U8(type) : w.BVarChar(newValue) : w.BVarChar(oldValue)
        Sized(&HE3, w)
    End Sub

    Public Sub EnvChangeBytes(type As Byte, newValue As Byte(), oldValue As Byte())
        Dim w As New TdsWriter()
        w.U8(type)
        w.U8(newValue.Length) : w.Bytes(newValue)
        w.U8(oldValue.Length) : w.Bytes(oldValue)
        Sized(&HE3, w)
    End Sub

    ''' <summary>LOGINACK; version is the 4-byte TDS version in wire order (e.g. 74 00 00 04).</summary>
    Public Sub LoginAck(version As Byte())
        Dim w As New TdsWriter()
        w.U8(1) : w.Bytes(version) : w.BVarChar("Microsoft SQL Server")
        ' The same program version is reported on every login, where SQL Server reports its own
        ' build.
        w.Bytes(New Byte() {16, 0, 16, 0})
        Sized(&HAD, w)
    End Sub

    Public Sub Done(token As Byte, status As Integer, curCmd As Integer, rowCount As Long)
        U8(token) : U16(status) : U16(curCmd) : I64(rowCount)
    End Sub

    Public Sub [Error](err As SqlServerError, serverName As String, procName As String)
        Dim w As New TdsWriter()
        w.I32(err.Number) : w.U8(err.State) : w.U8(err.Severity)
        w.UsVarChar(err.Message) : w.BVarChar(serverName) : w.BVarChar(procName)
        w.I32(err.LineNumber)
        Sized(&HAA, w)
    End Sub

    Public Sub ReturnStatus(value As Integer)
        U8(&H79) : I32(value)
    End Sub

    ''' <summary>COLMETADATA, ROW tokens for one result set. Returns nothing; caller writes DONE.</summary>
    Public Sub ResultSet(rs As ResultSet)
        Dim n As Integer = rs.Columns.Count
        ' an nvarchar column goes as nvarchar(max) (PLP) when any value exceeds 4000 characters
        Dim isMax(n - 1) As Boolean
        For c As Integer = 0 To n - 1
            If rs.Columns(c).Type = ColType.NVarChar Then
                For Each row As Object() In rs.Rows
                    Dim v As Object = row(c)
                    If v IsNot Nothing AndAlso Not TypeOf v Is DBNull AndAlso
                       Convert.ToString(v, CultureInfo.InvariantCulture).Length > 4000 Then
                        isMax(c) = True : Exit For
                    End If
                Next
            End If
        Next

        U8(&H81) : U16(n)
        For c As Integer = 0 To n - 1
            I32(0)      ' user type
            ' Every column is declared nullable and typed as one of six kinds, whereas SQL Server
            ' sends each column's own nullability and exact type.
            U16(&H1)    ' flags: nullable
            Select Case rs.Columns(c).Type
                Case ColType.Int : U8(&H26) : U8(4)
                Case ColType.BigInt : U8(&H26) : U8(8)
                Case ColType.Bit : U8(&H68) : U8(1)
                Case ColType.Float : U8(&H6D) : U8(8)
                Case ColType.DateTime : U8(&H6F) : U8(8)
                Case Else
                    ' Strings go out as nvarchar(4000), or as nvarchar(max) when a value is
                    ' longer, rather than with the column's declared length and collation as SQL
                    ' Server sends them.
                    U8(&HE7) : U16(If(isMax(c), &HFFFF, 8000)) : Bytes(Collation)
            End Select
            BVarChar(rs.Columns(c).Name)
        Next

        For Each row As Object() In rs.Rows
            U8(&HD1)
            For c As Integer = 0 To n - 1
                Dim v As Object = If(c < row.Length, row(c), Nothing)
                Dim isNull As Boolean = v Is Nothing OrElse TypeOf v Is DBNull
                Dim inv As CultureInfo = CultureInfo.InvariantCulture
                Select Case rs.Columns(c).Type
                    Case ColType.Int
                        If isNull Then U8(0) Else U8(4) : I32(Convert.ToInt32(v, inv))
                    Case ColType.BigInt
                        If isNull Then U8(0) Else U8(8) : I64(Convert.ToInt64(v, inv))
                    Case ColType.Bit
                        If isNull Then U8(0) Else U8(1) : U8(If(Convert.ToBoolean(v, inv), 1, 0))
                    Case ColType.Float
                        If isNull Then
                            U8(0)
                        Else
                            U8(8) : Bytes(BitConverter.GetBytes(Convert.ToDouble(v, inv)))
                        End If
                    Case ColType.DateTime
                        If isNull Then U8(0) Else U8(8) : DateTimeValue(Convert.ToDateTime(v, inv))
                    Case Else
                        Dim s As String = If(isNull, Nothing, Convert.ToString(v, inv))
                        If isMax(c) Then
                            If s Is Nothing Then
                                I64(-1)
                            Else
                                Dim b As Byte() = Encoding.Unicode.GetBytes(s)
                                I64(b.Length)
                                If b.Length > 0 Then I32(b.Length) : Bytes(b)
                                I32(0)
                            End If
                        ElseIf s Is Nothing Then
                            U16(&HFFFF)
                        Else
                            Dim b As Byte() = Encoding.Unicode.GetBytes(s)
                            U16(b.Length) : Bytes(b)
                        End If
                End Select
            Next
        Next
    End Sub

    ''' <summary>DATETIME: days since 1900-01-01, then 1/300 seconds since midnight.</summary>
    Private Sub DateTimeValue(d As Date)
        Dim baseDate As New Date(1900, 1, 1)
        Dim days As Integer = CInt((d.Date - baseDate).TotalDays)
        Dim ticks As Long = CLng(Math.Round(d.TimeOfDay.Ticks / 10000000.0 * 300.0))
        If ticks >= 25920000L Then days += 1 : ticks = 0
        I32(days) : I32(CInt(ticks))
    End Sub

End Class
