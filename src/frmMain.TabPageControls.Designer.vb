Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents VScrollBar1 As System.Windows.Forms.VScrollBar
    Friend WithEvents EventList As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader6 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader_dBPerDist As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader8 As System.Windows.Forms.ColumnHeader
    Friend WithEvents PassFailColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents OTDR_Graph As ZedGraph.ZedGraphControl
    Friend WithEvents OTDR_Map As ZedGraph.ZedGraphControl
    Friend WithEvents ScopeImage As System.Windows.Forms.PictureBox
    Friend WithEvents PreviewImage As System.Windows.Forms.PictureBox
    Friend WithEvents OSA_Tab_Page As System.Windows.Forms.TabPage
    Friend WithEvents ScreenshotPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents StatsExpandButton As System.Windows.Forms.PictureBox
    Friend WithEvents Stats As System.Windows.Forms.DataGridView
    Friend WithEvents Table As System.Windows.Forms.DataGridView
    Friend WithEvents OSA_Graph As ZedGraph.ZedGraphControl
    Friend WithEvents StatsExpanded As System.Windows.Forms.DataGridView
    Friend WithEvents TLS_Tab_Page As System.Windows.Forms.TabPage
    Friend WithEvents TLS_AddToSub3_Button As System.Windows.Forms.Button
    Friend WithEvents TLS_AddToSub2_Button As System.Windows.Forms.Button
    Friend WithEvents TLS_AddToSub1_Button As System.Windows.Forms.Button
    Friend WithEvents TLS_Sub3_TextBox As System.Windows.Forms.TextBox
    Friend WithEvents TLS_Sub2_TextBox As System.Windows.Forms.TextBox
    Friend WithEvents TLS_Sub1_TextBox As System.Windows.Forms.TextBox
    Friend WithEvents TLS_Script_TextBox As System.Windows.Forms.TextBox
    Friend WithEvents TLS_Parameter4_TextBox As System.Windows.Forms.TextBox
    Friend WithEvents TLS_Parameter3_TextBox As System.Windows.Forms.TextBox
    Friend WithEvents TLS_Parameter2_TextBox As System.Windows.Forms.TextBox
    Friend WithEvents TLS_Parameter1_TextBox As System.Windows.Forms.TextBox
    Friend WithEvents TLS_CommandHistory_ListBox As System.Windows.Forms.ListBox
    Friend WithEvents TLS_RunScript_Button As System.Windows.Forms.Button
    Friend WithEvents TLS_AddToScript_Button As System.Windows.Forms.Button
    Friend WithEvents TLS_History_Label As System.Windows.Forms.Label
    Friend WithEvents TLS_Script_Label As System.Windows.Forms.Label
    Friend WithEvents TLS_Parameter4_Label As System.Windows.Forms.Label
    Friend WithEvents TLS_Parameter2_Label As System.Windows.Forms.Label
    Friend WithEvents TLS_Parameter3_Label As System.Windows.Forms.Label
    Friend WithEvents TLS_Parameter1_Label As System.Windows.Forms.Label
    Friend WithEvents TLS_SelectCommand_Label As System.Windows.Forms.Label
    Friend WithEvents TLS_Command_ComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents LTS_Tab_Page As System.Windows.Forms.TabPage
End Class
