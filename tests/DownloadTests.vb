Imports System.Data
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>Download and open through FileUpload.ashx and shared-file downloads.</summary>
Public Class DownloadTests

    ''' <summary>
    ''' Builds the request by hand so that a Range header can be added, and sends it through the
    ''' browser's own client. GetAwaiter().GetResult() blocks and rethrows the original exception
    ''' rather than an AggregateException.
    ''' </summary>
    Private Shared Function Send(ByVal browser As Browser, ByVal url As String, Optional ByVal range As String = Nothing) As HttpResponseMessage
        Dim request As New HttpRequestMessage(HttpMethod.Get, url)
        If range IsNot Nothing Then request.Headers.Add("Range", range)
        Return browser.Client.SendAsync(request).GetAwaiter().GetResult()
    End Function

    Private Shared Function Text(ByVal response As HttpResponseMessage) As String
        Return response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
    End Function

    Private Shared Function LogRows(ByVal root As TestRoot) As DataTable
        ' Ordering by LogID returns rows in the order they were logged, so tests can index them.
        Return Db.Rows("SELECT LoginID, FileName, Action, Details FROM tblFMAccessLog WHERE RootID = @p0 ORDER BY LogID", root.RootID)
    End Function

    <Fact>
    Public Sub FileLinkDownloadsOpensAndServesRangesAndLogsD()
        Dim root As New TestRoot(Grants("jdoe", "4"))
        root.AddFolder("\Docs", Grants("jdoe", "4"))
        ' The file is ten bytes and has a space in its name, so the link must carry the name
        ' intact and the range arithmetic is easy to check.
        root.WriteFile("\Docs", "a b.txt", "0123456789")
        Dim jdoe As New Browser("jdoe")
        Dim list As WebPage = jdoe.Post("viewFolder_ajax.aspx", New Dictionary(Of String, String) From {{"RootID", CStr(root.RootID)}, {"Path", "\Docs"}})
        ' The first download link is taken from the folder list instead of being built, so the
        ' test uses what the page emits.
        Dim link As String = Regex.Match(list.Body, "href='(FileUpload\.ashx\?Action=DownloadFile[^']*)'").Groups(1).Value

        Dim whole As HttpResponseMessage = Send(jdoe, link)
        Assert.Equal(HttpStatusCode.OK, whole.StatusCode)
        Assert.Equal("0123456789", Text(whole))
        Assert.StartsWith("attachment;", whole.Content.Headers.GetValues("Content-Disposition").Single())

        ' Byte ranges are inclusive: bytes=2-5 is four bytes, "2345", and Content-Range reports
        ' the 10-byte total.
        Dim part As HttpResponseMessage = Send(jdoe, link, "bytes=2-5")
        Assert.Equal(HttpStatusCode.PartialContent, part.StatusCode)
        Assert.Equal("2345", Text(part))
        Assert.Equal("bytes 2-5/10", part.Content.Headers.GetValues("Content-Range").Single())

        ' The same link with OpenFile serves the content inline instead of as an attachment.
        Dim opened As HttpResponseMessage = Send(jdoe, link.Replace("Action=DownloadFile", "Action=OpenFile"))
        Assert.Equal("0123456789", Text(opened))
        Assert.StartsWith("inline;", opened.Content.Headers.GetValues("Content-Disposition").Single())

        Dim rows As DataRow() = LogRows(root).Rows.Cast(Of DataRow).ToArray()
        ' The whole, range and open requests each add a row with action "D"; only the third one,
        ' the open, carries "Inline" in Details.
        Assert.Equal(3, rows.Length)
        Assert.All(rows, Sub(r) Assert.Equal(("D", "a b.txt", Db.LoginID("jdoe")), (CStr(r("Action")), CStr(r("FileName")), CInt(r("LoginID")))))
        Assert.Equal("Inline", CStr(rows(2)("Details")))
    End Sub

    <Fact>
    Public Sub DownloadWithoutViewOrOfAMissingFileIsRefused()
        ' guest holds only "3" on the root, which the handler refuses for download.
        Dim root As New TestRoot(New Dictionary(Of String, String) From {{"jdoe", "4"}, {"guest", "3"}})
        root.WriteFile("", "a.txt", "secret")
        Dim url As String = "FileUpload.ashx?Action=DownloadFile&RID=" & root.RootID & "&FID=&FN="

        ' Both refusals share status 403 and differ only in their body text.
        Dim denied As HttpResponseMessage = Send(New Browser("guest"), url & "a.txt")
        Assert.Equal(HttpStatusCode.Forbidden, denied.StatusCode)
        Assert.Contains("No permissions to access this file.", Text(denied))

        Dim missing As HttpResponseMessage = Send(New Browser("jdoe"), url & "none.txt")
        Assert.Equal(HttpStatusCode.Forbidden, missing.StatusCode)
        Assert.Contains("File does not exist.", Text(missing))
        ' Neither refused request adds a log row.
        Assert.Equal(0, LogRows(root).Rows.Count)
    End Sub

    <Fact>
    Public Sub ShareLinkDownloadsWhileValidAndCountsIt()
        Dim root As New TestRoot(Grants("jdoe", "4"))
        root.AddFolder("\Docs", Grants("jdoe", "4"))
        root.WriteFile("\Docs", "a.txt", "shared text")
        Dim valid As String = Guid.NewGuid().ToString()
        Dim expired As String = Guid.NewGuid().ToString()
        ' One share is valid until tomorrow and the other expired yesterday; both start at zero
        ' downloads and point at the same file.
        Db.Exec("INSERT INTO tblFMTempFileSharing (GUID, RootID, DirectoryPath, FileName, ValidToDate, NoOfDownloads) VALUES (@p0, @p1, @p2, @p3, @p4, 0)", valid, root.RootID, "\Docs", "a.txt", DateTime.Now.AddDays(1))
        Db.Exec("INSERT INTO tblFMTempFileSharing (GUID, RootID, DirectoryPath, FileName, ValidToDate, NoOfDownloads) VALUES (@p0, @p1, @p2, @p3, @p4, 0)", expired, root.RootID, "\Docs", "a.txt", DateTime.Now.AddDays(-1))
        Dim guest As New Browser("guest")

        ' guest has no grant on this root, so the share id alone lets the download through.
        Dim shared1 As HttpResponseMessage = Send(guest, "FileUpload.ashx?Action=DownloadShare&ID=" & valid)
        Assert.Equal(HttpStatusCode.OK, shared1.StatusCode)
        Assert.Equal("shared text", Text(shared1))
        Assert.Equal(1, CInt(Db.Scalar("SELECT NoOfDownloads FROM tblFMTempFileSharing WHERE GUID = @p0", valid)))
        ' The "D" row carries the folder as the file links' rows do, so the folder's log lists it.
        Assert.Contains("a.txt", New Browser("jdoe").Get("viewFolderLog.aspx?RootID=" & root.RootID & "&Path=" & Uri.EscapeDataString("\Docs")).Body)

        ' An expired share and an unknown GUID both redirect to filenotfound.htm.
        For Each id As String In {expired, Guid.NewGuid().ToString()}
            Dim gone As HttpResponseMessage = Send(guest, "FileUpload.ashx?Action=DownloadShare&ID=" & id)
            Assert.Equal(HttpStatusCode.Redirect, gone.StatusCode)
            Assert.EndsWith("filenotfound.htm", gone.Headers.Location.ToString())
        Next
        ' The refused expired share does not increase its download counter.
        Assert.Equal(0, CInt(Db.Scalar("SELECT NoOfDownloads FROM tblFMTempFileSharing WHERE GUID = @p0", expired)))
        Assert.Contains("The file was not found", guest.Get("filenotfound.htm").Body)
    End Sub

End Class
