' Declares part of the main form class: the controls the Windows Form Designer creates (grid, list
' views, split containers, tabs, serial port, timer, dialogs, image lists) and a set of public
' fields and constants that code elsewhere in the class can read and write. The WithEvents fields
' let handlers attach with Handles clauses. Sleep wraps Thread.Sleep, and a user32 import can
' synthesize a keystroke.
Option Explicit On
Option Strict On
Imports System
Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports System.Runtime.InteropServices.Marshal
Imports System.Reflection
Imports ZedGraph
Imports CodersLab.Windows.Controls
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    Friend WithEvents c850 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents c1300 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents c1310 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents c1490 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents c1550 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents c1625 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents cComments As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ScopeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ViewScopeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents RefreshAnalysisToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ImageListRed As System.Windows.Forms.ImageList
    Friend WithEvents LTS_CM_AssociateWithFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ViewLinkedLTSDataMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SelectLinkedLTSDataMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LinkList As System.Windows.Forms.ListView
    Friend WithEvents ColumnNumber As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnPF As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnDistance As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnSplice As System.Windows.Forms.ColumnHeader
    Friend WithEvents Column2pt As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnDBperKM As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnType As System.Windows.Forms.ColumnHeader
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents SplitContainer2 As System.Windows.Forms.SplitContainer
    Friend WithEvents SplitContainer3 As System.Windows.Forms.SplitContainer
    Friend WithEvents SplitContainer4 As System.Windows.Forms.SplitContainer
    Friend WithEvents SplitContainer5 As System.Windows.Forms.SplitContainer
    Friend WithEvents SplitContainer6 As System.Windows.Forms.SplitContainer
    Friend WithEvents SplitContainer7 As System.Windows.Forms.SplitContainer
    Friend WithEvents SplitContainer8 As System.Windows.Forms.SplitContainer
    Friend WithEvents SplitContainer9 As System.Windows.Forms.SplitContainer
    Friend WithEvents SplitContainer10 As System.Windows.Forms.SplitContainer
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    ''' <summary>
    ''' SerialPort raises DataReceived on a worker thread, not the UI thread, so any handler that
    ''' touches controls has to marshal back with Invoke or BeginInvoke.
    ''' </summary>
    Friend WithEvents SerialPort2 As System.IO.Ports.SerialPort
    Friend WithEvents Scope_Tab_Page As System.Windows.Forms.TabPage
    Friend WithEvents LinkListEmpty As System.Windows.Forms.ListView
    Friend WithEvents Column1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents FlowLayoutPanel_ScopeLocalFiles As System.Windows.Forms.FlowLayoutPanel
    ''' <summary>
    ''' A Windows Forms Timer raises Tick on the UI thread, so its handler can touch controls
    ''' directly but stalls the form for as long as it runs.
    ''' </summary>
    Friend WithEvents ScopeConnectionCheckTimer As System.Windows.Forms.Timer
    Friend WithEvents FolderBrowserDialog_ScopeSave As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents PrintDialog1 As System.Windows.Forms.PrintDialog
    Friend WithEvents SplitContainer11 As System.Windows.Forms.SplitContainer
    Friend WithEvents PictureBox_Schematic As System.Windows.Forms.PictureBox
    Friend WithEvents SetLaunch As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SetReceive As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ImageListGreen As System.Windows.Forms.ImageList

    ''' <summary>
    ''' Blocks the calling thread; called on the UI thread, the form stops repainting for that time.
    ''' CInt throws OverflowException for values outside Integer range, so a Long above 2147483647
    ''' fails instead of sleeping longer. Sleep(500) pauses for half a second.
    ''' </summary>
    Public Sub Sleep(ByVal dwMilliseconds As Long)
        Thread.Sleep(CInt(dwMilliseconds))
    End Sub

#Region "Variables"
    ''' <summary>
    ''' RaiseEvent runs handlers on whichever thread raises it, so a worker that raises this makes
    ''' form handlers run off the UI thread.
    ''' </summary>
    Public Event HDDMonitorThreadComplete As HDDMonitorThreadCompleteEventHandler

#Region "Connection"
    ''' <summary>
    ''' Four distinct values, 0 to 3, so one Integer can be compared against each to tell the cases
    ''' apart.
    ''' </summary>
    Public Const NONE As Integer = 0
    Public Const OVX As Integer = 1
    Public Const OVP As Integer = 2
    Public Const OSA As Integer = 3
    Public PortNamesListSave As String()
    Public ConnectionManagerThread As Thread
    Public FileDownloadThread As Thread
#End Region

#Region "COM Port (Risky Code)"
    Public SafeBaseStream As Stream
#End Region

#Region "Tree View"
    ''' <summary>
    ''' A non-generic SortedList keeps its entries ordered by key and needs unique keys; adding a
    ''' duplicate key throws ArgumentException.
    ''' </summary>
    Public BatchPrintNodeList As SortedList
    Public RenameFromRightClickMenuFlag As Boolean
#End Region

#Region "Preview Module Declarations"
#End Region

#Region "Serial Port Unpublished Module (Controls the way things are sent out the port)"
    Public DebugPasswordCounter As Integer
#End Region

#Region "GraphHeaderVariables"

#End Region

    'These are popup marker objects
    Public Marker_Reflections As ImageObj()
    ''' <summary>
    ''' Each array holds ZedGraph ImageObj items, graph objects that draw an image at a position on
    ''' a pane, kept per kind so each group can be cleared or redrawn apart from the others.
    ''' </summary>
    Public Marker_Splices As ImageObj()
    Public Marker_Gains As ImageObj()
    Public Marker_Ends As ImageObj()
    Public Marker_Ghosts As ImageObj()

    Public AActive As Boolean

    Public PrimaryTrace As TraceFile

#Region "Trace variables"
    Public dBKmThreshold As Short
    Public ScaleFactor As Single

    Public SpliceSlopeAdjust As Single

    Public PassFailThreshSystemORL As Integer


    Public ScopeImageFromBitmap As Bitmap
#End Region

    Public PrintPageImages As Generic.List(Of Bitmap)

    ''' <summary>
    ''' Int16 fields top out at 32767, and Visual Basic checks integer overflow by default, so
    ''' counting past that throws OverflowException rather than wrapping.
    ''' </summary>
    Public oStringFormat As StringFormat
    Public nTotalWidth As Int16
    Public nRowPos As Int16
    Public NewPage As Boolean
    Public nPageNo As Int16

    ''' <summary>
    ''' Calls the Win32 keybd_event function to inject a key event into the input stream; with
    ''' VK_SNAPSHOT (44, the Print Screen virtual-key code) Windows copies the screen to the
    ''' clipboard.
    ''' </summary>
    Private Declare Sub keybd_event Lib "user32" (ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As Integer, ByVal dwExtraInfo As IntPtr)
    Const VK_SNAPSHOT As Int32 = 44

    Public RunScriptThread As Thread
    Public LastScriptPath As String

    Public LTSDumpFileName As String
    Public ScopeImages As PictureBox()

    ''' <summary>
    ''' CurveItem is the ZedGraph base type for plotted curves, so this field can reference any
    ''' curve kind on the graph.
    ''' </summary>
    Public MyCurveForAnalysis As CurveItem

    ''' <summary>
    ''' Four distint UShort values, 0 to 3, for the kinds of event; Marker_Ghosts has no matching
    ''' constant here. Within this class, the EOF name hides the Visual Basic EOF file function.
    ''' </summary>
    Public Const REFLECTION As UShort = 0
    Public Const SPLICE As UShort = 1
    Public Const GAIN As UShort = 2
    Public Const EOF As UShort = 3
#End Region

#Region "Menu"


    'Connection status

    'AntiAliasing


#End Region
End Class
