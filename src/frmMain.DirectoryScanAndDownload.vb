' Builds and refreshes the file tree shown in TreeView1, and saves trace records that arrive from
' an instrument over SerialPort1. AddDirectoryToTree walks a folder recursively and places each
' recognised file under one of four category parents. UpdateDirectory later brings a single folder
' node back in line with the disk, using the category of its root node. TestCurrentConnection2
' appends incoming serial bytes to the shared DataReceived buffer and hands them to
' ParseSerialInput, which looks for a "START" header and calls DownloadFiles2 to write the
' 8448-byte record into the folder chosen from the tree selection. Node keys hold full paths, so
' the disk checks use a node's Name as a path.
Option Explicit On
Imports System
Imports System.IO
Imports System.IO.Ports
Imports System.Xml
Imports Ionic.Zip.ZipFile
Imports System.Drawing.Printing
Imports ZedGraph


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Dim FileList As ArrayList

    ''' <summary>
    ''' Adds one node for this folder under each of the four category parents, recurses into
    ''' subfolders first, then adds matching files. Finally it removes any category node for this
    ''' folder that ended up with no children. Subfolders are pruned before their parent is checked,
    ''' so a folder survives in a category only if it or a descendant holds a file of that category.
    ''' Node additions go through TreeView1.Invoke so they run on the thread that owns the control.
    ''' </summary>
    Public Sub AddDirectoryToTree(ByVal CurrentDirectory As String, _
                                  Optional ByVal OTDRParentNode As TreeNode = Nothing, _
                                  Optional ByVal OSAParentNode As TreeNode = Nothing, _
                                  Optional ByVal LTSParentNode As TreeNode = Nothing, _
                                  Optional ByVal ScopeParentNode As TreeNode = Nothing)

        Dim ext As String
        Dim OTDRFileCount As Integer = 0
        Dim OSAFileCount As Integer = 0
        Dim LTSFileCount As Integer = 0
        Dim ScopeFileCount As Integer = 0

        Dim FolderName As String
        Dim subdirectoryEntry As String
        Dim fileEntry As String

        'Add Directory
        Try
            FolderName = Path.GetFileNameWithoutExtension(CurrentDirectory)

            ' Each category gets its own node for this folder, keyed by the full path and using
            ' icon 10; the returned node becomes the parent passed to the recursive calls and to
            ' the file loop.
            OTDRParentNode = TreeView1.Invoke(New TreeViewNodesAddIndirect_Delegate(AddressOf TreeViewNodesAddIndirect), OTDRParentNode, Path.GetFullPath(CurrentDirectory), FolderName, 10)
            OSAParentNode = TreeView1.Invoke(New TreeViewNodesAddIndirect_Delegate(AddressOf TreeViewNodesAddIndirect), OSAParentNode, Path.GetFullPath(CurrentDirectory), FolderName, 10)
            LTSParentNode = TreeView1.Invoke(New TreeViewNodesAddIndirect_Delegate(AddressOf TreeViewNodesAddIndirect), LTSParentNode, Path.GetFullPath(CurrentDirectory), FolderName, 10)
            ScopeParentNode = TreeView1.Invoke(New TreeViewNodesAddIndirect_Delegate(AddressOf TreeViewNodesAddIndirect), ScopeParentNode, Path.GetFullPath(CurrentDirectory), FolderName, 10)

        Catch
            Dim DirectoryName As String
            DirectoryName = Path.GetFileNameWithoutExtension(CurrentDirectory)

            ' If any of the indirect adds throws, all four folder nodes are instead created as
            ' top-level nodes of TreeView1 with the same key, text and icon.
            OTDRParentNode = TreeView1.Invoke(New TreeViewNodesAdd_Delegate(AddressOf TreeViewNodesAdd), Path.GetFullPath(CurrentDirectory), DirectoryName, 10)
            OSAParentNode = TreeView1.Invoke(New TreeViewNodesAdd_Delegate(AddressOf TreeViewNodesAdd), Path.GetFullPath(CurrentDirectory), DirectoryName, 10)
            LTSParentNode = TreeView1.Invoke(New TreeViewNodesAdd_Delegate(AddressOf TreeViewNodesAdd), Path.GetFullPath(CurrentDirectory), DirectoryName, 10)
            ScopeParentNode = TreeView1.Invoke(New TreeViewNodesAdd_Delegate(AddressOf TreeViewNodesAdd), Path.GetFullPath(CurrentDirectory), DirectoryName, 10)
        End Try

        'catch loop until max directory depth exceded, or drive letter, '.', '..' encountered
        Try
            ' Subfolders are handled before this folder's files, so their nodes come first among
            ' the children; an exception from GetDirectories or from a recursive call ends the
            ' subfolder pass silently.
            For Each subdirectoryEntry In Directory.GetDirectories(CurrentDirectory)
                AddDirectoryToTree(subdirectoryEntry, OTDRParentNode, OSAParentNode, LTSParentNode, ScopeParentNode)
            Next
        Catch
        End Try

        'List File Names
        Try
            For Each fileEntry In Directory.GetFiles(CurrentDirectory)
                ext = Path.GetExtension(fileEntry).ToLower
                ' Only extensions made of a dot plus three characters are considered, so ".jpeg"
                ' or a file with no extension is skipped; this also keeps the digit test below
                ' within the string's bounds.
                If ext.Length = 4 Then

                    ' Numbered extensions count as OTDR traces: "run.001" gives ".001", which is
                    ' three digits, so it goes under the OTDR node along with .trc and .sor.
                    If String.Compare(ext, ".trc") = 0 Or String.Compare(ext, ".sor") = 0 Or (Char.IsDigit(ext(1)) And Char.IsDigit(ext(2)) And Char.IsDigit(ext(3))) Then
                        ' File nodes use the full path as key, the name with its extension as
                        ' text, and icon 12.
                        TreeView1.Invoke(New TreeViewNodesAddIndirect_Delegate(AddressOf TreeViewNodesAddIndirect), OTDRParentNode, Path.GetFullPath(fileEntry), Path.GetFileName(fileEntry), 12)
                        OTDRFileCount += 1
                    ElseIf String.Compare(ext, ".osa") = 0 Then
                        TreeView1.Invoke(New TreeViewNodesAddIndirect_Delegate(AddressOf TreeViewNodesAddIndirect), OSAParentNode, Path.GetFullPath(fileEntry), Path.GetFileName(fileEntry), 12)
                        OSAFileCount += 1
                    ElseIf String.Compare(ext, ".lts") = 0 Then
                        TreeView1.Invoke(New TreeViewNodesAddIndirect_Delegate(AddressOf TreeViewNodesAddIndirect), LTSParentNode, Path.GetFullPath(fileEntry), Path.GetFileName(fileEntry), 12)
                        LTSFileCount += 1
                    ElseIf String.Compare(ext, ".bmp") = 0 Then
                        TreeView1.Invoke(New TreeViewNodesAddIndirect_Delegate(AddressOf TreeViewNodesAddIndirect), ScopeParentNode, Path.GetFullPath(fileEntry), Path.GetFileName(fileEntry), 12)
                        ScopeFileCount += 1
                    End If

                End If
            Next

            ' Nodes.Count includes subfolder nodes that survived their own pruning, so a folder
            ' with no matching files is kept when a descendant has one. Example: a folder holding
            ' only "a.osa" keeps its OSA node and loses its OTDR, LTS and Scope nodes. An
            ' exception from GetFiles skips this pruning.
            If (OTDRFileCount = 0) And (OTDRParentNode.Nodes.Count = 0) Then OTDRParentNode.Remove()
            If (OSAFileCount = 0) And (OSAParentNode.Nodes.Count = 0) Then OSAParentNode.Remove()
            If (LTSFileCount = 0) And (LTSParentNode.Nodes.Count = 0) Then LTSParentNode.Remove()
            If (ScopeFileCount = 0) And (ScopeParentNode.Nodes.Count = 0) Then ScopeParentNode.Remove()

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Brings one folder node in line with the disk. Children whose Name is no longer an existing
    ''' file or folder are removed, then files in the folder that match the category of the tree's
    ''' root and have no node yet are added. New subfolders are not added. Node text here is the
    ''' file name without its extension, and exceptions from GetFiles propagate to the caller.
    ''' </summary>
    Public Sub UpdateDirectory(ByVal FolderNode As TreeNode)

        Dim ext As String
        Dim fileEntry As String
        Dim TempTreeNodeCollection As TreeNodeCollection
        Dim TempNode As TreeNode
        Dim NewDirectoryNode As TreeNode
        Dim nodes() As TreeNode

        'Get upper most parent of current treenode
        NewDirectoryNode = FolderNode
        ' The category is decided by the Text of the topmost ancestor, such as "OTDR Files", so
        ' FolderNode can sit at any depth.
        Do Until (NewDirectoryNode.Parent Is Nothing)
            NewDirectoryNode = NewDirectoryNode.Parent
        Loop

        'List folders that have been removed
        TempTreeNodeCollection = FolderNode.Nodes
        ' Iterates backwards so that removing a node does not shift the indices still to be
        ' visited.
        For NodeIndex As Integer = TempTreeNodeCollection.Count - 1 To 0 Step -1
            TempNode = TempTreeNodeCollection(NodeIndex)
            ' The empty branches keep nodes that still exist as a folder or a file; only nodes
            ' whose path exists as neither are removed.
            If Directory.Exists(TempNode.Name) Then
            ElseIf File.Exists(TempNode.Name) Then
            Else
                TempNode.Remove()
            End If
        Next

        For Each fileEntry In Directory.GetFiles(FolderNode.Name)

            ext = Path.GetExtension(fileEntry).ToLower

            'Add new file to treeview
            If ext.Length = 4 Then
                ' The filters mirror AddDirectoryToTree: OTDR takes .trc, .sor and three-digit
                ' extensions, and each other category takes a single extension.
                If (NewDirectoryNode.Text = "OTDR Files") Then
                    If (ext = ".trc") Or (ext = ".sor") Or (Char.IsDigit(ext(1)) And Char.IsDigit(ext(2)) And Char.IsDigit(ext(3))) Then
                        ' Find looks for a direct child keyed by this path, so a file is added
                        ' only once; the match depends on FolderNode.Name having the same form as
                        ' the keys the children were created with.
                        nodes = FolderNode.Nodes.Find(fileEntry, False)
                        If (nodes.Length <= 0) Then
                            FolderNode.Nodes.Add(fileEntry, Path.GetFileNameWithoutExtension(fileEntry), 12, 12)
                        End If
                    End If
                ElseIf (NewDirectoryNode.Text = "OSA Files") Then
                    If ext = ".osa" Then
                        nodes = FolderNode.Nodes.Find(fileEntry, False)
                        If (nodes.Length <= 0) Then
                            FolderNode.Nodes.Add(fileEntry, Path.GetFileNameWithoutExtension(fileEntry), 12, 12)
                        End If
                    End If
                ElseIf (NewDirectoryNode.Text = "LTS Files") Then
                    If ext = ".lts" Then
                        nodes = FolderNode.Nodes.Find(fileEntry, False)
                        If (nodes.Length <= 0) Then
                            FolderNode.Nodes.Add(fileEntry, Path.GetFileNameWithoutExtension(fileEntry), 12, 12)
                        End If
                    End If
                ElseIf (NewDirectoryNode.Text = "Scope Files") Then
                    If ext = ".bmp" Then
                        nodes = FolderNode.Nodes.Find(fileEntry, False)
                        If (nodes.Length <= 0) Then
                            FolderNode.Nodes.Add(fileEntry, Path.GetFileNameWithoutExtension(fileEntry), 12, 12)
                        End If
                    End If
                Else
                    ' A root with any other text accepts every file whose extension has three
                    ' characters after the dot.
                    nodes = FolderNode.Nodes.Find(fileEntry, False)
                    If (nodes.Length <= 0) Then
                        FolderNode.Nodes.Add(fileEntry, Path.GetFileNameWithoutExtension(fileEntry), 12, 12)
                    End If
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Saves one or more 8448-byte trace records for the OVX or OVP OTDR models; for any other
    ''' model it does nothing. Data, from StartIndex on, holds the start of the first record, and
    ''' the rest is read from SerialPort1; later records are read whole from the port. Each record
    ''' is written raw under a collision-free name and added to the tree, and the tree is saved to
    ''' FileListSave.xml after the last one. A read timeout or a write error ends the transfer and
    ''' leaves earlier files in place.
    ''' </summary>
    Public Sub DownloadFiles_OLD(ByRef Data() As Byte, ByVal StartIndex As Integer, ByVal NumFiles As Integer)

        Dim BytesReCeived As Integer
        Dim BytesToRead As Integer
        Dim i As Integer

        Dim DataTemp(8447) As Byte
        Dim Data2(8447) As Byte
        ' Counts the bytes of the first record already in hand; when this is 8448 or more, only
        ' the first 8448 are used.
        BytesReCeived = Data.Length - StartIndex


        Dim FileNameChars(15) As Char

        Dim Node As New TreeNode
        Dim TargetDirectory As String
        Dim FileName As String

        Dim FileNum As Object = 1
        Dim dummy() As Char
        ReDim dummy(255)

        'Established Directory
        If Directory.Exists(TreeView1.SelectedNode.Name) Then
            TargetDirectory = TreeView1.SelectedNode.Name
        ElseIf Directory.Exists(TreeView1.SelectedNode.Parent.Name) Then
            TargetDirectory = TreeView1.SelectedNode.Parent.Name
        Else
            TargetDirectory = My.Settings.FileDirectory
        End If

        If (Connection.InstrumentModel = "OVX (OTDR)") Or (Connection.InstrumentModel = "OVP (OTDR)") Then

            ' If 1000 bytes came with the request, 7448 more are read here. Each record is waited
            ' for up to 3 seconds; on timeout the port is drained and the download ends there.
            If BytesReCeived < 8448 Then
                BytesToRead = 8448 - (BytesReCeived)

                'Capture rest of data
                If Not WaitForBytesWithTimeout(BytesToRead, 3000) Then
                    SerialPort1.DiscardInBuffer()
                    Exit Sub
                End If

                SerialPort1.Read(DataTemp, 0, BytesToRead)

                ' Trims DataTemp to the bytes requested, so CopyTo places exactly the remainder
                ' after the received part and fills Data2 to 8448.
                Array.Resize(DataTemp, BytesToRead)

                'Merge datasets
                Array.Copy(Data, StartIndex, Data2, 0, BytesReCeived)
                DataTemp.CopyTo(Data2, BytesReCeived)
            Else
                Array.Copy(Data, StartIndex, Data2, 0, 8448)
            End If

            'Filename Starts at address 8128 and is 15 characters long plus 0 terminator
            For i = 0 To 14
                ' Each byte becomes the character with the same code. A NUL at position i shrinks
                ' the array to the i characters before it; with no NUL, all 15 are used.
                FileNameChars(i) = ChrW(Data2(8128 + i))
                If FileNameChars(i) = ChrW(0) Then
                    Array.Resize(FileNameChars, i)
                    Exit For
                End If
            Next i
            FileName = InstrumentFileName(FileNameChars)

            Dim filepath As String
            Dim index As Integer

            filepath = TargetDirectory & "\" & FileName
            ' While the name is taken, "_" plus FileNum random letters from a to y (Next excludes
            ' 122) is inserted before the first dot, or at the end if there is none, and FileNum
            ' grows by one. Insertions stack: "T.trc" may become "T_q.trc", then "T_q_xk.trc".
            Do Until Not File.Exists(filepath)
                Dim RandomGen As New Random
                Array.Resize(dummy, FileNum)

                For i = 0 To FileNum - 1
                    dummy(i) = ChrW(RandomGen.Next(97, 122))
                Next
                index = FileName.IndexOf(".")
                If index < 0 Then index = FileName.Length
                FileName = FileName.Insert(index, "_")
                FileName = FileName.Insert(index + 1, New String(dummy))
                filepath = TargetDirectory & "\" & FileName
                FileNum += 1
            Loop
            ' Restores dummy and FileNum so the next record's collision loop starts again with one
            ' letter.
            Array.Resize(dummy, 255)
            FileNum = 1

            Try
                Using FileData As New BinaryWriter(File.Open(filepath, FileMode.Create))
                    FileData.Write(Data2)
                End Using
                ' The new file node goes under the selected file's parent, the selected folder or
                ' the first root node, which is decided apart from the target folder chosen above.
                If File.Exists(TreeView1.SelectedNode.Name) Then
                    Node = TreeView1.SelectedNode.Parent
                ElseIf Directory.Exists(TreeView1.SelectedNode.Name) Then
                    Node = TreeView1.SelectedNode
                Else
                    Node = TreeView1.Nodes(0)
                End If

                Node = TreeView1.Invoke(New TreeViewNodesAddIndirect_Delegate(AddressOf TreeViewNodesAddIndirect), Node, Path.GetFullPath(filepath), Path.GetFileName(filepath), 12)
                Node.EnsureVisible()
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Transfer Error")
                Exit Sub
            End Try

            'If only (1) trace is downloaded the function is completed
            If NumFiles = 0 Then
                SaveTreeView("FileListSave.xml")
                Exit Sub
            End If

            ' NumFiles counts every record, including the one already written: NumFiles = 3 reads
            ' two more records here, while NumFiles = 1 runs no pass and only saves the tree, so 0
            ' and 1 both end with a single file.
            For FileIndex As Integer = 1 To NumFiles - 1
                Array.Resize(Data2, 8448)
                If Not WaitForBytesWithTimeout(8448, 3000) Then
                    SerialPort1.DiscardInBuffer()
                    Exit Sub
                End If

                SerialPort1.Read(Data2, 0, 8448)
                ' A previous record may have shrunk FileNameChars at its NUL, so it is restored to
                ' 15 before the next name is parsed.
                Array.Resize(FileNameChars, 15)

                'Filename Starts at address 8128 and is 15 characters long plus 0 terminator
                For i = 0 To 14
                    FileNameChars(i) = ChrW(Data2(8128 + i))
                    If FileNameChars(i) = ChrW(0) Then
                        Array.Resize(FileNameChars, i)
                        Exit For
                    End If
                Next i
                FileName = InstrumentFileName(FileNameChars)

                filepath = TargetDirectory & "\" & FileName
                Do Until Not File.Exists(filepath)
                    Dim RandomGen As New Random
                    Array.Resize(dummy, FileNum)

                    For i = 0 To FileNum - 1
                        dummy(i) = ChrW(RandomGen.Next(97, 122))
                    Next
                    index = FileName.IndexOf(".")
                    If index < 0 Then index = FileName.Length
                    FileName = FileName.Insert(index, "_")
                    FileName = FileName.Insert(index + 1, New String(dummy))
                    filepath = TargetDirectory & "\" & FileName
                    FileNum += 1
                Loop

                Array.Resize(dummy, 255)
                FileNum = 1

                Try
                    Using FileData As New BinaryWriter(File.Open(filepath, FileMode.Create))
                        FileData.Write(Data2)
                    End Using

                    If File.Exists(TreeView1.SelectedNode.Name) Then
                        Node = TreeView1.SelectedNode.Parent
                    ElseIf Directory.Exists(TreeView1.SelectedNode.Name) Then
                        Node = TreeView1.SelectedNode
                    Else
                        Node = TreeView1.Nodes(0)
                    End If

                    Node = TreeView1.Invoke(New TreeViewNodesAddIndirect_Delegate(AddressOf TreeViewNodesAddIndirect), Node, Path.GetFullPath(filepath), Path.GetFileName(filepath), 12)
                    Node.EnsureVisible()
                Catch ex As Exception
                    MessageBox.Show(ex.Message, "Transfer Error")
                    Exit Sub
                End Try
            Next FileIndex
            SaveTreeView("FileListSave.xml")
        End If

    End Sub

    ''' <summary>
    ''' Adds a top-level node keyed by path, with the same icon for the normal and selected states;
    ''' AddDirectoryToTree calls it through Invoke as its fallback.
    ''' </summary>
    Public Function TreeViewNodesAdd(ByVal path As String, ByVal name As String, ByVal IconIndex As Integer) As TreeNode
        Return TreeView1.Nodes.Add(path, name, IconIndex, IconIndex)
    End Function

    ''' <summary>
    ''' Appends an existing node to ParentNode and returns its index in that collection.
    ''' </summary>
    Public Function AddNodeAsNodeIndirect(ByVal ParentNode As TreeNode, ByVal Node As TreeNode) As Integer
        Return ParentNode.Nodes.Add(Node)
    End Function

    ''' <summary>
    ''' Turns the raw name characters into a usable file name: every character that Path reports as
    ''' invalid, including path separators and NUL, becomes "_", so "A/B" yields "A_B". A name made
    ''' only of dots, such as "..", becomes all underscores, so it cannot name the current or parent
    ''' folder. An empty array gives an empty string.
    ''' </summary>
    Private Shared Function InstrumentFileName(ByVal chars() As Char) As String
        Dim name As String = New String(chars)
        For Each c As Char In Path.GetInvalidFileNameChars()
            name = name.Replace(c, "_"c)
        Next
        If name.Length > 0 AndAlso name.Trim("."c).Length = 0 Then name = name.Replace("."c, "_"c)
        Return name
    End Function

    ''' <summary>
    ''' Polls the serial link: marks the status button as connected, opens SerialPort1 if needed,
    ''' appends any waiting bytes to DataReceived and hands them to ParseSerialInput. Any exception,
    ''' including one raised while parsing or downloading, tears down the port, switches the UI to
    ''' the disconnected state and enables ScopeConnectionCheckTimer.
    ''' </summary>
    Public Sub TestCurrentConnection2()
        Dim TotalBytesWaiting As Object
        Dim BytesRead As Object


        'Manage TSB
        If TSB_ConnectionStatus.Text <> "Connected" Then
            TSB_ConnectionStatus.Text = "Connected"
            TSB_ConnectionStatus.ToolTipText = "Connected to " & Connection.InstrumentModel & " v." & Connection.InstrumentVersion.ToString & vbCrLf & "on " & Connection.PortName & " at " & Connection.BaudRate.ToString & " bits/second"
            Invoke(New UpdateConnectionToolTip_Delegate(AddressOf UpdateConnectionToolTip), New Object() {TSB_ConnectionStatus.ToolTipText, TSB_ConnectionStatus.Bounds.X - 139, TSB_ConnectionStatus.Bounds.Y + 27})
            TSB_ConnectionStatus.Image = My.Resources.Connected
        End If

        Try

            'Enable Serial Port
            If SerialPort1.IsOpen = False Then
                SerialPort1.Open()
                ' Keeps the port's base stream so it can still be handled after the port is no
                ' longer open.
                SafeBaseStream = SerialPort1.BaseStream
            End If

            'Receive data
            TotalBytesWaiting = SerialPort1.BytesToRead
            If TotalBytesWaiting > 0 Then
                BytesRead = DataReceived.Length
                ' Grows the buffer and reads the new bytes in at the old length, so unparsed bytes
                ' from earlier polls stay in front.
                Array.Resize(DataReceived, DataReceived.Length + TotalBytesWaiting)
                SerialPort1.Read(DataReceived, BytesRead, TotalBytesWaiting)

                'Parse Serial Input
                ParseSerialInput()
            End If
        Catch
            'Disconnect
            If (SerialPort1 IsNot Nothing) Then
                If SerialPort1.IsOpen = True Then
                    'Close stream before disposing of it...
                    SerialPort1.Close()
                ElseIf SafeBaseStream IsNot Nothing Then
                    ' When the port is already closed, only the finalizer of the stored base
                    ' stream is suppressed.
                    GC.SuppressFinalize(SafeBaseStream)
                End If

                ' With SerialPort1 set to Nothing, a later call fails at IsOpen and comes back to
                ' this Catch until the port is assigned again.
                SerialPort1 = Nothing
                SafeBaseStream = Nothing
            End If

            TSB_ConnectionStatus.Image = My.Resources.Disconnected
            TSB_ConnectionStatus.Text = "Disconnected"

            TSB_ConnectionStatus.ToolTipText = "Disconnected" & vbCr & "Click to manually connect"
            ScopeConnectionCheckTimer.Enabled = True

            Invoke(New UpdateConnectionToolTip_Delegate(AddressOf UpdateConnectionToolTip), New Object() {TSB_ConnectionStatus.ToolTipText, TSB_ConnectionStatus.Bounds.X - 95, TSB_ConnectionStatus.Bounds.Y + 27})
            Connection.Connected = False
            MenuBar_Update()
            TSB_LiveScan.Checked = False

        End Try

    End Sub

    ''' <summary>
    ''' Consumes DataReceived from the front. A leading byte 83, the "S" checked below, starts a
    ''' 9-byte header; any other byte is dropped and the scan goes on. A complete "START" header
    ''' triggers DownloadFiles2, after which the first byte is zeroed so the next pass discards it.
    ''' The loop ends when the buffer is empty, or when a header cannot be completed within one
    ''' second, in which case the bytes stay for the next call.
    ''' </summary>
    Public Sub ParseSerialInput()

        Dim ByteIndex As Integer = 0
        Dim DataTemp3() As Byte
        Dim RelockByteCount As Object
        Dim RelockTimeOut As Date

        ' ByteIndex never changes from 0, so every test looks at the current first byte.
        Do Until DataReceived.Length = 0
            If DataReceived(ByteIndex) = 83 Then
                ' The header is 5 text bytes plus 4 count bytes; with 3 bytes buffered, 6 more are
                ' awaited.
                RelockByteCount = 9 - DataReceived.Length

                If RelockByteCount > 0 Then
                    RelockTimeOut = Now.AddSeconds(1)
                    ' Busy-waits on the port's byte count, without reading, for up to one second.
                    Do While SerialPort1.BytesToRead < RelockByteCount
                        If RelockTimeOut < Now Then

                            Exit Sub
                        End If
                    Loop

                    Array.Resize(DataReceived, DataReceived.Length + RelockByteCount)
                    SerialPort1.Read(DataReceived, DataReceived.Length - RelockByteCount, RelockByteCount)
                End If
                ' A leading "S" not followed by "TART" is also zeroed and then dropped.
                If ChrW(DataReceived(0)) = "S" And ChrW(DataReceived(1)) = "T" And ChrW(DataReceived(2)) = "A" And ChrW(DataReceived(3)) = "R" And ChrW(DataReceived(4)) = "T" Then
                    Call DownloadFiles2()
                End If
                DataReceived(0) = 0
            Else
                ' Removes the first byte by copying the rest out and back; with one byte left,
                ' DataTemp3 is empty and the buffer shrinks to zero, which ends the loop.
                ReDim DataTemp3(DataReceived.Length - 2)
                Array.ConstrainedCopy(DataReceived, 1, DataTemp3, 0, DataReceived.Length - 1)
                Array.Resize(DataReceived, DataReceived.Length - 1)
                Array.Copy(DataTemp3, DataReceived, DataTemp3.Length)
                ByteIndex = 0
            End If

        Loop

    End Sub

    ''' <summary>
    ''' Completes and saves one framed record: 9 header bytes ("START" plus two 16-bit counts)
    ''' followed by 8448 record bytes, 8457 in all. Missing bytes are awaited for up to 3 seconds.
    ''' The name is read from the record, made unique with a .TRC suffix, and
    ''' SaveOTDRFileFromOVXInstrumentFile writes the record into the folder chosen from the tree
    ''' selection.
    ''' </summary>
    Public Sub DownloadFiles2()
        Dim RelockByteCount As Integer
        Dim TargetDirectory As String
        Dim RelockTimeOut As Date
        Dim FileCountHigh As Integer
        Dim FileCount As Integer
        Dim DataTemp2() As Byte
        Dim FileName As String
        Dim filepath As String
        Dim i As Integer
        Dim FileNameChars(15) As Char
        Dim index As Integer
        Dim FileNum As Object = 1
        Dim dummy() As Char

        ' This is negative when more than 8457 bytes are already buffered, and then no wait or
        ' read happens.
        RelockByteCount = 8457 - DataReceived.Length

        RelockTimeOut = Now.AddSeconds(3)

        ReDim DataTemp2(8447)
        ReDim dummy(255)

        'Filecount value is High then Low btye order
        FileCountHigh = DataReceived(5)
        ' Example: bytes 5 to 8 equal to 00 00 00 03 give FileCountHigh 0 and FileCount 3.
        FileCountHigh = FileCountHigh << 8
        FileCountHigh = FileCountHigh Or DataReceived(6)
        FileCount = DataReceived(7)
        FileCount = FileCount << 8
        FileCount = FileCount Or DataReceived(8)

        If RelockByteCount > 0 Then
            Do Until ((SerialPort1.BytesToRead >= RelockByteCount))
                If RelockTimeOut < Now Then
                    ' (DiscardInBuffer: Mono's ReadExisting waits for a byte when none is buffered.)
                    SerialPort1.DiscardInBuffer()
                    Exit Sub
                End If
            Loop

            ' Grows the buffer to the full frame and reads the missing bytes in right after those
            ' already held.
            Array.Resize(DataReceived, 8457)
            SerialPort1.Read(DataReceived, DataReceived.Length - RelockByteCount, RelockByteCount)
        End If

        ' Skips the 9-byte header, so DataTemp2 receives exactly one record of 8448 bytes.
        Array.ConstrainedCopy(DataReceived, 9, DataTemp2, 0, 8448)

        'Check to saved path of selected tree node selection
        If Directory.Exists(TreeView1.SelectedNodes(0).Name) Then
            TargetDirectory = TreeView1.SelectedNodes(0).Name
        ElseIf Directory.Exists(TreeView1.SelectedNodes(0).Parent.Name) Then
            TargetDirectory = TreeView1.SelectedNodes(0).Parent.Name
        Else
            TargetDirectory = My.Settings.FileDirectory
        End If

        'Filename Starts at address 8128 and is 15 characters long plus 0 terminator
        For i = 0 To 14
            FileNameChars(i) = ChrW(DataTemp2(8128 + i))
            If FileNameChars(i) = ChrW(0) Then
                Array.Resize(FileNameChars, i)
                Exit For
            End If
        Next i
        FileName = InstrumentFileName(FileNameChars)
        ' ".TRC" is appended outside the name, so the dot search below usually finds none and the
        ' random suffix goes at the end: "T" becomes "T_q.TRC", then "T_q_xk.TRC".
        filepath = TargetDirectory & "\" & FileName & ".TRC"

        Do Until Not File.Exists(filepath)
            Dim RandomGen As New Random
            Array.Resize(dummy, FileNum)

            For i = 0 To FileNum - 1
                dummy(i) = ChrW(RandomGen.Next(97, 122))
            Next
            index = FileName.IndexOf(".")
            If index < 0 Then index = FileName.Length
            FileName = FileName.Insert(index, "_")
            FileName = FileName.Insert(index + 1, New String(dummy))
            filepath = TargetDirectory & "\" & FileName & ".TRC"
            FileNum += 1
        Loop

        Array.Resize(dummy, 255)
        FileNum = 1

        Try
            'Write file to disk
            SaveOTDRFileFromOVXInstrumentFile(filepath, DataTemp2)

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Transfer Error")
            Exit Sub
        End Try

        ' With a count of zero, the tree is saved and the buffer is reset to a single zero byte,
        ' which ParseSerialInput then drops, ending its loop. Otherwise DataReceived keeps the
        ' full frame, the caller zeroes its first byte, and the remaining bytes are scanned one at
        ' a time.
        If FileCount = 0 Then
            SaveTreeView("FileListSave.xml")
            Array.Resize(DataReceived, 1)
            DataReceived(0) = 0
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' The handler body is empty, so each ConnectionManagerTimer tick has no effect.
    ''' </summary>
    Public Sub ConnectionManagerTimerTick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConnectionManagerTimer.Tick

    End Sub

End Class
