Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>Access logs: folder, file and the log search, on rows the operations wrote.</summary>
Public Class LogTests

    ''' <summary>
    ''' FID carries the folder path and FN the file name, both URL-encoded; each download adds the
    ''' Download rows the log tests read.
    ''' </summary>
    Private Shared Sub Download(ByVal browser As Browser, ByVal root As TestRoot, ByVal dir As String, ByVal file As String)
        Dim page As WebPage = browser.Get("FileUpload.ashx?Action=DownloadFile&RID=" & root.RootID & "&FID=" & WebUtility.UrlEncode(dir) & "&FN=" & WebUtility.UrlEncode(file))
        Assert.Equal(HttpStatusCode.OK, page.Status)
    End Sub

    Private Shared Sub Rename(ByVal browser As Browser, ByVal root As TestRoot, ByVal dir As String, ByVal file As String, ByVal newName As String)
        ' The rename page is fetched first so PostBack can reuse its form state; the success text
        ' confirms the rename, which shows up in the log as "Move/Rename File" under the new name.
        Dim form As WebPage = browser.Get("renameFile.aspx?File=" & Uri.EscapeDataString(file) & "&RootID=" & root.RootID & "&DirectoryPath=" & Uri.EscapeDataString(dir))
        Assert.Contains("The file was renamed successfully.", browser.PostBack(form, New Dictionary(Of String, String) From {{"txtNewFileName", newName}}, "btnRename").Body)
    End Sub

    ''' <summary>The log rows shown: "user|action|path", in page order.</summary>
    Private Shared Function Shown(ByVal page As WebPage) As String()
        ' Keeps user, action and the HTML-decoded path, skipping the date cell; Singleline lets
        ' the lazy .*? cross line breaks between cells, giving e.g. "jdoe|Download|Root\A\a.txt".
        Return Regex.Matches(page.Body, "<td class=""user"">(.*?)</td>\s*<td class=""action"">(.*?)</td>\s*<td class=""date"">(.*?)</td>\s*<td class=""path"">(.*?)</td>", RegexOptions.Singleline) _
            .Cast(Of Match).Select(Function(m) m.Groups(1).Value & "|" & m.Groups(2).Value & "|" & WebUtility.HtmlDecode(m.Groups(4).Value)).ToArray()
    End Function

    <Fact>
    Public Sub FolderLogShowsTheFoldersRowsWithUsersActionsAndDates()
        ' Two folders, so rows written in \B can be shown to stay out of \A's log.
        Dim root As New TestRoot(Grants("jdoe", "124", "guest", "4"))
        root.AddFolder("\A", Grants("jdoe", "124"))
        root.AddFolder("\B", Grants("jdoe", "124"))
        root.WriteFile("\A", "a.txt", "a")
        root.WriteFile("\A", "b.txt", "b")
        root.WriteFile("\B", "c.txt", "c")
        Dim jdoe As New Browser("jdoe")
        Download(jdoe, root, "\A", "a.txt")
        ' admin downloads too, so the log must show every user's rows, not only the viewer's.
        Download(New Browser("admin"), root, "\A", "a.txt")
        Rename(jdoe, root, "\A", "b.txt", "b2.txt")
        Download(jdoe, root, "\B", "c.txt")

        Dim page As WebPage = jdoe.Get("viewFolderLog.aspx?RootID=" & root.RootID & "&Path=" & Uri.EscapeDataString("\A"))
        Assert.Contains("For " & root.Name & ":\A", page.Body)
        Dim r As String = root.Name & "\A\"
        ' Sorted because page order is not what this test checks; \B's download is absent and the
        ' rename row carries the new name b2.txt.
        Assert.Equal({"admin|Download|" & r & "a.txt", "jdoe|Download|" & r & "a.txt", "jdoe|Move/Rename File|" & r & "b2.txt"}, Shown(page).OrderBy(Function(s) s))
        ' Each of the three rows is dated today as "MMM dd, yy, hh:mm:ss AM" or PM; the date cell
        ' is checked here because Shown drops it.
        Assert.Equal(3, Regex.Matches(page.Body, "<td class=""date"">" & Date.Now.ToString("MMM dd, yy, ") & "\d\d:\d\d:\d\d [AP]M</td>").Count)

        ' guest, granted on the root but not on \A, gets the refusal text and no rows.
        Dim refused As WebPage = New Browser("guest").Get("viewFolderLog.aspx?RootID=" & root.RootID & "&Path=" & Uri.EscapeDataString("\A"))
        Assert.Contains("You do not have permission to view this access log.", refused.Body)
        Assert.Empty(Shown(refused))
    End Sub

    <Fact>
    Public Sub FileLogShowsOnlyThatFilesRows()
        Dim root As New TestRoot(Grants("jdoe", "124", "guest", "4"))
        root.AddFolder("\A", Grants("jdoe", "124", "guest", "4"))
        root.AddFolder("\S", Grants("jdoe", "124"))
        ' Two files named r.txt, one in the root and one in \A, plus t.txt, so the file log must
        ' match both the name and the folder.
        root.WriteFile("", "r.txt", "r")
        root.WriteFile("", "t.txt", "t")
        root.WriteFile("\A", "r.txt", "other r")
        root.WriteFile("\S", "s.txt", "s")
        Dim jdoe As New Browser("jdoe")
        Dim guest As New Browser("guest")
        Download(jdoe, root, "", "r.txt")
        Download(guest, root, "", "r.txt")
        Download(jdoe, root, "", "t.txt")
        Download(jdoe, root, "\A", "r.txt")
        Download(jdoe, root, "\S", "s.txt")

        ' An empty Path addresses the root, so only the two downloads of the root's r.txt appear,
        ' one per user.
        Dim page As WebPage = guest.Get("viewFileLog.aspx?File=r.txt&RootID=" & root.RootID & "&Path=")
        Assert.Contains("Access Logs for r.txt", page.Body)
        Assert.Equal({"guest|Download|" & root.Name & "\r.txt", "jdoe|Download|" & root.Name & "\r.txt"}, Shown(page).OrderBy(Function(s) s))
        ' The same file name under \A shows only that copy's single row.
        Assert.Equal({"jdoe|Download|" & root.Name & "\A\r.txt"}, Shown(guest.Get("viewFileLog.aspx?File=r.txt&RootID=" & root.RootID & "&Path=" & Uri.EscapeDataString("\A"))))

        ' guest has no grant on \S, so its file log is refused just like a folder log.
        Dim refused As WebPage = guest.Get("viewFileLog.aspx?File=s.txt&RootID=" & root.RootID & "&Path=" & Uri.EscapeDataString("\S"))
        Assert.Contains("You do not have permission to view this access log.", refused.Body)
        Assert.Empty(Shown(refused))
    End Sub

    <Fact>
    Public Sub LogSearchFiltersNarrowTheRowsAndTheOrderHolds()
        Dim root As New TestRoot(Grants("jdoe", "124", "guest", "4"))
        root.AddFolder("\A", Grants("jdoe", "124", "guest", "4"))
        root.AddFolder("\B", Grants("jdoe", "124"))
        root.WriteFile("\A", "a.txt", "a")
        root.WriteFile("\A", "b.txt", "b")
        root.WriteFile("\B", "c.txt", "c")
        Dim jdoe As New Browser("jdoe")
        Dim guest As New Browser("guest")
        Download(guest, root, "\A", "a.txt")
        Download(jdoe, root, "\A", "a.txt")
        Rename(jdoe, root, "\A", "b.txt", "b2.txt")
        Download(jdoe, root, "\B", "c.txt")
        ' the guest's download happened ten days ago
        Db.Exec("UPDATE tblFMAccessLog SET DateTime = @p0 WHERE RootID = @p1 AND LoginID = @p2", Date.Now.AddDays(-10), root.RootID, Db.LoginID("guest"))

        ' The log page's form posts to FM_viewLog_ajax.aspx, which the searches below call
        ' directly.
        Assert.Contains("action=""FM_viewLog_ajax.aspx""", jdoe.Get("FM_viewLog.aspx").Body)
        Dim search = Function(user As Browser, filters As String) As String()
                         ' Defaults search \A with OrderBy "f" and Order "a"; each "key=value"
                         ' pair in filters overrides one field, keeping only the text between the
                         ' first and second "=" as its value.
                         Dim fields As New Dictionary(Of String, String) From {{"RootID", CStr(root.RootID)}, {"Path", "\A"}, {"OrderBy", "f"}, {"Order", "a"}}
                         For Each f As String In filters.Split({"&"c}, StringSplitOptions.RemoveEmptyEntries)
                             fields(f.Split("="c)(0)) = f.Split("="c)(1)
                         Next
                         Dim page As WebPage = user.Post("FM_viewLog_ajax.aspx", fields)
                         Assert.Contains("showFilesInParent", page.Body)
                         ' Each path is cut to its file name: "jdoe|Download|Root\A\a.txt" becomes
                         ' "jdoe|Download|a.txt".
                         Return Shown(page).Select(Function(s) s.Substring(0, s.LastIndexOf("|"c)) & "|" & s.Substring(s.LastIndexOf("\"c) + 1)).ToArray()
                     End Function
        Dim gD As String = "guest|Download|a.txt", jD As String = "jdoe|Download|a.txt", jMF As String = "jdoe|Move/Rename File|b2.txt"

        ' Path overrides the default \A, so only \B's single row comes back.
        Assert.Equal({"jdoe|Download|c.txt"}, search(jdoe, "Path=\B"))
        Assert.Equal({gD, jD, jMF}, search(jdoe, "").OrderBy(Function(s) s))
        Assert.Equal({gD}, search(jdoe, "LoginID=guest"))
        Assert.Equal({jMF}, search(jdoe, "Action=MF"))
        Assert.Equal({jMF}, search(jdoe, "File=b2"))
        ' A start date two days back drops the back-dated guest row; an end date two days back
        ' keeps only that row; an end date of today keeps all three, so the end day itself is
        ' included.
        Assert.Equal({jD, jMF}, search(jdoe, "StartDate=" & Date.Now.AddDays(-2).ToString("yyyy-MM-dd")).OrderBy(Function(s) s))
        Assert.Equal({gD}, search(jdoe, "EndDate=" & Date.Now.AddDays(-2).ToString("yyyy-MM-dd")))
        Assert.Equal({gD, jD, jMF}, search(jdoe, "EndDate=" & Date.Now.ToString("yyyy-MM-dd")).OrderBy(Function(s) s))

        ' With OrderBy f the b2.txt row is first descending and last ascending; with d the
        ' back-dated guest row is first ascending and last descending; with u descending the guest
        ' row leads.
        Assert.Equal(jMF, search(jdoe, "OrderBy=f&Order=d").First())
        Assert.Equal(jMF, search(jdoe, "OrderBy=f&Order=a").Last())
        Assert.Equal(gD, search(jdoe, "OrderBy=d&Order=a").First())
        Assert.Equal(gD, search(jdoe, "OrderBy=d&Order=d").Last())
        Assert.Equal(gD, search(jdoe, "OrderBy=u&Order=d").First())

        ' guest has no grant on \B, so the search is refused and shows no rows.
        Dim refused As WebPage = guest.Post("FM_viewLog_ajax.aspx", New Dictionary(Of String, String) From {{"RootID", CStr(root.RootID)}, {"Path", "\B"}})
        Assert.Contains("You do not have permission to search in this directory.", refused.Body)
        Assert.Empty(Shown(refused))
    End Sub

End Class
