#Region " Imports "

Imports CodersLab.Windows.Controls
Imports ZedGraph
Imports System.IO
Imports System.Xml
Imports System.Text
Imports Microsoft.VisualBasic.FileSystem
Imports System.Math

#End Region

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Declarations "

#End Region

#Region " TreeView Double Click Event"

    Sub InsertNode(ByVal NewNode As TreeNode)

        Dim Extension As String = Path.GetExtension(NewNode.Name).ToUpper
        Dim RootFolder As TreeNode
        Dim Ext_Offset As Object
        Dim Index, Post_Ext As String
        Dim Nodes() As TreeNode
        Dim CurrentFolder As String

        'return if we already got the file
        Nodes = TreeView1.Nodes.Find(NewNode.Name, True)
        ' Any node anywhere in the tree with the same key means the file is already listed, so a
        ' duplicate is ignored.
        If Nodes.Length > 0 Then Exit Sub

        If Extension = ".TRC" Or Extension = ".SOR" Then
            'insert folder inside Trace Data root folder
            RootFolder = TreeView1.Nodes.Item(0)
        ElseIf Extension = ".OSA" Then
            'insert folder inside OSA Data root folder
            RootFolder = TreeView1.Nodes.Item(1)
        ElseIf Extension = ".LTS" Then
            'insert folder inside LTS Data root folder
            RootFolder = TreeView1.Nodes.Item(2)
        ElseIf Extension = "" Then
            ' With no extension, only names containing "New Folder" are accepted. Tabs 0 and 1 map
            ' to roots 0 and 1, and tab 3 maps to root 2, the same mapping the expand lock uses.
            If NewNode.Name.IndexOf("New Folder") = -1 Then Exit Sub
            If Tab_Control.SelectedIndex = 0 Then
                RootFolder = TreeView1.Nodes.Item(0)
            ElseIf Tab_Control.SelectedIndex = 1 Then
                RootFolder = TreeView1.Nodes.Item(1)
            ElseIf Tab_Control.SelectedIndex = 2 Then
                'return we can not add folders in LTS data
                Exit Sub
            ElseIf Tab_Control.SelectedIndex = 3 Then
                RootFolder = TreeView1.Nodes.Item(2)
            Else
                Exit Sub
            End If

        Else
            Exit Sub
        End If

        ' Skip the root path and its separator. Example: root "C:\Data" and file
        ' "C:\Data\A\B\x.trc" give offset 0 + 7 + 1 = 8 and Post_Ext "A\B\x.trc".
        If RootFolder.Name.Chars(RootFolder.Name.Length - 1) = Path.DirectorySeparatorChar Then
            Ext_Offset = NewNode.Name.IndexOf(RootFolder.Name) + RootFolder.Name.Length
        Else
            Ext_Offset = NewNode.Name.IndexOf(RootFolder.Name) + RootFolder.Name.Length + 1
        End If

        'get the string with the offset
        Post_Ext = NewNode.Name.Substring(Ext_Offset)

        'loop through file / folder string
        Do
            'if no more folders to parse.
            'this is our new folder entry
            If Post_Ext = NewNode.Text Then
                'add the file node
                NewNode = TreeView1.Invoke(New TreeViewNodesAddIndirect_Delegate(AddressOf TreeViewNodesAddIndirect), RootFolder, Path.GetFullPath(NewNode.Name), Path.GetFileName(NewNode.Name), 12)
                TreeView1.SelectedNodes.Clear()
                TreeView1.SelectedNodes.Add(NewNode)
                Exit Sub
            Else
                'get the offset of folder final chracter
                Index = Post_Ext.IndexOf(Path.DirectorySeparatorChar) + 1
                'get the string until the next folder
                CurrentFolder = Post_Ext.Substring(0, Index - 1)
                Post_Ext = Post_Ext.Substring(Index)
            End If

            'find the current subfolder
            Nodes = RootFolder.Nodes.Find(RootFolder.Name & Path.DirectorySeparatorChar & CurrentFolder, True)
            If Nodes.Length = 0 Then
                'add the folder node
                TreeView1.Invoke(New TreeViewNodesAddIndirect_Delegate(AddressOf TreeViewNodesAddIndirect), RootFolder, RootFolder.Name & Path.DirectorySeparatorChar & CurrentFolder, CurrentFolder, 10)
                Nodes = RootFolder.Nodes.Find(RootFolder.Name & Path.DirectorySeparatorChar & CurrentFolder, True)
                RootFolder = Nodes(0)
            ElseIf Nodes.Length = 1 Then
                'we found the child folder so
                'iterate through the folder loop again with new folder
                RootFolder = Nodes(0)
            Else
                'this occurs when HDD has failsed.
                HDDMonitor_Start()
                Exit Sub
            End If

        Loop

    End Sub

    Sub NodeMouseDoubleClick(ByVal sender As Object, ByVal e As TreeNodeMouseClickEventArgs) Handles TreeView1.NodeMouseDoubleClick

        ' The flag is true only while the tab handler below runs for a file node. It is cleared
        ' afterwards so later expand events do not see it.
        If IO.File.Exists(e.Node.Name) Then TreeNodeExpandByDoubleClick = True

        If Tab_Control.SelectedIndex = 0 Then
            OTDR_TreeViewDoubleClick()
        ElseIf Tab_Control.SelectedIndex = 1 Then
        ElseIf Tab_Control.SelectedIndex = 2 Then
        ElseIf Tab_Control.SelectedIndex = 3 Then
            LTS_TreeViewDoubleClick()
        End If

        TreeNodeExpandByDoubleClick = False

    End Sub

