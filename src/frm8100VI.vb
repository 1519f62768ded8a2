''' <summary>
''' Mirrors a connected instrument's screen in a window and sends mouse clicks and key presses back
''' to it over frmMain's serial port. Loading suspends frmMain's connection thread, runs a byte
''' handshake and reads a 256-colour palette. Closing sends a disconnect byte and resumes that
''' thread. A timer polls the port, and each leading byte selects a frame (with or without a
''' checksum, possibly switching palette), a palette reload, or a discard. ReadFrame expands a
''' frame's run-length pairs of palette indexes into a 24-bit bitmap held in BitmapStream behind a
''' fixed header, then shows it in PictureBox1; clicks on painted regions and certain keys go out as
''' single command bytes.
''' </summary>
Public Class frm8100VI

#Region "Variables"
    ''' <summary>
    ''' Selects the palette ReadFrame uses: 0 is Palette and 1 to 4 are Palette1 to Palette4, while
    ''' any other value writes no pixel bytes. Frame headers H to K set it, and it stays set for
    ''' later F and G frames.
    ''' </summary>
    Public ActivePalette As Integer = 0
#Region "OTDR Screen Palletes"
    ''' <summary>
    ''' Each array has 257 slots because VB array bounds are inclusive; LoadPalette fills only
    ''' indexes 0 to 255, and a frame's data byte reads only those.
    ''' </summary>
    Dim Palette(256) As Color
    Dim Palette1(256) As Color
    Dim Palette2(256) As Color
    Dim Palette3(256) As Color
    Dim Palette4(256) As Color
    Dim Palette5(256) As Color
#End Region
    Dim CurrentScreen As Integer
    ''' <summary>
    ''' Set when a port access throws. The next timer tick closes the form, and the closing handler
    ''' then skips sending the disconnect byte.
    ''' </summary>
    Dim COMErrorFlag As Boolean = False
    ''' <summary>
    ''' Start of the wait for a frame's bytes, used to show the transfer time in Label1.
    ''' </summary>
    Dim MasterTimer As DateTime
    Dim Bitmap(230453) As Byte
    Dim Model As Integer
    Dim Version As Integer
    ''' <summary>
    ''' Tells ReadFrame to expect a marker byte and a 16-bit checksum before the length; TimerTick
    ''' sets it per frame header.
    ''' </summary>
    Dim UsingErrorCheck As Boolean = False
    ''' <summary>
    ''' Holds the 54 bytes written by BuildBitmapHeader, followed by pixel bytes that ReadFrame
    ''' overwrites in place up to offset 230453; the same stream is reused for every frame.
    ''' </summary>
    Dim BitmapStream As New System.IO.MemoryStream
#End Region


    'Screen Contrast Palettes

#Region "Constants"
    Public Const SCREEN_SCAN As Integer = 0
    Public Const SCREEN_EVENT As Integer = 1
    Public Const SCREEN_FILE As Integer = 2
    Public Const SCREEN_LTS As Integer = 3


    Private Const WM_NCHITTEST As Integer = 132
    Private Const HTCLIENT As Integer = 1
    Private Const HTCAPTION As Integer = 2
    ''' <summary>
    ''' True while the form is in the compact, picture-only layout, which a non-left click on
    ''' PictureBox1 toggles.
    ''' </summary>
    Private Minimized As Boolean = False


#End Region

