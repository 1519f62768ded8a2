Imports System.IO.Ports
Imports ZedGraph
Imports Ionic.Zip

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Temp Varibales Etc"

    ''' <summary>
    ''' Shows the connection tooltip for 5 seconds. It is placed so that its left edge lies one
    ''' text-width left of the connection status button. For example, with the button at X 600 and a
    ''' widest line of 150 pixels, the tip appears at X 450.
    ''' </summary>
    Sub UpdateConnectionToolTip(ByVal Text As String, ByVal x As Integer, ByVal y As Integer)
        Dim g As Graphics = Me.CreateGraphics()
        Dim s As SizeF = g.MeasureString(Text, New Font("Ariel", 8, FontStyle.Regular))
        ' Text is split on carriage returns only. Each CR-separated line is measured on its own
        ' and the largest width is kept, so a multi-line tip is positioned by its longest line
        ' rather than by the whole block.
        Dim Lines As String() = Text.Split(New [Char]() {ControlChars.Cr})
        If Lines.Length > 0 Then
            Dim MaxWidth As Object = 0
            Dim i As Integer
            For i = 0 To Lines.Length - 1
                s = g.MeasureString(Lines(i), New Font("Ariel", 8, FontStyle.Regular))
                If s.Width > MaxWidth Then
                    MaxWidth = s.Width
                End If
            Next
            s.Width = MaxWidth
        End If
        ToolTip_Connection.Show(Text, Me, New Point(TSB_ConnectionStatus.Bounds.X - s.Width, y), 5000)
    End Sub

    ''' <summary>
    ''' Places the tip the same way as UpdateConnectionToolTip, but the caller sets the display time
    ''' in milliseconds. The single-file downloads pass 60000 so the tip stays up while bytes
    ''' arrive.
    ''' </summary>
    Sub UpdateConnectionToolTip2(ByVal Text As String, ByVal x As Integer, ByVal y As Integer, ByVal time As Integer)
        Dim g As Graphics = Me.CreateGraphics()
        Dim s As SizeF = g.MeasureString(Text, New Font("Ariel", 8, FontStyle.Regular))
        Dim Lines As String() = Text.Split(New [Char]() {ControlChars.Cr})
        If Lines.Length > 0 Then
            Dim MaxWidth As Object = 0
            Dim i As Integer
            For i = 0 To Lines.Length - 1
                s = g.MeasureString(Lines(i), New Font("Ariel", 8, FontStyle.Regular))
                If s.Width > MaxWidth Then
                    MaxWidth = s.Width
                End If
            Next
            s.Width = MaxWidth
        End If
        ' A tip already on screen is hidden first, so the new text and its new timeout take its
        ' place.
        If ToolTip_Connection.Active Then
            ToolTip_Connection.Hide(Me)
        End If
        ToolTip_Connection.Show(Text, Me, New Point(TSB_ConnectionStatus.Bounds.X - s.Width, y), time)
    End Sub

    ''' <summary>
    ''' The single-file downloads call this through Invoke once their data is read, ending the
    ''' 60-second tip early.
    ''' </summary>
    Sub HideConnectionToolTip()
        ToolTip_Connection.Hide(Me)
    End Sub

    ''' <summary>
    ''' Keeps only the text after the last platform directory, alternate directory or volume
    ''' separator (on Windows '\', '/' and ':'). A name taken from the device therefore becomes a
    ''' single file name under the chosen folder. E.g. "C:\traces\F1" gives "F1", and a name with no
    ''' separator is returned unchanged.
    ''' </summary>
    Private Shared Function LeafName(ByVal Name As String) As String
        Dim Parts As String() = Name.Split(New Char() {IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar, IO.Path.VolumeSeparatorChar})
        Return Parts(Parts.Length - 1)
    End Function
#End Region

