' Moves cursors A and B along the OTDR trace, updates the header readouts, handles zooming with
' the mouse wheel and drags the splice-zone markers. All of this works through state kept on the
' form: Aindex, Bindex, Activeindex, AActive, Zoom, CursorOnSplicePoint and ChangingSpliceZones.
' Mouse moves hit-test the markers and set CursorOnSplicePoint. Each scroll timer tick then either
' resizes a splice zone or moves the active cursor, and afterwards calls ScaleCursors or DoZoom,
' then SpliceLoss. Every trace lookup reads the primary curve from the graph's CurveList, using
' its file path as the key.
Imports System
Imports System.Data.OleDb


Imports Ionic.Zip
Imports ZedGraph
Imports ZedGraph.ZedGraphControl
Imports CodersLab.Windows.Controls

Imports System.Xml.Serialization


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Declares"

    ' * Zed Graph Text

    ' * Zed Graph Cursors
    ' * Zed Graph LSA Line Markers

    '* Which Cursor are we moving A or B ?

    '* Zoom control Variables

    ' Scaling Factor for Graph
    '* T2 Like LossMode

    ' Scroll Timer For Mouse Wheel.



#End Region


#Region "Methods"
    ''' <summary>
    ''' Recomputes the header readouts and places the cursor lines and labels from Aindex and
    ''' Bindex, which are point indices into the primary trace curve.
    ''' </summary>
    Public Sub ScaleCursors()
        Dim point1 As ZedGraph.PointPair
        Dim point2 As ZedGraph.PointPair
        Dim TextStringB As String
        Dim Distance As Single
        Dim DistanceB As Single
        Dim HeaderBatteryPos As Single
        Dim IndexDiff As Single

        ' With no traces loaded, both distances stay at 0. The A-B readout then shows 0, and the
        ' visibility checks below place the cursors at X = 0.
        If LoadedTraces.Count = 0 Then
            Distance = 0
            DistanceB = 0

            TextStringB = "= " & FormatNumber(DistanceB - Distance, 3) & My.MySettings.Default.Units
            If My.MySettings.Default.Units = "Km" Then
                GraphHeader_DbPerKmLbl.Text = "dB/Km"
            ElseIf My.MySettings.Default.Units = "Kf" Then
                GraphHeader_DbPerKmLbl.Text = "dB/Kf"
            ElseIf My.MySettings.Default.Units = "Mi" Then
                GraphHeader_DbPerKmLbl.Text = "dB/Mi"
            Else
                GraphHeader_DbPerKmLbl.Text = "dB/Km"
            End If

            GraphHeader_CursorADist.Text = "= " & FormatNumber(Distance, 3) & My.MySettings.Default.Units
            GraphHeader_CursorBDist.Text = "= " & FormatNumber(DistanceB, 3) & My.MySettings.Default.Units
            GraphHeader_ABDist.Text = TextStringB
            GraphHeader_Splice.Text = "= N/A"
            GraphHeader_TwoPoint.Text = "= N/A"

            GraphHeader_DbPerKm.Text = "= N/A"

            GraphHeader_WL.Text = "= N/A"
            GraphHeader_PW.Text = "= N/A"
            GraphHeader_Range.Text = "= N/A"
            GraphHeader_Zoom.Text = "= " & Me.Zoom.ToString & "x"
            GraphHeader_IOR.Text = "= N/A"
            GraphHeader_Avg.Text = "= N/A"
        Else

            '   * if Higher than max pts in trace set to max pt

            If AActive = True Then
                ' The active cursor is clamped to the last point. If A reaches or passes B, B is
                ' carried along so that Aindex <= Bindex when the points are read. E.g. NPts =
                ' 500, Aindex = 520, Bindex = 300: A becomes 499, and then B becomes 499.
                If Aindex >= Me.OTDR_Graph.GraphPane.CurveList(Me.PrimaryTrace.FilePath).NPts Then
                    Aindex = Me.OTDR_Graph.GraphPane.CurveList(Me.PrimaryTrace.FilePath).NPts - 1
                End If
                Activeindex = Aindex

                If Aindex >= Bindex Then
                    Bindex = Aindex
                End If

            Else
                ' Mirror of the A case: B is clamped to the last point, and if it reaches or drops
                ' below A, A is pulled down to B.
                If Bindex >= Me.OTDR_Graph.GraphPane.CurveList(Me.PrimaryTrace.FilePath).NPts Then
                    Bindex = Me.OTDR_Graph.GraphPane.CurveList(Me.PrimaryTrace.FilePath).NPts - 1
                End If
                Activeindex = Bindex
                If Bindex <= Aindex Then
                    Aindex = Bindex
                End If
            End If


            point1 = Me.OTDR_Graph.GraphPane.CurveList(Me.PrimaryTrace.FilePath).Points(Aindex)
            point2 = Me.OTDR_Graph.GraphPane.CurveList(Me.PrimaryTrace.FilePath).Points(Bindex)
            Distance = point1.X
            DistanceB = point2.X
            ' The A-B span is the X difference of the two points, shown to three decimals in the
            ' configured unit.
            TextStringB = "= " & FormatNumber(((point2.X) - (point1.X)), 3) & My.MySettings.Default.Units
            If My.MySettings.Default.Units = "Km" Then
                GraphHeader_DbPerKmLbl.Text = "dB/Km"
            ElseIf My.MySettings.Default.Units = "Kf" Then
                GraphHeader_DbPerKmLbl.Text = "dB/Kf"
            ElseIf My.MySettings.Default.Units = "Mi" Then
                GraphHeader_DbPerKmLbl.Text = "dB/Mi"
            End If

            GraphHeader_CursorADist.Text = "= " & FormatNumber(Distance, 3) & My.MySettings.Default.Units
            GraphHeader_CursorBDist.Text = "= " & FormatNumber(DistanceB, 3) & My.MySettings.Default.Units
            GraphHeader_ABDist.Text = TextStringB
            ' In Splice or LSA mode, the splice readout comes from SpliceLoss at the active cursor
            ' and the two-point field shows the Y drop from A to B. In any other mode, splice
            ' shows N/A and the two-point field shows the summed ORL.
            If My.MySettings.Default.LossMode = "Splice" Or My.MySettings.Default.LossMode = "LSA" Then
                GraphHeader_Splice.Text = "= " & SpliceLoss(Activeindex, True)
            Else
                GraphHeader_Splice.Text = "= N/A"
            End If
            If My.MySettings.Default.LossMode = "Splice" Or My.MySettings.Default.LossMode = "LSA" Then
                ' E.g. A at -20.50 dB and B at -22.75 dB gives "= 2.25 dB".
                GraphHeader_TwoPoint.Text = "= " & FormatNumber(point1.Y - point2.Y, 2) & " dB"
            Else
                GraphHeader_TwoPoint.Text = "= " & CalculateTwoPointORL()
            End If
            GraphHeader_DbPerKm.Text = "= " & dBperKmLoss(Aindex, Bindex)
        End If

        ' A cursor whose X lies outside the visible axis range is hidden, and its label is parked
        ' at that edge with an arrow. The 0.01 * ZoomFactor / Zoom offset is in data units, so it
        ' shrinks as zoom grows.
        If Distance < Me.OTDR_Graph.GraphPane.XAxis.Scale.Min Then
            CursorA.IsVisible = False
            Me.CursorAlbl.Text = "< A"
            Me.CursorAlbl.Location.TopLeft = New PointF(Me.OTDR_Graph.GraphPane.XAxis.Scale.Min, Me.OTDR_Graph.GraphPane.YAxis.Scale.Max)
        ElseIf Distance > Me.OTDR_Graph.GraphPane.XAxis.Scale.Max Then
            Me.CursorAlbl.Location.TopLeft = New PointF((((Me.OTDR_Graph.GraphPane.XAxis.Scale.Max - (0.01 * ZoomFactor / Zoom)))), (Me.OTDR_Graph.GraphPane.YAxis.Scale.Max))
            Me.CursorAlbl.Text = "A >"
            Me.CursorA.IsVisible = False
        Else
            CursorA.IsVisible = True
            Me.CursorAlbl.Text = "A"
            Me.CursorA.Location.TopLeft = New PointF(Distance, Me.OTDR_Graph.GraphPane.YAxis.Scale.Min)
            Me.CursorAlbl.Location.TopLeft = New PointF(Distance - (0.01 * ZoomFactor / Zoom), Me.OTDR_Graph.GraphPane.YAxis.Scale.Max)
            ' The line height spans the full visible Y range, so the cursor reaches from the
            ' bottom of the plot to the top at any zoom.
            CursorA.Location.Height = Me.OTDR_Graph.GraphPane.YAxis.Scale.Max - Me.OTDR_Graph.GraphPane.YAxis.Scale.Min


        End If

        ' Only the right-hand overflow is checked for B. A B left of the view is still drawn at
        ' its X.
        If DistanceB > Me.OTDR_Graph.GraphPane.XAxis.Scale.Max Then
            Me.CursorBlbl.Location.TopLeft = New PointF(((Me.OTDR_Graph.GraphPane.XAxis.Scale.Max) - (0.01 * ZoomFactor / Zoom)), (Me.OTDR_Graph.GraphPane.YAxis.Scale.Max))
            Me.CursorBlbl.Text = "B >"
            Me.CursorB.IsVisible = False
        Else
            Me.CursorB.IsVisible = True
            Me.CursorBlbl.Text = "B"
            Me.CursorB.Location.TopLeft = New PointF(DistanceB, Me.OTDR_Graph.GraphPane.YAxis.Scale.Min)
            Me.CursorBlbl.Location.TopLeft = New PointF((DistanceB - (0.01 * ZoomFactor / Zoom)), Me.OTDR_Graph.GraphPane.YAxis.Scale.Max)
            CursorB.Location.Height = Me.OTDR_Graph.GraphPane.YAxis.Scale.Max - Me.OTDR_Graph.GraphPane.YAxis.Scale.Min
        End If

        ' When the cursors are fewer than 14 / Zoom points apart, their labels are pushed outward
        ' by half of HeaderBatteryPos each. E.g. Zoom = 2, IndexDiff = 3: the threshold is 7 and
        ' HeaderBatteryPos = (0.007 - 0.0015) * ZoomFactor * ScaleFactor. The push shrinks as
        ' IndexDiff grows.
        IndexDiff = Bindex - Aindex

        If IndexDiff < 14 / Zoom Then
            If IndexDiff <= 1 Then
                HeaderBatteryPos = ((0.014 * ZoomFactor / Zoom) * ScaleFactor)
            Else
                HeaderBatteryPos = (((0.014 * ZoomFactor / Zoom) - ((IndexDiff / 1000) * ZoomFactor / Zoom)) * ScaleFactor)
            End If
            Me.CursorAlbl.Location.TopLeft = New PointF(Me.CursorAlbl.Location.TopLeft.X - (HeaderBatteryPos / 2), Me.CursorAlbl.Location.TopLeft.Y)
            Me.CursorBlbl.Location.TopLeft = New PointF(Me.CursorBlbl.Location.TopLeft.X + (HeaderBatteryPos / 2), Me.CursorBlbl.Location.TopLeft.Y)
        End If


    End Sub

    ''' <summary>
    ''' Sums the trace from A to B inclusive in linear power, turning each Y from dB with 10^(Y/10),
    ''' then converts the total back to dB. E.g. two points at -30 dB: 0.001 + 0.001 = 0.002, and 10
    ''' * Log10(0.002) = -26.99, giving "-26.99 dB ORL".
    ''' </summary>
    Public Function CalculateTwoPointORL() As String
        Dim Curve As CurveItem
        Dim LossIndex As UInteger
        Dim LowPoint As Double
        Dim HighPoint As Double
        Dim PointSpacing As Double

        LowPoint = 0
        HighPoint = 0
        PointSpacing = 0
        If Me.OTDR_Graph.GraphPane.CurveList.Count = 0 Then
            ' With no curves, the numeric 0 is returned and converted to the string "0", with no
            ' unit.
            Return 0
        Else
            Curve = Me.OTDR_Graph.GraphPane.CurveList(Me.PrimaryTrace.FilePath)
        End If
        ' If Aindex exceeds Bindex the loop runs zero times, the sum stays 0 and Log10 yields
        ' negative infinity.
        For LossIndex = Aindex To Bindex
            PointSpacing = PointSpacing + 10 ^ (Curve.Points(LossIndex).Y / 10)
        Next
        HighPoint = 10 * Math.Log10(PointSpacing)
        Return FormatNumber(HighPoint, 2) & " dB ORL"

    End Function

    ''' <summary>
    ''' Each wheel step multiplies or divides Zoom by 1.2, clamped to 1..100. The vertical bar
    ''' mirrors ten times Zoom, capped at its Maximum. E.g. Zoom 1 scrolled up gives 1.2 and a bar
    ''' value of 12; scrolled down it gives 0.83, which is clamped back to 1.
    ''' </summary>
    Public Sub MouseWheelEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles OTDR_Graph.MouseWheel
        If Me.LoadedTraces.Count = 0 Then
            Exit Sub
        End If

        If e.Delta > 0 Then
            Zoom = Zoom * 1.2
        Else
            Zoom = Zoom / 1.2
        End If

        If Zoom < 1 Then
            Zoom = 1
        End If
        If Zoom > 100 Then
            Zoom = 100
        End If

        If Zoom * 10 < VScrollBar1.Maximum Then
            VScrollBar1.Value = Zoom * 10
        Else
            VScrollBar1.Value = VScrollBar1.Maximum
        End If

        DoZoom()
        OTDR_Graph.Refresh()

    End Sub

    ''' <summary>
    ''' Hover detection for the splice-zone markers, done only in Splice or LSA mode with traces
    ''' loaded. It is skipped while the scroll timer runs or a zone is being resized, so
    ''' CursorOnSplicePoint stays on the marker being dragged.
    ''' </summary>
    Public Sub OTDR_Graph_MouseMoveEvent(ByVal sender As Object, _
        ByVal e As System.Windows.Forms.MouseEventArgs) _
            Handles OTDR_Graph.MouseMove
        If LoadedTraces.Count = 0 Then
            Exit Sub
        End If
        If Not My.MySettings.Default.LossMode = "Splice" And Not My.MySettings.Default.LossMode = "LSA" Then
            Exit Sub

        End If

        ' Do not proces mousemove if Scrolltimer is active
        '
        If ScrollTimer.Enabled Then Exit Sub

        If ChangingSpliceZones Then Exit Sub

        Dim dblX As Double
        Dim dblY As Double
        ' The screen position is converted to graph data coordinates, the same space as the marker
        ' locations.
        Me.OTDR_Graph.GraphPane.ReverseTransform(Me.OTDR_Graph.PointToClient(Cursor.Position), dblX, dblY)

        Me.TestIfCursorOverSplicePoint(dblX, dblY)

    End Sub

    ''' <summary>
    ''' Sets CursorOnSplicePoint to 1, 2 or 3 for the marker under (x, y), or to -1 for none. The
    ''' scroll timer reads this to choose between resizing a zone and moving a cursor. Markers are
    ''' tested in order, so where boxes overlap the lower number wins.
    ''' </summary>
    Public Sub TestIfCursorOverSplicePoint(ByVal x As Double, ByVal y As Double)


        ' Each box spans X to X + Width and, in Y, from Location.Y - Height up to Location.Y, with
        ' the edges excluded.
        If (x > LSALineEndMarker1.Location.X And x < LSALineEndMarker1.Location.X + LSALineEndMarker1.Location.Width) AndAlso (y > LSALineEndMarker1.Location.Y - LSALineEndMarker1.Location.Height And y < LSALineEndMarker1.Location.Y) Then
            ' Rescaling and refreshing happen only when the hovered marker changes, not on every
            ' mouse move.
            If CursorOnSplicePoint = 1 Then
                Exit Sub
            Else
                CursorOnSplicePoint = 1
                ScaleLSAPointMarkers()
                OTDR_Graph.Refresh()
                Exit Sub
            End If

        ElseIf (x > LSALineEndMarker2.Location.X And x < LSALineEndMarker2.Location.X + LSALineEndMarker2.Location.Width) AndAlso (y > LSALineEndMarker2.Location.Y - LSALineEndMarker2.Location.Height And y < LSALineEndMarker2.Location.Y) Then
            If CursorOnSplicePoint = 2 Then
                Exit Sub
            Else
                CursorOnSplicePoint = 2
                ScaleLSAPointMarkers()
                OTDR_Graph.Refresh()
                Exit Sub
            End If

        ElseIf (x > LSALineEndMarker3.Location.X And x < LSALineEndMarker3.Location.X + LSALineEndMarker3.Location.Width) AndAlso (y > LSALineEndMarker3.Location.Y - LSALineEndMarker3.Location.Height And y < LSALineEndMarker3.Location.Y) Then
            If CursorOnSplicePoint = 3 Then
                Exit Sub
            Else
                CursorOnSplicePoint = 3
                ScaleLSAPointMarkers()
                OTDR_Graph.Refresh()
                Exit Sub
            End If
        Else

            ' Off every marker, the state is reset and the graph redrawn on each call, even when
            ' it was already -1.
            CursorOnSplicePoint = -1
            ScaleLSAPointMarkers()
            OTDR_Graph.Refresh()
        End If
    End Sub

