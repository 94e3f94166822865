Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>The directory picker (dirPickerWin.aspx): root list, folder tree loaded on demand, requested path pre-selected.</summary>
Public Class DirPickerTests

    ''' <summary>A root with \A and \A\B that jdoe may view.</summary>
    Private Shared Function TreeRoot() As TestRoot
        ' \A and \A\B give two levels, enough to tell the first level, which shows on load, from a
        ' deeper one that shows only when expanded or preselected.
        Dim root As New TestRoot(Grants("jdoe", "4"))
        root.AddFolder("\A", Grants("jdoe", "4"))
        root.AddFolder("\A\B", Grants("jdoe", "4"))
        Return root
    End Function

    ''' <summary>The tree's node span for this node value (its data-value attribute), or Nothing.</summary>
    Private Shared Function NodeTag(ByVal page As WebPage, ByVal value As String) As String
        ' Regex.Escape is needed because node values hold "|" and "\", both regex metacharacters,
        ' so "7|\A" becomes 7\|\\A; only the opening tag of the first match is returned.
        Dim m As Match = Regex.Match(page.Body, "<span data-value=""" & Regex.Escape(value) & """[^>]*>")
        Return If(m.Success, m.Value, Nothing)
    End Function

    <Fact>
    Public Sub PickerListsTheUsersRootsAndTheFirstLevelOfTheTree()
        Dim root As TestRoot = TreeRoot()
        ' This root grants only admin, so it checks that jdoe's root list leaves it out.
        Dim hidden As New TestRoot(New Dictionary(Of String, String) From {{"admin", "4"}})

        Dim page As WebPage = New Browser("jdoe").Get("dirPickerWin.aspx?RootID=" & root.RootID)

        Assert.Contains("<option selected=""selected"" value=""" & root.RootID & """>" & root.Name & "</option>", page.Body)
        Assert.DoesNotContain(hidden.Name, page.Body)
        Assert.Equal(root.Name, page.Fields()("hRootName"))
        ' The root node's value is the root id followed by "|" and an empty path.
        Assert.Contains("data-text=""" & root.Name & """", NodeTag(page, root.RootID & "|"))
        Assert.Contains("data-text=""A""", NodeTag(page, root.RootID & "|\A"))
        ' \A\B is not rendered yet, which shows the tree starts at the first level.
        Assert.Null(NodeTag(page, root.RootID & "|\A\B"))
        Assert.Contains("NodeClick", page.Body)
    End Sub

    <Fact>
    Public Sub ChoosingAnotherRootReloadsTheTree()
        Dim first As TestRoot = TreeRoot()
        Dim second As New TestRoot(Grants("jdoe", "4"))
        second.AddFolder("\Other", Grants("jdoe", "4"))
        Dim browser As New Browser("jdoe")

        Dim page As WebPage = browser.Get("dirPickerWin.aspx?RootID=" & first.RootID)
        ' Posting listRoots as the event target mimics changing the dropdown; the old root's nodes
        ' must be gone afterwards.
        Dim reloaded As WebPage = browser.PostBack(page, New Dictionary(Of String, String) From {{"listRoots", CStr(second.RootID)}, {"__EVENTTARGET", "listRoots"}})

        Assert.Equal(second.Name, reloaded.Fields()("hRootName"))
        Assert.NotNull(NodeTag(reloaded, second.RootID & "|\Other"))
        Assert.Null(NodeTag(reloaded, first.RootID & "|\A"))
    End Sub

    <Fact>
    Public Sub ExpandingANodeLoadsItsChildrenOnTheServer()
        Dim root As TestRoot = TreeRoot()
        Dim browser As New Browser("jdoe")

        Dim page As WebPage = browser.Get("dirPickerWin.aspx?RootID=" & root.RootID)
        ' The "+" link of \A, a ServerSide node: __doPostBack('FolderTree','<id>|\\A').
        Dim link As Match = Regex.Match(Net.WebUtility.HtmlDecode(page.Body), "__doPostBack\('([^']*)','((?:[^'\\]|\\.)*)'\)")
        Assert.Equal(root.RootID & "|\A", Regex.Unescape(link.Groups(2).Value))
        Dim expanded As WebPage = browser.PostBack(page, New Dictionary(Of String, String) From {{"__EVENTTARGET", link.Groups(1).Value}, {"__EVENTARGUMENT", Regex.Unescape(link.Groups(2).Value)}})

        ' After the server-side expand, \A's child appears and the root node is still rendered.
        Assert.Contains("data-text=""B""", NodeTag(expanded, root.RootID & "|\A\B"))
        Assert.NotNull(NodeTag(expanded, root.RootID & "|"))
    End Sub

    <Fact>
    Public Sub RequestedPathIsPreselectedAndExpanded()
        Dim root As TestRoot = TreeRoot()
        Dim browser As New Browser("jdoe")

        ' Both ways of naming a path, root name with a colon or root id plus path, must select the
        ' same node.
        For Each url As String In {"dirPickerWin.aspx?fullpath=" & Uri.EscapeDataString(root.Name & ":\A\B"),
                                   "dirPickerWin.aspx?RootID=" & root.RootID & "&path=" & Uri.EscapeDataString("\A\B")}
            Dim page As WebPage = browser.Get(url)
            Assert.Contains("class=""selectedItem""", NodeTag(page, root.RootID & "|\A\B"))
            Assert.DoesNotContain("class=", NodeTag(page, root.RootID & "|\A"))
            Assert.Equal("\A\B", page.Fields()("hPath"))
            ' Both URL forms must yield the same selected element id.
            Assert.Equal("FolderTree_0_0_0", page.Fields()("hLastSelID"))
        Next
    End Sub

End Class