#Region "Windows Control Events"
    ''' <summary>
    ''' Reports client-area hits as caption hits so the form can be dragged from anywhere, except
    ''' inside the rectangles FormClick treats as buttons, where the default result is kept so the
    ''' click reaches the form.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        Dim iPos As Point

        If m.Msg = WM_NCHITTEST Then
            ' LParam packs the screen point as X in the low word and Y in the high word; it is
            ' converted to client coordinates to compare against the button rectangles.
            iPos.X = m.LParam.ToInt32 And &HFFFF
            iPos.Y = m.LParam.ToInt32 >> 16
            iPos = PointToClient(iPos)
            ' The base handler computes the result first, and each early exit below leaves that
            ' result untouched.
            MyBase.WndProc(m)
            If iPos.X > 246 And iPos.X < 322 And iPos.Y > 356 And iPos.Y < 393 Then
                Exit Sub
            End If

            If iPos.X > 30 And iPos.X < 107 And iPos.Y > 355 And iPos.Y < 393 Then
                Exit Sub
            End If

            If iPos.X > 269 And iPos.X < 346 And iPos.Y > 420 And iPos.Y < 457 Then
                Exit Sub
            End If
            If iPos.X > 7 And iPos.X < 83 And iPos.Y > 419 And iPos.Y < 456 Then
                Exit Sub
            End If

            If iPos.X > 247 And iPos.X < 322 And iPos.Y > 485 And iPos.Y < 522 Then
                Exit Sub
            End If
            If iPos.X > 30 And iPos.X < 106 And iPos.Y > 485 And iPos.Y < 522 Then
                Exit Sub
            End If

            If iPos.X > 140 And iPos.X < 213 And iPos.Y > 404 And iPos.Y < 478 Then
                Exit Sub
            End If

            If iPos.X > 134 And iPos.X < 220 And iPos.Y > 361 And iPos.Y < 396 Then
                Exit Sub
            End If

            If iPos.X > 133 And iPos.X < 220 And iPos.Y > 483 And iPos.Y < 520 Then
                Exit Sub
            End If

            If iPos.X > 96 And iPos.X < 132 And iPos.Y > 397 And iPos.Y < 484 Then
                Exit Sub
            End If
            If iPos.X > 221 And iPos.X < 258 And iPos.Y > 397 And iPos.Y < 484 Then
                Exit Sub
            End If

            ' Open-ended bottom-right region, matching the area that FormClick maps to byte 206.
            If iPos.X > 208 And iPos.Y > 543 Then
                Exit Sub
            End If

            ' Only plain client hits are converted, so borders and other areas keep their normal
            ' behaviour.
            If m.Result = HTCLIENT Then m.Result = HTCAPTION
        Else : MyBase.WndProc(m)
        End If
    End Sub
    ''' <summary>
    ''' Each reply is read before the next command is sent. Any timeout or wrong first byte closes
    ''' the form, and the closing handler then re-enables frmMain and resumes its thread.
    ''' </summary>
    Private Sub frmVirtualScreen_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim Dummy(50) As Byte
        Dim X As Integer

        ' Keeps frmMain unusable while this form drives the serial port; the closing handler
        ' re-enables it.
        frmMain.Enabled = False

        'Prepare the 24 bit bitmap header
        BuildBitmapHeader()


        AutoMax.Text = Math.Floor(frmMain.SerialPort1.BaudRate / 1000).ToString & "kb/s"


        'Halt Serial Port Communications
        frmMain.ConnectionManagerThread.Suspend()

        ' Byte 3 opens the session (DisconnectBtn sends the same byte to reconnect), and a single
        ' reply byte of K is required within one second.
        SendByte(3)
        If (WaitForBytesWithTimeout(1, 1000) = False) Then
            Me.Close()
            Exit Sub
        End If

        X = frmMain.SerialPort1.BytesToRead
        Dummy(0) = frmMain.SerialPort1.ReadByte

        If (Dummy(0) <> Asc("K")) Then
            Me.Close()
            Exit Sub
        End If

        ' The reply to 203 must be four bytes whose first is M; the rest are read so they do not
        ' stay in the buffer.
        SendByte(203)

        'Find out which model of OTDR we are connected to
        If (WaitForBytesWithTimeout(4, 1000) = False) Then
            Me.Close()
            Exit Sub
        End If
        X = frmMain.SerialPort1.BytesToRead

        Dummy(0) = frmMain.SerialPort1.ReadByte
        Dummy(1) = frmMain.SerialPort1.ReadByte
        Dummy(2) = frmMain.SerialPort1.ReadByte

        'Last kb of bytes will be the OTDR model number
        Dummy(3) = frmMain.SerialPort1.ReadByte

        If (Dummy(0) <> Asc("M")) Then
            'Something is wrong here
            Me.Close()
            Exit Sub
        End If

        'Request palette
        SendByte(40)

        'Read the palette from the screen
        If (WaitForBytesWithTimeout(4, 1000) = False) Then
            Me.Close()
            Exit Sub
        End If

        ' The fourth reply byte selects which numbered palette LoadPalette fills. LoadPalette then
        ' reads 768 more bytes with blocking reads, and because ActivePalette is still 0 it also
        ' fills Palette.
        Dummy(0) = frmMain.SerialPort1.ReadByte
        Dummy(1) = frmMain.SerialPort1.ReadByte
        Dummy(2) = frmMain.SerialPort1.ReadByte
        Dummy(3) = frmMain.SerialPort1.ReadByte


        'Load the palette into memory
        LoadPalette(Dummy(3))

        ' Polling starts only once a palette is in memory, so the first frame has colours to map.
        ComTimer.Start()
    End Sub

    ''' <summary>
    ''' Every close path in Load comes after the Suspend there, so this Resume pairs with it.
    ''' </summary>
    Private Sub frmVirtualScreen_Close(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If (COMErrorFlag = False) Then
            'If we get a COM error then do not attempt to send the 'disconnect' byte
            SendByte(4)
        End If
        frmMain.Enabled = True

        frmMain.ConnectionManagerThread.Resume()

    End Sub

    ''' <summary>
    ''' Each tick handles at most one message: it reads one leading byte and dispatches on it.
    ''' </summary>
    Private Sub TimerTick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComTimer.Tick
        Dim X As Integer
        Dim SkipGif As Boolean = False


        'Have we had a COM error yet?
        If (COMErrorFlag) Then
            Me.Close()
            Exit Sub
        End If
        Try

            ' An empty buffer is the normal idle case. BytesToRead throws if the port is
            ' unavailable, and the Catch turns that into a COM error.
            If (frmMain.SerialPort1.BytesToRead = 0) Then
                Exit Sub
            End If

            ' A backlog above 100000 bytes is thrown away unparsed, so the next tick starts on
            ' fresh data.
            If (frmMain.SerialPort1.BytesToRead > 100000) Then
                frmMain.SerialPort1.ReadExisting()
                Exit Sub
            End If


        Catch ex As Exception
            'COM1 port is not open or cannot be found
            COMErrorFlag = True
            Me.Close()
            Exit Sub
        End Try

        'No COM error, now lets see what we have
        X = frmMain.SerialPort1.ReadByte

        ' F is a frame without a checksum; it keeps whatever ActivePalette an earlier H to K frame
        ' left.
        If (X = Asc("F")) Then
            UsingErrorCheck = False
            Cursor = Cursors.WaitCursor
            ReadFrame()
            Cursor = Cursors.Arrow
            Exit Sub
        End If

        ' G is a checksummed frame that uses the current palette.
        If (X = Asc("G")) Then
            UsingErrorCheck = True
            Cursor = Cursors.WaitCursor
            ReadFrame()
            Cursor = Cursors.Arrow
            UsingErrorCheck = False
            Exit Sub
        End If

        ' H, I, J and K set ActivePalette to 1, 2, 3 and 4 respectively, then read a checksummed
        ' frame.
        If (X = Asc("H")) Then
            ActivePalette = 1
            UsingErrorCheck = True
            Cursor = Cursors.WaitCursor
            ReadFrame()
            Cursor = Cursors.Arrow
            UsingErrorCheck = False
            Exit Sub
        End If

        If (X = Asc("I")) Then
            ActivePalette = 2
            UsingErrorCheck = True
            Cursor = Cursors.WaitCursor
            ReadFrame()
            Cursor = Cursors.Arrow
            UsingErrorCheck = False
            Exit Sub
        End If

        If (X = Asc("J")) Then
            ActivePalette = 3
            UsingErrorCheck = True
            Cursor = Cursors.WaitCursor
            ReadFrame()
            Cursor = Cursors.Arrow
            UsingErrorCheck = False
            Exit Sub
        End If

        If (X = Asc("K")) Then
            ActivePalette = 4
            UsingErrorCheck = True
            Cursor = Cursors.WaitCursor
            ReadFrame()
            Cursor = Cursors.Arrow
            UsingErrorCheck = False
            Exit Sub
        End If

        ' D is consumed and ignored.
        If (X = Asc("D")) Then
            Exit Sub
        End If


        ' A palette message is P, A, L and then a number from 1 to 5. A wrong letter stops after
        ' consuming the bytes read so far, and any other leading byte discards everything
        ' buffered.
        If (X = Asc("P")) Then
            X = frmMain.SerialPort1.ReadByte()
            If (X = Asc("A") = False) Then Exit Sub
            X = frmMain.SerialPort1.ReadByte()
            If (X = Asc("L") = False) Then Exit Sub
            X = frmMain.SerialPort1.ReadByte()
            ' LoadPalette also rewrites Palette whenever ActivePalette is 0, so a reload in that
            ' mode changes the live colours as well.
            If X = 1 Then LoadPalette(1)
            If X = 2 Then LoadPalette(2)
            If X = 3 Then LoadPalette(3)
            If X = 4 Then LoadPalette(4)
            If X = 5 Then LoadPalette(5)
        Else : frmMain.SerialPort1.ReadExisting()
        End If


    End Sub

