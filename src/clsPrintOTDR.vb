' Prints an OTDR trace report through a PrintDocument whose BeginPrint and PrintPage events drive
' the whole job. BeginPrint reads the trace file named by frmMain.PrimaryTrace and checks it for
' an [LTS] block. It also resets the cursors that carry state from page to page. PrintPage draws
' the first page's header, a clipboard snapshot of frmMain.OTDR_Graph and the optional LTS table.
' It then draws the event table from frmMain.EventList, the first link row and the schematic image
' in horizontal strips. When content no longer fits, PrintPage draws the footer, stores where it
' stopped, sets HasMorePages and returns, so the next call resumes from there.
Imports System.Drawing.Printing

Public Class clsPrintOTDR

    ''' <summary>
    ''' Index of the next EventList row to print. PrintPage starts its row loop here, so a table
    ''' split across pages resumes where the previous page stopped. It is set to the row count once
    ''' every row is out.
    ''' </summary>
    Private EventRowPosition As Int16
    Private NewPage As Boolean
    ''' <summary>
    ''' Current page number, shown by DrawFooter. PrintPage treats the value 1 as the page that
    ''' carries the header, graph and LTS table.
    ''' </summary>
    Private PageNumber As Int16
    Private NumPages As Int16 = 1
    ''' <summary>
    ''' Running vertical drawing position. It is reset near the top margin at the start of each page
    ''' and advanced by every routine that draws a block, so the next block lands below the last.
    ''' </summary>
    Private TopMargin As Int16
    ''' <summary>
    ''' Row height for all boxed cells, measured from the header text in DrawHeader or
    ''' DrawHeader_Telcordia. Only the first page sets it and later pages reuse the value, so the
    ''' header must be drawn before any table row.
    ''' </summary>
    Private BoxHeight As Int32
    ''' <summary>
    ''' Width of each event-table column, computed on page 1 from the margin width and column count
    ''' and kept for later pages.
    ''' </summary>
    Private EventWidth As Int16
    ''' <summary>
    ''' Share of PassFailWidthMod spread over the columns after the P/F column; see the worked
    ''' example in PrintPage.
    ''' </summary>
    Private EventWidthDiff As UInt16
    Private EventImageList As ImageList
    ''' <summary>
    ''' Amount by which the P/F column is drawn narrower than the other columns.
    ''' </summary>
    Private PassFailWidthMod As UInt16 = 40
    ''' <summary>
    ''' Full text of the trace file, read in BeginPrint and searched by GetLTSData.
    ''' </summary>
    Public TraceData As String
    ''' <summary>
    ''' True when BeginPrint finds an [LTS] tag in TraceData; it decides whether page 1 gets the LTS
    ''' table.
    ''' </summary>
    Private HasLTSData As Boolean = False
    ''' <summary>
    ''' Keeps the link row from being drawn a second time when PrintPage runs again for a later
    ''' page.
    ''' </summary>
    Private LinkEventAlreadyDrawn As Boolean = False
    ''' <summary>
    ''' X position in the schematic image where the next strip starts. It survives between pages, so
    ''' a schematic split over pages continues with the next unprinted strip. Because it starts at
    ''' 10, the leftmost 10 pixels are never printed.
    ''' </summary>
    Private xCoordinateOfSchematicImage = 10
    'Embedded LTS data
    Public Abs850 As String
    Public Abs1300 As String
    Public Abs1310 As String
    Public Abs1490 As String
    Public Abs1550 As String
    Public Abs1625 As String
    ''' <summary>
    ''' Abs and Rel fields hold the text found between their LTS tags, unit suffix included, and are
    ''' printed as they stand. Ref fields are derived from them in GetLTSData.
    ''' </summary>
    Public Rel850 As String
    Public Rel1300 As String
    Public Rel1310 As String
    Public Rel1490 As String
    Public Rel1550 As String
    Public Rel1625 As String
    Public Ref850 As String
    Public Ref1300 As String
    Public Ref1310 As String
    Public Ref1490 As String
    Public Ref1550 As String
    Public Ref1625 As String

    ''' <summary>
    ''' Fonts are created once per instance and shared by every page; the header routines derive
    ''' further fonts from PrintFont.
    ''' </summary>
    Private PrintFont As New Font("Microsoft Sans Serif", 8, FontStyle.Regular, GraphicsUnit.Point)
    Private BoldFont As New Font("Microsoft Sans Serif", 8, FontStyle.Bold, GraphicsUnit.Point)

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below bind BeginPrint and PrintPage to this
    ''' document.
    ''' </summary>
    Public WithEvents PrintDocument As New Printing.PrintDocument

    ''' <summary>
    ''' Runs once before the first page of each print job. It must leave PageNumber at 1 and the
    ''' row, link and schematic cursors at their start. PrintPage only draws the header and graph
    ''' when PageNumber is 1, and it resumes every other block from these fields.
    ''' </summary>
    Public Sub PrintDocument_BeginPrint(ByVal sender As Object, ByVal e As Printing.PrintEventArgs) Handles PrintDocument.BeginPrint

        PageNumber = 1
        NewPage = True

        ' The .SOR test ignores case because of ToUpper. For any other extension
        ' frmOTDRHeader.ReadHeader is called with the trace path before any page is drawn.
        ' DrawHeader uses the same test to pick its layout.
        If frmMain.PrimaryTrace.Node.Name.ToUpper.EndsWith(".SOR") = False Then
            frmOTDRHeader.ReadHeader(frmMain.PrimaryTrace.Node.Name)
        End If

        If frmMain.EventList.Items.Count > 12 Then

            ' Page-count estimate from the event count. For 50 events, (50 - 11) / 36 = 1.08
            ' rounds up to 2, giving 3. With 12 or fewer events the field keeps its previous
            ' value, 1 on first use.
            NumPages = 1 + Math.Ceiling((frmMain.EventList.Items.Count - 11) / 36)

        End If

        ' Node.Name is used as the file path. The whole file is read into TraceData so GetLTSData
        ' can search it later without reopening the file.
        Dim sr As New IO.StreamReader(frmMain.PrimaryTrace.Node.Name)

        TraceData = sr.ReadToEnd
        sr.Close()

        HasLTSData = False
        ' IndexOf returns -1 when the tag is missing and 0 when the file starts with it, so this
        ' test only passes for a tag found after the first character.
        If TraceData.IndexOf("[LTS]") > 0 Then
            HasLTSData = True
        End If

        ' Reset the cursors PrintPage advances across pages; otherwise a second print from the
        ' same instance would start past the end of the event list and the schematic.
        EventRowPosition = 0
        xCoordinateOfSchematicImage = 10
        LinkEventAlreadyDrawn = False

    End Sub

    ''' <summary>
    ''' Called once per page by the PrintDocument. Page 1 draws the header, graph and LTS table.
    ''' Every page then continues the event table while rows remain, draws the link row once after
    ''' the last event, and fills the rest with schematic strips. Setting e.HasMorePages to True and
    ''' returning asks for another call; False ends the job.
    ''' </summary>
    Private Sub PrintDocument_PrintPage(ByVal sender As Object, ByVal e As Printing.PrintPageEventArgs) Handles PrintDocument.PrintPage

        ' Each page starts 20 units above the top margin; the header routines start a further
        ' BoxHeight higher.
        TopMargin = e.MarginBounds.Top - 20

        If PageNumber = 1 Then

            ' DrawHeader must come first: it sets BoxHeight and moves TopMargin below the header,
            ' and everything drawn afterwards uses both.
            DrawHeader(e)

            Dim w As Int16 = frmMain.OTDR_Graph.Width
            Dim h As Int16 = frmMain.OTDR_Graph.Height
            ' The graph is printed at a fixed height-to-width ratio: a content width of 650 gives
            ' a height of about 351.
            Dim ScaleFactor As Single = 0.54022986F
            Dim ContentWidth As Int16 = e.MarginBounds.Right - e.MarginBounds.Left
            Dim ContentHeight As Single = ScaleFactor * ContentWidth


            ' Column widths, worked for a content width of 650 and 7 columns. 650 / 7 = 92.86
            ' rounds to 93 in Int16, and 40 / 6 = 6.67 rounds to 7 in UInt16, so EventWidth
            ' becomes 100. The P/F column is then 100 - 40 - 7 = 53 wide. Column k (k of 2 or
            ' more) has its box at Left + 100k - 47, so column 2 starts at Left + 153, right after
            ' P/F.
            EventWidth = ContentWidth / frmMain.EventList.Columns.Count

            EventWidthDiff = PassFailWidthMod / (frmMain.EventList.Columns.Count - 1)

            EventWidth = EventWidth + EventWidthDiff

            ' The legend is shown and the control resized to 867 by 470 only while it is copied,
            ' so the printed snapshot has the same pixel size whatever the window size. Both are
            ' restored straight after, leaving the screen view unchanged.
            frmMain.OTDR_Graph.GraphPane.Legend.IsVisible = True

            frmMain.OTDR_Graph.Width = 867
            frmMain.OTDR_Graph.Height = 470


            ' Copy(False) places the graph image on the clipboard, and GetImage reads it below.
            ' Clearing first means an older clipboard image is not left in place. The user's
            ' clipboard contents are replaced as a side effect.
            Clipboard.Clear()
            frmMain.OTDR_Graph.Copy(False)

            frmMain.OTDR_Graph.GraphPane.Legend.IsVisible = False

            frmMain.OTDR_Graph.Width = w
            frmMain.OTDR_Graph.Height = h

            Dim myImage As Image = Clipboard.GetImage

            ' The snapshot is stretched to the full content width and the ratio height, then
            ' outlined with a border.
            e.Graphics.DrawImage(myImage, e.MarginBounds.Left, TopMargin, ContentWidth, ContentHeight)
            e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left, TopMargin, ContentWidth, ContentHeight)
            ' Skip below the graph plus one empty row of BoxHeight.
            TopMargin = TopMargin + (ContentHeight + BoxHeight)

            ' GetLTSData fills the Abs, Rel and Ref fields from TraceData. DrawLTSData then prints
            ' them and moves TopMargin down five rows.
            If HasLTSData Then
                GetLTSData()
                DrawLTSData(e)
            End If

        End If

        ' The table header is redrawn on every page that still has event rows. Once
        ' EventRowPosition reaches the row count, later pages skip straight to the schematic.
        If frmMain.EventList.Items.Count > 0 And EventRowPosition < frmMain.EventList.Items.Count Then
            ' draw header of listview
            e.Graphics.DrawString(frmMain.EventList.Columns.Item(0).Text, PrintFont, Brushes.Black, e.MarginBounds.Left + (EventWidth * 0), TopMargin + 2)
            e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + (EventWidth * 0), TopMargin, EventWidth, BoxHeight)

            ' The printed columns do not copy the ListView one to one: the P/F label takes column
            ' 1, and the ListView's column 1 title moves to column 2. Text is drawn
            ' PassFailWidthMod left of its column slot and the box a further EventWidthDiff left.
            ' In the example above, text therefore sits 7 units inside its box.
            e.Graphics.DrawString("P/F", PrintFont, Brushes.Black, e.MarginBounds.Left + (EventWidth * 1) + 4, TopMargin + 2)
            e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + (EventWidth * 1), TopMargin, EventWidth - PassFailWidthMod - EventWidthDiff, BoxHeight)

            e.Graphics.DrawString(frmMain.EventList.Columns.Item(1).Text, PrintFont, Brushes.Black, e.MarginBounds.Left + (EventWidth * 2) - PassFailWidthMod, TopMargin + 2)
            e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + (EventWidth * 2) - PassFailWidthMod - EventWidthDiff, TopMargin, EventWidth, BoxHeight)


            ' The splice and ORL labels show the thresholds read from frmMain at print time.
            ' PrintEventRow compares against the My.Settings values.
            e.Graphics.DrawString("Splice (< " + frmMain.PassFailThreshSplice.ToString + "dB)", PrintFont, Brushes.Black, e.MarginBounds.Left + (EventWidth * 3) - PassFailWidthMod, TopMargin + 2)
            e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + (EventWidth * 3) - PassFailWidthMod - EventWidthDiff, TopMargin, EventWidth, BoxHeight)

            e.Graphics.DrawString("2 Point", PrintFont, Brushes.Black, e.MarginBounds.Left + (EventWidth * 4) - PassFailWidthMod, TopMargin + 2)
            e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + (EventWidth * 4) - PassFailWidthMod - EventWidthDiff, TopMargin, EventWidth, BoxHeight)

            e.Graphics.DrawString("dB/Km", PrintFont, Brushes.Black, e.MarginBounds.Left + (EventWidth * 5) - PassFailWidthMod, TopMargin + 2)
            e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + (EventWidth * 5) - PassFailWidthMod - EventWidthDiff, TopMargin, EventWidth, BoxHeight)

            e.Graphics.DrawString("Type (ORL < " + frmMain.PassFailThreshORL.ToString + ")", PrintFont, Brushes.Black, e.MarginBounds.Left + (EventWidth * 6) - PassFailWidthMod, TopMargin + 2)
            e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + (EventWidth * 6) - PassFailWidthMod - EventWidthDiff, TopMargin, EventWidth, BoxHeight)

            TopMargin = TopMargin + BoxHeight
            NewPage = False

            ' Each row is drawn first and the fit test runs afterwards, so the row that reaches
            ' the bottom is already on this page. HasMorePages is set True here and only cleared
            ' at the end of the job.
            For i As Int16 = EventRowPosition To frmMain.EventList.Items.Count - 1
                PrintEventRow(i, e)
                e.HasMorePages = True
                ' Break only when the next row would cross the bottom margin and rows remain;
                ' after the last row the page goes on with the link row and schematic. Example:
                ' with bottom 1050, TopMargin 1040 and BoxHeight 20, 1060 > 1050, so the remaining
                ' rows go to the next page.
                If TopMargin + BoxHeight > e.MarginBounds.Bottom And i < (frmMain.EventList.Items.Count - 1) Then
                    ' branch to next page
                    DrawFooter(e)
                    ' The next call resumes at the row after the last one printed.
                    EventRowPosition = i + 1
                    NewPage = True
                    PageNumber = PageNumber + 1
                    e.HasMorePages = True
                    Exit Sub
                End If
            Next

            ' Marks the table as finished so later pages skip it.
            EventRowPosition = frmMain.EventList.Items.Count

            ' Only LinkList's first item is printed, once, right after the last event row, on
            ' whichever page that row lands.
            If frmMain.LinkList.Items.Count > 0 And LinkEventAlreadyDrawn = False Then

                ' The link row uses its sub-items in table order (1 in P/F, 2 in column 2, and so
                ' on). Event rows instead take pass/fail from sub-item 6 and shift the rest.
                Dim LinkRow As ListViewItem = frmMain.LinkList.Items(0)

                ' Image 3 of ImageListRed is also the icon PrintEventRow uses for End events.
                e.Graphics.DrawImage(frmMain.ImageListRed.Images(3), e.MarginBounds.Left + 5, TopMargin + 2)
                e.Graphics.DrawString(LinkRow.Text, BoldFont, Brushes.Black, e.MarginBounds.Left + 28, TopMargin + 2)
                e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left, TopMargin, EventWidth, BoxHeight)


                If LinkRow.SubItems.Item(1).Text = "Pass" Then
                    e.Graphics.DrawString(LinkRow.SubItems.Item(1).Text, BoldFont, Brushes.Black, e.MarginBounds.Left + (EventWidth * 1) + 4, TopMargin + 2)
                Else
                    e.Graphics.DrawString(LinkRow.SubItems.Item(1).Text, BoldFont, Brushes.Red, e.MarginBounds.Left + (EventWidth * 1) + 4, TopMargin + 2)
                End If
                e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + (EventWidth * 1), TopMargin, EventWidth - PassFailWidthMod - EventWidthDiff, BoxHeight)

                e.Graphics.DrawString(LinkRow.SubItems.Item(2).Text, BoldFont, Brushes.Black, e.MarginBounds.Left + (EventWidth * 2) - PassFailWidthMod, TopMargin + 2)
                e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + (EventWidth * 2) - PassFailWidthMod - EventWidthDiff, TopMargin, EventWidth, BoxHeight)

                e.Graphics.DrawString(LinkRow.SubItems.Item(3).Text, BoldFont, Brushes.Black, e.MarginBounds.Left + (EventWidth * 3) - PassFailWidthMod, TopMargin + 2)
                e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + (EventWidth * 3) - PassFailWidthMod - EventWidthDiff, TopMargin, EventWidth, BoxHeight)

                ' The column 4 value uses the same Pass test as the P/F cell: it is red whenever
                ' sub-item 1 is anything other than exactly Pass.
                If LinkRow.SubItems.Item(1).Text = "Pass" Then
                    e.Graphics.DrawString(LinkRow.SubItems.Item(4).Text, BoldFont, Brushes.Black, e.MarginBounds.Left + (EventWidth * 4) - PassFailWidthMod, TopMargin + 2)
                Else
                    e.Graphics.DrawString(LinkRow.SubItems.Item(4).Text, BoldFont, Brushes.Red, e.MarginBounds.Left + (EventWidth * 4) - PassFailWidthMod, TopMargin + 2)
                End If
                e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + (EventWidth * 4) - PassFailWidthMod - EventWidthDiff, TopMargin, EventWidth, BoxHeight)

                e.Graphics.DrawString(LinkRow.SubItems.Item(5).Text, BoldFont, Brushes.Black, e.MarginBounds.Left + (EventWidth * 5) - PassFailWidthMod, TopMargin + 2)
                e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + (EventWidth * 5) - PassFailWidthMod - EventWidthDiff, TopMargin, EventWidth, BoxHeight)

                e.Graphics.DrawString(LinkRow.SubItems.Item(6).Text, BoldFont, Brushes.Black, e.MarginBounds.Left + (EventWidth * 6) - PassFailWidthMod, TopMargin + 2)
                e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + (EventWidth * 6) - PassFailWidthMod - EventWidthDiff, TopMargin, EventWidth, BoxHeight)

                LinkEventAlreadyDrawn = True

                ' Advance two rows: one for the link row and one blank spacer before the
                ' schematic.
                TopMargin = TopMargin + BoxHeight
                TopMargin = TopMargin + BoxHeight

            End If

        End If

        'Draw schematic, split over several strips and pages if needed

        Dim HeightDivisor As Int32 = 120
        ' Strips are 120 pixels high, and their widths are whole multiples of 165.
        Dim WidthDivisor As Int32 = 165

        ' Without a schematic the current page is the last one.
        If frmMain.PictureBox_Schematic.Image Is Nothing Then

            DrawFooter(e)
            e.HasMorePages = False
            Exit Sub

        Else

            Dim TempImage As Image = frmMain.PictureBox_Schematic.Image

            ' Each pass copies one strip of the schematic and draws it below the previous one.
            ' TopMargin moves 130 per strip (120 plus a 10 gap), which matches the fit test. So a
            ' new page starts whenever a full strip would cross the bottom margin.
            While xCoordinateOfSchematicImage < TempImage.Width

                'Start a new page when the next strip does not fit
                If TopMargin + 130 > e.MarginBounds.Bottom Then

                    ' xCoordinateOfSchematicImage is kept as is. The next page skips the header,
                    ' table and link row and resumes with the first unprinted strip.
                    DrawFooter(e)

                    NewPage = True
                    PageNumber = PageNumber + 1
                    e.HasMorePages = True
                    Exit Sub

                Else

                    ' Round the content width down to a multiple of WidthDivisor: 650 / 165 = 3.94
                    ' floors to 3, giving 495. With that width a 1200-pixel image is cut at x =
                    ' 10, 505 and 1000, and the loop stops at 1495.
                    Dim SnipWidth As Integer = Math.Floor((e.MarginBounds.Right - e.MarginBounds.Left) / WidthDivisor) * WidthDivisor

                    Dim sourceRectangle As New Rectangle(xCoordinateOfSchematicImage, 0, SnipWidth, HeightDivisor)
                    Dim tempBitmap As Bitmap = New Bitmap(sourceRectangle.Width, sourceRectangle.Height)
                    Dim tempGraphics As Graphics = Graphics.FromImage(tempBitmap)

                    ' The strip is copied pixel for pixel into its own bitmap, which is then drawn
                    ' at the left margin.
                    tempGraphics.DrawImage(TempImage, New Rectangle(0, 0, sourceRectangle.Width, sourceRectangle.Height), sourceRectangle, GraphicsUnit.Pixel)

                    e.Graphics.DrawImage(tempBitmap, e.MarginBounds.Left, TopMargin)

                    'Shift in x (width) direction
                    xCoordinateOfSchematicImage = xCoordinateOfSchematicImage + SnipWidth
                    'Shift down by height of previous image +10 to give the image a 10 pixel buffer
                    TopMargin = TopMargin + tempBitmap.Height + 10
                    ' Both objects are created for each strip, so each pass disposes them.
                    tempGraphics.Dispose()
                    tempBitmap.Dispose()

                End If

            End While

        End If

        ' All strips are printed; this is the final page.
        TopMargin = TopMargin + frmMain.PictureBox_Schematic.Height
        DrawFooter(e)
        e.HasMorePages = False

    End Sub

    ''' <summary>
    ''' Draws one event row at TopMargin and advances TopMargin by BoxHeight. It reads sub-items 6
    ''' (pass/fail), 1 (distance), 2 (splice), 3 (2 point), 4 (dB/Km) and 5 (type). Every EventList
    ''' item therefore needs at least seven sub-items.
    ''' </summary>
    Private Sub PrintEventRow(ByVal EventRow As Int16, ByVal e As Printing.PrintPageEventArgs)

        Dim RowItem As ListViewItem = frmMain.EventList.Items(EventRow)
        Dim EventIsFault As Boolean = False
        ' Text starts 28 units in so the type icon, drawn later at Left + 5, has room in the same
        ' cell.
        e.Graphics.DrawString(RowItem.Text, PrintFont, Brushes.Black, e.MarginBounds.Left + 28, TopMargin + 2)
        e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left, TopMargin, EventWidth, BoxHeight)

        ' draw pass fail column
        If RowItem.SubItems(6).Text = "Fail" Then
            ' Only an exact Fail sets the flag, which is the second condition for colouring the
            ' splice and type cells red.
            EventIsFault = True
            e.Graphics.DrawString(RowItem.SubItems(6).Text, PrintFont, Brushes.Red, e.MarginBounds.Left + (EventWidth * 1) + 4, TopMargin + 2)
        Else
            e.Graphics.DrawString(RowItem.SubItems(6).Text, PrintFont, Brushes.Black, e.MarginBounds.Left + (EventWidth * 1) + 4, TopMargin + 2)
        End If
        e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + (EventWidth * 1), TopMargin, EventWidth - PassFailWidthMod - EventWidthDiff, BoxHeight)

        ' draw dist column
        e.Graphics.DrawString(RowItem.SubItems.Item(1).Text, PrintFont, Brushes.Black, e.MarginBounds.Left + (EventWidth * 2) - PassFailWidthMod, TopMargin + 2)
        e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + (EventWidth * 2) - PassFailWidthMod - EventWidthDiff, TopMargin, EventWidth, BoxHeight)

        ' draw splice column
        If RowItem.SubItems.Item(2).Text = "N/A" Then
            e.Graphics.DrawString(RowItem.SubItems.Item(2).Text, PrintFont, Brushes.Black, e.MarginBounds.Left + (EventWidth * 3) - PassFailWidthMod, TopMargin + 2)
        Else

            ' The last three characters are dropped as a unit suffix before parsing, so "0.45 dB"
            ' parses as 0.45. CDbl throws if what remains is not a number.
            Dim SpliceValue As Double = CDbl(RowItem.SubItems.Item(2).Text.Substring(0, RowItem.SubItems.Item(2).Text.Length - 3))

            ' Red needs both a splice value above the My.Settings threshold and a failing row.
            ' With a threshold of 0.3, a value of 0.45 on a Pass row stays black.
            If SpliceValue > My.Settings.PassFailThreshSplice And EventIsFault = True Then
                e.Graphics.DrawString(RowItem.SubItems.Item(2).Text, PrintFont, Brushes.Red, e.MarginBounds.Left + (EventWidth * 3) - PassFailWidthMod, TopMargin + 2)
            Else
                e.Graphics.DrawString(RowItem.SubItems.Item(2).Text, PrintFont, Brushes.Black, e.MarginBounds.Left + (EventWidth * 3) - PassFailWidthMod, TopMargin + 2)
            End If


            e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + (EventWidth * 3) - PassFailWidthMod - EventWidthDiff, TopMargin, EventWidth, BoxHeight)
        End If


        ' draw 2 point column
        e.Graphics.DrawString(RowItem.SubItems.Item(3).Text, PrintFont, Brushes.Black, e.MarginBounds.Left + (EventWidth * 4) - PassFailWidthMod, TopMargin + 2)
        e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + (EventWidth * 4) - PassFailWidthMod - EventWidthDiff, TopMargin, EventWidth, BoxHeight)

        ' draw dB/Km column
        e.Graphics.DrawString(RowItem.SubItems.Item(4).Text, PrintFont, Brushes.Black, e.MarginBounds.Left + (EventWidth * 5) - PassFailWidthMod, TopMargin + 2)
        e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + (EventWidth * 5) - PassFailWidthMod - EventWidthDiff, TopMargin, EventWidth, BoxHeight)

        ' draw ORL column
        Dim ORL As Double = -9999

        ' The type text picks the icon from ImageListRed. ??? gets no icon, and any unlisted type
        ' falls back to image 0, the same icon as Sat and Refl.
        If RowItem.SubItems.Item(5).Text = "Splice" Then
            e.Graphics.DrawImage(frmMain.ImageListRed.Images(1), e.MarginBounds.Left + 5, TopMargin + 2)
        ElseIf RowItem.SubItems.Item(5).Text = "Gain" Then
            e.Graphics.DrawImage(frmMain.ImageListRed.Images(2), e.MarginBounds.Left + 5, TopMargin + 2)
        ElseIf RowItem.SubItems.Item(5).Text = "End" Then
            e.Graphics.DrawImage(frmMain.ImageListRed.Images(3), e.MarginBounds.Left + 5, TopMargin + 2)
        ElseIf RowItem.SubItems.Item(5).Text = "Ghost" Then
            e.Graphics.DrawImage(frmMain.ImageListRed.Images(4), e.MarginBounds.Left + 5, TopMargin + 2)
        ElseIf RowItem.SubItems.Item(5).Text = "???" Then
            ' leave blank
        ElseIf RowItem.SubItems.Item(5).Text = "Sat" Or RowItem.SubItems.Item(5).Text = "Refl." Then
            e.Graphics.DrawImage(frmMain.ImageListRed.Images(0), e.MarginBounds.Left + 5, TopMargin + 2)
            ' Only Sat and Refl. raise ORL to 9999; every other type stays at -9999. So in the
            ' test below only these two can turn red, and only on a failing row.
            ORL = 9999
        ElseIf RowItem.SubItems.Item(5).Text = "Macro" Then
            e.Graphics.DrawImage(frmMain.ImageListRed.Images(5), e.MarginBounds.Left + 5, TopMargin + 2)
        Else
            e.Graphics.DrawImage(frmMain.ImageListRed.Images(0), e.MarginBounds.Left + 5, TopMargin + 2)
        End If


        If ORL > My.Settings.PassFailThreshORL And EventIsFault = True Then
            e.Graphics.DrawString(RowItem.SubItems.Item(5).Text, PrintFont, Brushes.Red, e.MarginBounds.Left + (EventWidth * 6) - PassFailWidthMod, TopMargin + 2)
        Else
            e.Graphics.DrawString(RowItem.SubItems.Item(5).Text, PrintFont, Brushes.Black, e.MarginBounds.Left + (EventWidth * 6) - PassFailWidthMod, TopMargin + 2)
        End If
        e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + (EventWidth * 6) - PassFailWidthMod - EventWidthDiff, TopMargin, EventWidth, BoxHeight)

        ' Moves the cursor for the next row; PrintPage's fit test relies on it.
        TopMargin = TopMargin + BoxHeight

    End Sub

    ''' <summary>
    ''' Draws the header used for .SOR traces: the field grid from frmMain.Header, plus the scope
    ''' image from PrimaryTrace in a 300-wide panel at the right when one is present. It sets
    ''' BoxHeight and leaves TopMargin below the notes box. Unlike DrawHeader's other branch, it
    ''' prints no Job line.
    ''' </summary>
    Private Sub DrawHeader_Telcordia(ByVal e As Printing.PrintPageEventArgs)

        Dim LeftMargin As Int32 = e.MarginBounds.Left
        Dim ColWidth As Double = (e.MarginBounds.Right - e.MarginBounds.Left) / 2
        Dim HeaderText(11) As String

        HeaderText(0) = "Company Name: " + frmMain.Header.CompanyName
        HeaderText(1) = "Customer: " + frmMain.Header.Customer
        HeaderText(2) = "Test Date: " + frmMain.Header.TestDate
        HeaderText(3) = "Operator: " + frmMain.Header.OperatorName
        HeaderText(4) = "Model Number: " + frmMain.Header.ModelNumber
        HeaderText(5) = "Fiber Type: " + frmMain.Header.FiberType
        HeaderText(6) = "Serial Number: " + frmMain.Header.SerialNumber
        HeaderText(7) = "Cable Type: " + frmMain.Header.CableType
        HeaderText(8) = "Cable ID: " + frmMain.Header.CableID
        HeaderText(9) = "Location From: " + frmMain.Header.LocationFrom
        HeaderText(10) = "Fiber ID: " + frmMain.Header.FiberID
        HeaderText(11) = "Location To: " + frmMain.Header.LocationTo

        ' Row height is the measured height of the first header line plus 7 units of padding.
        ' Every boxed row in the report uses it.
        BoxHeight = e.Graphics.MeasureString(HeaderText(0), New Font(PrintFont, FontStyle.Regular), e.MarginBounds.Width).Height + 7
        ' The grid starts one row above TopMargin.
        Dim StartY As Integer = TopMargin - BoxHeight

        ' The image panel and the narrowed rows are used only when the trace has a non-empty scope
        ' image stream.
        If Not frmMain.PrimaryTrace.ScopeImageStream Is Nothing AndAlso Not frmMain.PrimaryTrace.ScopeImageStream.Length = 0 Then

            Dim MyImage As Image = Bitmap.FromStream(frmMain.PrimaryTrace.ScopeImageStream)
            Dim MyImageW, MyImageH As Int32
            MyImageW = MyImage.Width
            MyImageH = MyImage.Height

            ' Images are fitted to a panel 300 wide and 228 high at the right margin. A 296 by 220
            ' image is drawn as is. A 240 by 228 image is squeezed to 240 by 220 and placed 274
            ' from the right. Any other size is stretched to 296 by 220.
            If MyImageW = 296 And MyImageH = 220 Then
                e.Graphics.DrawImage(MyImage, e.MarginBounds.Right - 300, StartY)
                ' A white strip 10 wide and 250 tall is painted just right of the margin, covering
                ' anything drawn past it.
                e.Graphics.FillRectangle(Brushes.White, New Rectangle(e.MarginBounds.Right, StartY, 10, 250))
                e.Graphics.DrawRectangle(Pens.Black, New Rectangle(e.MarginBounds.Right - 300, StartY, 300, 228))
            ElseIf MyImageW = 240 And MyImageH = 228 Then
                Dim srcImage As Bitmap = New Bitmap(240, 220)
                Dim tempg As Graphics = Graphics.FromImage(srcImage)
                tempg.DrawImage(MyImage, 0, 0, srcImage.Width, srcImage.Height)
                tempg.Dispose()

                e.Graphics.DrawImage(srcImage, e.MarginBounds.Right - 274, StartY)
                srcImage.Dispose()
                e.Graphics.FillRectangle(Brushes.White, New Rectangle(e.MarginBounds.Right, StartY, 10, 250))
                e.Graphics.DrawRectangle(Pens.Black, New Rectangle(e.MarginBounds.Right - 300, StartY, 300, 228))
            Else
                Dim srcImage As Bitmap = New Bitmap(296, 220)
                Dim tempg As Graphics = Graphics.FromImage(srcImage)
                tempg.DrawImage(MyImage, 0, 0, srcImage.Width, srcImage.Height)
                tempg.Dispose()

                e.Graphics.DrawImage(srcImage, e.MarginBounds.Right - 300, StartY)
                srcImage.Dispose()
                e.Graphics.FillRectangle(Brushes.White, New Rectangle(e.MarginBounds.Right, StartY, 10, 250))
                e.Graphics.DrawRectangle(Pens.Black, New Rectangle(e.MarginBounds.Right - 300, StartY, 300, 228))
            End If

            ' data fields
            For i As Int16 = 0 To 3
                ' With the image, the text rows are 300 narrower, so they end where the image
                ' panel begins.
                e.Graphics.DrawRectangle(Pens.Black, New Rectangle(e.MarginBounds.Left, StartY, (e.MarginBounds.Right - e.MarginBounds.Left) - 300, BoxHeight))
                e.Graphics.DrawString(HeaderText(i), New Font(PrintFont, FontStyle.Regular), Brushes.Black, New RectangleF(e.MarginBounds.Left, StartY + 3, (e.MarginBounds.Right - e.MarginBounds.Left) - 300, BoxHeight))
                StartY = StartY + BoxHeight
            Next

            ' Next adds 1 and the body adds another, so i takes 4, 6, 8 and 10, and each row shows
            ' fields i and i + 1, ending with 10 and 11. Each half is ColWidth - 150 wide. For
            ' width 650 that is 325 - 150 = 175, and two halves give 350: the full width less the
            ' 300 image panel.
            For i As Int16 = 4 To 10
                e.Graphics.DrawRectangle(Pens.Black, New Rectangle(e.MarginBounds.Left, StartY, ColWidth - 150, BoxHeight))
                e.Graphics.DrawRectangle(Pens.Black, New Rectangle(e.MarginBounds.Left + ColWidth - 150, StartY, ColWidth - 150, BoxHeight))
                e.Graphics.DrawString(HeaderText(i), New Font(PrintFont, FontStyle.Regular), Brushes.Black, New RectangleF(e.MarginBounds.Left, StartY + 3, ColWidth - 150, BoxHeight))
                LeftMargin = LeftMargin + ColWidth - 150
                e.Graphics.DrawString(HeaderText(i + 1), New Font(PrintFont, FontStyle.Regular), Brushes.Black, New RectangleF(e.MarginBounds.Left + ColWidth - 150, StartY + 3, ColWidth - 150, BoxHeight))
                LeftMargin = e.MarginBounds.Left
                StartY = StartY + BoxHeight
                i = i + 1
            Next


            ' draw note
            e.Graphics.DrawRectangle(Pens.Black, New Rectangle(e.MarginBounds.Left, StartY, (e.MarginBounds.Right - e.MarginBounds.Left) - 300, (BoxHeight * 3) - 3))
            e.Graphics.DrawString(frmMain.Header.Notes, New Font(PrintFont, FontStyle.Regular), Brushes.Black, New RectangleF(e.MarginBounds.Left, StartY + 3, (e.MarginBounds.Right - e.MarginBounds.Left) - 300, (BoxHeight * 3) - 3))
            ' The notes box is 3 rows minus 3 high. TopMargin ends 21 units below its lower edge,
            ' where PrintPage then draws the graph.
            StartY = StartY + ((BoxHeight * 3) - 5)
            TopMargin = StartY + 23

        Else
            ' Without an image, the first two fields take full-width rows. The rest pair up in two
            ' halves of ColWidth: (2,3), (4,5), (6,7), (8,9), (10,11).
            For i As Int16 = 0 To 1
                e.Graphics.DrawRectangle(Pens.Black, New Rectangle(e.MarginBounds.Left, StartY, (e.MarginBounds.Right - e.MarginBounds.Left), BoxHeight))
                e.Graphics.DrawString(HeaderText(i), New Font(PrintFont, FontStyle.Regular), Brushes.Black, New RectangleF(e.MarginBounds.Left, StartY + 3, (e.MarginBounds.Right - e.MarginBounds.Left), BoxHeight))
                StartY = StartY + BoxHeight
            Next

            For i As Int16 = 2 To 10
                e.Graphics.DrawRectangle(Pens.Black, New Rectangle(e.MarginBounds.Left, StartY, ColWidth, BoxHeight))
                e.Graphics.DrawRectangle(Pens.Black, New Rectangle(e.MarginBounds.Left + ColWidth, StartY, ColWidth, BoxHeight))
                e.Graphics.DrawString(HeaderText(i), New Font(PrintFont, FontStyle.Regular), Brushes.Black, New RectangleF(e.MarginBounds.Left, StartY + 3, ColWidth, BoxHeight))
                LeftMargin = LeftMargin + ColWidth
                e.Graphics.DrawString(HeaderText(i + 1), New Font(PrintFont, FontStyle.Regular), Brushes.Black, New RectangleF(e.MarginBounds.Left + ColWidth, StartY + 3, ColWidth, BoxHeight))
                LeftMargin = e.MarginBounds.Left
                StartY = StartY + BoxHeight
                i = i + 1
            Next

            ' draw note
            e.Graphics.DrawRectangle(Pens.Black, New Rectangle(e.MarginBounds.Left, StartY, (e.MarginBounds.Right - e.MarginBounds.Left), BoxHeight * 3))
            e.Graphics.DrawString(frmMain.Header.Notes, New Font(PrintFont, FontStyle.Regular), Brushes.Black, New RectangleF(e.MarginBounds.Left, StartY + 3, (e.MarginBounds.Right - e.MarginBounds.Left), BoxHeight * 3))
            ' Here the notes box is a full 3 rows high, so TopMargin lands 18 units below it.
            StartY = StartY + ((BoxHeight * 3) - 5)
            TopMargin = StartY + 23
        End If

    End Sub

    ''' <summary>
    ''' Picks the header layout by trace file extension. .SOR names, in any case, go to
    ''' DrawHeader_Telcordia; others get the same grid preceded by a bold Job line. Either path sets
    ''' BoxHeight and TopMargin for the rest of page 1.
    ''' </summary>
    Private Sub DrawHeader(ByVal e As Printing.PrintPageEventArgs)

        If frmMain.PrimaryTrace.Node.Name.ToUpper.EndsWith(".SOR") Then

            DrawHeader_Telcordia(e)

        Else
            Dim LeftMargin As Int32 = e.MarginBounds.Left
            Dim ColWidth As Double = (e.MarginBounds.Right - e.MarginBounds.Left) / 2
            Dim HeaderText(11) As String

            HeaderText(0) = "Company Name: " + frmMain.Header.CompanyName
            HeaderText(1) = "Customer: " + frmMain.Header.Customer
            HeaderText(2) = "Test Date: " + frmMain.Header.TestDate
            HeaderText(3) = "Operator: " + frmMain.Header.OperatorName
            HeaderText(4) = "Model Number: " + frmMain.Header.ModelNumber
            HeaderText(5) = "Fiber Type: " + frmMain.Header.FiberType
            HeaderText(6) = "Serial Number: " + frmMain.Header.SerialNumber
            HeaderText(7) = "Cable Type: " + frmMain.Header.CableType
            HeaderText(8) = "Cable ID: " + frmMain.Header.CableID
            HeaderText(9) = "Location From: " + frmMain.Header.LocationFrom
            HeaderText(10) = "Fiber ID: " + frmMain.Header.FiberID
            HeaderText(11) = "Location To: " + frmMain.Header.LocationTo

            BoxHeight = e.Graphics.MeasureString(HeaderText(0), New Font(PrintFont, FontStyle.Regular), e.MarginBounds.Width).Height + 7
            Dim StartY As Integer = TopMargin - BoxHeight


            ' draw header
            e.Graphics.DrawString("Job: " + frmMain.Header.JobNumber, New Font(PrintFont, FontStyle.Bold), Brushes.Black, LeftMargin, StartY)
            ' The Job line takes one row and an empty row follows, so the grid starts two rows
            ' lower than in the .SOR layout.
            StartY = StartY + (BoxHeight * 2)

            ' From here the layout matches DrawHeader_Telcordia line for line, including the image
            ' sizes and the field pairing.
            If Not frmMain.PrimaryTrace.ScopeImageStream Is Nothing AndAlso Not frmMain.PrimaryTrace.ScopeImageStream.Length = 0 Then

                Dim MyImage As Image = Bitmap.FromStream(frmMain.PrimaryTrace.ScopeImageStream)
                Dim MyImageW, MyImageH As Int32
                MyImageW = MyImage.Width
                MyImageH = MyImage.Height

                If MyImageW = 296 And MyImageH = 220 Then
                    e.Graphics.DrawImage(MyImage, e.MarginBounds.Right - 300, StartY)
                    e.Graphics.FillRectangle(Brushes.White, New Rectangle(e.MarginBounds.Right, StartY, 10, 250))
                    e.Graphics.DrawRectangle(Pens.Black, New Rectangle(e.MarginBounds.Right - 300, StartY, 300, 228))
                ElseIf MyImageW = 240 And MyImageH = 228 Then
                    Dim srcImage As Bitmap = New Bitmap(240, 220)
                    Dim tempg As Graphics = Graphics.FromImage(srcImage)
                    tempg.DrawImage(MyImage, 0, 0, srcImage.Width, srcImage.Height)
                    tempg.Dispose()

                    e.Graphics.DrawImage(srcImage, e.MarginBounds.Right - 274, StartY)
                    srcImage.Dispose()
                    e.Graphics.FillRectangle(Brushes.White, New Rectangle(e.MarginBounds.Right, StartY, 10, 250))
                    e.Graphics.DrawRectangle(Pens.Black, New Rectangle(e.MarginBounds.Right - 300, StartY, 300, 228))
                Else
                    Dim srcImage As Bitmap = New Bitmap(296, 220)
                    Dim tempg As Graphics = Graphics.FromImage(srcImage)
                    tempg.DrawImage(MyImage, 0, 0, srcImage.Width, srcImage.Height)
                    tempg.Dispose()

                    e.Graphics.DrawImage(srcImage, e.MarginBounds.Right - 300, StartY)
                    srcImage.Dispose()
                    e.Graphics.FillRectangle(Brushes.White, New Rectangle(e.MarginBounds.Right, StartY, 10, 250))
                    e.Graphics.DrawRectangle(Pens.Black, New Rectangle(e.MarginBounds.Right - 300, StartY, 300, 228))
                End If

                ' data fields
                For i As Int16 = 0 To 3
                    e.Graphics.DrawRectangle(Pens.Black, New Rectangle(e.MarginBounds.Left, StartY, (e.MarginBounds.Right - e.MarginBounds.Left) - 300, BoxHeight))
                    e.Graphics.DrawString(HeaderText(i), New Font(PrintFont, FontStyle.Regular), Brushes.Black, New RectangleF(e.MarginBounds.Left, StartY + 3, (e.MarginBounds.Right - e.MarginBounds.Left) - 300, BoxHeight))
                    StartY = StartY + BoxHeight
                Next

                For i As Int16 = 4 To 10
                    e.Graphics.DrawRectangle(Pens.Black, New Rectangle(e.MarginBounds.Left, StartY, ColWidth - 150, BoxHeight))
                    e.Graphics.DrawRectangle(Pens.Black, New Rectangle(e.MarginBounds.Left + ColWidth - 150, StartY, ColWidth - 150, BoxHeight))
                    e.Graphics.DrawString(HeaderText(i), New Font(PrintFont, FontStyle.Regular), Brushes.Black, New RectangleF(e.MarginBounds.Left, StartY + 3, ColWidth - 150, BoxHeight))
                    LeftMargin = LeftMargin + ColWidth - 150
                    e.Graphics.DrawString(HeaderText(i + 1), New Font(PrintFont, FontStyle.Regular), Brushes.Black, New RectangleF(e.MarginBounds.Left + ColWidth - 150, StartY + 3, ColWidth - 150, BoxHeight))
                    LeftMargin = e.MarginBounds.Left
                    StartY = StartY + BoxHeight
                    i = i + 1
                Next


                ' draw note
                e.Graphics.DrawRectangle(Pens.Black, New Rectangle(e.MarginBounds.Left, StartY, (e.MarginBounds.Right - e.MarginBounds.Left) - 300, (BoxHeight * 3) - 3))
                e.Graphics.DrawString(frmMain.Header.Notes, New Font(PrintFont, FontStyle.Regular), Brushes.Black, New RectangleF(e.MarginBounds.Left, StartY + 3, (e.MarginBounds.Right - e.MarginBounds.Left) - 300, (BoxHeight * 3) - 3))
                StartY = StartY + ((BoxHeight * 3) - 5)
                TopMargin = StartY + 23


            Else


                For i As Int16 = 0 To 1
                    e.Graphics.DrawRectangle(Pens.Black, New Rectangle(e.MarginBounds.Left, StartY, (e.MarginBounds.Right - e.MarginBounds.Left), BoxHeight))
                    e.Graphics.DrawString(HeaderText(i), New Font(PrintFont, FontStyle.Regular), Brushes.Black, New RectangleF(e.MarginBounds.Left, StartY + 3, (e.MarginBounds.Right - e.MarginBounds.Left), BoxHeight))
                    StartY = StartY + BoxHeight
                Next


                For i As Int16 = 2 To 10
                    e.Graphics.DrawRectangle(Pens.Black, New Rectangle(e.MarginBounds.Left, StartY, ColWidth, BoxHeight))
                    e.Graphics.DrawRectangle(Pens.Black, New Rectangle(e.MarginBounds.Left + ColWidth, StartY, ColWidth, BoxHeight))
                    e.Graphics.DrawString(HeaderText(i), New Font(PrintFont, FontStyle.Regular), Brushes.Black, New RectangleF(e.MarginBounds.Left, StartY + 3, ColWidth, BoxHeight))
                    LeftMargin = LeftMargin + ColWidth
                    e.Graphics.DrawString(HeaderText(i + 1), New Font(PrintFont, FontStyle.Regular), Brushes.Black, New RectangleF(e.MarginBounds.Left + ColWidth, StartY + 3, ColWidth, BoxHeight))
                    LeftMargin = e.MarginBounds.Left
                    StartY = StartY + BoxHeight
                    i = i + 1
                Next

                ' draw note
                e.Graphics.DrawRectangle(Pens.Black, New Rectangle(e.MarginBounds.Left, StartY, (e.MarginBounds.Right - e.MarginBounds.Left), BoxHeight * 3))
                e.Graphics.DrawString(frmMain.Header.Notes, New Font(PrintFont, FontStyle.Regular), Brushes.Black, New RectangleF(e.MarginBounds.Left, StartY + 3, (e.MarginBounds.Right - e.MarginBounds.Left), BoxHeight * 3))
                StartY = StartY + ((BoxHeight * 3) - 5)
                ' TopMargin is left below the notes box; PrintPage draws the graph from there.
                TopMargin = StartY + 23
            End If
        End If

    End Sub

    ''' <summary>
    ''' Writes the page number right-aligned and the print date left-aligned, 20 units below the
    ''' bottom margin. PrintPage calls it before every return that ends a page.
    ''' </summary>
    Private Sub DrawFooter(ByVal e As Printing.PrintPageEventArgs)

        Dim PageNo As String
        Dim MyName As String

        PageNo = "Page: " + PageNumber.ToString
        MyName = ""

        ' X is the right margin minus the measured text width, so the number ends flush with the
        ' right margin.
        e.Graphics.DrawString(PageNo, PrintFont, Brushes.Black, e.MarginBounds.Left + (e.MarginBounds.Width - e.Graphics.MeasureString(PageNo, PrintFont, e.MarginBounds.Width).Width), e.MarginBounds.Top + e.MarginBounds.Height + 20)
        ' Date.Today has no time part, so only the date appears after the label.
        e.Graphics.DrawString("Printed: " + Date.Today, PrintFont, Brushes.Black, e.MarginBounds.Left, e.MarginBounds.Top + e.MarginBounds.Height + 20)

    End Sub

    'Embedded LTS data
    Public Sub DrawLTSData(ByVal e As Printing.PrintPageEventArgs)

        ' Draws the LTS values as a four-row grid at fixed page coordinates from x 100 to 753,
        ' independent of the margins. The left half lists 850, 1300 and 1310, and the right half
        ' 1490, 1550 and 1625. Each has Absolute, Relative and Reference columns, under a heading
        ' row.
        e.Graphics.DrawRectangle(Pens.Black, 100, TopMargin, 653, BoxHeight * 4)
        e.Graphics.DrawLine(Pens.Black, 100, TopMargin + BoxHeight, 753, TopMargin + BoxHeight)
        e.Graphics.DrawLine(Pens.Black, 100, TopMargin + (BoxHeight * 2), 753, TopMargin + (BoxHeight * 2))
        e.Graphics.DrawLine(Pens.Black, 100, TopMargin + (BoxHeight * 3), 753, TopMargin + (BoxHeight * 3))
        ' Seven vertical lines split the box into eight columns: wavelength, Absolute, Relative
        ' and Reference for each half.
        e.Graphics.DrawLine(Pens.Black, 175, TopMargin, 175, TopMargin + (BoxHeight * 4))
        e.Graphics.DrawLine(Pens.Black, 258, TopMargin, 258, TopMargin + (BoxHeight * 4))
        e.Graphics.DrawLine(Pens.Black, 341, TopMargin, 341, TopMargin + (BoxHeight * 4))
        e.Graphics.DrawLine(Pens.Black, 426, TopMargin, 426, TopMargin + (BoxHeight * 4))
        e.Graphics.DrawLine(Pens.Black, 501, TopMargin, 501, TopMargin + (BoxHeight * 4))
        e.Graphics.DrawLine(Pens.Black, 584, TopMargin, 584, TopMargin + (BoxHeight * 4))
        e.Graphics.DrawLine(Pens.Black, 667, TopMargin, 667, TopMargin + (BoxHeight * 4))

        ' Text sits 3 units below each row line and a few units right of its column line.
        e.Graphics.DrawString("Wavelength", PrintFont, Brushes.Black, 105, TopMargin + 3)
        e.Graphics.DrawString("850", PrintFont, Brushes.Black, 105, TopMargin + BoxHeight + 3)
        e.Graphics.DrawString("1300", PrintFont, Brushes.Black, 105, TopMargin + (BoxHeight * 2) + 3)
        e.Graphics.DrawString("1310", PrintFont, Brushes.Black, 105, TopMargin + (BoxHeight * 3) + 3)

        e.Graphics.DrawString("Absolute", PrintFont, Brushes.Black, 190, TopMargin + 3)
        e.Graphics.DrawString(Abs850, PrintFont, Brushes.Black, 190, TopMargin + BoxHeight + 3)
        e.Graphics.DrawString(Abs1300, PrintFont, Brushes.Black, 190, TopMargin + (BoxHeight * 2) + 3)
        e.Graphics.DrawString(Abs1310, PrintFont, Brushes.Black, 190, TopMargin + (BoxHeight * 3) + 3)

        e.Graphics.DrawString("Relative", PrintFont, Brushes.Black, 273, TopMargin + 3)
        e.Graphics.DrawString(Rel850, PrintFont, Brushes.Black, 273, TopMargin + BoxHeight + 3)
        e.Graphics.DrawString(Rel1300, PrintFont, Brushes.Black, 273, TopMargin + (BoxHeight * 2) + 3)
        e.Graphics.DrawString(Rel1310, PrintFont, Brushes.Black, 273, TopMargin + (BoxHeight * 3) + 3)

        e.Graphics.DrawString("Reference", PrintFont, Brushes.Black, 352, TopMargin + 3)
        e.Graphics.DrawString(Ref850, PrintFont, Brushes.Black, 352, TopMargin + BoxHeight + 3)
        e.Graphics.DrawString(Ref1300, PrintFont, Brushes.Black, 352, TopMargin + (BoxHeight * 2) + 3)
        e.Graphics.DrawString(Ref1310, PrintFont, Brushes.Black, 352, TopMargin + (BoxHeight * 3) + 3)

        e.Graphics.DrawString("Wavelength", PrintFont, Brushes.Black, 431, TopMargin + 3)
        e.Graphics.DrawString("1490", PrintFont, Brushes.Black, 431, TopMargin + BoxHeight + 3)
        e.Graphics.DrawString("1550", PrintFont, Brushes.Black, 431, TopMargin + (BoxHeight * 2) + 3)
        e.Graphics.DrawString("1625", PrintFont, Brushes.Black, 431, TopMargin + (BoxHeight * 3) + 3)

        e.Graphics.DrawString("Absolute", PrintFont, Brushes.Black, 516, TopMargin + 3)
        e.Graphics.DrawString(Abs1490, PrintFont, Brushes.Black, 516, TopMargin + BoxHeight + 3)
        e.Graphics.DrawString(Abs1550, PrintFont, Brushes.Black, 516, TopMargin + (BoxHeight * 2) + 3)
        e.Graphics.DrawString(Abs1625, PrintFont, Brushes.Black, 516, TopMargin + (BoxHeight * 3) + 3)

        e.Graphics.DrawString("Relative", PrintFont, Brushes.Black, 599, TopMargin + 3)
        e.Graphics.DrawString(Rel1490, PrintFont, Brushes.Black, 599, TopMargin + BoxHeight + 3)
        e.Graphics.DrawString(Rel1550, PrintFont, Brushes.Black, 599, TopMargin + (BoxHeight * 2) + 3)
        e.Graphics.DrawString(Rel1625, PrintFont, Brushes.Black, 599, TopMargin + (BoxHeight * 3) + 3)

        e.Graphics.DrawString("Reference", PrintFont, Brushes.Black, 678, TopMargin + 3)
        e.Graphics.DrawString(Ref1490, PrintFont, Brushes.Black, 678, TopMargin + BoxHeight + 3)
        e.Graphics.DrawString(Ref1550, PrintFont, Brushes.Black, 678, TopMargin + (BoxHeight * 2) + 3)
        e.Graphics.DrawString(Ref1625, PrintFont, Brushes.Black, 678, TopMargin + (BoxHeight * 3) + 3)


        ' Skip the four grid rows plus one blank row.
        TopMargin = TopMargin + (BoxHeight * 5)
    End Sub

    'Embedded LTS data
    Public Sub GetLTSData()

        'Initialize variables
        Dim iStartIndex As Int32 = 0

        ' Parses the LTS block of TraceData into the Abs and Rel fields, then derives each Ref. It
        ' returns early when the file has no [LTS] tag, leaving every field as it was.
        iStartIndex = TraceData.IndexOf("[LTS]")

        If iStartIndex = -1 Then Exit Sub ' if no LTS data then exit sub

        ' GetParam returns an empty string for a missing or misordered tag pair, so none of these
        ' fields is Nothing after this call.
        Abs850 = GetParam(TraceData, "[LTS:850:ABS]", "[/LTS:850:ABS]")
        Abs1300 = GetParam(TraceData, "[LTS:1300:ABS]", "[/LTS:1300:ABS]")
        Abs1310 = GetParam(TraceData, "[LTS:1310:ABS]", "[/LTS:1310:ABS]")
        Abs1490 = GetParam(TraceData, "[LTS:1490:ABS]", "[/LTS:1490:ABS]")
        Abs1550 = GetParam(TraceData, "[LTS:1550:ABS]", "[/LTS:1550:ABS]")
        Abs1625 = GetParam(TraceData, "[LTS:1625:ABS]", "[/LTS:1625:ABS]")

        Rel850 = GetParam(TraceData, "[LTS:850:REL]", "[/LTS:850:REL]")
        Rel1300 = GetParam(TraceData, "[LTS:1300:REL]", "[/LTS:1300:REL]")
        Rel1310 = GetParam(TraceData, "[LTS:1310:REL]", "[/LTS:1310:REL]")
        Rel1490 = GetParam(TraceData, "[LTS:1490:REL]", "[/LTS:1490:REL]")
        Rel1550 = GetParam(TraceData, "[LTS:1550:REL]", "[/LTS:1550:REL]")
        Rel1625 = GetParam(TraceData, "[LTS:1625:REL]", "[/LTS:1625:REL]")

        ' 9999 marks a value that did not parse; the Ref step below checks for it.
        Dim dblAbs850 As Double = 9999
        Dim dblAbs1300 As Double = 9999
        Dim dblAbs1310 As Double = 9999
        Dim dblAbs1490 As Double = 9999
        Dim dblAbs1550 As Double = 9999
        Dim dblAbs1625 As Double = 9999
        Dim dblRel850 As Double = 9999
        Dim dblRel1300 As Double = 9999
        Dim dblRel1310 As Double = 9999
        Dim dblRel1490 As Double = 9999
        Dim dblRel1550 As Double = 9999
        Dim dblRel1625 As Double = 9999
        ' Each value gets its own Try, so one bad value does not stop the rest. Empty text is
        ' skipped. Text shorter than 3 characters makes Substring throw, and text whose remainder
        ' is not a number makes CDbl throw; both leave 9999.
        Try
            If Abs850.Length > 0 Then dblAbs850 = CDbl(Abs850.Substring(0, Abs850.Length - 3))
        Catch
            dblAbs850 = 9999
        End Try
        Try
            If Abs1300.Length > 0 Then dblAbs1300 = CDbl(Abs1300.Substring(0, Abs1300.Length - 3))
        Catch
            dblAbs1300 = 9999
        End Try
        Try
            If Abs1310.Length > 0 Then dblAbs1310 = CDbl(Abs1310.Substring(0, Abs1310.Length - 3))
        Catch
            dblAbs1310 = 9999
        End Try
        Try
            If Abs1490.Length > 0 Then dblAbs1490 = CDbl(Abs1490.Substring(0, Abs1490.Length - 3))
        Catch
            dblAbs1490 = 9999
        End Try
        Try
            If Abs1550.Length > 0 Then dblAbs1550 = CDbl(Abs1550.Substring(0, Abs1550.Length - 3))
        Catch
            dblAbs1550 = 9999
        End Try
        Try
            If Abs1625.Length > 0 Then dblAbs1625 = CDbl(Abs1625.Substring(0, Abs1625.Length - 3))
        Catch
            dblAbs1625 = 9999
        End Try
        Try
            If Rel850.Length > 0 Then dblRel850 = CDbl(Rel850.Substring(0, Rel850.Length - 3))
        Catch
            dblRel850 = 9999
        End Try
        Try
            If Rel1300.Length > 0 Then dblRel1300 = CDbl(Rel1300.Substring(0, Rel1300.Length - 3))
        Catch
            dblRel1300 = 9999
        End Try
        Try
            If Rel1310.Length > 0 Then dblRel1310 = CDbl(Rel1310.Substring(0, Rel1310.Length - 3))
        Catch
            dblRel1310 = 9999
        End Try
        Try
            If Rel1490.Length > 0 Then dblRel1490 = CDbl(Rel1490.Substring(0, Rel1490.Length - 3))
        Catch
            dblRel1490 = 9999
        End Try
        Try
            If Rel1550.Length > 0 Then dblRel1550 = CDbl(Rel1550.Substring(0, Rel1550.Length - 3))
        Catch
            dblRel1550 = 9999
        End Try
        Try
            If Rel1625.Length > 0 Then dblRel1625 = CDbl(Rel1625.Substring(0, Rel1625.Length - 3))
        Catch
            dblRel1625 = 9999
        End Try
        ' Ref is Rel minus Abs, written only when both Abs and Rel parsed. For example, Rel -2.0
        ' and Abs -5.5 give "3.5 dBm".
        If dblAbs850 <> 9999 And dblRel850 <> 9999 Then Ref850 = (dblRel850 - dblAbs850).ToString + " dBm"
        ' A Ref field is only assigned when both of its inputs parsed. Otherwise it keeps whatever
        ' it held before, which is Nothing on first use.
        If dblAbs1300 <> 9999 And dblRel1300 <> 9999 Then Ref1300 = (dblRel1300 - dblAbs1300).ToString + " dBm"
        If dblAbs1310 <> 9999 And dblRel1310 <> 9999 Then Ref1310 = (dblRel1310 - dblAbs1310).ToString + " dBm"
        If dblAbs1490 <> 9999 And dblRel1490 <> 9999 Then Ref1490 = (dblRel1490 - dblAbs1490).ToString + " dBm"
        If dblAbs1550 <> 9999 And dblRel1550 <> 9999 Then Ref1550 = (dblRel1550 - dblAbs1550).ToString + " dBm"
        If dblAbs1625 <> 9999 And dblRel1625 <> 9999 Then Ref1625 = (dblRel1625 - dblAbs1625).ToString + " dBm"
    End Sub

    ''' <summary>
    ''' Returns the text between the first StartKey and the first EndKey, or an empty string when
    ''' either key is absent or EndKey comes before the end of StartKey. Example: text "[A]5 dB[/A]"
    ''' with keys "[A]" and "[/A]" gives start 3 and end 7 and returns "5 dB". GetLTSData then trims
    ''' that to 5.
    ''' </summary>
    Public Function GetParam(ByVal text As String, ByVal StartKey As String, ByVal EndKey As String) As String

        ' retrieve value between start and end parameters 
        Dim iStartIndex As Int32 = 0
        Dim iEndIndex As Int32 = 0

        If text.IndexOf(StartKey) = -1 Then Return ""
        iStartIndex = text.IndexOf(StartKey) + StartKey.Length
        ' EndKey is searched from the start of text, not from after StartKey, so only its first
        ' occurrence counts.
        iEndIndex = text.IndexOf(EndKey)

        If iEndIndex = -1 Then Return ""

        ' A zero difference passes this check and yields an empty string.
        If iEndIndex - iStartIndex < 0 Then Return ""

        Return text.Substring(iStartIndex, iEndIndex - iStartIndex)
    End Function

End Class
