''' <summary>
''' A two-level tree (departments and their users) whose nodes carry a tick drawn from the state
''' image list, indexed by CheckBoxState. A click on a tick sets the node and its users, and the
''' department shows Indeterminate while only some of its users are ticked. SetTreeNodeState
''' changes one node only.
''' </summary>
Friend Class TriStateTreeView
    Inherits TreeView

    Public Sub New(ByVal stateImages As ImageList)
        MyBase.New()
        StateImageList = stateImages
        ' The form disposes its image lists before its controls; Mono still repaints a node while
        ' the tree loses focus, so the tree lets go of a list that is gone.
        AddHandler stateImages.Disposed, Sub() StateImageList = Nothing
    End Sub

    Public Sub AddTreeNode(ByVal groupName As String, ByVal name As String, ByVal userId As Long, ByVal key As String,
                           ByVal groupImageIndex As Integer, ByVal userImageIndex As Integer,
                           ByVal groupState As CheckBoxState, ByVal userState As CheckBoxState,
                           ByVal groupFont As Font, ByVal userFont As Font)
        Dim group As TreeNode = Nodes(groupName)
        If group Is Nothing Then
            group = Nodes.Add(groupName, groupName, groupImageIndex, groupImageIndex)
            group.NodeFont = groupFont
            SetTreeNodeState(group, groupState)
        End If
        Dim user As TreeNode = group.Nodes.Add(key, name, userImageIndex, userImageIndex)
        user.NodeFont = userFont
        user.Tag = userId
        SetTreeNodeState(user, userState)
    End Sub

    Public Function GetTreeNodeState(ByVal node As TreeNode) As CheckBoxState
        Return CType(Math.Max(node.StateImageIndex, 0), CheckBoxState)
    End Function

    Public Sub SetTreeNodeState(ByVal node As TreeNode, ByVal state As CheckBoxState)
        node.StateImageIndex = CInt(state)
    End Sub

    Public Sub ClearNotes()
        Nodes.Clear()
    End Sub

    Protected Overrides Sub OnNodeMouseClick(ByVal e As TreeNodeMouseClickEventArgs)
        MyBase.OnNodeMouseClick(e)
        If e.Button <> MouseButtons.Left OrElse HitTest(e.Location).Location <> TreeViewHitTestLocations.StateImage Then Return
        Dim state As CheckBoxState = If(GetTreeNodeState(e.Node) = CheckBoxState.Checked, CheckBoxState.Unchecked, CheckBoxState.Checked)
        SetTreeNodeState(e.Node, state)
        For Each child As TreeNode In e.Node.Nodes
            SetTreeNodeState(child, state)
        Next
        Dim group As TreeNode = e.Node.Parent
        If group IsNot Nothing Then
            Dim ticked As Integer = group.Nodes.Cast(Of TreeNode)().Count(Function(n) GetTreeNodeState(n) = CheckBoxState.Checked)
            SetTreeNodeState(group, If(ticked = 0, CheckBoxState.Unchecked, If(ticked = group.Nodes.Count, CheckBoxState.Checked, CheckBoxState.Indeterminate)))
        End If
    End Sub

End Class
