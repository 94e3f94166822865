Public Class saveDefaultRoot
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If IsNothing(Request.QueryString("RootID")) = False Then
            'Check if the user has permission to the root:
            Dim rootId As Integer = NZInt(Request.QueryString("RootID"), 0)

            Dim rootCaption As String = ModFMCore.GetRootCaption(rootId)


            If haveDirectoryPermissions2(rootId, "", True, FMPermissions.Read, haveDirectoryPermissionInfo.Undefined, "") = True Then
                Response.Cookies("defaultRootId").Value = CStr(rootId)
                Response.Cookies("defaultRootId").Expires = Now.AddYears(1)

                Me.hMsg.Value = "'" & rootCaption & "' saved as default root."
            Else
                Me.hMsg.Value = "You do not have enough permission to view " & rootCaption
            End If

        End If
    End Sub

End Class
