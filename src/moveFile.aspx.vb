' Moves one file, keeping its name, from a directory under one root to a directory under another
' root. On first load it copies the root, file name and directory from the query string into
' ViewState, checks that the file exists, and shows the move form. The button handler then reads
' those ViewState values, splits the typed destination into root and path, and calls fileMove. The
' dvMove, dvOk and dvError panels serve as three views, and each outcome of the existence check
' and of the move leaves exactly one of them visible.
Imports System.Web.UI.Page

Public Class moveFile
    Inherits BaseFMPage

    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Passed to fileMove; after a failed move its text is shown HTML-encoded on the page and
    ''' written to the log as is.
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
        ' This runs only on the first request, and on postbacks btnMove_Click reads the ViewState
        ' values stored here, so a move must start from a URL carrying RootID, File and
        ' DirectoryPath.
        If Not Page.IsPostBack Then
            lblMsg.Text = ""
            ' Each missing parameter registers a script that alerts and calls the page's
            ' closewindow function, then leaves the handler without setting any panel.
            If IsNothing(Request.QueryString("RootID")) Then
                Page.RegisterStartupScript("close", "<script type=""text/javascript"">alert('No RootID supplied.\n\nClosing...');closewindow();</script>")
                Exit Sub
            Else
                ViewState("RootID") = Request.QueryString("RootID")
            End If

            If IsNothing(Request.QueryString("File")) Then
                Page.RegisterStartupScript("close", "<script type=""text/javascript"">alert('No file name supplied.\n\nClosing...');closewindow();</script>")
                Exit Sub
            Else
                ViewState("OldName") = Request.QueryString("File")
            End If

            If IsNothing(Request.QueryString("DirectoryPath")) Then
                Page.RegisterStartupScript("close", "<script type=""text/javascript"">alert('No directory path supplied.\n\nClosing...');closewindow();</script>")
                Exit Sub
            Else
                ViewState("DirectoryPath") = Request.QueryString("DirectoryPath")
            End If

            ' The full path is built with a backslash, so DirectoryPath \docs and File a.txt give
            ' \docs\a.txt, which is checked under the given root.
            If fileExists(ViewState("RootID"), ViewState("DirectoryPath") & "\" & ViewState("OldName"), True) Then
                ' Both labels are HTML-encoded because their values come straight from the query
                ' string.
                lblExistingFile.Text = Server.HtmlEncode(CStr(ViewState("OldName")))
                lblCurrParent.Text = Server.HtmlEncode(CStr(GetRootCaption(ViewState("RootID")) & ViewState("DirectoryPath")))

                txtNewParent.Text = ""

                ' The form starts with an empty destination box, and the other two panels stay
                ' hidden.
                dvMove.Visible = True
                dvOk.Visible = False
                dvError.Visible = False
            Else
                lblErrMsg.Text = "The file you are trying to move does not exist."

                dvMove.Visible = False
                dvOk.Visible = False
                dvError.Visible = True
            End If
        End If
    End Sub

    Private Sub btnMove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnMove.Click
        Dim result As moveFileInfo = Nothing
        Dim destinationRoot As Integer
        Dim destinationPath As String
        ' The destination is typed as a root and a path joined by a single colon, so
        ' 'Main:\docs\new' splits into 'Main' and '\docs\new'. An empty box gives one empty
        ' element, and text with no colon or with two colons gives a length other than 2, so both
        ' are rejected.
        Dim tempArr As Array = txtNewParent.Text.Split(CChar(":"))

        destinationPath = String.Empty

        If tempArr.Length = 2 Then
            destinationRoot = GetRootID(CType(tempArr(0), String))
            destinationPath = CType(tempArr(1), String)
        Else
            ' The form stays visible with this message so the user can correct the entry and press
            ' the button again.
            lblMsg.Text = "The destination directory provided is invalid, please try again."

            dvMove.Visible = True
            dvOk.Visible = False
            dvError.Visible = False
            Exit Sub
        End If

        ' OldName is passed as both the source and the destination name, so the file keeps its
        ' name. When the call returns false, result selects which message and panel are shown.
        If fileMove(ViewState("RootID"), ViewState("DirectoryPath"), ViewState("OldName"), destinationRoot, destinationPath, ViewState("OldName"), True, result, errMsg) Then
            lblOkMsg.Text = "The file was moved successfully."

            dvMove.Visible = False
            dvOk.Visible = True
            dvError.Visible = False
        Else
            Select Case result
                Case moveFileInfo.DestinationDirDoesNotExist
                    lblErrMsg.Text = "The parent folder of the file you are trying to move does not exist."

                    dvMove.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True

                ' This is the only failure that keeps the form open so another destination can be
                ' tried. lblExistingFile already holds encoded text, so it is inserted here
                ' without encoding it again.
                Case moveFileInfo.DestinationFileExists
                    lblMsg.Text = "A file with the same name ('" & lblExistingFile.Text & "') already exists in the destination directory, please try a different destination.<br /><br />"

                    dvMove.Visible = True
                    dvOk.Visible = False
                    dvError.Visible = False

                Case moveFileInfo.NoPermissionToDestinationDir
                    lblErrMsg.Text = "You do not have enough permission to move the file."

                    dvMove.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True

                Case moveFileInfo.NoPermissionToSourceFile
                    lblErrMsg.Text = "You do not have enough permission to access the file."

                    dvMove.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True

                Case moveFileInfo.SourceFileDoesNotExist
                    lblErrMsg.Text = "The file you are trying to move does not exist."

                    dvMove.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True

                ' Undefined results and results matching no listed case are handled the same way:
                ' the error text is HTML-encoded for the page but logged raw with ErrorNotify
                ' severity.
                Case moveFileInfo.Undefined
                    lblErrMsg.Text = "Move operation failed, error returned was '" & Server.HtmlEncode(errMsg) & "'."
                    SharedMain.ModuleLog("Undefined error in moveFile.aspx.vb ->btnMove_Click(118) : " & errMsg, modLogging.SeverityLvl.ErrorNotify, False, False)

                    dvMove.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True

                Case Else
                    lblErrMsg.Text = "Move operation failed, error returned was '" & Server.HtmlEncode(errMsg) & "'."
                    SharedMain.ModuleLog("Undefined error in moveFile.aspx.vb ->btnMove_Click(124) : " & errMsg, modLogging.SeverityLvl.ErrorNotify, False, False)

                    dvMove.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True
            End Select
        End If
    End Sub
End Class
