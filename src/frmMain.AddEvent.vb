' Adds an event at a chosen point of the primary trace's curve and keeps the event and link lists
' consistent around it. Traces whose node name ends in "SOR" are handled by AddNewEvent_Telcordia,
' which builds the event row directly in EventList and is then written back to the file. All other
' traces go through MarkEvent and PrimaryTrace.EventTable, which rebuild the single "Link" summary
' row and re-add the following event so its values are measured from the new one. EventList rows
' and the EventIndex list of curve point indexes are inserted at the same position and must stay
' aligned. Two lookup tables turn the trace's Range and PulseWidth into point offsets that set
' where loss measurements start.
Option Strict Off
Option Explicit On
Imports Ionic.Zip
Imports ZedGraph
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Works out where the new event belongs by distance, fills in its columns, and inserts it into
    ''' EventList and EventIndex at the same position. If the event is the end of the fiber, it
    ''' rebuilds the link row. It then renumbers the rows that follow and recomputes the loss
    ''' columns of the next event, because that event is now measured from this one. EventType codes
    ''' are 0 reflection, 1 splice, 2 gain, 3 end, 4 ghost and 5 unknown.
    ''' </summary>
    Sub AddNewEvent_Telcordia(ByVal EventType As Int16, ByVal LocationIndex As Int16)
        Dim PercentLinkLength As String
        Dim DirectionA As String
        Dim ORLText As String
        Dim PassFailSplice As String
        Dim PassFailORL As String
        Dim PassFailLink As String
        Dim Direction As String

        Dim NewEvent As ListViewItem
        Dim NewEventCurve As CurveItem
        Dim NewEventPoint As PointPair
        Dim NewEventXValue As Double
        Dim LastEvent As ListViewItem
        Dim InsertIndex As Integer

        ' The curve is looked up by the trace's file path, and LocationIndex is an index into its
        ' points, so it must be below NPts.
        NewEventCurve = OTDR_Graph.GraphPane.CurveList(PrimaryTrace.FilePath)
        NewEventPoint = New PointPair(NewEventCurve.Points(LocationIndex))
        NewEventXValue = NewEventPoint.X
        ' -1 means no later event has been found yet; it becomes Items.Count below, which appends
        ' the new row at the end.
        InsertIndex = -1

        ' Ends as the curve point index of the last existing event before the new one, or -1 if no
        ' event precedes it.
        Dim InsertIndexNumerator As Integer = -1

        ' The scan assumes EventList is already sorted by distance and stops at the first event
        ' lying beyond the new point.
        For EventNum As Integer = 0 To EventList.Items.Count - 1
            Direction = EventList.Items(EventNum).SubItems(1).Text.ToUpper
            If Direction.EndsWith(" KM") Or Direction.EndsWith(" KF") Or Direction.EndsWith(" MI") Or Direction.EndsWith(" FT") Then
                Direction = Direction.Substring(0, Direction.Length - 3)
            ElseIf Direction.EndsWith("KM") Or Direction.EndsWith("KF") Or Direction.EndsWith("MI") Or Direction.EndsWith("FT") Then
                Direction = Direction.Substring(0, Direction.Length - 2)
            End If
            Dim EventDistance As Double = Convert.ToDouble(Direction)

            If EventDistance > NewEventXValue Then
                InsertIndex = EventNum
                Exit For
            Else
                ' Finds the first curve point at or past this earlier event's distance. Because
                ' each earlier event overwrites the value, the nearest preceding event wins.
                For i As Integer = 0 To NewEventCurve.NPts - 1
                    If NewEventCurve.Points(i).X >= EventDistance Then
                        InsertIndexNumerator = i
                        Exit For
                    End If
                Next
            End If
        Next

        If InsertIndex = -1 Then
            InsertIndex = EventList.Items.Count
        End If


        ' The row's first column is its 1-based position, e.g. InsertIndex 2 gives "3".
        NewEvent = New ListViewItem((InsertIndex + 1).ToString)
        'Splice Loss
        PassFailSplice = SpliceLoss(LocationIndex, True)
        'ORL
        Dim ORL_CompareIndex As Integer
        ' Loss is measured from just past the previous event's dead zone. With no previous event,
        ' it is measured from past the initial reflection dead zone at the start of the trace.
        If InsertIndexNumerator = -1 Then
            ORL_CompareIndex = _7000A_GetInitialReflectionDeadzone()
        Else
            ORL_CompareIndex = InsertIndexNumerator + _7000A_GetEventDeadzone()
        End If
        ' Level drop from the compare point to the new event. For example, Y values of 12.500 and
        ' 11.250 give "1.250dB".
        DirectionA = FormatNumber(NewEventCurve.Points(ORL_CompareIndex).Y - NewEventPoint.Y, 3, TriState.True, TriState.False, TriState.False) & "dB"
        PercentLinkLength = dBperKmLoss(ORL_CompareIndex, LocationIndex)
        PassFailORL = ""
        ORLText = ""
        ' For every type, PassFailORL ends up holding the value shown in the last, pass/fail
        ' column.
        If EventType = 0 Then
            'reflection pass fail
            Dim ReflectionHigh As Single = 0
            ' The scan covers LocationIndex through LocationIndex plus the dead zone, inclusive,
            ' and stops at the last curve point.
            ' ReflectionHigh starts at 0, so negative points never raise it.
            For Index As Short = 0 To Math.Min(_7000A_GetEventDeadzone(), NewEventCurve.NPts - 1 - LocationIndex)
                If NewEventCurve.Points(LocationIndex + Index).Y > ReflectionHigh Then
                    ReflectionHigh = NewEventCurve.Points(LocationIndex + Index).Y
                End If
            Next
            ' A peak above 37 is reported as saturated: the reflectance is not computed, the event
            ' fails and the splice loss is shown as N/A.
            If ReflectionHigh > 37 Then
                ORLText = "Sat"
                PassFailORL = "Fail"
                PassFailSplice = "N/A"
            Else
                ' Height of the reflection peak above the level at the event point.
                Dim ORLValue As Single = ReflectionHigh - NewEventCurve.Points(LocationIndex).Y
                ' The backscatter value is fetched once from the wavelength and pulse width and
                ' stored on the trace, so later events reuse it.
                If CDbl(PrimaryTrace.BackScatter) = 0 Then
                    PrimaryTrace.BackScatter = MyGetBSL(PrimaryTrace.Wavelength, PrimaryTrace.PulseWidth)
                End If
                ' Example: ORLValue 5 gives 10^(5/5) - 1 = 9 and 10*Log10(9) ≈ 9.54. With
                ' BackScatter 80 this gives -(80 - 9.54) ≈ -70.5, shown as "-70.5dB".
                Dim ORL_Unadjusted As Single = 0 - (CDbl(PrimaryTrace.BackScatter) - (10 * Math.Log10((10 ^ (ORLValue / 5)) - 1)))
                ' Values above the threshold fail, so the threshold is compared against the
                ' negative figure computed just above.
                If ORL_Unadjusted > PassFailThreshORL Then
                    PassFailORL = "Fail"
                Else
                    PassFailORL = "Pass"
                End If
                ORLText = FormatNumber(ORL_Unadjusted, 1) & "dB"
            End If
            'splice
        ElseIf EventType = 1 Then
            ' Only a splice loss text ending in " dB" is parsed and checked against the splice
            ' threshold. Any other text passes.
            If PassFailSplice.EndsWith(" dB") Then
                Dim Value As Double = Convert.ToDouble(PassFailSplice.Substring(0, PassFailSplice.Length - 3))
                If Value > PassFailThreshSplice Then
                    PassFailORL = "Fail"
                Else
                    PassFailORL = "Pass"
                End If
            Else
                PassFailORL = "Pass"
            End If
            'end of fiber
        ElseIf EventType = 3 Then
            ' Same peak scan as for reflections. Here the Catch ends the scan when reading past
            ' the last curve point fails.
            Dim ReflectionHigh As Single = 0
            For Index As Short = 0 To _7000A_GetEventDeadzone()
                Try
                    If NewEventCurve.Points(LocationIndex + Index).Y > ReflectionHigh Then
                        ReflectionHigh = NewEventCurve.Points(LocationIndex + Index).Y
                    End If
                Catch ex As Exception
                    Exit For
                End Try
            Next
            ' If the peak is not above 37, PassFailORL keeps its empty value and the pass/fail
            ' column is left blank.
            If ReflectionHigh > 37 Then
                PassFailSplice = "N/A"
                PassFailORL = "Pass"
            End If
        Else
            ' Gain, ghost and unknown events always pass.
            PassFailORL = "Pass"
        End If
        ' The distance column shows three decimals plus the unit from settings. This is the text
        ' that the distance parsing above reads back.
        If My.Settings.Units = "Km" Then
            NewEvent.SubItems.Add(FormatNumber(NewEventXValue, 3, TriState.True, TriState.False, TriState.False) & "Km")
        ElseIf My.Settings.Units = "Kf" Then
            NewEvent.SubItems.Add(FormatNumber(NewEventXValue, 3, TriState.True, TriState.False, TriState.False) & "Kf")
        ElseIf My.Settings.Units = "Ft" Then
            NewEvent.SubItems.Add(FormatNumber(NewEventXValue, 3, TriState.True, TriState.False, TriState.False) & "Ft")
        ElseIf My.Settings.Units = "Mi" Then
            NewEvent.SubItems.Add(FormatNumber(NewEventXValue, 3, TriState.True, TriState.False, TriState.False) & "Mi")
        End If
        ' Column order is number, distance, splice loss, level drop, dBperKmLoss result, type or
        ' reflectance, pass/fail. The code later updates columns 3 and 4 by index.
        NewEvent.SubItems.Add(PassFailSplice)
        NewEvent.SubItems.Add(DirectionA)
        NewEvent.SubItems.Add(PercentLinkLength)
        ' Reflection rows show their reflectance in the type column; the other types show a label.
        If EventType = 0 Then
            'reflection
            NewEvent.SubItems.Add(ORLText)
        ElseIf EventType = 1 Then
            NewEvent.SubItems.Add("Splice")
        ElseIf EventType = 2 Then
            NewEvent.SubItems.Add("Gain")
        ElseIf EventType = 3 Then
            NewEvent.SubItems.Add("End")
        ElseIf EventType = 4 Then
            NewEvent.SubItems.Add("Ghost")
        ElseIf EventType = 5 Then
            NewEvent.SubItems.Add("???")
        End If
        NewEvent.SubItems.Add(PassFailORL)
        ' The image index equals the event type code.
        NewEvent.ImageIndex = EventType

        'Sort Event into list
        LastEvent = EventList.Items.Insert(InsertIndex, NewEvent)
        ' EventIndex must get the point index at the same position as the row, because row clicks
        ' and the next-event update read it by row index.
        EventIndex.Insert(InsertIndex, LocationIndex)

        ' An end event replaces the whole link list with a single "E" row that spans from the
        ' initial dead zone to this point.
        If EventType = 3 Then
            If LinkList.Items.Count > 0 Then
                LinkList.Items.Clear()
            End If
            Dim NewLinkSection As New ListViewItem("E")
            Dim InitialIndex As Integer = _7000A_GetInitialReflectionDeadzone()


            ' Total loss over the link, checked against the link threshold; for example 0.5
            ' against a threshold of 1 passes.
            Dim LinkValue As Double = NewEventCurve.Points(InitialIndex).Y - NewEventCurve.Points(LocationIndex).Y
            If LinkValue > PassFailThreshLink Then
                PassFailLink = "Fail"
            Else
                PassFailLink = "Pass"
            End If
            NewLinkSection.SubItems.Add(PassFailLink)
            ' Uses the raw units setting as the suffix, such as "12.000Km".
            NewLinkSection.SubItems.Add(FormatNumber(NewEventXValue, 3, TriState.True, TriState.False, TriState.False) & My.Settings.Units)
            NewLinkSection.SubItems.Add("N/A")
            NewLinkSection.SubItems.Add(FormatNumber(NewEventCurve.Points(InitialIndex).Y - NewEventCurve.Points(LocationIndex).Y, 3, TriState.True, TriState.False, TriState.False) & "dB")
            NewLinkSection.SubItems.Add(dBperKmLoss(InitialIndex, LocationIndex))
            NewLinkSection.SubItems.Add("Link")
            NewLinkSection.ImageIndex = 3
            LinkList.Items.Insert(0, NewLinkSection)
        End If

        'Resort Indexing
        For RenumberIndex As Integer = InsertIndex + 1 To EventList.Items.Count - 1
            ' Renumbers only the rows that follow. "L" rows keep their label and are skipped, and
            ' the first "R" row stops renumbering for everything after it.
            If EventList.Items(RenumberIndex).SubItems(0).Text = "R" Then
                Exit For
            ElseIf EventList.Items(RenumberIndex).SubItems(0).Text = "L" Then
                Continue For
            Else
                EventList.Items(RenumberIndex).SubItems(0).Text = (RenumberIndex + 1).ToString
            End If
        Next

        Dim NextEvent As ListViewItem = Nothing
        ' Only a row after the new one needs updating; when the new row is last, the method ends
        ' here.
        If LastEvent.Index < EventList.Items.Count - 1 Then
            NextEvent = EventList.Items(LastEvent.Index + 1)
        End If
        If NextEvent Is Nothing Then Exit Sub
        ' The next row's point comes from EventIndex at InsertIndex + 1, which works because both
        ' lists were inserted at the same position.
        Dim NextEventLocation As Integer = CInt(EventIndex(InsertIndex + 1))
        'Need to update Percent and ORL of Next event
        ORL_CompareIndex = LocationIndex + _7000A_GetEventDeadzone()
        ' The next event's loss is now measured from past this event's dead zone rather than from
        ' the previous one.
        PercentLinkLength = dBperKmLoss(ORL_CompareIndex, NextEventLocation)
        DirectionA = FormatNumber(NewEventCurve.Points(ORL_CompareIndex).Y - NewEventCurve.Points(NextEventLocation).Y, 3, TriState.True, TriState.False, TriState.False) & "dB"

        ' Overwrites the level-drop and dBperKmLoss columns of the next row.
        NextEvent.SubItems(3).Text = DirectionA
        NextEvent.SubItems(4).Text = PercentLinkLength

    End Sub

    ''' <summary>
    ''' Entry point for adding an event at a curve point. After either path, the schematic image is
    ''' redrawn.
    ''' </summary>
    Public Sub AddNewEvent(ByVal EventType As Short, ByVal LocationIndex As Int16)
        ' Telcordia traces are edited in the list and then saved by loading the file, replacing
        ' its event table and saving it again.
        If PrimaryTrace.Node.Name.ToUpper.EndsWith("SOR") Then
            AddNewEvent_Telcordia(EventType, LocationIndex)
            Dim X As New frmTelcordiaHeader.TelcordiaFile(PrimaryTrace.FilePath)
            X.Load()
            SaveEventTable_Telcordia(X)
            X.Save()
            UpdateSchematicImage()
            Exit Sub
        End If

        ' When an existing event is being edited, the old events are removed first so the edit
        ' becomes a fresh add.
        If ModifyingEvent Then
            DeleteEvents()
        End If
        Dim CurrentEventIndex As Short

        CurrentEventIndex = 0
        ' Counts how many stored events lie before the new point. For example, EventIndex {100,
        ' 300, 500} with LocationIndex 350 gives 2. The loop assumes the stored indexes are
        ' ascending.
        For ListIndex As Short = 0 To EventList.Items.Count - 1
            If LocationIndex > EventIndex(ListIndex) Then
                CurrentEventIndex = ListIndex + 1
            End If
        Next
        MarkEvent(EventType, LocationIndex, CurrentEventIndex, False, False)

        ' EventTable is read 1-based. Only the first "Link" entry is removed, and Exit For avoids
        ' stepping over the shifted items.
        For EntryIndex As Integer = 1 To PrimaryTrace.EventTable.Count
            If PrimaryTrace.EventTable.Item(EntryIndex).Label_Type = "Link" Then
                PrimaryTrace.EventTable.Remove(EntryIndex)
                Exit For
            End If
        Next


        Dim MultipleEnd As Boolean = False
        Dim NoEndEvent As Boolean = False

        ' 9999 marks "no end event found"; a second "End" entry sets MultipleEnd instead.
        EndEvent = 9999
        For EntryIndex As Integer = 1 To PrimaryTrace.EventTable.Count
            If PrimaryTrace.EventTable.Item(EntryIndex).Label_Type = "End" Then
                If EndEvent <> 9999 Then
                    MultipleEnd = True
                    Exit For
                Else
                    EndEvent = EntryIndex
                End If
            End If
        Next
        If EndEvent = 9999 Then
            NoEndEvent = True
        End If

        ' The link summary needs exactly one end event; with none or several, an error line is
        ' shown in place of the link row.
        If MultipleEnd Or NoEndEvent Then
            LinkListEmpty.Items.Clear()
            LinkListEmpty.Items.Add("Link Error: Please make sure there is only one end of fiber event.")
            LinkListEmpty.Visible = True
        Else
            Dim EventCurve As CurveItem = OTDR_Graph.GraphPane.CurveList(PrimaryTrace.FilePath)
            Dim CurrentLabel As New EventTableEntry
            ' The link loss runs from curve point 32 to the end event's point, and dBperKmLoss
            ' uses the same two points.
            Dim TwoPoint As Single = EventCurve.Points(32).Y - EventCurve.Points(PrimaryTrace.EventTable.Item(EndEvent).Index).Y
            CurrentLabel.Label_Type = "Link"
            CurrentLabel.Label_Distance = PrimaryTrace.EventTable.Item(EndEvent).Label_Distance
            CurrentLabel.Label_Splice = "N/A"
            CurrentLabel.Label_TwoPoint = FormatNumber(TwoPoint, 2) & " dB"
            CurrentLabel.Label_DbPerKm = dBperKmLoss(32, PrimaryTrace.EventTable.Item(EndEvent).Index)
            PrimaryTrace.EventTable.Add(CurrentLabel)
            LinkListEmpty.Visible = False
        End If
        ' The table is saved and read back so that the list and EventTable reflect what is stored.
        SaveEventTable()
        GetEventsFromFile()
        Dim MinIndex As Integer = 99999
        Dim CurrentIndex As Integer = 0
        Dim CurrentType As String = ""
        Dim MinEventType As Integer = 0
        ' Finds the stored event with the smallest point index beyond the new point. 99999 means
        ' none was found.
        For EntryIndex As Integer = 1 To PrimaryTrace.EventTable.Count
            If PrimaryTrace.EventTable.Item(EntryIndex).Index > LocationIndex And PrimaryTrace.EventTable.Item(EntryIndex).Index < MinIndex Then
                MinIndex = PrimaryTrace.EventTable.Item(EntryIndex).Index
                CurrentIndex = EntryIndex
                CurrentType = PrimaryTrace.EventTable.Item(EntryIndex).Label_Type
            End If
        Next

        If MinIndex <> 99999 Then
            ' Maps the label back to the type code that AddNewEvent_Telcordia uses; any unlisted
            ' label, such as a reflectance value, becomes 0.
            If CurrentType = "Splice" Then
                MinEventType = 1
            ElseIf CurrentType = "Gain" Then
                MinEventType = 2
            ElseIf CurrentType = "End" Then
                MinEventType = 3
            ElseIf CurrentType = "Ghost" Then
                MinEventType = 4
            ElseIf CurrentType = "???" Then
                MinEventType = 5
            Else
                MinEventType = 0
            End If
            ' The following event is deleted and added again so its values are recalculated with
            ' the new event before it.
            DeleteEvent(CurrentIndex)

            ReAddEvent(MinEventType, MinIndex)
        End If
        OTDR_Graph.Refresh()


        UpdateSchematicImage()


    End Sub

    ''' <summary>
    ''' Clicking a row moves the graph to that row's stored curve point, which relies on EventList
    ''' and EventIndex staying aligned.
    ''' </summary>
    Public Sub EventList_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EventList.Click
        If EventList.SelectedItems.Count = 0 Then Exit Sub
        MoveToEvent(CInt(EventIndex(EventList.SelectedItems(0).Index)))
    End Sub

    Private Sub AddEvent_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddEvent.Click
        ' The dialog is prefilled from whichever cursor is active, A or B.
        If AActive Then
            ModifyingEvent = False
            frmAddEvent.Text = "Add Event"
            ' For example, "= 12.345 Km" becomes "12.345Km", then "12.345" with the unit "Km".
            Dim StartLocation As String = GraphHeader_CursorADist.Text.Replace("=", "").Replace(" ", "")
            Dim CheckKm = StartLocation.IndexOf("Km")
            Dim CheckKf = StartLocation.IndexOf("Kf")
            Dim CheckMi = StartLocation.IndexOf("Mi")
            Dim CheckFt = StartLocation.IndexOf("Ft")
            ' IndexOf > 0 needs at least one character before the unit. Without a unit, the text
            ' is passed as is and lblUnit keeps its previous value.
            If CheckKm > 0 Then
                StartLocation = StartLocation.Substring(0, CheckKm)
                frmAddEvent.lblUnit.Text = "Km"
            ElseIf CheckKf > 0 Then
                StartLocation = StartLocation.Substring(0, CheckKf)
                frmAddEvent.lblUnit.Text = "Kf"
            ElseIf CheckMi > 0 Then
                StartLocation = StartLocation.Substring(0, CheckMi)
                frmAddEvent.lblUnit.Text = "Mi"
            ElseIf CheckFt > 0 Then
                StartLocation = StartLocation.Substring(0, CheckFt)
                frmAddEvent.lblUnit.Text = "Ft"
            End If
            frmAddEvent.Location.Text = StartLocation
            frmAddEvent.Show()

        Else
            ModifyingEvent = False
            frmAddEvent.Text = "Add Event"
            Dim StartLocation As String = GraphHeader_CursorBDist.Text.Replace("=", "").Replace(" ", "")
            Dim CheckKm = StartLocation.IndexOf("Km")
            Dim CheckKf = StartLocation.IndexOf("Kf")
            Dim CheckMi = StartLocation.IndexOf("Mi")
            Dim CheckFt = StartLocation.IndexOf("Ft")
            If CheckKm > 0 Then
                StartLocation = StartLocation.Substring(0, CheckKm)
                frmAddEvent.lblUnit.Text = "Km"
            ElseIf CheckKf > 0 Then
                StartLocation = StartLocation.Substring(0, CheckKf)
                frmAddEvent.lblUnit.Text = "Kf"
            ElseIf CheckMi > 0 Then
                StartLocation = StartLocation.Substring(0, CheckMi)
                frmAddEvent.lblUnit.Text = "Mi"
            ElseIf CheckFt > 0 Then
                StartLocation = StartLocation.Substring(0, CheckFt)
                frmAddEvent.lblUnit.Text = "Ft"
            End If
            frmAddEvent.Location.Text = StartLocation
            frmAddEvent.Show()
        End If
    End Sub

    ''' <summary>
    ''' Gives the event dead zone as a number of curve points after an event. It first maps Range to
    ''' a tier, then looks up PulseWidth within that tier. For example, "16km" with "300ns" gives
    ''' tier 1000 and returns 50. 5ns and 10ns return the same value for every range. A combination
    ''' not listed falls through and returns the Integer default of 0.
    ''' </summary>
    Private Function _7000A_GetEventDeadzone() As Integer
        Dim Low7000A_RangeInt As Integer

        If PrimaryTrace.Range = "1km" Or PrimaryTrace.Range = "500m" Or PrimaryTrace.Range = "250m" Then
            Low7000A_RangeInt = 125
        ElseIf PrimaryTrace.Range = "4km" Then
            Low7000A_RangeInt = 500
        ElseIf PrimaryTrace.Range = "16km" Then
            Low7000A_RangeInt = 1000
        ElseIf PrimaryTrace.Range = "64km" Then
            Low7000A_RangeInt = 12000
        ElseIf PrimaryTrace.Range = "128km" Then
            Low7000A_RangeInt = 16000
        ElseIf PrimaryTrace.Range = "256km" Then
            Low7000A_RangeInt = 32000
        End If
        If PrimaryTrace.PulseWidth = "5ns" Then
            Return 30
        ElseIf PrimaryTrace.PulseWidth = "10ns" Then
            Return 40
        ElseIf PrimaryTrace.PulseWidth = "30ns" Then
            If Low7000A_RangeInt = 125 Then
                Return 80
            ElseIf Low7000A_RangeInt = 500 Then
                Return 20
            End If
        ElseIf PrimaryTrace.PulseWidth = "100ns" Then
            If Low7000A_RangeInt = 125 Then
                Return 110
            ElseIf Low7000A_RangeInt = 500 Then
                Return 50
            ElseIf Low7000A_RangeInt = 1000 Then
                Return 25
            End If
        ElseIf PrimaryTrace.PulseWidth = "300ns" Then
            If Low7000A_RangeInt = 125 Then
                Return 400
            ElseIf Low7000A_RangeInt = 500 Then
                Return 100
            ElseIf Low7000A_RangeInt = 1000 Then
                Return 50
            End If
        ElseIf PrimaryTrace.PulseWidth = "1000ns" Then
            If Low7000A_RangeInt = 125 Then
                Return 900
            ElseIf Low7000A_RangeInt = 500 Then
                Return 220
            ElseIf Low7000A_RangeInt = 1000 Then
                Return 115
            ElseIf Low7000A_RangeInt = 12000 Then
                Return 30
            ElseIf Low7000A_RangeInt = 16000 Then
                Return 30
            End If
        ElseIf PrimaryTrace.PulseWidth = "3000ns" Then
            If Low7000A_RangeInt = 125 Then
                Return 3000
            ElseIf Low7000A_RangeInt = 1000 Then
                Return 330
            ElseIf Low7000A_RangeInt = 12000 Then
                Return 45
            ElseIf Low7000A_RangeInt = 16000 Then
                Return 40
            ElseIf Low7000A_RangeInt = 32000 Then
                Return 20
            End If
        ElseIf PrimaryTrace.PulseWidth = "10000ns" Then
            If Low7000A_RangeInt = 12000 Then
                Return 90
            ElseIf Low7000A_RangeInt = 16000 Then
                Return 80
            ElseIf Low7000A_RangeInt = 32000 Then
                Return 40
            End If
        ElseIf PrimaryTrace.PulseWidth = "20000ns" Then
            If Low7000A_RangeInt = 12000 Then
                Return 180
            ElseIf Low7000A_RangeInt = 16000 Then
                Return 140
            ElseIf Low7000A_RangeInt = 32000 Then
                Return 70
            End If
        End If
    End Function

    ''' <summary>
    ''' Gives the number of curve points skipped at the start of the trace, looked up directly from
    ''' Range and PulseWidth. For example, "128km" with "3000ns" returns 68. A combination not
    ''' listed returns 0.
    ''' </summary>
    Private Function _7000A_GetInitialReflectionDeadzone() As Integer
        If (PrimaryTrace.Range = "250m" Or PrimaryTrace.Range = "500m" Or PrimaryTrace.Range = "1km") Then
            If PrimaryTrace.PulseWidth = "5ns" Then
                Return 100
            ElseIf PrimaryTrace.PulseWidth = "10ns" Then
                Return 100
            ElseIf PrimaryTrace.PulseWidth = "30ns" Then
                Return 100
            ElseIf PrimaryTrace.PulseWidth = "100ns" Then
                Return 160
            ElseIf PrimaryTrace.PulseWidth = "300ns" Then
                Return 380
            End If
        ElseIf PrimaryTrace.Range = "4km" Then
            If PrimaryTrace.PulseWidth = "10ns" Then
                Return 25
            ElseIf PrimaryTrace.PulseWidth = "30ns" Then
                Return 55
            ElseIf PrimaryTrace.PulseWidth = "100ns" Then
                Return 65
            ElseIf PrimaryTrace.PulseWidth = "300ns" Then
                Return 95
            ElseIf PrimaryTrace.PulseWidth = "1000ns" Then
                Return 235
            End If
        ElseIf PrimaryTrace.Range = "16km" Then
            If PrimaryTrace.PulseWidth = "30ns" Then
                Return 10
            ElseIf PrimaryTrace.PulseWidth = "100ns" Then
                Return 30
            ElseIf PrimaryTrace.PulseWidth = "300ns" Then
                Return 40
            ElseIf PrimaryTrace.PulseWidth = "1000ns" Then
                Return 110
            ElseIf PrimaryTrace.PulseWidth = "3000ns" Then
                Return 400
            End If
        ElseIf PrimaryTrace.Range = "64km" Then
            If PrimaryTrace.PulseWidth = "300ns" Then
                Return 10
            ElseIf PrimaryTrace.PulseWidth = "1000ns" Then
                Return 30
            ElseIf PrimaryTrace.PulseWidth = "3000ns" Then
                Return 90
            ElseIf PrimaryTrace.PulseWidth = "10000ns" Then
                Return 115
            ElseIf PrimaryTrace.PulseWidth = "20000ns" Then
                Return 250
            End If
        ElseIf PrimaryTrace.Range = "128km" Then
            If PrimaryTrace.PulseWidth = "300ns" Then
                Return 8
            ElseIf PrimaryTrace.PulseWidth = "1000ns" Then
                Return 23
            ElseIf PrimaryTrace.PulseWidth = "3000ns" Then
                Return 68
            ElseIf PrimaryTrace.PulseWidth = "10000ns" Then
                Return 113
            ElseIf PrimaryTrace.PulseWidth = "20000ns" Then
                Return 188
            End If
        ElseIf PrimaryTrace.Range = "256km" Then
            If PrimaryTrace.PulseWidth = "1000ns" Then
                Return 15
            ElseIf PrimaryTrace.PulseWidth = "3000ns" Then
                Return 45
            ElseIf PrimaryTrace.PulseWidth = "10000ns" Then
                Return 60
            ElseIf PrimaryTrace.PulseWidth = "20000ns" Then
                Return 80
            End If
        End If
    End Function
End Class
