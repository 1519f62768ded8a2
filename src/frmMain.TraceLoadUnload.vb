' Manages the OTDR traces drawn on the form's two ZedGraph panes, OTDR_Graph and OTDR_Map, and the
' header labels above them. A double-click on a tree node drives loading: .sor files go through
' clsTelcordiaFile, other files are read as text and passed to LoadTraceToGraph, and a
' double-click on a file that is already loaded unloads it instead. LoadedTraces, PrimaryTrace and
' the curve lists are shared state, with each trace's curve keyed by its path on both panes. Up to
' five traces are drawn in red, blue, green, brown and purple, and node icons mark their state:
' 0–4 for a loaded trace, 5 for the primary and 12 for unloaded. Unloading picks a new primary and
' recolors the others, and clearing also resets zoom and cursors.
Imports System.IO
Imports ZedGraph

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "ZED GRAPH CONTROL VARIABLES"
#End Region

#Region "User Background Worker Variables"
#End Region

#Region "Loaded Traces Variables"
#End Region

#Region "Options Menu Variables"

#End Region

#Region "OTDR Form Control Declarations"

#End Region

#Region "Change Static Header Subroutine"
    ''' <summary>
    ''' Rebuilds the header labels from PrimaryTrace and the Units setting, converting the
    ''' kilometre-based pulse widths and range into the chosen unit. It does nothing until a primary
    ''' trace exists.
    ''' </summary>
    Public Sub ChangeStaticHeader()   ' Header Update section as new Buttons have been pressed.

        Dim PulseStr As String = ""
        Dim RangeStr As String = ""
        Dim ReturnDouble As Double
        Dim UnitsFactor As Single


        Dim tmpStr As String


        ' Km, and any unit not listed, keeps the factor at 1, so values stay in kilometres.
        UnitsFactor = 1.0F
        If (My.Settings.Units = "Kf") Then
            UnitsFactor *= 3.28084F
        ElseIf (My.Settings.Units = "Ft") Then
            UnitsFactor *= 3280.84F
        ElseIf (My.Settings.Units = "Mi") Then
            UnitsFactor *= 0.6213712F
        End If


        If PrimaryTrace Is Nothing Then Exit Sub  ' Dont try anything if no trace is displayed

        ' Known pulse names map to fixed widths scaled by UnitsFactor and shown with no decimals.
        ' The suffix is the last character of the units setting: with "Km", Short gives 2 * 1 = "2
        ' m". Unknown names are shown as stored.
        Select Case PrimaryTrace.PulseWidth
            Case "Short"
                PulseStr = FormatNumber(2 * UnitsFactor, 0) & " " & Strings.Right(My.Settings.Units, 1)
            Case "Medium"
                PulseStr = FormatNumber(10 * UnitsFactor, 0) & " " & Strings.Right(My.Settings.Units, 1)
            Case "Long"
                PulseStr = FormatNumber(100 * UnitsFactor, 0) & " " & Strings.Right(My.Settings.Units, 1)
            Case "Extended"
                PulseStr = FormatNumber(1000 * UnitsFactor, 0) & " " & Strings.Right(My.Settings.Units, 1)
            Case Else
                PulseStr = PrimaryTrace.PulseWidth
        End Select

        Select Case PrimaryTrace.Range
            Case "Short"
                RangeStr = "Range = Short"
            Case "Long"
                RangeStr = "Range = Long"
        End Select

        ' Range is expected to end in a two-character unit, such as "20Km", and must be at least
        ' two characters long for Substring. Stripping it gives "20" to parse; a non-numeric
        ' remainder blanks the range label.
        tmpStr = PrimaryTrace.Range
        tmpStr = tmpStr.Substring(0, tmpStr.Length - 2)
        If Double.TryParse(tmpStr, ReturnDouble) = False Then
            tmpStr = ""
        Else
            ' Km shows the stored string unchanged. Other units scale the parsed value, for
            ' example 20 * 3.28084 = 65.62 Kf. An unlisted unit leaves only the stripped number.
            If (My.Settings.Units = "Km") Then
                tmpStr = PrimaryTrace.Range
            ElseIf (My.Settings.Units = "Kf") Then
                ReturnDouble *= 3.28084F
                tmpStr = FormatNumber(ReturnDouble, 2) & " Kf"
            ElseIf (My.Settings.Units = "Ft") Then
                ReturnDouble *= 3280.84F
                tmpStr = FormatNumber(ReturnDouble, 2) & " Ft"

            ElseIf (My.Settings.Units = "Mi") Then
                ReturnDouble *= 0.621371F
                tmpStr = FormatNumber(ReturnDouble, 2) & " Mi"

            End If
        End If


        GraphHeader_WL.Text = "= " & PrimaryTrace.Wavelength & " nm"
        GraphHeader_PW.Text = "= " & PulseStr
        GraphHeader_Range.Text = "= " & tmpStr
        ' Zoom is rounded to two places, so 1.5 is shown as "1.5x". The IOR comes from the toolbar
        ' box, not from the trace.
        GraphHeader_Zoom.Text = "= " & Math.Round(Zoom, 2).ToString & "x"
        GraphHeader_IOR.Text = "= " & TSB_IOR_Box.Text
        GraphHeader_Avg.Text = "= " & PrimaryTrace.ScanMode


    End Sub
#End Region

#Region "OTDR Loaded Traces Management"

#Region "ClearTraces"
    ''' <summary>
    ''' Empties both panes and LoadedTraces, clears the event list, and returns the cursors, zoom
    ''' and scroll bar to their start-up state.
    ''' </summary>
    Public Sub ClearTraces()

        Me.OTDR_Graph.GraphPane.CurveList.Clear()
        Me.OTDR_Map.GraphPane.CurveList.Clear()

        ' PrimaryTrace is cleared before the loop, so UnloadTraceFromGraph never tries to promote
        ' another trace while everything is being removed.
        PrimaryTrace = Nothing
        For Each item As TraceFile In LoadedTraces
            UnloadTraceFromGraph(item)
            item.Clear()
        Next
        LoadedTraces.Clear()

        Call ClearEventList()

        'Reset zoom and other top line indicators on OTDR screen
        Aindex = 440
        Bindex = 550
        Zoom = 1
        ZoomFactor = 1
        VScrollBar1.Value = VScrollBar1.Minimum
        ' The graph is rebuilt first so that ScaleCursors and the zoom routines work on the
        ' freshly reset axes and the index values 440/550.
        InitializeOTDRGraph()
        ScaleCursors()
        ChangeZoomFactor()
        DoZoom()
        DoZoom2()
    End Sub
#End Region

#Region "TreeView Node Variables"
#Region "Node Selected Sub"
    ''' <summary>
    ''' Makes the single selected tree node's trace the primary trace when that file is already
    ''' loaded. Folders, multiple selections, missing files and files that are not loaded leave
    ''' things unchanged.
    ''' </summary>
    Public Sub OTDR_TreeView_NodeSelect()

        With TreeView1.SelectedNodes
            If .Count <> 1 Then Exit Sub
            Dim Node As TreeNode = .Item(0)
            If IO.Directory.Exists(Node.Name) Then Exit Sub
            If IO.File.Exists(Node.Name) Then

                For Each item As TraceFile In LoadedTraces
                    If item.Node Is Nothing Then
                    ElseIf item.Node.Name = Node.Name Then
                        ' Reselecting the current primary returns early and skips a redundant
                        ' change and redraw. A match implies that PrimaryTrace is already set,
                        ' because the first loaded trace is always made primary.
                        If PrimaryTrace.Node.Name = Node.Name Then Exit Sub
                        ChangePrimaryTrace(item)
                        Me.OTDR_Graph.Refresh()
                        Me.OTDR_Map.Refresh()
                        Exit Sub
                    End If
                Next
            Else
                Exit Sub
            End If
        End With

    End Sub
