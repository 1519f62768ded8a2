' Lets the user pick a serial port and baud rate and then runs a fixed connection handshake on
' frmMain's shared SerialPort1. The handshake opens the port at 115200 and reads the ping bytes
' that arrive within two seconds, taking the instrument's baud rate from them. It then reopens the
' port at the rate in the box, sends a one-byte request and searches the reply for a four-byte
' status record. From that record it takes the model and version and stores them, with the port
' and rate, on frmMain.Connection, and it updates frmMain's toolbar status.
' frmMain.ConnectionManagerThread is suspended for the whole attempt and resumed on both the
' success and the failure exit. StatusBox shows progress while ErrorCode collects a log that is
' shown only on failure.
Imports System
Imports System.IO.Ports

Public Class frmManualConnect

#Region " Windows Form Designer generated code "


#End Region

    ''' <summary>
    ''' Builds the shared port from the saved Connection port and rate when none exists yet, so the
    ''' boxes open showing those settings; the text is set before the list is filled, so it stays
    ''' even if that port is no longer present.
    ''' </summary>
    Private Sub frmManualConnect_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strPortNames As String() = SerialPort.GetPortNames() 'get names of ports

        If frmMain.SerialPort1 Is Nothing Then
            frmMain.SerialPort1 = New SerialPort(frmMain.Connection.PortName, frmMain.Connection.BaudRate)
            frmMain.SerialPort1.ReadBufferSize = 16384
        End If

        BaudSelectBox.Text = frmMain.SerialPort1.BaudRate.ToString
        PortSelectBox.Text = frmMain.SerialPort1.PortName

        Dim portName As String

        If strPortNames.Length > 0 Then
            ' Sorting is by string, not by number, so "COM10" is listed before "COM2".
            Array.Sort(strPortNames)
            For Each portName In strPortNames
                PortSelectBox.Items.Add(portName) 'add the port names to the list box
            Next
        End If

        SizeGripStyle = SizeGripStyle.Hide
    End Sub

    Private Sub ConnectButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConnectButton.Click

        ' Reset because the failure path switches StatusBox to a fixed-width font for the byte
        ' dump.
        StatusBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25)
        ' Returns before the thread is suspended, so this exit needs no Resume; ValidateSettings
        ' has already written the reasons into StatusBox.
        If Not ValidateSettings() Then
            Exit Sub
        End If

        Dim outputBuff(4) As Byte
        Dim ackcmd(0) As Byte
        Dim bytesconnected As Integer
        ' Both buffers are far longer than 49 bytes, so the failure dumps can always print indexes
        ' 0 to 48; entries past what was read stay zero.
        Dim responsebuff(65000) As Byte
        Dim connected As Boolean
        connected = False

        'stuff for status
        Dim statresponsebuff(65000) As Byte
        Dim bytesstat As Integer
        bytesstat = 0
        Dim stathasrun As Boolean
        stathasrun = False

        Dim ErrorCode As String
        ErrorCode = ""

        Dim currentBaud As Integer

        ' Every later exit must pass a Resume: the GoTo paths reach the one before Exit Sub, and
        ' ConnectionEstablished has its own at the end.
        frmMain.ConnectionManagerThread.Suspend()

        If frmMain.SerialPort1 Is Nothing Then
            frmMain.SerialPort1 = New SerialPort(frmMain.Connection.PortName, frmMain.Connection.BaudRate)
            frmMain.SerialPort1.ReadBufferSize = 16384
        End If

        ' SerialPort does not allow PortName to be changed while the port is open, so it is closed
        ' first.
        If frmMain.SerialPort1.IsOpen = True Then frmMain.SerialPort1.Close()

        frmMain.SerialPort1.PortName = PortSelectBox.Text
        ' The ping is always received at 115200, whatever the box says; the box rate is used only
        ' from the second open onward.
        frmMain.SerialPort1.BaudRate = 115200

        Me.Cursor = Cursors.WaitCursor

        StatusBox.Text = "Starting connection attempt:"

        StatusBox.Text = "Opening Port."
        StatusBox.Refresh()

        ' These busy-wait loops block the UI thread, so each Refresh before them is what makes the
        ' new status text appear.
        Dim EndTime As DateTime = Now.AddMilliseconds(500)
        Do
        Loop Until Now >= EndTime

        Try
            frmMain.SerialPort1.Open()
        Catch
            ErrorCode = "Could not open port"
            GoTo ConnectionFailed
        End Try

        ErrorCode = ErrorCode.Insert(ErrorCode.Length, "Port opened successfully" + vbCrLf)

        StatusBox.Text = StatusBox.Text.Insert(StatusBox.Text.Length, vbCrLf + "Port opened successfully!")
        StatusBox.ScrollToCaret()
        StatusBox.Refresh()

        EndTime = Now.AddMilliseconds(500)
        Do
        Loop Until Now >= EndTime

        StatusBox.Text = StatusBox.Text.Insert(StatusBox.Text.Length, vbCrLf + "Waiting for ping from instrument...")
        StatusBox.SelectionStart = StatusBox.Text.Length
        StatusBox.ScrollToCaret()
        StatusBox.Refresh()

        ' Only bytes that reach the driver within this two-second window are read as the ping.
        EndTime = Now.AddMilliseconds(2000)
        Do
        Loop Until Now >= EndTime

        Try
            bytesconnected = frmMain.SerialPort1.BytesToRead
        Catch excep As Exception
            ErrorCode = "Could not access port OR" + vbCrLf + "port closed unexpectedly."
            GoTo ConnectionFailed
        End Try

        If bytesconnected > 0 Then
            frmMain.SerialPort1.Read(responsebuff, 0, bytesconnected)
            ' More than four bytes are needed, then the first four are checked in four layouts,
            ' and the first match wins; the byte that is not part of the pattern is the rate code.
            ' For example 84,84,73,x takes x from index 3 and 73,x,84,84 takes it from index 1.
            If bytesconnected > 4 Then
                If responsebuff(0) = 84 And responsebuff(1) = 84 And responsebuff(2) = 73 Then 'TTI
                    connected = True
                    currentBaud = frmMain.BRRToBaudRate(responsebuff(3))
                ElseIf responsebuff(0) = 84 And responsebuff(1) = 73 And responsebuff(3) = 84 Then 'TIT
                    connected = True
                    currentBaud = frmMain.BRRToBaudRate(responsebuff(2))
                ElseIf responsebuff(0) = 73 And responsebuff(2) = 84 And responsebuff(3) = 84 Then 'ITT
                    connected = True
                    currentBaud = frmMain.BRRToBaudRate(responsebuff(1))
                ElseIf responsebuff(1) = 84 And responsebuff(2) = 84 And responsebuff(3) = 73 Then 'TTI
                    connected = True
                    currentBaud = frmMain.BRRToBaudRate(responsebuff(0))
                End If

                If connected Then
                    StatusBox.Text = StatusBox.Text.Insert(StatusBox.Text.Length, vbCrLf + "Ping signal found!")
                    ErrorCode = ErrorCode.Insert(ErrorCode.Length, "Ping signal found" + vbCrLf)

                    ' The adopted rate is written into the box because the second open reads its
                    ' rate from the box; with no valid ping, the user's rate is kept.
                    If Integer.Parse(BaudSelectBox.Text) <> currentBaud Then  'if baud rate from ping is different from selected setting
                        StatusBox.Text = StatusBox.Text.Insert(StatusBox.Text.Length, vbCrLf + "***Matching baud rate to instrument***")
                        ErrorCode = ErrorCode.Insert(ErrorCode.Length, "Matched baud to instrument" + vbCrLf)
                        BaudSelectBox.Text = currentBaud.ToString
                        BaudSelectBox.Refresh()
                    End If
                Else
                    StatusBox.Text = StatusBox.Text.Insert(StatusBox.Text.Length, vbCrLf + "No ping signal found.")
                    ErrorCode = ErrorCode.Insert(ErrorCode.Length, "Ping signal incorrect" + vbCrLf)
                End If
            Else
                StatusBox.Text = StatusBox.Text.Insert(StatusBox.Text.Length, vbCrLf + "No ping signal found.")
                ErrorCode = ErrorCode.Insert(ErrorCode.Length, "Ping signal incorrect" + vbCrLf)
            End If
        Else
            StatusBox.Text = StatusBox.Text.Insert(StatusBox.Text.Length, vbCrLf + "No ping signal found.")
            ErrorCode = ErrorCode.Insert(ErrorCode.Length, "No bytes from ping signal" + vbCrLf)
        End If
        If frmMain.SerialPort1.IsOpen = True Then frmMain.SerialPort1.Close()

        frmMain.SerialPort1.BaudRate = Integer.Parse(BaudSelectBox.Text)
        StatusBox.Refresh()
        EndTime = Now.AddMilliseconds(500)
        Do
        Loop Until Now >= EndTime

        StatusBox.Text = StatusBox.Text.Insert(StatusBox.Text.Length, vbCrLf + "Attempting to get status of instrument...")
        StatusBox.SelectionStart = StatusBox.Text.Length
        StatusBox.ScrollToCaret()
        StatusBox.Refresh()

        ' Sent once after reopening, and the reply is collected after another two-second wait.
        ackcmd(0) = 203

        Try
            frmMain.SerialPort1.Open()
        Catch
            ErrorCode = "Could not open port"
            GoTo ConnectionFailed
        End Try

        frmMain.SerialPort1.Write(ackcmd, 0, 1)
        frmMain.SerialPort1.BaseStream.Flush()

        EndTime = Now.AddMilliseconds(2000)
        Do
        Loop Until Now >= EndTime

        bytesstat = frmMain.SerialPort1.BytesToRead

        If bytesstat > 0 Then
            frmMain.SerialPort1.Read(statresponsebuff, 0, bytesstat)
            ' Offsets run up to bytesstat - 4 so that a whole four-byte record fits; with 6 bytes,
            ' offsets 0 to 2 are tried. The first offset that holds 77 followed by a byte below 5
            ' is accepted.
            If bytesstat >= 4 Then
                For temp2 As Integer = 0 To (bytesstat - 4)
                    If (statresponsebuff(temp2) = 77) AndAlso (statresponsebuff(temp2 + 1) < 5) Then
                        StatusBox.Text = StatusBox.Text.Insert(StatusBox.Text.Length, vbCrLf + "Status Acquired.")
                        ErrorCode = ErrorCode.Insert(ErrorCode.Length, "Status Acquired" + vbCrLf)
                        StatusBox.SelectionStart = StatusBox.Text.Length
                        StatusBox.ScrollToCaret()
                        StatusBox.Refresh()
                        ' Array.Copy handles the overlap within one array, moving the record to
                        ' index 0 so ConnectionEstablished can read fixed offsets 1 to 3.
                        Array.Copy(statresponsebuff, temp2, statresponsebuff, 0, 4)
                        GoTo ConnectionEstablished
                    End If
                Next temp2
                StatusBox.Text = StatusBox.Text.Insert(StatusBox.Text.Length, vbCrLf + "Bad status request response.")
                ErrorCode = ErrorCode.Insert(ErrorCode.Length, "Stat response incorrect" + vbCrLf)
            Else
                StatusBox.Text = StatusBox.Text.Insert(StatusBox.Text.Length, vbCrLf + "Bad status request response.")
                ErrorCode = ErrorCode.Insert(ErrorCode.Length, "Stat response incorrect" + vbCrLf)
            End If
        Else
            StatusBox.Text = StatusBox.Text.Insert(StatusBox.Text.Length, vbCrLf + "No response to status request.")
            ErrorCode = ErrorCode.Insert(ErrorCode.Length, "No bytes from status request" + vbCrLf)
        End If

        ' Falls through to ConnectionFailed when no status record is found, even after a good
        ' ping.
        StatusBox.SelectionStart = StatusBox.Text.Length
        StatusBox.ScrollToCaret()
        StatusBox.Refresh()

' Also reached by GoTo when the port cannot be opened or read; those paths replace ErrorCode with
' a single message, which drops the earlier log.
ConnectionFailed:

        EndTime = Now.AddMilliseconds(2000)
        Do
        Loop Until Now >= EndTime

        StatusBox.Font = New System.Drawing.Font("Courier New", 8)
        StatusBox.Text = "Could not connect."
        StatusBox.Text = StatusBox.Text.Insert(StatusBox.Text.Length, vbCrLf + "Details below:" + vbCrLf)
        StatusBox.SelectionStart = StatusBox.Text.Length
        StatusBox.ScrollToCaret()

        ' Skips the details when ErrorCode is still empty.
        If ErrorCode.Length > 1 Then
            StatusBox.Text = StatusBox.Text.Insert(StatusBox.Text.Length, vbCrLf + ErrorCode)
        End If

        ' The ping dump is shown only when bytes arrived but no layout matched. The i > 0 test and
        ' Mod 7 break the line after indexes 6, 13, ..., 48, giving seven rows of seven values.
        If bytesconnected > 0 And Not connected Then
            StatusBox.Text = StatusBox.Text.Insert(StatusBox.Text.Length, vbCrLf + "Bytes from ping: " + bytesconnected.ToString)
            StatusBox.Text = StatusBox.Text.Insert(StatusBox.Text.Length, vbCrLf + "------------------------------" + vbCrLf)
            For i As Integer = 0 To 48
                StatusBox.Text = StatusBox.Text.Insert(StatusBox.Text.Length, Format(responsebuff(i), "000") + " ")
                If i > 0 And (i + 1) Mod 7 = 0 Then
                    StatusBox.Text = StatusBox.Text.Insert(StatusBox.Text.Length, vbCrLf)
                End If
            Next
        End If

        ' bytesstat starts at 0, so this dump is skipped when the attempt failed before the status
        ' request was sent.
        If bytesstat > 0 Then
            StatusBox.Text = StatusBox.Text.Insert(StatusBox.Text.Length, vbCrLf + vbCrLf + "Bytes from status: " + bytesstat.ToString)
            StatusBox.Text = StatusBox.Text.Insert(StatusBox.Text.Length, vbCrLf + "------------------------------" + vbCrLf)
            For i As Integer = 0 To 48
                StatusBox.Text = StatusBox.Text.Insert(StatusBox.Text.Length, Format(statresponsebuff(i), "000") + " ")
                If i > 0 And (i + 1) Mod 7 = 0 Then
                    StatusBox.Text = StatusBox.Text.Insert(StatusBox.Text.Length, vbCrLf)
                End If
            Next
        End If

        Me.Cursor = Cursors.Arrow

        frmMain.ConnectionManagerThread.Resume()
        Exit Sub

ConnectionEstablished:

        EndTime = Now.AddMilliseconds(2000)
        Do
        Loop Until Now >= EndTime

        StatusBox.Text = "Connection Established!" + vbCrLf

        ' The answer was moved to the start of the buffer above. The version is built from bytes 2
        ' and 3, high byte first. For example, 7 and 208 give 7
        ' * 256 + 208 = 2000, which selects OVX-E below.
        frmMain.Connection.InstrumentVersion = statresponsebuff(2)
        frmMain.Connection.InstrumentVersion = frmMain.Connection.InstrumentVersion << 8
        frmMain.Connection.InstrumentVersion = frmMain.Connection.InstrumentVersion Or statresponsebuff(3)

        ' Byte 1 is below 5 by the scan's test; a value of 4 matches no Case, which leaves
        ' InstrumentModel unchanged and ErrorCode still holding the progress log.
        Select Case statresponsebuff(1)
            Case 0
                ' Code 0 is the only case split by version, at the 2000 threshold.
                If frmMain.Connection.InstrumentVersion >= 2000 Then
                    frmMain.Connection.InstrumentModel = "OVX-E (OTDR)"
                    ErrorCode = "OTDR Connected"
                Else
                    frmMain.Connection.InstrumentModel = "OVX (OTDR)"
                    ErrorCode = "OTDR Connected"
                End If
            Case 1
                frmMain.Connection.InstrumentModel = "OVP (OTDR)"
                ErrorCode = "OTDR Connected"
            Case 3
                frmMain.Connection.InstrumentModel = "OSX (OSA)"
                ErrorCode = "OSA Connected"
            Case 2
                frmMain.Connection.InstrumentModel = "TLS (Tunable Source)"
                ErrorCode = "TLS Connected"
        End Select

        ErrorCode = ErrorCode.Insert(ErrorCode.Length, " on " + frmMain.SerialPort1.PortName + vbCrLf)
        ErrorCode = ErrorCode.Insert(ErrorCode.Length, "at " + frmMain.SerialPort1.BaudRate.ToString + " bits/second" + vbCrLf + "You may now close this window...")
        StatusBox.Text = StatusBox.Text.Insert(StatusBox.Text.Length, vbCrLf + ErrorCode)

        ' Stores the port and rate on Connection; Load reads these only when SerialPort1 is
        ' Nothing.
        frmMain.Connection.Connected = True
        frmMain.Connection.PortName = frmMain.SerialPort1.PortName
        frmMain.Connection.BaudRate = frmMain.SerialPort1.BaudRate
        frmMain.TSB_ConnectionStatus.Image = My.Resources.Connected
        frmMain.TSB_ConnectionStatus.Text = "Connected"
        ' The tooltip uses vbCr to put the model, port and rate on separate lines.
        frmMain.TSB_ConnectionStatus.ToolTipText = "Connected to " + frmMain.Connection.InstrumentModel + vbCr + "on " + frmMain.Connection.PortName + vbCr + "at " + frmMain.Connection.BaudRate.ToString + " bits/second"

        Me.Cursor = Cursors.Arrow

        frmMain.ConnectionManagerThread.Resume()
    End Sub

    ''' <summary>
    ''' The port must exactly match a name SerialPort currently reports. The rate must parse as an
    ''' Integer from 1 to 921600.
    ''' </summary>
    Private Function ValidateSettings() As Boolean
        Dim portName As String
        Dim baudRate As Integer
        Dim portValid As Boolean = False
        Dim baudValid As Boolean = False
        Dim bSuccess As Boolean = True
        Dim strPortNames As String() = SerialPort.GetPortNames() 'get names of ports

        If strPortNames.Length > 0 Then
            For Each portName In strPortNames
                ' String.Compare here is case-sensitive, so "com3" does not match "COM3".
                If String.Compare(portName, PortSelectBox.Text) = 0 Then portValid = True
            Next
        End If

        Try
            ' Text that is not a number, or that is too large for an Integer, throws; the empty
            ' Catch leaves baudValid False.
            baudRate = Integer.Parse(BaudSelectBox.Text)
            If baudRate > 0 And baudRate <= 921600 Then
                baudValid = True
            End If

        Catch
        End Try

        StatusBox.Text = ""

        If Not portValid Then
            bSuccess = False
            StatusBox.Text = StatusBox.Text.Insert(StatusBox.Text.Length, "The COM port selected is not valid")
        End If

        If Not baudValid Then
            bSuccess = False
            ' The line break is added only when the port message is already in the box, so a lone
            ' baud message starts at the first line.
            If Not portValid Then
                StatusBox.Text = StatusBox.Text.Insert(StatusBox.Text.Length, vbCrLf + "Baud rate must be from 1 to 921600")
            Else
                StatusBox.Text = StatusBox.Text.Insert(StatusBox.Text.Length, "Baud rate must be from 1 to 921600")
            End If
        End If

        StatusBox.SelectionStart = StatusBox.Text.Length
        StatusBox.ScrollToCaret()

        ValidateSettings = bSuccess

    End Function

End Class
