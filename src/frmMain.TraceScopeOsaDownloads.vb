' Downloads trace, scope-image and OSA records that an instrument has sent over the serial link,
' and writes each one to disk. The downloaders work on the shared SerialPortData buffer. Each one
' reads a big-endian count header, then calls GetNewBytes(False) until enough bytes for the next
' fixed- or length-prefixed record have arrived, then copies the record out and parses a file name
' from inside it. Most of them choose the destination folder from the current TreeView1 selection.
' Progress goes to the connection tooltip through Invoke. DeviceFileName and ScopeToRGBConvert are
' shared helpers that clean up names and map scope pixels.
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Public Sub DownloadOVXATraceFiles()
        Dim buffer(0) As Byte
        Dim fixedfilename As String
        Dim filename As String
        Dim NumberOfFiles As Integer
        Dim NumberOfBytes As Integer
        Dim buff(15) As Char
        Dim t As Integer
        Dim destdir As String
        Dim index As Integer

        ' The destination is the selected node's Name if that is an existing folder. Failing that,
        ' it is the parent node's Name if that exists. Otherwise it is My.Settings.FileDirectory,
        ' which is also used when nothing is selected or the node has no parent.
        If TreeView1.SelectedNodes.Count = 0 Then
            destdir = My.Settings.FileDirectory
        Else
            If IO.Directory.Exists(TreeView1.SelectedNodes(0).Name) = True Then
                destdir = TreeView1.SelectedNodes(0).Name
            Else
                If TreeView1.SelectedNodes(0).Parent Is Nothing Then
                    destdir = My.Settings.FileDirectory
                Else
                    If IO.Directory.Exists(TreeView1.SelectedNodes(0).Parent.Name) = True Then
                        destdir = TreeView1.SelectedNodes(0).Parent.Name
                    Else
                        destdir = My.Settings.FileDirectory
                    End If
                End If
            End If
        End If

        TreeView1.SelectedNodes.Clear()
        ' The file count is a 16-bit big-endian value in the first two buffered bytes. For
        ' example, bytes 00 03 give 3 traces.
        NumberOfFiles = SerialPortData.Read(0)
        NumberOfFiles <<= 8
        NumberOfFiles = NumberOfFiles Or SerialPortData.Read(1)
        ' A count of zero is still treated as one trace, so the loop always runs at least once.
        If (NumberOfFiles = 0) Then
            NumberOfFiles = 1
        End If

        ' Drops the count header from the front of the buffer, because each trace's size field is
        ' then read from offset 0.
        SerialPortData.Remove(0, 1)


        For t = 0 To NumberOfFiles - 1
            ' Blocks, pulling more serial data, until at least the four size bytes are buffered.
            Do While SerialPortData.GetWriteIndex < 4
                GetNewBytes(False)
            Loop
            ' Invoke runs the tooltip update on the form's UI thread.
            Invoke(New UpdateConnectionToolTip_Delegate(AddressOf UpdateConnectionToolTip), "Downloading trace " & (t + 1).ToString & " of " & NumberOfFiles.ToString, TSB_ConnectionStatus.Bounds.X, TSB_ConnectionStatus.Bounds.Y + 30)
            ' The size is a 32-bit big-endian value built one byte at a time. For example, 00 01
            ' 02 03 gives 66051.
            NumberOfBytes = SerialPortData.Read(0)
            NumberOfBytes <<= 8
            NumberOfBytes = NumberOfBytes Or SerialPortData.Read(1)
            NumberOfBytes <<= 8
            NumberOfBytes = NumberOfBytes Or SerialPortData.Read(2)
            NumberOfBytes <<= 8
            NumberOfBytes = NumberOfBytes Or SerialPortData.Read(3)
            ' An oversized length aborts the whole download, including any traces not yet read,
            ' and no partial file is written for it.
            If NumberOfBytes > 241824 Then
                MessageBox.Show("Invalid File Size. Transfer aborted.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
            SerialPortData.Remove(0, 3)
            Array.Resize(buffer, NumberOfBytes)
            ' Waits until the full trace body of NumberOfBytes is buffered before copying it out.
            Do While SerialPortData.GetWriteIndex < NumberOfBytes
                GetNewBytes(False)
            Loop
            buffer = SerialPortData.Read(0, NumberOfBytes)
            SerialPortData.Remove(0, NumberOfBytes)
            ' The instrument's file name sits 1056 bytes before the end of the trace. For a
            ' 10000-byte trace it is read from offsets 8944 to 8959, so a trace must be at least
            ' 1056 bytes long for this index to be valid.
            index = NumberOfBytes - 1056
            Array.Resize(buff, 16)
            ' Copies up to 16 name bytes and shrinks buff at the first zero byte. A name with no
            ' terminator keeps all 16 characters.
            For i As Integer = 0 To 15
                If (buffer(index + i) = 0) Then
                    Array.Resize(buff, i)
                    Exit For
                End If
                buff(i) = ChrW(buffer(index + i))
            Next

            ' Assigning the Char array builds a String, which is then trimmed and cleaned of
            ' invalid characters before the .trc extension is added.
            fixedfilename = buff
            filename = destdir & "\" & DeviceFileName(fixedfilename.Trim()) & ".trc"
            ' An existing file is never overwritten; GetUniqueFilePath supplies another name
            ' instead.
            If System.IO.File.Exists(filename) = True Then
                filename = GetUniqueFilePath(filename)
            End If
            Try
                SaveOTDRFileFromOVXAInstrumentFile(filename, buffer, NumberOfBytes)
            Catch ex As Exception
                ' A failed save only skips this trace if the user chooses Yes. No stops all
                ' remaining traces.
                If MessageBox.Show("File transfer failed, would you like to continue the download?" & vbNewLine & vbNewLine & "System message follows:" & vbNewLine & ex.Message, "Transfer Error", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.No Then
                    Exit Sub
                End If
            End Try
        Next
        Invoke(New UpdateConnectionToolTip_Delegate(AddressOf UpdateConnectionToolTip), "Download Complete", TSB_ConnectionStatus.Bounds.X, TSB_ConnectionStatus.Bounds.Y + 30)
    End Sub

    ''' <summary>
    ''' Unlike the other trace download, this one reads its header at the given buffer offset, and
    ''' every trace is a fixed 8448-byte record. It removes the consumed region only at the end or
    ''' when the user aborts.
    ''' </summary>
    Public Sub DownloadTraceFiles(ByVal index As Integer)
        Dim NumberOfFiles As Integer
        Dim buffer() As Byte
        Dim filename As String
        Dim i As Integer
        Dim fixedfilename() As Char
        Dim destdir As String
        Dim tempbuff() As Char
        Dim count As Integer
        Dim count2 As Integer
        Dim oldIndex As Integer
        Dim temp As String
        Dim baseName As String
        Dim NumberOfBytes As Integer

        ' Remembers where the header began so the whole consumed span can be removed from
        ' SerialPortData later.
        oldIndex = index
        buffer = SerialPortData.Read(index, 5)
        fixedfilename = New Char(15) {}
        tempbuff = New Char(255) {}


        If TreeView1.SelectedNodes.Count = 0 Then
            destdir = My.Settings.FileDirectory
        Else
            If IO.Directory.Exists(TreeView1.SelectedNodes(0).Name) = True Then
                destdir = TreeView1.SelectedNodes(0).Name
            Else
                If TreeView1.SelectedNodes(0).Parent Is Nothing Then
                    destdir = My.Settings.FileDirectory
                Else
                    If IO.Directory.Exists(TreeView1.SelectedNodes(0).Parent.Name) = True Then
                        destdir = TreeView1.SelectedNodes(0).Parent.Name
                    Else
                        destdir = My.Settings.FileDirectory
                    End If
                End If
            End If
        End If
        TreeView1.SelectedNodes.Clear()

        ' The header holds two big-endian 16-bit fields after the first five bytes: index+5/6 and
        ' index+7/8. The records start at index+9.
        NumberOfBytes = SerialPortData.Read(index + 5)
        NumberOfBytes <<= 8
        NumberOfBytes = NumberOfBytes Or SerialPortData.Read(index + 6)

        NumberOfFiles = SerialPortData.Read(index + 7)
        NumberOfFiles <<= 8
        NumberOfFiles = NumberOfFiles Or SerialPortData.Read(index + 8)

        index = index + 9

        If (NumberOfFiles = 0) Then
            NumberOfFiles = 1
        End If

        For count = 0 To NumberOfFiles - 1


            Invoke(New UpdateConnectionToolTip_Delegate(AddressOf UpdateConnectionToolTip), "Downloading trace " & (count + 1).ToString & " of " & NumberOfFiles.ToString, TSB_ConnectionStatus.Bounds.X, TSB_ConnectionStatus.Bounds.Y + 30)

            ' Waits until a whole 8448-byte record exists past the current read position, not just
            ' past the start of the buffer.
            Do While SerialPortData.GetWriteIndex() - index < 8448
                GetNewBytes(False)
            Loop

            ReDim buffer(8447)

            buffer = SerialPortData.Read(index, 8448)

            ' The name is up to 15 characters starting at offset 8128 in the record and ends at
            ' the first zero byte.
            Array.Resize(fixedfilename, 15)
            For i = 0 To 14
                fixedfilename(i) = ChrW(buffer(8128 + i))
                If fixedfilename(i) = ChrW(0) Then
                    Array.Resize(fixedfilename, i)
                    Exit For
                End If
            Next

            temp = DeviceFileName(New String(fixedfilename))
            filename = destdir & "\" & temp & ".TRC"

            count2 = 0
            baseName = temp
            ' Adds " (n)" before the first dot, or at the end if there is no dot, counting up from
            ' 0 until the name is free. For example, if TRACE.TRC exists, "TRACE" gets the insert
            ' at position 5 and becomes "TRACE (0)", then "TRACE (1)", and so on.
            Do While System.IO.File.Exists(filename) = True
                temp = baseName
                ' Assigning the String turns it into a Char array holding just the digits of
                ' count2. The array is put back to 255 entries after the loop.
                tempbuff = count2.ToString 'now tempbuff contains only the number of times filename exists in it

                i = temp.IndexOf(".")
                If i < 0 Then
                    i = temp.Length
                End If
                temp = temp.Insert(i, " (")
                temp = temp.Insert(i + 2, New String(tempbuff))
                ' The closing bracket goes after the two characters " (" plus the length of the
                ' number, so multi-digit counts such as "12" stay inside the brackets.
                temp = temp.Insert(i + tempbuff.Length + 2, ")")
                filename = destdir & "\" & temp & ".TRC"
                count2 = count2 + 1
            Loop
            Array.Resize(tempbuff, 255)
            Try
                SaveOTDRFileFromOVXInstrumentFile(filename, buffer)
            Catch ex As Exception
                If MessageBox.Show("File transfer failed, would you like to continue the download?" & vbNewLine & vbNewLine & "System message follows:" & vbNewLine & ex.Message, "Transfer Error", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.No Then
                    ' 8 * 1056 equals the 8448-byte record length, so the failed record counts as
                    ' consumed before the span is removed.
                    index = index + (8 * 1056)
                    SerialPortData.Remove(oldIndex, index - 1)
                    Exit Sub
                End If
            End Try
            ' Moves the read position to the next fixed-size record. Nothing is removed from the
            ' buffer until all records are processed.
            index = index + 8448
        Next
        SerialPortData.Remove(oldIndex, index - 1)
        Invoke(New UpdateConnectionToolTip_Delegate(AddressOf UpdateConnectionToolTip), "Trace download complete!", TSB_ConnectionStatus.Bounds.X - 110, TSB_ConnectionStatus.Bounds.Y + 30)
    End Sub

    ''' <summary>
    ''' Saves scope screenshots to the folder picked in FolderBrowserDialog_ScopeSave. The index
    ''' argument is not used; reads always start at offset 0.
    ''' </summary>
    Public Sub DownloadScope2Files(ByVal index As Integer)
        Dim buffer(54911) As Byte
        Dim LastByte As Integer
        Dim bw As System.IO.BinaryWriter
        Dim destdir As String = FolderBrowserDialog_ScopeSave.SelectedPath
        Dim filename As String
        Dim temp As Char()
        Dim headval As Byte
        ' Drops the first four header bytes. The next byte is the file count, which is only shown
        ' in the progress text.
        SerialPortData.Remove(0, 4)
        LastByte = SerialPortData.Read(0)
        SerialPortData.Remove(0)

        ' The loop always waits for 100 packets, whatever count the header gave.
        For t As Integer = 0 To 99

            Invoke(New UpdateConnectionToolTip_Delegate2(AddressOf UpdateConnectionToolTip2), "Downloading Scope File " & (t + 1).ToString & " of " & LastByte.ToString & " to " & destdir, TSB_ConnectionStatus.Bounds.X - 50, TSB_ConnectionStatus.Bounds.Y + 30, 20000)

            ' Each packet is 54912 bytes, and this waits until a whole one is buffered at the
            ' front.
            Do While SerialPortData.GetWriteIndex() < 54912
                GetNewBytes(False)
            Loop

            Array.Resize(buffer, 54912)
            buffer = SerialPortData.Read(0, 54912)
            SerialPortData.Remove(0, 54911)

            ' Only packets that begin with 170 are saved. Any other packet is consumed and
            ' silently skipped.
            If buffer(0) = 170 Then

                'Here we determine the filename by reading the file name 
                'out of the file packet, trimming any whitespace 
                'from the filename, and appending a .bmp extension to the name.
                ReDim temp(11)
                ' The 12 bytes after the marker byte are taken as characters, then trimmed and
                ' cleaned before the .bmp extension is added.
                temp(0) = ChrW(buffer(1))
                temp(1) = ChrW(buffer(2))
                temp(2) = ChrW(buffer(3))
                temp(3) = ChrW(buffer(4))
                temp(4) = ChrW(buffer(5))
                temp(5) = ChrW(buffer(6))
                temp(6) = ChrW(buffer(7))
                temp(7) = ChrW(buffer(8))
                temp(8) = ChrW(buffer(9))
                temp(9) = ChrW(buffer(10))
                temp(10) = ChrW(buffer(11))
                temp(11) = ChrW(buffer(12))
                filename = New String(temp)
                filename = filename.Trim
                filename = DeviceFileName(filename) & ".bmp"


                'here we will create the file to be saved to disk using
                'the file name determined above.
                Try
                    ' FileMode.Create overwrites an existing file of the same name. If the file
                    ' can't be opened, the user is told and the loop moves on to the next packet.
                    bw = New System.IO.BinaryWriter(New System.IO.FileStream(destdir & "\" & filename, System.IO.FileMode.Create))
                Catch ex As Exception
                    MessageBox.Show("Scope file could not be saved, system message follows:" & vbNewLine & vbNewLine & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Continue For
                End Try

                ' Finally closes the writer even if a write throws. The exception itself still
                ' leaves the method.
                Try
                'Write some information to the file to comply with bmp file format
                bw.Write(Convert.ToByte(&H42))
                bw.Write(Convert.ToByte(&H4D))
                bw.Write(Convert.ToByte(&H56))
                bw.Write(Convert.ToByte(&HFB))
                bw.Write(Convert.ToByte(&H2))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H36))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H28))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&HF0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&HE4))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H1))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H18)) 'this byte defines how many bits are used to represent color (8 bits per color totalling 24 bits)
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H20))
                bw.Write(Convert.ToByte(&HFB))
                bw.Write(Convert.ToByte(&H2))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                bw.Write(Convert.ToByte(&H0))
                Dim t1 As Integer
                ' Each packet byte from offset 23 onward becomes one pixel, written as three equal
                ' bytes so the image is grey. For example, 54889 source bytes give 164667 pixel
                ' bytes.
                For t1 = 23 To buffer.Length - 1
                    headval = Me.ScopeToRGBConvert(buffer(t1))
                    bw.Write(headval)
                    bw.Write(headval)
                    bw.Write(headval)
                Next
                Finally
                bw.Close()
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Turns a raw scope byte into a grey level. Values up to 175 become black, which drops the
    ''' grid, and values of 240 and up become white.
    ''' </summary>
    Public Function ScopeToRGBConvert(ByVal val As Byte) As Byte
        If val <= 175 Then 'this eliminates the grid on the screen
            Return 0
        ElseIf val >= 240 Then
            Return 255
        Else
            ' The band 176 to 239 is stretched by 4. For example, 200 gives 24 * 4 = 96, and 239
            ' gives 252, so the Byte arithmetic never overflows.
            val = val - 176
            val = val * 4
            Return val
        End If
    End Function

    ''' <summary>
    ''' Makes an instrument-supplied name usable as a file name. Each character that the platform
    ''' rejects in file names becomes an underscore.
    ''' </summary>
    Private Shared Function DeviceFileName(ByVal name As String) As String
        Dim invalid() As Char = System.IO.Path.GetInvalidFileNameChars()
        Dim chars() As Char = name.ToCharArray()
        For k As Integer = 0 To chars.Length - 1
            If Array.IndexOf(invalid, chars(k)) >= 0 Then
                chars(k) = "_"c
            End If
        Next
        name = New String(chars)
        ' A name made only of dots, such as "..", would point at a folder rather than a file, so
        ' it becomes "__". An empty name is returned empty.
        If name.Length > 0 AndAlso name.Trim("."c).Length = 0 Then
            name = name.Replace("."c, "_"c)
        End If
        Return name
    End Function

    ''' <summary>
    ''' Saves scope screenshots with fixed names SCOPE1.bmp, SCOPE2.bmp and so on. It overwrites any
    ''' files with those names in the folder chosen from the tree selection.
    ''' </summary>
    Public Sub DownloadScopeFiles(ByVal index As Integer)
        Dim t As Integer
        Dim temp As Integer
        Dim filebin(195359) As Byte
        Dim filename As String
        Dim bw As System.IO.BinaryWriter
        Dim LOO As Integer
        Dim count As Integer = 0
        Dim max As Integer = 0
        Dim destdir As String

        ' The file count is the single byte at index+3. Everything up to it is removed, so the
        ' image data is read from offset 0.
        LOO = SerialPortData.Read(index + 3)
        SerialPortData.Remove(0, index + 3)

        If TreeView1.SelectedNodes.Count = 0 Then
            destdir = My.Settings.FileDirectory
        Else
            If IO.Directory.Exists(TreeView1.SelectedNodes(0).Name) = True Then
                destdir = TreeView1.SelectedNodes(0).Name
            Else
                If TreeView1.SelectedNodes(0).Parent Is Nothing Then
                    destdir = My.Settings.FileDirectory
                Else
                    If IO.Directory.Exists(TreeView1.SelectedNodes(0).Parent.Name) = True Then
                        destdir = TreeView1.SelectedNodes(0).Parent.Name
                    Else
                        destdir = My.Settings.FileDirectory
                    End If
                End If
            End If
        End If


        For t = 1 To LOO
            filename = "SCOPE" & System.Convert.ToString(t) & ".bmp"
            Invoke(New UpdateConnectionToolTip_Delegate(AddressOf UpdateConnectionToolTip), "Downloading Scope File " & t.ToString & " of " & LOO.ToString & " to " & destdir, TSB_ConnectionStatus.Bounds.X - 50, TSB_ConnectionStatus.Bounds.Y + 30)
            ' Each image is 65120 raw bytes, and this waits until they are all buffered at the
            ' front.
            Do While SerialPortData.GetWriteIndex() < 65120
                GetNewBytes(False)
            Loop
            max = 0
            count = 0
            ' Copies each raw byte three times without passing it through ScopeToRGBConvert. That
            ' takes 65120 reads to fill all 195360 entries of filebin, from 0 through 195359.
            Do While max < 195359
                temp = SerialPortData.Read(count)
                count = count + 1
                filebin(max) = temp
                max = max + 1
                filebin(max) = temp
                max = max + 1
                filebin(max) = temp
                max = max + 1
            Loop
            SerialPortData.Remove(0, 65119)

            Try
                ' If the file can't be created, the user is told and the image is skipped. The raw
                ' bytes have already been removed from the buffer, so they are lost.
                bw = New System.IO.BinaryWriter(New System.IO.FileStream(destdir & "\" & filename, System.IO.FileMode.Create))
            Catch ex As Exception
                MessageBox.Show("Scope file could not be saved, system message follows:" & vbNewLine & vbNewLine & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Continue For
            End Try

            ' Writes the same 54-byte header layout as the other scope download, with different
            ' values in some fields.
            bw.Write(Convert.ToByte(&H42))
            bw.Write(Convert.ToByte(&H4D))
            bw.Write(Convert.ToByte(&H56))
            bw.Write(Convert.ToByte(&HFB))
            bw.Write(Convert.ToByte(&H2))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H36))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H28))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H28))
            bw.Write(Convert.ToByte(&H1))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&HDC))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H1))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H18))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H20))
            bw.Write(Convert.ToByte(&HFB))
            bw.Write(Convert.ToByte(&H2))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(Convert.ToByte(&H0))
            bw.Write(filebin)
            bw.Close()
        Next
        Invoke(New UpdateConnectionToolTip_Delegate(AddressOf UpdateConnectionToolTip), "Scope file download complete!", TSB_ConnectionStatus.Bounds.X, TSB_ConnectionStatus.Bounds.Y + 30)
    End Sub

    ''' <summary>
    ''' Saves OSA records, each a fixed 1056 bytes. LOO works as the read offset into SerialPortData
    ''' and starts at the two-byte field at offset 0.
    ''' </summary>
    Public Sub DownloadOSAFiles()
        Dim LOO As Integer = 0
        Dim temp As Integer
        Dim NumberOfFiles As Integer
        Dim buff() As Byte
        Dim buff2() As Byte
        Dim filename As String
        Dim fs As System.IO.FileStream
        Dim encoding As System.Text.ASCIIEncoding
        Dim destdir As String
        Dim i As Integer

        encoding = New System.Text.ASCIIEncoding
        If TreeView1.SelectedNodes.Count = 0 Then
            destdir = My.Settings.FileDirectory
        Else
            If IO.Directory.Exists(TreeView1.SelectedNodes(0).Name) = True Then
                destdir = TreeView1.SelectedNodes(0).Name
            Else
                If TreeView1.SelectedNodes(0).Parent Is Nothing Then
                    destdir = My.Settings.FileDirectory
                Else
                    If IO.Directory.Exists(TreeView1.SelectedNodes(0).Parent.Name) = True Then
                        destdir = TreeView1.SelectedNodes(0).Parent.Name
                    Else
                        destdir = My.Settings.FileDirectory
                    End If
                End If
            End If
        End If

        temp = SerialPortData.Read(LOO)

        temp = (temp << 8) Or SerialPortData.Read(LOO + 1)


        ' The record count is the big-endian 16-bit value at offsets 2 and 3. The records start at
        ' offset 4.
        NumberOfFiles = SerialPortData.Read(LOO + 2)

        NumberOfFiles = NumberOfFiles << 8
        NumberOfFiles = NumberOfFiles Or SerialPortData.Read(LOO + 3)
        LOO = LOO + 4
        For i = 0 To NumberOfFiles - 1
            buff = New Byte(13) {}
            Invoke(New UpdateConnectionToolTip_Delegate(AddressOf UpdateConnectionToolTip), "Downloading OSA file " & (i + 1).ToString & " of " & NumberOfFiles.ToString, TSB_ConnectionStatus.Bounds.X, TSB_ConnectionStatus.Bounds.Y + 30)
            ' Waits until a whole 1056-byte record lies past the current offset.
            Do While SerialPortData.GetWriteIndex() - LOO < 1056
                GetNewBytes(False)
            Loop
            ReDim buff2(1056)
            buff2 = SerialPortData.Read(LOO, 1056)
            LOO = LOO + 1056
            ' The name is the record's first bytes up to the first zero, at most 13 of them. The
            ' 14th byte of buff stays zero.
            For j As Integer = 0 To 12
                If buff2(j) = 0 Then
                    Exit For
                End If
                buff(j) = buff2(j)
            Next
            ' The bytes are decoded as ASCII, and zero characters are trimmed from both ends so
            ' unused slots don't end up in the name.
            filename = encoding.GetString(buff)
            filename = filename.Trim(ChrW(0))

            Try
                ' The whole record, name bytes included, is written unchanged. File.Create
                ' replaces any existing file.
                filename = destdir & "\" & DeviceFileName(filename)
                fs = System.IO.File.Create(filename)
                fs.Write(buff2, 0, 1056)
                fs.Close()
                fs.Dispose()
            Catch ex As Exception
                MessageBox.Show("An error occured while saving the file. System message follows:" & vbNewLine & vbNewLine & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' Any save failure stops the rest of the records from being processed.
                Exit For
            End Try
        Next
    End Sub
End Class
