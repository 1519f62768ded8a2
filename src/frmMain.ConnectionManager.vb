#Region "Imports"

Imports System
Imports System.Drawing.Printing
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports System.Drawing
Imports Ionic.Zip
Imports System.Runtime.InteropServices

#End Region

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Variables"


#End Region

#Region "Connection Manager"

    ''' <summary>
    ''' Runs forever on ConnectionManagerThread, the thread the status button suspends and resumes.
    ''' Each pass either polls the open link or looks for an instrument. Looking means spotting a
    ''' newly added port, sending probe bytes at several baud rates, finding a handshake, and asking
    ''' the instrument for its model and version. Success sets Connection.Connected, so later passes
    ''' only poll. All control updates go through Me.Invoke.
    ''' </summary>
    Public Sub ConnectionManager()
        While True
            ' While connected, GetNewBytes pulls queued bytes and runs FindCommands every 100 ms.
            ' A read failure inside it clears Connected, which sends the next pass back to the
            ' search branch below.
            If Connection.Connected = True Then
                GetNewBytes()
                Thread.Sleep(100)
            Else
                ' The port is built lazily from Connection's name and rate. GetNewBytes and the
                ' status button set SerialPort1 to Nothing when they tear the link down, so the
                ' next unconnected pass rebuilds it. The large read buffer holds data that arrives
                ' between polls.
                If SerialPort1 Is Nothing Then
                    SerialPort1 = New System.IO.Ports.SerialPort(Connection.PortName, Connection.BaudRate)
                    SerialPort1.ReadBufferSize = 10000000
                End If

                ' Buffer spans indexes 0 To 65000 and takes the handshake and version replies.
                ' Buffer2 carries the one-byte command sent to the instrument.
                Dim Buffer(65000) As Byte
                Dim Buffer2(1) As Byte
                Dim BytesToLook As Integer
                Dim PortNamesList() As String

                PortNamesList = System.IO.Ports.SerialPort.GetPortNames()
                ' With no ports present, the saved list is cut to zero length. The next port to
                ' appear then counts as exactly one more than the saved list and is handled as a
                ' new device.
                If PortNamesList.Length = 0 Then
                    ReDim Preserve PortNamesListSave(-1)
                    Thread.Sleep(500)
                Else
                    ' The first time through there is no port name, so the first listed port is
                    ' taken and opened. Any failure is swallowed. Continue While restarts the
                    ' pass, so detection runs on the next pass after the 500 ms pause.
                    If Connection.PortName Is Nothing Then
                        Dim Test() As String = System.IO.Ports.SerialPort.GetPortNames()
                        If Test.Length = 0 Then
                            Thread.Sleep(1000)
                        Else
                            Try
                                Connection.PortName = System.IO.Ports.SerialPort.GetPortNames()(0)
                                SerialPort1.Open()
                                SafeBaseStream = SerialPort1.BaseStream
                            Catch
                            End Try
                            Thread.Sleep(500)
                        End If
                        Continue While
                    End If

                    Try
                        ' A new device means exactly one port more than the list saved at the end
                        ' of the last scan. Both lists are sorted, so the first index where they
                        ' differ is the added name; if none differs, the added name sorted last.
                        ' Example: saved {COM1, COM3}, now {COM1, COM2, COM3}. At i=1, COM2
                        ' differs from COM3, so COM2 is picked. Saved {COM1}, now {COM1, COM4}:
                        ' i=0 matches, i=1 is the last index, so COM4.
                        If PortNamesList.Length = PortNamesListSave.Length + 1 Then
                            SerialPort1.Close()
                            Array.Sort(PortNamesList)
                            Array.Sort(PortNamesListSave)
                            For i As Integer = 0 To PortNamesList.Length - 1
                                If i = PortNamesList.Length - 1 Then
                                    SerialPort1.PortName = PortNamesList(i)
                                    Connection.PortName = PortNamesList(i)
                                    Exit For
                                Else
                                    If String.Compare(PortNamesList(i), PortNamesListSave(i)) <> 0 Then
                                        SerialPort1.PortName = PortNamesList(i)
                                        Connection.PortName = PortNamesList(i)
                                        Exit For
                                    End If
                                End If
                            Next

                            ' On the window's thread: Mono's controls changed from the connection thread corrupt its painting.
                            Me.Invoke(New UpdateConnectionStatus_Delegate(AddressOf UpdateConnectionStatus), My.Resources.Connect_Pending, "Connected", "New device detected" & vbCr & "Connection pending authentication")

                            ' The offsets place the status tool tip just below and left of the
                            ' status button; the same pattern with other offsets follows each
                            ' status change.
                            Me.Invoke(New UpdateConnectionToolTip_Delegate(AddressOf UpdateConnectionToolTip), TSB_ConnectionStatus.ToolTipText, TSB_ConnectionStatus.Bounds.X - 141, TSB_ConnectionStatus.Bounds.Y + 27)

                            ' Probing starts at the first rate and waits up to 300 ms for 4 bytes.
                            ' After each silent wait, one byte is written, and from the second
                            ' round on the rate is raised first. The fourth rate writes without
                            ' waiting. Every wait spins on the clock rather than sleeping.
                            SerialPort1.BaudRate = 115600
                            SerialPort1.Open()
                            SafeBaseStream = SerialPort1.BaseStream

                            Dim CheckEndTime As Date

                            CheckEndTime = Now.AddMilliseconds(300)
                            While CheckEndTime > Now
                                If SerialPort1.BytesToRead >= 4 Then
                                    Exit While
                                End If
                            End While

                            If SerialPort1.BytesToRead = 0 Then
                                SerialPort1.Write(New Byte() {4D}, 0, 1)
                                CheckEndTime = Now.AddMilliseconds(300)
                                While CheckEndTime > Now
                                    If SerialPort1.BytesToRead >= 4 Then
                                        Exit While
                                    End If
                                End While

                                If SerialPort1.BytesToRead = 0 Then
                                    SerialPort1.BaudRate = 231200
                                    SerialPort1.Write(New Byte() {4D}, 0, 1)
                                    CheckEndTime = Now.AddMilliseconds(300)
                                    While CheckEndTime > Now
                                        If SerialPort1.BytesToRead >= 4 Then
                                            Exit While
                                        End If
                                    End While

                                    If SerialPort1.BytesToRead = 0 Then
                                        SerialPort1.BaudRate = 462962
                                        SerialPort1.Write(New Byte() {4D}, 0, 1)
                                        CheckEndTime = Now.AddMilliseconds(300)
                                        While CheckEndTime > Now
                                            If SerialPort1.BytesToRead >= 4 Then
                                                Exit While
                                            End If
                                        End While

                                        If SerialPort1.BytesToRead = 0 Then
                                            SerialPort1.BaudRate = 924800
                                            SerialPort1.Write(New Byte() {4D}, 0, 1)
                                        End If
                                    End If
                                End If
                            End If

                            ' The rate is reset before the check below, which reads whatever the
                            ' probes left in the port's queue.
                            SerialPort1.BaudRate = 115600
                        End If
                    Catch
                    End Try

                    ' Swallowed exceptions in this block fall through to SkipBaudRate, so a
                    ' failing port still lets the scan move to the next port.
                    Try
                        If SerialPort1.IsOpen = True Then
                            If SerialPort1.BytesToRead >= 4 Then
                                ' BaudRate 0 marks "no handshake found" until one of the two
                                ' 3-byte markers is matched; the byte after the marker goes to
                                ' BRRToBaudRate. The loop stops at BytesToLook - 4 so i + 3 stays
                                ' inside the data read. Example: 6 bytes read, i runs 0 to 2, and
                                ' the last window is bytes 2 to 5.
                                Connection.BaudRate = 0
                                BytesToLook = SerialPort1.BytesToRead
                                SerialPort1.Read(Buffer, 0, BytesToLook)
                                For i As Integer = 0 To BytesToLook - 4
                                    If (Buffer(i) = &H54) And (Buffer(i + 1) = &H54) And (Buffer(i + 2) = &H49) Then
                                        Connection.BaudRate = BRRToBaudRate(Buffer(i + 3))
                                        Exit For
                                    ElseIf (Buffer(i) = &H54) And (Buffer(i + 1) = &H4C) And (Buffer(i + 2) = &H53) Then   'FTE-7500A Detection
                                        Connection.BaudRate = BRRToBaudRate(Buffer(i + 3))
                                        Exit For
                                    End If
                                Next

                                ' With a rate known, the port is reopened at that rate and the
                                ' one-byte version command is sent. A fixed 500 ms busy wait
                                ' follows, and then whatever has arrived is read. Fewer than 4
                                ' bytes restarts the outer loop after 250 ms.
                                If Connection.BaudRate > 0 Then
                                    Dim GetModelVersionResponse As Boolean = False
                                    Dim InstrumentModelNumber As Integer

                                    Buffer2(0) = &HCB            'Get Model & Version

                                    SerialPort1.Close()

                                    SerialPort1.BaudRate = Connection.BaudRate
                                    Dim StartTime As Date = Now.AddMilliseconds(500)

                                    SerialPort1.Open()
                                    SafeBaseStream = SerialPort1.BaseStream
                                    SerialPort1.Write(Buffer2, 0, 1)
                                    Do
                                    Loop Until StartTime <= Now
                                    BytesToLook = SerialPort1.BytesToRead
                                    If BytesToLook < 4 Then
                                        Thread.Sleep(250)
                                        Continue While
                                    End If
                                    SerialPort1.Read(Buffer, 0, BytesToLook)
                                    SerialPort1.Close()

                                    'Look for the "M" character to start the valid return
                                    For i As Integer = 0 To BytesToLook - 4
                                        ' The model byte follows the marker, and the version is
                                        ' the next two bytes, high byte first. Example: 4D 00 07
                                        ' D5 gives model 0 and version &H07D5 = 2005, which the
                                        ' table below names "OVX-E (OTDR)" because it is at least
                                        ' 2000.
                                        If Buffer(i) = &H4D Then
                                            GetModelVersionResponse = True
                                            InstrumentModelNumber = Buffer(i + 1)
                                            Connection.InstrumentVersion = Buffer(i + 2)
                                            Connection.InstrumentVersion <<= 8
                                            Connection.InstrumentVersion = Connection.InstrumentVersion Or Buffer(i + 3)
                                            Exit For
                                        End If
                                    Next

                                    ' Without the marker byte in the reply nothing is set, and the
                                    ' whole search repeats after 500 ms.
                                    If GetModelVersionResponse = False Then
                                        Thread.Sleep(500)
                                        Continue While
                                    End If

                                    ' Codes not listed, and the bootloader code, both get "Unknown
                                    ' (Not Supported)". Some branches raise Connected and call
                                    ' MenuBar_Update themselves; every branch is still marked
                                    ' connected just after the table.
                                    If InstrumentModelNumber = &H0 Then        'OVX
                                        If Connection.InstrumentVersion >= 2000 Then
                                            Connection.InstrumentModel = "OVX-E (OTDR)"
                                        Else
                                            Connection.InstrumentModel = "OVX (OTDR)"
                                        End If
                                    ElseIf InstrumentModelNumber = &H1 Then    'OVP
                                        Connection.InstrumentModel = "OVP (OTDR)"
                                    ElseIf InstrumentModelNumber = &H2 Then    'TLS
                                        Connection.InstrumentModel = "TLS (Tunable Source)"
                                    ElseIf InstrumentModelNumber = &H3 Then    'OSA
                                        Connection.InstrumentModel = "OSX (OSA)"
                                    ElseIf InstrumentModelNumber = &H4 Then
                                        Connection.InstrumentModel = "Video Scope"
                                    ElseIf InstrumentModelNumber = &HA Then
                                        Connection.InstrumentModel = "CWDM (OSA)"
                                    ElseIf InstrumentModelNumber = &HB Then
                                        Connection.InstrumentModel = "FIS OVP (OTDR)"
                                    ElseIf InstrumentModelNumber = &HC Then
                                        Connection.InstrumentModel = "OVR Bobcat II (OTDR)"
                                        Connection.Connected = True
                                        MenuBar_Update()
                                    ElseIf InstrumentModelNumber = &HD Then
                                        Connection.InstrumentModel = "FIS OSR-80 (OSA)"
                                        Connection.Connected = True
                                        MenuBar_Update()
                                    ElseIf InstrumentModelNumber = &HE Then    'OVR
                                        Connection.InstrumentModel = "OVR Bobcat II"
                                        Connection.Connected = True
                                        MenuBar_Update()
                                    ElseIf InstrumentModelNumber = &H14 Then
                                        Connection.InstrumentModel = "FTE-5100-A"
                                        Connection.Connected = True
                                        MenuBar_Update()
                                    ElseIf InstrumentModelNumber = &H19 Then
                                        Connection.InstrumentModel = "OV4"
                                        Connection.Connected = True
                                        MenuBar_Update()
                                    ElseIf InstrumentModelNumber = &HE6 Then    'Bootloader is running
                                        Connection.InstrumentModel = "Unknown (Not Supported)"
                                    Else
                                        Connection.InstrumentModel = "Unknown (Not Supported)"
                                    End If

                                    ' Every model reaching this point counts as connected,
                                    ' including unknown ones. The polling branch takes over on the
                                    ' next pass.
                                    Connection.Connected = True

                                    'Update the MainToolstrip
                                    Me.Invoke(New UpdateConnectionStatus_Delegate(AddressOf UpdateConnectionStatus), My.Resources.Connected, "Connected", "Connected to " & Connection.InstrumentModel & " v." & Connection.InstrumentVersion.ToString & vbCrLf & "on " & Connection.PortName & " at " & Connection.BaudRate.ToString & " bits/second")
                                    ' The VI button's tool tip names the model; passing True keeps
                                    ' Live Scan as it is.
                                    Me.Invoke(New UpdateConnectButton_Delegate(AddressOf UpdateConnectButton), "Start VI: " & Connection.InstrumentModel, True)
                                    Me.Invoke(New UpdateConnectionToolTip_Delegate(AddressOf UpdateConnectionToolTip), TSB_ConnectionStatus.ToolTipText, TSB_ConnectionStatus.Bounds.X - 139, TSB_ConnectionStatus.Bounds.Y + 27)
                                    Thread.Sleep(500)
                                    ' Continue While skips the round-robin step, so the port and
                                    ' rate just found stay in use.
                                    Continue While

                                Else
                                    ' No marker in the bytes read: the stored rate falls back to
                                    ' 115200 and the scan moves on to the next port below.
                                    Connection.BaudRate = 115200
                                End If
                            Else
                                'Update the MainToolstrip
                                If TSB_ConnectionStatus.Text = "Connected" Then
                                    ' Fewer than 4 bytes were queued. The failure is shown, and
                                    ' ScopeConnectionCheckTimer enabled, only when the status text
                                    ' still reads "Connected".
                                    Me.Invoke(New UpdateConnectionStatus_Delegate(AddressOf UpdateConnectionStatus), My.Resources.Disconnected, "Disconnected", "Connection Failed")
                                    ScopeConnectionCheckTimer.Enabled = True
                                    Me.Invoke(New UpdateConnectionToolTip_Delegate(AddressOf UpdateConnectionToolTip), TSB_ConnectionStatus.ToolTipText, TSB_ConnectionStatus.Bounds.X - 141, TSB_ConnectionStatus.Bounds.Y + 27)
                                End If
                            End If
                            ' An open port is closed before the jump, so SkipBaudRate can reopen
                            ' the next port cleanly.
                            If SerialPort1.IsOpen = True Then
                                SerialPort1.Close()
                                GoTo SkipBaudRate
                            End If
                        End If

                    Catch
                    End Try

' Round-robin step: the next port index wraps past the end to 0. Example: 3 ports, index 2 becomes
' 3, which exceeds 2, so it resets to 0. The port is reopened at 115200. The current list is
' copied into PortNamesListSave only when Open succeeds, because an exception skips the copy.
SkipBaudRate:
                    PortNameIndexSave += 1
                    If PortNameIndexSave > PortNamesList.Length - 1 Then
                        PortNameIndexSave = 0
                    End If
                    Connection.PortName = PortNamesList(PortNameIndexSave)
                    Try
                        If SerialPort1.IsOpen Then
                            SerialPort1.Close()
                        End If
                        SerialPort1.PortName = Connection.PortName
                        SerialPort1.BaudRate = 115200
                        SerialPort1.Open()
                        SafeBaseStream = SerialPort1.BaseStream
                        Array.Clear(PortNamesListSave, 0, PortNamesListSave.Length)
                        ReDim Preserve PortNamesListSave(PortNamesList.Length - 1)
                        PortNamesList.CopyTo(PortNamesListSave, 0)
                    Catch
                    End Try

                    ' A one-second pause separates scan cycles while no instrument is connected.
                    Thread.Sleep(1000)
                End If
            End If
        End While
    End Sub

    ''' <summary>
    ''' Appends every byte queued at that moment to SerialPortData as one chunk. SearchCommands
    ''' False is used by the download routines, which are already running under FindCommands: they
    ''' pull data without starting a new command search. A closed port is only reopened here, and
    ''' reading waits for the next call.
    ''' </summary>
    Public Sub GetNewBytes(Optional ByVal SearchCommands As Boolean = True)
        Dim TempBuffer() As Byte
        Dim BytesToLook

        If SerialPort1 Is Nothing Then Exit Sub

        Try
            If SerialPort1.IsOpen = False Then
                SerialPort1.Open()
                SafeBaseStream = SerialPort1.BaseStream
                Exit Sub
            End If

            BytesToLook = SerialPort1.BytesToRead

            ' Returning on zero keeps ReDim from sizing the array to index -1. Otherwise the array
            ' holds exactly the queued count.
            If BytesToLook = 0 Then Exit Sub

            ReDim TempBuffer(BytesToLook - 1)

            SerialPort1.Read(TempBuffer, 0, BytesToLook)

            SerialPortData.Add(TempBuffer)
            If SearchCommands = True Then
                FindCommands()
            End If
        Catch
            ' Any failure tears the link down. An open port is closed; otherwise the base stream's
            ' finalizer is suppressed. Both references are cleared so ConnectionManager rebuilds
            ' the port. Clearing Connected sends it back to scanning.
            If Not SerialPort1 Is Nothing Then
                If SerialPort1.IsOpen Then
                    SerialPort1.Close()
                ElseIf SafeBaseStream IsNot Nothing Then
                    GC.SuppressFinalize(SafeBaseStream)
                End If
                SerialPort1 = Nothing
                SafeBaseStream = Nothing
            End If
            ' On the window's thread: Mono's controls changed from the connection thread corrupt its painting.
            Me.Invoke(New UpdateConnectionStatus_Delegate(AddressOf UpdateConnectionStatus), My.Resources.Disconnected, "Disconnected", "Disconnected" & vbCr & "Click to manually connect")
            ScopeConnectionCheckTimer.Enabled = True
            Me.Invoke(New UpdateConnectionToolTip_Delegate(AddressOf UpdateConnectionToolTip), TSB_ConnectionStatus.ToolTipText, TSB_ConnectionStatus.Bounds.X - 95, TSB_ConnectionStatus.Bounds.Y + 27)


            Connection.Connected = False
            MenuBar_Update()
            ' Passing False also unchecks Live Scan in UpdateConnectButton.
            Me.Invoke(New UpdateConnectButton_Delegate(AddressOf UpdateConnectButton), "Start VI: *Instrument not connected*", False)
        End Try
    End Sub

    ''' <summary>
    ''' Reads Count bytes from SerialPort1 into Buffer. A Read may return fewer bytes than asked
    ''' for, even when more are queued, so it is repeated until all have arrived.
    ''' </summary>
    Public Sub ReadSerialPortFully(ByVal Buffer As Byte(), ByVal Count As Integer)
        ' Read returns how many bytes it copied, and the offset advances by that much. Example:
        ' Count 10, the first Read returns 6, and the next asks for 4 at offset 6. The loop blocks
        ' until Count bytes arrive or Read throws.
        Dim ReadSoFar As Integer = 0
        While ReadSoFar < Count
            ReadSoFar += SerialPort1.Read(Buffer, ReadSoFar, Count - ReadSoFar)
        End While
    End Sub

    ''' <summary>Waits until SerialPort1 holds at least Bytes bytes; False after msTimeout milliseconds.</summary>
    Public Function WaitForBytesWithTimeout(ByVal Bytes As Integer, ByVal msTimeout As Integer) As Boolean
        ' A busy wait with no sleep; it checks the queue and the clock in a tight loop until
        ' either condition ends it.
        Dim Timeout As Date = Now.AddMilliseconds(msTimeout)
        While SerialPort1.BytesToRead < Bytes
            If Now > Timeout Then Return False
        End While
        Return True
    End Function

    ''' <summary>
    ''' These signatures match UpdateConnectionStatus and UpdateConnectButton, so the connection
    ''' thread can pass those subs to Me.Invoke.
    ''' </summary>
    Public Delegate Sub UpdateConnectionStatus_Delegate(ByVal Image As System.Drawing.Image, ByVal Text As String, ByVal ToolTipText As String)
    Public Delegate Sub UpdateConnectButton_Delegate(ByVal ToolTipText As String, ByVal Connected As Boolean)

    ''' <summary>
    ''' The status icon, its text and tool tip. The connection thread calls these two through
    ''' Invoke: Mono's controls changed from another thread corrupt its painting.
    ''' </summary>
    Sub UpdateConnectionStatus(ByVal Image As System.Drawing.Image, ByVal Text As String, ByVal ToolTipText As String)
        TSB_ConnectionStatus.Image = Image
        TSB_ConnectionStatus.Text = Text
        TSB_ConnectionStatus.ToolTipText = ToolTipText
    End Sub

    ''' <summary>The VI button's tool tip; Live Scan is unchecked once the instrument is gone.</summary>
    Sub UpdateConnectButton(ByVal ToolTipText As String, ByVal Connected As Boolean)
        If Not Connected Then TSB_LiveScan.Checked = False
        TSB_Connect.ToolTipText = ToolTipText
        MainToolStrip.Refresh()
    End Sub

    ''' <summary>
    ''' Searches the accumulated data for text markers in a fixed priority, not by position. The
    ''' first match trims the buffer toward the marker and hands off to a download routine, which
    ''' reads the rest through GetNewBytes(False). Each exit path pairs EndCriticalRegion with the
    ''' BeginCriticalRegion here.
    ''' </summary>
    Public Sub FindCommands()
        Thread.BeginCriticalRegion()
        Dim Tindex As Integer = -1

        ' No trim before this hand-off: DownloadGeneralFile clears the buffer itself.
        Dim GeneralFileIndex As Integer = SerialPortData.IndexOf("GENERAL_FILE_UPLOAD")
        If GeneralFileIndex > -1 Then
            DownloadGeneralFile()
            Thread.EndCriticalRegion()
            Exit Sub
        End If

        Dim _5000ALTSIndex As Integer = SerialPortData.IndexOf("5000A_LTS")
        If _5000ALTSIndex > -1 Then
            SerialPortData.Remove(0, _5000ALTSIndex + 8)
            Download5000ALTSFile()
            Thread.EndCriticalRegion()
            Exit Sub
        End If

        Dim _5100ASCPIndex As Integer = SerialPortData.IndexOf("5100A_SCP")
        If _5100ASCPIndex > -1 Then
            SerialPortData.Remove(0, _5100ASCPIndex + 8)
            Download5100SCPFile()
            Thread.EndCriticalRegion()
            Exit Sub
        End If

        ' All these indexes are taken before any removal. The two 7800 branches don't exit, so
        ' after their download the generic marker search below still runs.
        Dim _7000ASORIndex As Integer = SerialPortData.IndexOf("7000A_SOR")
        Dim _7000APJTIndex As Integer = SerialPortData.IndexOf("7000A_PJT")
        Dim _7000ALTSIndex As Integer = SerialPortData.IndexOf("7000A_LTS")
        Dim _7000ASCPIndex As Integer = SerialPortData.IndexOf("7000A_SCP")
        Dim TTI_8100OSAIndex As Integer = SerialPortData.IndexOf("TTI 8100 OSA")
        Dim _8100SCPIndex As Integer = SerialPortData.IndexOf("8100 SCP")
        Dim T35_OSAIndex As Integer = SerialPortData.IndexOf("7800_OSA")
        Dim T35_ScopeIndex As Integer = SerialPortData.IndexOf("7800_SCP")
        Dim DebugDumpIndex As Integer = SerialPortData.IndexOf("Debug_DumpDataflash")

        ' If several of these markers are present, LTS wins over SCP, then PJT, then SOR,
        ' whichever comes first in the data.
        If _7000ALTSIndex > -1 Then
            SerialPortData.Remove(0, _7000ALTSIndex + 8)
            Download7000ALTSFile()
            Thread.EndCriticalRegion()
            Exit Sub
        ElseIf _7000ASCPIndex > -1 Then
            SerialPortData.Remove(0, _7000ASCPIndex + 8)
            Download7000ASCPFile()
            Thread.EndCriticalRegion()
            Exit Sub
        ElseIf _7000APJTIndex > -1 Then
            SerialPortData.Remove(0, _7000APJTIndex + 8)
            Download7000APJTFile()
            Thread.EndCriticalRegion()
            Exit Sub
        ElseIf _7000ASORIndex > -1 Then
            SerialPortData.Remove(0, _7000ASORIndex + 8)
            Download7000ASORFile()
            Thread.EndCriticalRegion()
            Exit Sub
        ElseIf TTI_8100OSAIndex > -1 Then
            If TTI_8100OSAIndex > 0 Then
                SerialPortData.Remove(0, TTI_8100OSAIndex - 1)
            End If
            Download8100OSAFile()
            Thread.EndCriticalRegion()
            Exit Sub
        ElseIf T35_OSAIndex > -1 Then
            SerialPortData.Remove(0, T35_OSAIndex + 8)
            Download7800OSAFiles()
        ElseIf T35_ScopeIndex > -1 Then
            SerialPortData.Remove(0, T35_ScopeIndex + 8)
            Download7800ScopeFiles()
        End If


        ' Generic markers, in priority: START, TRACE, COPY, SCP, SCOPE, LTS. The specific markers
        ' above are checked first, so data holding one of them reaches its own routine before a
        ' shorter marker inside it can match here.
        Dim TraceIndex As Integer = SerialPortData.IndexOf("TRACE")
        Dim StartIndex As Integer = SerialPortData.IndexOf("START")
        Dim SCPIndex As Integer = SerialPortData.IndexOf("SCP")
        Dim ScopeIndex As Integer = SerialPortData.IndexOf("SCOPE")
        Dim LTSIndex As Integer = SerialPortData.IndexOf("LTS")
        Dim CopyIndex As Integer = SerialPortData.IndexOf("COPY")

        If StartIndex > -1 Then
            If StartIndex > 0 Then SerialPortData.Remove(0, StartIndex - 1)
            DownloadTraceFiles(0)
        ElseIf TraceIndex > -1 Then
            If TraceIndex > 0 Then SerialPortData.Remove(0, TraceIndex - 1)
            ' Both trace readers run on the window's thread through Invoke, chosen by the model
            ' string set during connection.
            If (Connection.InstrumentModel = "OVX-E (OTDR)" Or Connection.InstrumentModel = "FTE-7500A (OTDR)") Then
                Me.Invoke(New GetLiveTrace_Delegate(AddressOf GetASeriesTrace))
            Else
                Me.Invoke(New GetLiveTrace_Delegate(AddressOf GetTrace))
            End If
        ElseIf CopyIndex > -1 Then
            SerialPortData.Remove(0, CopyIndex + 3)
            ' For COPY the buffer is trimmed past the marker, and only CWDM instruments take the
            ' CWDM download path.
            If Connection.InstrumentModel = "CWDM (OSA)" Then
                DownloadCWDMFiles()
            Else
                DownloadOSAFiles()
            End If
        ElseIf SCPIndex > -1 Then
            If SCPIndex > 0 Then SerialPortData.Remove(0, SCPIndex - 1)
            DownloadScopeFiles(0)
        ElseIf ScopeIndex > -1 Then
            If ScopeIndex > 0 Then SerialPortData.Remove(0, ScopeIndex - 1)
            DownloadScope2Files(0)
        ElseIf LTSIndex > -1 Then
            If LTSIndex > 0 Then SerialPortData.Remove(0, LTSIndex - 1)
            LTS_Download()
        ElseIf SerialPortData.GetWriteIndex > 1000000 Then
            SerialPortData.Clear()
        End If
        '##################################  OVX/OVP/8150-A TRACE FILE   #########################################################
        ' A find at 0 or 1 has no room for the two size bytes before it, so it is passed over.
        Tindex = SerialPortData.IndexOf(New Byte() {&H0, &H0, &H31, &H80}) 'OVX Trace file
        ' Each later signature is tried only while no earlier one was found past index 1.
        If Tindex <= 1 Then
            Tindex = SerialPortData.IndexOf(New Byte() {&H0, &H0, &H46, &H20}) 'OVP Trace file
        End If
        If Tindex <= 1 Then
            Tindex = SerialPortData.IndexOf(New Byte() {&H0, &H0, &H84, &H0})
        End If
        If Tindex <= 1 Then
            Tindex = SerialPortData.IndexOf(New Byte() {&H0, &H0, &HFF, &HC0}) '8150-A Trace file
        End If
        If Tindex <= 1 Then
            Tindex = SerialPortData.IndexOf(New Byte() {&H0, &H3, &HB0, &HA0})
        End If
        If Tindex > 1 Then
            Dim RecordsSize As Integer        '(Rx_Size)
            ' The size is the two bytes before the signature, high byte first. Example: 01 2C
            ' gives 300, which is kept for download. 02 00 gives 512, so the data through the
            ' signature is dropped.
            RecordsSize = SerialPortData.Buffer(Tindex - 2)    'size of data field in bytes
            RecordsSize = RecordsSize << 8
            RecordsSize = RecordsSize Or SerialPortData.Buffer(Tindex - 1)
            If RecordsSize > 500 Then 'If the record size is > 500, it can not be a trace.
                SerialPortData.Remove(0, Tindex + 3)
            Else
                If Tindex >= 3 Then
                    SerialPortData.Remove(0, Tindex - 3)
                End If
                DownloadOVXATraceFiles()
            End If
            Thread.EndCriticalRegion()
            Exit Sub
        End If

        ' Uses the index taken before any trims above.
        If DebugDumpIndex > -1 Then
            SerialPortData.Remove(0, DebugDumpIndex + 18)
            Debug_ReceiveDataflashDump()
        End If
        Thread.EndCriticalRegion()
    End Sub

    ''' <summary>
    ''' Receives a dump framed as a 4-byte big-endian length followed by that many bytes, and writes
    ''' it to the path set in frmDebug. Write errors are shown in a message box.
    ''' </summary>
    Public Sub Debug_ReceiveDataflashDump()
        Dim Filepath As Object = frmDebug.FilePath
        Dim AddressFrom As UInt32, AddressTo As UInt32
        Try
            AddressFrom = UInt32.Parse(frmDebug.AddressFrom)
        Catch ex As Exception
            AddressFrom = 0
        End Try
        Try
            AddressTo = UInt32.Parse(frmDebug.AddressTo)
        Catch ex As Exception
            AddressTo = 0
        End Try

        ' GetNewBytes(False) keeps FindCommands from running again while this routine waits. The
        ' wait has no timeout.
        While SerialPortData.GetWriteIndex < 4
            GetNewBytes(False)
        End While
        Dim Length As Integer
        ' Example: bytes 00 00 01 00 give 256. A first byte of &H80 or more lands in the sign bit
        ' after the shifts, so the check below sees a negative length and gives up.
        Length = SerialPortData.Read(0)
        Length <<= 8
        Length = Length Or SerialPortData.Read(1)
        Length <<= 8
        Length = Length Or SerialPortData.Read(2)
        Length <<= 8
        Length = Length Or SerialPortData.Read(3)
        SerialPortData.Remove(0, 3)

        If Length < 0 Then Exit Sub

        While SerialPortData.GetWriteIndex() < Length
            GetNewBytes(False)
        End While
        ' Each byte is copied by index from the start of SerialPortData, which at this point
        ' begins with the payload.
        Dim Buffer(Length - 1) As Byte
        For i As Integer = 0 To Length - 1
            Buffer(i) = SerialPortData.Read(i)
        Next
        SerialPortData.Remove(0, Length - 1)
        Try
            IO.File.WriteAllBytes(Filepath, Buffer)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

#End Region

#Region "Menu Controls Click"

    ''' <summary>
    ''' When connected, the port is torn down the same way as in GetNewBytes and the status is set
    ''' directly, since this handler already runs on the window's thread. The connection thread is
    ''' suspended while the message box is up, so it can't reconnect before the cable is removed.
    ''' When not connected, the manual connect form is shown with the thread suspended around the
    ''' call.
    ''' </summary>
    Public Sub TSB_ConnectionStatus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSB_ConnectionStatus.Click
        If Connection.Connected Then

            If Not SerialPort1 Is Nothing Then
                If SerialPort1.IsOpen Then
                    SerialPort1.Close()
                Else
                    GC.SuppressFinalize(SafeBaseStream)
                End If
                SerialPort1 = Nothing
                SafeBaseStream = Nothing
            End If

            TSB_ConnectionStatus.Image = My.Resources.Disconnected
            TSB_ConnectionStatus.Text = "Disconnected"
            TSB_ConnectionStatus.ToolTipText = "Disconnected" & vbCr & "Click to manually connect"
            ScopeConnectionCheckTimer.Enabled = True
            Me.Invoke(New UpdateConnectionToolTip_Delegate(AddressOf UpdateConnectionToolTip), TSB_ConnectionStatus.ToolTipText, TSB_ConnectionStatus.Bounds.X - 95, TSB_ConnectionStatus.Bounds.Y + 27)

            Connection.Connected = False
            MenuBar_Update()
            ConnectionManagerThread.Suspend()
            MessageBox.Show("Please disconnect the USB cable from the instrument BEFORE selecting OK to continue.", "Disconnect From Instrument", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            ConnectionManagerThread.Resume()

            ' Live Scan is unchecked so no scan stays active after the disconnect.
            TSB_LiveScan.Checked = False
        Else
            ConnectionManagerThread.Suspend()
            frmManualConnect.Show()
            ConnectionManagerThread.Resume()
        End If
    End Sub

#End Region

#Region "DownloadGeneralFile"

    ''' <summary>
    ''' Receives one file framed as a 4-byte big-endian length and then the data, and writes it to a
    ''' fixed path. A tool tip stays up for up to 60000 ms and is hidden on both exit paths.
    ''' Clearing the buffer first drops the marker and anything before it.
    ''' </summary>
    Public Sub DownloadGeneralFile()
        Dim DataLength As Integer

        Dim Data(1) As Byte


        Me.Invoke(New UpdateConnectionToolTip_Delegate2(AddressOf UpdateConnectionToolTip2), "Downloading file", TSB_ConnectionStatus.Bounds.X, TSB_ConnectionStatus.Bounds.Y + 30, 60000)
        SerialPortData.Clear()
        While SerialPortData.GetWriteIndex < 4
            GetNewBytes(False)
        End While
        ' Example: 00 00 10 00 gives 4096 bytes to wait for. A first byte of &H80 or more makes
        ' the length negative, so the routine hides the tool tip and returns.
        DataLength = SerialPortData.Read(0)
        DataLength <<= 8
        DataLength = DataLength Or SerialPortData.Read(1)
        DataLength <<= 8
        DataLength = DataLength Or SerialPortData.Read(2)
        DataLength <<= 8
        DataLength = DataLength Or SerialPortData.Read(3)
        SerialPortData.Clear()

        If DataLength < 0 Then
            Me.Invoke(New HideConnectionToolTip_Delegate(AddressOf HideConnectionToolTip))
            Exit Sub
        End If

        While SerialPortData.GetWriteIndex() < DataLength
            GetNewBytes(False)
        End While

        ' Data starts with two elements and is resized to exactly DataLength before the copy.
        Array.Resize(Data, DataLength)

        For i As Integer = 0 To DataLength - 1
            Data(i) = SerialPortData.Read(i)
        Next
        SerialPortData.Remove(0, DataLength - 1)

        Me.Invoke(New HideConnectionToolTip_Delegate(AddressOf HideConnectionToolTip))
        Try
            IO.File.WriteAllBytes("C:\temp.txt", Data)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

#End Region

End Class
