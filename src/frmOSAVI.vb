Option Strict On
Option Explicit On
Imports System.IO

Public Class frmOSAVI
    ''' <summary>
    ''' The 320 by 240, 24-bit bitmap shown at load and again on reconnect. ReadFrame replaces the
    ''' displayed image on every frame but never disposes this one, so it can be put back at any
    ''' time.
    ''' </summary>
    Public image As New Bitmap(320, 240, Imaging.PixelFormat.Format24bppRgb)
    ''' <summary>
    ''' Colour lookup indexed by the colour byte of each run in a frame. Declared with upper bound
    ''' 256, so it holds 257 entries; a frame byte is at most 255, so only indices 0 to 255 are ever
    ''' read.
    ''' </summary>
    Private Palette(256) As Color
    Private CurrentScreen As Integer
    ''' <summary>
    ''' Set when the handshake times out or a serial write or buffer check fails. While it is set,
    ''' Load skips its screen request and closing skips the final byte 4.
    ''' </summary>
    Private COMErrorFlag As Boolean = False
    ''' <summary>
    ''' Taken just before ReadFrame starts waiting for the frame body, so the timing label shows how
    ''' long the body took to arrive.
    ''' </summary>
    Private MasterTimer As Date
    Private Model As Integer
    Private Version As Integer
    Private FailCount As Integer = 0
    ''' <summary>
    ''' Chosen per frame by TimerTick. It is True only while a frame that began with "G" is being
    ''' read, which makes ReadFrame expect a marker and a 16-bit checksum before the length.
    ''' </summary>
    Private UsingErrorCheck As Boolean = False
    ''' <summary>
    ''' Holds fixed bytes written once by BuildBitmapHeader, followed by pixel bytes that ReadFrame
    ''' overwrites in place for every frame before rewinding and decoding the whole stream into a
    ''' new Image.
    ''' </summary>
    Private BitmapStream As New MemoryStream
    ''' <summary>
    ''' Tracks the compact view that a right click on the screen toggles.
    ''' </summary>
    Private Minimized As Boolean = False
    ''' <summary>
    ''' Toggled by NumPad0. While True, ReadFrame stops decoding once the pixel area is full; the
    ''' timing label also shows which state it is in.
    ''' </summary>
    Private Ena As Boolean = True

    Public Const SCREEN_SCAN As Integer = 0
    Public Const SCREEN_EVENT As Integer = 1
    Public Const SCREEN_FILE As Integer = 2
    Public Const SCREEN_LTS As Integer = 3

    Private Const WM_NCHITTEST As Integer = &H84
    Private Const HTCLIENT As Integer = 1
    Private Const HTCAPTION As Integer = 2

    ''' <summary>
    ''' Lets the borderless form be dragged from anywhere except its drawn buttons. For hit tests
    ''' the default handler runs first, so m.Result holds the normal answer. If the cursor is inside
    ''' one of the button rectangles that answer is left alone; otherwise a client-area result is
    ''' turned into a caption result, which Windows treats as a title bar drag. The rectangles must
    ''' stay identical to those in FormClick, or a button would start a drag or stop receiving
    ''' clicks.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Dim p As New Point

        Select Case m.Msg
            ' This message is swallowed without calling the base handler, so it never gets default
            ' processing.
            Case &HA3
                Exit Sub
            Case WM_NCHITTEST
                ' The low and high 16 bits of LParam carry the cursor's screen position, which is
                ' converted to client coordinates before the rectangle tests.
                p.X = m.LParam.ToInt32() And &HFFFF
                p.Y = m.LParam.ToInt32() >> 16
                p = Me.PointToClient(p)
                MyBase.WndProc(m)

                ' All tests use strict comparisons, so pixels exactly on a rectangle edge, such as
                ' Y = 420 between ENTER and Menu U, fall through and become draggable caption.
                If p.X > 234 And p.X < 304 And p.Y > 318 And p.Y < 353 Then Exit Sub 'POWER
                If p.X > 84 And p.X < 154 And p.Y > 300 And p.Y < 353 Then Exit Sub 'FOOT CONTROL
                If p.X > 22 And p.X < 92 And p.Y > 395 And p.Y < 430 Then Exit Sub 'STORE
                If p.X > 22 And p.X < 92 And p.Y > 473 And p.Y < 508 Then Exit Sub 'RECALL
                If p.X > 234 And p.X < 304 And p.Y > 550 And p.Y < 585 Then Exit Sub 'OK
                If p.X > 84 And p.X < 154 And p.Y > 550 And p.Y < 585 Then Exit Sub 'CANCEL
                If p.X > 160 And p.X < 225 And p.Y > 420 And p.Y < 475 Then Exit Sub 'ENTER
                If p.X > 160 And p.X < 225 And p.Y > 370 And p.Y < 420 Then Exit Sub 'Menu U
                If p.X > 160 And p.X < 225 And p.Y > 475 And p.Y < 535 Then Exit Sub 'Menu D
                If p.X > 110 And p.X < 160 And p.Y > 420 And p.Y < 475 Then Exit Sub 'Menu L
                If p.X > 225 And p.X < 275 And p.Y > 420 And p.Y < 475 Then Exit Sub 'Menu R
                ' Only a client result is rewritten; results for borders or other areas pass
                ' through unchanged.
                If (m.Result = CType(HTCLIENT, IntPtr)) Then m.Result = CType(HTCAPTION, IntPtr)
            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub

    ''' <summary>
    ''' Runs the connection handshake with the main form disabled and its connection manager thread
    ''' suspended, so this form is the only user of frmMain.SerialPort1 until FormClosing re-enables
    ''' both. The palette and bitmap header are built first because every frame ReadFrame decodes
    ''' depends on them.
    ''' </summary>
    Private Sub Virtual_Instrument_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        frmMain.Enabled = False
        ' VirtualScreen shows the starting bitmap until the first frame has been decoded.
        VirtualScreen.Image = image
        BuildPalette()
        BuildBitmapHeader()

        ComTimer.Start()
        ' AutoMax shows the current baud rate in whole kilobits per second; for example, 115200
        ' becomes "115kb/s". The same expression is reused after every speed change.
        AutoMax.Text = Math.Floor(frmMain.SerialPort1.BaudRate / 1000R).ToString & "kb/s"

        frmMain.ConnectionManagerThread.Suspend()

        'To start, Turn on the OSA and put it in turbo mode
        SendByte(3)
        'Wait for ACK (higher baud rate)
        Dim Data As Byte
        ' Reads one byte at a time and discards anything until an "O" arrives; "K" must then be
        ' the very next byte, and an "O" followed by anything else restarts the search. Each byte
        ' has its own one-second wait, so the loop ends only on "OK" or a timeout, and a device
        ' that keeps sending other bytes keeps it running.
        Do
            If WaitForBytesWithTimeout(1, 1000) = False Then
                COMErrorFlag = True
                Exit Do
            End If
            Data = CType(frmMain.SerialPort1.ReadByte, Byte)
            If CBool(Data = Asc("O")) Then
                If WaitForBytesWithTimeout(1, 1000) = False Then
                    COMErrorFlag = True
                    Exit Do
                End If
                Data = CType(frmMain.SerialPort1.ReadByte, Byte) 'K
                If CBool(Data = Asc("K")) Then Exit Do
            End If
        Loop

        ' After a timeout the screen request is skipped, and the form stays open with COMErrorFlag
        ' set.
        If COMErrorFlag = False Then
            'We now have a response -- attempt to flush the screen
            SendByte(200)
        End If

    End Sub

    ''' <summary>
    ''' Sends the closing byte 4 only if the link has not failed. It then hands the port back by
    ''' re-enabling the main form and resuming its connection manager thread, undoing what Load did.
    ''' </summary>
    Private Sub Virtual_Instrument_Close(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If COMErrorFlag = False Then
            SendByte(4)
        End If
        frmMain.Enabled = True
        frmMain.ConnectionManagerThread.Resume()
    End Sub

    ''' <summary>
    ''' Polls the port and dispatches on the first waiting byte. "F" followed by "R" starts a frame
    ''' without a checksum, "G" starts a frame with a checksum, and 150 is answered with "K". Any
    ''' other byte drops the whole input buffer, so the next tick starts on a clean stream. The
    ''' timer is stopped around ReadFrame so no tick runs while a frame is being pulled in.
    ''' </summary>
    Private Sub TimerTick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComTimer.Tick
        Dim UseFullSpeed As Boolean = False
        Dim DataFromSerial As Integer
        'Check for serial events/errors
        Try
            ' Only these two buffer checks are guarded; a failure here is treated as a lost port
            ' and closes the form.
            If (frmMain.SerialPort1.BytesToRead = 0) Then Exit Sub
            ' More than 100000 waiting bytes cannot be parsed from a known start, so all of them
            ' are discarded.
            If (frmMain.SerialPort1.BytesToRead > 100000) Then frmMain.SerialPort1.ReadExisting() : Exit Sub
        Catch ex As Exception
            COMErrorFlag = True
            Me.Close()
            Exit Sub
        End Try
        'The length should only ever be 1 when in this state. If it's larger, flush and reset.
        DataFromSerial = frmMain.SerialPort1.ReadByte
        If DataFromSerial = Asc("F") Then
            'SLOW start frame
            If WaitForBytesWithTimeout(1, 1000) = False Then Exit Sub 'Poll/wait for the next
            DataFromSerial = frmMain.SerialPort1.ReadByte
            If DataFromSerial = Asc("R") Then
                UsingErrorCheck = False
                ComTimer.Stop()
                Me.Cursor = Cursors.WaitCursor
                ReadFrame()
                Me.Cursor = Cursors.Arrow
                ComTimer.Start()
            Else
                frmMain.SerialPort1.ReadExisting()
                Exit Sub
            End If
        ElseIf DataFromSerial = Asc("G") Then
            'FAST start frame 
            UsingErrorCheck = True
            ComTimer.Stop()
            Me.Cursor = Cursors.WaitCursor
            ReadFrame()
            Me.Cursor = Cursors.Arrow
            ComTimer.Start()
            ' Reset straight after the frame, so the flag is True only during ReadFrame's run for
            ' a "G" frame.
            UsingErrorCheck = False
        ElseIf DataFromSerial = 150 Then
            ' The reply is flushed immediately so it goes out before the next poll.
            SendByte(Asc("K"))
            frmMain.SerialPort1.BaseStream.Flush()
        Else
            frmMain.SerialPort1.ReadExisting()
        End If
    End Sub

    ''' <summary>
    ''' Used after a baud change to confirm the link works at the new rate: it consumes one frame's
    ''' header and body and reports whether all of it arrived. The header is two bytes when the
    ''' first byte is "F" and four bytes otherwise, matching the start byte, marker and two checksum
    ''' bytes ReadFrame expects for "G". The same big-endian 32-bit length follows. Each wait has
    ''' its own three-second deadline that partial progress does not extend. On success everything
    ''' buffered is thrown away rather than drawn.
    ''' </summary>
    Private Function ReadFrameTest() As Boolean
        Dim WatchDog As New Date
        Dim BytesToRead As Integer
        WatchDog = Now.AddSeconds(3)
        ' Six bytes is the smallest header-plus-length an "F" frame can have: two start bytes plus
        ' four length bytes.
        Do While frmMain.SerialPort1.BytesToRead < 6
            If Now > WatchDog Then Return False
        Loop
        If frmMain.SerialPort1.ReadByte = Asc("F") Then
            frmMain.SerialPort1.ReadByte()
        Else
            frmMain.SerialPort1.ReadByte()
            frmMain.SerialPort1.ReadByte()
            frmMain.SerialPort1.ReadByte()
        End If
        ' The length is assembled most significant byte first; for example, 0, 1, 2, 3 gives
        ' 66051.
        BytesToRead = CType(frmMain.SerialPort1.ReadByte, Integer)
        BytesToRead <<= 8
        BytesToRead = BytesToRead Or frmMain.SerialPort1.ReadByte
        BytesToRead <<= 8
        BytesToRead = BytesToRead Or frmMain.SerialPort1.ReadByte
        BytesToRead <<= 8
        BytesToRead = BytesToRead Or frmMain.SerialPort1.ReadByte
        WatchDog = Now.AddSeconds(3)
        Do While frmMain.SerialPort1.BytesToRead < BytesToRead
            If Now > WatchDog Then Return False
        Loop
        frmMain.SerialPort1.BaseStream.Flush()
        frmMain.SerialPort1.ReadExisting()
        Return True
    End Function

    ''' <summary>
    ''' Translates keyboard keys into the same one-byte commands the faceplate buttons send; for
    ''' example, Enter and the ENTER button both send 248. NumPad0 sends nothing and only flips Ena.
    ''' </summary>
    Private Sub KeyHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        'L=Left
        'R=Right
        'U=Up
        'D=Down
        'F=Enter
        'S=Shift
        'M=Menu
        'Z=Zoom
        'A=Autocal
        Select Case e.KeyCode
            Case Keys.Left
                SendByte(246)
            Case Keys.Right
                SendByte(247)
            Case Keys.Up
                SendByte(244)
            Case Keys.Down
                SendByte(245)
            Case Keys.Enter
                SendByte(248)
            Case Keys.M
                SendByte(252)
            Case Keys.Space
                SendByte(251)
            Case Keys.Z
                SendByte(249)
            Case Keys.A
                SendByte(250)
            Case Keys.NumPad0
                Ena = Not Ena
            Case Else
                'No valid key
        End Select
    End Sub

    ''' <summary>
    ''' Reads one screen frame after TimerTick has consumed its start bytes, then paints it.
    ''' Checksummed frames begin with a 255 marker and a 16-bit checksum. Every frame then has a
    ''' 32-bit big-endian body length and a body made of (repeat count, palette index) pairs. Any
    ''' framing, timeout or checksum failure sends 200 and returns without touching the display, so
    ''' the screen is requested again and the old image stays up.
    ''' </summary>
    Sub ReadFrame()
        Dim BytesToRead As Integer = 0
        Dim PositionInFrame As Integer = 0
        Dim RepeatCount As Integer = 0
        Dim PixelCount As Integer = 0
        Dim SpeedTimer As TimeSpan
        Dim Color As Integer = 0
        Dim WatchDog As Date
        Dim ChecksumInstrument As Integer = 0
        Dim ChecksumComputer As Integer = 0
        Dim BytesProc As Integer = 0

        Dim BytesTotal As Integer
        Dim Progress As Double
        Dim FrameBuffer() As Byte
        Dim Z, I As Integer

        'Start reading the next screen frame. Get the frame length
        If UsingErrorCheck = True Then
            ' A missing marker means the stream is out of step, so neither the checksum nor the
            ' length is read.
            If frmMain.SerialPort1.ReadByte <> 255 Then
                SendByte(200)
                Exit Sub
            End If
            ' The instrument checksum is sent high byte first; for example, 1 then 44 gives 300.
            ChecksumInstrument = CType(frmMain.SerialPort1.ReadByte, Integer)
            ChecksumInstrument <<= 8
            ChecksumInstrument = ChecksumInstrument Or frmMain.SerialPort1.ReadByte
        End If
        BytesToRead = CType(frmMain.SerialPort1.ReadByte, Integer)
        BytesToRead <<= 8
        BytesToRead = BytesToRead Or frmMain.SerialPort1.ReadByte
        BytesToRead <<= 8
        BytesToRead = BytesToRead Or frmMain.SerialPort1.ReadByte
        BytesToRead <<= 8
        BytesToRead = BytesToRead Or frmMain.SerialPort1.ReadByte
        ' A first length byte of 128 or more sets the sign bit and makes the length negative,
        ' which is rejected.
        If BytesToRead < 0 Then
            SendByte(200)
            Exit Sub
        End If
        ' The half-second watchdog moves forward every time the buffer grows, so a slow but steady
        ' transfer is never cut off. Only 500 ms with no new byte aborts; for example, a
        ' 20000-byte body trickling in over two seconds still completes.
        WatchDog = Now.AddMilliseconds(500)
        MasterTimer = Now
        Do While frmMain.SerialPort1.BytesToRead < BytesToRead 'If we haven't gotten the bytes, do some checks
            If frmMain.SerialPort1.BytesToRead > BytesProc Then 'Got some more bytes - Update the watchdog
                BytesProc = frmMain.SerialPort1.BytesToRead
                WatchDog = Now.AddMilliseconds(500)
            ElseIf Now > WatchDog Then 'No progress so far
                SendByte(200)
                Exit Sub
            End If
        Loop

        SpeedTimer = Now.Subtract(MasterTimer)
        ' The two formats differ only in the period after "ms", which shows at a glance whether
        ' Ena is on.
        If Ena = True Then Label1.Text = Math.Floor(SpeedTimer.TotalMilliseconds).ToString & "ms. @ " & Math.Floor(frmMain.SerialPort1.BaudRate / 1000R).ToString & "kb/s"
        If Ena = False Then Label1.Text = Math.Floor(SpeedTimer.TotalMilliseconds).ToString & "ms @ " & Math.Floor(frmMain.SerialPort1.BaudRate / 1000R).ToString & "kb/s"


        ' ReDim takes an upper bound, so the buffer has BytesToRead + 1 elements and the last one
        ' is never filled.
        ReDim FrameBuffer(BytesToRead)
        frmMain.ReadSerialPortFully(FrameBuffer, BytesToRead)
        If UsingErrorCheck = True Then
            'Determine checksum of FrameBuffer
            For Z = 0 To BytesToRead - 1
                ChecksumComputer += FrameBuffer(Z)
            Next
            ChecksumComputer = ChecksumComputer Mod 65536
            If ChecksumComputer <> ChecksumInstrument Then
                SendByte(200)
                Exit Sub
            End If
        End If

        ' Pixel bytes occupy positions 54 to 230453, which is 320 × 240 × 3 = 230400 bytes.
        ' Writing starts at the top of that range and moves backwards three bytes per pixel.
        PixelCount = 230453
        ' The + 1 guarantees a full (count, index) pair, so a trailing odd byte is ignored. A
        ' count of 0 writes nothing.
        Do While PositionInFrame + 1 < BytesToRead
            RepeatCount = CType(FrameBuffer(PositionInFrame), Integer)
            PositionInFrame += 1
            Color = CType(FrameBuffer(PositionInFrame), Integer)
            PositionInFrame += 1
            For I = 1 To RepeatCount
                ' Each pixel's red byte goes at PixelCount, green one below and blue two below,
                ' all taken from ToArgb's bit fields. In stream order each pixel is therefore
                ' blue, green, red, and the first run decoded lands at the end of the stream.
                BitmapStream.Seek(PixelCount, SeekOrigin.Begin)
                BitmapStream.WriteByte(CType((Palette(Color).ToArgb >> 16) And 255, Byte))
                BitmapStream.Seek(PixelCount - 1, SeekOrigin.Begin)
                BitmapStream.WriteByte(CType((Palette(Color).ToArgb >> 8) And 255, Byte))
                BitmapStream.Seek(PixelCount - 2, SeekOrigin.Begin)
                BitmapStream.WriteByte(CType(Palette(Color).ToArgb And 255, Byte))
                PixelCount -= 3
                ' With Ena on, decoding stops once the pixel area is full: after 76800 pixels
                ' PixelCount is 230453 − 230400 = 53. With Ena off this guard is skipped and runs
                ' continue for as long as pairs remain.
                If PixelCount < 54 And Ena Then Exit Do
            Next
        Loop
        Dim OldImage As System.Drawing.Image = VirtualScreen.Image
        ' BitmapStream is rewound and decoded as a whole. It is reused for the next frame, so any
        ' bytes a shorter frame does not reach keep their previous values.
        BitmapStream.Seek(0, SeekOrigin.Begin)
        VirtualScreen.Image = System.Drawing.Image.FromStream(BitmapStream)
        VirtualScreen.Image.RotateFlip(RotateFlipType.RotateNoneFlipX)
        ' The previous frame image is disposed, except for the form's own starting bitmap, which
        ' DisconnectBtn_Click puts back on reconnect.
        If OldImage IsNot Nothing AndAlso OldImage IsNot Me.image Then OldImage.Dispose()
    End Sub

    ''' <summary>
    ''' A left click inside the 320 by 240 screen is sent as a touch: command 18, then X and Y each
    ''' as a high byte and a low byte. Before each coordinate byte the code waits up to one second
    ''' for a reply byte, which it discards; a timeout abandons the touch part way through. A right
    ''' click toggles between the full faceplate and a compact window showing only the screen. The
    ''' position is always taken relative to VirtualScreen, so clicks on PictureBox1 outside that
    ''' area are ignored.
    ''' </summary>
    Private Sub ScreenClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles VirtualScreen.MouseClick, PictureBox1.MouseClick
        Dim Point As Point
        Point = Me.VirtualScreen.PointToClient(Cursor.Position)

        If e.Button = Windows.Forms.MouseButtons.Left Then
            If Point.X < 0 Or Point.X > 320 Then Exit Sub
            If Point.Y < 0 Or Point.Y > 240 Then Exit Sub
            'Enter Touchscreen Data
            frmMain.SerialPort1.BaseStream.Flush()
            If frmMain.SerialPort1.BytesToRead > 0 Then frmMain.SerialPort1.ReadExisting()
            SendByte(18)  'COMMAND
            If WaitForBytesWithTimeout(1, 1000) = False Then Exit Sub
            frmMain.SerialPort1.ReadExisting()
            ' For example, X = 300 is sent as 1 then 44.
            SendByte(CType((Point.X >> 8), Byte))
            If WaitForBytesWithTimeout(1, 1000) = False Then Exit Sub
            frmMain.SerialPort1.ReadExisting()
            SendByte(CType(Point.X And 255, Byte))
            If WaitForBytesWithTimeout(1, 1000) = False Then Exit Sub
            frmMain.SerialPort1.ReadExisting()
            SendByte(CType((Point.Y >> 8), Byte))
            If WaitForBytesWithTimeout(1, 1000) = False Then Exit Sub
            frmMain.SerialPort1.ReadExisting()
            SendByte(CType(Point.Y And 255, Byte))
        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
            If Minimized = False Then
                Minimized = True
                ' The compact window is sized to the screen and gets a normal border so it can
                ' still be moved. The main form stays hidden until the full view is restored.
                Me.Size = New Size(322, 242)
                VirtualScreen.Location = New Point(0, 0)
                PictureBox1.Visible = False
                frmMain.Visible = False
                FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
            Else
                Minimized = False
                FormBorderStyle = Windows.Forms.FormBorderStyle.None
                Me.Size = New Size(380, 600)
                VirtualScreen.Location = New Point(30, 58)
                PictureBox1.Visible = True
                frmMain.Visible = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hit-tests the faceplate against fixed rectangles in form coordinates and sends the matching
    ''' button byte; CANCEL instead asks to shut the instrument down. Under the strict comparisons
    ''' no two rectangles overlap, so one click sends at most one byte. The rectangles must stay in
    ''' step with the ones in WndProc.
    ''' </summary>
    Private Sub FormClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        Dim clickPoint As Point = Me.PointToClient(Cursor.Position)
        If clickPoint.X > 234 And clickPoint.X < 304 And clickPoint.Y > 318 And clickPoint.Y < 353 Then SendByte(249) 'POWER
        If clickPoint.X > 84 And clickPoint.X < 154 And clickPoint.Y > 300 And clickPoint.Y < 353 Then SendByte(251) 'FOOT CONTROL
        If clickPoint.X > 22 And clickPoint.X < 92 And clickPoint.Y > 395 And clickPoint.Y < 430 Then SendByte(250) 'STORE
        If clickPoint.X > 22 And clickPoint.X < 92 And clickPoint.Y > 473 And clickPoint.Y < 508 Then SendByte(252) 'RECALL
        If clickPoint.X > 234 And clickPoint.X < 304 And clickPoint.Y > 550 And clickPoint.Y < 585 Then SendByte(254) 'OK
        If clickPoint.X > 84 And clickPoint.X < 154 And clickPoint.Y > 550 And clickPoint.Y < 585 Then Shutdown() 'CANCEL
        If clickPoint.X > 160 And clickPoint.X < 225 And clickPoint.Y > 420 And clickPoint.Y < 475 Then SendByte(248) 'ENTER
        If clickPoint.X > 160 And clickPoint.X < 225 And clickPoint.Y > 370 And clickPoint.Y < 420 Then SendByte(244) 'Menu U
        If clickPoint.X > 160 And clickPoint.X < 225 And clickPoint.Y > 475 And clickPoint.Y < 535 Then SendByte(245) 'Menu D
        If clickPoint.X > 110 And clickPoint.X < 160 And clickPoint.Y > 420 And clickPoint.Y < 475 Then SendByte(246) 'Menu L
        If clickPoint.X > 225 And clickPoint.X < 275 And clickPoint.Y > 420 And clickPoint.Y < 475 Then SendByte(247) 'Menu R
    End Sub

    Private Sub ForceUpdateBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ForceUpdateBtn.Click
        ' Sends the same byte Load sends after the handshake to flush the screen; ReadFrame also
        ' sends it after every failed frame.
        SendByte(200)
    End Sub

    Private Sub DisconnectBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DisconnectBtn.Click
        ' The button caption is the only connection state. "Disconnect" sends 4 and blanks the
        ' screen. Anything else sends 3, restores the starting bitmap and requests a screen with
        ' 200; unlike Load, reconnecting does not wait for the "OK" reply.
        If DisconnectBtn.Text = "Disconnect" Then
            SendByte(4)
            VirtualScreen.Image = Nothing
            DisconnectBtn.Text = "Connect"
        Else
            SendByte(3)
            Try
                VirtualScreen.Image = image
            Catch
            End Try
            DisconnectBtn.Text = "Disconnect"
            SendByte(200)
        End If
    End Sub

    Private Sub Shutdown()
        ' The confirmation dialog defaults to No. After byte 1, any reply byte within a second is
        ' needed before 255 is sent and the form closes; without a reply nothing more is sent and
        ' the form stays open.
        If MessageBox.Show("Once shut down the instrument CANNOT be restarted remotely. Are you sure you want to shut down the instrument?", "Confirm Shutdown", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2) <> Windows.Forms.DialogResult.Yes Then Exit Sub
        SendByte(1)
        If WaitForBytesWithTimeout(1, 1000) = False Then Exit Sub
        SendByte(255)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Writes a single byte from a two-element array. Any write or flush failure marks the link as
    ''' broken and closes the form, but control still returns to the caller, which carries on with
    ''' its next step.
    ''' </summary>
    Private Sub SendByte(ByVal data As Byte)
        Dim dataArray(1) As Byte
        dataArray(0) = data
        Try
            frmMain.SerialPort1.Write(dataArray, 0, 1)
            frmMain.SerialPort1.BaseStream.Flush()
        Catch
            COMErrorFlag = True
            Me.Close()
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Busy-waits on the UI thread until at least `bytes` bytes are buffered or msTimeout has
    ''' passed. It only counts bytes and never reads them, so the caller must consume or discard the
    ''' reply itself. For example, with msTimeout 1000 a reply arriving after 1.2 s returns False.
    ''' </summary>
    Private Function WaitForBytesWithTimeout(ByVal bytes As Integer, ByVal msTimeout As Integer) As Boolean
        'Wait for a particular serial event with a specified timeout
        Dim WatchDog As Date
        WatchDog = Now.AddMilliseconds(msTimeout)
        Do While frmMain.SerialPort1.BytesToRead < bytes
            If Now > WatchDog Then Return False
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Rewrites the fixed bytes at the start of BitmapStream and must run before the first
    ''' ReadFrame. The first pixel write in ReadFrame lands at position 230453, which grows the
    ''' MemoryStream to 230454 bytes and zero-fills everything in between. Pixels that a frame does
    ''' not reach therefore stay zero.
    ''' </summary>
    Private Sub BuildBitmapHeader()
        BitmapStream.Seek(0, SeekOrigin.Begin)
        BitmapStream.WriteByte(66)
        BitmapStream.WriteByte(77)
        BitmapStream.WriteByte(54)
        BitmapStream.WriteByte(132)
        BitmapStream.WriteByte(3)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(54)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(40)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(64)
        BitmapStream.WriteByte(1)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(240)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(1)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(24)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(132)
        BitmapStream.WriteByte(3)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
    End Sub

    ''' <summary>
    ''' Fills the 256 colour indices that frames use. Indices 0 to 15 are full and darker primaries
    ''' and secondaries. Indices 16 to 31 form a grey ramp in steps of 17, where index 16 + n is
    ''' grey 17n. Indices 177 to 239 form a finer ramp in steps of 4, where index 176 + n is grey
    ''' 4n. Indices 160 to 176 are solid black and 240 to 255 solid white. Alpha is always 255, but
    ''' only the RGB bytes reach the bitmap.
    ''' </summary>
    Private Sub BuildPalette()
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
    End Sub

    Private Sub ExitBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitBtn.Click
        ' Closing goes through FormClosing, which sends 4 and hands the port back to the main
        ' form.
        Me.Close()
    End Sub

    Private Sub SpeedMinus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SpeedMinus.Click
        Me.Cursor = Cursors.WaitCursor
        ' The timer is stopped so no frame is read while the replies to the speed command are
        ' awaited.
        ComTimer.Stop()
        ReduceSpeed()
        ComTimer.Start()
        Me.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Lowers the baud rate by one step using the divisor SpeedValue = 12500000 / baud − 1. The new
    ''' rate is 100000000 / ((SpeedValue + 1) × 8), the same formula inverted, since 100000000 / 8 =
    ''' 12500000. Steps grow with the divisor: +1 up to 50, +10 up to 75, +20 up to 100 and +30
    ''' above that, and nothing is done once the divisor exceeds 115. For example, 115200 baud gives
    ''' about 107.5, rounded to 108; adding 30 gives 138, so the new rate is 100000000 / 1112 =
    ''' 89928.
    ''' </summary>
    Private Sub ReduceSpeed()
        'Compute our command value
        Dim SpeedValue As Integer
        SpeedValue = CType(((12500000 / frmMain.SerialPort1.BaudRate) - 1), Integer)

        'We have speed value
        'Hard limit to prevent link failure
        If SpeedValue > 115 Then Exit Sub
        ' The largest byte ever sent is 115 + 30 = 145, so the conversion to Byte cannot overflow.
        If SpeedValue > 100 Then
            SpeedValue += 30
        ElseIf SpeedValue > 75 Then
            SpeedValue += 20
        ElseIf SpeedValue > 50 Then
            SpeedValue += 10
        Else
            SpeedValue += 1
        End If

        'Send the speed command
        SendByte(Asc(";")) 'Command
        ' If ";" gets no reply within a second, the baud rate is left as it was.
        If WaitForBytesWithTimeout(1, 1000) = False Then
            AutoMax.Text = Math.Floor(frmMain.SerialPort1.BaudRate / 1000R).ToString & "kb/s"
            ToolStrip1.Refresh()
            Exit Sub
        End If
        frmMain.SerialPort1.ReadExisting()
        SendByte(CType(SpeedValue, Byte))
        ' If the divisor byte is not acknowledged, the port falls back to a divisor 5 above the
        ' requested one, which is slower than the rate asked for.
        If WaitForBytesWithTimeout(1, 1000) = False Then
            SpeedValue += 5
            frmMain.SerialPort1.BaudRate = CType(100000000 / ((SpeedValue + 1) * 8), Integer)
            AutoMax.Text = Math.Floor(frmMain.SerialPort1.BaudRate / 1000R).ToString & "kb/s"
            ToolStrip1.Refresh()
            Exit Sub
        End If
        frmMain.SerialPort1.ReadExisting()
        'Increase baud rate, check read to make sure it's ok
        frmMain.SerialPort1.BaudRate = CType(100000000 / ((SpeedValue + 1) * 8), Integer)
        frmMain.SerialPort1.BaseStream.Flush()
        If frmMain.SerialPort1.BytesToRead > 0 Then frmMain.SerialPort1.ReadExisting()
        SendByte(Asc("K"))
        If ReadFrameTest() = True Then
            SendByte(Asc("K"))
            AutoMax.Text = Math.Floor(frmMain.SerialPort1.BaudRate / 1000R).ToString & "kb/s"
            ToolStrip1.Refresh()
        Else
            ' On a failed test the fallback is again 5 above the requested divisor; for example,
            ' 138 becomes 143, about 86806 baud.
            SpeedValue += 5
            frmMain.SerialPort1.BaudRate = CType(100000000 / ((SpeedValue + 1) * 8), Integer)
            AutoMax.Text = Math.Floor(frmMain.SerialPort1.BaudRate / 1000R).ToString & "kb/s"
            ToolStrip1.Refresh()
            Exit Sub
        End If
    End Sub

    Private Sub SpeedPlus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SpeedPlus.Click
        Me.Cursor = Cursors.WaitCursor
        ' The timer is stopped for the same reason as in SpeedMinus_Click.
        ComTimer.Stop()
        IncreaseSpeed()
        ComTimer.Start()
        Me.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Raises the baud rate with the mirror-image steps of ReduceSpeed: −30 above 100, −20 above
    ''' 75, −10 above 50 and −1 otherwise, doing nothing below 10. The smallest divisor ever sent is
    ''' therefore 9, which is 1250000 baud. For example, 500000 baud gives 24; minus 1 gives 23, so
    ''' the new rate is 100000000 / 192 = 520833. Failures fall back to the requested divisor plus
    ''' 5, which can still be faster than the starting rate.
    ''' </summary>
    Private Sub IncreaseSpeed()
        'Compute our command value
        Dim SpeedValue As Integer
        SpeedValue = CType(((12500000 / frmMain.SerialPort1.BaudRate) - 1), Integer)

        'We have speed value
        'Hard limit to prevent link failure
        If SpeedValue < 10 Then Exit Sub
        If SpeedValue > 100 Then
            SpeedValue -= 30
        ElseIf SpeedValue > 75 Then
            SpeedValue -= 20
        ElseIf SpeedValue > 50 Then
            SpeedValue -= 10
        Else
            SpeedValue -= 1
        End If

        'Send the speed command
        SendByte(Asc(";")) 'Command
        If WaitForBytesWithTimeout(1, 1000) = False Then
            AutoMax.Text = Math.Floor(frmMain.SerialPort1.BaudRate / 1000R).ToString & "kb/s"
            ToolStrip1.Refresh()
            Exit Sub
        End If
        frmMain.SerialPort1.ReadExisting()
        SendByte(CType(SpeedValue, Byte))
        If WaitForBytesWithTimeout(1, 1000) = False Then
            SpeedValue += 5
            frmMain.SerialPort1.BaudRate = CType(100000000 / ((SpeedValue + 1) * 8), Integer)
            AutoMax.Text = Math.Floor(frmMain.SerialPort1.BaudRate / 1000R).ToString & "kb/s"
            ToolStrip1.Refresh()
            Exit Sub
        End If
        frmMain.SerialPort1.ReadExisting()
        'Increase baud rate, check read to make sure it's ok
        frmMain.SerialPort1.BaudRate = CType(100000000 / ((SpeedValue + 1) * 8), Integer)
        frmMain.SerialPort1.BaseStream.Flush()
        If frmMain.SerialPort1.BytesToRead > 0 Then frmMain.SerialPort1.ReadExisting()
        ' Unlike ReduceSpeed, the label is updated before the test frame, so it briefly shows the
        ' new rate even if the test then fails.
        AutoMax.Text = Math.Floor(frmMain.SerialPort1.BaudRate / 1000R).ToString & "kb/s"
        ToolStrip1.Refresh()
        SendByte(Asc("K"))
        If ReadFrameTest() = True Then
            SendByte(Asc("K"))
        Else
            SpeedValue += 5
            frmMain.SerialPort1.BaudRate = CType(100000000 / ((SpeedValue + 1) * 8), Integer)
            AutoMax.Text = Math.Floor(frmMain.SerialPort1.BaudRate / 1000R).ToString & "kb/s"
            ToolStrip1.Refresh()
            Exit Sub
        End If
    End Sub

End Class
