Imports System.Drawing
Imports PriteNor

''' <summary>
''' The file tree: the listing and the watcher, file management from the context menu, scope
''' images linked to traces.
''' </summary>
Public Class FileTreeTests

    ''' <summary>
    ''' Header line that every trace written by these tests starts with; the OVXA variant is made by
    ''' replacing "TTI" in it.
    ''' </summary>
    Private Const Trace As String = "[TTI Trace File]" & vbCrLf

    ''' <summary>Every node below the roots as "Root/.../Text", in tree order.</summary>
    Private Shared Function Listing(ByVal Main As frmMain) As String()
        ' Collects one "Root/…/Text" path per node, depth first, so the expected arrays in the
        ' tests read in tree order.
        Dim All As New List(Of String)
        ' Declared as Nothing first so that the lambda assigned below can call Walk on itself for
        ' each child.
        Dim Walk As Action(Of TreeNode, String) = Nothing
        Walk = Sub(n As TreeNode, p As String)
                   All.Add(p & n.Text)
                   For Each c As TreeNode In n.Nodes
                       Walk(c, p & n.Text & "/")
                   Next
               End Sub
        For Each Root As TreeNode In Main.TreeView1.Nodes
            For Each n As TreeNode In Root.Nodes
                ' Only the first word of the root's text is used, so "OTDR Files" becomes the
                ' prefix "OTDR/". The root node itself is never listed.
                Walk(n, Root.Text.Split(" "c)(0) & "/")
            Next
        Next
        Return All.ToArray
    End Function

    Private Shared Function Node(ByVal Main As frmMain, ByVal FilePath As String) As TreeNode
        ' Nodes are keyed by their full path, and Find searches all levels. FirstOrDefault gives
        ' Nothing when no node has that key, which is what the waits test for before a file has
        ' been listed.
        Return Main.TreeView1.Nodes.Find(Path.GetFullPath(FilePath), True).FirstOrDefault
    End Function

    ''' <summary>Makes the nodes the tree's selection, as clicks on them do.</summary>
    Private Shared Sub SelectNodes(ByVal Main As frmMain, ByVal ParamArray Paths As String())
        ' The earlier selection is cleared first, so only the given paths end up selected.
        Main.TreeView1.SelectedNodes.Clear()
        For Each p As String In Paths
            Main.TreeView1.SelectedNodes.Add(Node(Main, p))
        Next
        ' The context menu's show handler runs last, after the selection is set, so the menu's
        ' items reflect the nodes just selected.
        Main.ContextMenu_Show(Main.FileListContextMenu, EventArgs.Empty)
    End Sub

    ''' <summary>An OVXA raw dump: "SOF", 16 samples, then the 1056-byte header
    ''' (taken at 10:30 on 1 May 2020).</summary>
    Private Shared Function SofDump(ByVal Name As String) As Byte()
        ' 1096 bytes: 40 bytes before the header, and the 1056-byte header starting at offset 40,
        ' where the name is copied.
        Dim Data(1095) As Byte
        System.Text.Encoding.ASCII.GetBytes("SOF").CopyTo(Data, 0)
        Data(7) = 15
        System.Text.Encoding.ASCII.GetBytes(Name).CopyTo(Data, 40)
        Data(40 + 17) = &H5 : Data(40 + 18) = &H1E
        Data(40 + 19) = &H5 : Data(40 + 20) = &HBC
        ' Header bytes 32 to 36 carry the time that the converted file's [TimeStamp] tag is
        ' expected to show.
        Data(40 + 32) = 30 : Data(40 + 33) = 10 : Data(40 + 34) = 20 : Data(40 + 35) = 5 : Data(40 + 36) = 1
        Data(40 + 100) = &HFF
        Return Data
    End Function

    <Fact>
    Public Sub FileListFollowsTheDirectoryAndTheDisk()
        Using Dir As New TestFolder
            Directory.CreateDirectory(Dir.Path & "/Sub")
            Dir.Write("a.TRC", Trace)
            Dir.Write("Sub/b.sor", "")
            Dir.Write("x.osa", "")
            Dir.Write("y.lts", "<F1.0>")
            Dir.Write("script.lts", "SetPower(1)")
            Dir.Write("notes.txt", "")
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                ' Five entries are expected, so notes.txt and script.lts must not be listed.
                ' Folders come before files, and files follow case-insensitive name order, which
                ' puts t.001.TRC before T1.trc further on.
                TestApp.WaitFor(Function() Listing(Main).Length = 5)
                Assert.Equal({"OTDR/Sub", "OTDR/Sub/b.sor", "OTDR/a.TRC", "OSA/x.osa", "LTS/y.lts"}, Listing(Main))
                ' The watcher: created, renamed and deleted files; a raw SOF dump becomes a .trc.
                Dir.Write("Sub/c.TRC", Trace)
                File.Move(Dir.Path & "/a.TRC", Dir.Path & "/d.TRC")
                File.Delete(Dir.Path & "/Sub/b.sor")
                Dir.Write("raw.TRC", SofDump("T1"))
                ' The dump is named after the name in its header ("T1"), gets a .trc extension,
                ' and the raw file is removed. Six entries: c.TRC is added and b.sor is dropped.
                TestApp.WaitFor(Function() Listing(Main).Contains("OTDR/T1.trc") AndAlso Listing(Main).Length = 6)
                Assert.Equal({"OTDR/Sub", "OTDR/Sub/c.TRC", "OTDR/d.TRC", "OTDR/T1.trc", "OSA/x.osa", "LTS/y.lts"}, Listing(Main))
                Assert.False(File.Exists(Dir.Path & "/raw.TRC"))
                Assert.Contains("[TimeStamp]" & vbCrLf & New DateTime(2020, 5, 1, 10, 30, 0).ToString & vbCrLf, File.ReadAllText(Dir.Path & "/T1.trc"))
                ' A file that appears is selected as the tree's own node (Print Batch takes each once)
                ' and scrolled into view.
                Assert.All(Main.TreeView1.SelectedNodes.Cast(Of TreeNode), Sub(n) Assert.Same(Main.TreeView1, n.TreeView))
                ' Sub is expanded because c.TRC was created inside it.
                Assert.True(Node(Main, Dir.Path & "/Sub").IsExpanded)
                ' Refresh File List converts a raw 3-digit trace to a .TRC and lists it (by the next
                ' refresh at the latest: Mono lets the watcher read the new file before it is written),
                ' once also in a new folder.
                Dim Raw(8447) As Byte
                Raw(&H1FDE) = 5 : Raw(&H1FDF) = 1 : Raw(&H1FE0) = 20
                Dir.Write("t.001", Raw)
                Directory.CreateDirectory(Dir.Path & "/Raw")
                Dir.Write("Raw/u.002", Raw)
                ' Refresh is clicked only once the HDDMonitor thread has ended. Each pass then
                ' waits for both converted traces and for the thread to end again. The second pass
                ' picks up a file that the first pass read before it was fully written.
                For Each Pass As Integer In {1, 2}
                    TestApp.WaitFor(Function() Not Main.HDDMonitor.IsAlive)
                    Main.Menu_File_Refresh.PerformClick()
                    TestApp.WaitFor(Function() Listing(Main).Contains("OTDR/t.001.TRC") AndAlso Listing(Main).Contains("OTDR/Raw/u.002.TRC") AndAlso Not Main.HDDMonitor.IsAlive, 5)
                Next
                Assert.Equal({"OTDR/Raw", "OTDR/Raw/u.002.TRC", "OTDR/Sub", "OTDR/Sub/c.TRC", "OTDR/d.TRC", "OTDR/t.001.TRC", "OTDR/T1.trc", "OSA/x.osa", "LTS/y.lts"}, Listing(Main))
                ' The list is kept in FileListSave.xml (read back at start: see FileListSaveKeepsTheTree).
                Assert.Contains("<Node Text=""t.001.TRC"" Name=""" & Dir.Path & "/t.001.TRC""", File.ReadAllText(Dir.Path & "/FileListSave.xml"))
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub RefreshDropsAdjacentEntriesGoneFromDisk()
        Using Dir As New TestFolder
            Directory.CreateDirectory(Dir.Path & "/Sub")
            Dir.Write("Sub/c.TRC", Trace)
            Dir.Write("a.TRC", Trace)
            Dir.Write("b.TRC", Trace)
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                ' Four entries: Sub, Sub/c.TRC, a.TRC and b.TRC.
                TestApp.WaitFor(Function() Listing(Main).Length = 4)
                ' Gone while the watcher was off (as between runs): the folder's file, then the next file.
                Main.FileSystemWatcher.EnableRaisingEvents = False
                File.Delete(Dir.Path & "/Sub/c.TRC")
                File.Delete(Dir.Path & "/a.TRC")
                Main.Menu_File_Refresh.PerformClick()
                ' The two gone files sit next to each other in tree order, and both must go. Sub,
                ' which still exists on disk but now holds no trace, is expected to be gone as
                ' well, leaving one entry.
                TestApp.WaitFor(Function() Listing(Main).Length = 1 AndAlso Not Main.HDDMonitor.IsAlive, 5)
                Assert.Equal({"OTDR/b.TRC"}, Listing(Main))
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub WatcherLetsGoOfATraceGoneBeforeItIsRead()
        Using Dir As New TestFolder
            ' The form is built but not started, so the handler runs without a shown window or a
            ' directory scan.
            Dim Main As New frmMain
            ' The handler is called on its own thread for a Created event whose file was never
            ' written.
            Dim Run As New Threading.Thread(Sub() Main.FileSystemWatcherEvent(Main, New FileSystemEventArgs(WatcherChangeTypes.Created, Dir.Path, "gone.TRC")))
            Run.Start()
            ' The handler must return within 5 s. If it does not, the thread is aborted so that
            ' the test run can go on before the assert fails.
            Dim Ended As Boolean = Run.Join(5000)
            If Not Ended Then Run.Abort()
            Assert.True(Ended)
            Main.Dispose()
        End Using
    End Sub

    <Fact>
    Public Sub ContextMenuManagesFilesAndFolders()
        Using Dir As New TestFolder, Box As New Dialogs
            Directory.CreateDirectory(Dir.Path & "/Sub")
            Dir.Write("a.TRC", Trace)
            Dir.Write("b.TRC", Trace)
            Dir.Write("Sub/c1.TRC", Trace)
            Dir.Write("Sub/c2.TRC", Trace)
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                TestApp.WaitFor(Function() Listing(Main).Length = 5)
                SelectNodes(Main, Dir.Path & "/Sub/c1.TRC")
                Main.NewFolderToolStripMenuItem.PerformClick()
                ' The tree's new node is the one selected entry, scrolled into view.
                Dim Made As TreeNode = Node(Main, Dir.Path & "/Sub/New Folder")
                ' Only the new folder's node is selected; c1.TRC, which was selected before, no
                ' longer is.
                Assert.Equal({Made}, Main.TreeView1.SelectedNodes.Cast(Of TreeNode))
                Assert.True(Made.IsVisible)
                ' Copy a.TRC into the new folder, cut b.TRC into Sub.
                SelectNodes(Main, Dir.Path & "/a.TRC")
                Main.CopyToolStripMenuItem.PerformClick()
                SelectNodes(Main, Dir.Path & "/Sub/New Folder")
                Main.PasteToolStripMenuItem.PerformClick()
                SelectNodes(Main, Dir.Path & "/b.TRC")
                Main.CutToolStripMenuItem.PerformClick()
                SelectNodes(Main, Dir.Path & "/Sub")
                Main.PasteToolStripMenuItem.PerformClick()
                TestApp.WaitFor(Function() Listing(Main).Length = 7)
                ' Copy leaves a.TRC in the root, while cut and paste moves b.TRC into Sub. That
                ' gives seven entries.
                Assert.Equal({"OTDR/Sub", "OTDR/Sub/New Folder", "OTDR/Sub/New Folder/a.TRC", "OTDR/Sub/b.TRC", "OTDR/Sub/c1.TRC", "OTDR/Sub/c2.TRC", "OTDR/a.TRC"}, Listing(Main))
                ' Rename: in place for one node, frmMassRename for several.
                SelectNodes(Main, Dir.Path & "/a.TRC")
                Main.RenameToolStripMenuItem.PerformClick()
                ' The in-place edit box is the one TextBox the tree holds while a label is being
                ' edited.
                Main.TreeView1.Controls.OfType(Of TextBox).Single.Text = "z.TRC"
                ' EndEdit(False) commits the typed text rather than cancelling it, which renames
                ' a.TRC to z.TRC.
                Node(Main, Dir.Path & "/a.TRC").EndEdit(False)
                SelectNodes(Main, Dir.Path & "/Sub/b.TRC", Dir.Path & "/Sub/c1.TRC", Dir.Path & "/Sub/c2.TRC")
                Main.RenameToolStripMenuItem.PerformClick()
                Dim Mass As frmMassRename = PriteNor.My.MyProject.Forms.frmMassRename
                ' With find "c" and replace "m", c1.TRC and c2.TRC become m1.TRC and m2.TRC. b.TRC
                ' has no lowercase "c", so it stays as it is.
                Mass.tbFind.Text = "c"
                Mass.tbReplace.Text = "m"
                ' A name that the find text leaves as it is, is left alone without a word.
                Dim Before As Integer = Box.Shown.Count
                Mass.btnOK.PerformClick()
                Assert.Equal(Before, Box.Shown.Count)
                TestApp.WaitFor(Function() Listing(Main).Contains("OTDR/Sub/m2.TRC"))
                Assert.Equal({"OTDR/Sub", "OTDR/Sub/New Folder", "OTDR/Sub/New Folder/a.TRC", "OTDR/Sub/b.TRC", "OTDR/Sub/m1.TRC", "OTDR/Sub/m2.TRC", "OTDR/z.TRC"}, Listing(Main))
                ' Locate on Disk starts Explorer (its stand-in, stubs/explorer, on the PATH).
                SelectNodes(Main, Dir.Path & "/Sub")
                Main.LocateOnDiskToolStripMenuItem.PerformClick()
                ' Delete: several files after the question, then one file.
                SelectNodes(Main, Dir.Path & "/Sub/m1.TRC", Dir.Path & "/Sub/m2.TRC")
                Main.DeleteToolStripMenuItem1.PerformClick()
                SelectNodes(Main, Dir.Path & "/z.TRC")
                Main.DeleteToolStripMenuItem1.PerformClick()
                TestApp.WaitFor(Function() Listing(Main).Length = 4)
                Assert.Equal({"OTDR/Sub", "OTDR/Sub/New Folder", "OTDR/Sub/New Folder/a.TRC", "OTDR/Sub/b.TRC"}, Listing(Main))
                ' After the deletes, only Sub/New Folder/a.TRC and Sub/b.TRC are left on disk.
                Assert.Equal(3, Directory.GetFiles(Dir.Path, "*.TRC", SearchOption.AllDirectories).Length + 1)
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    ''' <summary>A plain left click on the node's label, its events in Mono's order (release after MouseClick).</summary>
    Private Shared Sub Click(ByVal Main As frmMain, ByVal Target As TreeNode)
        ' The point lies 2 pixels inside the node's bounds, on its label, with a click count of 1.
        Dim At As New MouseEventArgs(MouseButtons.Left, 1, Target.Bounds.X + 2, Target.Bounds.Y + 2, 0)
        For Each Raised As String In {"OnMouseDown", "OnMouseClick", "OnMouseUp"}
            ' The protected Control methods are called through reflection. Invoke dispatches
            ' virtually, so the tree's own overrides run, in the order Mono raises them.
            GetType(Control).GetMethod(Raised, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Main.TreeView1, {At})
        Next
    End Sub

    <Fact>
    Public Sub ClickSelectsTheNodeBeforeTheProgramReadsTheSelection()
        Using Dir As New TestFolder
            For Each Name As String In {"a.TRC", "b.TRC", "c.TRC"}
                Dir.Write(Name, LoadableTrace)
            Next
            Dim B As String = Path.Combine(Dir.Path, "b.TRC")
            Dim Main As frmMain = OtdrTests.StartOn(Dir, "a.TRC", "b.TRC", "c.TRC")
            Try
                OtdrTests.Open(Main, "a.TRC")
                OtdrTests.Open(Main, "b.TRC")
                OtdrTests.Open(Main, "c.TRC")
                ' One click on a loaded trace makes it primary.
                Click(Main, Node(Main, B))
                ' A single click, not a double-click, is enough to make b.TRC the primary trace.
                Assert.Equal(B, Main.PrimaryTrace.FilePath)
                ' New Folder selects its new node; a click on b selects b alone.
                Main.NewFolderToolStripMenuItem.PerformClick()
                Click(Main, Node(Main, B))
                ' The folder node that New Folder selected has been dropped, so b alone is
                ' selected.
                Assert.Equal({Node(Main, B)}, Main.TreeView1.SelectedNodes.Cast(Of TreeNode))
                ' Copy clears the selection; a click on b, still the tree's own selection, selects it again.
                Main.CopyToolStripMenuItem.PerformClick()
                Click(Main, Node(Main, B))
                ' The copy emptied SelectedNodes, but the click still has to select b again.
                Assert.Equal({Node(Main, B)}, Main.TreeView1.SelectedNodes.Cast(Of TreeNode))
            Finally
                OtdrTests.Finish(Main)
            End Try
        End Using
    End Sub

    ''' <summary>A TTI trace that loads: header tags, 1000 points, an empty event table.</summary>
    Private Shared Function LoadableTrace() As String
        Dim Tags As String = ""
        ' Each pair is a tag and its text. TraceData is 1000 lines falling by 20, from 30000 to
        ' 30000 - 999 × 20 = 10020.
        For Each t As String() In {({"Name", "T1"}), ({"Wavelength", "1310"}), ({"IOR", "1468"}), ({"PulseWidth", "Short"}), ({"Range", "Long"}), ({"Averages", "16"}), ({"CurrentAverage", "16"}), ({"ZeroOffset", "0"}), ({"TimeStamp", "2024-05-01 10:00"}),
                                   ({"TraceData", String.Join(vbCrLf, Enumerable.Range(0, 1000).Select(Function(i) CStr(30000 - i * 20)))}), ({"EventTable", ""})}
            ' Each tag is written as "[Tag]", its text and "[/Tag]", each followed by CR LF. The
            ' empty event table therefore gives an empty line between its tags.
            Tags &= "[" & t(0) & "]" & vbCrLf & t(1) & vbCrLf & "[/" & t(0) & "]" & vbCrLf
        Next
        Return Trace & Tags
    End Function

    ''' <summary>A 24-bit bitmap of the scope's size, 296 x 220.</summary>
    Private Shared Function Bmp(ByVal Dir As TestFolder, ByVal Name As String, ByVal Shade As Color) As String
        ' One flat colour over the whole bitmap, so any pixel, such as (10, 10), tells the images
        ' apart.
        Using Image As New Bitmap(296, 220, Imaging.PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(Image)
                g.Clear(Shade)
            End Using
            Image.Save(Path.Combine(Dir.Path, Name), Imaging.ImageFormat.Bmp)
        End Using
        Return Path.Combine(Dir.Path, Name)
    End Function

    <Fact>
    Public Sub ScopeImageIsLinkedViewedAndRemoved()
        Using Dir As New TestFolder, Box As New Dialogs
            Dim TracePath As String = Dir.Write("a.TRC", LoadableTrace)
            Dim Scope1 As String = Bmp(Dir, "SCOPE1.bmp", Color.Red)
            Dim Scope2 As String = Bmp(Dir, "SCOPE2.bmp", Color.Blue)
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                TestApp.WaitFor(Function() Node(Main, TracePath) IsNot Nothing)
                SelectNodes(Main, TracePath)
                ' The double-click loads the trace, so that the scope picture belongs to it.
                Main.NodeMouseDoubleClick(Main.TreeView1, New TreeNodeMouseClickEventArgs(Node(Main, TracePath), MouseButtons.Left, 2, 0, 0))
                ' A click on the scope picture links a chosen bitmap.
                Box.FileName = Scope1
                Main.ScopeImage_Click(Main.ScopeImage, New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
                Assert.Equal(Color.Red.ToArgb, CType(Main.ScopeImage.Image, Bitmap).GetPixel(10, 10).ToArgb)
                ' The link appears as the trace node's first child, labelled "[Scope Image]".
                Dim ScopeNode As TreeNode = Node(Main, TracePath).Nodes(0)
                Assert.Equal("[Scope Image]", ScopeNode.Text)
                ' The node's menu links another bitmap in its place, and views it.
                Main.TreeView1.SelectedNodes.Clear()
                Main.TreeView1.SelectedNodes.Add(ScopeNode)
                Main.ContextMenu_Show(Main.FileListContextMenu, EventArgs.Empty)
                Box.FileName = Scope2
                Main.ScopeToolStripMenuItem.PerformClick()
                Main.ViewScopeToolStripMenuItem.PerformClick()
                Dim View As frmScopeView = PriteNor.My.MyProject.Forms.frmScopeView
                Assert.Equal(Color.Blue.ToArgb, CType(View.PictureBox1.Image, Bitmap).GetPixel(10, 10).ToArgb)
                View.Close()
                ' Exactly one "[scope]" block is left, so linking SCOPE2 replaced the SCOPE1 block
                ' instead of adding a second one.
                Assert.Equal(1, Split(File.ReadAllText(TracePath), "[scope]").Length - 1)
                ' Deleting the node removes the link from the file.
                Main.DeleteToolStripMenuItem1.PerformClick()
                ' Removing the link leaves the trace text plus one extra CR LF.
                Assert.Equal(LoadableTrace() & vbCrLf, File.ReadAllText(TracePath))
                Assert.Empty(Node(Main, TracePath).Nodes)
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    ''' <summary>The window's code without its start, for the rules that need no window.</summary>
    Private Shared Function Code() As frmMain
        ' The object is created without running any constructor, so its controls and fields stay
        ' unset. Only methods that do not touch them can be called on it.
        Return CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(frmMain)), frmMain)
    End Function

    <Theory>
    <InlineData("/data/a.trc", True)>
    <InlineData("/data", False)>
    <InlineData("/data/../etc/a.trc", False)>
    Public Sub DownloadsMustLandInsideTheirFolder(ByVal Target As String, ByVal Inside As Boolean)
        ' The method is private, so it is looked up and invoked through reflection.
        Dim Check As Reflection.MethodInfo = GetType(frmMain).GetMethod("IsPathInsideFolder", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        ' The folder itself does not count as inside, and a path that climbs out through ".." is
        ' refused.
        Assert.Equal(Inside, Check.Invoke(Code(), {Target, "/data"}))
    End Sub

    <Theory>
    <InlineData("a.TRC", ".TRC", True)>
    <InlineData("a.sor", ".TRC", True)>
    <InlineData("a.007", ".TRC", True)>
    <InlineData("a.osa", ".TRC", False)>
    <InlineData("a.trcx", ".TRC", False)>
    <InlineData("a.007", "###", True)>
    <InlineData("a.TRC", "###", False)>
    <InlineData("a.osa", ".OSA", True)>
    <InlineData("a.lts", ".OSA", False)>
    Public Sub TreeRootsTakeTheirExtensions(ByVal Name As String, ByVal Root As String, ByVal Taken As Boolean)
        ' The ".TRC" root takes .TRC, .sor and three-digit extensions such as .007, but not .trcx.
        ' "###" takes only three-digit extensions.
        Assert.Equal(Taken, Code().ExtensionEquals(Name, Root))
    End Sub

    <Fact>
    Public Sub ScopeBlockFollowsTheTraceOnceAndGoes()
        Using Dir As New TestFolder
            Dim TracePath As String = Dir.Write("a.TRC", Trace)
            Dim Main As New frmMain
            Main.AppendScopeImageToTrace(TracePath, Bmp(Dir, "1.bmp", Color.Red))
            ' The second append replaces the first block, so only 2.bmp is expected in the file.
            Main.AppendScopeImageToTrace(TracePath, Bmp(Dir, "2.bmp", Color.Blue))
            ' The image starts right after "[scope]" and its CR LF, where SetupScopeDataStream reads it.
            Dim Expected As New List(Of Byte)(System.Text.Encoding.ASCII.GetBytes(Trace & "[scope]" & vbCrLf))
            ' The bitmap's bytes sit unchanged between "[scope]" CR LF and CR LF "[/scope]" CR LF.
            Expected.AddRange(File.ReadAllBytes(Dir.Path & "/2.bmp"))
            Expected.AddRange(System.Text.Encoding.ASCII.GetBytes(vbCrLf & "[/scope]" & vbCrLf))
            Assert.Equal(Expected.ToArray, File.ReadAllBytes(TracePath))
            Main.RemoveScopeLink(TracePath)
            ' As with the menu's delete, the block goes and one CR LF is left behind.
            Assert.Equal(Trace & vbCrLf, File.ReadAllText(TracePath))
            Main.Dispose()
        End Using
    End Sub

    <Fact>
    Public Sub FileListSaveKeepsTheTreeAndFallsBackToTheRoots()
        Using Dir As New TestFolder
            Dim Main As New frmMain
            ' The first argument becomes the node's Name (its key) and the last two are its image
            ' indexes.
            Main.TreeView1.Nodes.Add(Dir.Path, "OTDR Files", 10, 10)
            Dim Folder As TreeNode = Main.TreeView1.Nodes(0).Nodes.Add(Dir.Path & "/Sub", "Sub", 11, 11)
            ' The "[Scope Image]" child has no key.
            Folder.Nodes.Add(Dir.Path & "/Sub/a.TRC", "a.TRC", 5, 5).Nodes.Add("[Scope Image]")
            Dim Saved As String = Dir.Path & "/FileListSave.xml"
            Main.SaveTreeView(Saved)
            Main.TreeView1.Nodes.Clear()
            Main.LoadTreeView(Saved)
            Dim Loaded As TreeNode = Main.TreeView1.Nodes(0).Nodes(0)
            Assert.Equal({"OTDR Files", Dir.Path, "Sub", Dir.Path & "/Sub", "a.TRC", Dir.Path & "/Sub/a.TRC"}, {Main.TreeView1.Nodes(0).Text, Main.TreeView1.Nodes(0).Name, Loaded.Text, Loaded.Name, Loaded.Nodes(0).Text, Loaded.Nodes(0).Name})
            ' The saved indexes are not kept: the folder, saved with 11, loads with 10, and the
            ' file, saved with 5, loads with 12.
            Assert.Equal({10, 12}, {Loaded.ImageIndex, Loaded.Nodes(0).ImageIndex})
            ' The scope child is not restored on load.
            Assert.Empty(Loaded.Nodes(0).Nodes)
            ' A damaged list gives the three empty roots on the file directory.
            File.WriteAllText(Saved, "<TreeView><Node Text=""a"" ImageIndex=""x"">")
            Main.TreeView1.Nodes.Clear()
            Main.LoadTreeView(Saved)
            Assert.Equal({"OTDR Files", "OSA Files", "LTS Files"}, Main.TreeView1.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray)
            Main.Dispose()
        End Using
    End Sub

    <Fact>
    Public Sub RenameToATakenNameIsRefused()
        Using Dir As New TestFolder, Box As New Dialogs
            Dir.Write("a.TRC", Trace)
            ' b.TRC gets different text, so a rename that overwrote it would show in the file
            ' contents.
            Dir.Write("b.TRC", Trace.Replace("TTI", "OVXA"))
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                TestApp.WaitFor(Function() Listing(Main).Length = 2)
                SelectNodes(Main, Dir.Path & "/a.TRC")
                Main.RenameToolStripMenuItem.PerformClick()
                Dim Edit As New NodeLabelEditEventArgs(Node(Main, Dir.Path & "/a.TRC"), "b.TRC")
                ' The label-edit handler is called directly with the taken name, "b.TRC".
                Main.TreeView1_AfterLabelEdit(Main.TreeView1, Edit)
                Assert.True(Edit.CancelEdit)
                ' Both files keep their text, and the tree still lists both names unchanged.
                Assert.Equal({Trace, Trace.Replace("TTI", "OVXA")}, {File.ReadAllText(Dir.Path & "/a.TRC"), File.ReadAllText(Dir.Path & "/b.TRC")})
                Assert.Equal({"OTDR/a.TRC", "OTDR/b.TRC"}, Listing(Main))
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

End Class
