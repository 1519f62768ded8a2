' Stand-in for the third-party CodersLab multi-select TreeView, which no package registry serves.
' It is written from the program's own calls only: a Windows Forms TreeView whose SelectedNodes
' hold several nodes of one root branch (Ctrl-click adds or removes a node, Shift-click adds the
' visible range from the last clicked node), shown in SelectionBackColor, and whose ItemDrag hands
' over the selected nodes as a NodesCollection.
Namespace Global.CodersLab.Windows.Controls

    Public Enum TreeViewSelectionMode
        SingleSelect
        MultiSelect
        MultiSelectSameRootBranch
    End Enum

    Public Class NodesCollection
        Inherits System.Collections.CollectionBase

        Friend Owner As TreeView

        Public Function Add(ByVal Node As System.Windows.Forms.TreeNode) As Integer
            If List.Contains(Node) Then Return List.IndexOf(Node)
            Return List.Add(Node)
        End Function

        Public Sub Remove(ByVal Node As System.Windows.Forms.TreeNode)
            If List.Contains(Node) Then List.Remove(Node)
        End Sub

        Public Function Contains(ByVal Node As System.Windows.Forms.TreeNode) As Boolean
            Return List.Contains(Node)
        End Function

        Default Public ReadOnly Property Item(ByVal Index As Integer) As System.Windows.Forms.TreeNode
            Get
                Return CType(List(Index), System.Windows.Forms.TreeNode)
            End Get
        End Property

        Protected Overrides Sub OnInsertComplete(ByVal Index As Integer, ByVal Value As Object)
            If Owner IsNot Nothing Then Owner.PaintNode(CType(Value, System.Windows.Forms.TreeNode), True)
        End Sub

        Protected Overrides Sub OnRemoveComplete(ByVal Index As Integer, ByVal Value As Object)
            If Owner IsNot Nothing Then Owner.PaintNode(CType(Value, System.Windows.Forms.TreeNode), False)
        End Sub

        Protected Overrides Sub OnClear()
            If Owner IsNot Nothing Then
                For Each Node As System.Windows.Forms.TreeNode In List
                    Owner.PaintNode(Node, False)
                Next
            End If
        End Sub
    End Class

    Public Class TreeView
        Inherits System.Windows.Forms.TreeView

        Private ReadOnly _selectedNodes As New NodesCollection
        Private _anchor As System.Windows.Forms.TreeNode

        Public Sub New()
            _selectedNodes.Owner = Me
            ' Mono leaves a hidden selection unpainted, which hides its light text on the white.
            HideSelection = False
        End Sub

        Public Property SelectionMode As TreeViewSelectionMode = TreeViewSelectionMode.MultiSelectSameRootBranch
        Public Property SelectionBackColor As System.Drawing.Color = System.Drawing.SystemColors.Highlight

        Public ReadOnly Property SelectedNodes As NodesCollection
            Get
                Return _selectedNodes
            End Get
        End Property

        Friend Sub PaintNode(ByVal Node As System.Windows.Forms.TreeNode, ByVal Selected As Boolean)
            ' Downloads change the selection from the connection thread: painted on the tree's thread.
            If InvokeRequired Then Invoke(New System.Windows.Forms.MethodInvoker(Sub() PaintNode(Node, Selected))) : Exit Sub
            If Selected Then
                Node.BackColor = SelectionBackColor
                Node.ForeColor = System.Drawing.SystemColors.HighlightText
            Else
                Node.BackColor = System.Drawing.Color.Empty
                Node.ForeColor = System.Drawing.Color.Empty
            End If
        End Sub

        Private Shared Function RootOf(ByVal Node As System.Windows.Forms.TreeNode) As System.Windows.Forms.TreeNode
            While Node.Parent IsNot Nothing
                Node = Node.Parent
            End While
            Return Node
        End Function

        Private Function SameBranch(ByVal Node As System.Windows.Forms.TreeNode) As Boolean
            If SelectionMode <> TreeViewSelectionMode.MultiSelectSameRootBranch Then Return True
            For Each Selected As System.Windows.Forms.TreeNode In _selectedNodes
                If RootOf(Selected) IsNot RootOf(Node) Then Return False
            Next
            Return True
        End Function

        ' Mono selects a clicked node only as the button is released, after MouseClick: the node is
        ' taken into SelectedNodes on MouseDown (a plain press on a selected node keeps the selection
        ' for a drag until the click), before the program's handlers run.
        Private _clicked As System.Windows.Forms.TreeNode

        Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
            Dim Hit As System.Windows.Forms.TreeViewHitTestInfo = HitTest(e.Location)
            _clicked = If(e.Button = System.Windows.Forms.MouseButtons.Left AndAlso (Hit.Location = System.Windows.Forms.TreeViewHitTestLocations.Label OrElse Hit.Location = System.Windows.Forms.TreeViewHitTestLocations.Image), Hit.Node, Nothing)
            If _clicked IsNot Nothing AndAlso (ModifierKeys <> System.Windows.Forms.Keys.None OrElse Not _selectedNodes.Contains(_clicked)) Then Pick(_clicked)
            MyBase.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnMouseClick(ByVal e As System.Windows.Forms.MouseEventArgs)
            If _clicked IsNot Nothing AndAlso ModifierKeys = System.Windows.Forms.Keys.None Then Pick(_clicked)
            MyBase.OnMouseClick(e)
        End Sub

        Protected Overrides Sub OnBeforeSelect(ByVal e As System.Windows.Forms.TreeViewCancelEventArgs)
            If e.Action <> System.Windows.Forms.TreeViewAction.ByMouse OrElse e.Node IsNot _clicked Then Pick(e.Node)
            If Not _selectedNodes.Contains(e.Node) Then e.Cancel = True : Return
            MyBase.OnBeforeSelect(e)
        End Sub

        Private Sub Pick(ByVal Clicked As System.Windows.Forms.TreeNode)
            Dim Keys As System.Windows.Forms.Keys = System.Windows.Forms.Control.ModifierKeys
            Dim Multi As Boolean = SelectionMode <> TreeViewSelectionMode.SingleSelect AndAlso SameBranch(Clicked)
            If Multi AndAlso (Keys And System.Windows.Forms.Keys.Control) <> 0 Then
                If _selectedNodes.Contains(Clicked) Then
                    _selectedNodes.Remove(Clicked)
                    Return
                End If
                _selectedNodes.Add(Clicked)
            ElseIf Multi AndAlso (Keys And System.Windows.Forms.Keys.Shift) <> 0 AndAlso _anchor IsNot Nothing AndAlso _anchor.TreeView Is Me Then
                _selectedNodes.Clear()
                Dim First As System.Windows.Forms.TreeNode = _anchor
                Dim Last As System.Windows.Forms.TreeNode = Clicked
                If First.Bounds.Y > Last.Bounds.Y Then
                    First = Clicked
                    Last = _anchor
                End If
                Dim Node As System.Windows.Forms.TreeNode = First
                While Node IsNot Nothing
                    If RootOf(Node) Is RootOf(Clicked) Then _selectedNodes.Add(Node)
                    If Node Is Last Then Exit While
                    Node = Node.NextVisibleNode
                End While
            Else
                _selectedNodes.Clear()
                _selectedNodes.Add(Clicked)
                _anchor = Clicked
            End If
        End Sub

        Protected Overrides Sub OnItemDrag(ByVal e As System.Windows.Forms.ItemDragEventArgs)
            Dim Dragged As System.Windows.Forms.TreeNode = TryCast(e.Item, System.Windows.Forms.TreeNode)
            If Dragged IsNot Nothing AndAlso Not _selectedNodes.Contains(Dragged) Then
                _selectedNodes.Clear()
                _selectedNodes.Add(Dragged)
            End If
            Dim Nodes As New NodesCollection
            For Each Node As System.Windows.Forms.TreeNode In _selectedNodes
                Nodes.Add(Node)
            Next
            MyBase.OnItemDrag(New System.Windows.Forms.ItemDragEventArgs(e.Button, Nodes))
        End Sub
    End Class

End Namespace
