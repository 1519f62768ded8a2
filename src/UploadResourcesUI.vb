' Lets the user pick a zip archive, unpacks it into a randomly named temp folder, reads its
' command.txt, and sends each listed file over frmMain's serial port. Button_Go starts Main, which
' calls ExtractResourceArchive first because that sets TempDirectoryPath. ParseCommandFile then
' reads that folder and fills FilesToUpload, NumberOfFilesToUpload and the total progress maximum.
' UploadFile is called once per entry, and Main waits for a reply byte of 75 before the next file.
' On a parse failure, a bad reply or success, Main deletes the temp folder and closes the form.
Imports System.Threading
Imports Ionic.Zip
Imports System.IO

Public Class UploadResourcesUI

    Public ZipFilePath As String
    Public TempDirectoryPath As String
    Public NumberOfFilesToUpload As Integer
    Public FilesToUpload() As FileToUploadClass

    Private Sub UploadResourcesUI_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub Button_Go_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Go.Click

        Main()

    End Sub

    Private Sub Main()

        Dim x As Object
        Dim designatorByte As Byte

        ' Cancelling the file dialog closes the form without touching the port.
        If OpenFileDialog1.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then
            Me.Close()
            Exit Sub
        End If

        ' The button is disabled so a click during the DoEvents loops below raises no second run.
        ' It is re-enabled only when extraction fails, so the user can pick another archive.
        Button_Go.Enabled = False
        Button_Go.Refresh()

        ZipFilePath = OpenFileDialog1.FileName

        ' No cleanup is needed here, since ExtractResourceArchive removes its own folder when
        ' extraction fails.
        If ExtractResourceArchive(ZipFilePath) = False Then
            Button_Go.Enabled = True
            Exit Sub
        End If

        'parse command file
        If ParseCommandFile(TempDirectoryPath) = False Then
            ' The form is hidden before the recursive delete, so a failure warning shows on its
            ' own.
            Me.Hide()
            Try
                Directory.Delete(TempDirectoryPath, True)
            Catch ex As Exception
                MessageBox.Show("Could not delete temporary directory:" & Chr(13) & Chr(10) & TempDirectoryPath & Chr(13) & Chr(10) & "Please delete it manually.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
            Me.Close()
            Exit Sub
        End If

        'upload files
        frmMain.SerialPort1.Write(New Byte() {7}, 0, 1)
        ' The pause follows the single byte 7 written just above, before the first file header is
        ' sent.
        System.Threading.Thread.Sleep(1000)
        ' Files go strictly in command-file order. Each one must be answered with 75 before the
        ' next is sent, so one bad reply leaves the remaining files unsent.
        For i = 0 To NumberOfFilesToUpload - 1
            ' Drop any bytes still buffered so the reply read below belongs to this file.
            ' (DiscardInBuffer: Mono's ReadExisting waits for a byte when none is buffered.)
            frmMain.SerialPort1.DiscardInBuffer()
            x = frmMain.SerialPort1.BytesToRead
            UploadFile(FilesToUpload(i))


            x = frmMain.SerialPort1.BytesToRead
            ' Waits up to 10 seconds for a reply byte; DoEvents keeps the form repainting
            ' meanwhile. No reply ends the upload as a wrong one does.
            Dim endTime As Date = Now.AddSeconds(10)
            While (x = 0) And Now < endTime
                System.Windows.Forms.Application.DoEvents()

                x = frmMain.SerialPort1.BytesToRead
            End While

            ' Only one reply byte is read. Any extra bytes are dropped by DiscardInBuffer at the
            ' start of the next pass.
            If x = 0 Then designatorByte = 0 Else designatorByte = CType(frmMain.SerialPort1.ReadByte, Byte)

            ' Any byte other than 75, including the 0 left by a timeout, deletes the temp folder
            ' and closes the form. No message is shown unless the delete fails.
            If designatorByte <> 75 Then
                Try
                    Directory.Delete(TempDirectoryPath, True)
                Catch ex As Exception
                    MessageBox.Show("Could not delete temporary directory:" & Chr(13) & Chr(10) & TempDirectoryPath & Chr(13) & Chr(10) & "Please delete it manually.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Try
                Me.Close()
                Exit Sub
            End If

        Next

        System.Threading.Thread.Sleep(1000)
        ' The closing sequence has the same shape as the header UploadFile sends: "TTI" and then a
        ' code written twice, here 7, with no length or data after it.
        frmMain.SerialPort1.Write("TTI")
        frmMain.SerialPort1.Write(New Byte() {7, 7}, 0, 2)

        'done
        ProgressBar_Total.Value = ProgressBar_Total.Maximum
        ProgressBar_Total.Refresh()

        ' About 200 ms of message pumping lets the full bars paint before the form is hidden.
        For r = 1 To 100
            Thread.Sleep(2)
            System.Windows.Forms.Application.DoEvents()
        Next

        Me.Hide()
        Try
            Directory.Delete(TempDirectoryPath, True)
        Catch ex As Exception
            MessageBox.Show("Could not delete temporary directory:" & Chr(13) & Chr(10) & TempDirectoryPath & Chr(13) & Chr(10) & "Please delete it manually.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

        MessageBox.Show("Transfer Complete." & Chr(13) & Chr(10) & "Please manually restart the instrument.", "Finished", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Me.Close()

    End Sub

    ''' <summary>
    ''' Extracts into a new folder in the temp folder and sets TempDirectoryPath. Returns False if the file
    ''' is missing or the zip cannot be read.
    ''' </summary>
    Private Function ExtractResourceArchive(ByVal path As String) As Boolean
        Dim tempNum As Integer

        If File.Exists(path) = False Then
            MessageBox.Show("Could not find file specified", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' Randomize seeds from the system timer, so separate runs get different folder numbers.
        Randomize()
        ' Rnd() is in [0,1), so tempNum lies in 1000000..9999999, giving a path such as
        ' /tmp/Temp_1234567 in the system's temp folder.
        tempNum = CInt(Math.Ceiling(CSng(1000000 + (Rnd() * 8999999))))
        TempDirectoryPath = IO.Path.Combine(IO.Path.GetTempPath(), "Temp_" & CStr(tempNum))

        ' CreateDirectory does nothing if the folder already exists, so a repeated number reuses
        ' that folder. ExtractAll then overwrites files of the same name.
        Directory.CreateDirectory(TempDirectoryPath)

        Try
            Using zip As ZipFile = ZipFile.Read(path)
                zip.ExtractAll(TempDirectoryPath, ExtractExistingFileAction.OverwriteSilently)
            End Using
        Catch ex As Exception
            MessageBox.Show(String.Format("There's been a problem extracting that zip file.  {0}", ex.Message), "Error Extracting", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            ' Cleanup failures are ignored here because the extraction error has already been
            ' reported.
            Try
                Directory.Delete(TempDirectoryPath, True)
            Catch ex2 As Exception

            End Try
            Return False
        End Try

        Return True


    End Function

    ''' <summary>
    ''' Reads folderPath\command.txt, where each line is "code|relative path|description". It fills
    ''' FilesToUpload in order and returns False at the first bad line, leaving the entries before
    ''' it filled.
    ''' </summary>
    Private Function ParseCommandFile(ByVal folderPath As String) As Boolean

        Dim filePath As String
        Dim fileString As String
        Dim fileStringArray() As String

        Dim fileStringArray2() As String
        Dim intValue As Integer
        Dim info As FileInfo

        filePath = folderPath & "\command.txt"
        fileString = ""

        If File.Exists(filePath) = False Then
            MessageBox.Show("Upgrade command file was not found in the selected archive.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return (False)
        End If

        Try
            fileString = File.ReadAllText(filePath)
        Catch ex As Exception
            MessageBox.Show("Error reading command file", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

        ' Lines are split on carriage return alone. Every element, including one after a final
        ' carriage return, must hold at least three fields.
        fileStringArray = fileString.Split(Chr(13))

        ' One entry is made per element. For example, "1|a.bin|Boot" CR "2|b.bin|App" gives two
        ' entries and a total progress maximum of 2.
        NumberOfFilesToUpload = fileStringArray.Length
        ProgressBar_Total.Maximum = NumberOfFilesToUpload
        Array.Resize(FilesToUpload, NumberOfFilesToUpload)
        For i = 0 To NumberOfFilesToUpload - 1
            ' The line is split on '|'. Fields after the third are ignored.
            fileStringArray2 = fileStringArray(i).Split(Chr(124))
            If fileStringArray2.Length < 3 Then
                MessageBox.Show("One or more lines of the command file are not in the expected format.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
            FilesToUpload(i) = New FileToUploadClass

            Try
                intValue = CInt(fileStringArray2(0))
            Catch ex As Exception
                MessageBox.Show("Could not determine the command code for one or more of the commands listed in the command file. Failed to convert command ID String to Integer.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End Try

            ' The range matters because UploadFile sends the code with CByte, which accepts only 0
            ' to 255.
            If intValue < 0 OrElse intValue > 255 Then
                MessageBox.Show("One or more command codes listed in the command file are outside the range 0 to 255.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            FilesToUpload(i).command = intValue
            ' The path is taken as relative to the extracted folder.
            FilesToUpload(i).path = folderPath & "\" & fileStringArray2(1)
            FilesToUpload(i).description = fileStringArray2(2)

            ' Paths that resolve outside the folder, such as ..\x.bin, are rejected just like
            ' missing files.
            If IsInsideFolder(folderPath, FilesToUpload(i).path) = False OrElse File.Exists(FilesToUpload(i).path) = False Then
                MessageBox.Show("Could not find one or more resource files referenced in the command file.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return (False)
            End If

            info = New FileInfo(FilesToUpload(i).path)
            ' The size recorded here is the byte count UploadFile reads, announces and sends.
            FilesToUpload(i).size = CInt(info.Length)

        Next

        Return (True)


    End Function

    ''' <summary>
    ''' Appending the separator stops /tmp/Temp_1 from matching /tmp/Temp_12/file. Invalid paths return
    ''' False.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal folderPath As String, ByVal candidatePath As String) As Boolean
        Try
            Dim baseFull As String = Path.GetFullPath(folderPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim candidateFull As String = Path.GetFullPath(candidatePath)
            ' Both paths are made absolute first, so ".." segments are resolved. For example,
            ' /tmp/Temp_1/../x becomes /tmp/x, which fails against /tmp/Temp_1/. The match ignores
            ' case.
            Return candidateFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the whole file into memory and sends "TTI", the command byte twice, a 4-byte length
    ''' and then the data. Main ignores the return value.
    ''' </summary>
    Private Function UploadFile(ByRef file As FileToUploadClass) As Boolean

        Dim stream As FileStream
        Dim numBytesFile As Integer
        Dim data() As Byte
        Dim bytesSent As Integer
        Dim packet As Integer
        Dim packetLength As Integer
        Dim checksum As Integer
        Dim i As Integer

        'read file into array
        stream = New FileStream(file.path, FileMode.Open)
        numBytesFile = file.size
        ' A zero-length file gives an empty array, so the length is sent as four zeros and no data
        ' follows.
        ReDim data(numBytesFile - 1)
        bytesSent = 0
        packet = 0
        checksum = 0
        stream.Read(data, 0, numBytesFile)
        stream.Close()
        For i = 0 To (data.Length - 1) Step 1
            checksum = checksum + data(i)
            If checksum > 65535 Then
                checksum = checksum Mod 65535
            End If
        Next

        ProgressBar_File.Maximum = file.size
        ProgressBar_File.Value = 0
        ProgressBar_File.Refresh()

        TextBox_Status.Text = "Uploading: " & file.description
        TextBox_Status.Refresh()

        frmMain.SerialPort1.Write("TTI")
        frmMain.SerialPort1.Write(New Byte() {CByte(file.command), CByte(file.command)}, 0, 2)

        ' Half-second pauses separate the command, the length and the data.
        Thread.Sleep(500)

        ' The length is sent most significant byte first. For example, 70000 (&H00011170) goes out
        ' as 00 01 11 70.
        frmMain.SerialPort1.Write(New Byte() {CByte(numBytesFile >> 24 And &HFF)}, 0, 1)
        frmMain.SerialPort1.Write(New Byte() {CByte(numBytesFile >> 16 And &HFF)}, 0, 1)
        frmMain.SerialPort1.Write(New Byte() {CByte(numBytesFile >> 8 And &HFF)}, 0, 1)
        frmMain.SerialPort1.Write(New Byte() {CByte(numBytesFile And &HFF)}, 0, 1)

        Thread.Sleep(500)

        While (bytesSent < data.Length)
            ' Data goes in chunks of at most 256 bytes. A 600-byte file is sent as 256, 256 and
            ' 88, and the offset packet*256 always equals bytesSent.
            packetLength = data.Length - bytesSent
            If packetLength > 256 Then
                packetLength = 256
            End If

            frmMain.SerialPort1.Write(data, packet * 256, packetLength)

            bytesSent = bytesSent + packetLength
            packet = packet + 1
            ProgressBar_File.Value = bytesSent
        End While
        ProgressBar_File.Value = ProgressBar_File.Maximum
        ' One step on the total bar per file matches ParseCommandFile's maximum of one per entry.
        ProgressBar_Total.Value += 1
        ProgressBar_File.Refresh()
        ProgressBar_Total.Refresh()

        ' About 100 ms of message pumping lets the bars and status text repaint before Main waits
        ' for the reply.
        For r = 1 To 100
            Thread.Sleep(1)
            System.Windows.Forms.Application.DoEvents()
        Next

    End Function

End Class
