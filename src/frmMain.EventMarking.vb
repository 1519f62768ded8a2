' Turns points on the primary trace curve into rows of PrimaryTrace.EventTable, draws event marker
' symbols on OTDR_Graph, and deletes or re-adds events. MarkEvent measures one event and appends
' its entry. DeleteEvents and ReAddEvent change the event list, drop the old "Link" summary row
' and rebuild it from the one "End" row, then call SaveEventTable and GetEventsFromFile to reload
' the display. The code indexes EventTable from 1, while the EventList rows and the EventIndex
' list count from 0. EndEvent and ModifyingEvent are shared between these methods.
Imports Ionic.Zip 'Insta-import of Ionic's DotNetZip Library

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Declarations"

    'Current Trace Properties

    'User Setting Variables

    'Event Graphing Related Variables

    'Event Related Boolean Flags

#End Region

    ''' <summary>
    ''' Measures the event at trace point IndexOfEvent and appends one EventTableEntry. EventNumber
    ''' picks the earlier table entry that two-point loss is measured from. When FromAnalyze is set,
    ''' weak splice or gain candidates set CancelEvent and return before any entry is added.
    ''' </summary>
    Public Sub MarkEvent(ByVal EventType As Short, ByVal IndexOfEvent As Integer, ByRef EventNumber As Short, Optional ByVal FromAnalyze As Boolean = False, Optional ByRef CancelEvent As Boolean = False)
        Dim PerKmLoss As String
        Dim EndOffset As UShort
        Dim StartIndex As Integer
        Dim TraceCurve As ZedGraph.CurveItem
        Dim TypeLabel As String
        Dim FailORL As Boolean
        Dim PassEvent As Boolean = True
        Dim PulseFactor As UShort
        Dim SaturationLevel As Single
        Dim FailSplice As Boolean = False
        FailORL = False
        ' Points above this level count as saturated. For example, a dBOffset of 0 gives 36.
        SaturationLevel = CSng(36 + CDbl(PrimaryTrace.dBOffset))
        TraceCurve = OTDR_Graph.GraphPane.CurveList(PrimaryTrace.FilePath)
        Dim NewEntry As EventTableEntry
        Dim EventPoint As New ZedGraph.PointPair(TraceCurve.Points(IndexOfEvent))
        Dim SpliceLossText As String = SpliceLoss(IndexOfEvent, True)
        Dim StartOffset As UShort
        Dim TwoPointLoss As String
        Dim SpliceValue As Double
        Dim SpliceParts As String()
        Dim PeakLevel As Single
        Dim SatCount, i As Short
        Dim ORL, Reflectance As Single
        Dim j As Short
        Dim SpliceThresh, GainThresh, EndThresh As Single

        ' Only the first space-separated token of the loss text is parsed, so "0.25 dB" gives
        ' 0.25. If parsing fails, the exception is swallowed and the splice still passes. A value
        ' at or above the threshold fails both the splice and the whole event.
        If SpliceLossText <> "N/A" Then
            Try
                SpliceParts = SpliceLossText.Split(" "c)
                SpliceValue = Double.Parse(SpliceParts(0))
                If SpliceValue >= PassFailThreshSplice Then
                    PassEvent = False
                    FailSplice = True
                End If
            Catch ex As Exception
            End Try
        End If

        ' With no earlier event, two-point loss is measured from the start of the trace. Otherwise
        ' it starts at the trace index stored in table entry EventNumber.
        If EventNumber = 0 Then
            StartIndex = 0
        Else
            StartIndex = CInt(PrimaryTrace.EventTable(EventNumber).Index)
        End If

        If PrimaryTrace.PulseWidth = "Extended" And PrimaryTrace.Range = "Short" Then
            StartOffset = 72
        Else
            StartOffset = 32
        End If
        ' The first entry always gets the wider 72-point start offset, whatever the pulse settings
        ' are.
        If EventNumber = 1 Then
            StartOffset = 72
        End If

        ' Maps the range and pulse width to a factor from 1 to 256. Range names that match none of
        ' these branches leave the factor at 0.
        If PrimaryTrace.Range = "Short" Then
            If PrimaryTrace.PulseWidth = "Short" Then
                PulseFactor = 1
            End If
            If PrimaryTrace.PulseWidth = "Medium" Then
                PulseFactor = 4
            End If
            If PrimaryTrace.PulseWidth = "Long" Then
                PulseFactor = 16
            End If
            If PrimaryTrace.PulseWidth = "Extended" Then
                PulseFactor = 64
            End If
        ElseIf PrimaryTrace.Range = "Long" Then
            If PrimaryTrace.PulseWidth = "Short" Then
                PulseFactor = 4
            End If
            If PrimaryTrace.PulseWidth = "Medium" Then
                PulseFactor = 16
            End If
            If PrimaryTrace.PulseWidth = "Long" Then
                PulseFactor = 64
            End If
            If PrimaryTrace.PulseWidth = "Extended" Then
                PulseFactor = 256
            End If
        ElseIf PrimaryTrace.Range = "1" Then
            PulseFactor = 1
        ElseIf PrimaryTrace.Range = "250m" Then
            PulseFactor = 1
        ElseIf PrimaryTrace.Range = "500m" Then
            PulseFactor = 1
        ElseIf PrimaryTrace.Range = "250km" Then
            PulseFactor = 1
        ElseIf PrimaryTrace.Range = "1km" Then
            PulseFactor = 1
        ElseIf PrimaryTrace.Range = "4" Then
            PulseFactor = 4
        ElseIf PrimaryTrace.Range = "4km" Then
            PulseFactor = 4
        ElseIf PrimaryTrace.Range = "16" Then
            PulseFactor = 16
        ElseIf PrimaryTrace.Range = "16km" Then
            PulseFactor = 16
        ElseIf PrimaryTrace.Range = "64" Then
            PulseFactor = 64
        ElseIf PrimaryTrace.Range = "64km" Then
            PulseFactor = 64
        ElseIf PrimaryTrace.Range = "256" Then
            PulseFactor = 256
        ElseIf PrimaryTrace.Range = "256km" Then
            PulseFactor = 256
        End If

        ' EndOffset shrinks as the factor grows. Short range with medium pulse gives 128/4 = 32
        ' points, and long range with extended pulse gives 128/256 = 0.5, which CUShort rounds to
        ' banker's even 0.
        If PrimaryTrace.PulseWidth = "Extended" And PrimaryTrace.Range = "Short" Then
            EndOffset = 40
        Else
            EndOffset = CUShort(128 / PulseFactor)
        End If

        ' When the entry at EventNumber is the marked end event, the reference point moves a
        ' further EndOffset points past it. Two-point loss is the reference Y minus the event Y,
        ' kept to 3 decimals with a " dB" suffix.
        If EndEvent = EventNumber - 1 And Not (EndEvent = 0) Then
            TwoPointLoss = FormatNumber(TraceCurve.Points(StartIndex + StartOffset + EndOffset).Y - EventPoint.Y, 3) & " dB"
            PerKmLoss = dBperKmLoss(StartIndex + StartOffset + EndOffset, IndexOfEvent)
        Else
            TwoPointLoss = FormatNumber(TraceCurve.Points(StartIndex + StartOffset).Y - EventPoint.Y, 3) & " dB"
            PerKmLoss = dBperKmLoss(StartIndex + StartOffset, IndexOfEvent)
        End If

        TypeLabel = ""
        Select Case EventType
            Case 0
                ' The event is treated as saturated when the point 6 samples past it exceeds the
                ' level. Then, if at least 4 of the 5 points from +4 to +8 reach the level, the
                ' next event number becomes the end event.
                If TraceCurve(IndexOfEvent + 6).Y > SaturationLevel Then
                    TypeLabel = "Sat"
                    SatCount = 0
                    For i = 4 To 8
                        If TraceCurve(IndexOfEvent + i).Y >= SaturationLevel Then
                            SatCount += 1
                        End If
                        If SatCount > 3 Then
                            EndEvent = EventNumber + 1
                            Exit For
                        End If
                    Next
                Else
                    ' PeakLevel starts at 0, so the peak of these 16 points is never taken as
                    ' below 0. Reflectance is the peak's height above the event point.
                    For j = 0 To 15
                        If TraceCurve(IndexOfEvent + j).Y > PeakLevel Then
                            PeakLevel = CSng(TraceCurve(IndexOfEvent + j).Y)
                        End If
                    Next
                    Reflectance = CSng(PeakLevel - TraceCurve(IndexOfEvent).Y)
                    ' For example, a reflectance of 5 gives 10*log10(10^1 - 1) ≈ 9.54, so a
                    ' BackScatter of 80 gives an ORL of -70.46. A reflectance of 0 makes log10(0)
                    ' negative infinity, so the ORL is negative infinity and never exceeds the
                    ' threshold.
                    ORL = CSng(0 - (CDbl(PrimaryTrace.BackScatter) - 10 * Math.Log10(10 ^ (Reflectance / 5) - 1)))
                    If ORL > PassFailThreshORL Then
                        PassEvent = False
                        FailORL = True
                    End If
                    TypeLabel = FormatNumber(ORL, 1) & " dB"
                End If
            Case 1
                If FromAnalyze Then
                    ' An unmatched sensitivity leaves the threshold at 0.
                    Select Case EventSensitivity
                        Case "High"
                            SpliceThresh = 0.1F
                        Case "Med"
                            SpliceThresh = 0.2F
                        Case "Low"
                            SpliceThresh = 0.5F
                    End Select
                    If SpliceLossText = "N/A" Then
                        CancelEvent = True
                        Exit Sub
                    End If
                    ' The loss is read from the text cut to two digits after the decimal point, so
                    ' "0.153 dB" is read as 0.15. At "Med" (0.2), the splice is dropped only if
                    ' the loss is under 0.2 and the point deviation is above -0.5.
                    If CSng(Strings.Left(SpliceLossText, InStr(SpliceLossText, ".") + 2)) < SpliceThresh AndAlso PointDeviation(TraceCurve, IndexOfEvent) > -(SpliceThresh * 2.5) Then
                        CancelEvent = True
                        Exit Sub
                    End If
                    ' The end box must hold a number, or this check is skipped. A loss above it
                    ' turns this splice into the end event and clears its splice failure.
                    If Single.TryParse(TSB_PassFail_End_Box.Text, EndThresh) AndAlso CSng(Strings.Left(SpliceLossText, InStr(SpliceLossText, ".") + 2)) > EndThresh Then
                        PassEvent = True
                        FailSplice = False
                        EndEvent = EventNumber
                    End If
                End If
                TypeLabel = "Splice"
            Case 2
                If FromAnalyze Then
                    Select Case EventSensitivity
                        Case "High"
                            GainThresh = 0.2F
                        Case "Med"
                            GainThresh = 0.4F
                        Case "Low"
                            GainThresh = 0.5F
                    End Select
                    If SpliceLossText = "N/A" Then
                        CancelEvent = True
                        Exit Sub
                    End If
                    ' A gain must show a loss at or below the negative threshold. At "Med", a loss
                    ' of -0.3 is dropped and -0.5 is kept.
                    If CSng(Strings.Left(SpliceLossText, InStr(SpliceLossText, ".") + 2)) > -GainThresh Then
                        CancelEvent = True
                        Exit Sub
                    End If
                End If
                TypeLabel = "Gain"
        End Select

        NewEntry = New EventTableEntry
        NewEntry.Index = IndexOfEvent
        NewEntry.Distance = EventPoint.X
        NewEntry.Label_Distance = FormatNumber(EventPoint.X, 3) & My.Settings.Units
        If FailSplice Then
            NewEntry.Pass_Splice = False
        Else
            NewEntry.Pass_Splice = True
        End If
        NewEntry.Label_Splice = SpliceLossText
        ' Removes the three-character " dB" suffix added above, so the text parses back to the
        ' number.
        NewEntry.TwoPointLoss = Convert.ToDouble(TwoPointLoss.Substring(0, TwoPointLoss.Length - 3))
        NewEntry.Label_TwoPoint = TwoPointLoss
        Try
            ' Whatever dBperKmLoss returns loses its last three characters. Text that then fails
            ' to parse stores 0, while the label keeps the full text.
            NewEntry.DbPerKmLoss = Convert.ToDouble(PerKmLoss.Substring(0, PerKmLoss.Length - 3))
        Catch
            NewEntry.DbPerKmLoss = 0
        End Try
        NewEntry.Label_DbPerKm = PerKmLoss
        If FailORL Then
            NewEntry.Pass_ORL = False
        Else
            NewEntry.Pass_ORL = True
        End If
        If PassEvent Then
            NewEntry.Pass = True
        Else
            NewEntry.Pass = False
        End If
        ' Only reflective events use the computed label ("Sat" or the ORL text). Types above 5
        ' leave Label_Type unset.
        If EventType = 0 Then
            NewEntry.Label_Type = TypeLabel
        ElseIf EventType = 1 Then
            NewEntry.Label_Type = "Splice"
        ElseIf EventType = 2 Then
            NewEntry.Label_Type = "Gain"
        ElseIf EventType = 3 Then
            NewEntry.Label_Type = "End"
        ElseIf EventType = 4 Then
            NewEntry.Label_Type = "Ghost"
        ElseIf EventType = 5 Then
            NewEntry.Label_Type = "???"
        End If
        ' The entry is appended to the end of the table, so the caller is responsible for the
        ' order of entries.
        PrimaryTrace.EventTable.Add(NewEntry)
    End Sub

    ''' <summary>
    ''' Replaces the marker curve named CurveLabel with one that shows EventList as symbols only.
    ''' The line colour is transparent and the curve is hidden from the legend.
    ''' </summary>
    Public Sub EventMarkers(ByVal EventList As ZedGraph.PointPairList, ByVal CurveLabel As String, ByVal MarkerSymbol As ZedGraph.SymbolType)
        Dim MarkerCurve As ZedGraph.LineItem
        Dim MarkerColor As Color = Color.Red
        ' The old curve with this label is removed first so repeated calls don't stack duplicate
        ' markers.
        If LoadedTraces.Count <> 0 Then
            OTDR_Graph.GraphPane.CurveList.Remove(OTDR_Graph.GraphPane.CurveList(CurveLabel))
        End If
        Try
            ' Markers take the primary trace curve's colour. If that lookup throws, they stay red.
            MarkerColor = OTDR_Graph.GraphPane.CurveList(PrimaryTrace.Node.Name).Color
        Catch ex As Exception
        End Try
        ' The value 99 is not a ZedGraph symbol. Here it means a square filled with the MacroIcon
        ' image.
        If MarkerSymbol = 99 Then
            MarkerCurve = OTDR_Graph.GraphPane.AddCurve(CurveLabel, EventList, Color.Transparent, ZedGraph.SymbolType.Square)
            Dim MarkerImage As Image = My.Resources.MacroIcon
            MarkerCurve.Symbol.Fill = New ZedGraph.Fill(MarkerImage, Drawing2D.WrapMode.Clamp)
        Else
            MarkerCurve = OTDR_Graph.GraphPane.AddCurve(CurveLabel, EventList, Color.Transparent, MarkerSymbol)
            MarkerCurve.Symbol.Fill = New ZedGraph.Fill(MarkerColor, Brushes.Black, ZedGraph.FillType.Solid)
        End If
        MarkerCurve.Symbol.Size = 10
        MarkerCurve.Symbol.Border.IsVisible = False
        MarkerCurve.Label.IsVisible = False
    End Sub

    ''' <summary>
    ''' Deletes the selected events from the list, the graph markers, EventIndex and the event
    ''' table. It then rebuilds the link row and reloads everything from the saved table.
    ''' DeletingEvents stays true until the reload has finished.
    ''' </summary>
    Private Sub DeleteEvents()
        DeletingEvents = True
        Dim MultipleEnds, NoEnd As Boolean
        Dim MarkerCurveName As String
        Dim i, SelIndex, j, k As Short
        Dim LinkIdx, EndIdx As Integer
        Dim LinkEntry As EventTableEntry
        Dim LinkLoss As Single
        Dim TraceCurve As ZedGraph.CurveItem

        For i = 0 To EventList.SelectedItems.Count - 1
            If EventList.SelectedItems.Count = 0 Then
                Exit For
            End If
            ' Each pass takes the first selected row, because removing it shifts the rest of the
            ' selection. The loop bound is fixed at the start, so the check above stops the loop
            ' early once the selection is empty.
            SelIndex = CShort(EventList.SelectedItems(0).Index)
            MarkerCurveName = "EventMarkerType" & CStr(EventList.SelectedItems(0).ImageIndex)
            For j = 0 To OTDR_Graph.GraphPane.CurveList(MarkerCurveName).Points.Count - 1
                ' Each marker curve is named after the row's image index. The one marker point
                ' whose X matches the deleted event's trace point is removed.
                If OTDR_Graph.GraphPane.CurveList(MarkerCurveName).Points(j).X = OTDR_Graph.GraphPane.CurveList(PrimaryTrace.Node.Name).Points(CInt(EventIndex(SelIndex))).X Then
                    OTDR_Graph.GraphPane.CurveList(MarkerCurveName).RemovePoint(j)
                    Exit For
                End If
            Next
            EventIndex.RemoveAt(SelIndex)
            EventList.Items(SelIndex).Remove()
            ' List rows count from 0 and table entries from 1, so row SelIndex is table entry
            ' SelIndex + 1.
            PrimaryTrace.EventTable.Remove(SelIndex + 1)
            ' Later rows are renumbered down by one to close the gap. The end row, which the
            ' schematic labels "E", keeps its label.
            For k = SelIndex To EventList.Items.Count - 1
                If IsNumeric(EventList.Items(k).Text) Then EventList.Items(k).Text = CStr(CDbl(EventList.Items(k).Text) - 1)
            Next
            ' Deleting the end row makes the last row the end and re-marks it. Deleting a row
            ' before the end moves the end down by one.
            If EndEvent = SelIndex Then
                EndEvent = CShort(EventList.Items.Count)
                MarkEnd()
            ElseIf EndEvent > SelIndex Then
                EndEvent -= 1
            End If
            ' While an event is being modified, only one row is deleted, which is the one
            ' ReAddEvent replaces.
            If ModifyingEvent Then
                Exit For
            End If
        Next

        ' Only the first "Link" row is removed. Exit For also keeps the loop from reading past the
        ' shortened table.
        For LinkIdx = 1 To PrimaryTrace.EventTable.Count
            If PrimaryTrace.EventTable(LinkIdx).Label_Type = "Link" Then
                PrimaryTrace.EventTable.Remove(LinkIdx)
                Exit For
            End If
        Next

        MultipleEnds = False
        NoEnd = False
        ' 9999 marks "no end found". After the scan, EndEvent holds the 1-based table position of
        ' the only "End" row.
        EndEvent = 9999
        For EndIdx = 1 To PrimaryTrace.EventTable.Count
            If PrimaryTrace.EventTable(EndIdx).Label_Type = "End" Then
                If EndEvent <> 9999 Then
                    MultipleEnds = True
                    Exit For
                End If
                EndEvent = CShort(EndIdx)
            End If
        Next
        If EndEvent = 9999 Then
            NoEnd = True
        End If

        If MultipleEnds Or NoEnd Then
            LinkListEmpty.Items.Clear()
            LinkListEmpty.Items.Add("Link Error: Please make sure there is only one end of fiber event.")
            LinkListEmpty.Visible = True
        Else
            TraceCurve = OTDR_Graph.GraphPane.CurveList(PrimaryTrace.FilePath)
            LinkEntry = New EventTableEntry
            ' Link loss runs from trace point 32, the same as MarkEvent's usual start offset, to
            ' the end event's point, rounded to 2 decimals. The new link row is appended last.
            LinkLoss = CSng(TraceCurve.Points(32).Y - TraceCurve.Points(CInt(PrimaryTrace.EventTable(EndEvent).Index)).Y)
            LinkEntry.Label_Type = "Link"
            LinkEntry.Label_Distance = CStr(PrimaryTrace.EventTable(EndEvent).Label_Distance)
            LinkEntry.Label_Splice = "N/A"
            LinkEntry.Label_TwoPoint = FormatNumber(LinkLoss, 2) & " dB"
            LinkEntry.Label_DbPerKm = dBperKmLoss(32, CInt(PrimaryTrace.EventTable(EndEvent).Index))
            PrimaryTrace.EventTable.Add(LinkEntry)
            LinkListEmpty.Visible = False
        End If

        ' The table is saved and then read back, so the list and markers are rebuilt from the
        ' saved entries.
        SaveEventTable()
        GetEventsFromFile()
        DeletingEvents = False
        OTDR_Graph.Refresh()
    End Sub

    ''' <summary>
    ''' Nothing is reset when the event list is already empty. In that case LinkList and EndEvent
    ''' also keep their values.
    ''' </summary>
    Public Sub ClearEventList()
        If EventList.Items.Count <> 0 Then
            EventList.Items.Clear()
            LinkList.Items.Clear()
            EventIndex.Clear()
            EndEvent = 0
        End If
    End Sub

    ''' <summary>
    ''' Adds an event of EventType at trace point LocationIndex in its sorted place, then rebuilds
    ''' the link row the same way DeleteEvents does. In modify mode, the selected event is deleted
    ''' first.
    ''' </summary>
    Public Sub ReAddEvent(ByVal EventType As Short, ByVal LocationIndex As Short)
        If ModifyingEvent Then
            DeleteEvents()
        End If
        Dim InsertAt As Short = 0
        Dim MultipleEnds, NoEnd As Boolean
        Dim i As Short
        Dim LinkIdx, EndIdx As Integer
        Dim LinkEntry As EventTableEntry
        Dim LinkLoss As Single
        Dim TraceCurve As ZedGraph.CurveItem

        ' InsertAt becomes one past the last event whose index is below LocationIndex. For
        ' example, indexes {100, 250, 400} with LocationIndex 300 give 2.
        For i = 0 To EventList.Items.Count - 1
            If LocationIndex > EventIndex(i) Then
                InsertAt = i + 1
            End If
        Next
        AddMarkerPoint(EventType, LocationIndex, InsertAt, False, False)

        For LinkIdx = 1 To PrimaryTrace.EventTable.Count
            If PrimaryTrace.EventTable(LinkIdx).Label_Type = "Link" Then
                PrimaryTrace.EventTable.Remove(LinkIdx)
                Exit For
            End If
        Next

        MultipleEnds = False
        NoEnd = False
        EndEvent = 9999
        For EndIdx = 1 To PrimaryTrace.EventTable.Count
            If PrimaryTrace.EventTable(EndIdx).Label_Type = "End" Then
                If EndEvent <> 9999 Then
                    MultipleEnds = True
                    Exit For
                End If
                EndEvent = CShort(EndIdx)
            End If
        Next
        If EndEvent = 9999 Then
            NoEnd = True
        End If

        If MultipleEnds Or NoEnd Then
            LinkListEmpty.Items.Clear()
            LinkListEmpty.Items.Add("Link Error: Please make sure there is only one end of fiber event.")
            LinkListEmpty.Visible = True
        Else
            TraceCurve = OTDR_Graph.GraphPane.CurveList(PrimaryTrace.FilePath)
            LinkEntry = New EventTableEntry
            LinkLoss = CSng(TraceCurve.Points(32).Y - TraceCurve.Points(CInt(PrimaryTrace.EventTable(EndEvent).Index)).Y)
            LinkEntry.Label_Type = "Link"
            LinkEntry.Label_Distance = CStr(PrimaryTrace.EventTable(EndEvent).Label_Distance)
            LinkEntry.Label_Splice = "N/A"
            LinkEntry.Label_TwoPoint = FormatNumber(LinkLoss, 2) & " dB"
            LinkEntry.Label_DbPerKm = dBperKmLoss(32, CInt(PrimaryTrace.EventTable(EndEvent).Index))
            PrimaryTrace.EventTable.Add(LinkEntry)
            LinkListEmpty.Visible = False
        End If

        ' As in DeleteEvents, the table is saved and reloaded before the graph is redrawn.
        SaveEventTable()
        GetEventsFromFile()
        OTDR_Graph.Refresh()
    End Sub

End Class
