' Keeps the main window's menu bar, toolbar and tree view in step with the selected instrument
' tab, and sets up the shared toolbar items once at startup. InitializeMenus gives the items their
' captions, icons, margins and saved-setting states, then draws the OTDR menu and toolbar. After
' that, each tab selection runs Tab_Control_Click, which clears and redraws both bars through
' MenuBar_Update and ToolBar_Update and expands the tree node that matches the tab. Both update
' routines dispatch on SelectedIndex (0 OTDR, 1 OSA, 2 TLS, 3 LTS, 4 Scope) to per-instrument Draw
' routines, so the tab order and these branches must stay aligned. MenuBar_Update can also be
' called from the connection thread and moves itself onto the window's thread, while a switch to
' the page named Scope_Tab_Page also reloads local files.
Option Strict Off
Option Explicit On

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Form Initialization"

    ''' <summary>
    ''' Fires when any tab is selected.
    ''' </summary>
    ''' <param name="sender">Default .Net parameter. Not used.</param>
    ''' <param name="e">Default .Net parameter. Not used.</param>
    ''' <remarks>Holds actions that should all occur on a tab selection. Shifts the tree-view to the properly selected item as well.</remarks>
    Public Sub Tab_Control_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.TabControlEventArgs) Handles Tab_Control.Selected
        ' Layout is held off while both bars are rebuilt and the tree changes. Each way out below
        ' calls ResumeLayout, so any new early exit must do the same or the form stays suspended.
        Me.SuspendLayout()
        'Delete the current menuitems
        MenuBar_Update()
        'Delete the current toolstripitems
        ToolBar_Update()
        'Make the treeview expand/collapse work
        AllowExpandCollapseChange = True
        ' All three root nodes are collapsed first so that only the current tab's node can be left
        ' open, which means the tree must have at least three root nodes or these indexes throw.
        ' AllowExpandCollapseChange is True only while these programmatic changes are made.
        TreeView1.Nodes(0).Collapse(True)
        TreeView1.Nodes(1).Collapse(True)
        TreeView1.Nodes(2).Collapse(True)
        ' Tab index maps to node as 0 to node 0, 1 to node 1 and 3 to node 2. Tab 4 matches no
        ' branch, so for it every node stays collapsed and the shared ending below runs.
        If Tab_Control.SelectedIndex = 0 Then
            'Expand appropriate item
            TreeView1.Nodes(0).Expand()
        ElseIf Tab_Control.SelectedIndex = 1 Then
            TreeView1.Nodes(1).Expand()
        ElseIf Tab_Control.SelectedIndex = 2 Then
            ' Tab 2 has no tree node of its own. It leaves with all nodes collapsed and skips the
            ' shared ending, so it lowers the flag and resumes layout itself.
            AllowExpandCollapseChange = False
            Me.ResumeLayout()
            Exit Sub
        ElseIf Tab_Control.SelectedIndex = 3 Then
            ' The tab at index 3 takes the third node because tab 2 has none.
            TreeView1.Nodes(2).Expand()
        End If
        ' The flag is lowered on this normal path as well, so it is True only while this method is
        ' running.
        AllowExpandCollapseChange = False
        Me.ResumeLayout()
    End Sub
    ''' <summary>
    ''' Event handler for when a new tab is selected in the tab control
    ''' </summary>
    Private Sub Tab_Control_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Tab_Control.SelectedIndexChanged
        ' The page is matched by its Name rather than its index, so reordering tabs leaves this
        ' working but renaming the page would not. Local files are reloaded each time the
        ' selection moves to this page.
        If Tab_Control.SelectedTab.Name = "Scope_Tab_Page" Then
            'Load local files if user is switching to the scope
            Scope_LoadLocalFiles()
        End If
    End Sub

    ''' <summary>
    ''' Update the Menu bar
    ''' </summary>
    Sub MenuBar_Update()
        ' The connection thread calls this too; the menu is rebuilt on the window's thread (Mono).
        If InvokeRequired Then Invoke(New MethodInvoker(AddressOf MenuBar_Update)) : Exit Sub
        'Delete the current menuitems
        MainMenu.Items.Clear()
        'Draw New Ones
        If Tab_Control.SelectedIndex = 0 Then
            ' These branches mirror ToolBar_Update. An index outside 0 to 4 leaves the menu bar
            ' empty after the Clear above.
            OTDR_DrawMenuBar()
        ElseIf Tab_Control.SelectedIndex = 1 Then
            OSA_DrawMenuBar()
        ElseIf Tab_Control.SelectedIndex = 2 Then
            TLS_DrawMenuBar()
        ElseIf Tab_Control.SelectedIndex = 3 Then
            LTS_DrawMenuBar()
        ElseIf Tab_Control.SelectedIndex = 4 Then
            Scope_DrawMenuBar()
        End If
    End Sub
    ''' <summary>
    ''' Updates the toolbar
    ''' </summary>
    Sub ToolBar_Update()
        'Delete the current toolstripitems
        ' Under Mono a text box taken off the strip still gets paint messages and fails without
        ' its ToolStrip (the OSA and LTS boxes), so hosted controls are hidden while off it.
        For Each Item As ToolStripItem In MainToolStrip.Items
            ' Only control-hosting items are touched, because plain buttons and labels need no
            ' hiding. This loop must run before Clear, since the removed hosts can no longer be
            ' reached through the collection afterwards.
            If TypeOf Item Is ToolStripControlHost Then CType(Item, ToolStripControlHost).Control.Visible = False
        Next
        ' The form's fields still reference the removed items, so the Draw routines can add the
        ' same instances back along with their current state.
        MainToolStrip.Items.Clear()

        'Draw New Ones
        If Tab_Control.SelectedIndex = 0 Then
            ' The index mapping is the same as in MenuBar_Update, and any other index leaves the
            ' strip empty.
            OTDR_DrawToolBar()
        ElseIf Tab_Control.SelectedIndex = 1 Then
            OSA_DrawToolBar()
        ElseIf Tab_Control.SelectedIndex = 2 Then
            TLS_DrawToolBar()
        ElseIf Tab_Control.SelectedIndex = 3 Then
            LTS_DrawToolBar()
        ElseIf Tab_Control.SelectedIndex = 4 Then
            Scope_DrawToolBar()
        End If
        ' Only hosts that the chosen Draw routine put back on the strip are shown again, while
        ' hosts that belong to other tabs stay hidden. For example, leaving the LTS tab hides
        ' TSB_LTS_JumpToTextBox, and it becomes visible again only when a Draw routine re-adds it.
        For Each Item As ToolStripItem In MainToolStrip.Items
            If TypeOf Item Is ToolStripControlHost Then CType(Item, ToolStripControlHost).Control.Visible = True
        Next
    End Sub
    ''' <summary>
    ''' Sets the menu text and initializes the control arrays.
    ''' </summary>
    Sub InitializeMenus()
        'Depending on the instrument...The menu is redrawn when a tab is clicked, etc.
        Dim Toolbar_Click_Button_Padding As Padding = New Padding(5, 0, 5, 2)
        ' Padding arguments are left, top, right, bottom, so the Open button gets 10 px on its
        ' left and none on its right.
        Dim Toolbar_Open_Button_Padding As Padding = New Padding(10, 0, 0, 2)
        Dim Toolbar_Connection_Status_Icon_Padding As Padding = New Padding(5, 0, 5, 2)

        'Set File menu
        Menu_File.Text = "File"
        ' Only captions are set here, and nothing in this method adds these menu items to
        ' MainMenu.
        Menu_File_Refresh.Text = "Refresh File List"
        Menu_File_Open.Text = "Set File Directory"
        Menu_File_ExportTelcordia.Text = "Export Telcordia"
        Menu_File_ExportBatch.Text = "Export Batch"
        Menu_File_Print.Text = "Print"
        Menu_File_PrintPreview.Text = "Print Preview"
        Menu_File_PrintBatch.Text = "Print Batch"
        Menu_File_Exit.Text = "Exit"

        'Set Tools menu
        Menu_Tools.Text = "Tools"
        Menu_Tools_Download.Text = "Download Files"
        Menu_Tools_SetDirectory.Text = "Set OTDR File Directory"
        Menu_Tools_Connect.Text = "Connect to Instrument"

        'Set Help menu
        Menu_Help.Text = "Help"
        Menu_Help_Upload.Text = "Upload Help File to Instrument"
        Menu_Help_7000AFirmwareUpdate.Text = "Firmware Upgrade"
        Menu_Help_LoadResourceFiles.Text = "Upload Resource Files"
        Menu_Help_About.Text = "About"
        Menu_Help_Update.Text = "Check For Updates"
        Menu_Help_Tutorial.Text = "Show Dynamic Help Window"

        'Set static toolstrip buttons
        TSB_Open.Margin = Toolbar_Open_Button_Padding
        TSB_Open.Image = My.Resources.FolderOpen
        ' Pixels of pure magenta (R255 G0 B255) in the icon are drawn transparent. The same key is
        ' given to every icon below.
        TSB_Open.ImageTransparentColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(255, Byte), Integer))
        TSB_Open.ToolTipText = "Select File Directory"

        TSB_Print.Image = My.Resources.Printer
        TSB_Print.ImageTransparentColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(255, Byte), Integer))
        TSB_Print.ToolTipText = "Print Report"

        TSB_PrintPreview.Image = My.Resources.PrintPreviewIcon
        TSB_PrintPreview.ImageTransparentColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(255, Byte), Integer))
        TSB_PrintPreview.ToolTipText = "Preview Print"

        TSB_Header.Image = My.Resources.HeaderIcon
        TSB_Header.ImageTransparentColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(255, Byte), Integer))
        TSB_Header.ToolTipText = "View/Edit Primary Trace Header"

        TSB_Connect.Image = My.Resources.ConnectIcon
        TSB_Connect.ImageTransparentColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(255, Byte), Integer))
        ' The starting tooltip text reflects the disconnected state shown by TSB_ConnectionStatus
        ' further down.
        TSB_Connect.ToolTipText = "Start VI: *Instrument not connected*"

        TSB_Download.Image = My.Resources.DownloadIcon
        TSB_Download.ImageTransparentColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(255, Byte), Integer))

        TSB_DownloadLTS.Image = My.Resources.LTSMemDump
        ' This call uses the four-argument ARGB overload with alpha 255, which gives the same
        ' opaque magenta key as the three-argument calls.
        TSB_DownloadLTS.ImageTransparentColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(255, Byte), Integer))
        TSB_DownloadLTS.ToolTipText = "Download LTS-1500 Files"

        TSB_Upload.Image = My.Resources.UploadIcon
        TSB_Upload.ImageTransparentColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(255, Byte), Integer))

        'Set IOR toolstrip button
        TSB_IOR.Margin = Toolbar_Click_Button_Padding
        TSB_IOR.Text = "IOR"
        TSB_IOR.Margin = (New Padding(2, 1, 0, 2))
        TSB_IOR_Box.Text = My.Settings.IORSave
        ' DropDownItems.Add appends without clearing, so each call of this method adds another
        ' caption and box. Running InitializeMenus more than once would list them again.
        TSB_IOR.DropDownItems.Add("Enter New Index of Refraction:")
        TSB_IOR.DropDownItems.Add(TSB_IOR_Box)
        TSB_IOR.ToolTipText = "Set Index of Refraction"

        'Set the loss mode button
        TSB_LossMode.Margin = Toolbar_Click_Button_Padding
        TSB_LossMode.Text = "Loss Mode"
        TSB_LossMode.ToolTipText = "Select which loss measurement mode to use."
        TSB_LossMode_Hide.Text = "2P ORL"
        TSB_LossMode_Splice.Text = "Avg. Splice"
        TSB_LossMode_LSA.Text = "LSA Splice"
        TSB_LossMode.DropDownItems.Add(TSB_LossMode_Hide)
        TSB_LossMode.DropDownItems.Add(TSB_LossMode_Splice)
        TSB_LossMode.DropDownItems.Add(TSB_LossMode_LSA)
        ' Only the exact strings "Hide", "Splice" or "LSA" check an item, compared
        ' case-sensitively under the default binary comparison. Any other stored value leaves all
        ' three items unchecked. The item named Hide carries the caption "2P ORL".
        If My.Settings.LossMode = "Hide" Then
            TSB_LossMode_Hide.CheckState = CheckState.Checked
        ElseIf My.Settings.LossMode = "Splice" Then
            TSB_LossMode_Splice.CheckState = CheckState.Checked
        ElseIf My.Settings.LossMode = "LSA" Then
            TSB_LossMode_LSA.CheckState = CheckState.Checked
        End If

        'Set the event sense button
        TSB_EventSense.Margin = Toolbar_Click_Button_Padding
        TSB_EventSense.Text = "Event Sensitivity"
        TSB_EventSense.ToolTipText = "Select a sensitivity level used for event analysis." & vbCrLf & "Note: You must manually refresh the event list to see the effect."
        ' The thresholds in these captions are display text only. The extra spaces line the values
        ' up in the drop-down.
        TSB_EventSense_High.Text = "High      > 0.1 dB"
        TSB_EventSense_Medium.Text = "Medium > 0.2 dB"
        TSB_EventSense_Low.Text = "Low       > 0.5 dB"
        TSB_EventSense.DropDownItems.Add(TSB_EventSense_High)
        TSB_EventSense.DropDownItems.Add(TSB_EventSense_Medium)
        TSB_EventSense.DropDownItems.Add(TSB_EventSense_Low)
        ' An unrecognised stored value falls to the Else branch, which checks High and writes
        ' "High" back with Save, so the next start finds a matching value. For example, a stored
        ' "high" does not match and is overwritten with "High".
        If My.Settings.EventSense = "High" Then
            TSB_EventSense_High.CheckState = CheckState.Checked
        ElseIf My.Settings.EventSense = "Medium" Then
            TSB_EventSense_Medium.CheckState = CheckState.Checked
        ElseIf My.Settings.EventSense = "Low" Then
            TSB_EventSense_Low.CheckState = CheckState.Checked
        Else
            TSB_EventSense_High.CheckState = CheckState.Checked
            My.Settings.EventSense = "High"
            My.Settings.Save()
        End If

        'Set the Pass/Fail Threshold Button
        TSB_PassFail.Margin = Toolbar_Click_Button_Padding
        TSB_PassFail.Text = "Pass/Fail Thresholds"
        TSB_PassFail.ToolTipText = "Set various thresholds used" & vbCrLf & "in pass/fail analysis."
        ' Captions embed the saved threshold through ToString, so with PassFailThreshSplice = 0.3
        ' the item reads "Splice < 0.3 dB" and its box starts at 0.3. For a numeric setting the
        ' text follows the current culture, giving "0,3" where a comma is the decimal mark.
        TSB_PassFail_Splice.Text = "Splice < " & My.Settings.PassFailThreshSplice.ToString & " dB"
        TSB_PassFail_Splice_Box.Text = My.Settings.PassFailThreshSplice.ToString
        TSB_PassFail_Splice.DropDownItems.Add("Enter Splice Threshold:")
        TSB_PassFail_Splice.DropDownItems.Add(TSB_PassFail_Splice_Box)
        TSB_PassFail_ORL.Text = "Refl.   < " & My.Settings.PassFailThreshORL.ToString & " dB"
        TSB_PassFail_ORL_Box.Text = My.Settings.PassFailThreshORL.ToString
        TSB_PassFail_ORL.DropDownItems.Add("Enter Reflectivity Threshold:")
        TSB_PassFail_ORL.DropDownItems.Add(TSB_PassFail_ORL_Box)
        TSB_PassFail_Link.Text = "Link   < " & My.Settings.PassFailThreshLink.ToString & " dB"
        TSB_PassFail_Link_Box.Text = My.Settings.PassFailThreshLink.ToString
        TSB_PassFail_Link.DropDownItems.Add("Enter Link Threshold:")
        TSB_PassFail_Link.DropDownItems.Add(TSB_PassFail_Link_Box)
        TSB_PassFail_End.Text = "End   < " & My.Settings.PassFailThreshEnd.ToString & " dB"
        TSB_PassFail_End_Box.Text = My.Settings.PassFailThreshEnd.ToString
        TSB_PassFail_End.DropDownItems.Add("Enter End Threshold:")
        ' Macro is the only threshold worded with ">".
        TSB_PassFail_Macro.Text = "Macro > " & My.Settings.PassFailThreshMacro.ToString & " dB"
        TSB_PassFail_Macro_Box.Text = My.Settings.PassFailThreshMacro.ToString
        TSB_PassFail_Macro.DropDownItems.Add("Enter Macro Threshold:")
        TSB_PassFail_Macro.DropDownItems.Add(TSB_PassFail_Macro_Box)

        ' The End box is attached here, after the Macro block, yet it still lands under the End
        ' item because each sub-item keeps its own drop-down collection.
        TSB_PassFail_End.DropDownItems.Add(TSB_PassFail_End_Box)
        ' The top-level order is Splice, Refl., Link, separator, End, separator, Macro. New
        ' separators are created on every call.
        TSB_PassFail.DropDownItems.Add(TSB_PassFail_Splice)
        TSB_PassFail.DropDownItems.Add(TSB_PassFail_ORL)
        TSB_PassFail.DropDownItems.Add(TSB_PassFail_Link)
        TSB_PassFail.DropDownItems.Add(New ToolStripSeparator)
        TSB_PassFail.DropDownItems.Add(TSB_PassFail_End)
        TSB_PassFail.DropDownItems.Add(New ToolStripSeparator)
        TSB_PassFail.DropDownItems.Add(TSB_PassFail_Macro)

        'Set the dB offset button
        TSB_DBOffset.Margin = Toolbar_Click_Button_Padding
        TSB_DBOffset.Text = "dB Offset"
        ' Unlike the other boxes, the offset always starts at 0 and is not read from settings.
        TSB_DBOffset_Box.Text = "0"
        TSB_DBOffset.DropDownItems.Add("Enter dB Offset Applied to Primary Trace:")
        TSB_DBOffset.DropDownItems.Add(TSB_DBOffset_Box)
        TSB_DBOffset.ToolTipText = "Enter a vertical offset to apply" & vbCrLf & "to the primary trace on the graph."

        'Set the unit button
        TSB_Unit.Margin = Toolbar_Click_Button_Padding
        TSB_Unit.Text = "Units"
        TSB_Unit_Km.Text = "Kilometers"
        TSB_Unit_Kf.Text = "Kilofeet"
        TSB_Unit_Mi.Text = "Miles"
        TSB_Unit.DropDownItems.Add(TSB_Unit_Km)
        TSB_Unit.DropDownItems.Add(TSB_Unit_Kf)
        TSB_Unit.DropDownItems.Add(TSB_Unit_Mi)
        ' Kilometers is checked on every call, whatever unit was chosen before, and Kilofeet and
        ' Miles start unchecked.
        TSB_Unit_Km.CheckState = CheckState.Checked
        TSB_Unit.ToolTipText = "Select whether to display measurements" & vbCrLf & "in kilometers or kilofeet."

        'Set the zoom button
        TSB_Zoom.Margin = Toolbar_Click_Button_Padding
        TSB_Zoom.Text = "Zoom"
        TSB_Zoom.ToolTipText = "Select an instrument-matched zoom level."
        TSB_Zoom_1x.Text = "1x"
        TSB_Zoom_2x.Text = "2x"
        TSB_Zoom_4x.Text = "4x"
        TSB_Zoom_8x.Text = "8x"
        TSB_Zoom_16x.Text = "16x"
        ' None of the zoom levels is checked here.
        TSB_Zoom.DropDownItems.Add(TSB_Zoom_1x)
        TSB_Zoom.DropDownItems.Add(TSB_Zoom_2x)
        TSB_Zoom.DropDownItems.Add(TSB_Zoom_4x)
        TSB_Zoom.DropDownItems.Add(TSB_Zoom_8x)
        TSB_Zoom.DropDownItems.Add(TSB_Zoom_16x)

        'Set the live and antialias buttons
        TSB_LiveScan.Margin = (New Padding(2, 1, 0, 2))
        ' CheckOnClick makes each click toggle the button's checked state by itself. Both the live
        ' scan and anti-alias toggles start unchecked.
        TSB_LiveScan.CheckOnClick = True
        TSB_LiveScan.CheckState = CheckState.Unchecked
        TSB_LiveScan.DisplayStyle = ToolStripItemDisplayStyle.Text
        TSB_LiveScan.ToolTipText = "When an OTDR type instrument is connected use this" & vbCrLf & "button to display it's live scan data on the graph."
        TSB_AntiAlias.Margin = (New Padding(2, 1, 0, 2))
        TSB_AntiAlias.CheckOnClick = True
        TSB_AntiAlias.CheckState = CheckState.Unchecked
        TSB_AntiAlias.DisplayStyle = ToolStripItemDisplayStyle.Text
        TSB_AntiAlias.ToolTipText = "Toggle anti-aliasing of the trace graph"

        'Set Connection Status Button
        TSB_ConnectionStatus.DisplayStyle = ToolStripItemDisplayStyle.Image
        ' The button starts with the Disconnected image and tooltip. Right alignment places it at
        ' the far end of the strip, apart from the left-aligned items.
        TSB_ConnectionStatus.Image = My.Resources.Disconnected
        TSB_ConnectionStatus.ImageTransparentColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(255, Byte), Integer))
        TSB_ConnectionStatus.Alignment = ToolStripItemAlignment.Right
        TSB_ConnectionStatus.Margin = Toolbar_Connection_Status_Icon_Padding
        TSB_ConnectionStatus.ToolTipText = "Disconnected"

        ' The Scale, Pass and Span groups each pair a label with two 35 px boxes that centre their
        ' text. MaxLength 5 means a typed value such as "-12.5" fits exactly, while a sixth
        ' character such as in "-12.55" cannot be entered.
        ScaleLabel.TextAlign = ContentAlignment.MiddleRight
        ScaleLabel.Padding = (New Padding(20, 1, 0, 2))

        ScaleLabel.Size = (New System.Drawing.Size(108, 22))
        ScaleMinTextBox.MaxLength = 5
        ScaleMinTextBox.TextBoxTextAlign = HorizontalAlignment.Center
        ScaleMinTextBox.BorderStyle = BorderStyle.FixedSingle
        ScaleMinTextBox.Size = (New System.Drawing.Size(35, 25))
        ScaleMaxTextBox.MaxLength = 5
        ScaleMaxTextBox.TextBoxTextAlign = HorizontalAlignment.Center
        ScaleMaxTextBox.BorderStyle = BorderStyle.FixedSingle
        ScaleMaxTextBox.Size = (New System.Drawing.Size(35, 25))
        PassLabel.TextAlign = ContentAlignment.MiddleRight
        PassLabel.Padding = (New Padding(20, 0, 0, 0))
        PassLabel.Size = (New System.Drawing.Size(86, 22))
        PassMinTextBox.Size = (New System.Drawing.Size(35, 25))
        PassMinTextBox.TextBoxTextAlign = HorizontalAlignment.Center
        PassMinTextBox.BorderStyle = BorderStyle.FixedSingle
        PassMinTextBox.MaxLength = 5
        PassMaxTextBox.Size = (New System.Drawing.Size(35, 25))
        PassMaxTextBox.TextBoxTextAlign = HorizontalAlignment.Center
        PassMaxTextBox.BorderStyle = BorderStyle.FixedSingle
        PassMaxTextBox.MaxLength = 5
        SpanLabel.Size = (New System.Drawing.Size(62, 22))
        SpanLabel.Padding = (New Padding(20, 0, 0, 0))
        SpanLabel.TextAlign = ContentAlignment.MiddleRight
        SpanBeginTextBox.Size = (New System.Drawing.Size(35, 25))
        SpanBeginTextBox.BorderStyle = BorderStyle.FixedSingle
        SpanBeginTextBox.TextBoxTextAlign = HorizontalAlignment.Center
        SpanBeginTextBox.MaxLength = 5
        SpanEndTextBox.Size = (New System.Drawing.Size(35, 25))
        SpanEndTextBox.BorderStyle = BorderStyle.FixedSingle
        SpanEndTextBox.TextBoxTextAlign = HorizontalAlignment.Center
        SpanEndTextBox.MaxLength = 5
        ' A 20 px left margin here and on the labels and TLS buttons sets each group apart from
        ' the one before it on the strip.
        Seperator.Margin = (New Padding(20, 1, 0, 2))
        AutoSizeButton.Size = (New System.Drawing.Size(62, 22))
        AutoSizeButton.DisplayStyle = ToolStripItemDisplayStyle.Text
        ' AutoSizeButton and PowerTilt act as text-only toggles through CheckOnClick, and they
        ' start in the default unchecked state.
        AutoSizeButton.CheckOnClick = True
        PowerTilt.Size = (New System.Drawing.Size(58, 22))
        PowerTilt.Margin = (New Padding(2, 1, 0, 2))
        PowerTilt.DisplayStyle = ToolStripItemDisplayStyle.Text
        PowerTilt.CheckOnClick = True
        'Set Up TLS ToolBar
        TSB_TLS_SaveAsButton.Text = "Save Script As"
        ' The three TLS script buttons get only captions and spacing here, and each is shown as
        ' text-only.
        TSB_TLS_SaveAsButton.Margin = (New Padding(20, 1, 0, 2))
        TSB_TLS_LoadButton.Text = "Load Script"
        TSB_TLS_LoadButton.Margin = (New Padding(20, 1, 0, 2))
        TSB_TLS_ClearButton.Text = "Clear Script"
        TSB_TLS_ClearButton.Margin = (New Padding(20, 1, 0, 2))
        'Set up LTS ToolBar
        TSB_LTS_JumpToLabel.Margin = (New Padding(15, 1, 0, 2))
        TSB_LTS_JumpToTextBox.BorderStyle = BorderStyle.FixedSingle
        TSB_LTS_JumpToTextBox.Width = 40
        ' MaxLength 4 limits a typed file number to four characters, so 9999 is the largest value
        ' that can be entered. The box starts at "0".
        TSB_LTS_JumpToTextBox.MaxLength = 4
        TSB_LTS_JumpToTextBox.ToolTipText = "Enter a file number to jump to."
        TSB_LTS_JumpToTextBox.TextBoxTextAlign = HorizontalAlignment.Center
        TSB_LTS_JumpToTextBox.Text = "0"
        TSB_LTS_ShowWavelengthsLabel.Margin = (New Padding(15, 1, 0, 2))
        ' Each of the six wavelength toggles starts checked with CheckOnClick set, so all
        ' wavelengths begin selected and each click flips one of them.
        TSB_LTS_chk850.Text = "850nm"
        TSB_LTS_chk850.CheckOnClick = True
        TSB_LTS_chk850.Checked = True
        TSB_LTS_chk850.DisplayStyle = ToolStripItemDisplayStyle.Text
        TSB_LTS_chk850.Margin = (New Padding(5, 1, 0, 2))
        TSB_LTS_chk1300.Text = "1300nm"
        TSB_LTS_chk1300.CheckOnClick = True
        TSB_LTS_chk1300.Checked = True
        TSB_LTS_chk1300.DisplayStyle = ToolStripItemDisplayStyle.Text
        TSB_LTS_chk1300.Margin = (New Padding(5, 1, 0, 2))
        TSB_LTS_chk1310.Text = "1310nm"
        TSB_LTS_chk1310.CheckOnClick = True
        TSB_LTS_chk1310.Checked = True
        TSB_LTS_chk1310.DisplayStyle = ToolStripItemDisplayStyle.Text
        TSB_LTS_chk1310.Margin = (New Padding(5, 1, 0, 2))
        TSB_LTS_chk1490.Text = "1490nm"
        TSB_LTS_chk1490.CheckOnClick = True
        TSB_LTS_chk1490.Checked = True
        TSB_LTS_chk1490.DisplayStyle = ToolStripItemDisplayStyle.Text
        TSB_LTS_chk1490.Margin = (New Padding(5, 1, 0, 2))
        TSB_LTS_chk1550.Text = "1550nm"
        TSB_LTS_chk1550.CheckOnClick = True
        TSB_LTS_chk1550.Checked = True
        TSB_LTS_chk1550.DisplayStyle = ToolStripItemDisplayStyle.Text
        TSB_LTS_chk1550.Margin = (New Padding(5, 1, 0, 2))
        TSB_LTS_chk1625.Text = "1625nm"
        TSB_LTS_chk1625.CheckOnClick = True
        TSB_LTS_chk1625.Checked = True
        TSB_LTS_chk1625.DisplayStyle = ToolStripItemDisplayStyle.Text
        TSB_LTS_chk1625.Margin = (New Padding(5, 1, 0, 2))
        TSB_LTS_ViewLabel.Margin = (New Padding(15, 1, 0, 2))
        TSB_LTS_ViewButton.Text = "Absolute (dBm)"
        'Initially Draw The OTDR Menus and toolbars
        OTDR_DrawMenuBar()
        ' The OTDR bars are drawn directly rather than through MenuBar_Update and ToolBar_Update.
        ' So SelectedIndex is not read, neither bar is cleared first, and no hosted controls are
        ' hidden, which fits only when the OTDR tab is the one shown at start.
        OTDR_DrawToolBar()
        Me.BackColor = Color.LightBlue
    End Sub

#End Region

End Class
