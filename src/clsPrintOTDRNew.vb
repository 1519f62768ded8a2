' Prints a multi-page trace report through a PrintDocument, taking all content from frmMain:
' header fields, pass/fail thresholds, the link summary, the event list, the schematic picture and
' the trace graph. BeginPrint resets the pagination state and reads the trace file as text.
' PrintPage is raised once per sheet and draws its sections in a fixed order, sharing the vertical
' cursor TopMargin with the helper subs; each helper draws at TopMargin and moves it down.
' Progress is kept in fields (PageNumber, EventRowPosition, xCoordinateOfSchematicImage,
' LinkEventAlreadyDrawn, GraphAlreadyPrinted), so a page that runs out of room sets HasMorePages
' and the next call resumes where the last one stopped. DrawHeader must run first on page 1
' because it measures BoxHeight, the row height that every later table uses.
Imports System.Drawing.Printing
Imports System.Windows.Forms.ListView
Imports System.Drawing
Imports System.IO

Public Class clsPrintOTDRNew
    ''' <summary>
    ''' Index of the next EventList row to print. It carries the event table across pages and is set
    ''' back to 0 in BeginPrint.
    ''' </summary>
    Private EventRowPosition As Short
    ''' <summary>
    ''' Page counter printed by DrawFooter. A value of 1 also selects the sections that PrintPage
    ''' draws on the first page only.
    ''' </summary>
    Private PageNumber As Short
    Private NumPages As Short = 1
    ''' <summary>
    ''' Vertical drawing cursor in page units. PrintPage resets it near the top margin on every
    ''' page, and every section and helper advances it after drawing.
    ''' </summary>
    Private TopMargin As Short
    ''' <summary>
    ''' Row height for all boxed tables. Only the header methods set it, on page 1, from the
    ''' measured text height plus 7, and later pages reuse that value unchanged.
    ''' </summary>
    Private BoxHeight As Integer
    ''' <summary>
    ''' Width of a normal event-table column. PrintPage recomputes it on each page from the page
    ''' width and the EventList column count.
    ''' </summary>
    Private EventWidth As Short
    ''' <summary>
    ''' The pixels taken from the P/F column, divided among the other columns so that the table
    ''' keeps its overall width.
    ''' </summary>
    Private EventWidthDiff As UInt16
    Private EventImageList As ImageList
    ''' <summary>
    ''' Pixels removed from the narrow P/F column of the event table. EventWidthDiff hands them
    ''' back, spread over the remaining columns.
    ''' </summary>
    Private PassFailWidthMod As UInt16 = 40
    ''' <summary>
    ''' Full text of the trace file, read once in BeginPrint. GetLTSData later searches it for the
    ''' LTS tags.
    ''' </summary>
    Public TraceData As String
    Private HasLTSData As Boolean = False
    ''' <summary>
    ''' Makes sure the link summary row is drawn once per job, even when a later page break for the
    ''' graph makes PrintPage run again.
    ''' </summary>
    Private LinkEventAlreadyDrawn As Boolean = False
    ''' <summary>
    ''' Left edge, in source pixels, of the next schematic slice to print. Printing starts at 10.
    ''' Once the value reaches the image width, the schematic is finished and later pages skip it.
    ''' </summary>
    Private xCoordinateOfSchematicImage As Object = 10
    ''' <summary>
    ''' Set as soon as the graph is drawn, so that a further PrintPage call never draws it a second
    ''' time.
    ''' </summary>
    Private GraphAlreadyPrinted As Boolean = False
    ''' <summary>
    ''' Gap between a section subtitle and the horizontal rule drawn under it.
    ''' </summary>
    Private SpaceBetweenSubtitleAndHorizontalRule As Object = 20
    ''' <summary>
    ''' Text fields filled by GetLTSData and printed by DrawLTSData. Abs and Rel hold the raw text
    ''' found between their tag pairs. Ref holds the computed difference with a dBm suffix.
    ''' </summary>
    Public Abs850 As String
    Public Abs1300 As String
    Public Abs1310 As String
    Public Abs1490 As String
    Public Abs1550 As String
    Public Abs1625 As String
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
    ''' The fonts are created once per instance and shared by every page. Sizes are in points.
    ''' </summary>
    Private PrintFont As New Font("Microsoft Sans Serif", 8, FontStyle.Regular, GraphicsUnit.Point)
    Private BoldFont As New Font("Microsoft Sans Serif", 8, FontStyle.Bold, GraphicsUnit.Point)
    Private TitleFont As New Font("Microsoft Sans Serif", 30, FontStyle.Regular, GraphicsUnit.Point)
    Private SubTitleFont As New Font("Microsoft Sans Serif", 14, FontStyle.Regular, GraphicsUnit.Point)

    ''' <summary>
    ''' The Handles clauses below are bound to whatever object this WithEvents field holds, so
    ''' assigning a new PrintDocument moves the handlers to that object.
    ''' </summary>
    Public WithEvents PrintDocument As New Drawing.Printing.PrintDocument

    ''' <summary>
    ''' Raised once before the first page. It clears every pagination field so that the same
    ''' instance can print again, then loads the trace text that the LTS section needs.
    ''' </summary>
    Public Sub PrintDocument_BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles PrintDocument.BeginPrint

        PageNumber = 1
        EventRowPosition = 0
        xCoordinateOfSchematicImage = 10
        LinkEventAlreadyDrawn = False
        GraphAlreadyPrinted = False
        HasLTSData = False

        ' The extension is compared in upper case, so .sor and .SOR both skip this call. Those
        ' files are instead handled at print time by DrawHeader_Telcordia.
        If Not frmMain.PrimaryTrace.Node.Name.ToUpper.EndsWith(".SOR") Then
            frmOTDRHeader.ReadHeader(frmMain.PrimaryTrace.Node.Name)
        End If

        ' The file is read as plain text whatever its format, so that the LTS tags can be found by
        ' string search. The path is the name of the primary trace's node.
        Dim strm As New StreamReader(frmMain.PrimaryTrace.Node.Name)
        TraceData = strm.ReadToEnd
        strm.Close()
        'If there is a marker for LTS data in the file, then set the short flag. The longer code does not need to exec every page
        If TraceData.IndexOf("[LTS]") > 0 Then
            ' The test needs the marker to come after at least one character. IndexOf returns -1
            ' for a missing marker, which also leaves the flag False.
            HasLTSData = True
        End If
    End Sub

    ''' <summary>
    ''' Sections always appear in this order: header block, LTS table, schematic, event table, link
    ''' row, then graph. Each call resumes from the fields left by the previous one. A section that
    ''' runs out of room draws the footer, increments PageNumber, sets HasMorePages and returns. The
    ''' printing system then raises this event again for a new sheet, where TopMargin starts over
    ''' near the top.
    ''' </summary>
    Private Sub PrintDocument_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDocument.PrintPage
        ' ###################################################################################################################
        ' ###### This event handles all the drawing of the print page ######
        ' ###################################################################################################################

        Dim EventPos As Short
        'Other general types of declares
        '------------------------------------------------------------------------------------
        Dim xConstant As Single = 0.54022986
        ' WidthConstant is set further down from xConstant times PageWidth and becomes the printed
        ' graph's height. A margin width of 650 gives about 351.
        Dim WidthConstant As Single
        Dim PageWidth As Short
        Dim EventTypeImage As Image
        Dim Li As ListViewItem
        Dim myImage As Image
        Dim OrigWidth, OrigHeight As Short

        ' Width of the margin box, recomputed on each page. Both the event column sizes and the
        ' graph width come from it.
        PageWidth = e.MarginBounds.Right - e.MarginBounds.Left
        '  Set the top margin.
        TopMargin = e.MarginBounds.Top - 20

        'Check to see if the Header and General Info has been printed yet. If not exec code
        If PageNumber = 1 Then
            'Check to see if the Header has been printed yet. If not exec code 
            DrawHeader(e)
            ' Everything in this block is printed on the first page only. DrawHeader has just set
            ' BoxHeight and moved TopMargin below the header block.
            e.Graphics.DrawString("Pass/Fail Parameters", SubTitleFont, Brushes.Black, e.MarginBounds.Left, TopMargin)
            TopMargin += SpaceBetweenSubtitleAndHorizontalRule
            '#### Draw the Horizontal Ruler -begin ####
            e.Graphics.DrawLine(Pens.Black, e.MarginBounds.Left, TopMargin, e.MarginBounds.Right, TopMargin)
            TopMargin += 10
            '#### Draw the Horizontal Ruler -end ####

            '#### Draw the Pass/FailRuler -begin ######

            'Draw the top of the Pass/Fail table
            e.Graphics.DrawRectangle(Pens.Black, New Rectangle(e.MarginBounds.Left, TopMargin, 280, 80))
            e.Graphics.DrawLine(Pens.Black, e.MarginBounds.Left, TopMargin + 20, e.MarginBounds.Left + 280, TopMargin + 20)
            e.Graphics.DrawLine(Pens.Black, e.MarginBounds.Left, TopMargin + 40, e.MarginBounds.Left + 280, TopMargin + 40)
            e.Graphics.DrawLine(Pens.Black, e.MarginBounds.Left, TopMargin + 60, e.MarginBounds.Left + 280, TopMargin + 60)
            'Draw the vertical line on the Pass/Fail table
            e.Graphics.DrawLine(Pens.Black, e.MarginBounds.Left + 200, TopMargin, e.MarginBounds.Left + 200, TopMargin + 80)

            'Write the text inside the Pass/Fail table
            e.Graphics.DrawString("Link Loss Threshold", PrintFont, Brushes.Black, e.MarginBounds.Left + 5, TopMargin + 3)
            e.Graphics.DrawString("Link ORL Threshold", PrintFont, Brushes.Black, e.MarginBounds.Left + 5, TopMargin + 23)
            e.Graphics.DrawString("Connector Loss Threshold", PrintFont, Brushes.Black, e.MarginBounds.Left + 5, TopMargin + 43)
            e.Graphics.DrawString("Connector Reflectance Threshold", PrintFont, Brushes.Black, e.MarginBounds.Left + 5, TopMargin + 63)

            ' Values come from frmMain. ORLThresh is divided by 10 before printing, so a stored
            ' 270 prints as "> 27 dB".
            e.Graphics.DrawString("< " & frmMain.PassFailThreshLink.ToString & " dB", PrintFont, Brushes.Black, e.MarginBounds.Left + 205, TopMargin + 3)
            e.Graphics.DrawString("> " & (frmMain.PrimaryTrace.ORLThresh / 10).ToString & " dB", PrintFont, Brushes.Black, e.MarginBounds.Left + 205, TopMargin + 23)
            e.Graphics.DrawString("< " & frmMain.PassFailThreshSplice.ToString & " dB", PrintFont, Brushes.Black, e.MarginBounds.Left + 205, TopMargin + 43)
            e.Graphics.DrawString("< -" & frmMain.PassFailThreshORL.ToString & " dB", PrintFont, Brushes.Black, e.MarginBounds.Left + 205, TopMargin + 63)

            ' Moves past the 80-high table and leaves 20 units of space.
            TopMargin += 100

            '#### Draw the Pass/FailRuler -end ######

            '#### Draw the Results Overview Ruler -begin ####
            e.Graphics.DrawString("Results Overview", SubTitleFont, Brushes.Black, e.MarginBounds.Left, TopMargin)
            TopMargin += SpaceBetweenSubtitleAndHorizontalRule
            e.Graphics.DrawLine(Pens.Black, e.MarginBounds.Left, TopMargin, e.MarginBounds.Right, TopMargin)
            TopMargin += 10

            '#### Draw the Results Overview Ruler -end ####
            e.Graphics.DrawRectangle(Pens.Black, New Rectangle(e.MarginBounds.Left, TopMargin, 280, 60))
            ' Same layout as the Pass/Fail table but with three rows, 60 high in total.
            e.Graphics.DrawLine(Pens.Black, e.MarginBounds.Left, TopMargin + 20, e.MarginBounds.Left + 280, TopMargin + 20)
            e.Graphics.DrawLine(Pens.Black, e.MarginBounds.Left, TopMargin + 40, e.MarginBounds.Left + 280, TopMargin + 40)
            e.Graphics.DrawLine(Pens.Black, e.MarginBounds.Left + 200, TopMargin, e.MarginBounds.Left + 200, TopMargin + 60)
            '#### Draw the titles of the Results Overview Box
            e.Graphics.DrawString("Total Length", PrintFont, Brushes.Black, e.MarginBounds.Left + 5, TopMargin + 3)
            e.Graphics.DrawString("Link Loss", PrintFont, Brushes.Black, e.MarginBounds.Left + 5, TopMargin + 23)
            e.Graphics.DrawString("Link ORL", PrintFont, Brushes.Black, e.MarginBounds.Left + 5, TopMargin + 43)
            'Check to see if there are any link events. If so load the Length, Loss, and ORL values into the Overview section (right hand side)
            If frmMain.LinkList.Items.Count > 0 Then
                ' Only the first LinkList item is used: sub-item 2 goes in the length row, 4 in
                ' the loss row and 3 in the ORL row, and only the ORL value gets a dB suffix. With
                ' an empty LinkList the value cells stay blank.
                e.Graphics.DrawString(frmMain.LinkList.Items(0).SubItems(2).Text, PrintFont, Brushes.Black, e.MarginBounds.Left + 205, TopMargin + 3)
                e.Graphics.DrawString(frmMain.LinkList.Items(0).SubItems(4).Text, PrintFont, Brushes.Black, e.MarginBounds.Left + 205, TopMargin + 23)
                e.Graphics.DrawString(frmMain.LinkList.Items(0).SubItems(3).Text & "dB", PrintFont, Brushes.Black, e.MarginBounds.Left + 205, TopMargin + 43)
            End If
            ' Skips the 60-high box plus 20 units of space.
            TopMargin += 80

            ' LTS parsing happens only here on page 1. GetLTSData fills the text fields that
            ' DrawLTSData then prints at TopMargin, so these two calls must stay in this order.
            If HasLTSData Then
                GetLTSData()
                DrawLTSData(e)
            End If
        End If

        ' The schematic is taken from the on-screen picture box. When the box holds no image, this
        ' whole section is skipped on every page.
        If frmMain.PictureBox_Schematic.Image IsNot Nothing Then
            myImage = frmMain.PictureBox_Schematic.Image

            'xCoordinateOfSchematicImage will be used to paginate the schematic image similar to the way PageNumber is used to draw certain
            'items on the first page only
            While xCoordinateOfSchematicImage < myImage.Width

                'Check to see if drawing pointer is at the bottom of the page AND and image has not yet been drawn
                If TopMargin + 130 > e.MarginBounds.Bottom Then
                    ' The check reserves 130 units, enough for a 70-high slice plus spacing. If
                    ' the slice does not fit, the page ends here and the next call enters the loop
                    ' again at the same xCoordinateOfSchematicImage.
                    DrawFooter(e)
                    PageNumber += 1
                    e.HasMorePages = True
                    Exit Sub
                End If

                'This code will do the repetitive pagination process
                'Find out how many schematic ( and subsequent) events will fit on a page
                'Each Schematic event has a width of 65 ; so this must be taken into account and the resulting image will be truncated to the closest 65
                Dim NumEventsPerLine, WidthOfPartialImage As Object

                ' Slices are whole multiples of 65 pixels so that no schematic event is cut in
                ' two. For example, a margin width of 650 gives 10 events per line and 650-pixel
                ' slices, taken from x = 10, 660, 1310 and so on.
                NumEventsPerLine = Math.Floor((e.MarginBounds.Right - e.MarginBounds.Left) / 65)
                WidthOfPartialImage = NumEventsPerLine * 65

                ' The source rectangle always covers the top 70 pixel rows of the schematic. The
                ' slice is copied at 1:1 scale into a new bitmap, which is drawn and then
                ' disposed.
                Dim rectS As New Rectangle(xCoordinateOfSchematicImage, 0, WidthOfPartialImage, 70)
                Dim result As Object = New Bitmap(rectS.Width, rectS.Height)
                Dim gR As Graphics = Graphics.FromImage(result)
                gR.DrawImage(myImage, New Rectangle(0, 0, rectS.Width, rectS.Height), rectS, GraphicsUnit.Pixel)
                gR.Dispose()

                e.Graphics.DrawImage(result, e.MarginBounds.Left, TopMargin)
                ' Advancing the source x by the slice width is what carries the schematic forward
                ' from one loop pass and one page to the next.
                xCoordinateOfSchematicImage += WidthOfPartialImage

                ' Each slice takes 70 units plus 10 of space, so a full page holds as many slices
                ' as fit before the 130-unit check fails.
                TopMargin += result.Height + 10
                result.Dispose()
            End While
            ' Adds extra space between the last slice and the event table.
            TopMargin += 10
        End If


        'Print the rest of the events
        WidthConstant = xConstant * PageWidth
        ' Column sizing example: a PageWidth of 650 and seven list columns give 650/7, which
        ' rounds to 93 when stored in a Short. 40/6 rounds to 7, so EventWidth becomes 100.
        EventWidth = PageWidth / frmMain.EventList.Columns.Count
        ' The division uses Count - 1, so EventList needs at least two columns. With only one
        ' column, the infinite result cannot be converted to UInt16 and an exception is thrown.
        EventWidthDiff = PassFailWidthMod / (frmMain.EventList.Columns.Count - 1)
        EventWidth += EventWidthDiff

        'If the current EventRowPosition is less than the number of events in list box, then print until end of page
        If frmMain.EventList.Items.Count > 0 And EventRowPosition < frmMain.EventList.Items.Count Then
            '  Print each line of the file by passing each event position into the function
            ' Print the Column Labels of the Event Table -- Start ***************************************************
            e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + EventWidth * 0, TopMargin, EventWidth, BoxHeight)  'Order of DrawRectangle(Pen, X, Y, Width, Height) -- Draws Event Column
            ' The header row is drawn again on every page that still has rows to print, and it
            ' always has seven boxes, whatever the column count. With the example numbers, the P/F
            ' box is 100-40-7 = 53 wide. Every later box then starts 47 left of its multiple of
            ' EventWidth, so the boxes stay side by side.
            e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + EventWidth * 1, TopMargin, EventWidth - PassFailWidthMod - EventWidthDiff, BoxHeight)  'Draws Pass/Fail Column
            e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + EventWidth * 2 - PassFailWidthMod - EventWidthDiff, TopMargin, EventWidth, BoxHeight)  'Draws Dist Column
            e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + EventWidth * 3 - PassFailWidthMod - EventWidthDiff, TopMargin, EventWidth, BoxHeight)  'Draws Splice Column
            e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + EventWidth * 4 - PassFailWidthMod - EventWidthDiff, TopMargin, EventWidth, BoxHeight)  'Draws 2 point Column
            e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + EventWidth * 5 - PassFailWidthMod - EventWidthDiff, TopMargin, EventWidth, BoxHeight)  'Draws dB/km Column
            e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + EventWidth * 6 - PassFailWidthMod - EventWidthDiff, TopMargin, EventWidth, BoxHeight)  'Draws Type Column
            e.Graphics.DrawString("Event #", PrintFont, Brushes.Black, e.MarginBounds.Left + EventWidth * 0, TopMargin + 2)               'Draws Event label
            e.Graphics.DrawString("P/F", PrintFont, Brushes.Black, e.MarginBounds.Left + EventWidth * 1 + 4, TopMargin + 2)
            ' Labels from Distance onward are placed at k times EventWidth minus 40, which puts
            ' them EventWidthDiff units inside their shifted boxes.
            e.Graphics.DrawString("Distance", PrintFont, Brushes.Black, e.MarginBounds.Left + EventWidth * 2 - PassFailWidthMod, TopMargin + 2)
            e.Graphics.DrawString("Splice", PrintFont, Brushes.Black, e.MarginBounds.Left + EventWidth * 3 - PassFailWidthMod, TopMargin + 2)
            e.Graphics.DrawString("2 Point", PrintFont, Brushes.Black, e.MarginBounds.Left + EventWidth * 4 - PassFailWidthMod, TopMargin + 2)
            e.Graphics.DrawString("dB/Km", PrintFont, Brushes.Black, e.MarginBounds.Left + EventWidth * 5 - PassFailWidthMod, TopMargin + 2)
            e.Graphics.DrawString("Type", PrintFont, Brushes.Black, e.MarginBounds.Left + EventWidth * 6 - PassFailWidthMod, TopMargin + 2)
            ' Print the Column Labels of the Event Table -- End ***************************************************
            TopMargin += BoxHeight 'adjust the pointer for the rest of the events

            '  Loop until the end of the list or reach the bottom of the page.
            For EventPos = EventRowPosition To frmMain.EventList.Items.Count - 1

                ' Print the Event data.
                PrintEventRow(EventPos, e)

                ' The next row index is stored before the bottom check, so after a page break the
                ' following page resumes with the next row rather than repeating this one.
                EventRowPosition = EventPos + 1

                'Check to see if pointer is at the bottom of the page AND # of events less than total. If not, write next events
                If TopMargin + BoxHeight > e.MarginBounds.Bottom And EventPos < frmMain.EventList.Items.Count - 1 Then
                    ' The break is skipped for the last row, so the loop always finishes the final
                    ' event on the current page and falls through to the link row.
                    DrawFooter(e)
                    PageNumber += 1
                    e.HasMorePages = True
                    Exit Sub
                End If
            Next
            ' The link summary row comes after the last event row. This point is only reached on
            ' the page where the row loop completed, and the flag keeps the row from being drawn
            ' on any later page.
            If frmMain.LinkList.Items.Count > 0 And LinkEventAlreadyDrawn = False Then
                Li = frmMain.LinkList.Items.Item(0)
                ' The link row draws its text 4 units down, compared with 2 in normal rows, in
                ' bold.
                Dim ImageAdjust As Object = 4
                Dim PassFailColor As Brush = Brushes.Black

                '#### Print the Link Event Image - Begin ####
                EventTypeImage = frmMain.ImageListGreen.Images.Item(3)
                If Li.SubItems(1).Text = "Fail" Then
                    PassFailColor = Brushes.Red
                    EventTypeImage = frmMain.ImageListRed.Images(3)
                End If
                ' The icon is drawn 3 units below the row top, at the same x as the icons in
                ' normal rows.
                e.Graphics.DrawImage(EventTypeImage, e.MarginBounds.Left + 5, (TopMargin + ImageAdjust) - 1)

                '#### Print the Link Event Image - End ####

                '#### Print the Link Event Column Data - Begin ####
                e.Graphics.DrawString(Li.Text, BoldFont, Brushes.Black, e.MarginBounds.Left + 28, TopMargin + ImageAdjust)

                e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left, TopMargin, EventWidth, BoxHeight)
                ' In LinkList, sub-item 1 is P/F and, going by the overview table, 2 is length, 3
                ' ORL and 4 loss. The P/F, ORL and loss cells use PassFailColor, so those three
                ' turn red when the link failed.
                e.Graphics.DrawString(Li.SubItems(1).Text, BoldFont, PassFailColor, e.MarginBounds.Left + EventWidth * 1 + 4, TopMargin + ImageAdjust)

                e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + EventWidth * 1, TopMargin, EventWidth - PassFailWidthMod - EventWidthDiff, BoxHeight)
                e.Graphics.DrawString(Li.SubItems(2).Text, BoldFont, Brushes.Black, e.MarginBounds.Left + EventWidth * 2 - PassFailWidthMod, TopMargin + ImageAdjust)
                e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + EventWidth * 2 - PassFailWidthMod - EventWidthDiff, TopMargin, EventWidth, BoxHeight)
                e.Graphics.DrawString(Li.SubItems(3).Text, BoldFont, PassFailColor, e.MarginBounds.Left + EventWidth * 3 - PassFailWidthMod, TopMargin + ImageAdjust)
                e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + EventWidth * 3 - PassFailWidthMod - EventWidthDiff, TopMargin, EventWidth, BoxHeight)
                e.Graphics.DrawString(Li.SubItems(4).Text, BoldFont, PassFailColor, e.MarginBounds.Left + EventWidth * 4 - PassFailWidthMod, TopMargin + ImageAdjust)
                e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + EventWidth * 4 - PassFailWidthMod - EventWidthDiff, TopMargin, EventWidth, BoxHeight)
                e.Graphics.DrawString(Li.SubItems(5).Text, BoldFont, Brushes.Black, e.MarginBounds.Left + EventWidth * 5 - PassFailWidthMod, TopMargin + ImageAdjust)
                e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + EventWidth * 5 - PassFailWidthMod - EventWidthDiff, TopMargin, EventWidth, BoxHeight)
                e.Graphics.DrawString(Li.SubItems(6).Text, BoldFont, Brushes.Black, e.MarginBounds.Left + EventWidth * 6 - PassFailWidthMod, TopMargin + ImageAdjust)
                e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + EventWidth * 6 - PassFailWidthMod - EventWidthDiff, TopMargin, EventWidth, BoxHeight)
                '#### Print the Link Event Column Data - End ####
                LinkEventAlreadyDrawn = True

                ' Moves the cursor below the link row, as PrintEventRow does for normal rows.
                TopMargin += BoxHeight 'adjust the pointer for the rest of the events
            End If
        End If

        ' Adds 20 units of space before the graph. This runs on every page, including continuation
        ' pages.
        TopMargin += 20

        'Determine whether to print the graph or not
        If GraphAlreadyPrinted = False Then
            ' The graph is never split. If its full height does not fit below the cursor, the page
            ' ends and the graph moves to the next page, where the schematic and event sections
            ' have already been used up.
            If TopMargin + WidthConstant > e.MarginBounds.Bottom Then
                DrawFooter(e)
                PageNumber += 1
                e.HasMorePages = True
                Exit Sub
            Else
                ' The flag is set before drawing, and only on the branch that actually prints the
                ' graph.
                GraphAlreadyPrinted = True

                ' The on-screen control is resized to a fixed 867 by 470, with its legend shown,
                ' only while its image is taken. Its size is then restored and the legend hidden
                ' again, so the screen view is left as it was.
                OrigWidth = frmMain.OTDR_Graph.Width
                OrigHeight = frmMain.OTDR_Graph.Height

                frmMain.OTDR_Graph.GraphPane.Legend.IsVisible = True

                'Set the dimensions of the printed graph. This is the only was to keep the proportions of the graph the same; while
                'setting the print size of the graph
                frmMain.OTDR_Graph.Width = (850 + 17)
                frmMain.OTDR_Graph.Height = 470


                ' Mono's clipboard hands no image back, so the image that Copy(False) would put on
                ' the clipboard is taken from the graph directly.
                myImage = frmMain.OTDR_Graph.GetImage()
                frmMain.OTDR_Graph.GraphPane.Legend.IsVisible = False

                'Restore the width and height of the graph back to their original sizes
                frmMain.OTDR_Graph.Width = OrigWidth
                frmMain.OTDR_Graph.Height = OrigHeight

                'Print the graph
                e.Graphics.DrawImage(myImage, e.MarginBounds.Left, TopMargin, PageWidth, WidthConstant)
                ' The image is stretched to PageWidth by WidthConstant, whatever its own size, and
                ' framed with a rectangle of the same size.
                e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left, TopMargin, PageWidth, WidthConstant)
                TopMargin += (WidthConstant + BoxHeight)

            End If
        End If

        ' Print the page number
        DrawFooter(e)
        ' Reaching this point means every section is done, so the job stops after this page.
        e.HasMorePages = False
    End Sub
    'This function prints the event rows
    Private Sub PrintEventRow(ByVal EventRow As Short, ByVal e As PrintPageEventArgs)

        ' Draws one EventList item as a row at TopMargin and moves TopMargin down by one
        ' BoxHeight. The item's columns are printed in a different order than they are stored: the
        ' item text is the event number, sub-item 6 is P/F, 1 distance, 2 splice, 3 two-point, 4
        ' dB/km and 5 the type, which also picks the icon. bIsFail controls every red value in the
        ' row.
        Dim Li As ListViewItem = frmMain.EventList.Items(EventRow)
        Dim PassFailVar As Double

        Dim bIsFail As Boolean = False

        '#### Print the first row of the Event Column Data - Begin ####
        e.Graphics.DrawString(Li.Text, PrintFont, Brushes.Black, e.MarginBounds.Left + 28, TopMargin + 2)
        e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left, TopMargin, EventWidth, BoxHeight)
        ' Print the rest of the line of events
        If Li.SubItems(6).Text = "Fail" Then
            bIsFail = True
            _
                e.Graphics.DrawString(Li.SubItems(6).Text, PrintFont, Brushes.Red, e.MarginBounds.Left + EventWidth * 1 + 4,
                                      TopMargin + 2)
        Else
            _
                e.Graphics.DrawString(Li.SubItems(6).Text, PrintFont, Brushes.Black, e.MarginBounds.Left + EventWidth * 1 + 4,
                                      TopMargin + 2)
        End If

        ' This box is the narrow P/F column, as wide as its header box.
        e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + EventWidth * 1, TopMargin, EventWidth - PassFailWidthMod - EventWidthDiff, BoxHeight)

        _
             e.Graphics.DrawString(Li.SubItems(1).Text, PrintFont, Brushes.Black, e.MarginBounds.Left + EventWidth * 2 - PassFailWidthMod, TopMargin + 2)
        e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + EventWidth * 2 - PassFailWidthMod - EventWidthDiff, TopMargin, EventWidth, BoxHeight)

        ' The splice cell accepts the literal text N/A. Any other text is parsed as a number to
        ' decide its colour.
        If Li.SubItems(2).Text = "N/A" Then
            _
                e.Graphics.DrawString(Li.SubItems(2).Text, PrintFont, Brushes.Black, e.MarginBounds.Left + EventWidth * 3 - PassFailWidthMod,
                                      TopMargin + 2)
        Else PassFailVar = CDbl(Li.SubItems(2).Text.Substring(0, Li.SubItems(2).Text.Length - 3))
            ' The last three characters, a unit suffix such as " dB", are cut off and the rest is
            ' converted, so "0.45 dB" gives 0.45. Text that is shorter than three characters or is
            ' not numeric throws out of the print handler. The value prints red only when it is
            ' above the saved splice threshold and the row has failed.
            If PassFailVar > My.Settings.PassFailThreshSplice And bIsFail Then
                _
                    e.Graphics.DrawString(Li.SubItems(2).Text, PrintFont, Brushes.Red, e.MarginBounds.Left + EventWidth * 3 - PassFailWidthMod,
                                          TopMargin + 2)
            Else
                _
                    e.Graphics.DrawString(Li.SubItems(2).Text, PrintFont, Brushes.Black, e.MarginBounds.Left + EventWidth * 3 - PassFailWidthMod,
                                          TopMargin + 2)
            End If
        End If
        e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + EventWidth * 3 - PassFailWidthMod - EventWidthDiff, TopMargin, EventWidth, BoxHeight)

        _
             e.Graphics.DrawString(Li.SubItems(3).Text, PrintFont, Brushes.Black, e.MarginBounds.Left + EventWidth*4 - PassFailWidthMod, TopMargin + 2)
        e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + EventWidth * 4 - PassFailWidthMod - EventWidthDiff, TopMargin, EventWidth, BoxHeight)

        _
             e.Graphics.DrawString(Li.SubItems(4).Text, PrintFont, Brushes.Black, e.MarginBounds.Left + EventWidth * 5 - PassFailWidthMod, TopMargin + 2)
        e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + EventWidth * 5 - PassFailWidthMod - EventWidthDiff, TopMargin, EventWidth, BoxHeight)

        'Draw the event type
        Dim tmpORLval As Double = -9999

        ' Icon index in both image lists by type: Splice 1, Gain 2, End 3, Ghost 4, Macro 5, and 0
        ' for Sat, Refl. and any other text. "???" gets no icon. The red list is used when the row
        ' failed, and all comparisons are exact and case-sensitive.
        If Li.SubItems(5).Text = "Splice" Then
            If bIsFail Then
                e.Graphics.DrawImage(frmMain.ImageListRed.Images(1), e.MarginBounds.Left + 5, TopMargin + 2)
            Else
                e.Graphics.DrawImage(frmMain.ImageListGreen.Images(1), e.MarginBounds.Left + 5, TopMargin + 2)
            End If
        ElseIf Li.SubItems(5).Text = "Gain" Then

            If bIsFail Then
                e.Graphics.DrawImage(frmMain.ImageListRed.Images(2), e.MarginBounds.Left + 5, TopMargin + 2)
            Else
                e.Graphics.DrawImage(frmMain.ImageListGreen.Images(2), e.MarginBounds.Left + 5, TopMargin + 2)
            End If

        ElseIf Li.SubItems(5).Text = "End" Then

            If bIsFail Then
                e.Graphics.DrawImage(frmMain.ImageListRed.Images(3), e.MarginBounds.Left + 5, TopMargin + 2)
            Else
                e.Graphics.DrawImage(frmMain.ImageListGreen.Images(3), e.MarginBounds.Left + 5, TopMargin + 2)
            End If
        ElseIf Li.SubItems(5).Text = "Ghost" Then

            If bIsFail Then
                e.Graphics.DrawImage(frmMain.ImageListRed.Images(4), e.MarginBounds.Left + 5, TopMargin + 2)
            Else
                e.Graphics.DrawImage(frmMain.ImageListGreen.Images(4), e.MarginBounds.Left + 5, TopMargin + 2)
            End If
        ElseIf Li.SubItems(5).Text = "???" Then
            'Skip draw of event type
        ElseIf Li.SubItems(5).Text = "Sat" Or Li.SubItems(5).Text = "Refl." Then

            If bIsFail Then
                e.Graphics.DrawImage(frmMain.ImageListRed.Images(0), e.MarginBounds.Left + 5, TopMargin + 2)
            Else
                e.Graphics.DrawImage(frmMain.ImageListGreen.Images(0), e.MarginBounds.Left + 5, TopMargin + 2)
            End If
            ' Only Sat and Refl. raise tmpORLval from -9999 to 9999. So only these types can have
            ' their type text printed red below, and only in a failed row whose saved ORL
            ' threshold is below 9999.
            tmpORLval = 9999
        ElseIf Li.SubItems(5).Text = "Macro" Then

            If bIsFail Then
                e.Graphics.DrawImage(frmMain.ImageListRed.Images(5), e.MarginBounds.Left + 5, TopMargin + 2)
            Else
                e.Graphics.DrawImage(frmMain.ImageListGreen.Images(5), e.MarginBounds.Left + 5, TopMargin + 2)
            End If
        Else

            If bIsFail Then
                e.Graphics.DrawImage(frmMain.ImageListRed.Images(0), e.MarginBounds.Left + 5, TopMargin + 2)
            Else
                e.Graphics.DrawImage(frmMain.ImageListGreen.Images(0), e.MarginBounds.Left + 5, TopMargin + 2)
            End If
        End If

        If tmpORLval > My.Settings.PassFailThreshORL And bIsFail Then
            _
                e.Graphics.DrawString(Li.SubItems(5).Text, PrintFont, Brushes.Red, e.MarginBounds.Left + EventWidth * 6 - PassFailWidthMod,
                                      TopMargin + 2)
        Else
            _
                e.Graphics.DrawString(Li.SubItems(5).Text, PrintFont, Brushes.Black, e.MarginBounds.Left + EventWidth * 6 - PassFailWidthMod,
                                      TopMargin + 2)
        End If

        e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + EventWidth * 6 - PassFailWidthMod - EventWidthDiff, TopMargin, EventWidth, BoxHeight)
        ' Moving the cursor here is what PrintPage's bottom-of-page check relies on after each
        ' row.
        TopMargin += BoxHeight
    End Sub

    ''' <summary>
    ''' Header used for .SOR files. It prints the report title, a General Information rule, a Pass
    ''' or Fail stamp, the boxed header fields and a notes box. It sets BoxHeight and leaves
    ''' TopMargin 30 below the notes box.
    ''' </summary>
    Private Sub DrawHeader_Telcordia(ByVal e As PrintPageEventArgs)
        Dim bPassed As Boolean
        Dim PageWidth As Single
        Dim LeftMargin As Integer
        Dim CurrentHeight As Integer
        ' Twelve entries, indices 0 to 11. The paired loops below print entries j and j+1, so
        ' index 11 is the last one they read.
        Dim HeaderText(11) As String
        HeaderText(0) = "Company Name: " & frmMain.Header.CompanyName
        HeaderText(1) = "Customer: " & frmMain.Header.Customer
        HeaderText(2) = "Test Date: " & frmMain.Header.TestDate
        HeaderText(3) = "Operator: " & frmMain.Header.OperatorName
        HeaderText(4) = "Model Number: " & frmMain.Header.ModelNumber
        HeaderText(5) = "Fiber Type: " & frmMain.Header.FiberType
        HeaderText(6) = "Serial Number: " & frmMain.Header.SerialNumber
        HeaderText(7) = "Cable Type: " & frmMain.Header.CableType
        HeaderText(8) = "Cable ID: " & frmMain.Header.CableID
        HeaderText(9) = "Location From: " & frmMain.Header.LocationFrom
        HeaderText(10) = "Fiber ID: " & frmMain.Header.FiberID
        HeaderText(11) = "Location To: " & frmMain.Header.LocationTo

        LeftMargin = e.MarginBounds.Left
        ' Half the margin width. The two-across rows split the page into two boxes of this size,
        ' or 150 less each when a scope image is present.
        PageWidth = (e.MarginBounds.Right - e.MarginBounds.Left) / 2
        ' TopMargin was set to 20 above the margin top, so the title starts 50 above the margin
        ' top.
        CurrentHeight = TopMargin - 30

        e.Graphics.DrawString("WELSAVO PriteNor Report", TitleFont, Brushes.Black, LeftMargin - 5, CurrentHeight)
        CurrentHeight += 70

        '#### Draw the General Information Title - Begin ####
        e.Graphics.DrawString("General Information", SubTitleFont, Brushes.Black, LeftMargin, CurrentHeight)
        CurrentHeight += SpaceBetweenSubtitleAndHorizontalRule

        'Draw the Horizontal Line
        e.Graphics.DrawLine(Pens.Black, e.MarginBounds.Left, CurrentHeight, e.MarginBounds.Right, CurrentHeight)
        CurrentHeight += 10
        '#### Draw the General Information Title -end ####


        '###### Global pass/fail determination -begin ######
        bPassed = True

        ' Any event row whose sub-item 6 reads exactly Fail makes the whole report fail. The loop
        ' stops at the first such row.
        For EventPtr = 0 To frmMain.EventList.Items.Count - 1
            'Check if any pass/fails occurred on events
            If frmMain.EventList.Items(EventPtr).SubItems(6).Text = "Fail" Then
                bPassed = False
                Exit For
            End If
        Next

        'Check if any pass/fails occured on link event

        Try
            ' A failed event draws Fail at once. Otherwise, with an empty LinkList, Items(0)
            ' throws and the Catch skips the stamp, so neither Pass nor Fail is drawn.
            If bPassed AndAlso frmMain.LinkList.Items(0).SubItems(1).Text = "Fail" Then
                bPassed = False
            End If

            If bPassed Then
                ' Each stamp is drawn twice: first in black, one unit right and down, then in
                ' colour on top, which gives a drop shadow. It sits 50 above the margin top, near
                ' the right margin.
                e.Graphics.DrawString("Pass", TitleFont, Brushes.Black, e.MarginBounds.Right - 99, e.MarginBounds.Top - 49)

                e.Graphics.DrawString("Pass", TitleFont, Brushes.Green, e.MarginBounds.Right - 100, e.MarginBounds.Top - 50)
            Else
                e.Graphics.DrawString("Fail", TitleFont, Brushes.Black, e.MarginBounds.Right - 69, e.MarginBounds.Top - 49)
                e.Graphics.DrawString("Fail", TitleFont, Brushes.Red, e.MarginBounds.Right - 70, e.MarginBounds.Top - 50)
            End If
        Catch ex As Exception

        End Try

        ' BoxHeight is the measured height of one line of 8-point text plus 7, measured with this
        ' page's Graphics. Every later table on every page uses this value.
        BoxHeight = (e.Graphics.MeasureString(HeaderText(0), PrintFont, e.MarginBounds.Width).Height + 7)

        ' The scope image is shown only when the stream exists and is not empty. Image.FromStream
        ' decodes it here each time the header is drawn.
        If Not frmMain.PrimaryTrace.ScopeImageStream Is Nothing AndAlso Not frmMain.PrimaryTrace.ScopeImageStream.Length = 0 Then
            'Draw the trace lock
            Dim tmpBit As Bitmap
            Dim tmpG As Graphics
            Dim tmpW, tmpH As Integer
            Dim tmpImage As Image

            tmpImage = Image.FromStream(frmMain.PrimaryTrace.ScopeImageStream)

            tmpW = tmpImage.Width
            tmpH = tmpImage.Height

            ' Three size cases keep the picture inside a 300 by 228 frame at the right margin. A
            ' 296 by 220 image is drawn unscaled. A 240 by 228 image is squeezed to 240 by 220 and
            ' drawn 274 from the right. Any other size is stretched to 296 by 220.
            If tmpW = 296 And tmpH = 220 Then
                e.Graphics.DrawImage(tmpImage, e.MarginBounds.Right - 300, CurrentHeight)
                e.Graphics.FillRectangle(Brushes.White, New Rectangle(e.MarginBounds.Right, CurrentHeight, 10, 250))
                e.Graphics.DrawRectangle(Pens.Black, New Rectangle(e.MarginBounds.Right - 300, CurrentHeight, 300, 228)) 'need extra height to fix sync issues
            ElseIf tmpW = 240 And tmpH = 228 Then
                ' Scaling is done into a temporary bitmap through its own Graphics. Both are
                ' disposed once the bitmap has been drawn onto the page.
                tmpBit = New Bitmap(240, 220)
                tmpG = Graphics.FromImage(tmpBit)
                tmpG.DrawImage(tmpImage, 0, 0, tmpBit.Width, tmpBit.Height)
                tmpG.Dispose()
                e.Graphics.DrawImage(tmpBit, e.MarginBounds.Right - 274, CurrentHeight)
                tmpBit.Dispose()
                e.Graphics.FillRectangle(Brushes.White, New Rectangle(e.MarginBounds.Right, CurrentHeight, 10, 250))
                e.Graphics.DrawRectangle(Pens.Black, New Rectangle(e.MarginBounds.Right - 300, CurrentHeight, 300, 228)) 'need extra height to fix sync issues
            Else
                tmpBit = New Bitmap(296, 220)
                tmpG = Graphics.FromImage(tmpBit)
                tmpG.DrawImage(tmpImage, 0, 0, tmpBit.Width, tmpBit.Height)
                tmpG.Dispose()
                e.Graphics.DrawImage(tmpBit, e.MarginBounds.Right - 300, CurrentHeight)
                tmpBit.Dispose()
                e.Graphics.FillRectangle(Brushes.White, New Rectangle(e.MarginBounds.Right, CurrentHeight, 10, 250))
                e.Graphics.DrawRectangle(Pens.Black, New Rectangle(e.MarginBounds.Right - 300, CurrentHeight, 300, 228)) 'need extra height to fix sync issues
            End If
            ' The decoded image is disposed in every branch, after whatever copy was drawn.
            tmpImage.Dispose()

            'For top portion of the header with the scope image

            For j As Short = 0 To 3
                ' The first four fields fill boxes that stop 300 short of the right margin,
                ' leaving room for the scope image beside them.
                e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left, CurrentHeight, e.MarginBounds.Right - e.MarginBounds.Left - 300, BoxHeight)
                e.Graphics.DrawString(HeaderText(j), PrintFont, Brushes.Black, New RectangleF(e.MarginBounds.Left, CurrentHeight + 3, e.MarginBounds.Right - e.MarginBounds.Left - 300, BoxHeight))
                CurrentHeight += BoxHeight
            Next

            'For the lower portion of the header with 2 items across the page

            For j As Short = 4 To 10
                ' With the image present, each paired box is PageWidth - 150 wide, so the two
                ' together span the margin width minus 300. For example, a margin width of 650
                ' gives two boxes 175 wide.
                e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left, CurrentHeight, PageWidth - 150, BoxHeight)
                e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + PageWidth - 150, CurrentHeight, PageWidth - 150, BoxHeight)

                e.Graphics.DrawString(HeaderText(j), PrintFont, Brushes.Black, New RectangleF(e.MarginBounds.Left + 2, CurrentHeight + 3, PageWidth - 150, BoxHeight))
                LeftMargin = LeftMargin + PageWidth - 150
                e.Graphics.DrawString(HeaderText(j + 1), PrintFont, Brushes.Black, New RectangleF(e.MarginBounds.Left + PageWidth - 150 + 2, CurrentHeight + 3, PageWidth - 150, BoxHeight))

                LeftMargin = e.MarginBounds.Left
                CurrentHeight += BoxHeight
                ' This increment plus Next advances j by two, so the rows pair fields 4-5, 6-7,
                ' 8-9 and 10-11.
                j += 1
            Next

            ' The notes box is three rows high minus 3 and keeps the same narrowed width as the
            ' rows beside the image.
            e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left, CurrentHeight, e.MarginBounds.Right - e.MarginBounds.Left - 300, BoxHeight * 3 - 3)

            e.Graphics.DrawString(frmMain.Header.Notes, PrintFont, Brushes.Black, New RectangleF(e.MarginBounds.Left, CurrentHeight + 3, e.MarginBounds.Right - e.MarginBounds.Left - 300, BoxHeight * 3 - 3))

            CurrentHeight += BoxHeight * 3 - 5

            TopMargin = CurrentHeight + 23

        Else 'No trace lock
            ' Without a scope image, fields 0 and 1 get full-width rows, and the remaining fields
            ' are printed in pairs in two half-width boxes.
            For j As Short = 0 To 1
                e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left, CurrentHeight, e.MarginBounds.Right - e.MarginBounds.Left, BoxHeight)
                e.Graphics.DrawString(HeaderText(j), PrintFont, Brushes.Black, New RectangleF(e.MarginBounds.Left + 2, CurrentHeight + 3, e.MarginBounds.Right - e.MarginBounds.Left, BoxHeight))
                CurrentHeight += BoxHeight
            Next
            ' As in the other branch, the increment inside the loop makes j step by two, pairing
            ' 2-3 up to 10-11.
            For j As Short = 2 To 10
                e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left, CurrentHeight, PageWidth, BoxHeight)
                e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + PageWidth, CurrentHeight, PageWidth, BoxHeight)
                e.Graphics.DrawString(HeaderText(j), PrintFont, Brushes.Black, New RectangleF(e.MarginBounds.Left + 2, CurrentHeight + 3, PageWidth, BoxHeight))
                LeftMargin += PageWidth
                e.Graphics.DrawString(HeaderText(j + 1), PrintFont, Brushes.Black, New RectangleF(e.MarginBounds.Left + PageWidth + 2, CurrentHeight + 3, PageWidth, BoxHeight))
                LeftMargin = e.MarginBounds.Left
                CurrentHeight += BoxHeight
                j += 1
            Next

            ' The notes box spans the full margin width and is three rows high.
            e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left, CurrentHeight, e.MarginBounds.Right - e.MarginBounds.Left, BoxHeight * 3)
            e.Graphics.DrawString(frmMain.Header.Notes, PrintFont, Brushes.Black, New RectangleF(e.MarginBounds.Left, CurrentHeight + 3, e.MarginBounds.Right - e.MarginBounds.Left, BoxHeight * 3))
            CurrentHeight += BoxHeight * 3 - 5


        End If

        ' Both branches meet here, and the next section starts 30 below the notes box.
        CurrentHeight += 30
        TopMargin = CurrentHeight

    End Sub
    'This Function draws the header information
    Private Sub DrawHeader(ByVal e As PrintPageEventArgs)
        ' Files with a .SOR extension get the Telcordia layout. Everything else gets the plainer
        ' layout below: a bold Job line instead of the title, no General Information rule and no
        ' pass/fail stamp.
        If frmMain.PrimaryTrace.Node.Name.ToUpper.EndsWith(".SOR") Then
            DrawHeader_Telcordia(e)
            Exit Sub
        End If

        Dim PageWidth As Single
        Dim LeftMargin As Integer
        Dim CurrentHeight As Integer
        Dim HeaderText(11) As String
        HeaderText(0) = "Company Name: " & frmMain.Header.CompanyName
        HeaderText(1) = "Customer: " & frmMain.Header.Customer
        HeaderText(2) = "Test Date: " & frmMain.Header.TestDate
        HeaderText(3) = "Operator: " & frmMain.Header.OperatorName
        HeaderText(4) = "Model Number: " & frmMain.Header.ModelNumber
        HeaderText(5) = "Fiber Type: " & frmMain.Header.FiberType
        HeaderText(6) = "Serial Number: " & frmMain.Header.SerialNumber
        HeaderText(7) = "Cable Type: " & frmMain.Header.CableType
        HeaderText(8) = "Cable ID: " & frmMain.Header.CableID
        HeaderText(9) = "Location From: " & frmMain.Header.LocationFrom
        HeaderText(10) = "Fiber ID: " & frmMain.Header.FiberID
        HeaderText(11) = "Location To: " & frmMain.Header.LocationTo

        'This code locates the left of the margin and the center of the page and center of the page minus the left margin
        'Calculate the left margin
        LeftMargin = e.MarginBounds.Left
        'Calculate the width of the printable area
        PageWidth = (e.MarginBounds.Right - e.MarginBounds.Left) / 2

        ' BoxHeight must be measured before CurrentHeight is set, because the Job line starts one
        ' BoxHeight above TopMargin.
        BoxHeight = (e.Graphics.MeasureString(HeaderText(0), PrintFont, e.MarginBounds.Width).Height + 7)

        CurrentHeight = TopMargin - BoxHeight

        '#### Draw the Job Number - Begin ####
        e.Graphics.DrawString("Job: " & frmMain.Header.JobNumber, BoldFont, Brushes.Black, LeftMargin, CurrentHeight)
        ' Leaves two rows of space below the Job line before the boxed fields.
        CurrentHeight += (BoxHeight * 2)
        '#### Draw the Job Number -end ####

        If Not frmMain.PrimaryTrace.ScopeImageStream Is Nothing AndAlso Not frmMain.PrimaryTrace.ScopeImageStream.Length = 0 Then
            'Draw the trace lock
            Dim tmpBit As Bitmap
            Dim tmpG As Graphics
            Dim tmpW, tmpH As Integer
            Dim tmpImage As Image

            tmpImage = Image.FromStream(frmMain.PrimaryTrace.ScopeImageStream)

            tmpW = tmpImage.Width
            tmpH = tmpImage.Height

            ' Same three size cases and the same 300 by 228 frame as in DrawHeader_Telcordia.
            If tmpW = 296 And tmpH = 220 Then
                e.Graphics.DrawImage(tmpImage, e.MarginBounds.Right - 300, CurrentHeight)
                e.Graphics.FillRectangle(Brushes.White, New Rectangle(e.MarginBounds.Right, CurrentHeight, 10, 250))
                e.Graphics.DrawRectangle(Pens.Black, New Rectangle(e.MarginBounds.Right - 300, CurrentHeight, 300, 228)) 'need extra height to fix sync issues
            ElseIf tmpW = 240 And tmpH = 228 Then
                tmpBit = New Bitmap(240, 220)
                tmpG = Graphics.FromImage(tmpBit)
                tmpG.DrawImage(tmpImage, 0, 0, tmpBit.Width, tmpBit.Height)
                tmpG.Dispose()
                e.Graphics.DrawImage(tmpBit, e.MarginBounds.Right - 274, CurrentHeight)
                tmpBit.Dispose()
                e.Graphics.FillRectangle(Brushes.White, New Rectangle(e.MarginBounds.Right, CurrentHeight, 10, 250))
                e.Graphics.DrawRectangle(Pens.Black, New Rectangle(e.MarginBounds.Right - 300, CurrentHeight, 300, 228)) 'need extra height to fix sync issues
            Else
                tmpBit = New Bitmap(296, 220)
                tmpG = Graphics.FromImage(tmpBit)
                tmpG.DrawImage(tmpImage, 0, 0, tmpBit.Width, tmpBit.Height)
                tmpG.Dispose()
                e.Graphics.DrawImage(tmpBit, e.MarginBounds.Right - 300, CurrentHeight)
                tmpBit.Dispose()
                e.Graphics.FillRectangle(Brushes.White, New Rectangle(e.MarginBounds.Right, CurrentHeight, 10, 250))
                e.Graphics.DrawRectangle(Pens.Black, New Rectangle(e.MarginBounds.Right - 300, CurrentHeight, 300, 228)) 'need extra height to fix sync issues
            End If
            tmpImage.Dispose()

            'For top portion of the header with the scope image

            For j As Short = 0 To 3
                ' The first four fields sit beside the image, in boxes 300 narrower than the
                ' margin width.
                e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left, CurrentHeight, e.MarginBounds.Right - e.MarginBounds.Left - 300, BoxHeight)
                e.Graphics.DrawString(HeaderText(j), PrintFont, Brushes.Black, New RectangleF(e.MarginBounds.Left, CurrentHeight + 3, e.MarginBounds.Right - e.MarginBounds.Left - 300, BoxHeight))
                CurrentHeight += BoxHeight
            Next

            'For the lower portion of the header with 2 items across the page

            For j As Short = 4 To 10
                ' Paired boxes of PageWidth - 150 each. Here the text starts at the box edge, with
                ' no 2-unit inset.
                e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left, CurrentHeight, PageWidth - 150, BoxHeight)
                e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + PageWidth - 150, CurrentHeight, PageWidth - 150, BoxHeight)

                e.Graphics.DrawString(HeaderText(j), PrintFont, Brushes.Black, New RectangleF(e.MarginBounds.Left, CurrentHeight + 3, PageWidth - 150, BoxHeight))
                LeftMargin = LeftMargin + PageWidth - 150
                e.Graphics.DrawString(HeaderText(j + 1), PrintFont, Brushes.Black, New RectangleF(e.MarginBounds.Left + PageWidth - 150, CurrentHeight + 3, PageWidth - 150, BoxHeight))

                LeftMargin = e.MarginBounds.Left
                CurrentHeight += BoxHeight
                ' This increment together with Next makes the rows pair fields 4-5 up to 10-11.
                j += 1
            Next

            e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left, CurrentHeight, e.MarginBounds.Right - e.MarginBounds.Left - 300, BoxHeight * 3 - 3)

            e.Graphics.DrawString(frmMain.Header.Notes, PrintFont, Brushes.Black, New RectangleF(e.MarginBounds.Left, CurrentHeight + 3, e.MarginBounds.Right - e.MarginBounds.Left - 300, BoxHeight * 3 - 3))

            CurrentHeight += BoxHeight * 3 - 5

            TopMargin = CurrentHeight + 23

        Else 'No trace lock
            ' Without a scope image, fields 0 and 1 get full-width rows, and the rest are printed
            ' in half-width pairs.
            For j As Short = 0 To 1
                e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left, CurrentHeight, e.MarginBounds.Right - e.MarginBounds.Left, BoxHeight)
                e.Graphics.DrawString(HeaderText(j), PrintFont, Brushes.Black, New RectangleF(e.MarginBounds.Left, CurrentHeight + 3, e.MarginBounds.Right - e.MarginBounds.Left, BoxHeight))
                CurrentHeight += BoxHeight
            Next

            For j As Short = 2 To 10
                e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left, CurrentHeight, PageWidth, BoxHeight)
                e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left + PageWidth, CurrentHeight, PageWidth, BoxHeight)

                e.Graphics.DrawString(HeaderText(j), PrintFont, Brushes.Black, New RectangleF(e.MarginBounds.Left, CurrentHeight + 3, PageWidth, BoxHeight))
                LeftMargin += PageWidth
                e.Graphics.DrawString(HeaderText(j + 1), PrintFont, Brushes.Black, New RectangleF(e.MarginBounds.Left + PageWidth, CurrentHeight + 3, PageWidth, BoxHeight))

                LeftMargin = e.MarginBounds.Left
                CurrentHeight += BoxHeight
                j += 1
            Next

            e.Graphics.DrawRectangle(Pens.Black, e.MarginBounds.Left, CurrentHeight, e.MarginBounds.Right - e.MarginBounds.Left, BoxHeight * 3)

            e.Graphics.DrawString(frmMain.Header.Notes, PrintFont, Brushes.Black, New RectangleF(e.MarginBounds.Left, CurrentHeight + 3, e.MarginBounds.Right - e.MarginBounds.Left, BoxHeight * 3))

            CurrentHeight += BoxHeight * 3 - 5

            ' Both branches of this method set TopMargin 23 below the notes box, 7 less than the
            ' .SOR header leaves.
            TopMargin = CurrentHeight + 23
        End If
    End Sub


    Private Sub DrawFooter(ByVal e As PrintPageEventArgs)
        '#################################################################################
        '##### This function draws the page number, date of report, and other notes ######
        '#################################################################################
        Dim strPageNum As String
        Dim strOtherNotes As String
        ' Both footer strings are placed 20 units below the bottom margin. The page number is
        ' right-aligned by subtracting its measured width from the margin width, and the date is
        ' printed with the default string conversion of Date.Today.
        strPageNum = "Page: " & PageNumber.ToString
        strOtherNotes = ""

        e.Graphics.DrawString(strPageNum, PrintFont, Brushes.Black, e.MarginBounds.Left + (e.MarginBounds.Width - e.Graphics.MeasureString(strPageNum, PrintFont, e.MarginBounds.Width).Width), e.MarginBounds.Top + e.MarginBounds.Height + 20)
        e.Graphics.DrawString("Printed: " & Date.Today, PrintFont, Brushes.Black, e.MarginBounds.Left, e.MarginBounds.Top + e.MarginBounds.Height + 20)

    End Sub
    Public Sub DrawLTSData(ByVal e As PrintPageEventArgs)
        ' Unlike the other tables, this grid uses fixed page coordinates from x=100 to 753 instead
        ' of MarginBounds. It has four BoxHeight rows, and its vertical lines split it into a
        ' 850/1300/1310 half and a 1490/1550/1625 half, each with Absolute, Relative and Reference
        ' columns.
        e.Graphics.DrawRectangle(Pens.Black, 100, TopMargin, 653, BoxHeight * 4)
        e.Graphics.DrawLine(Pens.Black, 100, TopMargin + BoxHeight, 753, TopMargin + BoxHeight)
        e.Graphics.DrawLine(Pens.Black, 100, TopMargin + BoxHeight * 2, 753, TopMargin + BoxHeight * 2)
        e.Graphics.DrawLine(Pens.Black, 100, TopMargin + BoxHeight * 3, 753, TopMargin + BoxHeight * 3)
        e.Graphics.DrawLine(Pens.Black, 175, TopMargin, 175, TopMargin + BoxHeight * 4)
        e.Graphics.DrawLine(Pens.Black, 258, TopMargin, 258, TopMargin + BoxHeight * 4)
        e.Graphics.DrawLine(Pens.Black, 341, TopMargin, 341, TopMargin + BoxHeight * 4)
        e.Graphics.DrawLine(Pens.Black, 426, TopMargin, 426, TopMargin + BoxHeight * 4)
        e.Graphics.DrawLine(Pens.Black, 501, TopMargin, 501, TopMargin + BoxHeight * 4)
        e.Graphics.DrawLine(Pens.Black, 584, TopMargin, 584, TopMargin + BoxHeight * 4)
        e.Graphics.DrawLine(Pens.Black, 667, TopMargin, 667, TopMargin + BoxHeight * 4)

        'Draw the column headers
        e.Graphics.DrawString("Wavelength", PrintFont, Brushes.Black, 105, TopMargin + 3)
        ' Rows 2 to 4 hold one wavelength each. The values are printed straight from the string
        ' fields that GetLTSData filled.
        e.Graphics.DrawString("850", PrintFont, Brushes.Black, 105, TopMargin + BoxHeight + 3)
        e.Graphics.DrawString("1300", PrintFont, Brushes.Black, 105, TopMargin + BoxHeight * 2 + 3)
        e.Graphics.DrawString("1310", PrintFont, Brushes.Black, 105, TopMargin + BoxHeight * 3 + 3)

        e.Graphics.DrawString("Absolute", PrintFont, Brushes.Black, 190, TopMargin + 3)
        e.Graphics.DrawString(Abs850, PrintFont, Brushes.Black, 190, TopMargin + BoxHeight + 3)
        e.Graphics.DrawString(Abs1300, PrintFont, Brushes.Black, 190, TopMargin + BoxHeight * 2 + 3)
        e.Graphics.DrawString(Abs1310, PrintFont, Brushes.Black, 190, TopMargin + BoxHeight * 3 + 3)

        e.Graphics.DrawString("Relative", PrintFont, Brushes.Black, 273, TopMargin + 3)
        e.Graphics.DrawString(Rel850, PrintFont, Brushes.Black, 273, TopMargin + BoxHeight + 3)
        e.Graphics.DrawString(Rel1300, PrintFont, Brushes.Black, 273, TopMargin + BoxHeight * 2 + 3)
        e.Graphics.DrawString(Rel1310, PrintFont, Brushes.Black, 273, TopMargin + BoxHeight * 3 + 3)

        e.Graphics.DrawString("Reference", PrintFont, Brushes.Black, 352, TopMargin + 3)
        e.Graphics.DrawString(Ref850, PrintFont, Brushes.Black, 352, TopMargin + BoxHeight + 3)
        e.Graphics.DrawString(Ref1300, PrintFont, Brushes.Black, 352, TopMargin + BoxHeight * 2 + 3)
        e.Graphics.DrawString(Ref1310, PrintFont, Brushes.Black, 352, TopMargin + BoxHeight * 3 + 3)

        'Draw the other columns from 1490 - 1625
        e.Graphics.DrawString("Wavelength", PrintFont, Brushes.Black, 431, TopMargin + 3)
        ' The right half repeats the same column layout for the three longer wavelengths.
        e.Graphics.DrawString("1490", PrintFont, Brushes.Black, 431, TopMargin + BoxHeight + 3)
        e.Graphics.DrawString("1550", PrintFont, Brushes.Black, 431, TopMargin + BoxHeight * 2 + 3)
        e.Graphics.DrawString("1625", PrintFont, Brushes.Black, 431, TopMargin + BoxHeight * 3 + 3)

        e.Graphics.DrawString("Absolute", PrintFont, Brushes.Black, 516, TopMargin + 3)
        e.Graphics.DrawString(Abs1490, PrintFont, Brushes.Black, 516, TopMargin + BoxHeight + 3)
        e.Graphics.DrawString(Abs1550, PrintFont, Brushes.Black, 516, TopMargin + BoxHeight * 2 + 3)
        e.Graphics.DrawString(Abs1625, PrintFont, Brushes.Black, 516, TopMargin + BoxHeight * 3 + 3)

        e.Graphics.DrawString("Relative", PrintFont, Brushes.Black, 599, TopMargin + 3)
        e.Graphics.DrawString(Rel1490, PrintFont, Brushes.Black, 599, TopMargin + BoxHeight + 3)
        e.Graphics.DrawString(Rel1550, PrintFont, Brushes.Black, 599, TopMargin + BoxHeight * 2 + 3)
        e.Graphics.DrawString(Rel1625, PrintFont, Brushes.Black, 599, TopMargin + BoxHeight * 3 + 3)

        e.Graphics.DrawString("Reference", PrintFont, Brushes.Black, 678, TopMargin + 3)
        e.Graphics.DrawString(Ref1490, PrintFont, Brushes.Black, 678, TopMargin + BoxHeight + 3)
        e.Graphics.DrawString(Ref1550, PrintFont, Brushes.Black, 678, TopMargin + BoxHeight * 2 + 3)
        e.Graphics.DrawString(Ref1625, PrintFont, Brushes.Black, 678, TopMargin + BoxHeight * 3 + 3)

        ' Advances five rows: the four drawn plus one row of space.
        TopMargin += BoxHeight * 5

    End Sub

    Public Sub GetLTSData()
        ' This method is only called from PrintPage when HasLTSData is set. The tag check still
        ' returns early if the text has no [LTS] tag.
        Dim Start As Integer = TraceData.IndexOf("[LTS]")

        If Start = -1 Then
            'No LTS data in this file
            Exit Sub
        End If
        'parse the data keys as Strings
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

        'parse the data keys as integers and format the output to a simpler String
        Dim tmpAbs850 As Double = 9999
        ' 9999 marks a value that could not be read. A real reading of exactly 9999 would be
        ' treated the same way.
        Dim tmpAbs1300 As Double = 9999
        Dim tmpAbs1310 As Double = 9999
        Dim tmpAbs1490 As Double = 9999
        Dim tmpAbs1550 As Double = 9999
        Dim tmpAbs1625 As Double = 9999
        Dim tmpRel850 As Double = 9999
        Dim tmpRel1300 As Double = 9999
        Dim tmpRel1310 As Double = 9999
        Dim tmpRel1490 As Double = 9999
        Dim tmpRel1550 As Double = 9999
        Dim tmpRel1625 As Double = 9999

        Try
            ' Each block cuts off the last three characters, the unit suffix, and lets VB convert
            ' the rest to Double, so "-20.5 dB" becomes -20.5. Empty text skips the conversion.
            ' Text that is too short or not numeric lands in the Catch.
            If Abs850.Length > 0 Then
                tmpAbs850 = Abs850.Substring(0, Abs850.Length - 3)
            End If
        Catch
            tmpAbs850 = 9999
        End Try

        Try
            If Abs1300.Length > 0 Then
                tmpAbs1300 = Abs1300.Substring(0, Abs1300.Length - 3)
            End If
        Catch
            tmpAbs1300 = 9999
        End Try

        Try
            If Abs1310.Length > 0 Then
                tmpAbs1310 = Abs1310.Substring(0, Abs1310.Length - 3)
            End If
        Catch
            tmpAbs1310 = 9999
        End Try

        Try
            If Abs1490.Length > 0 Then
                tmpAbs1490 = Abs1490.Substring(0, Abs1490.Length - 3)
            End If
        Catch
            tmpAbs1490 = 9999
        End Try

        Try
            If Abs1550.Length > 0 Then
                tmpAbs1550 = Abs1550.Substring(0, Abs1550.Length - 3)
            End If
        Catch
            tmpAbs1550 = 9999
        End Try

        Try
            If Abs1625.Length > 0 Then
                tmpAbs1625 = Abs1625.Substring(0, Abs1625.Length - 3)
            End If
        Catch
            tmpAbs1625 = 9999
        End Try

        Try
            ' The Rel values are converted the same way, with the same three-character suffix
            ' removed.
            If Rel850.Length > 0 Then
                tmpRel850 = Rel850.Substring(0, Rel850.Length - 3)
            End If
        Catch
            tmpAbs850 = 9999
        End Try

        Try
            If Rel1300.Length > 0 Then
                tmpRel1300 = Rel1300.Substring(0, Rel1300.Length - 3)
            End If
        Catch
            tmpAbs1300 = 9999
        End Try

        Try
            If Rel1310.Length > 0 Then
                tmpRel1310 = Rel1310.Substring(0, Rel1310.Length - 3)
            End If
        Catch
            tmpAbs1310 = 9999
        End Try

        Try
            If Rel1490.Length > 0 Then
                tmpRel1490 = Rel1490.Substring(0, Rel1490.Length - 3)
            End If
        Catch
            tmpAbs1490 = 9999
        End Try

        Try
            If Rel1550.Length > 0 Then
                tmpRel1550 = Rel1550.Substring(0, Rel1550.Length - 3)
            End If
        Catch
            tmpAbs1550 = 9999
        End Try

        Try
            If Rel1625.Length > 0 Then
                tmpRel1625 = Rel1625.Substring(0, Rel1625.Length - 3)
            End If
        Catch
            tmpAbs1625 = 9999
        End Try

        ' Ref is set only when the Abs and Rel values converted. Example: Rel -3.5 and Abs -20.5 give '17
        ' dBm'.
        If tmpAbs850 <> 9999 And tmpRel850 <> 9999 Then
            Ref850 = (tmpRel850 - tmpAbs850).ToString & " dBm"
        End If

        If tmpAbs1300 <> 9999 And tmpRel1300 <> 9999 Then
            ' The same Rel-minus-Abs rule is applied to each of the other wavelengths.
            Ref1300 = (tmpRel1300 - tmpAbs1300).ToString & " dBm"
        End If

        If tmpAbs1310 <> 9999 And tmpRel1310 <> 9999 Then
            Ref1310 = (tmpRel1310 - tmpAbs1310).ToString & " dBm"
        End If

        If tmpAbs1490 <> 9999 And tmpRel1490 <> 9999 Then
            Ref1490 = (tmpRel1490 - tmpAbs1490).ToString & " dBm"
        End If

        If tmpAbs1550 <> 9999 And tmpRel1550 <> 9999 Then
            Ref1550 = (tmpRel1550 - tmpAbs1550).ToString & " dBm"
        End If

        If tmpAbs1625 <> 9999 And tmpRel1625 <> 9999 Then
            Ref1625 = (tmpRel1625 - tmpAbs1625).ToString & " dBm"
        End If
    End Sub

    Public Function GetParam(ByVal text As String, ByVal StartKey As String, ByVal EndKey As String) As String
        ' ############################################################################################################
        ' ############### This function supports keywords with spaces by retrieving from text #######################
        ' ############################################################################################################
        Dim Start As Integer
        Dim Ending As Integer

        ' Both keys are found at their first occurrence, using IndexOf(String), which compares
        ' with the current culture. Example: in "[LTS:850:ABS]-20.5 dB[/LTS:850:ABS]", Start is 0
        ' + 13 = 13 and Ending is 21, so the 8 characters "-20.5 dB" are returned.
        If text.IndexOf(StartKey) = -1 Then Return ""
        Start = text.IndexOf(StartKey) + StartKey.Length()
        Ending = text.IndexOf(EndKey)

        ' A missing end key gives an empty string rather than reading to the end of the text.
        If Ending = -1 Then
            Return ""
        End If

        ' An end key found before the start key's text ends gives an empty string instead of a
        ' negative-length Substring. Adjacent keys give an empty value through the normal return.
        If Ending - Start < 0 Then
            Return ""
        End If

        Return text.Substring(Start, Ending - Start)
    End Function

End Class
