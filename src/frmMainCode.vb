' Reads a binary trace file into a fixed-size record, turns its samples into distance and level
' points, and plots them on the two graph controls. The rest of the code drives two cursors, A and
' B, from keys, scrollbars and mouse clicks, and lets the user edit the IOR. An IOR edit rescales
' the plotted X values and rewrites a bracketed key in a text file. The handlers share AActive,
' Aindex, Bindex, Activeindex, Zoom, PrimaryTrace and LoadedTraces. Activeindex is the working
' position: the key handler copies it back into the active cursor's index before clamping, setting
' the scrollbar and calling DoZoom. MyGetParam and MySetParam read and write values placed between
' a start key and an end key.
Imports ZedGraph
Imports System.Drawing.Drawing2D

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fills the Trace record from the file, copies display fields into LoadTrace, and adds one
    ''' curve labelled with FilePath to each graph. The trace is then registered in LoadedTraces
    ''' under Node.Name. If the file is too short, or the name field cannot be read, it returns
    ''' without adding anything.
    ''' </summary>
    Public Sub LoadRawTrace(ByVal LoadTrace As TraceFile)
        Dim Trace As New NXGNTrace8k
        Dim BackScatter As Single
        Dim OTDR As System.IO.BinaryReader
        Dim dsPoint As New ZedGraph.PointPairList
        Dim i As UInt16
        ' The loop starts at ZeroOffset, so j - ZeroOffset in the point loop never drops below
        ' zero.
        Dim j As UInt32
        Dim KmPerPoint As Single
        Dim dBOffset As Int16
        Dim PercentAveraged As Double
        Dim timestamp As Date


        'Retrieves the trace header information/data from the file
        OTDR = New System.IO.BinaryReader(System.IO.File.Open(LoadTrace.FilePath, IO.FileMode.Open))
        ' 8128 bytes is exactly the 4064 sixteen-bit samples (4064 × 2), so a file without the
        ' full sample block is closed and ignored.
        If OTDR.BaseStream.Length < 8128 Then OTDR.Close() : Exit Sub
        ' Each sample word, and each multi-byte header field below, passes through SwitchEndian
        ' before it is stored. Single-byte fields are kept as read.
        For i = 0 To 4063 : Trace.Data(i) = SwitchEndian(OTDR.ReadUInt16) : Next
        ' The header follows the samples in a fixed order, so these reads must stay in this
        ' sequence. A failure reading the name closes the file and abandons the load.
        Try : Trace.InternalName = OTDR.ReadChars(15) : Catch : OTDR.Close() : Exit Sub : End Try
        OTDR.ReadByte() 'Upper case A (discard)
        Trace.Laser = SwitchEndian(OTDR.ReadUInt16())
        Trace.IOR = SwitchEndian(OTDR.ReadUInt16())
        Trace.PulseWidth = OTDR.ReadByte()
        Trace.Range = OTDR.ReadByte()
        Trace.Averages = SwitchEndian(OTDR.ReadUInt16)
        Trace.CurrentAverage = SwitchEndian(OTDR.ReadUInt16)
        Trace.ZeroOffset = SwitchEndian(OTDR.ReadUInt16)
        Trace.Hour = OTDR.ReadByte()
        Trace.Minute = OTDR.ReadByte()
        Trace.Month = OTDR.ReadByte()
        Trace.Day = OTDR.ReadByte
        Trace.Year = OTDR.ReadByte
        ' The reader is closed here; everything after this works only from the Trace record.
        OTDR.Close()

        'Data format is now ready to be plotted

        'Load various settings into the objects

        Select Case Trace.PulseWidth
            ' KmPerPoint is the distance step per sample, set by pulse width and the range byte. Range
            ' 0 always gives the smaller step. An unlisted pulse width leaves KmPerPoint at 0, so
            ' every point plots at X 0.
            Case 0 'Short (3us)
                LoadTrace.PulseWidth = "Short"
                If Trace.Range = 0 Then
                    KmPerPoint = 0.00025
                Else
                    KmPerPoint = 0.001
                End If
            Case 1 'Medium (10us)
                LoadTrace.PulseWidth = "Medium"
                If Trace.Range = 0 Then
                    KmPerPoint = 0.001
                Else KmPerPoint = 0.004
                End If
            Case 2 'Long (20us)
                LoadTrace.PulseWidth = "Long"
                If Trace.Range = 0 Then
                    KmPerPoint = 0.004
                Else
                    KmPerPoint = 0.016
                End If
            Case 3 'Extended (40us)
                LoadTrace.PulseWidth = "Extended"
                If Trace.Range = 0 Then
                    KmPerPoint = 0.016
                Else
                    KmPerPoint = 0.064
                End If
        End Select
        ' Any Units value other than "Kf" or "Mi" leaves the step unscaled.
        If My.Settings.Units = "Kf" Then
            KmPerPoint *= 3.28084 'convert from meters to feet
        ElseIf My.Settings.Units = "Mi" Then
            KmPerPoint *= 0.6213712
        End If
        ' BackScatter depends on both pulse width and wavelength. A wavelength not listed leaves
        ' it at 0, and an unlisted pulse width leaves both BackScatter and dBOffset at 0.
        Select Case Trace.PulseWidth
            Case 0 'Short
                Select Case Trace.Laser
                    Case 850
                        BackScatter = 55
                    Case 1300
                        BackScatter = 63
                    Case 1310
                        BackScatter = 64
                    Case 1490
                        BackScatter = 68
                    Case 1550
                        BackScatter = 69
                    Case 1625
                        BackScatter = 70
                End Select
                dBOffset = 126
            Case 1 'Medium
                Select Case Trace.Laser
                    Case 850
                        BackScatter = 48
                    Case 1300
                        BackScatter = 56
                    Case 1310
                        BackScatter = 57
                    Case 1490
                        BackScatter = 61
                    Case 1550
                        BackScatter = 62
                    Case 1625
                        BackScatter = 63
                End Select
                dBOffset = 32
            Case 2 'Long
                Select Case Trace.Laser
                    Case 850
                        BackScatter = 38
                    Case 1300
                        BackScatter = 46
                    Case 1310
                        BackScatter = 47
                    Case 1490
                        BackScatter = 51
                    Case 1550
                        BackScatter = 52
                    Case 1625
                        BackScatter = 53
                End Select
                dBOffset = 6
            Case 3 'Extended
                Select Case Trace.Laser
                    Case 850
                        BackScatter = 28
                    Case 1300
                        BackScatter = 36
                    Case 1310
                        BackScatter = 37
                    Case 1490
                        BackScatter = 41
                    Case 1550
                        BackScatter = 42
                    Case 1625
                        BackScatter = 43
                End Select
                dBOffset = 6
        End Select
        ' The header stores IOR in thousandths, so a raw 1468 becomes "1.468".
        LoadTrace.IOR = CStr(Trace.IOR / 1000)
        If Trace.Range = 0 Then
            LoadTrace.Range = "Short"
        Else LoadTrace.Range = "Long"
        End If
        ' For the Extended pulse, or Long with range byte 1, the last 385 samples (3679 to 4063)
        ' are zeroed, so that tail of the curve plots at 0.
        If (Trace.PulseWidth = 3 Or (Trace.PulseWidth = 2 And Trace.Range = 1)) Then
            For i = 3679 To 4063
                Trace.Data(i) = 0
            Next
        End If
        ' For example, 1024 of 2048 averages gives 50 and the label "Short (50%)".
        PercentAveraged = (Trace.CurrentAverage / Trace.Averages) * 100
        ' 64 averages means real time and 2048 means the short scan. Any other count is treated as
        ' the long scan, which counts as done only when CurrentAverage is 65280.
        If Trace.Averages = 64 Then
            LoadTrace.ScanMode = "Real Time"
        ElseIf Trace.Averages = 2048 Then
            If Trace.CurrentAverage = 2048 Then
                LoadTrace.ScanMode = "Short (Done)"
            Else
                LoadTrace.ScanMode = "Short (" & FormatNumber(PercentAveraged.ToString, 0) & "%)"
            End If
        ElseIf Trace.CurrentAverage = 65280 Then
            LoadTrace.ScanMode = "Long (Done)"
        Else
            LoadTrace.ScanMode = "Long (" & FormatNumber(PercentAveraged.ToString, 0) & "%)"
        End If
        ' The pulse-width offset chosen above is stored as dBPerKmSpace, while LoadTrace.dBOffset
        ' always starts at 0.
        LoadTrace.dBPerKmSpace = dBOffset
        LoadTrace.Wavelength = Trace.Laser
        LoadTrace.dBOffset = 0
        LoadTrace.BackScatter = BackScatter
        LoadTrace.CurrentAverage = Trace.CurrentAverage
        LoadTrace.AverageMode = Trace.Averages
        Try
            ' The stamp is built month/day/year and parsed with the invariant culture. Text that
            ' culture cannot parse falls back to the load time.
            timestamp = DateTime.Parse(Trace.Month.ToString & "/" & Trace.Day.ToString & "/" & Trace.Year.ToString & " " & Trace.Hour.ToString & ":" & Trace.Minute.ToString, System.Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            timestamp = Now
        End Try

        ' The stamp is stored as text in the current culture's format, even though it was parsed
        ' with the invariant culture.
        LoadTrace.DateTime = timestamp.ToString

        ' The sample at ZeroOffset plots at distance 0, and earlier samples are dropped. X = (j −
        ' ZeroOffset) × KmPerPoint × 1.499 / (IOR / 1000), and Y = raw word / 1000. For example, with
        ' step 0.001, IOR 1500 and 100 samples past zero, X = 100 × 0.001 × 1.499 / 1.5 ≈ 0.0999.
        For j = Trace.ZeroOffset To UBound(Trace.Data)
            dsPoint.Add((j - Trace.ZeroOffset) * KmPerPoint * (1.499 / (Trace.IOR / 1000)), Trace.Data(j) / 1000)
        Next
        ' If ZeroOffset is beyond the last index, 4063, the loop adds no points and the curves are
        ' empty. Later lookups find these curves by the FilePath label.
        OTDR_Graph.GraphPane.AddCurve(LoadTrace.FilePath, dsPoint, Color.Black, SymbolType.Default)
        OTDR_Map.GraphPane.AddCurve(LoadTrace.FilePath, dsPoint, Color.Black, SymbolType.Default)
        ' Only the main graph's curve has its legend label made visible.
        OTDR_Graph.GraphPane.CurveList(LoadTrace.FilePath).Label.IsVisible = True
        ' The trace is stored under Node.Name, which ChangeIOR uses both to find the curve and as
        ' the path of the file it rewrites.
        LoadedTraces.Add(LoadTrace, LoadTrace.Node.Name)

    End Sub
    ''' <summary>
    ''' Swaps which cursor is active. The active one is drawn solid and the other dashed; the splice
    ''' and LSA curves turn dark blue for A and dark red for B. Activeindex and the scrollbar then
    ''' follow the new cursor before re-zooming.
    ''' </summary>
    Public Sub ChangeActiveCursor()
        If AActive = True Then
            AActive = False
            CursorB.Line.Style = DashStyle.Solid
            CursorA.Line.Style = DashStyle.Dash
            ' If one of the named curves is not in the list, the lookup fails and the remaining
            ' recolours in this block are skipped without error.
            Try
                OTDR_Graph.GraphPane.CurveList("SpliceCurve1").Color = Drawing.Color.DarkRed
                OTDR_Graph.GraphPane.CurveList("SpliceCurve2").Color = Drawing.Color.DarkRed
                OTDR_Graph.GraphPane.CurveList("LSACurve1").Color = Drawing.Color.DarkRed
                OTDR_Graph.GraphPane.CurveList("LSACurve2").Color = Drawing.Color.DarkRed
            Catch
            End Try
            Activeindex = Bindex
            ' The scrollbar throws if the value lies outside its Minimum..Maximum, so the cursor
            ' index must stay inside the scrollbar's range.
            HScrollBar1.Value = Bindex
        Else
            AActive = True
            CursorA.Line.Style = DashStyle.Solid
            CursorB.Line.Style = DashStyle.Dash
            Try
                OTDR_Graph.GraphPane.CurveList("SpliceCurve1").Color = Drawing.Color.DarkBlue
                OTDR_Graph.GraphPane.CurveList("SpliceCurve2").Color = Drawing.Color.DarkBlue
                OTDR_Graph.GraphPane.CurveList("LSACurve1").Color = Drawing.Color.DarkBlue
                OTDR_Graph.GraphPane.CurveList("LSACurve2").Color = Drawing.Color.DarkBlue
            Catch
            End Try
            Activeindex = Aindex
            HScrollBar1.Value = Aindex
        End If
        DoZoom()

        OTDR_Graph.Invalidate()

    End Sub
    Public Sub OTDR_Graph_KeyDownEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles OTDR_Graph.KeyDown
        OTDR_Graph_KeyDown(e)
    End Sub
    ''' <summary>
    ''' Enter jumps to the next event. Right/Up moves the active cursor one point forward and
    ''' Left/Down one point back. Both cursors are then clamped to 0..right and the view is
    ''' re-zoomed.
    ''' </summary>
    Public Sub OTDR_Graph_KeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        If PrimaryTrace Is Nothing Then Exit Sub
        Dim right As Integer 'maximum allowed right coordinate
        ' Count - 2 keeps the last point out of reach; with 1000 points the highest index allowed
        ' is 998.
        right = OTDR_Graph.GraphPane.CurveList(PrimaryTrace.FilePath).Points.Count - 2
        If e.KeyCode = Keys.Enter Then
            OTDR_Graph_EnterKeyPress()
        ElseIf e.KeyCode = Keys.Right Or e.KeyCode = Keys.Up Then
            If AActive Then
                Activeindex += 1
                ' This sets the scrollbar from the index as it was before the step; the value
                ' after clamping is set at the end of the method.
                HScrollBar1.Value = Aindex
            Else
                Activeindex += 1
                HScrollBar1.Value = Bindex
            End If


        ElseIf e.KeyCode = Keys.Left Or e.KeyCode = Keys.Down Then
            If AActive Then
                Activeindex -= 1
                If Aindex < 0 Then Aindex = 0
                HScrollBar1.Value = Aindex
            Else
                Activeindex -= 1
                If Bindex < 0 Then Bindex = 0
                HScrollBar1.Value = Bindex
            End If


        End If

        ' The stepped Activeindex is copied into the active cursor first and then clamped. For
        ' example, Left at index 0 gives -1, which becomes 0 for both Aindex and Activeindex.
        If AActive Then
            Aindex = Activeindex
        Else
            Bindex = Activeindex
        End If
        If Aindex < 0 Then Aindex = 0
        If Bindex < 0 Then Bindex = 0
        If Aindex > right Then Aindex = right
        If Bindex > right Then Bindex = right
        If AActive = True Then
            Activeindex = Aindex
        Else : Activeindex = Bindex
        End If
        HScrollBar1.Value = Activeindex
        DoZoom()
        OTDR_Graph.Refresh()
    End Sub
    ''' <summary>
    ''' Moves to the first entry in EventIndex, in list order, that is greater than the active
    ''' cursor's index. For example, with events 120, 480 and 900 and the cursor at 480, it moves to
    ''' 900; from 900 it wraps to 120.
    ''' </summary>
    Public Sub OTDR_Graph_EnterKeyPress()
        If LoadedTraces.Count = 0 Then Exit Sub
        Dim index As Integer
        Dim found As Boolean
        Dim evp As Integer
        found = False
        If AActive Then
            index = Aindex
        Else
            index = Bindex
        End If
        For Each evp In EventIndex
            If evp > index Then
                MoveToEvent(evp)
                found = True
                Exit For
            End If
        Next
        If found = False Then
            Try
                ' When no event lies ahead it wraps to the first entry. An empty list throws here,
                ' and the error is swallowed, so nothing moves.
                MoveToEvent(EventIndex(0))
            Catch
            End Try

        End If
    End Sub
    Public Sub VScrollBar1_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles VScrollBar1.Scroll
        If PrimaryTrace Is Nothing Then Exit Sub
        ' The scrollbar value is read as tenths, so 25 gives a zoom of 2.5.
        Zoom = (e.NewValue / 10)
        DoZoom()
        OTDR_Graph.Refresh()
    End Sub

    ''' <summary>
    ''' Moves the active cursor to the scrollbar position. At zoom 1 only the cursors are redrawn in
    ''' place; otherwise DoZoom re-frames the view around the new position. Splice loss is then
    ''' recomputed at Activeindex.
    ''' </summary>
    Public Sub HScrollBar1_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles HScrollBar1.Scroll
        If PrimaryTrace Is Nothing Then Exit Sub
        If PrimaryTrace.FilePath Is Nothing Then Exit Sub
        If OTDR_Graph.GraphPane.CurveList(PrimaryTrace.FilePath) Is Nothing Then Exit Sub
        ' A value equal to the point count still passes; only larger values are ignored.
        If e.NewValue > OTDR_Graph.GraphPane.CurveList(PrimaryTrace.FilePath).Points.Count Then Exit Sub
        Select Case Zoom
            Case 1
                If AActive Then
                    Aindex = e.NewValue
                    Activeindex = Aindex
                Else
                    Bindex = e.NewValue
                    Activeindex = Bindex
                End If
                ScaleCursors()
            Case Else
                If AActive Then
                    Aindex = e.NewValue
                    Activeindex = Aindex
                Else
                    Bindex = e.NewValue
                    Activeindex = Bindex
                End If
                DoZoom()
        End Select
        SpliceLoss(Activeindex, False)
        OTDR_Graph.Refresh()
        OTDR_Map.Refresh()
    End Sub


    ''' <summary>
    ''' Enabling is rechecked on hover and on click, so the IOR dropdown only opens while at least
    ''' one trace is loaded.
    ''' </summary>
    Private Sub TSB_IOR_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSB_IOR.MouseEnter
        If LoadedTraces.Count = 0 Then
            TSB_IOR.DropDown.Enabled = False
            Exit Sub
        End If
        TSB_IOR.DropDown.Enabled = True

    End Sub

    Private Sub TSB_IOR_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSB_IOR.Click
        If LoadedTraces.Count = 0 Then
            TSB_IOR.DropDown.Enabled = False
            Exit Sub
        End If
        TSB_IOR.DropDown.Enabled = True
    End Sub

    Private Sub IORbox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TSB_IOR_Box.KeyDown
        If e.KeyCode = Keys.Enter Then
            ChangeIOR()

        End If
    End Sub

    ''' <summary>
    ''' Despite its name, this handles the dropdown closing. If the box text differs from the
    ''' current IOR it applies the change. If anything throws, the box is reset to the stored IOR.
    ''' </summary>
    Private Sub IORbox_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSB_IOR.DropDownClosed
        If TSB_IOR.DropDown.Enabled = False Then Exit Sub

        Try
            If TSB_IOR_Box.Text <> PrimaryTrace.IOR Then 'Incase you tab out of the box without changing the value
                ChangeIOR()
            End If
        Catch ex As Exception
            TSB_IOR_Box.Text = PrimaryTrace.IOR
        End Try
    End Sub

    ''' <summary>
    ''' Asks for confirmation, then normalises and range-checks the typed IOR. It rescales every X
    ''' value of the primary curve, stores the new IOR, refreshes the header, cursors, zoom and
    ''' event analysis, and finally writes the value into the file's [IOR] entry. Cancel, or input
    ''' that is not a number or is out of range, restores the old value.
    ''' </summary>
    Private Sub ChangeIOR()
        If LoadedTraces.Count = 0 Then
            TSB_IOR_Box.Text = Nothing
            Exit Sub
        End If
        If MessageBox.Show("Changing the IOR will update the event table and any custom events added or removed since the last analysis will be lost." & vbCrLf & vbCrLf & "Would you like to continue anyway?", "Warning", MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation) = DialogResult.Cancel Then
            TSB_IOR_Box.Text = PrimaryTrace.IOR
            Exit Sub
        End If
        Dim i As Integer

        Try
            ' Text that is not a number makes FormatNumber throw, which jumps to badinput; valid
            ' text such as "1.5" becomes "1.500".
            TSB_IOR_Box.Text = FormatNumber(TSB_IOR_Box.Text, 3)
        Catch ex As Exception
            GoTo badinput
        End Try
        ' Both bounds are exclusive, so exactly 1.024 or 2.047 is rejected.
        If CType(TSB_IOR_Box.Text, Double) > 1.024 And CType(TSB_IOR_Box.Text, Double) < 2.047 Then
            For i = 0 To OTDR_Graph.GraphPane.CurveList(PrimaryTrace.Node.Name).Points.Count - 1
                ' Plotted distance varies as 1 / IOR, so each X is multiplied by old / new. For
                ' example, going from 1.468 to 1.500 multiplies X by about 0.9787.
                OTDR_Graph.GraphPane.CurveList(PrimaryTrace.Node.Name).Points(i).X *= (CType(PrimaryTrace.IOR, Double) / CType(TSB_IOR_Box.Text, Double))
            Next i
            ' The new IOR must be stored only after the loop, because the loop reads the old value
            ' from PrimaryTrace.IOR.
            PrimaryTrace.IOR = TSB_IOR_Box.Text
            ChangeStaticHeader()
            ScaleCursors()
            DoZoom()
            DoZoom2()
        Else
badinput:
            TSB_IOR_Box.Text = PrimaryTrace.IOR
            MessageBox.Show("IOR Must Be Between 1.024 and 2.047")
            Exit Sub
        End If

        RefreshEventAnalysis()

        OTDR_Graph.Refresh()

        'refresh file
        Dim fileData As String = ""
        Dim objReader As System.IO.StreamReader
        Dim objWriter As System.IO.StreamWriter
        Try
            ' If the file cannot be read, the display keeps the new IOR but the file is left
            ' unchanged.
            objReader = New System.IO.StreamReader(PrimaryTrace.Node.Name)
            fileData = objReader.ReadToEnd
            objReader.Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error saving new IOR to file, system message follows:" & vbCrLf & vbCrLf & ex.Message, MessageBoxButtons.OK)
            Exit Sub
        End Try
        ' The file holds IOR in thousandths, matching the binary header, so 1.5 is written as
        ' 1500.
        fileData = MySetParam(fileData, "[IOR]", CDbl(PrimaryTrace.IOR) * 1000, "[/IOR]")
        Try
            ' False overwrites the whole file with the edited text.
            objWriter = New System.IO.StreamWriter(PrimaryTrace.Node.Name, False)
            objWriter.Write(fileData)
            objWriter.Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error saving new IOR to file, system message follows:" & vbCrLf & vbCrLf & ex.Message, MessageBoxButtons.OK)
        End Try


    End Sub

    ''' <summary>
    ''' A left click selects a cursor when it lands within 0.02 × (ZoomFactor / Zoom) X units of
    ''' that cursor. The active cursor is tested first, and the other cursor can only be taken when
    ''' Zoom is 1; with ZoomFactor 4 and Zoom 2 the window is ±0.04. A right click toggles the
    ''' active cursor. The result is never assigned, so the function returns False.
    ''' </summary>
    Public Function OTDR_Graph_MouseDownEvent(ByVal zgControl As ZedGraph.ZedGraphControl, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean Handles OTDR_Graph.MouseDownEvent

        Dim Found As Boolean
        Dim Point As PointF
        Dim oCrv As CurveItem
        Dim xValue As Single, yValue As Single
        Dim AxValue As Single, BxValue As Single


        If LoadedTraces.Count = 0 Then Exit Function

        Select Case e.Button
            Case System.Windows.Forms.MouseButtons.Left
                ' CursorOnSplicePoint -1 means no splice point is being dragged. Otherwise the hit
                ' test is skipped, and the view updates and the timer starts directly.
                If CursorOnSplicePoint = -1 Then
                    oCrv = OTDR_Graph.GraphPane.CurveList(PrimaryTrace.FilePath)

                    ' Both indices are clamped to the last point before they are used to index the
                    ' curve.
                    If Aindex > oCrv.Points.Count - 1 Then Aindex = oCrv.Points.Count - 1
                    If Bindex > oCrv.Points.Count - 1 Then Bindex = oCrv.Points.Count - 1

                    Point = New PointF(e.X, e.Y)
                    Found = False

                    AxValue = oCrv(CInt(Aindex)).X
                    BxValue = oCrv(CInt(Bindex)).X

                    ' Converts the click from pixels into graph X/Y units so it can be compared
                    ' with the cursors' X values.
                    OTDR_Graph.GraphPane.ReverseTransform(Point, xValue, yValue)
                    'Keep group the same, but make the width of it get narrower and make it harder to capture as the Zoom Factor gets greater.
                    If AActive Then
                        If xValue < AxValue + 0.02 * (ZoomFactor / Zoom) And xValue > AxValue - 0.02 * (ZoomFactor / Zoom) Then
                            AActive = True
                            CursorB.Line.Style = DashStyle.Dash
                            CursorA.Line.Style = DashStyle.Solid
                            OTDR_Graph.GraphPane.CurveList("SpliceCurve1").Color = Drawing.Color.DarkBlue
                            OTDR_Graph.GraphPane.CurveList("SpliceCurve2").Color = Drawing.Color.DarkBlue
                            OTDR_Graph.GraphPane.CurveList("LSACurve1").Color = Drawing.Color.DarkBlue
                            OTDR_Graph.GraphPane.CurveList("LSACurve2").Color = Drawing.Color.DarkBlue
                            Activeindex = Aindex
                        ElseIf xValue < BxValue + 0.02 * (ZoomFactor / Zoom) And xValue > BxValue - 0.02 * (ZoomFactor / Zoom) Then
                            If Zoom = 1 Then
                                AActive = False
                                CursorA.Line.Style = DashStyle.Dash
                                CursorB.Line.Style = DashStyle.Solid
                                OTDR_Graph.GraphPane.CurveList("SpliceCurve1").Color = Drawing.Color.DarkRed
                                OTDR_Graph.GraphPane.CurveList("SpliceCurve2").Color = Drawing.Color.DarkRed
                                OTDR_Graph.GraphPane.CurveList("LSACurve1").Color = Drawing.Color.DarkRed
                                OTDR_Graph.GraphPane.CurveList("LSACurve2").Color = Drawing.Color.DarkRed
                                Activeindex = Bindex
                            Else
                                ' When zoomed in, a click near the inactive cursor does nothing.
                                Exit Function
                            End If
                        Else
                            Exit Function
                        End If
                    Else
                        If xValue < BxValue + 0.02 * (ZoomFactor / Zoom) And xValue > BxValue - 0.02 * (ZoomFactor / Zoom) Then
                            AActive = False
                            CursorA.Line.Style = DashStyle.Dash
                            CursorB.Line.Style = DashStyle.Solid
                            OTDR_Graph.GraphPane.CurveList("SpliceCurve1").Color = Drawing.Color.DarkRed
                            OTDR_Graph.GraphPane.CurveList("SpliceCurve2").Color = Drawing.Color.DarkRed
                            OTDR_Graph.GraphPane.CurveList("LSACurve1").Color = Drawing.Color.DarkRed
                            OTDR_Graph.GraphPane.CurveList("LSACurve2").Color = Drawing.Color.DarkRed
                            Activeindex = Bindex
                        ElseIf xValue < AxValue + 0.02 * (ZoomFactor / Zoom) And xValue > AxValue - 0.02 * (ZoomFactor / Zoom) Then
                            If Zoom = 1 Then
                                AActive = True
                                CursorB.Line.Style = DashStyle.Dash
                                CursorA.Line.Style = DashStyle.Solid
                                OTDR_Graph.GraphPane.CurveList("SpliceCurve1").Color = Drawing.Color.DarkBlue
                                OTDR_Graph.GraphPane.CurveList("SpliceCurve2").Color = Drawing.Color.DarkBlue
                                OTDR_Graph.GraphPane.CurveList("LSACurve1").Color = Drawing.Color.DarkBlue
                                OTDR_Graph.GraphPane.CurveList("LSACurve2").Color = Drawing.Color.DarkBlue
                                Activeindex = Aindex
                            Else
                                Exit Function
                            End If
                        Else
                            Exit Function
                        End If

                    End If
                End If

                DoZoom()
                OTDR_Graph.Invalidate()
                ' The timer runs every 1 ms from this press until the mouse-up handler stops it.
                ScrollTimer.Interval = 1
                ScrollTimer.Enabled = True
            Case System.Windows.Forms.MouseButtons.Right
                ChangeActiveCursor()
            Case System.Windows.Forms.MouseButtons.Middle
        End Select
    End Function
    ''' <summary>
    ''' Stops the timer started on press and ends any splice-zone drag by setting
    ''' CursorOnSplicePoint back to -1.
    ''' </summary>
    Public Function OTDR_Graph_MouseUpEvent(ByVal zgControl As ZedGraph.ZedGraphControl, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean Handles OTDR_Graph.MouseUpEvent
        ScrollTimer.Enabled = False
        If ChangingSpliceZones = True Then
            ChangingSpliceZones = False
            CursorOnSplicePoint = -1
        End If
    End Function
    ''' <summary>
    ''' Returns the text between the first StartKey and the first EndKey, skipping two characters
    ''' after the start key and two before the end key (the line breaks MySetParam writes). For
    ''' "[IOR]" CRLF "1500" CRLF "[/IOR]", startp is 7 and endp is 11, so it returns "1500".
    ''' </summary>
    Public Function MyGetParam(ByVal text As String, ByVal StartKey As String, ByVal EndKey As String) As String
        Dim startp As Integer, endp As Integer
        startp = text.IndexOf(StartKey) + (StartKey.Length + 2)
        endp = text.IndexOf(EndKey) - 2
        ' A missing end key makes IndexOf return -1, so endp is -3 and an empty string is
        ' returned.
        If endp = -3 Then 'invalid key
            Return ""
        End If
        ' If the end key comes before the value's start, the result is empty.
        If endp - startp < 0 Then
            Return ""
        End If
        Return text.Substring(startp, endp - startp)
    End Function
    ''' <summary>
    ''' Writes value between StartKey and EndKey in a form MyGetParam can read back. If the start
    ''' key is absent, the three lines are appended to the end, each followed by CRLF. Otherwise
    ''' everything between the end of the first StartKey and the first EndKey is replaced with CRLF,
    ''' value, CRLF.
    ''' </summary>
    Public Function MySetParam(ByVal text As String, ByVal StartKey As String, ByVal value As String, ByVal EndKey As String) As String
        Dim startp As Integer, endp As Integer
        startp = text.IndexOf(StartKey)
        If startp = -1 Then 'no key existing, create one
            text = text.Insert(text.Length, StartKey & vbCrLf)
            text = text.Insert(text.Length, value & vbCrLf)
            text = text.Insert(text.Length, EndKey & vbCrLf)
        Else 'key exists, replace contents
            startp += StartKey.Length
            endp = text.IndexOf(EndKey)
            ' For "[IOR]" CRLF "1468" CRLF "[/IOR]", startp is 5 and endp is 13, so 8 characters
            ' are removed and CRLF "1500" CRLF goes in their place.
            text = text.Remove(startp, endp - startp)
            text = text.Insert(startp, vbCrLf & value & vbCrLf)
        End If
        Return text
    End Function
End Class
