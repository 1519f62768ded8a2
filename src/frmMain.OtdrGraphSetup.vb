' Sets up the main form's trace chart, its overview map, its menus and its toolbar, and handles
' header viewing, batch export, pass/fail threshold updates and zoom changes. InitializeOTDRGraph
' styles the main and preview ZedGraph panes and adds the header, cursor and marker objects to the
' main pane. InitializeOTDRMap adds ViewWindow, which InitializeOTDRGraph has already styled, to
' the map pane. ExportBatch runs each file through LoadTraceToGraph, a save to .sor and
' UnloadAllTraces. The pass/fail and zoom routines change shared state such as My.Settings and
' Zoom, then refresh the analysis and the chart.
Imports System.IO

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds the chart's static look, then adds the header texts, cursors, cursor labels and end
    ''' markers to the pane's object list. Zoom is applied only after all of this is set up.
    ''' </summary>
    Public Sub InitializeOTDRGraph()

        ' The preview stays hidden at a fixed 174 by 140 size, and its axes, title and legend are
        ' turned off, so only the grid and curves would show. Its scale is fixed at 0 to 1 across
        ' and 0 to 36 up.
        Preview_Graph.Hide()
        Preview_Graph.Width = 174
        Preview_Graph.Height = 140
        Preview_Graph.GraphPane.XAxis.IsVisible = False
        Preview_Graph.GraphPane.YAxis.IsVisible = False
        Preview_Graph.GraphPane.Title.IsVisible = False
        Preview_Graph.GraphPane.Legend.IsVisible = False
        Preview_Graph.BorderStyle = BorderStyle.FixedSingle
        Preview_Graph.GraphPane.Border.IsVisible = False
        Preview_Graph.GraphPane.Margin.Top = 1
        Preview_Graph.GraphPane.Margin.Left = 1
        Preview_Graph.GraphPane.Margin.Right = 3
        Preview_Graph.GraphPane.Margin.Bottom = 3
        Preview_Graph.GraphPane.Chart.Border.IsVisible = False
        Preview_Graph.GraphPane.XAxis.Scale.Min = 0
        Preview_Graph.GraphPane.XAxis.Scale.Max = 1
        Preview_Graph.GraphPane.YAxis.Scale.Min = 0
        Preview_Graph.GraphPane.YAxis.Scale.Max = 36
        Preview_Graph.GraphPane.XAxis.MajorGrid.IsVisible = True
        Preview_Graph.GraphPane.YAxis.MajorGrid.IsVisible = True

        With OTDR_Graph.GraphPane

            .XAxis.MajorGrid.IsVisible = True
            ' A zero dash length makes ZedGraph draw the grid as solid lines, not dashed ones.
            .XAxis.MajorGrid.DashOn = 0.0!
            .XAxis.MajorGrid.Color = Color.Gray
            .XAxis.MajorTic.IsOpposite = False
            .XAxis.MinorTic.IsAllTics = False
            .XAxis.Title.IsVisible = True
            ' A single space keeps the axis title visible but blank, so its space still counts in
            ' the layout.
            .XAxis.Title.Text = " "
            .XAxis.Scale.Format = "f3"
            .XAxis.Title.FontSpec.Size = 12

            .YAxis.MajorGrid.IsVisible = True
            .YAxis.MajorGrid.DashOn = 0.0!
            .YAxis.MajorGrid.Color = Color.Gray
            .YAxis.MajorTic.IsOpposite = False
            .YAxis.MinorTic.IsAllTics = False
            .YAxis.Title.IsVisible = False

            .Legend.IsVisible = False
            .Legend.Position = ZedGraph.LegendPos.BottomFlushLeft
            .Legend.IsHStack = False
            ' The 70-unit top margin leaves a wide band above the chart rectangle, while the pane
            ' title stays hidden.
            .Margin.Top = 70
            .Margin.Bottom = 20
            .Title.IsVisible = False
            .Y2Axis.IsVisible = False

        End With

        ' Hovering shows point values as tooltips, and the built-in right-click menu is turned
        ' off.
        OTDR_Graph.IsShowPointValues = True
        OTDR_Graph.IsShowContextMenu = False

        AActive = True

        ' The tags give the two cursor objects string names that can be matched when they are
        ' found among the pane's graph objects.
        CursorA.Tag = "CursorA"
        CursorB.Tag = "CursorB"
        ' Cursor B is dashed and cursor A is solid, both at width 2, so the two stay apart even
        ' where they overlap. Their labels below use the same split, blue for A and red for B.
        CursorB.Line.Style = System.Drawing.Drawing2D.DashStyle.Dash
        CursorA.Line.Style = System.Drawing.Drawing2D.DashStyle.Solid
        CursorA.Line.Width = 2
        CursorB.Line.Width = 2

        ' ViewWindow is only styled here; InitializeOTDRMap places it on the map pane.
        ViewWindow.Border.IsVisible = True
        ViewWindow.IsVisible = True

        ' Each header label and its value get the same bold, borderless style.
        GraphHeader_CursorALbl.FontSpec.IsBold = True
        GraphHeader_CursorALbl.FontSpec.Border.IsVisible = False
        GraphHeader_CursorADist.FontSpec.IsBold = True
        GraphHeader_CursorADist.FontSpec.Border.IsVisible = False

        GraphHeader_CursorBLbl.FontSpec.IsBold = True
        GraphHeader_CursorBLbl.FontSpec.Border.IsVisible = False
        GraphHeader_CursorBDist.FontSpec.IsBold = True
        GraphHeader_CursorBDist.FontSpec.Border.IsVisible = False

        GraphHeader_ABLbl.FontSpec.IsBold = True
        GraphHeader_ABLbl.FontSpec.Border.IsVisible = False
        GraphHeader_ABDist.FontSpec.IsBold = True
        GraphHeader_ABDist.FontSpec.Border.IsVisible = False

        GraphHeader_SpliceLbl.FontSpec.IsBold = True
        GraphHeader_SpliceLbl.FontSpec.Border.IsVisible = False
        GraphHeader_Splice.FontSpec.IsBold = True
        GraphHeader_Splice.FontSpec.Border.IsVisible = False

        GraphHeader_TwoPointLbl.FontSpec.IsBold = True
        GraphHeader_TwoPointLbl.FontSpec.Border.IsVisible = False
        GraphHeader_TwoPoint.FontSpec.IsBold = True
        GraphHeader_TwoPoint.FontSpec.Border.IsVisible = False

        GraphHeader_DbPerKmLbl.FontSpec.IsBold = True
        GraphHeader_DbPerKmLbl.FontSpec.Border.IsVisible = False
        GraphHeader_DbPerKm.FontSpec.IsBold = True
        GraphHeader_DbPerKm.FontSpec.Border.IsVisible = False

        GraphHeader_WLLbl.FontSpec.IsBold = True
        GraphHeader_WLLbl.FontSpec.Border.IsVisible = False
        GraphHeader_WL.FontSpec.IsBold = True
        GraphHeader_WL.FontSpec.Border.IsVisible = False

        GraphHeader_PWLbl.FontSpec.IsBold = True
        GraphHeader_PWLbl.FontSpec.Border.IsVisible = False
        GraphHeader_PW.FontSpec.IsBold = True
        GraphHeader_PW.FontSpec.Border.IsVisible = False

        GraphHeader_RangeLbl.FontSpec.IsBold = True
        GraphHeader_RangeLbl.FontSpec.Border.IsVisible = False
        GraphHeader_Range.FontSpec.IsBold = True
        GraphHeader_Range.FontSpec.Border.IsVisible = False

        GraphHeader_ZoomLbl.FontSpec.IsBold = True
        GraphHeader_ZoomLbl.FontSpec.Border.IsVisible = False
        GraphHeader_Zoom.FontSpec.IsBold = True
        GraphHeader_Zoom.FontSpec.Border.IsVisible = False

        GraphHeader_IORLbl.FontSpec.IsBold = True
        GraphHeader_IORLbl.FontSpec.Border.IsVisible = False
        GraphHeader_IOR.FontSpec.IsBold = True
        GraphHeader_IOR.FontSpec.Border.IsVisible = False

        GraphHeader_AvgLbl.FontSpec.IsBold = True
        GraphHeader_AvgLbl.FontSpec.Border.IsVisible = False
        GraphHeader_Avg.FontSpec.IsBold = True
        GraphHeader_Avg.FontSpec.Border.IsVisible = False

        With CursorAlbl.FontSpec
            .IsBold = True
            .Border.IsVisible = False
            .FontColor = Color.Blue
        End With

        With CursorBlbl.FontSpec
            .IsBold = True
            .Border.IsVisible = False
            .FontColor = Color.Red
        End With

        ' With this ZOrder the cursor labels draw behind the chart border but in front of the
        ' curves.
        CursorAlbl.ZOrder = ZedGraph.ZOrder.C_BehindChartBorder
        CursorBlbl.ZOrder = ZedGraph.ZOrder.C_BehindChartBorder

        ' In the 2Point and DbPerKm loss modes the three end markers are hidden. In other modes
        ' their visibility is left as it was. Both comparisons are always checked, because Or does
        ' not short-circuit.
        If My.Settings.LossMode = "2Point" Or My.Settings.LossMode = "DbPerKm" Then
            LSALineEndMarker1.IsVisible = False
            LSALineEndMarker2.IsVisible = False
            LSALineEndMarker3.IsVisible = False
        End If

        ' Clipping keeps the markers from drawing outside the chart rectangle when their positions
        ' fall off the current view.
        LSALineEndMarker1.IsClippedToChartRect = True
        LSALineEndMarker2.IsClippedToChartRect = True
        LSALineEndMarker3.IsClippedToChartRect = True

        ' Objects in this list are drawn with the pane on every repaint, so header texts, cursors
        ' and markers need no drawing code of their own.
        With OTDR_Graph.GraphPane.GraphObjList
            .Add(GraphHeader_CursorALbl)
            .Add(GraphHeader_CursorADist)
            .Add(GraphHeader_CursorBLbl)
            .Add(GraphHeader_CursorBDist)
            .Add(GraphHeader_ABLbl)
            .Add(GraphHeader_ABDist)
            .Add(GraphHeader_SpliceLbl)
            .Add(GraphHeader_Splice)
            .Add(GraphHeader_TwoPointLbl)
            .Add(GraphHeader_TwoPoint)
            .Add(GraphHeader_DbPerKmLbl)
            .Add(GraphHeader_DbPerKm)
            .Add(GraphHeader_WLLbl)
            .Add(GraphHeader_WL)
            .Add(GraphHeader_PWLbl)
            .Add(GraphHeader_PW)
            .Add(GraphHeader_RangeLbl)
            .Add(GraphHeader_Range)
            .Add(GraphHeader_ZoomLbl)
            .Add(GraphHeader_Zoom)
            .Add(GraphHeader_IORLbl)
            .Add(GraphHeader_IOR)
            .Add(GraphHeader_AvgLbl)
            .Add(GraphHeader_Avg)
            .Add(CursorA)
            .Add(CursorB)
            .Add(CursorAlbl)
            .Add(CursorBlbl)
            .Add(LSALineEndMarker1)
            .Add(LSALineEndMarker2)
            .Add(LSALineEndMarker3)
        End With

        ' The scale factor is taken after the pane is fully set up and is kept in ScaleFactor for
        ' other code to use.
        ScaleFactor = OTDR_Graph.GraphPane.CalcScaleFactor

        ' Both zoom routines run last, after every graph object is in place.
        DoZoom()
        DoZoom2()

    End Sub

    ''' <summary>
    ''' Sets up the overview map as a bare plot area with no axes, legend, title or border and
    ''' near-zero margins. The only object it adds is ViewWindow.
    ''' </summary>
    Public Sub InitializeOTDRMap()

        OTDR_Map.Height = 140
        With OTDR_Map.GraphPane
            .XAxis.IsVisible = False
            .YAxis.IsVisible = False
            .Legend.IsVisible = False
            .Margin.Top = 0
            .Margin.Left = 0
            .Margin.Bottom = 2
            .Margin.Right = 2
            .Border.IsVisible = False
            .Title.IsVisible = False
            .Y2Axis.IsVisible = False
            .X2Axis.IsVisible = False
        End With

        OTDR_Map.GraphPane.GraphObjList.Add(ViewWindow)

    End Sub

    ''' <summary>
    ''' Builds the File, Features and Help menus and sets the form's light lavender colour. Only the
    ''' Help menu is cleared first, so the firmware items are added only when the current connection
    ''' state allows them.
    ''' </summary>
    Public Sub OTDR_DrawMenuBar()

        Menu_File.DropDownItems.Add(Menu_File_Refresh)
        Menu_File.DropDownItems.Add(Menu_File_Open)
        Menu_File.DropDownItems.Add(Seperator1)
        Menu_File.DropDownItems.Add(Menu_File_ExportTelcordia)
        Menu_File.DropDownItems.Add(Seperator2)
        Menu_File.DropDownItems.Add(Menu_File_Print)
        Menu_File.DropDownItems.Add(Menu_File_PrintPreview)
        Menu_File.DropDownItems.Add(Menu_File_PrintBatch)
        Menu_File.DropDownItems.Add(Seperator3)
        Menu_File.DropDownItems.Add(Menu_File_Exit)
        MainMenu.Items.Add(Menu_File)

        Menu_Features.DropDownItems.Add(Menu_Features_MacroBend)
        Menu_Features.DropDownItems.Add(Menu_Features_Bidirectional)
        MainMenu.Items.Add(Menu_Features)

        Menu_Help.DropDownItems.Clear()
        Menu_Help.DropDownItems.Add(Menu_Help_Tutorial)
        Menu_Help.DropDownItems.Add(Menu_Help_Upload)

        ' The firmware update and resource file items appear only while connected and when
        ' InstrumentModel exactly equals one of the listed strings. Some models are listed both
        ' with and without a suffix in parentheses, and any other model gets just Tutorial, Upload
        ' and About.
        If Connection.Connected = True And _
           ((Connection.InstrumentModel = "FTE 7000-A (OTDR)") Or _
           (Connection.InstrumentModel = "OFT-3 v2 (OTDR)") Or _
           (Connection.InstrumentModel = "OTR-700 (OTDR)") Or _
           (Connection.InstrumentModel = "OVR Bobcat II (OTDR)") Or _
           (Connection.InstrumentModel = "FTE 7000-A") Or _
           (Connection.InstrumentModel = "OFT-3 v2") Or _
           (Connection.InstrumentModel = "OTR-700") Or _
           (Connection.InstrumentModel = "OVR Bobcat II") Or _
           (Connection.InstrumentModel = "FTE-8100 (OSA)") Or _
           (Connection.InstrumentModel = "FIS OSR-80 (OSA)") Or _
           (Connection.InstrumentModel = "OFT DWDM-2 (OSA)") Or _
           (Connection.InstrumentModel = "??? (8100 OSA)") Or _
           (Connection.InstrumentModel = "FTE-5100-A") Or _
           (Connection.InstrumentModel = "FTE 5000-A") Or _
           (Connection.InstrumentModel = "OV4")) Then

            Menu_Help.DropDownItems.Add(Menu_Help_7000AFirmwareUpdate)
            Menu_Help.DropDownItems.Add(Menu_Help_LoadResourceFiles)

        End If

        Menu_Help.DropDownItems.Add(Seperator4)
        Menu_Help.DropDownItems.Add(Menu_Help_About)
        MainMenu.Items.Add(Menu_Help)

        BackColor = Color.FromArgb(220, 220, 255)
        OTDR_Tab_Page.BackColor = Color.FromArgb(220, 220, 255)

    End Sub

    ''' <summary>
    ''' Adds toolbar buttons in left-to-right order, with groups split by two separators that are
    ''' created new on each call.
    ''' </summary>
    Public Sub OTDR_DrawToolBar()

        MainToolStrip.Items.Add(TSB_Open)
        MainToolStrip.Items.Add(TSB_Print)
        MainToolStrip.Items.Add(TSB_PrintPreview)
        MainToolStrip.Items.Add(TSB_Header)

        MainToolStrip.Items.Add(New System.Windows.Forms.ToolStripSeparator)

        MainToolStrip.Items.Add(TSB_Connect)

        MainToolStrip.Items.Add(New System.Windows.Forms.ToolStripSeparator)

        MainToolStrip.Items.Add(TSB_IOR)
        MainToolStrip.Items.Add(TSB_LossMode)

        MainToolStrip.Items.Add(TSB_EventSense)
        MainToolStrip.Items.Add(TSB_PassFail)
        MainToolStrip.Items.Add(TSB_DBOffset)
        MainToolStrip.Items.Add(TSB_Unit)

        MainToolStrip.Items.Add(TSB_Zoom)
        MainToolStrip.Items.Add(TSB_AntiAlias)

        MainToolStrip.Items.Add(TSB_ConnectionStatus)

    End Sub

    ''' <summary>
    ''' Opens a header window for PrimaryTrace. A missing trace shows a warning, and a missing node
    ''' or node name just returns without a message.
    ''' </summary>
    Public Sub OTDR_Header()

        If PrimaryTrace Is Nothing Then
            MessageBox.Show("No trace loaded. Please load a trace to the graph to view or edit its header information", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        If PrimaryTrace.Node Is Nothing Then Exit Sub
        If PrimaryTrace.Node.Name Is Nothing Then Exit Sub
        ' The extension check ignores case, because the name is upper-cased first. For example,
        ' "run1.sor" opens the Telcordia header form, and "run1.dat" opens the general one.
        If PrimaryTrace.Node.Name.ToUpper.EndsWith(".SOR") Then
            frmTelcordiaHeader.Show()
        Else
            frmOTDRHeader.Show()
        End If

    End Sub

    ''' <summary>
    ''' Converts each node in ExportNodeList to a .sor file, with a progress dialog that can be
    ''' cancelled between files.
    ''' </summary>
    Public Sub ExportBatch()

        BatchConvertWaiting.Show()
        BatchConvertWaiting.SetupProgressBar(ExportNodeList.Count)

        For Each TreeNode1 As TreeNode In ExportNodeList

            ' The extension is lower-cased, so "A.SOR" gives ".sor" and matches below.
            Dim FileExt As String = Path.GetExtension(TreeNode1.Name).ToLower

            ' DoEvents lets the dialog handle a cancel click before CancelFlag is checked. The
            ' jump to done makes sure the dialog is closed on cancel as well.
            My.Application.DoEvents()

            If BatchConvertWaiting.CancelFlag = True Then GoTo done

            ' Files that are already .sor or .lts are skipped, and the dialog gets Nothing as the
            ' file name.
            If (String.Compare(FileExt, ".sor") = 0) Or (String.Compare(FileExt, ".lts") = 0) Then

                BatchConvertWaiting.UpdateFilename(Nothing)

            Else

                BatchConvertWaiting.UpdateFilename(Path.GetFileName(TreeNode1.Name))
                Dim TFile As New TraceFile()
                TFile.FilePath = TreeNode1.Name
                TFile.Node = TreeNode1
                Dim reader As New StreamReader(TFile.FilePath)
                ' The whole file is read into FileString before LoadTraceToGraph is called.
                TFile.FileString = reader.ReadToEnd
                reader.Close()
                LoadTraceToGraph(TFile, True)
                Dim SOR As New clsTelcordiaFile()
                ' The new object gets only the output path, and the save comes between
                ' LoadTraceToGraph and UnloadAllTraces. The output name is the full input name
                ' plus ".sor", so "trace.dat" becomes "trace.dat.sor".
                SOR.SaveTelcordiaFile(TreeNode1.Name & ".sor")

                UnloadAllTraces()

                ' Image index 12 goes on the tree view's currently selected nodes, not on the node
                ' that was just converted.
                For Each TreeNode As TreeNode In TreeView1.SelectedNodes
                    TreeNode.ImageIndex = 12
                    TreeNode.SelectedImageIndex = 12
                Next

            End If

        Next

done:
        BatchConvertWaiting.Close()

    End Sub

    ''' <summary>
    ''' Stores the current threshold fields in My.Settings and saves them, then rebuilds each
    ''' toolbar label and edit box from the stored values.
    ''' </summary>
    Public Sub UpdatePassFailThresholds()

        My.Settings.PassFailThreshSplice = PassFailThreshSplice
        My.Settings.PassFailThreshORL = PassFailThreshORL
        My.Settings.PassFailThreshLink = PassFailThreshLink
        My.Settings.PassFailThreshEnd = PassFailThreshEnd
        My.Settings.PassFailThreshMacro = PassFailThreshMacro
        My.Settings.Save()

        TSB_PassFail_Splice.Text = "Splice < " & My.Settings.PassFailThreshSplice.ToString & " dB"
        TSB_PassFail_Splice_Box.Text = My.Settings.PassFailThreshSplice.ToString

        TSB_PassFail_ORL.Text = "Refl.   < " & My.Settings.PassFailThreshORL.ToString & " dB"
        TSB_PassFail_ORL_Box.Text = My.Settings.PassFailThreshORL.ToString

        TSB_PassFail_Link.Text = "Link   < " & My.Settings.PassFailThreshLink.ToString & " dB"
        TSB_PassFail_Link_Box.Text = My.Settings.PassFailThreshLink.ToString

        TSB_PassFail_End.Text = "End   < " & My.Settings.PassFailThreshEnd.ToString & " dB"
        TSB_PassFail_End_Box.Text = My.Settings.PassFailThreshEnd.ToString

        ' Only the macro threshold is shown as a lower bound (">"); the others are shown as upper
        ' bounds ("<").
        TSB_PassFail_Macro.Text = "Macro   > " & My.Settings.PassFailThreshMacro.ToString & " dB"
        TSB_PassFail_Macro_Box.Text = My.Settings.PassFailThreshMacro.ToString

        ' With no trace loaded, only the settings and labels change. Otherwise the pass/fail
        ' analysis and the schematic are redone with the new limits.
        If PrimaryTrace Is Nothing Then Exit Sub

        DoPassFailAnalysis()
        UpdateSchematicImage()

    End Sub

    ''' <summary>
    ''' Does nothing when no traces are loaded or the zoom is unchanged. For example, with Zoom = 2,
    ''' ChangeZoom(2) returns at once.
    ''' </summary>
    Public Sub ChangeZoom(ByVal NewZoom As Short)

        If LoadedTraces.Count = 0 Or Zoom = NewZoom Then Exit Sub

        Zoom = NewZoom
        ' The zoom factor is recomputed before DoZoom runs. Invalidate then forces a repaint with
        ' the new view.
        ChangeZoomFactor()
        DoZoom()

        OTDR_Graph.Invalidate()

    End Sub

End Class
