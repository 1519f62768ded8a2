' Reads one live scan from the serial receive buffer, turns it into a trace record and plots it as
' the "Live" curve on both the detail graph and the overview map. GetTrace first waits until the
' buffer holds a full frame. It then decodes an 18-byte header and 4064 big-endian 16-bit samples,
' derives the scan mode, pulse width and plotting scale, and replaces any earlier "Live" curve. It
' then sets the zoom window, makes PrimaryTrace the live record, and resets the splice and LSA
' helper curves before AnalyzeTrace, ScaleCursors and ChangeStaticHeader run. GetUniqueFilePath
' separately builds a numbered file name that does not yet exist on disk.
Imports System.IO
Imports System.Environment
Imports System.IO.Ports
Imports ZedGraph

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Public Sub GetTrace()

        Dim BackScatter, PulseWidthValue As Single
        Dim SamplePeriod As Short
        Dim First As Boolean = True

        Dim AveragingTimeValue As UInt16
        Dim RangeSetting As UInt16

        Dim ZDot As PointPairList
        Dim DataPointer, SleepCounter As Integer
        Dim ZData As UInt16
        Dim WavelengthValue As UInt16
        Dim CurrentAverage As UInt16
        Dim FB As Double
        Dim Index As Double
        Dim CurrentCurve As CurveItem
        Dim Node As TreeNode
        Dim file As TraceFile
        Dim InitialPointSpacing As UInt16
        Dim PulseWidthIndex As UInt16

        ' One UInt16 per sample; 4064 samples of two bytes each follow the 18 header bytes, for a
        ' frame of 8146 bytes.
        Dim Data(4063) As UInt16

        file = New TraceFile
        file.FilePath = "LIVE"
        file.Node = Nothing
        file.ASeries = False

        ' Polls for bytes until the whole 8146-byte frame is in the buffer, returning without
        ' plotting if the connection drops or live scanning is switched off while waiting.
        While SerialPortData.GetWriteIndex < 4064 * 2 + 18
            GetNewBytes(False)
            If Connection.Connected = False Then
                Exit Sub
            End If
            If TSB_LiveScan.Checked = False Then
                Exit Sub
            End If
        End While

        ' Header fields are big-endian: the high byte is shifted up 8 bits and the low byte ORed
        ' in, so bytes 0x06 and 0x0E give 0x060E = 1550.
        WavelengthValue = SerialPortData.Read(5)
        WavelengthValue = WavelengthValue << 8
        WavelengthValue = WavelengthValue Or SerialPortData.Read(6)

        PulseWidthIndex = SerialPortData.Read(7)
        PulseWidthIndex <<= 8
        PulseWidthIndex = PulseWidthIndex Or SerialPortData.Read(8)

        ' Range is a single byte; zero selects Short and any other value selects Long.
        RangeSetting = SerialPortData.Read(9)

        If RangeSetting = 0 Then
            file.Range = "Short"
        Else
            file.Range = "Long"
        End If

        ' The index of refraction arrives as thousandths, so a raw value of 1468 becomes 1.468;
        ' this FB also scales the distance axis further down.
        FB = SerialPortData.Read(10)
        FB = FB << 8
        FB = FB Or SerialPortData.Read(11)
        FB = FB / 1000
        file.IOR = FB

        ' Number of leading samples that are skipped and not plotted.
        InitialPointSpacing = SerialPortData.Read(12)
        InitialPointSpacing = InitialPointSpacing << 8
        InitialPointSpacing = InitialPointSpacing Or SerialPortData.Read(13)

        AveragingTimeValue = SerialPortData.Read(14)
        AveragingTimeValue <<= 8
        AveragingTimeValue = AveragingTimeValue Or SerialPortData.Read(15)

        CurrentAverage = SerialPortData.Read(16)
        CurrentAverage <<= 8
        CurrentAverage = CurrentAverage Or SerialPortData.Read(17)

        ' Sample n sits at bytes 18+2n (high) and 19+2n (low), so the last sample, n = 4063, ends
        ' at byte 8145.
        For Index = 0 To 4063 Step 1
            Data(Index) = SerialPortData.Read(18 + (Index * 2))
            Data(Index) = Data(Index) << 8
            Data(Index) = Data(Index) Or SerialPortData.Read(18 + (Index * 2) + 1)
        Next

        ' Checked again because live scanning may have been switched off while the frame was being
        ' decoded.
        If TSB_LiveScan.Checked = False Then
            Exit Sub
        End If

        ' Averaging progress as a percentage; for example, 1024 of 2048 averages gives 50 and the
        ' mode reads "Short (50%)".
        Dim pd As Double = CurrentAverage / AveragingTimeValue * 100

        ' An averaging time of 64 is real-time mode and 2048 is the short scan. Any other value
        ' counts as the long scan, which is only marked done when the count reaches 65280.
        If AveragingTimeValue = 64 Then
            file.ScanMode = "Real Time"
        ElseIf AveragingTimeValue = 2048 Then
            If CurrentAverage = 2048 Then
                file.ScanMode = "Short (Done)"
            Else
                file.ScanMode = "Short (" + FormatNumber(pd.ToString, 0) + "%)"
            End If
        Else
            If CurrentAverage = 65280 Then
                file.ScanMode = "Long (Done)"
            Else
                file.ScanMode = "Long (" + FormatNumber(pd.ToString, 0) + "%)"
            End If
        End If

        ' Each long-range value is four times the short-range value. An index outside 0-3 leaves
        ' PulseWidthValue, BackScatter and SamplePeriod at zero, so every point plots at x = 0.
        Select Case PulseWidthIndex
            Case 0
                file.PulseWidth = "Short"

                If RangeSetting = 0 Then
                    PulseWidthValue = 0.00025
                Else
                    PulseWidthValue = 0.001
                End If
            Case 1
                file.PulseWidth = "Medium"
                If RangeSetting = 0 Then
                    PulseWidthValue = 0.001
                Else
                    PulseWidthValue = 0.004
                End If
            Case 2
                file.PulseWidth = "Long"
                If RangeSetting = 0 Then
                    PulseWidthValue = 0.004
                Else
                    PulseWidthValue = 0.016
                End If
            Case 3
                file.PulseWidth = "Extended"
                If RangeSetting = 0 Then
                    PulseWidthValue = 0.016
                Else
                    PulseWidthValue = 0.064
                End If
        End Select

        ' The distance step per sample is in kilometres and is converted here to kilofeet or miles
        ' so that the x axis matches the chosen units.
        If My.Settings.Units = "Kf" Then
            PulseWidthValue *= 3.28084
        ElseIf My.Settings.Units = "Mi" Then
            PulseWidthValue *= 0.6213712
        End If

        ' A wavelength not listed leaves BackScatter at zero.
        Select Case PulseWidthIndex
            Case 0
                Select Case WavelengthValue
                    Case 850
                        BackScatter = 55
                    Case 1300
                        BackScatter = 63
                    Case 1310
                        BackScatter = 64
                    Case 1490
                        BackScatter = 68
                    Case 1550
                        BackScatter = 69
                    Case 1625
                        BackScatter = 70
                End Select
                ' SamplePeriod depends only on the pulse-width index and is stored in dBPerKmSpace
                ' below.
                SamplePeriod = 126
            Case 1
                Select Case WavelengthValue
                    Case 850
                        BackScatter = 48
                    Case 1300
                        BackScatter = 56
                    Case 1310
                        BackScatter = 57
                    Case 1490
                        BackScatter = 61
                    Case 1550
                        BackScatter = 62
                    Case 1625
                        BackScatter = 63
                End Select
                SamplePeriod = 32
            Case 2
                Select Case WavelengthValue
                    Case 850
                        BackScatter = 38
                    Case 1300
                        BackScatter = 46
                    Case 1310
                        BackScatter = 47
                    Case 1490
                        BackScatter = 51
                    Case 1550
                        BackScatter = 52
                    Case 1625
                        BackScatter = 53
                End Select
                SamplePeriod = 6
            Case 3
                Select Case WavelengthValue
                    Case 850
                        BackScatter = 28
                    Case 1300
                        BackScatter = 36
                    Case 1310
                        BackScatter = 37
                    Case 1490
                        BackScatter = 41
                    Case 1550
                        BackScatter = 42
                    Case 1625
                        BackScatter = 43
                End Select
                SamplePeriod = 6
        End Select

        file.dBPerKmSpace = SamplePeriod
        file.Wavelength = WavelengthValue
        file.dBOffset = 0
        file.BackScatter = BackScatter
        file.CurrentAverage = CurrentAverage
        file.AverageMode = AveragingTimeValue
        file.FilePath = "Live"
        ' A fresh, unattached tree node is given the name "Live" so the record carries a node like
        ' file-based traces do.
        Node = New TreeNode()
        Node.Name = "Live"
        file.Node = Node
        ' Any exception from adding to LoadedTraces is ignored, so a failed add does not stop the
        ' live trace from being plotted.
        Try
            LoadedTraces.Add(file, "Live")
        Catch ex As Exception

        End Try

        ZDot = New PointPairList()

        DataPointer = 0
        SleepCounter = 0

        ' Skips the first InitialPointSpacing samples, then plots the rest. Each point has x =
        ' point number × PulseWidthValue × (1.499 / FB) and y = raw / 1000. For example, with step
        ' 0.001, FB 1.5 and point 100, x ≈ 0.0999, and a raw value of 25000 gives y = 25.0.
        For Each ZData In Data
            If SleepCounter < InitialPointSpacing Then
                SleepCounter += 1
            Else
                ZDot.Add(DataPointer * PulseWidthValue * (1.499 / FB), ZData / 1000.0)
                DataPointer += 1
            End If
        Next

        ' Removes the previous "Live" curve before a new one is added. The loop exits straight
        ' after the removal, so the collection is not walked again after it has changed.
        For Each C As CurveItem In OTDR_Graph.GraphPane.CurveList
            If C.Label.Text = "Live" Then
                OTDR_Graph.GraphPane.CurveList.Remove(C)
                Exit For
            End If
        Next

        For Each C As CurveItem In OTDR_Map.GraphPane.CurveList
            If C.Label.Text = "Live" Then
                OTDR_Map.GraphPane.CurveList.Remove(C)
                Exit For
            End If
        Next

        OTDR_Graph.GraphPane.AddCurve("Live", ZDot, Color.Red, SymbolType.Default)
        OTDR_Map.GraphPane.AddCurve("Live", ZDot, Color.Red, SymbolType.Default)

        ' Curves are looked up by label, so the "Live" name must stay the same wherever it
        ' appears.
        CurrentCurve = OTDR_Graph.GraphPane.CurveList("Live")

        'the below code is to fix the zoom factor bug. This affects live mode only.
        Select Case PulseWidthIndex
            Case 0
                ZoomFactor = 1
            Case 1
                ZoomFactor = 4
            Case 2
                ZoomFactor = 16
            Case 3
                ZoomFactor = 32
            Case Else
                ZoomFactor = 1
        End Select

        ' Converted to the same units as the x axis so that the zoom window width matches the
        ' plotted distances.
        If My.Settings.Units = "Kf" Then
            ZoomFactor *= 3.28084
        ElseIf My.Settings.Units = "Mi" Then
            ZoomFactor *= 0.6213712
        End If

        Select Case Zoom
            Case 1
                ' At zoom 1, the x axis runs to the last plotted point, so the whole trace is
                ' shown.
                OTDR_Graph.GraphPane.XAxis.Scale.Max = CurrentCurve.Points(CurrentCurve.Points.Count - 1).X

                OTDR_Graph.GraphPane.YAxis.Scale.Format = "f0"
            Case Else
                ' Activeindex still holds the value from the previous call here,
                ' because it is only recalculated further down.
                Dim x As Single = CurrentCurve(Activeindex).X
                Dim y As Single = CurrentCurve(Activeindex).Y
                Dim i1 As Double
                ' For example, with ZoomFactor 4 and Zoom 2, i1 = 1, so the window spans x ± 1
                ' around the active point.
                i1 = ZoomFactor / (Zoom * 2) 'TargetPointsOnscreen = number of points on screen at default zoom/2... 
                'that means, 1km (if pulse width is 1km) is considered to be about 8 points wide at default zoom.
                OTDR_Graph.GraphPane.XAxis.Scale.Min = x - i1
                OTDR_Graph.GraphPane.XAxis.Scale.Max = x + i1

                ' With Zoom 2, the vertical half-span is 24 / 4 = 6 dB either side of the active
                ' point.
                i1 = 24 / (Zoom * 2) 'TargetDBOnScreen = amount of DB viewable on screen at any time
                OTDR_Graph.GraphPane.YAxis.Scale.Min = y - i1
                OTDR_Graph.GraphPane.YAxis.Scale.Max = y + i1

                OTDR_Graph.GraphPane.YAxis.Scale.Format = "f2"
        End Select

        ' ViewWindow records the visible area as a rectangle with its top-left corner at (x min, y
        ' max), for use elsewhere.
        ViewWindow.Location.X = OTDR_Graph.GraphPane.XAxis.Scale.Min
        ViewWindow.Location.Y = OTDR_Graph.GraphPane.YAxis.Scale.Max
        ViewWindow.Location.Width = OTDR_Graph.GraphPane.XAxis.Scale.Max - OTDR_Graph.GraphPane.XAxis.Scale.Min
        ViewWindow.Location.Height = OTDR_Graph.GraphPane.YAxis.Scale.Max - OTDR_Graph.GraphPane.YAxis.Scale.Min

        ' Tick marks start at the window's lower edges so that the grid lines up with the visible
        ' area rather than with zero.
        OTDR_Graph.GraphPane.XAxis.Scale.BaseTic = OTDR_Graph.GraphPane.XAxis.Scale.Min
        OTDR_Graph.GraphPane.YAxis.Scale.BaseTic = OTDR_Graph.GraphPane.YAxis.Scale.Min

        ' Grid spacing shrinks as the zoom grows; at Zoom 2 with ZoomFactor 4, this gives 2 dB
        ' vertical steps and 0.5 horizontal steps.
        OTDR_Graph.GraphPane.YAxis.Scale.MajorStep = 4 / Zoom
        OTDR_Graph.GraphPane.XAxis.Scale.MajorStep = 0.25 * ZoomFactor / Zoom

        ' AxisChange must follow the scale edits so that ZedGraph recalculates the axis layout
        ' before drawing.
        OTDR_Graph.GraphPane.AxisChange()

        CurrentCurve = OTDR_Map.GraphPane.CurveList("Live")

        ' The map always shows the whole trace, from distance 0 to the last point, on a fixed 0–36
        ' vertical range.
        OTDR_Map.GraphPane.XAxis.Scale.Max = CurrentCurve.Points(CurrentCurve.Points.Count - 1).X
        OTDR_Map.GraphPane.XAxis.Scale.Min = 0

        OTDR_Map.GraphPane.YAxis.Scale.Min = 0
        OTDR_Map.GraphPane.YAxis.Scale.Max = 36

        OTDR_Map.GraphPane.YAxis.Scale.Format = "f0"

        OTDR_Map.GraphPane.AxisChange()

        PrimaryTrace = file
        TSB_IOR_Box.Text = PrimaryTrace.IOR
        ' GetFileName("Live") yields "Live", so the title shows Live followed by the record's
        ' DateTime, which this method does not set.
        OTDR_Graph.GraphPane.XAxis.Title.Text = Path.GetFileName(PrimaryTrace.FilePath) & " - " & PrimaryTrace.DateTime

        ' Activeindex is refreshed here from whichever cursor is active, and the zoom window on
        ' the next call centres on it.
        Select Case AActive
            Case True
                Activeindex = Aindex
            Case False
                Activeindex = Bindex
        End Select
        ' Sets the threshold used by the analysis from the pulse width; any other value leaves the
        ' threshold from the earlier setting.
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

        ' A wavelength not listed here leaves SpliceSlopeAdjust unchanged from its earlier value.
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

        ' The splice helper curves are created once, as a pair, with thick unlabeled lines. On
        ' later calls they already exist and are only emptied, so curves do not build up across
        ' repeated live frames.
        If OTDR_Graph.GraphPane.CurveList("SpliceCurve1") Is Nothing Then
            Dim list2 As New PointPairList
            Dim list3 As New PointPairList
            Dim curve2 As LineItem
            curve2 = OTDR_Graph.GraphPane.AddCurve("SpliceCurve1", list2, Color.Red, SymbolType.Default)
            curve2.Line.Width = 3.0F
            curve2.Label.IsVisible = False
            curve2.IsVisible = True
            Dim curve3 As LineItem
            curve3 = OTDR_Graph.GraphPane.AddCurve("SpliceCurve2", list3, Color.Red, SymbolType.Default)
            curve3.Line.Width = 3.0F
            curve3.Label.IsVisible = False
            curve3.IsVisible = True
        Else
            OTDR_Graph.GraphPane.CurveList("SpliceCurve1").Clear()
            OTDR_Graph.GraphPane.CurveList("SpliceCurve2").Clear()
        End If

        ' The LSA helper pair follows the same create-once, clear-afterwards pattern as the splice
        ' pair.
        If OTDR_Graph.GraphPane.CurveList("LSACurve1") Is Nothing Then
            Dim list4 As New PointPairList
            Dim list5 As New PointPairList
            Dim curve4 As LineItem
            curve4 = OTDR_Graph.GraphPane.AddCurve("LSACurve1", list4, Color.Red, SymbolType.Default)
            curve4.Line.Width = 3.0F
            curve4.Label.IsVisible = False
            curve4.IsVisible = True
            Dim curve5 As LineItem
            curve5 = OTDR_Graph.GraphPane.AddCurve("LSACurve2", list5, Color.Red, SymbolType.Default)
            curve5.Line.Width = 3.0F
            curve5.Label.IsVisible = False
            curve5.IsVisible = True
        Else
            OTDR_Graph.GraphPane.CurveList("LSACurve1").Clear()
            OTDR_Graph.GraphPane.CurveList("LSACurve2").Clear()
        End If

        ' Helper curves are dark blue when cursor A is active and dark red for cursor B.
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

        ' Each helper curve is filled with SpliceZone or SpliceZone2 placeholder points at (0,0),
        ' so it holds that many points before AnalyzeTrace runs.
        For i As Short = 0 To SpliceZone - 1 Step 1
            OTDR_Graph.GraphPane.CurveList("SpliceCurve1").AddPoint(0, 0)
        Next

        For i As Short = 0 To SpliceZone2 - 1 Step 1
            OTDR_Graph.GraphPane.CurveList("SpliceCurve2").AddPoint(0, 0)
        Next

        For i As Short = 0 To SpliceZone - 1 Step 1
            OTDR_Graph.GraphPane.CurveList("LSACurve1").AddPoint(0, 0)
        Next

        For i As Short = 0 To SpliceZone2 - 1 Step 1
            OTDR_Graph.GraphPane.CurveList("LSACurve2").AddPoint(0, 0)
        Next

        ' These run only after the curves, PrimaryTrace, Activeindex and the thresholds are all in
        ' place, and the graphs are repainted last.
        AnalyzeTrace()
        ScaleCursors()
        ChangeStaticHeader()
        OTDR_Graph.Refresh()
        OTDR_Map.Refresh()

    End Sub

    ''' <summary>
    ''' Builds a numbered variant of Path that does not yet exist, trying _1, _2 and so on, even
    ''' when Path itself is free. For example, C:\data\trace.sor gives C:\data\trace_1.sor, or
    ''' C:\data\trace_2.sor if _1 is taken.
    ''' </summary>
    Public Function GetUniqueFilePath(ByVal Path As String) As String
        Dim Count As Integer = 1
        Dim Result As String
        Dim BasePath As String

        ' Cuts the string where the file name first appears, keeping the directory part with its
        ' trailing separator.
        BasePath = Path.Remove(Path.IndexOf(System.IO.Path.GetFileName(Path)))
        Result = BasePath & System.IO.Path.GetFileNameWithoutExtension(Path) & "_" & Count.ToString & System.IO.Path.GetExtension(Path)

        ' Keeps counting upward until a candidate is found that is not an existing file.
        While My.Computer.FileSystem.FileExists(Result)
            Count += 1
            Result = BasePath & System.IO.Path.GetFileNameWithoutExtension(Path) & "_" & Count.ToString & System.IO.Path.GetExtension(Path)
        End While

        Return Result

    End Function

End Class
