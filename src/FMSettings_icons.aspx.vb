' Lets a user list, add, edit and delete FileType rows in tblFMLookup through a DataGrid, where
' each row pairs a file-type key with a description. Every grid command runs one SQL statement
' through a helper and then rebinds the grid from a fresh query, because the grid keeps no data of
' its own between requests. Changes reach the table at once. The cached file-type lookup is
' rebuilt only by the update button.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports BizCubeMain.modData


Public Class FMSettings_icons
    Inherits BaseFMPage

    Protected WithEvents Form1 As HtmlForm
    Protected WithEvents lblCurrDir As Label
    Protected WithEvents lblMsg As Label
    Protected WithEvents dgFileTypes As DataGrid
    Protected WithEvents txtNewFileType As TextBox
    Protected WithEvents txtNewDesc As TextBox
    Protected WithEvents btnAdd As Button
    Protected WithEvents btnUpdate As Button
    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles MyBase.Init
        InitializeComponent()
    End Sub

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not Me.Page.IsPostBack Then
            LoadFileTypes()
        End If
    End Sub
    ''' <summary>
    ''' Load file types editor
    ''' </summary>
    Private Sub LoadFileTypes()
        Dim sSQL As String
        sSQL = "SELECT LookupKey AS FileType, Description FROM tblFMLookup WHERE LookupCat='FileType'"
        Dim dt As DataTable = Nothing
        ' Testing for >= 0 means the grid is bound even when the query returns no rows, so an
        ' empty result still replaces the rows shown before.
        If ExecSQLDR(sSQL, dt, 240, False, "") >= 0 Then
            Me.dgFileTypes.DataSource = dt
            Me.dgFileTypes.DataBind()
        End If
    End Sub
    ''' <summary>
    ''' Update file type info
    ''' </summary>
    Private Function UpdateFileType(ByVal ft As String, ByVal fd As String) As Boolean
        Dim sSQL As String
        ' The key typed in the edit row is the WHERE value, so changing the key in the grid does
        ' not rename the type. Instead it matches no row, or it overwrites the description of
        ' another type with that key.
        sSQL = "UPDATE tblFMLookup SET Description=" & SQLQuotes(fd, DBType.DBStringN) & " WHERE LookupKey=" & SQLQuotes(ft, DBType.DBStringN) & " AND LookupCat='FileType'"
        If ExecSQLNonQuery(sSQL, 240, False, "") > 0 Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Insert new file type
    ''' </summary>
    ''' <param name="ft">File type (LookupKey)</param>
    ''' <param name="fd">File type description (Description)</param>
    Private Function InsertFileType(ByVal ft As String, ByVal fd As String) As Boolean
        Dim sSQL As String
        ' New types always get DispOrder 0. A positive return is the only success signal, and the
        ' caller shows no message on failure.
        sSQL = "INSERT INTO tblFMLookup(LookupCat,LookupKey,Description,DispOrder) VALUES ('FileType'," & SQLQuotes(ft, DBType.DBStringN) & "," & SQLQuotes(fd, DBType.DBStringN) & ",0)"
        If ExecSQLNonQuery(sSQL, 240, False, "") > 0 Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Remove file type
    ''' </summary>
    Private Function DeleteFileType(ByVal ft As String) As Boolean
        Dim sSQL As String
        sSQL = "DELETE FROM tblFMLookup WHERE LookupKey=" & SQLQuotes(ft, DBType.DBStringN) & " AND LookupCat='FileType'"
        If ExecSQLNonQuery(sSQL, 240, False, "") > 0 Then
            Return True
        End If
        Return False
    End Function

    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click
        ' Adding, editing and deleting never touch the cached lookup. Only this button clears and
        ' rebuilds it.
        HttpRuntime.Cache.Remove("FMFileTypes")
        modFMCore.initFileTypesLookup()
    End Sub
    Private Sub dgFileTypes_EditCommand(source As Object, e As DataGridCommandEventArgs) Handles dgFileTypes.EditCommand
        ' Setting the index alone changes nothing on screen. The grid must be rebound for the
        ' chosen row to render with its edit controls.
        Me.dgFileTypes.EditItemIndex = e.Item.ItemIndex
        LoadFileTypes()
    End Sub

    Private Sub dgFileTypes_UpdateCommand(source As Object, e As DataGridCommandEventArgs) Handles dgFileTypes.UpdateCommand
        Dim ftype As String
        ' Both values are read from the edit-template text boxes of the row being saved.
        ftype = CType(e.Item.Cells(0).FindControl("txtFileType"), TextBox).Text
        Dim fdesc As String
        fdesc = CType(e.Item.Cells(1).FindControl("txtDesc"), TextBox).Text
        ' On failure, the row stays in edit mode and no message is shown.
        If UpdateFileType(ftype, fdesc) Then
            Me.dgFileTypes.EditItemIndex = -1
            LoadFileTypes()
        End If
    End Sub

    Private Sub dgFileTypes_CancelCommand(source As Object, e As DataGridCommandEventArgs) Handles dgFileTypes.CancelCommand
        Me.dgFileTypes.EditItemIndex = -1
        LoadFileTypes()
    End Sub

    Private Sub dgFileTypes_DeleteCommand(source As Object, e As DataGridCommandEventArgs) Handles dgFileTypes.DeleteCommand
        ' The key comes from the command argument rather than the cell text. The delete result is
        ' ignored, and the grid is reloaded either way.
        DeleteFileType(NZStr(e.CommandArgument, ""))
        LoadFileTypes()
    End Sub
    ''' <summary>
    ''' Add file type. Tries to insert a new filetype to table.
    ''' </summary>
    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        ' The new-type boxes are not cleared after a successful insert, and a failed insert leaves
        ' the grid unchanged.
        If InsertFileType(txtNewFileType.Text, txtNewDesc.Text) Then
            LoadFileTypes()
        End If
    End Sub
End Class
