Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.WebControls

Partial Public Class dirPickerWin
    Inherits System.Web.UI.Page

    Private RootID As Integer 'root and path to load at init time.
    Private Path As String 'root and path to load at init time.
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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If Not Page.IsPostBack Then

            ' When fullpath is given, it takes precedence over the separate RootID and path
            ' parameters.
            If IsNothing(Request.QueryString("fullpath")) Then

                If Not IsNothing(Request.QueryString("RootID")) Then RootID = NZInt(Request.QueryString("RootID"), 0)
                If Not IsNothing(Request.QueryString("path")) Then Path = Request.QueryString("path")

            Else
                Dim fullPath As String = Request.QueryString("fullpath")
                If fullPath = "" Then
                    RootID = 0
                    Path = ""
                Else
                    ' fullpath must hold exactly one colon, as root and path; a path that itself
                    ' contains a colon is rejected.
                    Dim parts As Array = fullPath.Split(":")
                    If parts.Length = 2 Then
                        RootID = GetRootID(parts(0)) 'root id
                        Path = parts(1)              'path
                    Else
                        ' Loading still continues after this, so the page renders with the default
                        ' root before the script closes it.
                        Page.RegisterStartupScript("close", "<script type=""text/javascript"">alert('Invalid path supplied.\n\nClosing...');closewindow();</script>")
                    End If
                End If
            End If

            hRoot.Value = RootID
            hPath.Value = Path

            'Build roots list
            initialiseRoots()

            'Build the correct tree
            initialiseTree()

            'set up the selection
            hLastSelID.Value = FMTreeView.BuildPath(FolderTree, hRoot.Value, hPath.Value)

        End If
    End Sub

#Region "Standard Methods"

    Private Sub initialiseRoots()
        'Poulate the roots drop list
        populateRootList(listRoots)
        ' The "-1" value marks the placeholder, and initialiseTree skips building a tree for it.
        If listRoots.Items.Count = 0 Then listRoots.Items.Add(New ListItem("You do not have enough permission to view any directories.", "-1"))
        ' With a single entry there is no choice to make, so the selector is hidden.
        If listRoots.Items.Count = 1 Then dvRootSelector.Attributes.Add("style", "visibility:hidden; position:absolute; x:-300px;")
        listRoots.SelectedIndex = 0
        ' A RootID that is not in the list leaves the first root selected.
        If Not IsNothing(listRoots.Items.FindByValue(RootID)) Then listRoots.SelectedIndex = listRoots.Items.IndexOf(listRoots.Items.FindByValue(RootID))

        ' hRoot follows the list, not the requested RootID, so it only ever holds a listed root.
        hRoot.Value = listRoots.SelectedValue
        hRootName.Value = listRoots.SelectedItem.Text

    End Sub

    Private Sub initialiseTree()
        If listRoots.SelectedValue <> "-1" Then
            FMTreeView.InitTreeView(FolderTree)
            FMTreeView.GenRoot(FolderTree, listRoots.SelectedValue)
            ' The root node's value is the root id followed by "|"; only its first level is loaded
            ' here.
            FMTreeView.GenLayer(FolderTree.Nodes.FindNodeByValue(listRoots.SelectedValue & "|"))
        End If
    End Sub

#End Region

#Region "Change directory root Code"

    Private Sub listRoots_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles listRoots.SelectedIndexChanged
        'Rebuild the tree with the new root
        loadRoot()
    End Sub

    Private Sub loadRoot()
        'load tree
        initialiseTree()
        hPath.Value = ""
        hRoot.Value = listRoots.SelectedValue
        hRootName.Value = listRoots.SelectedItem.Text
    End Sub

#End Region

    Private Sub FolderTree_NodeExpand(ByVal o As Object, ByVal e As RadTreeNodeEventArgs) Handles FolderTree.NodeExpand
        ' Child folders are loaded only when a node is expanded.
        FMTreeView.GenLayer(e.NodeClicked)
    End Sub

End Class
