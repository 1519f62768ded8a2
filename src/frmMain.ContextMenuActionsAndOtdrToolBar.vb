' Handles the tree view's context-menu file actions and the main toolbar actions for the trace
' graph. Cut and Copy clear both pending lists and record the selected file nodes in one of them.
' Both then leave only Paste enabled. Paste moves or copies whichever list is filled into a single
' target folder, then turns Cut and Copy back on. The loss-mode buttons show or hide named curves
' and line markers on OTDR_Graph and store the mode in My.Settings. The event-sensitivity buttons
' store and save their level. The dB offset box shifts the primary trace and its event markers by
' the change in offset.
Imports ZedGraph
Imports System.IO
Imports Ionic.Zip
Imports CodersLab.Windows.Controls
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.Xml
Imports System.Security
Imports System.Security.Cryptography


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Clearing both lists first means only one cut or copy is ever pending. Only nodes whose Name
    ''' is an existing file path are recorded, so folder nodes are not added. Any selected node that
    ''' is plotted is unloaded from the graph whether or not it ends up in the list.
    ''' </summary>
    Public Sub ContextMenu_Cut_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CutToolStripMenuItem.Click

        Me.CutPasteNodeList.Clear()
        Me.CopyPasteNodeList.Clear()

        Dim selectedNode As TreeNode
        Dim trace As TraceFile

        For Each selectedNode In Me.TreeView1.SelectedNodes

            For Each trace In Me.LoadedTraces
                If selectedNode.Equals(trace.Node) Then
                    UnloadTraceFromGraph(trace)
                End If
            Next

            If IO.File.Exists(selectedNode.Name) Then
                CutPasteNodeList.Add(selectedNode, Nothing, Nothing, Nothing)
            End If

        Next

        ' When nothing qualified, the selection and the menu states are left as they were.
        If Me.CutPasteNodeList.Count = 0 Then
            Exit Sub
        End If

        Me.TreeView1.SelectedNodes.Clear()

        Dim cutNode As TreeNode

        ' Grey text marks files waiting to be moved. Paste turns a node black again only when its
        ' move fails.
        For Each cutNode In Me.CutPasteNodeList
            cutNode.ForeColor = Color.LightGray
        Next

        ' Paste stays the only enabled action of the three until it runs, and it restores these
        ' states at its end.
        Me.CutToolStripMenuItem.Enabled = False
        Me.CopyToolStripMenuItem.Enabled = False
        Me.PasteToolStripMenuItem.Enabled = True

    End Sub

    ''' <summary>
    ''' Works like Cut: it clears both lists, unloads selected plotted traces and records only
    ''' existing files. It does not grey the nodes, because the sources stay in place.
    ''' </summary>
    Public Sub ContextMenu_Copy_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CopyToolStripMenuItem.Click

        Me.CutPasteNodeList.Clear()
        Me.CopyPasteNodeList.Clear()

        Dim selectedNode As TreeNode
        Dim trace As TraceFile

        For Each selectedNode In Me.TreeView1.SelectedNodes

            For Each trace In Me.LoadedTraces
                If selectedNode.Equals(trace.Node) Then
                    UnloadTraceFromGraph(trace)
                End If
            Next


            If IO.File.Exists(selectedNode.Name) Then
                CopyPasteNodeList.Add(selectedNode, Nothing, Nothing, Nothing)
            End If

        Next

        If Me.CopyPasteNodeList.Count = 0 Then
            Exit Sub
        End If

        Me.TreeView1.SelectedNodes.Clear()

        Me.CutToolStripMenuItem.Enabled = False
        Me.CopyToolStripMenuItem.Enabled = False
        Me.PasteToolStripMenuItem.Enabled = True

    End Sub

    ''' <summary>
    ''' Needs exactly one selected node. A selected file is replaced by its parent node, so
    ''' selecting C:\Data\a.sor makes C:\Data the target. Each destination is the target Name, a
    ''' backslash and the source node's Text, so a node's Text must match its file or folder name.
    ''' </summary>
    Public Sub ContextMenu_Paste_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PasteToolStripMenuItem.Click

        If Me.TreeView1.SelectedNodes.Count <> 1 Then
            MessageBox.Show("Please select only one file or folder to use as the paste target for the cut/copy/paste operation.", "Warning", MessageBoxButtons.OK)
            Exit Sub
        End If

        Dim targetNode As TreeNode = Me.TreeView1.SelectedNodes.Item(0)

        If Not IO.Directory.Exists(targetNode.Name) Then
            targetNode = targetNode.Parent

            If Not IO.Directory.Exists(targetNode.Name) Then
                MessageBox.Show("Paste target is not a valid directory", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
        End If

        'Do Move Operation
        If Me.CutPasteNodeList.Count > 0 Then
            ' The move branch is checked first, but only one list can hold items because Cut and
            ' Copy each clear both.
            Dim sourceNode As TreeNode

            For Each sourceNode In Me.CutPasteNodeList

                ' A node whose path is now neither a file nor a folder is dropped from the tree.
                ' An existing folder is moved with Directory.Move.
                If Not IO.File.Exists(sourceNode.Name) Then
                    If Not IO.Directory.Exists(sourceNode.Name) Then
                        sourceNode.Remove()
                    Else
                        Try
                            IO.Directory.Move(sourceNode.Name, targetNode.Name + "\" + sourceNode.Text)
                        Catch ex As Exception
                            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            ' After a failure, the error is shown and the node is turned black and
                            ' unchecked. The loop then carries on with the remaining nodes.
                            sourceNode.ForeColor = Color.Black
                            sourceNode.Checked = False
                        End Try
                    End If
                Else
                    Try
                        IO.File.Move(sourceNode.Name, targetNode.Name + "\" + sourceNode.Text)
                    Catch ex As Exception
                        MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        sourceNode.ForeColor = Color.Black
                        sourceNode.Checked = False
                    End Try
                End If
            Next

            'paste operation
            Me.CutPasteNodeList.Clear()
        ElseIf Me.CopyPasteNodeList.Count > 0 Then
            ' The list is cleared after the loop even when some items failed, so failed items are
            ' not retried on a later Paste.
            Dim sourceNode As TreeNode

            For Each sourceNode In Me.CopyPasteNodeList

                ' Sources that no longer exist are skipped silently through the skip label.
                If Not IO.File.Exists(sourceNode.Name) Then
                    GoTo skip
                Else
                    Try
                        ' File.Copy without the overwrite flag throws when the destination already
                        ' exists, so copying into the source's own folder shows an error.
                        IO.File.Copy(sourceNode.Name, targetNode.Name + "\" + sourceNode.Text)
                    Catch ex As Exception
                        MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        sourceNode.ForeColor = Color.Black
                        sourceNode.Checked = False
                    End Try

                End If
skip:
            Next

            'paste operation
            Me.CopyPasteNodeList.Clear()
        End If

        ' Menu states are restored whether or not anything succeeded.
        Me.CutToolStripMenuItem.Enabled = True
        Me.CopyToolStripMenuItem.Enabled = True
        Me.PasteToolStripMenuItem.Enabled = False

        'gonna ignore failures

    End Sub

    Public Sub ContextMenu_Rename_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles RenameToolStripMenuItem.Click

        ' More than one selected node opens the mass-rename form instead. The "[Scope Image]" and
        ' "[LTS Data]" placeholder nodes cannot be renamed.
        If Me.TreeView1.SelectedNodes.Count <> 1 Then frmMassRename.Show() : Exit Sub
        If Me.TreeView1.SelectedNodes.Item(0).Text = "[Scope Image]" Then Exit Sub
        If Me.TreeView1.SelectedNodes.Item(0).Text = "[LTS Data]" Then Exit Sub

        Dim selectedNode As TreeNode = Me.TreeView1.SelectedNodes.Item(0)
        Dim trace As TraceFile

        ' A plotted trace blocks renaming until it is unloaded.
        For Each trace In Me.LoadedTraces
            If selectedNode.Equals(trace.Node) Then
                MessageBox.Show("Please unload the trace from the graph before renaming", "Warning", MessageBoxButtons.OK)
                Exit Sub
            End If
        Next

        'mark it for special attention in the BeforeLabelEdit handler, which BeginEdit raises
        Me.RenameFromRightClickMenuFlag = True

        ' LabelEdit is switched on for the whole tree so that BeginEdit can start editing.
        selectedNode.TreeView.LabelEdit = True
        selectedNode.BeginEdit()

    End Sub

    Public Sub ContextMenu_Delete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DeleteToolStripMenuItem1.Click

        DeleteNode()

    End Sub

    ''' <summary>
    ''' Works only on one node whose Name is an existing file or folder. Explorer's /select switch
    ''' opens the containing folder with that item highlighted. The path is quoted so that spaces in
    ''' it survive.
    ''' </summary>
    Public Sub ContextMenu_LocateOnDisk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LocateOnDiskToolStripMenuItem.Click

        If Me.TreeView1.SelectedNodes.Count <> 1 Then
            MessageBox.Show("Please select only one file or directory when using this feature.", "Warning", MessageBoxButtons.OK)
            Exit Sub
        ElseIf (Not IO.File.Exists(Me.TreeView1.SelectedNodes.Item(0).Name)) And (Not IO.Directory.Exists(Me.TreeView1.SelectedNodes.Item(0).Name)) Then
            Exit Sub
        End If

        Shell("explorer /select,""" + Me.TreeView1.SelectedNodes.Item(0).Name + """", AppWinStyle.NormalFocus)

    End Sub

    Public Sub ContextMenu_Refresh_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles RefreshToolStripMenuItem.Click

        ' Refresh restarts the disk monitor through HDDMonitor_Start.
        HDDMonitor_Start()

    End Sub

    ''' <summary>
    ''' The selected node is taken to be a child of a trace node. Its parent's Name is matched
    ''' against the loaded traces, so the image of a trace that is not loaded is never shown.
    ''' </summary>
    Public Sub ContextMenu_ViewScopeImage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ViewScopeToolStripMenuItem.Click

        Dim trace As TraceFile

        For Each trace In Me.LoadedTraces
            If trace.Node.Name = Me.TreeView1.SelectedNodes.Item(0).Parent.Name Then

                frmScopeView.Show()

                Try 'preview scope image if there is one
                    ' Image.FromStream throws on bad or empty stream data. The catch then warns
                    ' the user and closes the viewer again.
                    frmScopeView.PictureBox1.Image = Image.FromStream(trace.ScopeImageStream)
                    frmScopeView.BringToFront()
                Catch ex As Exception 'scope image data is messed up, give error 
                    MessageBox.Show("The scope image linked with this trace is invalid or has become corrupt. Please link the image again.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    frmScopeView.Close()
                End Try

            End If
        Next

    End Sub

    Public Sub ContextMenu_SelectScopeImage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ScopeToolStripMenuItem.Click

        'establish openfiledialog
        Dim openDialog As New OpenFileDialog
        'establish dialogextender
        Me.DialogExtender.Enabled = True
        ' The extender is switched to thumbnail view before the dialog opens, even when the
        ' handler then exits because nothing is selected.
        Me.DialogExtender.DialogViewType = FileDialogExtender.FileDialogExtender.DialogViewTypes.Thumbnails

        If Me.TreeView1.SelectedNodes.Count = 0 Then
            Exit Sub
        End If

        ' The scope image is linked to the parent of the selected node, so a child node of the
        ' trace must be selected.
        Dim traceNode As TreeNode = Me.TreeView1.SelectedNodes.Item(0).Parent 'assign parent node of selected node

        openDialog.Title = "Select Scope Probe Image:"
        If Me.TreeView1.SelectedNodes.Count = 0 Then
            openDialog.InitialDirectory = My.Settings.FileDirectory
        Else
            ' The dialog starts in the settings file directory joined with the selected node's
            ' FullPath.
            openDialog.InitialDirectory = My.Settings.FileDirectory + "\" + Me.TreeView1.SelectedNodes.Item(0).FullPath
        End If

        openDialog.Filter = "Scope Probe Image (*.bmp)|*.bmp"
        openDialog.FilterIndex = 1
        openDialog.FileName = "SCOPE1.bmp"

        'display the openfiledialog
        If openDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' The image is linked to the trace by the parent node's Name. The tree is then saved
            ' to FileListSave.xml so that the link is written out with the file list.
            AppendScopeImageToTrace(traceNode.Name, openDialog.FileName)
            SaveTreeView("FileListSave.xml")
        End If

    End Sub

    ''' <summary>
    ''' Buttons are recognised by their position in MainToolStrip, so reordering its items changes
    ''' which action runs. Index 4 and items beyond index 5 do nothing here.
    ''' </summary>
    Public Sub OTDR_ToolBarClickHandler(ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs)

        If Me.MainToolStrip.Items(0).Equals(e.ClickedItem) Then 'open
            OTDR_ToolBarClick_Open()
        ElseIf Me.MainToolStrip.Items(1).Equals(e.ClickedItem) Then 'print
            OTDR_ToolBarClick_Print()
        ElseIf Me.MainToolStrip.Items(2).Equals(e.ClickedItem) Then 'printpreview
            OTDR_PrintPreview()
        ElseIf Me.MainToolStrip.Items(3).Equals(e.ClickedItem) Then 'header
            OTDR_Header()
        ElseIf Me.MainToolStrip.Items(5).Equals(e.ClickedItem) Then 'VI
            ' The instrument panel needs a live connection. Without one, the user gets
            ' troubleshooting steps and nothing opens.
            If Me.Connection.Connected = False Then
                MessageBox.Show("No instrument connected. Please connect an instrument to the PC via the supplied USB cable to use this feature." + vbCrLf + vbCrLf + _
                "If the instrument is connected follow the steps below:" + vbCrLf + _
                "1: Make sure the unit is on and is responding to input. Cycle the power if necessary." + vbCrLf + _
                "2: Disconnect and reconnect the USB cable from the instrument. Automatic detection occurs at the moment of physical connection." + vbCrLf + _
                "3: Make sure you have installed the FTDI virtual COM port drivers. These can be found online on FTDI's website and are installed with this application." + vbCrLf + vbCrLf + _
                "Also, if the instrument has been disconnect improperly from the PC it may need to be restarted before it will be detected again by this software. Please remember to click on the connection status icon to safely disconnect the instrument from the software before unplugging the cable. Failure to do so may result in an application crash or the inability to connect the instrument again until it is power cycled.", "No Instrument Detected", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If

            ' The connected model string picks which instrument form opens. Matching is exact, so
            ' a model string not listed here opens nothing.
            If Me.Connection.InstrumentModel = "OVX (OTDR)" Then
                frmOTDRVI.Show()
            ElseIf Me.Connection.InstrumentModel = "OVX-E (OTDR)" Then
                frmOTDRVI.Show()
            ElseIf Me.Connection.InstrumentModel = "OTR-500 (OTDR)" Then
                frmOTDRVI.Show()
            ElseIf Me.Connection.InstrumentModel = "FTE-7500A (OTDR)" Then
                frmOTDRVI.Show()
            ElseIf Me.Connection.InstrumentModel = "OVP (OTDR)" Then
                frmOVPVI.Show()
            ElseIf Me.Connection.InstrumentModel = "FBE-300 (OTDR)" Then
                frmOVPVI.Show()
            ElseIf Me.Connection.InstrumentModel = "FTE-7000 (OTDR)" Then
                frmOVPVI.Show()
            ElseIf Me.Connection.InstrumentModel = "CWDM (OSA)" Then
                frmOSAVI.Show()
            ElseIf Me.Connection.InstrumentModel = "OSX (OSA)" Then
                frmOSAVI.Show()
            ElseIf Me.Connection.InstrumentModel = "TLS (Tunable Source)" Then
                frmTLSVI.Show()
            ElseIf Me.Connection.InstrumentModel = "FTE 7000-A (OTDR)" Then
                frmOTR700VI.Show()
            ElseIf Me.Connection.InstrumentModel = "FTE 7000-A" Then
                frmOTR700VI.Show()
            ElseIf Me.Connection.InstrumentModel = "OTR-700 (OTDR)" Then
                frmOTR700VI.Show()
            ElseIf Me.Connection.InstrumentModel = "OVR Bobcat II (OTDR)" Then
                frmOTR700VI.Show()
            ElseIf Me.Connection.InstrumentModel = "OVR Bobcat II" Then
                frmOTR700VI.Show()
            ElseIf Me.Connection.InstrumentModel = "FTE 5000-A" Then
                frmOTR700VI.Show()
            ElseIf Me.Connection.InstrumentModel = "OV4" Then
                frmOTR700VI.Show()
            ElseIf Me.Connection.InstrumentModel = "FTE-8100 (OSA)" Then
                frm8100VI.Show()
            ElseIf Me.Connection.InstrumentModel = "FIS OSR-80 (OSA)" Then
                frm8100VI.Show()
            ElseIf Me.Connection.InstrumentModel = "OFT DWDM-2 (OSA)" Then
                frm8100VI.Show()
            ElseIf Me.Connection.InstrumentModel = "??? (8100 OSA)" Then
                frm8100VI.Show()
            End If


        End If


    End Sub

    Public Sub OTDR_ToolBarClick_Open()

        ' Open only delegates to SetFileDirectory.
        SetFileDirectory()

    End Sub

    Public Sub OTDR_ToolBarClick_Print()

        ' Print passes False and Nothing to OTDR_Print.
        OTDR_Print(False, Nothing)

    End Sub

    Public Sub OTDR_ToolBarClick_PrintPreview()

    End Sub

    Public Sub OTDR_ToolBarClick_Header()

    End Sub

    Public Sub OTDR_ToolBarClick_VI()

    End Sub

    Public Sub OTDR_ToolBarClick_LossMode_Hide(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSB_LossMode_Hide.Click


        ' The mode is stored as "DbPerKm" but is not saved to disk here, unlike the sensitivity
        ' buttons. The three loss buttons act as a radio group.
        My.Settings.LossMode = "DbPerKm"
        Me.TSB_LossMode_Hide.CheckState = CheckState.Checked
        Me.TSB_LossMode_Splice.CheckState = CheckState.Unchecked
        Me.TSB_LossMode_LSA.CheckState = CheckState.Unchecked

        'HIDE CALC LINES
        Me.LSALineEndMarker1.IsVisible = False
        Me.LSALineEndMarker2.IsVisible = False
        Me.LSALineEndMarker3.IsVisible = False

        ' The named curves are looked up only when at least one trace is loaded, so they are
        ' expected to exist in that case.
        If Me.LoadedTraces.Count <> 0 Then
            Me.OTDR_Graph.GraphPane.CurveList("SpliceCurve1").IsVisible = False
            Me.OTDR_Graph.GraphPane.CurveList("SpliceCurve2").IsVisible = False
        End If

        If Me.LoadedTraces.Count <> 0 Then
            Me.OTDR_Graph.GraphPane.CurveList("LSACurve1").IsVisible = False
            Me.OTDR_Graph.GraphPane.CurveList("LSACurve2").IsVisible = False
        End If

        ' Cursors are rescaled before the repaint so that they match the updated display.
        ScaleCursors()
        Me.OTDR_Graph.Refresh()


    End Sub

    Public Sub OTDR_ToolBarClick_LossMode_Splice(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSB_LossMode_Splice.Click

        ' Splice mode shows the three line-end markers and hides the LSA curves. The new mode is
        ' stored before SpliceLoss recomputes for the active trace index.
        My.Settings.LossMode = "Splice"
        Me.TSB_LossMode_Hide.CheckState = CheckState.Unchecked
        Me.TSB_LossMode_Splice.CheckState = CheckState.Checked
        Me.TSB_LossMode_LSA.CheckState = CheckState.Unchecked

        'SHOW LOSS CALC LINES
        Me.LSALineEndMarker1.IsVisible = True
        Me.LSALineEndMarker2.IsVisible = True
        Me.LSALineEndMarker3.IsVisible = True

        'HIDE CALC LINES
        If Me.LoadedTraces.Count <> 0 Then
            Me.OTDR_Graph.GraphPane.CurveList("LSACurve1").IsVisible = False
            Me.OTDR_Graph.GraphPane.CurveList("LSACurve2").IsVisible = False
        End If


        ScaleCursors()
        ' Activeindex is converted with CInt before being passed to SpliceLoss.
        SpliceLoss(CInt(Me.Activeindex), False)
        Me.OTDR_Graph.Refresh()


    End Sub

    Public Sub OTDR_ToolBarClick_LossMode_LSA(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSB_LossMode_LSA.Click

        ' LSA mode mirrors Splice mode but hides the splice curves instead. It then reruns
        ' SpliceLoss for the active index.
        My.Settings.LossMode = "LSA"
        Me.TSB_LossMode_Hide.CheckState = CheckState.Unchecked
        Me.TSB_LossMode_Splice.CheckState = CheckState.Unchecked
        Me.TSB_LossMode_LSA.CheckState = CheckState.Checked

        'SHOW LOSS CALC LINES
        Me.LSALineEndMarker1.IsVisible = True
        Me.LSALineEndMarker2.IsVisible = True
        Me.LSALineEndMarker3.IsVisible = True

        'HIDE CALC LINES
        If Me.LoadedTraces.Count <> 0 Then
            Me.OTDR_Graph.GraphPane.CurveList("SpliceCurve1").IsVisible = False
            Me.OTDR_Graph.GraphPane.CurveList("SpliceCurve2").IsVisible = False
        End If

        ScaleCursors()
        SpliceLoss(CInt(Me.Activeindex), False)
        Me.OTDR_Graph.Refresh()


    End Sub

    Public Sub OTDR_ToolBarClick_EventSense_High(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSB_EventSense_High.Click

        ' The sensitivity is saved at once, and the EventSensitivity field is updated for later
        ' use. Traces already on the graph are not reprocessed here.
        My.Settings.EventSense = "High"
        My.Settings.Save()
        EventSensitivity = "High"
        Me.TSB_EventSense_High.CheckState = CheckState.Checked
        Me.TSB_EventSense_Medium.CheckState = CheckState.Unchecked
        Me.TSB_EventSense_Low.CheckState = CheckState.Unchecked

    End Sub

    Public Sub OTDR_ToolBarClick_EventSense_Medium(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSB_EventSense_Medium.Click

        My.Settings.EventSense = "Medium"
        My.Settings.Save()
        EventSensitivity = "Medium"
        Me.TSB_EventSense_High.CheckState = CheckState.Unchecked
        Me.TSB_EventSense_Medium.CheckState = CheckState.Checked
        Me.TSB_EventSense_Low.CheckState = CheckState.Unchecked

    End Sub

    Public Sub OTDR_ToolBarClick_EventSense_Low(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSB_EventSense_Low.Click

        My.Settings.EventSense = "Low"
        My.Settings.Save()
        EventSensitivity = "Low"
        Me.TSB_EventSense_High.CheckState = CheckState.Unchecked
        Me.TSB_EventSense_Medium.CheckState = CheckState.Unchecked
        Me.TSB_EventSense_Low.CheckState = CheckState.Checked

    End Sub

    Public Sub OTDR_ToolBarClick_DBOffset(ByVal sender As Object, ByVal e As KeyEventArgs) Handles TSB_DBOffset_Box.KeyDown

        ' While the graph has no curves, every keypress is suppressed, so the box accepts no
        ' typing.
        If Not Me.OTDR_Graph.GraphPane.CurveList.Count <> 0 Then
            e.SuppressKeyPress = True
            Exit Sub
        End If

        ' Only Enter applies the offset. Other keys fall through to normal editing.
        If e.KeyCode <> Keys.Enter Then Exit Sub
        Dim NewOffsetDelta As Single
        Dim NewOffsetValue As Single

        Try
            ' CSng throws on text that is not numeric. The user is then told to enter numbers and
            ' nothing changes.
            NewOffsetValue = CSng(Me.TSB_DBOffset_Box.Text)
        Catch ex As Exception
            MessageBox.Show("Please Enter Only Numbers In The Offset Field")
            Exit Sub
        End Try

        ' A nonzero value equal to the current offset exits early. Zero always goes on, so
        ' entering 0 removes the whole current offset.
        Select Case NewOffsetValue
            Case 0
            Case Else
                If NewOffsetValue = 0 Then Exit Sub
                If NewOffsetValue = CSng(Me.PrimaryTrace.dBOffset) Then Exit Sub

        End Select

        ' The shift is the difference from the stored offset. With a current offset of "1.5",
        ' entering 4 gives a delta of 2.5 and stores "4". Entering 0 then gives a delta of -4.
        NewOffsetDelta = NewOffsetValue - CSng(Me.PrimaryTrace.dBOffset)
        Me.PrimaryTrace.dBOffset = CStr(NewOffsetValue)
        Me.TSB_DBOffset_Box.Text = CStr(NewOffsetValue)

        Dim pointIndex As Integer

        ' Only the primary trace's curve is shifted. It is found by using its FilePath as the
        ' curve label.
        For pointIndex = 0 To Me.OTDR_Graph.GraphPane.CurveList(Me.PrimaryTrace.FilePath).Points.Count - 1
            Me.OTDR_Graph.GraphPane.CurveList(Me.PrimaryTrace.FilePath).Points(pointIndex).Y = Me.OTDR_Graph.GraphPane.CurveList(Me.PrimaryTrace.FilePath).Points(pointIndex).Y + CDbl(NewOffsetDelta)
        Next

        ' Cursors and both zoom views are recalculated against the shifted data.
        ScaleCursors()
        DoZoom()
        DoZoom2()

        Dim EventMarkerCurve As CurveItem
        Dim markerPointIndex As Integer

        For Each EventMarkerCurve In Me.OTDR_Graph.GraphPane.CurveList
            ' Event-marker curves are found by a label of "EventMarkerType" plus one final
            ' character, such as "EventMarkerType1". They move by the same delta so that they stay
            ' on the trace.
            If EventMarkerCurve.Label.Text.Substring(0, EventMarkerCurve.Label.Text.Length - 1) = "EventMarkerType" Then

                For markerPointIndex = 0 To EventMarkerCurve.NPts - 1
                    EventMarkerCurve.Points(markerPointIndex).Y = EventMarkerCurve.Points(markerPointIndex).Y + CDbl(NewOffsetDelta)
                Next

            End If
        Next

        Me.OTDR_Graph.Refresh()

    End Sub
End Class