#Region "Context Menu Events"

    ''' <summary>
    ''' Runs each time the file list menu opens and picks the visible items from the Text of the one
    ''' selected node. With zero or several nodes selected it returns at once, leaving the items as
    ''' the previous opening set them.
    ''' </summary>
    Public Sub ContextMenu_Show(ByVal sender As Object, ByVal e As System.EventArgs) Handles FileListContextMenu.Opened
        If TreeView1.SelectedNodes.Count <> 1 Then Exit Sub
        Dim SelectedNode As TreeNode
        SelectedNode = TreeView1.SelectedNodes(0)
        ' Scope image nodes get only the two scope items, LTS data nodes only the two linked-LTS
        ' items, and every other node the file items. Each branch sets all thirteen items, so no
        ' earlier visibility carries over.
        If SelectedNode.Text = "[Scope Image]" Then
            ToolStripSeparator2.Visible = False
            ToolStripSeparator3.Visible = False
            NewFolderToolStripMenuItem.Visible = False
            CutToolStripMenuItem.Visible = False
            CopyToolStripMenuItem.Visible = False
            PasteToolStripMenuItem.Visible = False
            DeleteToolStripMenuItem1.Visible = False
            RenameToolStripMenuItem.Visible = False
            LocateOnDiskToolStripMenuItem.Visible = False
            ViewLinkedLTSDataMenuItem.Visible = False
            SelectLinkedLTSDataMenuItem.Visible = False
            ScopeToolStripMenuItem.Visible = True
            ViewScopeToolStripMenuItem.Visible = True
        ElseIf SelectedNode.Text = "[LTS Data]" Then
            ToolStripSeparator2.Visible = False
            ToolStripSeparator3.Visible = False
            NewFolderToolStripMenuItem.Visible = False
            CutToolStripMenuItem.Visible = False
            CopyToolStripMenuItem.Visible = False
            PasteToolStripMenuItem.Visible = False
            DeleteToolStripMenuItem1.Visible = False
            RenameToolStripMenuItem.Visible = False
            LocateOnDiskToolStripMenuItem.Visible = False
            ScopeToolStripMenuItem.Visible = False
            ViewScopeToolStripMenuItem.Visible = False
            ViewLinkedLTSDataMenuItem.Visible = True
            SelectLinkedLTSDataMenuItem.Visible = True
        Else
            ToolStripSeparator2.Visible = True
            ToolStripSeparator3.Visible = True
            NewFolderToolStripMenuItem.Visible = True
            CutToolStripMenuItem.Visible = True
            CopyToolStripMenuItem.Visible = True
            PasteToolStripMenuItem.Visible = True
            DeleteToolStripMenuItem1.Visible = True
            RenameToolStripMenuItem.Visible = True
            LocateOnDiskToolStripMenuItem.Visible = True
            ScopeToolStripMenuItem.Visible = False
            ViewScopeToolStripMenuItem.Visible = False
            ViewLinkedLTSDataMenuItem.Visible = False
            SelectLinkedLTSDataMenuItem.Visible = False
            ' A node's Name holds its path on disk. Folders may not be cut or copied, so those two
            ' items are disabled for a folder and enabled again for anything else.
            If IO.Directory.Exists(SelectedNode.Name) Then
                CutToolStripMenuItem.Enabled = False
                CopyToolStripMenuItem.Enabled = False
            Else
                CutToolStripMenuItem.Enabled = True
                CopyToolStripMenuItem.Enabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Creates a uniquely named folder inside the selected folder, or beside the selected file. It
    ''' then adds a node for it, selects that node when its root matches the open tab, and saves the
    ''' tree.
    ''' </summary>
    Public Sub ContextMenu_NewFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NewFolderToolStripMenuItem.Click
        If TreeView1.SelectedNodes.Count = 0 Then Exit Sub
        Dim FileDirectory As Object
        FileDirectory = TreeView1.SelectedNodes(0).Name
        Dim NewFileName As String = "New Folder"
        Dim i As Integer = 1
        ' A node whose Name is not an existing file or folder path produces no folder.
        If Not IO.File.Exists(FileDirectory) And Not IO.Directory.Exists(FileDirectory) Then Exit Sub
        If IO.File.Exists(FileDirectory) Then
            ' For a file node, the parent node's Name is used as the target folder.
            FileDirectory = TreeView1.SelectedNodes(0).Parent.Name
        End If
        ' Tries "New Folder", then "New Folder 1", "New Folder 2" and so on. If "New Folder" and
        ' "New Folder 1" already exist, the folder becomes "New Folder 2".
        Do While IO.Directory.Exists(FileDirectory + "\" + NewFileName)
            NewFileName = "New Folder " + i.ToString
            i += 1
        Loop
        IO.Directory.CreateDirectory(FileDirectory + "\" + NewFileName)
        ' Image index 10 serves as both normal and selected image. The Name is the full path so
        ' that the Find below can locate the node by that key.
        Dim NewNode As TreeNode = New TreeNode(IO.Path.GetFileName(FileDirectory + "\" + NewFileName), 10, 10)
        NewNode.Name = IO.Path.GetFullPath(FileDirectory + "\" + NewFileName)
        NewNode.ToolTipText = NewNode.Name
        InsertNode(NewNode)
        Dim Nodes As TreeNode()
        ' InsertNode decides where the node goes, so it is looked up again by key across all tree
        ' levels. If it is not found, nothing is selected and the tree is not saved.
        Nodes = TreeView1.Nodes.Find(NewNode.Name, True)
        If Nodes.Length = 0 Then Exit Sub
        Dim SelectedNode As TreeNode = Nodes(0)
        Dim RootNode As TreeNode = GetRootNode(SelectedNode)
        ' Each root is tied to one tab and one root index: "OTDR Files" to tab 0 and root 0, "OSA
        ' Files" to tab 1 and root 1, "LTS Files" to tab 3 and root 2. The node is shown only when
        ' the matching tab is open, and under the LTS root it is not added to the selection.
        If RootNode.Text = "OTDR Files" And Tab_Control.SelectedIndex = 0 Then
            TreeView1.SelectedNodes.Add(SelectedNode)
            TreeView1.Nodes(0).Expand()
            SelectedNode.EnsureVisible()
        End If
        If RootNode.Text = "OSA Files" And Tab_Control.SelectedIndex = 1 Then
            TreeView1.SelectedNodes.Add(SelectedNode)
            TreeView1.Nodes(1).Expand()
            SelectedNode.EnsureVisible()
        End If
        If RootNode.Text = "LTS Files" And Tab_Control.SelectedIndex = 3 Then
            TreeView1.Nodes(2).Expand()
            SelectedNode.EnsureVisible()
        End If
        ' Persists the changed tree to FileListSave.xml.
        SaveTreeView("FileListSave.xml")
    End Sub

#End Region

#Region "7000 Series Serial Communication"

    'CONSTANTS

    Public Sub Download7000ALTSFile()
        ' Reads one LTS file from SerialPortData, laid out as a name-length byte N, an N-byte name
        ' field ending at its first zero, a 4-byte big-endian data length L and then L data bytes.
        ' The data is written as <name>.lts in the chosen folder.
        Dim Byte1() As Byte
        Dim Byte2() As Byte
        Dim Str1 As String
        Dim Byte1Len As Integer = 2
        Dim Byte2Len As Integer = 2
        Dim FoundNull As Integer

        ReDim Byte1(Byte1Len - 1)
        ReDim Byte2(Byte2Len - 1)

        ' Invoke runs the tooltip update on the form's UI thread. The 60-second timeout covers the
        ' transfer, and HideConnectionToolTip removes the tip once all bytes are read.
        Me.Invoke(New UpdateConnectionToolTip_Delegate2(AddressOf UpdateConnectionToolTip2), "Downloading LTS file", TSB_ConnectionStatus.Bounds.X, TSB_ConnectionStatus.Bounds.Y + 30, 60000)

        Dim FileDirectory As String

        ' The target is the selected node if it is a folder, else its parent if that is a folder,
        ' else the FileDirectory setting; with no selection the setting is used directly. The
        ' other three download methods choose their folder the same way.
        If TreeView1.SelectedNodes.Count = 0 Then
            FileDirectory = My.Settings.FileDirectory
        ElseIf IO.Directory.Exists(TreeView1.SelectedNodes(0).Name) Then
            FileDirectory = TreeView1.SelectedNodes(0).Name
        Else
            If TreeView1.SelectedNodes(0).Parent Is Nothing Then
                FileDirectory = My.Settings.FileDirectory
            ElseIf IO.Directory.Exists(TreeView1.SelectedNodes(0).Parent.Name) Then
                FileDirectory = TreeView1.SelectedNodes(0).Parent.Name
            Else
                FileDirectory = My.Settings.FileDirectory
            End If
        End If

        ' The first buffered byte gives the name field size, so a name field holds at most 255
        ' bytes. That byte is then removed so the name field starts at index 0.
        Byte1Len = SerialPortData.Read(0)
        SerialPortData.Remove(0, 0)
        ReDim Preserve Byte1(Byte1Len - 1)

        ' GetNewBytes is called until the whole name field and the four length bytes after it are
        ' buffered, so the reads below stay within received data.
        While SerialPortData.GetWriteIndex < Byte1Len + 4
            GetNewBytes(False)
        End While

        ' Copies name bytes up to the first zero, after which FoundNull is the name length. E.g. N
        ' = 12 holding "TRACE" and seven zeros stops at FoundNull = 5; with no zero the loop ends
        ' with FoundNull = 12.
        For FoundNull = 0 To Byte1Len - 1
            Dim Temp As Byte = SerialPortData.Read(FoundNull)
            If Temp = 0 Then Exit For
            Byte1(FoundNull) = Temp
        Next

        ' Drops the whole name field, padding included, so the length word now sits at index 0.
        SerialPortData.Remove(0, Byte1Len - 1)
        Byte1Len = FoundNull

        ' The four bytes are combined big-endian: 00 00 04 00 gives 1024, and 00 01 00 00 gives
        ' 65536.
        Byte2Len = SerialPortData.Read(0)
        Byte2Len = Byte2Len << 8
        Byte2Len = Byte2Len Or SerialPortData.Read(1)
        Byte2Len = Byte2Len << 8
        Byte2Len = Byte2Len Or SerialPortData.Read(2)
        Byte2Len = Byte2Len << 8
        Byte2Len = Byte2Len Or SerialPortData.Read(3)

        ' Removes the length word so the data starts at index 0 and the wait below compares
        ' against L alone.
        SerialPortData.Remove(0, 3)
        ReDim Preserve Byte2(Byte2Len - 1)

        While SerialPortData.GetWriteIndex < Byte2Len
            GetNewBytes(False)
        End While

        For FoundNull = 0 To Byte2Len - 1
            Byte2(FoundNull) = SerialPortData.Read(FoundNull)
        Next

        SerialPortData.Remove(0, Byte2Len - 1)

        ' Trims Byte1 to the characters actually found, so zero padding does not enter the file
        ' name.
        ReDim Preserve Byte1(Byte1Len - 1)
        Str1 = System.Text.Encoding.ASCII.GetString(Byte1)

        Dim FileName As String
        ' LeafName keeps only the last path part of the device-supplied name, so the file lands
        ' directly in FileDirectory.
        FileName = FileDirectory + "\" + LeafName(Str1) + ".lts"

        Me.Invoke(New HideConnectionToolTip_Delegate(AddressOf HideConnectionToolTip))

        ' A write failure is reported in a message box. The bytes have already been consumed from
        ' SerialPortData either way.
        Try
            IO.File.WriteAllBytes(FileName, Byte2)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same framing as Download7000ALTSFile, but the L data bytes are RGB triples for a
    ''' 240 by 200 image saved as &lt;name&gt;.bmp.
    ''' </summary>
    Public Sub Download7000ASCPFile()
        Dim Byte1() As Byte
        Dim Byte2() As Byte
        Dim Str1 As String
        Dim Byte1Len As Integer = 2
        Dim Byte2Len As Integer = 2
        Dim FoundNull As Integer

        ReDim Byte1(Byte1Len - 1)
        ReDim Byte2(Byte2Len - 1)

        Me.Invoke(New UpdateConnectionToolTip_Delegate2(AddressOf UpdateConnectionToolTip2), "Downloading Scope file", TSB_ConnectionStatus.Bounds.X, TSB_ConnectionStatus.Bounds.Y + 30, 60000)

        Dim FileDirectory As String

        If TreeView1.SelectedNodes.Count = 0 Then
            FileDirectory = My.Settings.FileDirectory
        ElseIf IO.Directory.Exists(TreeView1.SelectedNodes(0).Name) Then
            FileDirectory = TreeView1.SelectedNodes(0).Name
        Else
            If TreeView1.SelectedNodes(0).Parent Is Nothing Then
                FileDirectory = My.Settings.FileDirectory
            ElseIf IO.Directory.Exists(TreeView1.SelectedNodes(0).Parent.Name) Then
                FileDirectory = TreeView1.SelectedNodes(0).Parent.Name
            Else
                FileDirectory = My.Settings.FileDirectory
            End If
        End If

        Byte1Len = SerialPortData.Read(0)
        SerialPortData.Remove(0, 0)
        ReDim Preserve Byte1(Byte1Len - 1)

        While SerialPortData.GetWriteIndex < Byte1Len + 4
            GetNewBytes(False)
        End While

        For FoundNull = 0 To Byte1Len - 1
            Dim Temp As Byte = SerialPortData.Read(FoundNull)
            If Temp = 0 Then Exit For
            Byte1(FoundNull) = Temp
        Next

        SerialPortData.Remove(0, Byte1Len - 1)
        Byte1Len = FoundNull

        Byte2Len = SerialPortData.Read(0)
        Byte2Len = Byte2Len << 8
        Byte2Len = Byte2Len Or SerialPortData.Read(1)
        Byte2Len = Byte2Len << 8
        Byte2Len = Byte2Len Or SerialPortData.Read(2)
        Byte2Len = Byte2Len << 8
        Byte2Len = Byte2Len Or SerialPortData.Read(3)

        SerialPortData.Remove(0, 3)
        ReDim Preserve Byte2(Byte2Len - 1)

        While SerialPortData.GetWriteIndex < Byte2Len
            GetNewBytes(False)
        End While

        For FoundNull = 0 To Byte2Len - 1
            Byte2(FoundNull) = SerialPortData.Read(FoundNull)
        Next

        SerialPortData.Remove(0, Byte2Len - 1)

        ReDim Preserve Byte1(Byte1Len - 1)
        Str1 = System.Text.Encoding.ASCII.GetString(Byte1)

        Dim FileName As String
        FileName = FileDirectory + "\" + LeafName(Str1) + ".bmp"

        Me.Invoke(New HideConnectionToolTip_Delegate(AddressOf HideConnectionToolTip))

        ' Pixels arrive row by row from the top left, three bytes each in R, G, B order, so a full
        ' image takes 240 * 200 * 3 = 144000 bytes.
        Dim Bitmap As New Bitmap(240, 200, Drawing.Imaging.PixelFormat.Format24bppRgb)
        Dim R, G, B As Integer
        Dim X, Y As Integer
        ' The loop counter also advances by two inside the body, so each pass consumes one pixel.
        ' E.g. FoundNull = 723 is pixel 241, which gives Y = 1 and X = 1.
        For FoundNull = 0 To Byte2Len - 1
            Y = Math.Floor(FoundNull / 3 / 240)
            X = (FoundNull / 3) - (Y * 240)
            R = Byte2(FoundNull)
            FoundNull = FoundNull + 1
            G = Byte2(FoundNull)
            FoundNull = FoundNull + 1
            B = Byte2(FoundNull)
            Bitmap.SetPixel(X, Y, Color.FromArgb(255, R, G, B))
        Next

        Try
            ' On Windows the replace leaves the path unchanged; on other platforms it turns the
            ' '\' joins into the platform separator.
            Bitmap.Save(FileName.Replace("\"c, IO.Path.DirectorySeparatorChar), Imaging.ImageFormat.Bmp)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

#Region "7800 Series Serial Communication"

    ''' <summary>
    ''' Downloads a batch of 156-byte OSA records. Unlike the 7000 methods, it leaves SerialPortData
    ''' in place and walks it with ByteIndex. Bytes 0-1 go into TempCount, bytes 2-3 give the record
    ''' count, and the records follow one after another.
    ''' </summary>
    Public Sub Download7800OSAFiles()
        Dim ByteIndex As Integer = 0
        Dim OSAData As System.IO.FileStream
        Dim OSABuffer(,) As Byte
        Dim TempCount As Integer
        Dim OSANum As Integer
        ReDim OSABuffer(OSANum, 156)
        Dim FileNameString As String
        Dim StringConvert As New System.Text.ASCIIEncoding
        Dim FileDirectory As String
        If TreeView1.SelectedNodes.Count = 0 Then
            FileDirectory = My.Settings.FileDirectory
        ElseIf IO.Directory.Exists(TreeView1.SelectedNodes(0).Name) Then
            FileDirectory = TreeView1.SelectedNodes(0).Name
        Else
            If TreeView1.SelectedNodes(0).Parent Is Nothing Then
                FileDirectory = My.Settings.FileDirectory
            ElseIf IO.Directory.Exists(TreeView1.SelectedNodes(0).Parent.Name) Then
                FileDirectory = TreeView1.SelectedNodes(0).Parent.Name
            Else
                FileDirectory = My.Settings.FileDirectory
            End If
        End If

        TempCount = SerialPortData.Read(ByteIndex)
        TempCount = TempCount << 8
        TempCount = TempCount Or SerialPortData.Read(ByteIndex + 1)

        ' E.g. bytes 00 05 at indices 2-3 mean five records, ending at offset 4 + 5 * 156 = 784.
        OSANum = SerialPortData.Read(ByteIndex + 2)
        OSANum = OSANum << 8
        OSANum = OSANum Or SerialPortData.Read(ByteIndex + 3)
        ByteIndex = ByteIndex + 4
        For i As Integer = 0 To OSANum - 1
            Dim temparray(13) As Byte
            Me.Invoke(New UpdateConnectionToolTip_Delegate(AddressOf UpdateConnectionToolTip), "Downloading OSA file" + " " + (i + 1).ToString + " of " + OSANum.ToString, TSB_ConnectionStatus.Bounds.X, TSB_ConnectionStatus.Bounds.Y + 30)

            ' Waits until a full record is buffered past ByteIndex, because records are read at
            ' absolute offsets.
            While SerialPortData.GetWriteIndex - ByteIndex < 156
                GetNewBytes(False)
            End While

            Dim TempArray1(156) As Byte
            TempArray1 = SerialPortData.Read(ByteIndex, 156)

            ByteIndex = ByteIndex + 156
            ' The file name is the record's first bytes up to a zero, at most 13, and no extension
            ' is added. temparray has 14 slots, so unused ones stay zero and are trimmed below.
            ' E.g. "OSA01.OSA" followed by a zero gives "OSA01.OSA".
            For j As Integer = 0 To 12
                If TempArray1(j) = 0 Then Exit For
                temparray(j) = TempArray1(j)
            Next
            FileNameString = StringConvert.GetString(temparray)
            FileNameString = FileNameString.Trim(ControlChars.NullChar)
            Try
                Dim FilePath As String = FileDirectory & "\" & LeafName(FileNameString)
                OSAData = System.IO.File.Create(FilePath)
                ' The whole record, name bytes included, becomes the file content.
                OSAData.Write(TempArray1, 0, 156)
                OSAData.Close()
                OSAData.Dispose()
            Catch ex As Exception
                ' A failed save ends the loop, so later records are neither saved nor read.
                MessageBox.Show("An error occured while saving the file. System message follows:" & vbCrLf & vbCrLf & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit For
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Receives a count byte and then, for each image, 65120 single bytes. Each byte is tripled
    ''' into an equal-RGB 24-bit pixel and written after a fixed 54-byte header as SCOPE1.bmp,
    ''' SCOPE2.bmp and so on.
    ''' </summary>
    Public Sub Download7800ScopeFiles()
        Dim NumScopes As Integer = 0
        Dim ScopeNum, ImageIndex As Integer
        ImageIndex = 0
        NumScopes = SerialPortData.Read(0)
        ' Drops the count byte so the image bytes start at index 0.
        SerialPortData.Remove(0)
        ' 195360 bytes is the 65120 source bytes times 3.
        Dim buffer(195359) As Byte
        Dim intFileName As String
        Dim FileDirectory As String
        If TreeView1.SelectedNodes.Count = 0 Then
            FileDirectory = My.Settings.FileDirectory
        ElseIf IO.Directory.Exists(TreeView1.SelectedNodes(0).Name) Then
            FileDirectory = TreeView1.SelectedNodes(0).Name
        Else
            If TreeView1.SelectedNodes(0).Parent Is Nothing Then
                FileDirectory = My.Settings.FileDirectory
            ElseIf IO.Directory.Exists(TreeView1.SelectedNodes(0).Parent.Name) Then
                FileDirectory = TreeView1.SelectedNodes(0).Parent.Name
            Else
                FileDirectory = My.Settings.FileDirectory
            End If
        End If
        For ScopeNum = 1 To NumScopes

            intFileName = "SCOPE" & Convert.ToString(ScopeNum) & ".bmp"

            Me.Invoke(New UpdateConnectionToolTip_Delegate(AddressOf UpdateConnectionToolTip), "Downloading Scope File " & ScopeNum.ToString & " of " & NumScopes.ToString & " to " & FileDirectory, TSB_ConnectionStatus.Bounds.X - 50, TSB_ConnectionStatus.Bounds.Y + 30)

            ' Waits for one image's 65120 bytes before copying.
            While SerialPortData.GetWriteIndex < 65120
                GetNewBytes(False)
            End While

            Dim intTemp As Integer
            Dim Index As Integer
            ImageIndex = 0
            ' Index advances by 3 per pass (two steps in the body plus Next), so 65120 passes fill
            ' all 195360 bytes. ImageIndex walks the source one byte at a time.
            For Index = 0 To 195358
                intTemp = SerialPortData.Read(ImageIndex)
                ImageIndex = ImageIndex + 1
                buffer(Index) = CByte(intTemp)
                Index = Index + 1
                buffer(Index) = CByte(intTemp)
                Index = Index + 1
                buffer(Index) = CByte(intTemp)
            Next
            ' The image bytes are removed before the file is opened. An image whose file cannot be
            ' created is skipped with Continue For without shifting the next image's bytes.
            SerialPortData.Remove(0, 65119)
            Dim binwriter As System.IO.BinaryWriter
            Try
                binwriter = New System.IO.BinaryWriter(New System.IO.FileStream(FileDirectory & "\" & intFileName, System.IO.FileMode.Create))
            Catch ex As Exception
                MessageBox.Show("Scope file could not be saved, system message follows:" & vbCrLf & vbCrLf & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Continue For
            End Try
            ' Fixed 54-byte header, written one byte at a time and identical for every image.
            binwriter.Write(Convert.ToByte(66))
            binwriter.Write(Convert.ToByte(77))
            binwriter.Write(Convert.ToByte(86))
            binwriter.Write(Convert.ToByte(251))
            binwriter.Write(Convert.ToByte(2))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(54))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(40))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(40))
            binwriter.Write(Convert.ToByte(1))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(220))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(1))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(24))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(32))
            binwriter.Write(Convert.ToByte(251))
            binwriter.Write(Convert.ToByte(2))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(0))
            binwriter.Write(Convert.ToByte(0))
            ' Closing the BinaryWriter also closes the FileStream it wraps.
            binwriter.Write(buffer)
            binwriter.Close()
        Next
        ' Shown with the 5-second timeout of UpdateConnectionToolTip after the last image.
        Me.Invoke(New UpdateConnectionToolTip_Delegate(AddressOf UpdateConnectionToolTip), "Scope file download complete!", TSB_ConnectionStatus.Bounds.X, TSB_ConnectionStatus.Bounds.Y + 30)

    End Sub

    ''' <summary>
    ''' Reads one fixed 1056-byte record, takes its name from offset 32 and saves the whole record
    ''' as &lt;name&gt;.osa.
    ''' </summary>
    Public Sub Download8100OSAFile()
        Dim Data() As Byte
        Dim FileNameArray() As Byte
        Dim FileNameString As String
        Dim IndexByte As Byte
        Dim i As Integer
        ReDim Data(1055)
        ReDim FileNameArray(16)

        Me.Invoke(New UpdateConnectionToolTip_Delegate2(AddressOf UpdateConnectionToolTip2), "Downloading file", TSB_ConnectionStatus.Bounds.X, TSB_ConnectionStatus.Bounds.Y + 30, 60000)

        Dim FileDirectory As String

        If TreeView1.SelectedNodes.Count = 0 Then
            FileDirectory = My.Settings.FileDirectory
        ElseIf IO.Directory.Exists(TreeView1.SelectedNodes(0).Name) Then
            FileDirectory = TreeView1.SelectedNodes(0).Name
        Else
            If TreeView1.SelectedNodes(0).Parent Is Nothing Then
                FileDirectory = My.Settings.FileDirectory
            ElseIf IO.Directory.Exists(TreeView1.SelectedNodes(0).Parent.Name) Then
                FileDirectory = TreeView1.SelectedNodes(0).Parent.Name
            Else
                FileDirectory = My.Settings.FileDirectory
            End If
        End If

        ' There is no length prefix here: exactly 1056 bytes are waited for, copied and then
        ' removed.
        While SerialPortData.GetWriteIndex < 1056
            GetNewBytes(False)
        End While

        For i = 0 To 1055
            Data(i) = SerialPortData.Read(i)
        Next
        SerialPortData.Remove(0, 1055)

        ' The name is up to 17 bytes starting at offset 32 and ends at the first zero, so after
        ' the loop i is the name length. "TEST1" followed by a zero gives i = 5 and a 5-byte
        ' array; with no zero among the 17 bytes, i is 17 and all are kept.
        For i = 0 To 16
            IndexByte = Data(i + 32)
            If IndexByte = 0 Then Exit For
            FileNameArray(i) = IndexByte
        Next
        ReDim Preserve FileNameArray(i - 1)
        FileNameString = System.Text.Encoding.ASCII.GetString(FileNameArray)

        Dim FileName As String = FileDirectory + "\" + LeafName(FileNameString) + ".osa"

        Me.Invoke(New HideConnectionToolTip_Delegate(AddressOf HideConnectionToolTip))

        Try
            ' Data, including its name bytes, is written unchanged.
            IO.File.WriteAllBytes(FileName, Data)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

End Class