#End Region

#Region "Screen Display Routines"
    'Main screen read process
    Private Sub ReadFrame()

        '****************Read in the OTDR screen from the serial port***************

        Dim X As Integer, Z As Integer
        Dim RunLength As Integer

        ' After the header byte, the wire format is: optionally 255 plus a big-endian 16-bit
        ' checksum, then a big-endian 32-bit length, then Length bytes of run-length pairs. Each
        ' failure sends byte 200, the same byte ForceUpdateBtn sends, and leaves the previous
        ' image shown.
        Dim CheckSum1 As Integer
        Dim CheckSum2 As Integer = 0
        Dim Delay As Integer

        Dim Pos As Integer = 0
        Dim Data As Integer = 0
        Dim Length As Integer = 0
        Delay = 0
        CheckSum1 = 0

        If (UsingErrorCheck) Then
            ' Checksummed frames must start with the 255 marker; anything else abandons the frame
            ' after consuming only that byte.
            If (frmMain.SerialPort1.ReadByte() <> 255) Then
                SendByte(200)
                Exit Sub
            End If

            CheckSum1 = frmMain.SerialPort1.ReadByte()
            CheckSum1 <<= 8
            CheckSum1 = CheckSum1 Or frmMain.SerialPort1.ReadByte()
        End If


        ' Four bytes are shifted in most significant first, so 0, 0, 1, 44 gives 300.
        Length = frmMain.SerialPort1.ReadByte()
        Length <<= 8
        Length = Length Or frmMain.SerialPort1.ReadByte()
        Length <<= 8
        Length = Length Or frmMain.SerialPort1.ReadByte()
        Length <<= 8
        Length = Length Or frmMain.SerialPort1.ReadByte()

        ' A first length byte of 128 or more sets the Integer's sign bit, and the resulting
        ' negative length is rejected.
        If (Length < 0) Then
            SendByte(200)
            Exit Sub
        End If

        ' The 500 ms window slides forward each time more bytes arrive, so only a 500 ms stall
        ' fails, however long the whole transfer takes.
        Dim Timeout As DateTime = Now
        Timeout = Timeout.AddMilliseconds(500)

        MasterTimer = Now

        'Wait for read buffer to fill
        While (frmMain.SerialPort1.BytesToRead < Length)

            'If we are still receiving data then reset the timout counter
            'So the timer does not timeout before we have finished receiving
            'The complete screen. To avoid hanging up here I am allowing
            'a timeout, but we need the total screen transmission time is
            'less than the timeout value.

            If (frmMain.SerialPort1.BytesToRead > Delay) Then
                ' Delay holds the highest buffered count seen so far, and progress is measured
                ' against it.
                Delay = frmMain.SerialPort1.BytesToRead
                Timeout = Now.AddMilliseconds(500)
            ElseIf (Now > Timeout) Then
                SendByte(200)
                Exit Sub
            End If
        End While

        ' The elapsed time covers only the wait for bytes, not the decoding.
        Dim delta = Now.Subtract(MasterTimer)

        Label1.Text = Math.Floor(delta.TotalMilliseconds).ToString() & "ms @ " & Math.Floor(frmMain.SerialPort1.BaudRate / 1000).ToString & "kb/s"

        ' The upper bound is Length, so the array has one spare element beyond the data.
        Dim Code(Length) As Byte

        frmMain.ReadSerialPortFully(Code, Length)

        If (UsingErrorCheck) Then
            ' The checksum is the plain byte sum modulo 65536; for bytes 3, 7, 2, 9 it is 21.
            For X = 0 To Length - 1
                CheckSum2 = CheckSum2 + Code(X)
            Next
            CheckSum2 = CheckSum2 Mod 65536
            If (CheckSum2 <> CheckSum1) Then
                SendByte(200)
                Exit Sub
            End If
        End If

        ' Pixels are written backwards from the last byte of the stream, three bytes each, until
        ' the position would reach the 54-byte header.
        Z = 230453

        While (Pos < Length)

            ' Each pair is a repeat count followed by a palette index; a count of 0 writes
            ' nothing.
            RunLength = Code(Pos)
            Pos = Pos + 1
            Data = Code(Pos)
            Pos = Pos + 1

            For X = 1 To RunLength

                If (ActivePalette = 0) Then
                    ' Red goes at Z, green at Z-1 and blue at Z-2, so the stream reads blue,
                    ' green, red forwards. Pair 3, 7 writes entry 7 at offsets 230451-230453,
                    ' 230448-230450 and 230445-230447, leaving Z at 230444.
                    BitmapStream.Seek(Z, IO.SeekOrigin.Begin)
                    BitmapStream.WriteByte((Palette(Data).ToArgb >> 16) And 255)
                    BitmapStream.Seek(Z - 1, IO.SeekOrigin.Begin)
                    BitmapStream.WriteByte((Palette(Data).ToArgb >> 8) And 255)
                    BitmapStream.Seek(Z - 2, IO.SeekOrigin.Begin)
                    BitmapStream.WriteByte(Palette(Data).ToArgb And 255)

                ElseIf (ActivePalette = 1) Then
                    BitmapStream.Seek(Z, IO.SeekOrigin.Begin)
                    BitmapStream.WriteByte((Palette1(Data).ToArgb >> 16) And 255)
                    BitmapStream.Seek(Z - 1, IO.SeekOrigin.Begin)
                    BitmapStream.WriteByte((Palette1(Data).ToArgb >> 8) And 255)
                    BitmapStream.Seek(Z - 2, IO.SeekOrigin.Begin)
                    BitmapStream.WriteByte(Palette1(Data).ToArgb And 255)

                ElseIf (ActivePalette = 2) Then
                    BitmapStream.Seek(Z, IO.SeekOrigin.Begin)
                    BitmapStream.WriteByte((Palette2(Data).ToArgb >> 16) And 255)
                    BitmapStream.Seek(Z - 1, IO.SeekOrigin.Begin)
                    BitmapStream.WriteByte((Palette2(Data).ToArgb >> 8) And 255)
                    BitmapStream.Seek(Z - 2, IO.SeekOrigin.Begin)
                    BitmapStream.WriteByte(Palette2(Data).ToArgb And 255)

                ElseIf (ActivePalette = 3) Then
                    BitmapStream.Seek(Z, IO.SeekOrigin.Begin)
                    BitmapStream.WriteByte((Palette3(Data).ToArgb >> 16) And 255)
                    BitmapStream.Seek(Z - 1, IO.SeekOrigin.Begin)
                    BitmapStream.WriteByte((Palette3(Data).ToArgb >> 8) And 255)
                    BitmapStream.Seek(Z - 2, IO.SeekOrigin.Begin)
                    BitmapStream.WriteByte(Palette3(Data).ToArgb And 255)

                ElseIf (ActivePalette = 4) Then
                    BitmapStream.Seek(Z, IO.SeekOrigin.Begin)
                    BitmapStream.WriteByte((Palette4(Data).ToArgb >> 16) And 255)
                    BitmapStream.Seek(Z - 1, IO.SeekOrigin.Begin)
                    BitmapStream.WriteByte((Palette4(Data).ToArgb >> 8) And 255)
                    BitmapStream.Seek(Z - 2, IO.SeekOrigin.Begin)
                    BitmapStream.WriteByte(Palette4(Data).ToArgb And 255)

                End If
                Z = Z - 3
                ' Z reaches 53 after exactly 76800 pixels (230400 bytes), and decoding stops there
                ' even if data remains.
                If (Z < 54) Then Exit While
            Next

        End While


        Try
            ' The old image is disposed only after the new one is assigned, so the PictureBox
            ' never shows a disposed image.
            Dim OldImage As Image = PictureBox1.Image
            BitmapStream.Seek(0, IO.SeekOrigin.Begin)
            ' FromStream throws ArgumentException when the bytes do not form a readable image; the
            ' old image then stays in place.
            PictureBox1.Image = Image.FromStream(BitmapStream)
            If OldImage IsNot Nothing Then OldImage.Dispose()
        Catch ex As ArgumentException
            MessageBox.Show("Image Format Exception", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        If PictureBox1.Image IsNot Nothing Then
            ' Mirrors the decoded picture left to right, which together with the reversed fill
            ' gives the displayed orientation.
            PictureBox1.Image.RotateFlip(RotateFlipType.RotateNoneFlipX)
        End If

    End Sub
#End Region


#Region "Keyboard and Mouse Input for Virtual OTDR"
    ''' <summary>
    ''' A left click inside the 240 by 320 picture sends a touch position; any other button toggles
    ''' between the full and compact layouts.
    ''' </summary>
    Private Sub ScreenClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseClick
        Dim Pos As Point

        ' The position comes from the current cursor location converted to picture coordinates,
        ' not from e.Location.
        Pos = PictureBox1.PointToClient(Cursor.Position)


        If (e.Button = Windows.Forms.MouseButtons.Left) Then


            If (Pos.X < 0 Or Pos.X > 240) Then Exit Sub
            If (Pos.Y < 0 Or Pos.Y > 320) Then Exit Sub

            ' Discards any buffered input before the touch command is sent.
            frmMain.SerialPort1.BaseStream.Flush()
            If frmMain.SerialPort1.BytesToRead > 0 Then frmMain.SerialPort1.ReadExisting()

            ' Byte 18 is followed by X then Y, each as high byte then low byte, with 100 ms gaps;
            ' a click at 200,300 sends 18, 0, 200, 1, 44. The sleeps block the UI thread for 400
            ' ms.
            SendByte(18)
            Threading.Thread.Sleep(100)
            SendByte(Pos.X >> 8)
            Threading.Thread.Sleep(100)
            SendByte(Pos.X And 255)
            Threading.Thread.Sleep(100)
            SendByte(Pos.Y >> 8)
            Threading.Thread.Sleep(100)
            SendByte(Pos.Y And 255)
        Else


            If Minimized = False Then
                Minimized = True
                ' The compact layout shrinks the form to the picture size and also hides frmMain;
                ' the other branch restores the 360 by 600 borderless layout.
                Me.Size = New Size(240, 320)
                PictureBox1.Location = New Point(0, 0)
                ToolStrip1.Visible = False
                PictureBox2.Visible = False
                frmMain.Visible = False
                Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
            Else
                Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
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
	''' Clicks inside the same rectangles that WndProc leaves undraggable are sent as command bytes,
	''' and a point inside two overlapping rectangles sends both bytes.
	''' </summary>
	Private Sub FormClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Click
		Dim Pos As Point

		Pos = PointToClient(Cursor.Position)

		If (Pos.X > 246 And Pos.X < 322 And Pos.Y > 356 And Pos.Y < 393) Then
			SendByte(249)
		End If
		If (Pos.X > 30 And Pos.X < 107 And Pos.Y > 355 And Pos.Y < 393) Then
			SendByte(250)
		End If

		If (Pos.X > 269 And Pos.X < 346 And Pos.Y > 420 And Pos.Y < 457) Then
			SendByte(251)
		End If
		If (Pos.X > 7 And Pos.X < 83 And Pos.Y > 419 And Pos.Y < 456) Then
			SendByte(252)
		End If

		If (Pos.X > 247 And Pos.X < 322 And Pos.Y > 485 And Pos.Y < 522) Then
			SendByte(254)
		End If
		If (Pos.X > 30 And Pos.X < 106 And Pos.Y > 485 And Pos.Y < 522) Then
			' This region calls Shutdown, which asks for confirmation, instead of sending a byte.
			Shutdown()
		End If

		If (Pos.X > 140 And Pos.X < 213 And Pos.Y > 404 And Pos.Y < 478) Then
			SendByte(248)
		End If

		If (Pos.X > 134 And Pos.X < 220 And Pos.Y > 361 And Pos.Y < 396) Then
			SendByte(244)
		End If

		If (Pos.X > 133 And Pos.X < 220 And Pos.Y > 483 And Pos.Y < 520) Then
			SendByte(245)
		End If

		If (Pos.X > 96 And Pos.X < 132 And Pos.Y > 397 And Pos.Y < 484) Then
			SendByte(246)
		End If
		If (Pos.X > 221 And Pos.X < 258 And Pos.Y > 397 And Pos.Y < 484) Then
			SendByte(247)
		End If

		If (Pos.X > 208 And Pos.Y > 543) Then
			SendByte(206)
		End If
	End Sub
	''' <summary>
	''' Keys send the same bytes as the painted regions: the arrows match the left, right, top and
	''' bottom regions, Enter matches the centre, and M, Space, Z, A and S match the outer buttons.
	''' </summary>
	Private Sub KeyHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
		Dim Code As Keys


		Code = e.KeyCode

		If (Code = Keys.Left) Then
			SendByte(246)
		ElseIf (Code = Keys.Right) Then
			SendByte(247)
		ElseIf (Code = Keys.Up) Then
			SendByte(244)
		ElseIf (Code = Keys.Down) Then
			SendByte(245)
		ElseIf (Code = Keys.Enter) Then
			SendByte(248)
		ElseIf (Code = Keys.M) Then
			SendByte(252)
		ElseIf (Code = Keys.Space) Then
			SendByte(250)
		ElseIf (Code = Keys.Z) Then
			SendByte(249)
		ElseIf (Code = Keys.A) Then
			SendByte(251)
		ElseIf (Code = Keys.S) Then
			SendByte(254)
		End If

	End Sub

    Private Sub ForceUpdateBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ForceUpdateBtn.Click

        ' This is the same byte ReadFrame sends after a failed frame.
        SendByte(200)

    End Sub
    Private Sub DisconnectBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DisconnectBtn.Click


        ' The button caption doubles as the connection state. Disconnect sends 4 and clears the
        ' picture; Connect sends 3, drops its acknowledge byte, then sends 200.
        If (DisconnectBtn.Text = "Disconnect") Then
            SendByte(4)
            PictureBox1.Image = Nothing
            DisconnectBtn.Text = "Connect"
        Else
            SendByte(3)
            'Consume the acknowledge byte so it is not taken as a frame header
            If (WaitForBytesWithTimeout(1, 1000)) Then frmMain.SerialPort1.ReadByte()
            DisconnectBtn.Text = "Disconnect"
            SendByte(200)

        End If

    End Sub

#End Region

#Region "Application Shutdown Routine"
    Private Sub Shutdown()
        'This will shut down the OTDR application
        Dim X As Integer

        ' No is the default button. After byte 1 the code waits up to a second for any reply byte
        ' without reading it, sends 255 and closes, and the closing handler then also sends byte
        ' 4.
        X = MessageBox.Show("Once shut down the instrument CANNOT be restarted remotely. Are you sure you want to shut down the instrument?", "Confirm Shutdown", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2)
        If (X <> vbYes) Then
            Exit Sub
        End If

        SendByte(1) 'Send shutdown command

        If (WaitForBytesWithTimeout(1, 1000) = False) Then
            Exit Sub
        End If
        SendByte(255)
        Me.Close()

    End Sub


#End Region
#Region "Serial Port Data Transmission Routines"
    ''' <summary>
    ''' Every outgoing byte goes through here. A write failure sets COMErrorFlag before closing, so
    ''' the closing handler does not try to write again.
    ''' </summary>
    Private Sub SendByte(ByVal data As Byte)
        Dim Buffer(1) As Byte


        Buffer(0) = data
        Try
            frmMain.SerialPort1.Write(Buffer, 0, 1)
            frmMain.SerialPort1.BaseStream.Flush()
        Catch ex As Exception
            COMErrorFlag = True
            Me.Close()
        End Try

    End Sub

    Private Function WaitForBytesWithTimeout(ByVal bytes As Integer, ByVal msTimeout As Integer) As Boolean

        ' Busy-waits on the UI thread, without sleeping, until at least the requested count is
        ' buffered; the bytes are left for the caller to read.
        Dim Timeout As DateTime = Now.AddMilliseconds(msTimeout)

        While (frmMain.SerialPort1.BytesToRead < bytes)
            If (Now > Timeout) Then
                'There is no data waiting in the buffer, this is not good
                'we have failed to connect with the instrument.
                Return False
            End If
        End While
        Return True
    End Function

#End Region

#Region "Palette Loading Routines"
    ''' <summary>
    ''' Reads 256 red, green, blue triplets (768 bytes) as opaque colours. Palette is written
    ''' whenever ActivePalette is 0, and so is the numbered palette matching num; otherwise the
    ''' bytes are consumed and nothing is stored.
    ''' </summary>
    Private Sub LoadPalette(ByVal num As Object)
        Dim R As Integer, G As Integer, B As Integer
        Dim X As Integer

        For X = 0 To 255

            R = frmMain.SerialPort1.ReadByte()
            G = frmMain.SerialPort1.ReadByte()
            B = frmMain.SerialPort1.ReadByte()

            If (ActivePalette = 0) Then Palette(X) = Color.FromArgb(255, R, G, B)
            If (num = 1) Then Palette1(X) = Color.FromArgb(255, R, G, B)
            If (num = 2) Then Palette2(X) = Color.FromArgb(255, R, G, B)
            If (num = 3) Then Palette3(X) = Color.FromArgb(255, R, G, B)
            If (num = 4) Then Palette4(X) = Color.FromArgb(255, R, G, B)
            If (num = 5) Then Palette5(X) = Color.FromArgb(255, R, G, B)

        Next

    End Sub

#End Region

#Region "Bitmap Functions"
    ''' <summary>
    ''' Writes 54 fixed bytes at the start of BitmapStream. ReadFrame fills only the area after them
    ''' and stops at offset 54, so this must run before any frame is read.
    ''' </summary>
    Private Sub BuildBitmapHeader()
        BitmapStream.Seek(0, IO.SeekOrigin.Begin)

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
        BitmapStream.WriteByte(240)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(0)
        BitmapStream.WriteByte(64)
        BitmapStream.WriteByte(1)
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

    End Sub

#End Region

    Private Sub ExitBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitBtn.Click
        Me.Close()
    End Sub
End Class
