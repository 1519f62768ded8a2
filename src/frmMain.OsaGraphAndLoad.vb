' Builds and fills the optical-spectrum view of the main form. The grids, graph objects and axes
' are created once, a binary .osa file is loaded into the shared OSAFileData, and the channel
' table, stats cells and bar graph are refreshed from it. Toolbar clicks are routed by item
' position to open, print, header and live-instrument forms. A tree selection calls
' OSA_TreeViewAfterSelect, which reads the channel blocks through Load8100OSAFile and then parses
' the text header appended to the file. InitializeOSAGraph must run before any load, because the
' later code writes grid cells by fixed row and column indexes.
Imports System.IO
Imports ZedGraph

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "OSA Subroutines"
    ''' <summary>
    ''' Dispatches by the clicked item's position in MainToolStrip, so reordering the strip changes
    ''' which action runs; index 4 has no branch, so a click there does nothing.
    ''' </summary>
    Sub OSA_ToolBarClickHandler(ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs)
        If MainToolStrip.Items(0).Equals(e.ClickedItem) Then
            OTDR_ToolBarClick_Open()
        ElseIf MainToolStrip.Items(1).Equals(e.ClickedItem) Then
            OSA_Print()
        ElseIf MainToolStrip.Items(2).Equals(e.ClickedItem) Then
            OSA_PrintPreview()
        ElseIf MainToolStrip.Items(3).Equals(e.ClickedItem) Then
            frmOSAHeader.Show()
        ElseIf MainToolStrip.Items(5).Equals(e.ClickedItem) Then
            If Not Connection.Connected Then
                MessageBox.Show("No instrument connected. Please connect an instrument to the PC via the supplied USB cable to use this feature." + vbCrLf + vbCrLf + _
                    "If the instrument is connected follow the steps below:" + vbCrLf + _
                    "1: Make sure the unit is on and is responding to input. Cycle the power if necessary." + vbCrLf + _
                    "2: Disconnect and reconnect the USB cable from the instrument. Automatic detection occurs at the moment of physical connection." + vbCrLf + _
                    "3: Make sure you have installed the FTDI virtual COM port drivers. These can be found online on FTDI's website and are installed with this application." + vbCrLf + vbCrLf + _
                    "Also, if the instrument has been disconnect improperly from the PC it may need to be restarted before it will be detected again by this software. " + _
                    "Please remember to click on the connection status icon to safely disconnect the instrument from the software before unplugging the cable. " + _
                    "Failure to do so may result in an application crash or the inability to connect the instrument again until it is power cycled.", "No Instrument Detected", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                ' The model string picks the live-view form: both OSA strings share frmOSAVI, the
                ' four 8100-family strings share frm8100VI, and a model not listed here opens
                ' nothing.
                If Connection.InstrumentModel = "OVX (OTDR)" Then
                    frmOTDRVI.Show()
                ElseIf Connection.InstrumentModel = "OVP (OTDR)" Then
                    frmOVPVI.Show()
                ElseIf Connection.InstrumentModel = "CWDM (OSA)" Then
                    frmOSAVI.Show()
                ElseIf Connection.InstrumentModel = "OSX (OSA)" Then
                    frmOSAVI.Show()
                ElseIf Connection.InstrumentModel = "TLS (Tunable Source)" Then
                    frmTLSVI.Show()
                ElseIf Connection.InstrumentModel = "FTE-8100 (OSA)" Then
                    frm8100VI.Show()
                ElseIf Connection.InstrumentModel = "FIS OSR-80 (OSA)" Then
                    frm8100VI.Show()
                ElseIf Connection.InstrumentModel = "OFT DWDM-2 (OSA)" Then
                    frm8100VI.Show()
                ElseIf Connection.InstrumentModel = "??? (8100 OSA)" Then
                    frm8100VI.Show()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Later code addresses what this creates by fixed indexes, e.g. Stats row 5 column 1 for
    ''' current power and Table column 17 row 7 for channel 88.
    ''' </summary>
    Sub InitializeOSAGraph()
        StatsCollapseButton.Location = New System.Drawing.Point(990, StatsCollapseButton.Location.Y)
        StatsExpanded.Columns.Add("Ch", "Ch")
        StatsExpanded.Columns.Add("Wavelength", "Wavelength")
        StatsExpanded.Columns.Add("Frequency", "Frequency")
        StatsExpanded.Columns.Add("Min Power", "Min Pow")
        StatsExpanded.Columns.Add("Power", "Power")
        StatsExpanded.Columns.Add("Max Power", "Max Pow")
        StatsExpanded.Columns.Add("Avg Power", "Average")
        StatsExpanded.Columns("Ch").Width = 26
        StatsExpanded.Columns("Ch").DefaultCellStyle.BackColor = Color.FromArgb(224, 223, 227)
        StatsExpanded.Columns("Wavelength").Width = 72
        StatsExpanded.Columns("Frequency").Width = 65
        StatsExpanded.Columns("Min Power").Width = 60
        StatsExpanded.Columns("Power").Width = 45
        StatsExpanded.Columns("Max Power").Width = 60
        StatsExpanded.Columns("Avg Power").Width = 60
        ' The loop adds 89 rows (0 to 88); cells 1 to 6 of each odd row get a light blue shade,
        ' while column 0 keeps its grey channel colour.
        For i As Integer = 0 To 88
            StatsExpanded.Rows.Add()
            StatsExpanded.Rows(i).Height = 14
            If i Mod 2 <> 0 Then
                StatsExpanded.Rows(i).Cells(1).Style.BackColor = Color.FromArgb(255, 230, 230, 255)
                StatsExpanded.Rows(i).Cells(2).Style.BackColor = Color.FromArgb(255, 230, 230, 255)
                StatsExpanded.Rows(i).Cells(3).Style.BackColor = Color.FromArgb(255, 230, 230, 255)
                StatsExpanded.Rows(i).Cells(4).Style.BackColor = Color.FromArgb(255, 230, 230, 255)
                StatsExpanded.Rows(i).Cells(5).Style.BackColor = Color.FromArgb(255, 230, 230, 255)
                StatsExpanded.Rows(i).Cells(6).Style.BackColor = Color.FromArgb(255, 230, 230, 255)
            End If
        Next

        ' A new header object is assigned here, so HeaderData is not Nothing before the first file
        ' is opened.
        OSAFileData.HeaderData = New HeaderClass

        OSAFileData.HeaderData.ClearAll()

        ' These defaults match the Y axis range of -50 to 0 and the X span of 0 to 88 that are set
        ' further down.
        ScaleMinTextBox.Text = "-50"
        ScaleMaxTextBox.Text = "0"
        PassMinTextBox.Text = "-25"
        PassMaxTextBox.Text = "-10"
        SpanBeginTextBox.Text = "0"
        SpanEndTextBox.Text = "88"

        Stats.MultiSelect = False
        Stats.Columns.Add("", "")
        Stats.Columns.Add("", "")
        Stats.Columns.Item(0).Width = CInt(Stats.Width / 2)
        Stats.Columns.Item(1).Width = CInt(Stats.Width / 2)
        For i As Integer = 0 To 7
            Stats.Rows.Add()
            If (i Mod 2 <> 0) Then
                Stats.Rows(i).Height = 17
            Else
                Stats.Rows(i).Height = 18
            End If
        Next

        ' Row 3 gets no label, and UpdateOSAMiniTable writes only to column 1 of rows 0 to 2 and 4
        ' to 7.
        Stats.Rows(0).Cells(0).Value = "Channel"
        Stats.Rows(1).Cells(0).Value = "Frequency"
        Stats.Rows(2).Cells(0).Value = "Wavelength"
        Stats.Rows(4).Cells(0).Value = "Max Power"
        Stats.Rows(5).Cells(0).Value = "Current Power"
        Stats.Rows(6).Cells(0).Value = "Min Power"
        Stats.Rows(7).Cells(0).Value = "Average Power"

        Stats.Rows(0).Cells(0).Selected = False
        Stats.ClearSelection()

        ' The box uses the default axis-scale coordinates and spans X from 0 to 100, which covers
        ' every channel; ZOrder keeps it behind the bars and clipping keeps it inside the chart
        ' rectangle.
        PassArea.Location.X1 = 0
        PassArea.Location.Width = 100
        PassArea.Location.Y = -10
        PassArea.Location.Height = 15
        PassArea.ZOrder = ZOrder.C_BehindChartBorder
        PassArea.IsClippedToChartRect = True
        PassArea.Tag = "Pass"

        OSA_Graph.GraphPane.GraphObjList.Add(PassArea)

        FileNameText.Tag = "Filename"
        FileDateText.Tag = "FileDate"
        NumChannelsText.Tag = "NumChannels"
        TotalPowerText.Tag = "TotalPower"
        MaxChannelText.Tag = "MaxChannel"
        MinChannelText.Tag = "MinChannel"
        RngText.Tag = "Range"
        AvgText.Tag = "Average"

        ' PaneFraction places the eight header texts in a two-row, four-column layout (x at 0.05,
        ' 0.22, 0.5 and 0.77; y at 0.04 and 0.085) relative to the whole pane, so they do not move
        ' when the axes rescale.
        FileNameText.Location.CoordinateFrame = CoordType.PaneFraction
        FileDateText.Location.CoordinateFrame = CoordType.PaneFraction
        NumChannelsText.Location.CoordinateFrame = CoordType.PaneFraction
        TotalPowerText.Location.CoordinateFrame = CoordType.PaneFraction
        MaxChannelText.Location.CoordinateFrame = CoordType.PaneFraction
        MinChannelText.Location.CoordinateFrame = CoordType.PaneFraction
        RngText.Location.CoordinateFrame = CoordType.PaneFraction
        AvgText.Location.CoordinateFrame = CoordType.PaneFraction

        FileNameText.Location.X = 0.05
        FileDateText.Location.X = 0.05

        NumChannelsText.Location.X = 0.22
        TotalPowerText.Location.X = 0.22

        MaxChannelText.Location.X = 0.5
        MinChannelText.Location.X = 0.5

        RngText.Location.X = 0.77
        AvgText.Location.X = 0.77

        FileNameText.Location.Y = 0.04
        FileDateText.Location.Y = 0.085
        NumChannelsText.Location.Y = 0.04
        TotalPowerText.Location.Y = 0.085
        MaxChannelText.Location.Y = 0.085
        MinChannelText.Location.Y = 0.04
        RngText.Location.Y = 0.085
        AvgText.Location.Y = 0.04

        FileNameText.Location.AlignH = AlignH.Left
        FileDateText.Location.AlignH = AlignH.Left
        NumChannelsText.Location.AlignH = AlignH.Left
        TotalPowerText.Location.AlignH = AlignH.Left
        MaxChannelText.Location.AlignH = AlignH.Left
        MinChannelText.Location.AlignH = AlignH.Left
        RngText.Location.AlignH = AlignH.Left
        AvgText.Location.AlignH = AlignH.Left

        FileNameText.FontSpec.Border.IsVisible = False
        FileDateText.FontSpec.Border.IsVisible = False
        NumChannelsText.FontSpec.Border.IsVisible = False
        TotalPowerText.FontSpec.Border.IsVisible = False
        MaxChannelText.FontSpec.Border.IsVisible = False
        MinChannelText.FontSpec.Border.IsVisible = False
        RngText.FontSpec.Border.IsVisible = False
        AvgText.FontSpec.Border.IsVisible = False

        FileNameText.FontSpec.Family = "Ariel"
        FileDateText.FontSpec.Family = "Ariel"
        NumChannelsText.FontSpec.Family = "Ariel"
        TotalPowerText.FontSpec.Family = "Ariel"
        MaxChannelText.FontSpec.Family = "Ariel"
        MinChannelText.FontSpec.Family = "Ariel"
        RngText.FontSpec.Family = "Ariel"
        AvgText.FontSpec.Family = "Ariel"


        FileNameText.Text = ""
        FileDateText.Text = ""
        NumChannelsText.Text = ""
        TotalPowerText.Text = ""
        MaxChannelText.Text = ""
        MinChannelText.Text = ""
        RngText.Text = ""
        AvgText.Text = ""

        OSA_Graph.GraphPane.GraphObjList.Add(FileNameText)
        OSA_Graph.GraphPane.GraphObjList.Add(FileDateText)
        OSA_Graph.GraphPane.GraphObjList.Add(NumChannelsText)
        OSA_Graph.GraphPane.GraphObjList.Add(TotalPowerText)
        OSA_Graph.GraphPane.GraphObjList.Add(MaxChannelText)
        OSA_Graph.GraphPane.GraphObjList.Add(MinChannelText)
        OSA_Graph.GraphPane.GraphObjList.Add(RngText)
        OSA_Graph.GraphPane.GraphObjList.Add(AvgText)

        ' X runs over channels 0 to 88 and Y over power from -50 to 0, the same Y range that
        ' Load8100OSAFile restores for files without the high-power flag.
        With OSA_Graph.GraphPane
            With .XAxis
                .Type = AxisType.Linear
                .MajorGrid.IsVisible = False
                .MajorTic.IsOpposite = False
                .MinorTic.IsOpposite = False
                .Title.IsVisible = False
                .Scale.Format = "f0"
                .Scale.Min = 0
                .Scale.Max = 88
                .Scale.MajorStep = 5
                .Scale.MinorStep = 1
                .Scale.FontSpec.Size = 10
            End With

            With .YAxis
                .MajorGrid.IsVisible = True
                .MajorGrid.DashOn = 0
                .MajorGrid.Color = Color.Gray
                .MajorTic.IsOpposite = False
                .MinorTic.IsOpposite = False
                .Title.IsVisible = False
                .Scale.Align = AlignP.Inside
                .Scale.Min = -50
                .Scale.Max = 0
                .Scale.MajorStep = 5
                .Scale.MinorStep = 1
                .Scale.FontSpec.Size = 10
            End With

            .Legend.IsVisible = False
            .Legend.Position = LegendPos.BottomFlushLeft
            .Legend.IsHStack = False
            .Margin.Top = 50
            .Margin.Bottom = 5
            .Margin.Left = 5
            .Title.IsVisible = False
            .Y2Axis.IsVisible = False

        End With
        ' With IsShowPointValues on, hovering over a bar shows its values, and the graph's context
        ' menu is turned off.
        OSA_Graph.IsShowPointValues = True
        OSA_Graph.GraphPane.Chart.Fill = New ZedGraph.Fill(Color.LightGreen, Color.LightYellow, Color.Pink, 90)
        OSA_Graph.IsShowContextMenu = False

        ' Table holds nine column pairs: each even column (width 21) shows channel numbers, and
        ' each odd column (width 42) receives the power values written by UpdateTable.
        Dim c As Integer
        For c = 0 To 17
            Table.Columns.Add(c.ToString, "")
            If c Mod 2 <> 0 Then
                Table.Columns(c).Width = 42
            Else
                Table.Columns(c).Width = 21
            End If

        Next

        Dim r As Integer
        For r = 0 To 9
            Table.Rows.Add()
            Table.Rows(r).Height = 14
        Next
        Table.CurrentCell = Table.Rows(0).Cells(0)
        Table.BeginEdit(True)
        Dim m As Integer
        Dim k As Integer
        ' The label in even column m, row k is m*5+k+1, which matches UpdateTable's
        ' floor(i/2)*10+1+c for value column i=m+1. For example, m=4 and k=3 give 24 beside value
        ' column 5. Rows 8 and 9 of column 16 are labelled 89 and 90, and UpdateTable never writes
        ' beside them.
        For m = 0 To 17
            For k = 0 To 9
                If m Mod 2 <> 0 Then
                Else
                    Table.Rows(k).Cells(m).Value = (m * 5 + k + 1).ToString
                    Table.Rows(k).Cells(m).Style.BackColor = Color.FromArgb(230, 230, 255)
                End If
            Next
        Next

        With OSA_PrintPreviewDialog
            .AutoScrollMargin = New System.Drawing.Size(0, 0)
            .AutoScrollMinSize = New System.Drawing.Size(0, 0)
            .ClientSize = New System.Drawing.Size(400, 300)
            .Document = OSA_PrintDocument
            .Enabled = True
            .Name = "OSA_PrintPreviewDialog"
            .Visible = False
        End With
    End Sub

    ''' <summary>
    ''' Shows the data for the single selected Table cell in column 1 of Stats; with zero or several
    ''' cells selected, the method returns and the previous values stay.
    ''' </summary>
    Sub UpdateOSAMiniTable()
        Dim i As Integer
        Dim c As DataGridViewCell = Nothing
        If Table.SelectedCells.Count <> 1 Then
            Return
        End If
        ' The empty loop only leaves c pointing at the one selected cell.
        For Each c In Table.SelectedCells
        Next
        ' A label cell in an even column and the value cell to its right map to the same channel;
        ' column 3 row 4 gives (3-1)/2*10+4+1 = 15, and so does column 2 row 4.
        If c.ColumnIndex Mod 2 = 0 Then
            i = CInt(c.ColumnIndex / 2 * 10 + c.RowIndex + 1)
        Else
            i = CInt((c.ColumnIndex - 1) / 2 * 10 + c.RowIndex + 1)
        End If
        ' ColumnIndex and RowIndex are not negative, so i is at least 1; rows 8 and 9 of the last
        ' column pair give 89 and 90.
        If i >= 0 Then
            Stats.Rows(0).Cells(1).Value = i
            Stats.Rows(1).Cells(1).Value = OSAFileData.Frequency(i).ToString("f2")
            ' Wavelength is found by dividing the speed of light in km/s by the frequency; with
            ' frequency in THz the result is in nm, e.g. 193.10 gives 1552.52.
            Stats.Rows(2).Cells(1).Value = (299792.458 / OSAFileData.Frequency(i)).ToString("f2")
            ' -99.99 is the no-data value that Load8100OSAFile stores, shown here as N/A. Values
            ' below the current Y axis minimum show as Low with the number, so the text depends on
            ' the scale in effect when the selection changes.
            If OSAFileData.Max(i) = -99.99 Then
                Stats.Rows(4).Cells(1).Value = "N/A"
            ElseIf OSAFileData.Max(i) < OSA_Graph.GraphPane.YAxis.Scale.Min Then
                Stats.Rows(4).Cells(1).Value = "Low (" & OSAFileData.Max(i).ToString("f2") & ")"
            Else
                Stats.Rows(4).Cells(1).Value = OSAFileData.Max(i).ToString("f2")
            End If
            If OSAFileData.GraphDataY(i) = -99.99 Then
                Stats.Rows(5).Cells(1).Value = "N/A"
            ElseIf OSAFileData.GraphDataY(i) < OSA_Graph.GraphPane.YAxis.Scale.Min Then
                Stats.Rows(5).Cells(1).Value = "Low (" & OSAFileData.GraphDataY(i).ToString("F2") & ")"
            Else
                ' Unlike the other rows, an in-range current power is stored as the raw number,
                ' without f2 formatting.
                Stats.Rows(5).Cells(1).Value = OSAFileData.GraphDataY(i)
            End If
            If OSAFileData.Min(i) = -99.99 Then
                Stats.Rows(6).Cells(1).Value = "N/A"
            ElseIf OSAFileData.Min(i) < OSA_Graph.GraphPane.YAxis.Scale.Min Then
                Stats.Rows(6).Cells(1).Value = "Low (" & OSAFileData.Min(i).ToString("f2") & ")"
            Else
                Stats.Rows(6).Cells(1).Value = OSAFileData.Min(i).ToString("f2")
            End If
            If OSAFileData.Avg(i) = -99.99 Then
                Stats.Rows(7).Cells(1).Value = "N/A"
            ElseIf OSAFileData.Avg(i) < OSA_Graph.GraphPane.YAxis.Scale.Min Then
                Stats.Rows(7).Cells(1).Value = "Low (" & OSAFileData.Avg(i).ToString("f2") & ")"
            Else
                Stats.Rows(7).Cells(1).Value = OSAFileData.Avg(i).ToString("f2")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each selection change in Table refreshes the values column of Stats.
    ''' </summary>
    Sub Table_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Table.SelectionChanged
        UpdateOSAMiniTable()
    End Sub

    ''' <summary>
    ''' Loads the .osa file of the selected tree node, as LTS_TreeViewAfterSelect does for .lts.
    ''' </summary>
    Public Sub OSA_TreeViewAfterSelect()
        ' Only the first selected node is used, and its Name is taken as the full file path.
        If TreeView1.SelectedNodes.Count = 0 Then Exit Sub
        Dim FilePath As String = TreeView1.SelectedNodes.Item(0).Name
        If File.Exists(FilePath) = False Then Return
        If Path.GetExtension(FilePath).ToUpper <> ".OSA" Then Return
        OSAFileData.FilePath = FilePath
        OSAFileData.Name = Path.GetFileNameWithoutExtension(FilePath)
        ' The channel data is loaded before the header is parsed; on success Load8100OSAFile
        ' closes its stream before returning, so ReadAllBytes below opens the file again.
        Load8100OSAFile(FilePath)
        ' The header lines frmOSAHeader.SaveHeaderInfo appends after byte 170 at offset 1056, in
        ' its order; the notes may span several lines between the 10th line and the last three.
        OSAFileData.HeaderData = New HeaderClass
        ' The header is reset before the marker check, so a file without 170 at byte 1056, or with
        ' fewer than 14 lines, ends up with a cleared header rather than the previous file's.
        OSAFileData.HeaderData.ClearAll()
        Dim Bytes() As Byte = File.ReadAllBytes(FilePath)
        If Bytes.Length < 1058 OrElse Bytes(1056) <> 170 Then Return
        ' vbCrLf comes before vbLf in the separator list, so a CRLF pair is split once and leaves
        ' no stray carriage return; files with either line ending parse the same way.
        Dim Lines() As String = System.Text.Encoding.UTF8.GetString(Bytes, 1057, Bytes.Length - 1057).Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
        ' The last line break ends the 14th line, so the piece after it is not a line.
        Dim n As Integer = Lines.Length - 1
        If n < 14 Then Return
        With OSAFileData.HeaderData
            .CableID = Lines(0) : .CableType = Lines(1) : .Company = Lines(2) : .Customer = Lines(3)
            .Description = Lines(4) : .FiberID = Lines(5) : .FiberType = Lines(6)
            .LocationFrom = Lines(7) : .LocationTo = Lines(8) : .Model = Lines(9)
            .Notes = String.Join(vbCrLf, Lines, 10, n - 13)
            .OperatorName = Lines(n - 3) : .Serial = Lines(n - 2) : .TestDate = Lines(n - 1)
        End With
    End Sub

    ''' <summary>
    ''' Reads one binary .osa file into OSAFileData and then redraws the graph and the dependent
    ''' grids. Values are big-endian signed 16-bit words in hundredths, and channels use indexes 1
    ''' to 88.
    ''' </summary>
    Sub Load8100OSAFile(ByVal FilePath As String)
        Dim b As System.IO.FileStream
        Dim HighPowerAdjbyte As Byte = 0
        Dim reader As Short
        Dim StartPoint As Byte = 0
        Dim EndPoint As Byte = 89
        Dim CalPresentbyte As Byte = 0
        Dim SpanPresentbyte As Byte = 0

        ' If the file cannot be opened, the user is told and the method returns before touching
        ' OSAFileData or the graph.
        Try
            b = System.IO.File.Open(FilePath, IO.FileMode.Open, IO.FileAccess.Read)
        Catch ex As Exception
            MessageBox.Show("The file could not be opened, system message follows:" & vbCrLf & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End Try

        ' GraphDataZ stays at -99.99 as the bottom of each bar, and GraphDataX is the channel
        ' number the bar sits at; Min, Max and Avg start at the no-data value before the file
        ' overwrites them.
        For i As Integer = 1 To 88
            OSAFileData.GraphDataZ(i) = -99.99
            OSAFileData.GraphDataX(i) = i
            OSAFileData.Min(i) = -99.99
            OSAFileData.Max(i) = -99.99
            OSAFileData.Avg(i) = -99.99
        Next

        ' A fixed date is set because this loader reads no timestamp from the file.
        OSAFileData.Timestamp = DateTime.Parse("1/1/1901")

        ' Five blocks of 88 words follow from offset 49, each 176 bytes long: current power at 49,
        ' frequency at 225, minimum at 401, maximum at 577 and average at 753.
        b.Seek(49, System.IO.SeekOrigin.Begin)
        For i As Integer = 1 To 88
            ' The high byte is shifted into the upper half of the Short and the low byte is ORed
            ' in, so the word is signed: bytes FC 18 give FC00 = -1024, then OR 18 gives -1000,
            ' stored as -10.00.
            reader = CType(b.ReadByte, Short)
            reader <<= 8
            reader = CType(reader Or b.ReadByte, Short)
            OSAFileData.GraphDataY(i) = reader / 100
        Next
        For i As Integer = 1 To 88
            reader = CType(b.ReadByte, Short)
            reader <<= 8
            reader = CType(reader Or b.ReadByte, Short)
            OSAFileData.Frequency(i) = reader / 100
        Next

        For i As Integer = 1 To 88
            reader = CType(b.ReadByte, Short)
            reader <<= 8
            reader = CType(reader Or b.ReadByte, Short)
            OSAFileData.Min(i) = reader / 100
        Next

        For i As Integer = 1 To 88
            reader = CType(b.ReadByte, Short)
            reader <<= 8
            reader = CType(reader Or b.ReadByte, Short)
            OSAFileData.Max(i) = reader / 100
        Next

        For i As Integer = 1 To 88
            reader = CType(b.ReadByte, Short)
            reader <<= 8
            reader = CType(reader Or b.ReadByte, Short)
            OSAFileData.Avg(i) = reader / 100
        Next

        ' This read relies on the stream sitting at 929, straight after the average block. Past
        ' the end of a short file ReadByte's -1 is masked to 255, so no flag byte below is set.
        HighPowerAdjbyte = CType(b.ReadByte And &HFF, Byte) 'high power adjust byte
        ' Flag byte 1 marks a high-power file; the +20 offset and the -30 to 20 axis are applied
        ' below, after the stream is closed.
        If HighPowerAdjbyte = 1 Then
            OSAFileData.HighPowerFlag = True
        Else
            OSAFileData.HighPowerFlag = False
        End If

        'Start and Stop Points
        b.Seek(943, System.IO.SeekOrigin.Begin)
        ' The span bytes are used only when byte 943 is 1; otherwise the X axis keeps the defaults
        ' of 0 and 89.
        SpanPresentbyte = CType(b.ReadByte And &HFF, Byte)
        If SpanPresentbyte = 1 Then
            b.Seek(932, System.IO.SeekOrigin.Begin)
            StartPoint = CType(b.ReadByte, Byte)
            EndPoint = CType(b.ReadByte, Byte)
            ' The stored end point is raised by 2, so stored bytes 0 and 86 show channels 0 to 88
            ' on the X axis.
            EndPoint = CType(EndPoint + 2, Byte)
        End If

        'Total Power
        b.Seek(945, System.IO.SeekOrigin.Begin)
        ' Total power is present only when byte 945 holds 170. It is then the big-endian word at
        ' bytes 946 and 947, in hundredths; otherwise it gets the no-data value.
        CalPresentbyte = CType(b.ReadByte And &HFF, Byte) 'total power present byte
        If CalPresentbyte = 170 Then
            reader = CType(b.ReadByte, Short)
            reader <<= 8
            reader = CType(reader Or b.ReadByte, Short)
            OSAFileData.TotalPower = reader / 100
        Else
            OSAFileData.TotalPower = -99.99
        End If

        b.Close()
        ' The +20 offset applies only to current power and total power; Min, Max and Avg stay as
        ' read from the file.
        If HighPowerAdjbyte = 1 Then
            For i As Integer = 1 To 88
                OSAFileData.GraphDataY(i) += 20
            Next
            OSAFileData.TotalPower += 20
        End If
        OSA_Graph.GraphPane.CurveList.Clear()
        ' Each bar spans from GraphDataZ (-99.99) up to GraphDataY, so it reaches below the axis
        ' and is cut off at YAxis.Scale.Min.
        Dim TempBar As ZedGraph.HiLowBarItem = OSA_Graph.GraphPane.AddHiLowBar("Bars", OSAFileData.GraphDataX, OSAFileData.GraphDataY, OSAFileData.GraphDataZ, Color.Black)
        TempBar.Bar.Fill = New ZedGraph.Fill(Color.LightGray, Color.Black)
        OSA_Graph.GraphPane.XAxis.Scale.Min = StartPoint
        OSA_Graph.GraphPane.XAxis.Scale.Max = EndPoint
        If HighPowerAdjbyte = 1 Then
            OSA_Graph.GraphPane.YAxis.Scale.Min = -30
            OSA_Graph.GraphPane.YAxis.Scale.Max = 20
        Else
            OSA_Graph.GraphPane.YAxis.Scale.Min = -50
            OSA_Graph.GraphPane.YAxis.Scale.Max = 0
        End If


        ScaleMinTextBox.Text = OSA_Graph.GraphPane.YAxis.Scale.Min.ToString
        ScaleMaxTextBox.Text = OSA_Graph.GraphPane.YAxis.Scale.Max.ToString
        SpanBeginTextBox.Text = OSA_Graph.GraphPane.XAxis.Scale.Min.ToString
        SpanEndTextBox.Text = OSA_Graph.GraphPane.XAxis.Scale.Max.ToString


        ' Table and Stats output compare values against YAxis.Scale.Min, so the optional autoscale
        ' and tilt line run before those grids are refreshed.
        If AutoSizeButton.Checked Then
            DoAutoScale()
        End If
        If PowerTilt.Checked Then
            CalcTiltLine()
        End If
        UpdateTable()
        PopulateExtendedStatsTable()
        UpdateLabels()
        UpdateOSAMiniTable()
        OSA_Graph.Refresh()
    End Sub

    ''' <summary>
    ''' Writes current power into the odd columns of Table; the value cell in column i, row c is
    ''' channel floor(i/2)*10+1+c, so column 17 row 7 is channel 88.
    ''' </summary>
    Sub UpdateTable()
        Table.BeginEdit(True)


        For i As Integer = 0 To 17
            For c As Integer = 0 To 9
                If i Mod 2 <> 0 Then
                    Try
                        ' In the last pair (column 17), rows 8 and 9 would be 89 and 90, so Exit
                        ' For ends the row loop there and those cells are left as they were.
                        If (Math.Floor(i / 2) * 10 + 1 + c) <= 88 Then


                            Dim temp = OSAFileData.GraphDataY(Math.Floor(i / 2) * 10 + 1 + c)
                            ' Values at or below the Y axis minimum are blanked, so changing the
                            ' scale changes which cells are filled; the -99.99 no-data value is
                            ' blank for any axis minimum above it.
                            If temp > OSA_Graph.GraphPane.YAxis.Scale.Min Then
                                Table.Rows(c).Cells(i).Value = temp
                                Table.Rows(c).Cells(i).Style.ForeColor = Color.Black
                            Else
                                Table.Rows(c).Cells(i).Value = ""
                            End If
                        Else
                            Exit For
                        End If

                    Catch
                        ' Any exception while reading or writing a cell blanks that cell, and the
                        ' loop moves on to the next row.
                        Table.Rows(c).Cells(i).Value = ""
                    End Try
                End If
            Next
        Next

        Table.EndEdit()
        Table.Refresh()
    End Sub
#End Region

End Class
