' Switches which loaded trace is primary and refreshes the state that depends on it, plus helpers
' that map distances to point indices, set the zoom factor and extract a scope image block.
' ChangePrimaryTrace keeps the A/B cursors at the same X distance by reading them from the old
' primary curve and snapping them on the new one. It then moves the primary's curve to the front
' of both panes, picks constants from pulse width and wavelength, resets the splice and LSA helper
' curves, and reloads events. Only after that does it compute the zoom and redraw. The shared
' state is PrimaryTrace, Aindex, Bindex, Activeindex, LoadedTraces and ZoomFactor.
Option Explicit On
Imports System.Data.OleDb.OleDbDataReader
Imports System.Math
Imports System.IO
Imports System.Data.OleDb
Imports ZedGraph
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Partial Public Class frmMain
  Inherits System.Windows.Forms.Form

  Public Sub ChangePrimaryTrace(ByVal NewPrimaryTrace As TraceFile)
    Dim pointa As Single
    Dim pointb As Single
    Dim ListTemp As CurveList
    Dim ItemTemp As CurveItem

    If NewPrimaryTrace Is Nothing Then Exit Sub
    If NewPrimaryTrace.FilePath Is Nothing Then Exit Sub

    ' With no loaded traces or no current primary, the cursor indices are treated as raw values
    ' and scaled to a distance, so Aindex 2500 becomes 2.5. Otherwise they are read as X values
    ' from the old primary's curve.
    If LoadedTraces.Count = 0 Then
      pointa = Aindex / 1000
      pointb = Bindex / 1000
    Else
      If PrimaryTrace Is Nothing Then
        pointa = Aindex / 1000
        pointb = Bindex / 1000
      Else
        pointa = OTDR_Graph.GraphPane.CurveList(PrimaryTrace.FilePath).Points(CInt(Aindex)).X
        pointb = OTDR_Graph.GraphPane.CurveList(PrimaryTrace.FilePath).Points(CInt(Bindex)).X
      End If
    End If

    ' The +5 offset selects the highlighted node icon, so the old primary drops it here before
    ' PrimaryTrace is reassigned. It must stay paired with the +5 applied to the new primary.
    If Not PrimaryTrace Is Nothing Then
      PrimaryTrace.Node.ImageIndex -= 5
      PrimaryTrace.Node.SelectedImageIndex -= 5
    End If

    PrimaryTrace = NewPrimaryTrace
    TSB_IOR_Box.Text = PrimaryTrace.IOR

    ' Snapping runs after PrimaryTrace changes, so the saved distances are matched against the new
    ' trace's points.
    Aindex = SnapIndex("A", pointa)
    Bindex = SnapIndex("B", pointb)

    PrimaryTrace.Node.ImageIndex += 5
    PrimaryTrace.Node.SelectedImageIndex += 5

    ' Rebuilds the curve list so the curve labelled with the primary node name sits first and the
    ' others keep their order. Exit For follows Remove at once, so the loop never continues over
    ' the changed list.
    ListTemp = New CurveList
    For Each ItemTemp In OTDR_Graph.GraphPane.CurveList
      ListTemp.Add(ItemTemp)
    Next
    OTDR_Graph.GraphPane.CurveList.Clear()
    For Each ItemTemp In ListTemp
      If ItemTemp.Label.Text = PrimaryTrace.Node.Name Then
        OTDR_Graph.GraphPane.CurveList.Add(ItemTemp)
        ListTemp.Remove(ItemTemp)
        Exit For
      End If
    Next
    For Each ItemTemp In ListTemp
      OTDR_Graph.GraphPane.CurveList.Add(ItemTemp)
    Next
    ListTemp.Clear()

    ' The same reordering is applied to the map pane, reusing ListTemp after it was cleared.
    For Each ItemTemp In OTDR_Map.GraphPane.CurveList
      ListTemp.Add(ItemTemp)
    Next
    OTDR_Map.GraphPane.CurveList.Clear()
    For Each ItemTemp In ListTemp
      If ItemTemp.Label.Text = PrimaryTrace.Node.Name Then
        OTDR_Map.GraphPane.CurveList.Add(ItemTemp)
        ListTemp.Remove(ItemTemp)
        Exit For
      End If
    Next
    For Each ItemTemp In ListTemp
      OTDR_Map.GraphPane.CurveList.Add(ItemTemp)
    Next
    ListTemp.Clear()


    OTDR_Graph.GraphPane.XAxis.Title.Text = System.IO.Path.GetFileName(PrimaryTrace.FilePath)

    If AActive = True Then
      Activeindex = Aindex
    Else
      Activeindex = Bindex
    End If

    ''get the dB/Km threshold limit from the from the Pulse Width
    Select Case NewPrimaryTrace.PulseWidth
      Case "Short"
        dBKmThreshold = 32
      Case "Medium"
        dBKmThreshold = 32
      Case "Long"
        dBKmThreshold = 64
      Case "Extended"
        dBKmThreshold = 128
    End Select

    ' An unlisted wavelength likewise keeps the previous SpliceSlopeAdjust.
    Select Case NewPrimaryTrace.Wavelength
      Case 850
        SpliceSlopeAdjust = 0.003
      Case 1300
        SpliceSlopeAdjust = 0.0007
      Case 1310
        SpliceSlopeAdjust = 0.00034
      Case 1490
        SpliceSlopeAdjust = 0.00022
      Case 1550
        SpliceSlopeAdjust = 0.0002
      Case 1625
        SpliceSlopeAdjust = 0.00022
      Case 1471
        SpliceSlopeAdjust = 0.00023
      Case 1491
        SpliceSlopeAdjust = 0.00022
      Case 1511
        SpliceSlopeAdjust = 0.00021
      Case 1531
        SpliceSlopeAdjust = 0.0002
      Case 1551
        SpliceSlopeAdjust = 0.0002
      Case 1571
        SpliceSlopeAdjust = 0.0002
      Case 1591
        SpliceSlopeAdjust = 0.00021
      Case 1611
        SpliceSlopeAdjust = 0.00021
    End Select

    ' The helper curves are created once with empty point lists and only cleared on later calls.
    ' Each pair is added together, so the code treats the first curve's presence as proof that its
    ' partner exists.
    If OTDR_Graph.GraphPane.CurveList("SpliceCurve1") Is Nothing Then
      Dim CurveA As LineItem
      Dim pointsa As PointPairList
      Dim CurveB As LineItem
      Dim pointsb As PointPairList

      pointsa = New PointPairList
      pointsb = New PointPairList
      CurveA = OTDR_Graph.GraphPane.AddCurve("SpliceCurve1", pointsa, Color.Red, ZedGraph.SymbolType.Default)
      CurveA.Line.Width = 3
      CurveA.Label.IsVisible = False
      CurveA.IsVisible = True
      CurveB = OTDR_Graph.GraphPane.AddCurve("SpliceCurve2", pointsb, Color.Red, ZedGraph.SymbolType.Default)
      CurveB.Line.Width = 3
      CurveB.Label.IsVisible = False
      CurveB.IsVisible = True
    Else
      OTDR_Graph.GraphPane.CurveList("SpliceCurve1").Clear()
      OTDR_Graph.GraphPane.CurveList("SpliceCurve2").Clear()
    End If

    If OTDR_Graph.GraphPane.CurveList("LSACurve1") Is Nothing Then
      Dim CurveA As LineItem
      Dim pointsa As PointPairList
      Dim CurveB As LineItem
      Dim pointsb As PointPairList

      pointsa = New PointPairList
      pointsb = New PointPairList
      CurveA = OTDR_Graph.GraphPane.AddCurve("LSACurve1", pointsa, Color.Red, ZedGraph.SymbolType.Default)
      CurveA.Line.Width = 3
      CurveA.Label.IsVisible = False
      CurveA.IsVisible = True
      CurveB = OTDR_Graph.GraphPane.AddCurve("LSACurve2", pointsb, Color.Red, ZedGraph.SymbolType.Default)
      CurveB.Line.Width = 3
      CurveB.Label.IsVisible = False
      CurveB.IsVisible = True
    Else
      OTDR_Graph.GraphPane.CurveList("LSACurve1").Clear()
      OTDR_Graph.GraphPane.CurveList("LSACurve2").Clear()
    End If

    ' Dark blue marks cursor A as active and dark red marks cursor B.
    If AActive = True Then
      OTDR_Graph.GraphPane.CurveList("SpliceCurve1").Color = Color.DarkBlue
      OTDR_Graph.GraphPane.CurveList("SpliceCurve2").Color = Color.DarkBlue
      OTDR_Graph.GraphPane.CurveList("LSACurve1").Color = Color.DarkBlue
      OTDR_Graph.GraphPane.CurveList("LSACurve2").Color = Color.DarkBlue
    Else
      OTDR_Graph.GraphPane.CurveList("SpliceCurve1").Color = Color.DarkRed
      OTDR_Graph.GraphPane.CurveList("SpliceCurve2").Color = Color.DarkRed
      OTDR_Graph.GraphPane.CurveList("LSACurve1").Color = Color.DarkRed
      OTDR_Graph.GraphPane.CurveList("LSACurve2").Color = Color.DarkRed
    End If

    ' Each helper curve is filled with (0,0) placeholders, one per point of its zone size.
    For intx As Int16 = 0 To SpliceZone - 1
      OTDR_Graph.GraphPane.CurveList("SpliceCurve1").AddPoint(0, 0)
    Next
    For intx As Int16 = 0 To SpliceZone2 - 1
      OTDR_Graph.GraphPane.CurveList("SpliceCurve2").AddPoint(0, 0)
    Next


    For intx As Int16 = 0 To SpliceZone - 1
      OTDR_Graph.GraphPane.CurveList("LSACurve1").AddPoint(0, 0)
    Next
    For intx As Int16 = 0 To SpliceZone2 - 1
      OTDR_Graph.GraphPane.CurveList("LSACurve2").AddPoint(0, 0)
    Next

    ' A .SOR file gets its events from the Telcordia loader, through a temporary TraceFile that
    ' shares the primary node and takes its path from the node name. Other files analyse and save
    ' the trace only when GetEventsFromFile returns False, then read the events back.
    PrimaryTrace.EventTable.Clear()

    ''events should be loaded from the database
    If Path.GetExtension(PrimaryTrace.FilePath).ToUpper = ".SOR" Then
      Dim ITraceTemp As TraceFile
      Dim InternalTelcordiaFile As clsTelcordiaFile

      ITraceTemp = New TraceFile
      InternalTelcordiaFile = New clsTelcordiaFile
      ''transfer values from the main trace
      ITraceTemp.Node = NewPrimaryTrace.Node
      ITraceTemp.FilePath = ITraceTemp.Node.Name

      InternalTelcordiaFile.loadTelcordiaTrace(ITraceTemp)
    ElseIf GetEventsFromFile() = False Then
      If NewPrimaryTrace.ASeries Then
        AnalyzeTrace()
      Else
        AnalyzeTrace()
      End If
      SaveEventTable()
      GetEventsFromFile()
    End If

    ' ChangeZoomFactor must run before DoZoom and DoZoom2, which draw using the new factor.
    ChangeStaticHeader()

    '' update all the displays

    ''change the zoom factor according to the new PulseWidth and Range
    ChangeZoomFactor()

    ''Draw Graphs according to the zoom factor of the newly selected PrimaryTrace
    DoZoom()
    DoZoom2()

    ''Update Scope and Schematic images
    UpdateScopeImage()
    UpdateSchematicImage()
  End Sub
  ''' <summary>
  ''' Scans for the first point whose X exceeds the distance and adds whichever of that point and
  ''' its predecessor is nearer. For X values 1.0 and 1.2 and a distance of 1.15, the differences
  ''' are 0.05 and 0.15, so the index of 1.2 is added. A tie goes to the predecessor, and nothing is
  ''' added when no point lies beyond the distance.
  ''' </summary>
  Public Sub AddEventIndexFromDistance(ByVal distance As Double)
    Dim indextemp As Int32
    Dim curve As CurveItem
    Dim dif1 As Double
    Dim dif2 As Double

    curve = OTDR_Graph.GraphPane.CurveList(PrimaryTrace.Node.Name)
    If curve Is Nothing Then Exit Sub

    For indextemp = 0 To curve.NPts - 1
      If curve.Points(indextemp).X > distance Then
        dif1 = Abs(curve.Points(indextemp).X - distance)
        dif2 = Abs(curve.Points(indextemp - 1).X - distance)
        If dif1 < dif2 Then
          EventIndex.Add(indextemp)
        Else
          EventIndex.Add(indextemp - 1)
        End If
        Exit For
      End If
    Next
  End Sub

  ''' <summary>
  ''' A halving search that assumes X rises with index. It starts at half the point count and halves
  ''' the step each pass, returning early on a match rounded to four decimals. Once the step falls
  ''' to 2 or less, it picks the nearest of the current point and its two neighbours, and ties go to
  ''' index + 1. A missing curve returns 0.
  ''' </summary>
  Public Function GetEventIndexFromDistance_Faster(ByVal distance As Double) As Int32

    Dim index
    Dim curve As CurveItem
    Dim old_index
    Dim dif1 As Double
    Dim dif2 As Double
    Dim dif3 As Double

    curve = OTDR_Graph.GraphPane.CurveList(PrimaryTrace.Node.Name)
    If curve Is Nothing Then Exit Function

    distance = Math.Round(distance, 4)
    index = curve.NPts / 2
    old_index = curve.NPts / 2

    While old_index > 2

      If Math.Round(curve.Points(index).X, 4) = distance Then
        Return index
      End If

      old_index = old_index / 2
      If curve.Points(index).X > distance Then
        index = index - old_index
      Else
        index = index + old_index
      End If
    End While

    dif1 = Abs(curve.Points(index).X - distance)
    dif2 = Abs(curve.Points(index - 1).X - distance)
    dif3 = Abs(curve.Points(index + 1).X - distance)

    If dif1 < dif2 And dif1 < dif3 Then
      Return index
    ElseIf dif2 < dif1 And dif2 < dif3 Then
      Return index - 1
    Else
      Return index + 1
    End If
  End Function

  ''' <summary>
  ''' With no loaded traces, only the unit conversion from kilometres is applied. Otherwise the
  ''' pulse width sets the base, or the range when the pulse width is unrecognised. An unrecognised
  ''' range keeps the previous factor. For example, Long with feet gives 16 × 3280.84 = 52493.44.
  ''' </summary>
  Public Sub ChangeZoomFactor()
    If PrimaryTrace Is Nothing Then Exit Sub
    If LoadedTraces.Count = 0 Then
      If My.Settings.Units = "Kf" Then
        ZoomFactor = 3.28084F
      ElseIf My.Settings.Units = "Ft" Then
        ZoomFactor = 3280.84F
      ElseIf My.Settings.Units = "Mi" Then
        ZoomFactor = 0.6213712F
      Else
        ZoomFactor = 1
      End If
    Else
      Select Case PrimaryTrace.PulseWidth
        Case "Short"
          ZoomFactor = 1
        Case "Medium"
          ZoomFactor = 4
        Case "Long"
          ZoomFactor = 16
        Case "Extended"
          ZoomFactor = 32
        Case Else
          Select Case PrimaryTrace.Range
            Case "1km"
              ZoomFactor = 1
            Case "4km"
              ZoomFactor = 4
            Case "16km"
              ZoomFactor = 16
            Case "64km"
              ZoomFactor = 64
            Case "256km"
              ZoomFactor = 256
          End Select
      End Select

      If My.Settings.Units = "Kf" Then
        ZoomFactor *= 3.28084F
      ElseIf My.Settings.Units = "Ft" Then
        ZoomFactor *= 3280.84F
      ElseIf My.Settings.Units = "Mi" Then
        ZoomFactor *= 0.6213712F
      End If
    End If
  End Sub

  ''' <summary>
  ''' Copies the binary block that follows the [scope] tag into the trace's ScopeImageStream. The
  ''' tag is found in the file read as text, and that character offset becomes a byte offset through
  ''' the UTF-8 length of the text before the tag, plus 9. The tag must be present, or Substring
  ''' receives a negative length and throws.
  ''' </summary>
  Public Sub SetupScopeDataStream(ByVal trace As TraceFile)
    Dim stream As BinaryReader
    Dim buffer() As Byte
    Dim index As Integer
    Dim temp As String
    Dim temptextstream As StreamReader

    temptextstream = New StreamReader(trace.FilePath)
    temp = temptextstream.ReadToEnd()
    temptextstream.Close()

    ' The byte position of the binary read is the UTF-8 byte length of the text before the tag.
    index = temp.IndexOf("[scope]")
    index = index + 9   ''go past the\x00\x00 @\x00 terminators + 3 \x00

    ''point streamreader to correct start point
    stream = New BinaryReader(File.Open(trace.FilePath, FileMode.Open, FileAccess.Read))
    ReDim buffer(195414)
    stream.BaseStream.Position = System.Text.Encoding.UTF8.GetByteCount(temp.Substring(0, index - 9)) + 9
    ' ReadBytes replaces the pre-sized array and returns fewer bytes if the file ends early.
    buffer = stream.ReadBytes(195414)  ''resize the buffer
    stream.Close()

    ' The stream is emptied first, so only the new block remains in it.
    trace.ScopeImageStream.SetLength(0)
    For Each x As Byte In buffer
      trace.ScopeImageStream.WriteByte(x)
    Next
  End Sub


  '''addition to macro trace management
  Public Sub LoadMacroLinkedFile(LoadTrace As TraceFile)

    ' Traces are keyed by node name, the same name ChangePrimaryTrace uses to find curves.
    LoadedTraces.Add(LoadTrace, LoadTrace.Node.Name)
  End Sub

End Class
