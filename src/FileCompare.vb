Imports System.Collections
Imports System.IO

''' <summary>
''' Sorts FileInfo items newest first by negating DateTime.Compare on LastWriteTime; any item that
''' is not a FileInfo makes DirectCast throw InvalidCastException.
''' </summary>
Public Class FileCompareByDateDesc
    Implements IComparer
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim File1 As FileInfo = DirectCast(x, FileInfo)
        Dim File2 As FileInfo = DirectCast(y, FileInfo)
        Compare = -1 * System.DateTime.Compare(File1.LastWriteTime, File2.LastWriteTime)
    End Function
End Class

''' <summary>
''' Orders FileInfo items by Name ascending; the VB = and &lt; string operators follow the project's
''' Option Compare setting, which decides whether case matters.
''' </summary>
Public Class FileCompareByNameAsc
    Implements IComparer
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim File1 As FileInfo = DirectCast(x, FileInfo)
        Dim File2 As FileInfo = DirectCast(y, FileInfo)
        If File1.Name = File2.Name Then
            Return 0
        ElseIf File1.Name < File2.Name Then
            Return -1
        ElseIf File1.Name > File2.Name Then
            Return 1
        End If
    End Function
End Class

''' <summary>
''' Same name comparison as the ascending comparer with the signs swapped, giving Z before A.
''' </summary>
Public Class FileCompareByNameDesc
    Implements IComparer
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim File1 As FileInfo = DirectCast(x, FileInfo)
        Dim File2 As FileInfo = DirectCast(y, FileInfo)
        If File1.Name = File2.Name Then
            Return 0
        ElseIf File1.Name < File2.Name Then
            Return 1
        ElseIf File1.Name > File2.Name Then
            Return -1
        End If
    End Function
End Class

''' <summary>
''' Orders by Length in bytes, smallest first; equal sizes compare as 0.
''' </summary>
Public Class FileCompareBySizeAsc
    Implements IComparer
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim File1 As FileInfo = DirectCast(x, FileInfo)
        Dim File2 As FileInfo = DirectCast(y, FileInfo)
        If File1.Length = File2.Length Then
            Return 0
        ElseIf File1.Length < File2.Length Then
            Return -1
        ElseIf File1.Length > File2.Length Then
            Return 1
        End If
    End Function
End Class

''' <summary>
''' Orders by Length with the signs reversed, so the largest file comes first.
''' </summary>
Public Class FileCompareBySizeDesc
    Implements IComparer
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim File1 As FileInfo = DirectCast(x, FileInfo)
        Dim File2 As FileInfo = DirectCast(y, FileInfo)
        If File1.Length = File2.Length Then
            Return 0
        ElseIf File1.Length < File2.Length Then
            Return 1
        ElseIf File1.Length > File2.Length Then
            Return -1
        End If
    End Function
End Class

''' <summary>
''' Orders by Extension only, dot included; files with no extension have an empty Extension and come
''' first, and files sharing an extension compare equal, so their order among themselves is up to
''' the sort routine.
''' </summary>
Public Class FileCompareByType
    Implements IComparer
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim File1 As FileInfo = DirectCast(x, FileInfo)
        Dim File2 As FileInfo = DirectCast(y, FileInfo)
        If File1.Extension = File2.Extension Then
            Return 0
        ElseIf File1.Extension < File2.Extension Then
            Return -1
        ElseIf File1.Extension > File2.Extension Then
            Return 1
        End If
    End Function
End Class
