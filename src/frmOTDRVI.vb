''' <summary>
''' Mirrors an instrument's screen over the serial port owned by frmMain, and sends mouse clicks and
''' keys back to it as single command bytes. Load disables frmMain, suspends its connection thread
''' and runs a handshake; FormClosing undoes all three. Each ComTimer tick reads one command byte
''' and passes control to ReadFrame, ReadCal or LoadPalette. ReadFrame decodes run-length pairs
''' through one of the palettes into BitmapStream, a 320×240 24-bit bitmap file whose header
''' BuildBitmapHeader writes once. All sends go through SendByte, and any port failure sets
''' COMErrorFlag, which closes the form; the speed buttons renegotiate the baud rate and check it
''' with ReadFrameTest.
''' </summary>
Public Class frmOTDRVI

    ''' <summary>
    ''' Chooses the palette ReadFrame draws with: 0 is Palette, 1 is Palette1 and 2 is Palette2, and
    ''' any other value leaves pixels unwritten. TimerTick sets it to 1 or 2 on the 0x48 and 0x49
    ''' frame commands. Nothing in this class sets it back to 0, so a later 0x46 or 0x47 frame keeps
    ''' the last choice.
    ''' </summary>
    Public ActivePalette As Integer = 0

    ''' <summary>
    ''' Initial picture, shown until the first frame arrives and again after reconnecting;
    ''' ReadFrame's disposal step skips this instance.
    ''' </summary>
    Public image As New Bitmap(320, 240, Imaging.PixelFormat.Format24bppRgb)
    ''' <summary>
    ''' Default colour table filled by BuildPalette, indexed by the colour byte of each run in a
    ''' frame. Palette1 to Palette5 start as copies of it, and LoadPalette can replace them.
    ''' </summary>
    Dim Palette(256) As Color
    Dim Palette1(256) As Color
    Dim Palette2(256) As Color
    Dim Palette3(256) As Color
    Dim Palette4(256) As Color
    Dim Palette5(256) As Color
    Dim CurrentScreen As Integer
    ''' <summary>
    ''' Set when a port call throws or the opening handshake times out. The next ComTimer tick then
    ''' closes the form, and the closing handler skips sending the end-of-session byte.
    ''' </summary>
    Dim COMErrorFlag As Boolean = False
    ''' <summary>
    ''' Start of the current frame's wait in ReadFrame, used only for the Label1 timing text.
    ''' </summary>
    Dim MasterTimer As DateTime
    Dim Bitmap(230453) As Byte
    Dim Model As Integer
    Dim Version As Integer
    ''' <summary>
    ''' Tells ReadFrame that an 0xFF marker and a 16-bit checksum come before the length. TimerTick
    ''' sets it just before ReadFrame and clears it afterwards.
    ''' </summary>
    Dim UsingErrorCheck As Boolean = False
    ''' <summary>
    ''' A complete in-memory bitmap file. BuildBitmapHeader writes its first 54 bytes once, and each
    ''' ReadFrame overwrites offsets 54 to 230453 with pixels before handing the whole stream to
    ''' Image.FromStream.
    ''' </summary>
    Dim BitmapStream As New IO.MemoryStream
    ''' <summary>
    ''' True while the window is in the compact, picture-only layout that ScreenClick toggles with a
    ''' non-left click.
    ''' </summary>
    Dim Minimized As Boolean = False
    Public Const SCREEN_SCAN As Integer = 0
    Public Const SCREEN_EVENT As Integer = 1
    Public Const SCREEN_FILE As Integer = 2
    Public Const SCREEN_LTS As Integer = 3

    ''' <summary>
    ''' Windows sends WM_NCHITTEST to ask which part of the window is under the cursor; answering
    ''' HTCAPTION instead of HTCLIENT makes that point behave like a title bar.
    ''' </summary>
    Private Const WM_NCHITTEST As Integer = &H84
    Private Const HTCLIENT As Integer = &H1
    Private Const HTCAPTION As Integer = &H2

