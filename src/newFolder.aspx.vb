Imports System.IO

''' <summary>
''' Admin page that creates a sub-folder under the root and directory given in the query string.
''' Page_Load checks the parameters and stores them in ViewState. btnCreate_Click makes the folder
''' and registers it in the database. If the folder already exists on disk but has no database
''' record, it shows the insert panel, which leads to btnInsert_Click. btnTryAgain_Click returns to
''' the create form.
''' </summary>
Public Class FM_NewFolder
    Inherits BaseFMPage

    ''' <summary>
    ''' dvCreate, dvInsertToDatabase, dvOk and dvError act as the page's states. The handlers set
    ''' all four Visible flags together so that one panel shows at a time, and error branches fill
    ''' lblErrMsg before revealing dvError.
    ''' </summary>
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents dvCreate As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblMsg As System.Web.UI.WebControls.Label
    Protected WithEvents txtNewFolderName As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnCreate As System.Web.UI.WebControls.Button
    Protected WithEvents dvInsertToDatabase As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btnInsert As System.Web.UI.WebControls.Button
    Protected WithEvents dvOk As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblOkMsg As System.Web.UI.WebControls.Label
    Protected WithEvents dvError As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblErrMsg As System.Web.UI.WebControls.Label
    Protected WithEvents btnTryAgain As System.Web.UI.WebControls.Button

    'placeholder declaration used by the Web Form Designer
    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Passed by the button handlers as the error-message argument to the core calls, and later
    ''' shown in lblErrMsg and written to the log. Page_Load declares a local of the same name, so
    ''' this field is not used there.
    ''' </summary>
    Public errMsg As String

    'required by the Web Form Designer
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The query string is read only on the first request. Later postbacks rely on RootID and
        ' DirectoryPath kept in ViewState, which is why every handler reads ViewState rather than
        ' Request.
        If Not Me.Page.IsPostBack Then
            lblMsg.Text = ""
            ' Both missing-parameter checks register their script under the same key "close".
            ' ASP.NET keeps only the first script registered for a key, so if both parameters are
            ' missing only the root id alert appears.
            If IsNothing(Request.QueryString("RootID")) Then
                'trying to open without a root id param
                Page.RegisterStartupScript("close", "<script type=""text/javascript"">alert('No root id supplied.\n\nClosing...');closewindow();</script>")
            Else
                ViewState("RootID") = Request.QueryString("RootID")
            End If
            If IsNothing(Request.QueryString("DirectoryPath")) Then
                'trying to open without a directory path param
                Page.RegisterStartupScript("close", "<script type=""text/javascript"">alert('No directory path supplied.\n\nClosing...');closewindow();</script>")
            Else
                ViewState("DirectoryPath") = Request.QueryString("DirectoryPath")
            End If

            ' existsInfo is not read afterwards here; only the Boolean result of folderExists
            ' decides which panel shows.
            Dim existsInfo As modFMCore.folderExistsInfo = Nothing
            Dim errMsg As String = ""
            ' Checks that the parent directory exists, asking for Read permission. When it is not
            ' found, only the error panel is shown, so the create form never appears for a missing
            ' parent.
            If Not folderExists(CType(ViewState("RootID"), Integer), ViewState("DirectoryPath"), True, FMPermissions.Read, False, existsInfo, errMsg) Then
                lblErrMsg.Text = "The folder you are trying to create a sub-folder in does not exist."
                dvCreate.Visible = False
                dvInsertToDatabase.Visible = False
                dvOk.Visible = False
                dvError.Visible = True
            Else
                dvCreate.Visible = True
                dvInsertToDatabase.Visible = False
                dvOk.Visible = False
                dvError.Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reached from the dvInsertToDatabase panel, which btnCreate_Click shows when the target
    ''' folder exists on disk but has no database record. It registers that folder using the
    ''' DirectoryPath held in ViewState and the name still held in the text box.
    ''' </summary>
    Private Sub btnInsert_Click(sender As Object, e As EventArgs) Handles btnInsert.Click
        Dim insertError As insertFolderError = Nothing

        ' On success dvOk is shown. On failure insertError selects the message, and only the
        ' Undefined and unrecognised codes include errMsg and are logged.
        If insertFolderIntoDB(CType(ViewState("RootID"), Integer), CType(ViewState("DirectoryPath"), String), txtNewFolderName.Text, Nothing, True, insertError, errMsg) Then
            lblOkMsg.Text = "The folder was inserted successfully."
            dvCreate.Visible = False
            dvInsertToDatabase.Visible = False
            dvOk.Visible = True
            dvError.Visible = False
        Else
            Select Case insertError
                Case modFMCore.insertFolderError.DirDoesNotExistPhysically
                    lblErrMsg.Text = "The folder you are trying to insert into the database does not exist."
                    dvCreate.Visible = False
                    dvInsertToDatabase.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True

                Case modFMCore.insertFolderError.DirExistsInDatabaseHavePermissionToView
                    lblErrMsg.Text = "The folder you are trying to insert into the database already exists."
                    dvCreate.Visible = False
                    dvInsertToDatabase.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True

                Case modFMCore.insertFolderError.DirExistsInDatabaseNoPermissionToView
                    lblErrMsg.Text = "The folder you are trying to insert into the database already exists, but you do not have permission to view it."
                    dvCreate.Visible = False
                    dvInsertToDatabase.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True

                ' Undefined and Case Else produce the same text and log entry, so any unexpected
                ' code is handled exactly like Undefined.
                Case modFMCore.insertFolderError.Undefined
                    lblErrMsg.Text = "Creation failed, error returned was '" & errMsg & "'. Please try again."
                    ModuleLog("Undefined error in newFolder.aspx.vb ->btnInsert_Click : " & errMsg, SeverityLvl.ErrorNotify, False, False)
                    dvCreate.Visible = False
                    dvInsertToDatabase.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True


                Case Else
                    lblErrMsg.Text = "Creation failed, error returned was '" & errMsg & "'. Please try again."
                    ModuleLog("Undefined error in newFolder.aspx.vb ->btnInsert_Click : " & errMsg, SeverityLvl.ErrorNotify, False, False)
                    dvCreate.Visible = False
                    dvInsertToDatabase.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True

            End Select
        End If
    End Sub
    ''' <summary>
    ''' Validates the name, then either reports an existing folder, offers to register one that
    ''' exists only on disk, or creates the folder and makes sure it has a database record.
    ''' </summary>
    Private Sub btnCreate_Click(sender As Object, e As EventArgs) Handles btnCreate.Click
        ' The string literal is converted to a Char array, so IndexOfAny returns the position of
        ' the first of the nine characters \ / : * ? " < > | found in the name. For example, "a/b"
        ' gives 1 and is rejected, while "Q1" gives -1 and passes. An empty name also gives -1.
        If txtNewFolderName.Text.IndexOfAny("\/:*?""<>|") >= 0 Then
            lblErrMsg.Text = "A folder name cannot contain any of the following characters: \/:*?""<>|"
            dvCreate.Visible = False
            dvInsertToDatabase.Visible = False
            dvOk.Visible = False
            dvError.Visible = True
            Exit Sub
        End If
        ' Full path of the new folder: DirectoryPath "Docs\Reports" and name "Q1" give
        ' "Docs\Reports\Q1". It is used for the existence check, the permission delete and the
        ' database lookup, while createFolder and insertFolderIntoDB take the parent path and the
        ' name separately.
        Dim path As String = ViewState("DirectoryPath") & "\" & txtNewFolderName.Text

        'since Administrator (who is only allowed to view this page) can see
        'all folders and files, we must check if the folder exists
        Dim existsInfo As modFMCore.folderExistsInfo = Nothing
        ' A True result means the folder was found in some form and existsInfo tells which. A
        ' False result falls through to creating the folder.
        If folderExists(CType(ViewState("RootID"), Integer), path, True, FMPermissions.Read, True, existsInfo, errMsg) Then
            Select Case existsInfo
                ' Shows only the insert panel. The user then confirms with btnInsert, whose
                ' handler reuses the same ViewState values and text box contents to register the
                ' existing folder.
                Case modFMCore.folderExistsInfo.DirExistsPhysicallyButNotInDatabase
                    'if folder exists, but not in database try insert into database, from here, btnInsert_Click can handle
                    'the insertion code
                    dvCreate.Visible = False
                    dvInsertToDatabase.Visible = True
                    dvOk.Visible = False
                    dvError.Visible = False

                Case modFMCore.folderExistsInfo.DirExistsPhysically

                ' This case and the next both stop with an error asking for another name. They
                ' differ only in whether the user may view the folder that already exists.
                Case modFMCore.folderExistsInfo.DirExistsPhysicallyHavePermissionToView
                    'folder exists in database, but already physically exists
                    lblErrMsg.Text = "The sub-folder '" & txtNewFolderName.Text & "' already exists, please try a different name."
                    dvCreate.Visible = False
                    dvInsertToDatabase.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True

                Case modFMCore.folderExistsInfo.DirExistsPhysicallyNoPermissionToView
                    'some other user has created the folder!
                    lblErrMsg.Text = "The sub-folder '" & txtNewFolderName.Text & "' already exists, but you do not have permission to view it (please try a different name)."
                    dvCreate.Visible = False
                    dvInsertToDatabase.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True

                ' As in btnInsert_Click, Undefined and Case Else share one message that includes
                ' errMsg and one log entry.
                Case modFMCore.folderExistsInfo.Undefined
                    lblErrMsg.Text = "An error has occurred, the message returned was '" & errMsg & "'. Please try again."
                    ModuleLog("Undefined error in newFolder.aspx.vb ->btnCreate_Click(117) : " & errMsg, SeverityLvl.ErrorNotify, False, False)
                    dvCreate.Visible = False
                    dvInsertToDatabase.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True

                Case Else
                    lblErrMsg.Text = "An error has occurred, the message returned was '" & errMsg & "'. Please try again."
                    ModuleLog("Undefined error in newFolder.aspx.vb ->btnCreate_Click(117) : " & errMsg, SeverityLvl.ErrorNotify, False, False)
                    dvCreate.Visible = False
                    dvInsertToDatabase.Visible = False
                    dvOk.Visible = False
                    dvError.Visible = True
            End Select
        Else

            Dim err As modFMCore.createFolderError

            err = Nothing
            ' createFolder receives the parent path and the new name separately. On success, the
            ' permission rows stored for the full path are deleted first, and the result of that
            ' delete is ignored, so the steps below run whether or not any rows were removed.
            If createFolder(CType(ViewState("RootID"), Integer), CType(ViewState("DirectoryPath"), String), txtNewFolderName.Text, True, err, errMsg, False) Then
                'folder created OK, 

                'try and delete tblFMDirectoriesPermission for the given rootID and DirectoryPath of the new folder (this will fail if it exists).
                Dim delSQL As String = " DELETE FROM tblFMDirectoriesPermission WHERE RootID=" & CType(ViewState("RootID"), Integer) & " AND DirectoryPath=" & SQLQuotes(path, DBType.DBStringN)
                'We don't really care about the return result here...
                ExecSQLNonQuery(delSQL, 240, False, "")

                ' If a record for the path is already in the database, the creation counts as a
                ' success and nothing is inserted. Otherwise insertFolderIntoDB adds the record,
                ' and its failure codes pick the message much as in btnInsert_Click.
                Dim insertError As insertFolderError = Nothing
                'if folder exists already in the database, chances are that the specific user has created a folder with
                'the same name, physically removed the folder and created it again, or modified his/her user and recycled
                'an old user from our database.. 
                If directoryExistsInDatabase(CType(ViewState("RootID"), Integer), path) Then
                    lblOkMsg.Text = "The folder was created successfully."
                    dvCreate.Visible = False
                    dvInsertToDatabase.Visible = False
                    dvOk.Visible = True
                    dvError.Visible = False
                Else
                    're-try to insert into db, if an error occurs, then show user's error, this should
                    'only return false if: invalid parameters, database open error, and other..
                    If insertFolderIntoDB(CType(ViewState("RootID"), Integer), CType(ViewState("DirectoryPath"), String), txtNewFolderName.Text, Nothing, True, insertError, errMsg) Then
                        lblOkMsg.Text = "The folder was created successfully."
                        dvCreate.Visible = False
                        dvInsertToDatabase.Visible = False
                        dvOk.Visible = True
                        dvError.Visible = False
                    Else
                        ' Here DirDoesNotExistPhysically means the directory was not found even
                        ' though createFolder had reported success, hence the message telling the
                        ' user that creation failed and to try again.
                        Select Case insertError
                            Case modFMCore.insertFolderError.DirDoesNotExistPhysically
                                lblErrMsg.Text = "The folder failed to create before inserting into the database. Please try again."
                                dvCreate.Visible = False
                                dvInsertToDatabase.Visible = False
                                dvOk.Visible = False
                                dvError.Visible = True

                            Case modFMCore.insertFolderError.DirExistsInDatabaseHavePermissionToView
                                lblErrMsg.Text = "The folder you are trying to insert into the database already exists."
                                dvCreate.Visible = False
                                dvInsertToDatabase.Visible = False
                                dvOk.Visible = False
                                dvError.Visible = True

                            Case modFMCore.insertFolderError.DirExistsInDatabaseNoPermissionToView
                                lblErrMsg.Text = "The folder you are trying to insert into the database already exists, but you do not have permission to view it."
                                dvCreate.Visible = False
                                dvInsertToDatabase.Visible = False
                                dvOk.Visible = False
                                dvError.Visible = True

                            Case modFMCore.insertFolderError.Undefined
                                lblErrMsg.Text = "Insertion failed, error returned was '" & errMsg & "'. Please try again."
                                ModuleLog("Undefined error in newFolder.aspx.vb ->btnCreate_Click(182) : " & errMsg, SeverityLvl.ErrorNotify, False, False)
                                dvCreate.Visible = False
                                dvInsertToDatabase.Visible = False
                                dvOk.Visible = False
                                dvError.Visible = True


                            Case Else
                                lblErrMsg.Text = "Insertion failed, error returned was '" & errMsg & "'. Please try again."
                                ModuleLog("Undefined error in newFolder.aspx.vb ->btnCreate_Click(182) : " & errMsg, SeverityLvl.ErrorNotify, False, False)
                                dvCreate.Visible = False
                                dvInsertToDatabase.Visible = False
                                dvOk.Visible = False
                                dvError.Visible = True

                        End Select
                    End If
                End If
            Else
                'problem with folder creation
                Select Case err
                    ' For InvalidCharacters, errMsg is shown exactly as returned and nothing is
                    ' logged. The other codes wrap errMsg in a generic message and log it.
                    Case modFMCore.createFolderError.InvalidCharacters
                        lblErrMsg.Text = errMsg
                        dvCreate.Visible = False
                        dvInsertToDatabase.Visible = False
                        dvOk.Visible = False
                        dvError.Visible = True

                    Case modFMCore.createFolderError.Undefined
                        lblErrMsg.Text = "Creation failed, error returned was '" & errMsg & "'. Please try again."
                        ModuleLog("Undefined error in newFolder.aspx.vb ->btnCreate_Click(172) : " & errMsg, SeverityLvl.ErrorNotify, False, False)
                        dvCreate.Visible = False
                        dvInsertToDatabase.Visible = False
                        dvOk.Visible = False
                        dvError.Visible = True

                    Case Else
                        lblErrMsg.Text = "Creation failed, error returned was '" & errMsg & "'. Please try again."
                        ModuleLog("Undefined error in newFolder.aspx.vb ->btnCreate_Click(172) : " & errMsg, SeverityLvl.ErrorNotify, False, False)
                        dvCreate.Visible = False
                        dvInsertToDatabase.Visible = False
                        dvOk.Visible = False
                        dvError.Visible = True
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns to the create panel. The text box keeps its posted value across the postback, so the
    ''' previous name can be edited and submitted again.
    ''' </summary>
    Private Sub btnTryAgain_Click(sender As Object, e As EventArgs) Handles btnTryAgain.Click
        dvCreate.Visible = True
        dvInsertToDatabase.Visible = False
        dvOk.Visible = False
        dvError.Visible = False
    End Sub
End Class
