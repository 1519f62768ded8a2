Option Explicit On

Imports System.Collections.ObjectModel
Imports System.IO.Ports
Imports System.IO
Imports System.Math
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Xml
Imports System.Windows.Forms.VisualStyles
Imports System.ComponentModel

Imports ZedGraph

Imports CodersLab.Windows.Controls
Imports Ionic.Zip

Imports PriteNor.FileDialogExtender

Imports System.Drawing.Printing

Partial Public Class frmMain

#Region "Declarations"

   Public WithEvents HDDMonitor As Threading.Thread

   Public HelpFile As String = Application.StartupPath & "\help.chm"

   Public WithEvents DialogExtender As New FileDialogExtender.FileDialogExtender
#Region "Menu Declarations"

   ''' <summary>
   ''' VB creates a separate instance for each name in a multi-name As New declaration, so no two
   ''' menu items share an object.
   ''' </summary>
   Friend WithEvents Menu_File, Menu_File_Open, Menu_File_Refresh, Menu_File_ExportTelcordia, Menu_File_ExportBatch _
       , Menu_File_Print, Menu_File_PrintPreview, Menu_File_PrintBatch, Menu_File_Exit As New ToolStripMenuItem
   Friend WithEvents Menu_File_SaveScript As New ToolStripMenuItem("Save Script")
   Friend WithEvents Menu_File_LoadScript As New ToolStripMenuItem("Load Script")
   Friend WithEvents Menu_File_ClearScript As New ToolStripMenuItem("Clear Script")
   Friend WithEvents Menu_Features As New ToolStripMenuItem("Features")
   Friend WithEvents Menu_Features_MacroBend As New ToolStripMenuItem("Macro Bend Analysis")
   Friend WithEvents Menu_Features_Bidirectional As New ToolStripMenuItem("Bi-directional Analysis")
   Friend WithEvents Menu_Tools, Menu_Tools_Download, Menu_Tools_SetDirectory, Menu_Tools_Connect As New ToolStripMenuItem
   Friend WithEvents Menu_Help, Menu_Help_Upload, Menu_Help_7000AFirmwareUpdate, Menu_Help_LoadResourceFiles _
       , Menu_Help_About, Menu_Help_Update, Menu_Help_Tutorial As New ToolStripMenuItem
   Friend WithEvents Seperator1, Seperator2, Seperator3, Seperator4 As New ToolStripSeparator

#End Region

#Region "Toolbar Declarations"

   Friend WithEvents TSB_Open, TSB_Print, TSB_PrintPreview, TSB_Header, TSB_Connect, TSB_Download, TSB_DownloadLTS, _
       TSB_Upload As New ToolStripButton

   Friend WithEvents TSB_IOR As New ToolStripDropDownButton
   Friend WithEvents TSB_IOR_Box As New ToolStripTextBox

   Friend WithEvents TSB_LossMode As New ToolStripDropDownButton
   Friend WithEvents TSB_LossMode_Hide, TSB_LossMode_Splice, TSB_LossMode_LSA As New ToolStripMenuItem

   Friend WithEvents TSB_EventSense As New ToolStripDropDownButton
   Friend WithEvents TSB_EventSense_High, TSB_EventSense_Medium, TSB_EventSense_Low As New ToolStripMenuItem

   Friend WithEvents TSB_PassFail As New ToolStripDropDownButton
   Friend WithEvents TSB_PassFail_Splice, TSB_PassFail_ORL, TSB_PassFail_Link, TSB_PassFail_End, TSB_PassFail_Macro As New ToolStripMenuItem
   ''' <summary>
   ''' Each box is its own ToolStripTextBox, created in the same way as the multi-name declarations
   ''' above.
   ''' </summary>
   Friend WithEvents TSB_PassFail_Splice_Box, TSB_PassFail_ORL_Box, TSB_PassFail_Link_Box, TSB_PassFail_End_Box, TSB_PassFail_Macro_Box As New ToolStripTextBox()

   Friend WithEvents TSB_DBOffset As New ToolStripDropDownButton
   Friend WithEvents TSB_DBOffset_Box As New ToolStripTextBox

   Friend WithEvents TSB_Unit As New ToolStripDropDownButton
   Friend WithEvents TSB_Unit_Km, TSB_Unit_Kf, TSB_Unit_Mi As New ToolStripMenuItem

   Friend WithEvents TSB_Zoom As New ToolStripDropDownButton
   Friend WithEvents TSB_Zoom_1x, TSB_Zoom_2x, TSB_Zoom_4x, TSB_Zoom_8x, TSB_Zoom_16x As New ToolStripMenuItem

   Friend WithEvents TSB_ConnectionStatus As New ToolStripLabel

   Friend WithEvents TSB_LiveScan As New ToolStripButton("Live Scan")
   Friend WithEvents TSB_AntiAlias As New ToolStripButton("Anti-Aliasing")

