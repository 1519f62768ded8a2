' Measures one trace event at a sample index and appends it to PrimaryTrace.EventTable, or sets
' CancelEvent and returns without adding anything. It reads samples from the ZedGraph curve keyed
' by PrimaryTrace.FilePath and picks a look-ahead offset from the trace's range and pulse width.
' From these it derives splice loss, two-point loss and dB-per-km loss, and for a reflection
' either saturation or an ORL value. State is shared with the rest of frmMain:
' LastEventSaturatedFlag carries saturation into later calls, EndEvent and ForcedEnd record where
' the fiber end was taken to be, and the table entry at EventNumber supplies the previous event's
' index.
Imports ZedGraph

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' EventType selects the measurement: 0 reflection, 1 splice, 2 gain; 3 to 5 only pick a label.
    ''' CancelEvent is ByRef so the caller can tell that an early Exit Sub left the event table
    ''' unchanged.
    ''' </summary>
    Public Sub AddMarkerPoint(ByVal EventType As Short, ByVal IndexOfEvent As Integer, ByRef EventNumber As Short, Optional ByVal FromAnalyze As Boolean = False, Optional ByRef CancelEvent As Boolean = False)
        '----------SETUP VARIABLES---------------------------------
        Dim m_DbPerKmLoss As String

        'Find the real index based on the index from the event table
        If EventType = 0 And FromAnalyze Then
            ' An index from the analysis is shifted 2 samples for a reflection and 3 for a splice.
            ' An event that ReAddEvent puts back is at its point already, and gain and other types
            ' use the index as passed.
            IndexOfEvent = IndexOfEvent + 2
        ElseIf EventType = 1 And FromAnalyze Then
            IndexOfEvent = IndexOfEvent + 3
        End If

        ' Combined verdict stored as Pass; either the splice or the ORL check can clear it.
        Dim m_PassFail As Boolean = True
        Dim BackscatterValue As UInt16
        Dim m_ReflectivityValue As Single
        ' Separate flags feed Pass_Splice and Pass_ORL, so each failing measurement is visible on
        ' the entry.
        Dim m_SpliceFailFlag As Boolean = False
        Dim m_ORLFailFlag As Boolean = False

        '-----------------------BACKSCATTER VALUE DETERMINATION---------------------
        '----Storing the backscatter value---
        'Set original value
        m_ReflectivityValue = 32 + PrimaryTrace.dBOffset
        Dim EventPoint As PointPair
        ' The curve is looked up by file path, so the primary trace must already be plotted under
        ' that key.
        Dim m_CurveItem As CurveItem = OTDR_Graph.GraphPane.CurveList.Item(PrimaryTrace.FilePath)
        ' The PointPair is copied, so EventPoint keeps the event's distance (X) and level (Y) for
        ' the loss and distance fields.
        EventPoint = New PointPair(m_CurveItem.Points.Item(IndexOfEvent))
        ' The code expects either "N/A" or text whose first space-separated token is a number,
        ' such as "0.347 dB".
        Dim m_SpliceLoss As String = SpliceLoss(IndexOfEvent, True)
        '----END OF Storing the backscatter value---

        Dim m_BackscatterIndex As UInt16
        Dim m_TwoPointLoss As UInt16
        If m_SpliceLoss <> "N/A" Then
            Try
                Dim splitFar As String() = m_SpliceLoss.Split(New Char() {" "c})
                Dim m_LossValue As Double = Double.Parse(splitFar(0))

                ' A loss at or above PassFailThreshSplice fails the splice; if the token does not
                ' parse, the empty Catch leaves the event passing.
                If m_LossValue >= PassFailThreshSplice Then
                    m_PassFail = False
                    m_SpliceFailFlag = True
                End If
            Catch ex As Exception

            End Try
        End If

        Dim PreviousEventIndex As Integer
        ' With no earlier event, the two-point window starts at sample 0 of the trace.
        If EventNumber = 0 Then
            PreviousEventIndex = 0
        Else
            PreviousEventIndex = PrimaryTrace.EventTable(EventNumber).Index
        End If

        '----Short Range----
        If PrimaryTrace.Range = "1km" Then
            m_ReflectivityValue = 36 + PrimaryTrace.dBOffset
            If PrimaryTrace.PulseWidth = "5ns" Then
                m_BackscatterIndex = 30
            ElseIf PrimaryTrace.PulseWidth = "10ns" Then
                m_BackscatterIndex = 40
            ElseIf PrimaryTrace.PulseWidth = "30ns" Then
                m_BackscatterIndex = 50
            ElseIf PrimaryTrace.PulseWidth = "100ns" Then
                m_BackscatterIndex = 110
            End If

        ElseIf PrimaryTrace.Range = "4km" Then
            m_ReflectivityValue = 36 + PrimaryTrace.dBOffset
            If PrimaryTrace.PulseWidth = "30ns" Then
                m_BackscatterIndex = 20
            ElseIf PrimaryTrace.PulseWidth = "100ns" Then
                m_BackscatterIndex = 50
            ElseIf PrimaryTrace.PulseWidth = "300ns" Then
                m_BackscatterIndex = 100
            ElseIf PrimaryTrace.PulseWidth = "1000ns" Then
                m_BackscatterIndex = 220
            End If

        ElseIf PrimaryTrace.Range = "16km" Then
            m_ReflectivityValue = 36 + PrimaryTrace.dBOffset
            If PrimaryTrace.PulseWidth = "100ns" Then
                m_BackscatterIndex = 25
            ElseIf PrimaryTrace.PulseWidth = "300ns" Then
                m_BackscatterIndex = 50
            ElseIf PrimaryTrace.PulseWidth = "1000ns" Then
                m_BackscatterIndex = 115
            ElseIf PrimaryTrace.PulseWidth = "3000ns" Then
                m_BackscatterIndex = 330
            End If

        ElseIf PrimaryTrace.Range = "64km" Then
            m_ReflectivityValue = 36 + PrimaryTrace.dBOffset
            If PrimaryTrace.PulseWidth = "1000ns" Then
                m_BackscatterIndex = 30
            ElseIf PrimaryTrace.PulseWidth = "3000ns" Then
                m_BackscatterIndex = 45
            ElseIf PrimaryTrace.PulseWidth = "10000ns" Then
                m_BackscatterIndex = 90
            ElseIf PrimaryTrace.PulseWidth = "20000ns" Then
                m_BackscatterIndex = 180
            End If

        ElseIf PrimaryTrace.Range = "256km" Then
            m_ReflectivityValue = 36 + PrimaryTrace.dBOffset
            If PrimaryTrace.PulseWidth = "3000ns" Then
                m_BackscatterIndex = 20
            ElseIf PrimaryTrace.PulseWidth = "10000ns" Then
                m_BackscatterIndex = 40
            ElseIf PrimaryTrace.PulseWidth = "20000ns" Then
                m_BackscatterIndex = 70
            End If

        ElseIf PrimaryTrace.PulseWidth = "Extended" And PrimaryTrace.Range = "Short" Then
            m_BackscatterIndex = 72
        Else
            m_BackscatterIndex = 32
        End If
        ' LastEventSaturatedFlag is set further down when an earlier reflection saturated, so the
        ' next event's reference sample moves further out. For example, Short range with Short
        ' pulse: 32 + 128 = 160 samples.
        If LastEventSaturatedFlag = True Then
            If PrimaryTrace.Range = "Short" Then
                If PrimaryTrace.PulseWidth = "Short" Then
                    m_BackscatterIndex = m_BackscatterIndex + 128
                ElseIf PrimaryTrace.PulseWidth = "Medium" Then
                    m_BackscatterIndex = m_BackscatterIndex + 32
                ElseIf PrimaryTrace.PulseWidth = "Long" Then
                    m_BackscatterIndex = m_BackscatterIndex + 8
                ElseIf PrimaryTrace.PulseWidth = "Extended" Then
                    m_BackscatterIndex = m_BackscatterIndex + 40
                End If
            ElseIf PrimaryTrace.Range = "Long" Then
                If PrimaryTrace.PulseWidth = "Short" Then
                    m_BackscatterIndex = m_BackscatterIndex + 32
                ElseIf PrimaryTrace.PulseWidth = "Medium" Then
                    m_BackscatterIndex = m_BackscatterIndex + 8
                ElseIf PrimaryTrace.PulseWidth = "Long" Then
                    m_BackscatterIndex = m_BackscatterIndex + 2
                End If
            End If
        End If
        ' BackscatterValue rises by a factor of four per step of range or pulse. For example,
        ' Range "Long" with "Medium" gives 16, and "64km" gives 64. It only feeds the two-point
        ' sample ratio below.
        If PrimaryTrace.Range = "Short" Then
            If PrimaryTrace.PulseWidth = "Short" Then
                BackscatterValue = 1
            End If
            If PrimaryTrace.PulseWidth = "Medium" Then
                BackscatterValue = 4
            End If
            If PrimaryTrace.PulseWidth = "Long" Then
                BackscatterValue = 16
            End If
            If PrimaryTrace.PulseWidth = "Extended" Then
                BackscatterValue = 64
            End If
        ElseIf PrimaryTrace.Range = "Long" Then
            If PrimaryTrace.PulseWidth = "Short" Then
                BackscatterValue = 4
            End If
            If PrimaryTrace.PulseWidth = "Medium" Then
                BackscatterValue = 16
            End If
            If PrimaryTrace.PulseWidth = "Long" Then
                BackscatterValue = 64
            End If
            If PrimaryTrace.PulseWidth = "Extended" Then
                BackscatterValue = 256
            End If
        ElseIf PrimaryTrace.Range = "1" Then
            BackscatterValue = 1
        ElseIf PrimaryTrace.Range = "1km" Then
            BackscatterValue = 1
        ElseIf PrimaryTrace.Range = "250km" Then
            BackscatterValue = 1
        ElseIf PrimaryTrace.Range = "250m" Then
            BackscatterValue = 1
        ElseIf PrimaryTrace.Range = "500m" Then
            BackscatterValue = 1
        ElseIf PrimaryTrace.Range = "4" Then
            BackscatterValue = 4
        ElseIf PrimaryTrace.Range = "4km" Then
            BackscatterValue = 4
        ElseIf PrimaryTrace.Range = "16" Then
            BackscatterValue = 16
        ElseIf PrimaryTrace.Range = "16km" Then
            BackscatterValue = 16
        ElseIf PrimaryTrace.Range = "64" Then
            BackscatterValue = 64
        ElseIf PrimaryTrace.Range = "64km" Then
            BackscatterValue = 64
        ElseIf PrimaryTrace.Range = "256" Then
            BackscatterValue = 256
        ElseIf PrimaryTrace.Range = "256km" Then
            BackscatterValue = 256
        End If
        '----------------------END OF BACKSCATTER VALUE DETERMINATION----------------

        '----------------------PASS/FAIL AND 2pt LOSS MEASUREMENTs-------------------
        'This adjustment is based on a ratio of 128 ft. = 1 sample data value
        If PrimaryTrace.PulseWidth = "Extended" And PrimaryTrace.Range = "Short" Then
            m_TwoPointLoss = 40
        Else
            ' With 128 ft per sample value, Range "16km" gives 128 / 16 = 8.
            m_TwoPointLoss = 128 / BackscatterValue
        End If
        '----------------------END OF PASS/FAIL AND 2pt LOSS-------------------------
        Try
            ' Two-point loss is the level drop from the reference sample to the event. If the
            ' reference index falls past the curve, the Catch measures from the last point
            ' instead.
            m_DbPerKmLoss = FormatNumber(m_CurveItem.Points(PreviousEventIndex + m_BackscatterIndex).Y - EventPoint.Y, 3) & " dB"
        Catch ex As Exception
            m_DbPerKmLoss = FormatNumber(m_CurveItem.Points(m_CurveItem.NPts - 1).Y - EventPoint.Y, 3) & " dB"
        End Try

        '----------------------END OF DB PER KM LOSS MEASUREMENT CALCULATION---------------
        Dim m_Label_DbPerKm As String = dBperKmLoss(PreviousEventIndex + m_BackscatterIndex, IndexOfEvent)
        Dim m_Event_Type As String = ""

        ' Event types 3 to 5 fall through with m_Event_Type empty; their label is set by the chain
        ' near the end.
        Select Case EventType
            Case Is = 0
                '----------------------ORL MEASUREMENT CALCULATION---------------
                Dim MaxRecordedEnd As Single = 0
                Dim SaturationFlag As Int16 = 0
                'Find the maximum value for the ORL calculation (first sample after event + 16 samples subsequent)
                For SampleOffset As Int16 = 0 To 15
                    If IndexOfEvent + SampleOffset >= m_CurveItem.NPts Then
                        Exit For
                    End If

                    If m_CurveItem(IndexOfEvent + SampleOffset).Y > MaxRecordedEnd Then
                        MaxRecordedEnd = CSng(m_CurveItem(IndexOfEvent + SampleOffset).Y)
                    End If
                Next
                'Event Saturated----------------
                If MaxRecordedEnd > m_ReflectivityValue Then
                    m_Event_Type = "Sat"
                    m_SpliceLoss = "N/A"
                    LastEventSaturatedFlag = True
                    For SaturationIndex As Int16 = 0 To 15
                        If IndexOfEvent + SaturationIndex >= m_CurveItem.NPts Then
                            Exit For
                        End If
                        If m_CurveItem(IndexOfEvent + SaturationIndex).Y >= m_ReflectivityValue Then
                            SaturationFlag = SaturationFlag + 1
                        End If
                        'If four or more values are saturated, the event is ended.
                        If SaturationFlag > 3 Then
                            If ForcedEnd = False Then
                                EndEvent = EventNumber + 1
                                Exit For
                            End If
                        End If
                    Next
                    'Event not Saturated
                Else
                    ' Peak height above the event's starting sample drives the ORL formula.
                    Dim m_Difference As Single = MaxRecordedEnd - m_CurveItem(IndexOfEvent).Y
                    'This check the difference between Max ORL point and Event Start point to see if it is even worth testing for an ORL
                    If m_Difference < 0.1 Then 'Without this check a very small difference would give an 'inf' ORL value.
                        CancelEvent = True
                        Exit Sub
                    End If
                    ' ORL = -(BackScatter - 10*Log10(10^(d/5) - 1)). For d = 1.0: 10^0.2 - 1 is
                    ' about 0.585, and the log term is about -2.33, so the result is -(BackScatter
                    ' + 2.33).
                    m_ReflectivityValue = -(PrimaryTrace.BackScatter - 10 * Math.Log10((10 ^ (m_Difference / (5)) - 1)))
                    ' Values above PassFailThreshORL fail the reflection and are shown to one
                    ' decimal, such as "-52.3 dB".
                    If m_ReflectivityValue > PassFailThreshORL Then
                        m_PassFail = False
                        m_ORLFailFlag = True
                    End If
                    m_Event_Type = FormatNumber(m_ReflectivityValue, 1) & " dB"
                    '----------------END OF ORL MEASUREMENT CALCULATION---------------
                End If
            Case Is = 1
                '----------------------AUTO SPLICING SENSITIVITY---------------
                If FromAnalyze Then
                    Dim m_SpliceSensetivity As Single
                    ' Analysis splices need at least 0.1, 0.2 or 0.5 dB of loss for High, Med or
                    ' Low. An unmatched EventSensitivity leaves the threshold at 0.
                    Select Case EventSensitivity
                        Case Is = "High"
                            m_SpliceSensetivity = 0.1
                        Case Is = "Med"
                            m_SpliceSensetivity = 0.2
                        Case Is = "Low"
                            m_SpliceSensetivity = 0.5
                    End Select
                    If m_SpliceLoss = "N/A" Then
                        CancelEvent = True
                        Exit Sub
                    End If
                    ' Keeps two digits after the point without rounding: "0.347 dB" has "." at
                    ' position 2, so Left takes 4 characters, "0.34".
                    Dim m_LossTest As Double = CDbl(Microsoft.VisualBasic.Left(m_SpliceLoss, InStr(m_SpliceLoss, ".") + 2))
                    If m_LossTest < m_SpliceSensetivity Then
                        CancelEvent = True
                        Exit Sub
                    End If

                    '----------------END OF AUTO SPLICING SENSITIVITY---------------
                    '----------------SPLICE FAIL MEASUREMENT CHECK---------------
                    Dim m_SpliceLossPassFail As Double = CDbl(Microsoft.VisualBasic.Left(m_SpliceLoss, InStr(m_SpliceLoss, ".") + 2))

                    ' A splice loss above the end threshold in the toolbar box is taken as the
                    ' fiber end. It is stored as passing, EndEvent is set to the next event
                    ' number, and ForcedEnd stops any later saturation from moving the end again.
                    If m_SpliceLossPassFail > Double.Parse(TSB_PassFail_End_Box.Text) Then
                        If ForcedEnd = False Then
                            m_PassFail = True
                            m_SpliceFailFlag = False
                            EndEvent = EventNumber + 1
                            ForcedEnd = True
                        End If
                    End If
                    '----------------END OF SPLICE FAIL MEASUREMENT CHECK---------------
                End If
                m_Event_Type = "Splice"
            Case Is = 2
                '----------------------AUTO GAIN SENSITIVITY---------------
                If FromAnalyze Then
                    Dim m_SpliceSensetivity As Single
                    ' A gain shows as negative loss and must fall at or below -0.2, -0.4 or -0.5.
                    ' For example, "-0.45 dB" truncates to -0.45; with Med that is not above -0.4,
                    ' so the event is kept.
                    Select Case EventSensitivity
                        Case Is = "High"
                            m_SpliceSensetivity = 0.2
                        Case Is = "Med"
                            m_SpliceSensetivity = 0.4
                        Case Is = "Low"
                            m_SpliceSensetivity = 0.5
                    End Select
                    If m_SpliceLoss = "N/A" Then
                        CancelEvent = True
                        Exit Sub
                    End If
                    Dim m_Test As Single = CSng(Microsoft.VisualBasic.Left(m_SpliceLoss, InStr(m_SpliceLoss, ".") + 2))
                    If m_Test > -m_SpliceSensetivity Then
                        CancelEvent = True
                        Exit Sub
                    End If
                    '----------------END OF AUTO GAIN SENSITIVITY---------------
                End If
                m_Event_Type = "Gain"
        End Select

        '----------------CREATE EVENT TABLE ENTRY---------------
        Dim NewEventListViewEntry As New ListViewItem
        Dim NewEventTableEntry As New EventTableEntry
        NewEventTableEntry.Index = IndexOfEvent
        NewEventTableEntry.Distance = EventPoint.X
        ' The units text from settings is appended directly after the three-decimal distance.
        NewEventTableEntry.Label_Distance = FormatNumber(EventPoint.X, 3) & My.Settings.Units
        '----------------SPLICE FAIL MEASUREMENT---------------
        If m_SpliceFailFlag = True Then
            NewEventTableEntry.Pass_Splice = False
        Else
            NewEventTableEntry.Pass_Splice = True
        End If
        '----------------END OF SPLICE FAIL MEASUREMENT---------------
        NewEventTableEntry.Label_Splice = m_SpliceLoss
        ' The last three characters, " dB", are cut off before parsing, so the numeric field and
        ' its label hold the same value.
        NewEventTableEntry.TwoPointLoss = Convert.ToDouble(m_DbPerKmLoss.Substring(0, m_DbPerKmLoss.Length - 3))
        NewEventTableEntry.Label_TwoPoint = m_DbPerKmLoss
        Try
            ' If dBperKmLoss returns text that does not parse after the suffix is removed, the
            ' numeric field falls back to 0 while the label keeps the text.
            NewEventTableEntry.DbPerKmLoss = Convert.ToDouble(m_Label_DbPerKm.Substring(0, m_Label_DbPerKm.Length - 3))
        Catch ex As Exception
            NewEventTableEntry.DbPerKmLoss = 0
        End Try

        NewEventTableEntry.Label_DbPerKm = m_Label_DbPerKm
        If m_ORLFailFlag = True Then
            NewEventTableEntry.Pass_ORL = False
        Else
            NewEventTableEntry.Pass_ORL = True
        End If

        If m_PassFail = True Then
            NewEventTableEntry.Pass = True
        Else
            NewEventTableEntry.Pass = False
        End If
        ' Only reflections use the measured text, either "Sat" or the ORL value; every other type
        ' gets a fixed label.
        If EventType = 0 Then
            NewEventTableEntry.Label_Type = m_Event_Type
        ElseIf EventType = 1 Then
            NewEventTableEntry.Label_Type = "Splice"
        ElseIf EventType = 2 Then
            NewEventTableEntry.Label_Type = "Gain"
        ElseIf EventType = 3 Then
            NewEventTableEntry.Label_Type = "End"
        ElseIf EventType = 4 Then
            NewEventTableEntry.Label_Type = "Ghost"
        ElseIf EventType = 5 Then
            NewEventTableEntry.Label_Type = "???"
        End If
        ' Appending here lets a later call find this event's index via EventTable(EventNumber) at
        ' the top of the method.
        PrimaryTrace.EventTable.Add(NewEventTableEntry)
        '----------------END OF CREATING EVENT TABLE ENTRY---------------

    End Sub

End Class
