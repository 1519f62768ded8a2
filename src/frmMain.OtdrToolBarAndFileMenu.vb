' Handles the OTDR toolbar and the File menu of the main form. The three unit buttons convert in
' place each plotted trace curve that has a file path, and each event-marker curve. They store the
' chosen unit in My.Settings and redraw through the header and zoom helpers. They then either
' rewrite the distance text in the event and link lists for .SOR traces or rerun the event
' analysis. Each unit handler reads the checked button and the stored setting to learn which unit
' the data is in before converting, so those two must stay in step with the plotted values. The
' other handlers pass on zoom factors, copy anti-alias and pass/fail values into fields or
' settings, start or stop live scanning over the serial port, and send toolbar, print and export
' actions to the helper for the selected tab.
#Region " Imports "

Imports System
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Threading
Imports System.Windows.Forms
Imports System.Threading.Thread
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.Logging
Imports Microsoft.VisualBasic
Imports System.Diagnostics
Imports CodersLab.Windows.Controls

#End Region

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'OTDR


#Region " OTDR Toolbar "

''' <summary>
''' Converts all plotted distances to kilometres. Kilofeet are multiplied by 0.3048, feet by
''' 0.0003048, and anything else is taken as miles and multiplied by 1.609344. So 2 kf becomes
''' 0.6096 km and 1 mi becomes 1.609344 km.
''' </summary>
Public Sub OTDR_ToolBarClick_UnitKM(ByVal sender As Object, ByVal e As EventArgs) Handles TSB_Unit_Km.Click

    ' Clicking the unit already in effect does nothing; without this check the data would be
    ' multiplied a second time.
    If TSB_Unit_Km.Checked = True Then Exit Sub

    ' FromUnit 1 is kilofeet, 2 is feet, and 0 falls through to the miles factor. The feet test
    ' comes last, so the stored setting wins over the button state.
    Dim FromUnit As Integer
    FromUnit = 0
    If TSB_Unit_Kf.Checked = True Then FromUnit = 1
    If My.Settings.Units = "Ft" Then FromUnit = 2

    ' Only one unit button is left checked, and the next unit click relies on that to find its
    ' source unit.
    TSB_Unit_Km.Checked = True
    TSB_Unit_Kf.Checked = False
    TSB_Unit_Mi.Checked = False

    ' Save writes the new unit to the user settings straight away.
    My.Settings.Units = "Km"
    My.Settings.Save()

    Dim LoadedTrace As TraceFile
    Dim i As Integer
    ' Each trace curve is looked up in the graph's curve list by its label, which is the trace's
    ' file path. Traces without a path are skipped.
    For Each LoadedTrace In LoadedTraces
        If LoadedTrace.FilePath Is Nothing Then Continue For
        With OTDR_Graph.GraphPane.CurveList(LoadedTrace.FilePath).Points
            ' X holds each point's distance. Y is left alone, so only the horizontal axis changes.
            Dim EndOfTrace As Integer = .Count - 1
            For i = 0 To EndOfTrace
                If FromUnit = 1 Then
                    .Item(i).X = .Item(i).X * 0.3048
                ElseIf FromUnit = 2 Then
                    .Item(i).X = .Item(i).X * 0.0003048
                Else
                    .Item(i).X = .Item(i).X * 1.609344
                End If
            Next
        End With
    Next

    Dim ThisCurve As ZedGraph.CurveItem
    Dim k As Integer
    ' Event markers are separate curves whose label is "EventMarkerType" plus one trailing
    ' character. They must be scaled by the same factor, or they would no longer line up with the
    ' trace features they mark.
    For Each ThisCurve In OTDR_Graph.GraphPane.CurveList
        If ThisCurve.Label.Text.Substring(0, ThisCurve.Label.Text.Length - 1) = "EventMarkerType" Then
            For k = 0 To ThisCurve.NPts - 1
                If FromUnit = 1 Then
                    ThisCurve.Points(k).X *= 0.3048
                ElseIf FromUnit = 2 Then
                    ThisCurve.Points(k).X *= 0.0003048
                Else
                    ThisCurve.Points(k).X *= 1.609344
                End If
            Next
        End If
    Next

    ' The header, zoom factor and both zoom views are recomputed after the rescale, so they work
    ' from the converted coordinates. The graph and map are then invalidated to repaint.
    ChangeStaticHeader()
    ChangeZoomFactor()
    DoZoom()
    DoZoom2()

    OTDR_Graph.Invalidate()
    OTDR_Map.Invalidate()

    ' With no primary trace there is no event text to convert, but the schematic is still
    ' regenerated at the end.
    If Not (PrimaryTrace Is Nothing) Then
        ' For .SOR traces the event distances are held as text in the lists, so those strings are
        ' converted directly. Other traces go through RefreshEventAnalysis instead.
        If PrimaryTrace.Node.Name.ToUpper.EndsWith(".SOR") Then
            Dim EventPosition As Double
            Dim EventPositionText As String
            Dim j As Integer
            For j = 0 To EventList.Items.Count - 1
                ' Column 1 holds the distance with its unit suffix, such as "12.345 KF" or
                ' "12.345KF". The spaced form drops three characters and the unspaced form two,
                ' both giving "12.345". Rows already in km or with no known suffix are skipped.
                EventPositionText = EventList.Items(j).SubItems(1).Text.ToUpper
                If EventPositionText.EndsWith(" KF") Or
                  EventPositionText.EndsWith(" FT") Or
                  EventPositionText.EndsWith(" MI") Then
                    EventPositionText = EventPositionText.Substring(0, EventPositionText.Length - 3)
                ElseIf EventPositionText.EndsWith("KF") Or
                    EventPositionText.EndsWith("FT") Or
                    EventPositionText.EndsWith("MI") Then
                    EventPositionText = EventPositionText.Substring(0, EventPositionText.Length - 2)
                Else
                    Continue For
                End If
                ' A number that does not parse leaves that row unchanged, and the loop goes on to
                ' the next row.
                Try
                    EventPosition = Convert.ToDouble(EventPositionText)
                Catch ex As Exception
                    Continue For
                End Try
                If FromUnit = 1 Then
                    EventPosition = EventPosition * 0.3048
                ElseIf FromUnit = 2 Then
                    EventPosition = EventPosition * 0.0003048
                Else
                    EventPosition = EventPosition * 1.609344
                End If
                ' The result is written with three decimals and no space. For example, 12.345 kf ×
                ' 0.3048 = 3.762756, shown as "3.763Km".
                EventPositionText = EventPosition.ToString("F3") & "Km"
                EventList.Items(j).SubItems(1).Text = EventPositionText
            Next
            'Update Schematic
            Try

                ' Only the first link row's distance column is converted. If it cannot be read,
                ' this block is left and UpdateSchematicImage still runs.
                EventPositionText = LinkList.Items(0).SubItems(2).Text.ToUpper
                If EventPositionText.EndsWith(" KF") Or
                  EventPositionText.EndsWith(" FT") Or
                  EventPositionText.EndsWith(" MI") Then
                    EventPositionText = EventPositionText.Substring(0, EventPositionText.Length - 3)
                ElseIf EventPositionText.EndsWith("KF") Or
                    EventPositionText.EndsWith("FT") Or
                    EventPositionText.EndsWith("MI") Then
                    EventPositionText = EventPositionText.Substring(0, EventPositionText.Length - 2)
                Else
                    Exit Try
                End If
                Try
                    EventPosition = Convert.ToDouble(EventPositionText)
                Catch ex As Exception
                    Throw
                End Try
                If FromUnit = 1 Then
                    EventPosition = EventPosition * 0.3048
                ElseIf FromUnit = 2 Then
                    EventPosition = EventPosition * 0.0003048
                Else
                    EventPosition = EventPosition * 1.609344
                End If
                EventPositionText = EventPosition.ToString("F3") & "Km"
                LinkList.Items(0).SubItems(2).Text = EventPositionText

            Catch ex As Exception
            End Try
        Else
            Me.RefreshEventAnalysis()
        End If
    End If

    ' The schematic image is regenerated last so it reflects the converted link distance.
    Me.UpdateSchematicImage()

End Sub

''' <summary>
''' Converts all plotted distances to kilofeet: km × 3.2808399, feet × 0.001, miles × 5.28. So 1 km
''' becomes 3.2808399 kf and 1000 ft becomes 1 kf.
''' </summary>
Public Sub OTDR_ToolBarClick_UnitKF(ByVal sender As Object, ByVal e As EventArgs) Handles TSB_Unit_Kf.Click

    If TSB_Unit_Kf.Checked = True Then Exit Sub

    Dim FromUnit As Integer
    FromUnit = 0
    ' FromUnit is 1 when coming from km, 2 when the stored setting is "Ft", and 0 otherwise, which
    ' is treated as miles.
    If TSB_Unit_Km.Checked = True Then FromUnit = 1
    If My.Settings.Units = "Ft" Then FromUnit = 2

    TSB_Unit_Km.Checked = False
    TSB_Unit_Kf.Checked = True
    TSB_Unit_Mi.Checked = False

    My.Settings.Units = "Kf"
    My.Settings.Save()

    Dim LoadedTrace As TraceFile
    Dim i As Integer
    For Each LoadedTrace In LoadedTraces
        ' In Visual Basic, comparing a string to Nothing with = is also True for an empty string,
        ' so traces with an empty path are skipped too.
        If LoadedTrace.FilePath = Nothing Then Continue For
        With OTDR_Graph.GraphPane.CurveList(LoadedTrace.FilePath).Points
            Dim EndOfTrace As Integer = .Count - 1
            For i = 0 To EndOfTrace
                If FromUnit = 1 Then
                    .Item(i).X = .Item(i).X * 3.2808399
                ElseIf FromUnit = 2 Then
                    .Item(i).X = .Item(i).X * 0.001
                Else
                    .Item(i).X = .Item(i).X * 5.28
                End If
            Next
        End With
    Next

    Dim ThisCurve As ZedGraph.CurveItem
    Dim k As Integer
    For Each ThisCurve In OTDR_Graph.GraphPane.CurveList
        ' Marker curves get the same factor as the traces so the markers stay aligned with them.
        If ThisCurve.Label.Text.Substring(0, ThisCurve.Label.Text.Length - 1) = "EventMarkerType" Then
            For k = 0 To ThisCurve.NPts - 1
                If FromUnit = 1 Then
                    ThisCurve.Points(k).X = ThisCurve.Points(k).X * 3.2808399
                ElseIf FromUnit = 2 Then
                    ThisCurve.Points(k).X = ThisCurve.Points(k).X * 0.001
                Else
                    ThisCurve.Points(k).X = ThisCurve.Points(k).X * 5.28
                End If
            Next
        End If
    Next

    ' This is the same refresh sequence as the kilometre handler, except that the graph is
    ' invalidated before the second zoom view is recomputed.
    ChangeStaticHeader()
    ChangeZoomFactor()
    DoZoom()

    OTDR_Graph.Invalidate()

    DoZoom2()
    OTDR_Map.Invalidate()

    If Not (PrimaryTrace Is Nothing) Then
        If PrimaryTrace.Node.Name.ToUpper.EndsWith(".SOR") Then
            Dim EventPosition As Double
            Dim EventPositionText As String
            Dim j As Integer
            For j = 0 To EventList.Items.Count - 1
                EventPositionText = EventList.Items(j).SubItems(1).Text.ToUpper
                ' The suffixes KM and MI are stripped with or without a space before them; rows
                ' with any other ending keep their text.
                If EventPositionText.EndsWith(" KM") Or
                  EventPositionText.EndsWith(" MI") Then
                    EventPositionText = EventPositionText.Substring(0, EventPositionText.Length - 3)
                ElseIf EventPositionText.EndsWith("KM") Or
                    EventPositionText.EndsWith("MI") Then
                    EventPositionText = EventPositionText.Substring(0, EventPositionText.Length - 2)
                Else
                    Continue For
                End If
                Try
                    EventPosition = Convert.ToDouble(EventPositionText)
                Catch ex As Exception
                    Continue For
                End Try
                ' Km values are multiplied by 3.2808399 and the others by 5.28, so "2.000 MI"
                ' becomes "10.560Kf".
                If FromUnit = 1 Then
                    EventPosition = EventPosition * 3.2808399
                Else
                    EventPosition = EventPosition * 5.28
                End If
                EventPositionText = EventPosition.ToString("F3") & "Kf"
                EventList.Items(j).SubItems(1).Text = EventPositionText
            Next
            'Update Schematic
            Try
                ' Only row 0 of the link list is converted. An empty list or a number that fails
                ' to parse throws an exception. The inner handler rethrows it to the outer one,
                ' which discards it and leaves the text as it was.
                EventPositionText = LinkList.Items(0).SubItems(2).Text.ToUpper
                If EventPositionText.EndsWith(" KM") Or
                  EventPositionText.EndsWith(" MI") Then
                    EventPositionText = EventPositionText.Substring(0, EventPositionText.Length - 3)
                ElseIf EventPositionText.EndsWith("KM") Or
                    EventPositionText.EndsWith("MI") Then
                    EventPositionText = EventPositionText.Substring(0, EventPositionText.Length - 2)
                Else
                    Exit Try
                End If
                Try
                    EventPosition = Convert.ToDouble(EventPositionText)
                Catch ex As Exception
                    Throw
                End Try
                If FromUnit = 1 Then
                    EventPosition = EventPosition * 3.2808399
                Else
                    EventPosition = EventPosition * 5.28
                End If
                EventPositionText = EventPosition.ToString("F3") & "Kf"
                LinkList.Items(0).SubItems(2).Text = EventPositionText
            Catch ex As Exception
            End Try
        Else
            Me.RefreshEventAnalysis()
        End If
    End If

    ' This runs whether or not a primary trace exists.
    Me.UpdateSchematicImage()

End Sub

''' <summary>
''' Converts all plotted distances to miles: km × 0.621371192, feet × 0.00018939393, kilofeet ×
''' 0.189393939. Each factor undoes one used by the other handlers, so 5.28 kf × 0.189393939 ≈ 1.000
''' mi and 5280 ft × 0.00018939393 ≈ 1.000 mi.
''' </summary>
Public Sub OTDR_ToolBarClick_UnitMI(ByVal sender As Object, ByVal e As EventArgs) Handles TSB_Unit_Mi.Click

    ' Nothing happens when miles are already active, which avoids scaling the data twice.
    If TSB_Unit_Mi.Checked = True Then Exit Sub

    Dim FromUnit As Integer
    FromUnit = 0
    ' Here the fallback 0 means kilofeet, the only remaining source when the kilometre button is
    ' off and feet are not stored.
    If TSB_Unit_Km.Checked = True Then FromUnit = 1
    If My.Settings.Units = "Ft" Then FromUnit = 2

    TSB_Unit_Km.Checked = False
    TSB_Unit_Kf.Checked = False
    TSB_Unit_Mi.Checked = True

    My.Settings.Units = "Mi"
    My.Settings.Save()

    Dim LoadedTrace As TraceFile
    Dim i As Integer
    For Each LoadedTrace In LoadedTraces
        If LoadedTrace.FilePath = Nothing Then Continue For
        With OTDR_Graph.GraphPane.CurveList(LoadedTrace.FilePath).Points
            Dim EndOfTrace As Integer = .Count - 1
            For i = 0 To EndOfTrace
                If FromUnit = 1 Then
                    .Item(i).X = .Item(i).X * 0.621371192
                ElseIf FromUnit = 2 Then
                    .Item(i).X = .Item(i).X * 0.00018939393
                Else
                    .Item(i).X = .Item(i).X * 0.189393939
                End If
            Next
        End With
    Next

    Dim ThisCurve As ZedGraph.CurveItem
    Dim k As Integer
    For Each ThisCurve In OTDR_Graph.GraphPane.CurveList
        ' Marker labels are matched after their last character is dropped, so any single-character
        ' suffix is accepted.
        If ThisCurve.Label.Text.Substring(0, ThisCurve.Label.Text.Length - 1) = "EventMarkerType" Then
            For k = 0 To ThisCurve.NPts - 1
                If FromUnit = 1 Then
                    ThisCurve.Points(k).X *= 0.621371192
                ElseIf FromUnit = 2 Then
                    ThisCurve.Points(k).X *= 0.00018939393
                Else
                    ThisCurve.Points(k).X *= 0.189393939
                End If
            Next
        End If
    Next

    ChangeStaticHeader()
    ChangeZoomFactor()
    DoZoom()

    OTDR_Graph.Invalidate()

    DoZoom2()
    OTDR_Map.Invalidate()

    If Not (PrimaryTrace Is Nothing) Then
        If PrimaryTrace.Node.Name.ToUpper.EndsWith(".SOR") Then
            Dim EventPosition As Double
            Dim EventPositionText As String
            Dim j As Integer
            For j = 0 To EventList.Items.Count - 1
                EventPositionText = EventList.Items(j).SubItems(1).Text.ToUpper
                ' Rows whose text ends in KM, KF or FT are converted; rows already in miles are
                ' skipped.
                If EventPositionText.EndsWith(" KM") Or
                  EventPositionText.EndsWith(" KF") Or
                  EventPositionText.EndsWith(" FT") Then
                    EventPositionText = EventPositionText.Substring(0, EventPositionText.Length - 3)
                ElseIf EventPositionText.EndsWith("KM") Or
                    EventPositionText.EndsWith("KF") Or
                    EventPositionText.EndsWith("FT") Then
                    EventPositionText = EventPositionText.Substring(0, EventPositionText.Length - 2)
                Else
                    Continue For
                End If
                Try
                    EventPosition = Convert.ToDouble(EventPositionText)
                Catch ex As Exception
                    Continue For
                End Try
                If FromUnit = 1 Then
                    EventPosition = EventPosition * 0.621371192
                ElseIf FromUnit = 2 Then
                    EventPosition = EventPosition * 0.00018939393
                Else
                    EventPosition = EventPosition * 0.189393939
                End If
                ' For example, "10.000 KM" with FromUnit 1 gives 6.21371192, written as "6.214Mi".
                EventPositionText = EventPosition.ToString("F3") & "Mi"
                EventList.Items(j).SubItems(1).Text = EventPositionText
            Next
            'Update Schematic
            Try
                ' The first link row accepts the same three suffixes. An unknown suffix exits the
                ' Try and leaves the row untouched, and the schematic is still refreshed below.
                EventPositionText = LinkList.Items(0).SubItems(2).Text.ToUpper
                If EventPositionText.EndsWith(" KM") Or
                  EventPositionText.EndsWith(" KF") Or
                  EventPositionText.EndsWith(" FT") Then
                    EventPositionText = EventPositionText.Substring(0, EventPositionText.Length - 3)
                ElseIf EventPositionText.EndsWith("KM") Or
                    EventPositionText.EndsWith("KF") Or
                    EventPositionText.EndsWith("FT") Then
                    EventPositionText = EventPositionText.Substring(0, EventPositionText.Length - 2)
                Else
                    Exit Try
                End If
                Try
                    EventPosition = Convert.ToDouble(EventPositionText)
                Catch ex As Exception
                    Throw
                End Try
                If FromUnit = 1 Then
                    EventPosition = EventPosition * 0.621371192
                ElseIf FromUnit = 2 Then
                    EventPosition = EventPosition * 0.00018939393
                Else
                    EventPosition = EventPosition * 0.189393939
                End If
                EventPositionText = EventPosition.ToString("F3") & "Mi"
                LinkList.Items(0).SubItems(2).Text = EventPositionText
            Catch ex As Exception
            End Try
        Else
            Me.RefreshEventAnalysis()
        End If
    End If

    Me.UpdateSchematicImage()

