' Sets the axis ranges of two ZedGraph panes, the detailed OTDR_Graph and the overview OTDR_Map,
' and places three box markers on the detailed pane. DoZoom frames the primary trace's curve at
' the current Zoom level, centred on the point at Activeindex. It copies the visible range into
' ViewWindow and redraws the map so the map shows that rectangle. It then runs ChangeStaticHeader,
' ScaleCursors, AxisChange and ScaleLSAPointMarkers in that order. DoZoom2 fits the map to the
' whole trace. ScaleLSAPointMarkers sizes the markers from pixel conversions, so it runs after
' AxisChange has applied the new ranges.
Imports ZedGraph
Imports System.Math
Imports System.Windows.Forms.Application
Imports System.Xml.XPath
Imports Microsoft.Win32
Imports CodersLab.Windows.Controls

Imports System.Drawing
Imports System.Drawing.Printing

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Member Variables"

#End Region

    ''' <summary>
    ''' Y starts at 0..40 for every zoom level. Only the zoomed case below replaces it with a window
    ''' around the active point.
    ''' </summary>
    Public Sub DoZoom()

        OTDR_Graph.GraphPane.YAxis.Scale.Min = 0

        OTDR_Graph.GraphPane.YAxis.Scale.Max = 40

        ' With no primary trace, the graph shows an empty 0..1 X range. The view rectangle, tick
        ' steps and dependent updates are still refreshed so the map and markers stay consistent.
        If PrimaryTrace Is Nothing Then

            OTDR_Graph.GraphPane.XAxis.Scale.Max = 1
            OTDR_Graph.GraphPane.YAxis.Scale.Format = "f0"

            ' ViewWindow is positioned by its top-left corner (minimum X, maximum Y) and sized in
            ' scale units, so it covers exactly the visible area of OTDR_Graph.
            Me.ViewWindow.Location.X = OTDR_Graph.GraphPane.XAxis.Scale.Min
            Me.ViewWindow.Location.Y = OTDR_Graph.GraphPane.YAxis.Scale.Max
            Me.ViewWindow.Location.Width = OTDR_Graph.GraphPane.XAxis.Scale.Max - OTDR_Graph.GraphPane.XAxis.Scale.Min
            Me.ViewWindow.Location.Height = OTDR_Graph.GraphPane.YAxis.Scale.Max - OTDR_Graph.GraphPane.YAxis.Scale.Min

            Me.OTDR_Map.Invalidate()
            OTDR_Graph.GraphPane.XAxis.Scale.BaseTic = OTDR_Graph.GraphPane.XAxis.Scale.Min
            OTDR_Graph.GraphPane.YAxis.Scale.BaseTic = OTDR_Graph.GraphPane.YAxis.Scale.Min
            ' With Zoom 1 this gives a 4-unit Y step, which is ten divisions across the 0..40
            ' range. Higher zoom shrinks the step in proportion.
            OTDR_Graph.GraphPane.YAxis.Scale.MajorStep = 4 / Me.Zoom
            OTDR_Graph.GraphPane.XAxis.Scale.MajorStep = 0.25 * Me.ZoomFactor / Me.Zoom
            ChangeStaticHeader()
            ScaleCursors()
            OTDR_Graph.GraphPane.AxisChange()
            ScaleLSAPointMarkers()
            Exit Sub

        End If

        Dim xvCurve As CurveItem

        ' The curve is looked up by the primary trace's FilePath used as its label. Any lookup
        ' failure is treated as no curve.
        Try
            xvCurve = OTDR_Graph.GraphPane.CurveList.Item(Me.PrimaryTrace.FilePath)
        Catch
            xvCurve = Nothing

        End Try

        ' Leaving here keeps the 0..40 Y range set above, but leaves the X range, ViewWindow and
        ' markers unchanged.
        If xvCurve Is Nothing Then Exit Sub

        Dim ws As Object
        Dim xvMiddleX As Single
        Dim xvMiddleY As Single

        ' Zoom 1 shows the curve from its first to its last X. Any other level centres a window on
        ' the active point. The window's half-width is the last X divided by twice Zoom. For
        ' example, with a last X of 20, Zoom 4 and a middle at 8, X runs 5.5..10.5. The Y
        ' half-height is 40/4/2 = 5, so a middle Y of 12 gives 7..17.
        Select Case Me.Zoom
            Case 1

                OTDR_Graph.GraphPane.XAxis.Scale.Max = xvCurve.Points(xvCurve.Points.Count - 1).X
                OTDR_Graph.GraphPane.XAxis.Scale.Min = xvCurve.Points(0).X
                OTDR_Graph.GraphPane.YAxis.Scale.Format = "f0"

            Case Else

                xvMiddleX = xvCurve.Item(CInt(Activeindex)).X
                xvMiddleY = xvCurve.Item(CInt(Activeindex)).Y
                ws = xvCurve.Points(xvCurve.Points.Count - 1).X / Me.Zoom / 2
                OTDR_Graph.GraphPane.XAxis.Scale.Min = xvMiddleX - ws
                OTDR_Graph.GraphPane.XAxis.Scale.Max = xvMiddleX + ws

                ws = 40 / Me.Zoom / 2
                OTDR_Graph.GraphPane.YAxis.Scale.Min = xvMiddleY - ws
                OTDR_Graph.GraphPane.YAxis.Scale.Max = xvMiddleY + ws
                ' Two decimals, because zoomed Y steps such as 4/4 = 1 or smaller need finer
                ' labels than the full view.
                OTDR_Graph.GraphPane.YAxis.Scale.Format = "f2"
        End Select

        ' Same view-rectangle sync as the empty-trace branch, now using the curve-based ranges.
        Me.ViewWindow.Location.X = OTDR_Graph.GraphPane.XAxis.Scale.Min
        Me.ViewWindow.Location.Y = OTDR_Graph.GraphPane.YAxis.Scale.Max
        Me.ViewWindow.Location.Width = OTDR_Graph.GraphPane.XAxis.Scale.Max - OTDR_Graph.GraphPane.XAxis.Scale.Min
        Me.ViewWindow.Location.Height = OTDR_Graph.GraphPane.YAxis.Scale.Max - OTDR_Graph.GraphPane.YAxis.Scale.Min

        Me.OTDR_Map.Invalidate()
        OTDR_Graph.GraphPane.XAxis.Scale.BaseTic = OTDR_Graph.GraphPane.XAxis.Scale.Min
        OTDR_Graph.GraphPane.YAxis.Scale.BaseTic = OTDR_Graph.GraphPane.YAxis.Scale.Min
        OTDR_Graph.GraphPane.YAxis.Scale.MajorStep = 4 / Me.Zoom

        ' Ten X divisions across the zoomed width, since the window is last X / Zoom wide. At Zoom
        ' 1 the step comes from the last X alone, even when the first X is not zero.
        OTDR_Graph.GraphPane.XAxis.Scale.MajorStep = xvCurve.Points(xvCurve.Points.Count - 1).X / Me.Zoom / 10
        ChangeStaticHeader()
        ScaleCursors()
        OTDR_Graph.GraphPane.AxisChange()
        ScaleLSAPointMarkers()

    End Sub

    ''' <summary>
    ''' Fits the overview pane to the whole trace. The Y range is always 0..36 and X always starts
    ''' at 0.
    ''' </summary>
    Public Sub DoZoom2()

        ' With no primary trace the map gets a placeholder 0..1 X range.
        If PrimaryTrace Is Nothing Then

            OTDR_Map.GraphPane.XAxis.Scale.Max = 1
            OTDR_Map.GraphPane.YAxis.Scale.Min = 0
            OTDR_Map.GraphPane.YAxis.Scale.Max = 36
            OTDR_Map.GraphPane.YAxis.Scale.Format = "f0"
            OTDR_Map.GraphPane.AxisChange()
            Exit Sub

        End If

        Dim xvCurve As CurveItem

        Try
            xvCurve = OTDR_Map.GraphPane.CurveList.Item(Me.PrimaryTrace.FilePath)
        Catch ex As Exception
            xvCurve = Nothing

        End Try

        ' With no loaded traces the X maximum falls back to ZoomFactor. Otherwise it is taken from
        ' the primary curve's last point.
        If LoadedTraces.Count = 0 Then

            OTDR_Map.GraphPane.XAxis.Scale.Max = ZoomFactor

        Else

            ' If the curve was not found, or has no points, the point access throws. The traces
            ' are then cleared and the method exits before the Y settings and AxisChange below.
            Try

                OTDR_Map.GraphPane.XAxis.Scale.Max = xvCurve.Points(xvCurve.Points.Count - 1).X
                OTDR_Map.GraphPane.XAxis.Scale.Min = xvCurve.Points(0).X

            Catch
                ClearTraces()
                Exit Sub
            End Try

        End If

        ' This overrides the first-point minimum set above, so the map always starts at X = 0.
        OTDR_Map.GraphPane.XAxis.Scale.Min = 0
        OTDR_Map.GraphPane.YAxis.Scale.Min = 0
        OTDR_Map.GraphPane.YAxis.Scale.Max = 36
        OTDR_Map.GraphPane.YAxis.Scale.Format = "f0"
        OTDR_Map.GraphPane.AxisChange()

    End Sub

    ''' <summary>
    ''' Places three box markers on OTDR_Graph at the ends of the LSA or splice curves. Each box is
    ''' 6 pixels square, and the one matching CursorOnSplicePoint is doubled to 12. Everything sits
    ''' in a Try with an empty Catch. A missing named curve, an empty CurveList or a bad index stops
    ''' the work quietly, leaving markers as far as they were updated.
    ''' </summary>
    Public Sub ScaleLSAPointMarkers()

        Try

            ' All markers are hidden and left in place when there is no trace, no file path, or
            ' when the pane's first curve is empty or hidden.
            If PrimaryTrace Is Nothing Then

                LSALineEndMarker1.IsVisible = False
                LSALineEndMarker2.IsVisible = False
                LSALineEndMarker3.IsVisible = False
                Exit Sub

            End If

            If PrimaryTrace.FilePath Is Nothing Then
                LSALineEndMarker1.IsVisible = False
                LSALineEndMarker2.IsVisible = False
                LSALineEndMarker3.IsVisible = False
                Exit Sub

            End If

            If OTDR_Graph.GraphPane.CurveList(0).NPts = 0 Then

                LSALineEndMarker1.IsVisible = False
                LSALineEndMarker2.IsVisible = False
                LSALineEndMarker3.IsVisible = False
                Exit Sub

            End If

            If OTDR_Graph.GraphPane.CurveList(0).IsVisible = False Then
                LSALineEndMarker1.IsVisible = False
                LSALineEndMarker2.IsVisible = False
                LSALineEndMarker3.IsVisible = False
                Exit Sub

            End If

            ' Visibility depends only on the mode. Positioning below still runs for every mode,
            ' and any mode other than "LSA" uses the splice curves.
            If My.Settings.LossMode = "Splice" Or My.Settings.LossMode = "LSA" Then
                Me.LSALineEndMarker1.IsVisible = True
                Me.LSALineEndMarker2.IsVisible = True
                Me.LSALineEndMarker3.IsVisible = True
            Else
                Me.LSALineEndMarker1.IsVisible = False
                Me.LSALineEndMarker2.IsVisible = False
                Me.LSALineEndMarker3.IsVisible = False
            End If

            ' The first point of the first curve is converted to pixels and offset 6 pixels right
            ' and down. Both points are then converted back to scale units. The differences give
            ' the size of 6 pixels along X and Y at the current zoom.
            Dim lcoord As PointF
            lcoord = Me.OTDR_Graph.GraphPane.GeneralTransform(Me.OTDR_Graph.GraphPane.CurveList(0).Points(0).X, Me.OTDR_Graph.GraphPane.CurveList(0).Points(0).Y, CoordType.AxisXY2Scale)
            Dim rcoord As New PointF
            rcoord.X = lcoord.X + 6
            rcoord.Y = lcoord.Y + 6

            Me.OTDR_Graph.GraphPane.ReverseTransform(lcoord, lcoord.X, lcoord.Y)
            Me.OTDR_Graph.GraphPane.ReverseTransform(rcoord, rcoord.X, rcoord.Y)

            Dim xaxis As Double
            xaxis = rcoord.X - lcoord.X
            Dim yaxis As Double
            ' Pixel Y grows downward, so the upper-left point has the larger scale Y, which keeps
            ' this difference positive.
            yaxis = lcoord.Y - rcoord.Y

            ' Marker 1 sits on the first point of LSACurve1 in LSA mode. In other modes it sits on
            ' point SpliceZone - 1 of SpliceCurve1.
            If My.Settings.LossMode = "LSA" Then

                ' The selected marker is doubled but stays centred. Location is the top-left
                ' corner, so X moves left by half the width and Y moves up by half the height. For
                ' example, with a 6-pixel size of 0.05 by 0.3 at a point (2, 10), the box runs
                ' from X 1.95 and Y 10.3 at its top-left, 0.1 wide and 0.6 high.
                If Me.CursorOnSplicePoint = 1 Then
                    LSALineEndMarker1.Location.Width = xaxis * 2
                    LSALineEndMarker1.Location.Height = yaxis * 2
                    LSALineEndMarker1.Location.X = Me.OTDR_Graph.GraphPane.CurveList("LSACurve1").Points(0).X - xaxis
                    LSALineEndMarker1.Location.Y = Me.OTDR_Graph.GraphPane.CurveList("LSACurve1").Points(0).Y + yaxis
                Else
                    LSALineEndMarker1.Location.Width = xaxis
                    LSALineEndMarker1.Location.Height = yaxis
                    LSALineEndMarker1.Location.X = Me.OTDR_Graph.GraphPane.CurveList("LSACurve1").Points(0).X - xaxis / 2
                    LSALineEndMarker1.Location.Y = Me.OTDR_Graph.GraphPane.CurveList("LSACurve1").Points(0).Y + yaxis / 2
                End If
                

            Else
                If Me.CursorOnSplicePoint = 1 Then
                    LSALineEndMarker1.Location.Width = xaxis * 2
                    LSALineEndMarker1.Location.Height = yaxis * 2
                    LSALineEndMarker1.Location.X = Me.OTDR_Graph.GraphPane.CurveList("SpliceCurve1").Points(SpliceZone - 1).X - xaxis
                    LSALineEndMarker1.Location.Y = Me.OTDR_Graph.GraphPane.CurveList("SpliceCurve1").Points(SpliceZone - 1).Y + yaxis

                Else


                    LSALineEndMarker1.Location.Width = xaxis
                    LSALineEndMarker1.Location.Height = yaxis
                    LSALineEndMarker1.Location.X = Me.OTDR_Graph.GraphPane.CurveList("SpliceCurve1").Points(SpliceZone - 1).X - xaxis / 2
                    LSALineEndMarker1.Location.Y = Me.OTDR_Graph.GraphPane.CurveList("SpliceCurve1").Points(SpliceZone - 1).Y + yaxis / 2

                End If

            End If


            ' Marker 2 sits on point SpliceDeadZone of LSACurve2 in LSA mode. In other modes it
            ' sits on the first point of SpliceCurve2.
            If My.Settings.LossMode = "LSA" Then

                If Me.CursorOnSplicePoint = 2 Then
                    LSALineEndMarker2.Location.Width = xaxis * 2
                    LSALineEndMarker2.Location.Height = yaxis * 2
                    LSALineEndMarker2.Location.X = Me.OTDR_Graph.GraphPane.CurveList("LSACurve2").Points(SpliceDeadZone).X - xaxis
                    LSALineEndMarker2.Location.Y = Me.OTDR_Graph.GraphPane.CurveList("LSACurve2").Points(SpliceDeadZone).Y + yaxis
                Else
                    LSALineEndMarker2.Location.Width = xaxis
                    LSALineEndMarker2.Location.Height = yaxis
                    LSALineEndMarker2.Location.X = Me.OTDR_Graph.GraphPane.CurveList("LSACurve2").Points(SpliceDeadZone).X - xaxis / 2
                    LSALineEndMarker2.Location.Y = Me.OTDR_Graph.GraphPane.CurveList("LSACurve2").Points(SpliceDeadZone).Y + yaxis / 2

                End If


            Else
                If Me.CursorOnSplicePoint = 2 Then
                    LSALineEndMarker2.Location.Width = xaxis * 2
                    LSALineEndMarker2.Location.Height = yaxis * 2
                    LSALineEndMarker2.Location.X = Me.OTDR_Graph.GraphPane.CurveList("SpliceCurve2").Points(0).X - xaxis
                    LSALineEndMarker2.Location.Y = Me.OTDR_Graph.GraphPane.CurveList("SpliceCurve2").Points(0).Y + yaxis
                Else
                    LSALineEndMarker2.Location.Width = xaxis
                    LSALineEndMarker2.Location.Height = yaxis
                    LSALineEndMarker2.Location.X = Me.OTDR_Graph.GraphPane.CurveList("SpliceCurve2").Points(0).X - xaxis / 2
                    LSALineEndMarker2.Location.Y = Me.OTDR_Graph.GraphPane.CurveList("SpliceCurve2").Points(0).Y + yaxis / 2

                End If

            End If

            ' Marker 3 sits on the last point, at index NPts - 1, of LSACurve2 in LSA mode, or of
            ' SpliceCurve2 otherwise.
            If My.Settings.LossMode = "LSA" Then

                If Me.CursorOnSplicePoint = 3 Then
                    
                    LSALineEndMarker3.Location.Width = xaxis * 2
                    LSALineEndMarker3.Location.Height = yaxis * 2
                    LSALineEndMarker3.Location.X = Me.OTDR_Graph.GraphPane.CurveList("LSACurve2").Points(Me.OTDR_Graph.GraphPane.CurveList("LSACurve2").NPts - 1).X - xaxis
                    LSALineEndMarker3.Location.Y = Me.OTDR_Graph.GraphPane.CurveList("LSACurve2").Points(Me.OTDR_Graph.GraphPane.CurveList("LSACurve2").NPts - 1).Y + yaxis

                Else

                    LSALineEndMarker3.Location.Width = xaxis
                    LSALineEndMarker3.Location.Height = yaxis
                    LSALineEndMarker3.Location.X = Me.OTDR_Graph.GraphPane.CurveList("LSACurve2").Points(Me.OTDR_Graph.GraphPane.CurveList("LSACurve2").NPts - 1).X - xaxis / 2
                    LSALineEndMarker3.Location.Y = Me.OTDR_Graph.GraphPane.CurveList("LSACurve2").Points(Me.OTDR_Graph.GraphPane.CurveList("LSACurve2").NPts - 1).Y + yaxis / 2
                End If


            Else

                If Me.CursorOnSplicePoint = 3 Then

                    LSALineEndMarker3.Location.Width = xaxis * 2
                    LSALineEndMarker3.Location.Height = yaxis * 2
                    LSALineEndMarker3.Location.X = Me.OTDR_Graph.GraphPane.CurveList("SpliceCurve2").Points(Me.OTDR_Graph.GraphPane.CurveList("SpliceCurve2").NPts - 1).X - xaxis
                    LSALineEndMarker3.Location.Y = Me.OTDR_Graph.GraphPane.CurveList("SpliceCurve2").Points(Me.OTDR_Graph.GraphPane.CurveList("SpliceCurve2").NPts - 1).Y + yaxis
                Else

                    LSALineEndMarker3.Location.Width = xaxis
                    LSALineEndMarker3.Location.Height = yaxis
                    LSALineEndMarker3.Location.X = Me.OTDR_Graph.GraphPane.CurveList("SpliceCurve2").Points(Me.OTDR_Graph.GraphPane.CurveList("SpliceCurve2").NPts - 1).X - xaxis / 2
                    LSALineEndMarker3.Location.Y = Me.OTDR_Graph.GraphPane.CurveList("SpliceCurve2").Points(Me.OTDR_Graph.GraphPane.CurveList("SpliceCurve2").NPts - 1).Y + yaxis / 2
                End If


            End If

        Catch

        End Try

    End Sub

End Class
