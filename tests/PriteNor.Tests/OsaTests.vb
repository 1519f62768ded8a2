Imports PriteNor

''' <summary>
''' The OSA tab: .osa files selected in the tree, the graph, table and statistics, the scale boxes,
''' the header and the print preview.
''' </summary>
Public Class OsaTests

    ''' <summary>
    ''' A 1056-byte 8100 .osa file: name at 32; from 49 five blocks of 88 big-endian i16 ×100 (power,
    ''' frequency, min, max, average); 929 high-power flag; 932/933 span, used if 943 = 1; 945 = 170
    ''' marks the total power at 946. Channels from Count on are at -60 dBm.
    ''' </summary>
    Public Shared Function Osa(Optional ByVal Count As Integer = 40, Optional ByVal Base As Double = -20, Optional ByVal High As Byte = 0,
                               Optional ByVal SpanFrom As Integer = -1, Optional ByVal SpanTo As Integer = 0, Optional ByVal Total As Double = Double.NaN) As Byte()
        ' Builds the whole 1056-byte image zeroed, so every byte not written below, including 943
        ' and 945, stays 0 and the loader's optional fields stay off unless a parameter turns them
        ' on.
        Dim b(1055) As Byte
        Text.Encoding.ASCII.GetBytes("OSA").CopyTo(b, 32)
        ' Put stores v times 100, rounded, as a big-endian 16-bit value: -20 becomes -2000,
        ' written as &HF8 then &H30. A value beyond about ±327.67 overflows CShort and throws.
        Dim Put = Sub(At As Integer, v As Double)
                      Dim s As Short = CShort(Math.Round(v * 100))
                      ' Shifting a negative Short right keeps its sign bits, and each And &HFF
                      ' mask brings the half back into byte range for CByte.
                      b(At) = CByte((s >> 8) And &HFF) : b(At + 1) = CByte(s And &HFF)
                  End Sub
        For i As Integer = 0 To 87
            ' Live channels repeat a seven-step ramp of 1.5 dB from Base. With Base -20, channel 0
            ' is -20, channel 1 is -18.5, channel 6 is -11 and channel 7 is -20 again; channels
            ' from Count on are -60.
            Dim p As Double = If(i < Count, Base + (i Mod 7) * 1.5, -60)
            Put(49 + i * 2, p)
            ' Each channel gets its own frequency, 192.0 plus 0.1 per channel, so channel 1 reads
            ' 192.10.
            Put(225 + i * 2, 192 + i * 0.1)
            ' Min, max and average sit at fixed offsets from the power (-1, +1 and +0.2 dB), so a
            ' test can predict every statistic from p alone.
            Put(401 + i * 2, p - 1)
            Put(577 + i * 2, p + 1)
            Put(753 + i * 2, p + 0.2)
        Next
        b(929) = High
        ' The span bytes only count together with byte 943, so SpanFrom below zero leaves all
        ' three at 0. CByte throws for a span value above 255.
        If SpanFrom >= 0 Then b(932) = CByte(SpanFrom) : b(933) = CByte(SpanTo) : b(943) = 1
        ' NaN means no total: in that case neither the 170 marker nor the value is written.
        If Not Double.IsNaN(Total) Then b(945) = 170 : Put(946, Total)
        Return b
    End Function

    ''' <summary>Starts on the OSA tab with the files listed in the tree.</summary>
    Public Shared Function StartOnOsaTab(ByVal Dir As TestFolder, ByVal Count As Integer) As frmMain
        Dim Main As frmMain = TestApp.Start(Dir.Path)
        ' Root 1 of the tree holds the .osa files. Waiting until it lists Count of them keeps a
        ' test from selecting a node the start's scan has not added yet.
        TestApp.WaitFor(Function() Main.TreeView1.Nodes.Count > 2 AndAlso Main.TreeView1.Nodes(1).Nodes.Count >= Count)
        ' Index 1 is the OSA tab. DoEvents lets the handlers of the tab change run before the
        ' caller touches the tab's controls.
        Main.Tab_Control.SelectedIndex = 1
        Application.DoEvents()
        Return Main
    End Function

    ''' <summary>Selects the file's node as a click in the tree does (SelectedNodes, then AfterSelect).</summary>
    Public Shared Sub SelectFile(ByVal Main As frmMain, ByVal Root As Integer, ByVal Name As String)
        Dim Node As TreeNode = Nothing
        ' The start's disk scan may still be rebuilding the roots.
        TestApp.WaitFor(Function()
                            ' The node is looked up again on each poll, because a rebuilt root
                            ' holds new node objects; it matches on the exact text.
                            If Main.TreeView1.Nodes.Count > Root Then Node = Main.TreeView1.Nodes(Root).Nodes.Cast(Of TreeNode).FirstOrDefault(Function(n) n.Text = Name)
                            Return Node IsNot Nothing
                        End Function, 10)
        ' Clearing first leaves this file as the only selection, as a plain click would.
        Main.TreeView1.SelectedNodes.Clear()
        Main.TreeView1.SelectedNodes.Add(Node)
        ' The handler is called directly with the node, so the file loads before this returns and
        ' the caller can assert straight after.
        Main.TreeViewAfterSelect(Main.TreeView1, New TreeViewEventArgs(Node))
    End Sub

    ''' <summary>A toolbar click, as MainToolStrip.ItemClicked hands it to the tab's handler.</summary>
    Public Shared Sub ClickToolBar(ByVal Main As frmMain, ByVal Index As Integer)
        ' Index is the item's position in the strip's Items collection; item 3 opens the header
        ' form in the header test.
        Main.MainToolBarClickHandler(Main.MainToolStrip, New ToolStripItemClickedEventArgs(Main.MainToolStrip.Items(Index)))
    End Sub

    <Fact>
    Public Sub SelectingOsaFilesShowsGraphTableAndStats()
        Using Dir As New TestFolder
            Dir.Write("a.osa", Osa(Total:=-3.5))
            Dir.Write("b.osa", Osa(Count:=60, Base:=-35, High:=1, SpanFrom:=5, SpanTo:=60))
            Dim Main As frmMain = StartOnOsaTab(Dir, 2)
            Try
                ' a.osa has the default ramp, so table row 0 is channel 0 at -20 and row 6 is
                ' channel 6 at -11.
                SelectFile(Main, 1, "a.osa")
                Assert.Equal(-20.0, CDbl(Main.Table.Rows(0).Cells(1).Value))
                Assert.Equal(-11.0, CDbl(Main.Table.Rows(6).Cells(1).Value))
                Assert.Equal("", Main.Table.Rows(0).Cells(9).Value)
                ' Point 1 of the curve is channel 0, because the graph data are numbered from 1,
                ' as GraphDataY(1) is in LoaderRules.
                Assert.Equal(-20.0, Main.OSA_Graph.GraphPane.CurveList(0).Points(1).Y)
                ' Making row 1 current fills the Stats grid from channel 1, where p = -18.5. That
                ' gives max -17.50, min -19.50, average -18.30 and frequency 192.10, with the
                ' channel number shown as 2.
                Main.Table.CurrentCell = Main.Table.Rows(1).Cells(1)
                Assert.Equal({"2", "192.10", "-17.50", "-19.50", "-18.30"},
                             {Main.Stats.Rows(0).Cells(1).Value.ToString, Main.Stats.Rows(1).Cells(1).Value, Main.Stats.Rows(4).Cells(1).Value, Main.Stats.Rows(6).Cells(1).Value, Main.Stats.Rows(7).Cells(1).Value})
                ' Total:=-3.5 wrote the 170 marker, so the loader reads the total instead of
                ' giving -99.99.
                Assert.Equal("-3.5", Main.OSAFileData.TotalPower.ToString)

                SelectFile(Main, 1, "b.osa")
                ' b.osa has the high-power flag, so channel 0 reads -35 + 20 = -15 and the scale
                ' boxes read -30 to 20. Its span of 5 to 60 shows as 5 and 62, the end plus 2.
                Assert.Equal(-15.0, CDbl(Main.Table.Rows(0).Cells(1).Value))
                Assert.Equal({"-30", "20", "5", "62"}, {Main.ScaleMinTextBox.Text, Main.ScaleMaxTextBox.Text, Main.SpanBeginTextBox.Text, Main.SpanEndTextBox.Text})
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub LeavingTheOsaTabAndComingBackKeepsTheToolBarBoxes()
        Using Dir As New TestFolder
            Dim Main As frmMain = StartOnOsaTab(Dir, 0)
            Dim Errors As New List(Of Exception)
            ' Exceptions raised on the UI thread during the tab switches go to this handler, so
            ' the test can assert that none happened.
            Dim Handler As Threading.ThreadExceptionEventHandler = Sub(s, e) Errors.Add(e.Exception)
            AddHandler Application.ThreadException, Handler
            Try
                ' A condition that is never true makes WaitFor pump messages for its whole
                ' timeout, so queued handlers of each tab change get to run.
                TestApp.WaitFor(Function() False, 1)
                ' The test leaves tab 1 for tab 3 and comes back; the scale boxes on the toolbar
                ' must still be shown afterwards.
                Main.Tab_Control.SelectedIndex = 3
                TestApp.WaitFor(Function() False, 1)
                Main.Tab_Control.SelectedIndex = 1
                TestApp.WaitFor(Function() False, 1)
                Assert.Empty(Errors)
                ' ScaleMinTextBox is hosted on the tool strip, so visibility is checked on the
                ' control it hosts.
                Assert.True(Main.ScaleMinTextBox.Control.Visible)
            Finally
                RemoveHandler Application.ThreadException, Handler
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ScaleBoxesAutoScalePowerTiltGraphClickAndExpandedStats()
        Using Dir As New TestFolder
            Dir.Write("a.osa", Osa())
            Dir.Write("b.osa", Osa(Count:=0))
            Dim Main As frmMain = StartOnOsaTab(Dir, 2)
            Try
                SelectFile(Main, 1, "a.osa")
                ' Setting Text alone does not apply the value; the key handler does, as it does
                ' when the user types.
                Main.ScaleMinTextBox.Text = "-18"
                Main.ScaleMinTextBox_Changed(Main.ScaleMinTextBox, New KeyEventArgs(Keys.D8))
                Assert.Equal(-18.0, Main.OSA_Graph.GraphPane.YAxis.Scale.Min)
                ' Channel 0's -20 is below the new minimum of -18, so its power cell is expected
                ' to be blank.
                Assert.Equal("", Main.Table.Rows(0).Cells(1).Value)
                Main.SpanEndTextBox.Text = "x"
                Main.SpanEndTextBox_Changed(Main.SpanEndTextBox, New KeyEventArgs(Keys.X))
                ' A span end that is not a number turns the box red instead of being applied.
                Assert.Equal(Drawing.Color.Red, Main.SpanEndTextBox.BackColor)
                Main.SpanEndTextBox.Text = "89"

                Main.ScaleMinTextBox.Text = "-50"
                Main.ScaleMinTextBox_Changed(Main.ScaleMinTextBox, New KeyEventArgs(Keys.D0))
                ' With the minimum at -50, all 40 live channels lie above it, so auto scale
                ' narrows X to 0..41 around channels 1 to 40; the Y maximum is expected at -10.
                Main.AutoSizeButton.PerformClick()
                Assert.Equal({0.0, 41.0, -10.0}, {Main.OSA_Graph.GraphPane.XAxis.Scale.Min, Main.OSA_Graph.GraphPane.XAxis.Scale.Max, Main.OSA_Graph.GraphPane.YAxis.Scale.Max})

                ' Graph_Click takes the point the click gives, in the graph's own coordinates.
                Dim Bar As Drawing.PointF = Main.OSA_Graph.GraphPane.GeneralTransform(23, -30, ZedGraph.CoordType.AxisXYScale)
                ' MouseEventArgs takes whole pixels, so the transformed point is rounded by CInt.
                Main.Graph_Click(Main.OSA_Graph, New MouseEventArgs(MouseButtons.Left, 1, CInt(Bar.X), CInt(Bar.Y), 0))
                ' The click at X 23 is expected to select row 2, column 5 of the table.
                Assert.True(Main.Table.Rows(2).Cells(5).Selected)

                ' Power Tilt toggles: the first click adds the curve named "Power Tilt" and the
                ' second removes it by the same name.
                Main.PowerTilt.PerformClick()
                Assert.NotNull(Main.OSA_Graph.GraphPane.CurveList("Power Tilt"))
                Main.PowerTilt.PerformClick()
                Assert.Null(Main.OSA_Graph.GraphPane.CurveList("Power Tilt"))

                ' Expanding hides the graph and fills StatsExpanded. Its row 2 is channel 3, where
                ' p = -20 + 2 × 1.5 = -17, with min -18 and max -16.
                Main.StatsExpandButton_Click(Main.StatsExpandButton, EventArgs.Empty)
                Assert.False(Main.OSA_Graph.Visible)
                Assert.Equal({"3", "-17.00", "-18.00", "-16.00"}, {Main.StatsExpanded.Rows(2).Cells(0).Value.ToString, Main.StatsExpanded.Rows(2).Cells(4).Value, Main.StatsExpanded.Rows(2).Cells(3).Value, Main.StatsExpanded.Rows(2).Cells(5).Value})
                Main.StatsCollapseButton_Click(Main.StatsCollapseButton, EventArgs.Empty)
                Assert.True(Main.OSA_Graph.Visible)

                ' No channel above the axis minimum: auto scale keeps the whole span, power tilt draws nothing.
                SelectFile(Main, 1, "b.osa")
                ' Every channel of b.osa is at -60, below the loader's minimum of -50, so auto
                ' scale has nothing to fit and X keeps the full 0..89 of 88 channels.
                Assert.Equal({0.0, 89.0}, {Main.OSA_Graph.GraphPane.XAxis.Scale.Min, Main.OSA_Graph.GraphPane.XAxis.Scale.Max})
                Main.PowerTilt.PerformClick()
                Assert.Null(Main.OSA_Graph.GraphPane.CurveList("Power Tilt"))
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub HeaderEditIsSavedIntoTheFileAndReadBack()
        Using Dir As New TestFolder
            Dim FilePath As String = Dir.Write("a.osa", Osa())
            Dir.Write("b.osa", Osa())
            Dim Main As frmMain = StartOnOsaTab(Dir, 2)
            Try
                SelectFile(Main, 1, "a.osa")
                ' Toolbar item 3 opens the header form. The form is the project's default instance
                ' under My.Forms, so the same object is read back below.
                ClickToolBar(Main, 3)
                Dim Header As frmOSAHeader = PriteNor.My.MyProject.Forms.frmOSAHeader
                ' The form is shown asynchronously; WaitFor polls until its timeout and returns
                ' whether Visible became true.
                Assert.True(TestApp.WaitFor(Function() Header.Visible, 5))
                Header.txtCustomer.Text = "ACME"
                Header.txtheadernotes.Text = "line 1" & vbCrLf & "line 2"
                Header.txtTestDate.Text = "2026-12-15"
                Header.SaveChanges.PerformClick()
                ' After saving, the file is longer than the 1056 data bytes, and byte 1056 is
                ' expected to be the 170 marker.
                Dim Bytes As Byte() = File.ReadAllBytes(FilePath)
                Assert.Equal(170, CInt(Bytes(1056)))

                ' Switching to b.osa and back makes a.osa load again from disk, and b.osa's empty
                ' customer shows that header data do not carry over from the file shown before.
                SelectFile(Main, 1, "b.osa")
                Assert.True(String.IsNullOrEmpty(Main.OSAFileData.HeaderData.Customer))
                SelectFile(Main, 1, "a.osa")
                ' Serial was never set and reads back empty; the notes keep their CRLF line break.
                Assert.Equal({"ACME", "line 1" & vbCrLf & "line 2", "2026-12-15", ""},
                             {Main.OSAFileData.HeaderData.Customer, Main.OSAFileData.HeaderData.Notes, Main.OSAFileData.HeaderData.TestDate, Main.OSAFileData.HeaderData.Serial})
                ' The form is opened again and must show the saved values; Cancel closes it
                ' without another write.
                ClickToolBar(Main, 3)
                Header = PriteNor.My.MyProject.Forms.frmOSAHeader
                Assert.True(TestApp.WaitFor(Function() Header.Visible, 5))
                Assert.Equal("ACME", Header.txtCustomer.Text)
                Header.Cancel.PerformClick()
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub PrintPreviewAndPrintDrawThePage()
        Using Dir As New TestFolder
            Dir.Write("a.osa", Osa())
            Dim Main As frmMain = StartOnOsaTab(Dir, 1)
            Try
                SelectFile(Main, 1, "a.osa")
                Dim Drawn, Before As Integer
                ' Counting PrintPage calls is how the test tells that the page was drawn.
                AddHandler Main.OSA_PrintDocument.PrintPage, Sub() Drawn += 1
                ' "Print to file" on the print dialog takes the printer's place: Mono then asks for a
                ' file and writes the job's PostScript there instead of handing it to CUPS.
                Dim Job As String = Path.Combine(Dir.Path, "job.ps")
                ' The Dialogs helper answers dialogs for the test: FileName goes to the file
                ' prompt, and Other handles every other box.
                Using New Dialogs With {.FileName = Job,
                                        .Other = Sub(Box)
                                                     If TypeOf Box Is PrintPreviewDialog Then
                                                         ' Asked again at each tick until the page is drawn.
                                                         If Drawn > Before Then Box.Close()
                                                         Return
                                                     End If
                                                     ' The print-to-file box is a private field of
                                                     ' PrintDialog, reached by reflection on the dialog
                                                     ' instance the form uses; the accept button then
                                                     ' confirms.
                                                     CType(GetType(PrintDialog).GetField("chkbox_print", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Main.OSA_PrintDialog), CheckBox).Checked = True
                                                     DirectCast(Box.AcceptButton, Button).PerformClick()
                                                 End Sub}
                    ' The one document in both orders, each twice: the preview draws the page and
                    ' prints nothing, Print makes one job.
                    For i As Integer = 1 To 2
                        ' Before is reset each round, so the preview closes only after drawing in
                        ' this round.
                        Before = Drawn
                        Main.Menu_File_PrintPreview.PerformClick()
                        Assert.True(Drawn > Before)
                        ' The preview must not create the job file.
                        Assert.False(File.Exists(Job))
                        Main.Menu_File_Print.PerformClick()
                        ' The PostScript job declares a single page. Deleting the file lets the
                        ' second round check again that the preview writes nothing.
                        Assert.Contains("%%Pages: 1" & vbLf, File.ReadAllText(Job))
                        File.Delete(Job)
                    Next
                End Using
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The loader's rules: the high-power flag adds 20 dB and moves the scale up; the span bytes
    ''' set the X axis (end + 2) only when byte 943 is 1; the total power is read only after the
    ''' 170 marker, else -99.99; a file cut short reads -0.01 past its end and sets no flag.
    ''' </summary>
    <Theory>
    <InlineData(1056, 0, -1, Double.NaN, -20.0, -50.0, 0.0, 89.0, -99.99)>
    <InlineData(1056, 1, -1, -3.5, 0.0, -30.0, 0.0, 89.0, 16.5)>
    <InlineData(1056, 0, 10, 2.0, -20.0, -50.0, 10.0, 52.0, 2.0)>
    <InlineData(100, 1, 10, 2.0, -20.0, -50.0, 0.0, 89.0, -99.99)>
    Public Sub LoaderRules(ByVal Length As Integer, ByVal High As Integer, ByVal SpanFrom As Integer, ByVal Total As Double,
                           ByVal Channel1 As Double, ByVal ScaleMin As Double, ByVal XMin As Double, ByVal XMax As Double, ByVal TotalRead As Double)
        Using Dir As New TestFolder
            ' Take(Length) cuts the image short. At 100 bytes, the later channel blocks, the flag
            ' at 929, the span and the total are all gone.
            Dir.Write("a.osa", Osa(High:=CByte(High), SpanFrom:=SpanFrom, SpanTo:=50, Total:=Total).Take(Length).ToArray)
            Dim Main As frmMain = StartOnOsaTab(Dir, 1)
            Try
                SelectFile(Main, 1, "a.osa")
                ' In the second row of data, High 1 raises channel 1 from -20 to 0 and the total
                ' from -3.5 to 16.5. In the fourth row, the 100-byte file still holds channel 0's
                ' power at bytes 49 and 50 but not the flag, so it stays -20.
                Assert.Equal(Channel1, Main.OSAFileData.GraphDataY(1))
                Assert.Equal({ScaleMin, XMin, XMax}, {Main.OSA_Graph.GraphPane.YAxis.Scale.Min, Main.OSA_Graph.GraphPane.XAxis.Scale.Min, Main.OSA_Graph.GraphPane.XAxis.Scale.Max})
                Assert.Equal(TotalRead, Main.OSAFileData.TotalPower, 6)
                ' Channel 88, the last one, lies past the cut and reads -0.01.
                If Length < 1056 Then Assert.Equal(-0.01, Main.OSAFileData.GraphDataY(88))
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

End Class