End Sub

''' <summary>
''' Each zoom button passes its magnification to ChangeZoom, which does the actual zooming.
''' </summary>
Public Sub OTDR_ToolBarClick_Zoom1x(ByVal sender As Object, ByVal e As EventArgs) Handles TSB_Zoom_1x.Click
    ChangeZoom(1)
End Sub

Public Sub OTDR_ToolBarClick_Zoom2x(ByVal sender As Object, ByVal e As EventArgs) Handles TSB_Zoom_2x.Click
    ChangeZoom(2)
End Sub

Public Sub OTDR_ToolBarClick_Zoom4x(ByVal sender As Object, ByVal e As EventArgs) Handles TSB_Zoom_4x.Click
    ChangeZoom(4)
End Sub

Public Sub OTDR_ToolBarClick_Zoom8x(ByVal sender As Object, ByVal e As EventArgs) Handles TSB_Zoom_8x.Click
    ChangeZoom(8)
End Sub

Public Sub OTDR_ToolBarClick_Zoom16x(ByVal sender As Object, ByVal e As EventArgs) Handles TSB_Zoom_16x.Click
    ChangeZoom(16)
End Sub

''' <summary>
''' The checked state is copied to the setting and to both graph controls. Refresh repaints at once
''' rather than waiting for the next paint cycle as Invalidate does.
''' </summary>
Public Sub OTDR_ToolBarClick_AntiAlias(ByVal sender As Object, ByVal e As EventArgs) Handles TSB_AntiAlias.Click

    If TSB_AntiAlias.CheckState = CheckState.Checked Then
        My.Settings.AA = True
        OTDR_Graph.IsAntiAlias = True
        OTDR_Map.IsAntiAlias = True
    Else
        My.Settings.AA = False
        OTDR_Graph.IsAntiAlias = False
        OTDR_Map.IsAntiAlias = False
    End If

    OTDR_Graph.Refresh()
    OTDR_Map.Refresh()

End Sub

''' <summary>
''' Live scan needs a connected instrument. Without one, the button is forced back off and an error
''' is shown.
''' </summary>
Public Sub OTDR_ToolBarClick_LiveScan(ByVal sender As Object, ByVal e As EventArgs) Handles TSB_LiveScan.Click

    If Not Me.Connection.Connected Then
        TSB_LiveScan.Checked = False
        MessageBox.Show("No Instrument detected." & vbNewLine & vbNewLine & _
                        "In order to use live scanning mode you must be connected to a supported OTDR instrument.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Exit Sub
    End If

    ' The buffer has two bytes, but each branch sends only the first one as a single command byte.
    Dim comData(1) As Byte

    ' Unchecked means stop. One byte is sent and flushed, and the connection manager thread is
    ' aborted. The "Live" trace and all loaded traces are removed, the graphs are cleared, and a
    ' new manager thread is started.
    If TSB_LiveScan.Checked = False Then

        comData(0) = &H6
        Me.SerialPort1.Write(comData, 0, 1)
        Me.SerialPort1.BaseStream.Flush()

        Me.ConnectionManagerThread.Abort()
        Try
            ' Any exception from removing the "Live" entry is ignored, so the cleanup goes on.
            LoadedTraces.Remove("Live")
        Catch
        End Try

        'Clear all loaded traces
        ClearTraces()

        'Clear graph
        OTDR_Graph.Refresh()
        OTDR_Map.Refresh()

        ' The replacement thread runs at lowest priority and as a background thread, so it does
        ' not keep the process alive when the form closes.
        Me.ConnectionManagerThread = New System.Threading.Thread(New ThreadStart(AddressOf ConnectionManager))
        Me.ConnectionManagerThread.Priority = ThreadPriority.Lowest
        Me.ConnectionManagerThread.IsBackground = True
        Me.ConnectionManagerThread.Start()

    Else

        ' Checked means start: a different single command byte is sent and flushed, and the
        ' manager thread is left running.
        comData(0) = &H5
        Me.SerialPort1.Write(comData, 0, 1)
        Me.SerialPort1.BaseStream.Flush()

    End If

End Sub

''' <summary>
''' Text that CDbl cannot convert, including an empty box, sets the threshold to 0.
''' UpdatePassFailThresholds runs on every text change.
''' </summary>
Public Sub OTDR_ToolBarTextChanged_Splice(ByVal sender As Object, ByVal e As EventArgs) Handles TSB_PassFail_Splice_Box.TextChanged
    Try
        Me.PassFailThreshSplice = CDbl(Me.TSB_PassFail_Splice_Box.Text)
    Catch ex As Exception
        Me.PassFailThreshSplice = 0
    End Try
    UpdatePassFailThresholds()
End Sub

''' <summary>
''' CInt rounds to the nearest whole number, with halves going to the even number, so "2.5" gives 2
''' and "3.5" gives 4. Text it cannot convert gives 0.
''' </summary>
Public Sub OTDR_ToolBarTextChanged_ORL(ByVal sender As Object, ByVal e As EventArgs) Handles TSB_PassFail_ORL_Box.TextChanged
    Try
        Me.PassFailThreshORL = CInt(Me.TSB_PassFail_ORL_Box.Text)
    Catch
        Me.PassFailThreshORL = 0
    End Try
    UpdatePassFailThresholds()
End Sub

''' <summary>
''' This box uses the same integer parsing and zero fallback as the ORL box.
''' </summary>
Public Sub OTDR_ToolBarTextChanged_Link(ByVal sender As Object, ByVal e As EventArgs) Handles TSB_PassFail_Link_Box.TextChanged
    Try
        Me.PassFailThreshLink = CInt(Me.TSB_PassFail_Link_Box.Text)
    Catch
        Me.PassFailThreshLink = 0
    End Try
    UpdatePassFailThresholds()
