Imports PriteNor

''' <summary>
''' The TLS tab: composing scripts, Save As / Load / Clear, last_script.txt, and running a script
''' on the tunable source stand-in.
''' </summary>
Public Class TlsScriptTests

    ''' <summary>
    ''' Selects the TLS tab and pumps messages so that the tab-change handlers have run before a
    ''' test touches the tab's controls. It returns the same window, so it can wrap TestApp.Start.
    ''' </summary>
    Public Shared Function StartOnTls(ByVal Main As frmMain) As frmMain
        Main.Tab_Control.SelectedTab = Main.TLS_Tab_Page
        Application.DoEvents()
        Return Main
    End Function

    ''' <summary>
    ''' Chooses a command by its index in the combo box, then types the first parameter, then clicks
    ''' the given Add button. The parameter is set after the command, so any check it triggers sees
    ''' the command already chosen.
    ''' </summary>
    Public Shared Sub Compose(ByVal Main As frmMain, ByVal Command As Integer, ByVal Parameter As String, ByVal Add As Button)
        Main.TLS_Command_ComboBox.SelectedIndex = Command
        Main.TLS_Parameter1_TextBox.Text = Parameter
        Add.PerformClick()
    End Sub

    <Fact>
    Public Sub ComposedLinesGoToScriptSubsAndHistory()
        Using Dir As New TestFolder
            Dim Main As frmMain = StartOnTls(TestApp.Start(Dir.Path))
            Try
                ' Command indices used here: 3 composes SetPower, 0 composes SetBeginning with a
                ' ch_ channel, and 5 composes NextChannel, which takes no parameter.
                Compose(Main, 3, "1000", Main.TLS_AddToScript_Button)
                Compose(Main, 0, "12", Main.TLS_AddToSub1_Button)
                Compose(Main, 3, "1000", Main.TLS_AddToSub3_Button)
                Compose(Main, 5, "", Main.TLS_AddToSub2_Button)
                ' Selecting history entry 1, SetBeginning(ch_12), appends it to the main script.
                ' That is why the script ends with it, though it was added only to sub 1.
                Main.TLS_CommandHistory_ListBox.SelectedIndex = 1
                Assert.Equal("SetPower(1000)" & vbCrLf & "SetBeginning(ch_12)" & vbCrLf, Main.TLS_Script_TextBox.Text)
                Assert.Equal("SetBeginning(ch_12)" & vbCrLf, Main.TLS_Sub1_TextBox.Text)
                Assert.Equal("NextChannel()" & vbCrLf, Main.TLS_Sub2_TextBox.Text)
                Assert.Equal("SetPower(1000)" & vbCrLf, Main.TLS_Sub3_TextBox.Text)
                ' The history keeps each composed line once, in first-added order. SetPower(1000)
                ' was composed twice but appears once.
                Assert.Equal({"SetPower(1000)", "SetBeginning(ch_12)", "NextChannel()"}, Main.TLS_CommandHistory_ListBox.Items.Cast(Of String).ToArray)
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    ''' <summary>TLS_CheckInput: the Add buttons are enabled only for parameters in range.</summary>
    <Theory>
    <InlineData(0, "12", "", "", True)>
    <InlineData(0, "89", "", "", False)>
    <InlineData(2, "abc", "", "", False)>
    <InlineData(3, "800", "", "", True)>
    <InlineData(3, "1400", "", "", True)>
    <InlineData(3, "1401", "", "", False)>
    <InlineData(4, "0", "", "", False)>
    <InlineData(4, "9999", "", "", True)>
    <InlineData(10, "5", "1400", "1", True)>
    <InlineData(10, "5", "700", "1", False)>
    <InlineData(10, "5", "900", "-1", False)>
    Public Sub AddNeedsParametersInRange(ByVal Command As Integer, ByVal P1 As String, ByVal P2 As String, ByVal P3 As String, ByVal Enabled As Boolean)
        Using Dir As New TestFolder
            Dim Main As frmMain = StartOnTls(TestApp.Start(Dir.Path))
            Try
                Main.TLS_Command_ComboBox.SelectedIndex = Command
                Main.TLS_Parameter2_TextBox.Text = P2
                Main.TLS_Parameter3_TextBox.Text = P3
                ' The first parameter is set last, so the check it triggers already sees the
                ' command and the other two parameters. For example, command 3 takes 800 to 1400
                ' and rejects 1401; command 10 rejects a second parameter of 700 or a third of -1.
                Main.TLS_Parameter1_TextBox.Text = P1
                ' Both a main-script button and a sub button are checked, so each must follow the
                ' same range check.
                Assert.Equal(Enabled, Main.TLS_AddToScript_Button.Enabled)
                Assert.Equal(Enabled, Main.TLS_AddToSub3_Button.Enabled)
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SaveAsClearAndLoadKeepTheFourSections()
        ' The Dialogs instance types FileName into both the Save As and the Load dialogs, and
        ' answers the clear confirmation Yes.
        Using Dir As New TestFolder, Answer As New Dialogs
            Dim Tls As String = IO.Path.Combine(Dir.Path, "a.tls")
            Dim Main As frmMain = StartOnTls(TestApp.Start(Dir.Path))
            Try
                Main.TLS_Script_TextBox.Text = "SetPower(1000)" & vbCrLf & "RunSub2()" & vbCrLf
                Main.TLS_Sub2_TextBox.Text = "NextChannel()" & vbCrLf
                Answer.FileName = Tls
                Main.Menu_File_SaveScript.PerformClick()
                Dim Saved As String = File.ReadAllText(Tls)
                ' The saved file begins with the [script] section. The sub3 header is written even
                ' though that section is empty.
                Assert.StartsWith("[script]" & vbCrLf & "SetPower(1000)" & vbCrLf & "RunSub2()" & vbCrLf, Saved)
                Assert.Contains(vbCrLf & "[sub2]" & vbCrLf & "NextChannel()" & vbCrLf, Saved)
                Assert.Contains(vbCrLf & "[sub3]" & vbCrLf, Saved)
                Main.Menu_File_ClearScript.PerformClick()
                Assert.Equal("", Main.TLS_Script_TextBox.Text & Main.TLS_Sub2_TextBox.Text)
                ' Load reads the same file back. Sub 1 stays empty because its section in the file
                ' was empty.
                Main.Menu_File_LoadScript.PerformClick()
                Assert.Equal("SetPower(1000)" & vbCrLf & "RunSub2()" & vbCrLf, Main.TLS_Script_TextBox.Text)
                Assert.Equal("NextChannel()" & vbCrLf, Main.TLS_Sub2_TextBox.Text)
                Assert.Equal("", Main.TLS_Sub1_TextBox.Text)
                Assert.Contains("Are you sure you want to clear the current script? Any unsaved changes will be lost.", Answer.Messages)
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    ''' <summary>A key typed in a script box saves last_script.txt (next to the program), which the next start loads.</summary>
    <Fact>
    Public Sub TypedScriptIsKeptForTheNextStart()
        Using Dir As New TestFolder
            Dim Main As frmMain = StartOnTls(TestApp.Start(Dir.Path))
            ' The path is read before the first window closes, because Main is replaced later. The
            ' file lives outside the test folder, so Finally deletes it.
            Dim LastScript As String = Main.LastScriptPath
            Try
                Main.TLS_Sub1_TextBox.Text = "EnableLaser()"
                ' OnKeyPress is protected, so it is invoked through reflection to raise KeyPress
                ' as a typed Enter key would. The reloaded text ends with a line break the typed
                ' text lacked.
                Dim OnKeyPress = GetType(Control).GetMethod("OnKeyPress", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                OnKeyPress.Invoke(Main.TLS_Sub1_TextBox, {New KeyPressEventArgs(ChrW(13))})
                ' A fresh start loads the saved last_script.txt into the sub boxes.
                TestApp.Close(Main)
                Main = TestApp.Start(Dir.Path)
                Assert.Equal("EnableLaser()" & vbCrLf, Main.TLS_Sub1_TextBox.Text)
            Finally
                TestApp.Close(Main)
                File.Delete(LastScript)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub RunSendsEachCommandToTheTunableSourceAndStopEndsIt()
        Using Dir As New TestFolder
            Dim Instrument As StandIn = Nothing
            ' UploadTests.Connect starts a window connected to an instrument modelled as a tunable
            ' source, and hands that instrument back in Instrument.
            Dim Main As frmMain = StartOnTls(UploadTests.Connect(Dir, "--model tls", Instrument))
            Try
                Main.TLS_Script_TextBox.Text = String.Join(vbCrLf, "SetPower(1000)", "SetBeginning(ch_2)", "SetEnding(ch_40)", "SetDwell(500)",
                                                           "NextChannel()", "RunSub1()", "SetupAndFire(ch_3, 900, 1)", "DisableLaser()")
                ' RunSub1() runs these two lines in place. That is why PreviousChannel and
                ' StartAutoScan sit between NextChannel and SetCurrent in Expected.
                Main.TLS_Sub1_TextBox.Text = "PreviousChannel()" & vbCrLf & "StartAutoScan()"
                ' The end of the run resets the controls on the window's thread.
                Dim Threads As New List(Of Integer)
                ' Each control change records the id of the thread that made it.
                AddHandler Main.TLS_RunScript_Button.TextChanged, Sub() Threads.Add(Threading.Thread.CurrentThread.ManagedThreadId)
                AddHandler Main.TLS_Sub3_TextBox.ReadOnlyChanged, Sub() Threads.Add(Threading.Thread.CurrentThread.ManagedThreadId)
                Main.TLS_RunScript_Button.PerformClick()
                Assert.True(TestApp.WaitFor(Function() Main.TLS_RunScript_Button.Text = "Run Script", 60), "script did not end")
                ' The window runs on the test's thread, so four records, all with this thread's
                ' id, are expected.
                Assert.Equal(Enumerable.Repeat(Threading.Thread.CurrentThread.ManagedThreadId, 4), Threads)
                ' SetupAndFire(ch_3, 900, 1) is expected to send SetCurrent channel 3, SetPower
                ' 900 and EnableLaser. Said checks only that each line was sent, not the order.
                Dim Expected As String() = {"SetPower 1000", "SetBeginning channel 2", "SetEnding channel 40", "SetDwell 500", "NextChannel",
                    "PreviousChannel", "StartAutoScan", "SetCurrent channel 3", "SetPower 900", "EnableLaser", "DisableLaser"}
                Assert.All(Expected, Sub(Command) Assert.True(Instrument.Said("TLS command " & Command), Command))
                ' A wavelength goes out whole, as the script thread sends it (the connection thread
                ' is held as Run holds it).
                Main.ConnectionManagerThread.Suspend()
                ' The wavelength 1550.12 is expected to go out as 155012, with the decimal point
                ' dropped.
                Main.TLS_ParseLine("SetBeginning(wl_1550.12)", 1)
                Main.ConnectionManagerThread.Resume()
                Assert.True(UploadTests.WaitFor(Instrument, "TLS command SetBeginning wavelength 155012"))
                ' Wait(3000) keeps the script running long enough to test Stop. While it runs, the
                ' current line is selected; its length is 10, the length of "Wait(3000)".
                Main.TLS_Script_TextBox.Text = "Wait(3000)"
                Main.TLS_RunScript_Button.PerformClick()
                Assert.True(TestApp.WaitFor(Function() Main.TLS_Script_TextBox.SelectionLength = 10, 5), "not running")
                ' A second click while running stops the script. The button text is restored at
                ' once, and the script thread is then given up to 5 seconds to end.
                Main.TLS_RunScript_Button.PerformClick()
                Assert.Equal("Run Script", Main.TLS_RunScript_Button.Text)
                Assert.True(TestApp.WaitFor(Function() Not Main.RunScriptThread.IsAlive, 5))
            Finally
                ' The instrument is disposed before the window closes.
                Instrument.Dispose()
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    ''' <summary>LoadScripts: a file that lacks the section headers ends at its end.</summary>
    <Theory>
    <InlineData("", "")>
    <InlineData("SetPower(1000)" & vbCrLf, "")>
    <InlineData("[script]" & vbCrLf & "SetPower(1000)" & vbCrLf, "SetPower(1000)" & vbCrLf)>
    Public Sub FileWithoutHeadersLoads(ByVal Text As String, ByVal Script As String)
        ' The window is constructed but never shown or started through TestApp, so only
        ' LoadScripts itself is exercised.
        Using Dir As New TestFolder, Main As New frmMain
            Dim FilePath As String = Dir.Write("a.tls", Text)
            ' LoadScripts runs on a background thread joined with a 5-second limit, so a load that
            ' never ends fails the test instead of blocking it. Such a thread is aborted.
            Dim Load As New Threading.Thread(Sub() Main.LoadScripts(FilePath)) With {.IsBackground = True}
            Load.Start()
            Dim Ended As Boolean = Load.Join(5000)
            If Not Ended Then Load.Abort()
            Assert.True(Ended, "load did not end")
            ' Text without a [script] header leaves the script empty. Only the third case, with
            ' the header, fills the script box.
            Assert.Equal(Script, Main.TLS_Script_TextBox.Text)
            Assert.Equal("", Main.TLS_Sub3_TextBox.Text)
        End Using
    End Sub

    ''' <summary>TLS_ParseLine: lines it does not know send nothing (the port is closed here, so
    ''' any send would throw); RunSub1 inside the sub it calls restarts it (True).</summary>
    <Theory>
    <InlineData("", 1, False)>
    <InlineData("NextChannel", 1, False)>
    <InlineData("nextchannel()", 1, False)>
    <InlineData("Wait(1)", 1, False)>
    <InlineData("RunSub1()", 2, True)>
    Public Sub UnknownLinesSendNothing(ByVal Line As String, ByVal FromScript As Integer, ByVal Restart As Boolean)
        ' A fresh, unstarted window has its port closed, so returning without an exception shows
        ' that nothing was sent. An empty line, a missing parenthesis, lowercase and Wait(1) all
        ' return False, while RunSub1() from sub 2 returns True.
        Using Main As New frmMain
            Assert.False(Main.SerialPort1.IsOpen)
            Assert.Equal(Restart, Main.TLS_ParseLine(Line, FromScript))
        End Using
    End Sub

End Class
