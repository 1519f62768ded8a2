Imports System.Xml.XPath
Imports System.IO
Imports ZedGraph
Imports System.Drawing.Imaging
Imports Ionic.Zip

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Trace Macros"

    ''' <summary>
    ''' Builds a result trace from two bend-test traces. Loss differences at matching non-reflective
    ''' events become new events, which are saved to a .sor file the user chooses. LoadedTraces must
    ''' hold at least two items, and cancelling the dialog saves nothing.
    ''' </summary>
    Public Sub MacroBendAnalysis_Telcordia()
        'This macro takes two attenuation results from bend analysis tests, and creates a third trace with the bend
        'results.

        Dim Thresh As Double = My.Settings.PassFailThreshMacro
        Dim BendEvents As New Collection
        Dim T0 As TraceFile = LoadedTraces.Item(1) 'first trace, this trace must be the trace taken at a higher temperature
        Dim T1 As TraceFile = LoadedTraces.Item(2)
        ' After this, T0 has the higher or equal wavelength. TT_C below is built from T0, so the
        ' result keeps T0's events.
        If T0.Wavelength < T1.Wavelength Then
            'if T0 has a lower wavelength than swap the traces.
            Dim TempTrace As TraceFile = T1
            T1 = T0
            T0 = TempTrace
        End If
        Dim TT_A As New frmTelcordiaHeader.TelcordiaFile(T0.Node.Name)
        Dim TT_B As New frmTelcordiaHeader.TelcordiaFile(T1.Node.Name)
        ' This is loaded from T0's file and then given the save path, so the source file is not
        ' written and the result starts with all of T0's events.
        Dim TT_C As New frmTelcordiaHeader.TelcordiaFile(T0.Node.Name)
        Dim BaseLoss As Double
        TT_A.Load()
        TT_B.Load()
        TT_C.Load()

        SaveFileDialog1.Filter = "Telcordia File|*.sor"
        SaveFileDialog1.InitialDirectory = Directory.GetParent(PrimaryTrace.FilePath).ToString
        If SaveFileDialog1.ShowDialog <> Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If
        TT_C.FilePath = SaveFileDialog1.FileName

        Dim Found As Boolean
        Found = False

        For Each Event0 As frmTelcordiaHeader.TelcordiaFile.TelcordiaKeyEventsBlock.TelcordiaKeyEvent In TT_A.KeyEventsBlock.Events
            Found = False

            Dim IsReflective As Boolean = False
            ' Reflective events are skipped: those whose second code character is "E", codes
            ' starting "1A", and codes starting "1" or "2" with zero reflectance.
            If Event0.EventCode(1) = "E" Then
                IsReflective = True
            End If
            If Event0.EventCode(0) = "1" And Event0.EventCode(1) = "A" Then
                IsReflective = True
            End If
            If (Event0.EventCode(0) = "1" Or Event0.EventCode(0) = "2") And Event0.EventReflectance = 0 Then
                IsReflective = True
            End If
            'do not look at reflective events
            If IsReflective Then Continue For

            For Each Event1 As frmTelcordiaHeader.TelcordiaFile.TelcordiaKeyEventsBlock.TelcordiaKeyEvent In TT_B.KeyEventsBlock.Events
                Dim BProbe As Integer = CInt(Event0.DataPointIndex)
                Dim BTest As Integer = CInt(Event1.DataPointIndex)
                ' Events count as the same when their indices differ by at most 7 points. The
                ' first such B event decides, and once Found is set the baseline branch is skipped
                ' even if that match is rejected below.
                If (BTest > BProbe - 8 And BTest < BProbe + 8) Then
                    Found = True
                    Dim loss0 As Double = Event0.EventLoss / 1000
                    Dim loss1 As Double = Event1.EventLoss / 1000
                    Dim Difference As Double = loss0 - loss1
                    'do not look at events on the high temp trace that have less loss than the low temp trace since
                    'we can't have "negative" bends.
                    If loss0 <= loss1 Then Exit For
                    'add events on the high temp trace that have more loss than the low temp trace
                    If Difference <= Thresh Then Exit For
                    Dim EvChild0 As New frmTelcordiaHeader.TelcordiaFile.TelcordiaKeyEventsBlock.TelcordiaKeyEvent
                    EvChild0.AttenuationCoefficientLeadInFiber = Event0.AttenuationCoefficientLeadInFiber
                    EvChild0.DataPointIndex = Event0.DataPointIndex
                    EvChild0.dBPerKm = 0
                    EvChild0.DistanceInKmX1000 = Event0.DistanceInKmX1000
                    ' Every generated event gets the code "0M9999", whatever the source event's
                    ' code was.
                    EvChild0.EventCode(0) = "0"c
                    EvChild0.EventCode(1) = "M"c
                    EvChild0.EventCode(2) = "9"c
                    EvChild0.EventCode(3) = "9"c
                    EvChild0.EventCode(4) = "9"c
                    EvChild0.EventCode(5) = "9"c
                    ' The loss is stored scaled by 1000, so a difference of 0.35 becomes 350.
                    ' CShort rounds ties to even and throws OverflowException above 32767.
                    EvChild0.EventLoss = CShort(Difference * 1000)
                    EvChild0.EventNumber = Event0.EventNumber
                    EvChild0.EventPropagationTime = Event0.EventPropagationTime
                    EvChild0.EventReflectance = Event0.EventReflectance
                    EvChild0.LossMeasurementTechnique(0) = Event0.LossMeasurementTechnique(0)
                    EvChild0.LossMeasurementTechnique(1) = Event0.LossMeasurementTechnique(1)
                    EvChild0.MarkerLocations = Event0.MarkerLocations
                    EvChild0.PassFail = Event0.PassFail
                    EvChild0.TwoPointLoss = 0
                    BendEvents.Add(EvChild0)
                End If
            Next 'B_event loop
            'bend event not found in secondary trace, it could be a Gain event that is not compensated for (attn after minus 
            'Attn Before = some negative number). ADD This as an event on the child trace anyhow since the attn at that
            'location may be higher in the Primary
            If Not Found Then
                BaseLoss = Event0.EventLoss / 1000

                ' Unmatched events are kept when their loss is at least Thresh, while matched
                ' events need a difference strictly above Thresh.
                If BaseLoss < Thresh Then Continue For

                Dim EvBaseline As New frmTelcordiaHeader.TelcordiaFile.TelcordiaKeyEventsBlock.TelcordiaKeyEvent
                EvBaseline.AttenuationCoefficientLeadInFiber = Event0.AttenuationCoefficientLeadInFiber
                EvBaseline.DataPointIndex = Event0.DataPointIndex
                EvBaseline.dBPerKm = 0
                EvBaseline.DistanceInKmX1000 = Event0.DistanceInKmX1000
                EvBaseline.EventCode(0) = "0"c
                EvBaseline.EventCode(1) = "M"c
                EvBaseline.EventCode(2) = "9"c
                EvBaseline.EventCode(3) = "9"c
                EvBaseline.EventCode(4) = "9"c
                EvBaseline.EventCode(5) = "9"c
                EvBaseline.EventLoss = Event0.EventLoss
                EvBaseline.EventNumber = Event0.EventNumber
                EvBaseline.EventPropagationTime = Event0.EventPropagationTime
                EvBaseline.EventReflectance = Event0.EventReflectance
                EvBaseline.LossMeasurementTechnique(0) = Event0.LossMeasurementTechnique(0)
                EvBaseline.LossMeasurementTechnique(1) = Event0.LossMeasurementTechnique(1)
                EvBaseline.MarkerLocations = Event0.MarkerLocations
                EvBaseline.PassFail = Event0.PassFail
                EvBaseline.TwoPointLoss = 0
                BendEvents.Add(EvBaseline)
            End If
        Next 'A_event loop

        'now insert all the new events created as a result of the difference in the traces into the confirmation
        'trace's key events table
        For index1 As Integer = 1 To BendEvents.Count
            Dim Bevent As frmTelcordiaHeader.TelcordiaFile.TelcordiaKeyEventsBlock.TelcordiaKeyEvent = CType(BendEvents(index1), frmTelcordiaHeader.TelcordiaFile.TelcordiaKeyEventsBlock.TelcordiaKeyEvent)

            ' Bend events carry Event0's index, which exists in TT_C, so each one is inserted
            ' after the first event at that index. The loop's upper bound is read only once, when
            ' the loop starts.
            For index2 As Integer = 0 To TT_C.KeyEventsBlock.Events.Length - 1
                If Bevent.DataPointIndex = TT_C.KeyEventsBlock.Events(index2).DataPointIndex Then
                    TT_C.KeyEventsBlock.Insert(index2 + 1, Bevent)

                    Exit For
                End If

            Next
        Next

        TT_C.Save()
    End Sub

    Public Sub Menu_Features_Bidirectional_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Menu_Features_Bidirectional.Click

        If Me.PrimaryTrace Is Nothing Then
            MessageBox.Show("No traces are loaded. Please load the two traces to compare to the graph before using bi-directional analysis", _
                            "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        If Me.LoadedTraces.Count = 1 Then
            MessageBox.Show("Only one trace is loaded. Please load the two traces to compare to the graph before using bi-directional analysis.", _
                            "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        If Me.LoadedTraces.Count > 2 Then
            MessageBox.Show("More than two traces are loaded. Please load only the two traces to compare to the graph before using bi-directional analysis.", _
                            "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        If Not (LoadedTraces.Item(1).Node.Name.ToUpper.EndsWith("SOR") And LoadedTraces.Item(2).Node.Name.ToUpper.EndsWith("SOR")) Then
            MessageBox.Show("Bi-directional analysis works on Telcordia SOR files only. Please load two SOR traces to compare to the graph before using bi-directional analysis.", _
                            "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        Bidirectional_Analysis_Telcordia()
    End Sub

    ''' <summary>
    ''' Builds a result .sor file from two traces. Both must have a Link event at about the same
    ''' distance and the same number of points. Losses of events found in both traces are averaged.
    ''' </summary>
    Public Sub Bidirectional_Analysis_Telcordia()
        Dim KKey_OffsetFiberStart As Integer
        Dim LinkEventA As frmTelcordiaHeader.TelcordiaFile.TelcordiaKeyEventsBlock.TelcordiaKeyEvent
        Dim LinkEventB As frmTelcordiaHeader.TelcordiaFile.TelcordiaKeyEventsBlock.TelcordiaKeyEvent
        Dim CommentString As String
        Dim KKey_Average As ZedGraph.PointPairList
        Dim KKey_OffsetA As ZedGraph.PointPairList
        Dim Primary_Trace As TraceFile = LoadedTraces.Item(1)
        Dim ETDR_Curve As ZedGraph.CurveItem
        Dim Secondary_Trace As TraceFile = LoadedTraces.Item(2)
        Dim secondaryFileBroken As TraceFile = New TraceFile
        Dim OTDR_Curve_Broken As ZedGraph.CurveItem

        Dim TT_A As frmTelcordiaHeader.TelcordiaFile
        Dim TT_B As frmTelcordiaHeader.TelcordiaFile
        Dim TT_C As frmTelcordiaHeader.TelcordiaFile

        Dim TraceA_LinkPointIndex As Double = 0
        Dim TraceB_LinkPointIndex As Double = 0.1

        ' This compares against the form's PrimaryTrace, not the local Primary_Trace. After the
        ' swap, the local primary is the trace whose path equals PrimaryTrace.
        If Secondary_Trace.FilePath = PrimaryTrace.FilePath Then
            'The user for some reason selected the same trace twice for the bi-directional analysis, flip the traces if this happens.
            Dim TempTrace As TraceFile = Secondary_Trace
            Secondary_Trace = Primary_Trace
            Primary_Trace = TempTrace
        End If

        'create telcordia file objects, A is primary trace, B is secondary trace, C is the result trace.
        TT_A = New frmTelcordiaHeader.TelcordiaFile(Primary_Trace.Node.Name)
        TT_B = New frmTelcordiaHeader.TelcordiaFile(Secondary_Trace.Node.Name)
        TT_C = New frmTelcordiaHeader.TelcordiaFile(Primary_Trace.Node.Name)
        TT_A.Load()
        TT_B.Load()
        TT_C.Load()

        LinkEventA = TT_A.GetLinkEvent
        LinkEventB = TT_B.GetLinkEvent

        If LinkEventA Is Nothing Then
            MessageBox.Show("The primary trace has no Link event. Both traces must have a correct End of Fiber / Link event for bidirectional analysis. Please use the event table to add it.", "Error", MessageBoxButtons.OK)
            Exit Sub
        End If

        If LinkEventB Is Nothing Then
            MessageBox.Show("The secondary trace has no Link event. Both traces must have a correct End of Fiber / Link event for bidirectional analysis. Please use the event table to add it.", "Error", MessageBoxButtons.OK)
            Exit Sub
        End If

        'determine the End of Fiber / Link event attribute for both traces and convert the attribute to attn value in distance. The (DistanceInKm = the point number in the conv dist table - starts at 0 in the table).
        'and then compare the results
        TraceA_LinkPointIndex = LinkEventA.DistanceInKmX1000 / 1000

        TraceB_LinkPointIndex = LinkEventB.DistanceInKmX1000 / 1000

        ' The Link distances in km must agree within 0.01, which is 10 units of DistanceInKmX1000.
        ' For example, 12.345 and 12.350 pass, but 12.345 and 12.360 do not.
        If (TraceA_LinkPointIndex < TraceB_LinkPointIndex - 0.01) Or (TraceA_LinkPointIndex > TraceB_LinkPointIndex + 0.01) Then
            MessageBox.Show("The selected traces have two different lengths. Either these traces are not from the same fiber or the end of fiber event is incorrect on one or both. Please use the event table to correct the end of fiber event(s) and try again. Both end of fiber events must be at approximately the same distance.", "Error", MessageBoxButtons.OK)
            Exit Sub
        End If

        ' Both traces must already be plotted on OTDR_Graph with their file path as the curve
        ' label.
        ETDR_Curve = OTDR_Graph.GraphPane.CurveList(Primary_Trace.FilePath)
        OTDR_Curve_Broken = OTDR_Graph.GraphPane.CurveList(Secondary_Trace.FilePath)
        KKey_Average = New ZedGraph.PointPairList
        KKey_OffsetA = New ZedGraph.PointPairList

        If ETDR_Curve.NPts <> OTDR_Curve_Broken.NPts Then
            MessageBox.Show("The loaded traces do not have the same number of data points. Only traces with the same number of data points can be compared for bi-directional analysis.", "Error", Windows.Forms.MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        SaveFileDialog1.Filter = "Telcordia File|*.sor"
        SaveFileDialog1.InitialDirectory = Directory.GetParent(PrimaryTrace.FilePath).ToString
        If SaveFileDialog1.ShowDialog <> Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If
        TT_C.FilePath = SaveFileDialog1.FileName
        ' KKey_OffsetFiberStart is the number of points in Trace A minus the point index of Link event A
        KKey_OffsetFiberStart = CInt(ETDR_Curve.NPts - LinkEventA.DataPointIndex)
        For Kpt As Integer = KKey_OffsetFiberStart To ETDR_Curve.NPts - 1
            'create the KKey_Average minus the first Link event distance points
            'if there are only 1000 points between the start of the fiber and the Link event
            'A then the first 1000 points in the KKey_Average need to be 0.
            Dim DP_A As ZedGraph.PointPair = ETDR_Curve.Points(ETDR_Curve.NPts - 1 - Kpt)
            Dim DP_B As ZedGraph.PointPair = ETDR_Curve.Points(Kpt - KKey_OffsetFiberStart)
            KKey_Average.Add(DP_B.X, DP_A.Y)
            KKey_OffsetA.Add(DP_B.X, (DP_A.Y + OTDR_Curve_Broken.Points(Kpt - KKey_OffsetFiberStart).Y) / 2)
        Next
        'add in the first set of values so that the KKey_Average matches DB-A
        For Kpt As Integer = ETDR_Curve.NPts - 1 - KKey_OffsetFiberStart To ETDR_Curve.NPts - 1
            Dim DP_A As ZedGraph.PointPair = ETDR_Curve.Points(Kpt)
            KKey_Average.Add(DP_A.X, 0)
        Next

        'Convert the KKeys from Primary trace B file table into the bi-directional result file data
        For Each Evnt As frmTelcordiaHeader.TelcordiaFile.TelcordiaKeyEventsBlock.TelcordiaKeyEvent In TT_B.KeyEventsBlock.Events
            ' Mirrors each secondary event index into the primary's direction. With 16000 points
            ' and the primary Link at index 10000, the offset is 6000, so an event at 2500 moves
            ' to 16000-1-6000-2500 = 7499. Results below 0 are clamped to 0. Only the loaded TT_B
            ' events change.
            Dim newpt As Integer = CInt(OTDR_Curve_Broken.NPts - 1 - KKey_OffsetFiberStart - Evnt.DataPointIndex)
            If newpt < 0 Then newpt = 0
            Evnt.DataPointIndex = CUInt(newpt)
        Next

        'modify the event loss pts to be the average of both traces.
        Dim DP_Offset As Integer = CInt(ETDR_Curve.NPts * 0.01)
        For Each EventA As frmTelcordiaHeader.TelcordiaFile.TelcordiaKeyEventsBlock.TelcordiaKeyEvent In TT_A.KeyEventsBlock.Events
            For Each EventB As frmTelcordiaHeader.TelcordiaFile.TelcordiaKeyEventsBlock.TelcordiaKeyEvent In TT_B.KeyEventsBlock.Events

                If EventA.DataPointIndex > EventB.DataPointIndex - DP_Offset And EventA.DataPointIndex < EventB.DataPointIndex + DP_Offset Then
                    Dim LEvent0 As Double = EventA.EventLoss / 1000
                    Dim LEventn As Double = EventB.EventLoss / 1000
                    Dim EventAvg As Double = (LEvent0 + LEventn) / 2
                    ' TT_C is loaded from the primary file, so an index taken from TT_A finds its
                    ' copy here. Only the first matching B event counts. For example, losses of
                    ' 300 and 500 become 400.
                    For evnt_index As Integer = 0 To TT_C.KeyEventsBlock.Events.Length - 1
                        If TT_C.KeyEventsBlock.Events(evnt_index).DataPointIndex = EventA.DataPointIndex Then
                            TT_C.KeyEventsBlock.Events(evnt_index).EventLoss = CShort(EventAvg * 1000)
                            Exit For
                        End If
                    Next
                    Exit For
                End If
            Next
        Next

        CommentString = "**Bi-directional analysis result**" & vbCrLf & "Primary Trace: " & IO.Path.GetFileName(TT_A.FilePath) & vbCrLf & "Secondary Trace: " & IO.Path.GetFileName(TT_B.FilePath)
        ' The analysis header goes first, and the copied primary comment is kept after a blank
        ' line.
        TT_C.GeneralParamsBlock.Comment = CommentString & vbCrLf & vbCrLf & TT_C.GeneralParamsBlock.Comment

        TT_C.Save()

    End Sub

#End Region

    Public Sub SetFileDirectory()
        FolderBrowserDialog.SelectedPath = My.Settings.FileDirectory
        FolderBrowserDialog.Description = "Select the folder that contains your instruments saved files. That folder and all of its sub-folders will be searched and all relevant files found will be added to the file list!"

        If FolderBrowserDialog.ShowDialog = Windows.Forms.DialogResult.Cancel Then
            Exit Sub
        End If

        ClearTraces()
        OTDR_Graph.Refresh()

        My.Settings.FileDirectory = FolderBrowserDialog.SelectedPath

        TreeView1.Nodes.Clear()
        ' All three roots share the chosen folder as their key and Name; only their text differs.
        TreeView1.Nodes.Add(My.Settings.FileDirectory, "OTDR Files", 10, 10)
        TreeView1.Nodes.Add(My.Settings.FileDirectory, "OSA Files", 10, 10)
        TreeView1.Nodes.Add(My.Settings.FileDirectory, "LTS Files", 10, 10)
        TreeView1.Nodes(0).ToolTipText = My.Settings.FileDirectory
        TreeView1.Nodes(1).ToolTipText = My.Settings.FileDirectory
        TreeView1.Nodes(2).ToolTipText = My.Settings.FileDirectory
        TreeView1.SelectedNodes.Add(TreeView1.Nodes(0))
        ' The watcher path is set before HDDMonitor_Start runs.
        FileSystemWatcher.Path = My.Settings.FileDirectory
        HDDMonitor_Start()
    End Sub
    ''' <summary>
    ''' This also handles OTDR_Graph.MouseEnter, so the preview hides when the pointer moves onto
    ''' the main graph.
    ''' </summary>
    Public Sub TreeView1_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles TreeView1.MouseLeave, OTDR_Graph.MouseEnter
        PreviewImage.Hide()
        ' Each hover creates a new bitmap, so the old one is disposed to release its resources.
        If PreviewImage.Image Is Nothing Then Exit Sub
        PreviewImage.Image.Dispose()
        PreviewImage.Image = Nothing
    End Sub

    Public Sub TreeView1_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TreeView1.MouseMove
        ' The preview is shown only while the first tab is selected.
        If Tab_Control.SelectedIndex = 0 Then
            PreviewImage.Show()
            UpdatePreviewImage()
        End If
    End Sub
    Public Sub UpdatePreviewImage()
        Dim hitPt As Drawing.Point = TreeView1.PointToClient(Windows.Forms.Cursor.Position)
        Dim Node As TreeNode = _
            TreeView1.GetNodeAt(hitPt)

        If Node Is Nothing Then Exit Sub
        ' Node names hold full paths. Folders and root nodes clear the preview, while files other
        ' than .TRC leave it unchanged.
        If File.Exists(Node.Name) Then
            If Path.GetExtension(Node.Name).ToUpper = ".TRC" Then
                ' A file that fails to parse leaves the previous preview image in place, so
                ' hovering is not interrupted.
                Try
                    LoadTraceToPreviewgraph(Node.Name)
                Catch
                End Try
            End If
        Else
            If PreviewImage.Image Is Nothing Then Exit Sub
            PreviewImage.Image.Dispose()
            PreviewImage.Image = Nothing
        End If
    End Sub
    Public Sub LoadTraceToPreviewgraph(ByVal path As String)
        Dim KConvDist As Single
        Dim TraceFile1 As New TraceFile
        Dim DataArray() As String
        Dim FileContents As String
        Dim spStream As New StreamReader(path)
        Dim Kpt As Integer
        Dim Points As New ZedGraph.PointPairList

        FileContents = spStream.ReadToEnd
        spStream.Close()
        If FileContents = "" Then Exit Sub

        'get Trace file array
        DataArray = MyGetParam(FileContents, "[TraceData]", "[/TraceData]").Split(CType(vbCr, Char))
        TraceFile1.ZeroOffset = CInt(MyGetParam(FileContents, "[ZeroOffset]", "[/ZeroOffset]"))
        ' IOR is stored in thousandths, so 1468 becomes "1.468".
        TraceFile1.IOR = CStr(CDbl(MyGetParam(FileContents, "[IOR]", "[/IOR]")) / 1000)
        TraceFile1.PulseWidth = MyGetParam(FileContents, "[PulseWidth]", "[/PulseWidth]")
        TraceFile1.Range = MyGetParam(FileContents, "[Range]", "[/Range]")
        If FileContents.Contains("OVXA") Then
            KConvDist = MyGetKmPerPointOVXA(TraceFile1.Range, TraceFile1.Resolution)
        Else
            KConvDist = MyGetKmPerPoint(TraceFile1.PulseWidth, TraceFile1.Range)
        End If
        ' The distance per point is otherwise in km; these factors convert it to kilofeet or
        ' miles.
        If My.Settings.Units = "Kf" Then
            'convert to kilofeet
            KConvDist = KConvDist * 3.28084F
        ElseIf My.Settings.Units = "Mi" Then
            'convert to miles
            KConvDist = KConvDist * 0.6213712F
        End If

        'add to zed graph pane
        For Kpt = TraceFile1.ZeroOffset To DataArray.Length - 1
            ' X is the number of points past ZeroOffset, times the km per point, times 1.499 /
            ' IOR. With 0.001 km per point and an IOR of 1.499, point 1000 plots at 1.0. Y is the
            ' raw value divided by 1000.
            Points.Add((Kpt - TraceFile1.ZeroOffset) * KConvDist * (1.499 / CDbl(TraceFile1.IOR)), CDbl(DataArray(Kpt)) / 1000)
        Next

        Preview_Graph.GraphPane.CurveList.Clear()
        Preview_Graph.GraphPane.AddCurve(path, Points, Color.Red, ZedGraph.SymbolType.Default)
        ' The axis ends at the last point added. A ZeroOffset at or beyond the data length throws
        ' here, and the caller's Try swallows it.
        Preview_Graph.GraphPane.XAxis.Scale.Max = Preview_Graph.GraphPane.CurveList.Item(path).Points(DataArray.Length - TraceFile1.ZeroOffset - 1).X
        ' The previous preview bitmap is disposed before it is replaced.
        If Not (PreviewImage.Image Is Nothing) Then
            PreviewImage.Image.Dispose()
        End If
        PreviewImage.Image = Preview_Graph.GetImage
        PreviewImage.Refresh()
    End Sub
    Public Sub TreeView1_BeforeLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Handles TreeView1.BeforeLabelEdit
        'only allow label edits that were started from the right click menu
        If Not RenameFromRightClickMenuFlag Then
            e.CancelEdit = True
        Else
            RenameFromRightClickMenuFlag = False
        End If
    End Sub

    Public Sub TreeView1_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Handles TreeView1.AfterLabelEdit
        'this routine handles when the user right clicks on the tree node and selects
        'rename from the combo box.
        'make sure that only one node was selected
        Dim NewNodeName As String
        If TreeView1.SelectedNodes.Count <> 1 Then
            e.CancelEdit = True
            Exit Sub
        End If
        ' Label is Nothing when the user cancels the edit without changing the text.
        If e.Label Is Nothing Then
            e.CancelEdit = True
            Exit Sub
        End If
        If e.Label = e.Node.Text Then
            e.CancelEdit = True
            Exit Sub
        End If

        NewNodeName = e.Label

        'this is a file
        If File.Exists(e.Node.Name) Then
            Try
                ' RenameFile takes only a new name, not a path, so a typed name containing a
                ' separator ends up in the Catch.
                My.Computer.FileSystem.RenameFile(e.Node.Name, NewNodeName)
            Catch ex As Exception
                MessageBox.Show("Could not rename file, system message follows:" & vbCrLf & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                e.CancelEdit = True
                TreeView1.LabelEdit = False
            End Try
        ElseIf Directory.Exists(e.Node.Name) Then
            Try
                My.Computer.FileSystem.RenameDirectory(e.Node.Name, NewNodeName)
            Catch ex As Exception
                MessageBox.Show("Could not rename directory, system message follows:" & vbCrLf & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                e.CancelEdit = True
                TreeView1.LabelEdit = False
                Exit Sub
            End Try
            ' The new full path is the old parent folder plus the typed name. For example,
            ' "C:\Data\Old" renamed to "New" gives "C:\Data\New".
            RebuildNodePaths(e.Node, e.Node.Name.Substring(0, e.Node.Name.LastIndexOf(Path.DirectorySeparatorChar)) & Path.DirectorySeparatorChar & NewNodeName)
        End If


    End Sub
    ''' <summary>
    ''' Rewrites the Name and tooltip of a renamed folder node and all of its descendants. With
    ''' NewRootPath "C:\Data\New", the node "C:\Data\Old\Sub\a.trc" gets endType "C:\Data" and
    ''' oldName "Old", and becomes "C:\Data\New\Sub\a.trc". The parent path is located at its first
    ''' IndexOf match.
    ''' </summary>
    Public Sub RebuildNodePaths(ByVal ThisNode As TreeNode, ByVal NewRootPath As String)
        Dim newbase As String
        Dim baseIndex As Object
        Dim endType As String = NewRootPath.Substring(0, NewRootPath.LastIndexOf(Path.DirectorySeparatorChar))
        Dim oldName As String
        Dim restIndex As Object
        Dim newName As String = NewRootPath.Substring(NewRootPath.LastIndexOf(Path.DirectorySeparatorChar) + 1, NewRootPath.Length - (NewRootPath.LastIndexOf(Path.DirectorySeparatorChar) + 1))
        baseIndex = ThisNode.Name.IndexOf(endType) + endType.Length + 1
        oldName = ThisNode.Name.Substring(baseIndex)
        restIndex = oldName.IndexOf(Path.DirectorySeparatorChar)
        If restIndex > -1 Then oldName = oldName.Substring(0, restIndex)
        newbase = ThisNode.Name.Substring(0, baseIndex)
        Dim oldbase As String = ThisNode.Name.Substring(baseIndex + oldName.Length, (ThisNode.Name.Length) - (baseIndex + oldName.Length))
        ThisNode.Name = newbase + newName + oldbase
        ThisNode.ToolTipText = ThisNode.Name
        For Each nd As TreeNode In ThisNode.Nodes
            RebuildNodePaths(nd, NewRootPath)
        Next

    End Sub
#Region "OVXA"
    ''' <summary>
    ''' Reads the name stored in the raw file's header and passes the bytes to
    ''' SaveOTDRFileFromOVXAInstrumentFile as "&lt;name&gt;.trc" in the same folder. The raw file is
    ''' then deleted.
    ''' </summary>
    Public Sub ConvertOVXARawToXML(ByVal FullPath As String)
        'the raw file is stored on the OVXA, Check the name bytes of the header for it's name
        If Not File.Exists(FullPath) Then Exit Sub

        Dim tempBytes() As Byte
        Dim tempStr As String
        Dim FileLen As Integer
        Dim ovxaRAW As New FileStream(FullPath, FileMode.Open, FileAccess.Read)
        ReDim tempBytes(CInt(ovxaRAW.Length))
        Dim Destination As String

        'read the 16 name bytes, the name ends at the first 0 byte.
        Dim FileName(15) As Char
        ovxaRAW.Read(tempBytes, 0, CInt(ovxaRAW.Length))
        ovxaRAW.Close()
        FileLen = CInt(My.Computer.FileSystem.GetFileInfo(FullPath).Length)
        'the headers are always 1056 bytes regardless of resolution, the name + data length
        'are stored in the last 1056 bytes
        Dim NameLocation As Integer = (FileLen - 1056)
        Dim i As Integer
        For i = 0 To 15
            If tempBytes(NameLocation + i) = 0 Then
                ' If the first byte is zero, the name is empty and the output file is named
                ' ".trc".
                ReDim Preserve FileName(i - 1)
                Exit For
            End If
            FileName(i) = ChrW(tempBytes(NameLocation + i))
        Next
        'fix the "1" issue where the name is stored as "|00"
        If FileName.Length > 1 AndAlso FileName(1) = "|"c Then
            FileName(1) = "1"c
        End If
        tempStr = New String(FileName)
        tempStr = tempStr.Trim
        ' Cuts the path at the last occurrence of the file name, leaving the folder and its
        ' trailing separator.
        Destination = FullPath.Remove(FullPath.LastIndexOf(My.Computer.FileSystem.GetName(FullPath)))
        Destination = Destination & tempStr & ".trc"
        SaveOTDRFileFromOVXAInstrumentFile(Destination, tempBytes, FileLen)
        ' The raw file is deleted only after the save call returns. If the save throws, the raw
        ' file remains.
        My.Computer.FileSystem.DeleteFile(FullPath)
    End Sub

#End Region

    ''' <summary>
    ''' Turns every "&amp;amp;" in MainString into "&amp;".
    ''' </summary>
    Public Function MyStringReplace(ByVal MainString As String, ByVal SearchString As String, ByVal ReplaceString As String) As String
        Dim StartSearchStr As Integer
        Dim StringPart1 As String
        Dim StringPart2 As String

        'search and replace
        Do
            ' CompareMethod.Text makes the search case-insensitive, so "&AMP;" is replaced too.
            ' Repeated passes also collapse "&amp;amp;" to "&".
            StartSearchStr = InStr(MainString, "&amp;", CompareMethod.Text)

            If StartSearchStr = 0 Then Exit Do

            StringPart1 = MainString.Substring(0, StartSearchStr - 1)
            ' InStr is 1-based, so the "&" sits at index StartSearchStr-1 and the five-character
            ' entity ends just before StartSearchStr+4. For example, "a&amp;b" gives a position of
            ' 2, with the parts "a" and "b".
            StringPart2 = MainString.Substring(StartSearchStr + 4, MainString.Length - (StartSearchStr + 4))
            MainString = StringPart1 & "&" & StringPart2
        Loop
        Return MainString
    End Function


End Class