End Sub

''' <summary>
''' This value is parsed as a Double, like the splice threshold.
''' </summary>
Public Sub OTDR_ToolBarTextChanged_End(ByVal sender As Object, ByVal e As EventArgs) Handles TSB_PassFail_End_Box.TextChanged
    Try
        Me.PassFailThreshEnd = CDbl(Me.TSB_PassFail_End_Box.Text)
    Catch ex As Exception
        Me.PassFailThreshEnd = 0
    End Try
    UpdatePassFailThresholds()
End Sub

''' <summary>
''' Unlike the other boxes, this one does not call UpdatePassFailThresholds. It saves the value to
''' the settings and rewrites the macro button text, so 0.5 shows as "Macro   &gt; 0.5 dB".
''' </summary>
Public Sub OTDR_ToolBarTextChanged_Macro(ByVal sender As Object, ByVal e As EventArgs) Handles TSB_PassFail_Macro_Box.TextChanged
    Try
        Me.PassFailThreshMacro = CDbl(Me.TSB_PassFail_Macro_Box.Text)
    Catch ex As Exception
        Me.PassFailThreshMacro = 0
    End Try
    My.Settings.PassFailThreshMacro = Me.PassFailThreshMacro
    My.Settings.Save()
    TSB_PassFail_Macro.Text = "Macro   > " & My.Settings.PassFailThreshMacro.ToString & " dB"
End Sub

#End Region

''' <summary>
''' Sends each main toolbar click to the handler of the selected tab, for tabs 0 to 3; on any other
''' tab the click is ignored.
''' </summary>
Public Sub MainToolBarClickHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles MainToolStrip.ItemClicked
    If Me.Tab_Control.SelectedIndex = 0 Then
        OTDR_ToolBarClickHandler(e)
    ElseIf Me.Tab_Control.SelectedIndex = 1 Then
        OSA_ToolBarClickHandler(e)
    ElseIf Me.Tab_Control.SelectedIndex = 2 Then
        TLS_ToolBarClickHandler(e)
    ElseIf Me.Tab_Control.SelectedIndex = 3 Then
        LTS_ToolBarClickHandler(e)
    End If
End Sub

Public Sub Menu_File_Refresh_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Menu_File_Refresh.Click
    HDDMonitor_Start()
End Sub

Public Sub Menu_File_Open_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Menu_File_Open.Click
    SetFileDirectory()
End Sub

''' <summary>
''' ExportNodeList is shared form state. It is filled here, used when ExportBatch is called, and
''' cleared afterwards.
''' </summary>
Public Sub Menu_File_Export_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Menu_File_ExportTelcordia.Click
    If Me.TreeView1.SelectedNodes.Count = 0 Then
        'Display error message
        MessageBox.Show("No trace file selected for conversion.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Exit Sub
    End If
    Dim RootNode As TreeNode
    RootNode = Me.GetRootNode(Me.TreeView1.SelectedNodes(0))
    Dim ThisNodeInList As TreeNode
    ' Only nodes whose Name is an existing file path are queued, so nodes that are not files drop
    ' out.
    For Each ThisNodeInList In Me.TreeView1.SelectedNodes
        'Confirm item is an actual file
        If File.Exists(ThisNodeInList.Name) Then
            'Add item to batch export list
            Me.ExportNodeList.Add(ThisNodeInList)
        End If
    Next
    If Me.ExportNodeList.Count = 0 Then
        MessageBox.Show("No valid trace file(s) are selected" & vbNewLine & vbNewLine & _
                        "Please select the file(s) you wish to convert from the file list.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Exit Sub
    End If
    'Unload traces intended for export
    Dim LoadedTrace As TraceFile
    ' Queued files that are currently plotted are unloaded from the graph before the export runs.
    For Each ThisNodeInList In Me.ExportNodeList
        For Each LoadedTrace In Me.LoadedTraces
            If ThisNodeInList.Name = LoadedTrace.Node.Name Then
                UnloadTraceFromGraph(LoadedTrace)
            End If
        Next
    Next
    ExportBatch()
    ' Clearing after the batch means the next export starts from an empty list.
    Me.ExportNodeList.Clear()
End Sub

''' <summary>
''' What gets printed depends on the tab. OTDR and LTS print directly with False and Nothing, OSA
''' prints through its own helper, and tabs 2 and 4 do nothing.
''' </summary>
Public Sub Menu_File_Print_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Menu_File_Print.Click
    Select Case Me.Tab_Control.SelectedIndex
        Case 0 : OTDR_Print(False, Nothing)
        Case 1 : OSA_Print()
        Case 2
        Case 3 : LTS_Print(False, Nothing)
        Case 4
    End Select
End Sub

''' <summary>
''' Preview uses the same tab mapping as Print.
''' </summary>
Public Sub Menu_File_PrintPreview_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Menu_File_PrintPreview.Click
    Select Case Me.Tab_Control.SelectedIndex
        Case 0 : OTDR_PrintPreview()
        Case 1 : OSA_PrintPreview()
        Case 2
        Case 3 : LTS_PrintPreview()
        Case 4
    End Select
End Sub

End Class