#End Region

#Region "Tree Double click"
    ''' <summary>
    ''' Handles a double-click on a tree node, which must have a parent. Child entries open the
    ''' scope image or LTS viewer, missing files are removed from the tree, and trace files are
    ''' toggled between loaded and unloaded.
    ''' </summary>
    Public Sub OTDR_TreeViewDoubleClick()


        Dim Filename As String
        Dim Extension As String

        With TreeView1.SelectedNodes
            If .Count <> 1 Then Exit Sub
            Dim Node As TreeNode = .Item(0)
            If Node Is Nothing Then Exit Sub
            If Node.Name Is Nothing Then Exit Sub
            If Node.Parent Is Nothing Then Exit Sub
            If Node.Parent.Name Is Nothing Then Exit Sub

            Filename = Node.Name
            Extension = Path.GetExtension(Filename).ToLower


            If IO.Directory.Exists(Filename) Then
                Exit Sub
            ElseIf Node.Text = "[Scope Image]" And IO.File.Exists(Node.Parent.Name) Then

                ' Scope image nodes belong to a trace node, so the parent's name is used to find
                ' the loaded trace that owns the image stream.
                For Each item As TraceFile In LoadedTraces

                    If item.Node.Name = Node.Parent.Name Then

                        frmScopeView.Show()
                        Try
                            frmScopeView.PictureBox1.Image = System.Drawing.Image.FromStream(item.ScopeImageStream)
                            frmScopeView.BringToFront()
                        Catch ex As Exception

                            MessageBox.Show("The scope image linked with this trace is invalid or has become corrupt. Please link the image again.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            frmScopeView.Close()
                        End Try


                    End If

                Next


            ElseIf Node.Text = "[LTS Data]" And IO.File.Exists(Node.Parent.Name) Then

                frmLTSView.Show()

            ElseIf IO.File.Exists(Filename) = False Then
                ' The node points to a file that no longer exists, so it is dropped from the tree.
                Node.Remove()
            ElseIf Extension = ".sor" Then

                Dim NewTrace As New TraceFile
                Dim tc As New clsTelcordiaFile
                NewTrace.Node = Node
                NewTrace.FilePath = NewTrace.Node.Name



                ' If the file is already loaded, this double-click acts as a toggle: it unloads
                ' the trace and stops.
                For Each item As TraceFile In LoadedTraces
                    If item Is Nothing Then

                    ElseIf item.FilePath = NewTrace.FilePath Then
                        UnloadTraceFromGraph(item)
                        Exit Sub
                    End If
                Next


                NewTrace.Node = Node
                NewTrace.FilePath = NewTrace.Node.Name
                Dim Loadit As Boolean = tc.loadTelcordiaTrace(NewTrace)


                ' A failed Telcordia parse stops here, before the curve lookups below, which need
                ' a curve keyed by the node name.
                If Loadit = False Then
                    Exit Sub
                End If

                'Determine if Real Time, Short Scan, or Long Scan based upon the current average
                If NewTrace.CurrentAverage > 2048 Then
                    NewTrace.ScanMode = "Long"
                ElseIf NewTrace.CurrentAverage > 64 Then
                    NewTrace.ScanMode = "Short"
                Else
                    NewTrace.ScanMode = "Real Time"
                End If


                If LoadedTraces.Count = 1 Then
                    Call ChangePrimaryTrace(NewTrace)
                    Call UpdateScopeImage()
                    Call UpdateSchematicImage()
                End If

                ' The icon index follows the load order, with the first trace at 0. The color
                ' chain gives a fifth trace no new color here, and the map curve always copies the
                ' graph curve's color.
                Node.ImageIndex = LoadedTraces.Count - 1
                Node.SelectedImageIndex = LoadedTraces.Count - 1
                If LoadedTraces.Count = 0 Then
                    OTDR_Graph.GraphPane.CurveList(Node.Name).Color = Color.Red
                ElseIf LoadedTraces.Count = 1 Then
                    OTDR_Graph.GraphPane.CurveList(Node.Name).Color = Color.Red
                ElseIf LoadedTraces.Count = 2 Then
                    OTDR_Graph.GraphPane.CurveList(Node.Name).Color = Color.Blue
                ElseIf LoadedTraces.Count = 3 Then
                    OTDR_Graph.GraphPane.CurveList(Node.Name).Color = Color.Green
                ElseIf LoadedTraces.Count = 4 Then
                    OTDR_Graph.GraphPane.CurveList(Node.Name).Color = Color.Brown
                End If
                OTDR_Map.GraphPane.CurveList(Node.Name).Color = OTDR_Graph.GraphPane.CurveList(Node.Name).Color


                ' The first trace becomes primary, and adding 5 moves its icon from 0 to the
                ' primary icon 5, which matches the icon UnloadTraceFromGraph gives a primary.
                If LoadedTraces.Count = 1 Then
                    Node.ImageIndex += 5
                    Node.SelectedImageIndex += 5
                End If


                ' The axis starts at the negative user offset, so the trace's zero point lines up
                ' with the offset; both panes share the same minimum.
                OTDR_Graph.GraphPane.XAxis.Scale.Min = -NewTrace.UserOffset
                OTDR_Map.GraphPane.XAxis.Scale.Min = OTDR_Graph.GraphPane.XAxis.Scale.Min


                Me.OTDR_Graph.Refresh()
                Me.OTDR_Map.Refresh()

            Else

                ' Non-.sor files follow the same toggle rule. When not loaded, the whole file is
                ' read into FileString, which LoadTraceToGraph inspects to choose a parser.
                For Each item As TraceFile In LoadedTraces
                    If item Is Nothing Then

                    ElseIf item.FilePath = Filename Then
                        UnloadTraceFromGraph(item)
                        Exit Sub
                    End If
                Next

                Dim NewTrace As New TraceFile
                NewTrace.FilePath = Filename
                NewTrace.Node = Node
                Dim sr As IO.StreamReader = New IO.StreamReader(Filename)
                NewTrace.FileString = sr.ReadToEnd
                sr.Close()

                Call LoadTraceToGraph(NewTrace)

                Me.OTDR_Graph.Refresh()
                Me.OTDR_Map.Refresh()

            End If
        End With

    End Sub
#End Region

#End Region

#Region "Load Trace to graph"
    ''' <summary>
    ''' Parses a trace by extension and content, then colors it and sets its icon by its position in
    ''' LoadedTraces. The first trace, or any trace with MakePrimary set, becomes primary. Colors
    ''' and icons go to the selected tree node, and linked child nodes are always added.
    ''' </summary>
    Public Sub LoadTraceToGraph(ByVal NewTrace As TraceFile, Optional ByVal MakePrimary As Boolean = False)

        Dim Pnode As TreeNode = TreeView1.SelectedNodes(0)
        Dim ErrorValue As Boolean = False

        ' Four traces already loaded means the limit of five is reached, so nothing is parsed.
        If LoadedTraces.Count > 4 Then
            MessageBox.Show("Maximum 5 Traces" & vbLf _
                     & "Please Remove a Trace to Add Another", "Maximum Traces Exceeded")
            Exit Sub
        ElseIf System.IO.Path.GetExtension(NewTrace.Node.Name).ToUpper = ".TRC" Then
            ' A .TRC file whose first three characters are "SOF" is converted in place rather than
            ' loaded. ErrorValue then skips the coloring, because no curve was added. This check
            ' needs a FileString of at least three characters.
            If NewTrace.FileString.Chars(0) = "S" And NewTrace.FileString.Chars(1) = "O" And NewTrace.FileString.Chars(2) = "F" Then
                ConvertOVXARawToXML(NewTrace.Node.Name)
                ErrorValue = True
                ToolTip_Connection.Show("File converted from OTDR format to PC format successfully.", Me, New Point(0, 0), 5000)
            ElseIf NewTrace.FileString.Contains("OVXA") Then
                LoadOVXATraceFile(NewTrace)
            Else
                LoadTraceFile(NewTrace)
            End If
        Else
            LoadRawTrace(NewTrace)
        End If

        If ErrorValue = False Then
            ' Position 1–5 maps to icon 0–4 and to red, blue, green, brown or purple on both
            ' panes, with the curve looked up by the node name.
            Select Case LoadedTraces.Count
                Case 1
                    Pnode.ImageIndex = 0
                    Pnode.SelectedImageIndex = 0
                    OTDR_Graph.GraphPane.CurveList(NewTrace.Node.Name).Color = Color.Red
                    OTDR_Map.GraphPane.CurveList(NewTrace.Node.Name).Color = Color.Red
                Case 2
                    Pnode.ImageIndex = 1
                    Pnode.SelectedImageIndex = 1
                    OTDR_Graph.GraphPane.CurveList(NewTrace.Node.Name).Color = Color.Blue
                    OTDR_Map.GraphPane.CurveList(NewTrace.Node.Name).Color = Color.Blue
                Case 3
                    Pnode.ImageIndex = 2
                    Pnode.SelectedImageIndex = 2
                    OTDR_Graph.GraphPane.CurveList(NewTrace.Node.Name).Color = Color.Green
                    OTDR_Map.GraphPane.CurveList(NewTrace.Node.Name).Color = Color.Green
                Case 4
                    Pnode.ImageIndex = 3
                    Pnode.SelectedImageIndex = 3
                    OTDR_Graph.GraphPane.CurveList(NewTrace.Node.Name).Color = Color.Brown
                    OTDR_Map.GraphPane.CurveList(NewTrace.Node.Name).Color = Color.Brown
                Case 5
                    Pnode.ImageIndex = 4
                    Pnode.SelectedImageIndex = 4
                    OTDR_Graph.GraphPane.CurveList(NewTrace.Node.Name).Color = Color.Purple
                    OTDR_Map.GraphPane.CurveList(NewTrace.Node.Name).Color = Color.Purple
            End Select

            If LoadedTraces.Count = 1 Or MakePrimary Then
                ChangePrimaryTrace(NewTrace)
            End If

        End If

        AddLinkedNodes(NewTrace)

    End Sub
