''' <summary>
''' Runs the firmware upload to the connected instrument over the main form's serial port, choosing
''' one of three transfer routines from the model string and the reported version. Each routine asks
''' for an image through OpenFileDialog1, checks its size, sends command byte 5 and then the image,
''' moves ProgressBar1, and closes the form when done. Upgrade2 and Upgrade3 send a 4-byte checksum
''' and a 4-byte length and then stream the image without reading any reply; they differ only in
''' chunk size and pacing. Upgrade1 instead exchanges a 16-bit checksum and acknowledgements with
''' the unit for each block. All transfer state lives in locals, so each click starts a fresh
''' transfer.
''' </summary>
Public Class _7000A_FirmwareUpgradeUI
    ''' <summary>
    ''' Centers the dialog over the main form's client area in screen coordinates; with a client
    ''' area at left 100 and width 800 and a dialog 400 wide, x = 100 + (800 - 400) \ 2 = 300, and
    ''' integer division keeps the point whole.
    ''' </summary>
    Private Sub _7000A_FirmwareUpgradeUI_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim rect As Rectangle = frmMain.RectangleToScreen(frmMain.ClientRectangle)
        Dim x = rect.Left + (rect.Width - Me.Width) \ 2
        Dim y = rect.Top + (rect.Height - Me.Height) \ 2
        Me.Location = New Point(x, y)
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Model strings are compared exactly and each appears in only one group, so at most one
        ' upgrade routine runs per click, and an unknown model does nothing. In this group the
        ' version picks the routine: 12000 gives Upgrade1, 20000 gives Upgrade2, and 27060 or more
        ' gives Upgrade3.
        If frmMain.Connection.InstrumentModel = "FTE-8100 (OSA)" Or frmMain.Connection.InstrumentModel = "FIS OSR-80 (OSA)" _
            Or frmMain.Connection.InstrumentModel = "??? (8100 OSA)" Or frmMain.Connection.InstrumentModel = "OFT DWDM-2 (OSA)" Then
            If frmMain.Connection.InstrumentVersion < 17060 Then
                Upgrade1()
            ElseIf frmMain.Connection.InstrumentVersion < 27060 Then
                Upgrade2()
            Else
                Upgrade3()
            End If

        ElseIf frmMain.Connection.InstrumentModel = "FTE-5100-A" Then
            ' This model always gets Upgrade2, whatever its version.
            Upgrade2()
        End If

        If frmMain.Connection.InstrumentModel = "FTE 7000-A (OTDR)" Or frmMain.Connection.InstrumentModel = "OFT-3 v2 (OTDR)" _
            Or frmMain.Connection.InstrumentModel = "OTR-700 (OTDR)" Or frmMain.Connection.InstrumentModel = "OVR Bobcat II (OTDR)" Then
            ' The cut here is 27061, so 27060 still goes to Upgrade1.
            If frmMain.Connection.InstrumentVersion < 27061 Then
                Upgrade1()
            Else
                Upgrade2()
            End If
        End If

        ' These names lack the parenthesized suffix of the group above and always get Upgrade3,
        ' with no version check.
        If frmMain.Connection.InstrumentModel = "FTE 7000-A" Or frmMain.Connection.InstrumentModel = "OFT-3 v2" _
            Or frmMain.Connection.InstrumentModel = "OTR-700" Or frmMain.Connection.InstrumentModel = "OVR Bobcat II" Then
            Upgrade3()
        End If

        If frmMain.Connection.InstrumentModel = "OV4" Or frmMain.Connection.InstrumentModel = "FTE 5000-A" Then
            Upgrade3()
        End If
    End Sub

    ''' <summary>
    ''' Streams the image in 256-byte writes with no pause and no reply from the unit, so 262144
    ''' bytes go out as 1024 writes; the whole-file checksum sent first is the only check the unit
    ''' gets.
    ''' </summary>
    Private Sub Upgrade3()
        Dim femtoCounter As Integer
        Dim bufferCounter As Integer
        Dim sendNbytes As Integer
        Dim checkSum As UInt32 = 0
        Dim fileBytes() As Byte

        Dim i As UInt32
        Dim response As Object = 0
        Dim UPGRADE_BUFFER_SIZE As UInt16 = 256

        sendNbytes = 0
        bufferCounter = 0
        femtoCounter = 0
        If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            fileBytes = System.IO.File.ReadAllBytes(OpenFileDialog1.FileName)
            Dim fileLen As Integer = fileBytes.Length
            ' Any length other than 262144 is refused before anything reaches the port, so a wrong
            ' file never starts the unit's upgrade mode.
            If fileLen <> 262144 Then
                MessageBox.Show("Invalid file selected: File size must be exactly 262144 bytes.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            'File checksum
            For i = 0 To fileBytes.Length - 1 Step 1
                ' Plain byte sum; the largest possible total, 262144 x 255 = 66846720, fits in
                ' UInt32, so it cannot wrap.
                checkSum += fileBytes(i)
            Next

            ProgressBar1.Maximum = fileBytes.Length
            ProgressBar1.Value = 0
            ProgressBar1.Refresh()

            'Send upgrade command
            frmMain.SerialPort1.Write(New Byte() {&H5}, 0, 1)
            ' The pause gives the unit time to enter upgrade mode, since nothing is read back to
            ' confirm it.
            System.Threading.Thread.Sleep(500)

            'Send checksum 
            frmMain.SerialPort1.Write(New Byte() {(checkSum >> 24) And (&HFF&)}, 0, 1)
            frmMain.SerialPort1.Write(New Byte() {(checkSum >> 16) And (&HFF&)}, 0, 1)
            frmMain.SerialPort1.Write(New Byte() {(checkSum >> 8) And (&HFF&)}, 0, 1)
            frmMain.SerialPort1.Write(New Byte() {checkSum And (&HFF&)}, 0, 1)
            System.Threading.Thread.Sleep(100)
            ' The length follows in the same order; 262144 = &H40000 is sent as 00, 04, 00, 00.
            frmMain.SerialPort1.Write(New Byte() {(fileLen >> 24) And (&HFF&)}, 0, 1)
            frmMain.SerialPort1.Write(New Byte() {(fileLen >> 16) And (&HFF&)}, 0, 1)
            frmMain.SerialPort1.Write(New Byte() {(fileLen >> 8) And (&HFF&)}, 0, 1)
            frmMain.SerialPort1.Write(New Byte() {fileLen And (&HFF&)}, 0, 1)
            System.Threading.Thread.Sleep(100)
            While femtoCounter < fileBytes.Length - 1
                sendNbytes = fileBytes.Length - femtoCounter                'Number of bytes left
                If sendNbytes > UPGRADE_BUFFER_SIZE Then sendNbytes = UPGRADE_BUFFER_SIZE
                ' The offset comes from bufferCounter times the chunk size, while femtoCounter
                ' counts bytes sent; the two agree because every chunk but the last is full.
                frmMain.SerialPort1.Write(fileBytes, bufferCounter * UPGRADE_BUFFER_SIZE, sendNbytes)
                femtoCounter = femtoCounter + sendNbytes
                bufferCounter = bufferCounter + 1
                Me.ProgressBar1.Value = femtoCounter
            End While

            ' Sets the bar to full and repaints it, since the UI thread stays busy in the loop
            ' until this point.
            ProgressBar1.Value = ProgressBar1.Maximum
            ProgressBar1.Refresh()

            MessageBox.Show("Upload complete, please turn your attention to the instrument.", "Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Uses the same header and stream as Upgrade3, but in 1056-byte writes with a 100 ms pause
    ''' after each. 248 full chunks cover 261888 bytes and a last write sends the remaining 256,
    ''' about 25 seconds of pauses in all. UPGRADE_BUFFER_SIZE is set to 1056, but the loop uses the
    ''' literal, so both must change together.
    ''' </summary>
    Private Sub Upgrade2()
        Dim femtoCounter As Integer
        Dim bufferCounter As Integer
        Dim sendNbytes As Integer
        Dim checkSum As UInt32 = 0
        Dim fileBytes() As Byte

        Dim i As UInt32
        Dim response As Object = 0
        Dim UPGRADE_BUFFER_SIZE As UInt16 = 1056

        sendNbytes = 0
        bufferCounter = 0
        femtoCounter = 0
        If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            fileBytes = System.IO.File.ReadAllBytes(OpenFileDialog1.FileName)
            Dim fileLen As Integer = fileBytes.Length
            If fileLen <> 262144 Then
                MessageBox.Show("Invalid file selected: File size must be exactly 262144 bytes.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            'File checksum
            For i = 0 To fileBytes.Length - 1 Step 1
                checkSum += fileBytes(i)
            Next

            ProgressBar1.Maximum = fileBytes.Length
            ProgressBar1.Value = 0
            ProgressBar1.Refresh()

            'Send upgrade command
            frmMain.SerialPort1.Write(New Byte() {&H5}, 0, 1)
            System.Threading.Thread.Sleep(500)

            'Send checksum 
            frmMain.SerialPort1.Write(New Byte() {(checkSum >> 24) And (&HFF&)}, 0, 1)
            frmMain.SerialPort1.Write(New Byte() {(checkSum >> 16) And (&HFF&)}, 0, 1)
            frmMain.SerialPort1.Write(New Byte() {(checkSum >> 8) And (&HFF&)}, 0, 1)
            frmMain.SerialPort1.Write(New Byte() {checkSum And (&HFF&)}, 0, 1)
            System.Threading.Thread.Sleep(100)
            'Computer write filesize to board
            frmMain.SerialPort1.Write(New Byte() {(fileLen >> 24) And (&HFF&)}, 0, 1)
            frmMain.SerialPort1.Write(New Byte() {(fileLen >> 16) And (&HFF&)}, 0, 1)
            frmMain.SerialPort1.Write(New Byte() {(fileLen >> 8) And (&HFF&)}, 0, 1)
            frmMain.SerialPort1.Write(New Byte() {fileLen And (&HFF&)}, 0, 1)
            System.Threading.Thread.Sleep(100)
            While femtoCounter < fileBytes.Length - 1
                sendNbytes = fileBytes.Length - femtoCounter                'Number of bytes left
                If sendNbytes > 1056 Then sendNbytes = 1056
                frmMain.SerialPort1.Write(fileBytes, bufferCounter * 1056, sendNbytes)
                ' This pause is the only pacing, because the unit sends no acknowledgement here.
                System.Threading.Thread.Sleep(100)
                femtoCounter = femtoCounter + sendNbytes
                bufferCounter = bufferCounter + 1
                Me.ProgressBar1.Value = femtoCounter
            End While


            ProgressBar1.Value = ProgressBar1.Maximum
            ProgressBar1.Refresh()

            MessageBox.Show("Upload complete, please turn your attention to the instrument.", "Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' For each block, the 16-bit checksum is sent and the unit echoes it. The routine then answers
    ''' 75 (&amp;H4B) to accept or 88 (&amp;H58) to reject, and resends the block until the unit
    ''' replies 75. Only the first 262144 bytes are ever read, so longer files are cut there.
    ''' </summary>
    Private Sub Upgrade1()
        Dim response As Byte
        Dim checkSum As UInt16         'Checksum returned by the unit

        Dim i As UInt32
        Dim index As Object = 0 'buffer index
        Dim bufferSize As UInt16 = 1056
        Dim data() As Byte


        If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            data = System.IO.File.ReadAllBytes(OpenFileDialog1.FileName)
            ' Files longer than 262144 pass this check; only shorter ones are refused.
            If data.Length < 262144 Then
                MessageBox.Show("Invalid file selected: File size must be at least 262144 bytes.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            'To start the upgrade cmd.write(5) to unit then should answer with cmd.read() returning 75
            System.Threading.Thread.Sleep(100)
            frmMain.SerialPort1.Write(New Byte() {&H5}, 0, 1)

            ' Waits on the UI thread up to 10 seconds for each answer of the unit; with none the
            ' upgrade stops, as it does on a wrong answer.
            If Not frmMain.WaitForBytesWithTimeout(1, 10000) Then Exit Sub
            response = frmMain.SerialPort1.ReadByte

            'If we dont get 75 then stop the upgrade

            If response <> 75 Then Exit Sub

            ' index is the offset of the current block; it moves on only after the unit has
            ' accepted both the checksum and the data.
            Do
                Dim checksumCalculated As UInt32 = 0
                For i = index To index + bufferSize - 1
                    checksumCalculated = checksumCalculated + data(i)
                    ' Masking at each step keeps the sum to 16 bits, matching the two bytes sent
                    ' and the UInt16 echo; a running sum of &H1FFFF becomes &HFFFF.
                    checksumCalculated = checksumCalculated And (&HFFFF&)
                Next
                'Write checksum to unit


                System.Threading.Thread.Sleep(100)
                ' High byte first, so &H1234 is sent as 12 then 34.
                frmMain.SerialPort1.Write(New Byte() {(checksumCalculated >> 8) And (&HFF&), checksumCalculated And (&HFF&)}, 0, 2)

                If Not frmMain.WaitForBytesWithTimeout(2, 10000) Then Exit Sub 'Waiting for answer from unit

                ' The echo is rebuilt in the same order: the first byte is shifted left 8 and then
                ' ORed with the second.
                checkSum = frmMain.SerialPort1.ReadByte
                checkSum = checkSum << 8
                checkSum = checkSum Or frmMain.SerialPort1.ReadByte
                If (checksumCalculated = checkSum) Then
                    'Write 75 to the unit
                    System.Threading.Thread.Sleep(100)
                    frmMain.SerialPort1.Write(New Byte() {&H4B}, 0, 1)
                Else
                    'Write 88 to the unit
                    System.Threading.Thread.Sleep(100)
                    frmMain.SerialPort1.Write(New Byte() {&H58}, 0, 1)
                    ' Continue Do goes back to the checksum step with index unchanged, so a
                    ' mismatch recomputes and resends the checksum of the same block rather than
                    ' sending its data.
                    Continue Do

                End If

                ' The block is rewritten until the unit answers 75; any other byte triggers a
                ' resend, and 10 seconds of silence ends the routine with the form still open.
                Do

                    System.Threading.Thread.Sleep(100)
                    'Write Data to the unit(ChunkSize = bufferSize, Offset=index)
                    frmMain.SerialPort1.Write(data, index, bufferSize)

                    'Wait until we get anything from the unit
                    If Not frmMain.WaitForBytesWithTimeout(1, 10000) Then Exit Sub

                    response = frmMain.SerialPort1.ReadByte
                Loop While response <> &H4B

                ' PerformStep advances by the bar's Step setting, once per accepted block.
                Me.ProgressBar1.PerformStep()
                Me.ProgressBar1.Refresh()


                ' The file size was checked above, so reads assume at least 262144 bytes: 248 blocks of
                ' 1056, then one of 256.
                index = index + bufferSize

                ' This test comes before the size switch, so the 256-byte block is sent once and
                ' then ends the loop.
                If bufferSize = 256 Then
                    Exit Do
                End If

                ' 261888 is 248 x 1056, the start of the final 256-byte block, which ends at
                ' 262144.
                If index = 261888 Then
                    bufferSize = 256
                End If
            Loop

            ' 249 blocks call PerformStep, and 250 is used here as full.
            ProgressBar1.Value = 250           'set the progress bar to 100%
            ProgressBar1.Refresh()

            MessageBox.Show("Upload complete, please turn your attention to the instrument.", "Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.Close()
        End If
    End Sub
End Class
