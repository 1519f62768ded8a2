Imports System.IO

Public Class frmOTR700VI

    ''' <summary>
    ''' Selects the colour table ReadFrame uses: 0 is the built-in table from BuildPalette, and 1 to
    ''' 4 are Palette1 to Palette4, which LoadPalette fills. The H, I, J and K frame types in
    ''' TimerTick set it, and it stays set for later F and G frames.
    ''' </summary>
    Public ActivePalette As Integer = 0
    ''' <summary>
    ''' Blank 240 by 320 bitmap shown while connected. ReadFrame never disposes it, because
    ''' DisconnectBtn_Click puts this same object back into the picture box.
    ''' </summary>
    Public image As New Bitmap(240, 320, Imaging.PixelFormat.Format24bppRgb)
    ''' <summary>
    ''' Each table is declared with upper bound 256, so it has 257 slots. Only indices 0 to 255 are
    ''' filled, and a frame's palette index is a single byte, so the last slot is never read.
    ''' </summary>
    Dim Palette(256) As Color
    Dim Palette1(256) As Color
    Dim Palette2(256) As Color
    Dim Palette3(256) As Color
    Dim Palette4(256) As Color
    Dim Palette5(256) As Color
    Private CurrentScreen As Integer
    ''' <summary>
    ''' Set when a serial call throws. TimerTick then closes the form, and the FormClosing handler
    ''' skips sending the exit command to a port that is already failing.
    ''' </summary>
    Private COMErrorFlag As Boolean = False
    ''' <summary>
    ''' Start time for the transfer figure shown in Label1, taken just after the frame header is
    ''' read.
    ''' </summary>
    Private MasterTimer As Date
    Private Bitmap(230453) As Byte
    ''' <summary>
    ''' Filled from the identification reply in the Load handler, as is Version.
    ''' </summary>
    Private Model As Integer
    Private Version As Integer
    ''' <summary>
    ''' True only while ReadFrame handles a G to K frame, which carries a marker byte and a 16-bit
    ''' checksum before the length.
    ''' </summary>
    Private UsingErrorCheck As Boolean = False
    ''' <summary>
    ''' Holds a complete 24-bit BMP file: the 54-byte header from BuildBitmapHeader, then 230400
    ''' pixel bytes that ReadFrame overwrites in place for each frame. Image.FromStream reads from
    ''' this stream, and it is never closed, so it stays available to the images built from it.
    ''' </summary>
    Dim BitmapStream As New IO.MemoryStream
    ''' <summary>
    ''' True while the compact view set up by a non-left click in ScreenClick is shown.
    ''' </summary>
    Private Minimized As Boolean = False

    Public Const SCREEN_SCAN As Integer = 0
    Public Const SCREEN_EVENT As Integer = 1
    Public Const SCREEN_FILE As Integer = 2
    Public Const SCREEN_LTS As Integer = 3

    ''' <summary>
    ''' Window message and hit-test results that WndProc uses to make the borderless form draggable.
    ''' </summary>
    Private Const WM_NCHITTEST As Integer = &H84
    Private Const HTCLIENT As Integer = 1
    Private Const HTCAPTION As Integer = 2

    ''' <summary>
    ''' WM_NCHITTEST carries the cursor's screen position, with X in the low 16 bits and Y in the
    ''' high 16 bits of LParam. It is converted to client coordinates so it can be tested against
    ''' the button rectangles that FormClick also uses; the two sets must be kept in step.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Dim listen As System.Drawing.Point

        Select Case m.Msg
            Case WM_NCHITTEST
                listen.X = m.LParam.ToInt32 And &HFFFF
                listen.Y = m.LParam.ToInt32 >> 16
                listen = Me.PointToClient(listen)
                ' The base handler runs first so that m.Result holds the default hit-test answer,
                ' which the rest of this case may replace.
                MyBase.WndProc(m)
                ' Inside a button rectangle the default HTCLIENT result is left alone, so the
                ' click reaches the form's Click handler instead of starting a window drag.
                If listen.X > 246 And listen.X < 322 And listen.Y > 356 And listen.Y < 393 Then Exit Sub 'Up
                If listen.X > 30 And listen.X < 107 And listen.Y > 355 And listen.Y < 393 Then Exit Sub 'Right
                If listen.X > 269 And listen.X < 346 And listen.Y > 420 And listen.Y < 457 Then Exit Sub 'Zoom
                If listen.X > 7 And listen.X < 83 And listen.Y > 419 And listen.Y < 456 Then Exit Sub 'Left
                If listen.X > 247 And listen.X < 322 And listen.Y > 485 And listen.Y < 522 Then Exit Sub 'Menu
                If listen.X > 30 And listen.X < 106 And listen.Y > 485 And listen.Y < 522 Then Exit Sub 'Soft
                If listen.X > 140 And listen.X < 213 And listen.Y > 404 And listen.Y < 478 Then Exit Sub 'Return
                If listen.X > 134 And listen.X < 220 And listen.Y > 361 And listen.Y < 396 Then Exit Sub 'Up Arrow
                If listen.X > 133 And listen.X < 220 And listen.Y > 483 And listen.Y < 520 Then Exit Sub 'Down Arrow
                If listen.X > 96 And listen.X < 132 And listen.Y > 397 And listen.Y < 484 Then Exit Sub 'Left Arrow
                If listen.X > 221 And listen.X < 258 And listen.Y > 397 And listen.Y < 484 Then Exit Sub 'Right Arrow
                If listen.X > 208 And listen.Y > 543 Then Exit Sub 'Minimize
                ' Anywhere else in the client area the result becomes HTCAPTION, so pressing there
                ' drags the window like a title bar.
                If m.Result = New System.IntPtr(HTCLIENT) Then m.Result = New System.IntPtr(HTCAPTION)

            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub

    ''' <summary>
    ''' Runs the entry handshake in order. It disables the main form and suspends its connection
    ''' thread, sends 3 and waits up to a second for one reply byte, then asks for model and version
    ''' with 203. Finally it sends 40 and starts ComTimer so that TimerTick receives frames. Any
    ''' timeout closes the form, and the FormClosing handler undoes the first step.
    ''' </summary>
    Private Sub frmVirtualScreen_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        frmMain.Enabled = False
        PictureBox1.Image = image
        BuildPalette()
        BuildBitmapHeader()
        AutoMax.Text = Math.Floor(frmMain.SerialPort1.BaudRate / 1000).ToString & "kb/s"

        'Halt all PriteNor processing
        frmMain.ConnectionManagerThread.Suspend()
        'Now send start OTR700 VI Mode command
        SendByte(3)
        If WaitForBytesWithTimeout(1, 1000) = False Then
            Me.Close()
            Exit Sub
        End If
        ' The reply to command 3 is only an acknowledgement. It is discarded so it is not read as
        ' the first byte of the model reply.
        frmMain.SerialPort1.ReadExisting()

        'Let's get the model and version number.
        SendByte(203)
        If WaitForBytesWithTimeout(3, 1000) = False Then
            Me.Close()
            Exit Sub
        End If

        ' The reply is read as a model byte, then a second byte that replaces it, then a 16-bit
        ' version sent high byte first. For example, bytes 1, 2, 3, 4 give Model 2 and Version 772
        ' (3 × 256 + 4).
        Model = frmMain.SerialPort1.ReadByte
        Model = frmMain.SerialPort1.ReadByte        'Twice to yield 2nd byte intentionally.
        Version = frmMain.SerialPort1.ReadByte
        Version = Version << 8
        Version = Version Or frmMain.SerialPort1.ReadByte
        ' Anything left over is dropped so TimerTick starts on an empty buffer.
        If frmMain.SerialPort1.BytesToRead > 0 Then frmMain.SerialPort1.ReadExisting()

        'Now we start returning screens.
        SendByte(40)
        ComTimer.Start()
    End Sub

    ''' <summary>
    ''' Reverses the Load handler's setup. This also runs when Load closes the form after a timeout,
    ''' so the main form is re-enabled and its thread resumed on every exit path.
    ''' </summary>
    Private Sub frmVirtualScreen_Close(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' After a lost port no exit command is sent, since SendByte would fail again.
        If COMErrorFlag = False Then
            SendByte(4) 'Exit OTR700 VI Mode
        End If
        frmMain.Enabled = True
        frmMain.ConnectionManagerThread.Resume()
    End Sub

    ''' <summary>
    ''' Polled by ComTimer. The first waiting byte is a type code that picks the handler, and each
    ''' handler reads the rest of its own message. An unrecognised code therefore means the stream
    ''' position is lost, until the catch-all branch drops the buffer.
    ''' </summary>
    Private Sub TimerTick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComTimer.Tick
        Dim resync As Boolean = False
        If COMErrorFlag = True Then
            Me.Close()
            Exit Sub
        End If

        Dim buffer As Integer
        Try
            ' BytesToRead is checked inside the Try because it throws once the port is gone, which
            ' is taken as a disconnection.
            If frmMain.SerialPort1.BytesToRead = 0 Then Exit Sub 'Nothing to do
            ' More than 100000 waiting bytes is taken as lost framing, and the whole buffer is
            ' thrown away rather than parsed.
            If frmMain.SerialPort1.BytesToRead > 100000 Then frmMain.SerialPort1.ReadExisting() : Exit Sub 'Something's amiss - Let's dump our buffer
        Catch ex As Exception
            COMErrorFlag = True 'We've lost the COM Port (Disconnected?)
            Me.Close()
            Exit Sub
        End Try
        buffer = frmMain.SerialPort1.ReadByte
        If buffer = 70 Then 'F = Screen Shot normal
            UsingErrorCheck = False
            ' ReadFrame waits on the port from the UI thread, so the wait cursor covers the time
            ' the form is blocked.
            Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
            ReadFrame()
            Me.Cursor = System.Windows.Forms.Cursors.Arrow
        ElseIf buffer = 71 Then 'G = Screen Shot (Error Checked) normal
            UsingErrorCheck = True
            Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
            ReadFrame()
            Me.Cursor = System.Windows.Forms.Cursors.Arrow
            UsingErrorCheck = False
        ElseIf buffer = 72 Then 'H = Screen Shot (Error Checked) switch palette
            ' H to K select Palette1 to Palette4 before decoding. The choice stays in effect for
            ' later frames, because nothing here resets ActivePalette.
            ActivePalette = 1
            UsingErrorCheck = True
            Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
            ReadFrame()
            Me.Cursor = System.Windows.Forms.Cursors.Arrow
            UsingErrorCheck = False
        ElseIf buffer = 73 Then 'I = Screen Shot (Error Checked) switch palette
            ActivePalette = 2
            UsingErrorCheck = True
            Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
            ReadFrame()
            Me.Cursor = System.Windows.Forms.Cursors.Arrow
            UsingErrorCheck = False
        ElseIf buffer = 74 Then 'J = Screen Shot (Error Checked) switch palette
            ActivePalette = 3
            UsingErrorCheck = True
            Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
            ReadFrame()
            Me.Cursor = System.Windows.Forms.Cursors.Arrow
            UsingErrorCheck = False
        ElseIf buffer = 75 Then 'K = Screen Shot (Error Checked) switch palette
            ActivePalette = 4
            UsingErrorCheck = True
            Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
            ReadFrame()
            Me.Cursor = System.Windows.Forms.Cursors.Arrow
            UsingErrorCheck = False
        ElseIf buffer = 68 Then 'D = File Download
            ReadFile()
        ElseIf buffer = 80 Then 'Palette
            ' A palette message is P, then A and L, then a table number and 768 colour bytes. If A
            ' or L does not follow, the remaining bytes stay buffered for the next tick, where
            ' they are read as a type code.
            buffer = frmMain.SerialPort1.ReadByte
            If buffer <> 65 Then Exit Sub
            buffer = frmMain.SerialPort1.ReadByte
            If buffer <> 76 Then Exit Sub
            buffer = frmMain.SerialPort1.ReadByte
            ' Only table numbers 1 to 5 load; any other number leaves the 768 colour bytes in the
            ' buffer.
            If buffer = 1 Then LoadPalette(1)
            If buffer = 2 Then LoadPalette(2)
            If buffer = 3 Then LoadPalette(3)
            If buffer = 4 Then LoadPalette(4)
            If buffer = 5 Then LoadPalette(5)
        Else 'Ignore all other bytes.
            ' An unknown type code means the position in the stream is lost, so every waiting byte
            ' is dropped to resync on the next message.
            frmMain.SerialPort1.ReadExisting()
        End If
    End Sub

    ''' <summary>
    ''' Skips one frame without decoding it. It waits up to three seconds for at least six bytes,
    ''' then reads one byte, plus three more if that byte is 71. It reads the four-byte length,
    ''' waits up to two seconds for that many bytes, then drops everything buffered. False means a
    ''' wait ran out.
    ''' </summary>
    Private Function ReadFrameTest() As Boolean
        Dim Timeout As Date = Now.AddSeconds(3)
        While frmMain.SerialPort1.BytesToRead < 6
            If Now > Timeout Then Return False 'Failed to sync
        End While

        Dim buffer As Integer = frmMain.SerialPort1.ReadByte

        If buffer = 71 Then 'It's theoretically possible for other instances of the byte 0x47 to occur
            buffer = frmMain.SerialPort1.ReadByte 'Potential LTS Protection Code
            buffer = frmMain.SerialPort1.ReadByte 'Always zero
            buffer = frmMain.SerialPort1.ReadByte 'Always zero
        End If

        'Read in the length of the bitmap that follows
        Dim Length As Integer = frmMain.SerialPort1.ReadByte
        ' Length is built high byte first; for example, bytes 00 00 12 34 give 4660.
        Length = Length << 8
        Length = Length Or frmMain.SerialPort1.ReadByte
        Length = Length << 8
        Length = Length Or frmMain.SerialPort1.ReadByte
        Length = Length << 8
        Length = Length Or frmMain.SerialPort1.ReadByte

        Timeout = Now.AddSeconds(2)

        'Wait for entire frame to arrive
        While frmMain.SerialPort1.BytesToRead < Length
            If Now > Timeout Then Return False 'Failed to sync
        End While
        ' Flushing and then reading everything discards the frame along with any bytes queued
        ' behind it.
        frmMain.SerialPort1.BaseStream.Flush()
        frmMain.SerialPort1.ReadExisting()
        Return True
    End Function

    ''' <summary>
    ''' Decodes one screen frame after TimerTick has consumed its type byte. The steps are an
    ''' optional check header, a four-byte length, then run-length pixel data, whose colours are
    ''' written into BitmapStream before the picture box is rebuilt from it. Every rejection sends
    ''' 200 and returns, leaving the displayed picture unchanged.
    ''' </summary>
    Private Sub ReadFrame()
        'Let's turn into a quick frame grabber
        Dim Buffer() As Byte
        Dim i As Integer
        Dim j As Integer
        Dim p As Integer = 0
        Dim num As Integer = 0
        Dim temp As Integer
        Dim counter As Integer = 0
        Dim Max3 As Integer
        Dim Max3SoFar As Integer
        Dim ErrorCheck As Integer
        Dim CheckSum As Integer = 0

        ' In checked frames the first byte must be 255, followed by a 16-bit checksum sent high
        ' byte first.
        If UsingErrorCheck = True Then
            ErrorCheck = frmMain.SerialPort1.ReadByte
            If ErrorCheck <> 255 Then
                SendByte(200) 'Error
                Exit Sub
            End If
            ErrorCheck = frmMain.SerialPort1.ReadByte
            ErrorCheck = ErrorCheck << 8
            ErrorCheck = ErrorCheck Or frmMain.SerialPort1.ReadByte
        End If

        'Read in the length of the bitmap that follows
        Max3 = frmMain.SerialPort1.ReadByte
        ' Max3 is the byte count of the pixel data, sent as four bytes high byte first. A first
        ' byte of 128 or more sets the sign bit, so the value goes negative and the frame is
        ' rejected below.
        Max3 = Max3 << 8
        Max3 = Max3 Or frmMain.SerialPort1.ReadByte
        Max3 = Max3 << 8
        Max3 = Max3 Or frmMain.SerialPort1.ReadByte
        Max3 = Max3 << 8
        Max3 = Max3 Or frmMain.SerialPort1.ReadByte
        If Max3 < 0 Then
            SendByte(200) 'Error
            Exit Sub
        End If


        'Now we must read in the entire frame
        Dim Timeout As Date = Now.AddMilliseconds(500)
        ' The 500 ms limit measures silence, not total time. It restarts each time BytesToRead
        ' grows, so a slow but steady transfer is never cut off, while a half-second stall rejects
        ' the frame.
        MasterTimer = Now

        'Wait for entire frame to arrive
        While frmMain.SerialPort1.BytesToRead < Max3
            If frmMain.SerialPort1.BytesToRead > num Then
                num = frmMain.SerialPort1.BytesToRead
                Timeout = Now.AddMilliseconds(500)
            ElseIf Now > Timeout Then  'We're going to assume an error
                SendByte(200) 'Error
                Exit Sub
            End If
        End While

        ' Buffer gets Max3 + 1 elements because the upper bound is inclusive; only the first Max3
        ' are filled and decoded.
        ReDim Buffer(Max3)
        ' Shows the time from just after the header until the whole frame was buffered, together
        ' with the port speed.
        Label1.Text = Math.Floor(Now.Subtract(MasterTimer).TotalMilliseconds).ToString & "ms @ " & Math.Floor(frmMain.SerialPort1.BaudRate / 1000).ToString & "kb/s"
        frmMain.ReadSerialPortFully(Buffer, Max3)

        'Scan down the frame
        If UsingErrorCheck = True Then
            ' The checksum is the plain sum of the data bytes modulo 65536. For example, data
            ' bytes 200, 100 and 10 sum to 310, which must equal the 16-bit value read from the
            ' header.
            For j = 0 To Max3 - 1
                CheckSum += Buffer(j)
            Next
            CheckSum = CheckSum Mod 65536
            If CheckSum <> ErrorCheck Then
                SendByte(200) 'Error
                Exit Sub
            End If
        End If

        ' temp starts at the last byte of the 230454-byte BMP: 54 header bytes plus 240 × 320 × 3
        ' = 230400 pixel bytes, at offsets 54 to 230453.
        temp = 230453


        ' The data is pairs of run length and palette index. The pair 5, 7 paints five pixels with
        ' entry 7, which is white in the built-in table; a run of zero paints nothing.
        While (i < Max3)
            counter = Buffer(i)
            i += 1
            p = Buffer(i)
            i += 1

            For counter2 As Integer = 1 To counter

                ' Each pixel takes three bytes going backwards from temp: red at temp, green at
                ' temp - 1 and blue at temp - 2. This gives the blue, green, red order a 24-bit
                ' BMP stores, so built-in entry 15 (255, 128, 0) becomes file bytes 0, 128, 255.
                If ActivePalette = 0 Then
                    BitmapStream.Seek(temp, SeekOrigin.Begin)
                    BitmapStream.WriteByte((Palette(p).ToArgb >> 16) And 255)
                    BitmapStream.Seek(temp - 1, SeekOrigin.Begin)
                    BitmapStream.WriteByte((Palette(p).ToArgb >> 8) And 255)
                    BitmapStream.Seek(temp - 2, SeekOrigin.Begin)
                    BitmapStream.WriteByte(Palette(p).ToArgb And 255)
                ElseIf ActivePalette = 1 Then
                    BitmapStream.Seek(temp, SeekOrigin.Begin)
                    BitmapStream.WriteByte((Palette1(p).ToArgb >> 16) And 255)
                    BitmapStream.Seek(temp - 1, SeekOrigin.Begin)
                    BitmapStream.WriteByte((Palette1(p).ToArgb >> 8) And 255)
                    BitmapStream.Seek(temp - 2, SeekOrigin.Begin)
                    BitmapStream.WriteByte(Palette1(p).ToArgb And 255)
                ElseIf ActivePalette = 2 Then
                    BitmapStream.Seek(temp, SeekOrigin.Begin)
                    BitmapStream.WriteByte((Palette2(p).ToArgb >> 16) And 255)
                    BitmapStream.Seek(temp - 1, SeekOrigin.Begin)
                    BitmapStream.WriteByte((Palette2(p).ToArgb >> 8) And 255)
                    BitmapStream.Seek(temp - 2, SeekOrigin.Begin)
                    BitmapStream.WriteByte(Palette2(p).ToArgb And 255)
                ElseIf ActivePalette = 3 Then
                    BitmapStream.Seek(temp, SeekOrigin.Begin)
                    BitmapStream.WriteByte((Palette3(p).ToArgb >> 16) And 255)
                    BitmapStream.Seek(temp - 1, SeekOrigin.Begin)
                    BitmapStream.WriteByte((Palette3(p).ToArgb >> 8) And 255)
                    BitmapStream.Seek(temp - 2, SeekOrigin.Begin)
                    BitmapStream.WriteByte(Palette3(p).ToArgb And 255)
                ElseIf ActivePalette = 4 Then
                    BitmapStream.Seek(temp, SeekOrigin.Begin)
                    BitmapStream.WriteByte((Palette4(p).ToArgb >> 16) And 255)
                    BitmapStream.Seek(temp - 1, SeekOrigin.Begin)
                    BitmapStream.WriteByte((Palette4(p).ToArgb >> 8) And 255)
                    BitmapStream.Seek(temp - 2, SeekOrigin.Begin)
                    BitmapStream.WriteByte(Palette4(p).ToArgb And 255)
                End If



                temp -= 3

                ' The last pixel lands at offsets 54 to 56, after which temp is 53. Decoding
                ' therefore stops once 76800 pixels (230400 / 3) are written, even if data
                ' remains.
                If temp < 54 Then Exit While

            Next
        End While

        ' BMP rows are stored bottom-up, and each 720-byte row needs no padding. Filling the file
        ' from its end therefore puts the first pixel received at the top right, and the FlipX
        ' below moves it to the top left.
        Dim OldImage As Drawing.Image = PictureBox1.Image
        BitmapStream.Seek(0, SeekOrigin.Begin)
        PictureBox1.Image = Drawing.Image.FromStream(BitmapStream)
        ' The previous decoded image is disposed only after the new one is in place. The shared
        ' blank bitmap is kept, because the Connect button reuses it.
        If OldImage IsNot Nothing AndAlso OldImage IsNot image Then OldImage.Dispose()
        PictureBox1.Image.RotateFlip(RotateFlipType.RotateNoneFlipX)
    End Sub

    ''' <summary>
    ''' A download message is a 16-bit length, a 16-bit checksum, then the data, all high byte
    ''' first. The data is saved to C:\test.001 only when its byte sum modulo 65536 matches. The
    ''' file is created, or emptied if it exists, before anything is read, so a timeout or a bad
    ''' checksum leaves an empty file.
    ''' </summary>
    Private Sub ReadFile()
        Dim Buffer() As Byte
        Dim num As Integer = 0
        Dim CheckSum As Integer = 0
        Dim Check As Integer
        Dim Stream As New System.IO.FileStream("C:\test.001", IO.FileMode.Create)

        Dim Max3 As Integer = frmMain.SerialPort1.ReadByte
        Max3 = Max3 << 8
        Max3 = Max3 Or frmMain.SerialPort1.ReadByte

        ' Buffer gets Max3 + 1 elements because the upper bound is inclusive; only Max3 bytes are
        ' summed and written.
        ReDim Buffer(Max3)

        Check = frmMain.SerialPort1.ReadByte
        Check = Check << 8
        Check = Check Or frmMain.SerialPort1.ReadByte

        ' Same stall timer as in ReadFrame: it resets whenever more bytes arrive and expires after
        ' 500 ms with no progress.
        Dim Timeout As Date = Now.AddMilliseconds(500)

        'Wait for entire frame to arrive
        While frmMain.SerialPort1.BytesToRead < Max3
            If frmMain.SerialPort1.BytesToRead > num Then
                num = frmMain.SerialPort1.BytesToRead
                Timeout = Now.AddMilliseconds(500)
            ElseIf Now > Timeout Then  'We're going to assume an error
                Stream.Close()
                Exit Sub
            End If
        End While

        'Read in the entire Byte Buffer
        frmMain.ReadSerialPortFully(Buffer, Max3)

        'Check the error correction code...
        For i As Integer = 0 To Max3 - 1
            CheckSum += Buffer(i)
        Next
        CheckSum = CheckSum Mod 65536

        If CheckSum <> Check Then Stream.Close() : Exit Sub

        Stream.Write(Buffer, 0, Max3)
        Stream.Close()
    End Sub

    ''' <summary>
    ''' A left click sends the touch command 18, then X and Y as 16-bit values, high byte first. The
    ''' picture box shows the 240 by 320 screen at 1:1, so client coordinates are device pixels; a
    ''' click at (150, 300) sends 18, 0, 150, 1, 44. Any other button toggles a compact view of just
    ''' the screen.
    ''' </summary>
    Private Sub ScreenClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseClick
        Dim p As Point = PictureBox1.PointToClient(Cursor.Position)
        If e.Button = Windows.Forms.MouseButtons.Left Then
            If p.X < 0 Or p.X > 240 Then Exit Sub
            If p.Y < 0 Or p.Y > 320 Then Exit Sub
            ' Waiting input is dropped before the touch command, and the five bytes are spaced 100
            ' ms apart.
            frmMain.SerialPort1.BaseStream.Flush()
            If frmMain.SerialPort1.BytesToRead > 0 Then frmMain.SerialPort1.ReadExisting()
            SendByte(18)
            Threading.Thread.Sleep(100)
            SendByte(p.X >> 8)
            Threading.Thread.Sleep(100)
            SendByte(p.X And 255)
            Threading.Thread.Sleep(100)
            SendByte(p.Y >> 8)
            Threading.Thread.Sleep(100)
            SendByte(p.Y And 255)
        Else
            ' The compact view shrinks the form to the 240 by 320 screen, hides the toolbar,
            ' PictureBox2 and the main form, and gives the window a border. The else branch
            ' restores the 360 by 600 layout with the screen at (58, 23), which is the layout the
            ' button rectangles in FormClick and WndProc are measured against.
            If Not Minimized Then
                Minimized = True
                Me.Size = New Size(240, 320)
                PictureBox1.Location = New Point(0, 0)
                ToolStrip1.Visible = False
                PictureBox2.Visible = False
                frmMain.Visible = False
                Me.FormBorderStyle = FormBorderStyle.FixedSingle
            Else
                Me.FormBorderStyle = FormBorderStyle.None
                Minimized = False
                Me.Size = New Size(360, 600)
                PictureBox1.Location = New Point(58, 23)
                ToolStrip1.Visible = True
                PictureBox2.Visible = True
                frmMain.Visible = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps a click on the form, in client coordinates, to a key code. The rectangles must match
    ''' those in WndProc, or the press starts a window drag and never arrives here. The Soft region
    ''' opens the shutdown confirmation instead of sending a code.
    ''' </summary>
    Private Sub FormClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        Dim p As Point = Me.PointToClient(Cursor.Position)
        If p.X > 246 And p.X < 322 And p.Y > 356 And p.Y < 393 Then SendByte(249) 'Up
        If p.X > 30 And p.X < 107 And p.Y > 355 And p.Y < 393 Then SendByte(250) 'Right
        If p.X > 269 And p.X < 346 And p.Y > 420 And p.Y < 457 Then SendByte(251) 'Zoom
        If p.X > 7 And p.X < 83 And p.Y > 419 And p.Y < 456 Then SendByte(252) 'Left
        If p.X > 247 And p.X < 322 And p.Y > 485 And p.Y < 522 Then SendByte(254) 'Menu
        If p.X > 30 And p.X < 106 And p.Y > 485 And p.Y < 522 Then Shutdown() 'Soft
        If p.X > 140 And p.X < 213 And p.Y > 404 And p.Y < 478 Then SendByte(248) 'Return
        If p.X > 134 And p.X < 220 And p.Y > 361 And p.Y < 396 Then SendByte(244) 'Up Arrow
        If p.X > 133 And p.X < 220 And p.Y > 483 And p.Y < 520 Then SendByte(245) 'Down Arrow
        If p.X > 96 And p.X < 132 And p.Y > 397 And p.Y < 484 Then SendByte(246) 'Left Arrow
        If p.X > 221 And p.X < 258 And p.Y > 397 And p.Y < 484 Then SendByte(247) 'Right Arrow
        If p.X > 208 And p.Y > 543 Then SendByte(206) 'Minimize
    End Sub

    ''' <summary>
    ''' Keyboard shortcuts send the same codes as the on-screen regions: arrows 244 to 247, Enter
    ''' 248, Z the Up code 249, Space the Right code 250, A the Zoom code 251, M the Left code 252
    ''' and S the Menu code 254.
    ''' </summary>
    Private Sub KeyHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        'Left Arrow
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
                SendByte(250)
            Case Keys.Z
                SendByte(249)
            Case Keys.A
                SendByte(251)
            Case Keys.S
                SendByte(254)
        End Select
    End Sub


    Private Sub ForceUpdateBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ForceUpdateBtn.Click
        ' Sends 200, the same byte ReadFrame sends when it rejects a frame.
        SendByte(200)
    End Sub

    Private Sub DisconnectBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DisconnectBtn.Click
        ' The caption holds the connection state. Disconnect sends 4, the exit command also sent
        ' on close, and blanks the screen. Connect sends 3 to re-enter, restores the blank bitmap
        ' and then sends 200.
        If DisconnectBtn.Text = "Disconnect" Then
            SendByte(4)
            PictureBox1.Image = Nothing
            DisconnectBtn.Text = "Connect"
        Else
            SendByte(3)
            PictureBox1.Image = image
            DisconnectBtn.Text = "Disconnect"
            SendByte(200)
        End If
    End Sub

    Private Sub Shutdown()
        ' The default button is No. On Yes, it sends 1 and waits a second for one reply byte; only
        ' then does it send 255 and close the form. With no reply, the form stays open and 255 is
        ' not sent.
        If (MessageBox.Show("Once shut down the instrument CANNOT be restarted remotely. " &
           "Are you sure you want to shut down the instrument?", "Confirm Shutdown", MessageBoxButtons.YesNo,
           MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) = DialogResult.Yes) Then
            'User has accepted his fate!
            SendByte(1)
            If WaitForBytesWithTimeout(1, 1000) = False Then Exit Sub
            SendByte(255)
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Writes one byte and flushes; output has two elements, but only the first is sent. A write
    ''' failure marks the port as lost and closes the form, and callers still continue after this
    ''' returns.
    ''' </summary>
    Private Sub SendByte(ByVal data As Byte)
        Dim output(1) As Byte
        output(0) = data
        Try
            frmMain.SerialPort1.Write(output, 0, 1)
            frmMain.SerialPort1.BaseStream.Flush()
        Catch
            COMErrorFlag = True 'We've lost the COM Port (Disconnected?)
            Me.Close()
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Busy-waits on the calling thread until at least the given number of bytes is buffered,
    ''' without consuming any. It returns false when the time runs out.
    ''' </summary>
    Private Function WaitForBytesWithTimeout(ByVal bytes As Integer, ByVal msTimeout As Integer) As Boolean
        Dim Timeout As Date = Now.AddMilliseconds(msTimeout)
        While frmMain.SerialPort1.BytesToRead < bytes
            If Now > Timeout Then Return False
        End While
        Return True
    End Function

    ''' <summary>
    ''' Reads 256 colour triples in red, green, blue order, 768 bytes in all, and stores them as
    ''' opaque colours in the table chosen by num. The bytes are consumed for any num, but only 1 to
    ''' 5 store them.
    ''' </summary>
    Private Sub LoadPalette(ByVal num As Object)
        Dim red, green, blue As Integer
        For i As Integer = 0 To 255
            red = frmMain.SerialPort1.ReadByte
            green = frmMain.SerialPort1.ReadByte
            blue = frmMain.SerialPort1.ReadByte
            If num = 1 Then Palette1(i) = Drawing.Color.FromArgb(255, red, green, blue)
            If num = 2 Then Palette2(i) = Drawing.Color.FromArgb(255, red, green, blue)
            If num = 3 Then Palette3(i) = Drawing.Color.FromArgb(255, red, green, blue)
            If num = 4 Then Palette4(i) = Drawing.Color.FromArgb(255, red, green, blue)
            If num = 5 Then Palette5(i) = Drawing.Color.FromArgb(255, red, green, blue)
        Next
    End Sub

    ''' <summary>
    ''' Writes the fixed 54-byte header once, at load. ReadFrame only writes at offsets 54 and
    ''' above, so the header stays valid. The first pixel write, at offset 230453, grows the memory
    ''' stream to its full 230454 bytes.
    ''' </summary>
    Private Sub BuildBitmapHeader()
        BitmapStream.Seek(0, SeekOrigin.Begin)
        BitmapStream.WriteByte(&H42) '"BM"
        BitmapStream.WriteByte(&H4D)
        BitmapStream.WriteByte(&H36) 'DWORD bfSize;  36 84 03 00 (00038436h)
        BitmapStream.WriteByte(&H84)
        BitmapStream.WriteByte(&H3)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)  'WORD bfReserved1;
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)  'WORD bfReserved2;
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H36) 'DWORD bfOffBits;  36 00 00 00 (00000036h)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H28) 'DWORD biSize;  28 00 00 00 (00000028h)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&HF0) 'LONG biWidth;  F0 00 00 00 (000000F0h) = 240
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
        ' A positive height marks the rows as stored bottom-up, which is why ReadFrame fills the
        ' file from the end and then flips the image horizontally.
        BitmapStream.WriteByte(&H40) 'LONG biHeight; 40 01 00 00 (00000140h) = 320
        BitmapStream.WriteByte(&H1)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H1) 'WORD biPlanes; 01 00
        BitmapStream.WriteByte(&H0)
        ' At 24 bits per pixel and a width of 240, each row is 720 bytes, already a multiple of
        ' four, so no row padding is needed.
        BitmapStream.WriteByte(&H18) 'WORD biBitCount; 18 00 = 24
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0) 'DWORD biCompression; 00 00 00 00
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0) 'DWORD biSizeImage; 00 84 03 00 (00038400h) = 230400
        BitmapStream.WriteByte(&H84)
        BitmapStream.WriteByte(&H3)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0) 'LONG biXPelsPerMeter; 00 00 00 00
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0) 'LONG biYPelsPerMeter; 00 00 00 00
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0) 'DWORD biClrUsed; 00 00 00 00
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0) 'DWORD biClrImportant; 00 00 00 00
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
        BitmapStream.WriteByte(&H0)
    End Sub


    ''' <summary>
    ''' Built-in table used while ActivePalette is 0. Entries 0 to 15 are basic colours, and 16 to
    ''' 31 are a gray ramp from black in steps of 17. Entries 32 to 159 sweep through hues at
    ''' several brightness levels. Entries 160 to 176 are black, 177 to 239 are a gray ramp in steps
    ''' of 4, and 240 to 255 are white.
    ''' </summary>
    Private Sub BuildPalette()
        Palette(0) = Drawing.Color.FromArgb(255, 0, 0, 0)
        Palette(1) = Drawing.Color.FromArgb(255, 255, 0, 0)
        Palette(2) = Drawing.Color.FromArgb(255, 255, 255, 0)
        Palette(3) = Drawing.Color.FromArgb(255, 0, 255, 0)
        Palette(4) = Drawing.Color.FromArgb(255, 0, 255, 255)
        Palette(5) = Drawing.Color.FromArgb(255, 0, 0, 255)
        Palette(6) = Drawing.Color.FromArgb(255, 255, 0, 255)
        Palette(7) = Drawing.Color.FromArgb(255, 255, 255, 255)
        Palette(8) = Drawing.Color.FromArgb(255, 224, 0, 0)
        Palette(9) = Drawing.Color.FromArgb(255, 192, 0, 0)
        Palette(10) = Drawing.Color.FromArgb(255, 192, 192, 0)
        Palette(11) = Drawing.Color.FromArgb(255, 0, 192, 0)
        Palette(12) = Drawing.Color.FromArgb(255, 0, 192, 192)
        Palette(13) = Drawing.Color.FromArgb(255, 0, 0, 192)
        Palette(14) = Drawing.Color.FromArgb(255, 192, 0, 192)
        Palette(15) = Drawing.Color.FromArgb(255, 255, 128, 0)
        Palette(16) = Drawing.Color.FromArgb(255, 0, 0, 0)
        Palette(17) = Drawing.Color.FromArgb(255, 17, 17, 17)
        Palette(18) = Drawing.Color.FromArgb(255, 34, 34, 34)
        Palette(19) = Drawing.Color.FromArgb(255, 51, 51, 51)
        Palette(20) = Drawing.Color.FromArgb(255, 68, 68, 68)
        Palette(21) = Drawing.Color.FromArgb(255, 85, 85, 85)
        Palette(22) = Drawing.Color.FromArgb(255, 102, 102, 102)
        Palette(23) = Drawing.Color.FromArgb(255, 119, 119, 119)
        Palette(24) = Drawing.Color.FromArgb(255, 136, 136, 136)
        Palette(25) = Drawing.Color.FromArgb(255, 153, 153, 153)
        Palette(26) = Drawing.Color.FromArgb(255, 170, 170, 170)
        Palette(27) = Drawing.Color.FromArgb(255, 187, 187, 187)
        Palette(28) = Drawing.Color.FromArgb(255, 204, 204, 204)
        Palette(29) = Drawing.Color.FromArgb(255, 221, 221, 221)
        Palette(30) = Drawing.Color.FromArgb(255, 238, 238, 238)
        Palette(31) = Drawing.Color.FromArgb(255, 255, 255, 255)
        Palette(32) = Drawing.Color.FromArgb(255, 0, 0, 255)
        Palette(33) = Drawing.Color.FromArgb(255, 68, 0, 255)
        Palette(34) = Drawing.Color.FromArgb(255, 119, 0, 255)
        Palette(35) = Drawing.Color.FromArgb(255, 187, 0, 255)
        Palette(36) = Drawing.Color.FromArgb(255, 255, 0, 255)
        Palette(37) = Drawing.Color.FromArgb(255, 255, 0, 0)
        Palette(38) = Drawing.Color.FromArgb(255, 255, 0, 0)
        Palette(39) = Drawing.Color.FromArgb(255, 255, 0, 0)
        Palette(40) = Drawing.Color.FromArgb(255, 255, 0, 0)
        Palette(41) = Drawing.Color.FromArgb(255, 255, 68, 0)
        Palette(42) = Drawing.Color.FromArgb(255, 255, 119, 0)
        Palette(43) = Drawing.Color.FromArgb(255, 255, 187, 0)
        Palette(44) = Drawing.Color.FromArgb(255, 255, 255, 0)
        Palette(45) = Drawing.Color.FromArgb(255, 187, 255, 0)
        Palette(46) = Drawing.Color.FromArgb(255, 119, 255, 0)
        Palette(47) = Drawing.Color.FromArgb(255, 68, 255, 0)
        Palette(48) = Drawing.Color.FromArgb(255, 0, 255, 0)
        Palette(49) = Drawing.Color.FromArgb(255, 0, 255, 68)
        Palette(50) = Drawing.Color.FromArgb(255, 0, 255, 119)
        Palette(51) = Drawing.Color.FromArgb(255, 0, 255, 187)
        Palette(52) = Drawing.Color.FromArgb(255, 0, 255, 255)
        Palette(53) = Drawing.Color.FromArgb(255, 0, 187, 255)
        Palette(54) = Drawing.Color.FromArgb(255, 0, 119, 255)
        Palette(55) = Drawing.Color.FromArgb(255, 0, 68, 255)
        Palette(56) = Drawing.Color.FromArgb(255, 119, 119, 255)
        Palette(57) = Drawing.Color.FromArgb(255, 153, 119, 255)
        Palette(58) = Drawing.Color.FromArgb(255, 187, 119, 255)
        Palette(59) = Drawing.Color.FromArgb(255, 221, 119, 255)
        Palette(60) = Drawing.Color.FromArgb(255, 255, 119, 255)
        Palette(61) = Drawing.Color.FromArgb(255, 255, 119, 221)
        Palette(62) = Drawing.Color.FromArgb(255, 255, 119, 187)
        Palette(63) = Drawing.Color.FromArgb(255, 255, 119, 153)
        Palette(64) = Drawing.Color.FromArgb(255, 255, 119, 119)
        Palette(65) = Drawing.Color.FromArgb(255, 255, 153, 119)
        Palette(66) = Drawing.Color.FromArgb(255, 255, 187, 119)
        Palette(67) = Drawing.Color.FromArgb(255, 255, 221, 119)
        Palette(68) = Drawing.Color.FromArgb(255, 255, 255, 119)
        Palette(69) = Drawing.Color.FromArgb(255, 221, 255, 119)
        Palette(70) = Drawing.Color.FromArgb(255, 187, 255, 119)
        Palette(71) = Drawing.Color.FromArgb(255, 153, 255, 119)
        Palette(72) = Drawing.Color.FromArgb(255, 119, 255, 119)
        Palette(73) = Drawing.Color.FromArgb(255, 119, 255, 153)
        Palette(74) = Drawing.Color.FromArgb(255, 119, 255, 187)
        Palette(75) = Drawing.Color.FromArgb(255, 119, 255, 221)
        Palette(76) = Drawing.Color.FromArgb(255, 119, 255, 255)
        Palette(77) = Drawing.Color.FromArgb(255, 119, 221, 255)
        Palette(78) = Drawing.Color.FromArgb(255, 119, 187, 255)
        Palette(79) = Drawing.Color.FromArgb(255, 119, 153, 255)
        Palette(80) = Drawing.Color.FromArgb(255, 187, 187, 255)
        Palette(81) = Drawing.Color.FromArgb(255, 204, 187, 255)
        Palette(82) = Drawing.Color.FromArgb(255, 221, 187, 255)
        Palette(83) = Drawing.Color.FromArgb(255, 238, 187, 255)
        Palette(84) = Drawing.Color.FromArgb(255, 255, 187, 255)
        Palette(85) = Drawing.Color.FromArgb(255, 255, 187, 238)
        Palette(86) = Drawing.Color.FromArgb(255, 255, 187, 221)
        Palette(87) = Drawing.Color.FromArgb(255, 255, 187, 204)
        Palette(88) = Drawing.Color.FromArgb(255, 255, 187, 187)
        Palette(89) = Drawing.Color.FromArgb(255, 255, 204, 187)
        Palette(90) = Drawing.Color.FromArgb(255, 255, 221, 187)
        Palette(91) = Drawing.Color.FromArgb(255, 255, 238, 187)
        Palette(92) = Drawing.Color.FromArgb(255, 255, 255, 187)
        Palette(93) = Drawing.Color.FromArgb(255, 238, 255, 187)
        Palette(94) = Drawing.Color.FromArgb(255, 221, 255, 187)
        Palette(95) = Drawing.Color.FromArgb(255, 204, 255, 187)
        Palette(96) = Drawing.Color.FromArgb(255, 187, 255, 187)
        Palette(97) = Drawing.Color.FromArgb(255, 187, 255, 204)
        Palette(98) = Drawing.Color.FromArgb(255, 187, 255, 221)
        Palette(99) = Drawing.Color.FromArgb(255, 187, 255, 238)
        Palette(100) = Drawing.Color.FromArgb(255, 187, 255, 255)
        Palette(101) = Drawing.Color.FromArgb(255, 187, 238, 255)
        Palette(102) = Drawing.Color.FromArgb(255, 187, 221, 255)
        Palette(103) = Drawing.Color.FromArgb(255, 187, 204, 255)
        Palette(104) = Drawing.Color.FromArgb(255, 0, 0, 119)
        Palette(105) = Drawing.Color.FromArgb(255, 17, 0, 119)
        Palette(106) = Drawing.Color.FromArgb(255, 51, 0, 119)
        Palette(107) = Drawing.Color.FromArgb(255, 85, 0, 119)
        Palette(108) = Drawing.Color.FromArgb(255, 119, 0, 119)
        Palette(109) = Drawing.Color.FromArgb(255, 119, 0, 85)
        Palette(110) = Drawing.Color.FromArgb(255, 119, 0, 51)
        Palette(111) = Drawing.Color.FromArgb(255, 119, 0, 17)
        Palette(112) = Drawing.Color.FromArgb(255, 119, 0, 0)
        Palette(113) = Drawing.Color.FromArgb(255, 119, 17, 0)
        Palette(114) = Drawing.Color.FromArgb(255, 119, 51, 0)
        Palette(115) = Drawing.Color.FromArgb(255, 119, 85, 0)
        Palette(116) = Drawing.Color.FromArgb(255, 119, 119, 0)
        Palette(117) = Drawing.Color.FromArgb(255, 85, 119, 0)
        Palette(118) = Drawing.Color.FromArgb(255, 51, 119, 0)
        Palette(119) = Drawing.Color.FromArgb(255, 17, 119, 0)
        Palette(120) = Drawing.Color.FromArgb(255, 0, 119, 0)
        Palette(121) = Drawing.Color.FromArgb(255, 0, 119, 17)
        Palette(122) = Drawing.Color.FromArgb(255, 0, 119, 51)
        Palette(123) = Drawing.Color.FromArgb(255, 0, 119, 85)
        Palette(124) = Drawing.Color.FromArgb(255, 0, 119, 119)
        Palette(125) = Drawing.Color.FromArgb(255, 0, 85, 119)
        Palette(126) = Drawing.Color.FromArgb(255, 0, 51, 119)
        Palette(127) = Drawing.Color.FromArgb(255, 0, 17, 119)
        Palette(128) = Drawing.Color.FromArgb(255, 51, 51, 119)
        Palette(129) = Drawing.Color.FromArgb(255, 68, 51, 119)
        Palette(130) = Drawing.Color.FromArgb(255, 85, 51, 119)
        Palette(131) = Drawing.Color.FromArgb(255, 102, 51, 119)
        Palette(132) = Drawing.Color.FromArgb(255, 119, 51, 119)
        Palette(133) = Drawing.Color.FromArgb(255, 119, 51, 102)
        Palette(134) = Drawing.Color.FromArgb(255, 119, 51, 85)
        Palette(135) = Drawing.Color.FromArgb(255, 119, 51, 68)
        Palette(136) = Drawing.Color.FromArgb(255, 119, 51, 51)
        Palette(137) = Drawing.Color.FromArgb(255, 119, 68, 51)
        Palette(138) = Drawing.Color.FromArgb(255, 119, 85, 51)
        Palette(139) = Drawing.Color.FromArgb(255, 119, 102, 51)
        Palette(140) = Drawing.Color.FromArgb(255, 119, 119, 51)
        Palette(141) = Drawing.Color.FromArgb(255, 102, 119, 51)
        Palette(142) = Drawing.Color.FromArgb(255, 85, 119, 51)
        Palette(143) = Drawing.Color.FromArgb(255, 68, 119, 51)
        Palette(144) = Drawing.Color.FromArgb(255, 51, 119, 51)
        Palette(145) = Drawing.Color.FromArgb(255, 51, 119, 68)
        Palette(146) = Drawing.Color.FromArgb(255, 51, 119, 85)
        Palette(147) = Drawing.Color.FromArgb(255, 51, 119, 102)
        Palette(148) = Drawing.Color.FromArgb(255, 51, 119, 119)
        Palette(149) = Drawing.Color.FromArgb(255, 51, 102, 119)
        Palette(150) = Drawing.Color.FromArgb(255, 51, 85, 119)
        Palette(151) = Drawing.Color.FromArgb(255, 51, 68, 119)
        Palette(152) = Drawing.Color.FromArgb(255, 68, 85, 119)
        Palette(153) = Drawing.Color.FromArgb(255, 85, 85, 119)
        Palette(154) = Drawing.Color.FromArgb(255, 96, 85, 119)
        Palette(155) = Drawing.Color.FromArgb(255, 102, 85, 119)
        Palette(156) = Drawing.Color.FromArgb(255, 119, 85, 102)
        Palette(157) = Drawing.Color.FromArgb(255, 119, 85, 96)
        Palette(158) = Drawing.Color.FromArgb(255, 119, 85, 85)
        Palette(159) = Drawing.Color.FromArgb(255, 119, 85, 85)
        Palette(160) = Drawing.Color.FromArgb(255, 0, 0, 0)
        Palette(161) = Drawing.Color.FromArgb(255, 0, 0, 0)
        Palette(162) = Drawing.Color.FromArgb(255, 0, 0, 0)
        Palette(163) = Drawing.Color.FromArgb(255, 0, 0, 0)
        Palette(164) = Drawing.Color.FromArgb(255, 0, 0, 0)
        Palette(165) = Drawing.Color.FromArgb(255, 0, 0, 0)
        Palette(166) = Drawing.Color.FromArgb(255, 0, 0, 0)
        Palette(167) = Drawing.Color.FromArgb(255, 0, 0, 0)
        Palette(168) = Drawing.Color.FromArgb(255, 0, 0, 0)
        Palette(169) = Drawing.Color.FromArgb(255, 0, 0, 0)
        Palette(170) = Drawing.Color.FromArgb(255, 0, 0, 0)
        Palette(171) = Drawing.Color.FromArgb(255, 0, 0, 0)
        Palette(172) = Drawing.Color.FromArgb(255, 0, 0, 0)
        Palette(173) = Drawing.Color.FromArgb(255, 0, 0, 0)
        Palette(174) = Drawing.Color.FromArgb(255, 0, 0, 0)
        Palette(175) = Drawing.Color.FromArgb(255, 0, 0, 0)
        Palette(176) = Drawing.Color.FromArgb(255, 0, 0, 0)
        Palette(177) = Drawing.Color.FromArgb(255, 4, 4, 4)
        Palette(178) = Drawing.Color.FromArgb(255, 8, 8, 8)
        Palette(179) = Drawing.Color.FromArgb(255, 12, 12, 12)
        Palette(180) = Drawing.Color.FromArgb(255, 16, 16, 16)
        Palette(181) = Drawing.Color.FromArgb(255, 20, 20, 20)
        Palette(182) = Drawing.Color.FromArgb(255, 24, 24, 24)
        Palette(183) = Drawing.Color.FromArgb(255, 28, 28, 28)
        Palette(184) = Drawing.Color.FromArgb(255, 32, 32, 32)
        Palette(185) = Drawing.Color.FromArgb(255, 36, 36, 36)
        Palette(186) = Drawing.Color.FromArgb(255, 40, 40, 40)
        Palette(187) = Drawing.Color.FromArgb(255, 44, 44, 44)
        Palette(188) = Drawing.Color.FromArgb(255, 48, 48, 48)
        Palette(189) = Drawing.Color.FromArgb(255, 52, 52, 52)
        Palette(190) = Drawing.Color.FromArgb(255, 56, 56, 56)
        Palette(191) = Drawing.Color.FromArgb(255, 60, 60, 60)
        Palette(192) = Drawing.Color.FromArgb(255, 64, 64, 64)
        Palette(193) = Drawing.Color.FromArgb(255, 68, 68, 68)
        Palette(194) = Drawing.Color.FromArgb(255, 72, 72, 72)
        Palette(195) = Drawing.Color.FromArgb(255, 76, 76, 76)
        Palette(196) = Drawing.Color.FromArgb(255, 80, 80, 80)
        Palette(197) = Drawing.Color.FromArgb(255, 84, 84, 84)
        Palette(198) = Drawing.Color.FromArgb(255, 88, 88, 88)
        Palette(199) = Drawing.Color.FromArgb(255, 92, 92, 92)
        Palette(200) = Drawing.Color.FromArgb(255, 96, 96, 96)
        Palette(201) = Drawing.Color.FromArgb(255, 100, 100, 100)
        Palette(202) = Drawing.Color.FromArgb(255, 104, 104, 104)
        Palette(203) = Drawing.Color.FromArgb(255, 108, 108, 108)
        Palette(204) = Drawing.Color.FromArgb(255, 112, 112, 112)
        Palette(205) = Drawing.Color.FromArgb(255, 116, 116, 116)
        Palette(206) = Drawing.Color.FromArgb(255, 120, 120, 120)
        Palette(207) = Drawing.Color.FromArgb(255, 124, 124, 124)
        Palette(208) = Drawing.Color.FromArgb(255, 128, 128, 128)
        Palette(209) = Drawing.Color.FromArgb(255, 132, 132, 132)
        Palette(210) = Drawing.Color.FromArgb(255, 136, 136, 136)
        Palette(211) = Drawing.Color.FromArgb(255, 140, 140, 140)
        Palette(212) = Drawing.Color.FromArgb(255, 144, 144, 144)
        Palette(213) = Drawing.Color.FromArgb(255, 148, 148, 148)
        Palette(214) = Drawing.Color.FromArgb(255, 152, 152, 152)
        Palette(215) = Drawing.Color.FromArgb(255, 156, 156, 156)
        Palette(216) = Drawing.Color.FromArgb(255, 160, 160, 160)
        Palette(217) = Drawing.Color.FromArgb(255, 164, 164, 164)
        Palette(218) = Drawing.Color.FromArgb(255, 168, 168, 168)
        Palette(219) = Drawing.Color.FromArgb(255, 172, 172, 172)
        Palette(220) = Drawing.Color.FromArgb(255, 176, 176, 176)
        Palette(221) = Drawing.Color.FromArgb(255, 180, 180, 180)
        Palette(222) = Drawing.Color.FromArgb(255, 184, 184, 184)
        Palette(223) = Drawing.Color.FromArgb(255, 188, 188, 188)
        Palette(224) = Drawing.Color.FromArgb(255, 192, 192, 192)
        Palette(225) = Drawing.Color.FromArgb(255, 196, 196, 196)
        Palette(226) = Drawing.Color.FromArgb(255, 200, 200, 200)
        Palette(227) = Drawing.Color.FromArgb(255, 204, 204, 204)
        Palette(228) = Drawing.Color.FromArgb(255, 208, 208, 208)
        Palette(229) = Drawing.Color.FromArgb(255, 212, 212, 212)
        Palette(230) = Drawing.Color.FromArgb(255, 216, 216, 216)
        Palette(231) = Drawing.Color.FromArgb(255, 220, 220, 220)
        Palette(232) = Drawing.Color.FromArgb(255, 224, 224, 224)
        Palette(233) = Drawing.Color.FromArgb(255, 228, 228, 228)
        Palette(234) = Drawing.Color.FromArgb(255, 232, 232, 232)
        Palette(235) = Drawing.Color.FromArgb(255, 236, 236, 236)
        Palette(236) = Drawing.Color.FromArgb(255, 240, 240, 240)
        Palette(237) = Drawing.Color.FromArgb(255, 244, 244, 244)
        Palette(238) = Drawing.Color.FromArgb(255, 248, 248, 248)
        Palette(239) = Drawing.Color.FromArgb(255, 252, 252, 252)
        Palette(240) = Drawing.Color.FromArgb(255, 255, 255, 255)
        Palette(241) = Drawing.Color.FromArgb(255, 255, 255, 255)
        Palette(242) = Drawing.Color.FromArgb(255, 255, 255, 255)
        Palette(243) = Drawing.Color.FromArgb(255, 255, 255, 255)
        Palette(244) = Drawing.Color.FromArgb(255, 255, 255, 255)
        Palette(245) = Drawing.Color.FromArgb(255, 255, 255, 255)
        Palette(246) = Drawing.Color.FromArgb(255, 255, 255, 255)
        Palette(247) = Drawing.Color.FromArgb(255, 255, 255, 255)
        Palette(248) = Drawing.Color.FromArgb(255, 255, 255, 255)
        Palette(249) = Drawing.Color.FromArgb(255, 255, 255, 255)
        Palette(250) = Drawing.Color.FromArgb(255, 255, 255, 255)
        Palette(251) = Drawing.Color.FromArgb(255, 255, 255, 255)
        Palette(252) = Drawing.Color.FromArgb(255, 255, 255, 255)
        Palette(253) = Drawing.Color.FromArgb(255, 255, 255, 255)
        Palette(254) = Drawing.Color.FromArgb(255, 255, 255, 255)
        Palette(255) = Drawing.Color.FromArgb(255, 255, 255, 255)
    End Sub

    Private Sub ExitBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitBtn.Click
        ' Closing runs the FormClosing handler, which sends the exit command and restores the main
        ' form.
        Me.Close()
    End Sub
End Class
