#Region " Imports "
Imports System.Data
#End Region
Partial Public Class FM_editFolderPermissions
    Inherits BaseFMPage
    ''' <summary>
    ''' Lets a user view and change the permission target strings of one folder under a root, then
    ''' shows either a success panel or an error panel. On first load the page copies RootID and
    ''' DirectoryPath from the query string into ViewState, checks the caller's rights through
    ''' getDirectoryPermissions2, and fills the text boxes through viewFolderPermissions. On save,
    ''' btnOk_Click widens the edit and view targets from the higher ones, passes all five
    ''' permission codes to updateDirectoryPermissions, and picks a panel from the result. In each
    ''' path exactly one of dvSettings, dvOk or dvError is shown; errMsg receives the error text
    ''' from the update call.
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
#Region " Page Items "

#End Region
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        dvSettings.Visible = True
        dvNoPermission.Visible = False
        dvOk.Visible = False
        dvError.Visible = False
        btnAgain.Visible = False

        If Not Page.IsPostBack Then
            'check for and load RootID
            If IsNothing(Request.QueryString("RootID")) Then
                ' Without a RootID the page only registers a script that alerts and closes the
                ' window, then stops before anything is stored in ViewState.
                Page.RegisterStartupScript("close", "<script type=""text/javascript"">alert('No RootID supplied.\n\nClosing...');closewindow();</script>")
                Exit Sub
            End If
            ' Kept in ViewState so the button handlers on later postbacks read the same root and
            ' path.
            ViewState("RootID") = Request.QueryString("RootID")

            'Chec for and load directory path
            If IsNothing(Request.QueryString("DirectoryPath")) Then
                Page.RegisterStartupScript("close", "<script type=""text/javascript"">alert('No directory path supplied.\n\nClosing...');closewindow();</script>")
                ' Unlike the RootID branch, this one also ends the request early through
                ' CompleteRequest.
                HttpContext.Current.ApplicationInstance.CompleteRequest()
                Exit Sub
            Else
                ViewState("DirectoryPath") = Request.QueryString("DirectoryPath")
            End If

            ' Both the root caption and the path are HTML-encoded, and only the caption is wrapped
            ' in bold.
            lblCurrDir.Text = "<b>" & Server.HtmlEncode(GetRootCaption(ViewState("RootID"))) & "</b>" & Server.HtmlEncode(ViewState("DirectoryPath"))

            Dim pResults As Hashtable = Nothing

            Dim dirRet As getDirectoryPermissionInfo
            ' pResults starts as Nothing and dirRet is unset, so the call is relied on to fill
            ' both. On Success, the table maps each permission code to a flag.
            getDirectoryPermissions2(ViewState("RootID"), ViewState("DirectoryPath"), pResults, dirRet, "")
            Select Case dirRet
                Case modFMCore.getDirectoryPermissionInfo.Success
                    ' Key 1 is the security code, the same code btnOk_Click saves the security
                    ' target under. Only a caller flagged Y for it reaches the form.
                    If pResults("1") = "Y" Then
                        '//the provided dir path exists in the table and the user has security permissions on it

                        'show security
                        ExecSQLNonQuery("INSERT INTO tblFMDirectoriesPermission (DirectoryPath, Permission, Target, RootID) VALUES (" & SQLQuotes(ViewState("DirectoryPath"), DBType.DBStringN) & ",1,''," & SQLQuotes(ViewState("RootID"), DBType.DBStringN) & ")", 240, False, "")
                        ' Together with the statements around it, this adds one row for each
                        ' permission code from 1 to 4, with an empty Target for this path and
                        ' root, before the rows are read back.
                        ExecSQLNonQuery("INSERT INTO tblFMDirectoriesPermission (DirectoryPath, Permission, Target, RootID) VALUES (" & SQLQuotes(ViewState("DirectoryPath"), DBType.DBStringN) & ",2,''," & SQLQuotes(ViewState("RootID"), DBType.DBStringN) & ")", 240, False, "")
                        ExecSQLNonQuery("INSERT INTO tblFMDirectoriesPermission (DirectoryPath, Permission, Target, RootID) VALUES (" & SQLQuotes(ViewState("DirectoryPath"), DBType.DBStringN) & ",3,''," & SQLQuotes(ViewState("RootID"), DBType.DBStringN) & ")", 240, False, "")
                        ExecSQLNonQuery("INSERT INTO tblFMDirectoriesPermission (DirectoryPath, Permission, Target, RootID) VALUES (" & SQLQuotes(ViewState("DirectoryPath"), DBType.DBStringN) & ",4,''," & SQLQuotes(ViewState("RootID"), DBType.DBStringN) & ")", 240, False, "")
                        viewFolderPermissions(ViewState("RootID"), ViewState("DirectoryPath"))
                    Else
                        '//the provided dir path exists in the table and the user does NOT have security permission on it

                        'no permission

                        Page.RegisterStartupScript("close", "<script type=""text/javascript"">alert('You are not allowed to access this folder. This window will now close.');closewindow();</script>")
                    End If

                ' This case and a Success result without the key 1 flag give the same
                ' access-denied alert.
                Case getDirectoryPermissionInfo.DirDoesNotExistInDatabase
                    '//the provided dir path does not exist in the table

                    'access denied
                    Page.RegisterStartupScript("close", "<script type=""text/javascript"">alert('You are not allowed to access this folder. This window will now close.');closewindow();</script>")
                    Exit Sub

                ' The form is shown here without the key 1 check that the Success case makes.
                Case getDirectoryPermissionInfo.DirExistsInDatabaseNoTargets
                    '//the dir path exists in the permission table, but it has no targets (which shouldn't happen)
                    viewFolderPermissions(ViewState("RootID"), ViewState("DirectoryPath"))
                ' Any other result closes the window and ends the request.
                Case Else
                    'an unknown error occured while checking for permission
                    Page.RegisterStartupScript("close", "<script type=""text/javascript"">alert('An error occured while getting this folder\'s security settings. This window will now close.');closewindow();</script>")
                    HttpContext.Current.ApplicationInstance.CompleteRequest()
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Reads every Permission/Target row for the path and fills one text box per code: 1 security,
    ''' 2 edit, 3 add-only, 4 view. Code 5 has no box, so its target is kept in ViewState and sent
    ''' back unchanged on save. Rows are applied in order, so if a code appears twice the last row
    ''' wins. Codes outside 1 to 5 are ignored, and with no rows the boxes keep their current text.
    ''' </summary>
    Private Sub viewFolderPermissions(ByVal RootID As Integer, ByVal DirectoryPath As String)
        Dim directoryFormatted As String
        ' The lookup uses the well-formed path returned here, not the raw query-string value.
        directoryFormatted = getWellFormedDirectoryPath(DirectoryPath)
        Dim DT As DataTable = Nothing
        Dim sql As String = "SELECT Permission, Target FROM tblFMDirectoriesPermission WHERE RootID=" & RootID & " AND DirectoryPath=" & SQLQuotes(directoryFormatted, DBType.DBStringN)
        If ExecSQLDR(sql, DT, 240, False, "") > 0 Then
            Dim dr As DataRow
            For Each dr In DT.Rows
                If NZStr(dr("Permission"), "") = "1" Then
                    txtSecurityTarget.Text = NZStr(dr("Target"), "")
                ElseIf NZStr(dr("Permission"), "") = "2" Then
                    txtEditTarget.Text = NZStr(dr("Target"), "")
                ElseIf NZStr(dr("Permission"), "") = "3" Then
                    txtAddOnlyTarget.Text = NZStr(dr("Target"), "")
                ElseIf NZStr(dr("Permission"), "") = "4" Then
                    txtViewTarget.Text = NZStr(dr("Target"), "")
                ElseIf NZStr(dr("Permission"), "") = "5" Then
                    ViewState("ShareTarget") = NZStr(dr("Target"), "")
                End If
            Next
        End If
        dvSettings.Visible = True
        dvNoPermission.Visible = False
        dvOk.Visible = False
        dvError.Visible = False
        btnAgain.Visible = False
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' An empty security target is refused before anything is changed, and btnAgain is shown so
        ' the user can return to the form.
        If txtSecurityTarget.Text = "" Then
            lblErrMsg.Text = "If you leave the security permission's target string empty, no one can edit this folder's security settings ever again."
            dvSettings.Visible = False
            dvNoPermission.Visible = False
            dvOk.Visible = False
            dvError.Visible = True
            btnAgain.Visible = True
            Exit Sub
        End If

        ' Order matters here. Edit is extended from security first, and view then reads the
        ' already extended edit text together with security and add-only. Reordering these calls
        ' would change what the view target receives.
        txtEditTarget.AppendTarget(txtSecurityTarget.Text)
        txtViewTarget.AppendTarget(txtSecurityTarget.Text)
        txtViewTarget.AppendTarget(txtEditTarget.Text)
        txtViewTarget.AppendTarget(txtAddOnlyTarget.Text)

        ' The keys are the same permission codes that viewFolderPermissions reads. Code 5 comes
        ' from ViewState, so it is written back as loaded, or empty if no row was loaded.
        Dim permissionsHash As New Hashtable
        permissionsHash.Add("1", txtSecurityTarget.Text)
        permissionsHash.Add("2", txtEditTarget.Text)
        permissionsHash.Add("3", txtAddOnlyTarget.Text)
        permissionsHash.Add("4", txtViewTarget.Text)
        permissionsHash.Add("5", NZStr(ViewState("ShareTarget"), ""))

        Dim retUpdate As updateDirectoryPermissionInfo = Nothing

        ' Returns True on success. On failure, retUpdate names the reason and errMsg carries the
        ' text, while the checkbox state is passed as the last argument.
        If updateDirectoryPermissions(ViewState("RootID"), ViewState("DirectoryPath"), True, permissionsHash, retUpdate, errMsg, chkApplySub.Checked) Then
            lblOkMsg.Text = "Permissions updated successfully."
            dvSettings.Visible = False
            dvNoPermission.Visible = False
            dvOk.Visible = True
            dvError.Visible = False
            btnAgain.Visible = True
        Else
            ' Each failure hides the form and, unlike success, leaves btnAgain hidden. Undefined
            ' and any unlisted value both show errMsg and log it at ErrorNotify level.
            Select Case retUpdate
                Case updateDirectoryPermissionInfo.DirDoesNotExistInDatabase
                    lblErrMsg.Text = "The folder you are trying to edit no longer exists."
                    dvSettings.Visible = False
                    dvNoPermission.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True
                    btnAgain.Visible = False
                Case updateDirectoryPermissionInfo.NoPermission
                    lblErrMsg.Text = "You do not have enough permission to edit this folder's security settings."
                    dvSettings.Visible = False
                    dvNoPermission.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True
                    btnAgain.Visible = False
                Case updateDirectoryPermissionInfo.Undefined
                    lblErrMsg.Text = "Updating permissions failed, error returned was '" & errMsg & "'."
                    SharedMain.ModuleLog("Undefined error in editFolderPermissions.aspx.vb ->btnOk_Click(133) : " & errMsg, modLogging.SeverityLvl.ErrorNotify, False, False)
                    dvSettings.Visible = False
                    dvNoPermission.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True
                    btnAgain.Visible = False
                Case Else
                    lblErrMsg.Text = "Updating permissions failed, error returned was '" & errMsg & "'."
                    SharedMain.ModuleLog("Undefined error in editFolderPermissions.aspx.vb ->btnOk_Click(133) : " & errMsg, modLogging.SeverityLvl.ErrorNotify, False, False)
                    dvSettings.Visible = False
                    dvNoPermission.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True
                    btnAgain.Visible = False
            End Select
        End If
    End Sub

    Private Sub btnAgain_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAgain.Click
        ' Reloads the stored targets from the database, so the boxes hold the saved values rather
        ' than the edited text. Codes with no row keep the text already in their box.
        viewFolderPermissions(ViewState("RootID"), ViewState("DirectoryPath"))
        dvSettings.Visible = True
        dvNoPermission.Visible = False
        dvOk.Visible = False
        dvError.Visible = False
        btnAgain.Visible = False
    End Sub
End Class
