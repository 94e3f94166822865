Imports System
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

''' <summary>
''' Confirms and deletes a folder. Because it inherits BaseFMPage, any unhandled exception is logged
''' and the user is redirected.
''' </summary>
Public Class FM_deleteFolder
    Inherits BaseFMPage

    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' The delete helpers fill this field, and it is read after each call to build the user message
    ''' and the log entry.
    ''' </summary>
    Public errMsg As String

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The query-string values are only read on the first request and are kept in ViewState, so the
    ''' button postbacks can use them. Every missing-value alert is registered under the same key
    ''' "close", so if several values are missing only the first alert is registered.
    ''' </summary>
    Private Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        If Me.Page.IsPostBack = False Then

            If IsNothing(Request.QueryString("RootID")) Then
                Me.Page.RegisterStartupScript("close", "<script type=""text/javascript"">alert('No RootID provided.\n\nClosing...');closewindow();</script>")
            Else
                Me.ViewState("RootID") = Request.QueryString("RootID")
            End If

            If IsNothing(Request.QueryString("Folder")) Then
                Me.Page.RegisterStartupScript("close", "<script type=""text/javascript"">alert('No folder name supplied.\n\nClosing...');closewindow();</script>")
            Else
                Me.ViewState("Folder") = Request.QueryString("Folder")
            End If

            If IsNothing(Request.QueryString("DirectoryPath")) Then
                Me.Page.RegisterStartupScript("close", "<script type=""text/javascript"">alert('No directory path supplied.\n\nClosing...');closewindow();</script>")
            Else
                Me.ViewState("DirectoryPath") = Request.QueryString("DirectoryPath")
            End If

            ' The folder name comes from the query string, so it is HTML-encoded before it is
            ' shown.
            lblFolder.Text = Server.HtmlEncode(Me.ViewState("Folder"))

            ' On first load only the confirmation panel is visible.
            dvDelete.Visible = True
            dvOk.Visible = False
            dvError.Visible = False
            dvError2.Visible = False

        End If

    End Sub

    ''' <summary>
    ''' All panels are hidden first, so exactly one outcome panel is visible afterwards.
    ''' folderDelete gets the stored root, directory and folder name, and reports the reason for a
    ''' failure through result.
    ''' </summary>
    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click

        dvDelete.Visible = False
        dvOk.Visible = False
        dvError.Visible = False
        dvError2.Visible = False

        Dim result As New deleteFolderInfo

        If folderDelete(Me.ViewState("RootID"), Me.ViewState("DirectoryPath"), Me.ViewState("Folder"), True, result, errMsg) = True Then

            lblOkMsg.Text = "The folder was deleted successfully."
            dvOk.Visible = True

        Else

            ' When the folder has no database record, the outcome is shown as a successful delete
            ' rather than an error.
            If result = deleteFolderInfo.FolderDoesNotExistInDatabase Then
                lblOkMsg.Text = "The folder was deleted successfully."
                dvOk.Visible = True
            Else
                dvError.Visible = True
                Select Case result

                    Case deleteFolderInfo.FolderIsNotEmpty
                        lblErrMsg.Text = "Delete failed, the folder you are trying to delete is not empty. Please delete the folder contents before deleting the folder."

                    Case deleteFolderInfo.NotEnoughPermission
                        lblErrMsg.Text = "Delete failed, you do not have enough permission to delete this folder."

                    Case deleteFolderInfo.FolderDoesNotExistInDatabase


                    ' The folder is listed but missing on disk. The second error panel replaces
                    ' the first, and btnDelFromDB becomes visible so the user can remove the
                    ' database entry on its own.
                    Case deleteFolderInfo.FolderDoesNotExistPhysically
                        lblErrMsg2.Text = Server.HtmlEncode(Me.ViewState("Folder"))
                        ModuleLog("FolderDoesNotExistPhysically in deleteFolder.aspx.vb ->btnDelete_Click() : " + errMsg + ", RootID=" & Me.ViewState("RootID") & ", DirectoryPath=" & Me.ViewState("DirectoryPath") & ", Folder=" & Me.ViewState("Folder"), SeverityLvl.ErrorNotify, False, False)
                        btnDelFromDB.Visible = True
                        dvError.Visible = False
                        dvError2.Visible = True

                    ' Database failures show errMsg to the user and also write it to the log.
                    Case deleteFolderInfo.ErrorWhenUpdatingDatabase
                        lblErrMsg.Text = "Delete failed, error returned was '" & errMsg & "'. Please try again."
                        ModuleLog("Undefined error in deleteFolder.aspx.vb ->btnDelete_Click(67) : " + errMsg, SeverityLvl.ErrorNotify, False, False)

                    Case deleteFolderInfo.Undefined
                        lblErrMsg.Text = "Delete failed, error returned was '" & errMsg & "'. Please try again."
                        ModuleLog("Undefined error in deleteFolder.aspx.vb ->btnDelete_Click(67) : " + errMsg, SeverityLvl.ErrorNotify, False, False)

                    Case Else
                        'Nothing

                End Select
            End If

        End If

    End Sub

    ''' <summary>
    ''' Removes only the database entry for a folder missing on disk. The path is built by joining
    ''' DirectoryPath and Folder with a backslash, so "Docs" and "Reports" become "Docs\Reports".
    ''' The call's return value is not used, and the outcome is decided by result alone.
    ''' </summary>
    Private Sub btnDelFromDB_Click(sender As Object, e As EventArgs) Handles btnDelFromDB.Click

        Dim result As New deleteFolderDBInfo

        dvDelete.Visible = False
        dvOk.Visible = False
        dvError.Visible = False
        dvError2.Visible = False

        folderDelete_Database(Me.ViewState("RootID"), Me.ViewState("DirectoryPath") & "\" & Me.ViewState("Folder"), True, result, errMsg)

        ' Any result other than Success shows the error panel and is logged.
        If result = deleteFolderDBInfo.Success Then
            lblOkMsg.Text = "The folder was deleted successfully."
            dvOk.Visible = True
        Else
            lblErrMsg.Text = "Delete failed, error returned was '" & errMsg & "'. Please try again or contact your system administrator."
            ModuleLog("Undefined error in deleteFolder.aspx.vb ->btnDelFromDB_Click(135) : " + errMsg, SeverityLvl.ErrorNotify, False, False)
            dvError.Visible = True
        End If

    End Sub

End Class
