Imports PriteNor

''' <summary>
''' The OTDR tab: opening, viewing, analysing and editing traces, headers, macro bend, help.
''' </summary>
Public Class OtdrTests

    ''' <summary>A TTI .TRC: 1000 points of fibre (0.35 dB/km), a 0.5 dB splice at 300, the end at 700.</summary>
    Public Shared Function Trc(Optional ByVal Wavelength As Integer = 1310, Optional ByVal Events As String = Nothing, Optional ByVal Ovxa As Boolean = False) As String
        ' Tag writes "[t]", the value and "[/t]", each on its own line ended by CRLF; this is the
        ' layout MyGetParam reads back.
        Dim s As New Text.StringBuilder
        Dim Tag = Sub(t As String, v As String) s.Append("[" & t & "]" & vbCrLf & v & vbCrLf & "[/" & t & "]" & vbCrLf)
        ' The first line decides which reader is used. OVXA files also get a closing line, pulse
        ' and range written as 30ns and 1km, and a Resolution tag, where TTI files use Short and
        ' Long.
        s.Append(If(Ovxa, "[OVXA Trace File]", "[TTI Trace File]") & vbCrLf)
        Tag("Name", "T" & Wavelength)
        Tag("Wavelength", Wavelength.ToString)
        Tag("IOR", "1468")
        Tag("PulseWidth", If(Ovxa, "30ns", "Short"))
        Tag("Range", If(Ovxa, "1km", "Long"))
        If Ovxa Then Tag("Resolution", "High")
        Tag("Averages", "2048")
        Tag("CurrentAverage", "2048")
        Tag("ZeroOffset", "0")
        Tag("TimeStamp", "2024-05-01 10:00")
        Dim Data As New Text.StringBuilder
        ' Values are in thousandths of a dB: point 100 is 30000 - 35 = 29965, which reads back as
        ' 29.965. From point 300 on, every value is 500 lower, which is the 0.5 dB splice.
        For i As Integer = 0 To 999
            Dim v As Double
            ' The first 10 points form a flat launch level above the fibre.
            If i < 10 Then
                v = 40000
            ElseIf i < 700 Then
                v = 30000 - i * 0.35 - If(i >= 300, 500, 0)
            ElseIf i < 706 Then
                v = 35000
            Else
                ' Past the end, the noise cycles through 2000, 2030 and 2060.
                v = 2000 + (i Mod 3) * 30
            End If
            ' There is no CRLF after the last value, so the tag's own CRLF ends the block and no
            ' empty line is left to be read as a point.
            Data.Append(CInt(v) & If(i < 999, vbCrLf, ""))
        Next
        Tag("TraceData", Data.ToString)
        ' When Events is Nothing, [EventTable] is left out, so opening or clicking the trace makes
        ' the program analyse it.
        If Events IsNot Nothing Then Tag("EventTable", Events)
        Tag("Header_FiberID", "F1")
        If Ovxa Then s.Append("[/OVXA Trace File]" & vbCrLf)
        Return s.ToString
    End Function

    Public Shared Function NodeOf(ByVal Main As frmMain, ByVal Name As String) As TreeNode
        ' Looks in root 0, where trace files are listed; First throws if the name is missing.
        Return Main.TreeView1.Nodes(0).Nodes.Cast(Of TreeNode).First(Function(n) n.Text = Name)
    End Function

    ''' <summary>Selects the node and double-clicks it as the tree does.</summary>
    Public Shared Sub Open(ByVal Main As frmMain, ByVal Name As String)
        Dim Node As TreeNode = NodeOf(Main, Name)
        Main.TreeView1.SelectedNodes.Clear()
        Main.TreeView1.SelectedNodes.Add(Node)
        ' Clearing the selection first means the double click acts on this one file only.
        Main.NodeMouseDoubleClick(Main.TreeView1, New TreeNodeMouseClickEventArgs(Node, MouseButtons.Left, 2, 0, 0))
    End Sub

''' <summary>The event table the analysis writes for Trc: a splice at 298, the end at 699, the link.</summary>
    Public Const Table As String = "298,0.304Km,0.50 dB,0.206dB,0.056 dB,Splice" & vbCrLf & "699,0.714Km,N/A,0.204dB,0.077 dB,End" & vbCrLf & "0,0.714Km,N/A,0.940dB,0.64 dB,Link"

    ''' <summary>An 8448-byte OVX raw record (big-endian), which the scan converts to .TRC.</summary>
    Public Shared Function Raw() As Byte()
        ' 4064 big-endian samples fill the first 8128 bytes, and header fields follow at fixed
        ' offsets.
        Dim b(8447) As Byte
        ' Put keeps only the low 16 bits, so 40000 is stored as an unsigned word.
        Dim Put = Sub(At As Integer, v As Integer)
                      b(At) = CByte(v >> 8) : b(At + 1) = CByte(v And 255)
                  End Sub
        For i As Integer = 0 To 4063
            ' The shape is the same as Trc's, but the fibre falls one unit every three points.
            Put(2 * i, If(i < 10, 40000, If(i < 700, 30000 - i \ 3 - If(i >= 300, 500, 0), 2000)))
        Next
        b(&H1FC0) = Asc("R") : b(&H1FCF) = Asc("A")
        ' The wavelength, IOR and average counts are those the live trace test relies on: 1310 nm,
        ' 1468 for an IOR of 1.468, and 2048 of 2048.
        Put(&H1FD0, 1310) : Put(&H1FD2, 1468) : b(&H1FD5) = 1
        Put(&H1FD6, 2048) : Put(&H1FD8, 2048)
        b(&H1FDE) = 5 : b(&H1FDF) = 1 : b(&H1FE0) = 24
        Return b
    End Function

    Public Shared Function StartOn(ByVal Dir As TestFolder, ByVal ParamArray Names As String()) As frmMain
        Dim Main As frmMain = TestApp.Start(Dir.Path)
        ' Waits until every given name is listed; with no names, All is true at once.
        TestApp.WaitFor(Function() Names.All(Function(n) Main.TreeView1.Nodes(0).Nodes.Cast(Of TreeNode).Any(Function(x) x.Text = n)))
        Return Main
    End Function

    Public Shared Function MyGetParamOf(ByVal Main As frmMain, ByVal Text As String, ByVal Tag As String) As String
        ' The closing tag is built from the opening one, so a caller passes only the tag's name.
        Return Main.MyGetParam(Text, "[" & Tag & "]", "[/" & Tag & "]")
    End Function

    <Fact>
    Public Sub OpenTracesOfEachFormatOverlaysThemAndUnloadsOnSecondDoubleClick()
        Using Dir As New TestFolder
            Dir.Write("a.TRC", Trc(1310, Table))
            Dim NoTable As String = Dir.Write("b.TRC", Trc(1550))
            Dir.Write("c.trc", Trc(1550, Nothing, True))
            Dir.Write("e.001", Raw())
            ' raw.TRC's bytes come from a private static helper of FileTreeTests, reached by
            ' reflection; only its byte output is used here.
            Dir.Write("raw.TRC", CType(GetType(FileTreeTests).GetMethod("SofDump", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, {"T1"}), Byte()))
            Dim Main As frmMain = StartOn(Dir, "a.TRC", "b.TRC", "c.trc", "raw.TRC")
            Try
                ' The scan converts e.001 to e.001.TRC; the watcher may read that file while it is
                ' still being written and skip it, and File > Refresh lists it then.
                Main.Menu_File_Refresh.PerformClick()
                TestApp.WaitFor(Function() Main.TreeView1.Nodes(0).Nodes.Cast(Of TreeNode).Any(Function(x) x.Text = "e.001.TRC"))
                Open(Main, "a.TRC")
                Open(Main, "b.TRC")
                Open(Main, "c.trc")
                Open(Main, "e.001.TRC")
                ' Four files were opened and four traces are loaded; raw.TRC has not been opened
                ' yet.
                Assert.Equal(4, Main.LoadedTraces.Count)
                Assert.Equal(IO.Path.Combine(Dir.Path, "a.TRC"), Main.PrimaryTrace.FilePath)
                ' The file's table has three rows, but the Link row at point 0 is not listed among
                ' the events.
                Assert.Equal({"Splice", "End"}, Main.EventList.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(5).Text).ToArray)
                ' Entry 4 is expected at 1310 nm, the wavelength Raw writes, with its point 298 at
                ' the 0.304 km of the event table.
                Assert.Equal(1310.0, CDbl(Main.LoadedTraces(4).Wavelength))
                Assert.Equal(0.304, Main.OTDR_Graph.GraphPane.CurveList(Main.LoadedTraces(4).FilePath).Points(298).X, 2)
                ' A raw OVXA dump is converted to a .trc beside it, and nothing is plotted for it.
                Open(Main, "raw.TRC")
                ' Opening raw.TRC adds no trace: the count stays 4, and T1.trc, named after the
                ' dump's "T1", appears instead.
                Assert.Equal(4, Main.LoadedTraces.Count)
                Assert.True(IO.File.Exists(IO.Path.Combine(Dir.Path, "T1.trc")))
                ' A click on a loaded trace makes it primary; one with no [EventTable] is analysed and saved.
                Main.TreeView1.SelectedNodes.Clear()
                Main.TreeView1.SelectedNodes.Add(NodeOf(Main, "b.TRC"))
                Main.TreeViewMouseClick(Main.TreeView1, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
                Assert.Equal(NoTable, Main.PrimaryTrace.FilePath)
                ' Only the point indices are compared; the analysis writes the same ones as Table:
                ' 298, 699 and 0 for the link row.
                Assert.Equal({"298", "699", "0"}, MyGetParamOf(Main, IO.File.ReadAllText(NoTable), "EventTable").Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Split(","c)(0)).ToArray)
                Open(Main, "c.trc")
                ' Double-clicking a trace that is already loaded unloads it, leaving three.
                Assert.Equal(3, Main.LoadedTraces.Count)
            Finally
                Finish(Main)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ViewSettingsUnitsZoomCursorIorAndThresholds()
        Using Dir As New TestFolder
            Dim A As String = Dir.Write("a.TRC", Trc(1310, Table))
            Dim Main As frmMain = StartOn(Dir, "a.TRC")
            Try
                Open(Main, "a.TRC")
                Dim Curve = Main.OTDR_Graph.GraphPane.CurveList(A)
                ' Kf shows distances in kilofeet, so 0.304 km becomes 0.304 × 3.28084, about
                ' 0.997.
                Main.TSB_Unit_Kf.PerformClick()
                Assert.Equal(0.304 * 3.28084, Curve.Points(298).X, 2)
                Main.TSB_Unit_Km.PerformClick()
                Assert.Equal(0.304, Curve.Points(298).X, 2)
                Main.TSB_Zoom_4x.PerformClick()
                Assert.Equal(4, Main.Zoom)
                Dim Before As Integer = CInt(Main.Aindex)
                ' The key handler takes only the KeyEventArgs; Right moves cursor A forward by one
                ' point.
                Main.OTDR_Graph_KeyDown(New KeyEventArgs(Keys.Right))
                Assert.Equal(Before + 1, CInt(Main.Aindex))
                Main.OTDR_Graph_KeyDown(New KeyEventArgs(Keys.Enter))
                ' Enter is expected to put cursor A on the end event's point, 699.
                Assert.Equal(699, CInt(Main.Aindex))
                ' Setting the text applies the threshold with no key press. The splice's 0.50 dB
                ' is above 0.3 and fails, and the value is saved in the settings.
                Main.TSB_PassFail_Splice_Box.Text = "0.3"
                Assert.Equal("Fail", Main.EventList.Items(0).SubItems(6).Text)
                Assert.Equal(0.3, PriteNor.My.MySettings.Default.PassFailThreshSplice)
                Main.TSB_IOR_Box.Text = "1.500"
                ' Any dialog the IOR change shows goes to the Dialogs helper, so the test does not
                ' wait for a user.
                Using New Dialogs
                    Invoke(Main, "IORbox_KeyDown", New KeyEventArgs(Keys.Enter))
                End Using
                ' The file stores IOR × 1000. Distances scale by the old IOR over the new one:
                ' 0.304 × 1.468 / 1.5 is about 0.2975 km.
                Assert.Equal("1500", MyGetParamOf(Main, IO.File.ReadAllText(A), "IOR"))
                Assert.Equal(0.304 * 1.468 / 1.5, Curve.Points(298).X, 2)
                ' The reanalysed table shows as on load: the end row "E", the link row kept.
                Assert.Equal({"1", "E"}, Main.EventList.Items.Cast(Of ListViewItem).Select(Function(r) r.Text).ToArray)
                Assert.Equal("Link", Main.LinkList.Items(0).SubItems(6).Text)
            Finally
                Finish(Main)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub OffsetAndUnitsShiftEveryPointOfATraceOver32767Points()
        Using Dir As New TestFolder
            ' Appending 32000 noise points makes 33000 in all, more than a 16-bit signed index can
            ' count, and the test checks that the last point still moves.
            Dim A As String = Dir.Write("a.TRC", Trc(1310, Table).Replace(vbCrLf & "[/TraceData]", String.Concat(Enumerable.Repeat(vbCrLf & "2000", 32000)) & vbCrLf & "[/TraceData]"))
            Dim Main As frmMain = StartOn(Dir, "a.TRC")
            Try
                Open(Main, "a.TRC")
                Dim Curve = Main.OTDR_Graph.GraphPane.CurveList(A)
                Dim X As Double = Curve.Points(Curve.Points.Count - 1).X, Y As Double = Curve.Points(Curve.Points.Count - 1).Y
                Main.TSB_DBOffset_Box.Text = "2"
                ' The offset applies on Enter, and the Y of the last point must rise by exactly 2.
                Main.OTDR_ToolBarClick_DBOffset(Main.TSB_DBOffset_Box, New KeyEventArgs(Keys.Enter))
                Assert.Equal(Y + 2, Curve.Points(Curve.Points.Count - 1).Y, 3)
                Main.TSB_Unit_Kf.PerformClick()
                ' The unit change must reach the last point as well.
                Assert.Equal(X * 3.2808399, Curve.Points(Curve.Points.Count - 1).X, 3)
            Finally
                Finish(Main)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub EventsAddRemoveDeleteKeyAndRefreshAreSavedInTheFile()
        Using Dir As New TestFolder
            Dim A As String = Dir.Write("a.TRC", Trc(1310, Table))
            Dim Main As frmMain = StartOn(Dir, "a.TRC")
            ' Rows reads the table from disk on each call, sorts it by point index and keeps
            ' "index,type", so it checks what was saved, not what is on screen.
            Dim Rows = Function() MyGetParamOf(Main, IO.File.ReadAllText(A), "EventTable").Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).OrderBy(Function(l) CInt(l.Split(","c)(0))).Select(Function(l) l.Split(","c)(0) & "," & l.Split(","c).Last.Trim).ToArray
            Try
                Open(Main, "a.TRC")
                ' This is the default instance of the add form. Modify uses it again, so it is
                ' fetched again below.
                Dim Add As frmAddEvent = PriteNor.My.MyProject.Forms.frmAddEvent
                ' The schematic labels the end row "E"; Remove, Add and Modify renumber around it.
                Assert.Equal("E", Main.EventList.Items(1).Text)
                ' Each edit puts the splice after the edited event back at its point 298 (rows by point).
                Main.AddEvent.PerformClick()
                ' 0.100 km with event type 4 is expected to become a Ghost at point 97.
                Add.Location.Text = "0.100"
                Add.cmbEventType.SelectedIndex = 4
                Add.OK_Button.PerformClick()
                Assert.Equal({"0,Link", "97,Ghost", "298,Splice", "699,End"}, Rows())
                Main.EventList.Items(0).Selected = True
                Main.ModifyEvent.PerformClick()
                Add = PriteNor.My.MyProject.Forms.frmAddEvent
                ' Moving the selected Ghost to 0.050 km puts it at point 49.
                Add.Location.Text = "0.050"
                Add.OK_Button.PerformClick()
                Assert.Equal({"0,Link", "49,Ghost", "298,Splice", "699,End"}, Rows())
                Main.EventList.Items(0).Selected = True
                Main.RemoveEvent.PerformClick()
                Assert.Equal({"0,Link", "298,Splice", "699,End"}, Rows())
                Assert.Equal({"1", "E"}, Main.EventList.Items.Cast(Of ListViewItem).Select(Function(r) r.Text).ToArray)
                Main.EventList.Items(0).Selected = True
                ' The Delete key removes the selected splice as well, which leaves the end, "E",
                ' as the only listed event.
                Invoke(Main, "EventList_KeyDown", New KeyEventArgs(Keys.Delete))
                Assert.Equal({"0,Link", "699,End"}, Rows())
                Assert.Equal("E", Main.EventList.Items(0).Text)
                ' Refresh runs the analysis again and writes the splice at 298 back.
                Main.RefreshAnalysisToolStripMenuItem.PerformClick()
                Assert.Equal({"0,Link", "298,Splice", "699,End"}, Rows())
                ' A distance takes the nearest point's index; one past the trace's end adds none.
                Main.AddEventIndexFromDistance(0.304)
                Main.AddEventIndexFromDistance(100.0)
                ' 0.304 km gives point 298, and 100 km adds nothing, so the last entry is still
                ' 298.
                Assert.Equal(298, CInt(Main.EventIndex(Main.EventIndex.Count - 1)))
            Finally
                Finish(Main)
            End Try
        End Using
    End Sub

    ''' <summary>A live frame with nothing loaded, Raw's samples at 1310 nm, IOR 1.468, 2048 of 2048 averages: from
    ''' an OVX-E (30 ns, range 1 km, high resolution) or from an older OTDR (Short pulse, short range).</summary>
    <Theory>
    <InlineData(True, 0.000125)>
    <InlineData(False, 0.00025)>
    Public Sub ALiveTraceBecomesThePrimaryInTheChosenUnits(ByVal ASeries As Boolean, ByVal KmPerPoint As Double)
        Using Dir As New TestFolder
            Dim Main As frmMain = StartOn(Dir)
            Try
                ' The frame is 8146 bytes. The A-series form carries 8000 sample bytes after a
                ' 23-byte head, and the older form carries 8128 after 18.
                Dim Frame(8145) As Byte
                If ASeries Then
                    Array.Copy(Raw(), 0, Frame, 23, 8000)
                    Frame(7) = &HF : Frame(8) = &HA0 : Frame(9) = 5 : Frame(10) = &H1E : Frame(12) = 2
                    Frame(14) = 5 : Frame(15) = &HBC : Frame(18) = 8 : Frame(20) = 8 : Frame(22) = 1
                Else
                    Array.Copy(Raw(), 0, Frame, 18, 8128)
                    Frame(5) = 5 : Frame(6) = &H1E : Frame(10) = 5 : Frame(11) = &HBC : Frame(14) = 8 : Frame(16) = 8
                End If
                ' The frame is queued as data from the serial port, and GetASeriesTrace or
                ' GetTrace reads it below.
                Main.SerialPortData.Add(Frame)
                Main.Connection.Connected = True
                Main.TSB_LiveScan.Checked = True
                ' Both units are read from the same frame, so the distances must change with the
                ' Units setting alone.
                For Each Unit As String In {"Km", "Mi"}
                    PriteNor.My.MySettings.Default.Units = Unit
                    If ASeries Then Main.GetASeriesTrace() Else Main.GetTrace()
                    Assert.Equal("Live", Main.PrimaryTrace.FilePath)
                    ' For the A-series case: 100 × 0.000125 × 1.499 / 1.468 is about 0.012764 km,
                    ' or 0.007931 after the mile factor.
                    Assert.Equal(100 * KmPerPoint * 1.499 / 1.468 * If(Unit = "Mi", 0.6213712, 1), Main.OTDR_Graph.GraphPane.CurveList("Live").Points(100).X, 6)
                Next
            Finally
                ' These are reset before closing, so the form is not left connected with live scan
                ' on.
                Main.Connection.Connected = False
                Main.TSB_LiveScan.Checked = False
                Finish(Main)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub HeaderSaveAndApplyToDirectoryKeepTheScopeBlock()
        Using Dir As New TestFolder
            ' The block is 195414 bytes of a repeating 0 to 250 pattern, so any changed, dropped
            ' or shifted byte makes the comparison fail.
            Dim Scope(195413) As Byte
            For i As Integer = 0 To Scope.Length - 1 : Scope(i) = CByte(i Mod 251) : Next
            ' The header is text and the scope block is binary, so the file is joined from them as
            ' bytes.
            Dim Head As Byte() = Text.Encoding.ASCII.GetBytes(Trc(1310, Table) & "[scope]" & vbCrLf)
            Dim A As String = Dir.Write("a.TRC", Head.Concat(Scope).Concat(Text.Encoding.ASCII.GetBytes(vbCrLf & "[/scope]" & vbCrLf)).ToArray)
            Dim B As String = Dir.Write("b.TRC", Trc(1550, Table))
            Dim C As String = Dir.Write("c.sor", TelcordiaTests.Sor())
            Dim Main As frmMain = StartOn(Dir, "a.TRC", "b.TRC", "c.sor")
            Try
                Open(Main, "a.TRC")
                Main.OTDR_Header()
                Dim Form As frmOTDRHeader = PriteNor.My.MyProject.Forms.frmOTDRHeader
                Assert.Equal("F1", Form.txtFiberID.Text)
                Form.txtCustomer.Text = "ACME"
                ' A non-ASCII header character takes two bytes in the file, before the scope block.
                Form.txtCableId.Text = "Kåbel"
                Form.btnSaveChanges.PerformClick()
                Dim Saved As Byte() = IO.File.ReadAllBytes(A)
                ' ASCII decoding turns each byte into one character, so IndexOf gives a byte
                ' offset even after the two-byte character; adding 9 skips "[scope]" and its CRLF.
                Dim At As Integer = Text.Encoding.ASCII.GetString(Saved).IndexOf("[scope]") + 9
                Assert.Equal(Scope, Saved.Skip(At).Take(Scope.Length).ToArray)
                Assert.Equal("ACME", MyGetParamOf(Main, IO.File.ReadAllText(A), "Header_Customer"))
                Main.OTDR_Header()
                Form = PriteNor.My.MyProject.Forms.frmOTDRHeader
                Form.txtOperator.Text = "Ann"
                Using New Dialogs
                    ' Applying to the directory writes the form's header into the folder's other
                    ' trace files. a.TRC's scope block is compared again after this second
                    ' rewrite.
                    Form.btnApplyToDirectory.PerformClick()
                End Using
                Assert.Equal("Ann", MyGetParamOf(Main, IO.File.ReadAllText(B), "Header_OperatorName"))
                Saved = IO.File.ReadAllBytes(A)
                Assert.Equal(Scope, Saved.Skip(Text.Encoding.ASCII.GetString(Saved).IndexOf("[scope]") + 9).Take(Scope.Length).ToArray)
                ' The customer from the earlier save reaches b.TRC as well.
                Assert.Equal("ACME", MyGetParamOf(Main, IO.File.ReadAllText(B), "Header_Customer"))
                Main.OTDR_Header()
                Form = PriteNor.My.MyProject.Forms.frmOTDRHeader
                Form.txtOperator.Text = "Bob"
                ' Applying to checked files uses the tree selection, here c.sor and b.TRC.
                Main.TreeView1.SelectedNodes.Clear()
                Main.TreeView1.SelectedNodes.Add(NodeOf(Main, "c.sor"))
                Main.TreeView1.SelectedNodes.Add(NodeOf(Main, "b.TRC"))
                Using New Dialogs
                    Form.btnApplyToChecked.PerformClick()
                End Using
                Assert.Equal("Bob", MyGetParamOf(Main, IO.File.ReadAllText(B), "Header_OperatorName"))
                ' The .sor, of the folder and selected, is left to the Telcordia header form.
                Assert.Equal(TelcordiaTests.Sor(), IO.File.ReadAllBytes(C))
            Finally
                Finish(Main)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub MacroBendOfTwoTracesWritesMacroRowsIntoThePrimary()
        Using Dir As New TestFolder
            ' a.TRC at 1550 nm has a 0.90 dB splice and b.TRC at 1310 nm has 0.30 dB; their
            ' difference is the +0.6 expected in the macro row.
            Dim Long1550 As String = Dir.Write("a.TRC", Trc(1550, Table.Replace("0.50 dB", "0.90 dB")))
            Dir.Write("b.TRC", Trc(1310, Table.Replace("0.50 dB", "0.30 dB")))
            Dim Main As frmMain = StartOn(Dir, "a.TRC", "b.TRC")
            Try
                Open(Main, "a.TRC")
                Open(Main, "b.TRC")
                Using Answer As New Dialogs
                    Main.Menu_Features_MacroBend.PerformClick()
                    ' Answer.Shown lists the titles of the dialogs shown, here only "Results".
                    Assert.Equal({"Results"}, Answer.Shown.ToArray)
                End Using
                Assert.Contains("+0.6", MyGetParamOf(Main, IO.File.ReadAllText(Long1550), "EventTable"))
                ' The macro row comes first and moves the splice to 2, while the end stays "E".
                Assert.Equal({"1 Macro", "2 Splice", "E End"}, Main.EventList.Items.Cast(Of ListViewItem).Select(Function(i) i.Text & " " & i.SubItems(5).Text))
                ' A second run answered Yes removes the macros; the Link row stays in the file and on screen, and the End is "E".
                Using Answer As New Dialogs
                    Main.Menu_Features_MacroBend.PerformClick()
                    Assert.Equal({"Warning"}, Answer.Shown.ToArray)
                End Using
                ' The table comes back as written, except that MyGetParam returns it with a
                ' trailing carriage return.
                Assert.Equal(Table.Replace("0.50 dB", "0.90 dB") & vbCr, MyGetParamOf(Main, IO.File.ReadAllText(Long1550), "EventTable"))
                Assert.Equal({"1 Splice", "E End"}, Main.EventList.Items.Cast(Of ListViewItem).Select(Function(i) i.Text & " " & i.SubItems(5).Text))
                Assert.Equal({"E"}, Main.LinkList.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
            Finally
                Finish(Main)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub DynamicHelpWindowAndAbout()
        Using Dir As New TestFolder
            Dim Main As frmMain = StartOn(Dir)
            Try
                ' Each click toggles the window and switches the menu text between Show and Hide.
                Main.Menu_Help_Tutorial.PerformClick()
                Assert.True(PriteNor.My.MyProject.Forms.frmTutorialWindow.Visible)
                Assert.Equal("Hide Dynamic Help Window", Main.Menu_Help_Tutorial.Text)
                Main.Menu_Help_Tutorial.PerformClick()
                Assert.Equal("Show Dynamic Help Window", Main.Menu_Help_Tutorial.Text)
                Using Answer As New Dialogs
                    Main.Menu_Help_About.PerformClick()
                    Assert.Equal({"About"}, Answer.Shown.ToArray)
                End Using
            Finally
                Finish(Main)
            End Try
        End Using
    End Sub

    <Theory>
    <InlineData("abc")>
    <InlineData("2.5")>
    Public Sub IorBoxRejectsMalformedOrOutOfRangeValues(ByVal Typed As String)
        Using Dir As New TestFolder
            Dim A As String = Dir.Write("a.TRC", Trc(1310, Table))
            Dim Main As frmMain = StartOn(Dir, "a.TRC")
            Try
                Open(Main, "a.TRC")
                Main.TSB_IOR_Box.Text = Typed
                Using Answer As New Dialogs
                    Invoke(Main, "IORbox_KeyDown", New KeyEventArgs(Keys.Enter))
                    ' Two dialogs are shown, titled "Warning" and "".
                    Assert.Equal({"Warning", ""}, Answer.Shown.ToArray)
                End Using
                ' The box goes back to the current IOR, and neither the file nor the distances
                ' change.
                Assert.Equal("1.468", Main.TSB_IOR_Box.Text)
                Assert.Equal("1468", MyGetParamOf(Main, IO.File.ReadAllText(A), "IOR"))
                Assert.Equal(0.304, Main.OTDR_Graph.GraphPane.CurveList(A).Points(298).X, 2)
            Finally
                Finish(Main)
            End Try
        End Using
    End Sub

    <Theory>
    <InlineData("0.6", 0.6, "Pass")>
    <InlineData("x", 0.0, "Fail")>
    Public Sub SpliceThresholdBoxIsKeptAndMarksTheEvents(ByVal Typed As String, ByVal Kept As Double, ByVal Mark As String)
        Using Dir As New TestFolder
            Dir.Write("a.TRC", Trc(1310, Table))
            Dim Main As frmMain = StartOn(Dir, "a.TRC")
            Try
                Open(Main, "a.TRC")
                Main.TSB_PassFail_Splice_Box.Text = Typed
                ' A threshold that cannot be read is kept as 0, so the box shows "0" and the 0.50
                ' dB splice fails; at 0.6 it passes. The end row stays N/A.
                Assert.Equal(Kept, PriteNor.My.MySettings.Default.PassFailThreshSplice)
                Assert.Equal(Kept.ToString, Main.TSB_PassFail_Splice_Box.Text)
                Assert.Equal({Mark, "N/A"}, Main.EventList.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(6).Text).ToArray)
            Finally
                Finish(Main)
            End Try
        End Using
    End Sub

    <Theory>
    <InlineData("[IOR]" & vbCrLf & "1468" & vbCrLf & "[/IOR]", "1468")>
    <InlineData("[IOR]" & vbCrLf & "1468" & vbCrLf, "")>
    Public Sub MyGetParamReadsTheLineBetweenTheTags(ByVal Text As String, ByVal Value As String)
        Using Main As New frmMain
            ' With no closing tag, "" is returned even though the value line is there.
            Assert.Equal(Value, Main.MyGetParam(Text, "[IOR]", "[/IOR]"))
        End Using
    End Sub

    <Theory>
    <InlineData("[Name]" & vbCrLf & "a" & vbCrLf & "[/Name]" & vbCrLf, "[Name]" & vbCrLf & "a" & vbCrLf & "[/Name]" & vbCrLf & "[IOR]" & vbCrLf & "1500" & vbCrLf & "[/IOR]" & vbCrLf)>
    <InlineData("[IOR]" & vbCrLf & "1468" & vbCrLf & "[/IOR]" & vbCrLf & "x", "[IOR]" & vbCrLf & "1500" & vbCrLf & "[/IOR]" & vbCrLf & "x")>
    Public Sub MySetParamAppendsOrReplacesTheTag(ByVal Text As String, ByVal Expected As String)
        Using Main As New frmMain
            ' A missing tag is appended at the end. A tag that is present gets its value replaced,
            ' and the text after its block is kept.
            Assert.Equal(Expected, Main.MySetParam(Text, "[IOR]", "1500", "[/IOR]"))
        End Using
    End Sub

    <Theory>
    <InlineData(False, "Short", "Short", 0.00025)>
    <InlineData(False, "Medium", "Long", 0.004)>
    <InlineData(False, "Extended", "Long", 0.064)>
    <InlineData(True, "30ns", "4km", 0.0005)>
    Public Sub TraceReadersSpaceThePointsByPulseAndRange(ByVal Ovxa As Boolean, ByVal Pulse As String, ByVal Range As String, ByVal KmPerPoint As Double)
        Using Main As New frmMain
            Dim Trace As New TraceFile
            Trace.FilePath = "t.TRC"
            Trace.Node = New TreeNode With {.Name = Trace.FilePath}
            ' The Replace calls swap only the pulse and range values, matching "Short" and "Long"
            ' together with their closing tags so no other text changes; for OVXA, Resolution
            ' becomes "Low".
            Trace.FileString = Trc(1310, Table, Ovxa).Replace("Short" & vbCrLf & "[/Pulse", Pulse & vbCrLf & "[/Pulse").Replace("30ns", Pulse).Replace("Long" & vbCrLf & "[/Range", Range & vbCrLf & "[/Range").Replace("1km", Range).Replace("High", "Low")
            If Ovxa Then Main.LoadOVXATraceFile(Trace) Else Main.LoadTraceFile(Trace)
            Dim Points = Main.OTDR_Graph.GraphPane.CurveList(Trace.FilePath).Points
            Assert.Equal(1000, Points.Count)
            ' For the Short pulse: 100 × 0.00025 × 1.499 / 1.468 is about 0.025528 km. Y is point
            ' 100's 29965, read as 29.965.
            Assert.Equal(100 * KmPerPoint * 1.499 / 1.468, Points(100).X, 6)
            Assert.Equal(29.965, Points(100).Y, 3)
        End Using
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub TraceReadersSkipALeadingBlankLineAndBadReferenceLines(ByVal Ovxa As Boolean)
        Using Main As New frmMain
            Dim Trace As New TraceFile
            Trace.FilePath = "t.TRC"
            Trace.Node = New TreeNode With {.Name = Trace.FilePath}
            ' Adds an empty line after [TraceData], and a [TraceData2] block with a blank line
            ' between its two pairs.
            Trace.FileString = Trc(1310, Table, Ovxa).Replace("[TraceData]" & vbCrLf, "[TraceData]" & vbCrLf & vbCrLf) & "[TraceData2]" & vbCrLf & "(0,1)" & vbCrLf & vbCrLf & "(1,2)" & vbCrLf & "[/TraceData2]"
            If Ovxa Then Main.LoadOVXATraceFile(Trace) Else Main.LoadTraceFile(Trace)
            Dim Curves = Main.OTDR_Graph.GraphPane.CurveList.Where(Function(c) c.Label.Text = Trace.FilePath).Select(Function(c) c.Points.Count)
            ' Both readers still read 1000 points. Only the TTI reader draws the second block, as
            ' 2 points, once the blank line is skipped.
            Assert.Equal(If(Ovxa, {1000}, {1000, 2}), Curves.ToArray)
        End Using
    End Sub

    ''' <summary>Closes the program and puts back the settings the test changed.</summary>
    Public Shared Sub Finish(ByVal Main As frmMain)
        ' Reset puts every setting back to its default, not only the ones a test changed.
        TestApp.Close(Main)
        PriteNor.My.MySettings.Default.Reset()
    End Sub

    Public Shared Sub Invoke(ByVal Main As frmMain, ByVal Handler As String, ByVal e As EventArgs)
        ' Private handlers are reached by reflection and called with the form itself as sender.
        GetType(frmMain).GetMethod(Handler, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Main, {Main, e})
    End Sub

    ''' <summary>A raw trace's stamp (month 6, day 15 of 2024) is month first in a day-first culture too.</summary>
    <Fact>
    Public Sub RawTraceStampIsMonthFirstInADayFirstCulture()
        ' The thread's culture is saved and put back in Finally, so later tests on this thread
        ' keep their own culture.
        Dim Culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Try
            Using Dir As New TestFolder, Main As New frmMain
                Dim Trace As New TraceFile
                Trace.FilePath = Dir.Write("t.001", InstrumentTests.Record("T"))
                Trace.Node = New TreeNode With {.Name = Trace.FilePath}
                Main.LoadRawTrace(Trace)
                ' The expected text is formatted day-first by en-GB, so the stamp must have been
                ' read month first.
                Assert.Equal("15/06/2024 10:30:00", Trace.DateTime)
            End Using
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Culture
        End Try
    End Sub

End Class
