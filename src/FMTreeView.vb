Imports System.Data.SqlClient
Imports System.IO
Imports System.Web

Friend Module FMTreeView
    ''' <summary>
    ''' Empties the tree and sets NodeClick as the client-side handler run after a node is clicked,
    ''' so GenRoot can then add a single root node at index 0.
    ''' </summary>
    Friend Sub InitTreeView(ByVal RTV As Telerik.WebControls.RadTreeView)
        With RTV
            .Nodes.Clear()
            .AfterClientClick = "NodeClick"
        End With
    End Sub

    ''' <summary>
    ''' Adds the root node for one file-manager root, named from tblFMRoots, so that GenLayer and
    ''' BuildPath have a starting node.
    ''' </summary>
    Friend Sub GenRoot(ByRef RTV As Telerik.WebControls.RadTreeView, ByVal RootID As String)
        Dim NewNode As Telerik.WebControls.RadTreeNode
        Dim ImageURL As String
        Dim RootName As String
        ' Val turns RootID into a number, so a non-numeric id becomes 0 in the query; when no row
        ' is found, NZStr leaves the node name empty.
        Dim Sql As String = "SELECT RootName FROM tblFMRoots WHERE RootID=" & Val(RootID)
        RootName = NZStr(modData.ExecSQLScalar(Sql, 240, False, ""), "")
        ImageURL = getFileIcon("root", True)

        ' The node value is RootID, a pipe, then a directory path; the root's path part is empty,
        ' e.g. "7|", so GenLayer on it lists folders whose ParentDir is ''.
        NewNode = New Telerik.WebControls.RadTreeNode(RootName, RootID & "|")
        NewNode.ImageUrl = ImageURL
        NewNode.CssClassSelect = "selectedItem"

        RTV.Nodes.Add(NewNode)
        NewNode = Nothing
    End Sub

    ''' <summary>
    ''' Fills ParentNode's children from the folders whose ParentDir is the node's path, adding
    ''' missing nodes and removing ones no longer listed; returns True only when the query yields
    ''' rows, and any runtime error jumps to the label with the result still False.
    ''' </summary>
    Friend Function GenLayer(ByRef ParentNode As Telerik.WebControls.RadTreeNode) As Boolean
        On Error GoTo GenLayerError
        ' A value without a pipe makes Arr(1) fail, which goes to the error label and returns
        ' False.
        Dim Arr() As String = ParentNode.Value.Split("|")
        Dim RootID As String = Arr(0)
        Dim ParentID As String = Arr(1)

        'hide the hidden folder from the tree
        Dim HiddenRecipStr As String = " AND " & Replace(HttpContext.Current.Session("RecipientString"), "Target", "P.Target")

        ' Name is the text after the last backslash, e.g. "\Docs\2020" reversed is "0202\scoD\",
        ' CHARINDEX gives 5, so RIGHT takes 4 characters, "2020"; HaveChild is 1 when another row
        ' in the same root lists this path as its ParentDir.
        Dim Sql As String = "SELECT DISTINCT RIGHT(P.DirectoryPath,CHARINDEX('\',REVERSE(P.DirectoryPath))-1) AS Name," & _
                            " P.DirectoryPath, CASE WHEN C.DirectoryPath IS NULL THEN 0" & _
                            "	ELSE 1 END AS HaveChild" & _
                            " FROM tblFMDirectoriesPermission P LEFT OUTER JOIN" & _
                            " (SELECT DISTINCT P.DirectoryPath FROM tblFMDirectoriesPermission P INNER JOIN" & _
                            "	tblFMDirectoriesPermission C ON P.RootID = C.RootID AND C.RootID=" & Val(RootID) & _
                            " AND P.DirectoryPath != '' AND C.ParentDir=P.DirectoryPath" & _
                            " AND P.ParentDir=" & SQLQuotes(ParentID, DBType.DBStringN) & HiddenRecipStr & _
                            " AND P.DirectoryPath <> C.DirectoryPath) C ON P.DirectoryPath = C.DirectoryPath" & _
                            " WHERE P.RootID=" & Val(RootID) & " AND P.DirectoryPath != ''" & _
                            " AND P.ParentDir=" & SQLQuotes(ParentID, DBType.DBStringN) & HiddenRecipStr & " ORDER BY Name"
        Dim DT As DataTable
        DT = Nothing
        Dim ImageURL As String
        ImageURL = getFileIcon("folder", True)

        ' When no rows come back the pruning pass below is skipped as well, so existing children
        ' are left as they were.
        If modData.ExecSQLDR(Sql, DT, 240, False, "") > 0 Then
            ParentNode.Expanded = True
            For Each DR As DataRow In DT.Rows
                ' The lookup by value keeps a layer from being added twice when GenLayer runs
                ' again on a node that already has children, as BuildPath can do.
                If ParentNode.Nodes.FindNodeByValue(RootID & "|" & NZStr(DR("DirectoryPath"), "")) Is Nothing Then
                    Dim NewNode As New Telerik.WebControls.RadTreeNode(NZStr(DR("Name"), ""), RootID & "|" & NZStr(DR("DirectoryPath"), ""))
                    ' Only folders with children get server-side expansion, so leaf folders show
                    ' no expander and cause no round trip.
                    If NZInt(DR("HaveChild"), 0) > 0 Then
                        NewNode.ExpandMode = Telerik.WebControls.ExpandMode.ServerSide
                    End If
                    NewNode.ImageUrl = ImageURL
                    NewNode.CssClassSelect = "selectedItem"

                    ParentNode.Nodes.Add(NewNode)
                    NewNode = Nothing
                End If
            Next

            ' Walking backwards lets Remove drop a node without shifting the indexes still to be
            ' visited; any child whose path is absent from DT, such as a folder now filtered out,
            ' is removed.
            For NodeIndex As Integer = ParentNode.Nodes.Count - 1 To 0 Step -1
                Dim Node As Telerik.WebControls.RadTreeNode = ParentNode.Nodes(NodeIndex)
                If DT.Select("DirectoryPath = " & SQLQuotes(Node.Value.Split("|")(1), DBType.DBString)).Length = 0 Then
                    ParentNode.Nodes.Remove(Node)
                End If
            Next

            GenLayer = True
        Else
            GenLayer = False
        End If

GenLayerError:
        Arr = Nothing
        DT = Nothing
    End Function

    ''' <summary>
    ''' Opens the tree down to Path one segment at a time, generating each missing layer, then
    ''' selects the last node and returns its ClientID; RTV must already hold the root node at index
    ''' 0.
    ''' </summary>
    Friend Function BuildPath(ByRef RTV As Telerik.WebControls.RadTreeView, ByVal RootID As String, ByVal Path As String) As String
        On Error GoTo BuildPathError
        Dim Node As Telerik.WebControls.RadTreeNode
        Dim Item As String
        Dim CurPath As String

        Node = RTV.Nodes.Item(0)
        CurPath = String.Empty

        ' Empty segments, such as the one before a leading backslash, are skipped; for "\A\B"
        ' CurPath becomes "\A" then "\A\B", matching the node values GenLayer builds.
        For Each Item In Path.Split("\")
            If Len(Item) > 0 Then
                CurPath &= "\" & Item
                ' A layer is generated only when the next segment's node is absent, and the node
                ' is expanded so the branch renders open.
                If Node.Nodes.FindNodeByValue(RootID & "|" & CurPath) Is Nothing Then
                    GenLayer(Node)
                    Node.Expanded = True
                End If
                ' If the segment is still not found, Node becomes Nothing and the next access
                ' errors into the label, so the function returns Nothing.
                Node = Node.Nodes.FindNodeByValue(RootID & "|" & CurPath)
            End If
        Next
        ' An empty Path never enters the loop, so the root node itself is selected and its
        ' ClientID returned.
        Node.Selected = True
        BuildPath = Node.ClientID
BuildPathError:
        Node = Nothing
    End Function

End Module
