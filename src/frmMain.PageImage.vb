' Renders one printed page of a fiber trace report onto the supplied Graphics and tells the caller
' whether another page is needed. It first loads the header for the current trace file. It then
' draws the job title and a boxed header table, which sits beside the scope picture when the trace
' carries one. Page 1 alone adds a snapshot of the on-screen trace graph and, when the trace file
' has an LTS section, a loss table by wavelength. Every page then continues the event table from
' the ByRef eventNum cursor until the page fills, adds the first fiber link row when room remains,
' and stamps a footer.
Imports System.IO
Imports ZedGraph
Imports Ionic.Zip
Imports System.Drawing.Printing
Imports System.Drawing

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Draws into g and uses its VisibleClipBounds as the page size, so the tables scale with page
    ''' width while the scope image and LTS grid use fixed pixel offsets. eventNum is both input and
    ''' output: it names the first event row to draw and comes back advanced, so the caller passes
    ''' the same variable to each following page. It returns True while rows remain. With no events,
    ''' no table or footer is drawn and the result is False.
    ''' </summary>
    Public Function CreatePageImage(ByRef g As System.Drawing.Graphics, ByVal fileNum As Integer, ByVal pageNum As Integer, ByRef eventNum As Integer) As Boolean
        Dim TopMargin As Integer = 0
        Dim LeftMargin As Integer = 0
        Dim RowHeight As Integer
        Dim i As Short
        Dim Table As RectangleF = g.VisibleClipBounds
        ' Width is the clip width less 2 pixels: an 802-pixel clip gives Width 800 and cHalfWidth
        ' 400, the split point for two-cell rows.
        Dim Width As Integer = CInt(Table.Width - 2)
        ' Both fonts use pixel units, so they stay 14 and 12 pixels tall on any page resolution;
        ' FixedFont is used only for the job title line.
        Dim FixedFont As New Font("Microsoft Sans Serif", 14, FontStyle.Regular, GraphicsUnit.Pixel)
        Dim TitleText As Font = New Font("Microsoft Sans Serif", 12, FontStyle.Regular, GraphicsUnit.Pixel)
        Dim cHalfWidth As Integer = CInt(Width / 2)
        ' cTitle is the y where the header table starts, below the title line; hMargin is the gap
        ' left after each block before the next begins.
        Dim cTitle As Integer = 50
        Dim hMargin As Integer = 20
        Dim ScopeImagePresent As Boolean = False
        Dim ScopeImage As Bitmap
        Dim ScopeWidth As Integer
        Dim ScopeHeight As Integer
        Dim ScopeImage2 As Bitmap
        Dim g2 As Graphics
        Dim ScopeImage3 As Bitmap
        Dim g3 As Graphics
        Dim ScopeImageScaled2 As Image

        Dim TextString(11) As String
        Dim rectangle As Rectangle

        'Read in the file header information from the OTDR Header file
        frmOTDRHeader.ReadHeader(PrimaryTrace.Node.Name)

        ' Each label takes its value from Header, so ReadHeader for the current trace path has to
        ' run before these lines.
        TextString(0) = "Company Name: " & Header.CompanyName
        TextString(1) = "Customer: " & Header.Customer
        TextString(2) = "Test Date: " & Header.TestDate
        TextString(3) = "Operator: " & Header.OperatorName
        TextString(4) = "Model Number: " & Header.ModelNumber
        TextString(5) = "Fiber Type: " & Header.FiberType
        TextString(6) = "Serial Number: " & Header.SerialNumber
        TextString(7) = "Cable Type: " & Header.CableType
        TextString(8) = "Cable ID: " & Header.CableID
        TextString(9) = "Location From: " & Header.LocationFrom
        TextString(10) = "Fiber ID: " & Header.FiberID
        TextString(11) = "Location To: " & Header.LocationTo

        'Calculate a default row height
        RowHeight = CInt(g.MeasureString(TextString(0), TitleText).Height + 4)
        'Draw the title
        g.DrawString("Job: " & Header.JobNumber, FixedFont, Brushes.Black, LeftMargin, TopMargin)
        ' From here TopMargin is the running y position: each block draws at it and then moves it
        ' down.
        TopMargin = cTitle

        ''''''''''''''''''''''''''''''''
        'Import the scope screen image
        ''''''''''''''''''''''''''''''''
        If PrimaryTrace.ScopeImageStream IsNot Nothing AndAlso PrimaryTrace.ScopeImageStream.Length <> 0 Then
            ' This flag makes the no-picture layout below be skipped; it is set only when the
            ' stream exists and is not empty.
            ScopeImagePresent = True
            'Record the graphic
            ScopeImage = Image.FromStream(PrimaryTrace.ScopeImageStream)
            ' The first branch draws the picture with DrawImage(image, x, y), which sizes it from
            ' its resolution, so the 600 dpi set here affects its drawn size there; the other
            ' branches pass explicit sizes.
            ScopeImage.SetResolution(600, 600)
            ' ScopeWidth and ScopeHeight start at the picture's own size and drive the text table
            ' width and the notes box height; the branches below may replace them.
            ScopeWidth = ScopeImage.Width
            ScopeHeight = ScopeImage.Height

            ' Three layouts by picture size: exactly 296 by 220 is drawn unscaled against the
            ' right edge, 240 by 228 is squeezed to 240 by 220 at x 516, and any other size is
            ' stretched to 296 by 220 at x 490.
            If ScopeImage.Width = 296 And ScopeImage.Height = 220 Then
                g.DrawImage(ScopeImage, LeftMargin + (Width - ScopeImage.Width), TopMargin)
                g.DrawRectangle(Pens.Black, New Rectangle(LeftMargin + (Width - ScopeImage.Width), TopMargin, ScopeImage.Width, ScopeImage.Height))

            ElseIf ScopeImage.Width = 240 And ScopeImage.Height = 228 Then
                ' Redrawing into a 240 by 220 bitmap drops the picture to 220 rows, but
                ' ScopeHeight keeps the original 228, so the notes box below reaches 228 pixels
                ' under cTitle, matching the 300 by 228 border.
                ScopeImage2 = New Bitmap(240, 220)
                g2 = Graphics.FromImage(ScopeImage2)
                g2.DrawImage(ScopeImage, 0, 0, ScopeImage2.Width, ScopeImage2.Height)
                g.DrawImage(ScopeImage2, LeftMargin + 516, TopMargin)
                g.DrawRectangle(Pens.Black, New Rectangle(LeftMargin + 516, TopMargin, 300, 228))
                g2.Dispose()
                ScopeImage2.Dispose()
                ' The text table takes the width left of x 516: with Width 800, ScopeWidth is 284.
                ScopeWidth = Width - 516
            Else
                ' Stretching to a fixed 296 by 220 fits pictures of any other size into one slot;
                ' ScopeHeight is set to 220 to match.
                ScopeImage2 = New Bitmap(296, 220)
                g2 = Graphics.FromImage(ScopeImage2)
                g2.DrawImage(ScopeImage, 0, 0, ScopeImage2.Width, ScopeImage2.Height)
                g.DrawImage(ScopeImage2, LeftMargin + 490, TopMargin)
                g.DrawRectangle(Pens.Black, New Rectangle(LeftMargin + 490, TopMargin, 296, 220))
                g2.Dispose()
                ScopeImage2.Dispose()
                ' With Width 800, ScopeWidth becomes 310, leaving the 490 pixels left of the
                ' picture to the text table.
                ScopeWidth = Width - 490
                ScopeHeight = 220
            End If
            ' The intermediate bitmap and graphics were disposed in their branches; the loaded
            ' picture is released here once any branch has drawn it.
            ScopeImage.Dispose()

            'Adjust the halfwidth for the print table
            cHalfWidth = CInt(cHalfWidth - (ScopeWidth / 2))
            ' i is used to track how many row has been printed
            For i = 0 To 3
                'Draw the left cell to contain places for writing
                g.DrawRectangle(Pens.Black, New Rectangle(LeftMargin, TopMargin, CInt(Width - ScopeWidth), RowHeight))
                'Draw the test string
                g.DrawString(TextString(i), TitleText, Brushes.Black, New RectangleF(LeftMargin, TopMargin + 3, CInt(Width - ScopeWidth), RowHeight))
                'Increment the starting y location
                TopMargin += RowHeight
            Next


            ' i represents the title text line string index
            For i = 4 To 10 Step 2
                'Draw has many cells that can fit into one row. 2 cells at least, so divide by two
                g.DrawRectangle(Pens.Black, New Rectangle(LeftMargin, TopMargin, cHalfWidth, RowHeight))
                ' Labels 4 to 11 go in pairs, label i in the left cell and label i + 1 in the
                ' right, giving four two-cell rows under the four full-width rows.
                g.DrawString(TextString(i), TitleText, Brushes.Black, New RectangleF(LeftMargin, TopMargin + 3, cHalfWidth, RowHeight))

                'Draw the cells for user writing
                g.DrawRectangle(Pens.Black, New Rectangle(LeftMargin + cHalfWidth, TopMargin, cHalfWidth, RowHeight))
                ' The right cell starts at cHalfWidth and has the same width, so the pair ends
                ' exactly at the picture's left side.
                g.DrawString(TextString(i + 1), TitleText, Brushes.Black, New RectangleF(LeftMargin + cHalfWidth, TopMargin + 3, cHalfWidth, RowHeight))

                'Increase the y location by row height
                TopMargin += RowHeight
            Next

            'Draw the notes on this page here too
            rectangle = New Rectangle(LeftMargin, TopMargin, CInt(Width - ScopeWidth), CInt(ScopeHeight + cTitle - TopMargin))
            ' The notes box fills from the last header row down to the bottom of the picture: with
            ' RowHeight 18 and eight rows, TopMargin is 50 + 144 = 194, so a 220-high picture
            ' leaves 220 + 50 - 194 = 76 pixels.
            g.DrawRectangle(Pens.Black, rectangle)
            ' Passing a rectangle to DrawString wraps the notes inside the box and clips text that
            ' does not fit.
            g.DrawString(Header.Notes, TitleText, Brushes.Black, rectangle)

            ' The next block starts hMargin below the picture, whatever height the table reached:
            ' 50 + 220 + 20 = 290.
            TopMargin = CInt(cTitle + ScopeHeight + hMargin)
        End If

        ' Without a picture, labels 0 and 1 span the full width, labels 2 to 11 fill five two-cell
        ' rows using the unadjusted cHalfWidth, and the notes get a box three rows tall.
        If Not ScopeImagePresent Then
            For i = 0 To 1
                g.DrawRectangle(Pens.Black, New Rectangle(LeftMargin, TopMargin, Width, RowHeight))
                g.DrawString(TextString(i), TitleText, Brushes.Black, New RectangleF(LeftMargin, TopMargin + 3, Width, RowHeight))
                TopMargin += RowHeight
            Next

            For i = 2 To 10 Step 2
                g.DrawRectangle(Pens.Black, New Rectangle(LeftMargin, TopMargin, cHalfWidth, RowHeight))
                g.DrawString(TextString(i), TitleText, Brushes.Black, New RectangleF(LeftMargin, TopMargin + 3, cHalfWidth, RowHeight))
                g.DrawRectangle(Pens.Black, New Rectangle(LeftMargin + cHalfWidth, TopMargin, cHalfWidth, RowHeight))
                g.DrawString(TextString(i + 1), TitleText, Brushes.Black, New RectangleF(LeftMargin + cHalfWidth, TopMargin + 3, cHalfWidth, RowHeight))
                TopMargin += RowHeight
            Next

            g.DrawRectangle(Pens.Black, New Rectangle(LeftMargin, TopMargin, Width, RowHeight * 3))
            g.DrawString(Header.Notes, TitleText, Brushes.Black, New RectangleF(LeftMargin, TopMargin + 3, Width, RowHeight * 3))
            ' With RowHeight 18 this block ends at 50 + 7 × 18 + 54 + 20 = 250.
            TopMargin = CInt(TopMargin + (RowHeight * 3) + hMargin)
        End If

        ' The graph and LTS table appear on page 1 only, so later pages give that room to event
        ' rows.
        If pageNum = 1 Then

            '' Draw the Trace Graph
            OTDR_Graph.GraphPane.Legend.IsVisible = True
            Dim ratio As Single
            ' The capture is scaled to the page width, with its height scaled by the same ratio: a
            ' 600 by 400 control on Width 800 gives a ratio of 1.333 and a Height of 533.
            ratio = CSng(Width / OTDR_Graph.Width)
            Dim Height As Integer = CInt(ratio * OTDR_Graph.Height)

            ' DrawToBitmap renders the control at its on-screen pixel size into a 24-bit bitmap,
            ' which DrawImage then stretches to Width by Height.
            Dim BitmapGraph As New Bitmap(OTDR_Graph.Width, OTDR_Graph.Height, Imaging.PixelFormat.Format24bppRgb)
            Dim GraphRectangle As Rectangle = New Rectangle(0, 0, BitmapGraph.Width, BitmapGraph.Height)
            OTDR_Graph.DrawToBitmap(BitmapGraph, GraphRectangle)
            g.DrawImage(BitmapGraph, LeftMargin, TopMargin, Width, Height)
            g.DrawRectangle(Pens.Black, LeftMargin, TopMargin, Width, Height)
            BitmapGraph.Dispose()
            ' The legend is shown only while the bitmap is captured and is set hidden again
            ' afterwards.
            OTDR_Graph.GraphPane.Legend.IsVisible = False

            TopMargin = CInt(TopMargin + (Height + hMargin))

            ' The whole trace file is read as text into TraceData, and the reader is closed before
            ' any parsing.
            Dim OTDR_FILE As New StreamReader(PrimaryTrace.Node.Name)
            Dim OTDR As New clsPrintOTDR
            OTDR.TraceData = OTDR_FILE.ReadToEnd
            OTDR_FILE.Close()

            ' IndexOf gives -1 when the marker is absent, so the loss table is drawn only when
            ' [LTS] is found in the trace text.
            If OTDR.TraceData.IndexOf("[LTS]") > 0 Then
                ' GetLTSData is called before any Abs, Rel or Ref property is read for the grid.
                OTDR.GetLTSData()
                ' The grid has four rows, one heading row and one per wavelength, split by three
                ' horizontal rules.
                g.DrawRectangle(Pens.Black, LeftMargin, TopMargin, Width, RowHeight * 4)
                g.DrawLine(Pens.Black, LeftMargin, TopMargin + RowHeight, Width, TopMargin + RowHeight)
                g.DrawLine(Pens.Black, LeftMargin, TopMargin + RowHeight * 2, Width, TopMargin + RowHeight * 2)
                g.DrawLine(Pens.Black, LeftMargin, TopMargin + RowHeight * 3, Width, TopMargin + RowHeight * 3)

                ' The column rules sit at fixed x offsets from 85 to 573, whatever Width is; the
                ' right edge is the outer rectangle at Width.
                g.DrawLine(Pens.Black, LeftMargin + 85, TopMargin, LeftMargin + 85, TopMargin + RowHeight * 4)
                g.DrawLine(Pens.Black, LeftMargin + 168, TopMargin, LeftMargin + 168, TopMargin + RowHeight * 4)
                g.DrawLine(Pens.Black, LeftMargin + 247, TopMargin, LeftMargin + 247, TopMargin + RowHeight * 4)
                g.DrawLine(Pens.Black, LeftMargin + 326, TopMargin, LeftMargin + 326, TopMargin + RowHeight * 4)
                g.DrawLine(Pens.Black, LeftMargin + 411, TopMargin, LeftMargin + 411, TopMargin + RowHeight * 4)
                g.DrawLine(Pens.Black, LeftMargin + 494, TopMargin, LeftMargin + 494, TopMargin + RowHeight * 4)
                g.DrawLine(Pens.Black, LeftMargin + 573, TopMargin, LeftMargin + 573, TopMargin + RowHeight * 4)

                ' There are two groups side by side: 850, 1300 and 1310 on the left, and 1490,
                ' 1550 and 1625 from x 331. Each has Absolute, Relative and Reference values, with
                ' text 5 pixels right of its rule and 3 below its row top.
                g.DrawString("Wavelength", TitleText, Brushes.Black, LeftMargin + 5, TopMargin + 3)
                g.DrawString("850", TitleText, Brushes.Black, LeftMargin + 5, TopMargin + RowHeight + 3)
                g.DrawString("1300", TitleText, Brushes.Black, LeftMargin + 5, TopMargin + RowHeight * 2 + 3)
                g.DrawString("1310", TitleText, Brushes.Black, LeftMargin + 5, TopMargin + RowHeight * 3 + 3)
                g.DrawString("Absolute", TitleText, Brushes.Black, LeftMargin + 90, TopMargin + 3)
                g.DrawString(OTDR.Abs850, TitleText, Brushes.Black, LeftMargin + 90, TopMargin + RowHeight + 3)
                g.DrawString(OTDR.Abs1300, TitleText, Brushes.Black, LeftMargin + 90, TopMargin + RowHeight * 2 + 3)
                g.DrawString(OTDR.Abs1310, TitleText, Brushes.Black, LeftMargin + 90, TopMargin + RowHeight * 3 + 3)
                g.DrawString("Relative", TitleText, Brushes.Black, LeftMargin + 173, TopMargin + 3)
                g.DrawString(OTDR.Rel850, TitleText, Brushes.Black, LeftMargin + 173, TopMargin + RowHeight + 3)
                g.DrawString(OTDR.Rel1300, TitleText, Brushes.Black, LeftMargin + 173, TopMargin + RowHeight * 2 + 3)
                g.DrawString(OTDR.Rel1310, TitleText, Brushes.Black, LeftMargin + 173, TopMargin + RowHeight * 3 + 3)
                g.DrawString("Reference", TitleText, Brushes.Black, LeftMargin + 252, TopMargin + 3)
                g.DrawString(OTDR.Ref850, TitleText, Brushes.Black, LeftMargin + 252, TopMargin + RowHeight + 3)
                g.DrawString(OTDR.Ref1300, TitleText, Brushes.Black, LeftMargin + 252, TopMargin + RowHeight * 2 + 3)
                g.DrawString(OTDR.Ref1310, TitleText, Brushes.Black, LeftMargin + 252, TopMargin + RowHeight * 3 + 3)

                g.DrawString("Wavelength", TitleText, Brushes.Black, LeftMargin + 331, TopMargin + 3)
                g.DrawString("1490", TitleText, Brushes.Black, LeftMargin + 331, TopMargin + RowHeight + 3)
                g.DrawString("1550", TitleText, Brushes.Black, LeftMargin + 331, TopMargin + RowHeight * 2 + 3)
                g.DrawString("1625", TitleText, Brushes.Black, LeftMargin + 331, TopMargin + RowHeight * 3 + 3)
                g.DrawString("Absolute", TitleText, Brushes.Black, LeftMargin + 416, TopMargin + 3)
                g.DrawString(OTDR.Abs1490, TitleText, Brushes.Black, LeftMargin + 416, TopMargin + RowHeight + 3)
                g.DrawString(OTDR.Abs1550, TitleText, Brushes.Black, LeftMargin + 416, TopMargin + RowHeight * 2 + 3)
                g.DrawString(OTDR.Abs1625, TitleText, Brushes.Black, LeftMargin + 416, TopMargin + RowHeight * 3 + 3)
                g.DrawString("Relative", TitleText, Brushes.Black, LeftMargin + 499, TopMargin + 3)
                g.DrawString(OTDR.Rel1490, TitleText, Brushes.Black, LeftMargin + 499, TopMargin + RowHeight + 3)
                g.DrawString(OTDR.Rel1550, TitleText, Brushes.Black, LeftMargin + 499, TopMargin + RowHeight * 2 + 3)
                g.DrawString(OTDR.Rel1625, TitleText, Brushes.Black, LeftMargin + 499, TopMargin + RowHeight * 3 + 3)
                g.DrawString("Reference", TitleText, Brushes.Black, LeftMargin + 578, TopMargin + 3)
                g.DrawString(OTDR.Ref1490, TitleText, Brushes.Black, LeftMargin + 578, TopMargin + RowHeight + 3)
                g.DrawString(OTDR.Ref1550, TitleText, Brushes.Black, LeftMargin + 578, TopMargin + RowHeight * 2 + 3)
                g.DrawString(OTDR.Ref1625, TitleText, Brushes.Black, LeftMargin + 578, TopMargin + RowHeight * 3 + 3)

                ' After the grid, TopMargin moves down four rows plus hMargin.
                TopMargin = CInt(TopMargin + (RowHeight * 4 + hMargin))
            End If

        End If
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Now print table and start to draw result information.
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''
        If EventList.Items.Count > 0 Then
            ' There are seven equal columns: with Width 800, ColWidth is CInt(114.29) = 114, so
            ' the rules fall at 114, 228 and so on up to 684.
            Dim ColWidth As Integer = CInt(Width / 7)
            ' DeletePassFail is 0, so cWidthKeep is 0 divided by the column count less one, also
            ' 0, and every offset below reduces to a multiple of ColWidth.
            Dim DeletePassFail As Integer = 0
            Dim cWidthKeep As Integer = CInt(DeletePassFail / (EventList.Columns.Count - 1))

            g.DrawRectangle(Pens.Black, LeftMargin, TopMargin, Width, RowHeight)
            ' In the heading row, column 0 takes the list's first heading, the second column is a
            ' fixed P/F label, and column 2 takes the list's second heading. The splice and type
            ' headings show the current thresholds.
            g.DrawString(EventList.Columns(0).Text, TitleText, Brushes.Black, LeftMargin, TopMargin + 2)
            g.DrawLine(Pens.Black, LeftMargin + ColWidth * 1, TopMargin, LeftMargin + ColWidth * 1, TopMargin + RowHeight)
            g.DrawString("P/F", TitleText, Brushes.Black, LeftMargin + ColWidth * 1 + 4, TopMargin + 2)
            g.DrawLine(Pens.Black, LeftMargin + ColWidth * 2, TopMargin, LeftMargin + ColWidth * 2, TopMargin + RowHeight)
            g.DrawString(EventList.Columns(1).Text, TitleText, Brushes.Black, LeftMargin + ColWidth * 2 - DeletePassFail, TopMargin + 2)
            g.DrawLine(Pens.Black, LeftMargin + ColWidth * 3, TopMargin, LeftMargin + ColWidth * 3, TopMargin + RowHeight)
            g.DrawString("Splice (< " + PassFailThreshSplice.ToString + "dB)", TitleText, Brushes.Black, LeftMargin + ColWidth * 3 - DeletePassFail, TopMargin + 2)
            g.DrawLine(Pens.Black, LeftMargin + ColWidth * 4, TopMargin, LeftMargin + ColWidth * 4, TopMargin + RowHeight)
            g.DrawString("2 Point", TitleText, Brushes.Black, LeftMargin + ColWidth * 4 - DeletePassFail, TopMargin + 2)
            g.DrawLine(Pens.Black, LeftMargin + ColWidth * 5, TopMargin, LeftMargin + ColWidth * 5, TopMargin + RowHeight)
            g.DrawString("dB/Km", TitleText, Brushes.Black, LeftMargin + ColWidth * 5 - DeletePassFail, TopMargin + 2)
            g.DrawLine(Pens.Black, LeftMargin + ColWidth * 6, TopMargin, LeftMargin + ColWidth * 6, TopMargin + RowHeight)
            g.DrawString("Type (ORL < " + PassFailThreshORL.ToString + ")", TitleText, Brushes.Black, LeftMargin + ColWidth * 6 - DeletePassFail, TopMargin + 2)

            TopMargin = TopMargin + RowHeight

            ' Rows are drawn from eventNum until the events run out or the row plus one more would
            ' reach the clip bottom, which keeps the last row for the footer. With clip height
            ' 1100 and RowHeight 18, a row starts only while TopMargin is below 1064.
            While (eventNum < EventList.Items.Count) And ((TopMargin + (RowHeight * 2)) < g.VisibleClipBounds.Height)
                ' EventFail gates red text: the splice and reflectance values turn red only when
                ' they are over threshold and the row is marked Fail.
                Dim EventFail As Boolean = False

                g.DrawRectangle(Pens.Black, LeftMargin, TopMargin, Width, RowHeight)
                ' The label starts at x 28, leaving room for the type icon drawn at x 5 in the
                ' same cell.
                g.DrawString(EventList.Items(eventNum).Text, TitleText, Brushes.Black, LeftMargin + 28, TopMargin + 2)

                'Column 7: Passfail
                If EventList.Items(eventNum).SubItems(6).Text = "Fail" Then
                    EventFail = True
                    g.DrawString(EventList.Items(eventNum).SubItems(6).Text, TitleText, Brushes.Red, LeftMargin + ColWidth * 1 + 4, TopMargin + 2)
                Else
                    g.DrawString(EventList.Items(eventNum).SubItems(6).Text, TitleText, Brushes.Black, LeftMargin + ColWidth * 1 + 4, TopMargin + 2)
                End If
                'Draw cell extention for pass fail
                g.DrawRectangle(Pens.Black, LeftMargin + ColWidth * 1, TopMargin, ColWidth - DeletePassFail - cWidthKeep, RowHeight)

                'Column 2: Distance
                g.DrawString(EventList.Items(eventNum).SubItems(1).Text, TitleText, Brushes.Black, LeftMargin + ColWidth * 2 - DeletePassFail, TopMargin + 2)
                g.DrawRectangle(Pens.Black, LeftMargin + ColWidth * 2 - DeletePassFail - cWidthKeep, TopMargin, ColWidth, RowHeight)

                'Column 3: Splice Loss
                If (EventList.Items(eventNum).SubItems(2).Text = "N/A") Then
                    g.DrawString(EventList.Items(eventNum).SubItems(2).Text, TitleText, Brushes.Black, LeftMargin + ColWidth * 3 - DeletePassFail, TopMargin + 2)
                Else
                    ' The splice text is parsed after its last three characters are cut: "0.35 dB"
                    ' gives 0.35. Text shorter than three characters makes Substring throw, and
                    ' non-numeric text makes CDbl throw.
                    Dim SpliceLoss As Double = CDbl(EventList.Items(eventNum).SubItems(2).Text.Substring(0, EventList.Items(eventNum).SubItems(2).Text.Length - 3))
                    ' Red needs both the value over My.Settings.PassFailThreshSplice and
                    ' EventFail: 0.6 over a 0.5 threshold on a Pass row still prints black.
                    If SpliceLoss > My.Settings.PassFailThreshSplice And EventFail = True Then
                        g.DrawString(EventList.Items(eventNum).SubItems(2).Text, TitleText, Brushes.Red, LeftMargin + ColWidth * 3 - DeletePassFail, TopMargin + 2)
                    Else
                        g.DrawString(EventList.Items(eventNum).SubItems(2).Text, TitleText, Brushes.Black, LeftMargin + ColWidth * 3 - DeletePassFail, TopMargin + 2)
                    End If
                    g.DrawRectangle(Pens.Black, LeftMargin + ColWidth * 3 - DeletePassFail - cWidthKeep, TopMargin, ColWidth, RowHeight)
                End If

                'Column 4: Two Point Splice Loss
                g.DrawString(EventList.Items(eventNum).SubItems(3).Text, TitleText, Brushes.Black, LeftMargin + ColWidth * 4 - DeletePassFail, TopMargin + 2)
                g.DrawRectangle(Pens.Black, LeftMargin + ColWidth * 4 - DeletePassFail - cWidthKeep, TopMargin, ColWidth, RowHeight)

                'Column 5: DB/Km (Slope)
                g.DrawString(EventList.Items(eventNum).SubItems(4).Text, TitleText, Brushes.Black, LeftMargin + ColWidth * 5 - DeletePassFail, TopMargin + 2)
                g.DrawRectangle(Pens.Black, LeftMargin + ColWidth * 5 - DeletePassFail - cWidthKeep, TopMargin, ColWidth, RowHeight)

                ' RefLoss starts at -9999, so types with no numeric reflectance (Splice, Gain,
                ' End, Ghost, ???, Macro) never pass the ORL test and stay black. Sat sets 9999,
                ' so a failed Sat row is red for any threshold below that.
                Dim RefLoss As Double = -9999
                'Column 6: Reflection Type
                If EventList.Items(eventNum).SubItems(5).Text = "Splice" Then
                    ' Each type picks an ImageListRed icon by index: Sat and numeric reflectance
                    ' use 0, Splice 1, Gain 2, End 3, Ghost 4 and Macro 5, while "???" draws none.
                    ' The icon goes in column 0 at x 5.
                    Dim CompassRed As New Bitmap(ImageListRed.Images(1))
                    CompassRed.SetResolution(600, 600)
                    g.DrawImage(CompassRed, LeftMargin + 5, TopMargin + 2)
                ElseIf EventList.Items(eventNum).SubItems(5).Text = "Gain" Then
                    Dim CompassRed As New Bitmap(ImageListRed.Images(2))
                    CompassRed.SetResolution(600, 600)
                    g.DrawImage(CompassRed, LeftMargin + 5, TopMargin + 2)
                ElseIf EventList.Items(eventNum).SubItems(5).Text = "End" Then
                    Dim CompassRed As New Bitmap(ImageListRed.Images(3))
                    CompassRed.SetResolution(600, 600)
                    g.DrawImage(CompassRed, LeftMargin + 5, TopMargin + 2)
                ElseIf EventList.Items(eventNum).SubItems(5).Text = "Ghost" Then
                    Dim CompassRed As New Bitmap(ImageListRed.Images(4))
                    CompassRed.SetResolution(600, 600)
                    g.DrawImage(CompassRed, LeftMargin + 5, TopMargin + 2)
                ElseIf EventList.Items(eventNum).SubItems(5).Text = "???" Then
                    ' No graphic on unknown event
                Else
                    If EventList.Items(eventNum).SubItems(5).Text = "Sat" Then
                        Dim CompassRed As New Bitmap(ImageListRed.Images(0))
                        CompassRed.SetResolution(600, 600)
                        g.DrawImage(CompassRed, LeftMargin + 5, TopMargin + 2)
                        RefLoss = 9999
                    ElseIf EventList.Items(eventNum).SubItems(5).Text = "Macro" Then
                        Dim CompassRed As New Bitmap(ImageListRed.Images(5))
                        CompassRed.SetResolution(600, 600)
                        g.DrawImage(CompassRed, LeftMargin + 5, TopMargin + 2)
                    Else
                        Dim CompassRed As New Bitmap(ImageListRed.Images(0))
                        CompassRed.SetResolution(600, 600)
                        g.DrawImage(CompassRed, LeftMargin + 5, TopMargin + 2)
                        ' Any other type text is taken as a numeric reflectance with its "dB" unit
                        ' and leading or trailing '>' removed. For example, "-43.7 dB" gives -43.7,
                        ' "-45.000dB" -45 and ">-35" -35. Text that is not numeric makes CDbl throw.
                        RefLoss = CDbl(EventList.Items(eventNum).SubItems(5).Text.Replace("dB", "").Trim(">"c))

                    End If

                End If

                ' With a threshold of -50, a failed row reading "-43.7 dB" gives -43.7, which is
                ' greater than -50, so it prints red; the same value on a passing row prints
                ' black.
                If RefLoss > My.Settings.PassFailThreshORL And EventFail Then
                    g.DrawString(EventList.Items(eventNum).SubItems(5).Text, TitleText, Brushes.Red, LeftMargin + ColWidth * 6 - DeletePassFail, TopMargin + 2)
                Else
                    g.DrawString(EventList.Items(eventNum).SubItems(5).Text, TitleText, Brushes.Black, LeftMargin + ColWidth * 6 - DeletePassFail, TopMargin + 2)
                End If

                TopMargin = TopMargin + RowHeight

                ' eventNum advances once per drawn row, so when the loop ends it is the first
                ' undrawn event.
                eventNum += 1
            End While

            'Fiber Link printing
            If LinkList.Items.Count > 0 Then
                ' Only the first LinkList item is printed, as a summary row after the events, and
                ' only when it fits with one row to spare.
                If (TopMargin + (RowHeight * 2)) < g.VisibleClipBounds.Height Then
                    Dim ls As ListViewItem = LinkList.Items(0)
                    ' The link row uses icon index 3, the same one used for End events.
                    Dim CompassRed As New Bitmap(ImageListRed.Images(3))
                    CompassRed.SetResolution(600, 600)
                    g.DrawImage(CompassRed, LeftMargin + 5, TopMargin + 2)

                    g.DrawRectangle(Pens.Black, LeftMargin, TopMargin, Width, RowHeight)
                    g.DrawString(ls.Text, TitleText, Brushes.Black, LeftMargin + 28, TopMargin + 2)

                    'Column 7: Passfail
                    g.DrawRectangle(Pens.Black, LeftMargin, TopMargin, ColWidth, RowHeight)
                    ' Link subitems sit one place further than in event rows: 1 is pass/fail, 2
                    ' distance, 3 splice, 4 two point, 5 slope and 6 type. Anything other than
                    ' "Pass" prints red in both the pass/fail and two-point columns.
                    If ls.SubItems(1).Text = "Pass" Then
                        g.DrawString(ls.SubItems(1).Text, TitleText, Brushes.Black, LeftMargin + ColWidth * 1 + 4, TopMargin + 2)
                    Else
                        g.DrawString(ls.SubItems(1).Text, TitleText, Brushes.Red, LeftMargin + ColWidth * 1 + 4, TopMargin + 2)
                    End If
                    g.DrawRectangle(Pens.Black, LeftMargin + ColWidth * 1, TopMargin, ColWidth - DeletePassFail - cWidthKeep, RowHeight)

                    'Column 2: Distance
                    g.DrawString(ls.SubItems(2).Text, TitleText, Brushes.Black, LeftMargin + ColWidth * 2 - DeletePassFail, TopMargin + 2)
                    g.DrawRectangle(Pens.Black, LeftMargin + ColWidth * 2 - DeletePassFail - cWidthKeep, TopMargin, ColWidth, RowHeight)

                    'Column3: Splice Loss
                    g.DrawString(ls.SubItems(3).Text, TitleText, Brushes.Black, LeftMargin + ColWidth * 3 - DeletePassFail, TopMargin + 2)
                    g.DrawRectangle(Pens.Black, LeftMargin + ColWidth * 3 - DeletePassFail - cWidthKeep, TopMargin, ColWidth, RowHeight)
                    'Column 4: Two Point Splice Loss
                    If ls.SubItems(1).Text = "Pass" Then
                        g.DrawString(ls.SubItems(4).Text, TitleText, Brushes.Black, LeftMargin + ColWidth * 4 - DeletePassFail, TopMargin + 2)
                    Else
                        g.DrawString(ls.SubItems(4).Text, TitleText, Brushes.Red, LeftMargin + ColWidth * 4 - DeletePassFail, TopMargin + 2)
                    End If
                    g.DrawRectangle(Pens.Black, LeftMargin + ColWidth * 4 - DeletePassFail - cWidthKeep, TopMargin, ColWidth, RowHeight)

                    'Column 5: dB/Km (Slope)
                    g.DrawString(ls.SubItems(5).Text, TitleText, Brushes.Black, LeftMargin + ColWidth * 5 - DeletePassFail, TopMargin + 2)
                    g.DrawRectangle(Pens.Black, LeftMargin + ColWidth * 5 - DeletePassFail - cWidthKeep, TopMargin, ColWidth, RowHeight)

                    'Column 6: Reflection Type
                    g.DrawString(ls.SubItems(6).Text, TitleText, Brushes.Black, LeftMargin + ColWidth * 6 - DeletePassFail, TopMargin + 2)

                    ' Moving eventNum past the event count marks the link row as printed: with 12
                    ' events it ends at 13 and the return test gives False. If the row did not
                    ' fit, eventNum stays at 12 and True asks for another page, where the event
                    ' loop draws nothing and the link row comes first.
                    eventNum += 1
                End If
            Else
                ' With no link list, the same extra step takes eventNum to Items.Count + 1 once
                ' every event is drawn, which ends the page run.
                eventNum += 1
            End If

            ' Now setup the bottom page information
            TopMargin = CInt(g.VisibleClipBounds.Height - RowHeight)
            ' The footer sits one row above the clip bottom. The page label is right-aligned by
            ' subtracting its measured width from the clip width, and the print date goes at the
            ' left margin.
            Dim printString As String = "File " + fileNum.ToString + " Page " + pageNum.ToString
            g.DrawString(printString, TitleText, Brushes.Black, LeftMargin + (Table.Width - g.MeasureString(printString, TitleText, CInt(g.VisibleClipBounds.Width)).Width), TopMargin)
            ' Today is joined to the text as a date string in the current culture's format.
            g.DrawString("Printed: " & Today, TitleText, Brushes.Black, LeftMargin, TopMargin)
            ' True means rows remain: eventNum is at most Items.Count when the page filled before
            ' the events or the link row were done.
            If eventNum < EventList.Items.Count + 1 Then
                Return True
            End If
            Return False
        End If

        ' This is reached only when EventList is empty, so a page with no events never asks for
        ' another.
        Return False
    End Function
End Class
