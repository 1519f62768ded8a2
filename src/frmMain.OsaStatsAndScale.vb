' Computes and displays statistics for 88-channel OSA data held in OSAFileData (arrays indexed 1
' to 88), scales the ZedGraph plot, draws a power tilt line, links graph clicks to the small
' table, applies limits typed by the user and prepares state for printing the table. The Y axis
' minimum is shared state: UpdateLabels, PopulateExtendedStatsTable and DoAutoScale all treat a
' channel as present only when its graph value lies above it. SpanScaleOrThresholdChange sets that
' minimum from ScaleMinTextBox, while DoAutoScale leaves it alone and writes the current axis
' limits back into the text boxes. The expanded grid and the tilt curve are rebuilt on demand by
' their button handlers.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.IO.Ports
Imports System.Security.Cryptography
Imports System.Drawing.Printing
Imports System.Math
Imports ZedGraph
Imports Ionic.Zip

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


    '
    ' Print stuff....
    '

    Public Sub UpdateLabels()

        ' MinChan starts at 88 and MaxChan at 0, so with channels 5, 9 and 40 present they end as
        ' 5 and 40.
        Dim NumChannels As Integer = 0
        Dim MinChan As Integer = 88
        Dim MaxChan As Integer = 0

        ' The first present channel replaces both starting extremes; with no present channel they
        ' stay at -100 and 100, Rng shows -200, and the average is 0/0, which Double formats as
        ' NaN.
        Dim maxY As Double = -100.0
        Dim maxX As Integer = 0

        Dim minY As Double = 100.0
        Dim minX As Integer = 0

        Dim total As Double = 0.0
        For i = 1 To 88

            If OSAFileData.GraphDataY(i) > OSA_Graph.GraphPane.YAxis.Scale.Min Then

                NumChannels = NumChannels + 1
                total = total + OSAFileData.GraphDataY(i)

                If i < MinChan Then MinChan = i
                ' Channels are visited in ascending order, so the last present one is the highest.
                MaxChan = i

                ' Strict comparisons mean that on ties the lowest channel number is reported for
                ' both the maximum and the minimum.
                If OSAFileData.GraphDataY(i) > maxY Then
                    maxY = OSAFileData.GraphDataY(i)
                    maxX = i
                End If

                If OSAFileData.GraphDataY(i) < minY Then
                    minY = OSAFileData.GraphDataY(i)
                    minX = i
                End If
            End If
        Next


        ' update the file name, just in case ....
        FileNameText.Text = TreeView1.SelectedNodes(0).Text

        ' update timestamp
        If OSAFileData.Timestamp = DateTime.Parse("1/1/1901") Then
            ' A timestamp of 1/1/1901 is taken as "no date" and leaves the field blank.
            FileDateText.Text = ""
        Else
            FileDateText.Text = OSAFileData.Timestamp.Date.ToShortDateString
        End If


        NumChannelsText.Text = NumChannels.ToString + " Ch's. (" + MinChan.ToString + "-" + MaxChan.ToString + ")"

        ' Total power below -50 is shown as text instead of a number.
        If OSAFileData.TotalPower < -50 Then
            TotalPowerText.Text = "Total = N/A or LOW"
        Else
            TotalPowerText.Text = "Total = " + Format(OSAFileData.TotalPower, "0.00")
        End If

        MaxChannelText.Text = "Max = " + maxY.ToString("f2") + " (" + maxX.ToString + ")"
        MinChannelText.Text = "Min = " + minY.ToString("f2") + " (" + minX.ToString + ")"
        RngText.Text = "Rng = " + (maxY - minY).ToString("f2")
        AvgText.Text = "Avg = " + (total / NumChannels).ToString("f2")


    End Sub

    Public Sub PopulateExtendedStatsTable()

        ' datalength is the number of grid rows to keep. The checks run from Min(87) down to
        ' Min(82) and each later match overwrites the earlier, so the lowest index holding exactly
        ' 0 wins: zeros at 85 and 87 give 84. Min(88) is not examined, and with no zeros all 88
        ' rows stay.
        Dim datalength = 88
        Dim ChannelPresent As Boolean = False
        Dim value As Double

        If OSAFileData.Min(87) = 0 Then datalength = 86
        If OSAFileData.Min(86) = 0 Then datalength = 85
        If OSAFileData.Min(85) = 0 Then datalength = 84
        If OSAFileData.Min(84) = 0 Then datalength = 83
        If OSAFileData.Min(83) = 0 Then datalength = 82
        If OSAFileData.Min(82) = 0 Then datalength = 81

        For i = 1 To 88

            ChannelPresent = False

            ' Once rows have been removed by an earlier call, Rows(i - 1) throws for the higher
            ' channels and those channels are skipped entirely.
            Try
                ' Display Channel Number 1-88
                StatsExpanded.Rows(i - 1).Cells(0).Value = i               '  1 - 88
            Catch ex As Exception
                Continue For
            End Try

            ' Display Wavelength
            If OSAFileData.Frequency(i) > 0 Then
                ' Dividing the speed of light in km/s by a frequency in THz gives nanometres, e.g.
                ' 193.10 gives 1552.52.
                StatsExpanded.Rows(i - 1).Cells(1).Value = (299792.458 / OSAFileData.Frequency(i)).ToString("f2")
            Else
                StatsExpanded.Rows(i - 1).Cells(1).Value = ""
            End If

            ' Display Frequency
            If OSAFileData.Frequency(i) > 0 Then
                StatsExpanded.Rows(i - 1).Cells(2).Value = OSAFileData.Frequency(i).ToString("f2")
            Else
                StatsExpanded.Rows(i - 1).Cells(2).Value = ""
            End If

            ' Display X (Threshold)
            value = OSAFileData.GraphDataY(i)

            ' The same Y axis floor as in UpdateLabels decides presence, and an absent channel
            ' also gets blank Min, Max and Avg cells.
            If value < OSA_Graph.GraphPane.YAxis.Scale.Min Then
                StatsExpanded.Rows(i - 1).Cells(4).Value = ""
                ChannelPresent = False
            Else
                StatsExpanded.Rows(i - 1).Cells(4).Value = value.ToString("f2")
                ChannelPresent = True
            End If

            ' Display Min, Max, Avg
            If ChannelPresent Then

                value = OSAFileData.Min(i)
                ' -99.99 marks a missing reading and is shown as N/A; a real reading under the
                ' axis floor is shown as Low. The same rule repeats for Max and Avg.
                If value = -99.99 Then
                    StatsExpanded.Rows(i - 1).Cells(3).Value = "N/A"
                ElseIf value < OSA_Graph.GraphPane.YAxis.Scale.Min Then
                    StatsExpanded.Rows(i - 1).Cells(3).Value = "Low"
                Else
                    StatsExpanded.Rows(i - 1).Cells(3).Value = value.ToString("f2")
                End If

                value = OSAFileData.Max(i)
                If value = -99.99 Then
                    StatsExpanded.Rows(i - 1).Cells(5).Value = "N/A"
                ElseIf value < OSA_Graph.GraphPane.YAxis.Scale.Min Then
                    StatsExpanded.Rows(i - 1).Cells(5).Value = "Low"
                Else
                    StatsExpanded.Rows(i - 1).Cells(5).Value = value.ToString("f2")
                End If

                value = OSAFileData.Avg(i)
                If value = -99.99 Then
                    StatsExpanded.Rows(i - 1).Cells(6).Value = "N/A"
                ElseIf value < OSA_Graph.GraphPane.YAxis.Scale.Min Then
                    StatsExpanded.Rows(i - 1).Cells(6).Value = "Low"
                Else
                    StatsExpanded.Rows(i - 1).Cells(6).Value = value.ToString("f2")
                End If
            Else
                StatsExpanded.Rows(i - 1).Cells(3).Value = ""
                StatsExpanded.Rows(i - 1).Cells(5).Value = ""
                StatsExpanded.Rows(i - 1).Cells(6).Value = ""

            End If

        Next

        ' Rows.Remove shifts the following rows up, so removing at one index repeatedly deletes a
        ' trailing run. For 82, six removals at index 82 leave rows 0-81 (channels 1-82), and 81
        ' removes one more. Any failure here is swallowed.
        Try
            Select Case datalength
                Case Is <= 82
                    StatsExpanded.Rows.Remove(StatsExpanded.Rows(82))
                    StatsExpanded.Rows.Remove(StatsExpanded.Rows(82))
                    StatsExpanded.Rows.Remove(StatsExpanded.Rows(82))
                    StatsExpanded.Rows.Remove(StatsExpanded.Rows(82))
                    StatsExpanded.Rows.Remove(StatsExpanded.Rows(82))
                    StatsExpanded.Rows.Remove(StatsExpanded.Rows(82))
                    If datalength <= 81 Then StatsExpanded.Rows.Remove(StatsExpanded.Rows(81))
                Case Is <= 83
                    StatsExpanded.Rows.Remove(StatsExpanded.Rows(83))
                    StatsExpanded.Rows.Remove(StatsExpanded.Rows(83))
                    StatsExpanded.Rows.Remove(StatsExpanded.Rows(83))
                    StatsExpanded.Rows.Remove(StatsExpanded.Rows(83))
                    StatsExpanded.Rows.Remove(StatsExpanded.Rows(83))
                Case Is <= 84
                    StatsExpanded.Rows.Remove(StatsExpanded.Rows(84))
                    StatsExpanded.Rows.Remove(StatsExpanded.Rows(84))
                    StatsExpanded.Rows.Remove(StatsExpanded.Rows(84))
                    StatsExpanded.Rows.Remove(StatsExpanded.Rows(84))
                Case Is <= 85
                    StatsExpanded.Rows.Remove(StatsExpanded.Rows(85))
                    StatsExpanded.Rows.Remove(StatsExpanded.Rows(85))
                    StatsExpanded.Rows.Remove(StatsExpanded.Rows(85))
                Case Is <= 86
                    StatsExpanded.Rows.Remove(StatsExpanded.Rows(86))
                    StatsExpanded.Rows.Remove(StatsExpanded.Rows(86))
                Case Is <= 87
                    StatsExpanded.Rows.Remove(StatsExpanded.Rows(87))
            End Select
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The grid is refilled on every expand, so it reflects the current file and the current axis
    ''' floor.
    ''' </summary>
    Public Sub StatsExpandButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StatsExpandButton.Click
        OSA_Graph.Visible = False
        StatsExpandButton.Visible = False
        PopulateExtendedStatsTable()
        StatsExpanded.Visible = True
        StatsCollapseButton.Visible = True
    End Sub

    ''' <summary>
    ''' Collapse brings back the graph, the small table, the stats panel and the expand button.
    ''' </summary>
    Public Sub StatsCollapseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StatsCollapseButton.Click
        StatsExpanded.Visible = False
        StatsCollapseButton.Visible = False

        OSA_Graph.Visible = True
        Table.Visible = True
        Stats.Visible = True
        StatsExpandButton.Visible = True
    End Sub

    Public Sub CalcTiltLine()

        ' The tilt fit uses a fixed -50 cut rather than the axis floor, so its channel set can
        ' differ from the statistics.
        Dim pplnear As New PointPairList                                  ' set for all points > -50
        For i = 1 To 88
            If OSAFileData.GraphDataY(i) > -50 Then
                pplnear.Add(i, OSAFileData.GraphDataY(i))
            End If
        Next

        ' A line needs at least two points.
        If pplnear.Count < 2 Then Exit Sub
        Dim pplrList As New PointPairList
        ' The fitted line comes back as a point list. dx and dy from its first two points are then
        ' used to append one more point, which extends the line by one step beyond its last point.
        pplrList = pplnear.LinearRegression(pplnear, pplnear.Count)
        Dim dy = pplrList(1).Y - pplrList(0).Y
        Dim dx = pplrList(1).X - pplrList(0).X
        pplrList.Add(pplrList(pplrList.Count - 1).X + dx, pplrList(pplrList.Count - 1).Y + dy)

        ' PowerTilt_Click finds this curve by the label "Power Tilt" when it removes it. Each call
        ' adds another curve with that label.
        Dim tiltCurve As CurveItem = OSA_Graph.GraphPane.AddCurve("Power Tilt", pplrList, Color.Black, SymbolType.Default)
        OSA_Graph.Refresh()

    End Sub


    Public Sub DoAutoScale()

        ' set initial values
        Dim max As Double = -99
        ' The names are reversed: maxX ends as the first present channel and minX as the last. 88
        ' marks maxX as not yet set, and 0 marks minX as not yet set.
        Dim maxX As Integer = 88
        Dim minX As Integer

        ' With auto-size off, the axes are reset to a fixed full range instead of being fitted to
        ' the data.
        If AutoSizeButton.Checked = False Then

            ' 0 to 89 leaves one unit of margin around channels 1-88. The Y minimum is left as it
            ' is.
            OSA_Graph.GraphPane.XAxis.Scale.Min = 0
            OSA_Graph.GraphPane.XAxis.Scale.Max = 89

            If OSAFileData.HighPowerFlag Then
                OSA_Graph.GraphPane.YAxis.Scale.Max = 20
            Else
                OSA_Graph.GraphPane.YAxis.Scale.Max = 0
            End If

            OSA_Graph.AxisChange()
            OSA_Graph.Refresh()

            ' display limit values
            ScaleMinTextBox.Text = OSA_Graph.GraphPane.YAxis.Scale.Min.ToString
            ' Setting Text does not raise KeyUp, so these writes do not re-enter
            ' SpanScaleOrThresholdChange or uncheck AutoSizeButton.
            ScaleMaxTextBox.Text = OSA_Graph.GraphPane.YAxis.Scale.Max.ToString
            SpanBeginTextBox.Text = OSA_Graph.GraphPane.XAxis.Scale.Min.ToString
            SpanEndTextBox.Text = OSA_Graph.GraphPane.XAxis.Scale.Max.ToString

            Exit Sub

        End If

        For i = 1 To 88

            ' Presence uses the Y floor, but max is taken over every channel, so a channel below
            ' the floor can still set the top.
            If OSAFileData.GraphDataY(i) > OSA_Graph.GraphPane.YAxis.Scale.Min Then
                If maxX = 88 Then maxX = i
                minX = i
            End If

            If OSAFileData.GraphDataY(i) > max Then
                max = OSAFileData.GraphDataY(i)
            End If

        Next

        ' set X span
        If minX = 0 Then maxX = 1 : minX = 88
        ' With no present channel the span falls back to channels 1-88. With channels 20 to 60
        ' present, the X range becomes 19 to 61.
        OSA_Graph.GraphPane.XAxis.Scale.Min = maxX - 1
        OSA_Graph.GraphPane.XAxis.Scale.Max = minX + 1

        ' Adds at least 1 of headroom and rounds up to a multiple of 5: a max of -3.2 gives 0, and
        ' a max of 2.5 or 4 gives 5.
        OSA_Graph.GraphPane.YAxis.Scale.Max = System.Math.Ceiling((max + 1) / 5.0) * 5


        OSA_Graph.AxisChange()
        OSA_Graph.Refresh()

        ' display limit values
        ScaleMinTextBox.Text = OSA_Graph.GraphPane.YAxis.Scale.Min.ToString
        ScaleMaxTextBox.Text = OSA_Graph.GraphPane.YAxis.Scale.Max.ToString
        SpanBeginTextBox.Text = OSA_Graph.GraphPane.XAxis.Scale.Min.ToString
        SpanEndTextBox.Text = OSA_Graph.GraphPane.XAxis.Scale.Max.ToString

    End Sub

    Public Sub AutoSizeButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AutoSizeButton.Click
        DoAutoScale()
    End Sub

    ''' <summary>
    ''' Wired to CheckStateChanged, so it runs on every toggle, including ones made from code.
    ''' </summary>
    Public Sub PowerTilt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PowerTilt.CheckStateChanged

        If PowerTilt.Checked Then
            CalcTiltLine()
        Else
            ' Removes the curve found by its "Power Tilt" label.
            OSA_Graph.GraphPane.CurveList.Remove(OSA_Graph.GraphPane.CurveList.Item("Power Tilt"))
            OSA_Graph.Refresh()
        End If

    End Sub

    ''' <summary>
    ''' Maps a click on the plot to the matching value cell in the small table.
    ''' </summary>
    Public Sub Graph_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles OSA_Graph.MouseClick

        Dim index As Integer = 0
        Dim clickPoint As New Point(0, 0)
        Dim curve As CurveItem = Nothing
        Dim cell As DataGridViewCell

        ' Fill in the mouse point structure with the current mouse position
        clickPoint.X = e.X
        clickPoint.Y = e.Y

        ' Find the nearest point.
        If OSA_Graph.GraphPane.FindNearestPoint(clickPoint, curve, index) Then

            ' Clear any existing selection
            For Each cell In Table.SelectedCells
                cell.Selected = False
            Next

            ' The table holds 10 points per column pair, with values in the odd columns. For index
            ' 23, (22 Mod 10) gives row 2 and Floor(22 / 10) * 2 + 1 gives column 5.
            Table.Rows((index - 1) Mod 10).Cells(CInt(Math.Floor((index - 1) / 10)) * 2 + 1).Selected = True
            Table.Refresh()

        End If
    End Sub



    ''' <summary>
    ''' Rebuilds the axis limits and the pass band from the six text boxes.
    ''' </summary>
    Sub SpanScaleOrThresholdChange()

        Dim p1, p2 As Double
        Dim ybot, ytop, xbot, xtop As Double

        ' The boxes are parsed in order. The first one that CDbl rejects turns red and ends the
        ' call, so later boxes keep their old colour and no axis changes are applied.
        Try
            p1 = CDbl(PassMinTextBox.Text)
            PassMinTextBox.BackColor = Color.Azure
        Catch ex As Exception
            PassMinTextBox.BackColor = Color.Red
            Exit Sub
        End Try

        Try
            p2 = CDbl(PassMaxTextBox.Text)
            PassMaxTextBox.BackColor = Color.Azure
        Catch ex As Exception
            PassMaxTextBox.BackColor = Color.Red
            Exit Sub
        End Try

        Try
            xbot = CDbl(SpanBeginTextBox.Text)
            SpanBeginTextBox.BackColor = Color.Azure
        Catch ex As Exception
            SpanBeginTextBox.BackColor = Color.Red
            Exit Sub
        End Try

        Try
            xtop = CDbl(SpanEndTextBox.Text)
            SpanEndTextBox.BackColor = Color.Azure
        Catch ex As Exception
            SpanEndTextBox.BackColor = Color.Red
            Exit Sub
        End Try

        Try
            ybot = CDbl(ScaleMinTextBox.Text)
            ScaleMinTextBox.BackColor = Color.Azure
        Catch ex As Exception
            ScaleMinTextBox.BackColor = Color.Red
            Exit Sub
        End Try

        Try
            ytop = CDbl(ScaleMaxTextBox.Text)
            ScaleMaxTextBox.BackColor = Color.Azure
        Catch ex As Exception
            ScaleMaxTextBox.BackColor = Color.Red
            Exit Sub
        End Try


        ' All four limits are rewritten on every call, so a key press in a pass box also reapplies
        ' the typed axis limits.
        OSA_Graph.GraphPane.YAxis.Scale.Min = ybot
        OSA_Graph.GraphPane.YAxis.Scale.Max = ytop
        OSA_Graph.GraphPane.XAxis.Scale.Min = xbot
        OSA_Graph.GraphPane.XAxis.Scale.Max = xtop

        ' Location.Y is the top edge and Height reaches down from it, so the larger value is used
        ' as Y. For pass values -10 and -5, Y is -5 and Height is 5, which covers -5 down to -10.
        If p2 > p1 Then
            PassArea.Location.Y = p2
            PassArea.Location.Height = p2 - p1
        Else
            PassArea.Location.Y = p1
            PassArea.Location.Height = p1 - p2
        End If

        ' Starting at 0 with width 100 covers the whole 0-89 channel axis.
        PassArea.Location.X = 0
        PassArea.Location.Width = 100

        ' UpdateTable runs only after the new Y minimum is in place.
        UpdateTable()

        OSA_Graph.AxisChange()
        OSA_Graph.Refresh()

    End Sub

    Public Sub ScaleMinTextBox_Changed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles ScaleMinTextBox.KeyUp
        ' Typing a limit unchecks auto-size, so a later DoAutoScale takes its fixed-range branch.
        ' The other three axis boxes do the same.
        AutoSizeButton.Checked = False
        SpanScaleOrThresholdChange()
    End Sub

    Public Sub ScaleMaxTextBox_Changed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles ScaleMaxTextBox.KeyUp
        AutoSizeButton.Checked = False
        SpanScaleOrThresholdChange()
    End Sub

    Public Sub SpanBeginTextBox_Changed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles SpanBeginTextBox.KeyUp
        AutoSizeButton.Checked = False
        SpanScaleOrThresholdChange()
    End Sub

    Public Sub SpanEndTextBox_Changed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles SpanEndTextBox.KeyUp
        AutoSizeButton.Checked = False
        SpanScaleOrThresholdChange()
    End Sub

    ''' <summary>
    ''' Pass band edits leave auto-size as it is but still reapply every axis box.
    ''' </summary>
    Public Sub PassMinTextBox_Changed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles PassMinTextBox.KeyUp
        SpanScaleOrThresholdChange()
    End Sub

    Public Sub PassMaxTextBox_Changed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles PassMaxTextBox.KeyUp
        SpanScaleOrThresholdChange()
    End Sub


    ''' <summary>
    ''' Sets up the text format and counters before a print job starts.
    ''' </summary>
    Public Sub OSA_PrintDocument_BeginPrint(ByVal sender As Object, ByVal e As _
       System.Drawing.Printing.PrintEventArgs) Handles OSA_PrintDocument.BeginPrint

        ' Make a default StringFormat object which can be modified for more
        ' control over text alignment and trimming.
        oStringFormat = New StringFormat()

        ' Center the text in each cell.
        oStringFormat.Alignment = StringAlignment.Center
        oStringFormat.LineAlignment = StringAlignment.Center

        ' Specify that text is trimmed if it is too long for the cell,
        ' and that an ellipsis character is inserted at the end of the
        ' visible part of the text.
        oStringFormat.Trimming = StringTrimming.EllipsisCharacter



        ' Calculate the total width of the grid.
        nTotalWidth = 0
        ' Page number, new-page flag and row position are reset here so each job starts from the
        ' first page and first row.
        nPageNo = 1
        NewPage = True
        nRowPos = 0

        For Each GridCol As DataGridViewColumn In Table.Columns
            If GridCol.Visible Then
                ' Each visible column adds its width minus 5; three visible columns of 60 give
                ' 165.
                nTotalWidth += GridCol.Width - 5
            End If
        Next

    End Sub
End Class
