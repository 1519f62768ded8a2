' Handles the event-table menu actions of the main form: removing, modifying and relabelling OTDR
' trace events, setting a launch or receive point, and refreshing event analysis. Two parallel
' stores are kept in step: the EventList rows and the EventIndex list, which holds each row's
' sample index into the primary trace curve at the same position, so every removal takes out both.
' For .sor (Telcordia) traces, changes are made on the list view and then written back through
' TelcordiaFile Load, SaveEventTable_Telcordia and Save. Other traces go through
' PrimaryTrace.EventTable, SaveEventTable and GetEventsFromFile. Loss values are the Y differences
' between sample points of the curve keyed by the trace's file path.
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports ZedGraph

Partial Public Class frmMain
  Inherits System.Windows.Forms.Form

#Region " Event Table Handling "

  ''' <summary>
  ''' Removes the selected row of a Telcordia trace's event table and its EventIndex entry. The link
  ''' row is dropped when its distance equals the removed event's, the rows that follow are
  ''' renumbered, and the loss is recomputed on the row that moves up into the gap. Only the list
  ''' view and EventIndex change here; the caller writes the result back to the file.
  ''' </summary>
  Private Sub RemoveEvent_Click_Telcordia()


    If EventList.SelectedItems.Count = 0 Then Exit Sub

    Dim _SelectedEvent As ListViewItem = EventList.SelectedItems(0)

    ' _PrevIndex holds the selected row's position, not the previous row's. _PrevDistance and
    ' _NextDistance are the sample indices of the neighbouring rows, left at 0 when a neighbour is
    ' missing.
    Dim _PrevDistance As Integer
    Dim _PrevIndex As Integer
    Dim _NextDistance As Integer
    Dim _NextIndex As Integer
    Dim uindex As Integer

    Dim _PrevItem As ListViewItem = Nothing
    Dim _NextItem As ListViewItem = Nothing

    _PrevDistance = 0
    _NextDistance = 0

    _PrevIndex = _SelectedEvent.Index
    _NextIndex = 0

    If _SelectedEvent.Index <> 0 Then
      _PrevItem = EventList.Items(_SelectedEvent.Index - 1)
      _PrevDistance = CInt(EventIndex(_PrevIndex - 1))
    End If

    If _SelectedEvent.Index < EventList.Items.Count - 1 Then
      _NextItem = EventList.Items(_SelectedEvent.Index + 1)
      _NextDistance = CInt(EventIndex(_PrevIndex + 1))
    End If


    Try
      Dim _SelectedDistance, _ComparisonDistance, _RemovedDistance As Double
      Dim LastEventPointer As Boolean
      LastEventPointer = False
      ' Distances are shown with a unit suffix, with or without a space, e.g. "1.234 KM" or
      ' "1.234KM"; both forms are cut back to "1.234" before parsing.
      Dim LastEventStr As String = _SelectedEvent.SubItems(1).Text.ToUpper

      If LastEventStr.EndsWith(" KM") Or LastEventStr.EndsWith(" KF") Or LastEventStr.EndsWith(" MI") Or LastEventStr.EndsWith(" FT") Then
        LastEventStr = LastEventStr.Substring(0, LastEventStr.Length - 3)
      ElseIf LastEventStr.EndsWith("KM") Or LastEventStr.EndsWith("KF") Or LastEventStr.EndsWith("MI") Or LastEventStr.EndsWith("FT") Then
        LastEventStr = LastEventStr.Substring(0, LastEventStr.Length - 2)
      End If

      _SelectedDistance = Convert.ToDouble(LastEventStr)
      ' The first link row's distance is parsed the same way. A parse failure or an empty link
      ' list lands in the empty Catch, and the removal still goes on.
      Dim CmpAuxDist = LinkList.Items(0).SubItems(2).Text.ToUpper
      If CmpAuxDist.EndsWith(" KM") Or CmpAuxDist.EndsWith(" KF") Or CmpAuxDist.EndsWith(" MI") Or CmpAuxDist.EndsWith(" FT") Then
        CmpAuxDist = CmpAuxDist.Substring(0, CmpAuxDist.Length - 3)
      ElseIf CmpAuxDist.EndsWith("KM") Or CmpAuxDist.EndsWith("KF") Or CmpAuxDist.EndsWith("MI") Or CmpAuxDist.EndsWith("FT") Then
        CmpAuxDist = CmpAuxDist.Substring(0, CmpAuxDist.Length - 2)
      End If

      _RemovedDistance = Convert.ToDouble(CmpAuxDist)
      ' The link row is only dropped when both parsed values match exactly.
      If _RemovedDistance = _SelectedDistance Then LinkList.Items(0).Remove()

    Catch ex As Exception

    End Try

    ' EventIndex is removed at the same position as the row so the two lists stay aligned.
    EventIndex.RemoveAt(_PrevIndex)


    EventList.Items.Remove(_SelectedEvent)
    'Renumber all later events in the event table
    For uindex = _PrevIndex To EventList.Items.Count - 1
      Dim _EventNumber As Integer
      Try
        ' Rows whose number column is not numeric, such as "L" or "R" markers, throw here and are
        ' skipped, so they keep their label.
        _EventNumber = Convert.ToInt32(EventList.Items(uindex).SubItems(0).Text)
      Catch ex As Exception
        Continue For
      End Try
      _EventNumber -= 1
      EventList.Items(uindex).SubItems(0).Text = _EventNumber.ToString

    Next

    'If the next item is nothing, no more calculations can be done
    If _NextItem Is Nothing Then Exit Sub

    'Update loss values between the adjacent events
    Dim LossPoints As CurveItem
    LossPoints = OTDR_Graph.GraphPane.CurveList.Item(PrimaryTrace.FilePath)
    Dim ZeroDistance As Integer

    ' With no previous event, the loss span starts after the initial reflection dead zone.
    ' Otherwise it starts one event dead zone past the previous event's sample index. E.g. a
    ' previous event at sample 500 and an event dead zone of 40 give a start of 540, and the loss
    ' is trace Y at 540 minus Y at the next event's sample.
    If _PrevItem Is Nothing Then
      ZeroDistance = _7000A_GetInitialReflectionDeadzone()
    Else

      ZeroDistance = _7000A_GetEventDeadzone() + _PrevDistance
    End If
    Dim LossdBperKm As String = dBperKmLoss(ZeroDistance, _NextDistance)
    ' Formatted to three decimals with a leading zero, no parentheses for negatives and no digit
    ' grouping. Column 3 gets the two-point loss and column 4 the dB/km value.
    Dim LossdBTwoPoint As String = FormatNumber(LossPoints.Points(ZeroDistance).Y - LossPoints.Points(_NextDistance).Y, 3, TriState.True, TriState.False, TriState.False) & "dB"
    _NextItem.SubItems(3).Text = LossdBTwoPoint
    _NextItem.SubItems(4).Text = LossdBperKm

  End Sub

  ''' <summary>
  ''' Telcordia traces take the list-view path and are saved straight back to the .sor file. Other
  ''' traces delete the selected event and also the nearest event after it, then rebuild the single
  ''' link entry and save and reload the table. Finally, that following event's old type code and
  ''' sample index are passed to ReAddEvent.
  ''' </summary>
  Private Sub RemoveEvent_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RemoveEvent.Click

    ' The node name's suffix, compared case-insensitively, picks the file format.
    If PrimaryTrace.Node.Name.ToUpper.EndsWith("SOR") Then
      RemoveEvent_Click_Telcordia()
      Dim telf As New frmTelcordiaHeader.TelcordiaFile(PrimaryTrace.FilePath)
      telf.Load()
      Call SaveEventTable_Telcordia(telf)
      telf.Save()
      Call UpdateSchematicImage()
      Exit Sub
    End If

    If EventList.SelectedItems.Count = 0 Then Exit Sub
    Dim SelIndex As Integer
    ' EventTable is keyed by the event number shown in the row's first column; SelIndex is that
    ' event's sample index on the trace.
    SelIndex = PrimaryTrace.EventTable.Item(Convert.ToInt16(EventList.SelectedItems(0).Text)).Index
    DeleteEvent(CInt(EventList.SelectedItems(0).Text))

    ' 99999 is a sentinel meaning no later event was found. The loop keeps the smallest sample
    ' index greater than SelIndex, i.e. the event directly after the removed one.
    Dim LabelDist As Integer = 99999
    Dim Pos As Integer = 0
    Dim LabelType As String = ""
    Dim ReplacementType As Integer = 0

    For X As Integer = 1 To PrimaryTrace.EventTable.Count
      If PrimaryTrace.EventTable.Item(X).Index > SelIndex And PrimaryTrace.EventTable.Item(X).Index < LabelDist Then
        LabelDist = PrimaryTrace.EventTable.Item(X).Index
        Pos = X
        LabelType = PrimaryTrace.EventTable.Item(X).Label_Type
      End If
    Next
    ' The type is turned into the same codes ModifyEvent_Click uses for cmbEventType (Splice 1,
    ' Gain 2, End 3, Ghost 4, ??? 5, anything else 0).
    If (LabelDist <> 99999) Then
      If LabelType = "Splice" Then
        ReplacementType = 1
      ElseIf LabelType = "Gain" Then
        ReplacementType = 2
      ElseIf LabelType = "End" Then
        ReplacementType = 3
      ElseIf LabelType = "Ghost" Then
        ReplacementType = 4
      ElseIf LabelType = "???" Then
        ReplacementType = 5
      Else
        ReplacementType = 0
      End If
      ' Pos is the loop position in EventTable, used here as the event number; this event is
      ' removed now and handed to ReAddEvent after the reload.
      DeleteEvent(Pos)
    End If


    Dim MoreThanOneEv As Boolean = False
    Dim NoEndEvId As Boolean = False
    ' 9999 marks that no End event has been seen yet. The loop stops at the second End it meets,
    ' leaving EndEvent on the first.
    EndEvent = 9999
    For X As Integer = 1 To PrimaryTrace.EventTable.Count
      If PrimaryTrace.EventTable.Item(X).Label_Type = "End" Then
        If EndEvent <> 9999 Then
          MoreThanOneEv = True
          Exit For
        End If
        EndEvent = X
      End If
    Next
    If EndEvent = 9999 Then NoEndEvId = True
    ' The link entry is only built when exactly one End event exists; otherwise the link list
    ' shows an error message instead.
    If MoreThanOneEv Or NoEndEvId Then
      LinkListEmpty.Items.Clear()
      LinkListEmpty.Items.Add("Link Error: Please make sure there is only one end of fiber event.")
      LinkListEmpty.Visible = True
    Else
      Dim LossPoints As CurveItem
      LossPoints = OTDR_Graph.GraphPane.CurveList.Item(PrimaryTrace.FilePath)


      Dim NewEventEnt As EventTableEntry
      NewEventEnt = New EventTableEntry
      ' The link's two-point loss runs from sample 32 to the End event's sample index, as does its
      ' dB/km value. E.g. Y of 10.5 at sample 32 and 3.2 at the end gives "7.30 dB".
      Dim AddrLossTwoPoint As Single = LossPoints.Points(32).Y - LossPoints.Points(PrimaryTrace.EventTable.Item(EndEvent).Index).Y

      NewEventEnt.Label_Type = "Link"
      NewEventEnt.Label_Distance = (PrimaryTrace.EventTable.Item(EndEvent).Label_Distance)
      NewEventEnt.Label_Splice = ("N/A")
      NewEventEnt.Label_TwoPoint = FormatNumber(AddrLossTwoPoint, 2) & " dB"
      NewEventEnt.Label_DbPerKm = dBperKmLoss(32, PrimaryTrace.EventTable.Item(EndEvent).Index)
      PrimaryTrace.EventTable.Add(NewEventEnt)
      LinkListEmpty.Visible = False
    End If
    ' Renumbering makes the event numbers contiguous again after up to two deletions, before the
    ' table is saved.
    Call RenumberEvents()


    SaveEventTable()
    GetEventsFromFile()
    OTDR_Graph.Refresh()

    ' Runs after GetEventsFromFile so the restored event goes into the freshly loaded table.
    If (LabelDist <> 99999) Then ReAddEvent(ReplacementType, LabelDist)
    Call UpdateSchematicImage()
  End Sub


  ''' <summary>
  ''' Marks the selected row as the receive point by replacing its number with "R", then saves the
  ''' table to the .sor file; non-Telcordia traces are ignored.
  ''' </summary>
  Private Sub SetReceive_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SetReceive.Click
    If Not (PrimaryTrace.Node.Name.ToUpper.EndsWith("SOR")) Then Exit Sub
    If EventList.SelectedItems.Count = 0 Then Exit Sub
    Dim _Item As ListViewItem = EventList.SelectedItems(0)
    _Item.SubItems(0).Text = "R"
    Dim telf As New frmTelcordiaHeader.TelcordiaFile(PrimaryTrace.FilePath)
    telf.Load()
    Call SaveEventTable_Telcordia(telf)
    telf.Save()
    telf = Nothing
    Call UpdateSchematicImage()
  End Sub

  ''' <summary>
  ''' Makes the selected event the launch point of a Telcordia trace. Earlier rows are dropped,
  ''' every distance is measured again from the launch, and all curves are shifted left by the
  ''' launch distance. The link loss is then recomputed, and the file is copied to ".orig" before
  ''' the user offset and event table are written.
  ''' </summary>
  Private Sub SetLaunch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SetLaunch.Click
    If Not (PrimaryTrace.Node.Name.ToUpper.EndsWith("SOR")) Then Exit Sub
    If EventList.SelectedItems.Count = 0 Then Exit Sub

    Dim _SelectedItem As ListViewItem = EventList.SelectedItems(0)
    Dim _SelectedIndex As Integer = _SelectedItem.Index
    Dim _PrevItem As ListViewItem = Nothing
    Dim _NextItem As ListViewItem = Nothing
    Dim _PrevIndex As Integer = 0
    Dim _NextIndex As Integer = 0
    Dim _EndItem As ListViewItem = Nothing
    Dim _EndIndex As Integer = 0
    Dim uindex As Integer
    Dim TotalSamplesCount As Integer
    Dim UnitVal As String = ""
    Dim DistanceInUnits As Double = 0.0

    'Locate items adjacent to the selected item
    If _SelectedItem.Index <> 0 Then
      _PrevItem = EventList.Items(_SelectedIndex - 1)
      _PrevIndex = CInt(EventIndex.Item(_SelectedIndex - 1))
    End If

    If _SelectedItem.Index < EventList.Items.Count - 1 Then
      _NextItem = EventList.Items(_SelectedIndex + 1)
      _NextIndex = CInt(EventIndex.Item(_SelectedIndex + 1))
    End If

    'Find the end point
    For uindex = 0 To EventList.Items.Count - 1
      ' Column 5 holds the event type. The first "End" row gives the end sample index used for the
      ' link loss below.
      If EventList.Items(uindex).SubItems(5).Text = "End" Then
        _EndItem = EventList.Items(uindex)
        _EndIndex = EventIndex.Item(uindex)
        Exit For
      End If
    Next

    'No end event, default to last Item in EventList
    If _EndItem Is Nothing Then
      _EndItem = EventList.Items(EventList.Items.Count - 1)
      _EndIndex = EventIndex.Item(EventList.Items.Count - 1)
    End If


    'Remove all items before this event
    If _SelectedIndex > 0 Then
     ' Removing item 0 once per earlier row leaves the selected row at position 0 in both
     ' EventList and EventIndex. _EndIndex is a sample index, not a position, so it stays valid.
     For uIndex = 0 To _SelectedIndex - 1
       EventList.Items.Remove(EventList.Items(0))
       EventIndex.RemoveAt(0)
     Next
    End If

    'Select the first item
    _SelectedIndex = 0
    Dim _SelectedDistance As Integer = EventIndex.Item(0)
    Dim dblSelectedDistance As Double
    Try
      ' The distance text is split into a number and its last two characters as the unit, e.g.
      ' "0.500km" gives 0.5 and "km". A failure cancels the action with a warning before anything
      ' is shifted.
      dblSelectedDistance = Convert.ToDouble(EventList.Items(_SelectedIndex).SubItems(1).Text.Substring(0,EventList.Items(_SelectedIndex).SubItems(1).Text.Length - 2))
      UnitVal = EventList.Items(_SelectedIndex).SubItems(1).Text.Substring(EventList.Items(_SelectedIndex).SubItems(1).Text.Length - 2, 2)
    Catch ex As Exception
      MessageBox.Show("Could not determine event distance, action cancelled.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
      Exit Sub
    End Try

      ' Gives units per sample: the launch distance divided by its sample index. E.g. 0.5 at
      ' sample 400 gives 0.00125, so a row at sample 2000 becomes 0.00125 × (2000 − 400) = 2.000
      ' with the same unit.
      DistanceInUnits = dblSelectedDistance / _SelectedDistance


    Dim dblCalculatedDistance As Double
    For i As Integer = 0 To EventIndex.Count - 1
      dblCalculatedDistance = (DistanceInUnits * (EventIndex.Item(i) - _SelectedDistance))
      EventList.Items(i).SubItems(1).Text = dblCalculatedDistance.ToString("F3") & UnitVal
      If (EventList.Items(i).SubItems(5).Text = "End") Then
        ' The End row's new distance is copied into the link row's distance column.
        LinkList.Items(0).SubItems(2).Text = EventList.Items(i).SubItems(1).Text
      End If
    Next

    EventList.Items(_SelectedIndex).SubItems(0).Text = "L"

    uindex = 1
    Dim _EventNumber As Integer
    ' Rows after the launch are numbered 1, 2, … in order. The old number is parsed only as a
    ' check: the first non-numeric row, such as "R", ends the renumbering, so it and later rows
    ' keep their text.
    For _EventNumber = _SelectedIndex + 1 To EventList.Items.Count - 1
      Try
        Dim _ItemNumber As Integer
        _ItemNumber = Convert.ToInt32(EventList.Items(_EventNumber).SubItems(0).Text)
        _ItemNumber -= 1
        EventList.Items(_EventNumber).SubItems(0).Text = uindex.ToString
        uindex += 1
      Catch ex As Exception
        Exit For
      End Try
    Next


    'Update Trace Points
    For uindex = 0 To OTDR_Graph.GraphPane.CurveList.Count - 1
      ' Every curve, not just the primary trace, is shifted so the launch point sits at X = 0.
      For vindex As Integer = 0 To OTDR_Graph.GraphPane.CurveList(uindex).Points.Count - 1
        OTDR_Graph.GraphPane.CurveList.Item(uindex).Points(vindex).X -= dblSelectedDistance
      Next
    Next

    'Recompute Loss Data
    Dim LossPoints As CurveItem
    LossPoints = OTDR_Graph.GraphPane.CurveList.Item(PrimaryTrace.FilePath)
    Dim ZeroDistance As UInteger
    ' The link now runs from past the launch's dead zone to the end point found above, in the
    ' link row's 2-point and dB/km columns.
    ZeroDistance = _SelectedDistance + _7000A_GetInitialReflectionDeadzone()
    Dim LossdBperKm As String = dBperKmLoss(ZeroDistance, _EndIndex)
    Dim LossdBTwoPoint As String = FormatNumber(LossPoints.Points(ZeroDistance).Y - LossPoints.Points(_EndIndex).Y, 3, TriState.True, TriState.False, TriState.False) & "dB"
    LinkList.Items(0).SubItems(4).Text = LossdBTwoPoint
    LinkList.Items(0).SubItems(5).Text = LossdBperKm

    ' The trace and map axes are shifted by the same amount as the points, and AxisChange
    ' recalculates their scales.
    OTDR_Graph.GraphPane.XAxis.Scale.Min = 0 - dblSelectedDistance
    OTDR_Graph.GraphPane.XAxis.Scale.Max -= dblSelectedDistance
    OTDR_Graph.GraphPane.AxisChange()
    OTDR_Map.GraphPane.XAxis.Scale.Min = 0 - dblSelectedDistance
    OTDR_Map.GraphPane.XAxis.Scale.Max -= dblSelectedDistance
    OTDR_Map.GraphPane.AxisChange()

    ' The unmodified file is copied to a ".orig" file beside it, overwriting any earlier copy,
    ' before the .sor file is rewritten.
    System.IO.File.Copy(PrimaryTrace.Node.Name, PrimaryTrace.Node.Name & ".orig", True)
    Dim telf As New frmTelcordiaHeader.TelcordiaFile(PrimaryTrace.FilePath)
    telf.Load()
    ' The launch distance is stored times 1000, rounded to an integer by CInt, e.g. 0.5 becomes
    ' 500.
    telf.GeneralParamsBlock.UserOffsetDistance = CInt(dblSelectedDistance * 1000)
    Call SaveEventTable_Telcordia(telf)
    telf.Save()
    telf = Nothing
    Call UpdateSchematicImage()
    Call DoZoom()
    OTDR_Graph.Refresh()
    OTDR_Map.Refresh()
  End Sub

  ''' <summary>
  ''' Index is the 1-based event number; its row and EventIndex entry sit at Index − 1. The first
  ''' marker point whose X equals the trace X at the event's sample index is removed, then the event
  ''' is taken out of EventTable, EventIndex and EventList. Exceptions in either step are swallowed,
  ''' so a failed marker lookup does not stop the removal.
  ''' </summary>
  Sub DeleteEvent(ByVal Index As Integer)
    Try
      ' The marker curve is chosen by the event's row image index.
      Dim EventType As String = "EventMarkerType" + EventList.Items(Index - 1).ImageIndex.ToString
      For X As Integer = 0 To OTDR_Graph.GraphPane.CurveList(EventType).Points.Count - 1
        If OTDR_Graph.GraphPane.CurveList(EventType).Points(X).X = OTDR_Graph.GraphPane.CurveList(PrimaryTrace.Node.Name).Points(EventIndex.Item(EventList.Items(Index - 1).Index)).X Then
          OTDR_Graph.GraphPane.CurveList(EventType).RemovePoint(X)
          Exit Try
        End If
      Next
    Catch ex As Exception
    End Try
    Try
      PrimaryTrace.EventTable.Remove(Index)
      EventIndex.RemoveAt(Index - 1)
      EventList.Items.RemoveAt(Index - 1)
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Only numeric rows whose number differs from position + 1 are rewritten, so "L" and "R" labels
  ''' stay. E.g. rows "L", "3", "4" become "L", "2", "3".
  ''' </summary>
  Sub RenumberEvents()
    Dim Item As ListViewItem
    For Each Item In EventList.Items
      If IsNumeric(Item.Text) AndAlso Item.Index <> Convert.ToInt16(Item.Text) - 1 Then
        Item.Text = (Item.Index + 1).ToString
      End If
    Next
  End Sub

  ''' <summary>
  ''' Prefills frmAddEvent with the row's distance minus its two-character unit and with its type,
  ''' using the same codes as RemoveEvent_Click. It sets ModifyingEvent before showing the form
  ''' modelessly.
  ''' </summary>
  Private Sub ModifyEvent_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ModifyEvent.Click
    If EventList.SelectedItems.Count = 0 Then Exit Sub
    ModifyingEvent = True
    frmAddEvent.Text = "Modify Event"
    frmAddEvent.Location.Text = EventList.SelectedItems(0).SubItems(1).Text.Substring(0, EventList.SelectedItems(0).SubItems(1).Text.Length - 2)
    If EventList.SelectedItems(0).SubItems(5).Text = "Splice" Then
      frmAddEvent.cmbEventType.SelectedIndex = 1
    ElseIf EventList.SelectedItems(0).SubItems(5).Text = "Gain" Then
      frmAddEvent.cmbEventType.SelectedIndex = 2
    ElseIf EventList.SelectedItems(0).SubItems(5).Text = "End" Then
      frmAddEvent.cmbEventType.SelectedIndex = 3
    ElseIf EventList.SelectedItems(0).SubItems(5).Text = "Ghost" Then
      frmAddEvent.cmbEventType.SelectedIndex = 4
    ElseIf EventList.SelectedItems(0).SubItems(5).Text = "???" Then
      frmAddEvent.cmbEventType.SelectedIndex = 5
    Else
      frmAddEvent.cmbEventType.SelectedIndex = 0
    End If
    frmAddEvent.Show()
  End Sub

  Private Sub MarkAsEnd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

  End Sub

#End Region

#Region " Event Analysis "

  Private Sub RefreshAnalysisToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RefreshAnalysisToolStripMenuItem.Click
    RefreshEventAnalysis()
  End Sub

  ''' <summary>
  ''' Recomputes each row's splice loss from its trace sample index with SpliceLoss, then refreshes
  ''' the pass/fail thresholds.
  ''' </summary>
  Public Sub RefreshSpliceLossOnEventTable()
    For uindex As Integer = 0 To EventList.Items.Count - 1
      ' Rows showing "N/A" keep that text. EventIndex is read by row position.
      If EventList.Items(uindex).SubItems(2).Text <> "N/A" Then
        Dim SpliceLossdB As String = SpliceLoss(EventIndex(uindex), True)

        EventList.Items(uindex).SubItems(2).Text = SpliceLossdB
      End If
    Next
    Call  UpdatePassFailThresholds()
  End Sub

  ''' <summary>
  ''' For .sor traces only the splice losses are recomputed and the stored events are kept. For
  ''' other traces the event table is cleared, rebuilt by AnalyzeTrace, saved and reloaded. In both
  ''' cases the schematic and graph are redrawn.
  ''' </summary>
  Public Sub RefreshEventAnalysis()
    If (PrimaryTrace.Node.Name.ToUpper.EndsWith(".SOR")) Then
      RefreshSpliceLossOnEventTable()
    Else
      PrimaryTrace.EventTable.Clear()

      If PrimaryTrace.ASeries Then
        AnalyzeTrace()
      Else
        AnalyzeTrace()
      End If

      SaveEventTable()
      GetEventsFromFile()
    End If

    UpdateSchematicImage()
    OTDR_Graph.Refresh()
  End Sub

  ''' <summary>
  ''' Converts an event's displayed distance into a sample count. It finds the first trace point at
  ''' or beyond that distance, multiplies its point index by the range's sampling resolution and by
  ''' 1.499 divided by the index of refraction, then divides by 0.00299792458 and rounds. E.g. range
  ''' "4km", IOR 1.5 and point 100 give 100 × 0.05 × 0.99933 ≈ 4.9967, then ≈ 1666.7, returned as
  ''' 1667.
  ''' </summary>
  Function _7000A_GetEventPropagationTime(ByVal EventTableIndex As Integer) As Integer
    Dim SamplingResolution As Double
    ' A range not listed here leaves SamplingResolution at 0, so the result is 0.
    If PrimaryTrace.Range = "1km" Or PrimaryTrace.Range = "250m" Or PrimaryTrace.Range = "500m" Then
      SamplingResolution = 0.0125
    ElseIf PrimaryTrace.Range = "4km" Then
      SamplingResolution = 0.05
    ElseIf PrimaryTrace.Range = "16km" Then
      SamplingResolution = 1
    ElseIf PrimaryTrace.Range = "64km" Then
      SamplingResolution = 12
    ElseIf PrimaryTrace.Range = "128km" Then
      SamplingResolution = 16
    ElseIf PrimaryTrace.Range = "256km" Then
      SamplingResolution = 32
    End If

    Dim vel As Double = 1.499 / Convert.ToDouble(PrimaryTrace.IOR)
    Dim event_str As String
    ' An index equal to the row count, one past the last event row, reads the link row's distance
    ' instead.
    If EventTableIndex = EventList.Items.Count Then
      event_str = LinkList.Items(0).SubItems(2).Text.ToUpper
    Else
      event_str = EventList.Items(EventTableIndex).SubItems(1).Text.ToUpper
    End If
    If event_str.EndsWith(" KM") Or event_str.EndsWith(" KF") Or event_str.EndsWith(" MI") Or event_str.EndsWith(" FT") Then
      event_str = event_str.Substring(0, event_str.Length - 3)
    ElseIf event_str.EndsWith("KM") Or event_str.EndsWith("KF") Or event_str.EndsWith("MI") Or event_str.EndsWith("FT") Then
      event_str = event_str.Substring(0, event_str.Length - 2)
    End If
    Dim event_dist As Double = Convert.ToDouble(event_str)

    Dim TracePoints As CurveItem = OTDR_Graph.GraphPane.CurveList(PrimaryTrace.FilePath)

    Dim PointIdx As UInteger
    ' If no point reaches the distance, PointIdx stays 0 and the result is 0.
    For i As Integer = 0 To TracePoints.NPts - 1
      If TracePoints.Points(i).X >= event_dist Then PointIdx = i : Exit For
    Next

    Dim EventPropagationTime As Double = PointIdx * SamplingResolution * vel

    Dim OTDRSampleCount As Double = EventPropagationTime / 0.00299792458
    Return Convert.ToInt32(OTDRSampleCount)

  End Function

#End Region


End Class
