Imports PriteNor

''' <summary>
''' The Help menu's uploads to the instrument (firmware, help file, resource files) against the
''' instrument stand-in (stubs/instrument), which keeps what it receives in its --upload-dir.
''' The test process needs LD_PRELOAD=stubs/instrument/preload.so for Mono's SerialPort to open the pty.
''' </summary>
Public Class UploadTests

    ''' <summary>
    ''' The fixed seed makes the random image and file contents repeat from run to run for the same
    ''' order of calls. The generator is shared by every test in the class.
    ''' </summary>
    Private Shared ReadOnly Random As New Random(11)

    Public Shared Function RandomBytes(ByVal Count As Integer) As Byte()
        ' VB array bounds are upper indices, so Data(Count - 1) holds exactly Count bytes.
        ' RandomBytes(262144) fills indices 0 to 262143, and a Count of 0 gives an empty array.
        Dim Data(Count - 1) As Byte
        Random.NextBytes(Data)
        Return Data
    End Function

    ''' <summary>Starts the program, then the stand-in (InstrumentTests.vb) keeping uploads in
    ''' Dir/up (the program connects to a port that appears).</summary>
    Public Shared Function Connect(ByVal Dir As TestFolder, ByVal Args As String, ByRef Instrument As StandIn) As frmMain
        Dim Main As frmMain = TestApp.Start(Dir.Path)
        Instrument = New StandIn(Args & " --upload-dir """ & IO.Path.Combine(Dir.Path, "up") & """")
        If Not Instrument.Connected(Main) Then
            Instrument.Dispose()
            TestApp.Close(Main)
            Assert.Fail("not connected")
        End If
        Return Main
    End Function

    Public Shared Function WaitFor(ByVal Instrument As StandIn, ByVal Text As String) As Boolean
        Return TestApp.WaitFor(Function() Instrument.Said(Text), 60)
    End Function

    ''' <summary>The file the stand-in kept under this name.</summary>
    Public Shared Function Kept(ByVal Dir As TestFolder, ByVal Name As String) As Byte()
        Return File.ReadAllBytes(Directory.GetFiles(IO.Path.Combine(Dir.Path, "up"), "*_" & Name).Single())
    End Function

    <Fact>
    Public Sub FirmwareUpgradeSendsTheImageAndItsChecksum()
        Using Dir As New TestFolder, Answer As New Dialogs
            Dim Image As Byte() = RandomBytes(262144)
            Dim Bin As String = Dir.Write("fw.bin", Image)
            Dim Instrument As StandIn = Nothing
            Dim Main As frmMain = Connect(Dir, "--model ov4", Instrument)
            Try
                Main.Menu_Help_7000AFirmwareUpdate.PerformClick()
                ' The menu click shows the default My.Forms instance, so that instance is fetched
                ' here. A New form would be a different, hidden window.
                Dim Form = PriteNor.My.MyProject.Forms._7000A_FirmwareUpgradeUI
                ' FileName is set before the click because Button1 opens a file dialog, which
                ' Dialogs answers with this path.
                Answer.FileName = Bin
                Form.Button1.PerformClick()
                Assert.True(WaitFor(Instrument, "kept firmware (method 3)"))
                ' Only the "kept" line is waited for, so the checksum line must already have been
                ' said by the time "kept" is seen.
                Assert.True(Instrument.Said("firmware checksum correct"))
                Assert.Equal(Image, Kept(Dir, "firmware.bin"))
                Assert.Contains("Upload complete, please turn your attention to the instrument.", Answer.Messages)
            Finally
                Instrument.Dispose()
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    ''' <summary>Methods 2 and 3 take only a 262144-byte image; nothing is sent otherwise.</summary>
    <Theory>
    <InlineData("FTE-5100-A")>
    <InlineData("OV4")>
    Public Sub FirmwareOfAnotherSizeIsRefused(ByVal Model As String)
        Using Dir As New TestFolder, Answer As New Dialogs
            Dim Bin As String = Dir.Write("short.bin", RandomBytes(1000))
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                ' Setting InstrumentModel directly chooses which upload method the form uses,
                ' without any connection.
                Main.Connection.InstrumentModel = Model
                Dim Form As New _7000A_FirmwareUpgradeUI
                Form.Show()
                Answer.FileName = Bin
                Form.Button1.PerformClick()
                Assert.Contains("Invalid file selected: File size must be exactly 262144 bytes.", Answer.Messages)
                Form.Close()
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    ''' <summary>Method 1 (handshaked blocks) takes at least a 262144-byte image; nothing is sent otherwise.</summary>
    <Fact>
    Public Sub FirmwareByBlocksRefusesAShortImage()
        Using Dir As New TestFolder, Answer As New Dialogs
            Dim Bin As String = Dir.Write("short.bin", RandomBytes(1000))
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                ' This model string makes the form use method 1. The 1000-byte image is below its
                ' minimum of 262144.
                Main.Connection.InstrumentModel = "OTR-700 (OTDR)"
                Dim Form As New _7000A_FirmwareUpgradeUI
                Form.Show()
                Answer.FileName = Bin
                Form.Button1.PerformClick()
                Assert.Contains("Invalid file selected: File size must be at least 262144 bytes.", Answer.Messages)
                Form.Close()
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    ''' <summary>Method 1 stops when the unit never answers (an OVX ignores the firmware command).
    ''' Should it wait for good, the stand-in announcing itself again at 40 s answers it late.</summary>
    <Fact>
    Public Sub FirmwareByBlocksStopsWhenTheUnitNeverAnswers()
        Using Dir As New TestFolder, Answer As New Dialogs
            Dim Bin As String = Dir.Write("fw.bin", RandomBytes(262144))
            Dim Instrument As StandIn = Nothing
            Dim Main As frmMain = Connect(Dir, "--model ovx", Instrument)
            ' The timer fires once, after 40000 ms, because its period is Infinite. If the upload
            ' waited without limit, this IDLE would release it only after the 30-second check
            ' fails.
            Dim Late As New Threading.Timer(Sub(s) Instrument.Send("IDLE"), Nothing, 40000, Threading.Timeout.Infinite)
            Try
                Main.Connection.InstrumentModel = "OTR-700 (OTDR)"
                Dim Form As New _7000A_FirmwareUpgradeUI
                Form.Show()
                Answer.FileName = Bin
                ' PerformClick runs the upload synchronously, so the time from Began covers the
                ' whole attempt.
                Dim Began As Date = Now
                Form.Button1.PerformClick()
                Assert.True(Now < Began.AddSeconds(30))
                ' Stopping because the unit never answered shows no message at all.
                Assert.Empty(Answer.Messages)
                Form.Close()
            Finally
                Late.Dispose()
                Instrument.Dispose()
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    ''' <summary>The OSR-80 is offered both in the OTDR tab's menu, drawn on connecting, and in the
    ''' Video Scope tab's (that tab is taken off at start).</summary>
    <Fact>
    Public Sub Osr80IsOfferedFirmwareAndResourceUploads()
        Using Dir As New TestFolder
            Dim Instrument As StandIn = Nothing
            Dim Main As frmMain = Connect(Dir, "--model osr80", Instrument)
            Try
                Assert.Equal("FIS OSR-80 (OSA)", Main.Connection.InstrumentModel)
                ' Both items must be in the Help drop-down. The check is a lambda so it can be run
                ' again after the menu bar is redrawn.
                Dim Offered = Function() Main.Menu_Help.DropDownItems.Contains(Main.Menu_Help_7000AFirmwareUpdate) AndAlso Main.Menu_Help.DropDownItems.Contains(Main.Menu_Help_LoadResourceFiles)
                Assert.True(Offered())
                ' This redraws the menus for the Video Scope tab, which may rebuild the Help
                ' drop-down, so the offer is checked once more afterwards.
                Main.Scope_DrawMenuBar()
                Assert.True(Offered())
            Finally
                Instrument.Dispose()
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub HelpFileUploadSendsTheFile()
        Using Dir As New TestFolder, Answer As New Dialogs
            Dim Help As Byte() = RandomBytes(3000)
            Dim Hlp As String = Dir.Write("a.hlp", Help)
            Dim Instrument As StandIn = Nothing
            Dim Main As frmMain = Connect(Dir, "--model fte5100", Instrument)
            Try
                Main.Menu_Help_Upload.PerformClick()
                ' As with the firmware form, the menu shows the default instance.
                Dim Form = PriteNor.My.MyProject.Forms._7000A_HelpUploadUi
                Answer.FileName = Hlp
                Form.Button1.PerformClick()
                Assert.True(WaitFor(Instrument, "kept help file"))
                Assert.Equal(Help, Kept(Dir, "help.hlp"))
                Assert.Contains("Upload complete", Answer.Messages)
            Finally
                Instrument.Dispose()
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    ''' <summary>A .zip holding command.txt (lines "command|path|description" split by CR) and the files.</summary>
    Public Shared Function Zip(ByVal Dir As TestFolder, ByVal Command As String, ByVal Files As Dictionary(Of String, Byte())) As String
        Dim ZipPath As String = IO.Path.Combine(Dir.Path, "res.zip")
        Using Archive As New Ionic.Zip.ZipFile
            ' command.txt is added as text. Its lines are separated by a bare CR, as the callers
            ' build them with vbCr.
            Archive.AddEntry("command.txt", Command)
            For Each Entry In Files
                ' Entry keys are paths inside the archive and use "/". command.txt names the same
                ' file with "\", as in sub\two.bin.
                Archive.AddEntry(Entry.Key, Entry.Value)
            Next
            Archive.Save(ZipPath)
        End Using
        Return ZipPath
    End Function

    ''' <summary>Opens Upload Resource Files (modal) and picks the .zip with Select Resource File.</summary>
    Public Shared Sub UploadResources(ByVal Main As frmMain, ByVal Answer As Dialogs, ByVal ZipPath As String)
        Answer.FileName = ZipPath
        ' Button_Go is clicked on the modal form that Dialogs hands over. Other is cleared first,
        ' so the handler runs only once even if another form opens.
        Answer.Other = Sub(f)
                           Answer.Other = Nothing
                           CType(f, UploadResourcesUI).Button_Go.PerformClick()
                       End Sub
        ' The click blocks until the modal form closes, so FileName and Other must be set before
        ' it.
        Main.Menu_Help_LoadResourceFiles.PerformClick()
    End Sub

    <Fact>
    Public Sub ResourceFilesUploadSendsEachFileOfCommandTxt()
        Using Dir As New TestFolder, Answer As New Dialogs
            Dim One As Byte() = RandomBytes(600), Two As Byte() = RandomBytes(70000)
            Dim ZipPath As String = Zip(Dir, "3|one.bin|First" & vbCr & "5|sub\two.bin|Second",
                                        New Dictionary(Of String, Byte()) From {{"one.bin", One}, {"sub/two.bin", Two}})
            Dim Instrument As StandIn = Nothing
            Dim Main As frmMain = Connect(Dir, "--model ovr", Instrument)
            Try
                UploadResources(Main, Answer, ZipPath)
                ' "2 file(s)" matches the two lines in command.txt.
                Assert.True(WaitFor(Instrument, "resource upload ended: 2 file(s)"))
                Assert.Equal(One, Kept(Dir, "resource_command3.bin"))
                Assert.Equal(Two, Kept(Dir, "resource_command5.bin"))
                Assert.Contains("Transfer Complete." & vbCrLf & "Please manually restart the instrument.", Answer.Messages)
            Finally
                Instrument.Dispose()
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    ''' <summary>An OVX takes no resource files and never answers one: the upload ends without the
    ''' closing sequence. Should it wait for good, the stand-in announcing itself again at 40 s
    ''' answers it late.</summary>
    <Fact>
    Public Sub ResourceFilesUploadEndsWhenTheInstrumentNeverAnswers()
        Using Dir As New TestFolder, Answer As New Dialogs
            ' New Byte(599) {} is 600 zero bytes. The content does not matter, since the ovx never
            ' answers.
            Dim ZipPath As String = Zip(Dir, "9|one.bin|First", New Dictionary(Of String, Byte()) From {{"one.bin", New Byte(599) {}}})
            Dim Instrument As StandIn = Nothing
            Dim Main As frmMain = Connect(Dir, "--model ovx", Instrument)
            Dim Late As New Threading.Timer(Sub(s) Instrument.Send("IDLE"), Nothing, 40000, Threading.Timeout.Infinite)
            Try
                Dim Began As Date = Now
                UploadResources(Main, Answer, ZipPath)
                ' UploadResources returns only when the modal form closes, so the elapsed time
                ' covers the whole upload and must stay under the 40-second timer.
                Assert.True(Now < Began.AddSeconds(30))
                Assert.Empty(Answer.Messages)
            Finally
                Late.Dispose()
                Instrument.Dispose()
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    ''' <summary>A bad line rejects the whole command.txt before anything is sent; the extracted
    ''' folder is removed.</summary>
    <Theory>
    <InlineData("x|one.bin|First", "Could not determine the command code")>
    <InlineData("3|missing.bin|First", "Could not find one or more resource files")>
    <InlineData("3|..\PriteNorTest_outside.bin|First", "Could not find one or more resource files")>
    Public Sub BadCommandTxtIsRefused(ByVal Command As String, ByVal Message As String)
        Using Dir As New TestFolder, Answer As New Dialogs
            ' The file is written beside the Temp_* extraction folders in the temp path. From
            ' inside one of those folders, ..\PriteNorTest_outside.bin resolves to this real file,
            ' yet that path must still be refused as not found.
            Dim Outside As String = IO.Path.Combine(IO.Path.GetTempPath(), "PriteNorTest_outside.bin")
            File.WriteAllBytes(Outside, RandomBytes(10))
            Dim ZipPath As String = Zip(Dir, Command, New Dictionary(Of String, Byte()) From {{"one.bin", RandomBytes(10)}})
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                ' If the count of Temp_* folders is the same before and after, the extracted
                ' folder was removed once the command.txt was refused.
                Dim Before = Directory.GetDirectories(IO.Path.GetTempPath(), "Temp_*").Length
                UploadResources(Main, Answer, ZipPath)
                ' Only the start of the last message is compared, so the message may go on with
                ' more text.
                Assert.StartsWith(Message, Answer.Messages.Last())
                Assert.Equal(Before, Directory.GetDirectories(IO.Path.GetTempPath(), "Temp_*").Length)
            Finally
                ' This file lies outside the TestFolder, so disposing the TestFolder would not
                ' remove it. It is deleted here instead.
                File.Delete(Outside)
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

End Class
