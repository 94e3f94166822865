' Manages the file-manager roots in tblFMRoots through the dgRoots grid. Each root is paired with
' four placeholder rows in tblFMDirectoriesPermission, for Permission 1 to 4 with an empty
' DirectoryPath and Target. On the first load the page binds the grid and adds those rows for any
' root that lacks them. Grid commands either change EditItemIndex or call the Insert, Update and
' Delete helpers, then rebind through LoadRoots so the grid shows the table. Each data row also
' gets a permissions link and a resync command.
Imports System.Web
Imports System.Web.UI.WebControls
Imports IGWebAppSecure

Public Class FMSettings_Roots
    Inherits BaseFMPage

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents lblCurrDir As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblMsg As Global.System.Web.UI.WebControls.Label
    Protected WithEvents dgRoots As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents txtNewRootName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtNewRootPath As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnAdd As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnUpdate As Global.System.Web.UI.WebControls.Button

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Cleared on every request, so a message from an earlier postback such as "Resync
        ' completed!" does not carry over.
        lblMsg.Text = ""
        ' The backfill runs only on the first request, so grid postbacks do not repeat a query for
        ' each root.
        If Me.Page.IsPostBack = False Then
            LoadRoots()
            Dim bUpdated As Boolean = False
            Dim sSQL As String = "SELECT RootID FROM tblFMRoots"
            Dim dt As New DataTable
            Dim sError As String = ""
            ' The loop runs only when the read returns a positive value, so an empty roots table
            ' skips the check entirely.
            If modData.ExecSQLDR(sSQL, dt, 240, False, sError) > 0 Then
                For Each dr As DataRow In dt.Rows
                    Dim sRootID As String = modData.NZStr(dr("RootID"), "")
                    ' Rows for all four of Permission 1 to 4 with DirectoryPath '' count as
                    ' complete and return 0. Otherwise the four inserts run and return 1.
                    ' For example, a root with those rows is left alone, and a root with none
                    ' gets all four.
                    sSQL = "IF ((SELECT COUNT(DISTINCT Permission) FROM tblFMDirectoriesPermission WHERE Permission IN (1,2,3,4) AND DirectoryPath='' AND RootID=" & sRootID & ")=4) Select 0 ELSE BEGIN INSERT INTO tblFMDirectoriesPermission (DirectoryPath, Permission, Target, RootID) VALUES ('',1,''," & sRootID & "); INSERT INTO tblFMDirectoriesPermission (DirectoryPath, Permission, Target, RootID) VALUES ('',2,''," & sRootID & "); INSERT INTO tblFMDirectoriesPermission (DirectoryPath, Permission, Target, RootID) VALUES ('',3,''," & sRootID & "); INSERT INTO tblFMDirectoriesPermission (DirectoryPath, Permission, Target, RootID) VALUES ('',4,''," & sRootID & "); SELECT 1; END"
                    ' Any single repaired root sets the flag, so one alert covers every root fixed
                    ' during this load.
                    If modData.NZStr(modData.ExecSQLScalar(sSQL, 240, False, sError), "") = "1" Then bUpdated = True
                Next
            End If

            If bUpdated Then Page.RegisterStartupScript("UpdateRootPermissions", "<script type=""text/javascript"">alert('The system has detected that the root permissions are missing. A placeholder have been restored, please use the \'Root Permissions\' button to update the new root permissions.')</script>")
        End If
    End Sub

    ''' <summary>
    ''' When the query fails, the grid is not rebound.
    ''' </summary>
    Private Sub LoadRoots()
        Dim dt As DataTable = Nothing
        Dim sError As String = ""
        Dim sSQL As String = "SELECT RootID,RootName,RootPath FROM tblFMRoots ORDER BY DispOrder"
        ' Here a zero result still binds, which shows an empty grid, while Page_Load needs a
        ' positive value.
        If modData.ExecSQLDR(sSQL, dt, 240, False, sError) >= 0 Then
            dgRoots.DataSource = dt
            dgRoots.DataBind()
        End If
    End Sub

    Private Function UpdateRoot(ByVal RootID As Integer, ByVal RootPath As String, ByVal RootName As String) As Boolean
        ' Both text values pass through SQLQuotes with DBStringN before being joined into the
        ' statement, and RootID, an Integer, is written as digits.
        Dim sSQL As String = "UPDATE tblFMRoots SET RootPath=" & modData.SQLQuotes(RootPath, modData.DBType.DBStringN) & ", RootName=" & modData.SQLQuotes(RootName, modData.DBType.DBStringN) & " WHERE RootID=" & RootID.ToString
        Dim sError As String = ""
        ' An unknown RootID changes no rows and returns False, which leaves the grid in edit mode.
        If modData.ExecSQLNonQuery(sSQL, 240, False, sError) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function InsertRoot(ByVal RootPath As String, ByVal RootName As String) As Boolean
        ' New roots get DispOrder 0, so they sort among the lowest in LoadRoots. SCOPE_IDENTITY
        ' returns the identity from this batch's insert as the scalar result.
        Dim sSQL As String = "INSERT INTO tblFMRoots(RootPath,RootName,DispOrder) VALUES (" & modData.SQLQuotes(RootPath, modData.DBType.DBStringN) & "," & modData.SQLQuotes(RootName, modData.DBType.DBStringN) & ",0);SELECT SCOPE_IDENTITY() AS ID;"
        Dim sError As String = ""
        Dim sRetID As String = modData.NZStr(modData.ExecSQLScalar(sSQL, 240, False, sError), "")
        ' An empty result means no ID came back, so no permission rows are written and the caller
        ' does not rebind.
        If Len(sRetID) > 0 Then
            Dim RootID As Integer = modData.NZInt(sRetID, 0)
            ' These are the same four placeholder rows that Page_Load backfills, so a new root
            ' starts complete and will not trigger the alert later.
            sSQL = "INSERT INTO tblFMDirectoriesPermission (DirectoryPath, Permission, Target, RootID) VALUES ('',1,''," & RootID & ")INSERT INTO tblFMDirectoriesPermission (DirectoryPath, Permission, Target, RootID) VALUES ('',2,''," & RootID & ")INSERT INTO tblFMDirectoriesPermission (DirectoryPath, Permission, Target, RootID) VALUES ('',3,''," & RootID & ")INSERT INTO tblFMDirectoriesPermission (DirectoryPath, Permission, Target, RootID) VALUES ('',4,''," & RootID & ")"
            modData.ExecSQLNonQuery(sSQL, 240, False, sError)

            ' The return value reflects only the root insert. Page_Load's backfill covers any
            ' permission rows that are still missing on a later first load.
            Return True
        Else
            Return False
        End If
    End Function

    Private Function DeleteRoot(ByVal RootID As Integer) As Boolean
        Dim sSQL As String = "DELETE FROM tblFMRoots WHERE RootID=" & RootID.ToString
        Dim sError As String = ""
        ' Only the root row is deleted here. Its rows in tblFMDirectoriesPermission are not
        ' touched by this statement.
        If modData.ExecSQLNonQuery(sSQL, 240, False, sError) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        ' Drops the cached copy first so the lookup is rebuilt rather than reused.
        HttpRuntime.Cache.Remove("FMFileTypes")
        ' The rebuild happens on every click of btnUpdate.
        modFMCore.initFileTypesLookup()
    End Sub

    Private Sub dgRoots_EditCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgRoots.EditCommand
        ' The new index takes effect only after rebinding, which renders that row with its edit
        ' controls.
        dgRoots.EditItemIndex = e.Item.ItemIndex
        LoadRoots()
    End Sub

    Private Sub dgRoots_UpdateCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgRoots.UpdateCommand
        ' The key is taken from DataKeys for the row being edited, not from the editable text
        ' boxes.
        Dim RootID As Integer = CInt(dgRoots.DataKeys(dgRoots.EditItemIndex))
        ' If either control is not found, CType yields Nothing and reading .Text throws.
        Dim txtRootName As TextBox = CType(e.Item.Cells(0).FindControl("txtRootName"), TextBox)
        Dim txtRootPath As TextBox = CType(e.Item.Cells(1).FindControl("txtRootPath"), TextBox)
        Dim sRootName As String = txtRootName.Text
        Dim sRootPath As String = txtRootPath.Text

        If UpdateRoot(RootID, sRootPath, sRootName) Then
            ' On failure the row stays in edit mode with the values the user typed.
            dgRoots.EditItemIndex = -1
            LoadRoots()
        End If

    End Sub

    Private Sub dgRoots_CancelCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgRoots.CancelCommand
        dgRoots.EditItemIndex = -1
        LoadRoots()
    End Sub

    Private Sub dgRoots_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgRoots.DeleteCommand
        ' For example, an argument of "7" deletes RootID 7. An empty argument becomes "" and makes
        ' CInt throw.
        DeleteRoot(CInt(modData.NZStr(e.CommandArgument, "")))

        ' The grid rebinds whether or not a row matched.
        LoadRoots()
    End Sub

    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        ' Values are passed exactly as typed, and the text boxes keep their contents after the
        ' add.
        If InsertRoot(txtNewRootPath.Text, txtNewRootName.Text) Then
            LoadRoots()
        End If
    End Sub

    Private Sub dgRoots_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgRoots.ItemDataBound
        ' Only plain and alternating rows qualify, so the header, footer and edit row are skipped.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            ' The button sits in the second-to-last cell. For RootID 5 its URL is
            ' "FM_editFolderPermissions.aspx?RootID=5&DirectoryPath=", and the empty path matches
            ' the root's placeholder rows.
            CType(e.Item.Cells(e.Item.Cells.Count - 2).FindControl("btnPermissions"), RedirectButton).URL = "FM_editFolderPermissions.aspx?RootID=" & modData.NZStr(dgRoots.DataKeys(e.Item.ItemIndex), "") & "&DirectoryPath="
        End If
    End Sub

    Private Sub dgRoots_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgRoots.ItemCommand
        ' Lower-casing makes the match case-insensitive, so "Resync" and "RESYNC" both reach the
        ' branch.
        Select Case LCase(e.CommandName)
            Case "resync"
                ' A missing or non-numeric argument becomes 0, which the next check ignores.
                Dim RootID As Integer = modData.NZInt(e.CommandArgument, 0)
                If RootID > 0 Then
                    ' The label text, already cleared in Page_Load, is passed to the resync. If it
                    ' is still empty afterward, the success message is shown.
                    modFMCore.ResynchAllDirectories(RootID, lblMsg.Text)
                    If Len(lblMsg.Text) = 0 Then lblMsg.Text = "Resync completed!"
                End If
        End Select
    End Sub
End Class
