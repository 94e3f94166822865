' SQL Server stand-in: the shapes that pass between the T-SQL engine (Engine*.vb) and the
' TDS listener (Tds*.vb).

''' <summary>SQL Server column types the stand-in sends back.</summary>
Public Enum ColType
    Int
    BigInt
    Bit
    Float
    DateTime
    NVarChar
End Enum

Public Class ResultColumn
    Public Name As String
    Public Type As ColType
End Class

''' <summary>One result set. Values are Integer, Long, Boolean, Double, Date, String or DBNull.Value.</summary>
Public Class ResultSet
    Public Columns As New List(Of ResultColumn)
    Public Rows As New List(Of Object())
End Class

''' <summary>What one statement of a batch gives: a result set, a row count (-1: none), or an error that ends the batch.</summary>
Public Class StatementResult
    Public Rows As ResultSet
    Public RowCount As Integer = -1
    Public [Error] As SqlServerError
End Class

''' <summary>An error as SQL Server reports it (message number, severity, state, line).</summary>
Public Class SqlServerError
    Inherits Exception
    Public Number As Integer
    Public Severity As Byte = 16
    Public State As Byte = 1
    Public LineNumber As Integer = 1

    Public Sub New(message As String, Optional number As Integer = 50000)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class
