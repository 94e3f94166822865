' Stand-in for the BizCubeMain client of the file-manager service (FileMgrService.exe). The
' service can't be had: this class does its folder resync itself, in the site's process.
Imports System.Configuration

Namespace BizCubeMain

    Public Class clsGenericBizSenseSvc
        Private ReadOnly _serviceName As String
        Private ReadOnly _host As String

        ''' <summary>The service's name from the appSettings key of the program, "" when unset.</summary>
        Public Shared Function GetServiceName(ByVal ProgramName As String) As String
            Return If(ConfigurationManager.AppSettings(ProgramName), "")
        End Function

        Public Sub New(ByVal ServiceName As String, ByVal Host As String)
            _serviceName = ServiceName
            _host = Host
        End Sub

        ''' <summary>
        ''' SYNCFLD|RootID|RelPath resyncs the folder: the folders on disk at and under it that have no
        ''' tblFMDirs row get one, taking the parent's grants, and the reply is "SYNCFLD OK". The work is
        ''' done at once, so QRYSFLD|... answers NOT_IN_Q. Anything else answers "".
        ''' </summary>
        Public Sub SendMsg(ByVal Message As String, ByVal TimeoutMs As Integer, ByRef Reply As String)
            Reply = ""
            Dim parts() As String = If(Message, "").Split("|"c)
            Select Case parts(0)
                Case "SYNCFLD"
                    Dim rootID As Integer
                    If parts.Length < 2 OrElse Not Integer.TryParse(parts(1), rootID) Then Return
                    If SyncFolder(rootID, If(parts.Length > 2, parts(2), "")) Then Reply = "SYNCFLD OK"
                Case "QRYSFLD"
                    Reply = "NOT_IN_Q"
            End Select
        End Sub

        ''' <summary>Registers the folder (root-relative, "" or "\A\B") and the folders under it that lack a row.</summary>
        Private Shared Function SyncFolder(ByVal RootID As Integer, ByVal RelPath As String) As Boolean
            Dim rootPath As Object = IGWebAppSecure.Main.Query("SELECT RootPath FROM tblFMRoots WHERE RootID = @p0", RootID)
            If rootPath Is Nothing OrElse IsDBNull(rootPath) Then Return False
            Dim sep As Char = IO.Path.DirectorySeparatorChar
            Dim rootDir As String = CStr(rootPath).Replace("\"c, sep).TrimEnd(sep)
            Dim rel As String = RelPath.Replace("/"c, "\"c).TrimEnd("\"c)
            If rel <> "" AndAlso Not rel.StartsWith("\") Then rel = "\" & rel
            Dim start As String = rootDir & rel.Replace("\"c, sep)
            ' Only folders inside the root, that exist on disk.
            If rel.Split("\"c).Contains("..") OrElse Not IO.Directory.Exists(start) Then Return False
            Dim found As New List(Of String) From {rel}
            For Each d As String In IO.Directory.GetDirectories(start, "*", IO.SearchOption.AllDirectories)
                found.Add(d.Substring(rootDir.Length).Replace(sep, "\"c))
            Next
            ' Parents before children, so each new row finds its parent's row.
            For Each dirPath As String In found.OrderBy(Function(f) f.Count(Function(c) c = "\"c)).ThenBy(Function(f) f, StringComparer.Ordinal)
                If CInt(IGWebAppSecure.Main.Query("SELECT COUNT(*) FROM tblFMDirs WHERE RootID = @p0 AND DirectoryPath = @p1", RootID, dirPath)) > 0 Then Continue For
                Dim parentID As Object = Nothing
                If dirPath <> "" Then parentID = IGWebAppSecure.Main.Query("SELECT DirID FROM tblFMDirs WHERE RootID = @p0 AND DirectoryPath = @p1", RootID, dirPath.Substring(0, dirPath.LastIndexOf("\"c)))
                If parentID Is Nothing Then parentID = DBNull.Value
                Dim dirID As Object = IGWebAppSecure.Main.Query("INSERT INTO tblFMDirs (RootID, DirectoryPath, ParentDirID) VALUES (@p0, @p1, @p2); SELECT CAST(SCOPE_IDENTITY() AS int)", RootID, dirPath, parentID)
                If Not IsDBNull(parentID) Then
                    IGWebAppSecure.Main.Query("INSERT INTO tblFMDirPermissions (DirID, FMGroupIDOrLoginID, IsLoginID, Permission, FromAD) SELECT @p0, FMGroupIDOrLoginID, IsLoginID, Permission, FromAD FROM tblFMDirPermissions WHERE DirID = @p1", dirID, parentID)
                End If
            Next
            Return True
        End Function
    End Class

End Namespace

Namespace BizCubeMain.modData
    ' Imported by the settings pages; the site uses its own modData.
    Friend Class Placeholder
    End Class
End Namespace
