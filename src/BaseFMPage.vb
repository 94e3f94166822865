Imports Telerik.Web.UI
Imports System
Imports System.Security.Principal
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls


''' <summary>
''' Base class for the file manager pages: any exception left unhandled by a derived page is logged
''' here, and the user is then sent to the error page.
''' </summary>
Public Class BaseFMPage
    Inherits System.Web.UI.Page

    Private Sub Page_Error(sender As Object, e As EventArgs) Handles Me.Error

        ' Server.GetLastError returns the exception that raised the page's Error event.
        Dim ex As Exception = Server.GetLastError()

        Dim source As String = "BaseFMPage in iFileManager"
        ' id1 is the identity of the web user making the request, and id2 is the Windows account
        ' the process is running under, so the log shows both.
        Dim id1 As String = User.Identity.Name.ToString
        Dim id2 As String = WindowsIdentity.GetCurrent.Name.ToString
        Dim message As String = "An unhandled exception was caught by " + source + ": " + vbCrLf + vbTab + "[Source]=" + ex.Source + vbCrLf + vbTab + "[ID1 / ID2]=" + id1 + " / " + id2 + vbCrLf + vbTab + "[Message]=" + ex.Message + vbCrLf + vbTab + "[StackTrace]=" + ex.StackTrace
        ModuleLog(message, SeverityLvl.ErrorNotify, False, False)

        ' Redirecting replaces the failed page's output with the error page.
        Response.Redirect("error.aspx")

    End Sub

End Class