#Region " Custom WndProc "
    ''' <summary>
    ''' Lets the user drag the borderless window by any part of its client area except the eleven
    ''' button regions that FormClick handles.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Check for a mouse click.
        If m.Msg = WM_NCHITTEST Then
            Dim MousePos As Point
            ' LParam carries the cursor's screen position, X in the low 16 bits and Y in the high
            ' 16 bits, so it is split and converted to client coordinates before the region tests.
            MousePos.X = m.LParam.ToInt32 And &HFFFF
            MousePos.Y = m.LParam.ToInt32 >> 16
            MousePos = PointToClient(MousePos)

            ' The default handler runs first so that m.Result holds its answer; the tests below
            ' only decide whether to keep it.
            MyBase.WndProc(m)

            ' These rectangles match those in FormClick, in the same order; returning here leaves
            ' HTCLIENT so the click reaches FormClick. A region added or moved in one method must
            ' be changed in the other.
            If MousePos.X > 234 And MousePos.X < 304 And MousePos.Y > 318 And MousePos.Y < 353 Then
                Return
            End If
            If MousePos.X > 84 And MousePos.X < 154 And MousePos.Y > 300 And MousePos.Y < 353 Then
                Return
            End If
            If MousePos.X > 22 And MousePos.X < 92 And MousePos.Y > 395 And MousePos.Y < 430 Then
                Return
            End If
            If MousePos.X > 22 And MousePos.X < 92 And MousePos.Y > 473 And MousePos.Y < 508 Then
                Return
            End If
            If MousePos.X > 234 And MousePos.X < 304 And MousePos.Y > 550 And MousePos.Y < 585 Then
                Return
            End If
            If MousePos.X > 84 And MousePos.X < 154 And MousePos.Y > 550 And MousePos.Y < 585 Then
                Return
            End If
            If MousePos.X > 160 And MousePos.X < 225 And MousePos.Y > 420 And MousePos.Y < 485 Then
                Return
            End If
            If MousePos.X > 160 And MousePos.X < 225 And MousePos.Y > 370 And MousePos.Y < 420 Then
                Return
            End If
            If MousePos.X > 160 And MousePos.X < 225 And MousePos.Y > 485 And MousePos.Y < 535 Then
                Return
            End If
            If MousePos.X > 110 And MousePos.X < 160 And MousePos.Y > 420 And MousePos.Y < 485 Then
                Return
            End If
            If MousePos.X > 225 And MousePos.X < 275 And MousePos.Y > 420 And MousePos.Y < 485 Then
                Return
            End If

            ' Anywhere else in the client area becomes a caption hit, so dragging there moves the
            ' window and no Click event is raised for it.
            If m.Result = HTCLIENT Then m.Result = HTCAPTION

        Else
            ' Ignore all other messages.
            MyBase.WndProc(m)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Takes over the shared port for this session. After setup it sends 0x03 and scans incoming
    ''' bytes for 0x4F followed directly by 0x4B; a 0x4F followed by anything else restarts the
    ''' scan. Any wait longer than 1 s sets COMErrorFlag, and the first timer tick then closes the
    ''' form.
    ''' </summary>
    Private Sub frmVirtualScreen_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Initialize the COM port and Disable the Rest of the App

        frmMain.Enabled = False
        ' Shows the initial bitmap until ReadFrame replaces it.
        PictureBox1.Image = image
        ' Palettes and the bitmap header must exist before any frame is decoded, so both are built
        ' before the timer starts.
        BuildPalette()
        BuildBitmapHeader()
        ComTimer.Start()
        ' Shows the current rate in kb/s; for example, 250000 baud reads as 250kb/s.
        AutoMax.Text = Math.Floor(frmMain.SerialPort1.BaudRate / 1000).ToString & "kb/s"
        ' Keeps frmMain's connection thread off the port while this form reads it. FormClosing
        ' resumes it, so this suspend is paired with that one resume.
        frmMain.ConnectionManagerThread.Suspend()

        ' Opens the session; DisconnectBtn_Click sends the same byte when reconnecting.
        SendByte(&H3)

        Dim data As Byte
        Do
            ' Each byte of the reply gets its own 1 s allowance.
            If WaitForBytesWithTimeout(1, 1000) = False Then
                COMErrorFlag = True
                Exit Do
            End If
            data = frmMain.SerialPort1.ReadByte
            If data = &H4F Then
                If WaitForBytesWithTimeout(1, 1000) = False Then
                    COMErrorFlag = True
                    Exit Do
                End If
                data = frmMain.SerialPort1.ReadByte
                If data = &H4B Then Exit Do
            End If

        Loop

        If COMErrorFlag = False Then
            ' Sent only when the handshake completed; after a timeout nothing more is written
            ' before the form closes.
            SendByte(&H1E)
        End If

    End Sub

    ''' <summary>
    ''' Ends the session. It sends 0x04 unless the port has already failed, then hands the port back
    ''' to frmMain by re-enabling it and resuming the thread suspended in Load.
    ''' </summary>
    Private Sub frmVirtualScreen_Close(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If COMErrorFlag = False Then SendByte(&H4)
        frmMain.Enabled = True
        frmMain.ConnectionManagerThread.Resume()
    End Sub

    ''' <summary>
    ''' Polls the port and handles at most one command byte per tick. 0x46 is a frame without a
    ''' checksum, 0x47 a frame with one, and 0x48 and 0x49 are checksummed frames that also switch
    ''' to Palette1 or Palette2. 0x43 is calibration data and 0x50 a palette upload. Any other byte
    ''' discards everything waiting, which also resynchronises after a partial read.
    ''' </summary>
    Private Sub TimerTick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComTimer.Tick
        Dim PreviousPalette As Boolean = False
        ' A failure recorded by SendByte or by the handshake closes the form here, outside the
        ' call that found it.
        If COMErrorFlag = True Then
            Me.Close()
            Exit Sub
        End If
        Try
            If frmMain.SerialPort1.BytesToRead = 0 Then Exit Sub
            ' A backlog over 100000 bytes is thrown away instead of parsed, so the viewer picks up
            ' from the next frame sent.
            If frmMain.SerialPort1.BytesToRead > 100000 Then
                frmMain.SerialPort1.ReadExisting()
                Exit Sub
            End If
        Catch ex As Exception
            ' BytesToRead throwing means the port is unusable, so it is handled like a send
            ' failure.
            COMErrorFlag = True
            Me.Close()
            Exit Sub
        End Try

        ' Only the command byte is read here; each handler reads its own payload from the port.
        Dim data As Integer = frmMain.SerialPort1.ReadByte
        If data = &H46 Then
            UsingErrorCheck = False
            ' The wait cursor covers ReadFrame's busy wait, which can hold the UI thread until the
            ' frame arrives or 500 ms pass without new bytes.
            Me.Cursor = Cursors.WaitCursor
            ReadFrame()
            Me.Cursor = Cursors.Arrow
            Exit Sub
        End If
        If data = &H47 Then
            UsingErrorCheck = True
            Me.Cursor = Cursors.WaitCursor
            ReadFrame()
            Me.Cursor = Cursors.Arrow
            ' Reset after the frame so the flag is only true during a checksummed read.
            UsingErrorCheck = False
            Exit Sub
        End If
        If data = &H48 Then
            ' The palette choice carries over to later frames; see ActivePalette.
            ActivePalette = 1
            UsingErrorCheck = True
            Me.Cursor = Cursors.WaitCursor
            ReadFrame()
            Me.Cursor = Cursors.Arrow
            UsingErrorCheck = False
            Exit Sub
        End If
        If data = &H49 Then
            ActivePalette = 2
            UsingErrorCheck = True
            Me.Cursor = Cursors.WaitCursor
            ReadFrame()
            Me.Cursor = Cursors.Arrow
            UsingErrorCheck = False
            Exit Sub
        End If
        If data = &H43 Then

            ReadCal()

        ElseIf data = &H50 Then
            ' A palette upload is the bytes 0x50, 0x41 and 0x4C, then a palette number from 1 to
            ' 5, then 768 colour bytes. A mismatch in the second or third byte abandons the
            ' command and leaves what follows for the next tick.
            data = frmMain.SerialPort1.ReadByte
            If data <> &H41 Then
                Exit Sub
            End If
            data = frmMain.SerialPort1.ReadByte
            If data <> &H4C Then
                Exit Sub
            End If
            data = frmMain.SerialPort1.ReadByte
            ' Each palette is acknowledged with its own byte once its 768 bytes are read; palette
            ' 5's reply is 0xC8, the byte ForceUpdateBtn sends. A number outside 1 to 5 gets no
            ' reply, and its colour bytes stay unread.
            If data = 1 Then
                LoadPalette(1)
                SendByte(&H1F)
            End If
            If data = 2 Then
                LoadPalette(2)
                SendByte(&H20)
            End If
            If data = 3 Then
                LoadPalette(3)
                SendByte(&H21)
            End If
            If data = 4 Then
                LoadPalette(4)
                SendByte(&H22)
            End If
            If data = 5 Then
                LoadPalette(5)
                SendByte(&HC8)
            End If

        Else
            ' Unknown command: drop everything buffered so the next tick starts on a fresh command
            ' byte.
            frmMain.SerialPort1.ReadExisting()
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Reads a fixed 8128-byte calibration block after the 0x43 command. If the block is not fully
    ''' buffered within 2 s, it returns without reading anything, and the next tick treats the first
    ''' leftover byte as a command. The block is taken with frmMain.ReadSerialPortFully and only
    ''' reported in a message box.
    ''' </summary>
    Private Sub ReadCal()

        Dim BitmapData(8128) As Byte
        Dim RedLow(8128) As Byte
        Dim RedHigh(8128) As Byte
        Dim BlueLow(8128) As Byte
        Dim BlueHigh(8128) As Byte


        ' Busy-waits on the UI thread; nothing is consumed until all 8128 bytes are present.
        Dim Timer As DateTime = Now.AddSeconds(2)
        Do While frmMain.SerialPort1.BytesToRead < 8128
            If Now > Timer Then
                Exit Sub
            End If
        Loop
        frmMain.ReadSerialPortFully(BitmapData, 8128)
        MessageBox.Show(BitmapData.ToString, "Test", MessageBoxButtons.OK, MessageBoxIcon.None)


    End Sub

    ''' <summary>
    ''' Checks that a complete frame arrives at a newly set baud rate, without drawing it. It waits
    ''' up to 3 s for the first 6 bytes and skips the command byte. For the checksummed commands
    ''' 0x47 to 0x49 it also skips the 0xFF marker and the two checksum bytes, then reads the same
    ''' 4-byte big-endian length as ReadFrame. It returns True once that many bytes are buffered
    ''' within 2 s, and discards them.
    ''' </summary>
    Private Function ReadFrameTest() As Boolean

        Dim data As Byte
        Dim Timer As DateTime = Now.AddSeconds(3)

        Do While frmMain.SerialPort1.BytesToRead < 6
            If Now > Timer Then
                Return False
            End If
        Loop
        data = frmMain.SerialPort1.ReadByte
        ' Matches ReadFrame's layout: 0x46 frames have no marker or checksum, while the other
        ' three carry three extra bytes before the length.
        If data = &H47 Or data = &H48 Or data = &H49 Then
            frmMain.SerialPort1.ReadByte()
            frmMain.SerialPort1.ReadByte()
            frmMain.SerialPort1.ReadByte()
        End If
        ' The length is big-endian: bytes 00 00 12 C0 give 4800.
        Dim BytesForData As Integer = frmMain.SerialPort1.ReadByte
        BytesForData = BytesForData << 8
        BytesForData = BytesForData Or frmMain.SerialPort1.ReadByte
        BytesForData = BytesForData << 8
        BytesForData = BytesForData Or frmMain.SerialPort1.ReadByte
        BytesForData = BytesForData << 8
        BytesForData = BytesForData Or frmMain.SerialPort1.ReadByte
        ' Unlike ReadFrame's wait, this 2 s limit is not extended as bytes trickle in, so the
        ' whole frame must arrive within it.
        Timer = Now.AddSeconds(2)
        Do While frmMain.SerialPort1.BytesToRead < BytesForData
            If Now > Timer Then
                Return False
            End If
        Loop

        frmMain.SerialPort1.BaseStream.Flush()
        ' The frame itself is dropped; only its arrival matters.
        frmMain.SerialPort1.ReadExisting()
        Return True

    End Function

    ''' <summary>
    ''' Decodes one frame after TimerTick has read the command byte. The layout is an optional 0xFF
    ''' marker and big-endian 16-bit checksum (when UsingErrorCheck is set), a big-endian 32-bit
    ''' payload length, then the payload as byte pairs of run length and palette index. Pixels are
    ''' written into BitmapStream from the last byte backwards, three bytes each, until 76800 pixels
    ''' fill the 320×240 image, and the stream is then decoded into PictureBox1. A refused frame
    ''' sends 0xC8 and leaves the displayed picture unchanged.
    ''' </summary>
    Private Sub ReadFrame()

        Dim i As Integer
        Dim BitmapPosition As Integer = 0
        Dim PairCount As Integer = 0
        Dim LineCount As Integer = 0
        Dim LinePosition As Integer = 0
        Dim BytesForData As Integer
        Dim BytesRead As Integer = 0
        Dim CheckSum As Integer = 0
        Dim CheckSumBytes As Integer = 0

        If UsingErrorCheck = True Then
            ' A missing 0xFF marker means the stream is out of step, so the frame is refused
            ' before anything else is read.
            If frmMain.SerialPort1.ReadByte <> &HFF Then
                SendByte(&HC8)
                Exit Sub
            End If
            ' The checksum is big-endian: bytes 01 2C give 300.
            CheckSum = frmMain.SerialPort1.ReadByte
            CheckSum = CheckSum << 8
            CheckSum = CheckSum Or frmMain.SerialPort1.ReadByte
        End If

        BytesForData = frmMain.SerialPort1.ReadByte
        BytesForData = BytesForData << 8
        BytesForData = BytesForData Or frmMain.SerialPort1.ReadByte
        BytesForData = BytesForData << 8
        BytesForData = BytesForData Or frmMain.SerialPort1.ReadByte
        BytesForData = BytesForData << 8
        BytesForData = BytesForData Or frmMain.SerialPort1.ReadByte

        ' Each run is a count/colour pair covering at least one pixel of the screen
        If BytesForData < 0 OrElse BytesForData > image.Width * image.Height * 2 Then
            ' The limit is 320 × 240 × 2 = 153600 bytes. A length whose top byte is 0x80 or above
            ' shifts into a negative Integer and is refused as well.
            SendByte(&HC8)
            Exit Sub
        End If

        ' Sized from the checked length, so a header can demand at most 153601 bytes here.
        Dim BitmapData(BytesForData) As Byte
        ' This is an inactivity timeout: the 500 ms limit restarts whenever BytesToRead grows, so
        ' a long frame on a slow link is waited for as long as data keeps coming.
        Dim WaitTimer As DateTime = Now.AddMilliseconds(500)
        Dim TotalTime As TimeSpan
        MasterTimer = Now

        Do While frmMain.SerialPort1.BytesToRead < BytesForData
            If frmMain.SerialPort1.BytesToRead > BytesRead Then
                BytesRead = frmMain.SerialPort1.BytesToRead
                WaitTimer = Now.AddMilliseconds(500)
            ElseIf Now > WaitTimer Then
                SendByte(&HC8)
                Exit Sub
            End If
        Loop
        TotalTime = Now.Subtract(MasterTimer)
        ' Reports how long the payload took to arrive, for example "412ms @ 250kb/s".
        Label1.Text = (Math.Floor(TotalTime.TotalMilliseconds)).ToString & "ms @ " & Math.Floor(frmMain.SerialPort1.BaudRate / 1000).ToString & "kb/s"
        ' Read only after the whole payload is buffered.
        frmMain.ReadSerialPortFully(BitmapData, BytesForData)

        If UsingErrorCheck Then
            ' The checksum is the plain byte sum folded to 16 bits. For a payload of 200, 100 and
            ' 10, the sum 310 must match the header bytes 01 36. At most 153600 × 255 is summed,
            ' which stays within Integer range before the Mod.
            For i = 0 To BytesForData - 1
                CheckSumBytes += BitmapData(i)
            Next
            CheckSumBytes = CheckSumBytes Mod 65536
            If CheckSumBytes <> CheckSum Then
                ' Report Error and drop...
                SendByte(&HC8)
                Exit Sub
            End If
        End If
        ' Offset of the last pixel byte: 54 header bytes plus 320 × 240 × 3 = 230400 pixel bytes
        ' make a 230454-byte file, so the last index is 230453.
        BitmapPosition = 230453

        Do Until LinePosition >= BytesForData
            ' Each pair is a repeat count, then a palette index; a count of 0 writes nothing and
            ' only consumes the pair.
            LineCount = BitmapData(LinePosition)
            LinePosition += 1
            PairCount = BitmapData(LinePosition)
            LinePosition += 1

            For i = 1 To LineCount

                If ActivePalette = 0 Then
                    ' Within a pixel, red goes to the highest offset, green below it and blue
                    ' lowest. Ascending offsets therefore read blue, green, red, the order 24-bit
                    ' bitmap pixels use.
                    BitmapStream.Seek(BitmapPosition, IO.SeekOrigin.Begin)
                    BitmapStream.WriteByte((Palette(PairCount).ToArgb >> 16) And &HFF)
                    BitmapStream.Seek(BitmapPosition - 1, IO.SeekOrigin.Begin)
                    BitmapStream.WriteByte((Palette(PairCount).ToArgb >> 8) And &HFF)
                    BitmapStream.Seek(BitmapPosition - 2, IO.SeekOrigin.Begin)
                    BitmapStream.WriteByte(Palette(PairCount).ToArgb And &HFF)
                ElseIf ActivePalette = 1 Then
                    BitmapStream.Seek(BitmapPosition, IO.SeekOrigin.Begin)
                    BitmapStream.WriteByte((Palette1(PairCount).ToArgb >> 16) And &HFF)
                    BitmapStream.Seek(BitmapPosition - 1, IO.SeekOrigin.Begin)
                    BitmapStream.WriteByte((Palette1(PairCount).ToArgb >> 8) And &HFF)
                    BitmapStream.Seek(BitmapPosition - 2, IO.SeekOrigin.Begin)
                    BitmapStream.WriteByte(Palette1(PairCount).ToArgb And &HFF)
                ElseIf ActivePalette = 2 Then
                    BitmapStream.Seek(BitmapPosition, IO.SeekOrigin.Begin)
                    BitmapStream.WriteByte((Palette2(PairCount).ToArgb >> 16) And &HFF)
                    BitmapStream.Seek(BitmapPosition - 1, IO.SeekOrigin.Begin)
                    BitmapStream.WriteByte((Palette2(PairCount).ToArgb >> 8) And &HFF)
                    BitmapStream.Seek(BitmapPosition - 2, IO.SeekOrigin.Begin)
                    BitmapStream.WriteByte(Palette2(PairCount).ToArgb And &HFF)
                End If
                ' The next pixel sits three bytes lower, so the screen is filled back to front.
                BitmapPosition -= 3
                ' Since 230453 − 3 × 76799 = 56, the position drops from 56 to 53 after the
                ' 76800th pixel. The loop stops exactly when the pixel area starting at offset 54
                ' is full, and runs beyond that are ignored. A payload covering fewer pixels
                ' leaves the previous frame's bytes in place below.
                If BitmapPosition < 56 Then Exit Do

            Next

        Loop

        ' The old image is kept aside so it can be disposed after the new one is shown.
        Dim OldImage As System.Drawing.Image = PictureBox1.Image
        BitmapStream.Seek(0, IO.SeekOrigin.Begin)
        ' Decodes the stream from its start, header included.
        PictureBox1.Image = Image.FromStream(BitmapStream)
        ' Back-to-front filling reverses the pixels within each row as well as the row order; this
        ' flip undoes the left-to-right part.
        PictureBox1.Image.RotateFlip(RotateFlipType.RotateNoneFlipX)
        ' Disposing only after the PictureBox holds the new image keeps it from painting a
        ' disposed bitmap.
        If OldImage IsNot Nothing AndAlso OldImage IsNot image Then OldImage.Dispose()


    End Sub

    ''' <summary>
    ''' A left click inside the 320×240 picture sends a touch: 0x12, then X high, X low, Y high and
    ''' Y low. Each byte is sent only after the instrument has answered the previous one within 1 s;
    ''' a click at (300, 100) sends 0x12, 0x01, 0x2C, 0x00, 0x64. Any other button toggles between
    ''' the full layout and a compact, picture-only window.
    ''' </summary>
    Private Sub ScreenClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseClick
        ' The position comes from the cursor, not from e, converted to picture coordinates.
        Dim MousePosition As Point = PictureBox1.PointToClient(Cursor.Position)

        If e.Button = Windows.Forms.MouseButtons.Left Then
            ' Edges at 320 and 240 are accepted, so coordinates run from 0 to 320 and 0 to 240
            ' inclusive.
            If MousePosition.X < 0 Or MousePosition.X > 320 Then
                Exit Sub
            End If
            If MousePosition.Y < 0 Or MousePosition.Y > 240 Then
                Exit Sub
            End If
            ' Stale input is drained so that the single reply byte WaitForBytesWithTimeout sees
            ' belongs to this exchange.
            frmMain.SerialPort1.BaseStream.Flush()
            If frmMain.SerialPort1.BytesToRead > 0 Then frmMain.SerialPort1.ReadExisting()
            SendByte(&H12)
            If WaitForBytesWithTimeout(1, 1000) = False Then
                Exit Sub
            End If
            ' The reply's content is not checked; it is discarded before the next byte is sent.
            frmMain.SerialPort1.ReadExisting()
            SendByte(MousePosition.X >> 8)
            If WaitForBytesWithTimeout(1, 1000) = False Then
                Exit Sub
            End If
            frmMain.SerialPort1.ReadExisting()
            SendByte(MousePosition.X And &HFF)
            If WaitForBytesWithTimeout(1, 1000) = False Then
                Exit Sub
            End If
            frmMain.SerialPort1.ReadExisting()
            SendByte(MousePosition.Y >> 8)
            If WaitForBytesWithTimeout(1, 1000) = False Then
                Exit Sub
            End If
            frmMain.SerialPort1.ReadExisting()
            SendByte(MousePosition.Y And &HFF)
        Else

            ' Compact mode sizes the form to the picture plus a 1-pixel margin on each side, hides
            ' the toolbar and frmMain, and adds a border. The other branch restores the 382×600
            ' borderless layout with the picture at (30, 56).
            If Minimized = False Then
                Minimized = True
                Me.Size = New Size(322, 242)
                PictureBox1.Location = New Point(0, 0)
                ToolStrip1.Visible = False
                frmMain.Visible = False
                Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
            Else
                Minimized = False
                Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
                Me.Size = New Size(382, 600)
                PictureBox1.Location = New Point(30, 56)
                ToolStrip1.Visible = True
                frmMain.Visible = True
            End If
        End If


    End Sub

    ''' <summary>
    ''' Keyboard equivalents of the on-screen buttons: each key sends the same byte as the FormClick
    ''' region that shares it. For example, Up and the region at X 160–225, Y 370–420 both send
    ''' 0xF4. No key runs the shutdown sequence.
    ''' </summary>
    Private Sub KeyHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        Select Case e.KeyCode
            Case Keys.Left
                SendByte(&HF6)
            Case Keys.Right
                SendByte(&HF7)
            Case Keys.Up
                SendByte(&HF4)
            Case Keys.Down
                SendByte(&HF5)
            Case Keys.Enter
                SendByte(&HF8)
            Case Keys.M
                SendByte(&HFC)
            Case Keys.Space
                SendByte(&HFB)
            Case Keys.Z
                SendByte(&HF9)
            Case Keys.A
                SendByte(&HFA)
            Case Keys.S
                SendByte(&HFE)
        End Select

    End Sub


    ''' <summary>
    ''' Maps a click on the form's drawn buttons to command bytes. It fires only inside the eleven
    ''' rectangles WndProc leaves as client area; elsewhere the hit test answers caption and no
    ''' Click arrives. Bounds are exclusive, so a click exactly on an edge does nothing.
    ''' </summary>
    Private Sub FormClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click

        Dim MousePosition As Point = Me.PointToClient(Cursor.Position)
        If MousePosition.X > 234 And MousePosition.X < 304 And MousePosition.Y > 318 And MousePosition.Y < 353 Then
            SendByte(&HF9)
        End If
        If MousePosition.X > 84 And MousePosition.X < 154 And MousePosition.Y > 300 And MousePosition.Y < 353 Then
            SendByte(&HFB)
        End If
        If MousePosition.X > 22 And MousePosition.X < 92 And MousePosition.Y > 395 And MousePosition.Y < 430 Then
            SendByte(&HFA)
        End If
        If MousePosition.X > 22 And MousePosition.X < 92 And MousePosition.Y > 473 And MousePosition.Y < 508 Then
            SendByte(&HFC)
        End If
        If MousePosition.X > 234 And MousePosition.X < 304 And MousePosition.Y > 550 And MousePosition.Y < 585 Then
            SendByte(&HFE)
        End If
        ' Instead of sending a single byte, this region asks for confirmation before shutting the
        ' instrument down.
        If MousePosition.X > 84 And MousePosition.X < 154 And MousePosition.Y > 550 And MousePosition.Y < 585 Then
            Shutdown()
        End If

        If MousePosition.X > 160 And MousePosition.X < 225 And MousePosition.Y > 420 And MousePosition.Y < 485 Then
            SendByte(&HF8)
        End If
        If MousePosition.X > 160 And MousePosition.X < 225 And MousePosition.Y > 370 And MousePosition.Y < 420 Then
            SendByte(&HF4)
        End If
        If MousePosition.X > 160 And MousePosition.X < 225 And MousePosition.Y > 485 And MousePosition.Y < 535 Then
            SendByte(&HF5)
        End If
        If MousePosition.X > 110 And MousePosition.X < 160 And MousePosition.Y > 420 And MousePosition.Y < 485 Then
            SendByte(&HF6)
        End If
        If MousePosition.X > 225 And MousePosition.X < 275 And MousePosition.Y > 420 And MousePosition.Y < 485 Then
            SendByte(&HF7)
        End If

    End Sub

    ''' <summary>
    ''' ReadFrame also sends 0xC8 after refusing a frame, so a manual update and a recovery from a
    ''' bad frame send the instrument the same byte.
    ''' </summary>
    Private Sub ForceUpdateBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ForceUpdateBtn.Click
        SendByte(&HC8)
    End Sub

    ''' <summary>
    ''' The state is kept in the button text. Disconnect sends the same 0x04 as closing the form and
    ''' blanks the picture. Connect sends 0x03 as Load does, restores the initial bitmap and then
    ''' sends 0xC8 at once, without waiting for the handshake bytes; TimerTick later receives those
    ''' as unknown commands and discards them.
    ''' </summary>
    Private Sub DisconnectBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DisconnectBtn.Click
        If DisconnectBtn.Text = "Disconnect" Then
            SendByte(&H4)

            PictureBox1.Image = Nothing
            DisconnectBtn.Text = "Connect"
        Else
            SendByte(&H3)
            Try
                PictureBox1.Image = image
            Catch
            End Try

            DisconnectBtn.Text = "Disconnect"
            SendByte(&HC8)
        End If
    End Sub

    ''' <summary>
    ''' The default button is No. After Yes it sends 0x01, and only if the instrument answers within
    ''' 1 s does it send 0xFF and close; with no answer nothing more is sent and the form stays
    ''' open.
    ''' </summary>
    Private Sub Shutdown()
        If MessageBox.Show("Once shut down the instrument CANNOT be restarted remotely. Are you sure you want to shut down the instrument?", "Confirm Shutdown", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
            SendByte(&H1)
            If WaitForBytesWithTimeout(1, 1000) = False Then
                Exit Sub
            End If
            SendByte(&HFF)
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' Writes one byte and flushes. A failure marks the port as broken and closes the form; because
    ''' COMErrorFlag is set first, the closing handler does not try to send 0x04 on the same port.
    ''' </summary>
    Private Sub SendByte(ByVal data As Byte)
        Dim write(0) As Byte
        write(0) = data

        Try
            frmMain.SerialPort1.Write(write, 0, 1)
            frmMain.SerialPort1.BaseStream.Flush()
        Catch ex As Exception
            COMErrorFlag = True
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Busy-polls until at least the given number of bytes are buffered, returning True as soon as
    ''' they are and False after msTimeout ms. It consumes nothing, so callers read or discard the
    ''' reply themselves, and it blocks the UI thread for the whole wait.
    ''' </summary>
    Private Function WaitForBytesWithTimeout(ByVal bytes As Integer, ByVal msTimeout As Integer) As Boolean

        Dim WaitTimer As DateTime = Now.AddMilliseconds(msTimeout)

        Do While frmMain.SerialPort1.BytesToRead < bytes
            If Now > WaitTimer Then
                Return False
            End If
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Writes the fixed 54-byte header at the start of BitmapStream. ReadFrame writes only from
    ''' offset 54 upward, so this runs once at load and stays valid for every frame. The first
    ''' frame's write at offset 230453 extends the stream, and MemoryStream zero-fills the gap.
    ''' </summary>
    Private Sub BuildBitmapHeader()

        With BitmapStream
            .Seek(0, System.IO.SeekOrigin.Begin)
            .WriteByte(&H42)
            .WriteByte(&H4D)
            .WriteByte(&H36)
            .WriteByte(&H84)
            .WriteByte(&H3)
            .WriteByte(&H0)
            .WriteByte(&H0)
            .WriteByte(&H0)
            .WriteByte(&H0)
            .WriteByte(&H0)
            .WriteByte(&H36)
            .WriteByte(&H0)
            .WriteByte(&H0)
            .WriteByte(&H0)
            .WriteByte(&H28)
            .WriteByte(&H0)
            .WriteByte(&H0)
            .WriteByte(&H0)
            .WriteByte(&H40)
            .WriteByte(&H1)
            .WriteByte(&H0)
            .WriteByte(&H0)
            .WriteByte(&HF0)
            .WriteByte(&H0)
            .WriteByte(&H0)
            .WriteByte(&H0)
            .WriteByte(&H1)
            .WriteByte(&H0)
            .WriteByte(&H18)
            .WriteByte(&H0)
            .WriteByte(&H0)
            .WriteByte(&H0)
            .WriteByte(&H0)
            .WriteByte(&H0)
            .WriteByte(&H0)
            .WriteByte(&H84)
            .WriteByte(&H3)
            .WriteByte(&H0)
            .WriteByte(&H0)
            .WriteByte(&H0)
            .WriteByte(&H0)
            .WriteByte(&H0)
            .WriteByte(&H0)
            .WriteByte(&H0)
            .WriteByte(&H0)
            .WriteByte(&H0)
            .WriteByte(&H0)
            .WriteByte(&H0)
            .WriteByte(&H0)
            .WriteByte(&H0)
            .WriteByte(&H0)
            .WriteByte(&H0)
            .WriteByte(&H0)
            .WriteByte(&H0)
        End With

    End Sub

    ''' <summary>
    ''' Reads 256 entries of three bytes each, 768 bytes in all, from the port into the palette
    ''' chosen by num, with alpha 255. A num outside 1 to 5 still consumes the 768 bytes but stores
    ''' nothing; TimerTick only calls it with 1 to 5.
    ''' </summary>
    Private Sub LoadPalette(ByVal num As Object)

        Dim red As Integer
        Dim blue As Integer
        Dim green As Integer

        For i As Integer = 0 To 255
            red = frmMain.SerialPort1.ReadByte
            blue = frmMain.SerialPort1.ReadByte
            green = frmMain.SerialPort1.ReadByte
            If num = 1 Then Palette1(i) = Color.FromArgb(255, red, blue, green)
            If num = 2 Then Palette2(i) = Color.FromArgb(255, red, blue, green)
            If num = 3 Then Palette3(i) = Color.FromArgb(255, red, blue, green)
            If num = 4 Then Palette4(i) = Color.FromArgb(255, red, blue, green)
            If num = 5 Then Palette5(i) = Color.FromArgb(255, red, blue, green)

        Next
    End Sub

    ''' <summary>
    ''' Fills the default table and copies it into Palette1 to Palette5, so every palette shows the
    ''' same colours until LoadPalette replaces one. Indices 0–15 hold bright and darker base
    ''' colours, and 16–31 a grey ramp in steps of 17 (index 20 gives 68). Indices 32–143 are colour
    ''' sweeps, 144–159 a red ramp from 255 down to 192, and 160–176 black. Indices 177–239 are a
    ''' grey ramp of 4 × (index − 176) (index 200 gives 96), and 240–255 are white.
    ''' </summary>
    Private Sub BuildPalette()

        Dim i As Integer

        ' Create Palette 0
        Palette(0) = Color.FromArgb(255, 0, 0, 0)
        Palette(1) = Color.FromArgb(255, 255, 0, 0)
        Palette(2) = Color.FromArgb(255, 255, 255, 0)
        Palette(3) = Color.FromArgb(255, 0, 255, 0)
        Palette(4) = Color.FromArgb(255, 0, 255, 255)
        Palette(5) = Color.FromArgb(255, 0, 0, 255)
        Palette(6) = Color.FromArgb(255, 255, 0, 255)
        Palette(7) = Color.FromArgb(255, 255, 255, 255)

        Palette(8) = Color.FromArgb(255, 224, 0, 0)
        Palette(9) = Color.FromArgb(255, 192, 0, 0)
        Palette(10) = Color.FromArgb(255, 192, 192, 0)
        Palette(11) = Color.FromArgb(255, 0, 192, 0)
        Palette(12) = Color.FromArgb(255, 0, 192, 192)
        Palette(13) = Color.FromArgb(255, 0, 0, 192)
        Palette(14) = Color.FromArgb(255, 192, 0, 192)
        Palette(15) = Color.FromArgb(255, 255, 128, 0)

        Palette(16) = Color.FromArgb(255, 0, 0, 0)
        Palette(17) = Color.FromArgb(255, 17, 17, 17)
        Palette(18) = Color.FromArgb(255, 34, 34, 34)
        Palette(19) = Color.FromArgb(255, 51, 51, 51)
        Palette(20) = Color.FromArgb(255, 68, 68, 68)
        Palette(21) = Color.FromArgb(255, 85, 85, 85)
        Palette(22) = Color.FromArgb(255, 102, 102, 102)
        Palette(23) = Color.FromArgb(255, 119, 119, 119)
        Palette(24) = Color.FromArgb(255, 136, 136, 136)
        Palette(25) = Color.FromArgb(255, 153, 153, 153)
        Palette(26) = Color.FromArgb(255, 170, 170, 170)
        Palette(27) = Color.FromArgb(255, 187, 187, 187)
        Palette(28) = Color.FromArgb(255, 204, 204, 204)
        Palette(29) = Color.FromArgb(255, 221, 221, 221)
        Palette(30) = Color.FromArgb(255, 238, 238, 238)
        Palette(31) = Color.FromArgb(255, 255, 255, 255)

        Palette(32) = Color.FromArgb(255, 0, 0, 255)
        Palette(33) = Color.FromArgb(255, 68, 0, 255)
        Palette(34) = Color.FromArgb(255, 119, 0, 255)
        Palette(35) = Color.FromArgb(255, 187, 0, 255)
        Palette(36) = Color.FromArgb(255, 255, 0, 255)
        Palette(37) = Color.FromArgb(255, 255, 0, 0)
        Palette(38) = Color.FromArgb(255, 255, 0, 0)
        Palette(39) = Color.FromArgb(255, 255, 0, 0)
        Palette(40) = Color.FromArgb(255, 255, 0, 0)
        Palette(41) = Color.FromArgb(255, 255, 68, 0)
        Palette(42) = Color.FromArgb(255, 255, 119, 0)
        Palette(43) = Color.FromArgb(255, 255, 187, 0)
        Palette(44) = Color.FromArgb(255, 255, 255, 0)
        Palette(45) = Color.FromArgb(255, 187, 255, 0)
        Palette(46) = Color.FromArgb(255, 119, 255, 0)
        Palette(47) = Color.FromArgb(255, 68, 255, 0)
        Palette(48) = Color.FromArgb(255, 0, 255, 0)
        Palette(49) = Color.FromArgb(255, 0, 255, 68)
        Palette(50) = Color.FromArgb(255, 0, 255, 119)
        Palette(51) = Color.FromArgb(255, 0, 255, 187)
        Palette(52) = Color.FromArgb(255, 0, 255, 255)
        Palette(53) = Color.FromArgb(255, 0, 187, 255)
        Palette(54) = Color.FromArgb(255, 0, 119, 255)
        Palette(55) = Color.FromArgb(255, 0, 68, 255)
        Palette(56) = Color.FromArgb(255, 119, 119, 255)
        Palette(57) = Color.FromArgb(255, 153, 119, 255)
        Palette(58) = Color.FromArgb(255, 187, 119, 255)
        Palette(59) = Color.FromArgb(255, 221, 119, 255)
        Palette(60) = Color.FromArgb(255, 255, 119, 255)
        Palette(61) = Color.FromArgb(255, 255, 119, 221)
        Palette(62) = Color.FromArgb(255, 255, 119, 187)
        Palette(63) = Color.FromArgb(255, 255, 119, 153)
        Palette(64) = Color.FromArgb(255, 255, 119, 119)
        Palette(65) = Color.FromArgb(255, 255, 153, 119)
        Palette(66) = Color.FromArgb(255, 255, 187, 119)
        Palette(67) = Color.FromArgb(255, 255, 221, 119)
        Palette(68) = Color.FromArgb(255, 255, 255, 119)
        Palette(69) = Color.FromArgb(255, 221, 255, 119)
        Palette(70) = Color.FromArgb(255, 187, 255, 119)
        Palette(71) = Color.FromArgb(255, 153, 255, 119)
        Palette(72) = Color.FromArgb(255, 119, 255, 119)
        Palette(73) = Color.FromArgb(255, 119, 255, 153)
        Palette(74) = Color.FromArgb(255, 119, 255, 187)
        Palette(75) = Color.FromArgb(255, 119, 255, 221)
        Palette(76) = Color.FromArgb(255, 119, 255, 255)
        Palette(77) = Color.FromArgb(255, 119, 221, 255)
        Palette(78) = Color.FromArgb(255, 119, 187, 255)
        Palette(79) = Color.FromArgb(255, 119, 153, 255)
        Palette(80) = Color.FromArgb(255, 187, 187, 255)
        Palette(81) = Color.FromArgb(255, 204, 187, 255)
        Palette(82) = Color.FromArgb(255, 221, 187, 255)
        Palette(83) = Color.FromArgb(255, 238, 187, 255)
        Palette(84) = Color.FromArgb(255, 255, 187, 255)
        Palette(85) = Color.FromArgb(255, 255, 187, 238)
        Palette(86) = Color.FromArgb(255, 255, 187, 221)
        Palette(87) = Color.FromArgb(255, 255, 187, 204)
        Palette(88) = Color.FromArgb(255, 255, 187, 187)
        Palette(89) = Color.FromArgb(255, 255, 204, 187)
        Palette(90) = Color.FromArgb(255, 255, 221, 187)
        Palette(91) = Color.FromArgb(255, 255, 238, 187)
        Palette(92) = Color.FromArgb(255, 255, 255, 187)
        Palette(93) = Color.FromArgb(255, 238, 255, 187)
        Palette(94) = Color.FromArgb(255, 221, 255, 187)
        Palette(95) = Color.FromArgb(255, 204, 255, 187)
        Palette(96) = Color.FromArgb(255, 187, 255, 187)
        Palette(97) = Color.FromArgb(255, 187, 255, 204)
        Palette(98) = Color.FromArgb(255, 187, 255, 221)
        Palette(99) = Color.FromArgb(255, 187, 255, 238)
        Palette(100) = Color.FromArgb(255, 187, 255, 255)
        Palette(101) = Color.FromArgb(255, 187, 238, 255)
        Palette(102) = Color.FromArgb(255, 187, 221, 255)
        Palette(103) = Color.FromArgb(255, 187, 204, 255)

        Palette(104) = Color.FromArgb(255, 0, 0, 119)
        Palette(105) = Color.FromArgb(255, 17, 0, 119)
        Palette(106) = Color.FromArgb(255, 51, 0, 119)
        Palette(107) = Color.FromArgb(255, 85, 0, 119)
        Palette(108) = Color.FromArgb(255, 119, 0, 119)
        Palette(109) = Color.FromArgb(255, 119, 0, 85)
        Palette(110) = Color.FromArgb(255, 119, 0, 51)
        Palette(111) = Color.FromArgb(255, 119, 0, 17)
        Palette(112) = Color.FromArgb(255, 119, 0, 0)
        Palette(113) = Color.FromArgb(255, 119, 17, 0)
        Palette(114) = Color.FromArgb(255, 119, 51, 0)
        Palette(115) = Color.FromArgb(255, 119, 85, 0)
        Palette(116) = Color.FromArgb(255, 119, 119, 0)
        Palette(117) = Color.FromArgb(255, 85, 119, 0)
        Palette(118) = Color.FromArgb(255, 51, 119, 0)
        Palette(119) = Color.FromArgb(255, 17, 119, 0)
        Palette(120) = Color.FromArgb(255, 0, 119, 0)
        Palette(121) = Color.FromArgb(255, 0, 119, 17)
        Palette(122) = Color.FromArgb(255, 0, 119, 51)
        Palette(123) = Color.FromArgb(255, 0, 119, 85)
        Palette(124) = Color.FromArgb(255, 0, 119, 119)
        Palette(125) = Color.FromArgb(255, 0, 85, 119)
        Palette(126) = Color.FromArgb(255, 0, 51, 119)
        Palette(127) = Color.FromArgb(255, 0, 17, 119)
        Palette(128) = Color.FromArgb(255, 51, 51, 119)
        Palette(129) = Color.FromArgb(255, 68, 51, 119)
        Palette(130) = Color.FromArgb(255, 85, 51, 119)
        Palette(131) = Color.FromArgb(255, 102, 51, 119)
        Palette(132) = Color.FromArgb(255, 119, 51, 119)
        Palette(133) = Color.FromArgb(255, 119, 51, 102)
        Palette(134) = Color.FromArgb(255, 119, 51, 85)
        Palette(135) = Color.FromArgb(255, 119, 51, 68)
        Palette(136) = Color.FromArgb(255, 119, 51, 51)
        Palette(137) = Color.FromArgb(255, 119, 68, 51)
        Palette(138) = Color.FromArgb(255, 119, 85, 51)
        Palette(139) = Color.FromArgb(255, 119, 102, 51)
        Palette(140) = Color.FromArgb(255, 119, 119, 51)
        Palette(141) = Color.FromArgb(255, 102, 119, 51)
        Palette(142) = Color.FromArgb(255, 85, 119, 51)
        Palette(143) = Color.FromArgb(255, 68, 119, 51)

        Palette(144) = Color.FromArgb(255, 255, 0, 0)
        Palette(145) = Color.FromArgb(255, 248, 0, 0)
        Palette(146) = Color.FromArgb(255, 244, 0, 0)
        Palette(147) = Color.FromArgb(255, 240, 0, 0)
        Palette(148) = Color.FromArgb(255, 236, 0, 0)
        Palette(149) = Color.FromArgb(255, 232, 0, 0)
        Palette(150) = Color.FromArgb(255, 228, 0, 0)
        Palette(151) = Color.FromArgb(255, 224, 0, 0)
        Palette(152) = Color.FromArgb(255, 220, 0, 0)
        Palette(153) = Color.FromArgb(255, 216, 0, 0)
        Palette(154) = Color.FromArgb(255, 212, 0, 0)
        Palette(155) = Color.FromArgb(255, 208, 0, 0)
        Palette(156) = Color.FromArgb(255, 204, 0, 0)
        Palette(157) = Color.FromArgb(255, 200, 0, 0)
        Palette(158) = Color.FromArgb(255, 196, 0, 0)
        Palette(159) = Color.FromArgb(255, 192, 0, 0)
        Palette(160) = Color.FromArgb(255, 0, 0, 0)
        Palette(161) = Color.FromArgb(255, 0, 0, 0)
        Palette(162) = Color.FromArgb(255, 0, 0, 0)
        Palette(163) = Color.FromArgb(255, 0, 0, 0)
        Palette(164) = Color.FromArgb(255, 0, 0, 0)
        Palette(165) = Color.FromArgb(255, 0, 0, 0)
        Palette(166) = Color.FromArgb(255, 0, 0, 0)
        Palette(167) = Color.FromArgb(255, 0, 0, 0)
        Palette(168) = Color.FromArgb(255, 0, 0, 0)
        Palette(169) = Color.FromArgb(255, 0, 0, 0)
        Palette(170) = Color.FromArgb(255, 0, 0, 0)
        Palette(171) = Color.FromArgb(255, 0, 0, 0)
        Palette(172) = Color.FromArgb(255, 0, 0, 0)
        Palette(173) = Color.FromArgb(255, 0, 0, 0)
        Palette(174) = Color.FromArgb(255, 0, 0, 0)
        Palette(175) = Color.FromArgb(255, 0, 0, 0)
        Palette(176) = Color.FromArgb(255, 0, 0, 0)
        Palette(177) = Color.FromArgb(255, 4, 4, 4)
        Palette(178) = Color.FromArgb(255, 8, 8, 8)
        Palette(179) = Color.FromArgb(255, 12, 12, 12)
        Palette(180) = Color.FromArgb(255, 16, 16, 16)
        Palette(181) = Color.FromArgb(255, 20, 20, 20)
        Palette(182) = Color.FromArgb(255, 24, 24, 24)
        Palette(183) = Color.FromArgb(255, 28, 28, 28)
        Palette(184) = Color.FromArgb(255, 32, 32, 32)
        Palette(185) = Color.FromArgb(255, 36, 36, 36)
        Palette(186) = Color.FromArgb(255, 40, 40, 40)
        Palette(187) = Color.FromArgb(255, 44, 44, 44)
        Palette(188) = Color.FromArgb(255, 48, 48, 48)
        Palette(189) = Color.FromArgb(255, 52, 52, 52)
        Palette(190) = Color.FromArgb(255, 56, 56, 56)
        Palette(191) = Color.FromArgb(255, 60, 60, 60)
        Palette(192) = Color.FromArgb(255, 64, 64, 64)
        Palette(193) = Color.FromArgb(255, 68, 68, 68)
        Palette(194) = Color.FromArgb(255, 72, 72, 72)
        Palette(195) = Color.FromArgb(255, 76, 76, 76)
        Palette(196) = Color.FromArgb(255, 80, 80, 80)
        Palette(197) = Color.FromArgb(255, 84, 84, 84)
        Palette(198) = Color.FromArgb(255, 88, 88, 88)
        Palette(199) = Color.FromArgb(255, 92, 92, 92)
        Palette(200) = Color.FromArgb(255, 96, 96, 96)
        Palette(201) = Color.FromArgb(255, 100, 100, 100)
        Palette(202) = Color.FromArgb(255, 104, 104, 104)
        Palette(203) = Color.FromArgb(255, 108, 108, 108)
        Palette(204) = Color.FromArgb(255, 112, 112, 112)
        Palette(205) = Color.FromArgb(255, 116, 116, 116)
        Palette(206) = Color.FromArgb(255, 120, 120, 120)
        Palette(207) = Color.FromArgb(255, 124, 124, 124)
        Palette(208) = Color.FromArgb(255, 128, 128, 128)
        Palette(209) = Color.FromArgb(255, 132, 132, 132)
        Palette(210) = Color.FromArgb(255, 136, 136, 136)
        Palette(211) = Color.FromArgb(255, 140, 140, 140)
        Palette(212) = Color.FromArgb(255, 144, 144, 144)
        Palette(213) = Color.FromArgb(255, 148, 148, 148)
        Palette(214) = Color.FromArgb(255, 152, 152, 152)
        Palette(215) = Color.FromArgb(255, 156, 156, 156)
        Palette(216) = Color.FromArgb(255, 160, 160, 160)
        Palette(217) = Color.FromArgb(255, 164, 164, 164)
        Palette(218) = Color.FromArgb(255, 168, 168, 168)
        Palette(219) = Color.FromArgb(255, 172, 172, 172)
        Palette(220) = Color.FromArgb(255, 176, 176, 176)
        Palette(221) = Color.FromArgb(255, 180, 180, 180)
        Palette(222) = Color.FromArgb(255, 184, 184, 184)
        Palette(223) = Color.FromArgb(255, 188, 188, 188)
        Palette(224) = Color.FromArgb(255, 192, 192, 192)
        Palette(225) = Color.FromArgb(255, 196, 196, 196)
        Palette(226) = Color.FromArgb(255, 200, 200, 200)
        Palette(227) = Color.FromArgb(255, 204, 204, 204)
        Palette(228) = Color.FromArgb(255, 208, 208, 208)
        Palette(229) = Color.FromArgb(255, 212, 212, 212)
        Palette(230) = Color.FromArgb(255, 216, 216, 216)
        Palette(231) = Color.FromArgb(255, 220, 220, 220)
        Palette(232) = Color.FromArgb(255, 224, 224, 224)
        Palette(233) = Color.FromArgb(255, 228, 228, 228)
        Palette(234) = Color.FromArgb(255, 232, 232, 232)
        Palette(235) = Color.FromArgb(255, 236, 236, 236)
        Palette(236) = Color.FromArgb(255, 240, 240, 240)
        Palette(237) = Color.FromArgb(255, 244, 244, 244)
        Palette(238) = Color.FromArgb(255, 248, 248, 248)
        Palette(239) = Color.FromArgb(255, 252, 252, 252)
        Palette(240) = Color.FromArgb(255, 255, 255, 255)
        Palette(241) = Color.FromArgb(255, 255, 255, 255)
        Palette(242) = Color.FromArgb(255, 255, 255, 255)
        Palette(243) = Color.FromArgb(255, 255, 255, 255)
        Palette(244) = Color.FromArgb(255, 255, 255, 255)
        Palette(245) = Color.FromArgb(255, 255, 255, 255)
        Palette(246) = Color.FromArgb(255, 255, 255, 255)
        Palette(247) = Color.FromArgb(255, 255, 255, 255)
        Palette(248) = Color.FromArgb(255, 255, 255, 255)
        Palette(249) = Color.FromArgb(255, 255, 255, 255)
        Palette(250) = Color.FromArgb(255, 255, 255, 255)
        Palette(251) = Color.FromArgb(255, 255, 255, 255)
        Palette(252) = Color.FromArgb(255, 255, 255, 255)
        Palette(253) = Color.FromArgb(255, 255, 255, 255)
        Palette(254) = Color.FromArgb(255, 255, 255, 255)
        Palette(255) = Color.FromArgb(255, 255, 255, 255)

        ' Color is a value type, so later changes to one palette do not touch the others.
        For i = 0 To 255
            Palette1(i) = Palette(i)
            Palette2(i) = Palette(i)
            Palette3(i) = Palette(i)
            Palette4(i) = Palette(i)
            Palette5(i) = Palette(i)
        Next

    End Sub


    ''' <summary>
    ''' ComTimer is paused during the exchange so that TimerTick does not take the instrument's
    ''' reply bytes as commands.
    ''' </summary>
    Private Sub SpeedMinus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SpeedMinus.Click
        Me.Cursor = Cursors.WaitCursor
        ComTimer.Stop()
        ReduceSpeed()
        ComTimer.Start()
        Me.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Lowers the baud rate one step. The port rate relates to a divisor by rate = 12500000 /
    ''' (Scale + 1), the same as 100000000 / ((Scale + 1) × 8), and Scale is recovered from the
    ''' current rate by the inverse. Larger divisors take larger steps: from 250000 baud, Scale is
    ''' 49 and grows by 1 to 50, giving 245098 baud; from 100000 baud, Scale 124 grows by 30 to 154,
    ''' giving 80645 baud.
    ''' </summary>
    Private Sub ReduceSpeed()

        Dim Scale As Integer = 12500000 / frmMain.SerialPort1.BaudRate - 1

        If Scale > 100 Then
            Scale += 30
        ElseIf Scale > 75 Then
            Scale += 20
        ElseIf Scale > 50 Then
            Scale += 10
        Else
            Scale += 1
        End If
        ' Clamped because the divisor travels as a single byte.
        If Scale > 255 Then Scale = 255
        SendByte(&H3B)
        If WaitForBytesWithTimeout(1, 1000) = False Then
            ' If the instrument does not reply, it has not changed its rate, so the port keeps it.
            Exit Sub
        Else
            frmMain.SerialPort1.ReadExisting()
            ' Scale goes through SendByte's Byte parameter, so it must stay within 0 to 255.
            SendByte(Scale)
        End If
        ' If the divisor is not acknowledged, the port is set to a divisor 5 above the one sent, a
        ' slower rate than requested, without a further handshake.
        If WaitForBytesWithTimeout(1, 1000) = False Then
            Scale += 5
            frmMain.SerialPort1.BaudRate = 100000000 / ((Scale + 1) * 8)
            Exit Sub
        Else
            frmMain.SerialPort1.ReadExisting()
            ' Acknowledged: the port switches to the new rate, anything received during the switch
            ' is drained, and 0x4B is sent at the new rate.
            frmMain.SerialPort1.BaudRate = 100000000 / ((Scale + 1) * 8)
            frmMain.SerialPort1.BaseStream.Flush()
            If frmMain.SerialPort1.BytesToRead > 0 Then frmMain.SerialPort1.ReadExisting()
            SendByte(&H4B)
        End If
        ' ReadFrameTest must see a full frame at the new rate; success is acknowledged with
        ' another 0x4B and shown in AutoMax.
        If ReadFrameTest() = True Then
            SendByte(&H4B)
            AutoMax.Text = Math.Floor(frmMain.SerialPort1.BaudRate / 1000).ToString & "kb/s"
            ToolStrip1.Refresh()
            Exit Sub
        Else
            ' A failed test leaves the port 5 divisor steps slower than the rate tried.
            Scale += 5
            frmMain.SerialPort1.BaudRate = 100000000 / ((Scale + 1) * 8)
            Exit Sub
        End If

    End Sub

    Private Sub SpeedPlus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SpeedPlus.Click
        Me.Cursor = Cursors.WaitCursor
        ComTimer.Stop()
        IncreaseSpeed()
        ComTimer.Start()
        Me.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Works like ReduceSpeed but shrinks the divisor by the same step sizes; for example, from
    ''' 100000 baud Scale 124 drops by 30 to 94, giving 131579 baud. It uses the same exchange of
    ''' 0x3B, divisor, 0x4B and test frame, but updates AutoMax as soon as the port switches and
    ''' again if the test fails.
    ''' </summary>
    Private Sub IncreaseSpeed()

        Dim Scale As Integer = 12500000 / frmMain.SerialPort1.BaudRate - 1

        If Scale > 100 Then
            Scale -= 30
        ElseIf Scale > 75 Then
            Scale -= 20
        ElseIf Scale > 50 Then
            Scale -= 10
        Else
            Scale -= 1
        End If
        SendByte(&H3B)
        If WaitForBytesWithTimeout(1, 1000) = False Then
            Exit Sub
        Else
            frmMain.SerialPort1.ReadExisting()
            SendByte(Scale)
        End If
        If WaitForBytesWithTimeout(1, 1000) = False Then
            ' No acknowledgement: fall back to a divisor 5 steps slower than the value sent.
            Scale += 5
            frmMain.SerialPort1.BaudRate = 100000000 / ((Scale + 1) * 8)
            Exit Sub
        Else
            frmMain.SerialPort1.ReadExisting()
            frmMain.SerialPort1.BaudRate = 100000000 / ((Scale + 1) * 8)
            frmMain.SerialPort1.BaseStream.Flush()
            If frmMain.SerialPort1.BytesToRead > 0 Then frmMain.SerialPort1.ReadExisting()
            AutoMax.Text = Math.Floor(frmMain.SerialPort1.BaudRate / 1000).ToString & "kb/s"
            ToolStrip1.Refresh()
            SendByte(&H4B)
        End If


        If ReadFrameTest() = True Then
            SendByte(&H4B)
            Exit Sub
        Else
            ' The test frame failed: back off 5 steps from the divisor tried and show the
            ' resulting rate.
            Scale += 5
            frmMain.SerialPort1.BaudRate = 100000000 / ((Scale + 1) * 8)
            AutoMax.Text = Math.Floor(frmMain.SerialPort1.BaudRate / 1000).ToString & "kb/s"
            ToolStrip1.Refresh()
            Exit Sub
        End If


    End Sub


    ''' <summary>
    ''' Closing runs frmVirtualScreen_Close, which ends the session and hands the port back to
    ''' frmMain.
    ''' </summary>
    Private Sub ExitBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitBtn.Click
        Me.Close()
    End Sub
End Class
