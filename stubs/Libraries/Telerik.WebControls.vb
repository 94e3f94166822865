' Stand-in for the tree view of the Telerik.WebControls library (RadTreeView, RadTreeNode).
' Renders the nodes as nested lists, keeps them in view state, raises NodeExpand on the server for
' ServerSide nodes (a postback with __EVENTARGUMENT = the node's Value) and calls the
' AfterClientClick function with the node ({Text, Value, ClientID}) when a node is clicked.
Namespace Telerik.WebControls

    Public Enum ExpandMode
        ClientSide
        ServerSide
    End Enum

    Public Class RadTreeNodeEventArgs
        Inherits EventArgs
        Public NodeClicked As RadTreeNode
        Public Sub New(ByVal node As RadTreeNode)
            NodeClicked = node
        End Sub
    End Class

    Public Class RadTreeNode
        Public Text As String
        Public Value As String
        Public ImageUrl As String
        Public CssClassSelect As String
        Public ExpandMode As ExpandMode = ExpandMode.ClientSide
        Public Expanded As Boolean
        Public Selected As Boolean
        Public Parent As RadTreeNode
        Friend TreeView As RadTreeView
        Public ReadOnly Nodes As RadTreeNodeCollection

        Public Sub New(ByVal text As String, ByVal value As String)
            Me.Text = text
            Me.Value = value
            Nodes = New RadTreeNodeCollection(Me)
        End Sub

        ''' <summary>Position path from the top, e.g. "0_2_1".</summary>
        Public ReadOnly Property Index As String
            Get
                Dim siblings As RadTreeNodeCollection = If(Parent Is Nothing, TreeView.Nodes, Parent.Nodes)
                Dim own As String = CStr(siblings.IndexOf(Me))
                Return If(Parent Is Nothing, own, Parent.Index & "_" & own)
            End Get
        End Property

        Public ReadOnly Property ClientID As String
            Get
                Return Root.TreeView.ClientID & "_" & Index
            End Get
        End Property

        Private ReadOnly Property Root As RadTreeNode
            Get
                Return If(Parent Is Nothing, Me, Parent.Root)
            End Get
        End Property

        ''' <summary>The node and its children as view state (object arrays of plain values).</summary>
        Friend Function SaveState() As Object
            Dim children(Nodes.Count - 1) As Object
            For i As Integer = 0 To Nodes.Count - 1
                children(i) = Nodes(i).SaveState()
            Next
            Return New Object() {Text, Value, ImageUrl, CssClassSelect, CInt(ExpandMode), Expanded, Selected, children}
        End Function

        Friend Shared Function FromState(ByVal state As Object) As RadTreeNode
            Dim a() As Object = CType(state, Object())
            Dim node As New RadTreeNode(CStr(a(0)), CStr(a(1))) With {
                .ImageUrl = CStr(a(2)), .CssClassSelect = CStr(a(3)), .ExpandMode = CType(CInt(a(4)), ExpandMode),
                .Expanded = CBool(a(5)), .Selected = CBool(a(6))}
            For Each child As Object In CType(a(7), Object())
                node.Nodes.Add(FromState(child))
            Next
            Return node
        End Function
    End Class

    Public Class RadTreeNodeCollection
        Inherits System.Collections.ObjectModel.Collection(Of RadTreeNode)
        Private ReadOnly _owner As RadTreeNode
        Friend TreeView As RadTreeView

        Friend Sub New(ByVal owner As RadTreeNode)
            _owner = owner
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As RadTreeNode)
            item.Parent = _owner
            item.TreeView = TreeView
            MyBase.InsertItem(index, item)
        End Sub

        ''' <summary>The node with this value among these nodes and below them, or Nothing.</summary>
        Public Function FindNodeByValue(ByVal value As String) As RadTreeNode
            For Each n As RadTreeNode In Me
                If n.Value = value Then Return n
            Next
            For Each n As RadTreeNode In Me
                Dim found As RadTreeNode = n.Nodes.FindNodeByValue(value)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function
    End Class

    Public Class RadTreeView
        Inherits WebControl
        Implements IPostBackEventHandler

        Public ReadOnly Nodes As New RadTreeNodeCollection(Nothing)
        Public AfterClientClick As String
        ''' <summary>
        ''' NodeExpand is the only server event in this stub. Telerik's tree view also raises
        ''' others, such as NodeClick, which this stub does not have.
        ''' </summary>
        Public Event NodeExpand As EventHandler(Of RadTreeNodeEventArgs)

        Public Sub New()
            Nodes.TreeView = Me
        End Sub

        Protected Overridable Sub OnNodeExpand(ByVal e As RadTreeNodeEventArgs)
            RaiseEvent NodeExpand(Me, e)
        End Sub

        ''' <summary>__EVENTARGUMENT names the node by its Value; a ServerSide node raises NodeExpand.</summary>
        Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            Dim node As RadTreeNode = Nodes.FindNodeByValue(eventArgument)
            If node IsNot Nothing AndAlso node.ExpandMode = ExpandMode.ServerSide Then
                node.Expanded = True
                OnNodeExpand(New RadTreeNodeEventArgs(node))
            End If
        End Sub

        Protected Overrides Function SaveViewState() As Object
            Dim roots(Nodes.Count - 1) As Object
            For i As Integer = 0 To Nodes.Count - 1
                roots(i) = Nodes(i).SaveState()
            Next
            Return New Object() {MyBase.SaveViewState(), AfterClientClick, roots}
        End Function

        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            Dim a() As Object = CType(savedState, Object())
            MyBase.LoadViewState(a(0))
            AfterClientClick = CStr(a(1))
            Nodes.Clear()
            For Each root As Object In CType(a(2), Object())
                Nodes.Add(RadTreeNode.FromState(root))
            Next
        End Sub

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            Page.ClientScript.GetPostBackEventReference(Me, "") ' registers __doPostBack and its hidden fields
            Page.ClientScript.RegisterClientScriptBlock(GetType(RadTreeView), "RadTreeView",
                "function RadTreeView_Toggle(id) { var ul = document.getElementById(id + '_children'); if (ul) ul.style.display = ul.style.display == 'none' ? '' : 'none'; return false; }" & vbCrLf &
                "function RadTreeView_Click(el, handler, css) {" &
                " var old = document.querySelectorAll('span[data-radselected]');" &
                " for (var i = 0; i < old.length; i++) { old[i].className = ''; old[i].removeAttribute('data-radselected'); }" &
                " el.className = css || ''; el.setAttribute('data-radselected', '1');" &
                " var node = { Text: el.getAttribute('data-text'), Value: el.getAttribute('data-value'), ClientID: el.parentNode.id };" &
                " if (handler && typeof window[handler] == 'function') window[handler](node);" &
                " return false; }", True)
        End Sub

        ''' <summary>
        ''' Renders plain nested lists with a small inline toggle and click script, and has no
        ''' skins, images folder or client-side library, unlike Telerik's tree view, which renders
        ''' its own skinned markup and loads its own client script.
        ''' </summary>
        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<div id=""" & ClientID & """>")
            RenderNodes(writer, Nodes, True, "")
            writer.Write("</div>")
        End Sub

        Private Sub RenderNodes(writer As HtmlTextWriter, nodes As RadTreeNodeCollection, visible As Boolean, id As String)
            If nodes.Count = 0 Then Return
            writer.Write("<ul" & If(id = "", "", " id=""" & id & "_children""") & If(visible, "", " style=""display:none""") & ">")
            For Each node As RadTreeNode In nodes
                Dim nodeID As String = node.ClientID
                writer.Write("<li id=""" & nodeID & """>")
                If node.Nodes.Count > 0 Then
                    writer.Write("<a href=""#"" onclick=""return RadTreeView_Toggle('" & nodeID & "');"">" & If(node.Expanded, "-", "+") & "</a> ")
                ElseIf node.ExpandMode = ExpandMode.ServerSide Then
                    writer.Write("<a href=""" & HttpUtility.HtmlAttributeEncode("javascript:__doPostBack('" & UniqueID & "','" & HttpUtility.JavaScriptStringEncode(node.Value) & "')") & """>+</a> ")
                End If
                If Not String.IsNullOrEmpty(node.ImageUrl) Then writer.Write("<img src=""" & HttpUtility.HtmlAttributeEncode(node.ImageUrl) & """ alt="""" /> ")
                writer.Write("<span data-value=""" & HttpUtility.HtmlAttributeEncode(node.Value) & """ data-text=""" & HttpUtility.HtmlAttributeEncode(node.Text) & """" &
                             If(node.Selected, " class=""" & HttpUtility.HtmlAttributeEncode(node.CssClassSelect) & """ data-radselected=""1""", "") &
                             " onclick=""return RadTreeView_Click(this, '" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(AfterClientClick)) & "', '" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(node.CssClassSelect)) & "');"">" &
                             HttpUtility.HtmlEncode(node.Text) & "</span>")
                RenderNodes(writer, node.Nodes, node.Expanded, nodeID)
                writer.Write("</li>")
            Next
            writer.Write("</ul>")
        End Sub
    End Class

End Namespace
