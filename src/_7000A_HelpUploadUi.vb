''' <summary>
''' Uploads a help file of any size to the unit over the main form's serial port. It sends command
''' byte 6, then the file length as 4 big-endian bytes, then the contents in 1056-byte writes paced
''' by 50 ms pauses. Nothing is read back, and the dialog closes once all bytes are written.
''' </summary>
Public Class _7000A_HelpUploadUi
    Private Sub _7000A_HelpUploadUi_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim rect As Rectangle = frmMain.RectangleToScreen(frmMain.ClientRectangle)
        Dim x = rect.Left + (rect.Width - Me.Width) \ 2
        Dim y = rect.Top + (rect.Height - Me.Height) \ 2
        Me.Location = New Point(x, y)
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        'Gets the help file size and writes it to a buffer.
        'Reads the buffer to the unit and upload starts automatically
        Dim index As Object = 0 'buffer index
        Dim checkSumCalculated As UInt32 = 0
        Dim bufferSize As UInt16 = 0
        Dim data() As Byte

        If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            data = System.IO.File.ReadAllBytes(OpenFileDialog1.FileName)

            Dim length As Integer = data.Length
            Dim buffer(4) As Byte
            Me.ProgressBar1.Value = 0
            Me.ProgressBar1.Maximum = length

            ' A length of 70000 = &H11170 is sent as 00, 01, 11, 70.
            buffer(0) = (length >> 24) And (&HFF&)
            buffer(1) = (length >> 16) And (&HFF&)
            buffer(2) = (length >> 8) And (&HFF&)
            buffer(3) = length And (&HFF&)

            'Send upgrade command
            frmMain.SerialPort1.Write(New Byte() {&H6}, 0, 1)
            System.Threading.Thread.Sleep(100)
            'send filesize
            frmMain.SerialPort1.Write(buffer, 0, 4)
            System.Threading.Thread.Sleep(100)

            Do
                ' checkSumCalculated holds the count of bytes already sent and serves as the write
                ' offset. Each chunk is 1056 bytes or whatever remains, so 2500 bytes go out as
                ' 1056, 1056 and 388. An empty file writes zero bytes and leaves the loop at once.
                If (length - checkSumCalculated) < 1056 Then bufferSize = length - checkSumCalculated Else bufferSize = 1056
                frmMain.SerialPort1.Write(data, checkSumCalculated, bufferSize)
                checkSumCalculated += bufferSize

                If checkSumCalculated >= data.Length Then Exit Do 'End the upgrade

                Me.ProgressBar1.Value = checkSumCalculated 'update the status bar
                System.Threading.Thread.Sleep(50)
            Loop

            MessageBox.Show("Upload complete", "Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.Close()
        End If
    End Sub
End Class
