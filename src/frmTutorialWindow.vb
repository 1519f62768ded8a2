''' <summary>
''' Floating help window that follows the mouse over the main form. It receives no mouse events from
''' frmMain. Instead, it polls the cursor position on Timer1 and maps it to a fixed text for each
''' control and selected instrument tab. The text box is read-only, so the user can scroll and
''' select the text but not edit it.
''' </summary>
Public Class frmTutorialWindow

    ''' <summary>
    ''' Runs once before the window is first shown. StartPosition is Manual in the designer, so this
    ''' Location is used as given: the top-left corner of the primary screen.
    ''' </summary>
    Private Sub frmTutorialWindow_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A top-level form's Location is in screen coordinates, the same space as the
        ' Cursor.Position read on each tick. Each time Load runs, the window goes back to this
        ' corner, wherever it was dragged before.
        Me.Location = New Point(0, 0)
        ' This text lasts only until the first tick. Timer1's Interval is not set in the designer,
        ' so it keeps the Windows Forms default of 100 ms. After that, UpdateTutorialWindow
        ' replaces the text with a control's text or with the default text at its end.
        Me.TutorialText.Text = "Dynamic help texts will be displayed in this window as you move your mouse over the various controls and components of the application." & vbNewLine & vbNewLine & "You can use the X button to close this window or select Hide Dynamic Help Window from the help menu."
        ' Started only after the intro text is set. From here, the window updates about ten times
        ' a second until it closes.
        Me.Timer1.Start()
    End Sub

    ''' <summary>
    ''' Runs on every close, whether from the X button or a call to Close. It never sets e.Cancel,
    ''' so it never stops the close.
    ''' </summary>
    Public Sub MeClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Stops polling before the form goes away, so no tick writes to this form's text box after
        ' it closes. Timer1 also belongs to components and is disposed in Dispose.
        Me.Timer1.Stop()
        ' Puts the help menu back to the "Show" label to match a closed window. This form never
        ' sets the opposite label itself.
        frmMain.Menu_Help_Tutorial.Text = "Show Dynamic Help Window"
    End Sub

    ''' <summary>
    ''' Polls the cursor on every Timer1 tick instead of handling mouse events on the main form.
    ''' Because Timer1 is a Windows Forms timer, each tick runs on the UI thread, so it can read
    ''' frmMain's controls directly. The first test that matches sets the text and exits. That makes
    ''' the order of the tests the priority order wherever two areas overlap.
    ''' </summary>
    Public Sub UpdateTutorialWindow(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' The position is read once, in screen coordinates, so every test in this tick uses the
        ' same point. The tests only compare geometry and ignore which window is on top. Where
        ' this window or another one covers part of the main form, the hidden control underneath
        ' still matches.
        Dim cursorpos As Point = Cursor.Position
        ' Tabs 0 and 1 test the toolbar and then the content controls. Tabs 2 and 3 test only the
        ' toolbar. Any other index, including -1 when no tab is selected, reaches the default text
        ' at the end.
        If frmMain.Tab_Control.SelectedIndex = 0 Then
            ' PointToClient turns the screen point into the strip's own coordinates, so the tests
            ' below can compare it with the strip's size and with its items' Bounds. A cursor to
            ' the left of or above the strip gives a negative X or Y. For example, with the
            ' strip's client origin at screen (8, 50), a cursor at (108, 60) becomes (100, 10).
            ' frmMain is used here as the VB default instance, so these reads describe that
            ' instance's controls.
            Dim mainpos As Point = frmMain.MainToolStrip.PointToClient(cursorpos)
            ' Width and Height are the strip's outer size and act as exclusive upper limits. For a
            ' strip 600 wide and 25 high, client X 1 to 599 and Y 1 to 24 count as on the strip.
            ' The point (0, 12) on its left edge fails and goes on to the scroll bar tests and the
            ' ones after them.
            Dim w As Integer = frmMain.MainToolStrip.Width
            ' w and h are declared once per tab block and set again before each later test that
            ' uses them, so each of those tests compares the point with that control's own size
            ' rather than the strip's.
            Dim h As Integer = frmMain.MainToolStrip.Height
            ' The whole strip is tested before any other control, and every branch inside ends in
            ' Exit Sub. While the cursor is anywhere on MainToolStrip, nothing further down is
            ' considered. The strict comparisons leave out row 0 and column 0. The same pattern is
            ' used for every other control except the two graphs.
            If mainpos.X > 0 And mainpos.Y > 0 And mainpos.X < w And mainpos.Y < h Then
                ' ToolStripItem.Bounds is relative to the owning ToolStrip. That is why it is
                ' compared with mainpos, the cursor in MainToolStrip client coordinates, and not
                ' with a screen point.
                If frmMain.TSB_Open.Bounds.Contains(mainpos) Then
                    ' The button texts are separate copies per tab. Editing one tab's text leaves
                    ' the same button's text on the other tabs unchanged: this one says "trace
                    ' directory", while tabs 1 to 3 say "file directory".
                    Me.TutorialText.Text = "This is the trace directory button." & vbNewLine & vbNewLine & "Clicking this button opens up a folder selection dialog box allowing you to select the top level directory from which the hard drive is searched for relavent instrument files." & vbNewLine & vbNewLine & "The folder selected and all of it's subfolders will be searched and all application relevant files found will be added to the file list for the appropriate instrument." & vbNewLine & vbNewLine & "WARNING: Selecting folders that contain a large number of non-application files is not recommended as the search may take a very long time. While the file search is done in the background and the application is fully usable during this process it may still be detrimental to the performance of the application or PC in general."
                    ' Ending the tick here stops the general tool bar text at the end of this
                    ' block from overwriting the button's text. The text stays until the next
                    ' tick, which runs every test again from the top.
                    Exit Sub
                End If
                ' The item tests run in a fixed order and the first hit wins, so if two items'
                ' Bounds overlap, the item tested earlier here is shown. The strip test above has
                ' already passed, so mainpos is known to lie inside the strip.
                If frmMain.TSB_Print.Bounds.Contains(mainpos) Then
                    ' This tab 0 text mentions the event table and a linked scope image. The print
                    ' text on tabs 1 to 3 instead names the loaded OSA file, and those three
                    ' copies are identical.
                    Me.TutorialText.Text = "This is the print report button." & vbNewLine & vbNewLine & "Clicking this button will print a report containing the header information and event table for the primary trace, as well as the graph view as it is currently displayed.:" & vbNewLine & vbNewLine & "If a scope image is linked to the primary trace it will also be included in the printed report."
                    Exit Sub
                End If
                ' Print preview has identical text on all four tabs, so a wording change has to be
                ' made in each block.
                If frmMain.TSB_PrintPreview.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the print preview button." & vbNewLine & vbNewLine & "Clicking this button shows a preview of the printed report in a new window. If the preview is satisfactory you can print the report directly from this window using the printer icon in the upper left hand corner."
                    Exit Sub
                End If
                ' The header button is tested only on tabs 0 and 1. On tabs 2 and 3, a point on it
                ' gets the general tool bar text unless another item tested there also contains
                ' the point.
                If frmMain.TSB_Header.Bounds.Contains(mainpos) Then
                    ' This copy speaks of traces. The tab 1 copy has the same first paragraph, but
                    ' its later paragraphs refer to files and the OSA file.
                    Me.TutorialText.Text = "This is the trace header button." & vbNewLine & vbNewLine & "Clicking this button brings up the trace header window which displays the header information for the primary trace. This window allows you to view or edit the various fields in the header data, such as the test date, the operators name, the customers name, the fiber and cable types, the locations of each end point, and a custom notes section, among others." & vbNewLine & vbNewLine & "Changes made to this information can be applied to the primary trace, to all selected traces, or to all traces in the same directory. This is useful if you have a group of traces where most of the header fields will be the same. You can set this information for all of these files at once, and then customize the remaining fields on a per file basis." & vbNewLine & vbNewLine & "The information contained in the header is printed at the top of the report for this trace and is saved with the trace file and will persist until manually changed through this software."
                    Exit Sub
                End If
                ' The launch VI text is identical on all four tabs, as are the print preview text
                ' and the connection status text.
                If frmMain.TSB_Connect.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the launch VI button." & vbNewLine & vbNewLine & "Clicking this button with an appropriate instrument attached to the PC via USB cable will launch the virtual instrument and remote control interface for that instrument. More information about each instruments VI interface is available in the help documentation accessible by the Help-Contents menu." & vbNewLine & vbNewLine & "WARNING: Do not disconnect the instrument from the PC while using the VI. Doing so will cause that instrument to fail to be recognized by the software when it is reconnected. The instrument must be shut down and restarted to correct this."
                    Exit Sub
                End If
                ' IOR, loss mode, event sensitivity, pass/fail, dB offset, unit, zoom,
                ' anti-aliasing and live scan are tested only in this tab 0 block. On any other
                ' tab, a cursor over one of them gets the tool bar text unless an item tested on
                ' that tab also contains the point.
                If frmMain.TSB_IOR.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the set IOR button." & vbNewLine & vbNewLine & "Clicking this button will display an edit box directly directly beneath it where you may enter the index of refraction for the primary trace." & vbNewLine & vbNewLine & "The IOR value is embedded in the trace file and is originally set on the instrument when the trace is created. It is only necessary to modify this number here if it is known that the instruments IOR was set incorrectly when this trace was recorded." & vbNewLine & vbNewLine & "The IOR value is used in distance calculations and using an incorrect IOR value for the fiber represented by the trace file being analyzed will result in incorrect distance measurements."
                    Exit Sub
                End If
                If frmMain.TSB_LossMode.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the select loss mode button." & vbNewLine & vbNewLine & "Clicking this button will allow you to select between one of three loss measurement and display modes. These 3 modes will be detailed below:" & vbNewLine & vbNewLine & "Hidden:" & vbNewLine & "When the loss mode is set to hidden the splice zones will not be shown on the trace at all. This mode is usefull if you find the splice zones that are shown in the other two modes to be getting in the way. The measurement displayed next to the Splice label in the trace header will be calculated using the averaging method. For more information on this method see below..." & vbNewLine & vbNewLine & "Avg. Splice:" & vbNewLine & "This loss mode, like the previous, allows you to make splice measurements by averaging an area of level backscatter before an event and an area after the event and calculating the difference between those 2 average values in dB. Unlike the previous mode, the areas used to make this measurement are highlighted around the active cursor on the trace graph. To make this measurement you would set either of the two cursors at the beginning of an event and adjust the two splice zones so that they each fall on level backscatter, one before the event and one after." & vbNewLine & vbNewLine & "LSA Splice:" & vbNewLine & "LSA splice mode is similar to the average splice mode except that instead of averaging the two splice zones a linear regression analysis is made in an attempt to match the slope of the fiber before and after the event. This can be more accurate than the averaging method as it extrapolates the natural attenuation of the fiber after the event back through the dead zone to the cursor at the beginning of the event, where the difference in height is calculated."
                    Exit Sub
                End If
                ' Like every item test here, this compares only geometry and reads neither Visible
                ' nor Enabled, so the text appears wherever the item's Bounds contain the point.
                If frmMain.TSB_EventSense.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the event sensitivity button." & vbNewLine & vbNewLine & "Using this button you can select between three different sensitivity settings for the automated event analysis feature: Low, Medium, or High." & vbNewLine & vbNewLine & "These settings are useful to customize the artificial intelligence event detection algorithm to better discriminate between events of interest and false positives depending on the noise level of the data. For noisy traces a lower sensitivity setting will reduce the number of false positives and conversely a higher sensitivity will find smaller events in clean, low noise, traces."
                    Exit Sub
                End If
                If frmMain.TSB_PassFail.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the pass/fail threshold setting button." & vbNewLine & vbNewLine & "This button opens up a menu allowing you to adjust various threshold values that control the determination of the pass or fail status of detected events. The available settings are splice loss, ORL, total link loss, and end of fiber loss." & vbNewLine & vbNewLine & "The splice loss setting sets the maximum acceptable loss for each event. The ORL setting sets the maximum ORL value for any reflecting event. The link loss setting sets the maximum total loss for the entire fiber. The end of fiber loss is used to aid in the detection of the end of the fiber, any event with a loss greater than this setting is marked as the end of fiber."
                    Exit Sub
                End If
                ' The texts are fixed strings. The only frmMain state this handler reads, apart
                ' from geometry, is the selected tab and, on tab 1, the Visible flags of three
                ' stats controls. For example, the dB offset text stays the same whatever offset
                ' is set.
                If frmMain.TSB_DBOffset.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the dB Offset button." & vbNewLine & vbNewLine & "This allows you to set an offset value to shift the display of the trace up or down on the graph. This can be useful when trying to compare two traces that do not line up with each other." & vbNewLine & vbNewLine & "NOTE: This is a linear shift of the display of the trace on the graph for visual comparison purposes only, this does not perform a logarithmic shift of the data on the dB scale."
                    Exit Sub
                End If
                ' The unit text lists kilometers, kilofeet and miles whatever unit is currently
                ' chosen, because the handler never reads the unit setting.
                If frmMain.TSB_Unit.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the measurement unit button." & vbNewLine & vbNewLine & "This allows you to set the distance units used in measurements between kilometers, kilofeet, and miles. This setting does not effect anything other than the display of the measurements on the graph, and is included only for the convenience of the user."
                    Exit Sub
                End If
                If frmMain.TSB_Zoom.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the zoom button." & vbNewLine & vbNewLine & "This button allows you to select between the five different zoom levels which match the zoom levels available on the OTDR instrument." & vbNewLine & vbNewLine & "You can also zoom using the mouses scroll wheel while on the graph or using the zoom scroll bar to the right of the graph." & vbNewLine & vbNewLine & "At 1x zoom the entire trace is displayed in the graph window and the cursors move independently, at any other zoom level the view of the trace on the graph is centered horizontally on the active cursor and vertically on the dB level of the trace at the active cursor."
                    Exit Sub
                End If
                If frmMain.TSB_AntiAlias.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the anti-aliasing toggle button." & vbNewLine & vbNewLine & "Clicking this button either enables or disables anti-aliasing for the trace graph, whichever is not currently set. Anti-aliasing is a form of smoothing, and this option is provided because some people may find it easier to read the data with or without this enabled."
                    Exit Sub
                End If
                ' Connection status is tested on all four tabs with the same text. Only on tab 0
                ' does another item, live scan, come after it.
                If frmMain.TSB_ConnectionStatus.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the connection status indicator." & vbNewLine & vbNewLine & "This icon will change to indicate whether or not an instrument is connected to the PC." & vbNewLine & vbNewLine & "If you hover your mouse over this icon you can see details of the connected instrument such as which instrument is connected, the firmware version of the instrument, and the COM port and baud rate of the connection." & vbNewLine & vbNewLine & "Clicking on this icon when no instrument is connected opens the manual connection window. Using this window you can attempt to manually set the COM port and baud rate and connect to the instrument. This feature is provided in the unforseen case that the instrument is not able to be automatically detected by the software. Clicking on this icon when an instrument is connected allows you to safely disconnect the instrument from the PC." & vbNewLine & vbNewLine & "WARNING: Disconnecting the instrument in any other way than described above could lead to application crashes and cause the instrument to be undetectable by the PC until it is power cycled."
                    Exit Sub
                End If
                ' Live scan is the last item test on tab 0. A strip point that this and every
                ' earlier item miss reaches the tool bar text below.
                If frmMain.TSB_LiveScan.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the live scan button." & vbNewLine & vbNewLine & "This button enables live scan mode when an OTDR type instrument is connected to the PC via the supplied USB cable." & vbNewLine & vbNewLine & "In this mode the scan data from the instrument is transferred to the application and displayed on the graph in real time."
                    Exit Sub
                End If
                ' Reached for any point on the strip outside the items tested above. This includes
                ' items that only another tab's block names, and the gaps between items.
                Me.TutorialText.Text = "This is the tool bar." & vbNewLine & vbNewLine & "The tools available on this bar depend on which instrument is currently selected via the instrument selection tabs. For more information on a specific element on this bar hover the mouse over that element."
                ' Returning here keeps a point on the strip away from the scroll bar, graph and
                ' later tests, even where the strip's area overlaps one of them.
                Exit Sub
            End If
            ' Checked before the graph, so a scroll bar lying inside the graph's client area shows
            ' its own text. w and h are reused from the toolbar test and now hold this control's
            ' outer size.
            Dim vscrollpos As Point = frmMain.VScrollBar1.PointToClient(cursorpos)
            ' Width and Height are read again on every tick, so after the main window is resized,
            ' the next tick uses the new ranges with no extra code.
            w = frmMain.VScrollBar1.Width
            h = frmMain.VScrollBar1.Height
            ' For a bar 17 wide and 300 high, client X 1 to 16 and Y 1 to 299 match. Column 0 on
            ' its left edge fails and can then match the graph below, if the graph covers that
            ' point.
            If vscrollpos.X > 0 And vscrollpos.Y > 0 And vscrollpos.X < w And vscrollpos.Y < h Then
                Me.TutorialText.Text = "This is the zoom scroll bar. Use this scroll bar to zoom in and out of the primary trace displayed on the graph." & vbNewLine & vbNewLine & "Zoom levels from 1x to 100x are possible, at 1x the beginning of the trace is aligned with the left edge of the graph, otherwise the trace is centered on the active cursors position."
                Exit Sub
            End If
            ' The horizontal bar follows the same pattern and also comes before the graph, so it
            ' wins over the graph wherever both contain the point.
            Dim hscrollpos As Point = frmMain.HScrollBar1.PointToClient(cursorpos)
            w = frmMain.HScrollBar1.Width
            h = frmMain.HScrollBar1.Height
            ' For a bar 400 wide and 17 high, the client point (200, 0) on its top row fails here
            ' and is tried against the graph next.
            If hscrollpos.X > 0 And hscrollpos.Y > 0 And hscrollpos.X < w And hscrollpos.Y < h Then
                Me.TutorialText.Text = "This is the cursor scroll bar. Use this scroll bar to move the active cursor left or right across the primary trace displayed on the graph." & vbNewLine & vbNewLine & "For different scroll speeds or degrees of control you can drag the position indicator, click the left or right arrows at the far ends of the bar, or click the bar area between the position indicator and the arrow buttons."
                Exit Sub
            End If
            ' The graph is tested after both scroll bars but before the map, scope image, event
            ' list, tab control and tree view, so it wins over each of those wherever they overlap
            ' it.
            Dim tracepos As Point = frmMain.OTDR_Graph.PointToClient(cursorpos)
            ' Unlike the other tests, ClientRectangle.Contains counts x = 0 and y = 0 and uses the
            ' client size rather than the outer Width and Height. For example, with a 200 x 100
            ' client area, X 0 to 199 and Y 0 to 99 match here. The strict tests with Width 200
            ' accept only X 1 to 199.
            If frmMain.OTDR_Graph.ClientRectangle.Contains(tracepos) Then
                Me.TutorialText.Text = "This is the main graph display for the OTDR instrument." & vbNewLine & vbNewLine & "Trace files that have been downloaded from an OTDR instrument can be loaded to this graph by double clicking their name in the file list to the left. Up to 5 traces can be displayed at once, but only the primary trace (indicated by a 'P' icon) will be active and analyzed for events" & vbNewLine & vbNewLine & "There are two cursors on the graph which can be manipulated by the user, moving these cursors allows you to take various measurements, displayed at the top of the graph, and move your view when zoomed in. To move the cursors you can use the arrow keys on your keyboard, the scroll bar at the bottom of the graph, or click and drag the cursor line itself. To zoom in and out you can use the scroll wheel on the mouse, the zoom bar on the right of the graph, or the instrument-matched zoom menu item."
                ' Exiting here keeps the tab text further down from replacing the graph's text,
                ' even when the graph lies within Tab_Control's area.
                Exit Sub
            End If
            ' For a map 160 wide and 90 high, X 1 to 159 and Y 1 to 89 match. Because the map is
            ' tested after the graph, the graph's text wins where the two overlap.
            Dim mappos As Point = frmMain.OTDR_Map.PointToClient(cursorpos)
            w = frmMain.OTDR_Map.Width
            h = frmMain.OTDR_Map.Height
            If mappos.X > 0 And mappos.Y > 0 And mappos.X < w And mappos.Y < h Then
                Me.TutorialText.Text = "This is the trace map/file preview." & vbNewLine & vbNewLine & "When your cursor is over the trace grid this area displays a small image of the full trace with a black rectangle representing your viewable area on the main graph. This is useful when zoomed in to keep track of your overall location on the trace. You can also click on this map to set your primary cursor, or click and drag to move it smoothly." & vbNewLine & vbNewLine & "Alternatively, when your mouse cursor is over a trace file in the file list this area displays a preview image of that file. This is useful to quickly identify which file you are looking for without having to load each of them to the graph to see them."
                Exit Sub
            End If
            ' The scope image uses the same strict test. It comes after the map, so a point inside
            ' both shows the map's text.
            Dim scoppos As Point = frmMain.ScopeImage.PointToClient(cursorpos)
            w = frmMain.ScopeImage.Width
            h = frmMain.ScopeImage.Height
            If scoppos.X > 0 And scoppos.Y > 0 And scoppos.X < w And scoppos.Y < h Then
                Me.TutorialText.Text = "This is the scope image." & vbNewLine & vbNewLine & "Clicking in this area will open a file browser window allowing you to select a scope image file previously downloaded from the OTDR instrument to associate with the currently active trace." & vbNewLine & vbNewLine & "Once this association is made the scope image will appear in this area whenever this trace is the primary trace on the graph and it will also be shown on the printed report for this trace. This association persists between non-consecutive uses of this application, and can be cleared by right clicking on the image."
                Exit Sub
            End If
            ' The event list is the last content control on tab 0 before the tab control, so where
            ' it overlaps the tab control or the tree view, its own text wins.
            Dim eventpos As Point = frmMain.EventList.PointToClient(cursorpos)
            w = frmMain.EventList.Width
            h = frmMain.EventList.Height
            If eventpos.X > 0 And eventpos.Y > 0 And eventpos.X < w And eventpos.Y < h Then
                Me.TutorialText.Text = "This is the event list." & vbNewLine & vbNewLine & "After loading a new trace it will be analyzed and any points of interest found will be added to this list." & vbNewLine & vbNewLine & "Various measurements are displayed for each event, such as the distance to the event, the event type, the splice loss at the event, and the ORL for reflecting events. Events that do not meet the user settable thresholds are displayed in red. If any measurement fails these tests the Pass/Fail column indicates that the event failed to meet minimum specifications as set by the user." & vbNewLine & vbNewLine & "Clicking on an event in the list will place the active cursor at that events location on the graph, right clicking on an event will display a menu allowing you to delete the event, modify the events location or type, or add a new event to the table." & vbNewLine & vbNewLine & "Changing certain parameters in the software, such as the event sensitivity level or the LSA zone sizes, will effect the measurements on the event table. In order to see these changes for a previously analyzed trace you must right click on any event in the table and choose refresh. Note that refreshing the table will undo any customizations that had previously been made."
                Exit Sub
            End If
            ' Tested after the graph, scroll bars, map, scope image and event list. Any of those
            ' lying within the tab control's area keeps its own text instead of the tab text.
            Dim tabpos As Point = frmMain.Tab_Control.PointToClient(cursorpos)
            ' Tab_Control's full Width and Height cover its tab headers as well as the page area.
            ' Any point inside it that no earlier test matched therefore shows the tab text.
            w = frmMain.Tab_Control.Width
            h = frmMain.Tab_Control.Height
            If tabpos.X > 0 And tabpos.Y > 0 And tabpos.X < w And tabpos.Y < h Then
                Me.TutorialText.Text = "These are the instrument selection tabs." & vbNewLine & vbNewLine & "Clicking on one of these tabs will switch the primary display area of the application to the interface for the specific instrument selected." & vbNewLine & vbNewLine & "In addition, if the instrument selected has it's own associated files the file list to the left will be updated to display these files."
                Exit Sub
            End If
            ' Tested after Tab_Control, so this text appears only where the tree view lies outside
            ' the tab control's area. A point that matches nothing on this tab falls through the
            ' remaining tab checks to the default text at the end.
            Dim filepos As Point = frmMain.TreeView1.PointToClient(cursorpos)
            w = frmMain.TreeView1.Width
            h = frmMain.TreeView1.Height
            If filepos.X > 0 And filepos.Y > 0 And filepos.X < w And filepos.Y < h Then
                Me.TutorialText.Text = "This is the file list." & vbNewLine & vbNewLine & "This list displays a file/folder heirarchy that contains all application-relevant files. The top level directory is user settable by selecting File-Open from the main menu and is always labeled 'OTDR Files', 'OSA Files', etc. depending on which instrument tab is selected. After the user changes this directory and once per application startup the computers hard drive is scanned for files to update this list. However, while the application is running the hard drive is monitored in real time and updates to this list will be made as changes occur." & vbNewLine & vbNewLine & "You can view instrument files shown in this list by either single clicking or double clicking on their name, depending on which instrument is currently selected."
                Exit Sub
            End If
        End If
        ' A separate If, not ElseIf. The indices are exclusive, so a tab-0 point that matched
        ' nothing passes through this block and the next two without matching.
        If frmMain.Tab_Control.SelectedIndex = 1 Then
            ' Tab 1 repeats the tab 0 toolbar test with its own set of items. mainpos, w and h are
            ' new locals scoped to this If block, so they don't clash with tab 0's variables of
            ' the same names.
            Dim mainpos As Point = frmMain.MainToolStrip.PointToClient(cursorpos)
            Dim w As Integer = frmMain.MainToolStrip.Width
            Dim h As Integer = frmMain.MainToolStrip.Height
            ' The limits are strict here too. A point with X or Y equal to 0 in strip coordinates
            ' skips the toolbar and goes on to the stats, table and graph tests below.
            If mainpos.X > 0 And mainpos.Y > 0 And mainpos.X < w And mainpos.Y < h Then
                If frmMain.TSB_Open.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the file directory button." & vbNewLine & vbNewLine & "Clicking this button opens up a folder selection dialog box allowing you to select the top level directory from which the hard drive is searched for relavent instrument files." & vbNewLine & vbNewLine & "The folder selected and all of it's subfolders will be searched and all application relevant files found will be added to the file list for the appropriate instrument." & vbNewLine & vbNewLine & "WARNING: Selecting folders that contain a large number of non-application files is not recommended as the search may take a very long time. While the file search is done in the background and the application is fully usable during this process it may still be detrimental to the performance of the application or PC in general."
                    Exit Sub
                End If
                If frmMain.TSB_Print.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the print report button." & vbNewLine & vbNewLine & "Clicking this button will print a report containing the header information and detailed measurement table for the loaded OSA file, as well as the graph view as it is currently displayed."
                    Exit Sub
                End If
                If frmMain.TSB_PrintPreview.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the print preview button." & vbNewLine & vbNewLine & "Clicking this button shows a preview of the printed report in a new window. If the preview is satisfactory you can print the report directly from this window using the printer icon in the upper left hand corner."
                    Exit Sub
                End If
                If frmMain.TSB_Header.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the trace header button." & vbNewLine & vbNewLine & "Clicking this button brings up the trace header window which displays the header information for the primary trace. This window allows you to view or edit the various fields in the header data, such as the test date, the operators name, the customers name, the fiber and cable types, the locations of each end point, and a custom notes section, among others." & vbNewLine & vbNewLine & "Changes made to this information can be applied to the current file, to all selected files, or to all files in the same directory. This is useful if you have a group of files where most of the header fields will be the same. You can set this information for all of these files at once, and then customize the remaining fields on a per file basis." & vbNewLine & vbNewLine & "The information contained in the header is printed at the top of the report for this file and is saved with the OSA file and will persist until manually changed through this software."
                    Exit Sub
                End If
                If frmMain.TSB_Connect.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the launch VI button." & vbNewLine & vbNewLine & "Clicking this button with an appropriate instrument attached to the PC via USB cable will launch the virtual instrument and remote control interface for that instrument. More information about each instruments VI interface is available in the help documentation accessible by the Help-Contents menu." & vbNewLine & vbNewLine & "WARNING: Do not disconnect the instrument from the PC while using the VI. Doing so will cause that instrument to fail to be recognized by the software when it is reconnected. The instrument must be shut down and restarted to correct this."
                    Exit Sub
                End If
                ' These Bounds are compared with mainpos, so they must be in MainToolStrip
                ' coordinates, which holds for items hosted on the strip. The same applies to the
                ' pass, span, auto scale and power tilt tests below. Any one of the three controls
                ' in a group matches.
                If frmMain.ScaleLabel.Bounds.Contains(mainpos) Or frmMain.ScaleMinTextBox.Bounds.Contains(mainpos) Or frmMain.ScaleMaxTextBox.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "These are the vertical scale controls." & vbNewLine & vbNewLine & "Use these text boxes to set the minimum and maximum vertical scales of the graph." & vbNewLine & vbNewLine & "If an invalid entry is made the text box will turn red and the last good setting will be maintained." & vbNewLine & vbNewLine & "When a file is loaded the scale will automatically be set to match the instruments default scale depending on which power mode was in use when the file was saved."
                    Exit Sub
                End If
                ' VB's Or evaluates every operand, unlike OrElse. All three Bounds are read even
                ' after the first one matches, and the result is the same either way.
                If frmMain.PassLabel.Bounds.Contains(mainpos) Or frmMain.PassMinTextBox.Bounds.Contains(mainpos) Or frmMain.PassMaxTextBox.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "These are the pass area controls." & vbNewLine & vbNewLine & "Use these text boxes to set the minimum and maximum acceptable dB value for a channel." & vbNewLine & vbNewLine & "A green band will be drawn to indicate this region on the graph. This allows you to quickly visualize which channels meet specifications and which ones do not and how far off they are."
                    Exit Sub
                End If
                If frmMain.SpanLabel.Bounds.Contains(mainpos) Or frmMain.SpanBeginTextBox.Bounds.Contains(mainpos) Or frmMain.SpanEndTextBox.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "These are the span size controls." & vbNewLine & vbNewLine & "Use these text boxes to set the first and last channel displayed on the graph." & vbNewLine & vbNewLine & "This can be used to zoom in horizontally on only the channel range that you are interested in and ignore the ones that you are not."
                    Exit Sub
                End If
                ' AutoSizeButton and PowerTilt are single controls. They are tested after the
                ' three groups and before connection status, so where they overlap a group, the
                ' group's text wins.
                If frmMain.AutoSizeButton.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the auto scale button." & vbNewLine & vbNewLine & "This button toggles automatic scaling of the graphs vertical and horizontal axis on or off." & vbNewLine & vbNewLine & "With automatic scaling enabled the graphs vertical and horizontal scale is determined based on the active channels in the file and is zoomed in to best fit the data." & vbNewLine & vbNewLine & "When disabled, the full horizontal span is used and the vertical scale returns to match the instruments default for the power mode in use when the file was saved."
                    Exit Sub
                End If
                If frmMain.PowerTilt.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the power tilt button" & vbNewLine & vbNewLine & "This button toggles the display of the power tilt line on the main graph display." & vbNewLine & vbNewLine & "This line is a linear regression analysis of the active channels and represents the tilt of the power band."
                    Exit Sub
                End If
                If frmMain.TSB_ConnectionStatus.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the connection status indicator." & vbNewLine & vbNewLine & "This icon will change to indicate whether or not an instrument is connected to the PC." & vbNewLine & vbNewLine & "If you hover your mouse over this icon you can see details of the connected instrument such as which instrument is connected, the firmware version of the instrument, and the COM port and baud rate of the connection." & vbNewLine & vbNewLine & "Clicking on this icon when no instrument is connected opens the manual connection window. Using this window you can attempt to manually set the COM port and baud rate and connect to the instrument. This feature is provided in the unforseen case that the instrument is not able to be automatically detected by the software. Clicking on this icon when an instrument is connected allows you to safely disconnect the instrument from the PC." & vbNewLine & vbNewLine & "WARNING: Disconnecting the instrument in any other way than described above could lead to application crashes and cause the instrument to be undetectable by the PC until it is power cycled."
                    Exit Sub
                End If
                ' As on tab 0, any strip point that none of the tab 1 tests above contain gets
                ' this tool bar text. The text is identical in all four tab blocks.
                Me.TutorialText.Text = "This is the tool bar." & vbNewLine & vbNewLine & "The tools available on this bar depend on which instrument is currently selected via the instrument selection tabs. For more information on a specific element on this bar hover the mouse over that element."
                Exit Sub
            End If
            ' PointToClient runs even while StatsExpanded is hidden. Only the If below uses
            ' Visible to ignore the result.
            Dim statspos As Point = frmMain.StatsExpanded.PointToClient(cursorpos)
            ' Tested only while visible, because a hidden control keeps its size and position and
            ' would otherwise capture the cursor. It comes before the stats buttons, the
            ' single-channel table, the channel table and the graph. While it is shown, it
            ' therefore takes priority over anything it covers.
            If frmMain.StatsExpanded.Visible = True And statspos.X > 0 And statspos.Y > 0 And statspos.X < frmMain.StatsExpanded.Width And statspos.Y < frmMain.StatsExpanded.Height Then
                Me.TutorialText.Text = "This is the expanded stats display." & vbNewLine & vbNewLine & "This table shows the statistics for every channel. This table will be included on the printed report and can also be selected and copy/pasted into an excel sheet for further analysis." & vbNewLine & vbNewLine & "To close this table and return to the graph display use the X button in the upper right hand corner, next to the instrument tabs."
                ' Exiting here while the expanded table is shown means Stats, Table and the OSA
                ' graph underneath are never reported, even where their own tests would match the
                ' same point.
                Exit Sub
            End If
            ' Comes before Stats, so where the button lies within the table's area, the button's
            ' text is shown instead of the table's.
            Dim statexpandpos As Point = frmMain.StatsExpandButton.PointToClient(cursorpos)
            ' The expand and collapse buttons use the same Visible guard as StatsExpanded, so a
            ' hidden button never matches, even with the cursor over the place where it sits.
            If frmMain.StatsExpandButton.Visible = True And statexpandpos.X > 0 And statexpandpos.Y > 0 And statexpandpos.X < frmMain.StatsExpandButton.Width And statexpandpos.Y < frmMain.StatsExpandButton.Height Then
                Me.TutorialText.Text = "This button is used to expand the channel stats table to fill the entire view area and display the detailed statistics for all channels in the file. After showing this table a windows close button (X button) will be displayed to the upper right which can be used to return to the contracted single channel view."
                Exit Sub
            End If
            ' This is tested after the expand button, so if both buttons are visible and overlap,
            ' the expand text wins. Both come after StatsExpanded, so a visible collapse button
            ' lying inside the expanded table's area shows the table's text.
            Dim statcolpos As Point = frmMain.StatsCollapseButton.PointToClient(cursorpos)
            If frmMain.StatsCollapseButton.Visible = True And statcolpos.X > 0 And statcolpos.Y > 0 And statcolpos.X < frmMain.StatsCollapseButton.Width And statcolpos.Y < frmMain.StatsCollapseButton.Height Then
                Me.TutorialText.Text = "This button closes the extended stats table, allowing you to view the graph, the single channel stats table, and the channel power overview table."
                Exit Sub
            End If
            ' Stats, Table and the OSA graph have no Visible check, unlike the three controls
            ' above. While tab 1 is selected, they match by position alone.
            Dim statspos2 As Point = frmMain.Stats.PointToClient(cursorpos)
            If statspos2.X > 0 And statspos2.Y > 0 And statspos2.X < frmMain.Stats.Width And statspos2.Y < frmMain.Stats.Height Then
                Me.TutorialText.Text = "This is the single channel stats table." & vbNewLine & vbNewLine & "This table shows the statistics for the currently selected channel. You can select the channel you are interested in by either clicking it's bar on the graph or by selecting it by number on the channel power table to the right." & vbNewLine & vbNewLine & "This graph can be expanded to show the complete statistics for all channels by clicking on the upper right corner of the table. Using this view you can get a complete overview of all relevant data in the file, such as the maximum, minimum, average, and instantaneous power levels for each channel and the wavelength and frequency of each channel."
                Exit Sub
            End If
            ' For a table 300 wide and 200 high, X 1 to 299 and Y 1 to 199 match. Because the
            ' table is tested after Stats, Stats' text wins where the two overlap.
            Dim tablepos As Point = frmMain.Table.PointToClient(cursorpos)
            If tablepos.X > 0 And tablepos.Y > 0 And tablepos.X < frmMain.Table.Width And tablepos.Y < frmMain.Table.Height Then
                Me.TutorialText.Text = "This is the channel power table." & vbNewLine & vbNewLine & "This table shows the instantaneous power level for each possible channel at the time the file was saved. Selecting a cell will update the stats table to the left with the statistics for that channel, such as the minimum, maximum, and average power level for that channel over the duration of the scan period. You can also select the channel to display stats for by clicking on a vertical bar on the graph."
                Exit Sub
            End If
            ' Uses ClientRectangle like the OTDR graph, so row 0 and column 0 of the graph count
            ' here.
            Dim tracepos As Point = frmMain.OSA_Graph.PointToClient(cursorpos)
            If frmMain.OSA_Graph.ClientRectangle.Contains(tracepos) Then
                Me.TutorialText.Text = "This is the main graph display for the OSA instrument." & vbNewLine & vbNewLine & "Files that have been downloaded from an OSA instrument can be loaded to this graph by clicking their name in the file list to the left." & vbNewLine & vbNewLine & "By hovering the mouse cursor over any of the channel bars you can see the power level and wavelength/frequency of that channel. You can also click on any of the bars to set the stats window at the lower left to display the stats for that channel."
                ' Exiting here stops the tab text below from replacing the graph's text when the
                ' graph lies within Tab_Control's area.
                Exit Sub
            End If
            ' Tested after the stats tables, channel table and graph, so those lying within the
            ' tab control's area keep their own text.
            Dim tabpos As Point = frmMain.Tab_Control.PointToClient(cursorpos)
            ' w and h were last set from MainToolStrip at the top of this block. The stats and
            ' table tests above read Width and Height directly and leave w and h alone, so they
            ' are reassigned here.
            w = frmMain.Tab_Control.Width
            h = frmMain.Tab_Control.Height
            If tabpos.X > 0 And tabpos.Y > 0 And tabpos.X < w And tabpos.Y < h Then
                Me.TutorialText.Text = "These are the instrument selection tabs." & vbNewLine & vbNewLine & "Clicking on one of these 5 tabs will switch the primary display area of the application to the interface for the specific instrument selected." & vbNewLine & vbNewLine & "In addition, if the instrument selected has it's own associated files the file list to the left will be updated to display these files."
                Exit Sub
            End If
            ' As on tab 0, this comes after Tab_Control, so only the part of the tree view outside
            ' the tab control's area shows this text.
            Dim filepos As Point = frmMain.TreeView1.PointToClient(cursorpos)
            ' As on tab 0, failing this test leaves the tab 1 block. The tab 2 and 3 checks don't
            ' match index 1, so the default text at the end is set.
            If filepos.X > 0 And filepos.Y > 0 And filepos.X < frmMain.TreeView1.Width And filepos.Y < frmMain.TreeView1.Height Then
                Me.TutorialText.Text = "This is the file list." & vbNewLine & vbNewLine & "This list displays a file/folder heirarchy that contains all application-relevant files. The top level directory is user settable by selecting File-Open from the main menu and is always labeled 'OTDR Files', 'OSA Files', etc. depending on which instrument tab is selected. After the user changes this directory and once per application startup the computers hard drive is scanned for files to update this list. However, while the application is running the hard drive is monitored in real time and updates to this list will be made as changes occur." & vbNewLine & vbNewLine & "You can view instrument files shown in this list by either single clicking or double clicking on their name, depending on which instrument is currently selected."
                Exit Sub
            End If
        End If
        ' Only the toolbar is described for this tab. Anywhere else, the default text at the end
        ' is shown.
        If frmMain.Tab_Control.SelectedIndex = 2 Then
            ' This is the same strip test as on tabs 0 and 1, and these locals are again scoped to
            ' this If block.
            Dim mainpos As Point = frmMain.MainToolStrip.PointToClient(cursorpos)
            Dim w As Integer = frmMain.MainToolStrip.Width
            Dim h As Integer = frmMain.MainToolStrip.Height
            ' A point with X or Y of 0 in strip coordinates fails here. On this tab, the strip's
            ' top row and left column therefore fall to the default text, not the tool bar text.
            If mainpos.X > 0 And mainpos.Y > 0 And mainpos.X < w And mainpos.Y < h Then
                If frmMain.TSB_Open.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the file directory button." & vbNewLine & vbNewLine & "Clicking this button opens up a folder selection dialog box allowing you to select the top level directory from which the hard drive is searched for relavent instrument files." & vbNewLine & vbNewLine & "The folder selected and all of it's subfolders will be searched and all application relevant files found will be added to the file list for the appropriate instrument." & vbNewLine & vbNewLine & "WARNING: Selecting folders that contain a large number of non-application files is not recommended as the search may take a very long time. While the file search is done in the background and the application is fully usable during this process it may still be detrimental to the performance of the application or PC in general."
                    Exit Sub
                End If
                If frmMain.TSB_Print.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the print report button." & vbNewLine & vbNewLine & "Clicking this button will print a report containing the header information and detailed measurement table for the loaded OSA file, as well as the graph view as it is currently displayed."
                    Exit Sub
                End If
                If frmMain.TSB_PrintPreview.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the print preview button." & vbNewLine & vbNewLine & "Clicking this button shows a preview of the printed report in a new window. If the preview is satisfactory you can print the report directly from this window using the printer icon in the upper left hand corner."
                    Exit Sub
                End If
                If frmMain.TSB_Connect.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the launch VI button." & vbNewLine & vbNewLine & "Clicking this button with an appropriate instrument attached to the PC via USB cable will launch the virtual instrument and remote control interface for that instrument. More information about each instruments VI interface is available in the help documentation accessible by the Help-Contents menu." & vbNewLine & vbNewLine & "WARNING: Do not disconnect the instrument from the PC while using the VI. Doing so will cause that instrument to fail to be recognized by the software when it is reconnected. The instrument must be shut down and restarted to correct this."
                    Exit Sub
                End If
                ' The three script buttons are tested only on tab 2, in the order save, load,
                ' clear. On other tabs, a point on them gets the tool bar text unless an item
                ' tested there also contains it.
                If frmMain.TSB_TLS_SaveAsButton.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the save script button." & vbNewLine & vbNewLine & "Use this button to save the current tunable laser source script and sub scripts to a file."
                    Exit Sub
                End If
                If frmMain.TSB_TLS_LoadButton.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the load script button." & vbNewLine & vbNewLine & "Use this button to load a previously saved tunable laser source script." & vbNewLine & vbNewLine & "WARNING: Loading a script will cause the current script to be lost!"
                    Exit Sub
                End If
                If frmMain.TSB_TLS_ClearButton.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the clear script button." & vbNewLine & vbNewLine & "Use this button to quickly clear the contents of the tunable laser source script and all sub scripts."
                    Exit Sub
                End If
                If frmMain.TSB_ConnectionStatus.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the connection status indicator." & vbNewLine & vbNewLine & "This icon will change to indicate whether or not an instrument is connected to the PC." & vbNewLine & vbNewLine & "If you hover your mouse over this icon you can see details of the connected instrument such as which instrument is connected, the firmware version of the instrument, and the COM port and baud rate of the connection." & vbNewLine & vbNewLine & "Clicking on this icon when no instrument is connected opens the manual connection window. Using this window you can attempt to manually set the COM port and baud rate and connect to the instrument. This feature is provided in the unforseen case that the instrument is not able to be automatically detected by the software. Clicking on this icon when an instrument is connected allows you to safely disconnect the instrument from the PC." & vbNewLine & vbNewLine & "WARNING: Disconnecting the instrument in any other way than described above could lead to application crashes and cause the instrument to be undetectable by the PC until it is power cycled."
                    Exit Sub
                End If
                ' On tab 2, this covers the gaps between items and any item this block doesn't
                ' test, such as the header button.
                Me.TutorialText.Text = "This is the tool bar." & vbNewLine & vbNewLine & "The tools available on this bar depend on which instrument is currently selected via the instrument selection tabs. For more information on a specific element on this bar hover the mouse over that element."
                ' Leaving here, rather than falling out of the If, stops the default text at the
                ' end of the handler from replacing the tool bar text.
                Exit Sub
            End If
        End If
        ' Like tab 2, only the toolbar is described. Every other point falls through to the
        ' default text.
        If frmMain.Tab_Control.SelectedIndex = 3 Then
            ' Tab 3's block matches tab 2's, except that it has one item, TSB_DownloadLTS, in
            ' place of the three script buttons.
            Dim mainpos As Point = frmMain.MainToolStrip.PointToClient(cursorpos)
            Dim w As Integer = frmMain.MainToolStrip.Width
            Dim h As Integer = frmMain.MainToolStrip.Height
            ' For a strip 600 by 25, the point (300, 0) fails here. Nothing else is tested for tab
            ' 3, so the handler ends with the default text.
            If mainpos.X > 0 And mainpos.Y > 0 And mainpos.X < w And mainpos.Y < h Then
                If frmMain.TSB_Open.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the file directory button." & vbNewLine & vbNewLine & "Clicking this button opens up a folder selection dialog box allowing you to select the top level directory from which the hard drive is searched for relavent instrument files." & vbNewLine & vbNewLine & "The folder selected and all of it's subfolders will be searched and all application relevant files found will be added to the file list for the appropriate instrument." & vbNewLine & vbNewLine & "WARNING: Selecting folders that contain a large number of non-application files is not recommended as the search may take a very long time. While the file search is done in the background and the application is fully usable during this process it may still be detrimental to the performance of the application or PC in general."
                    Exit Sub
                End If
                If frmMain.TSB_Print.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the print report button." & vbNewLine & vbNewLine & "Clicking this button will print a report containing the header information and detailed measurement table for the loaded OSA file, as well as the graph view as it is currently displayed."
                    Exit Sub
                End If
                If frmMain.TSB_PrintPreview.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the print preview button." & vbNewLine & vbNewLine & "Clicking this button shows a preview of the printed report in a new window. If the preview is satisfactory you can print the report directly from this window using the printer icon in the upper left hand corner."
                    Exit Sub
                End If
                If frmMain.TSB_Connect.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the launch VI button." & vbNewLine & vbNewLine & "Clicking this button with an appropriate instrument attached to the PC via USB cable will launch the virtual instrument and remote control interface for that instrument. More information about each instruments VI interface is available in the help documentation accessible by the Help-Contents menu." & vbNewLine & vbNewLine & "WARNING: Do not disconnect the instrument from the PC while using the VI. Doing so will cause that instrument to fail to be recognized by the software when it is reconnected. The instrument must be shut down and restarted to correct this."
                    Exit Sub
                End If
                ' TSB_DownloadLTS is tested only here. On tabs 0 to 2, a point on it gets the tool
                ' bar text unless another item tested there contains it.
                If frmMain.TSB_DownloadLTS.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the download LTS-1500 file button." & vbNewLine & vbNewLine & "Clicking this button allows you to download files from the LTS-1500 instrument."
                    Exit Sub
                End If
                If frmMain.TSB_ConnectionStatus.Bounds.Contains(mainpos) Then
                    Me.TutorialText.Text = "This is the connection status indicator." & vbNewLine & vbNewLine & "This icon will change to indicate whether or not an instrument is connected to the PC." & vbNewLine & vbNewLine & "If you hover your mouse over this icon you can see details of the connected instrument such as which instrument is connected, the firmware version of the instrument, and the COM port and baud rate of the connection." & vbNewLine & vbNewLine & "Clicking on this icon when no instrument is connected opens the manual connection window. Using this window you can attempt to manually set the COM port and baud rate and connect to the instrument. This feature is provided in the unforseen case that the instrument is not able to be automatically detected by the software. Clicking on this icon when an instrument is connected allows you to safely disconnect the instrument from the PC." & vbNewLine & vbNewLine & "WARNING: Disconnecting the instrument in any other way than described above could lead to application crashes and cause the instrument to be undetectable by the PC until it is power cycled."
                    Exit Sub
                End If
                Me.TutorialText.Text = "This is the tool bar." & vbNewLine & vbNewLine & "The tools available on this bar depend on which instrument is currently selected via the instrument selection tabs. For more information on a specific element on this bar hover the mouse over that element."
                ' No tab block remains after this. The only statement left is the default text
                ' assignment, which this Exit skips.
                Exit Sub
            End If
        End If
        ' Shown when no test matched. That is the cursor outside every tested control on tabs 0
        ' and 1, off the toolbar on tabs 2 and 3, or any selected index without a block. It also
        ' replaces the Load text on the first tick unless the cursor is over a tested control.
        Me.TutorialText.Text = "This is the dynamic help window." & vbNewLine & vbNewLine & "Help texts will be displayed in this window as you move your mouse over the various controls and components of the application." & vbNewLine & vbNewLine & "You can use the X button at the upper right to close this window or select Hide Dynamic Help Window from the help menu."
    End Sub
End Class
