' Prints a one-page OSA report and sets up the TLS menu, toolbar and command parameter fields on
' the main form. The page handler draws a header box of fields from OSAFileData.HeaderData, then a
' snapshot of OSA_Graph taken while the graph is briefly resized. Below those it draws a table
' from StatsExpanded, which PopulateExtendedStatsTable fills first. OSA_Print and OSA_PrintPreview
' both reset the document's print controller before showing their dialogs, which then raise that
' handler. The TLS code rebuilds the menus and toolbar and relabels four parameter fields for each
' selected command, switching the add buttons on or off before TLS_CheckInput runs.
Imports System.IO
Imports System.Drawing.Drawing2D
Imports ZedGraph
Imports Ionic.Zip

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Date&File Format update 12/26/05-Sub Print"
    ' Define a local normalized scale and use it for std graph wyg printing

    Public Sub OSA_PrintDocument_PrintPage(ByVal sender As System.Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles OSA_PrintDocument.PrintPage

        ' Row index for the table loop; it runs over a fixed range of grid rows.
        Dim aa As Integer


        ' Static lists keep their contents between pages, so each page clears them before filling
        ' them. They hold each column's x position, width and column type.
        Static ofCoord_X As ArrayList = New ArrayList
        Static ofColWidth As ArrayList = New ArrayList
        Static otColType As ArrayList = New ArrayList

        Dim ofCoord_Column As Short = 0

        Dim ofCoord_X_Default As Short = e.MarginBounds.Left - 55
        Dim ofCoord_Y_Default As Short

        ' Static, but set to 10 on every page before use. It serves as both the header height and
        ' the height of each data row.
        Static ofColHeaderHeight As Short
        Dim ofColWidth_Current As Short

        Dim oFontHead As Font = New Font("Times New Roman", 10, FontStyle.Regular)
        Dim oFontData As Font = New Font("Ariel", 6, FontStyle.Regular)

        ' Form graphics, used only for the ZedGraph resize calls and not for drawing on the page.
        Dim oGraph As Graphics = Me.CreateGraphics

        ' Saves the pane's on-screen rectangle so the graph can be put back after the printed
        ' snapshot is taken.
        Dim oScaleFactor As RectangleF = Me.OSA_Graph.MasterPane.Rect


        '6/22/06 update: make changes on clipboard image
        e.Graphics.DrawRectangle(Pens.Black, New Rectangle(20, 10, 356, 205))
        ' This vertical line at x=198 splits the first six rows of the box into two columns.
        ' Horizontal rules every 15 units, from y=25 to y=100, separate the field pairs.
        e.Graphics.DrawLine(Pens.Black, 198, 10, 198, 100)
        e.Graphics.DrawLine(Pens.Black, 20, 25, 376, 25)

        ' Each field is drawn into a 176x15 rectangle, at x=22 for the left column and x=200 for
        ' the right. Longer text stays inside that rectangle.
        e.Graphics.DrawString("Job: " & OSAFileData.HeaderData.Description, oFontData, Brushes.Black, New Rectangle(22, 10, 176, 15))
        e.Graphics.DrawString("Operator: " & OSAFileData.HeaderData.OperatorName, oFontData, Brushes.Black, New Rectangle(200, 10, 176, 15))
        e.Graphics.DrawLine(Pens.Black, 20, 40, 376, 40)

        e.Graphics.DrawString("Company: " & OSAFileData.HeaderData.Company, oFontData, Brushes.Black, New Rectangle(22, 25, 176, 15))
        e.Graphics.DrawString("Customer: " & OSAFileData.HeaderData.Customer, oFontData, Brushes.Black, New Rectangle(200, 25, 176, 15))
        e.Graphics.DrawLine(Pens.Black, 20, 55, 376, 55)

        e.Graphics.DrawString("Model: " & OSAFileData.HeaderData.Model, oFontData, Brushes.Black, New Rectangle(22, 40, 176, 15))
        e.Graphics.DrawString("Serial: " & OSAFileData.HeaderData.Serial, oFontData, Brushes.Black, New Rectangle(200, 40, 176, 15))
        e.Graphics.DrawLine(Pens.Black, 20, 70, 376, 70)

        e.Graphics.DrawString("Fiber ID: " & OSAFileData.HeaderData.FiberID, oFontData, Brushes.Black, New Rectangle(22, 55, 176, 15))
        e.Graphics.DrawString("Cable ID: " & OSAFileData.HeaderData.CableID, oFontData, Brushes.Black, New Rectangle(200, 55, 176, 15))
        e.Graphics.DrawLine(Pens.Black, 20, 85, 376, 85)

        e.Graphics.DrawString("Fiber Type: " & OSAFileData.HeaderData.FiberType, oFontData, Brushes.Black, New Rectangle(22, 70, 176, 15))
        e.Graphics.DrawString("Cable Type: " & OSAFileData.HeaderData.CableType, oFontData, Brushes.Black, New Rectangle(200, 70, 176, 15))
        e.Graphics.DrawLine(Pens.Black, 20, 100, 376, 100)

        e.Graphics.DrawString("From: " & OSAFileData.HeaderData.LocationFrom, oFontData, Brushes.Black, New Rectangle(22, 85, 176, 15))
        e.Graphics.DrawString("To: " & OSAFileData.HeaderData.LocationTo, oFontData, Brushes.Black, New Rectangle(200, 85, 176, 15))
        ' Notes take the full width below the two-column rows, in a taller rectangle so several
        ' lines fit.
        e.Graphics.DrawString("Notes: " & OSAFileData.HeaderData.Notes, oFontData, Brushes.Black, New Rectangle(22, 100, 350, 120))


        'draw pane
        Me.OSA_Graph.MasterPane.ReSize(oGraph, New RectangleF(Me.OSA_Graph.Location.X, Me.OSA_Graph.Location.Y, 400, 200))

        'background of graph white
        Me.OSA_Graph.GraphPane.Chart.Fill.IsVisible = False
        ' Unlike the chart fill, the border style and width are not put back after the snapshot,
        ' so they stay on the on-screen pane.
        Me.OSA_Graph.GraphPane.Border.Style = DashStyle.Solid
        Me.OSA_Graph.GraphPane.Border.Width = 3
        ' Takes the graph image while it is resized to 400x200 with the chart fill hidden. It
        ' must run before the restore below.
        Dim myimage As Image = Me.OSA_Graph.GetImage() '6/7/06, save current screen

        'restore graph
        Me.OSA_Graph.GraphPane.Chart.Fill.IsVisible = True
        ' Puts the pane back to the rectangle saved before the resize, so the on-screen graph
        ' returns to its size.
        Me.OSA_Graph.MasterPane.ReSize(oGraph, oScaleFactor)
        ' The 400x200 snapshot sits at x=388, 12 units right of the header box edge at x=376.
        e.Graphics.DrawImage(myimage, New Point(388, 10))

        ' The table starts at y=230, below the header box, and its first column starts at x=20.
        ofCoord_Y_Default = 230
        ofCoord_X_Default = 20

        ofCoord_X.Clear()
        ofColWidth.Clear()
        otColType.Clear()

        ' StatsExpanded must be filled before its columns and rows are read below.
        Call PopulateExtendedStatsTable()
        ' Builds x positions from the on-screen column widths. For example, widths 50 and 100 give
        ' x=20, 70 and 170. These lists are cleared right after and replaced by the fixed layout
        ' below, so printed columns do not follow on-screen widths.
        For Each ocolHead As DataGridViewColumn In Me.StatsExpanded.Columns
            ofColWidth_Current = StatsExpanded.Columns(ofCoord_Column).Width
            ofCoord_X.Add(ofCoord_X_Default)
            ofColWidth.Add(ofColWidth_Current)
            otColType.Add(ocolHead.GetType)
            ofCoord_X_Default = ofCoord_X_Default + ofColWidth_Current
            ofCoord_Column = ofCoord_Column + 1
        Next

        ofCoord_X.Clear()
        ofColWidth.Clear()
        otColType.Clear()
        ' Fixed layout: the first column is 50 wide at x=20, then six columns 122 wide, each
        ' starting where the previous ends (70, 192, … 680). The table therefore spans x=20 to
        ' 802. There are seven slots, and each grid column reads its own slot.
        ofCoord_X.Add(20)
        ofColWidth.Add(50)

        ofCoord_X.Add(70)
        ofColWidth.Add(122)

        ofCoord_X.Add(192)
        ofColWidth.Add(122)
        ofCoord_X.Add(314)
        ofColWidth.Add(122)

        ofCoord_X.Add(436)
        ofColWidth.Add(122)
        ofCoord_X.Add(558)
        ofColWidth.Add(122)

        ofCoord_X.Add(680)
        ofColWidth.Add(122)

        '4/20/06 update:smaller font
        ofColHeaderHeight = 10
        ' Restarts the slot index so the header loop maps grid columns to the fixed slots from the
        ' left.
        ofCoord_Column = 0
        For Each dc As DataGridViewColumn In StatsExpanded.Columns
            ' Shortens header text on the grid columns themselves, so the short names also show on
            ' screen after printing.
            If dc.HeaderText = "Wavelength" Then
                dc.HeaderText = "Wave L."
            End If

            If dc.HeaderText = "Frequency" Then
                dc.HeaderText = "Freq."
            End If

            ' Each header cell is filled light gray first and then outlined, so the outline stays
            ' on top.
            e.Graphics.FillRectangle(New SolidBrush(Color.LightGray), New Rectangle(ofCoord_X(ofCoord_Column), ofCoord_Y_Default, ofColWidth(ofCoord_Column), ofColHeaderHeight))
            e.Graphics.DrawRectangle(Pens.Black, New Rectangle(ofCoord_X(ofCoord_Column), ofCoord_Y_Default, ofColWidth(ofCoord_Column), ofColHeaderHeight))
            ' The header font comes from the first data row, so the grid needs at least one row
            ' here. The colour is the grid's default (Mono's column InheritedStyle leaves it out).
            e.Graphics.DrawString(dc.HeaderText, StatsExpanded.Rows(0).Cells(0).InheritedStyle.Font, New SolidBrush(StatsExpanded.DefaultCellStyle.ForeColor), New RectangleF(ofCoord_X(ofCoord_Column), ofCoord_Y_Default, ofColWidth(ofCoord_Column), ofColHeaderHeight), oStringFormat)
            ofCoord_Column += 1
        Next

        ' Prints grid rows 0 to 81, which is 82 rows at 10 units each. The last row starts at
        ' y=230+82*10=1050. Rows(aa) is indexed directly, so the grid must hold at least 82 rows.
        For aa = 0 To 81
            ofCoord_Y_Default += ofColHeaderHeight
            ' Resets the slot index for each row so cells line up with the header slots.
            ofCoord_Column = 0
            For Each DataCell As DataGridViewCell In StatsExpanded.Rows(aa).Cells
                ' An empty cell is skipped but still takes its column slot, so later cells in that
                ' row stay under their own headers.
                If DataCell.Value Is Nothing Then
                    ofCoord_Column += 1
                    Continue For
                End If

                ' Cells in the first grid column always get a gray fill, whatever the row.
                If DataCell.ColumnIndex = 0 Then
                    e.Graphics.DrawRectangle(Pens.Black, New Rectangle(ofCoord_X(ofCoord_Column), ofCoord_Y_Default, ofColWidth(ofCoord_Column), ofColHeaderHeight))
                    ' The fill is inset by 1 unit on each side so the black outline drawn before
                    ' it stays visible.
                    e.Graphics.FillRectangle(New SolidBrush(Color.FromArgb(224, 223, 227)), New Rectangle(ofCoord_X(ofCoord_Column) + 1, ofCoord_Y_Default + 1, ofColWidth(ofCoord_Column) - 2, ofColHeaderHeight - 2))
                Else
                    ' aa Mod 2 is 1 for odd rows, and that counts as True. So rows 1, 3, 5 … get
                    ' the pale fill and even rows get only an outline.
                    If aa Mod 2 Then
                        e.Graphics.DrawRectangle(Pens.Black, New Rectangle(ofCoord_X(ofCoord_Column), ofCoord_Y_Default, ofColWidth(ofCoord_Column), ofColHeaderHeight))
                        e.Graphics.FillRectangle(New SolidBrush(Color.FromArgb(255, 240, 240, 255)), New Rectangle(ofCoord_X(ofCoord_Column) + 1, ofCoord_Y_Default + 1, ofColWidth(ofCoord_Column) - 2, ofColHeaderHeight - 2))
                    Else
                        e.Graphics.DrawRectangle(Pens.Black, New Rectangle(ofCoord_X(ofCoord_Column), ofCoord_Y_Default, ofColWidth(ofCoord_Column), ofColHeaderHeight))
                    End If
                End If

                ' Data text uses the 6-point data font and the cell's inherited fore colour, with
                ' the same string format as the headers.
                e.Graphics.DrawString(DataCell.Value.ToString(), oFontData, New SolidBrush(DataCell.InheritedStyle.ForeColor), New RectangleF(ofCoord_X(ofCoord_Column), ofCoord_Y_Default, ofColWidth(ofCoord_Column), ofColHeaderHeight), oStringFormat)
                ofCoord_Column += 1
            Next
        Next

        ' The report is always a single page, so no further PrintPage call follows.
        e.HasMorePages = False
    End Sub

    ''' <summary>
    ''' Prints only when the dialog returns OK; Print then raises the PrintPage handler above.
    ''' </summary>
    Public Sub OSA_Print()

        Dim oResult As DialogResult

        ' Under Mono the print dialog wraps the controller it finds on the document, and a preview
        ' leaves its own there (the job would go to it): each print starts from the printer's one,
        ' as a new document has.
        OSA_PrintDocument.PrintController = New Printing.StandardPrintController
        OSA_PrintDialog.Document = OSA_PrintDocument
        oResult = OSA_PrintDialog.ShowDialog()

        If oResult = Windows.Forms.DialogResult.OK Then
            OSA_PrintDocument.Print()
        End If

    End Sub

    ''' <summary>
    ''' Shows the preview, which runs the PrintPage handler to render the page. Any exception thrown
    ''' while doing so is shown in a message box and not passed on.
    ''' </summary>
    Public Sub OSA_PrintPreview()

        Try

            ' Under Mono the preview draws into its own controller only if the document's is not the
            ' print dialog's wrapper, which it would print to the printer with.
            OSA_PrintDocument.PrintController = New Printing.StandardPrintController
            OSA_PrintPreviewDialog.ShowDialog()

        Catch ex As Exception
            MessageBox.Show(ex.Message)

        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Rebuilds the main menu from scratch: the menu bar, the File submenu and the Help submenu are
    ''' cleared first, so repeated calls do not add items twice.
    ''' </summary>
    Public Sub TLS_DrawMenuBar()

        MainMenu.Items.Clear()

        Menu_File.DropDownItems.Clear()

        Menu_File.DropDownItems.Add(Menu_File_Refresh)
        Menu_File.DropDownItems.Add(Menu_File_Open)
        Menu_File.DropDownItems.Add(Seperator1)
        Menu_File.DropDownItems.Add(Menu_File_SaveScript)
        Menu_File.DropDownItems.Add(Menu_File_LoadScript)
        Menu_File.DropDownItems.Add(Menu_File_ClearScript)
        Menu_File.DropDownItems.Add(Seperator3)
        Menu_File.DropDownItems.Add(Menu_File_Exit)

        MainMenu.Items.Add(Menu_File)

        Menu_Help.DropDownItems.Clear()
        Menu_Help.DropDownItems.Add(Menu_Help_Upload)

        ' The firmware-update and resource-file entries are added only when a connection is open
        ' and the model string exactly matches one of these names. The string compare is
        ' case-sensitive.
        If Connection.Connected = True And (Connection.InstrumentModel = "FTE 7000-A (OTDR)" Or Connection.InstrumentModel = "OFT-3 v2 (OTDR)" Or _
            Connection.InstrumentModel = "OTR-700 (OTDR)" Or Connection.InstrumentModel = "OVR Bobcat II (OTDR)" Or _
            Connection.InstrumentModel = "FTE 7000-A" Or Connection.InstrumentModel = "OFT-3 v2" Or _
            Connection.InstrumentModel = "OTR-700" Or Connection.InstrumentModel = "OVR Bobcat II" Or _
            Connection.InstrumentModel = "FTE-8100 (OSA)" Or Connection.InstrumentModel = "FIS OSR-80 (OSA)" Or _
            Connection.InstrumentModel = "OFT DWDM-2 (OSA)" Or Connection.InstrumentModel = "??? (8100 OSA)" Or _
            Connection.InstrumentModel = "FTE-5100-A" Or Connection.InstrumentModel = "FTE 5000-A" Or Connection.InstrumentModel = "OV4") Then
            Menu_Help.DropDownItems.Add(Menu_Help_7000AFirmwareUpdate)
            Menu_Help.DropDownItems.Add(Menu_Help_LoadResourceFiles)
        End If
        Menu_Help.DropDownItems.Add(Seperator4)
        Menu_Help.DropDownItems.Add(Menu_Help_About)
        Me.MainMenu.Items.Add(Menu_Help)

        ' The form and the TLS tab page get the same background tint.
        Me.BackColor = Color.FromArgb(225, 210, 210)
        Me.TLS_Tab_Page.BackColor = Color.FromArgb(225, 210, 210)

    End Sub


    ''' <summary>
    ''' Appends items without clearing the strip. The click handler's positions 0, 1 and 2 match
    ''' TSB_Open, the first separator and TSB_Connect only when the strip was empty before this
    ''' call.
    ''' </summary>
    Public Sub TLS_DrawToolBar()
        MainToolStrip.Items.Add(TSB_Open)
        MainToolStrip.Items.Add(New ToolStripSeparator)
        MainToolStrip.Items.Add(TSB_Connect)
        MainToolStrip.Items.Add(New ToolStripSeparator)
        MainToolStrip.Items.Add(TSB_TLS_SaveAsButton)
        MainToolStrip.Items.Add(TSB_TLS_LoadButton)
        MainToolStrip.Items.Add(TSB_TLS_ClearButton)
        MainToolStrip.Items.Add(TSB_ConnectionStatus)
    End Sub

    ''' <summary>
    ''' Identifies the clicked item by its fixed position in the strip; only position 2 triggers any
    ''' action.
    ''' </summary>
    Public Sub TLS_ToolBarClickHandler(ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs)

        If MainToolStrip.Items(0).Equals(e.ClickedItem) Then
            'Button 1, open a saved trace
        ElseIf MainToolStrip.Items(1).Equals(e.ClickedItem) Then
        ElseIf MainToolStrip.Items(2).Equals(e.ClickedItem) Then
            'button 3, to launch VI's
            If Connection.Connected Then
                ' Picks the VI form by exact model string, and two OSA models share frmOSAVI. With
                ' any other model, or with no connection, nothing opens.
                If (Connection.InstrumentModel = "OVX (OTDR)") Then
                    frmOTDRVI.Show()
                ElseIf (Connection.InstrumentModel = "OVP (OTDR)") Then
                    frmOVPVI.Show()
                ElseIf (Connection.InstrumentModel = "CWDM (OSA)") Then
                    frmOSAVI.Show()
                ElseIf (Connection.InstrumentModel = "OSX (OSA)") Then
                    frmOSAVI.Show()
                ElseIf (Connection.InstrumentModel = "TLS (Tunable Source)") Then
                    frmTLSVI.Show()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Enables all four add buttons together; DisableAddButtons below turns off the same four.
    ''' </summary>
    Public Sub EnableAddButtons()
        TLS_AddToScript_Button.Enabled = True
        TLS_AddToSub1_Button.Enabled = True
        TLS_AddToSub2_Button.Enabled = True
        TLS_AddToSub3_Button.Enabled = True
    End Sub


    Public Sub DisableAddButtons()
        TLS_AddToScript_Button.Enabled = False
        TLS_AddToSub1_Button.Enabled = False
        TLS_AddToSub2_Button.Enabled = False
        TLS_AddToSub3_Button.Enabled = False
    End Sub

    ''' <summary>
    ''' Each command index sets the parameter labels and enables only the boxes that command uses.
    ''' Commands with parameters disable the add buttons, while commands without any enable them at
    ''' once. An index outside 0 to 13, such as -1, leaves the fields as they were.
    ''' </summary>
    Public Sub TLS_Command_ComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TLS_Command_ComboBox.SelectedIndexChanged

        If (TLS_Command_ComboBox.SelectedIndex = 0 Or TLS_Command_ComboBox.SelectedIndex = 1 Or TLS_Command_ComboBox.SelectedIndex = 2) Then
            DisableAddButtons()
            'select channel or set channel or get channel
            TLS_Parameter1_Label.Text = "Channel #"
            TLS_Parameter1_TextBox.Enabled = True
            TLS_Parameter2_Label.Text = "Parameter 2: N/A"
            TLS_Parameter2_TextBox.Enabled = False
            TLS_Parameter3_Label.Text = "Parameter 3: N/A"
            TLS_Parameter3_TextBox.Enabled = False
            TLS_Parameter4_Label.Text = "Parameter 4: N/A"
            TLS_Parameter4_TextBox.Enabled = False
        ElseIf (TLS_Command_ComboBox.SelectedIndex = 3) Then
            'set power
            'Multiply the power level by 100 (e.g. 12.5dB = 12.5*100 = 1250)
            DisableAddButtons()
            TLS_AddToScript_Button.Enabled = False
            ' With the value in hundredths of a dB, the range 800-1400 means 8.00 to 14.00 dB.
            TLS_Parameter1_Label.Text = "Power Level (dB*100, 800-1400)"
            TLS_Parameter1_TextBox.Enabled = True
            TLS_Parameter2_Label.Text = "Parameter 2: N/A"
            TLS_Parameter2_TextBox.Enabled = False
            TLS_Parameter3_Label.Text = "Parameter 3: N/A"
            TLS_Parameter3_TextBox.Enabled = False
            TLS_Parameter4_Label.Text = "Parameter 4: N/A"
            TLS_Parameter4_TextBox.Enabled = False
        ElseIf (TLS_Command_ComboBox.SelectedIndex = 4) Then
            'set dwell
            DisableAddButtons()
            'Multiply dwell time in seconds by 100 (e.g. 5.00s = 5*100 = 500)
            TLS_Parameter1_Label.Text = "Dwell Time (in 100ths of a second)"
            TLS_Parameter1_TextBox.Enabled = True
            TLS_Parameter2_Label.Text = "Parameter 2: N/A"
            TLS_Parameter2_TextBox.Enabled = False
            TLS_Parameter3_Label.Text = "Parameter 3: N/A"
            TLS_Parameter3_TextBox.Enabled = False
            TLS_Parameter4_Label.Text = "Parameter 4: N/A"
            TLS_Parameter4_TextBox.Enabled = False
        ElseIf (TLS_Command_ComboBox.SelectedIndex = 5 Or _
                TLS_Command_ComboBox.SelectedIndex = 6 Or _
                TLS_Command_ComboBox.SelectedIndex = 7 Or _
                TLS_Command_ComboBox.SelectedIndex = 8 Or _
                TLS_Command_ComboBox.SelectedIndex = 9 Or _
                TLS_Command_ComboBox.SelectedIndex = 12 Or _
                TLS_Command_ComboBox.SelectedIndex = 13) Then
            'get All params (no add)
            'low level off (no add)
            'laser on/off (no add)
            'set shutter (no add)
            'low level on (no add)
            'select sweep, special sweep (no add)
            'play (no add)
            EnableAddButtons()
            ' These commands take no parameters, so every box is disabled and the add buttons are
            ' already on.
            TLS_Parameter1_Label.Text = "Parameter 1: N/A"
            TLS_Parameter1_TextBox.Enabled = False
            TLS_Parameter2_Label.Text = "Parameter 2: N/A"
            TLS_Parameter2_TextBox.Enabled = False
            TLS_Parameter3_Label.Text = "Parameter 3: N/A"
            TLS_Parameter3_TextBox.Enabled = False
            TLS_Parameter4_Label.Text = "Parameter 4: N/A"
            TLS_Parameter4_TextBox.Enabled = False

        ElseIf (TLS_Command_ComboBox.SelectedIndex = 10) Then
            'set sweep
            DisableAddButtons()
            ' Set sweep uses three boxes: the channel, the power in dB*100, and the duration in
            ' hundredths of a second. For example, 2.5 s is entered as 250.
            TLS_Parameter1_Label.Text = "Channel #"
            TLS_Parameter1_TextBox.Enabled = True
            TLS_Parameter2_Label.Text = "Power Level (dB*100, 800-1400)"
            TLS_Parameter2_TextBox.Enabled = True
            'Multiply dwell time in seconds by 100 (e.g. 5.00s = 5*100 = 500)
            TLS_Parameter3_Label.Text = "Duration (in 100ths of a second)"
            TLS_Parameter3_TextBox.Enabled = True
            TLS_Parameter4_Label.Text = "Parameter 4: N/A"
            TLS_Parameter4_TextBox.Enabled = False
        ElseIf (TLS_Command_ComboBox.SelectedIndex = 11) Then
            'wait
            DisableAddButtons()
            ' The delay is also in hundredths of a second, so 1.5 s is entered as 150.
            TLS_Parameter1_Label.Text = "Delay Time (in 100ths of a second)"
            TLS_Parameter1_TextBox.Enabled = True
            TLS_Parameter2_Label.Text = "Parameter 2: N/A"
            TLS_Parameter2_TextBox.Enabled = False
            TLS_Parameter3_Label.Text = "Parameter 3: N/A"
            TLS_Parameter3_TextBox.Enabled = False
            TLS_Parameter4_Label.Text = "Parameter 4: N/A"
            TLS_Parameter4_TextBox.Enabled = False
        End If

        ' Runs after every selection, including unhandled indexes, once the boxes and add buttons
        ' for the command have been set.
        TLS_CheckInput()

    End Sub

End Class