#End Region

#Region "Unload All Traces"
    ''' <summary>
    ''' Marks every loaded node as unloaded (icon 12, children removed) before emptying the list.
    ''' ClearTraces then finds nothing left to unload and only resets the panes and view.
    ''' </summary>
    Public Sub UnloadAllTraces()

        For Each item As TraceFile In LoadedTraces
            item.Node.ImageIndex = 12
            item.Node.SelectedImageIndex = 12
            item.Node.Nodes.Clear()
        Next
        LoadedTraces.Clear()

        ClearTraces()
        UpdateScopeImage()

        OTDR_Graph.Refresh()
        OTDR_Map.Refresh()


    End Sub
#End Region

#Region "Unload Trace from graph"
    ''' <summary>
    ''' Removes one trace's curves and tree state. If it was primary, the next loaded trace is
    ''' promoted. The remaining traces are then recolored so the primary is red with icon 5 and the
    ''' others follow blue, green, brown and purple in list order.
    ''' </summary>
    Public Sub UnloadTraceFromGraph(ByVal Trace As TraceFile)

        Dim Count As Integer
        Dim NodeIndex As Integer
        Dim LeColor As Color

        ' Curves are found by FilePath here but by node name elsewhere. Both loading paths set
        ' FilePath to the node name, so they key the same curve.
        OTDR_Graph.GraphPane.CurveList.Remove(OTDR_Graph.GraphPane.CurveList(Trace.FilePath))
        OTDR_Map.GraphPane.CurveList.Remove(OTDR_Map.GraphPane.CurveList(Trace.FilePath))
        Trace.Node.ImageIndex = 12
        Trace.Node.SelectedImageIndex = 12
        Trace.Node.Nodes.Clear()

        If PrimaryTrace Is Trace Then
            PrimaryTrace = Nothing

            ' The first other trace that has a tree node becomes primary. Its icon bump is later
            ' overwritten by the fixed value 5.
            For Each item As TraceFile In LoadedTraces
                If item Is Nothing Or item Is Trace Then
                ElseIf item.Node Is Nothing Then
                Else
                    item.Node.ImageIndex += 5
                    item.Node.SelectedImageIndex += 5
                    ChangePrimaryTrace(item)
                    Exit For
                End If
            Next

        End If

        ' LoadedTraces is keyed by node name and indexed from 1 in the recolor loop below.
        LoadedTraces.Remove(Trace.Node.Name)

        OTDR_Graph.GraphPane.XAxis.Scale.Min = 0
        OTDR_Map.GraphPane.XAxis.Scale.Min = 0

        If LoadedTraces.Count = 0 Then
            ClearTraces()
        Else

            Count = 0
            ' Traces remain but none could be promoted, so everything is cleared and the scope
            ' image and schematic updates below are skipped.
            If PrimaryTrace Is Nothing Then
                ClearTraces()
                Exit Sub
            End If

            PrimaryTrace.Node.ImageIndex = 5
            PrimaryTrace.Node.SelectedImageIndex = 5
            OTDR_Graph.GraphPane.CurveList(PrimaryTrace.Node.Name).Color = Color.Red
            OTDR_Map.GraphPane.CurveList(PrimaryTrace.Node.Name).Color = Color.Red

            ' Count numbers only the non-primary traces. For example, with A primary and B, C, D
            ' left, they get blue/1, green/2 and brown/3; unloading A instead makes B red/5, C
            ' blue/1 and D green/2.
            For x As Integer = 1 To LoadedTraces.Count
                If LoadedTraces(x).Equals(PrimaryTrace) Then
                Else
                    Select Case Count
                        Case 0
                            LeColor = Color.Blue
                            NodeIndex = 1
                        Case 1
                            LeColor = Color.Green
                            NodeIndex = 2
                        Case 2
                            LeColor = Color.Brown
                            NodeIndex = 3
                        Case 3
                            LeColor = Color.Purple
                            NodeIndex = 4
                    End Select

                    LoadedTraces(x).Node.ImageIndex = NodeIndex
                    LoadedTraces(x).Node.SelectedImageIndex = NodeIndex

                    OTDR_Graph.GraphPane.CurveList(LoadedTraces(x).Node.Name).Color = LeColor
                    OTDR_Map.GraphPane.CurveList(LoadedTraces(x).Node.Name).Color = LeColor
                    Count += 1
                End If
            Next
        End If

        UpdateScopeImage()

        OTDR_Graph.Refresh()
        OTDR_Map.Refresh()

        UpdateSchematicImage()

    End Sub
#End Region

#End Region


End Class
