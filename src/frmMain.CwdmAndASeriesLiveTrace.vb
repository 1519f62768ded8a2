Imports ZedGraph
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Text
Imports CodersLab.Windows.Controls


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'A/B Cursor Data

    'Open Trace File Data

    'Trace Data Analysis Setup

    'Graph Data

#Region "Download CWDM Lanes"

    Public Sub DownloadCWDMFiles()
        'Download the trace

        Dim strFileName As String
        Dim CWDMEnc As New ASCIIEncoding
        Dim fstr As FileStream
        Dim i As Integer = 0
        Dim NumFiles As Integer
        Dim Buffer(,) As Byte
        ReDim Buffer(NumFiles, 319)

        'Get the directory path
        Dim DirString As String

        ' The folder for the saved files is chosen from the tree, and each node's Name holds a
        ' path. With no selection, the second root node is used. A selected folder node is used
        ' directly. For a file node, its parent folder is used if it exists. Every other case
        ' falls back to the second root node.
        If Me.TreeView1.SelectedNodes.Count = 0 Then
            DirString = Me.TreeView1.Nodes(1).Name
        Else
            If Directory.Exists(Me.TreeView1.SelectedNodes(0).Name) Then
                DirString = Me.TreeView1.SelectedNodes(0).Name
            Else
                If Me.TreeView1.SelectedNodes(0).Parent Is Nothing Then
                    DirString = Me.TreeView1.Nodes(1).Name
                Else
                    If Directory.Exists(Me.TreeView1.SelectedNodes(0).Parent.Name) Then
                        DirString = Me.TreeView1.SelectedNodes(0).Parent.Name
                    Else
                        DirString = Me.TreeView1.Nodes(1).Name
                    End If
                End If
            End If
        End If

        'Get number of CWDM Lane to download
        Dim HeaderWord As Integer = SerialPortData.Read(i)
        ' The stream starts with two big-endian 16-bit words: a header word from bytes 0-1 and the
        ' lane file count from bytes 2-3. For example, bytes 00 03 give a count of 3.
        HeaderWord = HeaderWord << 8
        HeaderWord = HeaderWord Or SerialPortData.Read(i + 1)
        NumFiles = SerialPortData.Read(i + 2)
        NumFiles = NumFiles << 8
        NumFiles = NumFiles Or SerialPortData.Read(i + 3)
        ' This skips the 4-byte header, so i now points at the first 320-byte file record.
        i = i + 4

        Dim FileIndex As Integer
        ' Each lane file is one fixed 320-byte record. A count of zero skips the loop and writes
        ' nothing.
        For FileIndex = 0 To NumFiles - 1
            Dim tempbuffer(13) As Byte
            Dim j As Integer

            ' Invoke runs the tooltip update on the form's own thread, with the tooltip placed 30
            ' pixels below the connection status button.
            Me.Invoke(New UpdateConnectionToolTip_Delegate(AddressOf UpdateConnectionToolTip), "Downloading OSA file " + (FileIndex + 1).ToString + " of " + NumFiles.ToString, TSB_ConnectionStatus.Bounds.X, TSB_ConnectionStatus.Bounds.Y + 30)

            ' This blocks, pulling more serial bytes, until at least 320 received bytes lie beyond
            ' the current read position, so the whole record is available.
            Do Until SerialPortData.GetWriteIndex - i >= 320
                GetNewBytes(False)
            Loop

            Dim tempstring(320) As Byte

            tempstring = SerialPortData.Read(i, 320)
            i = i + 320

            ' The first 13 bytes of the record hold a zero-terminated name. Copying stops at the
            ' first zero byte. tempbuffer has 14 slots, so its last byte is always zero.
            For j = 0 To 12
                If tempstring(j) = 0 Then
                    Exit For
                End If
                tempbuffer(j) = tempstring(j)
            Next

            'Get the filenames
            strFileName = CWDMEnc.GetString(tempbuffer)
            ' Trailing zero bytes are stripped here. For example, "AB" followed by twelve zero
            ' bytes decodes to "AB" plus nulls and trims to "AB".
            strFileName = strFileName.Trim(vbNullChar)

            Try
                Dim filename As String = DirString + "\" + strFileName
                Dim baseFull As String = Path.GetFullPath(DirString + "\")
                Dim fileFull As String = Path.GetFullPath(filename)
                ' The name must resolve to a path strictly inside the chosen folder. A name like
                ' "..\x" escapes the base path and fails StartsWith. An empty name resolves to the
                ' folder itself, whose length equals the base, so it is rejected.
                If fileFull.Length <= baseFull.Length OrElse Not fileFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase) Then
                    Throw New IOException("The file name """ + strFileName + """ does not point into the selected folder.")
                End If
                fstr = File.Create(fileFull)
                ' The whole 320-byte record, including its name bytes, is written to the file
                ' unchanged.
                fstr.Write(tempstring, 0, 320)
                fstr.Close()
                fstr.Dispose()
            Catch ex As Exception
                MessageBox.Show("An error occured while saving the file. System message follows:" + vbNewLine + vbNewLine + ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' The first failure shows the message and abandons all remaining files. Files
                ' already written stay on disk.
                Exit Sub
            End Try
        Next

    End Sub


#End Region

#Region "Get OVXA ASeries Trace"

    Public Sub GetASeriesTrace()

        Dim AvgMode As UShort
        Dim Datapoints As UShort
        Dim NumAvg As UInt32
        Dim KmPerPoint As Single
        Dim samples As Integer
        Dim Wavelength As UShort
        Dim PulseWidth As UShort
        Dim Range As UShort
        Dim Resolution As Boolean = False

        ' The first wait needs only 9 bytes so that the sample count can be read. It gives up
        ' quietly if the connection drops or live scanning is switched off.
        Do Until SerialPortData.GetWriteIndex >= 9
            GetNewBytes(False)
            If Not (Connection.Connected) Then
                Exit Sub
            End If
            If Me.TSB_LiveScan.Checked = False Then
                Exit Sub
            End If
        Loop

        ' The sample count is a big-endian 32-bit value in bytes 5-8, built by shifting one byte
        ' in at a time.
        NumAvg = SerialPortData.Read(5)
        NumAvg = NumAvg << 8
        NumAvg = NumAvg Or SerialPortData.Read(6)
        NumAvg = NumAvg << 8
        NumAvg = NumAvg Or SerialPortData.Read(7)
        NumAvg = NumAvg << 8
        NumAvg = NumAvg Or SerialPortData.Read(8)

        Dim temparray() As UInt16
        ' There is one slot per sample, so indices run from 0 to NumAvg - 1.
        ReDim temparray(NumAvg - 1)

        Dim tempfile As New TraceFile
        tempfile.FilePath = "LIVE"
        tempfile.Node = Nothing
        tempfile.ASeries = True

        ' The full packet wait uses a fixed total of 8137 bytes. That is the 23 header bytes plus
        ' 4057 two-byte samples.
        Do Until SerialPortData.GetWriteIndex >= 8137
            GetNewBytes(False)
            If Not (Connection.Connected) Then
                Exit Sub
            End If
            If Me.TSB_LiveScan.Checked = False Then
                Exit Sub
            End If
        Loop

        'Gather data from live trace
        Wavelength = SerialPortData.Read(9)
        ' The wavelength is a big-endian 16-bit value from bytes 9-10. The pulse width code comes
        ' from bytes 11-12, and the range code is the single byte 13.
        Wavelength = Wavelength << 8
        Wavelength = Wavelength Or SerialPortData.Read(10)
        PulseWidth = SerialPortData.Read(11)
        PulseWidth = PulseWidth << 8
        PulseWidth = PulseWidth Or SerialPortData.Read(12)
        Range = SerialPortData.Read(13)
        ' Range codes 0 to 4 map to 1, 4, 16, 64 and 256 km. Any other code leaves the Range
        ' property as it was.
        If Range = 0 Then
            tempfile.Range = "1km"
        ElseIf Range = 1 Then
            tempfile.Range = "4km"
        ElseIf Range = 2 Then
            tempfile.Range = "16km"
        ElseIf Range = 3 Then
            tempfile.Range = "64km"
        ElseIf Range = 4 Then
            tempfile.Range = "256km"
        End If
        Dim tempuint As UShort = SerialPortData.Read(14)
        tempuint = tempuint << 8
        tempuint = tempuint Or SerialPortData.Read(15)
        ' The index of refraction arrives in thousandths. For example, 1468 becomes 1.468. It is
        ' stored on the trace and also scales the distance axis below.
        Dim tempdouble As Double = tempuint / 1000
        tempfile.IOR = tempdouble

        'Get average and number of averages acquired
        Dim CurrentFinishedAvg As UShort = SerialPortData.Read(16)
        ' This count from bytes 16-17 is used below as the number of leading samples to skip when
        ' plotting.
        CurrentFinishedAvg = CurrentFinishedAvg << 8
        CurrentFinishedAvg = CurrentFinishedAvg Or SerialPortData.Read(17)
        AvgMode = SerialPortData.Read(18)
        AvgMode = AvgMode << 8
        AvgMode = AvgMode Or SerialPortData.Read(19)
        Datapoints = SerialPortData.Read(20)
        Datapoints = Datapoints << 8
        Datapoints = Datapoints Or SerialPortData.Read(21)
        ' A nonzero byte 22 converts to True, which means high resolution.
        Resolution = SerialPortData.Read(22)

        For i As Double = 0 To NumAvg - 1
            ' Samples are big-endian 16-bit words starting at byte 23. Sample i sits at bytes
            ' 23+2i and 24+2i, and the Double index is converted to an integer for the array.
            temparray(i) = SerialPortData.Read((23) + i * 2)
            temparray(i) = temparray(i) << 8
            temparray(i) = temparray(i) Or SerialPortData.Read((24) + i * 2)
        Next

        ' Live scanning is checked again after parsing so that no trace is drawn once the user has
        ' stopped the scan.
        If (Not Me.TSB_LiveScan.Checked) Then
            Exit Sub
        End If

        ' This is the averaging progress percentage. For example, AvgMode 2048 with Datapoints
        ' 1024 gives "Short (50%)". 2048 and 65280 mark short and long modes, values under 128
        ' mean real time, and anything else is custom.
        Dim tempdouble2 As Double = (Datapoints / AvgMode) * 100
        If AvgMode = 2048 Then
            If Datapoints = 2048 Then
                tempfile.ScanMode = "Short (Done)"
            Else
                tempfile.ScanMode = "Short (" & FormatNumber(tempdouble2.ToString, 0) & "%)"
            End If
        ElseIf AvgMode = 65280 Then
            If Datapoints = 65280 Then
                tempfile.ScanMode = "Long (Done)"
            Else
                tempfile.ScanMode = "Long (" & FormatNumber(tempdouble2.ToString, 0) & "%)"
            End If
        ElseIf AvgMode < 128 Then
            tempfile.ScanMode = "Real Time"
        Else
            tempfile.ScanMode = "Custom"
        End If

        If PulseWidth = 0 Then
            tempfile.PulseWidth = "5ns"
        ElseIf PulseWidth = 1 Then
            tempfile.PulseWidth = "10ns"
        ElseIf PulseWidth = 2 Then
            tempfile.PulseWidth = "30ns"
        ElseIf PulseWidth = 3 Then
            tempfile.PulseWidth = "100ns"
        ElseIf PulseWidth = 4 Then
            tempfile.PulseWidth = "300ns"
        ElseIf PulseWidth = 5 Then
            tempfile.PulseWidth = "1000ns"
        ElseIf PulseWidth = 6 Then
            tempfile.PulseWidth = "3000ns"
        ElseIf PulseWidth = 7 Then
            tempfile.PulseWidth = "10000ns"
        ElseIf PulseWidth = 8 Then
            tempfile.PulseWidth = "20000ns"
        End If

        If Resolution Then
            tempfile.Resolution = "High"
        Else
            tempfile.Resolution = "Low"
        End If

        KmPerPoint = MyGetKmPerPointOVXA(tempfile.Range, tempfile.Resolution)
        If My.Settings.Units = "Kf" Then
            ' The distance step is converted to the chosen display unit: multiplied by 3.28084 for
            ' "Kf" and by 0.6213712 for "Mi".
            KmPerPoint = KmPerPoint * 3.28084
        ElseIf My.Settings.Units = "Mi" Then
            KmPerPoint = KmPerPoint * 0.6213712
        End If

        tempfile.Wavelength = Wavelength
        tempfile.dBOffset = 0
        tempfile.CurrentAverage = Datapoints
        tempfile.AverageMode = AvgMode
        tempfile.FilePath = "Live"

        Dim tempnode As TreeNode
        tempnode = New TreeNode
        tempnode.Name = "Live"
        tempfile.Node = tempnode

        Try
            ' Any exception from adding under the "Live" key is swallowed, such as a duplicate key
            ' on repeated scans, so the live update keeps going.
            LoadedTraces.Add(tempfile, "Live")
        Catch ex As Exception
        End Try

        'Add New Points to be plotted
        Dim addpoints As New PointPairList
        samples = 0
        Dim datapointindex As Integer = 0
        For Each SampledData As UInt16 In temparray
            ' The first CurrentFinishedAvg samples are skipped. With a value of 10, element 10 is
            ' plotted at distance 0.
            If datapointindex < CurrentFinishedAvg Then
                datapointindex = datapointindex + 1
            Else
                ' x = sample number × KmPerPoint × 1.499 / IOR, and y = raw value / 1000 in dB.
                ' For example, with KmPerPoint 0.001 and IOR 1.499, sample 500 lands at 0.5.
                addpoints.Add(samples * KmPerPoint * ((1.499) / (tempdouble)), SampledData / 1000)
                samples = samples + 1
            End If
        Next

        'Delete any traces currently active
        For Each temp2 As CurveItem In OTDR_Graph.GraphPane.CurveList
            If (temp2.Label.Text = "Live") Then
                OTDR_Graph.GraphPane.CurveList.Remove(temp2)
                ' Exit For is needed because removing from CurveList inside For Each would break
                ' the enumeration. Only the first "Live" curve is removed.
                Exit For
            End If
        Next

        For Each temp2 As CurveItem In OTDR_Map.GraphPane.CurveList
            If (temp2.Label.Text = "Live") Then
                OTDR_Map.GraphPane.CurveList.Remove(temp2)
                Exit For
            End If
        Next

        ' Add the current curve
        OTDR_Graph.GraphPane.AddCurve("Live", addpoints, Color.Red, SymbolType.Default)
        OTDR_Map.GraphPane.AddCurve("Live", addpoints, Color.Red, SymbolType.Default)

        Dim ptracecurve = OTDR_Graph.GraphPane.CurveList("Live")

        ' At Zoom 1 the x axis spans the whole trace. Otherwise the view centres on the active
        ' cursor's point, ZoomFactor/(2·Zoom) wide on each side and 24/Zoom dB tall. For example,
        ' ZoomFactor 8 and Zoom 2 give ±2 on x and ±6 dB on y.
        Select Case Zoom
            Case 1
                OTDR_Graph.GraphPane.XAxis.Scale.Max = DirectCast(ptracecurve.Points(ptracecurve.Points.Count - 1), PointPairBase).X
                OTDR_Graph.GraphPane.YAxis.Scale.Format = "f0"
            Case Else
                Dim kmatpoint As Single = DirectCast(ptracecurve(Activeindex), PointPairBase).X
                Dim dbatpoint As Single = DirectCast(ptracecurve(Activeindex), PointPairBase).Y
                Dim screenview As Double
                screenview = (ZoomFactor / (Zoom * 2))
                OTDR_Graph.GraphPane.XAxis.Scale.Min = kmatpoint - screenview
                OTDR_Graph.GraphPane.XAxis.Scale.Max = kmatpoint + screenview
                screenview = (24 / (Zoom * 2))
                OTDR_Graph.GraphPane.YAxis.Scale.Min = dbatpoint - screenview
                OTDR_Graph.GraphPane.YAxis.Scale.Max = dbatpoint + screenview
                OTDR_Graph.GraphPane.YAxis.Scale.Format = "f2"

        End Select

        ' ZoomFactor is twice the range in km, converted below into the display unit.
        Select Case tempfile.Range
            Case "1km"
                ZoomFactor = 2
            Case "4km"
                ZoomFactor = 8
            Case "16km"
                ZoomFactor = 32
            Case "64km"
                ZoomFactor = 128
            Case "256km"
                ZoomFactor = 512
        End Select

        If My.Settings.Units = "Kf" Then
            ZoomFactor = ZoomFactor * 3.28084
        ElseIf My.Settings.Units = "Mi" Then
            ZoomFactor = ZoomFactor * 0.6213712
        End If

        ' ViewWindow mirrors the main graph's current visible rectangle, anchored at the left edge
        ' and top (Y max).
        ViewWindow.Location.X = OTDR_Graph.GraphPane.XAxis.Scale.Min
        ViewWindow.Location.Y = OTDR_Graph.GraphPane.YAxis.Scale.Max
        ViewWindow.Location.Width = OTDR_Graph.GraphPane.XAxis.Scale.Max - OTDR_Graph.GraphPane.XAxis.Scale.Min
        ViewWindow.Location.Height = OTDR_Graph.GraphPane.YAxis.Scale.Max - OTDR_Graph.GraphPane.YAxis.Scale.Min

        OTDR_Graph.GraphPane.XAxis.Scale.BaseTic = OTDR_Graph.GraphPane.XAxis.Scale.Min
        OTDR_Graph.GraphPane.YAxis.Scale.BaseTic = OTDR_Graph.GraphPane.YAxis.Scale.Min
        ' Tick spacing shrinks with zoom. The y step is 4/Zoom dB and the x step is
        ' ZoomFactor/(4·Zoom). For example, ZoomFactor 8 at Zoom 1 gives an x step of 2.
        OTDR_Graph.GraphPane.YAxis.Scale.MajorStep = 4 / Zoom
        OTDR_Graph.GraphPane.XAxis.Scale.MajorStep = (1 / 4) * ZoomFactor / Zoom
        OTDR_Graph.GraphPane.AxisChange()

        ptracecurve = OTDR_Map.GraphPane.CurveList("Live")
        ' The overview map always shows the full trace from 0, with a fixed y span of 0 to 36 dB.
        OTDR_Map.GraphPane.XAxis.Scale.Max = DirectCast(ptracecurve.Points(ptracecurve.Points.Count - 1), PointPairBase).X
        OTDR_Map.GraphPane.XAxis.Scale.Min = 0
        OTDR_Map.GraphPane.YAxis.Scale.Min = 0
        OTDR_Map.GraphPane.YAxis.Scale.Max = 36
        OTDR_Map.GraphPane.YAxis.Scale.Format = "f0"

        OTDR_Map.GraphPane.AxisChange()

        ' PrimaryTrace is set before the axis title, thresholds and the analysis calls at the end
        ' run.
        PrimaryTrace = tempfile

        ' Re-initalize the spliceloss/LSA curves.
        TSB_IOR_Box.Text = PrimaryTrace.IOR

        With OTDR_Graph.GraphPane
            .XAxis.Title.Text = Path.GetFileName(PrimaryTrace.FilePath) & " - " & PrimaryTrace.DateTime
        End With

        ' Activeindex follows whichever cursor, A or B, is currently active.
        Select Case AActive
            Case True
                Activeindex = Aindex
            Case Else
                Activeindex = Bindex
        End Select

        Select Case PrimaryTrace.PulseWidth
            Case "Short"
                dBKmThreshold = 32
            Case "Medium"
                dBKmThreshold = 32
            Case "Long"
                dBKmThreshold = 64
            Case "Extended"
                dBKmThreshold = 128
        End Select

        ' Wavelengths not listed here leave SpliceSlopeAdjust at its previous value.
        Select Case PrimaryTrace.Wavelength
            Case 850
                SpliceSlopeAdjust = 0.003
            Case 1300
                SpliceSlopeAdjust = 0.0007
            Case 1310
                SpliceSlopeAdjust = 0.00034
            Case 1490
                SpliceSlopeAdjust = 0.00022
            Case 1550
                SpliceSlopeAdjust = 0.0002
            Case 1625
                SpliceSlopeAdjust = 0.00022
            Case 1471
                SpliceSlopeAdjust = 0.00023
            Case 1491
                SpliceSlopeAdjust = 0.00022
            Case 1511
                SpliceSlopeAdjust = 0.00021
            Case 1531
                SpliceSlopeAdjust = 0.0002
            Case 1551
                SpliceSlopeAdjust = 0.0002
            Case 1571
                SpliceSlopeAdjust = 0.0002
            Case 1591
                SpliceSlopeAdjust = 0.00021
            Case 1611
                SpliceSlopeAdjust = 0.00021
        End Select

        ' The splice and LSA curve pairs are created once, thick and hidden from the legend. On
        ' later scans they are only emptied so they can be refilled.
        If OTDR_Graph.GraphPane.CurveList("SpliceCurve1") Is Nothing = True Then
            Dim Curve1List As New PointPairList
            Dim Curve2List As New PointPairList

            Dim Curve1 As LineItem = OTDR_Graph.GraphPane.AddCurve("SpliceCurve1", Curve1List, Color.Red, SymbolType.Default)
            Curve1.Line.Width = 3
            Curve1.Label.IsVisible = False
            Curve1.IsVisible = True
            Dim Curve2 As LineItem = OTDR_Graph.GraphPane.AddCurve("SpliceCurve2", Curve2List, Color.Red, SymbolType.Default)
            Curve2.Line.Width = 3
            Curve2.Label.IsVisible = False
            Curve2.IsVisible = True
        Else
            OTDR_Graph.GraphPane.CurveList("SpliceCurve1").Clear()
            OTDR_Graph.GraphPane.CurveList("SpliceCurve2").Clear()
        End If

        If OTDR_Graph.GraphPane.CurveList("LSACurve1") Is Nothing = True Then
            Dim Curve3List As New PointPairList
            Dim Curve4List As New PointPairList
            Dim Curve3 As LineItem = OTDR_Graph.GraphPane.AddCurve("LSACurve1", Curve3List, Color.Red, SymbolType.Default)
            Curve3.Line.Width = 3
            Curve3.Label.IsVisible = False
            Curve3.IsVisible = True
            Dim Curve4 As LineItem = OTDR_Graph.GraphPane.AddCurve("LSACurve2", Curve4List, Color.Red, SymbolType.Default)
            Curve4.Line.Width = 3
            Curve4.Label.IsVisible = False
            Curve4.IsVisible = True
        Else
            OTDR_Graph.GraphPane.CurveList("LSACurve1").Clear()
            OTDR_Graph.GraphPane.CurveList("LSACurve2").Clear()
        End If

        ' The colour marks the active cursor: dark blue for A and dark red for B.
        If AActive = True Then
            OTDR_Graph.GraphPane.CurveList("SpliceCurve1").Color = Color.DarkBlue
            OTDR_Graph.GraphPane.CurveList("SpliceCurve2").Color = Color.DarkBlue
        Else
            OTDR_Graph.GraphPane.CurveList("SpliceCurve1").Color = Color.DarkRed
            OTDR_Graph.GraphPane.CurveList("SpliceCurve2").Color = Color.DarkRed
        End If

        If AActive = True Then
            OTDR_Graph.GraphPane.CurveList("LSACurve1").Color = Color.DarkBlue
            OTDR_Graph.GraphPane.CurveList("LSACurve2").Color = Color.DarkBlue
        Else
            OTDR_Graph.GraphPane.CurveList("LSACurve1").Color = Color.DarkRed
            OTDR_Graph.GraphPane.CurveList("LSACurve2").Color = Color.DarkRed
        End If


        ' Each curve is pre-filled with zero points, SpliceZone or SpliceZone2 of them. A zone
        ' size of zero adds none.
        For x As Short = 0 To SpliceZone - 1
            OTDR_Graph.GraphPane.CurveList("SpliceCurve1").AddPoint(0, 0)
        Next

        For x As Short = 0 To SpliceZone2 - 1
            OTDR_Graph.GraphPane.CurveList("SpliceCurve2").AddPoint(0, 0)
        Next

        For x As Short = 0 To SpliceZone - 1
            OTDR_Graph.GraphPane.CurveList("LSACurve1").AddPoint(0, 0)
        Next

        For x As Short = 0 To SpliceZone2 - 1
            OTDR_Graph.GraphPane.CurveList("LSACurve2").AddPoint(0, 0)
        Next

        ' Analysis runs first on the refreshed curves, then the cursors are rescaled and the
        ' header updated, and finally both graphs are repainted.
        AnalyzeTrace()
        ScaleCursors()
        ChangeStaticHeader()

        OTDR_Graph.Refresh()
        OTDR_Map.Refresh()

    End Sub


#End Region

End Class
