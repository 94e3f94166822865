Imports System.Web.UI.WebControls

Public Class renameFile
    Inherits BaseFMPage

    ''' <summary>
    ''' Set through the last argument of fileMove and shown in the error panel for the
    ''' InvalidCharacters, Undefined and unmatched outcomes; the Undefined and unmatched ones also
    ''' write it to the log.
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
    ''' Runs its checks only on the first request, because postbacks must keep the ViewState values
    ''' and panel visibility set here. Of the three panels dvRename, dvOk and dvError, each branch
    ''' leaves only one visible.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not Page.IsPostBack Then

            ' lblMsg holds the retry message that btnRename_Click sets when the new name is taken,
            ' so it starts empty.
            lblMsg.Text = ""

            'Fetch the state variables:
            'root id:
            If IsNothing(Request.QueryString("RootID")) = True Then
                ' Each missing parameter stops loading at once. The startup script shows an alert
                ' and then calls closewindow in the browser, so the page is not set up any
                ' further.
                Page.RegisterStartupScript("close", "<script type=""text/javascript"">alert('No RootID supplied.\n\nClosing...');closewindow();</script>")
                Exit Sub
            Else
                ' Query string values are kept in ViewState because btnRename_Click runs on a
                ' postback and reads them from there. RootID stays a string until CInt converts
                ' it, so a non-numeric value fails at that conversion.
                ViewState("RootID") = Request.QueryString("RootID")
            End If

            'file:
            If IsNothing(Request.QueryString("File")) = True Then
                Page.RegisterStartupScript("close", "<script type=""text/javascript"">alert('No file name supplied.\n\nClosing...');closewindow();</script>")
                Exit Sub
            Else
                ViewState("OldName") = Request.QueryString("File")
            End If

            'directory path:
            If IsNothing(Request.QueryString("DirectoryPath")) = True Then
                Page.RegisterStartupScript("close", "<script type=""text/javascript"">alert('No directory path supplied.\n\nClosing...');closewindow();</script>")
                Exit Sub
            Else
                viewstate("DirectoryPath") = Request.QueryString("DirectoryPath")
            End If

            '----------------------------------------------------------------------------------------------------------

            If fileExists(CInt(ViewState("RootID")), CStr(viewstate("DirectoryPath")) & "\" & CStr(ViewState("OldName")), True) = True Then
                ' Reached when fileExists returned True for the directory path joined to the old
                ' name with a backslash, e.g. docs and a.txt give docs\a.txt. The label gets the
                ' HTML-encoded name, and the text box gets the raw name as the starting value to
                ' edit.
                lblExistingFile.Text = Server.HtmlEncode(CStr(ViewState("OldName")))
                txtNewFileName.Text = CStr(ViewState("OldName"))

                ' Only the rename form is shown.
                dvRename.Visible = True
                dvOk.Visible = False
                dvError.Visible = False

            Else
                ' The error panel is shown instead of the form, so the user cannot submit a rename
                ' for a missing file.
                lblErrMsg.Text = "The file you are trying to rename does not exists."

                dvRename.Visible = False
                dvOk.Visible = False
                dvError.Visible = True

                Exit Sub
            End If

        End If
    End Sub

    ''' <summary>
    ''' Passes the same root and directory as both source and destination, so fileMove acts as a
    ''' rename inside one folder. On failure, the outcome written to mi picks the message and panel.
    ''' </summary>
    Private Sub btnRename_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRename.Click
        ' Nothing gives the enum its default value, which Select Case reads if fileMove does not
        ' set it.
        Dim mi As moveFileInfo = Nothing
        If fileMove(CInt(ViewState("RootID")), CStr(viewstate("DirectoryPath")), CStr(ViewState("OldName")), CInt(ViewState("RootID")), CStr(viewstate("DirectoryPath")), txtNewFileName.Text, True, mi, errMsg) = True Then
            'the file was renamed.

            lblOkMsg.Text = "The file was renamed successfully."

            ' On success only the OK panel remains.
            dvRename.Visible = False
            dvOk.Visible = True
            dvError.Visible = False
        Else
            'Failed to rename the file, query for the move info:
            Select Case mi
                Case moveFileInfo.DestinationDirDoesNotExist
                    lblErrMsg.Text = "The parent folder of the file you are trying to rename does not exist."

                    dvRename.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True

                ' This is the one failure that keeps the rename form open, so the user can type
                ' another name; the message goes to lblMsg above the form rather than to the error
                ' panel.
                Case moveFileInfo.DestinationFileExists
                    lblMsg.Text = "The file '" & Server.HtmlEncode(txtNewFileName.Text) & "' already exists, please try a different name.<br /><br />"

                    dvRename.Visible = True
                    dvOk.Visible = False
                    dvError.Visible = False

                Case moveFileInfo.NoPermissionToDestinationDir
                    lblErrMsg.Text = "You do not have enough permission to rename the file."

                    dvRename.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True


                Case moveFileInfo.NoPermissionToSourceFile
                    lblErrMsg.Text = "You do not have enough permission to access the file you are trying to rename."

                    dvRename.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True

                Case moveFileInfo.SourceFileDoesNotExist
                    lblErrMsg.Text = "The file you are trying to rename does not exist."

                    dvRename.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True

                ' Undefined and Case Else give the same message and log entry, and both are logged
                ' at ErrorNotify severity.
                Case moveFileInfo.Undefined
                    lblErrMsg.Text = "Renaming failed, error returned was '" & errMsg & "'."
                    ModuleLog("Undefined error in renameFile.aspx.vb ->btnRename_Click(77) : " & errMsg, modLogging.SeverityLvl.ErrorNotify, False, False)

                    dvRename.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True

                Case moveFileInfo.InvalidCharacters
                    'The errMsg returned contains the invalid characters.
                    lblErrMsg.Text = errMsg

                    dvRename.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True

                Case Else
                    lblErrMsg.Text = "Renaming failed, error returned was '" & errMsg & "'."
                    ModuleLog("Undefined error in renameFile.aspx.vb ->btnRename_Click(77) : " & errMsg, modLogging.SeverityLvl.ErrorNotify, False, False)

                    dvRename.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True
            End Select

            Exit Sub

        End If


    End Sub

    ''' <summary>
    ''' Returns from the error panel to the form. The ViewState values from the first load still
    ''' hold, and the text box keeps its last posted name.
    ''' </summary>
    Private Sub btnTryAgain_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTryAgain.Click
        dvRename.Visible = True
        dvOk.Visible = False
        dvError.Visible = False
    End Sub
End Class
