Imports System.Runtime.CompilerServices
Imports PriteNor

''' <summary>
''' The instrument stand-in (stubs/instrument/run.sh) on a pty pair /dev/ttyUSB&lt;n&gt;, started and
''' ended by each test. The test runner needs LD_PRELOAD=stubs/instrument/preload.so (tests/run.sh).
''' </summary>
Public Class StandIn
    Implements IDisposable

    Public ReadOnly Port As String
    Private ReadOnly Proc As Process
    Private ReadOnly Log As New Text.StringBuilder

    Public Sub New(ByVal Args As String)
        ' A random start between 60 and 99 keeps apart the ports of tests run close together;
        ' existing devices are stepped past, so the number can end above 99.
        Dim n As Integer = 60 + New Random().Next(40)
        While File.Exists("/dev/ttyUSB" & n) : n += 1 : End While
        Port = "/dev/ttyUSB" & n
        ' The port number is run.sh's first argument and the test's options follow it; input is
        ' redirected so Send can type commands, and output so the log can be kept.
        Dim Info As New ProcessStartInfo("bash", Script() & " " & n & " " & Args) With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .WorkingDirectory = Path.GetTempPath}
        Proc = Process.Start(Info)
        AddHandler Proc.OutputDataReceived, Sub(s, e)
                                                SyncLock Log
                                                    Log.AppendLine(e.Data)
                                                End SyncLock
                                            End Sub
        ' Reading begins only after the handler is attached, so no printed line is missed.
        Proc.BeginOutputReadLine()
        If Not TestApp.WaitFor(Function() Said("commands:"), 120) Then Dispose() : Assert.Fail("the stand-in did not start")
    End Sub

    ''' <summary>
    ''' CallerFilePath fills Here with this source file's path at compile time, so run.sh is found
    ''' two folders up from the tests whatever the working directory is.
    ''' </summary>
    Private Shared Function Script(<CallerFilePath> Optional ByVal Here As String = "") As String
        Return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(Here), "../../stubs/instrument/run.sh"))
    End Function

    ''' <summary>
    ''' Searches the whole log so far, so a line printed before the call still counts; callers poll
    ''' it through TestApp.WaitFor.
    ''' </summary>
    Public Function Said(ByVal Text As String) As Boolean
        SyncLock Log
            Return Log.ToString.Contains(Text)
        End SyncLock
    End Function

    ''' <summary>Waits until the program is connected to this stand-in; the connection manager opens
    ''' the port again one pass after it connects.</summary>
    Public Function Connected(ByVal Main As frmMain) As Boolean
        ' All four conditions are needed: Connected alone could refer to another port, and the
        ' port is only usable once it is open again after the connecting pass.
        Return TestApp.WaitFor(Function() Main.Connection.Connected AndAlso Main.Connection.PortName = Port AndAlso Main.SerialPort1 IsNot Nothing AndAlso Main.SerialPort1.IsOpen, 40)
    End Function

    ''' <summary>Types commands to the stand-in (START, LTS, IDLE ...).</summary>
    Public Sub Send(ByVal Commands As String)
        ' One line may hold several commands joined by semicolons, as the download tests send.
        Proc.StandardInput.WriteLine(Commands)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Send("QUIT")
        ' TERM lets run.sh's trap end the stand-in and socat with it; a Kill of run.sh would leave both.
        If Not Proc.WaitForExit(10000) Then Process.Start("kill", "-TERM " & Proc.Id).WaitForExit()
        ' Last resort, used when run.sh is still running 10 seconds after the TERM.
        If Not Proc.WaitForExit(10000) Then Proc.Kill()
        ' The program finds the port gone on its next pass and reports it on its window first.
        TestApp.WaitFor(Function() Not PriteNor.My.MyProject.Forms.frmMain.Connection.Connected, 5)
    End Sub
End Class

''' <summary>
''' Jobs 15, 17, 18 and 20: connect, downloads the instrument starts, LTS-1500, debug dump.
''' </summary>
Public Class InstrumentTests

    ''' <summary>An 8448-byte OVX record: 4064 big-endian samples, then name, wavelength, IOR,
    ''' pulse, range, averages, offset and the time stamp (hour, minute, month, day, year).</summary>
    Public Shared Function Record(ByVal Name As String) As Byte()
        ' 4064 two-byte samples fill 8128 bytes (0x1FC0), where the name starts; the tail starts
        ' 16 bytes later, at 0x1FD0.
        Dim r(8447) As Byte
        For i As Integer = 0 To 4063
            ' Samples fall by 5 from 30000 to 9685 at the last one (30000 − 4063 × 5), high byte
            ' first.
            r(i * 2) = CByte((30000 - i * 5) >> 8) : r(i * 2 + 1) = CByte((30000 - i * 5) And 255)
        Next
        ' A name longer than 16 bytes would run into the tail; the tests use short names.
        Text.Encoding.ASCII.GetBytes(Name).CopyTo(r, &H1FC0)
        ' The first two bytes, 5 and 30, read high byte first as 5 × 256 + 30 = 1310, the
        ' wavelength the download test finds in the saved trace; the last five (10, 30, 6, 15, 24)
        ' give the stamp the culture test expects, 10:30 on 15 June 2024.
        Dim Tail As Byte() = {5, 30, 57, 88, 1, 0, 0, 16, 0, 16, 0, 0, 10, 30, 6, 15, 24}
        Tail.CopyTo(r, &H1FD0)
        Return r
    End Function

    ''' <summary>The files the stand-in holds, in a folder of their own, as its options.</summary>
    Private Shared Function Held(ByVal Dir As TestFolder) As String
        ' A 40 × 30 gradient, with red running 0 to 234 across and green 0 to 232 down, so no two
        ' rows or columns match.
        Dim Bmp As New Drawing.Bitmap(40, 30, Drawing.Imaging.PixelFormat.Format24bppRgb)
        For x As Integer = 0 To 39
            For y As Integer = 0 To 29
                Bmp.SetPixel(x, y, Drawing.Color.FromArgb(x * 6, y * 8, 200))
            Next
        Next
        Bmp.Save(Path.Combine(Dir.Path, "eye.bmp"), Drawing.Imaging.ImageFormat.Bmp)
        ' 1056 bytes holding a header text at offset 0 and "SPECTR" at offset 32; the download
        ' test expects this file back byte for byte as SPECTR.osa.
        Dim Osa(1055) As Byte
        Text.Encoding.ASCII.GetBytes("TTI 8100 OSA").CopyTo(Osa, 0)
        Text.Encoding.ASCII.GetBytes("SPECTR").CopyTo(Osa, 32)
        ' Two sections, each made of a tag, a wavelength, two values and a closing tag, and each
        ' followed by a blank line; the second section's 1550 and -12.5 are checked later in the
        ' dated .lts and in the grid.
        Dim Lts As String = "<F0.1>" & vbCrLf & "1310" & vbCrLf & "-3.25" & vbCrLf & "-1.5" & vbCrLf & "</F0.1>" & vbCrLf & vbCrLf &
                            "<F1.2>" & vbCrLf & "1550" & vbCrLf & "-12.5" & vbCrLf & "2" & vbCrLf & "</F1.2>" & vbCrLf & vbCrLf
        Return String.Format("--trace {0} --bmp {1} --lts {2} --osa {3} --sor {4}", Dir.Write("fibra.raw", Record("FIBRA")),
                             Path.Combine(Dir.Path, "eye.bmp"), Dir.Write("meter.lts", Lts), Dir.Write("spec.osa", Osa),
                             Dir.Write("link.sor", Text.Encoding.ASCII.GetBytes("Map" & New String("s"c, 300))))
    End Function

    ''' <summary>
    ''' Each row gives the model, version and rate byte, and what the program must show as a result;
    ''' the baud figures equal 12500000 / (rate + 1): 0x35 = 53 gives 12500000 / 54 ≈ 231481, and
    ''' 0x6B = 107 gives 12500000 / 108 ≈ 115741.
    ''' </summary>
    <Theory>
    <InlineData("ovx", 2100, "OVX-E (OTDR)", &H35, 231481)>
    <InlineData("ov4", 3000, "OV4", &H6B, 115741)>
    Public Sub ConnectionManagerFindsTheInstrumentAndDisconnectClosesIt(ByVal Model As String, ByVal Version As Integer, ByVal Expected As String, ByVal Rate As Integer, ByVal Baud As Integer)
        Using Dir As New TestFolder, Box As New Dialogs
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                Using Instrument As New StandIn("--model " & Model & " --version " & Version & " --rate " & Rate)
                    Assert.True(Instrument.Connected(Main))
                    Assert.Equal(Expected, Main.Connection.InstrumentModel)
                    Assert.Equal(Version, Main.Connection.InstrumentVersion)
                    Assert.Equal(Baud, Main.Connection.BaudRate)
                    Assert.Equal("Connected", Main.TSB_ConnectionStatus.Text)
                    ' The Connect button's tooltip must name the same model text as
                    ' InstrumentModel.
                    Assert.Equal("Start VI: " & Expected, Main.TSB_Connect.ToolTipText)
                    ' Disconnect from the status icon: the port is closed, then the message box.
                    Main.TSB_ConnectionStatus.PerformClick()
                    ' Checked straight after the click, so the disconnect must be complete when
                    ' PerformClick returns.
                    Assert.False(Main.Connection.Connected)
                    Assert.Equal("Disconnected", Main.TSB_ConnectionStatus.Text)
                    Assert.Equal({"Disconnect From Instrument"}, Box.Shown)
                End Using
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub AnInstrumentThatNeverAnswersLeavesTheProgramDisconnectedAndUsable()
        Using Dir As New TestFolder
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                Using Instrument As New StandIn("--model ovx --mute")
                    Assert.True(TestApp.WaitFor(Function() Instrument.Said("<- 04"), 30))
                    Assert.False(TestApp.WaitFor(Function() Main.Connection.PortName = Instrument.Port AndAlso Main.Connection.Connected, 5))
                    ' The tab at index 3 must still put its LTS download button on the toolbar, so
                    ' the window keeps handling input while the silent port is tried.
                    Main.Tab_Control.SelectedIndex = 3
                    Assert.True(TestApp.WaitFor(Function() Main.MainToolStrip.Items.Contains(Main.TSB_DownloadLTS)))
                End Using
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ManualConnectConnectsToTheTypedPortAndRefusesOneThatDoesNotExist()
        Using Dir As New TestFolder
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                ' With no connection, clicking the status icon opens the manual connect window
                ' rather than disconnecting.
                Main.TSB_ConnectionStatus.PerformClick()
                Dim Manual As frmManualConnect = PriteNor.My.MyProject.Forms.frmManualConnect
                Assert.True(Manual.Visible)
                Manual.PortSelectBox.Text = "/dev/ttyUSB_none"
                Manual.ConnectButton.PerformClick()
                Assert.Equal("The COM port selected is not valid", Manual.StatusBox.Text)
                Using Instrument As New StandIn("--model ovx --version 1500")
                    Manual.PortSelectBox.Text = Instrument.Port
                    ' A rate the port cannot take is refused before the attempt starts.
                    Manual.BaudSelectBox.Text = "0"
                    Manual.ConnectButton.PerformClick()
                    Assert.Equal("Baud rate must be from 1 to 921600", Manual.StatusBox.Text)
                    ' The connection is then expected at 500000 baud with version 1500, although
                    ' 115200 was typed.
                    Manual.BaudSelectBox.Text = "115200"
                    Manual.ConnectButton.PerformClick()
                    Assert.StartsWith("Connection Established!", Manual.StatusBox.Text)
                    Assert.True(Main.Connection.Connected)
                    Assert.Equal("OVX (OTDR)", Main.Connection.InstrumentModel)
                    Assert.Equal(Instrument.Port, Main.Connection.PortName)
                    Assert.Equal(500000, Main.Connection.BaudRate)
                    Manual.Close()
                End Using
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub DownloadsTheInstrumentStartsLandInTheSelectedFolderAndTheTree()
        Using Dir As New TestFolder, Files As New TestFolder, Box As New Dialogs
            Dim Site As String = Path.Combine(Dir.Path, "Site")
            Directory.CreateDirectory(Site)
            ' The tree lists only folders holding files of its kinds.
            File.WriteAllText(Path.Combine(Site, "old.TRC"), "[TTI Trace File]")
            Dim Dated As String = Nothing
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                ' The tree fills after start-up, so Site's node is awaited before the selection is
                ' cleared.
                Assert.True(TestApp.WaitFor(Function() Main.TreeView1.Nodes.Find(Site, True).Any))
                Main.TreeView1.SelectedNodes.Clear()
                ' With nothing selected, 7000A_PJT makes a project folder in the file directory and
                ' makes it the file directory. START and LTS clear the selection, so each comes last
                ' after Site is selected.
                Using Instrument As New StandIn("--model ovx " & Held(Files) & " --after-connect ""7000A_PJT PROJ""")
                    ' The project download sets the file directory, then clears the selection, and the
                    ' connection thread goes back to waiting: only then is Site selected.
                    Assert.True(TestApp.WaitFor(Function() Directory.Exists(Path.Combine(Dir.Path, "PROJ")) AndAlso PriteNor.My.MySettings.Default.FileDirectory.EndsWith("PROJ\") AndAlso
                                                    (Main.ConnectionManagerThread.ThreadState And Threading.ThreadState.WaitSleepJoin) <> 0, 40))
                    ' Each pair is a command line to type and the file pattern that shows its
                    ' downloads have landed in Site and in the tree.
                    For Each Batch As String() In {({"SCP;7000A_LTS;7000A_SCP;OSA;7000A_SOR;START", "FIBRA.TRC"}), ({"LTS", "*-*-* *-*.lts"})}
                        Main.TreeView1.SelectedNodes.Clear()
                        Main.TreeView1.SelectedNodes.Add(Main.TreeView1.Nodes.Find(Site, True).First)
                        Instrument.Send(Batch(0))
                        ' The batch text is the failure message, so a timeout says which batch
                        ' stalled.
                        Assert.True(TestApp.WaitFor(Function() Directory.GetFiles(Site, Batch(1)).Any(Function(f) Main.TreeView1.Nodes.Find(f, True).Any), 60), Batch(0))
                    Next
                    ' The dated .lts is made before the table arrives: the instrument stays until it is written.
                    Dated = Directory.GetFiles(Site, "*-*-* *-*.lts").Single
                    ' The text must match the held table's second section line for line, CRLF
                    ' included.
                    Assert.True(TestApp.WaitFor(Function() File.ReadAllText(Dated).Contains("<F1.2>" & vbCrLf & "1550" & vbCrLf & "-12.5" & vbCrLf & "2" & vbCrLf), 60))
                End Using
                ' The setting holds a Windows-style path that ends in a backslash; backslashes
                ' become slashes and the trailing slash is trimmed, so it can be compared with
                ' PROJ's full path.
                Assert.Equal(Path.Combine(Dir.Path, "PROJ"), Path.GetFullPath(PriteNor.My.MySettings.Default.FileDirectory.Replace("\", "/")).TrimEnd("/"c))
                ' No message box may appear during the whole run of downloads.
                Assert.Empty(Box.Shown)
                ' The LTS, OSA and SOR files must arrive byte for byte; the OSA one is saved under
                ' the name SPECTR found inside it.
                Assert.Equal(File.ReadAllBytes(Path.Combine(Files.Path, "meter.lts")), File.ReadAllBytes(Path.Combine(Site, "meter.lts")))
                Assert.Equal(File.ReadAllBytes(Path.Combine(Files.Path, "spec.osa")), File.ReadAllBytes(Path.Combine(Site, "SPECTR.osa")))
                Assert.Equal(File.ReadAllBytes(Path.Combine(Files.Path, "link.sor")), File.ReadAllBytes(Path.Combine(Site, "link.sor")))
                Using Scope As New Drawing.Bitmap(Path.Combine(Site, "SCOPE1.bmp")), Eye As New Drawing.Bitmap(Path.Combine(Site, "eye.bmp"))
                    ' The scope image must be 296 × 220 and the eye image 240 × 200, both unlike
                    ' the held 40 × 30 bitmap.
                    Assert.Equal(New Drawing.Size(296, 220), Scope.Size)
                    Assert.Equal(New Drawing.Size(240, 200), Eye.Size)
                End Using
                ' The raw record comes back as a text trace named after the record's name, FIBRA.
                Dim Trace As String = File.ReadAllText(Path.Combine(Site, "FIBRA.TRC"))
                Assert.StartsWith("[TTI Trace File]", Trace)
                Assert.Contains("[Wavelength]" & vbCrLf & "1310", Trace)
                For Each Name As String In {"FIBRA.TRC", "link.sor", "SPECTR.osa", "meter.lts", Path.GetFileName(Dated)}
                    Dim Shown As String = Path.Combine(Site, Name)
                    Assert.True(TestApp.WaitFor(Function() Main.TreeView1.Nodes.Find(Shown, True).Any), Name)
                Next
                ' The dated .lts loads in the LTS tab's grid.
                Main.LTS_TreeViewAfterSelect(New TreeViewEventArgs(Main.TreeView1.Nodes.Find(Dated, True).First))
                ' The table's -12.5 appears in the 1550 column of row 1 as -12.50 dBm.
                Assert.Equal("-12.50 dBm", Main.DataGridView1.Rows(1).Cells("c1550").Value)
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ScpImagesAreTakenWholeAndTheNextDownloadFollows()
        Using Dir As New TestFolder, Files As New TestFolder
            ' The trace is followed by two 4 × 4 images, one red and one grey, passed in that
            ' order with --bmp.
            Dim Args As String = "--model ovx --trace " & Files.Write("fibra.raw", Record("FIBRA"))
            For Each Shade As Drawing.Color In {Drawing.Color.Red, Drawing.Color.Gray}
                Using Bmp As New Drawing.Bitmap(4, 4, Drawing.Imaging.PixelFormat.Format24bppRgb), g As Drawing.Graphics = Drawing.Graphics.FromImage(Bmp)
                    g.Clear(Shade)
                    Bmp.Save(Path.Combine(Files.Path, Shade.Name & ".bmp"), Drawing.Imaging.ImageFormat.Bmp)
                End Using
                Args &= " --bmp " & Path.Combine(Files.Path, Shade.Name & ".bmp")
            Next
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                Using Instrument As New StandIn(Args)
                    Assert.True(Instrument.Connected(Main))
                    Instrument.Send("SCP;START")
                    Assert.True(TestApp.WaitFor(Function() File.Exists(Path.Combine(Dir.Path, "FIBRA.TRC")), 60))
                End Using
                ' The second image is all of one grey, none of it taken from the next packet.
                Dim Second As Byte() = File.ReadAllBytes(Path.Combine(Dir.Path, "SCOPE2.bmp"))
                ' 54 header bytes plus 296 × 220 = 65120 pixels at three bytes each (195360): the
                ' saved image has the full scope size whatever the held image's size.
                Assert.Equal(54 + 195360, Second.Length)
                ' A single distinct byte after the header means every pixel is the grey; any byte
                ' taken from the following packet would add another value.
                Assert.Single(Second.Skip(54).Distinct)
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    ''' <summary>A 7800 scope packet (marker, a byte, the count, then 65120 grey bytes per image) is
    ''' taken image by image, and the bytes after it are left for the next packet.</summary>
    <Fact>
    Public Sub Scope7800ImagesAreTakenWholeAndTheNextPacketFollows()
        Using Dir As New TestFolder
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                ' Cleared so that the buffer holds only the bytes added here.
                Main.SerialPortData.Clear()
                Main.SerialPortData.Add(Text.Encoding.ASCII.GetBytes("7800_SCP"))
                ' A 0 and then the count 2, so two images of 65120 bytes (296 × 220) follow.
                Main.SerialPortData.Add({0, 2})
                Main.SerialPortData.Add(Enumerable.Repeat(CByte(180), 65120).ToArray)
                Main.SerialPortData.Add(Enumerable.Repeat(CByte(200), 65120).ToArray)
                ' NEXT follows the second image and must stay in the buffer unread.
                Main.SerialPortData.Add(Text.Encoding.ASCII.GetBytes("NEXT"))
                Main.FindCommands()
                Dim Second As Byte() = File.ReadAllBytes(Path.Combine(Dir.Path, "SCOPE2.bmp"))
                ' SCOPE2 may hold only grey 200, so the second image was not shifted into the
                ' first image's bytes.
                Assert.Equal({CByte(200)}, Second.Skip(54).Distinct)
                ' Reading from 0 up to the write index shows exactly what is left, which must be
                ' NEXT alone.
                Assert.Equal("NEXT", Text.Encoding.ASCII.GetString(Main.SerialPortData.Read(0, CUInt(Main.SerialPortData.GetWriteIndex))))
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub VideoScopePromptsAndItsImagesLandInTheChosenFolder()
        Using Dir As New TestFolder, Files As New TestFolder, Box As New Dialogs
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                ' The folder browser points at Dir, so the images are saved there when the prompt
                ' is accepted.
                Main.FolderBrowserDialog_ScopeSave.SelectedPath = Dir.Path
                ' The folder is chosen once the port is open again after connecting, as a user's pace gives.
                Box.Other = Sub(f) If Main.SerialPort1 IsNot Nothing AndAlso Main.SerialPort1.IsOpen Then f.DialogResult = DialogResult.OK
                Using Instrument As New StandIn("--model scope " & Held(Files))
                    Dim Image As New FileInfo(Path.Combine(Dir.Path, "eye.bmp"))
                    Assert.True(TestApp.WaitFor(Function() Instrument.Said("SCOPE, 1 image") AndAlso File.Exists(Image.FullName) AndAlso New FileInfo(Image.FullName).Length = 54 + 54889 * 3, 90))
                End Using
                ' The Video Scope prompt must be the only dialog.
                Assert.Equal({"Video Scope"}, Box.Shown)
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Lts1500DownloadIsSavedAsAnLtsFile()
        Using Dir As New TestFolder, Files As New TestFolder, Box As New Dialogs
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                Using Instrument As New StandIn("--model lts1500 " & Held(Files))
                    ' The answer to the save dialog: the readings go to old.lts in Dir.
                    Box.FileName = Path.Combine(Dir.Path, "old.lts")
                    Box.Other = Sub(f)
                                    Dim Pick As frmEnterCOMPort = TryCast(f, frmEnterCOMPort)
                                    If Pick Is Nothing OrElse Not Pick.ListBox1.Items.Contains(Instrument.Port) Then Exit Sub
                                    Pick.ListBox1.SelectedItem = Instrument.Port
                                    Pick.Button_Continue.PerformClick()
                                End Sub
                    Main.Tab_Control.SelectedIndex = 3
                    ' Mono's PerformClick on a ToolStrip item raises no ItemClicked: the handler is called.
                    Main.MainToolBarClickHandler(Main.MainToolStrip, New ToolStripItemClickedEventArgs(Main.TSB_DownloadLTS))
                    Assert.True(Instrument.Said("LTS-1500 readings"))
                End Using
                Dim Text As String = File.ReadAllText(Path.Combine(Dir.Path, "old.lts"))
                ' The held table had <F0.1> with -1.5 as its third value, yet the saved section is
                ' expected as <F0.0> with 0 in that place.
                Assert.Contains("<F0.0>" & vbCrLf & "1310" & vbCrLf & "-3.25" & vbCrLf & "0" & vbCrLf & "</F0.0>", Text)
                Assert.Contains("<F1.1>" & vbCrLf & "1550" & vbCrLf & "-12.5" & vbCrLf, Text)
                Assert.Contains("<F1999.2>", Text)
                Assert.True(TestApp.WaitFor(Function() Main.TreeView1.Nodes.Find(Path.Combine(Dir.Path, "old.lts"), True).Any))
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub DebugDumpTypedDbgIsSavedToTheBinFile()
        Using Dir As New TestFolder, Box As New Dialogs
            ' Flash(3000) holds 3001 bytes; (i × 7) mod 251 makes a pattern in which a shifted or
            ' cut-short dump fails the comparison.
            Dim Flash(3000) As Byte
            For i As Integer = 0 To Flash.Length - 1
                Flash(i) = CByte((i * 7) Mod 251)
            Next
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                Using Instrument As New StandIn("--model ovx --dataflash " & Dir.Write("flash.img", Flash))
                    Assert.True(Instrument.Connected(Main))
                    ' OnKeyPress is protected, so reflection calls it on the main form to type d,
                    ' b and g.
                    Dim KeyPress = GetType(Control).GetMethod("OnKeyPress", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                    For Each c As Char In "dbg"
                        KeyPress.Invoke(Main, {New KeyPressEventArgs(c)})
                    Next
                    Dim Debug As frmDebug = PriteNor.My.MyProject.Forms.frmDebug
                    Assert.True(Debug.Visible)
                    Box.FileName = Path.Combine(Dir.Path, "dump.bin")
                    Debug.Button_DumpDataflash.PerformClick()
                    ' Waiting for the full length keeps a file still being written from being
                    ' compared; exact equality then rejects any extra bytes.
                    Assert.True(TestApp.WaitFor(Function() File.Exists(Box.FileName) AndAlso New FileInfo(Box.FileName).Length >= Flash.Length))
                    Assert.Equal(Flash, File.ReadAllBytes(Box.FileName))
                    Debug.Close()
                End Using
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    ''' <summary>FindCommands takes a START packet wherever its marker lies in the buffer and
    ''' leaves the bytes after the packet for the next one.</summary>
    <Theory>
    <InlineData(0)>
    <InlineData(3)>
    Public Sub StartPacketIsFramedFromItsMarker(ByVal Before As Integer)
        Using Dir As New TestFolder
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                Main.SerialPortData.Clear()
                ' New Byte(Before - 1) {} is empty for 0 and three zero bytes for 3, so the marker
                ' is tried both at the front and after filler.
                Main.SerialPortData.Add(New Byte(Before - 1) {})
                Main.SerialPortData.Add(Text.Encoding.ASCII.GetBytes("START"))
                Main.SerialPortData.Add({&H21, 0, 0, 1})
                Main.SerialPortData.Add(Record("ONE"))
                Main.SerialPortData.Add(Text.Encoding.ASCII.GetBytes("NEXT"))
                Main.FindCommands()
                ' The trace is named after the record's name, ONE, and starts with the header and
                ' name lines.
                Assert.StartsWith("[TTI Trace File]" & vbCrLf & "[Name]" & vbCrLf & "ONE", File.ReadAllText(Path.Combine(Dir.Path, "ONE.TRC")))
                ' Only NEXT may remain, which shows the packet's length was taken exactly.
                Assert.Equal("NEXT", Text.Encoding.ASCII.GetString(Main.SerialPortData.Read(0, CUInt(Main.SerialPortData.GetWriteIndex))))
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    ''' <summary>A trace length at the front of the buffer has no file count before it: it is passed
    ''' over and kept, and FindCommands does not throw (GetNewBytes would drop the connection).</summary>
    <Theory>
    <InlineData(0)>
    <InlineData(1)>
    Public Sub TraceLengthWithNoCountBeforeItIsPassedOver(ByVal Before As Integer)
        Using Dir As New TestFolder
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                Main.SerialPortData.Clear()
                Main.SerialPortData.Add(New Byte(Before - 1) {})
                ' With Before 0 the length sits at index 0, and with 1 only a single byte precedes
                ' it; either way there is no room for a count before it.
                Main.SerialPortData.Add({0, 3, &HB0, &HA0})
                Main.FindCommands()
                ' The write index must still be Before + 4: nothing was removed.
                Assert.Equal(Before + 4, Main.SerialPortData.GetWriteIndex)
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    ''' <summary>The old trace downloads wait for the rest of a record for 3 seconds, not for good.</summary>
    <Fact>
    Public Sub OldTraceDownloadsEndWhenARecordStaysShort()
        Using Dir As New TestFolder
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                Using Instrument As New StandIn("--model ovx --version 1500")
                    Assert.True(Instrument.Connected(Main))
                    ' A node for Dir is added and selected as the download target.
                    Main.TreeView1.SelectedNode = Main.TreeView1.Nodes.Add(Dir.Path, "Dir")
                    ' START followed by 1000 filler bytes, far short of an 8448-byte record.
                    Main.DataReceived = Text.Encoding.ASCII.GetBytes("START" & New String("x"c, 1000))
                    Dim Ended As Integer = 0
                    ' Each download runs on its own thread; Ended counts only normal returns, so
                    ' both must return rather than throw.
                    For Each Download As Action In {Sub() Main.DownloadFiles_OLD(New Byte(999) {}, 0, 1), AddressOf Main.DownloadFiles2}
                        ' One still waiting when the port goes at the end throws there, not in the runner.
                        Dim Waiting As New Threading.Thread(Sub()
                                                                Try
                                                                    Download()
                                                                    Threading.Interlocked.Increment(Ended)
                                                                Catch
                                                                End Try
                                                            End Sub) With {.IsBackground = True}
                        Waiting.Start()
                    Next
                    Assert.True(TestApp.WaitFor(Function() Ended = 2, 15))
                End Using
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    ''' <summary>The dump is its marker, a 32-bit length and the data; a negative length writes nothing.</summary>
    <Theory>
    <InlineData(300, True)>
    <InlineData(-1, False)>
    Public Sub DebugDumpIsFramedByItsLengthAndRefusesANegativeOne(ByVal Length As Integer, ByVal Written As Boolean)
        Using Dir As New TestFolder
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                ' 300 bytes counting 0 to 199 and then 0 to 99, so reordered or missing bytes
                ' show.
                Dim Data As Byte() = Enumerable.Range(0, 300).Select(Function(i) CByte(i Mod 200)).ToArray
                frmDebug.FilePath = Path.Combine(Dir.Path, "d.bin")
                Main.SerialPortData.Clear()
                Main.SerialPortData.Add(Text.Encoding.ASCII.GetBytes("Debug_DumpDataflash"))
                ' BitConverter gives the machine's byte order; reversing it puts the high byte
                ' first on a little-endian machine, and -1 becomes FF FF FF FF.
                Main.SerialPortData.Add(BitConverter.GetBytes(Length).Reverse.ToArray)
                Main.SerialPortData.Add(Data)
                Main.FindCommands()
                ' With -1 there may be no file at all, not even an empty one.
                Assert.Equal(Written, File.Exists(frmDebug.FilePath))
                If Written Then Assert.Equal(Data, File.ReadAllBytes(frmDebug.FilePath))
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    ''' <summary>A downloaded record's stamp (month 6, day 15 of 2024) is month first in a day-first culture too.</summary>
    <Fact>
    Public Sub DownloadedStampIsMonthFirstInADayFirstCulture()
        Dim Culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' en-GB formats dates day first.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Try
            ' This frmMain is never shown; only its save method is used.
            Using Dir As New TestFolder, Main As New frmMain
                Main.SaveOTDRFileFromOVXInstrumentFile(Path.Combine(Dir.Path, "A.TRC"), Record("A"))
                ' Month 6 and day 15 from the record must come out as 15/06/2024 under this
                ' culture.
                Assert.Contains("[TimeStamp]" & vbCrLf & "15/06/2024 10:30:00" & vbCrLf, File.ReadAllText(Path.Combine(Dir.Path, "A.TRC")))
            End Using
        Finally
            ' Restored in Finally so that later tests on this thread keep their culture.
            Threading.Thread.CurrentThread.CurrentCulture = Culture
        End Try
    End Sub

    ''' <summary>Scope pixel codes below the grid's are black; the rest keep their grey.</summary>
    <Fact>
    Public Sub ScopePixelCodesBelowTheGridAreBlack()
        Using Main As New frmMain
            ' Codes 0 and 159 must give 0, code 200 gives 96, and code 250 gives 255.
            Assert.Equal(New Byte() {0, 0, 96, 255}, {Main.ScopeToRGBConvert(0), Main.ScopeToRGBConvert(159), Main.ScopeToRGBConvert(200), Main.ScopeToRGBConvert(250)})
        End Using
    End Sub

End Class
