' Declares the main form's print, tool and help menu items and toolbar buttons as WithEvents
' fields, so form handlers can bind to them through Handles clauses; each field stays Nothing
' until assigned.
Imports System.Data.OleDb
Imports System.IO.Ports
Imports ZedGraph

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Assigning a new object to a WithEvents field moves its Handles-bound handlers to that
    ''' object.
    ''' </summary>
    Public WithEvents Menu_File_Print As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents Menu_File_PrintPreview As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents Menu_File_PrintBatch As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents Menu_File_Exit As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents Menu_Tools_Download As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents Menu_Tools_SetDirectory As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents Menu_Tools_Connect As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents Menu_Help_Upload As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents Menu_Help_7000AFirmwareUpdate As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents Menu_Help_LoadResourceFiles As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents Menu_Help_About As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents Menu_Help_Update As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents TSB_Print As System.Windows.Forms.ToolStripButton
    Public WithEvents TSB_PrintPreview As System.Windows.Forms.ToolStripButton
    ''' <summary>
    ''' Typed as a menu item, unlike the toolbar buttons above, so it can hold its own drop-down
    ''' items.
    ''' </summary>
    Public WithEvents TSB_Zoom_2x As System.Windows.Forms.ToolStripMenuItem

End Class
