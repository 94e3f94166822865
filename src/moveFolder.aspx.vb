' Moves a folder, keeping its name, from a directory in one root to a directory in another. On
' first load it copies RootID, Folder, DirectoryPath and an optional Mode from the query string
' into ViewState and shows the move form without checking that the folder exists. The button
' handler splits the colon-separated destination and calls folderMove with the stored values.
' Outcomes switch among the dvMove, dvOk and dvError panels, and success goes through moveOk,
' which also reveals dvRefreshParent.
Imports System.Web.UI.Page

Public Class moveFolder
    Inherits BaseFMPage

    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Passed to folderMove; after a failed move its text is shown HTML-encoded and logged raw.
    ''' </summary>
    Public errMsg As String

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Init
        '
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        '
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' This runs only on the first request, and the ViewState values stored here are what
        ' btnMove_Click reads on the postback.
        If Not Page.IsPostBack Then
            lblMsg.Text = ""
            ' A missing parameter registers the closing script, but the handler continues and
            ' still fills the labels and shows the form. All three scripts use the key "close", so
            ' when several parameters are missing only the first registered script is emitted.
            If IsNothing(Request.QueryString("RootID")) Then
                Page.RegisterStartupScript("close", "<script type=""text/javascript"">alert('No RootID supplied.\n\nClosing...');closewindow();</script>")
            Else
                ViewState("RootID") = Request.QueryString("RootID")
            End If
            
            If IsNothing(Request.QueryString("Folder")) Then
                Page.RegisterStartupScript("close", "<script type=""text/javascript"">alert('No folder name supplied.\n\nClosing...');closewindow();</script>")
            Else
                ViewState("OldName") = Request.QueryString("Folder")
            End If

            If IsNothing(Request.QueryString("DirectoryPath")) Then
                Page.RegisterStartupScript("close", "<script type=""text/javascript"">alert('No directory path supplied.\n\nClosing...');closewindow();</script>")
            Else
                ViewState("DirectoryPath") = Request.QueryString("DirectoryPath")
            End If

            ' When the URL has no Mode, it defaults to the string "0".
            If IsNothing(Request.QueryString("Mode")) Then
                ViewState("Mode") = "0"
            Else
                ViewState("Mode") = Request.QueryString("Mode")
            End If
            
            ' The labels are HTML-encoded because the folder name and path come from the query
            ' string.
            lblFolder.Text = Server.HtmlEncode(CStr(ViewState("OldName")))
            lblCurrParent.Text = Server.HtmlEncode(CStr(GetRootCaption(ViewState("RootID")) & ViewState("DirectoryPath")))

            txtNewParent.Text = ""

            ' The form is shown at once, so whether the folder exists is only learned from
            ' folderMove's result.
            dvMove.Visible = True
            dvOk.Visible = False
            dvError.Visible = False
        End If
    End Sub

    Private Sub btnMove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnMove.Click
        Dim result As moveFolderInfo = Nothing
        Dim destinationRoot As Integer
        Dim destinationPath As String
        ' Same format as on the file page: 'Main:\docs\new' gives root 'Main' and path
        ' '\docs\new'. Anything that does not split into exactly two parts, including an empty
        ' box, is rejected below.
        Dim tempArr As Array = txtNewParent.Text.Split(CChar(":"))

        destinationPath = String.Empty

        If tempArr.Length = 2 Then
            destinationRoot = GetRootID(CType(tempArr(0), String))
            destinationPath = CType(tempArr(1), String)
        Else
            ' The form stays open with this message so the destination can be retyped.
            lblMsg.Text = "The destination directory provided is invalid, please try again."

            dvMove.Visible = True
            dvOk.Visible = False
            dvError.Visible = False
            Exit Sub
        End If

        ' OldName is passed as both the source and the destination name, so the folder keeps its
        ' name. The outcome is read from result when the call returns false.
        If folderMove(ViewState("RootID"), ViewState("DirectoryPath"), ViewState("OldName"), destinationRoot, destinationPath, ViewState("OldName"), True, result, errMsg) Then
            moveOk()
        Else
            Select Case result
                Case moveFolderInfo.DestinationParentFolderDoesNotExist
                    lblErrMsg.Text = "The destination folder does not exist."

                    dvMove.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True

                ' Only this failure keeps the form open for another try. The name is encoded here
                ' because it is read from ViewState, not from an already-encoded label.
                Case moveFolderInfo.DestinationFolderExists
                    lblMsg.Text = "The destination folder contains a folder with the same name ('" & Server.HtmlEncode(CStr(ViewState("OldName"))) & "'), please try a different name.<br /><br />"

                    dvMove.Visible = True
                    dvOk.Visible = False
                    dvError.Visible = False

                Case moveFolderInfo.NoPermissionToDestinationParentFolder
                    lblErrMsg.Text = "You do not have enough permission to access the destination directory."

                    dvMove.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True

                Case moveFolderInfo.NoPermissionToSourceFolder
                    lblErrMsg.Text = "You do not have enough permission to move this folder."

                    dvMove.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True

                Case moveFolderInfo.SourceFolderDoesNotExist
                    lblErrMsg.Text = "The folder you are trying to move does not exist."

                    dvMove.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True

                ' This case shares moveOk with a full success, so the page shows the same success
                ' view and message for both.
                Case moveFolderInfo.ErrorWhenUpdatingDatabase
                    'Database not updated. results are somewhat inaccurate. this was implemented to allow file movement to take place despite db update failure.
                    moveOk()

                ' Undefined results and unlisted results get identical handling: an encoded
                ' message on the page and a raw log entry with ErrorNotify severity.
                Case moveFolderInfo.Undefined
                    lblErrMsg.Text = "Move operation failed, error returned was '" & Server.HtmlEncode(errMsg) & "'."
                    SharedMain.ModuleLog("Undefined error in renameFile.aspx.vb ->btnMove_Click(140) : " & errMsg, modLogging.SeverityLvl.ErrorNotify, False, False)

                    dvMove.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True

                Case Else
                    lblErrMsg.Text = "Move operation failed, error returned was '" & Server.HtmlEncode(errMsg) & "'."
                    SharedMain.ModuleLog("Undefined error in renameFile.aspx.vb ->btnMove_Click(146) : " & errMsg, modLogging.SeverityLvl.ErrorNotify, False, False)

                    dvMove.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Used both for full success and for a move whose database update failed. Unlike the file
    ''' page, it also shows dvRefreshParent alongside the success panel.
    ''' </summary>
    Private Sub moveOk()
        lblOkMsg.Text = "The folder was moved successfully."

        dvMove.Visible = False
        dvOk.Visible = True
        dvError.Visible = False
        dvRefreshParent.Visible = True
    End Sub

End Class
