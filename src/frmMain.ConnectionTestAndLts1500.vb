' Moves data between the main form and an instrument on SerialPort1, and keeps a trace's link
' event in step with its event table. TestCurrentConnection reads whatever the port has buffered
' and searches it for a "START" header. It hands the bytes after that header to DownloadFiles2,
' which gathers fixed 8448-byte records, takes a file name from each one and saves them into a
' folder. DownloadLTS1500Files works separately: it suspends ConnectionManagerThread, reconfigures
' the same port, sends one command through SendCommand and RecieveLine, then reads 2000×3
' measurements and writes them to a tagged text file. SerialPort1, Connection and the
' TSB_ConnectionStatus button are state shared by all of these paths.
Imports System.Threading
Imports System.IO
Imports System.IO.Ports
Imports ZedGraph

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


#Region "General Code"

    ''' <summary>
    ''' Called to refresh the connection state and to pick up a pushed file batch. Any exception on
    ''' the port is treated as a lost connection, and the whole status UI is switched to
    ''' Disconnected.
    ''' </summary>
    Public Sub TestCurrentConnection()
        Const MaxSampleSize As Integer = 65000
        Dim SerialPortBytesAvailable As Integer
        Dim Data(0 To MaxSampleSize) As Byte
        Dim Start As Integer
        Dim Len As Integer
        Dim value, position As Object

        ' The label and tooltip are rebuilt only when the status text changes, so repeated calls
        ' while connected leave the UI alone. The tooltip is shown through Invoke at a position
        ' offset from the button's bounds.
        If TSB_ConnectionStatus.Text <> "Connected" Then
            TSB_ConnectionStatus.Text = "Connected"
            TSB_ConnectionStatus.ToolTipText = "Connected to " & Connection.InstrumentModel &
                               " v." & Connection.InstrumentVersion.ToString & vbCrLf &
                               "on " & Connection.PortName & " at " & Connection.BaudRate.ToString & " bits/second"
            Invoke(New UpdateConnectionToolTip_Delegate(AddressOf UpdateConnectionToolTip), TSB_ConnectionStatus.ToolTipText, TSB_ConnectionStatus.Bounds.X - 139, TSB_ConnectionStatus.Bounds.Y + 27)
            TSB_ConnectionStatus.Image = My.Resources.Connected
        End If

        Try
            ' The port is opened lazily, and its BaseStream is kept in SafeBaseStream so the error
            ' path below can still reach it after the port object is dropped.
            If Not SerialPort1.IsOpen Then
                SerialPort1.Open()
                SafeBaseStream = SerialPort1.BaseStream
            End If
            If SerialPort1.BaseStream.CanSeek Then
                position = SerialPort1.BaseStream.Position
                value = SerialPort1.BaseStream.ReadByte
                SerialPort1.BaseStream.Position = position
                value = SerialPort1.BaseStream.ReadByte
                SerialPort1.BaseStream.Position = position
                value = SerialPort1.BaseStream.ReadByte()
            End If

            SerialPortBytesAvailable = SerialPort1.BytesToRead
            ' Only a batch of more than 1000 buffered bytes is read. Smaller amounts stay in the
            ' driver buffer until a later call.
            If SerialPortBytesAvailable > 1000 Then
                SerialPort1.Read(Data, 0, SerialPortBytesAvailable)

                ' The scan stops at index Available-10, so the header bytes read at i+5 through
                ' i+8 always stay inside the received data.
                For i = 0 To SerialPortBytesAvailable - 10
                    If Data(i) = Asc("S") And Data(i + 1) = Asc("T") And Data(i + 2) = Asc("A") And Data(i + 3) = Asc("R") And Data(i + 4) = Asc("T") Then
                        ' Trimming Data to the byte count actually received lets DownloadFiles2
                        ' compute the leftover bytes as Data.Length minus StartIndex.
                        Array.Resize(Data, SerialPortBytesAvailable)
                        ' Header bytes 5–6 and 7–8 are big-endian 16-bit values. For example,
                        ' bytes &H00,&H03 at i+7 and i+8 give Start = 3, which is passed to
                        ' DownloadFiles2 as the file count. The file data begins right after the
                        ' header at i+9.
                        Len = Data(i + 5)
                        Len <<= 8
                        Len = Len Or Data(i + 6)
                        Start = Data(i + 7)
                        Start <<= 8
                        Start = Start Or Data(i + 8)
                        DownloadFiles2(Data, i + 9, Start)
                    End If
                Next
            End If
        Catch ex As Exception
            ' If the port is still open it is closed. Otherwise the garbage collector is told not
            ' to run the saved base stream's finalizer. In both cases SerialPort1 is left as
            ' Nothing, so code reached after this path must not assume the port object exists.
            If SerialPort1 IsNot Nothing Then
                If SerialPort1.IsOpen Then
                    SerialPort1.Close()
                ElseIf SafeBaseStream IsNot Nothing Then
                    GC.SuppressFinalize(SafeBaseStream)
                End If

                SerialPort1 = Nothing
                SafeBaseStream = Nothing
            End If
            TSB_ConnectionStatus.Image = My.Resources.Disconnected
            TSB_ConnectionStatus.Text = "Disconnected"
            TSB_ConnectionStatus.ToolTipText = "Disconnected" & vbCr & "Click to manually connect"
            ' Re-enabling the check timer lets ScopeConnectionCheckTimer_Tick run again while the
            ' instrument is disconnected.
            ScopeConnectionCheckTimer.Enabled = True

            Invoke(New UpdateConnectionToolTip_Delegate(AddressOf UpdateConnectionToolTip), TSB_ConnectionStatus.ToolTipText, TSB_ConnectionStatus.Bounds.X - 95, TSB_ConnectionStatus.Bounds.Y + 27)
            Connection.Connected = False
            MenuBar_Update()

            'Make the live scan mode button checked off.
            TSB_LiveScan.Checked = False

            TSB_Connect.ToolTipText = "Start VI: *Instrument not connected*"

        End Try


    End Sub

    ''' <summary>
    ''' Saves a batch of 8448-byte trace records as .TRC files. The first record comes from Data
    ''' starting at StartIndex, and any further records come from SerialPort1. Nothing happens
    ''' unless the connected model is "OVX (OTDR)" or "OVP (OTDR)".
    ''' </summary>
    Public Sub DownloadFiles2(ByRef Data() As Byte, ByVal StartIndex As Integer, ByVal NumFiles As Integer)
        Dim AdditionalBytes As Integer
        Dim TemporaryBuffer(0 To 8447) As Byte
        Dim Buffer(0 To 8447) As Byte
        Dim RemainingBytesSize As Integer = Data.Length - StartIndex
        Dim node As New TreeNode
        Dim TheChars(0 To 14) As Char
        Dim TechnicianFolder As String
        Dim StringChars(0 To 255) As Char
        Dim MaxAttempts As Object = 1

        ' The target folder is the selected tree node's name if that is an existing directory,
        ' then its parent's name, then My.Settings.FileDirectory. The method expects at least one
        ' node to be selected.
        If System.IO.Directory.Exists(TreeView1.SelectedNodes(0).Name) Then
            TechnicianFolder = TreeView1.SelectedNodes(0).Name
        ElseIf System.IO.Directory.Exists(TreeView1.SelectedNodes(0).Parent.Name) Then
            TechnicianFolder = TreeView1.SelectedNodes(0).Parent.Name
        Else
            TechnicianFolder = My.Settings.FileDirectory
        End If

        If Connection.InstrumentModel = "OVX (OTDR)" Or Connection.InstrumentModel = "OVP (OTDR)" Then
            ' When the first record is only partly in Data, the rest is awaited for up to 3
            ' seconds. For example, 5000 bytes after the header means 3448 more are read from the
            ' port and appended after them.
            If RemainingBytesSize < 8448 Then
                Dim Timeout As Object = Now.AddSeconds(3)

                AdditionalBytes = 8448 - RemainingBytesSize
                Do While SerialPort1.BytesToRead < AdditionalBytes
                    If Now > Timeout Then
                        MessageBox.Show("File transfer failed. Please restart the instrument and try again.", "Warning", MessageBoxButtons.OK)

                        SerialPort1.BaseStream.Flush()
                        Exit Sub
                    End If
                Loop
                SerialPort1.Read(TemporaryBuffer, 0, AdditionalBytes)
                Array.Resize(TemporaryBuffer, AdditionalBytes)
                Array.Copy(Data, StartIndex, Buffer, 0, RemainingBytesSize)
                TemporaryBuffer.CopyTo(Buffer, RemainingBytesSize)
            Else
                ' When Data already holds a full record, only its first 8448 bytes after
                ' StartIndex are used here.
                Array.Copy(Data, StartIndex, Buffer, 0, 8448)
            End If

            ' The file name is stored at record offset 8128. It is at most 15 characters and ends
            ' at the first NUL byte, where the array is cut to that length.
            For i As Integer = 0 To 14
                TheChars(i) = ChrW(Buffer(8128 + i))
                If TheChars(i) = Chr(0) Then
                    Array.Resize(TheChars, i)
                    Exit For
                End If
            Next i

            Dim FileName As String = New String(TheChars)
            Dim FileFullPath As String = TechnicianFolder & "\" & FileName & ".TRC"
            Dim DotIndex As Integer
            Dim rnd As Random

            'Find a temporary file name if present
            'Lets not add the file if we have the same file,
            'attempt to find a temp file name that does not exist
            While System.IO.File.Exists(FileFullPath)
                rnd = New Random
                Array.Resize(StringChars, MaxAttempts)

                For i As Integer = 0 To MaxAttempts - 1
                    StringChars(i) = ChrW(rnd.Next(97, 122))
                Next i

                DotIndex = FileName.IndexOf(".")
                If DotIndex < 0 Then DotIndex = FileName.Length
                FileName = FileName.Insert(DotIndex, "_")
                FileName = FileName.Insert(DotIndex + 1, New String(StringChars))
                FileFullPath = TechnicianFolder & "\" & FileName & ".TRC"

                MaxAttempts += 1

            End While
            ' Resetting StringChars and MaxAttempts means the next record's clash search starts
            ' again with a one-letter suffix.
            Array.Resize(StringChars, 255)
            MaxAttempts = 1

            Try
                ' The name comes from instrument data, so the final path is checked with
                ' IsPathInsideFolder before anything is written. A rejection is raised as an
                ' IOException, shown to the user, and ends the whole transfer.
                If Not IsPathInsideFolder(FileFullPath, TechnicianFolder) Then
                    Throw New IOException("Invalid file name received: " & FileName)
                End If

                ' save the volatile OTDR file
                SaveOTDRFileFromOVXInstrumentFile(FileFullPath, Buffer)

            Catch ex As Exception
                MessageBox.Show(ex.Message, "Transfer Error")
                Exit Sub
            End Try




            ' A count of 0 or 1 saves only the record handled above. For N greater than 1, records
            ' 2 through N are read straight from the port.
            If NumFiles = 0 Then

            Else
                For i As Integer = 1 To NumFiles - 1
                    ' Buffer is resized back to 8448 on every pass, so each read always fills a
                    ' full-size array.
                    Array.Resize(Buffer, 8448)
                    ' Busy-waits until a full 8448-byte record is buffered, giving up after 3
                    ' seconds without new bytes.
                    Dim RecordTimeout As Date = Now.AddSeconds(3)
                    Dim LastCount As Integer = SerialPort1.BytesToRead
                    Do
                        ' The 3-second timer restarts whenever the buffered byte count changes. A
                        ' slow but still-moving transfer therefore keeps waiting, and only 3
                        ' seconds without any new bytes aborts it.
                        If SerialPort1.BytesToRead <> LastCount Then
                            LastCount = SerialPort1.BytesToRead
                            RecordTimeout = Now.AddSeconds(3)
                        ElseIf Now > RecordTimeout Then
                            MessageBox.Show("File transfer failed. Please restart the instrument and try again.", "Warning", MessageBoxButtons.OK)

                            SerialPort1.BaseStream.Flush()
                            Exit Sub
                        End If
                    Loop While SerialPort1.BytesToRead < 8448              ' Read all 8448 bytes
                    SerialPort1.Read(Buffer, 0, 8448)


                    ' TheChars may have been shortened by the previous record's name, so it is
                    ' restored to 15 characters before it is refilled.
                    Array.Resize(TheChars, 15)
                    For j As Integer = 0 To 14
                        TheChars(j) = ChrW(Buffer(8128 + j))
                        If TheChars(j) = Chr(0) Then
                            Array.Resize(TheChars, j)
                            Exit For
                        End If
                    Next j

                    FileName = New String(TheChars)
                    FileFullPath = TechnicianFolder & "\" & FileName & ".TRC"

                    While System.IO.File.Exists(FileFullPath)
                        rnd = New Random
                        Array.Resize(StringChars, MaxAttempts)

                        For k As Integer = 0 To MaxAttempts - 1
                            StringChars(k) = ChrW(rnd.Next(97, 122))
                        Next k

                        DotIndex = FileName.IndexOf(".")
                        If DotIndex < 0 Then DotIndex = FileName.Length
                        FileName = FileName.Insert(DotIndex, "_")
                        FileName = FileName.Insert(DotIndex + 1, New String(StringChars))
                        FileFullPath = TechnicianFolder & "\" & FileName & ".TRC"

                        MaxAttempts += 1

                    End While
                    Array.Resize(StringChars, 255)
                    MaxAttempts = 1

                    Try
                        If Not IsPathInsideFolder(FileFullPath, TechnicianFolder) Then
                            Throw New IOException("Invalid file name received: " & FileName)
                        End If

                        ' save the volatile OTDR file
                        SaveOTDRFileFromOVXInstrumentFile(FileFullPath, Buffer)

                    Catch ex As Exception
                        MessageBox.Show(ex.Message, "Transfer Error")
                        Exit Sub
                    End Try

                Next
            End If
            ' The tree is saved once after all records have been written. Any earlier Exit Sub
            ' skips this save.
            SaveTreeView("FileListSave.xml")


        End If
    End Sub



    ''' <summary>
    ''' Pressing Delete removes the selected events. The single "Link" summary event is then rebuilt
    ''' from the first trace point to the one End event, and the table is saved and redrawn.
    ''' </summary>
    Private Sub EventList_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles EventList.KeyDown
        Dim i As Integer
        Dim LinkExists As Boolean

        'If the delete button is pressed...
        If e.KeyCode = Keys.Delete Then

            ' Traces whose node name ends in "SOR" (any case) take a separate path. The deletion
            ' is written back into the file through TelcordiaFile Load/Save, and the link rebuild
            ' below is skipped.
            If PrimaryTrace.Node.Name.ToUpper.EndsWith("SOR") Then
                RemoveEvent_Click_Telcordia()
                Dim TelcordiaData As New frmTelcordiaHeader.TelcordiaFile(PrimaryTrace.FilePath)
                TelcordiaData.Load()
                SaveEventTable_Telcordia(TelcordiaData)
                TelcordiaData.Save()
                UpdateSchematicImage()
                Exit Sub
            End If
            'Remove selected events from event table
            For Each X As ListViewItem In EventList.SelectedItems
                DeleteEvent(X.Text)
            Next

            'If there was a link get rid of it
            For i = 1 To PrimaryTrace.EventTable.Count
                If PrimaryTrace.EventTable(i).Label_Type = "Link" Then
                    PrimaryTrace.EventTable.Remove(i)
                    Exit For
                End If
            Next


            ' 9999 marks "no End event found yet". If a second End event turns up, the loop stops
            ' and sets EndEvents. If no End event is found at all, LinkExists is set; both cases
            ' lead to the same error message.
            EndEvent = 9999
            LinkExists = False

            Dim EndEvents As Boolean = False
            For i = 1 To PrimaryTrace.EventTable.Count
                If PrimaryTrace.EventTable(i).Label_Type = "End" Then
                    'Make sure there is only one End event
                    If EndEvent <> 9999 Then
                        EndEvents = True
                        Exit For
                    End If
                    EndEvent = i
                End If
            Next

            If EndEvent = 9999 Then LinkExists = True

            ' A link is built only when there is exactly one End event. Otherwise the error text
            ' is shown in LinkListEmpty and no Link event is added.
            If EndEvents = True Or LinkExists = True Then
                LinkListEmpty.Items.Clear()
                LinkListEmpty.Items.Add("Link Error: Please make sure there is only one end of fiber event.")
                LinkListEmpty.Visible = True
            Else
                Dim aCurve As ZedGraph.CurveItem
                aCurve = OTDR_Graph.GraphPane.CurveList(PrimaryTrace.FilePath)
                Dim LinkEvent As New EventTableEntry
                'Create link event from first event to end event
                Dim TotalLoss As Single = (CType(aCurve.Points(32), ZedGraph.PointPair).Y - CType(aCurve.Points(PrimaryTrace.EventTable(EndEvent).Index), ZedGraph.PointPair).Y)


                LinkEvent.Label_Type = "Link"

                LinkEvent.Label_Distance = PrimaryTrace.EventTable(EndEvent).Label_Distance
                LinkEvent.Label_Splice = "N/A"
                LinkEvent.Label_TwoPoint = FormatNumber(TotalLoss, 2) & " dB"
                LinkEvent.Label_DbPerKm = dBperKmLoss(32, PrimaryTrace.EventTable(EndEvent).Index)

                'Append the link event to the end of the event table
                PrimaryTrace.EventTable.Add(LinkEvent)
                LinkListEmpty.Visible = False
            End If

            ' After renumbering, the table is saved and then reloaded from the file, so the list
            ' shows what was actually written.
            RenumberEvents()
            SaveEventTable()
            GetEventsFromFile()
            UpdateSchematicImage()
            OTDR_Graph.Refresh()
        End If
    End Sub

    'Starts a timer to detect when the scope is available for file transfers
    Private Sub ScopeConnectionCheckTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ScopeConnectionCheckTimer.Tick
        ' The timer is turned off before the prompt, so the question appears only once. Answering
        ' No leaves it off, which is why the message says a restart is needed.
        If Connection.InstrumentModel = "Video Scope" Then
            ScopeConnectionCheckTimer.Enabled = False

            If MessageBox.Show("Download files from attached video scope instrument?" & vbCrLf &
                               vbCrLf &
                               "(If you select no, the software will need" &
                               " to be restarted to see this message again)",
                               "Video Scope", MessageBoxButtons.YesNo,
                               MessageBoxIcon.Information,
                               MessageBoxDefaultButton.Button1) = DialogResult.No Then


                Exit Sub
            End If
            FolderBrowserDialog_ScopeSave.Description = "Select a folder for the scope files to be downloaded."
            If FolderBrowserDialog_ScopeSave.ShowDialog = DialogResult.Cancel Then
                Exit Sub
            Else
                ' After a folder is chosen, a single byte &H10 is written to the port. A cancelled
                ' dialog sends nothing.
                SerialPort1.Write({&H10}, 0, 1)
            End If
        End If
    End Sub


    'Reads the data from an LTS-1500 and exports it into a file
    Public Sub DownloadLTS1500Files()
        ' Holds 2000 records of 3 measurements each. Every slot is filled before anything is
        ' written to the file.
        Dim LTSData(0 To 1999) As OldLTSFile
        Dim LTSOutputFile As StreamWriter
        Dim i As Integer
        Dim j As Integer
        Dim OutString As String
        Dim LTSData2(0 To 2000 * 2 * 3) As Char
        Dim Temp As Integer

        Me.Refresh()

        ' pick which port
        If frmEnterCOMPort.ShowDialog = Windows.Forms.DialogResult.Cancel Then
            Exit Sub
        End If

        Dim CurrentPortName As String = frmEnterCOMPort.ListBox1.SelectedItem
        SaveFileDialog1.OverwritePrompt = True
        SaveFileDialog1.Filter = "LTS Dump File (*.lts)|*.lts"
        SaveFileDialog1.FilterIndex = 1
        SaveFileDialog1.DefaultExt = ".lts"
        SaveFileDialog1.FileName = ""

        If SaveFileDialog1.ShowDialog() = Windows.Forms.DialogResult.Cancel Then Exit Sub

        ' The connection thread stays suspended for the whole download. Each Exit Sub below this
        ' point resumes it first, as does the normal end of the method.
        ConnectionManagerThread.Suspend()

        LTSDumpFileName = SaveFileDialog1.FileName
        Me.Refresh()
        ' The port is closed and reconfigured for this transfer. With ReadTimeout at 2000 ms, a
        ' missing digit shows up as a TimeoutException in the Try block below.
        SerialPort1.Close()
        SerialPort1.PortName = CurrentPortName
        SerialPort1.BaudRate = 19200
        SerialPort1.ReadTimeout = 2000
        SerialPort1.WriteTimeout = 50

        ' SendCommand opens the port itself and gives no result. A port that is still closed
        ' afterwards is the only sign that the command could not be sent.
        SendCommand(Chr(&H12))
        If Not SerialPort1.IsOpen Then
            MessageBox.Show("Please make sure the COM port is set correctly, the USB cable is connected to the LTS-1500, and that it is turned on.", "Transfer Failed", MessageBoxButtons.OK)
            ConnectionManagerThread.Resume()
            Exit Sub
        End If

        Threading.Thread.Sleep(1000)

        Dim TimeoutTime As Integer
        For i = 0 To 1999
            LTSData(i) = New OldLTSFile
            For j = 0 To 2
                LTSData(i).Measurement(j) = New OldLTSFileMeasurement

                'Wait for 2 bytes or fail
                TimeoutTime = My.Computer.Clock.TickCount + 500
                ' Each measurement waits up to 500 ms of clock ticks for at least 2 bytes to
                ' arrive before it is decoded.
                While SerialPort1.BytesToRead < 2
                    If My.Computer.Clock.TickCount > TimeoutTime Then
                        MessageBox.Show("Please make sure the COM port is set correctly, the USB cable is connected to the LTS-1500, and that it is turned on.", "Transfer Failed", MessageBoxButtons.OK)
                        ConnectionManagerThread.Resume()
                        Exit Sub
                    End If
                End While

                LTSData(i).Measurement(j) = DecodeStupidOldLTSFormatBytes.Measurement(0)
                Try
                If LTSData(i).Measurement(j).Valid Then
                    ' A valid measurement is four ASCII digits read as tens, units, tenths and
                    ' hundredths, followed by one terminator byte. For example, "1","2","3","4"
                    ' gives 12.34. An invalid measurement has only the terminator byte.
                    Temp = SerialPort1.ReadByte - Asc("0")
                    LTSData(i).Measurement(j).Measurement = Temp * 10
                    Temp = SerialPort1.ReadByte - Asc("0")
                    LTSData(i).Measurement(j).Measurement += Temp
                    Temp = SerialPort1.ReadByte - Asc("0")
                    LTSData(i).Measurement(j).Measurement += Temp / 10
                    Temp = SerialPort1.ReadByte - Asc("0")
                    LTSData(i).Measurement(j).Measurement += Temp / 100
                    Temp = SerialPort1.ReadByte 'Should be a CR
                Else
                    Temp = SerialPort1.ReadByte 'Should be a CR
                End If
                Catch ex As TimeoutException
                    MessageBox.Show("Please make sure the COM port is set correctly, the USB cable is connected to the LTS-1500, and that it is turned on.", "Transfer Failed", MessageBoxButtons.OK)
                    ConnectionManagerThread.Resume()
                    Exit Sub
                End Try
            Next j
        Next i

        ' Each measurement is written as a block: "<Fi.j>", the wavelength, the signed value, a 0
        ' line and "</Fi.j>", then a blank line. For example, i=5 and j=1 gives "<F5.1>".
        LTSOutputFile = New StreamWriter(LTSDumpFileName)

        For i = 0 To 1999
            For j = 0 To 2
                OutString = LTSData(i).Measurement(j).Wavelength.ToString
                LTSOutputFile.Write("<F")
                LTSOutputFile.Write(i.ToString)
                LTSOutputFile.Write(".")
                LTSOutputFile.Write(j.ToString)
                LTSOutputFile.Write(">")
                LTSOutputFile.Write(vbCrLf)

                LTSOutputFile.Write(OutString)
                LTSOutputFile.Write(vbCrLf)

                ' The sign comes from Positive and not from the number itself, so a negative 12.34
                ' is written as "-12.34".
                If LTSData(i).Measurement(j).Positive Then
                    OutString = ""
                Else
                    OutString = "-"
                End If
                OutString = OutString & LTSData(i).Measurement(j).Measurement.ToString
                ' An over-range reading replaces the value with 99.99 or -99.99, matching its
                ' sign.
                If LTSData(i).Measurement(j).OverRange Then
                    If LTSData(i).Measurement(j).Positive Then
                        OutString = 99.99
                    Else
                        OutString = -99.99
                    End If
                End If

                LTSOutputFile.Write(OutString)
                LTSOutputFile.Write(vbCrLf)
                LTSOutputFile.Write(0)
                LTSOutputFile.Write(vbCrLf)

                LTSOutputFile.Write("</F")
                LTSOutputFile.Write(i.ToString)
                LTSOutputFile.Write(".")
                LTSOutputFile.Write(j.ToString)
                LTSOutputFile.Write(">")
                LTSOutputFile.Write(vbCrLf)
                LTSOutputFile.Write(vbCrLf)

            Next j
        Next i
        LTSOutputFile.Close()

        ConnectionManagerThread.Resume()


    End Sub

    'Sends a command to the instrument.  It begins in addressing mode,
    'then sends the actual command if successful
    Private Sub SendCommand(ByVal Command As String)
        Dim response As String = Nothing
        Dim TryCount As Short = 0

        ' SerialFailed is reset here, and RecieveLine checks it before every read.
        SerialFailed = False

        ' A closed port gets two attempts to open, with a 300 ms busy-wait between them. If both
        ' fail, the method returns quietly and leaves the port closed.
        If SerialPort1.IsOpen = False Then  'If the serial port is closed..
            Try
                SerialPort1.Open()          'Try to open it to re-connect..
            Catch ex As Exception
                Dim Waiting As Date = Now.AddMilliseconds(300)
                Do
                Loop While Now < Waiting                'Pause for 300 milliseconds

                Try
                    SerialPort1.Open()         'Try to open the serial port a second time.
                Catch ex2 As Exception
                    Exit Sub                   'If it reports that it is still closed consider connection
                End Try                        'lost and exit this routine.
            End Try
        Else                                    'If the serial port is open, then...
            Try                                 'Delete everything in the input buffer
                ' BytesToRead is used as a Boolean here, so any nonzero count clears the input
                ' buffer. This keeps stale bytes from being read as the command's echo.
                If SerialPort1.BytesToRead Then
                    SerialPort1.DiscardInBuffer()
                End If
            Catch ex As Exception
                Dim Waiting As Date = Now.AddMilliseconds(250)
                Do
                Loop While Now < Waiting                'Pause for 250 milliseconds

                Try
                    If SerialPort1.BytesToRead Then
                        SerialPort1.DiscardInBuffer()
                    End If
                Catch ex2 As Exception
                    Exit Sub
                End Try
            End Try
        End If

        ' The command is sent up to 5 times. Sending stops early on an "f" reply, on a write
        ' failure (which closes the port), or if clearing the input buffer fails.
        Do While TryCount < 5 And SerialFailed = False        'until an "f" is seen (error)
            'Now send the command..
            Try
                SerialPort1.Write(Command)         'Send a command..
            Catch err As System.Exception
                Try
                    SerialPort1.Close()         'If this fails consider connection lost
                Catch ex As Exception
                End Try
                Exit Sub
            End Try

            ' With the 2000 ms ReadTimeout set by DownloadLTS1500Files, a silent instrument costs
            ' up to 2 seconds per try before this line returns Nothing.
            response = RecieveLine()            'Get first line of response.. the command echo

            TryCount = TryCount + 1
            If response = "f" Then
                Exit Sub
            End If
            ' There is a 240 ms pause before the buffer is cleared, so late parts of the reply are
            ' discarded rather than picked up by the next try.
            Dim Waiting As Date = Now.AddMilliseconds(240)
            Do
            Loop While Now < Waiting                'Pause for 240 milliseconds
            Try
                If SerialPort1.BytesToRead Then
                    SerialPort1.DiscardInBuffer()
                End If
            Catch ex As Exception
                Exit Sub
            End Try
        Loop
    End Sub

    'Returns the next line from the serial port
    Private Function RecieveLine()
        ' The return type is Object. A closed port gives "", while a failed read or a set
        ' SerialFailed gives Nothing. Both compare unequal to "f" in SendCommand.
        If Not SerialPort1.IsOpen Then
            Return ""
        End If

        ' Every read error, including a timeout or an IOException, is turned into Nothing. The
        ' caller can only see that no line came back.
        If Not SerialFailed Then
            Try
                'Try to read a line from serial
                RecieveLine = SerialPort1.ReadLine()
            Catch ex As TimeoutException            'If it times out
                RecieveLine = Nothing
            Catch ex As IO.IOException              'maybe this is where we get the unplug
                RecieveLine = Nothing               'last unplug
            Catch ex As Exception                   'OK if we get any other kind of error
                RecieveLine = Nothing               'punt
            End Try
        Else
            RecieveLine = Nothing
        End If

    End Function


#End Region


End Class
