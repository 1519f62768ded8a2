Imports System.Windows.Forms

Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents TabImageList As System.Windows.Forms.ImageList
    Friend WithEvents MainMenu As System.Windows.Forms.MenuStrip
    Friend WithEvents MainToolStrip As System.Windows.Forms.ToolStrip
    Friend WithEvents FolderBrowserDialog As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents TraceImageList As System.Windows.Forms.ImageList
    Public WithEvents ScrollTimer As System.Windows.Forms.Timer
    Public WithEvents ScrollTimer2 As System.Windows.Forms.Timer
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents MainLoadTimer As System.Windows.Forms.Timer
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents FileListContextMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents RefreshToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ConnectionManagerTimer As System.Windows.Forms.Timer
    Friend WithEvents FileSystemWatcher As System.IO.FileSystemWatcher
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents CutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RenameToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DeleteToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PasteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents LocateOnDiskToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PrintPreviewDialog1 As System.Windows.Forms.PrintPreviewDialog
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents StatsCollapseButton As System.Windows.Forms.PictureBox
    Friend WithEvents ToolTip_Connection As System.Windows.Forms.ToolTip
    Friend WithEvents TreeView1 As CodersLab.Windows.Controls.TreeView
    Friend WithEvents EventContextMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents AddEvent As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RemoveEvent As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ModifyEvent As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NewFolderToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents Process1 As System.Diagnostics.Process
    Friend WithEvents LTSContextMenuStrip As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents LTS_CM_AssociateWithTrace As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LTS_CM_Cancel As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Tab_Control As System.Windows.Forms.TabControl
    Friend WithEvents OTDR_Tab_Page As System.Windows.Forms.TabPage
    Friend WithEvents HScrollBar1 As System.Windows.Forms.HScrollBar

End Class
