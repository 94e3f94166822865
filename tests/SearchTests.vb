Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>File search: FM_viewResult's frame viewResult_internal, through the indexer's OPENQUERY.</summary>
Public Class SearchTests

    ''' <summary>Opens the search frame as the shell does and posts the search fields back.</summary>
    Private Shared Function Search(ByVal browser As Browser, ByVal fileName As String, ByVal phrase As String, Optional ByVal rootID As String = "", Optional ByVal path As String = "") As WebPage
        ' The frame's readyForSearch() call confirms it loaded; the hidden h-fields are then
        ' posted back as the shell would fill them, with hSearchType "false".
        Dim frame As WebPage = browser.Get("viewResult_internal.aspx")
        Assert.Contains("readyForSearch();", frame.Body)
        Return browser.PostBack(frame, New Dictionary(Of String, String) From {
            {"hFileName", fileName}, {"hPhraseInFile", phrase}, {"hRootID", rootID}, {"hPath", path}, {"hSearchType", "false"}})
    End Function

    Private Shared Function Names(ByVal page As WebPage) As String()
        ' Link texts of the name column, HTML-decoded, in page order.
        Return Regex.Matches(page.Body, "<td class=""name""><a href='[^']*'>([^<]*)</a>").Cast(Of Match).Select(Function(m) WebUtility.HtmlDecode(m.Groups(1).Value)).ToArray()
    End Function

    <Fact>
    Public Sub SearchFindsFilesByNameAndByPhraseAndTheLinkDownloads()
        Dim root As New TestRoot(Grants("jdoe", "4"))
        root.AddFolder("\Docs", Grants("jdoe", "4"))
        ' The lowercase root name is unique per test, so names and phrases carrying it cannot
        ' match files from other roots.
        Dim tag As String = root.Name.ToLower()
        root.WriteFile("\Docs", "plan-" & tag & ".txt", "The budget plan for next year.")
        root.WriteFile("\Docs", "notes-" & tag & ".txt", "Minutes: the quarterly " & tag & " figures were approved.")
        root.WriteFile("", "other-" & tag & ".txt", "nothing here")
        Dim jdoe As New Browser("jdoe")

        ' A name-only search; the result must show the one file, its root-and-folder path and its
        ' text.
        Dim byName As WebPage = Search(jdoe, "plan-" & tag, "")
        Assert.Contains("showFilesInParent();", byName.Body)
        Assert.Equal({"plan-" & tag & ".txt"}, Names(byName))
        Assert.Contains(root.Name & "\Docs\plan-" & tag & ".txt", byName.Body)
        Assert.Contains("The budget plan for next year.", byName.Body)

        ' Wildcards around the tag match all three names; the phrase then leaves only the notes
        ' file.
        Dim byPhrase As WebPage = Search(jdoe, "*" & tag & "*", "quarterly " & tag & " figures")
        Assert.Equal({"notes-" & tag & ".txt"}, Names(byPhrase))

        ' The href is HTML-decoded so "&amp;" turns back into "&"; the comparison ignores case, so
        ' hex escapes written in either case still match.
        Dim href As String = WebUtility.HtmlDecode(Regex.Match(byPhrase.Body, "<td class=""name""><a href='([^']*)'").Groups(1).Value)
        Assert.Equal("FileUpload.ashx?Action=DownloadFile&RID=" & root.RootID & "&FID=" & WebUtility.UrlEncode("\Docs") & "&FN=" & WebUtility.UrlEncode("notes-" & tag & ".txt"), href, ignoreCase:=True)
        ' Following the link downloads the file's exact content.
        Assert.Equal("Minutes: the quarterly " & tag & " figures were approved.", jdoe.Get(href).Body)

        Dim none As WebPage = Search(jdoe, "*" & tag & "*", "no such words")
        Assert.Empty(Names(none))
        Assert.Contains("No files were found.", none.Body)
    End Sub

    <Fact>
    Public Sub SearchShowsNothingTheUserMayNotView()
        Dim root As New TestRoot(Grants("jdoe", "4", "guest", "4"))
        root.AddFolder("\Open", Grants("jdoe", "4", "guest", "4"))
        root.AddFolder("\Secret", Grants("guest", "4"))
        Dim tag As String = root.Name.ToLower()
        root.WriteFile("\Open", "a-" & tag & ".txt", "shared " & tag)
        root.WriteFile("\Secret", "b-" & tag & ".txt", "shared " & tag)

        ' guest sees both files; jdoe, with no grant on \Secret, sees only the one in \Open,
        ' whether the search is unscoped or scoped to \Open.
        Assert.Equal({"a-" & tag & ".txt", "b-" & tag & ".txt"}, Names(Search(New Browser("guest"), tag, "shared")).OrderBy(Function(n) n))
        Dim jdoe As New Browser("jdoe")
        Assert.Equal({"a-" & tag & ".txt"}, Names(Search(jdoe, tag, "shared")))
        Assert.Equal({"a-" & tag & ".txt"}, Names(Search(jdoe, tag, "", CStr(root.RootID), "\Open")))
        ' Scoping jdoe's search to \Secret is refused outright instead of returning an empty list.
        Dim refused As WebPage = Search(jdoe, tag, "", CStr(root.RootID), "\Secret")
        Assert.Contains("You do not have permission to search in this directory.", refused.Body)
        Assert.Empty(Names(refused))
        ' The next search from the same frame shows its own outcome.
        Dim next1 As WebPage = jdoe.PostBack(refused, New Dictionary(Of String, String) From {{"hFileName", "none-" & tag}, {"hRootID", CStr(root.RootID)}, {"hPath", "\Open"}})
        Assert.Contains("No files were found.", next1.Body)
        Assert.DoesNotContain("You do not have permission", next1.Body)
    End Sub

End Class
