Partial Public Class frmMain
  Inherits System.Windows.Forms.Form

  'This function examines the trace and identifies events and enters them into
  'the trace's event table  
  Public Sub AnalyzeTrace()

    'Trace Analysis Variables:
    Dim SignificantSlope As Single 'Significant slope used as filter variable when determining patterns
    Dim Threshold As Single 'Threshold of the mean deviation

    'Do not continue if no cursors are present.
    If LoadedTraces.Count = 0 Then Exit Sub

    Dim GainspliceChecker As Object 'Number of consecutive upward slopes required to test for a gainsplice

    'Variables corresponding to trace file properties
    Dim InitialDeadzone As UInt16 = 8

    Dim EventCount As Short = 1 'Counts off the events as they are entered into the event table
    Dim EventType As Short = 0 'Type if event found through pattern-matching

    Dim TraceData As ZedGraph.PointPairList()
    Dim CurrentCurve As ZedGraph.CurveItem


    '====================================================================
    'DEADZONES DEFINED & DETERMINATION OF TRACE ANALYSIS PARAMETERS
    '====================================================================

    'Instantiation of deadzones and deviation multiplier based on initial trace parameters
    Dim ReflectionDeadzone As UInt16 = 8
    Dim WithinReflectionDzone As Short = 0
    Dim SpliceDeadzone As UInt16 = 12
    Dim WithinSpliceDzone As Short = 0

    CurrentCurve = OTDR_Graph.GraphPane.CurveList(PrimaryTrace.FilePath)
    GainspliceChecker = 4
    ' Any earlier end selection is discarded on each run; further down, the end defaults to the
    ' last table entry.
    EndEvent = 0
    ForcedEnd = False

    Dim MarkerRejected As Boolean 'Set by "AddMarkerPoint" when the event was not entered into the table

    Select Case PrimaryTrace.PulseWidth
      Case "Short"
        InitialDeadzone = 32
        ReflectionDeadzone = 6
        SpliceDeadzone = 12
      Case "Medium"
        InitialDeadzone = 32
        ReflectionDeadzone = 6
        SpliceDeadzone = 12
      Case "Long"
        InitialDeadzone = 16
        ReflectionDeadzone = 8
        SpliceDeadzone = 14
      Case "Extended"
        InitialDeadzone = 25
        ReflectionDeadzone = 16
        SpliceDeadzone = 24
      Case Else
        InitialDeadzone = GetNewInitialDeadzone()
        ReflectionDeadzone = GetNewReflectionDeadzone()
        SpliceDeadzone = GetNewSpliceDeadzone()
    End Select

    'Extend deadzones in range short trace
    If PrimaryTrace.Range = "Short" Then
      ' Short range multiplies the initial and reflection deadzones by four and the splice
      ' deadzone by two. For example, Long pulse gives 64, 32 and 28 points.
      InitialDeadzone = InitialDeadzone * 4
      ReflectionDeadzone = ReflectionDeadzone * 4
      SpliceDeadzone = SpliceDeadzone * 2
    End If

    'Assign proper values for detection parameters respective to the event sensitivity chosen
    Select Case EventSensitivity
      Case "High"
        ' On High sensitivity, Long and Extended pulses use a larger slope filter than the
        ' shorter pulses.
        If PrimaryTrace.PulseWidth = "Long" Or PrimaryTrace.PulseWidth = "Extended" Then
          'Resolution needs to be higher on long events to reduce false-positives
          SignificantSlope = 4.0
        Else
          SignificantSlope = 2.0
        End If
        Threshold = 0.1
      Case "Medium"
        SignificantSlope = 1.0
        Threshold = 0.25
      Case "Low"
        SignificantSlope = 0.5
        Threshold = 0.5
    End Select


    'INITIALIZATION PREPARATIONS BEFORE LOOP
    '-----------------------------------------------------------------------

    'Clear other tables
    Call ClearEventList()

    'Initialization of marker point lists 
    ReDim TraceData(2)

    Call EventMarkers(TraceData(0), "EventMarkerType0", ZedGraph.SymbolType.Triangle)
    Call EventMarkers(TraceData(1), "EventMarkerType1", ZedGraph.SymbolType.TriangleDown)
    Call EventMarkers(TraceData(2), "EventMarkerType2", ZedGraph.SymbolType.Diamond)

    'Check to see if proper curve exists on graph
    If CurrentCurve Is Nothing Then
      ' By this point the table has been cleared and the marker lists created, so a missing
      ' curve leaves an empty event table.
      Exit Sub
    End If

    '-------------------------------------------------------------------------
    'TRACE ANALYSIS BEGINS HERE
    '-------------------------------------------------------------------------

    For TracePosition As Integer = InitialDeadzone To CurrentCurve.Points.Count - 5
      Dim MarkedEventIndex As Integer = 0 'Trace position of the event to be entered into the table
      Dim IsGainsplice As Boolean = False

      'Check for deadzones
      If WithinReflectionDzone > 0 Then
        WithinReflectionDzone = WithinReflectionDzone - 1
        If WithinSpliceDzone > 0 Then
          WithinSpliceDzone = WithinSpliceDzone - 1
        End If
      Else
        ' Once the reflection deadzone has run out but the splice deadzone has not, only the
        ' reflection pattern is tested; the splice checks below are skipped.
        If WithinSpliceDzone > 0 Then
          IsGainsplice = True
          WithinSpliceDzone = WithinSpliceDzone - 1
        End If

        'Compute three parameters used to identify events on the trace
        'These are (1) mean deviation, (2) point deviation, and (3) slope differential
        Dim MeanDev As Single = MeanDeviation(CurrentCurve, TracePosition, SignificantSlope)
        Dim PointDev As Single = PointDeviation(CurrentCurve, TracePosition)
        Dim SlopeDiff As Single = SlopeDifferential(CurrentCurve, TracePosition)

        'If mean deviation is at-least x3 the mean deviation and greater than the point deviation threshold, we look for patterns
        'The "eight hour" variable is used to filter a reflection pattern;
        'if after searching eight points and no reflection pattern
        'is observed, then the upward slope pattern is reset.
        'Note that out of these points, if the eighth hour count is equaled then either
        'reflection or fusion is occurring, as they are both identified with consecutive
        'positive slopes
        'The "three hour" variable tests for the three-datapoint pattern for reflections
        If (System.Math.Abs(PointDev) > MeanDev * 3) And (System.Math.Abs(PointDev) > Threshold) Then
          Dim ThreeHourV, NextSlopeUpFlag, EightHourV As Short
          ThreeHourV = 0
          NextSlopeUpFlag = 0
          EightHourV = 0

          'Seeing if pattern meets the requirements for any event type
          'Does this for next eight datapoints
          'j is loop variable
          For J As Short = 0 To 7
            'Modified to see if the slope is abnormally high due to zero data points
            Try
              ' A zero reading, or an index past the last point (which lands in the Catch),
              ' stops the look-ahead and starts both deadzones, so no event is marked from this
              ' position.
              If CurrentCurve.Points(TracePosition + J).Y = 0 Then
                WithinReflectionDzone = ReflectionDeadzone
                WithinSpliceDzone = SpliceDeadzone
                Exit For
              End If
            Catch ex As Exception
              WithinReflectionDzone = ReflectionDeadzone
              WithinSpliceDzone = SpliceDeadzone
              Exit For
            End Try
            Dim NextPointDev As Single = PointDeviation(CurrentCurve, TracePosition + J)
            Dim NextSlopeDifferential As Single = SlopeDifferential(CurrentCurve, TracePosition + J)

            'If point deviation is positive, then it can lead to a possible reflection;
            'reflection pattern check for subsequent positive slope, three times
            If (NextPointDev > Threshold) And (NextPointDev > (MeanDev * 3)) Then
              ' Three consecutive qualifying points make a reflection (type 0), marked three
              ' points after the third one.
              ThreeHourV += 1
              If (ThreeHourV = 3) Then
                MarkedEventIndex = TracePosition + J + 3
                EventType = 0
                GoTo MarkEventWithCode
              End If
            Else
              ThreeHourV = 0
            End If

            'Check if slope differential not high, unity, greater than measurement error, then next slope is down
            'check for gainsplice & fusion splice
            If Not IsGainsplice Then
              If NextSlopeDifferential < (-MeanDev * 0.5) Then
                ' NextSlopeUpFlag counts consecutive falling slope differentials. A type 1 event
                ' needs a fifth falling point, with the flag already at GainspliceChecker (4),
                ' whose point deviation is also falling. It is marked one point back.
                If (NextSlopeUpFlag = GainspliceChecker) Then
                  'If it's the fifth point detected in the local loop and it's dropping, then fusion splice or waterpeak
                  If NextPointDev < (-MeanDev * 0.5) Then
                    'Gainsplice detected in trace... now check for splice
                    MarkedEventIndex = TracePosition + J - 1
                    EventType = 1
                    GoTo MarkEventWithCode
                  Else
                    ' Keeps the flag at GainspliceChecker, so the next falling point is tested
                    ' again.
                    Continue For
                  End If
                Else
                  NextSlopeUpFlag += 1
                End If
              ElseIf (NextSlopeDifferential > MeanDev) And (NextSlopeDifferential > 0.037F) Then
                'If it's not dropping at any point within an eight hour window, then reset
                NextSlopeUpFlag = 0
                If (EightHourV + 1 = 8) Then
                  'If it's rising, then fusion splice or reflection
                  If NextPointDev > MeanDev And NextPointDev >= 0.15 Then
                    MarkedEventIndex = TracePosition + 7
                    EventType = 2
                    GoTo MarkEventWithCode
                  Else
                    EightHourV += 1
                  End If
                Else
                  EightHourV += 1
                End If
              Else
                ' A point that is neither falling nor rising enough resets both pattern
                ' counters.
                NextSlopeUpFlag = 0
                EightHourV = 0
              End If
            End If
          Next

          ' No pattern within eight points moves on to the next position without starting any
          ' deadzone.
          Continue For

