Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports ZedGraph
Imports CodersLab.Windows.Controls
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports Ionic.Zip
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'User Interface

    ' This subroutine applies defined pass/fail criteria to the loss of all events in the selected trace and the loss of links.
    ' Loss>Threshold is deemed a failure.
    Public Sub DoPassFailAnalysis()


        Dim LinkLoss As Double
        Dim Failed As Boolean
        Dim TempLoss As Double
        For Each LI As ListViewItem In Me.EventList.Items 'Iterate through all events in the event list.
            ' Macro events get a blank pass/fail cell and no checks.
            If LI.SubItems(5).Text = "Macro" Then
                LI.SubItems(6).Text = ""
            Else
                Failed = False

                Try
                    ' Drops the two-character unit suffix before the implicit numeric conversion.
                    ' Non-numeric text throws, the catch leaves the colour unchanged, and Failed
                    ' stays False.
                    TempLoss = LI.SubItems(2).Text.Substring(0, LI.SubItems(2).Text.Length - 2)
                    'Handles out of range error due to invalid slope calc.
                    If TempLoss > My.Settings.PassFailThreshSplice Then 'Threshold exceeded
                        Failed = True
                        LI.SubItems(2).ForeColor = Color.Red  'Color trace red to indicate failure
                    Else
                        LI.SubItems(2).ForeColor = Color.Black
                    End If
                Catch
                End Try
                ' End and Ghost clear a failure already set by the loss check. Splice, Gain and
                ' ??? keep that loss result. Any other text in column 5 is read as a value with a
                ' two-character suffix and checked against the ORL threshold.
                If LI.SubItems(5).Text = "End" Then
                    ' a fault loss is not being checked for end of trace events 
                    Failed = False
                ElseIf LI.SubItems(5).Text = "Ghost" Then
                    Failed = False
                ElseIf LI.SubItems(5).Text = "Splice" Then
                ElseIf LI.SubItems(5).Text = "Gain" Then
                ElseIf LI.SubItems(5).Text = "???" Then
                Else
                    Try
                        LinkLoss = LI.SubItems(5).Text.Substring(0, LI.SubItems(5).Text.Length - 2)
                        If LinkLoss > My.Settings.PassFailThreshORL Then
                            Failed = True
                            LI.SubItems(5).ForeColor = Color.Red
                        Else
                            LI.SubItems(5).ForeColor = Color.Black
                        End If
                    Catch
                    End Try
                End If
                If LI.SubItems(5).Text = "End" Then
                    LI.SubItems(6).Text = "N/A"
                ElseIf Failed = True Then 'Modify pass/fail listings in the Event listview to reflect failures
                    LI.SubItems(6).Text = "Fail"
                    LI.SubItems(6).ForeColor = Color.Red
                Else
                    LI.SubItems(6).Text = "Pass"
                    LI.SubItems(6).ForeColor = Color.Black
                End If
            End If
        Next
        For Each LI As ListViewItem In Me.LinkList.Items 'Iterate through all links in the link list
            Failed = False
            Try
                TempLoss = LI.SubItems(4).Text.Substring(0, LI.SubItems(4).Text.Length - 2)
                If TempLoss > My.Settings.PassFailThreshLink Then 'Threshold exceeded
                    Failed = True
                    LI.SubItems(4).ForeColor = Color.Red  'Color trace red to indicate failure
                Else
                    LI.SubItems(4).ForeColor = Color.Black
                End If
            Catch
            End Try
            Try
                If PrimaryTrace.ORLThreshValid = True Then
                    TempLoss = LI.SubItems(3).Text.Substring(4, LI.SubItems(3).Text.Length - 5)
                    ' Scaled by 10 and failed when below the threshold, the opposite direction to
                    ' the loss checks. Example: 2.5 is compared as 25.
                    If (TempLoss * 10) < PassFailThreshSystemORL Then
                        Failed = True
                        LI.SubItems(3).ForeColor = Color.Red  'Color trace red to indicate failure
                    Else
                        LI.SubItems(3).ForeColor = Color.Black
                    End If
                End If
            Catch ex As Exception
            End Try

            If Failed = True Then 'Modify pass/fail listing in the Link listview to reflect failures 
                LI.SubItems(1).Text = "Fail"
                LI.SubItems(1).ForeColor = Color.Red
            Else
                LI.SubItems(1).Text = "Pass"
                LI.SubItems(1).ForeColor = Color.Black
            End If
        Next

    End Sub
    ' This subroutine moves the graph to the location of the given link when the user clicks on a listed link in the Link listview
    Public Sub LinkList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkList.Click

        ' Moves to the first End event, whichever link was clicked. EventIndex maps an event row
        ' to its trace point index.
        For Each LI As ListViewItem In Me.EventList.Items
            If LI.SubItems(5).Text = "End" Then
                MoveToEvent(EventIndex(LI.Index))
                Exit Sub
            End If
        Next


    End Sub

    ' This function calculates the fault loss between two points and returns a formatted string containing the fault loss.
    'Inputs: Indexes of two points between which the loss is being calculated.
    'Returns: Formatted string containing the fault loss
    Public Function dBperKmLoss(ByVal FirstIndex As Integer, ByVal SecondIndex As Integer) As String
        Dim Point1, Point2 As ZedGraph.PointPair
        ' A span shorter than dBPerKmSpace points gives N/A. A reversed index order also falls
        ' here, because the span is negative.
        If PrimaryTrace.dBPerKmSpace IsNot Nothing Then
            Dim SpaceTemp As Short = PrimaryTrace.dBPerKmSpace
            If (SecondIndex - FirstIndex) < SpaceTemp Then
                Return "N/A"
            End If
        End If


        Select Case FirstIndex
            Case Is < 0, Is > OTDR_Graph.GraphPane.CurveList(PrimaryTrace.FilePath).Points.Count - 1 'Invalid points.
                Return "N/A"
            Case Else
                Select Case SecondIndex
                    Case Is < 0, Is > OTDR_Graph.GraphPane.CurveList(PrimaryTrace.FilePath).Points.Count - 1 'Invalid points.
                        Return "N/A"
                    Case Else
                        Point1 = OTDR_Graph.GraphPane.CurveList(PrimaryTrace.FilePath).Points(FirstIndex) 'getting points
                        Point2 = OTDR_Graph.GraphPane.CurveList(PrimaryTrace.FilePath).Points(SecondIndex)

                        ' A gap below 0.05 in X, including a negative one, gives N/A. Example: Y
                        ' -10 at X 1 and Y -12 at X 5 gives 2 / 4 = "0.500dB".
                        If Point2.X - Point1.X < 0.05 Then 'Prevent divide by zero error.
                            Return "N/A"
                        Else
                            Return FormatNumber((Point1.Y - Point2.Y) / (Point2.X - Point1.X), 3, TriState.True, TriState.False, TriState.False) + "dB"
                        End If
                End Select
        End Select

    End Function

    Public Function GetLSALossAt(ByVal CursorIndex As Integer) As String
        Dim e As Single
        Dim ze As Single


        Dim Cindex As Integer
        Dim SF As Single
        Dim ThisCurve As CurveItem = OTDR_Graph.GraphPane.CurveList(PrimaryTrace.FilePath)
        SF = (SpliceZone * 0.5 + SpliceDeadZone + SpliceZone2 * 0.5) * SpliceSlopeAdjust
        Dim templist As New ZedGraph.PointPairList
        Dim Linear As ZedGraph.PointPairList

        For Cindex = 0 To SpliceZone - 1
            ' The window runs from CursorIndex + 1 back over SpliceZone points, and indexes below
            ' 0 are dropped.
            Dim place As Integer = CursorIndex - Cindex + 1
            If place < 0 Then
            Else
                templist.Add(ThisCurve.Points(place).X, ThisCurve.Points(place).Y)
            End If

        Next
        Linear = templist.LinearRegression(templist, templist.Count)
        OTDR_Graph.GraphPane.CurveList("LSACurve1").Points = Linear
        templist.Clear()
        For Cindex = 0 To SpliceZone2 - 1
            ' The right zone starts SpliceDeadZone points past the cursor, and indexes past the
            ' last point are dropped.
            Dim place As Integer = CursorIndex + SpliceDeadZone + Cindex
            If place > ThisCurve.Points.Count - 1 Then
            Else
                templist.Add(ThisCurve.Points(place).X, ThisCurve.Points(place).Y)
            End If

        Next

        ' The right fit is evaluated from the cursor's X to the last right-zone point, so its
        ' first point lies at the cursor and can be compared with the end of the left fit.
        Linear = templist.LinearRegression(templist, SpliceDeadZone + SpliceZone2 - 1, ThisCurve.Points(CursorIndex).X, templist.Item(templist.Count - 1).X)

        OTDR_Graph.GraphPane.CurveList("LSACurve2").Points = Linear


        e = 0
        ze = 0
        Try
            ' Loss is the left fit near its end minus the right fit at the cursor. If either curve
            ' is too short, both fall back to 0 and the loss reads 0.
            e = OTDR_Graph.GraphPane.CurveList("LSACurve1").Points(SpliceZone - 2).Y
            ze = OTDR_Graph.GraphPane.CurveList("LSACurve2").Points(0).Y
        Catch
            e = 0
            ze = 0
        End Try

        Dim Y3 = e - ze
        Dim ntlosslsa As Integer = 0

        Try
            ' Truncates to thousandths rather than rounding. Example: 0.12345 becomes 123, shown
            ' as "0.123 dB".
            ntlosslsa = Math.Truncate(Y3 * 1000)
            ' The extra decimal place is critical as some splice losses at long length jump to 9.78 to 10.02 or something like that when badly formatted.
        Catch
            ntlosslsa = 0
        End Try
        ' Called without AnalyzingTrace, so SpliceLoss skips its LSA branch, which calls back into
        ' this function; passing True here would recurse without end. Only the curves it draws are
        ' used; its return value is discarded.
        SpliceLoss(Activeindex)
        Return (ntlosslsa / 1000).ToString() + " dB"
    End Function

    'This method finds the average slope of a region of event and averages it against the slope of another region of event, 
    'Returning the difference between the two slopes as loss at the event.  
    'Given an approximately-determined zero index near but outside of the event zone, finds the loss at the given point
    'Returns a formatted string reporting loss
    Public Function SpliceLoss(ByVal CursorIndex As Integer, Optional ByVal AnalyzingTrace As Boolean = False) As String
        ' Returns "0" (the 0 converted to String) when no curves are loaded.
        If OTDR_Graph.GraphPane.CurveList.Count = 0 Then
            Return 0
        End If


        Dim SlopeFactor As Single
        Dim Distance As Single
        Dim ThisCurve As CurveItem = OTDR_Graph.GraphPane.CurveList(PrimaryTrace.FilePath)
        ' Dead zone is somewhat offset to the other side of the point marked if the point marked is not halfway from the previous splice, the zone 
        ' needs to start on the right side of the point marked otherwise every splice but the first will show negative loss
        Dim CalcLossInt As Integer
        Dim LSAResult As Single
        Dim LF As Single
        Dim RF As Single

        ' LSA regression is used only while analysing a trace. Interactive calls fall through to
        ' the averaging method.
        If My.Settings.LossMode = "LSA" And AnalyzingTrace = True Then
            If CursorIndex - SpliceZone < 0 Then
                SpliceLoss = "N/A"
                OTDR_Graph.GraphPane.CurveList("SpliceCurve1").IsVisible = False
                OTDR_Graph.GraphPane.CurveList("SpliceCurve2").IsVisible = False
                OTDR_Graph.GraphPane.CurveList("LSACurve1").IsVisible = False
                OTDR_Graph.GraphPane.CurveList("LSACurve2").IsVisible = False
                Exit Function
            Else
                Dim LeftDeadEndOffset As Short = 0
                ' The right window may run past the end of the trace by up to half of SpliceZone2.
                ' Example: Count 1000, cursor 990, SpliceZone2 20, SpliceDeadZone 5 overruns by
                ' 15, which is more than 10, so the result is N/A.
                If CursorIndex + SpliceZone2 + SpliceDeadZone - ThisCurve.Points.Count > CInt(SpliceZone2 / 2) Then ' not enough data afterwards to take accurate reading for alogrithim
                    SpliceLoss = "N/A"
                    If AnalyzingTrace = False Then
                        OTDR_Graph.GraphPane.CurveList("SpliceCurve1").IsVisible = False
                        OTDR_Graph.GraphPane.CurveList("SpliceCurve2").IsVisible = False
                        OTDR_Graph.GraphPane.CurveList("LSACurve1").IsVisible = False
                        OTDR_Graph.GraphPane.CurveList("LSACurve2").IsVisible = False
                    End If
                    Exit Function
                Else ' Don't calculate if the next splice zone interferes or is out of bounds
                    If CursorIndex + SpliceZone2 + SpliceDeadZone - ThisCurve.Points.Count >= 0 Then
                        LeftDeadEndOffset = CursorIndex + SpliceZone2 + SpliceDeadZone - ThisCurve.Points.Count + 1
                    End If

                    Return GetLSALossAt(CursorIndex)


                End If

            End If
        End If
        ' In LSA mode this is reached only with AnalyzingTrace False, because the LSA branch above
        ' always exits.
        If My.Settings.LossMode = "Splice" Or AnalyzingTrace = True Then
            ' Use the defined splice zones to classify a location as a splice event. These zones depend on the pulse width and range settings of the OTDR.
            ' This method is simpler than automatic and it is done in a bid to remove the processing time needed for automatic splice detection.
            SlopeFactor = SpliceZone * 0.5 + SpliceDeadZone + SpliceZone2 * 0.5

            ' A Range or PulseWidth outside these values leaves Distance at 0, which removes the
            ' slope correction entirely.
            If PrimaryTrace.Range = "Short" Then ' apply distance correction
                If PrimaryTrace.PulseWidth = "Short" Then Distance = 0.25
                If PrimaryTrace.PulseWidth = "Medium" Then Distance = 1
                If PrimaryTrace.PulseWidth = "Long" Then Distance = 4
                If PrimaryTrace.PulseWidth = "Extended" Then Distance = 16
            ElseIf PrimaryTrace.Range = "Long" Then
                If PrimaryTrace.PulseWidth = "Short" Then Distance = 1
                If PrimaryTrace.PulseWidth = "Medium" Then Distance = 4
                If PrimaryTrace.PulseWidth = "Long" Then Distance = 16
                If PrimaryTrace.PulseWidth = "Extended" Then Distance = 64
            End If

            SlopeFactor = SlopeFactor * Distance


            SlopeFactor = SlopeFactor * SpliceSlopeAdjust

            If CursorIndex - SpliceZone < 0 Then ' Too early in trace to calculate point
                SpliceLoss = "N/A"
                OTDR_Graph.GraphPane.CurveList("SpliceCurve1").IsVisible = False
                OTDR_Graph.GraphPane.CurveList("SpliceCurve2").IsVisible = False
                OTDR_Graph.GraphPane.CurveList("LSACurve1").IsVisible = False
                OTDR_Graph.GraphPane.CurveList("LSACurve2").IsVisible = False
                Exit Function
            Else
                Dim LeftDeadEndOffset As Short = 0
                If CursorIndex + SpliceZone2 + SpliceDeadZone - ThisCurve.Points.Count > CInt(SpliceZone2 / 2) Then ' not enough data afterwards to take accurate reading for alogrithim
                    SpliceLoss = "N/A"
                    If AnalyzingTrace = False Then
                        OTDR_Graph.GraphPane.CurveList("SpliceCurve1").IsVisible = False
                        OTDR_Graph.GraphPane.CurveList("SpliceCurve2").IsVisible = False
                        OTDR_Graph.GraphPane.CurveList("LSACurve1").IsVisible = False
                        OTDR_Graph.GraphPane.CurveList("LSACurve2").IsVisible = False
                    End If
                    Exit Function
                Else ' Don't calculate if the next splice zone interferes or is out of bounds
                    If CursorIndex + SpliceZone2 + SpliceDeadZone - ThisCurve.Points.Count >= 0 Then
                        ' Trims the right window so it ends on the last trace point. Example:
                        ' Count 1000, cursor 980, SpliceZone2 20, SpliceDeadZone 5 gives offset 6,
                        ' so the window ends at index 999 and RF is divided by 14.
                        LeftDeadEndOffset = CursorIndex + SpliceZone2 + SpliceDeadZone - ThisCurve.Points.Count + 1
                    End If
                    LF = 0
                    RF = 0

                    ' Left mean covers the cursor point and the SpliceZone - 1 points before it.
                    For z As Integer = CursorIndex - SpliceZone + 1 To CursorIndex
                        LF = LF + ThisCurve.Points(z).Y
                    Next
                    LF = LF / SpliceZone
                    ' Right mean starts after the dead zone, skipping the event itself.
                    For z As Integer = CursorIndex + SpliceDeadZone + 1 To CursorIndex + SpliceZone2 + SpliceDeadZone - LeftDeadEndOffset

                        RF = RF + ThisCurve.Points(z).Y
                    Next
                    RF = RF / (SpliceZone2 - LeftDeadEndOffset)
                    ' Positive when the mean level drops across the event by more than the
                    ' expected fibre slope.
                    LSAResult = LF - RF - SlopeFactor ' General splice loss algorithm
                    Try
                        ' Truncates to thousandths before the two-decimal format. Example: 0.1279
                        ' becomes 127, which FormatNumber then rounds to "0.13 dB".
                        CalcLossInt = Math.Truncate(LSAResult * 1000)
                        ' The extra decimal place is critical as certain splice losses jump to 9.78 to 10.02 or something like that when badly formatted.
                    Catch
                        CalcLossInt = 0

                    End Try

                    SpliceLoss = FormatNumber(CalcLossInt / 1000, 2, TriState.True, TriState.False, TriState.UseDefault) + " dB"
                End If
            End If
        End If

        If My.Settings.LossMode = "Splice" Then 'Mark with graph lines and display the points used for the calculation
            OTDR_Graph.GraphPane.CurveList("SpliceCurve1").IsVisible = True
            OTDR_Graph.GraphPane.CurveList("SpliceCurve2").IsVisible = True
            Dim ci1 As CurveItem
            Dim ci2 As CurveItem
            ' Moves both splice curves to the front of CurveList with SpliceCurve1 first. Nothing
            ' moves if it is already first.
            If OTDR_Graph.GraphPane.CurveList(0).Label.Text = "SpliceCurve1" Then

            Else
                ci1 = OTDR_Graph.GraphPane.CurveList("SpliceCurve1")
                ci2 = OTDR_Graph.GraphPane.CurveList("SpliceCurve2")
                OTDR_Graph.GraphPane.CurveList.Remove(OTDR_Graph.GraphPane.CurveList("SpliceCurve1"))
                OTDR_Graph.GraphPane.CurveList.Remove(OTDR_Graph.GraphPane.CurveList("SpliceCurve2"))
                OTDR_Graph.GraphPane.CurveList.Insert(0, ci2)
                OTDR_Graph.GraphPane.CurveList.Insert(0, ci1)

            End If
            Dim J As Short
            Dim I As Short
            Dim ZPlace As Short
            For J = 0 To SpliceZone - 1
                Try
                    ' Uses Activeindex rather than CursorIndex. SpliceCurve1 must already hold
                    ' SpliceZone points, and any index error returns N/A.
                    OTDR_Graph.GraphPane.CurveList("SpliceCurve1").Points(J).X = ThisCurve.Points(Activeindex - J).X
                    OTDR_Graph.GraphPane.CurveList("SpliceCurve1").Points(J).Y = ThisCurve.Points(Activeindex - J).Y
                Catch ex As Exception
                    SpliceLoss = "N/A"
                    Exit Function
                End Try
            Next
            For I = 0 To SpliceZone2 - 1
                ZPlace = Activeindex + I + SpliceDeadZone + 1
                ' Points past the end repeat the last trace point, so SpliceCurve2 always gets
                ' SpliceZone2 points.
                If ZPlace >= ThisCurve.Points.Count - 1 Then
                    ZPlace = ThisCurve.Points.Count - 1
                End If
                OTDR_Graph.GraphPane.CurveList("SpliceCurve2").Points(I).X = ThisCurve.Points(ZPlace).X
                OTDR_Graph.GraphPane.CurveList("SpliceCurve2").Points(I).Y = ThisCurve.Points(ZPlace).Y

            Next
            ScaleLSAPointMarkers()

        End If

        If My.Settings.LossMode = "LSA" Then


            Try
                OTDR_Graph.GraphPane.CurveList("LSACurve1").IsVisible = True
                OTDR_Graph.GraphPane.CurveList("LSACurve2").IsVisible = True
                Dim ci1 As CurveItem
                Dim ci2 As CurveItem
                If OTDR_Graph.GraphPane.CurveList(0).Label.Text = "LSACurve1" Then

                Else
                    ci1 = OTDR_Graph.GraphPane.CurveList("LSACurve1")
                    ci2 = OTDR_Graph.GraphPane.CurveList("LSACurve2")
                    OTDR_Graph.GraphPane.CurveList.Remove(OTDR_Graph.GraphPane.CurveList("LSACurve1"))
                    OTDR_Graph.GraphPane.CurveList.Remove(OTDR_Graph.GraphPane.CurveList("LSACurve2"))
                    OTDR_Graph.GraphPane.CurveList.Insert(0, ci2)
                    OTDR_Graph.GraphPane.CurveList.Insert(0, ci1)

                End If
                Dim Cindex As Integer
                Dim TempList As New ZedGraph.PointPairList 'used to track points in the two zones to run regression
                Dim LinearFit As ZedGraph.PointPairList ' used to store linear function formed by two zones
                Dim Place As Integer
                For Cindex = 0 To SpliceZone - 1
                    Place = Activeindex - Cindex
                    If Place >= 0 Then TempList.Add(ThisCurve.Points(Place).X, ThisCurve.Points(Place).Y)
                Next

                LinearFit = TempList.LinearRegression(TempList, TempList.Count)
                OTDR_Graph.GraphPane.CurveList("LSACurve1").Points = LinearFit
                TempList.Clear()
                For Cindex = 0 To SpliceZone2 - 1
                    Place = Activeindex + SpliceDeadZone + Cindex
                    If Place <= ThisCurve.Points.Count - 1 Then TempList.Add(ThisCurve.Points(Place).X, ThisCurve.Points(Place).Y)
                Next

                LinearFit = TempList.LinearRegression(TempList, SpliceDeadZone + SpliceZone2 - 1, ThisCurve.Points(Activeindex).X, TempList.Item(TempList.Count - 1).X)

                OTDR_Graph.GraphPane.CurveList("LSACurve2").Points = LinearFit
                ScaleLSAPointMarkers()
                OTDR_Graph.GraphPane.CurveList("LSACurve1").IsVisible = True
                OTDR_Graph.GraphPane.CurveList("LSACurve2").IsVisible = True
            Catch
                OTDR_Graph.GraphPane.CurveList("LSACurve1").IsVisible = False
                OTDR_Graph.GraphPane.CurveList("LSACurve2").IsVisible = False
                LSALineEndMarker1.IsVisible = False
                LSALineEndMarker2.IsVisible = False
                LSALineEndMarker3.IsVisible = False


            End Try

        End If
    End Function

    'This method sums the absolute deviations of 8 points of the incoming fibre from their mean value.
    'This is separate from the slopeDifferential calculation and has to be applied at points before both splices to allow proper
    'filtering of nonsplice points
    'Inputs: MyCurve- The trace being iterated on
    '        ThisPoint- The point index on which to center slope analysis
    '        NoiseThreshDivider- The divider applied to the summed deviation
    'Returns: The summed deviation divided by the given divider.
    Public Function MeanDeviation(ByRef MyCurve As CurveItem, ByRef ThisPoint As Integer, ByRef NoiseThreshDivider As Single) As Single
        Dim SlopeContainer As Single = 0
        Dim NoiseThresh As Single
        Dim Index As Integer = 0
        Dim SlopeSum As Single = 0
        Dim Slope As Double
        ' Requires ThisPoint >= 7, since it reads the eight points ThisPoint - 7 through
        ' ThisPoint. Example: Y values 0,1,0,1,0,1,0,1 give mean 0.5 and a summed deviation of 4.
        For Index = 0 To 7
            SlopeSum = SlopeSum + MyCurve.Points(ThisPoint - Index).Y
        Next
        Slope = SlopeSum / 8 ' the mean of the segment
        For Index = 0 To 7
            SlopeContainer = SlopeContainer + Math.Abs(MyCurve.Points(ThisPoint - Index).Y - Slope)
        Next

        ' Ensures that small fluctuations that are not splices are not picked up.
        NoiseThresh = SlopeContainer / NoiseThreshDivider
        Return NoiseThresh
    End Function
    'This method calculates the maximum absolute deviation from the mean slope of the starting point in the given trace.
    'Returns the point deviation from the incoming slope for the given point in the provided trace.  I assume that incoming slope is a reasonable estimate of propagation loss before the splice in question
    Public Function PointDeviation(ByRef MyCurve As CurveItem, ByVal ThisPoint As Integer) As Single
        Dim PDev As Double
        Dim PointTests(4) As Double
        PDev = 0
        ' Needs 8 points after ThisPoint. Otherwise the function falls through and returns 0.
        If ThisPoint + 8 <= MyCurve.Points.Count - 1 Then
            PointTests(0) = MyCurve(ThisPoint + 4).Y - MyCurve(ThisPoint).Y
            PointTests(1) = MyCurve(ThisPoint + 5).Y - MyCurve(ThisPoint).Y
            PointTests(2) = MyCurve(ThisPoint + 6).Y - MyCurve(ThisPoint).Y
            PointTests(3) = MyCurve(ThisPoint + 7).Y - MyCurve(ThisPoint).Y
            PointTests(4) = MyCurve(ThisPoint + 8).Y - MyCurve(ThisPoint).Y

            ' Keeps the signed difference with the largest magnitude. Example: differences -0.2,
            ' 0.5, -0.7 give -0.7.
            For Index2 As Integer = 0 To 4
                If Math.Abs(PointTests(Index2)) > Math.Abs(PDev) Then
                    PDev = PointTests(Index2)
                End If
            Next
            Return PDev
        End If
    End Function

    'This slope checks that there is a loss with high rate of change (derivative) on the left side, and that the slope flattens after the point
    'returns difference between before and after slopes
    Public Function SlopeDifferential(ByRef MyCurve As CurveItem, ByRef ThisPoint As Integer) As Single
        SlopeDifferential = 0
        If ThisPoint + 8 <= MyCurve.Points.Count - 1 Then
            ' Drop over the previous 8 points minus drop over the next 8. Requires ThisPoint >= 8.
            ' Example: Y -10, -11, -11.2 at -8, 0, +8 gives 1 - 0.2 = 0.8.
            SlopeDifferential = MyCurve.Points(ThisPoint - 8).Y - MyCurve(ThisPoint).Y - (MyCurve(ThisPoint).Y - MyCurve.Points(ThisPoint + 8).Y)

        End If
    End Function


    Public Sub ScopeImage_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ScopeImage.MouseClick
        If PrimaryTrace Is Nothing Then Exit Sub

        If PrimaryTrace.Node.Name Is Nothing Then Exit Sub
        If e.Button = MouseButtons.Left Then
            ' The extension test ignores case. The warning does not stop the image selection that
            ' follows.
            If IO.Path.GetExtension(PrimaryTrace.Node.Name).ToUpper = ".SOR" Then
                MessageBox.Show("Linkage of scope image to Telcordia SOR format file is not permanent.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            SelectScopeImage()

        End If
    End Sub

End Class
