' Handles the scope probe image attached to a trace, the schematic strip drawn from the event
' list, cursor movement, point lookup and the menu and toolbar setup of the main form. A chosen
' bitmap either goes straight into the primary trace's scope stream or is written into the trace
' file between "[scope]" and "[/scope]" markers. In the second case the trace's stream is rebuilt
' and UpdateScopeImage decodes it into the picture box. UpdateSchematicImage reads the event rows
' twice: first to size a bitmap, then to draw one 50-pixel symbol per kept event at 65-pixel
' steps, rewriting the row that matches the linked trace ID as an End event. The schematic box's
' resize handler redraws it, with a flag that stops the redraw's own resize from recursing, and
' most methods share form state such as PrimaryTrace, LoadedTraces, EventList and the cursor
' indexes.
Partial Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Designer Vars"
#End Region

    ''' <summary>
    ''' Lets the user pick a bitmap for the primary trace and does nothing unless that trace has a
    ''' file path. For a trace whose node name ends in ".SOR" (any case, since the extension is
    ''' upper-cased) the bytes go only into the trace's scope stream and the picture box. Any other
    ''' trace gets the image written into its file.
    ''' </summary>
    Public Sub SelectScopeImage()
        If PrimaryTrace Is Nothing Then Exit Sub
        If PrimaryTrace.FilePath Is Nothing Then Exit Sub
        Dim ScopeDialog As New OpenFileDialog()
        ' The extender switches the open dialog to thumbnail view, so bitmaps can be told apart by
        ' sight.
        DialogExtender.Enabled = True
        DialogExtender.DialogViewType = PriteNor.FileDialogExtender.FileDialogExtender.DialogViewTypes.Thumbnails
        ScopeDialog.Title = "Select Scope Probe Image:"
        ' With no tree node selected the dialog starts in the saved file directory. Otherwise it
        ' starts in the primary trace's folder, since that node's Name holds the trace path.
        If TreeView1.SelectedNodes.Count = 0 Then
            ScopeDialog.InitialDirectory = My.Settings.FileDirectory
        Else
            ScopeDialog.InitialDirectory = IO.Path.GetDirectoryName(PrimaryTrace.Node.Name)
        End If
        ScopeDialog.Filter = "Scope Probe Image (*.bmp)|*.bmp"
        ScopeDialog.FilterIndex = 1
        ' Pre-fills a default name, and the filter limits the list to .bmp files.
        ScopeDialog.FileName = "SCOPE1.bmp"
        If ScopeDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            If IO.Path.GetExtension(PrimaryTrace.Node.Name).ToUpper = ".SOR" Then
                ' ''-----Read image file
                Dim fs As New System.IO.FileStream(ScopeDialog.FileName, IO.FileMode.Open, IO.FileAccess.Read) 'Open file as stream
                Dim binReader As New System.IO.BinaryReader(fs) 'Connect reader to stream
                Dim FileData() As Byte
                ReDim Preserve FileData(1) 'Redim array to hold file data
                ReDim Preserve FileData(fs.Length - 1) 'Redim array to hold file data
                binReader.BaseStream.Position = 0 'Starting position to read
                FileData = binReader.ReadBytes(fs.Length) 'Read the file and place it into the byte array
                binReader.Close() 'Close the reader
                ' ''-----Put image into scope data array
                PrimaryTrace.ScopeImageStream.SetLength(0)
                Dim SI As Byte
                For Each SI In FileData
                    PrimaryTrace.ScopeImageStream.WriteByte(SI)
                Next
                ' The old image is kept aside and disposed only after the box shows the new one,
                ' so the control never paints a disposed image.
                Dim OldScopeImage As Image = ScopeImage.Image
                ' Image.FromFile keeps the file locked while the image lives. Copying into a new
                ' Bitmap and disposing the loaded one leaves the file free.
                Using FileImage As Image = Image.FromFile(ScopeDialog.FileName)
                    ScopeImage.Image = New Bitmap(FileImage)
                End Using
                If OldScopeImage IsNot Nothing Then OldScopeImage.Dispose()
            Else
                ' Writes the image into the trace file, which also rebuilds that trace's scope
                ' stream, and then decodes the image from the stream.
                AppendScopeImageToTrace(PrimaryTrace.FilePath, ScopeDialog.FileName)
                UpdateScopeImage()
            End If
        Else
            ' Cancelling the dialog leaves both the trace and the tree untouched.
            Exit Sub
        End If
        'Add scope image node to primary trace node in the Treeview control - make sure the node is not already there
        For Each item As TreeNode In PrimaryTrace.Node.Nodes
            ' The child node is added at most once, so a trace that already shows "[Scope Image]"
            ' keeps a single node when its image is replaced.
            If item.Text = "[Scope Image]" Then
                Exit Sub
            End If
        Next
        PrimaryTrace.Node.Nodes.Add(New TreeNode("[Scope Image]", ImageIndexEnum.file_image, ImageIndexEnum.file_image))
    End Sub

    ''' <summary>
    ''' Lists the scope images (.bmp) of the file directory on the Scope tab.
    ''' </summary>
    Public Sub Scope_LoadLocalFiles()
        ' The panel is emptied first, so a missing directory leaves it blank rather than showing
        ' stale thumbnails.
        FlowLayoutPanel_ScopeLocalFiles.Controls.Clear()
        If IO.Directory.Exists(My.Settings.FileDirectory) = False Then Exit Sub
        Dim Thumbs As New List(Of PictureBox)
        ' AllDirectories makes the search recursive, so bitmaps in every subfolder of the file
        ' directory are listed too.
        For Each ImagePath As String In IO.Directory.GetFiles(My.Settings.FileDirectory, "*.bmp", IO.SearchOption.AllDirectories)
            Dim Thumb As New PictureBox
            Thumb.Size = New Size(120, 100)
            Thumb.SizeMode = PictureBoxSizeMode.Zoom
            ' Each thumbnail's Name holds the full path of its source file, linking the thumbnail
            ' back to that file.
            Thumb.Name = ImagePath
            Try
                ' Copying into a new Bitmap releases the lock that Image.FromFile holds. Files
                ' that fail to load as images are skipped rather than stopping the listing.
                Using Source As Image = Image.FromFile(ImagePath)
                    Thumb.Image = New Bitmap(Source)
                End Using
            Catch ex As Exception
                Continue For
            End Try
            Thumbs.Add(Thumb)
        Next
        ' The thumbnails are kept in the form's ScopeImages field and added to the panel in one
        ' AddRange call.
        ScopeImages = Thumbs.ToArray
        FlowLayoutPanel_ScopeLocalFiles.Controls.AddRange(ScopeImages)
    End Sub

    ''' <summary>
    ''' Rewrites the trace file so that it ends with "[scope]", a line break, the raw image bytes, a
    ''' line break, and "[/scope]" with its own line break. Any earlier scope block is cut out
    ''' first. Then the loaded trace with the same path has its scope stream rebuilt, and the
    ''' picture is refreshed.
    ''' </summary>
    Public Sub AppendScopeImageToTrace(ByVal TracePath As String, ByVal ImagePath As String)
        Dim TraceContents As String 'Used to recreate the trace file with the scope image included
        Dim FilePointer As System.IO.StreamWriter
        Dim FilePointer2 As System.IO.BinaryWriter
        Dim MarkerIndex, MarkerIndex2 As Integer
        Dim ImageOpen As New System.IO.StreamReader(TracePath)
        TraceContents = ImageOpen.ReadToEnd
        ImageOpen.Close()
        ' ''---Open file, read data (after checking for/skipping previous scope data), append

        Dim ImageData As Byte() = System.IO.File.ReadAllBytes(ImagePath)
        ' IndexOf gives -1 when the marker is absent, so the sum is 6 in that case. Otherwise it
        ' points just past the 7-character "[scope]".
        MarkerIndex = TraceContents.IndexOf("[scope]") + 7
        If MarkerIndex = 6 Then 'Scope image not found, just add it
            ' Text and binary parts use separate writers, each closed before the next opens the
            ' file in append mode. This way the bytes land in order: marker, image, line break,
            ' end marker.
            FilePointer = New System.IO.StreamWriter(TracePath, True) With {.NewLine = vbCrLf}
            FilePointer.WriteLine("[scope]")
            FilePointer.Close()
            FilePointer2 = New System.IO.BinaryWriter(System.IO.File.Open(TracePath, IO.FileMode.Append))
            ' Writing a byte array through BinaryWriter puts the bytes out as they are, with no
            ' length prefix.
            FilePointer2.Write(ImageData)
            FilePointer2.Close()
            FilePointer = New System.IO.StreamWriter(TracePath, True) With {.NewLine = vbCrLf}
            FilePointer.Write(Chr(13) & Chr(10)) 'Append line break
            FilePointer.WriteLine("[/scope]")
            FilePointer.Close()
            FilePointer.Close()
        Else 'Scope image found, remove it and add new
            FilePointer = New System.IO.StreamWriter(TracePath, False) With {.NewLine = vbCrLf}
            MarkerIndex2 = TraceContents.IndexOf("[/scope]")
            ' Removes from one character before "[scope]" through the character after "[/scope]".
            ' Example: "[scope]" at 100 gives MarkerIndex 107 and a start of 99. "[/scope]" at 500
            ' then gives a length of 509 - 99 = 410, so characters 99 to 508 are dropped.
            TraceContents = TraceContents.Remove(MarkerIndex - 8, (MarkerIndex2 + 9) - (MarkerIndex - 8)) 'The +9 serves to remove  the "[/scope]" and line break characters
            ' The remaining text overwrites the whole file (append is False) and the new block is
            ' added after it, so the scope block always ends up at the end of the file.
            FilePointer.Write(TraceContents)
            FilePointer.WriteLine("[scope]")
            FilePointer.Close()
            FilePointer2 = New System.IO.BinaryWriter(System.IO.File.Open(TracePath, IO.FileMode.Append))
            FilePointer2.Write(ImageData)
            FilePointer2.Close()
            FilePointer = New System.IO.StreamWriter(TracePath, True) With {.NewLine = vbCrLf}
            FilePointer.Write(Chr(13) & Chr(10)) 'Append line break
            FilePointer.WriteLine("[/scope]")
            FilePointer.Close()
            FilePointer.Close()
        End If

        ' Only the first loaded trace whose node Name equals the path is reloaded. A file that is
        ' not loaded is just rewritten on disk.
        For Each Trace As TraceFile In LoadedTraces
            If Trace.Node.Name = TracePath Then
                SetupScopeDataStream(Trace)
                Exit For
            End If
        Next
        UpdateScopeImage()
    End Sub

    ''' <summary>
    ''' Cuts the scope block out of the file's text and writes the rest back. Files lacking either
    ''' marker are left unchanged, and read or write errors are shown in a message box rather than
    ''' thrown.
    ''' </summary>
    Public Sub RemoveScopeLink(ByVal filepath As String)
        Dim ScopeStart As Integer = 0
        Dim ScopeEnd As Integer = 0
        Dim data As String = ""
        Try
            Dim fp As New System.IO.StreamReader(filepath)
            data = fp.ReadToEnd()
            fp.Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK)
            Exit Sub
        End Try
        ScopeStart = data.IndexOf("[scope]")
        If ScopeStart = -1 Then Exit Sub 'no scope data, so exit
        ScopeEnd = data.IndexOf("[/scope]")
        If ScopeEnd = -1 Then Exit Sub 'Not found
        ' The 8 is the length of "[/scope]". Example: "[scope]" at 100 and "[/scope]" at 500
        ' removes 408 characters, indices 100 to 507, while line breaks around the block stay in
        ' the file.
        data = data.Remove(ScopeStart, ScopeEnd - ScopeStart + 8)
        Try
            Dim fp As System.IO.StreamWriter
            fp = New System.IO.StreamWriter(filepath, False)
            fp.Write(data)
            fp.Close()
        Catch ex As Exception
            Windows.Forms.MessageBox.Show(ex.Message, "Error", Windows.Forms.MessageBoxButtons.OK)
        End Try
    End Sub

    ''' <summary>
    ''' With no primary trace the box is cleared and its image disposed. Otherwise the image is
    ''' decoded from the trace's scope stream. A stream that holds no valid image makes FromStream
    ''' throw, and the built-in message bitmap is shown instead.
    ''' </summary>
    Public Sub UpdateScopeImage()
        If PrimaryTrace Is Nothing Then
            If ScopeImage.Image IsNot Nothing Then ScopeImage.Image.Dispose()
            ScopeImage.Image = Nothing
            Exit Sub
        End If
        Try
            ScopeImage.Image = System.Drawing.Image.FromStream(PrimaryTrace.ScopeImageStream)
        Catch
            ScopeImage.Image = My.Resources.ScopeMsg
        End Try
    End Sub

    ''' <summary>
    ''' Builds the schematic strip: a Start symbol, then one 50-by-50 symbol per kept event row,
    ''' each 65 pixels right of the last. Each symbol has its type name inside, the event number
    ''' above and the distance below. The row whose column 1 equals the linked trace ID is drawn as
    ''' an End, and its cells are rewritten in the event list.
    ''' </summary>
    Public Sub UpdateSchematicImage()
        Dim bmp As Bitmap
        Dim xval As Integer
        Dim numevents As Integer
        Dim g As Graphics
        Dim newwidth As Integer
        Dim splicefont As New Drawing.Font("Microsoft Sans Serif", 9, FontStyle.Regular, GraphicsUnit.Pixel)
        Dim width As SizeF
        Dim PictureBox_Schematic_X_Cursor As UShort = 10
        Dim PictureBox_Schematic_Y_Cursor As UShort = 20
        Dim TraceID As String
        ' With no events the picture is cleared and the box is sized to fill its panel.
        If EventList.Items.Count = 0 Then
            splicefont.Dispose()
            If PictureBox_Schematic.Image IsNot Nothing Then PictureBox_Schematic.Image.Dispose()
            PictureBox_Schematic.Image = Nothing
            PictureBox_Schematic.Width = SplitContainer11.Panel2.Width
            PictureBox_Schematic.Height = SplitContainer11.Panel2.Height
            PictureBox_Schematic.Refresh()
            Exit Sub
        End If
        Try
            ' The linked trace ID is column 2 of the first link row. With no link rows the ID
            ' becomes the text "0", so only a row whose column 1 reads "0" matches.
            TraceID = LinkList.Items(0).SubItems(2).Text
        Catch ex As Exception
            TraceID = 0
        End Try
        'First - accumulate event count
        numevents = 0
        ' This pass only sizes the bitmap. Column 5 holds the event type, whose first letter (and
        ' second letter for G) picks the case. Rows of the linked ID whose type starts with M are
        ' not counted.
        For a As Integer = 0 To EventList.Items.Count - 1
            If EventList.Items(a).SubItems(5).Text.Length = 0 Then
                numevents += 1
            ElseIf EventList.Items(a).SubItems(1).Text = TraceID Then
                If Char.ToUpper(EventList.Items(a).SubItems(5).Text(0)) = "M" Then
                    Continue For
                End If
                numevents += 1
            ElseIf EventList.Items(a).SubItems(5).Text(0) = "-" Or EventList.Items(a).SubItems(5).Text(0) = ">" Then
                numevents += 1
            ElseIf Char.ToUpper(EventList.Items(a).SubItems(5).Text(0)) = "S" Then
                numevents += 1
            ElseIf Char.ToUpper(EventList.Items(a).SubItems(5).Text(0)) = "L" Then
                numevents += 1
            ElseIf Char.ToUpper(EventList.Items(a).SubItems(5).Text(0)) = "R" Then
                numevents += 1
            ElseIf Char.ToUpper(EventList.Items(a).SubItems(5).Text(0)) = "E" Then
                numevents += 1
            ElseIf Char.ToUpper(EventList.Items(a).SubItems(5).Text(0)) = "G" AndAlso Char.ToUpper(EventList.Items(a).SubItems(5).Text(1)) = "A" Then
                numevents += 1
            ElseIf Char.ToUpper(EventList.Items(a).SubItems(5).Text(0)) = "G" AndAlso Char.ToUpper(EventList.Items(a).SubItems(5).Text(1)) = "H" Then
                numevents += 1
            End If
        Next
        'Second - measure bitmap size
        newwidth = 25 + (65 * (1 + numevents)) - 15
        'Third - draw bitmap
        bmp = New Bitmap(newwidth, SplitContainer11.Panel2.Height, Drawing.Imaging.PixelFormat.Format24bppRgb)
        ' The width was set to 25 + 65 × (1 + count) - 15, i.e. 75 plus 65 per event. With 4
        ' events it is 335: a 10-pixel margin, Start and four 65-pixel steps, a 50-pixel last
        ' symbol and 15 pixels spare.
        g = Graphics.FromImage(bmp)
        g.Clear(Color.White)
        ' Single-bit grid-fit rendering draws the small labels without antialiasing on the opaque
        ' 24-bit bitmap.
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit
        'Add start icon to schematic
        DrawSchematicSymbol(g, My.Resources.Schematic_Symbol_Start, PictureBox_Schematic_X_Cursor, PictureBox_Schematic_Y_Cursor)
        'Add start label
        width = g.MeasureString("Start", splicefont)
        ' Labels are centred by subtracting half the measured width from x + 25, the middle of the
        ' 50-pixel symbol. Adding 3 to y puts the name near the top inside the symbol.
        g.DrawString("Start", splicefont, Brushes.Black, (PictureBox_Schematic_X_Cursor + 25) - (width.Width / 2), PictureBox_Schematic_Y_Cursor + 3)
        PictureBox_Schematic_X_Cursor += 65 'Move to next element
        For a As Integer = 0 To EventList.Items.Count - 1
            ' The tests run in this order, so the linked-ID row wins over its type, and column 0
            ' codes L and R win over column 5. Rows with an empty or unmatched type draw nothing
            ' and do not move the cursor.
            If EventList.Items(a).SubItems(1).Text = TraceID Then
                If Char.ToUpper(EventList.Items(a).SubItems(5).Text(0)) = "M" Then
                    Continue For
                End If
                DrawSchematicSymbol(g, My.Resources.Schematic_Symbol_End, PictureBox_Schematic_X_Cursor, PictureBox_Schematic_Y_Cursor)
                'Add end label
                width = g.MeasureString("End", splicefont)
                g.DrawString("End", splicefont, Brushes.Black, (PictureBox_Schematic_X_Cursor + 25) - (width.Width / 2), PictureBox_Schematic_Y_Cursor + 3)
                'Convert the event to look like a good end event
                EventList.Items(a).SubItems(0).Text = "E"
                EventList.Items(a).SubItems(2).Text = "N/A"
                EventList.Items(a).SubItems(2).ForeColor = Color.Black
                EventList.Items(a).SubItems(5).Text = "End"
                EventList.Items(a).SubItems(6).Text = "N/A"
                EventList.Items(a).SubItems(6).ForeColor = Color.Black
            ElseIf EventList.Items(a).SubItems(0).Text = "L" Then
                DrawSchematicSymbol(g, My.Resources.Schematic_Symbol_Ghost, PictureBox_Schematic_X_Cursor, PictureBox_Schematic_Y_Cursor)
                'Add label
                width = g.MeasureString("Launch", splicefont)
                g.DrawString("Launch", splicefont, Brushes.Black, (PictureBox_Schematic_X_Cursor + 25) - (width.Width / 2), PictureBox_Schematic_Y_Cursor + 3)
            ElseIf EventList.Items(a).SubItems(0).Text = "R" Then
                DrawSchematicSymbol(g, My.Resources.Schematic_Symbol_Ghost, PictureBox_Schematic_X_Cursor, PictureBox_Schematic_Y_Cursor)
                'Add label
                width = g.MeasureString("Receive", splicefont)
                g.DrawString("Receive", splicefont, Brushes.Black, (PictureBox_Schematic_X_Cursor + 25) - (width.Width / 2), PictureBox_Schematic_Y_Cursor + 3)
            ElseIf EventList.Items(a).SubItems(5).Text.Length = 0 Then
                Continue For
            ElseIf EventList.Items(a).SubItems(5).Text(0) = "-" Or EventList.Items(a).SubItems(5).Text(0) = ">" Then
                'Add reflection icon or fail icon to schematic
                If EventList.Items(a).SubItems(6).Text = "Pass" Then
                    DrawSchematicSymbol(g, My.Resources.Schematic_Symbol_Reflection_Pass, PictureBox_Schematic_X_Cursor, PictureBox_Schematic_Y_Cursor)
                Else
                    DrawSchematicSymbol(g, My.Resources.Schematic_Symbol_Reflection_Fail, PictureBox_Schematic_X_Cursor, PictureBox_Schematic_Y_Cursor)
                End If
                'Add label
                width = g.MeasureString("Refl.", splicefont)
                g.DrawString("Refl.", splicefont, Brushes.Black, (PictureBox_Schematic_X_Cursor + 25) - (width.Width / 2), PictureBox_Schematic_Y_Cursor + 3)
            ElseIf Char.ToUpper(EventList.Items(a).SubItems(5).Text(0)) = "S" Then
                'Add splice icon or fail icon to schematic
                If EventList.Items(a).SubItems(6).Text = "Pass" Then
                    DrawSchematicSymbol(g, My.Resources.Schematic_Symbol_Splice_Pass, PictureBox_Schematic_X_Cursor, PictureBox_Schematic_Y_Cursor)
                Else
                    DrawSchematicSymbol(g, My.Resources.Schematic_Symbol_Splice_Fail, PictureBox_Schematic_X_Cursor, PictureBox_Schematic_Y_Cursor)
                End If
                'Add label
                width = g.MeasureString("Splice", splicefont)
                g.DrawString("Splice", splicefont, Brushes.Black, (PictureBox_Schematic_X_Cursor + 25) - (width.Width / 2), PictureBox_Schematic_Y_Cursor + 3)
            ElseIf Char.ToUpper(EventList.Items(a).SubItems(5).Text(0)) = "E" Then
                DrawSchematicSymbol(g, My.Resources.Schematic_Symbol_End, PictureBox_Schematic_X_Cursor, PictureBox_Schematic_Y_Cursor)
                'Add label
                width = g.MeasureString("End", splicefont)
                g.DrawString("End", splicefont, Brushes.Black, (PictureBox_Schematic_X_Cursor + 25) - (width.Width / 2), PictureBox_Schematic_Y_Cursor + 3)
            ElseIf Char.ToUpper(EventList.Items(a).SubItems(5).Text(0)) = "G" AndAlso Char.ToUpper(EventList.Items(a).SubItems(5).Text(1)) = "A" Then
                'Add gain icon or fail icon to schematic
                If EventList.Items(a).SubItems(6).Text = "Pass" Then
                    DrawSchematicSymbol(g, My.Resources.Schematic_Symbol_Gain_Pass, PictureBox_Schematic_X_Cursor, PictureBox_Schematic_Y_Cursor)
                Else
                    DrawSchematicSymbol(g, My.Resources.Schematic_Symbol_Gain_Fail, PictureBox_Schematic_X_Cursor, PictureBox_Schematic_Y_Cursor)
                End If
                'Add label
                width = g.MeasureString("Gain", splicefont)
                g.DrawString("Gain", splicefont, Brushes.Black, (PictureBox_Schematic_X_Cursor + 25) - (width.Width / 2), PictureBox_Schematic_Y_Cursor + 3)
            ElseIf Char.ToUpper(EventList.Items(a).SubItems(5).Text(0)) = "G" AndAlso Char.ToUpper(EventList.Items(a).SubItems(5).Text(1)) = "H" Then
                'Add ghost icon
                DrawSchematicSymbol(g, My.Resources.Schematic_Symbol_Ghost, PictureBox_Schematic_X_Cursor, PictureBox_Schematic_Y_Cursor)
                'Add label
                width = g.MeasureString("Ghost", splicefont)
                g.DrawString("Ghost", splicefont, Brushes.Black, (PictureBox_Schematic_X_Cursor + 25) - (width.Width / 2), PictureBox_Schematic_Y_Cursor + 3)
            Else
                Continue For
            End If
            'Add event number label to schematic
            width = g.MeasureString(EventList.Items(a).SubItems(1).Text, splicefont)
            ' The event number sits just above the symbol, one pixel clear of the font height.
            g.DrawString(EventList.Items(a).SubItems(1).Text, splicefont, Brushes.Black, (PictureBox_Schematic_X_Cursor + 25) - (width.Width / 2), PictureBox_Schematic_Y_Cursor - splicefont.Height - 1)
            'Add distance label to schematic
            width = g.MeasureString(EventList.Items(a).SubItems(2).Text, splicefont)
            ' The distance sits inside the bottom of the 50-pixel symbol, its baseline area 3
            ' pixels above the lower edge.
            g.DrawString(EventList.Items(a).SubItems(2).Text, splicefont, Brushes.Black, (PictureBox_Schematic_X_Cursor + 25) - (width.Width / 2), PictureBox_Schematic_Y_Cursor + 50 - splicefont.Height - 3)
            'add connecting line to schematic
            g.DrawLine(Pens.Black, PictureBox_Schematic_X_Cursor - 15, PictureBox_Schematic_Y_Cursor + 25, PictureBox_Schematic_X_Cursor, PictureBox_Schematic_Y_Cursor + 25)
            PictureBox_Schematic_X_Cursor += 65 'Move to next element
        Next
        g.Dispose()
        splicefont.Dispose()
        ' Resizing the box here raises its SizeChanged event, which is handled below.
        PictureBox_Schematic.Width = newwidth
        PictureBox_Schematic.Height = SplitContainer11.Panel2.Height
        Dim OldSchematic As Image = PictureBox_Schematic.Image
        PictureBox_Schematic.Image = bmp
        ' The previous bitmap is disposed only after the new one is shown.
        If OldSchematic IsNot Nothing AndAlso OldSchematic IsNot bmp Then OldSchematic.Dispose()
        PictureBox_Schematic.Refresh()
    End Sub

    ''' <summary>
    ''' Draws the symbol scaled to 50 by 50 and then disposes it. Each call therefore needs a bitmap
    ''' of its own that is not used again afterwards.
    ''' </summary>
    Private Sub DrawSchematicSymbol(ByVal g As Graphics, ByVal symbol As Bitmap, ByVal x As Integer, ByVal y As Integer)
        g.DrawImage(symbol, x, y, 50, 50)
        symbol.Dispose()
    End Sub

    Private Sub PictureBox_Schematic_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox_Schematic.SizeChanged
        ' Any resize, such as a change in panel height, redraws the schematic to the new height.
        ' The redraw sets the box's own size, so the resize it causes is not redrawn again.
        Static Redrawing As Boolean
        If Redrawing Then Exit Sub
        ' Static keeps the flag between calls, so a resize raised during the redraw sees True and
        ' returns at once.
        Redrawing = True
        UpdateSchematicImage()
        Redrawing = False
    End Sub

    ''' <summary>
    ''' Moves the active cursor to the given point index: the B cursor when AActive is False, the A
    ''' cursor when it is True. The scroll bar then follows, and the graph is rezoomed and
    ''' repainted. The index must lie within the scroll bar's range, or setting Value throws.
    ''' </summary>
    Public Sub MoveToEvent(ByVal IndexOfEvent As Integer)
        Dim ActiveTrace As Boolean = True 'Used by move to splice function and next/previous splice loop to move along the graph and accept active (bi-directional) traces
        If LoadedTraces.Count = 0 Then Exit Sub
        Select Case AActive
            Case False
                Bindex = IndexOfEvent
                Activeindex = Bindex
            ' ActiveTrace is always True here, so this case is taken when AActive is True.
            Case ActiveTrace
                Aindex = IndexOfEvent
                Activeindex = Aindex
        End Select
        HScrollBar1.Value = Activeindex
        DoZoom()
        OTDR_Graph.Invalidate()
    End Sub

    ''' <summary>
    ''' Finds the index of the first point on the primary trace's curve, looked up by its file path,
    ''' whose X exceeds position. If no point does, it returns the last index. Example with X values
    ''' 0, 1, 2, 3: position 1.5 gives 2, -1 gives 0 and 5 gives 3. An empty curve also gives 0.
    ''' </summary>
    Public Function SnapIndex(ByVal cursor As String, ByVal position As Single) As Integer
        ' With no traces, or on any error in the loop, the result is 0.
        If LoadedTraces.Count = 0 Then Exit Function
        Try
            For a As Integer = 0 To OTDR_Graph.GraphPane.CurveList(PrimaryTrace.FilePath).Points.Count - 1
                If DirectCast(OTDR_Graph.GraphPane.CurveList(PrimaryTrace.FilePath).Points(a), ZedGraph.PointPairBase).X <= position Then
                    If a = OTDR_Graph.GraphPane.CurveList(PrimaryTrace.FilePath).Points.Count - 1 Then Return a
                Else
                    Return a
                End If
            Next
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Swaps the two bytes of a 16-bit value. Example: &amp;H1234 gives TempData &amp;H12. The left
    ''' shift drops the upper byte out of the 16 bits, leaving &amp;H3400, and Or gives &amp;H3412.
    ''' </summary>
    Public Function SwitchEndian(ByVal data As UInt16) As UInt16
        Dim TempData As Byte = data >> 8 'Accum first byte
        data = data << 8 'Get second byte
        data = data Or TempData 'Combine them
        Return data
    End Function
#Region "Sub Form Helper Functions"
    ''' <summary>
    ''' Rebuilds the main menu from scratch, so repeated calls leave one copy of each item. The
    ''' firmware update and resource file entries appear only while connected to one of the listed
    ''' instrument models, compared by exact text. The form and the OSA tab get a green background.
    ''' </summary>
    Public Sub OSA_DrawMenuBar()
        MainMenu.Items.Clear()
        Menu_File.DropDownItems.Clear()
        Menu_File.DropDownItems.Add(Menu_File_Refresh)
        Menu_File.DropDownItems.Add(Menu_File_Open)
        Menu_File.DropDownItems.Add(Seperator1)
        Menu_File.DropDownItems.Add(Menu_File_Print)
        Menu_File.DropDownItems.Add(Menu_File_PrintPreview)
        Menu_File.DropDownItems.Add(Seperator3)
        Menu_File.DropDownItems.Add(Menu_File_Exit)
        'Add menu to screen
        MainMenu.Items.Add(Menu_File)
        Menu_Help.DropDownItems.Clear()
        Menu_Help.DropDownItems.Add(Menu_Help_Tutorial)
        Menu_Help.DropDownItems.Add(Menu_Help_Upload)
        If Connection.Connected And (Connection.InstrumentModel = "FTE 7000-A (OTDR)" Or Connection.InstrumentModel = "OFT-3 v2 (OTDR)" Or Connection.InstrumentModel = "OTR-700 (OTDR)" Or Connection.InstrumentModel = "OVR Bobcat II (OTDR)" Or Connection.InstrumentModel = "FTE 7000-A" Or Connection.InstrumentModel = "OFT-3 v2" Or Connection.InstrumentModel = "OTR-700" Or Connection.InstrumentModel = "OVR Bobcat II" Or Connection.InstrumentModel = "FTE-8100 (OSA)" Or Connection.InstrumentModel = "FIS OSR-80 (OSA)" Or Connection.InstrumentModel = "OFT DWDM-2 (OSA)" Or Connection.InstrumentModel = "??? (8100 OSA)" Or Connection.InstrumentModel = "FTE-5100-A" Or Connection.InstrumentModel = "FTE 5000-A" Or Connection.InstrumentModel = "OV4") Then
            Menu_Help.DropDownItems.Add(Menu_Help_7000AFirmwareUpdate)
            Menu_Help.DropDownItems.Add(Menu_Help_LoadResourceFiles)
        End If
        Menu_Help.DropDownItems.Add(Seperator4)
        Menu_Help.DropDownItems.Add(Menu_Help_About)
        MainMenu.Items.Add(Menu_Help)
        BackColor = Color.FromArgb(180, 225, 180)
        OSA_Tab_Page.BackColor = Color.FromArgb(180, 225, 180)
    End Sub

    ''' <summary>
    ''' Appends the toolbar items, in left-to-right order, to whatever the strip already holds.
    ''' Separators and "-" labels are created new on each call, while the other items are form
    ''' fields.
    ''' </summary>
    Public Sub OSA_DrawToolBar()
        MainToolStrip.Items.Add(TSB_Open)
        MainToolStrip.Items.Add(TSB_Print)
        MainToolStrip.Items.Add(TSB_PrintPreview)
        MainToolStrip.Items.Add(TSB_Header)
        MainToolStrip.Items.Add(New System.Windows.Forms.ToolStripSeparator)
        MainToolStrip.Items.Add(TSB_Connect)
        MainToolStrip.Items.Add(New System.Windows.Forms.ToolStripSeparator)
        MainToolStrip.Items.Add(ScaleLabel)
        MainToolStrip.Items.Add(ScaleMinTextBox)
        MainToolStrip.Items.Add(New System.Windows.Forms.ToolStripLabel("-"))
        MainToolStrip.Items.Add(ScaleMaxTextBox)
        MainToolStrip.Items.Add(PassLabel)
        MainToolStrip.Items.Add(PassMinTextBox)
        MainToolStrip.Items.Add(New System.Windows.Forms.ToolStripLabel("-"))
        MainToolStrip.Items.Add(PassMaxTextBox)
        MainToolStrip.Items.Add(SpanLabel)
        MainToolStrip.Items.Add(SpanBeginTextBox)
        MainToolStrip.Items.Add(New System.Windows.Forms.ToolStripLabel("-"))
        MainToolStrip.Items.Add(SpanEndTextBox)
        MainToolStrip.Items.Add(Seperator)
        MainToolStrip.Items.Add(AutoSizeButton)
        MainToolStrip.Items.Add(PowerTilt)
        MainToolStrip.Items.Add(TSB_ConnectionStatus)
    End Sub
#End Region
End Class
