Imports System.IO
Imports ZedGraph

''' <summary>
''' Reads a Telcordia .sor trace into a TraceFile and writes the loaded trace as a .sor.
''' The blocks are those of frmTelcordiaHeader.TelcordiaFile; FxdParams and DataPts (SR-4731
''' layout, little-endian) are read and written here.
''' </summary>
Public Class clsTelcordiaFile

    ' Speed of light in km/s. FxdParams keeps times in units of 100 ps, and the data spacing as
    ' the time of 10000 points, so one point is Spacing x 1E-14 s of round trip.
    Const LightSpeed As Double = 299792.458

    ''' <summary>
    ''' Adds the trace's curve to both graphs and to LoadedTraces, unless that node is loaded
    ''' already. When the trace is the primary one, its KeyEvents fill the event and link lists.
    ''' Returns False for a file that is not a whole .sor (a truncated file loses the blocks that
    ''' run past its end).
    ''' </summary>
    Public Function loadTelcordiaTrace(ByVal Trace As TraceFile) As Boolean
        Dim tf As New frmTelcordiaHeader.TelcordiaFile(Trace.FilePath)
        Dim TraceVal As New PointPairList()
        Dim UnitFactor As Double = GetUnitFactor()
        Try
            tf.Load()
            If tf.FixedParamsBlock.Data Is Nothing Or tf.DataPointsBlock.Data Is Nothing Or tf.KeyEventsBlock.Events Is Nothing Then Return False

            'FxdParams: date, units, wavelength, offsets, pulse widths, spacing, IOR, averages, range
            Dim fx As New BinaryReader(New MemoryStream(tf.FixedParamsBlock.Data))
            fx.ReadBytes(10)
            Trace.TimeStamp = New Date(1970, 1, 1).AddSeconds(fx.ReadUInt32)
            fx.ReadBytes(2)
            Trace.Wavelength = (fx.ReadUInt16 \ 10).ToString
            fx.ReadBytes(8)
            Dim PulseCount As Integer = fx.ReadUInt16
            Trace.PulseWidth = fx.ReadUInt16 & "ns"
            fx.ReadBytes((PulseCount - 1) * 2)
            Dim Spacing As UInt32 = fx.ReadUInt32
            fx.ReadBytes((PulseCount - 1) * 4 + PulseCount * 4)
            Trace.IOR = (fx.ReadUInt32 / 100000).ToString
            fx.ReadUInt16()
            Trace.CurrentAverage = fx.ReadUInt32.ToString
            Trace.AverageMode = Trace.CurrentAverage
            fx.ReadUInt16()
            Dim RangeM As Double = Math.Round(fx.ReadUInt32 * 0.0000000001 * LightSpeed / 2 / CDbl(Trace.IOR) * 1000)
            fx.ReadBytes(12)
            Dim FirstPointPower As Integer = fx.ReadUInt16
            If RangeM < 1000 Then
                Trace.Range = RangeM & "m"
            Else
                Trace.Range = Math.Round(RangeM / 1000) & "km"
            End If
            Trace.BackScatter = frmMain.MyGetBSL(Trace.Wavelength, Trace.PulseWidth)
            Trace.UserOffset = tf.GeneralParamsBlock.UserOffsetDistance / 1000
            Dim KmPerPoint As Double = Spacing * 0.00000000000001 * LightSpeed / 2 / CDbl(Trace.IOR) * UnitFactor

            'DataPts: point count, scale factors (the first is used), then one UInt16 per point,
            'the loss below the first point's power offset in dB x 1000
            Dim dp As New BinaryReader(New MemoryStream(tf.DataPointsBlock.Data))
            dp.ReadBytes(8)
            Dim PointCount As UInt32 = dp.ReadUInt32
            Dim ScaleCount As Integer = dp.ReadInt16
            dp.ReadUInt32()
            Dim ScaleFactor As Double = dp.ReadInt16 / 1000
            dp.ReadBytes((ScaleCount - 1) * 6)
            For i As Integer = 0 To CInt(PointCount) - 1
                TraceVal.Add(i * KmPerPoint - Trace.UserOffset, (FirstPointPower - dp.ReadUInt16 * ScaleFactor) / 1000)
            Next
        Catch ex As Exception
            Return False
        End Try

        If Not frmMain.LoadedTraces.Contains(Trace.Node.Name) Then
            If frmMain.LoadedTraces.Count > 4 Then
                MessageBox.Show("Maximum 5 Traces" & vbLf & "Please Remove a Trace to Add Another", "Maximum Traces Exceeded")
                Return False
            End If
            frmMain.OTDR_Graph.GraphPane.AddCurve(Trace.FilePath, TraceVal, Color.Black, SymbolType.None)
            frmMain.OTDR_Map.GraphPane.AddCurve(Trace.FilePath, TraceVal, Color.Black, SymbolType.None)
            frmMain.LoadedTraces.Add(Trace, Trace.Node.Name)
        End If

        If frmMain.PrimaryTrace Is Nothing OrElse frmMain.PrimaryTrace.FilePath <> Trace.FilePath Then Return True
        LoadEvents(tf, UnitFactor)
        Return True
    End Function

    ''' <summary>
    ''' Fills EventList, EventIndex and LinkList from KeyEvents in the columns that
    ''' frmMain.SaveEventTable_Telcordia reads back; the "1L" event it writes last is the link,
    ''' or the End event where a file has no "1L".
    ''' </summary>
    Private Sub LoadEvents(ByVal tf As frmTelcordiaHeader.TelcordiaFile, ByVal UnitFactor As Double)
        Dim Markers(6) As PointPairList
        Dim Number As Integer = 0
        With frmMain
            .EventList.Items.Clear()
            .LinkList.Items.Clear()
            .EventIndex.Clear()
            .EventMarkers(Markers(0), "EventMarkerType0", SymbolType.Triangle)
            .EventMarkers(Markers(1), "EventMarkerType1", SymbolType.TriangleDown)
            .EventMarkers(Markers(2), "EventMarkerType2", SymbolType.Diamond)
            .EventMarkers(Markers(3), "EventMarkerType3", SymbolType.Square)
            .EventMarkers(Markers(4), "EventMarkerType4", SymbolType.Circle)
            .EventMarkers(Markers(5), "EventMarkerType5", SymbolType.XCross)
            .EventMarkers(Markers(6), "EventMarkerType6", CType(99, SymbolType))
            Dim Curve As CurveItem = .OTDR_Graph.GraphPane.CurveList(.PrimaryTrace.FilePath)

            For Each ev As frmTelcordiaHeader.TelcordiaFile.TelcordiaKeyEventsBlock.TelcordiaKeyEvent In tf.KeyEventsBlock.Events
                Dim Row As New ListViewItem
                Dim Code As String = ev.EventCode(0) & ev.EventCode(1)
                Dim Refl As String = FormatNumber(ev.EventReflectance / 1000, 3, TriState.True, TriState.False, TriState.False)
                Dim Kind As String = Refl & "dB"
                Dim Image As Integer = 0
                Row.UseItemStyleForSubItems = False
                Row.SubItems.Add(FormatNumber(ev.DistanceInKmX1000 / 1000 * UnitFactor, 3, TriState.True, TriState.False, TriState.False) & My.Settings.Units)
                Row.SubItems.Add(FormatNumber(ev.EventLoss / 1000, 3, TriState.True, TriState.False, TriState.False) & "dB")
                Row.SubItems.Add(FormatNumber(ev.TwoPointLoss / 1000, 3, TriState.True, TriState.False, TriState.False) & "dB")
                Row.SubItems.Add(If(ev.dBPerKm = 0, "N/A", FormatNumber(ev.dBPerKm / 1000, 3, TriState.True, TriState.False, TriState.False) & "dB"))

                ' A file of SR-4731 holds its link as the End event and the end-to-end loss; the
                ' files this program writes hold it as the "1L" event too.
                If ev.EventCode(1) = "L"c Or (ev.EventCode(1) = "E"c And Not Array.Exists(tf.KeyEventsBlock.Events, Function(e) e.EventCode(1) = "L"c)) Then
                    Dim Link As ListViewItem = Row
                    If ev.EventCode(1) = "E"c Then Link = New ListViewItem(Row.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(x) x.Text).ToArray) With {.UseItemStyleForSubItems = False}
                    Link.Text = "E"
                    Link.SubItems.Insert(1, New ListViewItem.ListViewSubItem(Link, If(ev.PassFail = "P"c, "Pass", "Fail")))
                    Link.SubItems(3).Text = "N/A"
                    If Link IsNot Row Then
                        Link.SubItems(4).Text = FormatNumber(tf.KeyEventsBlock.LinkLoss / 1000, 3, TriState.True, TriState.False, TriState.False) & "dB"
                        Link.SubItems(5).Text = FormatNumber(tf.KeyEventsBlock.LinkLoss / ev.DistanceInKmX1000, 3, TriState.True, TriState.False, TriState.False) & "dB"
                    End If
                    Link.SubItems.Add("Link")
                    Link.ImageIndex = 3
                    .LinkList.Items.Add(Link)
                    .LinkListEmpty.Visible = False
                    If Link Is Row Then Continue For
                End If

                If "46".Contains(ev.EventCode(0)) Then
                    Row.Text = "L"
                ElseIf "789".Contains(ev.EventCode(0)) Then
                    Row.Text = "R"
                Else
                    Number += 1
                    Row.Text = Number.ToString
                End If
                If ev.EventCode(1) = "M"c Then
                    Kind = "Macro" : Image = 5
                ElseIf ev.EventCode(1) = "E"c Or Code = "1A" Then
                    Kind = "End" : Image = 3
                ElseIf "069".Contains(ev.EventCode(0)) Then
                    Kind = "Splice" : Image = 1
                ElseIf ev.EventCode(0) = "3"c Then
                    Kind = "Ghost" : Image = 4
                ElseIf ev.EventReflectance = 0 Then
                    Kind = "Sat"
                ElseIf "27".Contains(ev.EventCode(0)) Then
                    Kind = ">" & Refl
                End If
                Row.SubItems.Add(Kind)
                Row.SubItems.Add(If(ev.PassFail = "P"c, "Pass", "Fail"))
                Row.ImageIndex = Image
                ' SaveEventTable_Telcordia writes back from it what the row does not show.
                Row.Tag = ev
                .EventList.Items.Add(Row)
                .EventIndex.Add(CInt(ev.DataPointIndex))
                Dim Point As PointPair = Curve.Points(CInt(ev.DataPointIndex))
                .OTDR_Graph.GraphPane.CurveList("EventMarkerType" & If(Image = 5, 6, Image)).AddPoint(Point.X, Point.Y + If(Image = 1, 1.0, -1.0))
            Next
        End With
        frmMain.DoPassFailAnalysis()
    End Sub

    ''' <summary>
    ''' Writes the primary trace (its curve, settings and the event and link lists) as a .sor with
    ''' the blocks GenParams, FxdParams, KeyEvents, DataPts and TTI.
    ''' </summary>
    Public Sub SaveTelcordiaFile(ByVal FilePath As String)
        Dim Trace As TraceFile = frmMain.PrimaryTrace
        Dim Curve As CurveItem = frmMain.OTDR_Graph.GraphPane.CurveList(Trace.FilePath)
        Dim tf As New frmTelcordiaHeader.TelcordiaFile(FilePath)
        Dim IOR As Double = CDbl(Trace.IOR)
        Dim KmPerPoint As Double = (Curve.Points(Curve.NPts - 1).X - Curve.Points(0).X) / (Curve.NPts - 1) / GetUnitFactor()
        Dim RangeKm As Double = Val(Trace.Range) * If((Trace.Range & "").ToLower.EndsWith("km"), 1, 0.001)
        If RangeKm = 0 Then RangeKm = KmPerPoint * Curve.NPts
        Dim FirstPointPower As Integer = 0
        For i As Integer = 0 To Curve.NPts - 1
            FirstPointPower = Math.Max(FirstPointPower, CInt(Math.Ceiling(Curve.Points(i).Y * 1000)))
        Next

        tf.MapBlock.RevisionNumber = 200
        With tf.GeneralParamsBlock
            .Data = {0}
            .RevisionNumber = 200
            .LanguageCode = "EN"
            .CurrentDataFlag = "BC"
            .FiberType = "652"
            .NominalWavelength = CShort(Val(Trace.Wavelength))
            .UserOffsetDistance = CInt(Trace.UserOffset * 1000)
            Dim Text As String = If(Trace.FileString, "")
            .CableID = frmMain.MyGetParam(Text, "[Header_CableID]", "[/Header_CableID]")
            .FiberID = frmMain.MyGetParam(Text, "[Header_FiberID]", "[/Header_FiberID]")
            .OriginatingLocation = frmMain.MyGetParam(Text, "[Header_LocationFrom]", "[/Header_LocationFrom]")
            .TerminatingLocation = frmMain.MyGetParam(Text, "[Header_LocationTo]", "[/Header_LocationTo]")
            .CableCode = frmMain.MyGetParam(Text, "[Header_CableType]", "[/Header_CableType]")
            .Operator_ = frmMain.MyGetParam(Text, "[Header_OperatorName]", "[/Header_OperatorName]")
            .Comment = frmMain.MyGetParam(Text, "[Header_Notes]", "[/Header_Notes]")
        End With

        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        w.Write(System.Text.Encoding.ASCII.GetBytes("FxdParams" & vbNullChar))
        w.Write(CUInt(Math.Max(0, (Trace.TimeStamp - New Date(1970, 1, 1)).TotalSeconds)))
        w.Write(System.Text.Encoding.ASCII.GetBytes("km"))
        w.Write(CUShort(Val(Trace.Wavelength) * 10))
        w.Write(0) : w.Write(0)
        w.Write(CUShort(1))
        w.Write(CUShort(Val(Trace.PulseWidth)))
        w.Write(CUInt(2 * KmPerPoint * IOR / LightSpeed * 100000000000000.0))
        w.Write(CUInt(Curve.NPts))
        w.Write(CUInt(IOR * 100000))
        w.Write(CUShort(0))
        w.Write(CUInt(Val(Trace.CurrentAverage)))
        w.Write(CUShort(0))
        w.Write(CUInt(2 * RangeKm * IOR / LightSpeed * 10000000000.0))
        w.Write(0) : w.Write(0) : w.Write(CUShort(0)) : w.Write(CShort(1000))
        w.Write(CUShort(FirstPointPower))
        w.Write(CUShort(Trace.LossThresh)) : w.Write(CUShort(Trace.ReflThresh)) : w.Write(CUShort(Trace.EOFThresh))
        w.Write(System.Text.Encoding.ASCII.GetBytes("ST"))
        w.Write(New Byte(15) {})
        tf.FixedParamsBlock.Data = ms.ToArray
        tf.FixedParamsBlock.RevisionNumber = 200

        ms = New MemoryStream
        w = New BinaryWriter(ms)
        w.Write(System.Text.Encoding.ASCII.GetBytes("DataPts" & vbNullChar))
        w.Write(CUInt(Curve.NPts))
        w.Write(CShort(1))
        w.Write(CUInt(Curve.NPts))
        w.Write(CShort(1000))
        For i As Integer = 0 To Curve.NPts - 1
            w.Write(CUShort(FirstPointPower - Math.Round(Curve.Points(i).Y * 1000)))
        Next
        tf.DataPointsBlock.Data = ms.ToArray
        tf.DataPointsBlock.RevisionNumber = 200

        tf.KeyEventsBlock.RevisionNumber = 200
        frmMain.SaveEventTable_Telcordia(tf)

        tf.CustomBlock.Data = {0}
        tf.CustomBlock.Month = Trace.TimeStamp.Month
        tf.CustomBlock.Day = Trace.TimeStamp.Day
        tf.CustomBlock.Year = Trace.TimeStamp.Year
        tf.CustomBlock.Hour = Trace.TimeStamp.Hour
        tf.CustomBlock.Minute = Trace.TimeStamp.Minute

        tf.Data = {}
        tf.MapBlock.Data = {}
        tf.Save()
    End Sub

    ''' <summary>
    ''' The graphs show distance in the units setting, as LoadTraceFile scales it.
    ''' </summary>
    Private Function GetUnitFactor() As Double
        If My.Settings.Units = "Kf" Then
            Return 3.28084F
        ElseIf My.Settings.Units = "Mi" Then
            Return 0.6213712F
        End If
        Return 1
    End Function
End Class
