Imports Telerik.Web.UI


#Region "Common File Functions"


Public Class FileCompareByDateAsc : Implements System.Collections.IComparer

    Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

        'Cast the objects to be compared to a fileobject
        Dim a As System.IO.FileInfo = CType(x, System.IO.FileInfo)
        Dim b As System.IO.FileInfo = CType(y, System.IO.FileInfo)

        'Compare the last write times
        Compare = Date.Compare(a.LastWriteTime, b.LastWriteTime)

    End Function

End Class
#End Region