MarkEventWithCode:
          'Enter event marker into trace events table && assign event type
          MarkerRejected = False
          ' EventCount starts at 1 and rises only for accepted markers, so the passed count
          ' equals the number of events entered so far.
          AddMarkerPoint(EventType, MarkedEventIndex, EventCount - 1, True, MarkerRejected)
          ' The scan stops once the event table holds 100 rows, whether or not this last marker
          ' was accepted.
          If PrimaryTrace.EventTable.Count >= 100 Then
            Exit For
          End If

          If Not MarkerRejected Then
            'Increment event count;
            'Compensate by resetting detection deadzones to minimum threshold (~6m for long pulse) as false 
            'reflectance events were OTDR marked at previous events' saturation points
            EventCount += 1
            If LastEventSaturatedFlag Then
              ' A saturated previous event widens both deadzones fivefold. For example, with a
              ' Long pulse the reflection deadzone becomes 8 x 5 = 40 points and the splice
              ' deadzone becomes 14 x 5 = 70.
              WithinReflectionDzone = ReflectionDeadzone * 5
              WithinSpliceDzone = SpliceDeadzone * 5
            Else
              WithinReflectionDzone = ReflectionDeadzone
              WithinSpliceDzone = SpliceDeadzone
            End If
            LastEventSaturatedFlag = False
            ' Skips a further ReflectionDeadzone points on top of the loop's own step. The
            ' deadzone counters set above then suppress detection for some points beyond that as
            ' well.
            TracePosition += ReflectionDeadzone
          End If
        End If
      End If
    Next

    'Enter final symbol labeling for end-fiber link here (after saving the APC or other code for loss if necessary)
    If PrimaryTrace.EventTable.Count = 0 Then
      Exit Sub
    End If

    If EndEvent = 0 Then EndEvent = PrimaryTrace.EventTable.Count 'Asssume last detected event is the link end, if not already marked
    Dim GhostLocation As Double
    Dim LinkEnd As Double = 0
    Dim LinkEndEvent As EventTableEntry

    If Not EndEvent = 0 Then
      PrimaryTrace.EventTable(EndEvent).Label_Type = "End"
      ' The ghost is searched for at twice the end distance, within plus or minus 1 percent. For
      ' example, an end at 10 km gives a window of 19.8 to 20.2 km. Only the first match is
      ' labelled.
      LinkEnd = (2 * PrimaryTrace.EventTable(EndEvent).Distance)

      For n As UInt16 = EndEvent To PrimaryTrace.EventTable.Count
        GhostLocation = PrimaryTrace.EventTable(n).Distance
        If GhostLocation > (LinkEnd - (LinkEnd * 0.01)) And GhostLocation < (LinkEnd + (LinkEnd * 0.01)) Then
          PrimaryTrace.EventTable(n).Label_Type = "Ghost"
          Exit For
        End If
      Next


      'Enter final APC/DdB/km calculations into events table here...
      LinkEndEvent = New EventTableEntry

      'Note that depending on pulse and range, the end distance that the APC/DdB/km calculations will stop
      'can range anywhere from 19-72dB before the end point...
      'Important that the numbers are verified before using in a real application
      'This formula is useful for planning purposes in low-loss links, on-site usage
      'requires a two-point insertion loss test

      Dim LossDatapoint As UInt16

      ' The loss is measured from point 72 for a short-range trace with a Short or Extended
      ' pulse, and from point 32 otherwise.
      If PrimaryTrace.PulseWidth = "Short" And PrimaryTrace.Range = "Short" Then
        LossDatapoint = 72
      ElseIf PrimaryTrace.PulseWidth = "Extended" And PrimaryTrace.Range = "Short" Then
        LossDatapoint = 72
      Else
        LossDatapoint = 32
      End If

      Dim DifferenceBetween As Single
      ' Trace level at LossDatapoint minus the level at the end event's index; this is positive
      ' when the trace falls toward the end.
      DifferenceBetween = CurrentCurve.Points(LossDatapoint).Y - (CurrentCurve.Points(PrimaryTrace.EventTable(EndEvent).Index).Y)
      LinkEndEvent.Label_Type = "Link"
      LinkEndEvent.Label_Distance = PrimaryTrace.EventTable(EndEvent).Label_Distance
      LinkEndEvent.Label_Splice = "N/A"
      LinkEndEvent.Label_TwoPoint = FormatNumber(DifferenceBetween, 2) & " dB"
      ' The dB/km span always starts at point 32, whatever LossDatapoint is.
      LinkEndEvent.Label_DbPerKm = dBperKmLoss(32, PrimaryTrace.EventTable(EndEvent).Index)
      ' Appended after all detected events, so the Link row is always the last row in the table.
      PrimaryTrace.EventTable.Add(LinkEndEvent)
    End If

  End Sub

  Public Sub MarkEnd()

  End Sub

End Class
