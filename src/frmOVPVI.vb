' Implements a remote-control window for an instrument over the serial port owned by frmMain,
' showing the instrument's 240x320 screen and sending it button, key and touch commands. On load
' it pauses frmMain's connection thread, performs a handshake, and starts ComTimer. Each timer
' tick reads one command byte and dispatches on it: run-length encoded screen frames are decoded
' through one of the colour palettes into a 24-bit BMP held in BitmapStream and shown in
' PictureBox1; other commands load palettes or save a file. Clicks, keys and buttons each send
' single command bytes through SendByte, and any write failure sets COMErrorFlag so the form
' closes on the next tick.
Imports System.IO

Partial Public Class frmOVPVI
    ''' <summary>
    ''' Selects the palette ReadFrame decodes with: 0 uses Palette, 1 uses Palette1, 2 uses
    ''' Palette2. The 'H' and 'I' commands set it and nothing resets it, so later 'F' and 'G' frames
    ''' keep the last palette chosen.
    ''' </summary>
    Public ActivePalette As Integer = 0
    ''' <summary>
    ''' Bitmap shown in PictureBox1 until the first frame arrives, and again after reconnecting.
    ''' ReadFrame never disposes it, so it stays usable for reuse.
    ''' </summary>
    Public image As New Bitmap(240, 320, Imaging.PixelFormat.Format24bppRgb)
    ''' <summary>
    ''' Fixed default palette filled by BuildPalette. Arrays declared with 256 have 257 entries (0
    ''' to 256); colour indexes from the instrument are single bytes, so only 0 to 255 are read.
    ''' </summary>
    Dim Palette(256) As Color
    ''' <summary>
    ''' Palettes 1 to 5 are filled from the instrument by LoadPalette when a 'P','A','L' command
    ''' arrives; until then every entry is the default Color value.
    ''' </summary>
    Dim Palette1(256) As Color
    Dim Palette2(256) As Color
    Dim Palette3(256) As Color
    Dim Palette4(256) As Color
    Dim Palette5(256) As Color
    Dim CurrentScreen As Integer
    ''' <summary>
    ''' Set by SendByte or TimerTick when the port cannot be used; TimerTick then closes the form,
    ''' and the closing handler skips sending the disconnect byte.
    ''' </summary>
    Dim COMErrorFlag As Boolean = False

    ''' <summary>
    ''' Start time of the wait for frame data, used to show the transfer time in Label1.
    ''' </summary>
    Dim MasterTimer As DateTime
    ''' <summary>
    ''' Only its length (230454 bytes) is used, as the upper bound on an incoming frame size. That
    ''' equals a 54-byte header plus 240 x 320 pixels x 3 bytes.
    ''' </summary>
    Dim Bitmap(230453) As Byte

    ''' <summary>
    ''' Model and Version are filled during the load handshake.
    ''' </summary>
    Dim Model As Integer
    Dim Version As Integer

    ''' <summary>
    ''' True only while ReadFrame handles a 'G', 'H' or 'I' frame, which carries a marker byte and a
    ''' 16-bit checksum before the frame size.
    ''' </summary>
    Dim UsingErrorCheck As Boolean = False

    ''' <summary>
    ''' Holds a complete BMP file: BuildBitmapHeader writes the header once, and each ReadFrame
    ''' overwrites pixel bytes in place before decoding the stream into an Image.
    ''' </summary>
    Dim BitmapStream As New MemoryStream()

    ''' <summary>
    ''' Tracks the compact layout toggled by right-clicking the screen image.
    ''' </summary>
    Dim Minimized As Boolean = False

    Public Const SCREEN_SCAN As Integer = 0
    Public Const SCREEN_EVENT As Integer = 1
    Public Const SCREEN_FILE As Integer = 2
    Public Const SCREEN_LTS As Integer = 3

    ''' <summary>
    ''' Window message and hit-test result codes used by WndProc to let the borderless form be
    ''' dragged.
    ''' </summary>
    Private Const WM_NCHITTEST As Integer = &H84
    Private Const HTCLIENT As Integer = 1
    Private Const HTCAPTION As Integer = 2

    ''' <summary>
    ''' Makes every part of the client area that is not a button act like a title bar, so the
    ''' borderless form can be dragged. The rectangles here must match the ones in FormClick; a
    ''' region left out here will move the window instead of raising a click.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        If m.Msg = WM_NCHITTEST Then
            ' Test where the cursor is
            Dim MousePos As Point

            ' The hit-test message packs screen coordinates into LParam: X in the low 16 bits, Y
            ' in the high 16 bits.
            MousePos.X = (m.LParam.ToInt32) And 65535
            MousePos.Y = m.LParam.ToInt32 >> 16

            ' Converts from screen to form coordinates so the same rectangles used by FormClick
            ' apply.
            MousePos = Me.PointToClient(MousePos)

            ' If on our client area, allow this message to process normally
            ' We will use this to figure out which part of the form was clicked
            MyBase.WndProc(m)

            ' East Arrow
            If MousePos.X > 246 And MousePos.X < 322 And MousePos.Y > 356 And MousePos.Y < 393 Then Exit Sub
            ' West Arrow
            If MousePos.X > 30 And MousePos.X < 107 And MousePos.Y > 355 And MousePos.Y < 393 Then Exit Sub
            ' North Arrow
            If MousePos.X > 269 And MousePos.X < 346 And MousePos.Y > 420 And MousePos.Y < 457 Then Exit Sub
            ' South Arrow
            If MousePos.X > 7 And MousePos.X < 83 And MousePos.Y > 419 And MousePos.Y < 456 Then Exit Sub
            ' Shutdown Button
            If MousePos.X > 247 And MousePos.X < 322 And MousePos.Y > 485 And MousePos.Y < 522 Then Exit Sub
            ' Enter Button
            If MousePos.X > 30 And MousePos.X < 106 And MousePos.Y > 485 And MousePos.Y < 522 Then Exit Sub
            ' Funtion Button
            If MousePos.X > 140 And MousePos.X < 213 And MousePos.Y > 404 And MousePos.Y < 478 Then Exit Sub
            ' Up Button
            If MousePos.X > 134 And MousePos.X < 220 And MousePos.Y > 361 And MousePos.Y < 396 Then Exit Sub
            ' Down Button
            If MousePos.X > 133 And MousePos.X < 220 And MousePos.Y > 483 And MousePos.Y < 520 Then Exit Sub
            ' Left and Right Buttons
            If MousePos.X > 96 And MousePos.X < 132 And MousePos.Y > 397 And MousePos.Y < 484 Then Exit Sub
            ' A and B Buttons
            If MousePos.X > 221 And MousePos.X < 258 And MousePos.Y > 397 And MousePos.Y < 484 Then Exit Sub
            ' Brand text
            If MousePos.X > 208 And MousePos.Y > 543 Then Exit Sub

            ' If not on our client area then this is where you check which part of the form was clicked
            ' Anywhere else on the client area is treated as the caption so the form can be dragged

            If m.Result = CType(HTCLIENT, IntPtr) Then
                ' Only a plain client-area result is changed; border and other results returned by
                ' the base handler are left alone.
                m.Result = CType(HTCAPTION, IntPtr)
            End If
        Else
            ' Pass along to the base object
            MyBase.WndProc(m)
        End If

    End Sub


    ' ___________________________________________ FORM CONTROLS ______________________________________________

    Private Sub frmVirtualScreen_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The main form stays disabled for as long as this window is open; the closing handler
        ' enables it again.
        frmMain.Enabled = False

        ' The main form's connection thread is suspended below so that only this form reads the
        ' shared serial port; the closing handler resumes it.
        PictureBox1.Image = image

        ' The palette and the BMP header must exist before the timer can deliver the first frame
        ' to ReadFrame.
        BuildPalette()
        BuildBitmapHeader()

        ' TimerTick polls the port on the UI thread; every read and wait in this form therefore
        ' blocks the window while it runs.
        ComTimer.Start()

        ' Show the current connection baud rate in the stats
        AutoMax.Text = System.Math.Floor(frmMain.SerialPort1.BaudRate / 1000).ToString + "kb/s"

        ' Suspend Controller Activity
        frmMain.ConnectionManagerThread.Suspend()

        ' Connect to the instrument
        SendByte(3)
        ' Handshake: byte 3 must get a one-byte reply within one second, or the form closes. The
        ' reply is then discarded.
        If WaitForBytesWithTimeout(1, 1000) = False Then
            Me.Close()
            Exit Sub
        End If
        ' Clears the reply so the next command's reply starts at the head of the buffer.
        frmMain.SerialPort1.ReadExisting()

        ' Find out what insturment model this is
        SendByte(203)
        ' Waits for three reply bytes, but four are read below; the fourth read blocks until that
        ' byte arrives.
        If WaitForBytesWithTimeout(3, 1000) = False Then
            Me.Close()
            Exit Sub
        End If

        ' Get Model returned in bytes 1 and 2
        Model = frmMain.SerialPort1.ReadByte()
        ' The second read replaces the first, so Model keeps only the second reply byte.
        Model = frmMain.SerialPort1.ReadByte()

        ' Get version returned in bytes 3 and 4
        Version = frmMain.SerialPort1.ReadByte()
        ' Version is big-endian: reply bytes 0x01 then 0x02 give (1 << 8) Or 2 = 258.
        Version = Version << 8
        Version = Version Or frmMain.SerialPort1.ReadByte()
        ' Discards any extra reply bytes so they are not taken as a command by TimerTick.
        If frmMain.SerialPort1.BytesToRead > 0 Then frmMain.SerialPort1.ReadExisting()

        ' Start the remote control
        SendByte(30)
    End Sub

    ''' <summary>
    ''' Runs on every close, including closes from errors, Shutdown, and the Exit button. The
    ''' disconnect byte is only sent if the port still worked.
    ''' </summary>
    Private Sub frmVirtualScreen_Close(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If COMErrorFlag = False Then
            ' Disconnect from instrument
            SendByte(4)
        End If

        ' Gives control of the port back to the main form: the form is re-enabled and its
        ' connection thread resumed.
        frmMain.Enabled = True

        ' Resume Controller Activity
        frmMain.ConnectionManagerThread.Resume()
    End Sub

    ''' <summary>
    ''' Reads one command byte per tick and dispatches on it. 'F' is a frame without a checksum. 'G'
    ''' is a frame with a checksum using the current palette. 'H' and 'I' first switch to palette 1
    ''' or 2. 'D' saves a file. 'P' is followed by 'A','L' and a palette number. Any other byte
    ''' makes it drop all pending input so that the next command starts clean.
    ''' </summary>
    Private Sub TimerTick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComTimer.Tick
        Dim ScreenType As Integer : Dim ColorFlag As Boolean = False
        ' The close is deferred to the tick after the error, so the error path in SendByte and
        ' this check both end in the same closing handler.
        If COMErrorFlag = True Then Me.Close() : Exit Sub ' If there is a communications error close this form
        Try ' Make sure the com port is open
            ' BytesToRead throws when the port is closed, which the Catch treats as a
            ' communication error. A backlog over 100000 bytes is thrown away rather than parsed.
            If frmMain.SerialPort1.BytesToRead = 0 Then Exit Sub
            If frmMain.SerialPort1.BytesToRead > 100000 Then frmMain.SerialPort1.ReadExisting() : Exit Sub
        Catch ex As Exception ' If for some reason we can't read the port throw a flag
            COMErrorFlag = True
            Me.Close()
            Exit Sub
        End Try
        ' This ReadByte is outside the Try, so a port failure here is not caught by it.
        ScreenType = frmMain.SerialPort1.ReadByte ' Get a byte from the com port
        ' The cursor is set to busy because ReadFrame can block the UI thread while it waits for
        ' the frame data.
        If ScreenType = 70 Then ' We have read the ascii F
            UsingErrorCheck = False
            Me.Cursor = Cursors.WaitCursor
            ReadFrame()
            Me.Cursor = Cursors.Arrow
        ElseIf ScreenType = 71 Then ' We have read the ascii G
            ' UsingErrorCheck is cleared again after the frame so the next 'F' frame is read
            ' without the checksum header.
            UsingErrorCheck = True
            Me.Cursor = Cursors.WaitCursor
            ReadFrame()
            Me.Cursor = Cursors.Arrow
            UsingErrorCheck = False
        ElseIf ScreenType = 72 Then ' We have read the ascii H
            ' The palette chosen here stays active for later frames until another 'H' or 'I'
            ' changes it.
            ActivePalette = 1
            UsingErrorCheck = True
            Me.Cursor = Cursors.WaitCursor
            ReadFrame()
            Me.Cursor = Cursors.Arrow
            UsingErrorCheck = False
        ElseIf ScreenType = 73 Then ' We have read the ascii I
            ActivePalette = 2
            UsingErrorCheck = True
            Me.Cursor = Cursors.WaitCursor
            ReadFrame()
            Me.Cursor = Cursors.Arrow
            UsingErrorCheck = False
        ElseIf ScreenType = 68 Then ' We have read the ascii D
            ' CALL READ FILE SUB
            ReadFile()
        ElseIf ScreenType = 80 Then ' We have read the ascii P
            ' The sequence 'P','A','L' must arrive in order; if the second or third byte does not
            ' match, the tick ends and the bytes already read are lost.
            ScreenType = frmMain.SerialPort1.ReadByte()
            If ScreenType <> 65 Then Exit Sub
            ScreenType = frmMain.SerialPort1.ReadByte()
            If ScreenType <> 76 Then Exit Sub
            ScreenType = frmMain.SerialPort1.ReadByte()

            ' Each palette number gets its own acknowledgement byte after its 768 colour bytes are
            ' read. A number outside 1 to 5 is read but neither loaded nor acknowledged.
            If ScreenType = 1 Then
                LoadPalette(1)
                SendByte(31)
            End If
            If ScreenType = 2 Then
                LoadPalette(2)
                SendByte(32)
            End If
            If ScreenType = 3 Then
                LoadPalette(3)
                SendByte(33)
            End If
            If ScreenType = 4 Then
                LoadPalette(4)
                SendByte(34)
            End If
            If ScreenType = 5 Then
                LoadPalette(5)
                SendByte(200)
            End If
        Else
            ' Unknown command bytes drop whatever is buffered so that the stream can resync at the
            ' next command.
            frmMain.SerialPort1.ReadExisting()
        End If
    End Sub

    Private Function ReadFrameTest() As Boolean
        Dim LocalTimer As DateTime
        Dim ScreenSize As Integer
        LocalTimer = Now.AddSeconds(3)
        While frmMain.SerialPort1.BytesToRead < 6
            If Now > LocalTimer Then Return False
        End While
        If frmMain.SerialPort1.ReadByte() = Asc("G") Then
            frmMain.SerialPort1.ReadByte()
            frmMain.SerialPort1.ReadByte()
            frmMain.SerialPort1.ReadByte()
        End If
        ScreenSize = frmMain.SerialPort1.ReadByte()
        ScreenSize = ScreenSize << 8
        ScreenSize = ScreenSize Or frmMain.SerialPort1.ReadByte()
        ScreenSize = ScreenSize << 8
        ScreenSize = ScreenSize Or frmMain.SerialPort1.ReadByte()
        ScreenSize = ScreenSize << 8
        ScreenSize = ScreenSize Or frmMain.SerialPort1.ReadByte()
        LocalTimer = Now.AddSeconds(2)
        While frmMain.SerialPort1.BytesToRead < ScreenSize
            If Now > LocalTimer Then Return False
        End While
        frmMain.SerialPort1.BaseStream.Flush()
        frmMain.SerialPort1.ReadExisting()
        Return True
    End Function

    ''' <summary>
    ''' Reads one frame: an optional marker and checksum, a 32-bit size, then that many bytes of
    ''' (run, colour index) pairs. The pairs are expanded into BitmapStream, which is decoded and
    ''' shown. Each failure (bad marker, bad size, stalled transfer, checksum mismatch) sends byte
    ''' 200 and leaves the previous picture in place.
    ''' </summary>
    Private Sub ReadFrame()
        Dim Data() As Byte
        Dim DataCount As Integer = 0

        Dim ImageCount As Integer
        Dim Run As Integer = 0

        ' Error Check Values
        Dim InBufferCount2 As Integer = 0
        Dim RunningChecksum As Integer = 0
        Dim RecievedChecksum As Integer = 0
        Dim FrameSize As Integer = 0

        ' Get the error checksum and Framesize if we are using error correction
        If UsingErrorCheck = True Then
            ' Frames with error checking start with a 255 marker, then a big-endian 16-bit
            ' checksum.
            If frmMain.SerialPort1.ReadByte() <> 255 Then SendByte(200) : Exit Sub
            RecievedChecksum = frmMain.SerialPort1.ReadByte()
            RecievedChecksum = RecievedChecksum << 8
            RecievedChecksum = RecievedChecksum Or frmMain.SerialPort1.ReadByte()
        End If

        ' Get the framesize
        FrameSize = frmMain.SerialPort1.ReadByte()
        ' Big-endian 32-bit size: bytes 00 00 12 34 give 0x1234 = 4660 data bytes.
        FrameSize = FrameSize << 8
        FrameSize = FrameSize Or frmMain.SerialPort1.ReadByte()
        FrameSize = FrameSize << 8
        FrameSize = FrameSize Or frmMain.SerialPort1.ReadByte()
        FrameSize = FrameSize << 8
        FrameSize = FrameSize Or frmMain.SerialPort1.ReadByte()

        ' A compressed frame is never larger than the uncompressed screen bitmap
        If FrameSize < 0 OrElse FrameSize > Bitmap.Length Then
            ' A size that is negative (top bit set) or larger than a whole uncompressed bitmap is
            ' rejected before any buffer is allocated.
            SendByte(200)
            Exit Sub
        End If

        ' Allocates FrameSize + 1 bytes; the last byte is beyond the received data.
        ReDim Data(FrameSize)

        Dim TimeoutTimer As DateTime = Now.AddMilliseconds(500)
        MasterTimer = Now
        ' The 500 ms timeout restarts whenever the buffered count grows, so a slow but steady
        ' transfer completes and only a stall of more than half a second aborts the frame.
        While frmMain.SerialPort1.BytesToRead < FrameSize
            If frmMain.SerialPort1.BytesToRead > InBufferCount2 Then
                InBufferCount2 = frmMain.SerialPort1.BytesToRead
                TimeoutTimer = Now.AddMilliseconds(500)
            Else
                If Now > TimeoutTimer Then
                    SendByte(200)
                    Exit Sub
                End If
            End If
        End While
        Dim TestTime As TimeSpan = Now.Subtract(MasterTimer)
        ' Shows the wait time and the port speed, for example "420ms @ 115kb/s" at 115200 baud.
        Label1.Text = Math.Floor(TestTime.TotalMilliseconds).ToString & "ms @ " & Math.Floor(frmMain.SerialPort1.BaudRate / 1000).ToString & "kb/s"


        ' The checksum and decoding below read Data directly, so this call must leave the first
        ' FrameSize bytes of the frame in it.
        frmMain.ReadSerialPortFully(Data, FrameSize)

        If UsingErrorCheck = True Then
            Dim I As Integer = 0
            ' The checksum is the plain byte sum modulo 65536: bytes 200, 100, 50 sum to 350 =
            ' 0x015E, which must match received checksum bytes 0x01, 0x5E.
            For I = 0 To FrameSize - 1
                RunningChecksum = RunningChecksum + Data(I)
            Next
            RunningChecksum = RunningChecksum Mod 65536
            If RunningChecksum <> RecievedChecksum Then
                SendByte(200)
                Exit Sub
            End If
        End If

        ' Pixels are written from the last byte of the BMP backward toward the header, which fills
        ' offsets 54 to 230453.
        ImageCount = 230453
        ' Stops when the pairs run out or the pixel area is full, so an over-long frame cannot
        ' write into the header. A short frame leaves the previous frame's pixels in the bytes it
        ' does not reach.
        While DataCount < FrameSize AndAlso ImageCount >= 54
            ' Each pair is a run length then a palette index; a run of 0 consumes the pair but
            ' draws nothing.
            Run = Data(DataCount)
            DataCount = DataCount + 1
            Dim ColorIndex As Integer = Data(DataCount)
            DataCount = DataCount + 1
            Dim I As Integer
            ' For a pair (3, 7) the first pixel goes to offsets 230453, 230452 and 230451, the
            ' second to 230450–230448, the third to 230447–230445. ImageCount then ends at 230444.
            For I = 1 To Run
                If ActivePalette = 0 Then
                    BitmapStream.Seek(ImageCount, SeekOrigin.Begin)
                    ' Red goes to the highest offset and blue to the lowest, which gives the blue,
                    ' green, red byte order of 24-bit BMP pixels in the stream.
                    BitmapStream.WriteByte((Palette(ColorIndex).ToArgb >> 16) And &HFF)
                    BitmapStream.Seek(ImageCount - 1, SeekOrigin.Begin)
                    BitmapStream.WriteByte((Palette(ColorIndex).ToArgb >> 8) And &HFF)
                    BitmapStream.Seek(ImageCount - 2, SeekOrigin.Begin)
                    BitmapStream.WriteByte(Palette(ColorIndex).ToArgb And &HFF)
                ElseIf ActivePalette = 1 Then
                    BitmapStream.Seek(ImageCount, SeekOrigin.Begin)
                    BitmapStream.WriteByte((Palette1(ColorIndex).ToArgb >> 16) And &HFF)
                    BitmapStream.Seek(ImageCount - 1, SeekOrigin.Begin)
                    BitmapStream.WriteByte((Palette1(ColorIndex).ToArgb >> 8) And &HFF)
                    BitmapStream.Seek(ImageCount - 2, SeekOrigin.Begin)
                    BitmapStream.WriteByte(Palette1(ColorIndex).ToArgb And &HFF)
                ElseIf ActivePalette = 2 Then
                    BitmapStream.Seek(ImageCount, SeekOrigin.Begin)
                    BitmapStream.WriteByte((Palette2(ColorIndex).ToArgb >> 16) And &HFF)
                    BitmapStream.Seek(ImageCount - 1, SeekOrigin.Begin)
                    BitmapStream.WriteByte((Palette2(ColorIndex).ToArgb >> 8) And &HFF)
                    BitmapStream.Seek(ImageCount - 2, SeekOrigin.Begin)
                    BitmapStream.WriteByte(Palette2(ColorIndex).ToArgb And &HFF)
                End If
                ' Moves back one 3-byte pixel.
                ImageCount = ImageCount - 3
                ' Ends the run as soon as the pixel area is full, even in the middle of a run.
                If ImageCount < 54 Then Exit For
            Next
        End While

        ' The displayed image is kept so it can be disposed once the new one is in place.
        Dim OldImage As System.Drawing.Image = PictureBox1.Image
        BitmapStream.Seek(0, SeekOrigin.Begin)
        ' Decodes the whole BMP in the stream; the stream is rewound first because the pixel
        ' writes leave its position near the header.
        PictureBox1.Image = Image.FromStream(BitmapStream)
        ' The shared image field is never disposed because DisconnectBtn_Click puts it back on
        ' screen.
        If OldImage IsNot Nothing AndAlso OldImage IsNot image Then OldImage.Dispose()
        ' Writing pixels backward reverses their order. In BMP's bottom-up row order this leaves
        ' the rows in place but mirrors each row, which this horizontal flip undoes.
        PictureBox1.Image.RotateFlip(RotateFlipType.RotateNoneFlipX)
    End Sub

    ''' <summary>
    ''' Saves a block sent with the 'D' command to a fixed file. The block has a 16-bit size then a
    ''' 16-bit checksum, the reverse of ReadFrame's order. The file is created, and any existing
    ''' file truncated, before anything is read. It is only filled if the whole block arrives and
    ''' the checksum matches.
    ''' </summary>
    Private Sub ReadFile()
        Dim Data() As Byte
        Dim RecievedChecksum As Integer
        Dim RunningChecksum As Integer = 0

        Dim TimeoutTime As Integer = 0
        ' FileMode.Create creates or truncates the file, so a failed transfer still leaves it
        ' empty.
        Dim FSblock As New FileStream("C:\test.001", FileMode.Create)
        Try

        ' Big-endian 16-bit size, so one block holds at most 65535 bytes.
        Dim FrameSize As Integer = frmMain.SerialPort1.ReadByte()
        FrameSize = FrameSize << 8
        FrameSize = FrameSize Or frmMain.SerialPort1.ReadByte()

        ReDim Data(FrameSize)

        ' Here the checksum follows the size.
        RecievedChecksum = frmMain.SerialPort1.ReadByte()
        RecievedChecksum = RecievedChecksum << 8
        RecievedChecksum = RecievedChecksum Or frmMain.SerialPort1.ReadByte()

        Dim TimeoutTimer As DateTime = Now.AddMilliseconds(500)
        ' Same stall timeout as in ReadFrame: each growth of the buffer extends the deadline by
        ' 500 ms. No byte is sent on failure.
        While frmMain.SerialPort1.BytesToRead < FrameSize
            If frmMain.SerialPort1.BytesToRead > TimeoutTime Then
                TimeoutTime = frmMain.SerialPort1.BytesToRead
                TimeoutTimer = Now.AddMilliseconds(500)
            Else
                If Now > TimeoutTimer Then
                    FSblock.Close()
                    Exit Sub
                End If
            End If
        End While
        frmMain.ReadSerialPortFully(Data, FrameSize)

        Dim I As Integer = 0
        ' Byte sum modulo 65536, compared with the received value exactly as in ReadFrame.
        For I = 0 To FrameSize - 1
            RunningChecksum = RunningChecksum + Data(I)
        Next
        RunningChecksum = RunningChecksum Mod 65536
        If RunningChecksum <> RecievedChecksum Then
            FSblock.Close()
            Exit Sub
        End If

        ' Data holds FrameSize + 1 bytes; only the FrameSize bytes received are written.
        FSblock.Write(Data, 0, FrameSize)
        ' The Finally closes the stream again on every exit path, including the early returns
        ' above.
        FSblock.Close()
        Finally
            FSblock.Close()
        End Try
    End Sub


    ' __________________________________________ REMOTE CONTROL ____________________________________________

    ' Used to move the cursor on the remote instrument
    Private Sub ScreenClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseClick
        ' Get current cursor Postion
        Dim ScreenPoint As Point = PictureBox1.PointToClient(Cursor.Position)

        ' Left Button Clicked
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ' Clicks outside 0–320 horizontally or 0–240 vertically are ignored.
            If ScreenPoint.X < 0 Or ScreenPoint.X > 320 Then Exit Sub
            If ScreenPoint.Y < 0 Or ScreenPoint.Y > 240 Then Exit Sub

            ' Drops stale input so the single-byte replies waited for below belong to this
            ' command.
            frmMain.SerialPort1.BaseStream.Flush()
            If frmMain.SerialPort1.BytesToRead > 0 Then frmMain.SerialPort1.ReadExisting()

            ' Sends command 18, then X and Y as big-endian 16-bit values one byte at a time. Each
            ' byte is sent only after a one-byte reply, which is discarded; any missing reply
            ' within one second abandons the click.
            SendByte(18)

            If WaitForBytesWithTimeout(1, 1000) = False Then
                Exit Sub
            End If
            frmMain.SerialPort1.ReadExisting()
            ' X = 300 is 0x012C, so 1 is sent here and 44 next.
            SendByte(ScreenPoint.X >> 8)

            If WaitForBytesWithTimeout(1, 1000) = False Then
                Exit Sub
            End If
            frmMain.SerialPort1.ReadExisting()
            SendByte(ScreenPoint.X And &HFF)

            If WaitForBytesWithTimeout(1, 1000) = False Then
                Exit Sub
            End If
            frmMain.SerialPort1.ReadExisting()
            SendByte(ScreenPoint.Y >> 8)

            If WaitForBytesWithTimeout(1, 1000) = False Then
                Exit Sub
            End If
            frmMain.SerialPort1.ReadExisting()
            SendByte(ScreenPoint.Y And &HFF)

        Else ' Right Button Clicked
            ' Right-click toggles between the full window and a compact one showing only the
            ' screen image. The compact mode also hides the main form and shows a normal border.
            If Minimized = False Then
                Minimized = True
                ' In compact mode the image is moved to the origin; the full layout puts it back
                ' at (58, 23) in a 360x600 borderless window.
                Me.Size = New Size(240, 320)
                PictureBox1.Location = New Drawing.Point(0, 0)
                ToolStrip1.Visible = False
                PictureBox2.Visible = False
                frmMain.Visible = False
                FormBorderStyle = FormBorderStyle.FixedSingle
            Else
                ' Turning the border off again hands dragging back to WndProc.
                FormBorderStyle = FormBorderStyle.None
                Minimized = False
                Me.Size = New Drawing.Size(360, 600)
                PictureBox1.Location = New Point(58, 23)
                ToolStrip1.Visible = True
                PictureBox2.Visible = True
                frmMain.Visible = True
            End If

        End If
    End Sub

    ' Used to click the buttons arround the screen
    Private Sub FormClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
        ' Get current cursor Postion
        Dim ScreenPoint As Point = Me.PointToClient(Cursor.Position)

        ' East Arrow
        If ScreenPoint.X > 246 And ScreenPoint.X < 322 And ScreenPoint.Y > 356 And ScreenPoint.Y < 393 Then SendByte(249)
        ' West Arrow
        If ScreenPoint.X > 30 And ScreenPoint.X < 107 And ScreenPoint.Y > 355 And ScreenPoint.Y < 393 Then SendByte(250)
        ' North Arrow
        If ScreenPoint.X > 269 And ScreenPoint.X < 346 And ScreenPoint.Y > 420 And ScreenPoint.Y < 457 Then SendByte(251)
        ' South Arrow
        If ScreenPoint.X > 7 And ScreenPoint.X < 83 And ScreenPoint.Y > 419 And ScreenPoint.Y < 456 Then SendByte(252)
        ' Shutdown Button
        If ScreenPoint.X > 247 And ScreenPoint.X < 322 And ScreenPoint.Y > 485 And ScreenPoint.Y < 522 Then SendByte(254)
        ' Enter Button
        If ScreenPoint.X > 30 And ScreenPoint.X < 106 And ScreenPoint.Y > 485 And ScreenPoint.Y < 522 Then Shutdown()
        ' Funtion Button
        If ScreenPoint.X > 140 And ScreenPoint.X < 213 And ScreenPoint.Y > 404 And ScreenPoint.Y < 478 Then SendByte(248)
        ' Up Button
        If ScreenPoint.X > 134 And ScreenPoint.X < 220 And ScreenPoint.Y > 361 And ScreenPoint.Y < 396 Then SendByte(244)
        ' Down Button
        If ScreenPoint.X > 133 And ScreenPoint.X < 220 And ScreenPoint.Y > 483 And ScreenPoint.Y < 520 Then SendByte(245)
        ' Left and Right Buttons
        If ScreenPoint.X > 96 And ScreenPoint.X < 132 And ScreenPoint.Y > 397 And ScreenPoint.Y < 484 Then SendByte(246)
        ' A and B Buttons
        If ScreenPoint.X > 221 And ScreenPoint.X < 258 And ScreenPoint.Y > 397 And ScreenPoint.Y < 484 Then SendByte(247)
        ' Brand text
        If ScreenPoint.X > 208 And ScreenPoint.Y > 543 Then SendByte(206)
    End Sub

    ''' <summary>
    ''' Maps keys to the same command bytes FormClick sends: arrows to 246, 247, 244 and 245; Return
    ''' to 248; M, Space, Z and A to 252, 250, 249 and 251; S to 254. No key reaches the shutdown
    ''' confirmation.
    ''' </summary>
    Private Sub KeyHandler(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Dim KeyPressed As Keys = e.KeyCode

        If KeyPressed = Keys.Left Then
            SendByte(246)
        ElseIf KeyPressed = Keys.Right Then
            SendByte(247)
        ElseIf KeyPressed = Keys.Up Then
            SendByte(244)
        ElseIf KeyPressed = Keys.Down Then
            SendByte(245)
        ElseIf KeyPressed = Keys.Return Then
            SendByte(248)
        ElseIf KeyPressed = Keys.M Then
            SendByte(252)
        ElseIf KeyPressed = Keys.Space Then
            SendByte(250)
        ElseIf KeyPressed = Keys.Z Then
            SendByte(249)
        ElseIf KeyPressed = Keys.A Then
            SendByte(251)
        ElseIf KeyPressed = Keys.S Then
            SendByte(254)
        End If
    End Sub

    ''' <summary>
    ''' Sends byte 200, the same byte ReadFrame sends after a failed frame.
    ''' </summary>
    Private Sub ForceUpdateBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ForceUpdateBtn.Click
        SendByte(200)
    End Sub

    Private Sub DisconnectBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DisconnectBtn.Click
        ' The button text is the only record of the connection state, so it must be changed
        ' together with the bytes sent.
        If DisconnectBtn.Text = "Disconnect" Then
            SendByte(4)
            PictureBox1.Image = Nothing
            DisconnectBtn.Text = "Connect"
        Else
            ' Reconnecting sends 3 and then 200 at once, without waiting for a handshake reply as
            ' the load does; the placeholder image is shown until a frame arrives.
            SendByte(3)
            PictureBox1.Image = image
            DisconnectBtn.Text = "Disconnect"
            SendByte(200)
        End If
    End Sub

    ''' <summary>
    ''' Called from the FormClick region labelled Enter. The default button is No, so pressing Enter
    ''' on the dialog does not shut the instrument down.
    ''' </summary>
    Private Sub Shutdown()
        If MessageBox.Show("Once shut down the instrument CANNOT be restarted remotely. Are you sure you want to shut down the instrument?", "Confirm Shutdown", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
        Else
            Exit Sub
        End If
        ' Shutdown Remotely
        SendByte(1)
        ' Byte 1 must get a reply within one second before 255 is sent; without one the form stays
        ' open and nothing more is sent.
        If WaitForBytesWithTimeout(1, 1000) = False Then
            Exit Sub
        End If
        SendByte(255)
        ' Closing runs the closing handler, which also sends the disconnect byte 4 after the 255.
        Me.Close()
    End Sub

    ' ________________________________________ COMM SUPPORT _______________________________________________

    Private Sub SendByte(ByVal data As Byte)
        ' The array has two elements but only the first is written.
        Dim DataArray(1) As Byte
        DataArray(0) = data
        ' The flush pushes the byte out at once so the instrument sees each command without
        ' waiting for more data.
        Try
            frmMain.SerialPort1.Write(DataArray, 0, 1)
            frmMain.SerialPort1.BaseStream.Flush()
        Catch
            ' A failed write marks the port as broken; the closing handler then skips its own
            ' write, which would fail again.
            COMErrorFlag = True
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Busy-waits on the calling thread until at least the given number of bytes is buffered.
    ''' Returns True as soon as the count is reached, False once the timeout passes; it does not
    ''' read or remove any bytes.
    ''' </summary>
    Private Function WaitForBytesWithTimeout(ByVal bytes As Integer, ByVal msTimeout As Integer) As Boolean
        ' Build the timeout time
        Dim TimeoutTime As DateTime = Now.AddMilliseconds(msTimeout)

        ' The loop does not sleep or pump messages, so the window does not respond while waiting.
        While frmMain.SerialPort1.BytesToRead < bytes
            If Now > TimeoutTime Then Return False ' If you are past the timeout time then we are timing out
        End While

        Return True ' The bytes came before the timeout
    End Function

    ''' <summary>
    ''' Reads 256 red, green, blue triples (768 bytes) into the palette chosen by num, all fully
    ''' opaque. A num outside 1 to 5 still consumes all 768 bytes, which keeps the stream aligned.
    ''' </summary>
    Private Sub LoadPalette(ByVal num As Object)
        ' This sub gets the palette from the instrument

        Dim I As Integer
        Dim Red, Green, Blue As Integer
        ' Each ReadByte blocks until its byte arrives, so a short palette stalls the UI thread
        ' here.
        For I = 0 To 255
            Red = frmMain.SerialPort1.ReadByte()
            Green = frmMain.SerialPort1.ReadByte()
            Blue = frmMain.SerialPort1.ReadByte()

            ' num is an Object, so each comparison is late-bound; each value matches at most one
            ' of the five tests.
            If num = 1 Then
                Palette1(I) = Color.FromArgb(255, Red, Green, Blue)
            End If

            If num = 2 Then
                Palette2(I) = Color.FromArgb(255, Red, Green, Blue)
            End If

            If num = 3 Then
                Palette3(I) = Color.FromArgb(255, Red, Green, Blue)
            End If

            If num = 4 Then
                Palette4(I) = Color.FromArgb(255, Red, Green, Blue)
            End If

            If num = 5 Then
                Palette5(I) = Color.FromArgb(255, Red, Green, Blue)
            End If

        Next
    End Sub

    ' __________________________________________ BUILD PALETTE _____________________________________________

    Private Sub BuildBitmapHeader()

        '///////////////////////////////
        ' Windows Bitmap Header Portion
        '///////////////////////////////

        ' Signature
        BitmapStream.Seek(0, SeekOrigin.Begin)
        ' Writes 54 bytes in total: a 14-byte file header then a 40-byte information header.
        ' ReadFrame only writes pixel bytes from offset 54 up, so these bytes persist across
        ' frames. The width, height, size and offset values written here must stay consistent with
        ' ReadFrame's 230453 starting offset and its lower bound of 54. Bits per pixel is 24,
        ' matching the three bytes ReadFrame writes for each pixel.
        BitmapStream.WriteByte(&H42) ' Bitmap
        BitmapStream.WriteByte(&H4D) ' Bitmap

        ' File size in bytes
        BitmapStream.WriteByte(&H36)
        BitmapStream.WriteByte(&H84)
        BitmapStream.WriteByte(&H3)
        BitmapStream.WriteByte(&H0)

        ' Reserved 2 bytes array of 0
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)

        ' Offset
        BitmapStream.WriteByte(&H36)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)

        '/////////////////////////////
        ' Device-Independent Bitmaps
        '/////////////////////////////

        ' Header Size
        BitmapStream.WriteByte(&H28)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)

        ' Width
        BitmapStream.WriteByte(&HF0)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)

        ' RegularHeight
        BitmapStream.WriteByte(&H40)
        BitmapStream.WriteByte(&H1)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)

        ' Planes
        BitmapStream.WriteByte(1)
        BitmapStream.WriteByte(0)

        ' BitsPerPixel
        BitmapStream.WriteByte(24)
        BitmapStream.WriteByte(0)

        ' CompressionMethod
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)

        ' ImageSize
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H84)
        BitmapStream.WriteByte(&H3)
        BitmapStream.WriteByte(&H0)

        ' PreferredHResolution
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)

        ' PreferredVResolution
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)

        ' NumColorsUsed
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)

        ' NumColorsThatMatter
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)

    End Sub

    ''' <summary>
    ''' Fills the default palette used by 'F' and 'G' frames while ActivePalette is 0. All entries
    ''' are opaque.
    ''' </summary>
    Private Sub BuildPalette()

        ' Build the real colors into the palette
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

        ' Grayscale
        Palette(16) = Color.FromArgb(255, 0, 0, 0)
        ' Sixteen grey steps of 17: entry 16 + n has every channel at 17 × n, so entry 20 is 68
        ' and entry 31 is 255.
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

        ' Saturated Rainbow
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

        ' Saturated Rainbow with Purple Instead of Blue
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

        Palette(144) = Color.FromArgb(255, 51, 119, 51)
        Palette(145) = Color.FromArgb(255, 51, 119, 68)
        Palette(146) = Color.FromArgb(255, 51, 119, 85)
        Palette(147) = Color.FromArgb(255, 51, 119, 102)
        Palette(148) = Color.FromArgb(255, 51, 119, 119)
        Palette(149) = Color.FromArgb(255, 51, 102, 119)
        Palette(150) = Color.FromArgb(255, 51, 85, 119)
        Palette(151) = Color.FromArgb(255, 51, 68, 119)

        Palette(152) = Color.FromArgb(255, 68, 85, 119)
        Palette(153) = Color.FromArgb(255, 85, 85, 119)
        Palette(154) = Color.FromArgb(255, 96, 85, 119)
        Palette(155) = Color.FromArgb(255, 102, 85, 119)
        Palette(156) = Color.FromArgb(255, 119, 85, 102)
        Palette(157) = Color.FromArgb(255, 119, 85, 96)
        Palette(158) = Color.FromArgb(255, 119, 85, 85)
        Palette(159) = Color.FromArgb(255, 119, 85, 85)

        ' Reserved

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


        ' Full Grayscale
        Palette(177) = Color.FromArgb(255, 4, 4, 4)
        ' Finer grey ramp in steps of 4: entry n has every channel at 4 × (n − 176), so entry 200
        ' is 96 and entry 239 is 252.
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
        ' Entry 240 would be 256 by the step rule, which is above the channel maximum, so it is
        ' set to 255.
        Palette(240) = Color.FromArgb(255, 255, 255, 255)

        ' The remaining entries up to 255 are all white.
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

    End Sub

    ''' <summary>
    ''' Closing goes through the same closing handler, which disconnects and hands the port back to
    ''' the main form.
    ''' </summary>
    Private Sub ExitBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitBtn.Click
        ' Exit Button for when form is running in fullscreen
        Me.Close()
    End Sub
End Class
