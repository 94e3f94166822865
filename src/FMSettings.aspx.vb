' Loads three AppSettings rows from tblFMLookup into text boxes on the first request and writes
' them back as one batch of UPDATE statements when OK is clicked. It then has modFMCore refresh
' its root caption, temp directory and indexer values. The indexer box maps to the LinkedServerID
' key.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports BizCubeMain.modData


Public Class FMSettings
    Inherits BaseFMPage

    Protected WithEvents Form1 As HtmlForm
    Protected WithEvents lblCurrDir As Label
    Protected WithEvents lblMsg As Label
    Protected WithEvents txtTempDir As TextBox
    Protected WithEvents txtPanelLabelText As TextBox
    Protected WithEvents txtRootLabelText As TextBox
    Protected WithEvents txtIndexerID As TextBox
    Protected WithEvents btnOk As Button
    Protected WithEvents btnRevert As Button
    Protected btnRootPermissions As IGWebAppSecure.RedirectButton
    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles MyBase.Init
        '
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        '
        InitializeComponent()
    End Sub

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The boxes are filled only on the first request so that, on postback, they keep what the
        ' user typed and btnOk_Click saves those values rather than the stored ones.
        If Not Me.Page.IsPostBack Then
            initForm()
        End If
    End Sub

    Private Sub initForm()
        Dim sSQL As String
        sSQL = "SELECT LookupKey, Description FROM tblFMLookup WHERE LookupCat='AppSettings'"
        Dim dt As New DataTable
        If ExecSQLDR(sSQL, dt, 240, False, "") > 0 Then
            ' Rows whose key matches none of the three are ignored. If a key appears twice, the
            ' later row wins because each match overwrites the box. With no rows, the boxes keep
            ' whatever text they already had.
            For Each dr As DataRow In dt.Rows
                If NZStr(dr.Item("LookupKey"), "") = "TempDir" Then
                    Me.txtTempDir.Text = NZStr(dr.Item("Description"), "")
                End If
                If NZStr(dr.Item("LookupKey"), "") = "PanelLabelText" Then
                    Me.txtPanelLabelText.Text = NZStr(dr.Item("Description"), "")
                End If
                If NZStr(dr.Item("LookupKey"), "") = "LinkedServerID" Then
                    Me.txtIndexerID.Text = NZStr(dr.Item("Description"), "")
                End If
            Next
        End If
    End Sub


    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        Dim sSQL As String
        ' An UPDATE only changes an existing row, so a setting missing from the table is not
        ' created here. All three statements are sent in a single call.
        sSQL = "UPDATE tblFMLookup SET Description =" & SQLQuotes(NZStr(Me.txtTempDir.Text, ""), DBType.DBStringN) & " WHERE LookupKey='TempDir' AND LookupCat='AppSettings'; "
        sSQL &= "UPDATE tblFMLookup SET Description =" & SQLQuotes(NZStr(Me.txtPanelLabelText.Text, ""), DBType.DBStringN) & " WHERE LookupKey='PanelLabelText' AND LookupCat='AppSettings'; "
        sSQL &= "UPDATE tblFMLookup SET Description =" & SQLQuotes(NZStr(Me.txtIndexerID.Text, ""), DBType.DBStringN) & " WHERE LookupKey='LinkedServerID' AND LookupCat='AppSettings';"
        ' A positive return is the only success signal. After a success the boxes are reloaded
        ' from the table, so they show what was actually stored.
        If NZInt(ExecSQLNonQuery(sSQL, 240, False, ""), 0) > 0 Then
            Me.lblMsg.Text = "Settings updated successfully."
            initForm()
        Else
            Me.lblMsg.Text = "Some errors occured."
        End If
        ' These refresh calls run whether or not the update succeeded.
        modFMCore.GetRootCaption(-1)
        modFMCore.GetTempDir("", True)
        modFMCore.GetIndexerID(True)
    End Sub

End Class
