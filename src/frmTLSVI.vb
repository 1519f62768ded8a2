''' <summary>
''' Shows a live 320×240 picture received from a device over frmMain.SerialPort1, and forwards mouse
''' clicks and key presses to the device as single command bytes. While this form is open, the main
''' form is disabled and its connection manager thread is suspended, so only this form drives the
''' port; closing the form reverses both. A timer polls the port for a 0x47 start byte. ReadFrame
''' then reads a checksummed, run-length coded frame, maps each run through Palette into the BMP
''' bytes held in BitmapStream, and decodes that stream into the picture box. The speed buttons
''' renegotiate the baud rate with the device through a short byte exchange followed by a test
''' transfer.
''' </summary>
Public Class frmTLSVI

    ''' <summary>
    ''' Blank 24-bit image of the same size as a decoded frame. It is shown after load and after
    ''' Connect until the first frame arrives, and ReadFrame's dispose check never disposes it, so
    ''' it can be reattached at any time.
    ''' </summary>
    Private ScreenImage As New Bitmap(320, 240, Imaging.PixelFormat.Format24bppRgb)
    ''' <summary>
    ''' Only indices 0 to 255 are filled by BuildPalette. Each colour index in a frame is one byte,
    ''' so every lookup in ReadFrame lands on a filled entry.
    ''' </summary>
    Private Palette(256) As Color
    ''' <summary>
    ''' Holds a complete BMP file: the 54 header bytes written once by BuildBitmapHeader, then
    ''' 230400 bytes of pixels overwritten by each frame. The stream persists across frames, so any
    ''' pixel a short frame does not reach keeps the previous frame's colour.
    ''' </summary>
    Private BitmapStream As New IO.MemoryStream
    ''' <summary>
    ''' Set once the frame length is known. ReadFrame subtracts it from Now to show how long the
    ''' frame body took to arrive.
    ''' </summary>
    Private MasterTimer As Date
    ''' <summary>
    ''' Set only when TimerTick catches a port exception. It stops the closing handler from writing
    ''' the standby byte to a port that has just failed.
    ''' </summary>
    Private COMErrorFlag As Boolean = False
    ''' <summary>
    ''' Tracks which of the two layouts a right-click on the screen last selected.
    ''' </summary>
    Private Minimized As Boolean = False

    ''' <summary>
    ''' The order matters here. The palette and header must exist before the timer can run
    ''' ReadFrame, and the connection manager must be suspended before the device handshake so that
    ''' no other code consumes the reply bytes.
    ''' </summary>
    Private Sub main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Disable the main form so the infrared window cannot be obstructed
        frmMain.Enabled = False

        'Attach the screen image to the virtual screen
        VirtualScreen.Image = ScreenImage

        'Build color palette
        BuildPalette()
        ' ReadFrame only writes pixels from offset 54 upward and relies on these header bytes
        ' already sitting at the start of the stream.
        BuildBitmapHeader()
        ' The timer is started before the handshake below. Its ticks run on the UI thread and so
        ' cannot interleave with the busy waits that follow.
        COMTimer.Start()

        ' Shows the rate in thousands, rounded down; for example 115200 baud displays as 115kb/s.
        SpeedLabel.Text = Math.Floor(frmMain.SerialPort1.BaudRate / 1000).ToString + "kb/s"

        'Stop the service so the serial port is not required
        frmMain.ConnectionManagerThread.Suspend()

        'Set device to infrared mode
        SendByte(3)
        ' Each command is acknowledged by one byte. On a timeout, Close raises FormClosing, which
        ' re-enables the main form and resumes the suspended thread, so the early exit leaves
        ' nothing suspended.
        If WaitForBytesWithTimeout(1, 1000) = False Then
            Close()
            Exit Sub
        End If
        ' Discards the acknowledgement so that it cannot be taken for a frame start byte.
        frmMain.SerialPort1.ReadExisting()

        'Set device to read frame when handshake byte is sent
        SendByte(200)
        ' Unlike the first reply, this byte is not read here. It is left pending for TimerTick,
        ' which either starts a frame read on 0x47 or discards it.
        If WaitForBytesWithTimeout(1, 1000) = False Then
            Close()
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Runs on every close, including the early closes from Load and the close from TimerTick's
    ''' error path.
    ''' </summary>
    Private Sub frmVirtualScreen_Close(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Skips the standby byte after a port exception, because the write would fail again.
        If COMErrorFlag = False Then
            'Put the device back on standby
            SendByte(4)
        End If
        'Show the main form
        frmMain.Enabled = True
        'Start main services thread
        frmMain.ConnectionManagerThread.Resume()
    End Sub

    ''' <summary>
    ''' Polls the port on each tick. If nothing is pending it does nothing. If a large backlog has
    ''' built up, it drops the backlog instead of decoding stale frames. Otherwise it reads one
    ''' byte: 0x47 starts a frame read, and any other byte causes everything pending to be discarded
    ''' so that the next tick starts on a fresh boundary.
    ''' </summary>
    Private Sub TimerTick(ByVal sender As Object, ByVal e As System.EventArgs) Handles COMTimer.Tick
        'Reading a flush operation is bad on the COM port
        Try
            'Exit if no bytes to read
            If frmMain.SerialPort1.BytesToRead = 0 Then Exit Sub

            'Clean buffer if we have more than 2 frames unprocessed
            If frmMain.SerialPort1.BytesToRead > 76000 Then frmMain.SerialPort1.ReadExisting()

            'Read the next available byte
            Dim readByte As Byte = CByte(frmMain.SerialPort1.ReadByte)
            'Start reading if this is the right byte
            If readByte = CByte(&H47) Then
                ' Polling is stopped for the whole read so that the next interval counts from the
                ' end of the frame, not from its start.
                COMTimer.Stop()
                Me.Cursor = Cursors.WaitCursor
                ' ReadFrame consumes the remaining frame bytes and, on bad data, asks for a new
                ' frame itself, so this method does not check its result.
                ReadFrame()
                Me.Cursor = Cursors.Arrow
                COMTimer.Start()
            Else
                ' Drops bytes that are not a frame start in one step rather than one per tick.
                frmMain.SerialPort1.ReadExisting()
            End If
        Catch ex As Exception
            ' Any port exception ends the session. The flag tells the closing handler not to write
            ' again.
            COMErrorFlag = True
            Close()
        End Try
    End Sub

    ''' <summary>
    ''' Used right after a baud change to check that data still arrives intact at the new rate. It
    ''' waits up to 3 s for an 8-byte header, skips the first 4 bytes, reads the next 4 as a
    ''' big-endian count, and then waits up to another 3 s for that many bytes. It returns True only
    ''' if everything arrives, and it discards what it read.
    ''' </summary>
    Private Function ReadFrameTest() As Boolean

        'We need at least 8 bytes before doing anything
        'We do not want to distort any command timing logic, so 3 seconds is a good value to make sure we must wait long enough
        Dim timeout As Date = Now.AddSeconds(3)
        Try
            ' This is a busy wait on the UI thread, so the form does not repaint during it. A port
            ' exception counts the same as a timeout.
            Do While frmMain.SerialPort1.BytesToRead < 8
                If Now > timeout Then
                    Return False
                End If
            Loop
        Catch
            Return False
        End Try

        'Read first byte of the frame
        Dim readByte As Byte
        'Network ID
        Dim networkID As Integer
        'Calculate total length of frame
        Try
            'Read network name
            readByte = CByte(frmMain.SerialPort1.ReadByte)
            ' These bytes are read only to move past them; each value overwrites the last and none
            ' is used.
            readByte = CByte(frmMain.SerialPort1.ReadByte)
            readByte = CByte(frmMain.SerialPort1.ReadByte)
            readByte = CByte(frmMain.SerialPort1.ReadByte)
            'Read network ID
            networkID = CInt(frmMain.SerialPort1.ReadByte)
            ' Builds a 32-bit big-endian value one byte at a time. For example, the bytes 00 01 00
            ' 00 give 65536.
            networkID <<= 8
            networkID = networkID Or CInt(frmMain.SerialPort1.ReadByte)
            networkID <<= 8
            networkID = networkID Or CInt(frmMain.SerialPort1.ReadByte)
            networkID <<= 8
            networkID = networkID Or CInt(frmMain.SerialPort1.ReadByte)
        Catch
            Return False
        End Try

        'Wait for the complete frame to arrive
        Try
            timeout = Now.AddSeconds(3)
            ' The value just read is treated as the number of body bytes to wait for. A negative
            ' value ends the loop at once, because BytesToRead is never below zero.
            Do While frmMain.SerialPort1.BytesToRead < networkID
                If Now > timeout Then
                    Return False
                End If
            Loop
            ' Whatever arrived is discarded, because only its arrival within the timeout matters
            ' to the caller.
            frmMain.SerialPort1.BaseStream.Flush()
            frmMain.SerialPort1.ReadExisting()
        Catch
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Reads one frame after TimerTick has consumed the 0x47 start byte. The layout is a 0xFF byte,
    ''' a 16-bit big-endian checksum, a 32-bit big-endian body length, and then a body of (count,
    ''' palette index) byte pairs. On a bad signature, a negative length, a stalled transfer or a
    ''' checksum mismatch, it sends 200 to ask for a new frame and returns without touching the
    ''' picture. On a port exception it returns silently.
    ''' </summary>
    Private Sub ReadFrame()

        'Read first byte of the frame
        Dim hSignature As Integer
        'Position in the frame and run length of the current chunk
        Dim sigLoopCount As Integer = 0
        Dim sigMultiplier As Integer = 0
        'Palette index of the current chunk
        Dim readByte As Integer = 0
        Dim checkSumInit As Integer = 0
        Dim checkSumComp As Integer = 0
        'Stor byte count of the frame
        Dim frameByteCount As Integer = 0
        'Read the whole frame into a buffer
        Dim frameBuffer() As Byte

        'Clean up signature interrupts
        Try
            'Read first byte of the frame
            hSignature = CInt(frmMain.SerialPort1.ReadByte)
            ' Any signature byte other than 0xFF means the stream is not aligned on a frame, so a
            ' fresh frame is requested.
            If hSignature <> CInt(&HFF) Then
                SendByte(200)
                Exit Sub
            End If
        Catch
            Exit Sub
        End Try

        'Read the checksum of the frame
        Try
            ' The checksum is 16 bits, high byte first. For example, bytes 01 2C give 300.
            checkSumInit = frmMain.SerialPort1.ReadByte
            checkSumInit <<= 8
            checkSumInit = checkSumInit Or frmMain.SerialPort1.ReadByte

        Catch
            Exit Sub
        End Try
        'Read number of bytes in frame
        Dim frameLen As Integer
        Try
            ' The body length is 32 bits, high byte first, in the same way as the checksum.
            frameLen = frmMain.SerialPort1.ReadByte
            frameLen <<= 8
            frameLen = frameLen Or frmMain.SerialPort1.ReadByte
            frameLen <<= 8
            frameLen = frameLen Or frmMain.SerialPort1.ReadByte
            frameLen <<= 8
            frameLen = frameLen Or frmMain.SerialPort1.ReadByte
        Catch
            Exit Sub
        End Try

        ' A length with its top bit set becomes negative after the shifts and cannot be a byte
        ' count.
        If frameLen < 0 Then
            SendByte(200)
            Exit Sub
        End If

        'Wait for the complete frame to arrive, timeout after 500ms
        Dim timeout As Date = Now.AddMilliseconds(500)
        MasterTimer = Now
        Dim oldBytesToRead As Integer = 0
        Try
            ' The deadline is 500 ms after the last byte arrived, not after the start, so a slow
            ' but steady transfer is never cut off. Only a stall of more than 500 ms ends the
            ' wait.
            Do While frmMain.SerialPort1.BytesToRead < frameLen
                If frmMain.SerialPort1.BytesToRead > oldBytesToRead Then
                    oldBytesToRead = frmMain.SerialPort1.BytesToRead
                    'Process is alive, give it some room for 500ms more
                    timeout = Now.AddMilliseconds(500)
                Else
                    If Now > timeout Then
                        SendByte(200)
                        Exit Sub
                    End If
                End If

            Loop
        Catch
            Exit Sub
        End Try

        ' The label shows how long the body took to arrive, not how long decoding takes.
        Dim now2 As TimeSpan = Now.Subtract(MasterTimer)
        Try
            TimerLabel.Text = Math.Floor(now2.TotalMilliseconds).ToString + "ms"
        Catch
            Exit Sub
        End Try

        'Allocate space for frame
        ReDim frameBuffer(frameLen)

        'Read the frame
        Try
            ' The buffer has frameLen + 1 elements, because ReDim takes the upper bound; the
            ' decode loop below reads at most up to index frameLen.
            frmMain.ReadSerialPortFully(frameBuffer, frameLen)
        Catch
            Exit Sub
        End Try

        'Calculate checkSum
        For i As Integer = 0 To frameLen - 1
            ' The checksum is the plain sum of the body bytes modulo 65536. For example, a body of
            ' 2, 5, 255 sums to 262 and must match a header checksum of 00 06.
            checkSumComp += frameBuffer(i)
        Next
        checkSumComp = checkSumComp Mod 65536

        ' A mismatch drops the whole frame, so the previous picture stays on screen.
        If checkSumComp <> checkSumInit Then
            SendByte(200)
            Exit Sub
        End If

        ' Pixels are written from the last byte of the stream backward. 54 header bytes + 230400
        ' pixel bytes gives 230454 bytes, so the last index is 230453.
        frameByteCount = 230453 'this is the last byte of the pixel data

        'Paint frame into the bitmap stream
        While sigLoopCount < frameLen
            Try
                ' Each run is two bytes: a repeat count, then a palette index. A count of 0 writes
                ' nothing, but its index byte is still consumed.
                sigMultiplier = frameBuffer(sigLoopCount)
                sigLoopCount += 1
                readByte = frameBuffer(sigLoopCount)
                sigLoopCount += 1
            Catch
                Exit Sub
            End Try

            ' Each pixel occupies three bytes. Red is written at the highest offset, then green,
            ' then blue, which gives the blue-green-red order that 24-bit BMP pixels use.
            For j As Integer = 1 To sigMultiplier
                Try
                    'Discount this chunk of the frame
                    'Starts from the end to the beginning
                    BitmapStream.Seek(frameByteCount, IO.SeekOrigin.Begin)
                    ' ToArgb packs the colour as alpha, red, green and blue from the high byte
                    ' down, so shifting by 16, 8 and 0 and masking extracts red, green and blue.
                    BitmapStream.WriteByte(CType(((Palette(readByte).ToArgb >> 16) And &HFF), Byte))
                    BitmapStream.Seek(frameByteCount - 1, IO.SeekOrigin.Begin)
                    BitmapStream.WriteByte(CType(((Palette(readByte).ToArgb >> 8) And &HFF), Byte))
                    BitmapStream.Seek(frameByteCount - 2, IO.SeekOrigin.Begin)
                    BitmapStream.WriteByte(CType(((Palette(readByte).ToArgb) And &HFF), Byte))
                    ' After exactly 76800 pixels (320 × 240), the offset is 230453 − 230400 = 53.
                    frameByteCount -= 3
                    ' Stopping below 54 keeps any extra runs from overwriting the header. A frame
                    ' with fewer pixels leaves the rest of the picture from the previous frame.
                    If frameByteCount < 54 Then Exit While
                Catch
                    Exit Sub
                End Try
            Next
        End While

        'Show the virtual screen
        Dim previousImage As Image = VirtualScreen.Image
        ' Image.FromStream reads from the current position, so the stream is rewound to the BMP
        ' signature first.
        BitmapStream.Seek(0, IO.SeekOrigin.Begin)
        ' Backward writing, combined with BMP storing rows bottom-up, puts the first decoded pixel
        ' at the top-right and fills each row from right to left.
        VirtualScreen.Image = Image.FromStream(BitmapStream)
        ' The horizontal flip turns the right-to-left rows into left-to-right rows, so the frame
        ' reads top-left first.
        VirtualScreen.Image.RotateFlip(RotateFlipType.RotateNoneFlipX)
        ' Each frame creates a new image, so the old one is disposed here. The shared ScreenImage
        ' is skipped so that Connect can still reattach it.
        If previousImage IsNot Nothing AndAlso previousImage IsNot ScreenImage Then previousImage.Dispose()

    End Sub

    ''' <summary>
    ''' A left-click inside the 320×240 area sends command 18 followed by the click coordinates. A
    ''' right-click switches the form between a compact layout showing only the screen and the full
    ''' layout with the toolbar. All exceptions are swallowed.
    ''' </summary>
    Private Sub ScreenClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles VirtualScreen.MouseClick
        'Attempt to click on an item on the screen
        Try
            Dim p As Point = e.Location
            'Make sure we did not click outside the boundary
            If e.Button = Windows.Forms.MouseButtons.Left Then
                ' Both bounds are inclusive, so 320 and 240 themselves are still sent.
                If p.X < 0 Or p.X > 320 Then
                    Exit Sub
                End If
                If p.Y < 0 Or p.Y > 240 Then
                    Exit Sub
                End If

                'Send click request to the device
                frmMain.SerialPort1.BaseStream.Flush()
                ' Clears pending bytes so that the acknowledgement waited for next can only be the
                ' reply to this command.
                If frmMain.SerialPort1.BytesToRead > 0 Then frmMain.SerialPort1.ReadExisting()
                ' Each byte of the sequence waits up to 1 s for a one-byte reply, which is
                ' discarded before the next byte is sent. If any reply is missing, the rest of the
                ' sequence is abandoned.
                SendByte(18)
                If WaitForBytesWithTimeout(1, 1000) = False Then
                    Exit Sub
                End If
                frmMain.SerialPort1.ReadExisting()
                ' Coordinates are sent high byte first. For example, X = 300 is sent as 1, then
                ' 44.
                SendByte(CByte(p.X >> 8))
                If WaitForBytesWithTimeout(1, 1000) = False Then
                    Exit Sub
                End If
                frmMain.SerialPort1.ReadExisting()
                SendByte(CByte(p.X And &HFF))
                If WaitForBytesWithTimeout(1, 1000) = False Then
                    Exit Sub
                End If
                frmMain.SerialPort1.ReadExisting()
                SendByte(CByte(p.Y >> 8))
                If WaitForBytesWithTimeout(1, 1000) = False Then
                    Exit Sub
                End If
                frmMain.SerialPort1.ReadExisting()
                ' No reply is awaited after the last byte. Its reply stays pending and is
                ' discarded by TimerTick unless it equals 0x47.
                SendByte(CByte(p.Y And &HFF))


            ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
                'Minimize the window
                If Not Minimized Then
                    ' The compact size just fits the picture box at the origin, with the toolbar
                    ' hidden.
                    Me.SuspendLayout()
                    Me.Size = New Size(325, 272)
                    VirtualScreen.Location = New Point(0, 0)
                    Me.ToolStrip.Visible = False
                    Me.ResumeLayout()
                    Minimized = True
                Else
                    'Maximize the form
                    Me.SuspendLayout()
                    ' Restores the toolbar and the picture box position used by the full layout.
                    Me.ToolStrip.Visible = True
                    VirtualScreen.Location = New Point(40, 75)
                    Me.Size = New Size(400, 655)
                    Me.ResumeLayout()
                    Minimized = False
                End If

            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Maps a click on the form background to a device button code. The position is converted to
    ''' client coordinates and tested against fixed rectangles with strict bounds. No two rectangles
    ''' overlap, so one click sends at most one code.
    ''' </summary>
    Private Sub FormClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        ' The position is taken from the current cursor, because the Click event arguments carry
        ' no location.
        Dim p As Point = Me.PointToClient(Cursor.Position)
        'Send click request to the device
        'The button areas are measured on the background image
        'MODE Button click
        If (p.X > 248 And p.X < 324 And p.Y > 339 And p.Y < 377) Then
            ' The codes sent here match those sent by KeyHandler for the same buttons, so mouse
            ' and keyboard drive the device identically.
            SendByte(CByte(&HFC))
        End If
        'HELP BUTTON click
        If (p.X > 84 And p.X < 160 And p.Y > 339 And p.Y < 377) Then
            SendByte(CByte(&HFA))
        End If
        'PLUS Button click
        If (p.X > 16 And p.X < 92 And p.Y > 414 And p.Y < 452) Then
            SendByte(CByte(&HFB))
        End If
        'POWER Button click
        If (p.X > 16 And p.X < 92 And p.Y > 500 And p.Y < 540) Then
            SendByte(CByte(&HF9))
        End If
        'MINUS Button clicke
        If (p.X > 246 And p.X < 322 And p.Y > 574 And p.Y < 611) Then
            SendByte(CByte(&HFE))
        End If
        'ENTER Button click
        If (p.X > 177 And p.X < 229 And p.Y > 450 And p.Y < 503) Then
            SendByte(CByte(&HF8))
        End If
        'BUP Button click
        If (p.X > 177 And p.X < 229 And p.Y > 394 And p.Y < 449) Then
            SendByte(CByte(&HF4))
        End If
        'BDOWm Button click
        If (p.X > 177 And p.X < 229 And p.Y > 503 And p.Y < 560) Then
            SendByte(CByte(&HF5))
        End If
        'BLEFT Button click
        If (p.X > 120 And p.X < 177 And p.Y > 450 And p.Y < 503) Then
            SendByte(CByte(&HF6))
        End If
        'BRIGHT Button click
        If (p.X > 229 And p.X < 286 And p.Y > 450 And p.Y < 503) Then
            SendByte(CByte(&HF7))
        End If
    End Sub

    ''' <summary>
    ''' Each arrow or numeric keypad key sends the same code as the matching background button in
    ''' FormClick. Left and NumPad4 send the same code, as do Right and NumPad6. Unlisted keys are
    ''' ignored.
    ''' </summary>
    Private Sub KeyHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        'Send the device button code for the pressed key
        Try
            ' SendByte already returns False on a port failure, so this Try only guards the
            ' PerformClick calls.
            Select Case e.KeyCode
                Case Keys.Left
                    SendByte(CByte(&HF6))
                Case Keys.NumPad4
                    SendByte(CByte(&HF6))
                Case Keys.Right
                    SendByte(CByte(&HF7))
                Case Keys.NumPad6
                    SendByte(CByte(&HF7))
                Case Keys.Up
                    SendByte(CByte(&HF4))
                Case Keys.Down
                    SendByte(CByte(&HF5))
                Case Keys.Enter
                    SendByte(CByte(&HF8))
                Case Keys.NumPad9
                    SendByte(CByte(&HFC))
                Case Keys.NumPad8
                    SendByte(CByte(&HFB))
                Case Keys.NumPad5
                    SendByte(CByte(&HF9))
                Case Keys.NumPad7
                    SendByte(CByte(&HFA))
                Case Keys.Add
                    ' PerformClick runs the button's handler, so the Connect.Checked check and the
                    ' saved setting apply to keyboard use as well.
                    SpeedPlus.PerformClick()
                Case Keys.Subtract
                    SpeedMinus.PerformClick()
            End Select
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Toggles the device state based on the button caption. Disconnecting sends 4 and blanks the
    ''' picture. Connecting sends 3, reattaches the blank image and sends 200 so that frames start
    ''' again.
    ''' </summary>
    Private Sub Connect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Connect.Click
        'Send thermal command to the HandSet
        If Connect.Text = "Disconnect" Then
            ' After this the picture box is empty, which ReadFrame's Nothing check on the previous
            ' image allows for.
            SendByte(4)
            VirtualScreen.Image = Nothing
            Connect.Text = "Connect"
        Else
            ' Unlike Load, this branch does not wait for the acknowledgement. The replies are left
            ' for TimerTick to sort.
            SendByte(3)
            VirtualScreen.Image = ScreenImage
            Connect.Text = "Disconnect"
            'Send handshake byte so the device starts reading frames
            SendByte(200)
        End If

    End Sub

    ''' <summary>
    ''' Asks the device for a new frame without changing any state.
    ''' </summary>
    Private Sub Refresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Refresh.Click
        'Send the handshake byte (and nothing else)
        SendByte(200)
    End Sub

    ''' <summary>
    ''' Only works while Connect is checked. The port's final rate is saved afterward, whether or
    ''' not the change succeeded.
    ''' </summary>
    Private Sub SpeedMinus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SpeedMinus.Click
        If Not Connect.Checked Then
            Exit Sub
        End If
        Me.Cursor = Cursors.WaitCursor
        ' Polling pauses during the exchange so that TimerTick cannot consume the reply bytes that
        ' ReduceSpeed waits for.
        COMTimer.Stop()
        ReduceSpeed()
        COMTimer.Start()
        Me.Cursor = Cursors.Arrow
        ' Copies the rate the port ended on into the shared connection settings before saving
        ' them.
        frmMain.Connection.BaudRate = frmMain.SerialPort1.BaudRate
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Mirrors SpeedMinus_Click, but calls IncreaseSpeed.
    ''' </summary>
    Private Sub SpeedPlus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SpeedPlus.Click
        If Not Connect.Checked Then
            Exit Sub
        End If
        Me.Cursor = Cursors.WaitCursor
        COMTimer.Stop()
        IncreaseSpeed()
        COMTimer.Start()
        Me.Cursor = Cursors.Arrow
        frmMain.Connection.BaudRate = frmMain.SerialPort1.BaudRate
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Lowers the baud rate in one step. The throttle value is derived from the current rate as
    ''' 12500000 / rate − 1, then increased by a step that grows with its size. The device is told
    ''' the new value through a 0x3B command, and the link is then checked with a test transfer at
    ''' the new rate.
    ''' </summary>
    Private Sub ReduceSpeed()
        Dim throttle As Integer
        Dim firstControlByte As Integer = 0

        ' CInt rounds to the nearest integer. For example, 115200 baud gives 12500000 / 115200 − 1
        ' ≈ 107.5, which becomes 108.
        throttle = CInt((12500000 / frmMain.SerialPort1.BaudRate) - 1)
        ' Above 115 the link is treated as already at its slowest, and nothing is sent.
        If throttle > 115 Then Exit Sub
        Dim originalBaudRate As Integer = frmMain.SerialPort1.BaudRate
        ' Larger throttle values take larger steps. For example, 250000 baud gives 49, plus 10 is
        ' 59, and 12500000 / 60 ≈ 208333 baud.
        If throttle > 75 Then
            throttle += 40
        ElseIf throttle > 50 Then
            throttle += 20
        ElseIf throttle > 25 Then
            throttle += 10
        Else
            throttle += 1
        End If

        ' Opens the exchange. The device is expected to answer with a byte of 75 before the new
        ' value is sent.
        SendByte(CByte(&H3B))

        ' Bytes other than 75 are read and ignored. Each wait has its own 1 s limit, so a steady
        ' stream of other bytes keeps the loop running.
        Do Until firstControlByte = 75
            If WaitForBytesWithTimeout(1, 1000) = False Then
                'The throttle command was not accepted by the servers, 
                'There is nothing we can do and thus revert back to the original speed
                throttle += 5
                ' 100000000 / ((throttle + 1) * 8) equals 12500000 / (throttle + 1), the inverse
                ' of the throttle computed from BaudRate above. On this path the port keeps the
                ' rate it had on entry.
                frmMain.SerialPort1.BaudRate = originalBaudRate
                SpeedLabel.Text = Math.Floor(frmMain.SerialPort1.BaudRate / 1000).ToString + "kb/s"
                ToolStrip.Refresh()
                Exit Sub
            Else
                ' ReadByte returns an int, so the value compares directly with 75.
                firstControlByte = frmMain.SerialPort1.ReadByte
            End If
        Loop

        'If we get here then all is good
        'Send third control byte, this commits the speed change
        If frmMain.SerialPort1.BytesToRead > 0 Then frmMain.SerialPort1.ReadExisting()
        ' The largest value sent here is 115 + 40 = 155, which fits in a byte.
        SendByte(CByte(throttle))
        ' From here on, every failure path sets the rate computed from throttle + 5, rather than
        ' the rate the port had on entry.
        If WaitForBytesWithTimeout(1, 1000) = False Then
            'The throttle command was not accepted by the servers, 
            'There is nothing we can do and thus revert back to the original speed
            throttle += 5
            ' 100000000 / ((t + 1) × 8) equals 12500000 / (t + 1). For example, t = 64 gives about
            ' 192308 baud.
            frmMain.SerialPort1.BaudRate = CInt(100000000 / ((throttle + 1) * 8))
            SpeedLabel.Text = Math.Floor(frmMain.SerialPort1.BaudRate / 1000).ToString + "kb/s"
            ToolStrip.Refresh()
            Exit Sub
        Else
            'The server accepted the change of speed
            frmMain.SerialPort1.ReadExisting()
            ' The acknowledgement was read at the old rate, so it is discarded before the port
            ' switches.
            frmMain.SerialPort1.BaudRate = CInt(100000000 / ((throttle + 1) * 8))
            frmMain.SerialPort1.BaseStream.Flush()
            If frmMain.SerialPort1.BytesToRead > 0 Then frmMain.SerialPort1.ReadExisting()

        End If
        ' This 75 is sent at the new rate. ReadFrameTest then expects the device to send a test
        ' block.
        SendByte(75)
        'Test the speed
        If ReadFrameTest() Then
            ' A second 75 follows a successful test; the label is only updated on this path.
            SendByte(75)
            SpeedLabel.Text = Math.Floor(frmMain.SerialPort1.BaudRate / 1000).ToString + "kb/s"
            ToolStrip.Refresh()
        Else
            'Server accepted the speed change but this connection cannot handle it
            throttle += 5
            ' If the test fails, the rate for throttle + 5 is used, and the label shows it.
            frmMain.SerialPort1.BaudRate = CInt(100000000 / ((throttle + 1) * 8))
            SpeedLabel.Text = Math.Floor(frmMain.SerialPort1.BaudRate / 1000).ToString + "kb/s"
            ToolStrip.Refresh()
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Raises the baud rate in one step. It uses the same throttle formula and the same 0x3B
    ''' exchange as ReduceSpeed, but subtracts from the throttle. Unlike ReduceSpeed, it updates the
    ''' label before the test transfer.
    ''' </summary>
    Private Sub IncreaseSpeed()
        Dim throttle As Integer
        Dim firstControlByte As Integer = 0

        ' For example, 115200 baud gives a throttle of 108.
        throttle = CInt((12500000 / frmMain.SerialPort1.BaudRate) - 1)
        ' Below 10 the rate is treated as at its fastest. The smallest value this method can reach
        ' is 10 − 1 = 9, which is 1250000 baud.
        If throttle < 10 Then Exit Sub
        Dim originalBaudRate As Integer = frmMain.SerialPort1.BaudRate
        ' For example, 108 − 30 = 78, and 12500000 / 79 ≈ 158228 baud.
        If throttle > 75 Then
            throttle -= 30
        ElseIf throttle > 50 Then
            throttle -= 20
        ElseIf throttle > 26 Then
            throttle -= 10
        Else
            throttle -= 1
        End If

        ' Opens the exchange. A reply of 75 is needed before the new value is sent.
        SendByte(CByte(&H3B))

        ' As in ReduceSpeed, bytes other than 75 are skipped, and each byte has its own 1 s wait.
        Do Until firstControlByte = 75
            If WaitForBytesWithTimeout(1, 1000) = False Then
                'The throttle command was not accepted by the servers, 
                'There is nothing we can do and thus revert back to the original speed
                throttle += 5
                frmMain.SerialPort1.BaudRate = originalBaudRate
                SpeedLabel.Text = Math.Floor(frmMain.SerialPort1.BaudRate / 1000).ToString + "kb/s"
                ToolStrip.Refresh()
                Exit Sub
            Else
                firstControlByte = frmMain.SerialPort1.ReadByte
            End If
        Loop

        'If we get here then all is good
        'Send third control byte, this commits the speed change
        If frmMain.SerialPort1.BytesToRead > 0 Then frmMain.SerialPort1.ReadExisting()
        ' The value sent is the new throttle. The reply is awaited at the old rate.
        SendByte(CByte(throttle))

        If WaitForBytesWithTimeout(1, 1000) = False Then
            'The throttle command was not accepted by the servers, 
            'There is nothing we can do and thus revert back to the original speed
            throttle += 5
            ' A missing reply leaves the port at the rate for throttle + 5.
            frmMain.SerialPort1.BaudRate = CInt(100000000 / ((throttle + 1) * 8))
            SpeedLabel.Text = Math.Floor(frmMain.SerialPort1.BaudRate / 1000).ToString + "kb/s"
            ToolStrip.Refresh()
            Exit Sub
        Else
            'The server accepted the change of speed
            frmMain.SerialPort1.ReadExisting()
            ' The port switches only after the old-rate acknowledgement has been discarded.
            frmMain.SerialPort1.BaudRate = CInt(100000000 / ((throttle + 1) * 8))
            frmMain.SerialPort1.BaseStream.Flush()
            If frmMain.SerialPort1.BytesToRead > 0 Then frmMain.SerialPort1.ReadExisting()
            'Update the screen
            SpeedLabel.Text = Math.Floor(frmMain.SerialPort1.BaudRate / 1000).ToString + "kb/s"
            ToolStrip.Refresh()
            ' Starts the test transfer at the new rate. ReadFrameTest then waits for the device's
            ' block.
            SendByte(75)
            'Test the speed
            If ReadFrameTest() Then
                'Connection works at this speed
                SendByte(75)
            Else
                'Server accepted the speed change but this connection cannot handle it
                throttle += 5
                ' If the test block does not arrive, the rate for throttle + 5 is used instead.
                frmMain.SerialPort1.BaudRate = CInt(100000000 / ((throttle + 1) * 8))
                SpeedLabel.Text = Math.Floor(frmMain.SerialPort1.BaudRate / 1000).ToString + "kb/s"
                ToolStrip.Refresh()
                Exit Sub
            End If
        End If

    End Sub


    'Sends a byte to the serial port with error check
    Private Function SendByte(ByVal data As Byte) As Boolean
        ' Only the first element is written, so the second element of the two-element buffer is
        ' never sent.
        Dim buffer() As Byte
        ReDim buffer(0 To 1)
        buffer(0) = data
        Try
            frmMain.SerialPort1.Write(buffer, 0, 1)
            frmMain.SerialPort1.BaseStream.Flush()
        Catch
            Return False
        End Try
        Return True
    End Function

    'Waits for data to arrive with timeout in ms 
    'returns false if we have a timeout condition
    Private Function WaitForBytesWithTimeout(ByVal bytes As Integer, ByVal msTimeout As Integer) As Boolean
        ' Busy-waits on the UI thread until at least the given number of bytes is pending. It
        ' returns True at once if they are already there, and False on the deadline or on a port
        ' exception. It never consumes the bytes.
        Dim timeout As Date = Now.AddMilliseconds(msTimeout)
        Try
            Do While frmMain.SerialPort1.BytesToRead < bytes
                If Now > timeout Then
                    Return False
                End If
            Loop
        Catch
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Writes the 54-byte BMP header once at the start of BitmapStream: a 14-byte file header
    ''' followed by a 40-byte info header. The width, height and 24-bit depth it records must match
    ''' the 3 bytes per pixel and the 230454-byte layout that ReadFrame writes, or Image.FromStream
    ''' will misread the pixels.
    ''' </summary>
    Private Sub BuildBitmapHeader()

        ' Writing starts at offset 0, so calling this again rewrites the same bytes in place.
        BitmapStream.Seek(0, IO.SeekOrigin.Begin)
        'This loads the bitmap header
        'The first 2 fields
        BitmapStream.WriteByte(CByte(&H42))
        BitmapStream.WriteByte(CByte(&H4D))
        'The 3rd field
        'Bitmap Size
        '230454 = 54 bytes header + 230400 bytes of pixel data
        BitmapStream.WriteByte(CByte(&H36))
        ' Multi-byte BMP fields are little-endian, so the low byte is written first.
        BitmapStream.WriteByte(CByte(&H84))
        BitmapStream.WriteByte(CByte(&H3))
        BitmapStream.WriteByte(CByte(&H0))
        'The reserved fields are always zero
        BitmapStream.WriteByte(CByte(&H0))
        BitmapStream.WriteByte(CByte(&H0))
        BitmapStream.WriteByte(CByte(&H0))
        BitmapStream.WriteByte(CByte(&H0))
        'The 4th field
        BitmapStream.WriteByte(CByte(&H36))
        ' This field is the offset of the pixel data, which is why ReadFrame stops writing below
        ' offset 54.
        BitmapStream.WriteByte(CByte(&H0))
        BitmapStream.WriteByte(CByte(&H0))
        BitmapStream.WriteByte(CByte(&H0))
        'The 5th field
        BitmapStream.WriteByte(CByte(&H28))
        BitmapStream.WriteByte(CByte(&H0))
        BitmapStream.WriteByte(CByte(&H0))
        BitmapStream.WriteByte(CByte(&H0))
        'The 6th field
        'Width of screen
        BitmapStream.WriteByte(CByte(&H40))
        ' The height in the next field is positive, which marks the rows as stored bottom-up;
        ' ReadFrame's horizontal flip relies on this.
        BitmapStream.WriteByte(CByte(&H1))
        BitmapStream.WriteByte(CByte(&H0))
        BitmapStream.WriteByte(CByte(&H0))
        'The 7th field
        'Height of screen
        BitmapStream.WriteByte(CByte(&HF0))
        BitmapStream.WriteByte(CByte(&H0))
        BitmapStream.WriteByte(CByte(&H0))
        BitmapStream.WriteByte(CByte(&H0))
        'The 8th field
        BitmapStream.WriteByte(CByte(&H1))
        BitmapStream.WriteByte(CByte(&H0))
        'The 9th field
        BitmapStream.WriteByte(CByte(&H18))
        BitmapStream.WriteByte(CByte(&H0))
        'The 10th field
        BitmapStream.WriteByte(CByte(&H0))
        BitmapStream.WriteByte(CByte(&H0))
        BitmapStream.WriteByte(CByte(&H0))
        BitmapStream.WriteByte(CByte(&H0))
        'The 11th field
        BitmapStream.WriteByte(CByte(&H0))
        ' The image size field repeats the 230400 pixel bytes in the same low-byte-first order.
        BitmapStream.WriteByte(CByte(&H84))
        BitmapStream.WriteByte(CByte(&H3))
        BitmapStream.WriteByte(CByte(&H0))
        'The 12th field
        BitmapStream.WriteByte(CByte(&H0))
        BitmapStream.WriteByte(CByte(&H0))
        BitmapStream.WriteByte(CByte(&H0))
        BitmapStream.WriteByte(CByte(&H0))
        'The 13th field
        BitmapStream.WriteByte(CByte(&H0))
        BitmapStream.WriteByte(CByte(&H0))
        BitmapStream.WriteByte(CByte(&H0))
        BitmapStream.WriteByte(CByte(&H0))
        'The 14th field
        BitmapStream.WriteByte(CByte(&H0))
        BitmapStream.WriteByte(CByte(&H0))
        BitmapStream.WriteByte(CByte(&H0))
        BitmapStream.WriteByte(CByte(&H0))
        'The 15th field
        BitmapStream.WriteByte(CByte(&H0))
        BitmapStream.WriteByte(CByte(&H0))
        BitmapStream.WriteByte(CByte(&H0))
        BitmapStream.WriteByte(CByte(&H0))

    End Sub

    ''' <summary>
    ''' Fills palette indices 0 to 255. Several entries repeat the same colour, so different indices
    ''' in a frame can produce identical pixels.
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
        ' Entries 16 to 31 step from black to white in steps of 17.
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
        Palette(152) = Color.FromArgb(255, 127, 186, 255)
        Palette(153) = Color.FromArgb(255, 40, 74, 210)
        Palette(154) = Color.FromArgb(255, 31, 76, 230)
        Palette(155) = Color.FromArgb(255, 46, 85, 230)
        Palette(156) = Color.FromArgb(255, 60, 103, 240)
        Palette(157) = Color.FromArgb(255, 53, 102, 212)
        Palette(158) = Color.FromArgb(255, 72, 118, 212)
        Palette(159) = Color.FromArgb(255, 68, 102, 169)
        ' Entries 160 to 176 are all black.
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
        ' Entries 177 to 239 form a grey ramp rising by 4 per index, ending at 252.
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
        ' Entries 240 to 255 are all white.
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

End Class
