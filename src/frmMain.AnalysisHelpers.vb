' Turns points of the analysis curve into rows of the trace's event table and derives loss
' figures, scatter measures and dead zone lengths from the trace settings. A caller passes a curve
' index and an event type to MarkEvent_OLD. It may move that index for trace ends, adjusts the
' shared twoPointStart field, and then runs the loss helpers, which read twoPointStart and
' MyCurveForAnalysis. It then adds a filled EventTableEntry to PrimaryTrace.EventTable. Because
' the helpers depend on twoPointStart, it must hold the reference index before any of them is
' called.
Imports Microsoft.Win32
Imports System.Collections.ObjectModel
Imports CodersLab.Windows.Controls
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Image
Imports ZedGraph
Imports System.Runtime.InteropServices

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form



    ''' <summary>
    ''' Sums the absolute distance of the eight curve points from accumPtr-7 through accumPtr to
    ''' avg8pnt, then scales the sum by EventSensitivity. accumPtr must be at least 7 so the window
    ''' start fits the UInt16 counter. For example, if each point is 1 away, the sum is 8, and the
    ''' result is 16 for Low, 8 for Medium and 2 for High.
    ''' </summary>
    Public Function AvgDeviationF(ByVal accumPtr As UInt16, ByVal avg8pnt As UInt32) As Single
        Dim accum As Single = 0
        Dim i As UInt16
        For i = accumPtr - 7 To accumPtr
            If MyCurveForAnalysis.Points(i).Y > avg8pnt Then
                accum += MyCurveForAnalysis.Points(i).Y - avg8pnt
            Else
                accum += avg8pnt - MyCurveForAnalysis.Points(i).Y
            End If

        Next

        ' Low doubles the deviation and High quarters it, so the same scatter counts as larger or
        ' smaller depending on the sensitivity setting.
        Select Case EventSensitivity
            Case "Low"
                Return accum * 2
            Case "Medium"
                Return accum
            Case "High"
                Return accum / 4
        End Select

    End Function

    ''' <summary>
    ''' Builds one event table row for the curve point at accumPtr: type 0 is a reflection reported
    ''' with its ORL value, 1 is a splice, 2 is a gain and 3 is an end. Pass flags are derived from
    ''' the splice and ORL thresholds.
    ''' </summary>
    Public Sub MarkEvent_OLD(ByVal accumPtr As UInt16, ByVal maxReflection As UInt16, ByVal lastSuperSat As UInt16, ByVal satReflectFlag As UInt16, ByVal type As UInt16)

        Dim ratio As UInt16
        ' Each Range/PulseWidth pair maps to a ratio, and each step up multiplies it by 4.
        ' Short/Short gives 1, Long/Medium gives 16 and Long/Extended gives 256. A pair not listed
        ' leaves the ratio at 0.
        If PrimaryTrace.Range = "Short" And PrimaryTrace.PulseWidth = "Short" Then
            ratio = 1
        ElseIf PrimaryTrace.Range = "Long" And PrimaryTrace.PulseWidth = "Short" Then
            ratio = 4
        ElseIf PrimaryTrace.Range = "Short" And PrimaryTrace.PulseWidth = "Medium" Then
            ratio = 4
        ElseIf PrimaryTrace.Range = "Long" And PrimaryTrace.PulseWidth = "Medium" Then
            ratio = 16
        ElseIf PrimaryTrace.Range = "Short" And PrimaryTrace.PulseWidth = "Long" Then
            ratio = 16
        ElseIf PrimaryTrace.Range = "Long" And PrimaryTrace.PulseWidth = "Long" Then
            ratio = 64
        ElseIf PrimaryTrace.Range = "Short" And PrimaryTrace.PulseWidth = "Extended" Then
            ratio = 64
        ElseIf PrimaryTrace.Range = "Long" And PrimaryTrace.PulseWidth = "Extended" Then
            ratio = 256
        End If


        Dim spliceLossValue As Single = 0
        Dim orlValue As String = ""
        Dim accumPtr2 As UInt16 = 0
        Dim eventTotalAverage As Single = 0.0
        Dim eventDistance As Single = 0.0
        Dim eventDBKM As Single = 0.0
        Dim newEvent As EventTableEntry
        Dim eventpoint As PointPair
        Dim spliceLossText As String
        Dim eventLoss2Pt As Single = 0
        Dim orlPassFlag As Boolean = False
        Dim splicePassFlag As Boolean = False
        Dim passFailFlag As Boolean = True
        ' The point is captured before a type 3 event moves accumPtr, so an end event's distance
        ' column comes from the original index while its losses use the moved one.
        eventpoint = New PointPair(MyCurveForAnalysis.Points(accumPtr))

        If type = 3 Then
            If lastEventCount = 0 Then
                'only mark a trace end if we already have an event in the trace, otherwise this is a post end noise event recorded after the end.
                'This fixes a bug in the example files
                Exit Sub
            End If
            'If forcedEndFlag is not 0 then there was a forced end in this trace, set the trace ending to forcedEndFlag
            If forcedEndFlag <> 0 Then
                ' For an end event, the index used is chosen in priority order: a forced end, then
                ' the last super saturation, then the last event.
                accumPtr = forcedEndFlag
            Else
                If lastSuperSat <> 0 Then
                    accumPtr = lastSuperSat
                Else
                    accumPtr = lastEvent
                End If

            End If
            ' The two-point reference restarts at a fixed offset past ZeroOffset: 72 samples for
            ' Short/Short and Extended/Short, and 32 samples otherwise.
            If PrimaryTrace.PulseWidth = "Short" And PrimaryTrace.Range = "Short" Then
                twoPointStart = PrimaryTrace.ZeroOffset + 72
            ElseIf PrimaryTrace.PulseWidth = "Extended" And PrimaryTrace.Range = "Short" Then
                twoPointStart = PrimaryTrace.ZeroOffset + 72
            Else
                twoPointStart = PrimaryTrace.ZeroOffset + 32
            End If

        End If
        'Only if the event is a super saturation: the twopointstart now is the event x location.
        'Adjust it with the dead zone measurement and the range to reset this to
        'two meters after the event for two point loss calculations.  
        If (lastSuperSat = lastEvent) Then
            If (PrimaryTrace.PulseWidth = "Extended" And PrimaryTrace.Range = "Short") Then
                twoPointStart += 40
            Else
                ' The shift shrinks as the ratio grows. With Long/Medium (ratio 16), twoPointStart
                ' moves by 128 / 16 = 8 samples.
                twoPointStart = CType(twoPointStart + 128 / ratio, UInt16)
            End If

        End If
        ' These helpers read twoPointStart, so they must run after the adjustments above.
        eventLoss2Pt = calcEvent2ptLoss(accumPtr)
        eventDistance = calcEventDistance(accumPtr)
        eventDBKM = calcEventDBKM(accumPtr)

        'compute the splice loss of the event
        spliceLossText = SpliceLoss(accumPtr, True)
        If spliceLossText <> "N/A" Then
            Try
                ' Only the first space-separated token of the splice text is parsed. If parsing
                ' fails, the exception is swallowed and the splice loss stays 0, which counts as
                ' passing.
                Dim spliceValues() As String = spliceLossText.Split(" "c)
                spliceLossValue = Single.Parse(spliceValues(0))
                ' Reaching the threshold sets splicePassFlag, which later makes Pass_Splice False
                ' and clears the overall Pass.
                If spliceLossValue >= PassFailThreshSplice Then
                    passFailFlag = False
                    splicePassFlag = True
                End If
            Catch ex As Exception

            End Try

        End If


        If type = 0 Then
            'Is the event at the end of the trace?
            If MyCurveForAnalysis(accumPtr + 6).Y > 30 Then
                orlValue = "Sat"
            Else
                Dim max As Single
                ' max starts at 0, so if every Y in the 16-sample window is negative, max stays 0.
                For i As Short = 0 To 15 ' to give the window some hysteresis, otherwise at high end pulse Width settings spurious peaks occur in huge noise and the peak at the actual end is not identified
                    If max < MyCurveForAnalysis(accumPtr + i).Y Then
                        max = CType(MyCurveForAnalysis(accumPtr + i).Y, Single)
                    End If
                Next

                'event at end
                Dim deltaZ As Single = CType(max - MyCurveForAnalysis(accumPtr).Y, Single)
                'we want the z to match the y axis min.  
                Dim eventZ As Single = CType(-(PrimaryTrace.BackScatter - (10 * Math.Log10((10 ^ (deltaZ / 5)) - 1))), Single)
                ' An ORL above the threshold sets orlPassFlag, which marks Pass_ORL False and
                ' clears the overall Pass.
                If eventZ > PassFailThreshORL Then
                    passFailFlag = False
                    orlPassFlag = True
                End If
                orlValue = FormatNumber(eventZ, 1) & " dB"
            End If
        End If


        newEvent = New EventTableEntry
        newEvent.Index = eventCount
        newEvent.Distance = eventpoint.X
        newEvent.Label_Distance = FormatNumber(eventpoint.X, 3) & My.Settings.Units
        If splicePassFlag = True Then
            newEvent.Pass_Splice = False
        Else
            newEvent.Pass_Splice = True
        End If
        newEvent.SpliceLoss = spliceLossValue
        newEvent.Label_Splice = spliceLossValue.ToString

        newEvent.TwoPointLoss = eventLoss2Pt
        newEvent.Label_TwoPoint = eventLoss2Pt.ToString


        newEvent.DbPerKmLoss = CType(eventDBKM, Single)
        newEvent.Label_DbPerKm = eventDBKM.ToString
        If orlPassFlag = True Then
            newEvent.Pass_ORL = False
        Else
            newEvent.Pass_ORL = True
        End If
        If passFailFlag = True Then
            newEvent.Pass = True
        Else
            newEvent.Pass = False
        End If

        ' A type outside 0 to 3 leaves Label_Type unset.
        If type = 0 Then
            newEvent.Label_Type = orlValue
        ElseIf type = 1 Then
            newEvent.Label_Type = "Splice"
        ElseIf type = 2 Then
            newEvent.Label_Type = "Gain"
        ElseIf type = 3 Then
            newEvent.Label_Type = "End"
        End If

        PrimaryTrace.EventTable.Add(newEvent, Nothing, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' The loss is the curve level at twoPointStart minus the level at accumPtr, so a drop after
    ''' the reference gives a positive value.
    ''' </summary>
    Public Function calcEvent2ptLoss(ByVal accumPtr As UInt16) As Single
        Dim tempPt1 As PointPair = MyCurveForAnalysis.Points(twoPointStart)
        Dim tempPt2 As PointPair = MyCurveForAnalysis.Points(accumPtr)
        Dim EventLoss2Pt As Single = CType(tempPt1.Y - tempPt2.Y, Single)

        Return EventLoss2Pt

    End Function

    Public Function calcEventDistance(ByVal accumPtr As UInt16) As Single
        Dim tempPt As PointPair = MyCurveForAnalysis.Points(accumPtr)
        Return CType(tempPt.X, Single)

    End Function

    ''' <summary>
    ''' The loss per distance is taken between twoPointStart and accumPtr. Example: a reference at
    ''' X=1.0, Y=20 and an event at X=3.0, Y=19.2 give 0.8 / 2.0 = 0.4. Equal X values give a Single
    ''' division by zero, which yields infinity or NaN rather than an exception.
    ''' </summary>
    Public Function calcEventDBKM(ByVal accumPtr As UInt16) As Single
        Dim tempPt1 As PointPair = MyCurveForAnalysis.Points(accumPtr)
        Dim tempPt2 As PointPair = MyCurveForAnalysis.Points(twoPointStart)
        Dim kmLoss As Single = CType(tempPt1.X - tempPt2.X, Single)
        Dim dbLoss As Single = CType(tempPt2.Y - tempPt1.Y, Single)
        Dim EventDBKM As Single = CType(dbLoss / kmLoss, Single)
        Return EventDBKM
    End Function

    ''' <summary>
    ''' Returns True only when each Y in the 1-based Collection is strictly greater than the one
    ''' before it. Equal neighbours return False, and a single item returns True. The Y values are
    ''' compared late-bound as Object.
    ''' </summary>
    Public Function CheckUpTrend(ByVal points As Collection) As Boolean
        Dim y As Object = points(1).Y
        For i As Integer = 2 To points.Count
            If CType(points(i).Y, Object) <= y Then
                Return False
            End If
            y = CType(points(i).Y, Object)
        Next

        Return True
    End Function

    ''' <summary>
    ''' The mirror of CheckUpTrend: True only for strictly falling Y values, with an equal pair
    ''' returning False.
    ''' </summary>
    Public Function CheckDownTrend(ByVal points As Collection) As Boolean
        Dim y As Object = points(1).Y
        For i As Integer = 2 To points.Count
            If CType(points(i).Y, Object) >= y Then
                Return False
            End If
            y = CType(points(i).Y, Object)
        Next

        Return True
    End Function

    ''' <summary>
    ''' Averages the absolute steps between consecutive Y values. Example: Y values 1, 3, 2 give
    ''' steps 2 and 1, so the result is 1.5. A single point gives 0 / 0, which is NaN.
    ''' </summary>
    Public Function AverageDeviation(ByVal points As Collection) As Double
        Dim avgDeviation As Double = 0
        For i As Integer = 1 To points.Count - 1
            avgDeviation += Math.Abs(points(i).Y - points(i + 1).Y)
        Next
        avgDeviation /= (points.Count - 1)
        Return avgDeviation
    End Function


    ''' <summary>
    ''' The length is a per-pulse-width base divided by a resolution factor from the range.
    ''' Examples: 16km normal with 100ns gives 20 / 1 = 20, and 1km with 5ns gives 8 / 0.125 = 64.
    ''' At 64km, 30ns gives 10 / 4 = 2.5, which CType rounds to even, giving 2.
    ''' </summary>
    Public Function GetNewInitialDeadzone() As UInt16

        Dim resFactor As Double
        If (PrimaryTrace.Range = "1km" Or PrimaryTrace.Range = "250m" Or PrimaryTrace.Range = "500m" Or PrimaryTrace.Range = "250km") Then
            resFactor = 0.125
        ElseIf PrimaryTrace.Range = "4km" Then
            If (PrimaryTrace.Resolution = "high") Then
                resFactor = 0.125
            Else
                resFactor = 0.5
            End If
        ElseIf PrimaryTrace.Range = "16km" Then
            If (PrimaryTrace.Resolution = "high") Then
                resFactor = 0.125
            Else
                resFactor = 1.0
            End If
        ElseIf PrimaryTrace.Range = "64km" Then
            resFactor = 4.0
        ElseIf PrimaryTrace.Range = "256km" Then
            resFactor = 8.0
        End If

        If PrimaryTrace.PulseWidth = "5ns" Then
            Return CType(8 / resFactor, UInt16)
        ElseIf PrimaryTrace.PulseWidth = "10ns" Then
            Return CType(8 / resFactor, UInt16)
        ElseIf PrimaryTrace.PulseWidth = "30ns" Then
            Return CType(10 / resFactor, UInt16)
        ElseIf PrimaryTrace.PulseWidth = "100ns" Then
            Return CType(20 / resFactor, UInt16)
        ElseIf PrimaryTrace.PulseWidth = "300ns" Then
            Return CType(60 / resFactor, UInt16)
        ElseIf PrimaryTrace.PulseWidth = "1000ns" Then
            Return CType(200 / resFactor, UInt16)
        ElseIf PrimaryTrace.PulseWidth = "3000ns" Then
            Return CType(600 / resFactor, UInt16)
        ElseIf PrimaryTrace.PulseWidth = "10000ns" Then
            Return CType(2000 / resFactor, UInt16)
        ElseIf PrimaryTrace.PulseWidth = "20000ns" Then
            Return CType(4000 / resFactor, UInt16)
        End If

    End Function

    ''' <summary>
    ''' Uses the same range factors and pulse width bases as GetNewInitialDeadzone, so both return
    ''' equal values for the same settings.
    ''' </summary>
    Public Function GetNewReflectionDeadzone() As UInt16

        Dim resFactor As Double
        If (PrimaryTrace.Range = "1km" Or PrimaryTrace.Range = "250m" Or PrimaryTrace.Range = "500m" Or PrimaryTrace.Range = "250km") Then
            resFactor = 0.125
        ElseIf PrimaryTrace.Range = "4km" Then
            If (PrimaryTrace.Resolution = "high") Then
                resFactor = 0.125
            Else
                resFactor = 0.5
            End If
        ElseIf PrimaryTrace.Range = "16km" Then
            If (PrimaryTrace.Resolution = "high") Then
                resFactor = 0.125
            Else
                resFactor = 1.0
            End If
        ElseIf PrimaryTrace.Range = "64km" Then
            resFactor = 4.0
        ElseIf PrimaryTrace.Range = "256km" Then
            resFactor = 8.0
        End If

        If PrimaryTrace.PulseWidth = "5ns" Then
            Return CType(8 / resFactor, UInt16)
        ElseIf PrimaryTrace.PulseWidth = "10ns" Then
            Return CType(8 / resFactor, UInt16)
        ElseIf PrimaryTrace.PulseWidth = "30ns" Then
            Return CType(10 / resFactor, UInt16)
        ElseIf PrimaryTrace.PulseWidth = "100ns" Then
            Return CType(20 / resFactor, UInt16)
        ElseIf PrimaryTrace.PulseWidth = "300ns" Then
            Return CType(60 / resFactor, UInt16)
        ElseIf PrimaryTrace.PulseWidth = "1000ns" Then
            Return CType(200 / resFactor, UInt16)
        ElseIf PrimaryTrace.PulseWidth = "3000ns" Then
            Return CType(600 / resFactor, UInt16)
        ElseIf PrimaryTrace.PulseWidth = "10000ns" Then
            Return CType(2000 / resFactor, UInt16)
        ElseIf PrimaryTrace.PulseWidth = "20000ns" Then
            Return CType(4000 / resFactor, UInt16)

        End If

    End Function

    ''' <summary>
    ''' Also repeats the initial dead zone tables. For example, 256km with 1000ns gives 200 / 8 = 25
    ''' samples.
    ''' </summary>
    Public Function GetNewSpliceDeadzone() As UInt16

        Dim resFactor As Double
        If (PrimaryTrace.Range = "1km" Or PrimaryTrace.Range = "250m" Or PrimaryTrace.Range = "500m" Or PrimaryTrace.Range = "250km") Then
            resFactor = 0.125
        ElseIf PrimaryTrace.Range = "4km" Then
            If (PrimaryTrace.Resolution = "high") Then
                resFactor = 0.125
            Else
                resFactor = 0.5
            End If
        ElseIf PrimaryTrace.Range = "16km" Then
            If (PrimaryTrace.Resolution = "high") Then
                resFactor = 0.125
            Else
                resFactor = 1.0
            End If
        ElseIf PrimaryTrace.Range = "64km" Then
            resFactor = 4.0
        ElseIf PrimaryTrace.Range = "256km" Then
            resFactor = 8.0
        End If

        If PrimaryTrace.PulseWidth = "5ns" Then
            Return CType(8 / resFactor, UInt16)
        ElseIf PrimaryTrace.PulseWidth = "10ns" Then
            Return CType(8 / resFactor, UInt16)
        ElseIf PrimaryTrace.PulseWidth = "30ns" Then
            Return CType(10 / resFactor, UInt16)
        ElseIf PrimaryTrace.PulseWidth = "100ns" Then
            Return CType(20 / resFactor, UInt16)
        ElseIf PrimaryTrace.PulseWidth = "300ns" Then
            Return CType(60 / resFactor, UInt16)
        ElseIf PrimaryTrace.PulseWidth = "1000ns" Then
            Return CType(200 / resFactor, UInt16)
        ElseIf PrimaryTrace.PulseWidth = "3000ns" Then
            Return CType(600 / resFactor, UInt16)
        ElseIf PrimaryTrace.PulseWidth = "10000ns" Then
            Return CType(2000 / resFactor, UInt16)
        ElseIf PrimaryTrace.PulseWidth = "20000ns" Then
            Return CType(4000 / resFactor, UInt16)
        End If

    End Function


End Class