#End Region

#Region " TreeView Expand / Collapse Events "

    Sub TreeViewBeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles TreeView1.BeforeExpand, _
        TreeView1.BeforeCollapse

        TreeNodeExpandByDoubleClick = False

        If AllowExpandCollapseChange = True Then Exit Sub

        ' Each root may only expand or collapse while its own tab is shown, unless
        ' AllowExpandCollapseChange is set. All three roots must exist, because Nodes(2) is read
        ' on every expand or collapse.
        If e.Node.Equals(TreeView1.Nodes(0)) And Not Tab_Control.SelectedIndex = 0 Then
            e.Cancel = True
        End If

        If e.Node.Equals(TreeView1.Nodes(1)) And Not Tab_Control.SelectedIndex = 1 Then
            e.Cancel = True
        End If

        If e.Node.Equals(TreeView1.Nodes(2)) And Not Tab_Control.SelectedIndex = 3 Then
            e.Cancel = True
        End If

    End Sub

#End Region

#Region " TreeView Node Click Events "

    Sub TreeViewMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TreeView1.MouseClick

        Dim RootNode As String
        Dim Trace As TraceFile

        If Tab_Control.SelectedIndex = 0 Then
            'If OTDR Tab is selected

            If e.Button = MouseButtons.Left Then
                'show graph if file is selected that is not already showing

                'return if no node is selected
                If TreeView1.SelectedNodes.Count = 0 Then Exit Sub

                'return if directory is selected
                If IO.Directory.Exists(TreeView1.SelectedNodes.Item(0).Name) = True Then Exit Sub

                'return if selected node is not a file
                If IO.File.Exists(TreeView1.SelectedNodes.Item(0).Name) = False Then Exit Sub

                'return if trace was not loaded
                If PrimaryTrace Is Nothing Then Exit Sub

                'return if graph alrealdy shows the current selection
                Try
                    ' PrimaryTrace.Node may be unset. The error is ignored and the search below
                    ' still runs.
                    If TreeView1.SelectedNodes.Item(0).Name = PrimaryTrace.Node.Name Then Exit Sub
                Catch
                End Try

                'enable graph check in case we already have the trace
                RootNode = TreeView1.SelectedNodes.Item(0).Name

                ' Only traces already in LoadedTraces are switched to here; a file that is not
                ' loaded is left alone.
                For Each Trace In LoadedTraces
                    If Trace.Node.Name = RootNode Then
                        ChangePrimaryTrace(Trace)
                        OTDR_Graph.Refresh()
                        OTDR_Map.Refresh()
                        Exit Sub
                    End If
                Next

            ElseIf e.Button = MouseButtons.Right Then

            End If

        ElseIf Tab_Control.SelectedIndex = 3 Then
            'If LTS tab is selected

        End If

    End Sub

#End Region

