' Reads the event table embedded in the primary trace's file text, fills the event and link list
' views, and plots a marker on the graph for each event. GetEventsFromFile parses one row per line
' into EventTableEntry objects. Rows typed Link go to PrimaryTrace.LinkTable and all others go to
' PrimaryTrace.EventTable; the last link row may then be appended to the event table, which is
' sorted by distance. The sorted table drives both the list rows and the marker points, and
' EventIndex receives each row's trace point index in the same order. DoPassFailAnalysis runs
' last, after all rows and markers exist.
Imports ZedGraph
Imports System.Math
Imports CodersLab.Windows.Controls
Imports System.Threading
Imports System.Drawing.Printing
Imports System.Drawing


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns False and leaves every list and table untouched when the file text has no
    ''' [EventTable] tag; otherwise it rebuilds everything and returns True. Tables are indexed from
    ''' 1 to Count throughout.
    ''' </summary>
    Public Function GetEventsFromFile() As Boolean
        'Get Event Table:
        Dim tmpEventTableEntry, tmpEventTableEntry_tmp As EventTableEntry
        Dim tmpEventTableString() As String
        Dim tmpEventTableString_single As String
        Dim tmpEventTableString_section() As String
        Dim pEventTable As Integer = 0
        Dim EventMarkers(6) As PointPairList

        ' Prepares one named marker series per symbol type; the plotting code below looks these
        ' series up by name, so the names must match the strings used there.
        Me.EventMarkers(EventMarkers(0), "EventMarkerType0", SymbolType.Triangle)
        Me.EventMarkers(EventMarkers(1), "EventMarkerType1", SymbolType.TriangleDown)
        Me.EventMarkers(EventMarkers(2), "EventMarkerType2", SymbolType.Diamond)
        Me.EventMarkers(EventMarkers(3), "EventMarkerType3", SymbolType.Square)
        Me.EventMarkers(EventMarkers(4), "EventMarkerType4", SymbolType.Circle)
        Me.EventMarkers(EventMarkers(5), "EventMarkerType5", SymbolType.XCross)
        Me.EventMarkers(EventMarkers(6), "EventmarkerType6", CType(99, SymbolType))

        pEventTable = PrimaryTrace.FileString.IndexOf("[EventTable]")
        If pEventTable = -1 Then
            Return False
        End If
        ' Clearing happens only after the tag is found, so a file without an event table keeps the
        ' previously shown events.
        EventList.Items.Clear()
        LinkList.Items.Clear()
        PrimaryTrace.EventTable.Clear()
        PrimaryTrace.LinkTable.Clear()
        EventIndex.Clear()
        tmpEventTableString_single = MyGetParam(PrimaryTrace.FileString, "[EventTable]", "[/EventTable]")
        ' Rows are split on carriage returns alone. With CR LF endings, every row after the first
        ' keeps a leading line feed, and a bare line feed leaves a one-character entry that the
        ' checks below skip.
        tmpEventTableString = tmpEventTableString_single.Split(vbCr.ToCharArray)
        tmpEventTableEntry = New EventTableEntry
        For Each tmpEventTableString_single In tmpEventTableString
            If tmpEventTableString_single = "" Then
                Continue For
            ElseIf tmpEventTableString_single.Length = 1 Then
                Continue For
            End If
            tmpEventTableString_section = tmpEventTableString_single.Split(",".ToCharArray)
            tmpEventTableEntry_tmp = New EventTableEntry
            ' When the culture writes decimals with a comma, fields are separated by | instead, so
            ' numbers like 1,25 stay in one field; this replaces the comma split just above. A row
            ' needs at least six fields or the indexing below throws.
            If Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                tmpEventTableString_section = tmpEventTableString_single.Split("|".ToCharArray)
            Else
                tmpEventTableString_section = tmpEventTableString_single.Split(",".ToCharArray)
            End If
            ' Field 0 is parsed as a double in the current culture and rounded by CInt with
            ' banker's rounding, so 12.5 becomes 12; it is later used as a point index into the
            ' trace curve.
            tmpEventTableEntry_tmp.Index = CInt(Convert.ToDouble(tmpEventTableString_section(0)))
            tmpEventTableEntry_tmp.Label_Distance = tmpEventTableString_section(1)
            tmpEventTableEntry_tmp.Label_Splice = tmpEventTableString_section(2)
            tmpEventTableEntry_tmp.Label_DbPerKm = tmpEventTableString_section(3)
            tmpEventTableEntry_tmp.Label_TwoPoint = tmpEventTableString_section(4)
            tmpEventTableEntry_tmp.Label_Type = tmpEventTableString_section(5)
            ' Each Link row is copied into tmpEventTableEntry, so when several appear only the
            ' last one reaches the event table after the loop, while LinkTable keeps all of them.
            If tmpEventTableEntry_tmp.Label_Type = "Link" Then
                PrimaryTrace.LinkTable.Add(tmpEventTableEntry_tmp, Nothing, Nothing, Nothing)
                tmpEventTableEntry.Index = tmpEventTableEntry_tmp.Index
                tmpEventTableEntry.Label_Distance = tmpEventTableEntry_tmp.Label_Distance
                tmpEventTableEntry.Label_Splice = tmpEventTableEntry_tmp.Label_Splice
                tmpEventTableEntry.Label_DbPerKm = tmpEventTableEntry_tmp.Label_DbPerKm
                tmpEventTableEntry.Label_TwoPoint = tmpEventTableEntry_tmp.Label_TwoPoint
                tmpEventTableEntry.Label_Type = tmpEventTableEntry_tmp.Label_Type
            Else
                PrimaryTrace.EventTable.Add(tmpEventTableEntry_tmp, Nothing, Nothing, Nothing)
                ' The count is checked after adding, so the table stops at exactly 100 ordinary
                ' events; rows after that, including any later Link row, are never read.
                If PrimaryTrace.EventTable.Count >= 100 Then                  'limit number of trace events to 100 for processing reasons
                    Exit For
                End If
            End If
        Next
        ' Only a link row with a positive Index is appended, and it can take the table to 101
        ' entries.
        If tmpEventTableEntry.Index > 0 Then
            PrimaryTrace.EventTable.Add(tmpEventTableEntry, Nothing, Nothing, Nothing)
        End If
        'sort event table by distance to put the link entry in event table where it belongs
        Dim i, j As Integer
        Dim lowentry As Integer
        Dim lowvalue, curvalue As Double
        Dim tmpEntry As EventTableEntry
        ' Selection sort in place: for each position i, entries i to Count are scanned for the
        ' smallest distance, which is then swapped into i. Example with distances 5, 2, 9: i=1
        ' finds 2 at position 2 and swaps, giving 2, 5, 9; at i=2, 5 is already in place, so
        ' nothing moves.
        For i = 1 To PrimaryTrace.EventTable.Count - 1
            lowentry = 999
            lowvalue = 999
            For j = i To PrimaryTrace.EventTable.Count
                ' The last two characters of the distance label are cut off before CDbl parses the
                ' rest in the current culture, so a label such as 0.85km compares as 0.85. The
                ' strict less-than keeps the first of equal distances.
                curvalue = CDbl(PrimaryTrace.EventTable(j).Label_Distance.ToString.Substring(0, PrimaryTrace.EventTable(j).Label_Distance.ToString.Length - 2))
                If curvalue < lowvalue Then
                    lowvalue = curvalue
                    lowentry = j
                End If
            Next j
            ' The swap copies all six fields through tmpEntry instead of exchanging the objects in
            ' the collection.
            If lowentry <> i Then
                tmpEntry = New EventTableEntry
                tmpEntry.Label_Distance = PrimaryTrace.EventTable(i).Label_Distance
                tmpEntry.Label_Splice = PrimaryTrace.EventTable(i).Label_Splice
                tmpEntry.Label_DbPerKm = PrimaryTrace.EventTable(i).Label_DbPerKm
                tmpEntry.Label_TwoPoint = PrimaryTrace.EventTable(i).Label_TwoPoint
                tmpEntry.Label_Type = PrimaryTrace.EventTable(i).Label_Type
                tmpEntry.Index = PrimaryTrace.EventTable(i).Index
                PrimaryTrace.EventTable(i).Label_Distance = PrimaryTrace.EventTable(lowentry).Label_Distance
                PrimaryTrace.EventTable(i).Label_Splice = PrimaryTrace.EventTable(lowentry).Label_Splice
                PrimaryTrace.EventTable(i).Label_DbPerKm = PrimaryTrace.EventTable(lowentry).Label_DbPerKm
                PrimaryTrace.EventTable(i).Label_TwoPoint = PrimaryTrace.EventTable(lowentry).Label_TwoPoint
                PrimaryTrace.EventTable(i).Label_Type = PrimaryTrace.EventTable(lowentry).Label_Type
                PrimaryTrace.EventTable(i).Index = PrimaryTrace.EventTable(lowentry).Index

                PrimaryTrace.EventTable(lowentry).Label_Distance = tmpEntry.Label_Distance
                PrimaryTrace.EventTable(lowentry).Label_Splice = tmpEntry.Label_Splice
                PrimaryTrace.EventTable(lowentry).Label_DbPerKm = tmpEntry.Label_DbPerKm
                PrimaryTrace.EventTable(lowentry).Label_TwoPoint = tmpEntry.Label_TwoPoint
                PrimaryTrace.EventTable(lowentry).Label_Type = tmpEntry.Label_Type
                PrimaryTrace.EventTable(lowentry).Index = tmpEntry.Index
            End If
        Next i

        Dim curEventIndex As Integer
        ' Each sorted entry becomes one list row, numbered from 1. The sub-items run distance,
        ' splice, two-point, dB/km, type, then a blank column, which differs from the field order
        ' in the file.
        For i = 1 To PrimaryTrace.EventTable.Count
            EventList.Items.Add(i.ToString)
            EventList.Items(EventList.Items.Count - 1).UseItemStyleForSubItems = False
            EventList.Items(EventList.Items.Count - 1).SubItems.Add(PrimaryTrace.EventTable(i).Label_Distance)
            EventList.Items(EventList.Items.Count - 1).SubItems.Add(PrimaryTrace.EventTable(i).Label_Splice)
            EventList.Items(EventList.Items.Count - 1).SubItems.Add(PrimaryTrace.EventTable(i).Label_TwoPoint)
            EventList.Items(EventList.Items.Count - 1).SubItems.Add(PrimaryTrace.EventTable(i).Label_DbPerKm)
            EventList.Items(EventList.Items.Count - 1).SubItems.Add(PrimaryTrace.EventTable(i).Label_Type)
            EventList.Items(EventList.Items.Count - 1).SubItems.Add("")
            ' EventIndex is filled in row order, so its k-th item belongs to the k-th list row.
            curEventIndex = PrimaryTrace.EventTable(i).Index
            EventIndex.Add(curEventIndex)
            ' The stored Index selects a point on the primary trace's curve, so it must lie within
            ' that curve's point range; the marker takes that point's X and its Y plus a vertical
            ' offset.
            Dim X As Double = OTDR_Graph.GraphPane.CurveList.Item(PrimaryTrace.Node.Name).Points(curEventIndex).X
            Dim Y As Double = OTDR_Graph.GraphPane.CurveList.Item(PrimaryTrace.Node.Name).Points(curEventIndex).Y
            ' Splice and Gain markers sit 1 unit above the trace, Macro 4 below and the other
            ' types 1 below. Image indexes do not follow the marker numbers: ??? uses image 6 and
            ' Macro uses image 5.
            If PrimaryTrace.EventTable(i).Label_Type = "Splice" Then
                OTDR_Graph.GraphPane.CurveList.Item("EventMarkerType1").AddPoint(X, Y + 1.0)
                EventList.Items(EventList.Items.Count - 1).ImageIndex = 1
            ElseIf PrimaryTrace.EventTable(i).Label_Type = "Gain" Then
                OTDR_Graph.GraphPane.CurveList.Item("EventMarkerType2").AddPoint(X, Y + 1.0)
                EventList.Items(EventList.Items.Count - 1).ImageIndex = 2
            ElseIf PrimaryTrace.EventTable(i).Label_Type = "End" Then
                OTDR_Graph.GraphPane.CurveList.Item("EventMarkerType3").AddPoint(X, Y - 1.0)
                EventList.Items(EventList.Items.Count - 1).ImageIndex = 3
            ElseIf PrimaryTrace.EventTable(i).Label_Type = "Ghost" Then
                OTDR_Graph.GraphPane.CurveList.Item("EventMarkerType4").AddPoint(X, Y - 1.0)
                EventList.Items(EventList.Items.Count - 1).ImageIndex = 4
            ElseIf PrimaryTrace.EventTable(i).Label_Type = "Sat" Then
                OTDR_Graph.GraphPane.CurveList.Item("EventMarkerType0").AddPoint(X, Y - 1.0)
                EventList.Items(EventList.Items.Count - 1).ImageIndex = 0
            ElseIf PrimaryTrace.EventTable(i).Label_Type = "???" Then
                OTDR_Graph.GraphPane.CurveList.Item("EventMarkerType5").AddPoint(X, Y - 1.0)
                EventList.Items(EventList.Items.Count - 1).ImageIndex = 6
            ElseIf PrimaryTrace.EventTable(i).Label_Type = "Macro" Then
                OTDR_Graph.GraphPane.CurveList.Item("EventMarkerType6").AddPoint(X, Y - 4.0)
                EventList.Items(EventList.Items.Count - 1).ImageIndex = 5
            Else
                ' Any unrecognised type gets the same marker and image as Sat.
                Dim tmp As String = PrimaryTrace.EventTable(i).Label_Type
                OTDR_Graph.GraphPane.CurveList.Item("EventMarkerType0").AddPoint(X, Y - 1.0)
                EventList.Items(EventList.Items.Count - 1).ImageIndex = 0
            End If

        Next i
        Dim m As Integer
        ' Any count other than exactly one link row, including none, shows LinkListEmpty with an
        ' error line, given LinkList's position and size so it takes its place.
        If PrimaryTrace.LinkTable.Count <> 1 Then
            LinkListEmpty.Visible = True
            LinkListEmpty.Items.Clear()
            LinkListEmpty.Items.Add("Link Error: Please make sure there is only one end of fiber event")
            LinkListEmpty.Location = LinkList.Location
            LinkListEmpty.Size = LinkList.Size
        Else
            ' With exactly one link this loop runs once; the row is labelled E with a blank second
            ' column and uses the same image as End events.
            For m = 1 To PrimaryTrace.LinkTable.Count
                LinkListEmpty.Visible = False
                LinkList.Items.Add("E")
                LinkList.Items(LinkList.Items.Count - 1).UseItemStyleForSubItems = False
                LinkList.Items(LinkList.Items.Count - 1).SubItems.Add("")
                LinkList.Items(LinkList.Items.Count - 1).SubItems.Add(PrimaryTrace.LinkTable(m).Label_Distance)
                LinkList.Items(LinkList.Items.Count - 1).SubItems.Add(PrimaryTrace.LinkTable(m).Label_Splice)
                LinkList.Items(LinkList.Items.Count - 1).SubItems.Add(PrimaryTrace.LinkTable(m).Label_TwoPoint)
                LinkList.Items(LinkList.Items.Count - 1).SubItems.Add(PrimaryTrace.LinkTable(m).Label_DbPerKm)
                LinkList.Items(LinkList.Items.Count - 1).SubItems.Add(PrimaryTrace.LinkTable(m).Label_Type)
                LinkList.Items(LinkList.Items.Count - 1).ImageIndex = 3
            Next
        End If
        'now adjust the endpoint markers according to pass fail results.
        DoPassFailAnalysis()
        ' True only means the tag was found, even if no rows were listed.
        Return True

    End Function

End Class
