Imports CalreDor
Imports System
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

''' <summary>
''' Confirms and deletes a single file. Because it inherits BaseFMPage, any unhandled exception is
''' logged and the user is redirected.
''' </summary>
Public Class deleteFile
    Inherits BaseFMPage

    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' The delete helper fills this field, and it is read afterwards to build the message and the
    ''' log entry.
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
    ''' On first load the query-string values are stored in ViewState for the delete postback. All
    ''' three missing-value alerts share the key "close", so only the first one is registered.
    ''' </summary>
    Private Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        If Me.Page.IsPostBack = False Then

            lblMsg.Text = ""

            If IsNothing(Request.QueryString("File")) Then
                Me.Page.RegisterStartupScript("close", "<script type=""text/javascript"">alert('No File Name.\n\nClosing...');closewindow();</script>")
            Else
                Me.ViewState("File") = Request.QueryString("File")
            End If

            If IsNothing(Request.QueryString("RootID")) Then
                Me.Page.RegisterStartupScript("close", "<script type=""text/javascript"">alert('No RootID provided.\n\nClosing...');closewindow();</script>")
            Else
                Me.ViewState("RootID") = Request.QueryString("RootID")
            End If

            If IsNothing(Request.QueryString("DirectoryPath")) Then
                Me.Page.RegisterStartupScript("close", "<script type=""text/javascript"">alert('No Directory Path.\n\nClosing...');closewindow();</script>")
            Else
                Me.ViewState("DirectoryPath") = Request.QueryString("DirectoryPath")
            End If

            ' The file's existence is checked before the confirmation is offered. This check takes
            ' one path joined with a backslash, for example "Docs" and "a.txt" become
            ' "Docs\a.txt". If the file is missing, the error panel is shown instead of the
            ' confirmation.
            If fileExists(Me.ViewState("RootID"), Me.ViewState("DirectoryPath") & "\" & Me.ViewState("File"), True) Then
                lblFile.Text = Me.ViewState("File")
                dvDelete.Visible = True
                dvOk.Visible = False
                dvError.Visible = False
            Else
                lblErrMsg.Text = "The file you are trying to delete does not exists."
                dvDelete.Visible = False
                dvOk.Visible = False
                dvError.Visible = True
            End If

        End If

    End Sub

    ''' <summary>
    ''' fileDelete takes the directory and the file name as separate arguments and reports the
    ''' reason for a failure through result.
    ''' </summary>
    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click

        Dim result As New deleteFileInfo

        If fileDelete(Me.ViewState("RootID"), Me.ViewState("DirectoryPath"), Me.ViewState("File"), True, result, errMsg) = True Then

            lblOkMsg.Text = "The file was deleted successfully."
            dvDelete.Visible = False
            dvOk.Visible = True
            dvError.Visible = False

        Else

            ' Each known failure reason gets its own message. Undefined and any unlisted result
            ' share the same text and are both logged with errMsg.
            Select Case result

                Case deleteFileInfo.FileDoesNotExist
                    lblErrMsg.Text = "The file you are trying to delete does not exists."

                Case deleteFileInfo.NotEnoughPermission
                    lblErrMsg.Text = "Delete failed, you do not have enough permission to delete this file."

                Case deleteFileInfo.ParentDirDoesNotExist
                    lblErrMsg.Text = "Delete failed, the folder '<b>" + Me.ViewState("DirectoryPath") + "</b>' does not exist."

                Case deleteFileInfo.Undefined
                    lblErrMsg.Text = "Delete failed, error returned was '" & errMsg & "'. Please try again."
                    ModuleLog(errMsg, SeverityLvl.ErrorNotify, False, False)

                Case Else
                    lblErrMsg.Text = "Delete failed, error returned was '" & errMsg & "'. Please try again."
                    ModuleLog(errMsg, SeverityLvl.ErrorNotify, False, False)

            End Select

            ' After any failure, only the error panel stays visible.
            dvDelete.Visible = False
            dvOk.Visible = False
            dvError.Visible = True

        End If

    End Sub

End Class