#End Region

#Region "Scroll Timer Function"
    ' The timer will fire at a specific interval..
    Public Sub ScrollTimer_Tick(ByVal eventSender As System.Object, ByVal e As System.EventArgs) Handles ScrollTimer.Tick

        ' Each tick reads the mouse in graph coordinates and either resizes a splice zone or moves
        ' the active cursor. Repeated ticks give continuous motion while the timer is enabled.
        Dim point As System.Drawing.PointF = Me.OTDR_Graph.PointToClient(Cursor.Position)
        Dim currentX As Single
        Dim currentY As Single
        Me.OTDR_Graph.GraphPane.ReverseTransform(point, currentX, currentY)

        ' Get Span between check
        Dim tsCheck As TimeSpan
        Dim dtCheck As DateTime
        Dim RelativeIndex As Double
        Dim DeltaIndex As Double


        ' Marker drag: ChangingSpliceZones blocks the mouse-move hit test, so the dragged marker
        ' stays selected.
        If CursorOnSplicePoint <> -1 Then
            ChangingSpliceZones = True


            ' X is snapped to a point index, so the zone sizes below are point counts measured
            ' from Activeindex.
            currentX = SnapIndex("", currentX)
            ' Marker 1 sets the zone before the cursor, marker 2 the dead zone after it, and
            ' marker 3 the zone beyond the dead zone. The minimums are 4, 4 and 8 points.
            If CursorOnSplicePoint = 1 Then
                SpliceZone = Activeindex - currentX
                If SpliceZone < 4 Then SpliceZone = 4
            ElseIf CursorOnSplicePoint = 2 Then
                SpliceDeadZone = currentX - Activeindex
                If SpliceDeadZone < 4 Then SpliceDeadZone = 4
            ElseIf CursorOnSplicePoint = 3 Then
                SpliceZone2 = currentX - SpliceDeadZone - Activeindex
                ' If marker 3 is pulled too close, zone 2 stays at 8 and the dead zone is
                ' recomputed from the snapped index less 4. E.g. Activeindex 100, dead zone 10,
                ' snapped index 115: zone 2 = 5, so it becomes 8 and the dead zone becomes 11.
                If SpliceZone2 < 8 Then
                    SpliceZone2 = 8
                    SpliceDeadZone = currentX - 4 - Activeindex
                    If SpliceDeadZone < 4 Then SpliceDeadZone = 4
                End If

            End If
            ' The named curves are cleared. If clearing throws, both are added as empty red
            ' curves, 3 px wide, with hidden labels, so each pair is present and empty before it
            ' is refilled.
            Try
                Me.OTDR_Graph.GraphPane.CurveList("SpliceCurve1").Clear()
                Me.OTDR_Graph.GraphPane.CurveList("SpliceCurve2").Clear()

            Catch ex As Exception
                Dim list1 As New ZedGraph.PointPairList
                Dim list2 As New ZedGraph.PointPairList
                Dim myCurve1 As LineItem = OTDR_Graph.GraphPane.AddCurve("SpliceCurve1", list1, Color.Red, SymbolType.Default)
                myCurve1.Line.Width = 3
                myCurve1.Label.IsVisible = False
                myCurve1.IsVisible = True

                Dim myCurve2 As LineItem = OTDR_Graph.GraphPane.AddCurve("SpliceCurve2", list2, Color.Red, SymbolType.Default)
                myCurve2.Line.Width = 3
                myCurve2.Label.IsVisible = False
                myCurve2.IsVisible = True

            End Try


            Try
                Me.OTDR_Graph.GraphPane.CurveList("LSACurve1").Clear()
                Me.OTDR_Graph.GraphPane.CurveList("LSACurve2").Clear()

            Catch ex As Exception
                Dim list1 As New ZedGraph.PointPairList
                Dim list2 As New ZedGraph.PointPairList
                Dim myCurve1 As LineItem = OTDR_Graph.GraphPane.AddCurve("LSACurve1", list1, Color.Red, SymbolType.Default)
                myCurve1.Line.Width = 3
                myCurve1.Label.IsVisible = False
                myCurve1.IsVisible = True

                Dim myCurve2 As LineItem = OTDR_Graph.GraphPane.AddCurve("LSACurve2", list2, Color.Red, SymbolType.Default)
                myCurve2.Line.Width = 3
                myCurve2.Label.IsVisible = False
                myCurve2.IsVisible = True

            End Try

            ' Zone curves are coloured by the active cursor: dark blue for A, dark red for B.
            If AActive Then
                Me.OTDR_Graph.GraphPane.CurveList("SpliceCurve1").Color = Color.DarkBlue
                Me.OTDR_Graph.GraphPane.CurveList("SpliceCurve2").Color = Color.DarkBlue
            Else
                Me.OTDR_Graph.GraphPane.CurveList("SpliceCurve1").Color = Color.DarkRed
                Me.OTDR_Graph.GraphPane.CurveList("SpliceCurve2").Color = Color.DarkRed
            End If

            If AActive Then
                Me.OTDR_Graph.GraphPane.CurveList("LSACurve1").Color = Color.DarkBlue
                Me.OTDR_Graph.GraphPane.CurveList("LSACurve2").Color = Color.DarkBlue
            Else
                Me.OTDR_Graph.GraphPane.CurveList("LSACurve1").Color = Color.DarkRed
                Me.OTDR_Graph.GraphPane.CurveList("LSACurve2").Color = Color.DarkRed
            End If

            ' Each zone curve gets one (0, 0) point per zone point, so its point count equals the
            ' zone width. The coordinates stay at zero in this method.
            For i As Int16 = 0 To SpliceZone - 1
                Me.OTDR_Graph.GraphPane.CurveList("SpliceCurve1").AddPoint(0, 0)

            Next

            For i As Int16 = 0 To SpliceZone2 - 1
                Me.OTDR_Graph.GraphPane.CurveList("SpliceCurve2").AddPoint(0, 0)
            Next

            For i As Int16 = 0 To SpliceZone - 1
                Me.OTDR_Graph.GraphPane.CurveList("LSACurve1").AddPoint(0, 0)

            Next

            For i As Int16 = 0 To SpliceZone2 - 1
                Me.OTDR_Graph.GraphPane.CurveList("LSACurve2").AddPoint(0, 0)
            Next


            ' The drag tick ends here, so neither cursor moves while a zone is being resized.
            DoZoom()
            OTDR_Graph.Invalidate()

            Exit Sub
        End If

        dtCheck = Now


        ' At Zoom 1, the active cursor jumps to the snapped mouse position. Zoomed in, it is
        ' nudged by a step proportional to the mouse offset, so it keeps moving each tick until it
        ' reaches the mouse.
        Select Case Zoom
            Case = 1
                ' The mouse X is clamped into the visible range before snapping. A snapped point
                ' past the axis maximum is stepped back one index.
                If currentX < Me.OTDR_Graph.GraphPane.XAxis.Scale.Min Then
                    currentX = Me.OTDR_Graph.GraphPane.XAxis.Scale.Min
                ElseIf currentX > Me.OTDR_Graph.GraphPane.XAxis.Scale.Max Then
                    currentX = Me.OTDR_Graph.GraphPane.XAxis.Scale.Max
                End If
                Select Case AActive
                    Case = True
                        Aindex = SnapIndex("A", currentX)
                        If Me.OTDR_Graph.GraphPane.CurveList(Me.PrimaryTrace.FilePath).Points(Aindex).X > OTDR_Graph.GraphPane.XAxis.Scale.Max Then
                            Aindex = Aindex - 1
                        End If

                        Activeindex = Aindex
                    Case Else
                        Bindex = SnapIndex("B", currentX)
                        If Me.OTDR_Graph.GraphPane.CurveList(Me.PrimaryTrace.FilePath).Points(Bindex).X > OTDR_Graph.GraphPane.XAxis.Scale.Max Then
                            Bindex = Bindex - 1
                        End If
                        Activeindex = Bindex
                End Select
                ' ScaleCursors then keeps A <= B and repositions the labels.
                Call ScaleCursors()


            Case Else

                ' The active point and the mouse X are both taken as fractions of the last point's
                ' X, and their difference is scaled by 100 * ZoomFactor into an index step. E.g.
                ' last X 50, active X 20, mouse X 21: 0.42 - 0.40 = 0.02, times 100 * ZoomFactor.
                RelativeIndex = Me.OTDR_Graph.GraphPane.CurveList(Me.PrimaryTrace.FilePath).Points(Activeindex).X
                RelativeIndex = RelativeIndex / Me.OTDR_Graph.GraphPane.CurveList(Me.PrimaryTrace.FilePath).Points(Me.OTDR_Graph.GraphPane.CurveList(Me.PrimaryTrace.FilePath).NPts - 1).X

                currentX = currentX / Me.OTDR_Graph.GraphPane.CurveList(Me.PrimaryTrace.FilePath).Points(Me.OTDR_Graph.GraphPane.CurveList(Me.PrimaryTrace.FilePath).NPts - 1).X
                DeltaIndex = (currentX - RelativeIndex) * (100 * ZoomFactor)
                ' The new index is clamped to 0 through Points.Count - 1.
                If Activeindex + DeltaIndex < 0 Then
                    Activeindex = 0
                ElseIf Activeindex + DeltaIndex > Me.OTDR_Graph.GraphPane.CurveList(Me.PrimaryTrace.FilePath).Points.Count - 1 Then
                    Activeindex = Me.OTDR_Graph.GraphPane.CurveList(Me.PrimaryTrace.FilePath).Points.Count - 1
                Else
                    Activeindex = Activeindex + DeltaIndex
                End If

                Select Case AActive
                    Case = True
                        Aindex = Activeindex
                    Case Else
                        Bindex = Activeindex
                End Select
                Call DoZoom()


        End Select

        ' The horizontal bar follows the active index, and SpliceLoss is recomputed for it with
        ' False as the second argument, unlike the True passed from ScaleCursors.
        HScrollBar1.Value = CInt(Activeindex)
        Call SpliceLoss(Activeindex, False)

        OTDR_Graph.Refresh()

        tsCheck = Now - dtCheck
        ' Pauses for one millisecond after each redraw.
        Sleep(1)
    End Sub

#End Region


End Class
