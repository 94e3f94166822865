''' <summary>
''' Lets a user rename a folder in place. On the first request only, Page_Load copies RootID,
''' Folder, DirectoryPath and an optional Mode from the query string into ViewState and shows the
''' rename form; unlike the file page, it does not check that the folder exists first.
''' btnRename_Click passes those ViewState values to folderMove with the same root and directory on
''' both sides, then maps the returned moveFolderInfo to the dvRename, dvOk or dvError panel.
''' RenamedOK builds the success view and uses Mode to pick one of two parent-refresh panels, and
''' btnTryAgain_Click goes back to the form.
''' </summary>
Public Class renameFolder
    Inherits BaseFMPage

    ''' <summary>
    ''' Set through the last argument of folderMove and shown for the InvalidCharacters, Undefined
    ''' and unmatched outcomes.
    ''' </summary>
    Public errMsg As String

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Only the first request reads the query string; postbacks rely on what is stored in ViewState
    ''' here.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not Page.IsPostBack Then

            lblMsg.Text = ""

            'Fetch the state variables:
            'root id:
            If IsNothing(Request.QueryString("RootID")) = True Then
                ' A missing required parameter shows an alert, calls closewindow in the browser
                ' and stops loading.
                Page.RegisterStartupScript("close", "<script type=""text/javascript"">alert('No RootID supplied.\n\nClosing...');closewindow();</script>")
                Exit Sub
            Else
                ' Stored as a string and converted with CInt when btnRename_Click runs.
                ViewState("RootID") = Request.QueryString("RootID")
            End If

            'folder:
            If IsNothing(Request.QueryString("Folder")) = True Then
                Page.RegisterStartupScript("close", "<script type=""text/javascript"">alert('No folder name supplied.\n\nClosing...');closewindow();</script>")
                Exit Sub
            Else
                ViewState("OldName") = Request.QueryString("Folder")
            End If

            'directory path:
            If IsNothing(Request.QueryString("DirectoryPath")) = True Then
                Page.RegisterStartupScript("close", "<script type=""text/javascript"">alert('No directory path supplied.\n\nClosing...');closewindow();</script>")
                Exit Sub
            Else
                viewstate("DirectoryPath") = Request.QueryString("DirectoryPath")
            End If

            'mode:
            If IsNothing(Request.QueryString("Mode")) = True Then
                ' Mode is optional and defaults to "0", which RenamedOK treats as the
                ' refresh-parent case; any other value selects the point-to-new-folder case.
                ViewState("Mode") = "0"
            Else
                ViewState("Mode") = Request.QueryString("Mode")
            End If

            '----------------------------------------------------------------------------------------------------------

            lblExistingFolder.Text = Server.HtmlEncode(CStr(ViewState("OldName")))
            ' The label shows the encoded name, and the text box starts with the raw old name for
            ' editing.
            txtNewFolderName.Text = CStr(ViewState("OldName"))

            dvRename.Visible = True
            dvOk.Visible = False
            dvError.Visible = False

        End If
    End Sub

    ''' <summary>
    ''' Source and destination share the root and directory, so only the last path part changes. The
    ''' outcome written into mi decides which message and panel appear.
    ''' </summary>
    Private Sub btnRename_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRename.Click
        ' Nothing gives the enum its default value, which is what Select Case reads if folderMove
        ' leaves mi unchanged.
        Dim mi As moveFolderInfo = Nothing
        If folderMove(CInt(ViewState("RootID")), CStr(viewstate("DirectoryPath")), CStr(ViewState("OldName")), CInt(ViewState("RootID")), CStr(viewstate("DirectoryPath")), txtNewFolderName.Text, True, mi, errMsg) = True Then
            'the folder was renamed.

            RenamedOK()

        Else
            'Failed to rename the folder, query for the move info:
            Select Case mi
                Case moveFolderInfo.DestinationParentFolderDoesNotExist
                    lblErrMsg.Text = "The parent folder of the folder you are trying to rename does not exist."

                    dvRename.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True

                ' The only failure that keeps the form open for another name; the message goes to
                ' lblMsg above the form.
                Case moveFolderInfo.DestinationFolderExists
                    lblMsg.Text = "The folder '" & Server.HtmlEncode(txtNewFolderName.Text) & "' already exists, please try a different name.<br /><br />"

                    dvRename.Visible = True
                    dvOk.Visible = False
                    dvError.Visible = False

                ' Both permission outcomes show the same message to the user.
                Case moveFolderInfo.NoPermissionToDestinationParentFolder
                    lblErrMsg.Text = "You do not have enough permission to rename this folder."

                    dvRename.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True


                Case moveFolderInfo.NoPermissionToSourceFolder
                    lblErrMsg.Text = "You do not have enough permission to rename this folder."

                    dvRename.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True

                Case moveFolderInfo.SourceFolderDoesNotExist
                    lblErrMsg.Text = "The folder you are trying to rename does not exist."

                    dvRename.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True

                Case moveFolderInfo.ErrorWhenUpdatingDatabase
                    'the folder was renamed, but an error occured when updating the DB.
                    'There is no way in the user to fix it, so we just act like every thing went ok.
                    RenamedOK()

                ' Undefined and Case Else share the same message and the same ErrorNotify log
                ' entry.
                Case moveFolderInfo.Undefined
                    lblErrMsg.Text = "Renaming failed, error returned was '" & errMsg & "'."
                    ModuleLog("Undefined error in renameFile.aspx.vb ->btnRename_Click(80) : " & errMsg, modLogging.SeverityLvl.ErrorNotify, False, False)

                    dvRename.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True

                Case moveFolderInfo.InvalidCharacters
                    'The errMsg returned contains the invalid characters.
                    lblErrMsg.Text = errMsg

                    dvRename.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True

                Case Else
                    lblErrMsg.Text = "Renaming failed, error returned was '" & errMsg & "'."
                    ModuleLog("Undefined error in renameFile.aspx.vb ->btnRename_Click(80) : " & errMsg, modLogging.SeverityLvl.ErrorNotify, False, False)

                    dvRename.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True
            End Select

            Exit Sub

        End If


    End Sub

    ''' <summary>
    ''' Shared by a clean rename and the ErrorWhenUpdatingDatabase outcome, so both give the user
    ''' the same success view.
    ''' </summary>
    Private Sub RenamedOK()
        lblOkMsg.Text = "The folder was renamed successfully."

        dvRename.Visible = False
        dvOk.Visible = True
        dvError.Visible = False

        ' Mode is compared as a string, so only exactly "0" takes this branch; for example "00" or
        ' "1" take the other one.
        If ViewState("Mode") = "0" Then
            dvRefreshParent.Visible = True
            dvPointParentToNewFolder.Visible = False
        Else
            dvRefreshParent.Visible = False
            dvPointParentToNewFolder.Visible = True

            ' The new path is the directory joined to the new name with a backslash, e.g. docs and
            ' reports give docs\reports. It goes through ModFMCore.addSlashes before being placed
            ' in the single-quoted argument of the refreshParent call, which runs when the literal
            ' renders.
            litPointParentToNewFolder.Text = "<script type=""text/javascript"">refreshParent(true,'" & ModFMCore.addSlashes(CStr(viewstate("DirectoryPath")) & "\" & txtNewFolderName.Text) & "',true);</script>"
        End If
    End Sub

    ''' <summary>
    ''' Returns from the error panel to the form, keeping the ViewState values and the last posted
    ''' name.
    ''' </summary>
    Private Sub btnTryAgain_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTryAgain.Click
        dvRename.Visible = True
        dvOk.Visible = False
        dvError.Visible = False
    End Sub
End Class
