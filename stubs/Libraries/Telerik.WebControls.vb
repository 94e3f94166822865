' Stand-in for the tree view of the Telerik.WebControls library (RadTreeView, RadTreeNode).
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
        Public ReadOnly Nodes As New RadTreeNodeCollection(Nothing)
        Public AfterClientClick As String
        Public Event NodeExpand As EventHandler(Of RadTreeNodeEventArgs)

        Public Sub New()
            Nodes.TreeView = Me
        End Sub

        Protected Overridable Sub OnNodeExpand(ByVal e As RadTreeNodeEventArgs)
            RaiseEvent NodeExpand(Me, e)
        End Sub
    End Class

End Namespace
