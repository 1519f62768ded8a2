Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.EventContextMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.AddEvent = New System.Windows.Forms.ToolStripMenuItem
        Me.RemoveEvent = New System.Windows.Forms.ToolStripMenuItem
        Me.SetLaunch = New System.Windows.Forms.ToolStripMenuItem
        Me.SetReceive = New System.Windows.Forms.ToolStripMenuItem
        Me.ModifyEvent = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator
        Me.RefreshAnalysisToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.TabImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.MainMenu = New System.Windows.Forms.MenuStrip
        Me.MainToolStrip = New System.Windows.Forms.ToolStrip
        Me.FileListContextMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.NewFolderToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ViewScopeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ScopeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ViewLinkedLTSDataMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SelectLinkedLTSDataMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.CutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CopyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.PasteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.RenameToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DeleteToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.LocateOnDiskToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator
        Me.RefreshToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.TraceImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.FolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog
        Me.ScrollTimer = New System.Windows.Forms.Timer(Me.components)
        Me.ScrollTimer2 = New System.Windows.Forms.Timer(Me.components)
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar
        Me.MainLoadTimer = New System.Windows.Forms.Timer(Me.components)
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.SerialPort1 = New System.IO.Ports.SerialPort(Me.components)
        Me.ConnectionManagerTimer = New System.Windows.Forms.Timer(Me.components)
        Me.FileSystemWatcher = New System.IO.FileSystemWatcher
        Me.PrintPreviewDialog1 = New System.Windows.Forms.PrintPreviewDialog
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog
        Me.ToolTip_Connection = New System.Windows.Forms.ToolTip(Me.components)
        Me.TreeView1 = New CodersLab.Windows.Controls.TreeView
        Me.Process1 = New System.Diagnostics.Process
        Me.LTSContextMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.LTS_CM_AssociateWithTrace = New System.Windows.Forms.ToolStripMenuItem
        Me.LTS_CM_AssociateWithFile = New System.Windows.Forms.ToolStripMenuItem
        Me.LTS_CM_Cancel = New System.Windows.Forms.ToolStripMenuItem
        Me.LTS_Tab_Page = New System.Windows.Forms.TabPage
        Me.DataGridView1 = New System.Windows.Forms.DataGridView
        Me.c850 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.c1300 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.c1310 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.c1490 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.c1550 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.c1625 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.cComments = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.TLS_Tab_Page = New System.Windows.Forms.TabPage
        Me.SplitContainer7 = New System.Windows.Forms.SplitContainer
        Me.SplitContainer10 = New System.Windows.Forms.SplitContainer
        Me.TLS_AddToSub3_Button = New System.Windows.Forms.Button
        Me.TLS_AddToSub2_Button = New System.Windows.Forms.Button
        Me.TLS_RunScript_Button = New System.Windows.Forms.Button
        Me.TLS_AddToScript_Button = New System.Windows.Forms.Button
        Me.TLS_SelectCommand_Label = New System.Windows.Forms.Label
        Me.TLS_History_Label = New System.Windows.Forms.Label
        Me.TLS_AddToSub1_Button = New System.Windows.Forms.Button
        Me.TLS_CommandHistory_ListBox = New System.Windows.Forms.ListBox
        Me.TLS_Command_ComboBox = New System.Windows.Forms.ComboBox
        Me.TLS_Parameter4_Label = New System.Windows.Forms.Label
        Me.TLS_Parameter4_TextBox = New System.Windows.Forms.TextBox
        Me.TLS_Parameter1_TextBox = New System.Windows.Forms.TextBox
        Me.TLS_Parameter1_Label = New System.Windows.Forms.Label
        Me.TLS_Parameter2_Label = New System.Windows.Forms.Label
        Me.TLS_Parameter3_TextBox = New System.Windows.Forms.TextBox
        Me.TLS_Parameter2_TextBox = New System.Windows.Forms.TextBox
        Me.TLS_Parameter3_Label = New System.Windows.Forms.Label
        Me.TLS_Script_TextBox = New System.Windows.Forms.TextBox
        Me.TLS_Script_Label = New System.Windows.Forms.Label
        Me.SplitContainer8 = New System.Windows.Forms.SplitContainer
        Me.SplitContainer9 = New System.Windows.Forms.SplitContainer
        Me.TLS_Sub1_TextBox = New System.Windows.Forms.TextBox
        Me.TLS_Sub2_TextBox = New System.Windows.Forms.TextBox
        Me.TLS_Sub3_TextBox = New System.Windows.Forms.TextBox
        Me.OSA_Tab_Page = New System.Windows.Forms.TabPage
        Me.SplitContainer5 = New System.Windows.Forms.SplitContainer
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.OSA_Graph = New ZedGraph.ZedGraphControl
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.StatsExpanded = New System.Windows.Forms.DataGridView
        Me.SplitContainer6 = New System.Windows.Forms.SplitContainer
        Me.StatsExpandButton = New System.Windows.Forms.PictureBox
        Me.ScreenshotPictureBox = New System.Windows.Forms.PictureBox
        Me.Stats = New System.Windows.Forms.DataGridView
        Me.Table = New System.Windows.Forms.DataGridView
        Me.OTDR_Tab_Page = New System.Windows.Forms.TabPage
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer
        Me.SplitContainer11 = New System.Windows.Forms.SplitContainer
        Me.OTDR_Graph = New ZedGraph.ZedGraphControl
        Me.VScrollBar1 = New System.Windows.Forms.VScrollBar
        Me.HScrollBar1 = New System.Windows.Forms.HScrollBar
        Me.PictureBox_Schematic = New System.Windows.Forms.PictureBox
        Me.SplitContainer3 = New System.Windows.Forms.SplitContainer
        Me.PreviewImage = New System.Windows.Forms.PictureBox
        Me.OTDR_Map = New ZedGraph.ZedGraphControl
        Me.SplitContainer4 = New System.Windows.Forms.SplitContainer
        Me.EventList = New System.Windows.Forms.ListView
        Me.ColumnHeader5 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader6 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader3 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader4 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader_dBPerDist = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader8 = New System.Windows.Forms.ColumnHeader
        Me.PassFailColumn = New System.Windows.Forms.ColumnHeader
        Me.ImageListRed = New System.Windows.Forms.ImageList(Me.components)
        Me.LinkListEmpty = New System.Windows.Forms.ListView
        Me.Column1 = New System.Windows.Forms.ColumnHeader
        Me.LinkList = New System.Windows.Forms.ListView
        Me.ColumnNumber = New System.Windows.Forms.ColumnHeader
        Me.ColumnPF = New System.Windows.Forms.ColumnHeader
        Me.ColumnDistance = New System.Windows.Forms.ColumnHeader
        Me.ColumnSplice = New System.Windows.Forms.ColumnHeader
        Me.Column2pt = New System.Windows.Forms.ColumnHeader
        Me.ColumnDBperKM = New System.Windows.Forms.ColumnHeader
        Me.ColumnType = New System.Windows.Forms.ColumnHeader
        Me.ScopeImage = New System.Windows.Forms.PictureBox
        Me.Tab_Control = New System.Windows.Forms.TabControl
        Me.Scope_Tab_Page = New System.Windows.Forms.TabPage
        Me.FlowLayoutPanel_ScopeLocalFiles = New System.Windows.Forms.FlowLayoutPanel
        Me.StatsCollapseButton = New System.Windows.Forms.PictureBox
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer
        Me.SerialPort2 = New System.IO.Ports.SerialPort(Me.components)
        Me.ScopeConnectionCheckTimer = New System.Windows.Forms.Timer(Me.components)
        Me.FolderBrowserDialog_ScopeSave = New System.Windows.Forms.FolderBrowserDialog
        Me.PrintDialog1 = New System.Windows.Forms.PrintDialog
        Me.ImageListGreen = New System.Windows.Forms.ImageList(Me.components)
        Me.EventContextMenu.SuspendLayout()
        Me.FileListContextMenu.SuspendLayout()
        CType(Me.FileSystemWatcher, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.LTSContextMenuStrip.SuspendLayout()
        Me.LTS_Tab_Page.SuspendLayout()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TLS_Tab_Page.SuspendLayout()
        Me.SplitContainer7.Panel1.SuspendLayout()
        Me.SplitContainer7.Panel2.SuspendLayout()
        Me.SplitContainer7.SuspendLayout()
        Me.SplitContainer10.Panel1.SuspendLayout()
        Me.SplitContainer10.Panel2.SuspendLayout()
        Me.SplitContainer10.SuspendLayout()
        Me.SplitContainer8.Panel1.SuspendLayout()
        Me.SplitContainer8.Panel2.SuspendLayout()
        Me.SplitContainer8.SuspendLayout()
        Me.SplitContainer9.Panel1.SuspendLayout()
        Me.SplitContainer9.Panel2.SuspendLayout()
        Me.SplitContainer9.SuspendLayout()
        Me.OSA_Tab_Page.SuspendLayout()
        Me.SplitContainer5.Panel1.SuspendLayout()
        Me.SplitContainer5.Panel2.SuspendLayout()
        Me.SplitContainer5.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        CType(Me.StatsExpanded, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer6.Panel1.SuspendLayout()
        Me.SplitContainer6.Panel2.SuspendLayout()
        Me.SplitContainer6.SuspendLayout()
        CType(Me.StatsExpandButton, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ScreenshotPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Stats, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Table, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.OTDR_Tab_Page.SuspendLayout()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        Me.SplitContainer11.Panel1.SuspendLayout()
        Me.SplitContainer11.Panel2.SuspendLayout()
        Me.SplitContainer11.SuspendLayout()
        CType(Me.PictureBox_Schematic, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer3.Panel1.SuspendLayout()
        Me.SplitContainer3.Panel2.SuspendLayout()
        Me.SplitContainer3.SuspendLayout()
        CType(Me.PreviewImage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer4.Panel1.SuspendLayout()
        Me.SplitContainer4.Panel2.SuspendLayout()
        Me.SplitContainer4.SuspendLayout()
        CType(Me.ScopeImage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Tab_Control.SuspendLayout()
        Me.Scope_Tab_Page.SuspendLayout()
        CType(Me.StatsCollapseButton, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'EventContextMenu
        '
        Me.EventContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AddEvent, Me.RemoveEvent, Me.SetLaunch, Me.SetReceive, Me.ModifyEvent, Me.ToolStripSeparator4, Me.RefreshAnalysisToolStripMenuItem})
        Me.EventContextMenu.Name = "EventContextMenu"
        Me.EventContextMenu.Size = New System.Drawing.Size(160, 142)
        '
        'AddEvent
        '
        Me.AddEvent.Name = "AddEvent"
        Me.AddEvent.Size = New System.Drawing.Size(159, 22)
        Me.AddEvent.Text = "Add Event"
        Me.AddEvent.ToolTipText = "Add an event to the event list"
        '
        'RemoveEvent
        '
        Me.RemoveEvent.Name = "RemoveEvent"
        Me.RemoveEvent.Size = New System.Drawing.Size(159, 22)
        Me.RemoveEvent.Text = "Remove Event"
        Me.RemoveEvent.ToolTipText = "Remove an event from the event list"
        '
        'SetLaunch
        '
        Me.SetLaunch.Name = "SetLaunch"
        Me.SetLaunch.Size = New System.Drawing.Size(159, 22)
        Me.SetLaunch.Text = "Set Launch"
        '
        'SetReceive
        '
        Me.SetReceive.Name = "SetReceive"
        Me.SetReceive.Size = New System.Drawing.Size(159, 22)
        Me.SetReceive.Text = "Set Receive"
        '
        'ModifyEvent
        '
        Me.ModifyEvent.Name = "ModifyEvent"
        Me.ModifyEvent.Size = New System.Drawing.Size(159, 22)
        Me.ModifyEvent.Text = "Modify Event"
        Me.ModifyEvent.ToolTipText = "Modify the position and/or type of this event"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(156, 6)
        '
        'RefreshAnalysisToolStripMenuItem
        '
        Me.RefreshAnalysisToolStripMenuItem.Name = "RefreshAnalysisToolStripMenuItem"
        Me.RefreshAnalysisToolStripMenuItem.Size = New System.Drawing.Size(159, 22)
        Me.RefreshAnalysisToolStripMenuItem.Text = "Refresh Analysis"
        '
        'TabImageList
        '
        Me.TabImageList.ImageStream = CType(resources.GetObject("TabImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.TabImageList.TransparentColor = System.Drawing.Color.Transparent
        Me.TabImageList.Images.SetKeyName(0, "TLS.png")
        '
        'MainMenu
        '
        Me.MainMenu.Location = New System.Drawing.Point(0, 0)
        Me.MainMenu.Name = "MainMenu"
        Me.MainMenu.Size = New System.Drawing.Size(1008, 24)
        Me.MainMenu.TabIndex = 1
        Me.MainMenu.Text = "MenuStrip1"
        '
        'MainToolStrip
        '
        Me.MainToolStrip.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.MainToolStrip.Location = New System.Drawing.Point(0, 24)
        Me.MainToolStrip.Name = "MainToolStrip"
        Me.MainToolStrip.Padding = New System.Windows.Forms.Padding(0)
        Me.MainToolStrip.Size = New System.Drawing.Size(1008, 25)
        Me.MainToolStrip.Stretch = True
        Me.MainToolStrip.TabIndex = 2
        Me.MainToolStrip.Text = "ToolStrip1"
        '
        'FileListContextMenu
        '
        Me.FileListContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NewFolderToolStripMenuItem, Me.ViewScopeToolStripMenuItem, Me.ScopeToolStripMenuItem, Me.ViewLinkedLTSDataMenuItem, Me.SelectLinkedLTSDataMenuItem, Me.ToolStripSeparator1, Me.CutToolStripMenuItem, Me.CopyToolStripMenuItem, Me.PasteToolStripMenuItem, Me.ToolStripSeparator2, Me.RenameToolStripMenuItem, Me.DeleteToolStripMenuItem1, Me.LocateOnDiskToolStripMenuItem, Me.ToolStripSeparator3, Me.RefreshToolStripMenuItem})
        Me.FileListContextMenu.Name = "FileListContextMenu"
        Me.FileListContextMenu.Size = New System.Drawing.Size(215, 286)
        '
        'NewFolderToolStripMenuItem
        '
        Me.NewFolderToolStripMenuItem.Name = "NewFolderToolStripMenuItem"
        Me.NewFolderToolStripMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.NewFolderToolStripMenuItem.Text = "New Folder"
        '
        'ViewScopeToolStripMenuItem
        '
        Me.ViewScopeToolStripMenuItem.Name = "ViewScopeToolStripMenuItem"
        Me.ViewScopeToolStripMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.ViewScopeToolStripMenuItem.Text = "View Linked Scope Image"
        '
        'ScopeToolStripMenuItem
        '
        Me.ScopeToolStripMenuItem.Name = "ScopeToolStripMenuItem"
        Me.ScopeToolStripMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.ScopeToolStripMenuItem.Text = "Select Linked Scope Image"
        Me.ScopeToolStripMenuItem.Visible = False
        '
        'ViewLinkedLTSDataMenuItem
        '
        Me.ViewLinkedLTSDataMenuItem.Name = "ViewLinkedLTSDataMenuItem"
        Me.ViewLinkedLTSDataMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.ViewLinkedLTSDataMenuItem.Text = "View Linked LTS Data"
        '
        'SelectLinkedLTSDataMenuItem
        '
        Me.SelectLinkedLTSDataMenuItem.Name = "SelectLinkedLTSDataMenuItem"
        Me.SelectLinkedLTSDataMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.SelectLinkedLTSDataMenuItem.Text = "Select Linked LTS Data"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(211, 6)
        '
        'CutToolStripMenuItem
        '
        Me.CutToolStripMenuItem.Name = "CutToolStripMenuItem"
        Me.CutToolStripMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.CutToolStripMenuItem.Text = "Cut"
        '
        'CopyToolStripMenuItem
        '
        Me.CopyToolStripMenuItem.Name = "CopyToolStripMenuItem"
        Me.CopyToolStripMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.CopyToolStripMenuItem.Text = "Copy"
        '
        'PasteToolStripMenuItem
        '
        Me.PasteToolStripMenuItem.Enabled = False
        Me.PasteToolStripMenuItem.Name = "PasteToolStripMenuItem"
        Me.PasteToolStripMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.PasteToolStripMenuItem.Text = "Paste"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(211, 6)
        '
        'RenameToolStripMenuItem
        '
        Me.RenameToolStripMenuItem.Name = "RenameToolStripMenuItem"
        Me.RenameToolStripMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.RenameToolStripMenuItem.Text = "Rename"
        '
        'DeleteToolStripMenuItem1
        '
        Me.DeleteToolStripMenuItem1.Name = "DeleteToolStripMenuItem1"
        Me.DeleteToolStripMenuItem1.Size = New System.Drawing.Size(214, 22)
        Me.DeleteToolStripMenuItem1.Text = "Delete"
        '
        'LocateOnDiskToolStripMenuItem
        '
        Me.LocateOnDiskToolStripMenuItem.Name = "LocateOnDiskToolStripMenuItem"
        Me.LocateOnDiskToolStripMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.LocateOnDiskToolStripMenuItem.Text = "Locate on Disk"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(211, 6)
        '
        'RefreshToolStripMenuItem
        '
        Me.RefreshToolStripMenuItem.Name = "RefreshToolStripMenuItem"
        Me.RefreshToolStripMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.RefreshToolStripMenuItem.Text = "Refresh File List"
        '
        'TraceImageList
        '
        Me.TraceImageList.ImageStream = CType(resources.GetObject("TraceImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.TraceImageList.TransparentColor = System.Drawing.Color.Transparent
        Me.TraceImageList.Images.SetKeyName(0, "Trace1.bmp")
        Me.TraceImageList.Images.SetKeyName(1, "Trace2.bmp")
        Me.TraceImageList.Images.SetKeyName(2, "Trace3.bmp")
        Me.TraceImageList.Images.SetKeyName(3, "Trace4.bmp")
        Me.TraceImageList.Images.SetKeyName(4, "Trace5.bmp")
        Me.TraceImageList.Images.SetKeyName(5, "Trace1P.bmp")
        Me.TraceImageList.Images.SetKeyName(6, "Trace2P.bmp")
        Me.TraceImageList.Images.SetKeyName(7, "Trace3P.bmp")
        Me.TraceImageList.Images.SetKeyName(8, "Trace4P.bmp")
        Me.TraceImageList.Images.SetKeyName(9, "Trace5P.bmp")
        Me.TraceImageList.Images.SetKeyName(10, "Folder.bmp")
        Me.TraceImageList.Images.SetKeyName(11, "FolderOpen.bmp")
        Me.TraceImageList.Images.SetKeyName(12, "Unselected.bmp")
        Me.TraceImageList.Images.SetKeyName(13, "ScopeIcon.bmp")
        Me.TraceImageList.Images.SetKeyName(14, "LTSIcon.bmp")
        '
        'ScrollTimer
        '
        Me.ScrollTimer.Interval = 1
        '
        'ScrollTimer2
        '
        Me.ScrollTimer2.Interval = 1
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ProgressBar1.Location = New System.Drawing.Point(0, 645)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(202, 25)
        Me.ProgressBar1.Step = 1
        Me.ProgressBar1.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.ProgressBar1.TabIndex = 6
        '
        'MainLoadTimer
        '
        Me.MainLoadTimer.Interval = 1000
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "*.tls"
        '
        'SerialPort1
        '
        Me.SerialPort1.BaudRate = 230400
        Me.SerialPort1.ReadBufferSize = 10000000
        '
        'ConnectionManagerTimer
        '
        Me.ConnectionManagerTimer.Interval = 10
        '
        'FileSystemWatcher
        '
        Me.FileSystemWatcher.EnableRaisingEvents = True
        Me.FileSystemWatcher.IncludeSubdirectories = True
        Me.FileSystemWatcher.NotifyFilter = CType((((System.IO.NotifyFilters.FileName Or System.IO.NotifyFilters.DirectoryName) _
                    Or System.IO.NotifyFilters.LastWrite) _
                    Or System.IO.NotifyFilters.CreationTime), System.IO.NotifyFilters)
        Me.FileSystemWatcher.SynchronizingObject = Me
        '
        'PrintPreviewDialog1
        '
        Me.PrintPreviewDialog1.AutoScrollMargin = New System.Drawing.Size(0, 0)
        Me.PrintPreviewDialog1.AutoScrollMinSize = New System.Drawing.Size(0, 0)
        Me.PrintPreviewDialog1.ClientSize = New System.Drawing.Size(400, 300)
        Me.PrintPreviewDialog1.Enabled = True
        Me.PrintPreviewDialog1.Icon = CType(resources.GetObject("PrintPreviewDialog1.Icon"), System.Drawing.Icon)
        Me.PrintPreviewDialog1.Name = "PrintPreviewDialog1"
        Me.PrintPreviewDialog1.UseAntiAlias = True
        Me.PrintPreviewDialog1.Visible = False
        '
        'ToolTip_Connection
        '
        Me.ToolTip_Connection.ShowAlways = True
        Me.ToolTip_Connection.UseAnimation = False
        Me.ToolTip_Connection.UseFading = False
        '
        'TreeView1
        '
        Me.TreeView1.AllowDrop = True
        Me.TreeView1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TreeView1.ContextMenuStrip = Me.FileListContextMenu
        Me.TreeView1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TreeView1.ImageIndex = 0
        Me.TreeView1.ImageList = Me.TraceImageList
        Me.TreeView1.Indent = 19
        Me.TreeView1.Location = New System.Drawing.Point(0, 0)
        Me.TreeView1.Name = "TreeView1"
        Me.TreeView1.SelectedImageIndex = 0
        Me.TreeView1.SelectionBackColor = System.Drawing.SystemColors.HotTrack
        Me.TreeView1.SelectionMode = CodersLab.Windows.Controls.TreeViewSelectionMode.MultiSelectSameRootBranch
        Me.TreeView1.ShowNodeToolTips = True
        Me.TreeView1.Size = New System.Drawing.Size(202, 670)
        Me.TreeView1.TabIndex = 19
        Me.TreeView1.TabStop = False
        '
        'Process1
        '
        Me.Process1.StartInfo.Domain = ""
        Me.Process1.StartInfo.LoadUserProfile = False
        Me.Process1.StartInfo.Password = Nothing
        Me.Process1.StartInfo.StandardErrorEncoding = Nothing
        Me.Process1.StartInfo.StandardOutputEncoding = Nothing
        Me.Process1.StartInfo.UserName = ""
        Me.Process1.SynchronizingObject = Me
        '
        'LTSContextMenuStrip
        '
        Me.LTSContextMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LTS_CM_AssociateWithTrace, Me.LTS_CM_AssociateWithFile, Me.LTS_CM_Cancel})
        Me.LTSContextMenuStrip.Name = "LTSContextMenuStrip"
        Me.LTSContextMenuStrip.Size = New System.Drawing.Size(239, 70)
        '
        'LTS_CM_AssociateWithTrace
        '
        Me.LTS_CM_AssociateWithTrace.Name = "LTS_CM_AssociateWithTrace"
        Me.LTS_CM_AssociateWithTrace.Size = New System.Drawing.Size(238, 22)
        Me.LTS_CM_AssociateWithTrace.Text = "Associate With Primary Trace"
        '
        'LTS_CM_AssociateWithFile
        '
        Me.LTS_CM_AssociateWithFile.Name = "LTS_CM_AssociateWithFile"
        Me.LTS_CM_AssociateWithFile.Size = New System.Drawing.Size(238, 22)
        Me.LTS_CM_AssociateWithFile.Text = "Associate With Other Trace File"
        '
        'LTS_CM_Cancel
        '
        Me.LTS_CM_Cancel.Name = "LTS_CM_Cancel"
        Me.LTS_CM_Cancel.Size = New System.Drawing.Size(238, 22)
        Me.LTS_CM_Cancel.Text = "Cancel"
        '
        'LTS_Tab_Page
        '
        Me.LTS_Tab_Page.BackColor = System.Drawing.Color.Transparent
        Me.LTS_Tab_Page.Controls.Add(Me.DataGridView1)
        Me.LTS_Tab_Page.Location = New System.Drawing.Point(4, 24)
        Me.LTS_Tab_Page.Name = "LTS_Tab_Page"
        Me.LTS_Tab_Page.Size = New System.Drawing.Size(781, 642)
        Me.LTS_Tab_Page.TabIndex = 3
        Me.LTS_Tab_Page.Text = "Loss Test Set"
        Me.LTS_Tab_Page.UseVisualStyleBackColor = True
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToDeleteRows = False
        Me.DataGridView1.AllowUserToResizeRows = False
        Me.DataGridView1.BackgroundColor = System.Drawing.SystemColors.ButtonFace
        Me.DataGridView1.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.Disable
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.c850, Me.c1300, Me.c1310, Me.c1490, Me.c1550, Me.c1625, Me.cComments})
        Me.DataGridView1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataGridView1.Location = New System.Drawing.Point(0, 0)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.RowHeadersWidth = 65
        Me.DataGridView1.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.DataGridView1.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.DataGridView1.ShowCellToolTips = False
        Me.DataGridView1.ShowEditingIcon = False
        Me.DataGridView1.Size = New System.Drawing.Size(781, 642)
        Me.DataGridView1.TabIndex = 0
        '
        'c850
        '
        Me.c850.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.c850.HeaderText = "850"
        Me.c850.Name = "c850"
        Me.c850.ReadOnly = True
        Me.c850.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.c850.Width = 75
        '
        'c1300
        '
        Me.c1300.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.c1300.HeaderText = "1300"
        Me.c1300.Name = "c1300"
        Me.c1300.ReadOnly = True
        Me.c1300.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.c1300.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.c1300.Width = 75
        '
        'c1310
        '
        Me.c1310.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.c1310.HeaderText = "1310"
        Me.c1310.Name = "c1310"
        Me.c1310.ReadOnly = True
        Me.c1310.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.c1310.Width = 75
        '
        'c1490
        '
        Me.c1490.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.c1490.HeaderText = "1490"
        Me.c1490.Name = "c1490"
        Me.c1490.ReadOnly = True
        Me.c1490.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.c1490.Width = 75
        '
        'c1550
        '
        Me.c1550.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.c1550.HeaderText = "1550"
        Me.c1550.Name = "c1550"
        Me.c1550.ReadOnly = True
        Me.c1550.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.c1550.Width = 75
        '
        'c1625
        '
        Me.c1625.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.c1625.HeaderText = "1625"
        Me.c1625.Name = "c1625"
        Me.c1625.ReadOnly = True
        Me.c1625.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.c1625.Width = 75
        '
        'cComments
        '
        Me.cComments.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.cComments.HeaderText = "Comments"
        Me.cComments.Name = "cComments"
        Me.cComments.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'TLS_Tab_Page
        '
        Me.TLS_Tab_Page.BackColor = System.Drawing.Color.Transparent
        Me.TLS_Tab_Page.Controls.Add(Me.SplitContainer7)
        Me.TLS_Tab_Page.ImageIndex = 0
        Me.TLS_Tab_Page.Location = New System.Drawing.Point(4, 24)
        Me.TLS_Tab_Page.Name = "TLS_Tab_Page"
        Me.TLS_Tab_Page.Size = New System.Drawing.Size(781, 642)
        Me.TLS_Tab_Page.TabIndex = 2
        Me.TLS_Tab_Page.Text = "Tunable Laser Source"
        Me.TLS_Tab_Page.UseVisualStyleBackColor = True
        '
        'SplitContainer7
        '
        Me.SplitContainer7.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SplitContainer7.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer7.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer7.Name = "SplitContainer7"
        '
        'SplitContainer7.Panel1
        '
        Me.SplitContainer7.Panel1.Controls.Add(Me.SplitContainer10)
        Me.SplitContainer7.Panel1.Controls.Add(Me.TLS_Script_Label)
        Me.SplitContainer7.Panel1MinSize = 0
        '
        'SplitContainer7.Panel2
        '
        Me.SplitContainer7.Panel2.Controls.Add(Me.SplitContainer8)
        Me.SplitContainer7.Panel2MinSize = 0
        Me.SplitContainer7.Size = New System.Drawing.Size(781, 642)
        Me.SplitContainer7.SplitterDistance = 504
        Me.SplitContainer7.TabIndex = 22
        '
        'SplitContainer10
        '
        Me.SplitContainer10.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SplitContainer10.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer10.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer10.Name = "SplitContainer10"
        '
        'SplitContainer10.Panel1
        '
        Me.SplitContainer10.Panel1.BackColor = System.Drawing.SystemColors.Control
        Me.SplitContainer10.Panel1.Controls.Add(Me.TLS_AddToSub3_Button)
        Me.SplitContainer10.Panel1.Controls.Add(Me.TLS_AddToSub2_Button)
        Me.SplitContainer10.Panel1.Controls.Add(Me.TLS_RunScript_Button)
        Me.SplitContainer10.Panel1.Controls.Add(Me.TLS_AddToScript_Button)
        Me.SplitContainer10.Panel1.Controls.Add(Me.TLS_SelectCommand_Label)
        Me.SplitContainer10.Panel1.Controls.Add(Me.TLS_History_Label)
        Me.SplitContainer10.Panel1.Controls.Add(Me.TLS_AddToSub1_Button)
        Me.SplitContainer10.Panel1.Controls.Add(Me.TLS_CommandHistory_ListBox)
        Me.SplitContainer10.Panel1.Controls.Add(Me.TLS_Command_ComboBox)
        Me.SplitContainer10.Panel1.Controls.Add(Me.TLS_Parameter4_Label)
        Me.SplitContainer10.Panel1.Controls.Add(Me.TLS_Parameter4_TextBox)
        Me.SplitContainer10.Panel1.Controls.Add(Me.TLS_Parameter1_TextBox)
        Me.SplitContainer10.Panel1.Controls.Add(Me.TLS_Parameter1_Label)
        Me.SplitContainer10.Panel1.Controls.Add(Me.TLS_Parameter2_Label)
        Me.SplitContainer10.Panel1.Controls.Add(Me.TLS_Parameter3_TextBox)
        Me.SplitContainer10.Panel1.Controls.Add(Me.TLS_Parameter2_TextBox)
        Me.SplitContainer10.Panel1.Controls.Add(Me.TLS_Parameter3_Label)
        Me.SplitContainer10.Panel1MinSize = 0
        '
        'SplitContainer10.Panel2
        '
        Me.SplitContainer10.Panel2.Controls.Add(Me.TLS_Script_TextBox)
        Me.SplitContainer10.Panel2MinSize = 0
        Me.SplitContainer10.Size = New System.Drawing.Size(504, 642)
        Me.SplitContainer10.SplitterDistance = 224
        Me.SplitContainer10.TabIndex = 20
        '
        'TLS_AddToSub3_Button
        '
        Me.TLS_AddToSub3_Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TLS_AddToSub3_Button.Enabled = False
        Me.TLS_AddToSub3_Button.Location = New System.Drawing.Point(138, 287)
        Me.TLS_AddToSub3_Button.Name = "TLS_AddToSub3_Button"
        Me.TLS_AddToSub3_Button.Size = New System.Drawing.Size(62, 23)
        Me.TLS_AddToSub3_Button.TabIndex = 21
        Me.TLS_AddToSub3_Button.Text = "Sub 3"
        Me.TLS_AddToSub3_Button.UseVisualStyleBackColor = True
        '
        'TLS_AddToSub2_Button
        '
        Me.TLS_AddToSub2_Button.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TLS_AddToSub2_Button.Enabled = False
        Me.TLS_AddToSub2_Button.Location = New System.Drawing.Point(82, 287)
        Me.TLS_AddToSub2_Button.Name = "TLS_AddToSub2_Button"
        Me.TLS_AddToSub2_Button.Size = New System.Drawing.Size(54, 23)
        Me.TLS_AddToSub2_Button.TabIndex = 20
        Me.TLS_AddToSub2_Button.Text = "Sub 2"
        Me.TLS_AddToSub2_Button.UseVisualStyleBackColor = True
        '
        'TLS_RunScript_Button
        '
        Me.TLS_RunScript_Button.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TLS_RunScript_Button.Location = New System.Drawing.Point(17, 575)
        Me.TLS_RunScript_Button.Name = "TLS_RunScript_Button"
        Me.TLS_RunScript_Button.Size = New System.Drawing.Size(184, 39)
        Me.TLS_RunScript_Button.TabIndex = 9
        Me.TLS_RunScript_Button.Text = "Run Script"
        Me.TLS_RunScript_Button.UseVisualStyleBackColor = True
        '
        'TLS_AddToScript_Button
        '
        Me.TLS_AddToScript_Button.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TLS_AddToScript_Button.Enabled = False
        Me.TLS_AddToScript_Button.Location = New System.Drawing.Point(17, 258)
        Me.TLS_AddToScript_Button.Name = "TLS_AddToScript_Button"
        Me.TLS_AddToScript_Button.Size = New System.Drawing.Size(183, 23)
        Me.TLS_AddToScript_Button.TabIndex = 8
        Me.TLS_AddToScript_Button.Text = "Add to Script"
        Me.TLS_AddToScript_Button.UseVisualStyleBackColor = True
        '
        'TLS_SelectCommand_Label
        '
        Me.TLS_SelectCommand_Label.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TLS_SelectCommand_Label.AutoSize = True
        Me.TLS_SelectCommand_Label.Location = New System.Drawing.Point(17, 20)
        Me.TLS_SelectCommand_Label.Name = "TLS_SelectCommand_Label"
        Me.TLS_SelectCommand_Label.Size = New System.Drawing.Size(87, 13)
        Me.TLS_SelectCommand_Label.TabIndex = 1
        Me.TLS_SelectCommand_Label.Text = "Select Command"
        '
        'TLS_History_Label
        '
        Me.TLS_History_Label.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TLS_History_Label.AutoSize = True
        Me.TLS_History_Label.Location = New System.Drawing.Point(17, 324)
        Me.TLS_History_Label.Name = "TLS_History_Label"
        Me.TLS_History_Label.Size = New System.Drawing.Size(89, 13)
        Me.TLS_History_Label.TabIndex = 7
        Me.TLS_History_Label.Text = "Command History"
        '
        'TLS_AddToSub1_Button
        '
        Me.TLS_AddToSub1_Button.Enabled = False
        Me.TLS_AddToSub1_Button.Location = New System.Drawing.Point(17, 287)
        Me.TLS_AddToSub1_Button.Name = "TLS_AddToSub1_Button"
        Me.TLS_AddToSub1_Button.Size = New System.Drawing.Size(63, 23)
        Me.TLS_AddToSub1_Button.TabIndex = 19
        Me.TLS_AddToSub1_Button.Text = "Sub 1"
        Me.TLS_AddToSub1_Button.UseVisualStyleBackColor = True
        '
        'TLS_CommandHistory_ListBox
        '
        Me.TLS_CommandHistory_ListBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TLS_CommandHistory_ListBox.Location = New System.Drawing.Point(17, 342)
        Me.TLS_CommandHistory_ListBox.Name = "TLS_CommandHistory_ListBox"
        Me.TLS_CommandHistory_ListBox.Size = New System.Drawing.Size(184, 199)
        Me.TLS_CommandHistory_ListBox.TabIndex = 10
        '
        'TLS_Command_ComboBox
        '
        Me.TLS_Command_ComboBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TLS_Command_ComboBox.DropDownHeight = 300
        Me.TLS_Command_ComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.TLS_Command_ComboBox.FormattingEnabled = True
        Me.TLS_Command_ComboBox.IntegralHeight = False
        Me.TLS_Command_ComboBox.Items.AddRange(New Object() {"Set Beginning", "Set End", "Set Current", "Set Power Level", "Set Dwell Time", "Next Channel", "Previous Channel", "Enable Laser", "Disable Laser", "Start AutoScan", "Setup And Fire Once", "Wait", "Run Script", "Run Sub 1", "Run Sub 2", "Run Sub 3"})
        Me.TLS_Command_ComboBox.Location = New System.Drawing.Point(17, 39)
        Me.TLS_Command_ComboBox.Name = "TLS_Command_ComboBox"
        Me.TLS_Command_ComboBox.Size = New System.Drawing.Size(184, 21)
        Me.TLS_Command_ComboBox.TabIndex = 0
        '
        'TLS_Parameter4_Label
        '
        Me.TLS_Parameter4_Label.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TLS_Parameter4_Label.AutoSize = True
        Me.TLS_Parameter4_Label.Location = New System.Drawing.Point(17, 205)
        Me.TLS_Parameter4_Label.Name = "TLS_Parameter4_Label"
        Me.TLS_Parameter4_Label.Size = New System.Drawing.Size(90, 13)
        Me.TLS_Parameter4_Label.TabIndex = 3
        Me.TLS_Parameter4_Label.Text = "Parameter 4: N/A"
        '
        'TLS_Parameter4_TextBox
        '
        Me.TLS_Parameter4_TextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TLS_Parameter4_TextBox.Enabled = False
        Me.TLS_Parameter4_TextBox.Location = New System.Drawing.Point(17, 221)
        Me.TLS_Parameter4_TextBox.Name = "TLS_Parameter4_TextBox"
        Me.TLS_Parameter4_TextBox.Size = New System.Drawing.Size(184, 20)
        Me.TLS_Parameter4_TextBox.TabIndex = 2
        '
        'TLS_Parameter1_TextBox
        '
        Me.TLS_Parameter1_TextBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TLS_Parameter1_TextBox.Enabled = False
        Me.TLS_Parameter1_TextBox.Location = New System.Drawing.Point(17, 101)
        Me.TLS_Parameter1_TextBox.Name = "TLS_Parameter1_TextBox"
        Me.TLS_Parameter1_TextBox.Size = New System.Drawing.Size(184, 20)
        Me.TLS_Parameter1_TextBox.TabIndex = 2
        '
        'TLS_Parameter1_Label
        '
        Me.TLS_Parameter1_Label.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TLS_Parameter1_Label.AutoSize = True
        Me.TLS_Parameter1_Label.Location = New System.Drawing.Point(17, 85)
        Me.TLS_Parameter1_Label.Name = "TLS_Parameter1_Label"
        Me.TLS_Parameter1_Label.Size = New System.Drawing.Size(90, 13)
        Me.TLS_Parameter1_Label.TabIndex = 3
        Me.TLS_Parameter1_Label.Text = "Parameter 1: N/A"
        '
        'TLS_Parameter2_Label
        '
        Me.TLS_Parameter2_Label.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TLS_Parameter2_Label.AutoSize = True
        Me.TLS_Parameter2_Label.Location = New System.Drawing.Point(17, 124)
        Me.TLS_Parameter2_Label.Name = "TLS_Parameter2_Label"
        Me.TLS_Parameter2_Label.Size = New System.Drawing.Size(90, 13)
        Me.TLS_Parameter2_Label.TabIndex = 3
        Me.TLS_Parameter2_Label.Text = "Parameter 2: N/A"
        '
        'TLS_Parameter3_TextBox
        '
        Me.TLS_Parameter3_TextBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TLS_Parameter3_TextBox.Enabled = False
        Me.TLS_Parameter3_TextBox.Location = New System.Drawing.Point(17, 179)
        Me.TLS_Parameter3_TextBox.Name = "TLS_Parameter3_TextBox"
        Me.TLS_Parameter3_TextBox.Size = New System.Drawing.Size(184, 20)
        Me.TLS_Parameter3_TextBox.TabIndex = 2
        '
        'TLS_Parameter2_TextBox
        '
        Me.TLS_Parameter2_TextBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TLS_Parameter2_TextBox.Enabled = False
        Me.TLS_Parameter2_TextBox.Location = New System.Drawing.Point(17, 140)
        Me.TLS_Parameter2_TextBox.Name = "TLS_Parameter2_TextBox"
        Me.TLS_Parameter2_TextBox.Size = New System.Drawing.Size(184, 20)
        Me.TLS_Parameter2_TextBox.TabIndex = 2
        '
        'TLS_Parameter3_Label
        '
        Me.TLS_Parameter3_Label.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TLS_Parameter3_Label.AutoSize = True
        Me.TLS_Parameter3_Label.Location = New System.Drawing.Point(17, 163)
        Me.TLS_Parameter3_Label.Name = "TLS_Parameter3_Label"
        Me.TLS_Parameter3_Label.Size = New System.Drawing.Size(90, 13)
        Me.TLS_Parameter3_Label.TabIndex = 3
        Me.TLS_Parameter3_Label.Text = "Parameter 3: N/A"
        '
        'TLS_Script_TextBox
        '
        Me.TLS_Script_TextBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TLS_Script_TextBox.Location = New System.Drawing.Point(0, 0)
        Me.TLS_Script_TextBox.Multiline = True
        Me.TLS_Script_TextBox.Name = "TLS_Script_TextBox"
        Me.TLS_Script_TextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TLS_Script_TextBox.Size = New System.Drawing.Size(272, 638)
        Me.TLS_Script_TextBox.TabIndex = 4
        '
        'TLS_Script_Label
        '
        Me.TLS_Script_Label.AutoSize = True
        Me.TLS_Script_Label.Location = New System.Drawing.Point(344, 169)
        Me.TLS_Script_Label.Name = "TLS_Script_Label"
        Me.TLS_Script_Label.Size = New System.Drawing.Size(34, 13)
        Me.TLS_Script_Label.TabIndex = 5
        Me.TLS_Script_Label.Text = "Script"
        '
        'SplitContainer8
        '
        Me.SplitContainer8.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SplitContainer8.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer8.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer8.Name = "SplitContainer8"
        Me.SplitContainer8.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer8.Panel1
        '
        Me.SplitContainer8.Panel1.Controls.Add(Me.SplitContainer9)
        Me.SplitContainer8.Panel1MinSize = 0
        '
        'SplitContainer8.Panel2
        '
        Me.SplitContainer8.Panel2.Controls.Add(Me.TLS_Sub3_TextBox)
        Me.SplitContainer8.Panel2MinSize = 0
        Me.SplitContainer8.Size = New System.Drawing.Size(273, 642)
        Me.SplitContainer8.SplitterDistance = 430
        Me.SplitContainer8.TabIndex = 19
        '
        'SplitContainer9
        '
        Me.SplitContainer9.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SplitContainer9.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer9.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer9.Name = "SplitContainer9"
        Me.SplitContainer9.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer9.Panel1
        '
        Me.SplitContainer9.Panel1.Controls.Add(Me.TLS_Sub1_TextBox)
        Me.SplitContainer9.Panel1MinSize = 0
        '
        'SplitContainer9.Panel2
        '
        Me.SplitContainer9.Panel2.Controls.Add(Me.TLS_Sub2_TextBox)
        Me.SplitContainer9.Panel2MinSize = 0
        Me.SplitContainer9.Size = New System.Drawing.Size(273, 430)
        Me.SplitContainer9.SplitterDistance = 193
        Me.SplitContainer9.TabIndex = 18
        '
        'TLS_Sub1_TextBox
        '
        Me.TLS_Sub1_TextBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TLS_Sub1_TextBox.Location = New System.Drawing.Point(0, 0)
        Me.TLS_Sub1_TextBox.Multiline = True
        Me.TLS_Sub1_TextBox.Name = "TLS_Sub1_TextBox"
        Me.TLS_Sub1_TextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TLS_Sub1_TextBox.Size = New System.Drawing.Size(269, 189)
        Me.TLS_Sub1_TextBox.TabIndex = 11
        '
        'TLS_Sub2_TextBox
        '
        Me.TLS_Sub2_TextBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TLS_Sub2_TextBox.Location = New System.Drawing.Point(0, 0)
        Me.TLS_Sub2_TextBox.Multiline = True
        Me.TLS_Sub2_TextBox.Name = "TLS_Sub2_TextBox"
        Me.TLS_Sub2_TextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TLS_Sub2_TextBox.Size = New System.Drawing.Size(269, 229)
        Me.TLS_Sub2_TextBox.TabIndex = 15
        '
        'TLS_Sub3_TextBox
        '
        Me.TLS_Sub3_TextBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TLS_Sub3_TextBox.Location = New System.Drawing.Point(0, 0)
        Me.TLS_Sub3_TextBox.Multiline = True
        Me.TLS_Sub3_TextBox.Name = "TLS_Sub3_TextBox"
        Me.TLS_Sub3_TextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TLS_Sub3_TextBox.Size = New System.Drawing.Size(269, 204)
        Me.TLS_Sub3_TextBox.TabIndex = 16
        '
        'OSA_Tab_Page
        '
        Me.OSA_Tab_Page.BackColor = System.Drawing.Color.Transparent
        Me.OSA_Tab_Page.Controls.Add(Me.SplitContainer5)
        Me.OSA_Tab_Page.Location = New System.Drawing.Point(4, 24)
        Me.OSA_Tab_Page.Name = "OSA_Tab_Page"
        Me.OSA_Tab_Page.Padding = New System.Windows.Forms.Padding(3)
        Me.OSA_Tab_Page.Size = New System.Drawing.Size(781, 642)
        Me.OSA_Tab_Page.TabIndex = 1
        Me.OSA_Tab_Page.Text = "Optical Spectrum Analyzer"
        Me.OSA_Tab_Page.UseVisualStyleBackColor = True
        '
        'SplitContainer5
        '
        Me.SplitContainer5.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SplitContainer5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer5.Location = New System.Drawing.Point(3, 3)
        Me.SplitContainer5.Name = "SplitContainer5"
        Me.SplitContainer5.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer5.Panel1
        '
        Me.SplitContainer5.Panel1.Controls.Add(Me.TabControl1)
        Me.SplitContainer5.Panel1MinSize = 0
        '
        'SplitContainer5.Panel2
        '
        Me.SplitContainer5.Panel2.Controls.Add(Me.SplitContainer6)
        Me.SplitContainer5.Panel2MinSize = 0
        Me.SplitContainer5.Size = New System.Drawing.Size(775, 636)
        Me.SplitContainer5.SplitterDistance = 430
        Me.SplitContainer5.TabIndex = 21
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControl1.Location = New System.Drawing.Point(0, 0)
        Me.TabControl1.Multiline = True
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(771, 426)
        Me.TabControl1.TabIndex = 21
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.OSA_Graph)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(763, 400)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Bar Graph"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'OSA_Graph
        '
        Me.OSA_Graph.Cursor = System.Windows.Forms.Cursors.Default
        Me.OSA_Graph.Dock = System.Windows.Forms.DockStyle.Fill
        Me.OSA_Graph.IsEnableHPan = False
        Me.OSA_Graph.IsEnableHZoom = False
        Me.OSA_Graph.IsEnableVPan = False
        Me.OSA_Graph.IsEnableVZoom = False
        Me.OSA_Graph.Location = New System.Drawing.Point(3, 3)
        Me.OSA_Graph.Name = "OSA_Graph"
        Me.OSA_Graph.ScrollGrace = 0
        Me.OSA_Graph.ScrollMaxX = 0
        Me.OSA_Graph.ScrollMaxY = 0
        Me.OSA_Graph.ScrollMaxY2 = 0
        Me.OSA_Graph.ScrollMinX = 0
        Me.OSA_Graph.ScrollMinY = 0
        Me.OSA_Graph.ScrollMinY2 = 0
        Me.OSA_Graph.Size = New System.Drawing.Size(757, 394)
        Me.OSA_Graph.TabIndex = 0
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.StatsExpanded)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(763, 400)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Table Data"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'StatsExpanded
        '
        Me.StatsExpanded.AllowUserToAddRows = False
        Me.StatsExpanded.AllowUserToDeleteRows = False
        Me.StatsExpanded.AllowUserToResizeRows = False
        Me.StatsExpanded.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.StatsExpanded.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        Me.StatsExpanded.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        Me.StatsExpanded.ColumnHeadersHeight = 18
        Me.StatsExpanded.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.StatsExpanded.Dock = System.Windows.Forms.DockStyle.Fill
        Me.StatsExpanded.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.StatsExpanded.EnableHeadersVisualStyles = False
        Me.StatsExpanded.Location = New System.Drawing.Point(3, 3)
        Me.StatsExpanded.Name = "StatsExpanded"
        Me.StatsExpanded.ReadOnly = True
        Me.StatsExpanded.RowHeadersVisible = False
        Me.StatsExpanded.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.StatsExpanded.RowTemplate.DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.StatsExpanded.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.StatsExpanded.ShowCellErrors = False
        Me.StatsExpanded.ShowCellToolTips = False
        Me.StatsExpanded.ShowEditingIcon = False
        Me.StatsExpanded.ShowRowErrors = False
        Me.StatsExpanded.Size = New System.Drawing.Size(757, 394)
        Me.StatsExpanded.TabIndex = 20
        '
        'SplitContainer6
        '
        Me.SplitContainer6.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SplitContainer6.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer6.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer6.Name = "SplitContainer6"
        '
        'SplitContainer6.Panel1
        '
        Me.SplitContainer6.Panel1.Controls.Add(Me.StatsExpandButton)
        Me.SplitContainer6.Panel1.Controls.Add(Me.ScreenshotPictureBox)
        Me.SplitContainer6.Panel1.Controls.Add(Me.Stats)
        Me.SplitContainer6.Panel1MinSize = 0
        '
        'SplitContainer6.Panel2
        '
        Me.SplitContainer6.Panel2.Controls.Add(Me.Table)
        Me.SplitContainer6.Panel2MinSize = 0
        Me.SplitContainer6.Size = New System.Drawing.Size(775, 202)
        Me.SplitContainer6.SplitterDistance = 199
        Me.SplitContainer6.TabIndex = 10
        '
        'StatsExpandButton
        '
        Me.StatsExpandButton.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.StatsExpandButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.StatsExpandButton.ErrorImage = Nothing
        Me.StatsExpandButton.Image = CType(resources.GetObject("StatsExpandButton.Image"), System.Drawing.Image)
        Me.StatsExpandButton.InitialImage = Nothing
        Me.StatsExpandButton.Location = New System.Drawing.Point(88, 86)
        Me.StatsExpandButton.Name = "StatsExpandButton"
        Me.StatsExpandButton.Size = New System.Drawing.Size(15, 15)
        Me.StatsExpandButton.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.StatsExpandButton.TabIndex = 17
        Me.StatsExpandButton.TabStop = False
        Me.StatsExpandButton.Visible = False
        '
        'ScreenshotPictureBox
        '
        Me.ScreenshotPictureBox.Location = New System.Drawing.Point(3, 236)
        Me.ScreenshotPictureBox.Name = "ScreenshotPictureBox"
        Me.ScreenshotPictureBox.Size = New System.Drawing.Size(100, 50)
        Me.ScreenshotPictureBox.TabIndex = 19
        Me.ScreenshotPictureBox.TabStop = False
        Me.ScreenshotPictureBox.Visible = False
        '
        'Stats
        '
        Me.Stats.AllowUserToAddRows = False
        Me.Stats.AllowUserToDeleteRows = False
        Me.Stats.AllowUserToResizeColumns = False
        Me.Stats.AllowUserToResizeRows = False
        Me.Stats.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        Me.Stats.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[None]
        Me.Stats.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.Stats.ColumnHeadersVisible = False
        Me.Stats.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Stats.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.Stats.Enabled = False
        Me.Stats.EnableHeadersVisualStyles = False
        Me.Stats.Location = New System.Drawing.Point(0, 0)
        Me.Stats.Name = "Stats"
        Me.Stats.ReadOnly = True
        Me.Stats.RowHeadersVisible = False
        Me.Stats.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.Stats.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.Stats.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.Stats.ShowCellErrors = False
        Me.Stats.ShowCellToolTips = False
        Me.Stats.ShowEditingIcon = False
        Me.Stats.ShowRowErrors = False
        Me.Stats.Size = New System.Drawing.Size(195, 198)
        Me.Stats.TabIndex = 10
        '
        'Table
        '
        Me.Table.AllowUserToAddRows = False
        Me.Table.AllowUserToDeleteRows = False
        Me.Table.AllowUserToResizeColumns = False
        Me.Table.AllowUserToResizeRows = False
        Me.Table.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        Me.Table.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[None]
        Me.Table.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.Table.ColumnHeadersVisible = False
        Me.Table.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Table.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.Table.EnableHeadersVisualStyles = False
        Me.Table.Location = New System.Drawing.Point(0, 0)
        Me.Table.Name = "Table"
        Me.Table.ReadOnly = True
        Me.Table.RowHeadersVisible = False
        Me.Table.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.Table.RowTemplate.DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.Table.RowTemplate.Height = 16
        Me.Table.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.Table.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.Table.ShowCellErrors = False
        Me.Table.ShowCellToolTips = False
        Me.Table.ShowEditingIcon = False
        Me.Table.ShowRowErrors = False
        Me.Table.Size = New System.Drawing.Size(568, 198)
        Me.Table.TabIndex = 9
        '
        'OTDR_Tab_Page
        '
        Me.OTDR_Tab_Page.BackColor = System.Drawing.Color.Transparent
        Me.OTDR_Tab_Page.Controls.Add(Me.SplitContainer2)
        Me.OTDR_Tab_Page.Location = New System.Drawing.Point(4, 24)
        Me.OTDR_Tab_Page.Margin = New System.Windows.Forms.Padding(0)
        Me.OTDR_Tab_Page.Name = "OTDR_Tab_Page"
        Me.OTDR_Tab_Page.Size = New System.Drawing.Size(781, 642)
        Me.OTDR_Tab_Page.TabIndex = 0
        Me.OTDR_Tab_Page.Text = "Optical Time Domain Reflectometer"
        Me.OTDR_Tab_Page.UseVisualStyleBackColor = True
        '
        'SplitContainer2
        '
        Me.SplitContainer2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer2.Name = "SplitContainer2"
        Me.SplitContainer2.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.SplitContainer11)
        Me.SplitContainer2.Panel1MinSize = 0
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.SplitContainer3)
        Me.SplitContainer2.Panel2MinSize = 0
        Me.SplitContainer2.Size = New System.Drawing.Size(781, 642)
        Me.SplitContainer2.SplitterDistance = 481
        Me.SplitContainer2.TabIndex = 50
        Me.SplitContainer2.TabStop = False
        '
        'SplitContainer11
        '
        Me.SplitContainer11.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SplitContainer11.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer11.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer11.Name = "SplitContainer11"
        Me.SplitContainer11.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer11.Panel1
        '
        Me.SplitContainer11.Panel1.Controls.Add(Me.OTDR_Graph)
        Me.SplitContainer11.Panel1.Controls.Add(Me.VScrollBar1)
        Me.SplitContainer11.Panel1.Controls.Add(Me.HScrollBar1)
        Me.SplitContainer11.Panel1MinSize = 0
        '
        'SplitContainer11.Panel2
        '
        Me.SplitContainer11.Panel2.AutoScroll = True
        Me.SplitContainer11.Panel2.BackColor = System.Drawing.Color.White
        Me.SplitContainer11.Panel2.Controls.Add(Me.PictureBox_Schematic)
        Me.SplitContainer11.Panel2MinSize = 0
        Me.SplitContainer11.Size = New System.Drawing.Size(781, 481)
        Me.SplitContainer11.SplitterDistance = 332
        Me.SplitContainer11.TabIndex = 0
        Me.SplitContainer11.TabStop = False
        '
        'OTDR_Graph
        '
        Me.OTDR_Graph.AllowDrop = True
        Me.OTDR_Graph.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.OTDR_Graph.Cursor = System.Windows.Forms.Cursors.Cross
        Me.OTDR_Graph.Dock = System.Windows.Forms.DockStyle.Fill
        Me.OTDR_Graph.IsEnableHPan = False
        Me.OTDR_Graph.IsEnableHZoom = False
        Me.OTDR_Graph.IsEnableVPan = False
        Me.OTDR_Graph.IsEnableVZoom = False
        Me.OTDR_Graph.Location = New System.Drawing.Point(0, 0)
        Me.OTDR_Graph.Margin = New System.Windows.Forms.Padding(0)
        Me.OTDR_Graph.Name = "OTDR_Graph"
        Me.OTDR_Graph.PanButtons2 = System.Windows.Forms.MouseButtons.None
        Me.OTDR_Graph.PanModifierKeys = System.Windows.Forms.Keys.None
        Me.OTDR_Graph.ScrollGrace = 0
        Me.OTDR_Graph.ScrollMaxX = 0
        Me.OTDR_Graph.ScrollMaxY = 0
        Me.OTDR_Graph.ScrollMaxY2 = 0
        Me.OTDR_Graph.ScrollMinX = 0
        Me.OTDR_Graph.ScrollMinY = 0
        Me.OTDR_Graph.ScrollMinY2 = 0
        Me.OTDR_Graph.Size = New System.Drawing.Size(759, 310)
        Me.OTDR_Graph.TabIndex = 1
        Me.OTDR_Graph.TabStop = False
        '
        'VScrollBar1
        '
        Me.VScrollBar1.Dock = System.Windows.Forms.DockStyle.Right
        Me.VScrollBar1.Location = New System.Drawing.Point(759, 0)
        Me.VScrollBar1.Maximum = 1009
        Me.VScrollBar1.Minimum = 10
        Me.VScrollBar1.Name = "VScrollBar1"
        Me.VScrollBar1.Size = New System.Drawing.Size(18, 310)
        Me.VScrollBar1.TabIndex = 47
        Me.VScrollBar1.Value = 10
        '
        'HScrollBar1
        '
        Me.HScrollBar1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.HScrollBar1.Location = New System.Drawing.Point(0, 310)
        Me.HScrollBar1.Maximum = 4064
        Me.HScrollBar1.Name = "HScrollBar1"
        Me.HScrollBar1.Size = New System.Drawing.Size(777, 18)
        Me.HScrollBar1.TabIndex = 48
        '
        'PictureBox_Schematic
        '
        Me.PictureBox_Schematic.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.PictureBox_Schematic.Dock = System.Windows.Forms.DockStyle.Left
        Me.PictureBox_Schematic.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox_Schematic.Name = "PictureBox_Schematic"
        Me.PictureBox_Schematic.Size = New System.Drawing.Size(771, 141)
        Me.PictureBox_Schematic.TabIndex = 0
        Me.PictureBox_Schematic.TabStop = False
        '
        'SplitContainer3
        '
        Me.SplitContainer3.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SplitContainer3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer3.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer3.Name = "SplitContainer3"
        '
        'SplitContainer3.Panel1
        '
        Me.SplitContainer3.Panel1.Controls.Add(Me.PreviewImage)
        Me.SplitContainer3.Panel1.Controls.Add(Me.OTDR_Map)
        Me.SplitContainer3.Panel1MinSize = 0
        '
        'SplitContainer3.Panel2
        '
        Me.SplitContainer3.Panel2.Controls.Add(Me.SplitContainer4)
        Me.SplitContainer3.Panel2MinSize = 0
        Me.SplitContainer3.Size = New System.Drawing.Size(781, 157)
        Me.SplitContainer3.SplitterDistance = 187
        Me.SplitContainer3.TabIndex = 50
        Me.SplitContainer3.TabStop = False
        '
        'PreviewImage
        '
        Me.PreviewImage.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.PreviewImage.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PreviewImage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PreviewImage.Location = New System.Drawing.Point(0, 0)
        Me.PreviewImage.Name = "PreviewImage"
        Me.PreviewImage.Size = New System.Drawing.Size(183, 153)
        Me.PreviewImage.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PreviewImage.TabIndex = 20
        Me.PreviewImage.TabStop = False
        '
        'OTDR_Map
        '
        Me.OTDR_Map.Dock = System.Windows.Forms.DockStyle.Fill
        Me.OTDR_Map.IsEnableHPan = False
        Me.OTDR_Map.IsEnableHZoom = False
        Me.OTDR_Map.IsEnableVPan = False
        Me.OTDR_Map.IsEnableVZoom = False
        Me.OTDR_Map.Location = New System.Drawing.Point(0, 0)
        Me.OTDR_Map.Name = "OTDR_Map"
        Me.OTDR_Map.PanButtons2 = System.Windows.Forms.MouseButtons.None
        Me.OTDR_Map.PanModifierKeys = System.Windows.Forms.Keys.None
        Me.OTDR_Map.ScrollGrace = 0
        Me.OTDR_Map.ScrollMaxX = 0
        Me.OTDR_Map.ScrollMaxY = 0
        Me.OTDR_Map.ScrollMaxY2 = 0
        Me.OTDR_Map.ScrollMinX = 0
        Me.OTDR_Map.ScrollMinY = 0
        Me.OTDR_Map.ScrollMinY2 = 0
        Me.OTDR_Map.Size = New System.Drawing.Size(183, 153)
        Me.OTDR_Map.TabIndex = 6
        Me.OTDR_Map.TabStop = False
        '
        'SplitContainer4
        '
        Me.SplitContainer4.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SplitContainer4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer4.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer4.Name = "SplitContainer4"
        '
        'SplitContainer4.Panel1
        '
        Me.SplitContainer4.Panel1.Controls.Add(Me.EventList)
        Me.SplitContainer4.Panel1.Controls.Add(Me.LinkListEmpty)
        Me.SplitContainer4.Panel1.Controls.Add(Me.LinkList)
        Me.SplitContainer4.Panel1MinSize = 0
        '
        'SplitContainer4.Panel2
        '
        Me.SplitContainer4.Panel2.Controls.Add(Me.ScopeImage)
        Me.SplitContainer4.Panel2MinSize = 0
        Me.SplitContainer4.Size = New System.Drawing.Size(590, 157)
        Me.SplitContainer4.SplitterDistance = 396
        Me.SplitContainer4.TabIndex = 0
        Me.SplitContainer4.TabStop = False
        '
        'EventList
        '
        Me.EventList.Activation = System.Windows.Forms.ItemActivation.OneClick
        Me.EventList.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.EventList.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader5, Me.ColumnHeader6, Me.ColumnHeader3, Me.ColumnHeader4, Me.ColumnHeader_dBPerDist, Me.ColumnHeader8, Me.PassFailColumn})
        Me.EventList.ContextMenuStrip = Me.EventContextMenu
        Me.EventList.Cursor = System.Windows.Forms.Cursors.Hand
        Me.EventList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.EventList.FullRowSelect = True
        Me.EventList.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.EventList.LargeImageList = Me.ImageListRed
        Me.EventList.Location = New System.Drawing.Point(0, 0)
        Me.EventList.MultiSelect = False
        Me.EventList.Name = "EventList"
        Me.EventList.Size = New System.Drawing.Size(392, 135)
        Me.EventList.SmallImageList = Me.ImageListRed
        Me.EventList.TabIndex = 46
        Me.EventList.TabStop = False
        Me.EventList.UseCompatibleStateImageBehavior = False
        Me.EventList.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader5
        '
        Me.ColumnHeader5.Text = "Event #"
        Me.ColumnHeader5.Width = 55
        '
        'ColumnHeader6
        '
        Me.ColumnHeader6.DisplayIndex = 2
        Me.ColumnHeader6.Text = "Distance"
        Me.ColumnHeader6.Width = 65
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.DisplayIndex = 3
        Me.ColumnHeader3.Text = "Splice"
        Me.ColumnHeader3.Width = 55
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.DisplayIndex = 4
        Me.ColumnHeader4.Text = "2 Point"
        Me.ColumnHeader4.Width = 61
        '
        'ColumnHeader_dBPerDist
        '
        Me.ColumnHeader_dBPerDist.DisplayIndex = 5
        Me.ColumnHeader_dBPerDist.Text = "dB/Km"
        '
        'ColumnHeader8
        '
        Me.ColumnHeader8.DisplayIndex = 6
        Me.ColumnHeader8.Text = "Type"
        '
        'PassFailColumn
        '
        Me.PassFailColumn.DisplayIndex = 1
        Me.PassFailColumn.Text = "P/F"
        Me.PassFailColumn.Width = 35
        '
        'ImageListRed
        '
        Me.ImageListRed.ImageStream = CType(resources.GetObject("ImageListRed.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageListRed.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageListRed.Images.SetKeyName(0, "redref.bmp")
        Me.ImageListRed.Images.SetKeyName(1, "redsplice.bmp")
        Me.ImageListRed.Images.SetKeyName(2, "redgain.bmp")
        Me.ImageListRed.Images.SetKeyName(3, "redend.bmp")
        Me.ImageListRed.Images.SetKeyName(4, "redghost.bmp")
        Me.ImageListRed.Images.SetKeyName(5, "redmacro.bmp")
        '
        'LinkListEmpty
        '
        Me.LinkListEmpty.Activation = System.Windows.Forms.ItemActivation.OneClick
        Me.LinkListEmpty.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LinkListEmpty.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.Column1})
        Me.LinkListEmpty.FullRowSelect = True
        Me.LinkListEmpty.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.LinkListEmpty.Location = New System.Drawing.Point(0, 121)
        Me.LinkListEmpty.MultiSelect = False
        Me.LinkListEmpty.Name = "LinkListEmpty"
        Me.LinkListEmpty.Size = New System.Drawing.Size(389, 18)
        Me.LinkListEmpty.SmallImageList = Me.ImageListRed
        Me.LinkListEmpty.TabIndex = 50
        Me.LinkListEmpty.TabStop = False
        Me.LinkListEmpty.UseCompatibleStateImageBehavior = False
        Me.LinkListEmpty.View = System.Windows.Forms.View.Details
        Me.LinkListEmpty.Visible = False
        '
        'Column1
        '
        Me.Column1.Text = ""
        Me.Column1.Width = 390
        '
        'LinkList
        '
        Me.LinkList.Activation = System.Windows.Forms.ItemActivation.OneClick
        Me.LinkList.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LinkList.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnNumber, Me.ColumnPF, Me.ColumnDistance, Me.ColumnSplice, Me.Column2pt, Me.ColumnDBperKM, Me.ColumnType})
        Me.LinkList.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.LinkList.FullRowSelect = True
        Me.LinkList.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.LinkList.Location = New System.Drawing.Point(0, 135)
        Me.LinkList.MultiSelect = False
        Me.LinkList.Name = "LinkList"
        Me.LinkList.Size = New System.Drawing.Size(392, 18)
        Me.LinkList.SmallImageList = Me.ImageListRed
        Me.LinkList.TabIndex = 49
        Me.LinkList.TabStop = False
        Me.LinkList.UseCompatibleStateImageBehavior = False
        Me.LinkList.View = System.Windows.Forms.View.Details
        '
        'ColumnNumber
        '
        Me.ColumnNumber.Text = "Event #"
        Me.ColumnNumber.Width = 55
        '
        'ColumnPF
        '
        Me.ColumnPF.Text = "P/F"
        Me.ColumnPF.Width = 35
        '
        'ColumnDistance
        '
        Me.ColumnDistance.Text = "Distance"
        Me.ColumnDistance.Width = 65
        '
        'ColumnSplice
        '
        Me.ColumnSplice.Text = "Splice"
        Me.ColumnSplice.Width = 55
        '
        'Column2pt
        '
        Me.Column2pt.Text = "2 Point"
        Me.Column2pt.Width = 61
        '
        'ColumnDBperKM
        '
        Me.ColumnDBperKM.Text = "dB/Km"
        '
        'ColumnType
        '
        Me.ColumnType.Text = "Type"
        '
        'ScopeImage
        '
        Me.ScopeImage.BackColor = System.Drawing.Color.White
        Me.ScopeImage.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ScopeImage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ScopeImage.Location = New System.Drawing.Point(0, 0)
        Me.ScopeImage.Name = "ScopeImage"
        Me.ScopeImage.Size = New System.Drawing.Size(186, 153)
        Me.ScopeImage.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.ScopeImage.TabIndex = 5
        Me.ScopeImage.TabStop = False
        '
        'Tab_Control
        '
        Me.Tab_Control.AllowDrop = True
        Me.Tab_Control.Controls.Add(Me.OTDR_Tab_Page)
        Me.Tab_Control.Controls.Add(Me.OSA_Tab_Page)
        Me.Tab_Control.Controls.Add(Me.TLS_Tab_Page)
        Me.Tab_Control.Controls.Add(Me.LTS_Tab_Page)
        Me.Tab_Control.Controls.Add(Me.Scope_Tab_Page)
        Me.Tab_Control.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Tab_Control.HotTrack = True
        Me.Tab_Control.ItemSize = New System.Drawing.Size(185, 20)
        Me.Tab_Control.Location = New System.Drawing.Point(0, 0)
        Me.Tab_Control.Margin = New System.Windows.Forms.Padding(0)
        Me.Tab_Control.Name = "Tab_Control"
        Me.Tab_Control.Padding = New System.Drawing.Point(0, 0)
        Me.Tab_Control.SelectedIndex = 0
        Me.Tab_Control.Size = New System.Drawing.Size(789, 670)
        Me.Tab_Control.TabIndex = 0
        Me.Tab_Control.TabStop = False
        '
        'Scope_Tab_Page
        '
        Me.Scope_Tab_Page.Controls.Add(Me.FlowLayoutPanel_ScopeLocalFiles)
        Me.Scope_Tab_Page.Location = New System.Drawing.Point(4, 24)
        Me.Scope_Tab_Page.Name = "Scope_Tab_Page"
        Me.Scope_Tab_Page.Size = New System.Drawing.Size(781, 642)
        Me.Scope_Tab_Page.TabIndex = 4
        Me.Scope_Tab_Page.Text = "Video Scope"
        Me.Scope_Tab_Page.UseVisualStyleBackColor = True
        '
        'FlowLayoutPanel_ScopeLocalFiles
        '
        Me.FlowLayoutPanel_ScopeLocalFiles.AutoScroll = True
        Me.FlowLayoutPanel_ScopeLocalFiles.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlowLayoutPanel_ScopeLocalFiles.Location = New System.Drawing.Point(0, 0)
        Me.FlowLayoutPanel_ScopeLocalFiles.Name = "FlowLayoutPanel_ScopeLocalFiles"
        Me.FlowLayoutPanel_ScopeLocalFiles.Size = New System.Drawing.Size(781, 642)
        Me.FlowLayoutPanel_ScopeLocalFiles.TabIndex = 3
        '
        'StatsCollapseButton
        '
        Me.StatsCollapseButton.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.StatsCollapseButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.StatsCollapseButton.ErrorImage = Nothing
        Me.StatsCollapseButton.Image = CType(resources.GetObject("StatsCollapseButton.Image"), System.Drawing.Image)
        Me.StatsCollapseButton.InitialImage = Nothing
        Me.StatsCollapseButton.Location = New System.Drawing.Point(217, 53)
        Me.StatsCollapseButton.Name = "StatsCollapseButton"
        Me.StatsCollapseButton.Size = New System.Drawing.Size(19, 19)
        Me.StatsCollapseButton.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.StatsCollapseButton.TabIndex = 18
        Me.StatsCollapseButton.TabStop = False
        Me.StatsCollapseButton.Visible = False
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SplitContainer1.Location = New System.Drawing.Point(5, 53)
        Me.SplitContainer1.Margin = New System.Windows.Forms.Padding(5)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.ProgressBar1)
        Me.SplitContainer1.Panel1.Controls.Add(Me.TreeView1)
        Me.SplitContainer1.Panel1MinSize = 0
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.Tab_Control)
        Me.SplitContainer1.Panel2MinSize = 0
        Me.SplitContainer1.Size = New System.Drawing.Size(1003, 674)
        Me.SplitContainer1.SplitterDistance = 206
        Me.SplitContainer1.TabIndex = 20
        Me.SplitContainer1.TabStop = False
        '
        'SerialPort2
        '
        Me.SerialPort2.BaudRate = 115600
        Me.SerialPort2.ReadBufferSize = 8000000
        '
        'ScopeConnectionCheckTimer
        '
        Me.ScopeConnectionCheckTimer.Enabled = True
        Me.ScopeConnectionCheckTimer.Interval = 1000
        '
        'PrintDialog1
        '
        Me.PrintDialog1.UseEXDialog = True
        '
        'ImageListGreen
        '
        Me.ImageListGreen.ImageStream = CType(resources.GetObject("ImageListGreen.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageListGreen.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageListGreen.Images.SetKeyName(0, "greenref.bmp")
        Me.ImageListGreen.Images.SetKeyName(1, "greensplice.bmp")
        Me.ImageListGreen.Images.SetKeyName(2, "greengain.bmp")
        Me.ImageListGreen.Images.SetKeyName(3, "greenend.bmp")
        Me.ImageListGreen.Images.SetKeyName(4, "greenghost.bmp")
        Me.ImageListGreen.Images.SetKeyName(5, "greenmacro.bmp")
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(1008, 730)
        Me.Controls.Add(Me.StatsCollapseButton)
        Me.Controls.Add(Me.MainToolStrip)
        Me.Controls.Add(Me.MainMenu)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.DoubleBuffered = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(1920, 1200)
        Me.MinimumSize = New System.Drawing.Size(853, 606)
        Me.Name = "frmMain"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Fabrikam PriteNor™"
        Me.EventContextMenu.ResumeLayout(False)
        Me.FileListContextMenu.ResumeLayout(False)
        CType(Me.FileSystemWatcher, System.ComponentModel.ISupportInitialize).EndInit()
        Me.LTSContextMenuStrip.ResumeLayout(False)
        Me.LTS_Tab_Page.ResumeLayout(False)
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TLS_Tab_Page.ResumeLayout(False)
        Me.SplitContainer7.Panel1.ResumeLayout(False)
        Me.SplitContainer7.Panel1.PerformLayout()
        Me.SplitContainer7.Panel2.ResumeLayout(False)
        Me.SplitContainer7.ResumeLayout(False)
        Me.SplitContainer10.Panel1.ResumeLayout(False)
        Me.SplitContainer10.Panel1.PerformLayout()
        Me.SplitContainer10.Panel2.ResumeLayout(False)
        Me.SplitContainer10.Panel2.PerformLayout()
        Me.SplitContainer10.ResumeLayout(False)
        Me.SplitContainer8.Panel1.ResumeLayout(False)
        Me.SplitContainer8.Panel2.ResumeLayout(False)
        Me.SplitContainer8.Panel2.PerformLayout()
        Me.SplitContainer8.ResumeLayout(False)
        Me.SplitContainer9.Panel1.ResumeLayout(False)
        Me.SplitContainer9.Panel1.PerformLayout()
        Me.SplitContainer9.Panel2.ResumeLayout(False)
        Me.SplitContainer9.Panel2.PerformLayout()
        Me.SplitContainer9.ResumeLayout(False)
        Me.OSA_Tab_Page.ResumeLayout(False)
        Me.SplitContainer5.Panel1.ResumeLayout(False)
        Me.SplitContainer5.Panel2.ResumeLayout(False)
        Me.SplitContainer5.ResumeLayout(False)
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        CType(Me.StatsExpanded, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer6.Panel1.ResumeLayout(False)
        Me.SplitContainer6.Panel2.ResumeLayout(False)
        Me.SplitContainer6.ResumeLayout(False)
        CType(Me.StatsExpandButton, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ScreenshotPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Stats, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Table, System.ComponentModel.ISupportInitialize).EndInit()
        Me.OTDR_Tab_Page.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        Me.SplitContainer2.ResumeLayout(False)
        Me.SplitContainer11.Panel1.ResumeLayout(False)
        Me.SplitContainer11.Panel2.ResumeLayout(False)
        Me.SplitContainer11.ResumeLayout(False)
        CType(Me.PictureBox_Schematic, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer3.Panel1.ResumeLayout(False)
        Me.SplitContainer3.Panel2.ResumeLayout(False)
        Me.SplitContainer3.ResumeLayout(False)
        CType(Me.PreviewImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer4.Panel1.ResumeLayout(False)
        Me.SplitContainer4.Panel2.ResumeLayout(False)
        Me.SplitContainer4.ResumeLayout(False)
        CType(Me.ScopeImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Tab_Control.ResumeLayout(False)
        Me.Scope_Tab_Page.ResumeLayout(False)
        CType(Me.StatsCollapseButton, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
