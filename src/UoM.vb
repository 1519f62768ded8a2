''' <summary>
''' Rescales the distance axis of the OTDR graph between kilometers, kilofeet and miles and keeps
''' the choice in the Units setting. SetTo gets the current unit from that setting through
''' GetCurrent and a multiplier from GetScaleFactor. It then rescales the X values of the loaded
''' trace curves and the event marker curves, relabels the loss column, checks one toolbar button
''' and saves the setting.
''' </summary>
Public Class UoM
    ''' <summary>
    ''' Unit codes; GetCurrent returns UNKNOWN when the setting holds none of the three tags.
    ''' </summary>
    Const KILOMETERS As Integer = 1
    Const KILOFEET As Integer = 2
    Const MILES As Integer = 3
    Const UNKNOWN As Integer = 4

    Public Shared Sub Set_Kilofeet()
        SetTo(KILOFEET)
    End Sub

    Public Shared Sub Set_Kilometers()
        SetTo(KILOMETERS)
    End Sub

    Public Shared Sub Set_Miles()
        SetTo(MILES)
    End Sub

    Public Shared Sub SetTo(ByVal NewUoM)
        Dim CurrentUoM As Integer, ScaleFactor As Single
        Dim Trace As TraceFile, TraceCurve As ZedGraph.CurveItem, Idx As Integer, ptX As ZedGraph.PointPair
        Dim ptEvCurve As ZedGraph.CurveItem, EvCurveIdx As Integer

        CurrentUoM = GetCurrent()
        ' Returning early means no scaling happens when the requested unit is already the current
        ' one.
        If CurrentUoM = NewUoM Then Exit Sub
        ScaleFactor = GetScaleFactor(CurrentUoM, NewUoM)
        For Each Trace In frmMain.LoadedTraces
            ' Traces with no file path have no curve under that key, so they are skipped.
            If Trace.FilePath = Nothing Then Continue For
            TraceCurve = frmMain.OTDR_Graph.GraphPane.CurveList(Trace.FilePath)
            For Idx = 0 To TraceCurve.Points.Count - 1
                ptX = TraceCurve.Points(Idx)
                ' Only the distance (X) is scaled; Y is left unchanged.
                ptX.X = ptX.X * ScaleFactor
            Next

        Next
        For Each ptEvCurve In frmMain.OTDR_Graph.GraphPane.CurveList
            ' Marker curves are labelled "EventMarkerType" plus one trailing character, which is
            ' dropped before comparing.
            If ptEvCurve.Label.Text.Substring(0, ptEvCurve.Label.Text.Length - 1) = "EventMarkerType" Then
                For EvCurveIdx = 0 To ptEvCurve.NPts - 1
                    ptX = ptEvCurve.Points(EvCurveIdx)
                    ptX.X = ptX.X * ScaleFactor
                Next
            End If
        Next
        ' For example, NewUoM 3 gives "dB/Mi Loss"; any code other than 1 or 3 gives "Kf".
        frmMain.EventList.Columns(4).Text = "dB/" & If(CInt(NewUoM) = KILOMETERS, "Km", If(CInt(NewUoM) = MILES, "Mi", "Kf")) & " Loss"
        frmMain.TSB_Unit_Km.Checked = False
        frmMain.TSB_Unit_Kf.Checked = False
        frmMain.TSB_Unit_Mi.Checked = False
        If NewUoM = KILOMETERS Then
            frmMain.TSB_Unit_Km.Checked = True
        ElseIf NewUoM = KILOFEET Then
            frmMain.TSB_Unit_Kf.Checked = True
        ElseIf NewUoM = MILES Then
            frmMain.TSB_Unit_Mi.Checked = True
        End If
        ' The setting is written only after all points are scaled, so the next GetCurrent call
        ' matches the units the graph is now in.
        If NewUoM = KILOMETERS Then
            My.Settings.Units = "Km"
        ElseIf NewUoM = KILOFEET Then
            My.Settings.Units = "Kf"
        ElseIf NewUoM = MILES Then
            My.Settings.Units = "Mi"
        End If
        My.Settings.Save()
    End Sub

    Public Shared Function GetCurrent() As Integer
        If My.Settings.Units = "Km" Then Return KILOMETERS
        If My.Settings.Units = "Kf" Then Return KILOFEET
        If My.Settings.Units = "Mi" Then Return MILES
        Return UNKNOWN
    End Function

    Private Shared Function GetScaleFactor(ByVal CurrentUoM As Integer, ByVal NewUoM As Integer) As Single
        If CurrentUoM = KILOMETERS Then
            If NewUoM = KILOFEET Then
                ' Each factor is target units per source unit: 1 km is 3.28084 kf, and 1 kf is
                ' 1000/5280, about 0.189394 mi.
                Return 3.28084
            ElseIf NewUoM = MILES Then
                Return 0.621371
            End If
        ElseIf CurrentUoM = KILOFEET Then
            If NewUoM = KILOMETERS Then Return 0.3048
            If NewUoM = MILES Then Return 0.189394
        ElseIf CurrentUoM = MILES Then
            If NewUoM = KILOMETERS Then Return 1.60934
            If NewUoM = KILOFEET Then Return 5.28
        End If
    End Function
End Class
