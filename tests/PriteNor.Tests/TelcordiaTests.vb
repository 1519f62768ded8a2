Imports PriteNor
Imports KeyEvent = PriteNor.frmTelcordiaHeader.TelcordiaFile.TelcordiaKeyEventsBlock.TelcordiaKeyEvent

''' <summary>
''' Telcordia .sor files (SR-4731 blocks, little-endian): open, export, header, event editing.
''' </summary>
Public Class TelcordiaTests

    ''' <summary>Writes strings NUL-terminated, Char() raw, and numbers little-endian.</summary>
    Private Shared Function Bytes(ByVal ParamArray Parts As Object()) As Byte()
        ' Each part is written according to its runtime type. A String is ASCII plus a NUL, a
        ' Char() is the bare ASCII of a fixed-width field, and a UShort() is two little-endian
        ' bytes per value.
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        For Each p As Object In Parts
            If TypeOf p Is String Then
                w.Write(Text.Encoding.ASCII.GetBytes(CStr(p) & vbNullChar))
            ElseIf TypeOf p Is Char() Then
                w.Write(Text.Encoding.ASCII.GetBytes(CType(p, Char())))
            ElseIf TypeOf p Is UShort() Then
                For Each v As UShort In CType(p, UShort())
                    w.Write(v)
                Next
            Else
                ' A late-bound call that picks the BinaryWriter overload of the value's runtime
                ' type. A bare Integer literal therefore takes four bytes, a CShort two and a
                ' CUInt four, so every literal's type sets the layout.
                w.Write(p)
            End If
        Next
        Return ms.ToArray
    End Function

    Private Shared Function Ev(ByVal Code As String, ByVal Loss As Short, ByVal Refl As Integer, ByVal Index As Integer, Optional ByVal Number As Short = 0) As Byte()
        ' One key event. Loss and Index are each written twice, in different field widths. Number
        ' defaults to 0, which is how the non-Standard file leaves its events unnumbered.
        Return Bytes(Number, 0, CShort(0), Loss, Refl, Code.ToCharArray, "LS".ToCharArray, 0, 0, 0, 0, 0, "P"c, Loss, CShort(350), CUInt(Index), Index)
    End Function

    ''' <summary>
    ''' A .sor of 1000 points 1 m apart (1550 nm, 30 ns, IOR 1.468): 1 dB/km of fibre, a 0.5 dB
    ''' splice at point 300, the end reflection at 700, and the link event. Standard leaves out
    ''' the link event, as SR-4731 has none (its End event at 699, a 1.2 dB end-to-end loss), and
    ''' spaces the points a hair under 1 m. Extra adds a block of another maker and the Cksum block.
    ''' </summary>
    Public Shared Function Sor(Optional ByVal Wavelength As Integer = 1550, Optional ByVal Standard As Boolean = False, Optional ByVal Extra As Boolean = False) As Byte()
        ' Point i below 700 is 10000 + i, plus 500 from point 300 on. Points 700 to 705 are 5000
        ' and the rest are 38000. With the 1 dB/km and 1 m spacing of the summary, one count is
        ' 0.001 dB, so the step of 500 between point 299 (10299) and point 300 (10800) is the 0.5
        ' dB splice.
        Dim Data(999) As UShort
        For i As Integer = 0 To 999
            Data(i) = CUShort(If(i < 700, 10000 + i + If(i >= 300, 500, 0), If(i < 706, 5000, 38000)))
        Next
        Dim Blocks As New List(Of Tuple(Of String, Byte()))
        ' Every block opens with its own name, NUL-terminated, matching its entry in the map. "C1"
        ' and "F1" are the cable and fibre IDs that the header tests read back.
        Blocks.Add(Tuple.Create("GenParams", Bytes("GenParams", "EN".ToCharArray, "C1", "F1", CShort(652), CShort(Wavelength), "A", "B", "CC", "BC".ToCharArray, 0, 0, "Op", "Note")))
        ' The wavelength is stored times ten (15500 for 1550), and 30 is the pulse width that is
        ' read back as "30ns". Standard differs only in the next value, which is what puts its
        ' points a hair under 1 m apart.
        Blocks.Add(Tuple.Create("FxdParams", Bytes("FxdParams", CUInt(1714557600), "km".ToCharArray, CUShort(Wavelength * 10), 0, 0, CUShort(1), CUShort(30), CUInt(If(Standard, 979340, 979345)), CUInt(1000), CUInt(146800),
                                                  CUShort(800), CUInt(4096), CUShort(60), CUInt(97934), 0, 0, CUShort(0), CShort(1000), CUShort(40000), CUShort(0), CUShort(0), CUShort(0), "ST".ToCharArray, New Byte(15) {})))
        If Standard Then
            ' Two numbered events, with the End at point 699 and a reflectance of -42000. The 1200
            ' that follows them is the 1.2 dB end-to-end loss.
            ' EventEditsOnSorAreSavedIntoKeyEvents checks that the End is written back with these
            ' values.
            Blocks.Add(Tuple.Create("KeyEvents", Bytes("KeyEvents", CShort(2), Ev("0F9999", 500, 0, 300, 1), Ev("1E9999", 0, -42000, 699, 2), 1200, 0, 0, CUShort(32000), 0, 0)))
        Else
            ' Three unnumbered events. The third, code "1L9999" at 700 with a loss of 1200, is the
            ' link event, which loads as the link row rather than an event row.
            Blocks.Add(Tuple.Create("KeyEvents", Bytes("KeyEvents", CShort(3), Ev("0F9999", 500, 0, 300), Ev("1E9999", 0, -14000, 700), Ev("1L9999", 1200, 0, 700), 0, 0, 0, CUShort(0), 0, 0)))
        End If
        ' One trace of 1000 points, written after the counts as raw little-endian UShorts.
        Blocks.Add(Tuple.Create("DataPts", Bytes("DataPts", CUInt(1000), CShort(1), CUInt(1000), CShort(1000), Data)))
        ' A block the reader does not know. SaveKeepsBlocksOfOtherMakersAndRenewsTheChecksum
        ' requires it to survive a save byte for byte.
        If Extra Then Blocks.Add(Tuple.Create("MakerBlk", Bytes("MakerBlk", 12345, "kept")))
        If Extra Then Blocks.Add(Tuple.Create("Cksum", Bytes("Cksum", CUShort(0))))
        Dim Entries As New List(Of Object)
        For Each b In Blocks
            ' A map entry is the block name, a revision of 200, and the length of the block's
            ' bytes as built above, name included.
            Entries.AddRange({b.Item1, CUShort(200), b.Item2.Length})
        Next
        ' The map's own head is "Map" and its NUL (4 bytes), plus a UShort (2), an Integer (4) and
        ' a Short (2). That makes 12 bytes, so MapLength covers the whole map block.
        Dim MapLength As Integer = Bytes(Entries.ToArray).Length + 12
        ' The block count is one more than Blocks because the map counts itself.
        Dim Map As Byte() = Bytes("Map", CUShort(200), MapLength, CShort(Blocks.Count + 1), Bytes(Entries.ToArray))
        ' The blocks follow the map in the order they were added, which is the order the map lists
        ' them.
        Dim File As Byte() = Map.Concat(Blocks.SelectMany(Function(b) b.Item2)).ToArray
        ' The CRC covers every byte before the Cksum value, including the map and the name of the
        ' Cksum block. It is written little-endian as the last two bytes of the file.
        If Extra Then BitConverter.GetBytes(Crc(File.Take(File.Length - 2))).CopyTo(File, File.Length - 2)
        Return File
    End Function

    ''' <summary>CRC-16/CCITT-FALSE, the checksum of the Cksum block over the bytes before it.</summary>
    Private Shared Function Crc(ByVal Data As IEnumerable(Of Byte)) As UShort
        ' MSB-first CRC with an initial value of FFFF. Each byte is XORed into the high byte, and
        ' then eight shifts follow. Each shift XORs in 1021 when the top bit was set before it,
        ' and the mask keeps c to 16 bits, because an Integer would otherwise keep the shifted-out
        ' bits.
        Dim c As Integer = &HFFFF
        For Each b As Byte In Data
            c = c Xor (CInt(b) << 8)
            For k As Integer = 1 To 8
                c = If((c And &H8000) <> 0, (c << 1) Xor &H1021, c << 1) And &HFFFF
            Next
        Next
        Return CUShort(c)
    End Function

    Private Shared Function Trc() As String
        ' The trace falls one count per point from 30000 until point 700, then stays flat at 2000.
        Dim Data = String.Join(vbCrLf, Enumerable.Range(0, 1000).Select(Function(i) If(i < 700, 30000 - i, 2000).ToString))
        ' It carries its own [EventTable], a splice at 300 and an end at 700. Loading takes these
        ' rows instead of analysing the trace. The "CAB" cable ID is what the export test expects
        ' to find in the .sor.
        Return String.Join(vbCrLf, "[TTI Trace File]", "[Wavelength]", "1310", "[/Wavelength]", "[IOR]", "1468", "[/IOR]", "[PulseWidth]", "Short", "[/PulseWidth]",
                           "[Range]", "Long", "[/Range]", "[Averages]", "2048", "[/Averages]", "[CurrentAverage]", "2048", "[/CurrentAverage]", "[ZeroOffset]", "0", "[/ZeroOffset]",
                           "[TimeStamp]", "2024-05-01 10:00", "[/TimeStamp]", "[TraceData]", Data, "[/TraceData]",
                           "[EventTable]", "300,0.300Km,0.50 dB,0.35dB,0.50dB,Splice", "700,0.700Km,N/A,0.35dB,0.70dB,End", "[/EventTable]", "[Header_CableID]", "CAB", "[/Header_CableID]", "")
    End Function

    Private Shared Function NodeOf(ByVal Main As frmMain, ByVal Name As String) As TreeNode
        ' The tree may list files after the form starts. The test waits for the node first; if the
        ' node never appears, First throws.
        TestApp.WaitFor(Function() Main.TreeView1.Nodes(0).Nodes.Cast(Of TreeNode).Any(Function(n) n.Text = Name))
        Return Main.TreeView1.Nodes(0).Nodes.Cast(Of TreeNode).First(Function(n) n.Text = Name)
    End Function

    ''' <summary>Selects the node and double-clicks it as the tree does.</summary>
    Private Shared Sub Open(ByVal Main As frmMain, ByVal Name As String)
        Dim Node As TreeNode = NodeOf(Main, Name)
        Main.TreeView1.SelectedNodes.Clear()
        Main.TreeView1.SelectedNodes.Add(Node)
        ' Calls the form's double-click handler directly, with a two-click left-button argument,
        ' so the tree's open path runs without mouse input.
        Main.NodeMouseDoubleClick(Main.TreeView1, New TreeNodeMouseClickEventArgs(Node, MouseButtons.Left, 2, 0, 0))
    End Sub

    Private Shared Function Points(ByVal Main As frmMain) As ZedGraph.PointPair()
        ' Curves are keyed by file path, so this reads only the primary trace's curve.
        Dim Curve As ZedGraph.IPointList = Main.OTDR_Graph.GraphPane.CurveList(Main.PrimaryTrace.FilePath).Points
        Return Enumerable.Range(0, Curve.Count).Select(Function(i) Curve(i)).ToArray
    End Function

    Private Shared Function Rows(ByVal List As ListView) As String()
        ' Joins each row's subitems with "|", so whole tables compare as string arrays before and
        ' after a save or a reload.
        Return List.Items.Cast(Of ListViewItem).Select(Function(r) String.Join("|", r.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text))).ToArray
    End Function

    <Fact>
    Public Sub OpenSorDrawsItsPointsAndEventsAndSaveWritesThemBack()
        Using Dir As New TestFolder
            Dir.Write("a.sor", Sor())
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                Open(Main, "a.sor")
                Assert.Equal(1, Main.LoadedTraces.Count)
                Assert.Equal({"1550", "30ns", "1km", "1.468"}, {Main.PrimaryTrace.Wavelength, Main.PrimaryTrace.PulseWidth, Main.PrimaryTrace.Range, Main.PrimaryTrace.IOR})
                Assert.Equal(1000, Points(Main).Length)
                ' Points are 1 m apart and X is in km, so point 700 lies at 0.7.
                Assert.Equal(0.7, Points(Main)(700).X, 4)
                Assert.Equal(29.9, Points(Main)(100).Y, 4)
                Assert.Equal({"Splice", "End"}, Main.EventList.Items.Cast(Of ListViewItem).Select(Function(r) r.SubItems(5).Text).ToArray)
                Assert.Equal({300, 700}, Main.EventIndex.Cast(Of Integer).ToArray)
                ' The link row's distance carries whatever unit string the settings hold, so the
                ' test builds the expected text from the same setting.
                Assert.Equal("0.700" & PriteNor.My.MySettings.Default.Units, Main.LinkList.Items(0).SubItems(2).Text)
                Dim Before = Points(Main).Select(Function(p) p.ToString).ToArray
                Dim EventsBefore = Rows(Main.EventList).Concat(Rows(Main.LinkList)).ToArray

                ' Saves the currently loaded trace, without naming it, to b.sor. The saved file
                ' keeps three events, the two rows plus the link row.
                Call New clsTelcordiaFile().SaveTelcordiaFile(Path.Combine(Dir.Path, "b.sor"))
                Dim Saved As New frmTelcordiaHeader.TelcordiaFile(Path.Combine(Dir.Path, "b.sor"))
                Saved.Load()
                Assert.Equal(3, Saved.KeyEventsBlock.NumberOfEvents)
                ' Opening the loaded a.sor again unloads it. Loading b.sor next makes b.sor the
                ' primary trace, so the comparisons below read its points and rows.
                Open(Main, "a.sor")
                Open(Main, "b.sor")
                Assert.Equal(Path.Combine(Dir.Path, "b.sor"), Main.PrimaryTrace.FilePath)
                Assert.Equal(Before, Points(Main).Select(Function(p) p.ToString).ToArray)
                Assert.Equal(EventsBefore, Rows(Main.EventList).Concat(Rows(Main.LinkList)).ToArray)
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    <Theory>
    <InlineData(0)>
    <InlineData(2000)>
    Public Sub TruncatedSorIsNotLoaded(ByVal Length As Integer)
        ' A length of 2000 bytes is shorter than the data alone, 1000 points of two bytes each, so
        ' the cut falls before the file's end. Zero gives an empty file.
        Using Dir As New TestFolder
            Dir.Write("cut.sor", Sor().Take(Length).ToArray)
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                Open(Main, "cut.sor")
                Assert.Equal(0, Main.LoadedTraces.Count)
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ExportTelcordiaWritesEachSelectedTraceAsSor()
        Using Dir As New TestFolder
            Dir.Write("t.TRC", Trc())
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                Open(Main, "t.TRC")
                Dim Before = Points(Main).ToArray
                Dim EventCount As Integer = Main.EventList.Items.Count + Main.LinkList.Items.Count
                ' Export writes the selected trace next to its source with ".sor" appended, and
                ' unloads it.
                Main.Menu_File_ExportTelcordia.PerformClick()
                Assert.Equal(0, Main.LoadedTraces.Count)
                Dim Sor As New frmTelcordiaHeader.TelcordiaFile(Path.Combine(Dir.Path, "t.TRC.sor"))
                Sor.Load()
                Assert.Equal("CAB", Sor.GeneralParamsBlock.CableID)
                Assert.Equal(EventCount, Sor.KeyEventsBlock.NumberOfEvents)
                Open(Main, "t.TRC.sor")
                Dim After = Points(Main).ToArray
                Assert.Equal(Before.Select(Function(p) p.Y), After.Select(Function(p) p.Y))
                ' The spacing written to the .sor need not give exactly the .TRC's distances. The
                ' test only requires them to agree within 0.00001 km.
                Assert.True(Before.Zip(After, Function(a, b) Math.Abs(a.X - b.X)).Max < 0.00001)
                Assert.Equal("0.300" & PriteNor.My.MySettings.Default.Units, Main.EventList.Items(0).SubItems(1).Text)
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub HeaderOnSorSavesGenParams()
        Using Dir As New TestFolder
            Dim File As String = Dir.Write("a.sor", Sor())
            Dim U As String = Dir.Write("u.sor", Sor())
            Dim T As String = Dir.Write("t.TRC", Trc())
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                ' Waits until the .TRC is listed too, so that Apply to Directory meets it in the
                ' tree.
                NodeOf(Main, "t.TRC")
                Open(Main, "a.sor")
                Main.OTDR_Header()
                Dim Header As frmTelcordiaHeader = PriteNor.My.MyProject.Forms.frmTelcordiaHeader
                Assert.Equal("C1", Header.txtCableId.Text)
                ' Both mass-apply buttons must be shown for a loaded .sor.
                Assert.True(Header.btnApplyToDirectory.Visible And Header.btnApplyToChecked.Visible)
                Header.txtCableId.Text = "NEW"
                Header.btnSaveChanges.PerformClick()
                Dim Saved As New frmTelcordiaHeader.TelcordiaFile(File)
                Saved.Load()
                Assert.Equal("NEW", Saved.GeneralParamsBlock.CableID)
                Assert.Equal("F1", Saved.GeneralParamsBlock.FiberID)
                ' Changing a header field must not drop the key events, which are still the three
                ' of the non-Standard file.
                Assert.Equal(3, Saved.KeyEventsBlock.NumberOfEvents)
                ' Apply to Directory writes the other .sor, listed after the .TRC, and leaves the .TRC
                ' to the OTDR header form.
                Main.OTDR_Header()
                Header = PriteNor.My.MyProject.Forms.frmTelcordiaHeader
                Header.txtCableId.Text = "DIR"
                ' Answers the confirmation that Apply to Directory shows before writing.
                Using New Dialogs
                    Header.btnApplyToDirectory.PerformClick()
                End Using
                Saved = New frmTelcordiaHeader.TelcordiaFile(U)
                Saved.Load()
                Assert.Equal("DIR", Saved.GeneralParamsBlock.CableID)
                ' Apply to Selected passes over a .TRC selected before the .sor too.
                Main.OTDR_Header()
                Header = PriteNor.My.MyProject.Forms.frmTelcordiaHeader
                Header.txtCableId.Text = "SEL"
                Main.TreeView1.SelectedNodes.Clear()
                Main.TreeView1.SelectedNodes.Add(NodeOf(Main, "t.TRC"))
                Main.TreeView1.SelectedNodes.Add(NodeOf(Main, "u.sor"))
                Using New Dialogs
                    Header.btnApplyToChecked.PerformClick()
                End Using
                Saved.Load()
                Assert.Equal("SEL", Saved.GeneralParamsBlock.CableID)
                ' The .TRC, though selected, must be left unchanged byte for byte.
                Assert.Equal(Trc(), IO.File.ReadAllText(T))
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub HeaderApplyToManySaysWhenAFileFails()
        Using Dir As New TestFolder
            Dir.Write("a.sor", Sor())
            ' An empty .sor fails to load. Each mass apply is expected to show its confirmation
            ' first and then one error.
            Dir.Write("b.sor", New Byte() {})
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                Open(Main, "a.sor")
                ' Apply to Directory stops at the empty b.sor, and says so.
                Main.OTDR_Header()
                Dim Header As frmTelcordiaHeader = PriteNor.My.MyProject.Forms.frmTelcordiaHeader
                Using Answer As New Dialogs
                    Header.btnApplyToDirectory.PerformClick()
                    Assert.Equal({"Confirm Mass Header Change", "Error"}, Answer.Shown.ToArray)
                End Using
                ' So does Apply to Selected.
                Main.OTDR_Header()
                Header = PriteNor.My.MyProject.Forms.frmTelcordiaHeader
                Main.TreeView1.SelectedNodes.Clear()
                Main.TreeView1.SelectedNodes.Add(NodeOf(Main, "b.sor"))
                Using Answer As New Dialogs
                    Header.btnApplyToChecked.PerformClick()
                    Assert.Equal({"Confirm Mass Header Change", "Error"}, Answer.Shown.ToArray)
                End Using
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub HeaderSaveOnAGoneFileOrTraceWritesNothing()
        Using Dir As New TestFolder
            Dim File As String = Dir.Write("a.sor", Sor())
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                Open(Main, "a.sor")
                ' Save on a trace whose file is gone says so; after the trace is unloaded it only closes.
                IO.File.Delete(File)
                Main.OTDR_Header()
                Dim Header As frmTelcordiaHeader = PriteNor.My.MyProject.Forms.frmTelcordiaHeader
                Using Answer As New Dialogs
                    Header.btnSaveChanges.PerformClick()
                    Assert.Equal({"Error"}, Answer.Shown.ToArray)
                End Using
                Assert.False(IO.File.Exists(File))
                Main.OTDR_Header()
                Header = PriteNor.My.MyProject.Forms.frmTelcordiaHeader
                Main.UnloadAllTraces()
                Header.btnSaveChanges.PerformClick()
                Assert.False(Header.Visible)
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SaveKeepsBlocksOfOtherMakersAndRenewsTheChecksum()
        Using Dir As New TestFolder
            ' The Standard file with Extra, so it has an unknown maker block and a checksum.
            Dim Original As Byte() = Sor(Standard:=True, Extra:=True)
            Dim File As String = Dir.Write("a.sor", Original)
            Dim F As New frmTelcordiaHeader.TelcordiaFile(File)
            F.Load()
            F.Save()
            ' Loading and saving with no change must reproduce the file exactly, the maker block
            ' and checksum included.
            Assert.Equal(Original, IO.File.ReadAllBytes(File))
            F = New frmTelcordiaHeader.TelcordiaFile(File)
            F.Load()
            F.GeneralParamsBlock.CableID = "NEW"
            F.Save()
            Dim Saved As Byte() = IO.File.ReadAllBytes(File)
            ' "NEW" is one character longer than "C1", so the file grows by exactly one byte. The
            ' checksum must then be recomputed over the new bytes.
            Assert.Equal(Original.Length + 1, Saved.Length)
            Assert.Equal(Crc(Saved.Take(Saved.Length - 2)), BitConverter.ToUInt16(Saved, Saved.Length - 2))
        End Using
    End Sub

    <Fact>
    Public Sub HeaderTextBeyondOneByteIsSavedAsQuestionMarks()
        Using Dir As New TestFolder
            Dim File As String = Dir.Write("a.sor", Sor())
            Dim F As New frmTelcordiaHeader.TelcordiaFile(File)
            F.Load()
            ' A first character outside one byte. The header is stored one byte per character, so
            ' it comes back as "?".
            F.GeneralParamsBlock.Operator_ = ChrW(&H141) & "ukasz"
            F.Save()
            F = New frmTelcordiaHeader.TelcordiaFile(File)
            F.Load()
            Assert.Equal("?ukasz", F.GeneralParamsBlock.Operator_)
        End Using
    End Sub

    <Fact>
    Public Sub InsertAtTheEndAddsTheEvent()
        Using Dir As New TestFolder
            Dim File As String = Dir.Write("a.sor", Sor(Standard:=True))
            Dim F As New frmTelcordiaHeader.TelcordiaFile(File)
            F.Load()
            ' Index 2 is just past the last of the two events, so a copy of event 0 is appended at
            ' the end.
            F.KeyEventsBlock.Insert(2, F.KeyEventsBlock.Events(0))
            F.Save()
            F = New frmTelcordiaHeader.TelcordiaFile(File)
            F.Load()
            Assert.Equal({"0F9999", "1E9999", "0F9999"}, F.KeyEventsBlock.Events.Select(Function(e) New String(e.EventCode)).ToArray)
        End Using
    End Sub

    ''' <summary>Bi-directional analysis takes two loaded .sor traces; else it says so and stops.</summary>
    <Fact>
    Public Sub BidirectionalWithoutTwoLoadedSorTracesShowsAnError()
        Using Dir As New TestFolder
            Dir.Write("a.sor", Sor())
            Dir.Write("t.TRC", Trc())
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                Using Answer As New Dialogs
                    ' Three attempts: with nothing loaded, with one .sor, and with a .sor and a
                    ' .TRC. Each must give an error. The traces opened meanwhile stay loaded.
                    Main.Menu_Features_Bidirectional.PerformClick()
                    Open(Main, "a.sor")
                    Main.Menu_Features_Bidirectional.PerformClick()
                    Open(Main, "t.TRC")
                    Main.Menu_Features_Bidirectional.PerformClick()
                    Assert.Equal({"Error", "Error", "Error"}, Answer.Shown.ToArray)
                End Using
                Assert.Equal(2, Main.LoadedTraces.Count)
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub EventEditsOnSorAreSavedIntoKeyEvents()
        Using Dir As New TestFolder
            Dim File As String = Dir.Write("a.sor", Sor(Standard:=True))
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                Open(Main, "a.sor")
                ' The link row is read from the End event; Set Launch moves it with the events.
                Main.EventList.Items(0).Selected = True
                ' Set Launch on the splice at point 300 first writes a ".orig" copy. It then
                ' stores 300 as the user offset and changes the code of the first event.
                Main.SetLaunch.PerformClick()
                Assert.True(IO.File.Exists(File & ".orig"))
                Dim Saved As New frmTelcordiaHeader.TelcordiaFile(File)
                Saved.Load()
                Assert.Equal(300, Saved.GeneralParamsBlock.UserOffsetDistance)
                Assert.Equal("6A", Saved.KeyEventsBlock.Events(0).EventCode(0) & Saved.KeyEventsBlock.Events(0).EventCode(1))
                ' The End, only moved, is written back as read: its number, code, reflectance, point.
                With Saved.KeyEventsBlock.Events(1)
                    ' The End keeps its number, code, reflectance and point. Only its distance
                    ' changes, from 699 to 699 - 300 = 399.
                    Assert.Equal("2 1E9999 -42000 699 399", String.Join(" ", .EventNumber, New String(.EventCode), .EventReflectance, .DataPointIndex, .DistanceInKmX1000))
                End With
                Dim Shown = Rows(Main.EventList).Concat(Rows(Main.LinkList)).ToArray
                Assert.Equal("E|Pass|0.399Km|N/A", String.Join("|", Shown.Last.Split("|"c).Take(4)))
                ' The first Open unloads and the second reloads, so the rows must come back
                ' exactly as they were shown before saving.
                Open(Main, "a.sor")
                Open(Main, "a.sor")
                Assert.Equal(Shown, Rows(Main.EventList).Concat(Rows(Main.LinkList)).ToArray)
                ' Refresh Splice Loss measures each row at its own point.
                Main.RefreshAnalysisToolStripMenuItem.PerformClick()
                ' After the refresh the splice shows 0.55 dB instead of the 0.5 dB written in the
                ' file.
                Assert.Equal("0.55 dB", Main.EventList.Items(0).SubItems(2).Text)

                Main.EventList.Items(0).Selected = False
                Main.EventList.Items(1).Selected = True
                ' Removing the End also drops the link row, which was read from it, so only one
                ' event is left.
                Main.RemoveEvent.PerformClick()
                ' Removing the end event also drops the link row at its distance.
                Saved.Load()
                Assert.Equal(1, Saved.KeyEventsBlock.NumberOfEvents)

                Main.AddEvent.PerformClick()
                Dim AddForm As frmAddEvent = PriteNor.My.MyProject.Forms.frmAddEvent
                AddForm.Location.Text = "0.100"
                AddForm.cmbEventType.SelectedIndex = 1
                AddForm.OK_Button.PerformClick()
                ' The new event is at 0.100 km. After the refresh it is saved as the second event,
                ' with a distance of 100.
                Main.RefreshAnalysisToolStripMenuItem.PerformClick()
                Saved.Load()
                Assert.Equal(2, Saved.KeyEventsBlock.NumberOfEvents)
                Assert.Equal(100, Saved.KeyEventsBlock.Events(1).DistanceInKmX1000)
                Main.EventList.SelectedItems.Cast(Of ListViewItem).ToList.ForEach(Sub(r) r.Selected = False)
                Main.EventList.Items(1).Selected = True
                ' Set Receive on that row changes the first character of its code to "9".
                Main.SetReceive.PerformClick()
                Saved.Load()
                Assert.Equal("9"c, Saved.KeyEventsBlock.Events(1).EventCode(0))
                Open(Main, "a.sor")
                Open(Main, "a.sor")
                Assert.Equal("L", Main.EventList.Items(0).Text)
                ' After reloading, the 300 m launch offset shifts the axis, so point 0 lies at
                ' -0.3 km.
                Assert.Equal(-0.3, Points(Main)(0).X, 4)
                ' An added reflection is saved with the reflectance its row shows, -56.9 dB here.
                Main.AddEvent.PerformClick()
                AddForm = PriteNor.My.MyProject.Forms.frmAddEvent
                AddForm.Location.Text = "0.390"
                AddForm.cmbEventType.SelectedIndex = 0
                AddForm.OK_Button.PerformClick()
                Saved.Load()
                ' The reflectance is saved in thousandths of a dB, so -56.9 dB becomes -56900.
                Assert.Equal(-56900, Saved.KeyEventsBlock.Events(2).EventReflectance)
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

End Class