#Region " TreeView Open / Closed Folder Events "

    Sub TreeViewOnExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterExpand

        If IO.Directory.Exists(e.Node.Name) Then
            ' Only nodes whose key is an existing directory change image, 11 when expanded and 10
            ' when collapsed.
            e.Node.ImageIndex = 11
            e.Node.SelectedImageIndex = 11
        End If

    End Sub

    Sub TreeViewOnCollapse(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterCollapse

        If IO.Directory.Exists(e.Node.Name) Then
            e.Node.ImageIndex = 10
            e.Node.SelectedImageIndex = 10
        End If

    End Sub

#End Region

#Region " TreeView KeyDown Event "

    Sub TreeViewOnKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TreeView1.KeyDown

        If e.KeyCode = Keys.Delete Then
            DeleteNode()
        ElseIf e.KeyCode = Keys.Enter Then
            OTDR_TreeViewDoubleClick()
        End If

    End Sub

#End Region

#Region " TreeView Afte Check Event "

    Sub TreeViewAfterCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterCheck

        'check or uncheck all child nodes when the user checks a folder
        If Not e.Action = TreeViewAction.Unknown And Not e.Node.Nodes.Count = 0 Then
            CheckAllChildNodes(e.Node, e.Node.Checked)
        End If

    End Sub

#End Region

#Region " AfterSelect Event "

    Sub TreeViewAfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterSelect

        If Tab_Control.SelectedIndex = 1 Then
            'OSA Tab is selected
            OSA_TreeViewAfterSelect()
        End If

        If Tab_Control.SelectedIndex = 3 Then
            'LTS Tab is selected
            LTS_TreeViewAfterSelect(e)
        End If

    End Sub

#End Region

#Region " Drag Drop Events "

    Sub TreeViewOnItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles TreeView1.ItemDrag
        'get the dragged object

        Dim Node As TreeNode
        Dim Nodes As NodesCollection = e.Item
        Dim Trace As TraceFile

        DragDropNodeList.Clear()

        'add all selected files to the drag drop list
        For Each Node In TreeView1.SelectedNodes
            ' Only existing files are listed, so dragged folders are never moved or opened on
            ' drop.
            If IO.File.Exists(Node.Name) = True Then DragDropNodeList.Add(Node)
        Next

        'redraw the selected trace will be removed off the screen
        'we will redraw it when draged / droped
        For Each Node In DragDropNodeList
            ' Dragged traces are taken off the graph first. A drop on the graph opens them again
            ' through OTDR_TreeViewDoubleClick.
            For Each Trace In LoadedTraces
                If Node.Equals(Trace.Node) Then UnloadTraceFromGraph(Trace)
            Next
        Next

        'start the drag drop operation
        DoDragDrop(e.Item, DragDropEffects.Move)

    End Sub

    Sub TreeView1_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles TreeView1.DragEnter

        ' Make sure the item that is being dragged is a node
        If e.Data.GetDataPresent("CodersLab.Windows.Controls.NodesCollection", True) = True Then
            ' Allow user to move
            e.Effect = DragDropEffects.Move
        Else
            ' Prevent User to move
            e.Effect = DragDropEffects.None
        End If

    End Sub

    Sub OTDR_Graph_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles OTDR_Graph.DragOver

        ' Make sure the item that is being dragged is a file
        If e.Data.GetDataPresent("CodersLab.Windows.Controls.NodesCollection", True) = True Then
            e.Effect = DragDropEffects.Move
        Else
            e.Effect = DragDropEffects.None
        End If

    End Sub

    Sub TreeView1_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles TreeView1.DragOver

        Dim tree As System.Windows.Forms.TreeView
        Dim p As System.Drawing.Point
        Dim node As System.Windows.Forms.TreeNode
        Dim Nodes As NodesCollection
        Dim ParentNode As System.Windows.Forms.TreeNode

        ' Make sure the item that is being dragged a node
        If e.Data.GetDataPresent("CodersLab.Windows.Controls.NodesCollection", True) = False Then Exit Sub

        ' The screen coordinates of the current mouse position
        Dim screenPosition = New System.Drawing.Point(e.X, e.Y)

        tree = CType(sender, System.Windows.Forms.TreeView)

        ' Convert the screen coordinates of the mouse to the tree local coordinates
        p = tree.PointToClient(screenPosition)

        ' Get the node that is below the current mouse coordinates
        node = TreeView1.GetNodeAt(p)

        ' No node below the mouse so nothing to drop on
        If node Is Nothing Then
            e.Effect = DragDropEffects.None
            Exit Sub
        End If

        ' Get the collection of nodes that is being dragged
        Nodes = e.Data.GetData("CodersLab.Windows.Controls.NodesCollection")

        ' Make sure we don't try to drop a node on one of the dragged nodes
        For Each n As System.Windows.Forms.TreeNode In Nodes
            If n Is node Then
                e.Effect = DragDropEffects.None
                Exit Sub
            End If
        Next

        'if items has been selected then get node under mouse cursor
        If TreeView1.SelectedNodes.Count = 1 And TreeView1.SelectedNodes.Item(0) Is node Then

        Else
            TreeView1.SelectedNodes.Clear()
            TreeView1.SelectedNodes.Add(node)
        End If

        ' Walk up from the hovered node to the top. If any ancestor is being dragged, the drop
        ' would put a folder inside its own subtree, so it is refused.
        While node IsNot Nothing

            For Each n As System.Windows.Forms.TreeNode In Nodes
                If n Is node Then
                    e.Effect = DragDropEffects.None
                    Exit Sub
                End If
            Next

            ' Move up to the parent node
            node = node.Parent
        End While

        ' Get the node that is below the current mouse coordinates
        node = TreeView1.GetNodeAt(p)
        ParentNode = node.Parent

        'user can hover over a file and drop the file in same folder
        If IO.Directory.Exists(node.Name) = False AndAlso (ParentNode Is Nothing OrElse IO.Directory.Exists(ParentNode.Name) = False) Then
            e.Effect = DragDropEffects.None
            Exit Sub
        End If

        ' If none of the dragged nodes have the node as a parent then
        ' it is a move all the dragged nodes to a new parent
        e.Effect = DragDropEffects.Move

    End Sub

    Sub OTDR_Graph_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles OTDR_Graph.DragDrop

        Dim Node As TreeNode

        If Not e.Data.GetDataPresent("CodersLab.Windows.Controls.NodesCollection", True) = True Then Exit Sub

        TreeView1.SuspendLayout()

        ' OTDR_TreeViewDoubleClick takes no argument, so each dragged file is made the only
        ' selection before it is called.
        For Each Node In DragDropNodeList
            TreeView1.SelectedNodes.Clear()
            TreeView1.SelectedNodes.Add(Node)
            OTDR_TreeViewDoubleClick()
        Next

        TreeView1.ResumeLayout()

    End Sub

    Sub TreeView1_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles TreeView1.DragDrop

        Dim Node As TreeNode
        Dim TargetNode As TreeNode
        Dim Filename As String

        If Not e.Data.GetDataPresent("CodersLab.Windows.Controls.NodesCollection", True) = True Then Exit Sub

        ' The target is the node that TreeView1_DragOver last made the sole selection while
        ' hovering. The drop relies on that selection, not on the mouse position.
        TargetNode = TreeView1.SelectedNodes.Item(0)

        ' Files are moved on disk only; no tree node is moved here. If the target is neither a
        ' folder nor a file inside one, the remaining files are not moved either.
        For Each Node In DragDropNodeList
            If IO.Directory.Exists(TargetNode.Name) Then
                'if we are hovering over folder directly
                Filename = TargetNode.Name & "\" & Node.Text
            ElseIf IO.Directory.Exists(TargetNode.Parent.Name) Then
                'if we are hovering over file in foldr
                Filename = TargetNode.Parent.Name & "\" & Node.Text
            Else
                Exit Sub
            End If

            'move file to new location
            Try
                ' File.Move throws when the destination exists or the source is gone. The error is
                ' shown and the loop goes on with the next file.
                File.Move(Node.Name, Filename)
            Catch ex As Exception
                MessageBox.Show("The file could not be moved: " & Node.Name & Chr(13) & Chr(10) & "System message follows:" & Chr(13) & Chr(10) & Chr(13) & Chr(10) & ex.Message, "Warning", MessageBoxButtons.OK)
            End Try

        Next
        Return

    End Sub

#End Region

#Region " Save / Load XML "

    Sub SaveTreeView(ByVal FileName As String)

        Try
            'declare the XML writer
            Dim XMLWrt As New XmlTextWriter(FileName, Encoding.UTF8)

            XMLWrt.WriteStartDocument()
            ' The save time is written as an XML comment, which LoadTreeView ignores.
            XMLWrt.WriteComment(Now.ToString)
            XMLWrt.WriteStartElement("TreeView")

            'write ech node
            Call SaveNodes(TreeView1.Nodes, XMLWrt)

            'close the element and close the writer
            XMLWrt.WriteEndElement()
            XMLWrt.Close()
        Catch
        End Try

    End Sub

    Sub SaveNodes(ByVal TreeNodes As TreeNodeCollection, ByVal TextWriter As XmlTextWriter)

        Dim Tnode As TreeNode

        For Each Tnode In TreeNodes

            ' These nodes and everything under them are not saved.
            If Tnode.Text = "[Scope Image]" Then
                Continue For
            End If

            If Tnode.Text = "[LTS Data]" Then
                Continue For
            End If

            'write node element
            TextWriter.WriteStartElement("Node")

            'write the treeview node attributes that will be saved
            TextWriter.WriteAttributeString("Text", Tnode.Text)
            TextWriter.WriteAttributeString("Name", Tnode.Name)

            'some images must be saved
            If Tnode.ImageIndex = 10 Or Tnode.ImageIndex = 11 Then
                TextWriter.WriteAttributeString("ImageIndex", 10.ToString)
            Else
                TextWriter.WriteAttributeString("ImageIndex", 12.ToString)
            End If

            ' The Tag is written as text and comes back from LoadTreeView as a string, whatever
            ' its original type.
            If Not Tnode.Tag = Nothing Then
                TextWriter.WriteAttributeString("Tag", Tnode.Tag.ToString)
            End If

            'check for child nodes, if so then repeat this function
            If Tnode.Nodes.Count > 0 Then
                ' Children are written inside the parent's element before it is closed, and
                ' LoadTreeView rebuilds the hierarchy from this nesting.
                Call SaveNodes(Tnode.Nodes, TextWriter)
            End If

            'close the node element
            TextWriter.WriteEndElement()

        Next

    End Sub

    Sub LoadTreeView(ByVal FileName As String)

        Dim reader As XmlTextReader
        Dim Node As TreeNode
        Dim AttCount As Integer
        Dim IsEmpty As Boolean
        Dim counter As Integer
        Dim SubCount As Integer

        'is no file then add the OTDR folders only
        If Not IO.File.Exists(FileName) Then
            'add default / root folder
            UpdateFileList()
            ' With no saved file, UpdateFileList builds the default root folders.
            Exit Sub
        End If

        'initalise the XMLtextreader object with our data FileName
        reader = New XmlTextReader(FileName)
        ' No external resources such as a DTD are resolved while reading the saved tree.
        reader.XmlResolver = Nothing
        Node = Nothing

        Try
            'begin the code for reading the XML data
            While (reader.Read())

                If reader.NodeType = XmlNodeType.Element And reader.Name = "Node" Then
                    'define the node that will be added to the treeview
                    Dim NewNode As TreeNode = New TreeNode
                    'get attributes of the node
                    IsEmpty = reader.IsEmptyElement
                    'declare the attribute and subattributes counters
                    AttCount = reader.AttributeCount
                    SubCount = 0
                    For counter = SubCount To AttCount - 1
                        'move to the attribute
                        reader.MoveToAttribute(counter)
                        'set the attributes for the node
                        SetAttributeValue(NewNode, reader.Name, reader.Value)

                    Next

                    NewNode.ToolTipText = NewNode.Name

                    'create sub nodes if it is not empty
                    If Not Node Is Nothing Then
                        'node is not empty
                        Node.Nodes.Add(NewNode)
                    Else
                        'it is an empty node
                        TreeView1.Nodes.Add(NewNode)
                    End If
                    'set node
                    If Not IsEmpty Then

                        Node = NewNode

                    End If

                ElseIf reader.NodeType = XmlNodeType.EndElement And reader.Name = "Node" Then
                    'go back to parent node if end node is found
                    'then start with the next node
                    Node = Node.Parent
                ElseIf reader.NodeType = XmlNodeType.None Then
                    'returns if the node is of type none
                    Exit Sub
                ElseIf reader.NodeType = XmlNodeType.Text Then
                    'add the text to the node
                    Node.Nodes.Add(reader.Value)
                ElseIf reader.NodeType = XmlNodeType.Comment Then
                    'do not bother doing anything
                End If
            End While

            Exit Sub

        Catch
            ' A malformed file, or an ImageIndex that Integer.Parse rejects, ends up here, and the
            ' default folders are rebuilt.
            UpdateFileList()

        Finally
            'close reader
            reader.Close()
            ' This runs on every exit from the Try, including the Exit Sub after a full read.
            TreeView1.SelectedNodes.Add(TreeView1.Nodes(0))
        End Try

    End Sub

    Sub SetAttributeValue(ByVal node As TreeNode, ByVal propertyName As String, ByVal value As String)

        If propertyName = "Text" Then
            node.Text = value
        ElseIf propertyName = "Name" Then
            node.Name = value
            node.ToolTipText = value
        ElseIf propertyName = "ImageIndex" Then
            ' Both indexes are set, so the node shows the same image whether selected or not. A
            ' later SelectedImageIndex attribute overrides this.
            node.ImageIndex = Integer.Parse(value)
            node.SelectedImageIndex = Integer.Parse(value)
        ElseIf propertyName = "SelectedImageIndex" Then
            node.SelectedImageIndex = Integer.Parse(value)
        ElseIf propertyName = "Tag" Then
            node.Tag = value
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Returns the top-level ancestor; a top-level node returns itself.
    ''' </summary>
    Function GetRootNode(ByVal ChildNode As TreeNode) As TreeNode

        If ChildNode.Parent Is Nothing Then Return ChildNode

        Return GetRootNode(ChildNode.Parent)

    End Function

End Class
