Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

' FMSettings.aspx and FMSettings_icons.aspx.
Public Class SettingsTests

    ''' <summary>The name of the button with this caption in the grid row that contains rowText.</summary>
    Friend Shared Function RowButton(ByVal page As WebPage, ByVal rowText As String, ByVal caption As String) As String
        ' The lazy match ends each row at its first closing tag; First throws
        ' InvalidOperationException if no row holds rowText or no input in it has the caption as
        ' its value.
        Dim row As String = Regex.Matches(page.Body, "<tr\b.*?</tr>", RegexOptions.Singleline Or RegexOptions.IgnoreCase).Cast(Of Match)().First(Function(m) m.Value.Contains(rowText)).Value
        Dim tag As String = Regex.Matches(row, "<input\b[^>]*>", RegexOptions.IgnoreCase).Cast(Of Match)().First(Function(m) WebPage.Attr(m.Value, "value") = caption).Value
        ' The name, not the id, is returned, because PostBack takes it as the button to press.
        Return WebPage.Attr(tag, "name")
    End Function

    Private Shared Function Setting(ByVal key As String) As String
        ' Reads the stored value straight from tblFMLookup's AppSettings rows, so the page can be
        ' checked against the database.
        Return CStr(Db.Scalar("SELECT Description FROM tblFMLookup WHERE LookupCat = N'AppSettings' AND LookupKey = @p0", key))
    End Function

    <Fact>
    Public Sub SettingsAreShownSavedAndShownAgain()
        Dim b As New Browser("admin")
        Dim page As WebPage = b.Get("FMSettings.aspx")
        Dim shown As Dictionary(Of String, String) = page.Fields()
        ' txtIndexerID shows the LinkedServerID setting, as the check after saving confirms.
        Assert.Equal(Setting("TempDir"), shown("txtTempDir"))
        Assert.Equal(Setting("PanelLabelText"), shown("txtPanelLabelText"))
        Assert.Equal(Setting("LinkedServerID"), shown("txtIndexerID"))
        ' A random suffix makes the saved label distinguishable from whatever was stored before.
        Dim label As String = "Files " & Guid.NewGuid().ToString("N").Substring(0, 6)
        Try
            Dim saved As WebPage = b.PostBack(page, New Dictionary(Of String, String) From {
                {"txtTempDir", "/tmp/ifm/temp2"}, {"txtPanelLabelText", label}, {"txtIndexerID", "IDX2"}}, "btnOk")
            Assert.Contains("Settings updated successfully.", saved.Body)
            ' A fresh browser loads the page anew, so the values come from storage and not from
            ' this session's form.
            Dim again As Dictionary(Of String, String) = New Browser("admin").Get("FMSettings.aspx").Fields()
            Assert.Equal("/tmp/ifm/temp2", again("txtTempDir"))
            Assert.Equal(label, again("txtPanelLabelText"))
            Assert.Equal("IDX2", again("txtIndexerID"))
            Assert.Equal("IDX2", Setting("LinkedServerID"))
        Finally
            ' The original values from the first page are posted back even when an assertion
            ' failed, because these settings are shared by every test.
            b.PostBack(b.Get("FMSettings.aspx"), New Dictionary(Of String, String) From {
                {"txtTempDir", shown("txtTempDir")}, {"txtPanelLabelText", shown("txtPanelLabelText")}, {"txtIndexerID", shown("txtIndexerID")}}, "btnOk")
        End Try
        ' Checked outside the Finally so a failed restore is reported.
        Assert.Equal(shown("txtTempDir"), Setting("TempDir"))
    End Sub

    <Fact>
    Public Sub FileTypesAreListedAddedEditedAndDeleted()
        ' A random extension keeps the row apart from real file types and from other runs.
        Dim ext As String = ".t" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim b As New Browser("admin")
        Dim page As WebPage = b.Get("FMSettings_icons.aspx")
        Assert.Contains("PDF Document|pdf.gif", page.Body)

        ' The description holds a display name and an icon file separated by "|".
        page = b.PostBack(page, New Dictionary(Of String, String) From {{"txtNewFileType", ext}, {"txtNewDesc", "Test Doc|test.gif"}}, "btnAdd")
        Assert.Contains(ext, page.Body)
        Assert.Equal("Test Doc|test.gif", CStr(Db.Scalar("SELECT Description FROM tblFMLookup WHERE LookupCat = N'FileType' AND LookupKey = @p0", ext)))

        ' Edit switches the row to edit mode; the box's full control name, as the grid generates
        ' it, comes from NameFor.
        page = b.PostBack(page, Nothing, RowButton(page, ext, "Edit"))
        Dim descBox As String = page.NameFor("txtDesc")
        Assert.Equal("Test Doc|test.gif", page.Fields()(descBox))
        page = b.PostBack(page, New Dictionary(Of String, String) From {{descBox, "Renamed Doc|test2.gif"}}, RowButton(page, ext, "Update"))
        Assert.Contains("Renamed Doc|test2.gif", page.Body)
        ' After Update the row leaves edit mode, so no txtDesc box remains.
        Assert.Null(page.NameFor("txtDesc"))
        Assert.Equal("Renamed Doc|test2.gif", CStr(Db.Scalar("SELECT Description FROM tblFMLookup WHERE LookupCat = N'FileType' AND LookupKey = @p0", ext)))

        page = b.PostBack(page, Nothing, RowButton(page, ext, "Delete"))
        ' The delete removes the extension's row in every lookup category, as the unfiltered count
        ' shows.
        Assert.DoesNotContain(">" & ext & "<", page.Body)
        Assert.Equal(0, CInt(Db.Scalar("SELECT COUNT(*) FROM tblFMLookup WHERE LookupKey = @p0", ext)))
    End Sub

    <Fact>
    Public Sub AddingAFileTypeThatExistsChangesNothing()
        Dim b As New Browser("admin")
        ' .pdf already exists as "PDF Document|pdf.gif"; the add is answered with 200, the typed
        ' value stays in the box and the stored description is unchanged.
        Dim page As WebPage = b.PostBack(b.Get("FMSettings_icons.aspx"), New Dictionary(Of String, String) From {{"txtNewFileType", ".pdf"}, {"txtNewDesc", "Other|other.gif"}}, "btnAdd")
        Assert.Equal(HttpStatusCode.OK, page.Status)
        Assert.Equal(".pdf", page.Fields()("txtNewFileType"))
        Assert.Equal("PDF Document|pdf.gif", CStr(Db.Scalar("SELECT Description FROM tblFMLookup WHERE LookupCat = N'FileType' AND LookupKey = N'.pdf'")))
    End Sub

    <Fact>
    Public Sub RefreshRebuildsTheLookupTheFileListsUse()
        Dim ext As String = ".r" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim root As New TestRoot(New Dictionary(Of String, String) From {{"jdoe", "4"}})
        root.WriteFile("", "a" & ext, "x")
        Dim jdoe As New Browser("jdoe")
        Dim list As New Dictionary(Of String, String) From {{"RootID", CStr(root.RootID)}, {"Path", ""}}
        ' Before the type exists the listing falls back to the extension followed by " file".
        Assert.Contains(ext & " file", jdoe.Post("viewFolder_ajax.aspx", list).Body)

        Dim b As New Browser("admin")
        Try
            Dim page As WebPage = b.PostBack(b.Get("FMSettings_icons.aspx"), New Dictionary(Of String, String) From {{"txtNewFileType", ext}, {"txtNewDesc", "Refreshed Doc|r.gif"}}, "btnAdd")
            ' btnUpdate is posted after the add and before the listing is read again; the listing
            ' is expected to show the new description only after this step.
            b.PostBack(page, Nothing, "btnUpdate")
            Assert.Contains("Refreshed Doc", jdoe.Post("viewFolder_ajax.aspx", list).Body)
        Finally
            ' The type is deleted even when the assertion fails, so it cannot linger in the lookup
            ' for other tests.
            Db.Exec("DELETE FROM tblFMLookup WHERE LookupCat = N'FileType' AND LookupKey = @p0", ext)
        End Try
    End Sub

End Class