#End Region

   Public Connection As New ConnectionStruct

   '*************************************************************************
   '*****************OTDR Global Variable Declarations***********************
   '*************************************************************************

   Dim PortNameIndexSave As Integer = 0
   Dim tempCount As Integer = 0
   ''' <summary>
   ''' A VB array declared with upper bound 0 holds one element, not zero.
   ''' </summary>
   Public DataReceived(0) As Byte       ' Globally scoped Byte() to handle data reception in...
   Public IncomingCommand(0) As Byte     ' "SerialDataReceived" Event. Handles both Command and 
   ' Trace data.

   Dim DragDropNodeList As New Collection
   Dim CutPasteNodeList As New Collection
   Dim CopyPasteNodeList As New Collection
   Dim RenameNodeList As New Collection
   Dim TreeNodesModified As New Collection
   Dim ExportNodeList As New Collection
   Dim AllowExpandCollapseChange As Boolean = False
   Dim ConnectionManagerFirstStartFlag As Boolean = True
   Dim TreeNodeExpandByDoubleClick As Boolean = False

   Public Preview_Graph As New ZedGraph.ZedGraphControl

   '*************************************************************************
   '*****************OTDR Global Constant Declarations***********************
   '*************************************************************************

   Public SerialPortData As New MySerialPortWrapper      ' Instantiate SerialPort Class from "Serial_Ports.vb"

   '*************************************************************************
   '*****************TAB 1: Global Constant Declarations***********************
   '*************************************************************************

   ''' <summary>
   ''' Header positions are fractions of the whole pane, from 0 to 1. There are three rows at y
   ''' 0.03, 0.0725 and 0.115, each 0.0425 apart. Each block pairs a label column with a value
   ''' column just to its right, at x 0.057/0.097, 0.28/0.35, 0.505/0.567 and 0.73/0.787.
   ''' </summary>
   Dim GraphHeader_CursorALbl As New TextObj("A", 0.057, 0.03, CoordType.PaneFraction, AlignH.Left, AlignV.Center)
   Dim GraphHeader_CursorADist As New TextObj("A", 0.097, 0.03, CoordType.PaneFraction, AlignH.Left, AlignV.Center)

   Dim GraphHeader_CursorBLbl As New TextObj("B", 0.057, 0.0725, CoordType.PaneFraction, AlignH.Left, AlignV.Center)
   Dim GraphHeader_CursorBDist As New TextObj("B", 0.097, 0.0725, CoordType.PaneFraction, AlignH.Left, AlignV.Center)

   Dim GraphHeader_ABLbl As New TextObj("A-B", 0.057, 0.115, CoordType.PaneFraction, AlignH.Left, AlignV.Center)

   Dim GraphHeader_ABDist As New TextObj("A-B", 0.097, 0.115, CoordType.PaneFraction, AlignH.Left, AlignV.Center)

   Dim GraphHeader_SpliceLbl As New TextObj("Splice", 0.28, 0.03, CoordType.PaneFraction, AlignH.Left, AlignV.Center)
   Dim GraphHeader_Splice As New TextObj("Splice", 0.35, 0.03, CoordType.PaneFraction, AlignH.Left, AlignV.Center)

   Dim GraphHeader_TwoPointLbl As New TextObj("2-Point", 0.28, 0.0725, CoordType.PaneFraction, AlignH.Left, AlignV.Center)
   Dim GraphHeader_TwoPoint As New TextObj("2-Point", 0.35, 0.0725, CoordType.PaneFraction, AlignH.Left, AlignV.Center)

   Dim GraphHeader_DbPerKmLbl As New TextObj("dB/Km", 0.28, 0.115, CoordType.PaneFraction, AlignH.Left, AlignV.Center)
   Dim GraphHeader_DbPerKm As New TextObj("dB/Km", 0.35, 0.115, CoordType.PaneFraction, AlignH.Left, AlignV.Center)

   Dim GraphHeader_WLLbl As New TextObj("Wave", 0.505, 0.03, CoordType.PaneFraction, AlignH.Left, AlignV.Center)
   Dim GraphHeader_WL As New TextObj("Wave", 0.567, 0.03, CoordType.PaneFraction, AlignH.Left, AlignV.Center)

   Dim GraphHeader_PWLbl As New TextObj("Pulse", 0.505, 0.0725, CoordType.PaneFraction, AlignH.Left, AlignV.Center)
   Dim GraphHeader_PW As New TextObj("Pulse", 0.567, 0.0725, CoordType.PaneFraction, AlignH.Left, AlignV.Center)

   Dim GraphHeader_RangeLbl As New TextObj("Range", 0.505, 0.115, CoordType.PaneFraction, AlignH.Left, AlignV.Center)
   Dim GraphHeader_Range As New TextObj("Range", 0.567, 0.115, CoordType.PaneFraction, AlignH.Left, AlignV.Center)

   Dim GraphHeader_ZoomLbl As New TextObj("Zoom", 0.73, 0.03, CoordType.PaneFraction, AlignH.Left, AlignV.Center)
   Dim GraphHeader_Zoom As New TextObj("Zoom", 0.787, 0.03, CoordType.PaneFraction, AlignH.Left, AlignV.Center)

   Dim GraphHeader_IORLbl As New TextObj("IOR", 0.73, 0.0725, CoordType.PaneFraction, AlignH.Left, AlignV.Center)
   Dim GraphHeader_IOR As New TextObj("IOR", 0.787, 0.0725, CoordType.PaneFraction, AlignH.Left, AlignV.Center)

   Dim GraphHeader_AvgLbl As New TextObj("Avg", 0.73, 0.115, CoordType.PaneFraction, AlignH.Left, AlignV.Center)
   Dim GraphHeader_Avg As New TextObj("Avg", 0.787, 0.115, CoordType.PaneFraction, AlignH.Left, AlignV.Center)

   ''' <summary>
   ''' Both ends share an x value, so each cursor is drawn as a vertical line from y 0 to y 24.
   ''' </summary>
   Dim CursorA As New LineObj(Color.Blue, 0.44, 0, 0.44, 24)
   Dim CursorB As New LineObj(Color.Red, 0.56, 0, 0.56, 24)

   ''' <summary>
   ''' These labels use axis scale coordinates, unlike the pane-fraction header above, so they move
   ''' with the graph.
   ''' </summary>
   Dim CursorAlbl As New TextObj("A", 0, 0, CoordType.AxisXYScale, AlignH.Left, AlignV.Bottom)
   Dim CursorBlbl As New TextObj("B", 0, 0, CoordType.AxisXYScale, AlignH.Left, AlignV.Bottom)

   Private _simpleDisplayedCursor As ZedGraph.LineObj

   ''' <summary>
   ''' Each marker starts as a 0.1 by 0.1 box at the origin.
   ''' </summary>
   Private LSALineEndMarker1 As New ZedGraph.BoxObj(0.0, 0.0, 0.1, 0.1, System.Drawing.Color.Black, System.Drawing.Color.Yellow)
   Private LSALineEndMarker2 As New ZedGraph.BoxObj(0.0, 0.0, 0.1, 0.1, System.Drawing.Color.Black, System.Drawing.Color.Yellow)
   Private LSALineEndMarker3 As New ZedGraph.BoxObj(0.0, 0.0, 0.1, 0.1, System.Drawing.Color.Black, System.Drawing.Color.Yellow)

   '*************************************************************************
   '*****************TAB 1: Global Variable Declarations***********************
   '*************************************************************************

   Public Aindex As Double = 440 'PanelOTDR_GraphRawDataPointIndexA.Text
   Public Bindex As Double = 560 'PanelOTDR_GraphRawDataPointIndexB.Text
   ''' <summary>
   ''' Double is a value type, so this copies 440 once. Later changes to Aindex do not carry over to
   ''' Activeindex.
   ''' </summary>
   Public _
      Activeindex As Double = Aindex 'PanelOTDR_GraphRawDataPointIndexA.Text  'keeps track of which cursor is currently active
   Public Zoom As Double = 1
   Public ZoomFactor As Single = 1
   Public LoadedTraces As New Collection
   Public Header As New HeaderInfo

   ''' <summary>
   ''' The unit is read from settings once, when the form is constructed.
   ''' </summary>
   Public Unit As String = My.Settings.DistanceUnit
   Public zg2MouseDown As Boolean = False

   Public EventSensitivity As String = "High"

   Dim SpliceZone As Integer = 32
   Dim SpliceZone2 As Integer = 32
   Dim SpliceDeadZone As Integer = 31
   Public ChangingSpliceZones As Boolean = False
   Public CursorOnSplicePoint As Integer = -1

   ''' <summary>
   ''' Thresholds are read from settings when the form is constructed.
   ''' </summary>
   Friend PassFailThreshSplice As Double = My.Settings.PassFailThreshSplice
   Friend PassFailThreshORL As Integer = My.Settings.PassFailThreshORL
   Friend PassFailThreshLink As Integer = My.Settings.PassFailThreshLink
   Friend PassFailThreshEnd As Double = My.Settings.PassFailThreshEnd
   Friend PassFailThreshMacro As Double = My.Settings.PassFailThreshMacro

   Public EventIndex As New ArrayList
   Public EndEvent As Integer = 0
   Public ForcedEnd As Boolean = False
   Public DeletingEvents As Boolean = (False)
   Public ModifyingEvent As Boolean = False
   Public ChangingTraceName As Boolean = (False)

   '*************************************************************************
   '*****************TAB 2: Global Constant Declarations***********************
   '*************************************************************************

   '*************************************************************************
   '*****************TAB 2: Global Variable Declarations***********************
   '*************************************************************************

   Public ScopeImageStream As New MemoryStream

   ''' <summary>
   ''' Width is 4.14 and height is 40. The fill is Color.Empty, so only the outline is drawn.
   ''' </summary>
   Dim ViewWindow As ZedGraph.BoxObj = New ZedGraph.BoxObj(0, 40, 4.14, 40, _
             System.Drawing.Color.Black, System.Drawing.Color.Empty)
   Dim LastEventSaturatedFlag As Boolean = False


   'Global Form Scope Declarations
   'Constants

   'PathLossModeConstants (Constants used to set the Mode of the OSA measurement)
   Private Const plmHide As Integer = 0
   Private Const plmMeasure As Integer = 1
   Private Const plmAuto As Integer = 2
   Private Const plmLSA As Integer = 3

   'BendMode Constants
   Const bendmodeOLA As Integer = 0
   Const bendmodeTier1 As Integer = 1
   Const bendmodeTier2 As Integer = 2
   Const bendmodeTier3 As Integer = 3

   'OSA Cursor Constants
   Private Const CursorCount As Integer = 10   'Constant used to distinguish markers/cursotrs for LSA line
   Public Const Cursor1 As Integer = 1
   Public Const Cursor2 As Integer = 2
   Public Const Cursor3 As Integer = 3
   Public Const Cursor4 As Integer = 4
   Public Const Cursor5 As Integer = 5
   Public Const Cursor6 As Integer = 6
   Public Const Cursor7 As Integer = 7
   Public Const Cursor8 As Integer = 8
   Public Const Cursor9 As Integer = 9

   'Global variables
   'Instantiations
   Friend OSAFileData As New OSAFile
   'End Instantiations


   Friend ScaleLabel As New ToolStripLabel("Scale =")
   Friend WithEvents ScaleMinTextBox As New ToolStripTextBox
   Dim DashLabel As New ToolStripLabel("-")
   Friend WithEvents ScaleMaxTextBox As New ToolStripTextBox

   Friend PassLabel As New ToolStripLabel("Pass Area =")
   Friend WithEvents PassMinTextBox As New ToolStripTextBox
   Friend WithEvents PassMaxTextBox As New ToolStripTextBox

   Friend SpanLabel As New ToolStripLabel("Span =")
   Friend WithEvents SpanBeginTextBox As New ToolStripTextBox
   Friend WithEvents SpanEndTextBox As New ToolStripTextBox

   Friend WithEvents AutoSizeButton As New ToolStripButton("Auto Scale")
   Friend WithEvents PowerTilt As New ToolStripButton("Power Tilt")

   Dim Seperator As New ToolStripSeparator

   'Settable properties that have to be globally scoped
   Dim PassArea As New ZedGraph.BoxObj(0, -25, 88, -10, System.Drawing.Color.FromArgb(255, 240, 255, 240), System.Drawing.Color.FromArgb(100, 0, 255, 0))

   'TextObj declarations
   'FileNameText properties
   Dim FileNameText As New ZedGraph.TextObj     ' Instantiate TextObj

   Dim FileDateText As New ZedGraph.TextObj
   'FileDateText properties
   Dim NumChannelsText As New ZedGraph.TextObj
   'NumChannelsText properties
   Dim TotalPowerText As New ZedGraph.TextObj
   'TotalPowerText Properites
   Dim MaxChannelText As New ZedGraph.TextObj
   'MaxChannelText Properties
   Dim MinChannelText As New ZedGraph.TextObj
   'MinChannelText Properties
   Dim RngText As New ZedGraph.TextObj
   'RngText Properties
   Dim AvgText As New ZedGraph.TextObj
   'AvgText Properties

   'Objects
   Friend WithEvents OSA_PrintDocument As New PrintDocument()
   Friend WithEvents OSA_PrintDialog As New PrintDialog()
   Friend WithEvents OSA_PrintPreviewControl As New PrintPreviewControl()
   Friend WithEvents OSA_PrintPreviewDialog As New PrintPreviewDialog()


   '*************************************************************************
   '*****************TAB 3: Global Constant Declarations***********************
   '*************************************************************************

   '*************************************************************************
   '*****************TAB 3: Global Variable Declarations***********************
   '*************************************************************************

   ' Global variable to clear (stop) a script
   Dim ScriptInterruptFlag As Boolean = True

   'TLS Button Declarations
   Friend WithEvents TSB_TLS_SaveAsButton As New ToolStripButton()
   Friend WithEvents TSB_TLS_LoadButton As New ToolStripButton()
   Friend WithEvents TSB_TLS_ClearButton As New ToolStripButton()

   'LTS Button Declarations
   Friend WithEvents TSB_LTS_JumpToLabel As New ToolStripLabel("Jump To File:")
   Friend WithEvents TSB_LTS_JumpToTextBox As New ToolStripTextBox()
   Friend WithEvents TSB_LTS_ShowWavelengthsLabel As New ToolStripLabel("Show Wavelengths:")
   Friend WithEvents TSB_LTS_chk850 As New ToolStripButton()
   Friend WithEvents TSB_LTS_chk1300 As New ToolStripButton()
   Friend WithEvents TSB_LTS_chk1310 As New ToolStripButton()
   Friend WithEvents TSB_LTS_chk1490 As New ToolStripButton()
   Friend WithEvents TSB_LTS_chk1550 As New ToolStripButton()
   Friend WithEvents TSB_LTS_chk1625 As New ToolStripButton()
   Friend WithEvents TSB_LTS_ViewLabel As New ToolStripLabel("View:")
   Friend WithEvents TSB_LTS_ViewButton As New ToolStripButton()


   '*************************************************************************
   '*****************TAB 4: Global Constant Declarations***********************
   '*************************************************************************

   '*************************************************************************
   '*****************TAB 4: Global Variable Declarations***********************
   '*************************************************************************

#End Region

   Sub New()

      ' This call is required by the designer.
      InitializeComponent()

      ' Add any initialization after the InitializeComponent() call.

   End Sub

   '*************************************************************************
   '*****************OTDR Global Constant and Variable Declarations**********
   '*************************************************************************

   Dim temp As Integer
   Dim eventCount As Integer = 0

   Dim contx, contn, diff As Double
   'Two point mode"
   Dim contx0, contx1, conty1, contn0, contn1, dbdistkm As Double

   Dim forcedEndFlag As Integer = 0
   Dim twoPointStart As Integer = 0


   Public SerialFailed As Boolean = False

   Dim acc8pnt As Single = 0
   Dim a, b, s As Integer

   Dim lastEvent As Integer = 0
   Dim lastEventCount As Integer = 0

   Dim satReflectFlag As Integer = 0

#Region "Multi-File Monitoring"

   Public Sub FileSystemWatcherEvent(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) _
      Handles FileSystemWatcher.Created
      'This event proc was added to handle when ever a file is added to the directory that is being watched.
      'This event also handles adding new nodes for files that are added full flashcards.

      'searchNode is a new TreeNode that is populated by the treeview's root node.
      'Its purpose is to find any other treenodes that are already using the new 
      'treenode's name(which is the same as the full file path and file name.
      Dim searchNode As TreeNode()
      Dim node1 As New TreeNode(Path.GetFileName(e.FullPath), 10, 10)
      node1.Name = e.FullPath
      node1.ToolTipText = node1.Name

      Dim filetype As String = Path.GetExtension(e.FullPath)

      ' Part of the Live Scan update preventing .TRC generation. Only need to parse information
      ' from updated file.
      If filetype.ToUpper = ".TRC" Then
         Dim fd As StreamReader = Nothing
         Dim fullFile As String = ""

         ' The writer may still hold the file when Created fires, so a failed open is retried every
         ' 10 ms while the file exists. Mono, unlike Windows, lets the reader in while the writer
         ' holds the file, so an empty read is retried too; both share the one-second limit. If the
         ' file is gone or still held after it, or ReadToEnd fails after the reader exists, the loop
         ' ends with fullFile empty. No marker then matches and the node is not inserted.
         Dim EmptyReads As Integer = 0
         While fd Is Nothing
            Try
               fd = New StreamReader(e.FullPath)
               fullFile = fd.ReadToEnd()
               fd.Close()
               If fullFile = "" And EmptyReads < 100 Then
                  fd = Nothing
                  EmptyReads += 1
                  Thread.Sleep(10)
               End If
            Catch ex As Exception
               If EmptyReads >= 100 Or Not File.Exists(e.FullPath) Then Exit While
               EmptyReads += 1
               Thread.Sleep(10)
            End Try
         End While

         ' Checks run in order and the first match wins, so a file carrying the linked-macro
         ' marker is skipped even if it also holds a plain trace marker.
         If fullFile.Contains("[TTI Linked Trace File - Macro]") Then
            ' Linked macro trace files are not inserted into the tree.
         ElseIf fullFile.Contains("[TTI Trace File]") Or fullFile.Contains("[OVXA Trace File]") Then
            InsertNode(node1)
            ' The tree is saved here and again at the end of the handler, so an inserted trace
            ' file is written out twice.
            SaveTreeView("FileListSave.xml")
         ElseIf fullFile.Contains("SOF") Then
            ' Raw files are converted and the handler exits before any tree lookup, expand or
            ' save. Nothing in this handler inserts the raw file's own path.
            ConvertOVXARawToXML(e.FullPath)
            Exit Sub
         End If
      Else
         ' Files that are not .TRC are inserted without reading their contents.
         InsertNode(node1)
      End If

      ' Does not allow duplicate node names to be inserted
      searchNode = TreeView1.Nodes.Find(node1.Name, True)


      'In case the file was not added to the treeview
      If searchNode.Length = 0 Then
         Exit Sub
      End If
      'Get the file name, and path load it into the TreeNode object node
      'This node will also include the index value that is the exact same as the index
      'to that nodes object in the TreeView object. Therefore it can be used to set up
      'do loops to run through all the nodes of the treeview.
      Dim newNode As TreeNode = searchNode(0)
      Dim parentNode As TreeNode = GetRootNode(newNode)

      ' Reloads the TreeView to display the updated tree.
      ' Expands the nodes based on which page need the information.

      If parentNode.Text = "OTDR Files" And Tab_Control.SelectedIndex = 0 Then
         TreeView1.SelectedNodes.Add(newNode)
         TreeView1.Nodes(0).Expand()
         newNode.EnsureVisible()
      End If

      If parentNode.Text = "OSA Files" And Tab_Control.SelectedIndex = 1 Then
         TreeView1.SelectedNodes.Add(newNode)
         TreeView1.Nodes(1).Expand()
         newNode.EnsureVisible()
      End If

      ' LTS files are expanded and scrolled into view but not added to the selection.
      If parentNode.Text = "LTS Files" And Tab_Control.SelectedIndex = 3 Then
         TreeView1.Nodes(2).Expand()
         newNode.EnsureVisible()
      End If

      ' Collapses nodes that are not in view.
      If Tab_Control.SelectedIndex = 0 Then
         If TreeView1.Nodes(1).IsExpanded Then
            TreeView1.Nodes(1).Collapse()
         End If
         If TreeView1.Nodes(2).IsExpanded Then
            TreeView1.Nodes(2).Collapse()
         End If


      ElseIf Tab_Control.SelectedIndex = 1 Then
         If TreeView1.Nodes(0).IsExpanded Then
            TreeView1.Nodes(0).Collapse()
         End If
         If TreeView1.Nodes(2).IsExpanded Then
            TreeView1.Nodes(2).Collapse()
         End If

      ElseIf Tab_Control.SelectedIndex = 2 Then
         If TreeView1.Nodes(0).IsExpanded Then
            TreeView1.Nodes(0).Collapse()
         End If
         If TreeView1.Nodes(1).IsExpanded Then
            TreeView1.Nodes(1).Collapse()
         End If

         If TreeView1.Nodes(2).IsExpanded Then
            TreeView1.Nodes(2).Collapse()
         End If

      ElseIf Tab_Control.SelectedIndex = 3 Then
         If TreeView1.Nodes(0).IsExpanded Then
            TreeView1.Nodes(0).Collapse()
         End If
         If TreeView1.Nodes(1).IsExpanded Then
            TreeView1.Nodes(1).Collapse()
         End If

      End If

      SaveTreeView("FileListSave.xml")

   End Sub

   Public Sub FileSystemWatcherEvent_Delete(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) _
      Handles FileSystemWatcher.Deleted

      Dim searchNode As TreeNode() = TreeView1.Nodes.Find(e.FullPath, True)

      'In case that node is not found.
      If searchNode.Length = 0 Then
         Exit Sub

         'This will handles if the file deleted was deleted and can just be removed from the treeview
      ElseIf searchNode.Length = 1 Then
         Dim parentNode As TreeNode = searchNode(0).Parent


         searchNode(0).Remove()

         ' Climbs from the removed file and removes each ancestor folder node left empty. It stops
         ' below a node with no parent, so top-level nodes such as "OTDR Files" stay even when
         ' empty. For example, deleting the only file in A\B removes B, then A if it is now empty.
         While parentNode.Nodes.Count = 0 And parentNode.Parent IsNot Nothing
            searchNode(0) = parentNode
            parentNode = parentNode.Parent
            searchNode(0).Remove()

         End While
         SaveTreeView("FileListSave.xml")
      Else  'If it's not just one file getting deleted it must be an entire folder
         HDDMonitor_Start()
      End If

   End Sub

   Public Sub FileSystemWatcherEvent_Renamed(ByVal sender As Object, ByVal e As System.IO.RenamedEventArgs) Handles FileSystemWatcher.Renamed


      Dim oldPath = e.OldFullPath
      Dim newPath = e.FullPath

      Dim searchNode As TreeNode() = TreeView1.Nodes.Find(oldPath, True)

      ' A move into another folder comes as a rename under Mono; Windows reports it as a delete
      ' and a create, which put the node under its new folder.
      If Path.GetDirectoryName(oldPath) <> Path.GetDirectoryName(newPath) Then
         FileSystemWatcherEvent_Delete(sender, New FileSystemEventArgs(WatcherChangeTypes.Deleted, Path.GetDirectoryName(oldPath), Path.GetFileName(oldPath)))
         FileSystemWatcherEvent(sender, New FileSystemEventArgs(WatcherChangeTypes.Created, Path.GetDirectoryName(newPath), Path.GetFileName(newPath)))
         Exit Sub
      End If

      ' Only a single match is handled. With no match, or several, the rename is ignored, and so
      ' is a new path that is neither a file nor a folder when checked.
      If searchNode.Length = 1 Then

         ' Descendant node names hold the old folder path. Renaming the folder node alone would
         ' leave every child keyed to a path that no longer exists, so a full rescan is started
         ' instead.
         If Directory.Exists(newPath) Then 'This conditional handles when a folder is renamed
            HDDMonitor_Start()

         ElseIf File.Exists(newPath) Then
            searchNode(0).Name = newPath
            searchNode(0).ToolTipText = newPath
            ' The node name and tooltip keep the full path, while the visible text holds only the
            ' file name.
            searchNode(0).Text = Path.GetFileName(newPath)       ' Only the file name is displayed in the treeview.
            SaveTreeView("FileListSave.xml")
         End If

      End If

   End Sub

   Public Sub HDDMonitor_Start()

      ' Only one scan runs at a time. A request made while a scan is alive is dropped, not queued.
      If Not HDDMonitor Is Nothing Then
         If HDDMonitor.IsAlive Then
            Exit Sub
         End If
      End If
      HDDMonitor = New Threading.Thread(AddressOf HDDMonitorMain)
      ' Lowest priority keeps the disk scan from competing with the UI. IsBackground lets the
      ' process exit without waiting for a scan to finish.
      HDDMonitor.Priority = System.Threading.ThreadPriority.Lowest
      HDDMonitor.IsBackground = True
      HDDMonitor.Start()

   End Sub

   ''' <summary>
   ''' VB RaiseEvent calls handlers synchronously, so this runs on the monitor thread at the end of
   ''' HDDMonitorMain.
   ''' </summary>
   Public Sub HDDMonitor_Stopping() Handles Me.HDDMonitorThreadComplete

      If Not Me.ConnectionManagerThread Is Nothing Then
         If ConnectionManagerThread.IsAlive Then
            Exit Sub
         End If
      End If

      ' The connection manager is started only after the first completed scan. Every later scan
      ' returns here without starting another.
      If ConnectionManagerFirstStartFlag = False Then Exit Sub

      ConnectionManagerFirstStartFlag = False
      ' Runs above normal priority as a background thread, so it does not keep the process alive
      ' after the form closes.
      ConnectionManagerThread = New Thread(AddressOf ConnectionManager)
      ConnectionManagerThread.Priority = ThreadPriority.AboveNormal
      ConnectionManagerThread.IsBackground = True
      ConnectionManagerThread.Start()

   End Sub

   Public Delegate Sub ShowProgressBar_Delegate()

   Sub ShowProgressBar()
      ProgressBar1.Visible = True
      ProgressBar1.Refresh()
   End Sub

   Public Sub HDDMonitorMain()
      ' The scan runs on its own thread; the progress bar is shown on the window's thread (Mono).
      Invoke(New ShowProgressBar_Delegate(AddressOf ShowProgressBar))
      TreeNodesModified.Clear()
      ' .TRC and .SOR files are both listed under the OTDR root, Nodes(0): ExtensionEquals'
      ' ".TRC" takes .SOR and 3-digit files too, so one pass lists them and keeps their folders.
      UpdateFileList(TreeView1.Nodes(0), ".TRC")
      ' TreeNodesModified is cleared only once, before the first pass. A change found in an
      ' earlier pass therefore makes every later check save again. For example, one new .TRC file
      ' causes three saves.
      If TreeNodesModified.Count > 0 Then
         SaveTreeView("FileListSave.xml")
      End If
      UpdateFileList(TreeView1.Nodes(1), ".OSA")

      'Looks for changed files in '.OSA' file list
      If TreeNodesModified.Count > 0 Then
         SaveTreeView("FileListSave.xml")
      End If
      UpdateFileList(TreeView1.Nodes(2), ".LTS")

      'Looks for changed files in '.LTS' file list
      If TreeNodesModified.Count > 0 Then
         SaveTreeView("FileListSave.xml")
      End If
      ' The progress bar is hidden only after all three passes, just before completion is raised.
      Invoke(New MethodInvoker(Sub() ProgressBar1.Visible = False))
      RaiseEvent HDDMonitorThreadComplete()
   End Sub

   Public Shadows Sub FormResize() Handles Me.ResizeEnd, Me.Resize
      ResizeApplication()
   End Sub

   ''' <summary>
   ''' StatsCollapseButton sits on the form itself, not in a docked panel, so it is kept 18 px from
   ''' the right edge (990 in the designer's 1008 px window).
   ''' </summary>
   Public Sub ResizeApplication()
      StatsCollapseButton.Location = New System.Drawing.Point(Me.ClientSize.Width - 18, StatsCollapseButton.Location.Y)
   End Sub

#End Region


End Class
