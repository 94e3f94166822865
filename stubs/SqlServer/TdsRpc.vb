' SQL Server stand-in: decodes a TDS RPC request (stored procedure name or id and its
' parameters) as SQL Server receives it; used for sp_executesql.
Imports System.Text

''' <summary>
''' Reads the procedure name or id, then each parameter's name and typed value, from an RPC message.
''' It stops at the first batch separator, so later calls in the same message are dropped, whereas
''' SQL Server runs each call.
''' </summary>
Friend Class TdsRpcCall
    Public ProcName As String = ""
    Public ProcId As Integer
    Public ReadOnly Names As New List(Of String)
    Public ReadOnly Values As New List(Of Object)

    Public ReadOnly Property IsExecuteSql As Boolean
        Get
            Return ProcId = 10 OrElse ProcName.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse
                   ProcName.EndsWith(".sp_executesql", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Private _msg As Byte()
    Private _pos As Integer

    Public Shared Function Parse(msg As Byte(), start As Integer) As TdsRpcCall
        Dim c As New TdsRpcCall With {._msg = msg, ._pos = start}
        Dim nameLen As Integer = c.U16()
        If nameLen = &HFFFF Then
            c.ProcId = c.U16()
            ' Only procedure id 10 is given a name; other well-known ids, such as sp_prepare,
            ' leave ProcName empty.
            If c.ProcId = 10 Then c.ProcName = "sp_executesql"
        Else
            c.ProcName = c.Str(nameLen)
        End If
        c.U16() ' option flags
        ' parameters, up to the end or a batch separator (only the first call is run)
        While c._pos < msg.Length AndAlso msg(c._pos) <> &H80 AndAlso msg(c._pos) <> &HFF AndAlso msg(c._pos) <> &HFE
            Dim name As String = c.Str(c.U8())
            ' The status byte, including the output-parameter flag, is skipped.
            c.U8() ' status flags
            c.Names.Add(name)
            c.Values.Add(c.Value())
        End While
        Return c
    End Function

    Private Function U8() As Integer
        _pos += 1
        Return _msg(_pos - 1)
    End Function

    Private Function U16() As Integer
        _pos += 2
        Return BitConverter.ToUInt16(_msg, _pos - 2)
    End Function

    Private Function I32() As Integer
        _pos += 4
        Return BitConverter.ToInt32(_msg, _pos - 4)
    End Function

    Private Function Take(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Buffer.BlockCopy(_msg, _pos, b, 0, n)
        _pos += n
        Return b
    End Function

    Private Function Str(chars As Integer) As String
        Return Encoding.Unicode.GetString(Take(chars * 2))
    End Function

    ''' <summary>PLP value: total length, then chunks up to a zero-length one. Nothing when null.</summary>
    Private Function Plp() As Byte()
        Dim total As Long = BitConverter.ToInt64(_msg, _pos) : _pos += 8
        If total = -1 Then Return Nothing
        Dim ms As New IO.MemoryStream()
        Do
            Dim n As Integer = I32()
            If n = 0 Then Exit Do
            ms.Write(Take(n), 0, n)
        Loop
        Return ms.ToArray()
    End Function

    ''' <summary>Reads TYPE_INFO and the value of one parameter.</summary>
    Private Function Value() As Object
        Dim t As Integer = U8()
        Select Case t
            Case &H1F : Return DBNull.Value                                       ' NULLTYPE
            Case &H30 : Return CInt(U8())                                         ' TINYINT
            Case &H32 : Return U8() <> 0                                          ' BIT
            Case &H34 : Return CInt(BitConverter.ToInt16(Take(2), 0))             ' SMALLINT
            Case &H38 : Return I32()                                              ' INT
            Case &H7F : Return BitConverter.ToInt64(Take(8), 0)                   ' BIGINT
            Case &H3E : Return BitConverter.ToDouble(Take(8), 0)                  ' FLOAT
            Case &H3B : Return CDbl(BitConverter.ToSingle(Take(4), 0))            ' REAL
            Case &H3D : Return DateTimeValue(Take(8))                             ' DATETIME
            Case &H26, &H68, &H6D, &H6F, &H24                                     ' INTN BITN FLTN DATETIMN GUID
                U8()
                Dim len As Integer = U8()
                If len = 0 Then Return DBNull.Value
                Dim b As Byte() = Take(len)
                Select Case t
                    Case &H26
                        Select Case len
                            Case 1 : Return CInt(b(0))
                            Case 2 : Return CInt(BitConverter.ToInt16(b, 0))
                            Case 4 : Return BitConverter.ToInt32(b, 0)
                            Case Else : Return BitConverter.ToInt64(b, 0)
                        End Select
                    Case &H68 : Return b(0) <> 0
                    Case &H6D : Return If(len = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                    Case &H6F
                        If len = 4 Then Return New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                        Return DateTimeValue(b)
                    Case Else : Return New Guid(b).ToString().ToUpperInvariant()
                End Select
            Case &H6A, &H6C                                                       ' DECIMALN NUMERICN
                U8()
                U8() ' precision
                Dim scale As Integer = U8()
                Dim len As Integer = U8()
                If len = 0 Then Return DBNull.Value
                Dim positive As Boolean = U8() = 1
                Dim mag(15) As Byte
                Buffer.BlockCopy(Take(len - 1), 0, mag, 0, Math.Min(len - 1, 12))
                Return New Decimal(BitConverter.ToInt32(mag, 0), BitConverter.ToInt32(mag, 4), BitConverter.ToInt32(mag, 8), Not positive, CByte(scale))
            Case &HE7, &HEF, &HA7, &HAF                                           ' NVARCHAR NCHAR VARCHAR CHAR
                Dim maxLen As Integer = U16()
                Take(5) ' collation
                Dim unicode As Boolean = t = &HE7 OrElse t = &HEF
                Dim b As Byte()
                If maxLen = &HFFFF Then
                    b = Plp()
                Else
                    Dim len As Integer = U16()
                    b = If(len = &HFFFF, Nothing, Take(len))
                End If
                If b Is Nothing Then Return DBNull.Value
                ' VARCHAR and CHAR bytes are read as Latin-1 whatever collation the parameter
                ' carries, whereas SQL Server uses that collation's code page.
                Return If(unicode, Encoding.Unicode.GetString(b), Encoding.Latin1.GetString(b))
            Case &H63, &H23                                                       ' NTEXT TEXT
                I32() ' max length
                Take(5) ' collation
                Dim len As Integer = I32()
                If len = -1 Then Return DBNull.Value
                Dim b As Byte() = Take(len)
                Return If(t = &H63, Encoding.Unicode.GetString(b), Encoding.Latin1.GetString(b))
            ' Types outside this list, such as VARBINARY, DATE, DATETIME2, TIME or MONEY, are
            ' refused here, though SQL Server accepts them.
            Case Else
                Throw New SqlServerError("The stand-in cannot decode RPC parameter type 0x" & t.ToString("X2") & ".", 8016)
        End Select
    End Function

    Private Shared Function DateTimeValue(b As Byte()) As Date
        Dim days As Integer = BitConverter.ToInt32(b, 0)
        Dim ticks As Long = BitConverter.ToUInt32(b, 4)
        Return New Date(1900, 1, 1).AddDays(days).AddTicks(CLng(Math.Round(ticks * 10000000.0 / 300.0)))
    End Function
End Class
