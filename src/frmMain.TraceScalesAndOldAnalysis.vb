' Looks up OTDR acquisition constants, routes key presses to the trace graph, lets the overview
' map move the A or B cursor, and scans the primary trace for events. MyGetBSL,
' MyGetKmPerPointOVXA and MyGetKmPerPoint are pure lookups from setting strings to a reference
' string or a kilometre spacing per sample. Pressing a mouse button on OTDR_Map snaps the active
' cursor, zooms and enables ScrollTimer2, whose ticks keep moving that cursor to the mouse
' position until the button is released. AnalyzeTrace_OLD must set MyCurveForAnalysis before
' Avg8Points runs, because both read that shared curve, and it shares the event counters and
' PrimaryTrace.EventTable with MarkEvent_OLD and SpliceLoss.
Option Explicit On

Imports System.Threading
Imports System.Drawing.Printing
Imports ZedGraph

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


#Region "OTDR Vars"

#End Region

#Region "OTDR Analysis Functions"

    ''' <summary>
    ''' Picks a pulse-width group from either its name or its ns value, then matches the wavelength
    ''' after converting it to Double, so "1550" and "1550.0" both match. An unknown pulse width
    ''' returns "0". A known pulse width with an unlisted wavelength leaves the String result
    ''' unassigned, so the function returns Nothing. Example: Wavelength "1550" with PulseWidth
    ''' "100ns" takes the Medium group and returns "62".
    ''' </summary>
    Public Function MyGetBSL(ByVal Wavelength As String, ByVal PulseWidth As String) As String

        ' The four groups differ by fixed steps for each wavelength: Medium is 7 below Short, Long
        ' is 10 below Medium and Extended is 10 below Long, so 850 gives 55, 48, 38 and 28.
        If PulseWidth = "Short" Or PulseWidth = "5ns" Or PulseWidth = "10ns" Or PulseWidth = "30ns" Then
            ' CType throws if the wavelength text does not convert to a number. There is no Try
            ' here, so the exception goes to the caller.
            If CType(Wavelength, Double) = 850 Then
                MyGetBSL = "55"
            ElseIf CType(Wavelength, Double) = 1300 Then
                MyGetBSL = "63"
            ElseIf CType(Wavelength, Double) = 1310 Then
                MyGetBSL = "64"
            ElseIf CType(Wavelength, Double) = 1490 Then
                MyGetBSL = "68"
            ElseIf CType(Wavelength, Double) = 1550 Then
                MyGetBSL = "69"
            ElseIf CType(Wavelength, Double) = 1625 Then
                MyGetBSL = "70"
            ElseIf CType(Wavelength, Double) = 1471 Then
                ' In every group, 1471, 1491 and 1511 share the 1490 value, 1531, 1551 and 1571
                ' share the 1550 value, and 1591 and 1611 share the 1625 value.
                MyGetBSL = "68"
            ElseIf CType(Wavelength, Double) = 1491 Then
                MyGetBSL = "68"
            ElseIf CType(Wavelength, Double) = 1511 Then
                MyGetBSL = "68"
            ElseIf CType(Wavelength, Double) = 1531 Then
                MyGetBSL = "69"
            ElseIf CType(Wavelength, Double) = 1551 Then
                MyGetBSL = "69"
            ElseIf CType(Wavelength, Double) = 1571 Then
                MyGetBSL = "69"
            ElseIf CType(Wavelength, Double) = 1591 Then
                MyGetBSL = "70"
            ElseIf CType(Wavelength, Double) = 1611 Then
                MyGetBSL = "70"
            End If
        ElseIf PulseWidth = "Medium" Or PulseWidth = "100ns" Or PulseWidth = "300ns" Then
            If CType(Wavelength, Double) = 850 Then
                MyGetBSL = "48"
            ElseIf CType(Wavelength, Double) = 1300 Then
                MyGetBSL = "56"
            ElseIf CType(Wavelength, Double) = 1310 Then
                MyGetBSL = "57"
            ElseIf CType(Wavelength, Double) = 1490 Then
                MyGetBSL = "61"
            ElseIf CType(Wavelength, Double) = 1550 Then
                MyGetBSL = "62"
            ElseIf CType(Wavelength, Double) = 1625 Then
                MyGetBSL = "63"
            ElseIf CType(Wavelength, Double) = 1471 Then
                MyGetBSL = "61"
            ElseIf CType(Wavelength, Double) = 1491 Then
                MyGetBSL = "61"
            ElseIf CType(Wavelength, Double) = 1511 Then
                MyGetBSL = "61"
            ElseIf CType(Wavelength, Double) = 1531 Then
                MyGetBSL = "62"
            ElseIf CType(Wavelength, Double) = 1551 Then
                MyGetBSL = "62"
            ElseIf CType(Wavelength, Double) = 1571 Then
                MyGetBSL = "62"
            ElseIf CType(Wavelength, Double) = 1591 Then
                MyGetBSL = "63"
            ElseIf CType(Wavelength, Double) = 1611 Then
                MyGetBSL = "63"
            End If
        ElseIf PulseWidth = "Long" Or PulseWidth = "1000ns" Or PulseWidth = "3000ns" Then
            If CType(Wavelength, Double) = 850 Then
                MyGetBSL = "38"
            ElseIf CType(Wavelength, Double) = 1300 Then
                MyGetBSL = "46"
            ElseIf CType(Wavelength, Double) = 1310 Then
                MyGetBSL = "47"
            ElseIf CType(Wavelength, Double) = 1490 Then
                MyGetBSL = "51"
            ElseIf CType(Wavelength, Double) = 1550 Then
                MyGetBSL = "52"
            ElseIf CType(Wavelength, Double) = 1625 Then
                MyGetBSL = "53"
            ElseIf CType(Wavelength, Double) = 1471 Then
                MyGetBSL = "51"
            ElseIf CType(Wavelength, Double) = 1491 Then
                MyGetBSL = "51"
            ElseIf CType(Wavelength, Double) = 1511 Then
                MyGetBSL = "51"
            ElseIf CType(Wavelength, Double) = 1531 Then
                MyGetBSL = "52"
            ElseIf CType(Wavelength, Double) = 1551 Then
                MyGetBSL = "52"
            ElseIf CType(Wavelength, Double) = 1571 Then
                MyGetBSL = "52"
            ElseIf CType(Wavelength, Double) = 1591 Then
                MyGetBSL = "53"
            ElseIf CType(Wavelength, Double) = 1611 Then
                MyGetBSL = "53"
            End If
        ElseIf PulseWidth = "Extended" Or PulseWidth = "10000ns" Or PulseWidth = "20000ns" Then
            If CType(Wavelength, Double) = 850 Then
                MyGetBSL = "28"
            ElseIf CType(Wavelength, Double) = 1300 Then
                MyGetBSL = "36"
            ElseIf CType(Wavelength, Double) = 1310 Then
                MyGetBSL = "37"
            ElseIf CType(Wavelength, Double) = 1490 Then
                MyGetBSL = "41"
            ElseIf CType(Wavelength, Double) = 1550 Then
                MyGetBSL = "42"
            ElseIf CType(Wavelength, Double) = 1625 Then
                MyGetBSL = "43"
            ElseIf CType(Wavelength, Double) = 1471 Then
                MyGetBSL = "41"
            ElseIf CType(Wavelength, Double) = 1491 Then
                MyGetBSL = "41"
            ElseIf CType(Wavelength, Double) = 1511 Then
                MyGetBSL = "41"
            ElseIf CType(Wavelength, Double) = 1531 Then
                MyGetBSL = "42"
            ElseIf CType(Wavelength, Double) = 1551 Then
                MyGetBSL = "42"
            ElseIf CType(Wavelength, Double) = 1571 Then
                MyGetBSL = "42"
            ElseIf CType(Wavelength, Double) = 1591 Then
                MyGetBSL = "43"
            ElseIf CType(Wavelength, Double) = 1611 Then
                MyGetBSL = "43"
            End If
        Else
            ' Reached only when the pulse width matches no group. The wavelength is then never
            ' converted, so a non-numeric wavelength does not throw here.
            MyGetBSL = "0"
        End If
    End Function

    'below function modified 112408
    Public Function MyGetKmPerPointOVXA(ByVal Range As String, ByVal Resolution As String) As Double
        ' The zero default is what an unlisted Range returns. Each range is accepted both as a
        ' bare number and with a "km" suffix, and both forms give the same spacing.
        MyGetKmPerPointOVXA = 0.0

        Try

            Select Case Range
                Case "1"
                    MyGetKmPerPointOVXA = 0.000125
                Case "1km"
                    MyGetKmPerPointOVXA = 0.000125
                ' The 250m, 500m, 1km and 250km settings return 0.000125 whatever the Resolution.
                Case "250m", "500m"
                    MyGetKmPerPointOVXA = 0.000125
                Case "250km"
                    MyGetKmPerPointOVXA = 0.000125
                Case "4"
                    ' Only the exact text "High" selects the finer spacing. Any other Resolution,
                    ' including an empty one, takes the coarser value.
                    If Resolution = "High" Then
                        MyGetKmPerPointOVXA = 0.000125
                    Else
                        MyGetKmPerPointOVXA = 0.0005
                    End If
                Case "4km"
                    If Resolution = "High" Then
                        MyGetKmPerPointOVXA = 0.000125
                    Else
                        MyGetKmPerPointOVXA = 0.0005
                    End If
                ' At 16 km, "High" still gives 0.000125, the same as 4 km. High resolution
                ' coarsens only at 64 and 256.
                Case "16"
                    If Resolution = "High" Then
                        MyGetKmPerPointOVXA = 0.000125
                    Else
                        MyGetKmPerPointOVXA = 0.001
                    End If
                Case "16km"
                    If Resolution = "High" Then
                        MyGetKmPerPointOVXA = 0.000125
                    Else
                        MyGetKmPerPointOVXA = 0.001
                    End If
                Case "64"
                    If Resolution = "High" Then
                        MyGetKmPerPointOVXA = 0.004
                    Else
                        MyGetKmPerPointOVXA = 0.012
                    End If
                Case "64km"
                    If Resolution = "High" Then
                        MyGetKmPerPointOVXA = 0.004
                    Else
                        MyGetKmPerPointOVXA = 0.012
                    End If
                Case "256"
                    If Resolution = "High" Then
                        ' Example: "256km" with a Resolution other than "High" gives 0.032 km per
                        ' point, which is 8000 points across 256 km.
                        MyGetKmPerPointOVXA = 0.008
                    Else
                        MyGetKmPerPointOVXA = 0.032
                    End If
                Case "256km"
                    If Resolution = "High" Then
                        MyGetKmPerPointOVXA = 0.008
                    Else
                        MyGetKmPerPointOVXA = 0.032
                    End If
            End Select
        Catch ex As Exception
            MessageBox.Show("test", "test", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Function

    'This routine returns the kilometers per point value based on the current 
    'pulse width and range values. Extended is a special case for the MTS 6000 
    'DO NOT USE FOR OVXA
    Public Function MyGetKmPerPoint(ByVal PulseWidth As String, ByVal Range As String) As Single
        ' Each step up in pulse width multiplies the spacing by 4. A Range of exactly "Short"
        ' gives a quarter of the value that any other Range gives. Example: "Long" with Range
        ' "Long" gives 0.016, and with Range "Short" gives 0.004. An unmatched pulse width leaves
        ' the Single result at 0.
        Select Case PulseWidth
            Case "Short"
                If Range = "Short" Then
                    MyGetKmPerPoint = 0.00025
                Else
                    MyGetKmPerPoint = 0.001
                End If
            Case "Medium"
                If Range = "Short" Then
                    MyGetKmPerPoint = 0.001
                Else
                    MyGetKmPerPoint = 0.004
                End If
            Case "Long"
                If Range = "Short" Then
                    MyGetKmPerPoint = 0.004
                Else
                    MyGetKmPerPoint = 0.016
                End If
            Case "Extended"
                If Range = "Short" Then
                    MyGetKmPerPoint = 0.016
                Else
                    MyGetKmPerPoint = 0.064
                End If

        End Select
    End Function

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        ' The values &H100 to &H103 are the Win32 key-down, key-up, char and dead-char messages.
        ' While the trace graph has focus, these go to its key handler and are reported as
        ' handled, so the form does not act on them. Other messages go to the base handler.
        If (msg.Msg = &H100 Or msg.Msg = &H101 Or msg.Msg = &H102 Or msg.Msg = &H103) AndAlso OTDR_Graph.Focused Then
            ' keyData carries the modifier flags, and all four message kinds reach the same
            ' KeyDown handler, so the handler cannot tell which kind arrived.
            OTDR_Graph_KeyDown(New KeyEventArgs(keyData))
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

#End Region

#Region "OTDR Trace Scroll Decay Procedure"

    ''' <summary>
    ''' The Boolean result is never assigned, so it is False. Only the left button acts. It also
    ''' sets zg2MouseDown and starts ScrollTimer2, so the cursor keeps following the mouse until
    ''' OTDR_Map_MouseUpEvent stops the timer.
    ''' </summary>
    Public Function OTDR_Map_MouseDownEvent(ByVal zgControl As ZedGraphControl, ByVal e As MouseEventArgs) As Boolean Handles OTDR_Map.MouseDownEvent

        Dim MyState As Single
        Dim CurveToRebuild As CurveItem

        ' With no traces loaded, there is no primary curve to read, so the handler returns at
        ' once.
        If LoadedTraces.Count = 0 Then
            Exit Function
        End If

        zg2MouseDown = True
        ' Curves in the graph pane are looked up by the primary trace's file path.
        CurveToRebuild = OTDR_Graph.GraphPane.CurveList(PrimaryTrace.FilePath)

        Dim point As PointF
        Dim pOffset As Single
        Select Case e.Button
            Case MouseButtons.Left
                point = New PointF(e.X, e.Y)
                pOffset = CType(CurveToRebuild.Points(CInt(Aindex)), PointPairBase).X
                pOffset = CType(CurveToRebuild.Points(CInt(Bindex)), PointPairBase).X

                ' Converts the click's pixel position into an x-axis value in MyState, which
                ' SnapIndex turns into a point index for the cursor that AActive selects.
                OTDR_Map.GraphPane.ReverseTransform(point, MyState, Nothing)

                If AActive Then
                    Aindex = SnapIndex("A", MyState)
                    ' Activeindex always follows whichever cursor has just moved, so later code
                    ' can act on the active cursor without checking AActive.
                    Activeindex = Aindex
                Else
                    Bindex = SnapIndex("B", MyState)
                    Activeindex = Bindex
                End If
                ' DoZoom runs after the index changes, so the zoom centres on the new cursor
                ' position. Both controls are then redrawn.
                DoZoom()
                OTDR_Graph.Invalidate()
                OTDR_Map.Invalidate()
                ScrollTimer2.Enabled = True
        End Select
    End Function

    Public Function OTDR_Map_MouseUpEvent(ByVal zgControl As ZedGraph.ZedGraphControl, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean Handles OTDR_Map.MouseUpEvent
        ' Any button release stops the timer, which ends the continuous tracking that the
        ' left-button press began.
        ScrollTimer2.Enabled = False
    End Function

    ''' <summary>
    ''' Repeats the mouse-down cursor update on each tick, using the live cursor position. The
    ''' cursor therefore keeps tracking even when no mouse-move events arrive. The timer is enabled
    ''' only after mouse-down has checked that traces are loaded.
    ''' </summary>
    Public Sub ScrollTimer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ScrollTimer2.Tick
        Dim pOffset As Single

        Dim CurveToRebuild As CurveItem
        CurveToRebuild = OTDR_Graph.GraphPane.CurveList(PrimaryTrace.FilePath)
        pOffset = CType(CurveToRebuild.Points(CInt(Aindex)), PointPairBase).X
        pOffset = CType(CurveToRebuild.Points(CInt(Bindex)), PointPairBase).X

        Dim MyState As Single
        ' Cursor.Position is in screen coordinates. PointToClient converts it to map coordinates,
        ' the same frame as e.X and e.Y in the mouse-down handler.
        OTDR_Map.GraphPane.ReverseTransform(CType(OTDR_Map.PointToClient(Cursor.Position), PointF), MyState, Nothing)
        If AActive Then
            Aindex = SnapIndex("A", MyState)
            Activeindex = Aindex
        Else
            Bindex = SnapIndex("B", MyState)
            Activeindex = Bindex
        End If
        DoZoom()
        OTDR_Graph.Invalidate()
        OTDR_Map.Invalidate()

    End Sub


#End Region

#Region "OTDR Trace Analysis Procedure"

    ''' <summary>
    ''' Walks the primary trace one sample at a time, from twoPointStart to near the end. Reflective
    ''' events are found where a sample four points ahead rises by more than both the local
    ''' deviation and a sensitivity minimum. Splice events are found from bends in the slope 8
    ''' points each side, confirmed by SpliceLoss. Holdoff counters skip samples after each
    ''' detection. The last event is then labelled "End" and a "Link" summary is appended.
    ''' </summary>
    Public Sub AnalyzeTrace_OLD()
        If LoadedTraces.Count = 0 Then
            Return
        End If

        ' Must be assigned first, because Avg8Points and every sample read below use this shared
        ' curve.
        MyCurveForAnalysis = OTDR_Graph.GraphPane.CurveList(PrimaryTrace.FilePath)

        Dim ptr As UInt16
        ptr = CType(PrimaryTrace.ZeroOffset, UInt16)

        Dim Val1, Val2, Val3 As Single
        Dim eventMag As UInt16
        Dim thresh As Single = 0

        Dim onTiming, deviationThresh As Single
        onTiming = 0.0
        eventMag = 0
        Dim MarkerVal As UInt16

        Dim onEventTimer As UInt16

        'i think that the original program added 50% samples
        'to the acceptable splice range. this extends the on/off
        'times. the 12 in the following lines is adjusted to 
        'include those extra samples.
        Dim onOffTime As UInt16 = 12
        ' onOffTime reloads onTimer, the holdoff before rise detection resumes. onOffTimer reloads
        ' offTimer, the holdoff before splice checks resume. The pulse-width case below replaces
        ' both starting values.
        Dim onOffTimer As UInt16 = 12

        'dynamic on/off counter
        Dim onOffMultiplier As UInt16

        Dim onTimer, offTimer, backupOn, backupOff, eventDetect As UInt16

        Dim Difference As Single

        Dim average12pntPrev As Single

        onTimer = 0
        offTimer = 0
        eventDetect = 0
        backupOn = 0
        backupOff = 0

        ' The multiplier stays 1 in this routine. A rise is therefore measured 4 points ahead and
        ' must hold for 3 consecutive points.
        onOffMultiplier = 1

        eventCount = 0
        forcedEndFlag = 0

        ' The scan starts 72 points past ZeroOffset for short-range Short or Extended pulses, and
        ' 32 points past it otherwise. Both offsets keep the 8-sample average and the ptr-8 reads
        ' at or above index 0.
        If PrimaryTrace.PulseWidth = "Short" And PrimaryTrace.Range = "Short" Then
            twoPointStart = CType(PrimaryTrace.ZeroOffset + 72, UInt16)
        ElseIf PrimaryTrace.PulseWidth = "Extended" And PrimaryTrace.Range = "Short" Then
            twoPointStart = CType(PrimaryTrace.ZeroOffset + 72, UInt16)
        Else
            twoPointStart = CType(PrimaryTrace.ZeroOffset + 32, UInt16)
        End If

        ptr = twoPointStart
        ' A pulse width not listed here keeps 12 and 12. Example: Long with Range "Short" gives
        ' onOffTime 8×4=32 and onOffTimer 14×4=56.
        Select Case PrimaryTrace.PulseWidth
            Case "Short"
                onOffTime = 6
                onOffTimer = 12
            Case "Medium"
                onOffTime = 6
                onOffTimer = 12
            Case "Long"
                onOffTime = 8
                onOffTimer = 14
            Case "Extended"
                onOffTime = 16
                onOffTimer = 24
        End Select
        ' A Short range has a quarter of the usual spacing in MyGetKmPerPoint, so the ×4 keeps the
        ' holdoff distance the same. For Medium, 6×0.004 km and 24×0.001 km are both 0.024 km.
        If PrimaryTrace.Range = "Short" Then
            onOffTime *= 4
            onOffTimer *= 4
        End If
        ' Starting with both timers loaded skips the first samples after twoPointStart before any
        ' detection begins.
        onTimer = onOffTime
        offTimer = onOffTimer

        ' Primes the 8-point average ending at the start sample. AvgDeviationF takes it converted
        ' to UInt32, which rounds it to a whole number.
        average12pntPrev = Avg8Points(ptr)

        Do
            'This init prevents double detect on high level events
            Val1 = CType(MyCurveForAnalysis.Points(ptr), PointPairBase).Y
            ' After four consecutive samples above 30, the pointer is advanced past the whole
            ' saturated run, and the average is recomputed at each step. All counters are then
            ' reset, so one saturated pulse is not detected again sample by sample. MarkerVal
            ' takes lastEvent.
            If Val1 > 30 Then
                eventDetect += 1
                If (eventDetect = 4) Then
                    MarkerVal = lastEvent
                    While Val1 >= 30
                        ptr += 1
                        average12pntPrev = Avg8Points(ptr)
                        Val1 = CType(MyCurveForAnalysis.Points(ptr), PointPairBase).Y
                    End While
                    onTimer = onOffTime
                    offTimer = onOffTimer
                    satReflectFlag = 1
                    eventDetect = 0
                    onEventTimer = 0
                    backupOn = 0
                    backupOff = 0
                End If
            Else
                ' Any sample at or below 30 restarts the count, so the four samples above 30 must
                ' be consecutive.
                eventDetect = 0
            End If

            'populate deviation array, store in f
            deviationThresh = AvgDeviationF(ptr, CType(average12pntPrev, UInt32))

            'if we are looking for on event deviation counts then start it, 
            'otherwise look for the next value to change  
            If (onTimer = 0) Then

                'see if we are still looking for the event
                Val1 = CType(MyCurveForAnalysis.Points(ptr), PointPairBase).Y
                ' A zero sample reloads both holdoffs, so detection waits again before resuming.
                If Val1 = 0 Then
                    onTimer = onOffTime
                    offTimer = onOffTimer
                    onEventTimer = CType(backupOn = backupOff = eventMag = 0, UInt16)
                Else

                    'get the next point after the on event multiplier and subtract it from 
                    'the current
                    Val2 = CType(MyCurveForAnalysis.Points(CInt(ptr + (4 * onOffMultiplier))), PointPairBase).Y
                    ' The flag records whether the look-ahead sample is at or above 30, and it is
                    ' passed to MarkEvent_OLD as the saturation argument.
                    If Val2 >= 30 Then
                        satReflectFlag = 1
                    Else
                        satReflectFlag = 0
                    End If
                    Val3 = CType(MyCurveForAnalysis.Points(ptr), PointPairBase).Y

                    If Val2 > Val3 Then

                        Difference = Val2 - Val3

                        ' The rise must beat both the local deviation threshold and a fixed
                        ' minimum: 1 for Low, 0.5 for Medium and 0.2 for High. Example: a rise of
                        ' 0.6 with deviationThresh 0.4 qualifies on Medium and High but not Low.
                        ' Any other sensitivity text never qualifies.
                        If Difference > deviationThresh And ((EventSensitivity = "Low" And Difference > 1) Or (EventSensitivity = "Medium" And Difference > 0.5) Or (EventSensitivity = "High" And Difference > 0.2)) Then

                            If Difference > eventMag Then
                                ' eventMag is UInt16, so the stored peak is rounded to a whole
                                ' number, and later comparisons use that rounded value. Example:
                                ' 2.6 is stored as 3.
                                eventMag = CType(Difference, UInt16)
                            End If

                            onEventTimer += 1
                            ' On the third consecutive qualifying point, MarkEvent_OLD is called
                            ' with the current ptr as type 0. Both holdoffs are then reloaded.
                            If onEventTimer = (3 * onOffMultiplier) Then

                                'call the mark event function to process this event
                                MarkEvent_OLD(ptr, eventMag, MarkerVal, CType(satReflectFlag, UInt16), 0)

                                eventCount += 1

                                onTimer = onOffTime
                                offTimer = onOffTimer

                                onEventTimer = 0
                                backupOn = 0
                                backupOff = 0
                                eventMag = 0

                            End If
                            ' Every qualifying rise jumps past the splice checks, even before the
                            ' count reaches 3. The counters therefore build only across unbroken
                            ' runs of qualifying points.
                            GoTo nextP
                        End If
                    End If

                    'BEGIN : Fix for Splice Loss No Event getting marked with Reflectance 090306
                    onEventTimer = 0
                    ' Reached whenever the rise does not qualify. Clearing here keeps an earlier
                    ' partial run, and its magnitude, from adding to a later one.
                    eventMag = 0
                    'END : Fix for Splice Loss No Event getting marked with Reflectance 090306

                    If offTimer = 0 Then
                        ' Val1 becomes y[p]−y[p−8] and Val2 becomes y[p]−y[p+8]. Val2 ≥ Val1 means
                        ' the slope after p is at least as steep as the slope before it. Example:
                        ' 10, 9 and 7 give Val1 −1 and Val2 2, so the difference is 3.
                        Val1 = CType(MyCurveForAnalysis.Points(ptr - 8), PointPairBase).Y
                        Val1 = (CType(MyCurveForAnalysis.Points(ptr), PointPairBase).Y) - Val1

                        Val2 = CType(MyCurveForAnalysis.Points(ptr + 8), PointPairBase).Y
                        Val2 = (CType(MyCurveForAnalysis.Points(ptr), PointPairBase).Y) - Val2

                        If Val2 >= Val1 Then
                            Val1 = Val2 - Val1
                            If Val1 > deviationThresh Then
                                backupOff += 1
                                backupOn = 0
                                ' Eight consecutive qualifying points trigger a SpliceLoss call.
                                ' The first space-separated token is read as the loss, and "N/A"
                                ' counts as 0. A parse failure is swallowed, and this pass assigns
                                ' no new value.
                                If backupOff = 8 Then

                                    Dim str As String = SpliceLoss(ptr, True)
                                    Dim spliceValue() As String
                                    Dim spliceLossValue As Single
                                    If str <> "N/A" Then
                                        Try
                                            spliceValue = str.Split(" "c)
                                            spliceLossValue = Single.Parse(spliceValue(0))
                                        Catch ex As Exception

                                        End Try
                                    Else
                                        spliceLossValue = 0.0
                                    End If

                                    ' A loss above 0.5, 0.2 or 0.1 for Low, Medium or High marks a
                                    ' type 1 event. Otherwise backupOff is set to 7, so the next
                                    ' qualifying point retries SpliceLoss at once instead of
                                    ' needing eight more.
                                    If ((EventSensitivity = "Low" And spliceLossValue > 0.5) Or (EventSensitivity = "Medium" And spliceLossValue > 0.2) Or (EventSensitivity = "High" And spliceLossValue > 0.1)) Then
                                        MarkEvent_OLD(ptr, 0, MarkerVal, 0, 1)
                                        eventCount += 1
                                        offTimer = onOffTimer
                                        onEventTimer = 0
                                        backupOn = 0
                                        backupOff = 0
                                        eventMag = 0
                                    Else
                                        backupOff = 7
                                    End If
                                End If
                            Else
                                onEventTimer = CType(backupOn = backupOff = eventMag = 0, UInt16)
                            End If
                        Else
                            backupOff = 0
                            ' The result is y[p+8]−y[p−8], the net rise across the 16-point span.
                            ' Example: 7, 8 and 10 give Val1 1 and Val2 −2, so the result is 3.
                            Val1 -= Val2
                            If Val1 > deviationThresh Then
                                backupOn += 1
                                backupOff = 0
                                If backupOn = 8 Then

                                    Dim str As String = SpliceLoss(ptr, True)
                                    Dim spliceValue() As String
                                    Dim spliceLossValue As Single
                                    If str <> "N/A" Then
                                        Try
                                            spliceValue = str.Split(" "c)
                                            spliceLossValue = Single.Parse(spliceValue(0))
                                        Catch ex As Exception

                                        End Try
                                    Else
                                        spliceLossValue = 0
                                    End If

                                    ' On this side, the loss must be negative, at or below −0.5,
                                    ' −0.2 or −0.1. The event is marked as type 2 with marker 0.
                                    If ((EventSensitivity = "Low" And spliceLossValue <= -0.5) Or (EventSensitivity = "Medium" And spliceLossValue <= -0.2) Or (EventSensitivity = "High" And spliceLossValue <= -0.1)) Then
                                        MarkEvent_OLD(ptr, 0, 0, 0, 2)
                                        eventCount += 1
                                        offTimer = onOffTimer
                                        onEventTimer = CType(backupOn = backupOff = eventMag = 0, UInt16)
                                    End If
                                End If
                            Else
                                onEventTimer = CType(backupOn = backupOff = eventMag = 0, UInt16)
                            End If
                        End If
                    Else
                        ' The splice holdoff counts down only after the rise holdoff has reached
                        ' zero and no rise qualified.
                        offTimer -= 1
                    End If
                End If
            Else
                onTimer -= 1
            End If

nextP:
            ptr += 1
            ' The scan stops 8 points short of 4064−ZeroOffset, which leaves room for the ptr+8
            ' reads. Example: with ZeroOffset 20, it stops once ptr passes 4036. The final count
            ' is kept in lastEventCount.
            If ptr > 4064 - PrimaryTrace.ZeroOffset - 8 Then
                lastEventCount = eventCount
                Exit Do
            End If
            average12pntPrev = Avg8Points(ptr)
        Loop

        ' With an empty table, there is no end event to label and no Link row to add.
        If PrimaryTrace.EventTable.Count = 0 Then
            Exit Sub
        End If

        ' If no end event has been chosen, EndEvent is set to the number of table entries.
        If EndEvent = 0 Then
            EndEvent = CType(PrimaryTrace.EventTable.Count, Short)
        End If


        If EndEvent Then
            PrimaryTrace.EventTable(EndEvent).Label_Type = "End"
            If PrimaryTrace.PulseWidth = "Short" And PrimaryTrace.Range = "Short" Then
                twoPointStart = CType(PrimaryTrace.ZeroOffset + 72, UInt16)
            ElseIf PrimaryTrace.PulseWidth = "Extended" And PrimaryTrace.Range = "Short" Then
                twoPointStart = CType(PrimaryTrace.ZeroOffset + 72, UInt16)
            Else
                twoPointStart = CType(PrimaryTrace.ZeroOffset + 32, UInt16)
            End If
            Dim prefix As Single
            Dim temp As EventTableEntry
            temp = New EventTableEntry()
            ' The link loss is the trace level at twoPointStart minus the level at the end event's
            ' index. Example: 25.3 − 12.1 gives "13.20 dB".
            prefix = CType((CType(MyCurveForAnalysis.Points(twoPointStart), PointPairBase).Y - CType(MyCurveForAnalysis.Points(PrimaryTrace.EventTable(EndEvent).Index), PointPairBase).Y), Single)

            temp.Label_Type = "Link"
            temp.Label_Distance = PrimaryTrace.EventTable(EndEvent).Label_Distance
            temp.Label_Splice = "N/A"

            temp.Label_TwoPoint = FormatNumber(prefix, 2) & " dB"
            ' The dB/km figure is taken from index 32 to the end event's index.
            temp.Label_DbPerKm = dBperKmLoss(32, PrimaryTrace.EventTable(EndEvent).Index)
            PrimaryTrace.EventTable.Add(temp)
        End If
    End Sub

    ''' <summary>
    ''' Returns the mean of the 8 samples from accumPtr−7 through accumPtr, and leaves their sum in
    ''' the shared acc8pnt. accumPtr must be at least 7, because the UInt16 start index cannot go
    ''' below zero. Example: samples 33 to 40 that sum to 96 give 12.
    ''' </summary>
    Public Function Avg8Points(ByVal accumPtr As UInt16) As Single
        Dim cnt As UInt16 = 0
        acc8pnt = 0
        For cnt = (accumPtr - 7) To accumPtr
            acc8pnt += CType(MyCurveForAnalysis.Points(cnt), PointPairBase).Y
        Next
        Avg8Points = acc8pnt / 8
    End Function

#End Region

End Class
