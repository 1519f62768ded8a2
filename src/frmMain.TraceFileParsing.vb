' Turns the tagged text held in LoadTrace.FileString into plotted curves on OTDR_Graph and
' OTDR_Map. LoadOVXATraceFile sets ASeries to True and takes its point spacing from range and
' resolution. LoadTraceFile sets ASeries to False, takes its spacing from pulse width and range,
' and can add a second, gray curve from a [TraceData2] block. Both follow the same order: read
' header tags into the TraceFile, derive ScanMode, BackScatter and dBPerKmSpace, convert samples
' to distance/level pairs, add the curves, register the trace in LoadedTraces, then set
' SpliceDeadZone, SpliceZone and SpliceZone2 and rebuild four marker curves from them. These form
' fields and marker curves are shared across loads, so the latest load decides their values.
Imports CodersLab.Windows.Controls
Imports ZedGraph
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Net.Mail

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Loads one trace whose point spacing comes from its range and resolution. Header tags are
    ''' read into LoadTrace before any sample is converted, because the conversion needs ZeroOffset,
    ''' IOR and the spacing. The curve is labelled with the file path, and the splice values and
    ''' marker curves are reset at the end.
    ''' </summary>
    Public Sub LoadOVXATraceFile(ByVal LoadTrace As TraceFile)
        Dim KmPerPoint As Double = 0
        LoadTrace.ASeries = True
        Dim strArray As String()
        Dim PointsToSkip As Integer

        Dim TraceData As String = MyGetParam(LoadTrace.FileString, "[TraceData]", "[/TraceData]")
        Dim TraceDataString As String = TraceData
        Dim AverageRatio As Double
        Dim ScopeData As String

        strArray = TraceDataString.Split(vbCrLf)
        ' The scroll bar maximum counts every line of the trace block, including the leading lines
        ' that ZeroOffset later drops.
        HScrollBar1.Maximum = strArray.Length

        ' ZeroOffset is the number of leading sample lines skipped before the first plotted point;
        ' see the loop below.
        LoadTrace.ZeroOffset = MyGetParam(LoadTrace.FileString, "[ZeroOffset]", "[/ZeroOffset]")
        ' A missing or unparsable time stamp does not stop the load; the time of loading is stored
        ' instead.
        Try
            LoadTrace.TimeStamp = DateTime.Parse(MyGetParam(LoadTrace.FileString, "[TimeStamp]", "[/TimeStamp]"))
        Catch ex As Exception
            LoadTrace.TimeStamp = Now
        End Try
        ' The tag holds the index times 1000, so a stored 1468 becomes 1.468 here.
        LoadTrace.IOR = MyGetParam(LoadTrace.FileString, "[IOR]", "[/IOR]") / 1000
        LoadTrace.Wavelength = MyGetParam(LoadTrace.FileString, "[Wavelength]", "[/Wavelength]")
        LoadTrace.PulseWidth = MyGetParam(LoadTrace.FileString, "[PulseWidth]", "[/PulseWidth]")
        LoadTrace.Range = MyGetParam(LoadTrace.FileString, "[Range]", "[/Range]")
        LoadTrace.CurrentAverage = MyGetParam(LoadTrace.FileString, "[CurrentAverage]", "[/CurrentAverage]")
        LoadTrace.AverageMode = MyGetParam(LoadTrace.FileString, "[Averages]", "[/Averages]")
        LoadTrace.Resolution = MyGetParam(LoadTrace.FileString, "[Resolution]", "[/Resolution]")

        ' Any non-empty [scope] block passes the trace to SetupScopeDataStream before the scan
        ' mode and samples are processed.
        ScopeData = MyGetParam(LoadTrace.FileString, "[scope]", "[/scope]")
        If ScopeData.Length > 0 Then
            SetupScopeDataStream(LoadTrace)
        End If

        ' Both tags must convert with CDbl; a non-numeric value throws out of this method, since
        ' nothing here catches it. Example: 512 of 2048 gives 25, later shown as "Short (25%)".
        AverageRatio = CDbl(LoadTrace.CurrentAverage) / CDbl(LoadTrace.AverageMode) * 100

        ' Any AverageMode of 32 or less, including zero, is labelled Real Time, so the ratio is
        ' not shown in that case. Every other value except 2048 is treated as Long, which counts
        ' as done only at exactly 16000.
        If CDbl(LoadTrace.AverageMode) <= 32 Then
            LoadTrace.ScanMode = "Real Time"
        ElseIf CDbl(LoadTrace.AverageMode) = 2048 Then
            If CDbl(LoadTrace.CurrentAverage) = 2048 Then
                LoadTrace.ScanMode = "Short (Done)"
            Else
                LoadTrace.ScanMode = "Short (" & FormatNumber(AverageRatio.ToString, 0) & "%)"
            End If
        Else
            If CDbl(LoadTrace.CurrentAverage) = 16000 Then
                LoadTrace.ScanMode = "Long (Done)"
            Else
                LoadTrace.ScanMode = "Long (" & FormatNumber(AverageRatio.ToString, 0) & "%)"
            End If
        End If

        ' BackScatter depends on the wavelength and pulse width read above, so it has to come
        ' after those assignments.
        LoadTrace.BackScatter = MyGetBSL(LoadTrace.Wavelength, LoadTrace.PulseWidth)


        ' Both the named widths and nanosecond values are matched here; any other value, including
        ' "Long", "Extended" or an empty string, gets 6.
        If LoadTrace.PulseWidth = "Short" Or LoadTrace.PulseWidth = "5ns" Or LoadTrace.PulseWidth = "10ns" Or LoadTrace.PulseWidth = "30ns" Then
            LoadTrace.dBPerKmSpace = 126
        ElseIf LoadTrace.PulseWidth = "Medium" Or LoadTrace.PulseWidth = "100ns" Or LoadTrace.PulseWidth = "300ns" Then
            LoadTrace.dBPerKmSpace = 32
        Else
            LoadTrace.dBPerKmSpace = 6

        End If

        KmPerPoint = MyGetKmPerPointOVXA(LoadTrace.Range, LoadTrace.Resolution)

        ' Scaling the spacing once here puts every X value in the chosen unit: Kf multiplies by
        ' about 3.28 and Mi by about 0.621. Any other setting leaves the spacing unchanged.
        If My.Settings.Units = "Kf" Then
            KmPerPoint = KmPerPoint * 3.2808399F 'feet
        ElseIf My.Settings.Units = "Mi" Then
            KmPerPoint = KmPerPoint * 0.6213712096214F 'miles
        End If

        ' c counts only the lines kept after the zero offset, so it is the sample index along the
        ' fibre.
        Dim TraceVal As New PointPairList()
        Dim c As Int32 = 0, DataPoint As String
        PointsToSkip = 0

        For Each DataPoint In strArray
            ' Example: with ZeroOffset 3, the first three lines are dropped and the fourth is
            ' plotted at X = 0.
            If PointsToSkip < LoadTrace.ZeroOffset Then
                PointsToSkip = PointsToSkip + 1

            Else


                Try 'try to plot the data point
                    ' X = c × KmPerPoint × 1.499 / IOR and Y = raw / 1000. Example: c = 100,
                    ' KmPerPoint 0.01 and IOR 1.468 give X ≈ 1.021, and a raw value of 25000 gives
                    ' Y = 25.
                    TraceVal.Add(c * KmPerPoint * (1.499 / CDbl(LoadTrace.IOR)), (CDbl(DataPoint)) / 1000)

                Catch ex As Exception
                    ' A line that will not convert repeats the previous point, if there is one, so
                    ' the curve keeps one point per kept line after the first good sample. c still
                    ' advances, so the next good sample lands at its own distance.
                    If TraceVal.Count > 0 Then
                        TraceVal.Add(TraceVal(TraceVal.Count - 1).X, TraceVal(TraceVal.Count - 1).Y) 'if error in adding a point, just add the last point again
                    End If

                End Try

                c = c + 1
            End If
        Next

        ' The same point list is given to both charts under the file-path label. The lookup by
        ' that label on the next line finds this curve and shows its legend entry.
        OTDR_Graph.GraphPane.AddCurve(LoadTrace.FilePath, TraceVal, Color.Black, SymbolType.None)
        OTDR_Map.GraphPane.AddCurve(LoadTrace.FilePath, TraceVal, Color.Black, SymbolType.None)
        OTDR_Graph.GraphPane.CurveList(LoadTrace.FilePath).Label.IsVisible = True
        ' Registration happens only after the curves are added, so an exception earlier in the
        ' method leaves the trace out of LoadedTraces.
        LoadedTraces.Add(LoadTrace, LoadTrace.Node.Name)

        ' Only "Short", "Medium", "Long" and "Extended" set the splice values. Any other pulse
        ' width, such as "10ns", keeps whatever the previous load left in these form fields.
        If LoadTrace.PulseWidth = "Short" Then

            ' A Short pulse on Short range gets the widest zone, 96 points with a dead zone of 64;
            ' any other range gets 48 and 12.
            If LoadTrace.Range = "Short" Then
                SpliceDeadZone = 64
                SpliceZone = 96
                SpliceZone2 = 96
            Else
                SpliceDeadZone = 12
                SpliceZone = 48
                SpliceZone2 = 48
            End If

        ElseIf LoadTrace.PulseWidth = "Medium" Then
            ' Medium, Long and Extended set both zones to 64 whatever the range; only the dead
            ' zone differs, 20 for Medium and 32 for the other two.
            SpliceDeadZone = 20
            If LoadTrace.Range = "Short" Then
                SpliceZone = 64
                SpliceZone2 = 64
            Else
                SpliceZone = 64
                SpliceZone2 = 64
            End If

        ElseIf LoadTrace.PulseWidth = "Long" Then
            SpliceDeadZone = 32
            If LoadTrace.Range = "Short" Then
                SpliceZone = 64
                SpliceZone2 = 64
            Else
                SpliceZone = 64
                SpliceZone2 = 64
            End If

        ElseIf LoadTrace.PulseWidth = "Extended" Then
            SpliceDeadZone = 32
            If LoadTrace.Range = "Short" Then
                SpliceZone = 64
                SpliceZone2 = 64
            Else
                SpliceZone = 64
                SpliceZone2 = 64
            End If
        End If
        Dim RefPoints1 As PointPairList
        Dim RefPoints2 As PointPairList
        Dim ReferenceCurve1 As LineItem
        Dim ReferenceCurve2 As LineItem

        ' The marker curves are created once per pane and are found by label afterwards. On later
        ' loads their points are cleared so the refill below starts from zero.
        If OTDR_Graph.GraphPane.CurveList("SpliceCurve1") Is Nothing Then
            RefPoints1 = New PointPairList
            RefPoints2 = New PointPairList
            ReferenceCurve1 = OTDR_Graph.GraphPane.AddCurve("SpliceCurve1", RefPoints1, Color.Red, SymbolType.None) 'Vertical red line
            ReferenceCurve1.Line.Width = 3
            ReferenceCurve1.Label.IsVisible = False
            ReferenceCurve1.IsVisible = True
            ReferenceCurve2 = OTDR_Graph.GraphPane.AddCurve("SpliceCurve2", RefPoints2, Color.Red, SymbolType.None) 'Vertical red line
            ReferenceCurve2.Line.Width = 3
            ReferenceCurve2.Label.IsVisible = False
            ReferenceCurve2.IsVisible = True

        Else
            OTDR_Graph.GraphPane.CurveList("SpliceCurve1").Clear()
            OTDR_Graph.GraphPane.CurveList("SpliceCurve2").Clear()
        End If

        Dim RefPoints3 As PointPairList
        Dim RefPoints4 As PointPairList
        Dim ReferenceCurve3 As LineItem
        Dim ReferenceCurve4 As LineItem

        If OTDR_Graph.GraphPane.CurveList("LSACurve1") Is Nothing Then
            RefPoints3 = New PointPairList
            RefPoints4 = New PointPairList
            ReferenceCurve3 = OTDR_Graph.GraphPane.AddCurve("LSACurve1", RefPoints3, Color.Red, SymbolType.None) 'Vertical red line
            ReferenceCurve3.Line.Width = 3
            ReferenceCurve3.Label.IsVisible = False
            ReferenceCurve3.IsVisible = True
            ReferenceCurve4 = OTDR_Graph.GraphPane.AddCurve("LSACurve2", RefPoints4, Color.Red, SymbolType.None) 'Vertical red line
            ReferenceCurve4.Line.Width = 3
            ReferenceCurve4.Label.IsVisible = False
            ReferenceCurve4.IsVisible = True

        Else
            OTDR_Graph.GraphPane.CurveList("LSACurve1").Clear()
            OTDR_Graph.GraphPane.CurveList("LSACurve2").Clear()
        End If


        ' Coloring runs on every load, for new and reused curves alike. It replaces the red set at
        ' creation, so the color reflects AActive at the time of the latest load.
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

        ' Each marker curve gets one point per zone sample, all at the origin; only the point
        ' count is fixed here. Example: a Short pulse on Short range gives 96 points in each
        ' curve.
        For temp As Int16 = 0 To SpliceZone - 1
            OTDR_Graph.GraphPane.CurveList("SpliceCurve1").AddPoint(0, 0)

        Next

        For temp As Int16 = 0 To SpliceZone2 - 1
            OTDR_Graph.GraphPane.CurveList("SpliceCurve2").AddPoint(0, 0)
        Next

        ' LSACurve1 follows SpliceZone and LSACurve2 follows SpliceZone2, like the splice pair.
        ' Because of the Clear above, each count equals the current zone instead of growing with
        ' every load.
        For temp As Int16 = 0 To SpliceZone - 1
            OTDR_Graph.GraphPane.CurveList("LSACurve1").AddPoint(0, 0)

        Next

        For temp As Int16 = 0 To SpliceZone2 - 1
            OTDR_Graph.GraphPane.CurveList("LSACurve2").AddPoint(0, 0)
        Next
    End Sub

    ''' <summary>
    ''' Loads a trace whose point spacing comes from pulse width and range. Unlike
    ''' LoadOVXATraceFile, it does not read Resolution or set the scroll bar. It may also plot a
    ''' second reference trace from [TraceData2].
    ''' </summary>
    Public Sub LoadTraceFile(ByVal LoadTrace As TraceFile)
        Dim KmPerPoint As Single
        Dim PointCount As Int32
        Dim PointsToSkip As Int32
        Dim internalTrace2String() As String = {""}
        Dim AverageRatio As Double
        Dim strTrace2 As String = Nothing
        Dim ScopeData As String

        LoadTrace.ASeries = False
        Dim strTrace As String
        strTrace = MyGetParam(LoadTrace.FileString, "[TraceData]", "[/TraceData]")
        Dim strTraceString() As String = strTrace.Split(vbCrLf)

        strTrace2 = MyGetParam(LoadTrace.FileString, "[TraceData2]", "[/TraceData2]") 'get the 2nd trace from the file

        ' An empty block means there is no second trace. Setting strTrace2 to Nothing is the flag
        ' checked twice below.
        If strTrace2 = "" Then  'if there is no second trace, set the second trace to nothing
            strTrace2 = Nothing
        Else
            ' Removing brackets and turning commas into spaces changes a line like "(1.5,20.3)"
            ' into "1.5 20.3", which the loop below splits on a single space. A pair written with
            ' a space after the comma yields an empty middle field, so pd(1) fails to parse and
            ' that line is skipped.
            strTrace2 = strTrace2.Replace("(", "")
            strTrace2 = strTrace2.Replace(")", "")
            strTrace2 = strTrace2.Replace(",", " ")

            internalTrace2String = strTrace2.Split(vbCrLf)

        End If


        LoadTrace.ZeroOffset = MyGetParam(LoadTrace.FileString, "[ZeroOffset]", "[/ZeroOffset]")
        Try
            LoadTrace.TimeStamp = DateTime.Parse(MyGetParam(LoadTrace.FileString, "[TimeStamp]", "[/TimeStamp]"))
        Catch ex As Exception
            LoadTrace.TimeStamp = Now
        End Try
        ' As in the other loader, the stored index is divided by 1000 before it is used as a
        ' divisor for distance.
        LoadTrace.IOR = MyGetParam(LoadTrace.FileString, "[IOR]", "[/IOR]") / 1000
        LoadTrace.Wavelength = MyGetParam(LoadTrace.FileString, "[Wavelength]", "[/Wavelength]")
        LoadTrace.PulseWidth = MyGetParam(LoadTrace.FileString, "[PulseWidth]", "[/PulseWidth]")
        LoadTrace.Range = MyGetParam(LoadTrace.FileString, "[Range]", "[/Range]")
        LoadTrace.CurrentAverage = MyGetParam(LoadTrace.FileString, "[CurrentAverage]", "[/CurrentAverage]")
        LoadTrace.AverageMode = MyGetParam(LoadTrace.FileString, "[Averages]", "[/Averages]")

        ScopeData = MyGetParam(LoadTrace.FileString, "[scope]", "[/scope]")
        If ScopeData.Length > 0 Then
            SetupScopeDataStream(LoadTrace)
        End If


        ' Example: 1024 of 2048 gives 50 and the label "Short (50%)". Both tags must convert with
        ' CDbl, or the method throws here.
        AverageRatio = CDbl(LoadTrace.CurrentAverage) / CDbl(LoadTrace.AverageMode) * 100

        ' Here only exactly 64 counts as Real Time. Every other value except 2048 falls into Long,
        ' which counts as done only at 65280.
        If CDbl(LoadTrace.AverageMode) = 64 Then
            LoadTrace.ScanMode = "Real Time"
        ElseIf CDbl(LoadTrace.AverageMode) = 2048 Then
            If CDbl(LoadTrace.CurrentAverage) = 2048 Then
                LoadTrace.ScanMode = "Short (Done)"

            Else

                LoadTrace.ScanMode = "Short (" & FormatNumber(AverageRatio.ToString, 0) & "%)"
            End If
        Else
            If CDbl(LoadTrace.CurrentAverage) = 65280 Then
                LoadTrace.ScanMode = "Long (Done)"
            Else
                LoadTrace.ScanMode = "Long (" & FormatNumber(AverageRatio.ToString, 0) & "%)"
            End If
        End If

        LoadTrace.BackScatter = MyGetBSL(LoadTrace.Wavelength, LoadTrace.PulseWidth)


        ' Unlike the other loader, nanosecond names are not matched here. A value outside these
        ' four cases leaves dBPerKmSpace as it already was on LoadTrace.
        Select Case LoadTrace.PulseWidth
            Case "Short"
                LoadTrace.dBPerKmSpace = 126
            Case "Medium"
                LoadTrace.dBPerKmSpace = 32
            Case "Long"
                LoadTrace.dBPerKmSpace = 6
            Case "Extended"
                LoadTrace.dBPerKmSpace = 6
        End Select

        ' KmPerPoint is a Single here, while the other loader uses a Double.
        KmPerPoint = MyGetKmPerPoint(LoadTrace.PulseWidth, LoadTrace.Range) 'get distance per sample point based upon entered pulse width and range

        If My.Settings.Units = "Kf" Then
            KmPerPoint = KmPerPoint * 3.28084F
        ElseIf My.Settings.Units = "Mi" Then
            KmPerPoint = KmPerPoint * 0.6213712F
        End If


        Dim TraceVal As New PointPairList()
        Dim TraceVal2 As New PointPairList()
        Dim DataPoint As String
        PointCount = 0
        PointsToSkip = 0
        Dim StringLine As String

        For Each DataPoint In strTraceString
            ' Example: with ZeroOffset 2, the third line becomes PointCount 0 at distance 0.
            If PointsToSkip < LoadTrace.ZeroOffset Then
                PointsToSkip = PointsToSkip + 1

            Else

                Try 'try to plot the data point
                    ' Same mapping as the other loader: PointCount × KmPerPoint × 1.499 / IOR for
                    ' X and raw / 1000 for Y.
                    TraceVal.Add(PointCount * KmPerPoint * (1.499 / CDbl(LoadTrace.IOR)), (CDbl(DataPoint)) / 1000)  'add point to curve

                Catch ex As Exception

                    If TraceVal.Count > 0 Then
                        TraceVal.Add(TraceVal(TraceVal.Count - 1).X, TraceVal(TraceVal.Count - 1).Y) 'if error in adding a point, just add the last point again
                    End If

                End Try

                PointCount = PointCount + 1


            End If
        Next
        Dim pd() As String

        If Not strTrace2 Is Nothing Then


            ' Reference points are added only to OTDR_Graph, not to OTDR_Map.
            For Each StringLine In internalTrace2String

                pd = StringLine.Split(" ")

                ' Reference lines that are blank or lack two numeric values are skipped. The
                ' points are also plotted as stored, with no zero offset, unit scaling or
                ' division by 1000.
                Dim x As Double
                Dim y As Double
                If pd.Length >= 2 AndAlso Double.TryParse(pd(0), x) AndAlso Double.TryParse(pd(1), y) Then
                    TraceVal2.Add(x, y)
                End If
            Next

        End If

        ' The black curve is added before the gray one, which has the same label. The lookup by
        ' label on the later line therefore reaches the black trace.
        OTDR_Graph.GraphPane.AddCurve(LoadTrace.FilePath, TraceVal, Color.Black, SymbolType.None)

        If Not strTrace2 Is Nothing Then

            OTDR_Graph.GraphPane.AddCurve(LoadTrace.FilePath, TraceVal2, Color.Gray, SymbolType.None)
        End If

        OTDR_Map.GraphPane.AddCurve(LoadTrace.FilePath, TraceVal, Color.Black, SymbolType.None)
        OTDR_Graph.GraphPane.CurveList(LoadTrace.FilePath).Label.IsVisible = True

        ' The trace is registered after its curves exist, so a failure while plotting leaves it
        ' out of LoadedTraces.
        LoadedTraces.Add(LoadTrace, LoadTrace.Node.Name)

        ' This is the same splice table as the other loader. For any pulse width outside these
        ' four names, the previous values stay.
        If LoadTrace.PulseWidth = "Short" Then

            If LoadTrace.Range = "Short" Then
                SpliceDeadZone = 64
                SpliceZone = 96
                SpliceZone2 = 96
            Else
                SpliceDeadZone = 12
                SpliceZone = 48
                SpliceZone2 = 48
            End If
        ElseIf LoadTrace.PulseWidth = "Medium" Then
            SpliceDeadZone = 20

            If LoadTrace.Range = "Short" Then
                SpliceZone = 64
                SpliceZone2 = 64
            Else
                SpliceZone = 64
                SpliceZone2 = 64
            End If

        ElseIf LoadTrace.PulseWidth = "Long" Then
            SpliceDeadZone = 32
            If LoadTrace.Range = "Short" Then
                SpliceZone = 64
                SpliceZone2 = 64
            Else
                SpliceZone = 64
                SpliceZone2 = 64
            End If
        ElseIf LoadTrace.PulseWidth = "Extended" Then
            SpliceDeadZone = 32
            If LoadTrace.Range = "Short" Then
                SpliceZone = 64
                SpliceZone2 = 64
            Else
                SpliceZone = 64
                SpliceZone2 = 64
            End If

        End If

        Dim RefPoints1 As PointPairList
        Dim RefPoints2 As PointPairList
        Dim ReferenceCurve1 As LineItem
        Dim ReferenceCurve2 As LineItem

        If OTDR_Graph.GraphPane.CurveList("SpliceCurve1") Is Nothing Then 'add splice zone "curve" to graph
            RefPoints1 = New PointPairList
            RefPoints2 = New PointPairList
            ReferenceCurve1 = OTDR_Graph.GraphPane.AddCurve("SpliceCurve1", RefPoints1, Color.Red, SymbolType.None) 'Vertical red line
            ReferenceCurve1.Line.Width = 3
            ReferenceCurve1.Label.IsVisible = False
            ReferenceCurve1.IsVisible = True
            ReferenceCurve2 = OTDR_Graph.GraphPane.AddCurve("SpliceCurve2", RefPoints2, Color.Red, SymbolType.None) 'Vertical red line
            ReferenceCurve2.Line.Width = 3
            ReferenceCurve2.Label.IsVisible = False
            ReferenceCurve2.IsVisible = True

        Else 'if it is there, clear the points

            OTDR_Graph.GraphPane.CurveList("SpliceCurve1").Clear()
            OTDR_Graph.GraphPane.CurveList("SpliceCurve2").Clear()

        End If

        Dim RefPoints3 As PointPairList
        Dim RefPoints4 As PointPairList
        Dim ReferenceCurve3 As LineItem
        Dim ReferenceCurve4 As LineItem

        If OTDR_Graph.GraphPane.CurveList("LSACurve1") Is Nothing Then 'add splice zone "curve" to graph
            RefPoints3 = New PointPairList
            RefPoints4 = New PointPairList
            ReferenceCurve3 = OTDR_Graph.GraphPane.AddCurve("LSACurve1", RefPoints3, Color.Red, SymbolType.None) 'Vertical red line
            ReferenceCurve3.Line.Width = 3
            ReferenceCurve3.Label.IsVisible = False
            ReferenceCurve3.IsVisible = True
            ReferenceCurve4 = OTDR_Graph.GraphPane.AddCurve("LSACurve2", RefPoints4, Color.Red, SymbolType.None) 'Vertical red line
            ReferenceCurve4.Line.Width = 3
            ReferenceCurve4.Label.IsVisible = False
            ReferenceCurve4.IsVisible = True

        Else 'if it is there, clear the points

            OTDR_Graph.GraphPane.CurveList("LSACurve1").Clear()
            OTDR_Graph.GraphPane.CurveList("LSACurve2").Clear()

        End If


        ' Recoloring happens on every load, so new and cleared marker curves both take the color
        ' for the current AActive value.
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

        ' Example: a Short pulse on a range other than Short gives SpliceZone 48, so each curve is
        ' refilled with 48 origin points.
        For temp As Int16 = 0 To SpliceZone - 1 'define the length of the reference line (its always the length of the splice zone)
            OTDR_Graph.GraphPane.CurveList("SpliceCurve1").AddPoint(0, 0)

        Next

        For temp As Int16 = 0 To SpliceZone2 - 1
            OTDR_Graph.GraphPane.CurveList("SpliceCurve2").AddPoint(0, 0)
        Next

        For temp As Int16 = 0 To SpliceZone - 1 'define the length of the reference line (its always the length of the splice zone)
            OTDR_Graph.GraphPane.CurveList("LSACurve1").AddPoint(0, 0)

        Next

        ' LSACurve2 is sized from SpliceZone2. The Clear above keeps its count at that value on
        ' repeated loads.
        For temp As Int16 = 0 To SpliceZone2 - 1
            OTDR_Graph.GraphPane.CurveList("LSACurve2").AddPoint(0, 0)

        Next
    End Sub

End Class
