Imports System.Drawing
Imports System.Reflection
Imports PriteNor

''' <summary>
''' Job 16: the virtual interface windows against the stand-in (StandIn, InstrumentTests.vb), which
''' draws a menu whose marked line (yellow, rows 40 + 24 n to 64 + 24 n) follows the keys it gets.
''' </summary>
Public Class VirtualInterfaceTests

    ''' <summary>Connects the program to the stand-in and opens the model's window from the OTDR
    ''' tab's VI button.</summary>
    Private Shared Function Open(ByVal Main As frmMain, ByVal Instrument As StandIn, ByVal FormName As String) As Form
        Assert.True(Instrument.Connected(Main))
        Main.MainToolBarClickHandler(Main.MainToolStrip, New ToolStripItemClickedEventArgs(Main.MainToolStrip.Items(5)))
        Return Application.OpenForms.Cast(Of Form).Single(Function(f) f.GetType.Name = FormName)
    End Function

    Private Shared Function Marked(ByVal Screen As PictureBox, ByVal Line As Integer) As Boolean
        Return TestApp.WaitFor(Function() TypeOf Screen.Image Is Bitmap AndAlso DirectCast(Screen.Image, Bitmap).GetPixel(2, 52 + 24 * Line).ToArgb = Color.Yellow.ToArgb, 10)
    End Function

    Private Shared Function Item(ByVal VI As Form, ByVal Name As String) As ToolStripItem
        Return VI.Controls.OfType(Of ToolStrip).SelectMany(Function(s) s.Items.Cast(Of ToolStripItem)).FirstOrDefault(Function(i) i.Name = Name)
    End Function

    Private Shared Sub Raise(ByVal Target As Control, ByVal Handler As String, ByVal Args As EventArgs)
        GetType(Control).GetMethod(Handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Target, {Args})
    End Sub

    ''' <summary>
    ''' Each window opens with its handshake and shows the stand-in's screen (paletted models in the
    ''' PAL 1 colours); a key, a touch and Refresh bring new frames, a frame with a wrong checksum is
    ''' asked for again (C8), the speed buttons change the rate, Exit sends 04 and frees the thread.
    ''' </summary>
    <Theory>
    <InlineData("ovx", "frmOTDRVI", "PictureBox1", True, "ForceUpdateBtn")>
    <InlineData("ovp", "frmOVPVI", "PictureBox1", True, "ForceUpdateBtn")>
    <InlineData("osx", "frmOSAVI", "VirtualScreen", False, "ForceUpdateBtn")>
    <InlineData("tls", "frmTLSVI", "VirtualScreen", False, "Refresh")>
    <InlineData("bobcat", "frmOTR700VI", "PictureBox1", True, "ForceUpdateBtn")>
    <InlineData("osr80", "frm8100VI", "PictureBox1", True, "ForceUpdateBtn")>
    Public Sub WindowMirrorsTheScreenAndSendsKeysAndTouches(ByVal Model As String, ByVal FormName As String, ByVal ScreenName As String, ByVal Paletted As Boolean, ByVal RefreshName As String)
        Using Dir As New TestFolder
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                Using Instrument As New StandIn("--model " & Model)
                    Dim VI As Form = Open(Main, Instrument, FormName)
                    Dim Screen As PictureBox = VI.Controls.Find(ScreenName, True).OfType(Of PictureBox).Single
                    Assert.True(Marked(Screen, 0))
                    Assert.Equal(If(Paletted, Color.FromArgb(0, 32, 96), Color.Black).ToArgb, DirectCast(Screen.Image, Bitmap).GetPixel(2, 30).ToArgb)
                    Assert.False(Main.Enabled)

                    Raise(VI, "OnKeyDown", New KeyEventArgs(Keys.Down))
                    Assert.True(Marked(Screen, 1))
                    Assert.True(Instrument.Said("<- F5"))

                    Instrument.Send("BADFRAME")
                    Assert.True(TestApp.WaitFor(Function() Instrument.Said("next one with a wrong checksum")))
                    Raise(VI, "OnKeyDown", New KeyEventArgs(Keys.Down))
                    Assert.True(Marked(Screen, 2))
                    Assert.True(Instrument.Said("with a wrong checksum, marked Files"))
                    Assert.True(Instrument.Said("<- C8"))

                    Dim Touch As New Point(50, 52 + 24 * 4)
                    Cursor.Position = Screen.PointToScreen(Touch)
                    Raise(Screen, "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, Touch.X, Touch.Y, 0))
                    Assert.True(Marked(Screen, 4))

                    Screen.Image = Nothing
                    Item(VI, RefreshName).PerformClick()
                    Assert.True(Marked(Screen, 4))

                    If Item(VI, "SpeedMinus") IsNot Nothing Then
                        Item(VI, "SpeedMinus").PerformClick()
                        Assert.Equal(480769, Main.SerialPort1.BaudRate)
                        Assert.True(Instrument.Said("ack of speed scale 25"))
                    End If

                    If Item(VI, "ExitBtn") IsNot Nothing Then Item(VI, "ExitBtn").PerformClick() Else VI.Close()
                    Assert.True(TestApp.WaitFor(Function() Instrument.Said("<- 04")))
                    Assert.True(Main.Enabled)
                    Assert.Equal(0, Main.ConnectionManagerThread.ThreadState And Threading.ThreadState.Suspended)
                End Using
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    ''' <summary>Writes bytes at the instrument's end of the stand-in's pty pair, as if it had sent them.</summary>
    Private Shared Sub Inject(ByVal Instrument As StandIn, ByVal Data As Byte())
        Using Line As New FileStream(Instrument.Port.Replace("/dev/ttyUSB", "/tmp/instrument"), FileMode.Open, FileAccess.Write)
            Line.Write(Data, 0, Data.Length)
        End Using
    End Sub

    Private Shared Function Bytes(ByVal Hex As String) As Byte()
        Return Hex.Split(" "c).Select(Function(h) Convert.ToByte(h, 16)).ToArray
    End Function

    ''' <summary>frmOTDRVI.ReadFrame refuses a frame and asks for another (C8): no FF marker, a
    ''' negative length, a length over 320 x 240 x 2, data that stops coming (a wrong checksum is
    ''' WindowMirrorsTheScreenAndSendsKeysAndTouches's BADFRAME).</summary>
    <Theory>
    <InlineData("47 00")>
    <InlineData("47 FF 00 00 80 00 00 00")>
    <InlineData("47 FF 00 00 00 02 58 01")>
    <InlineData("47 FF 01 00 00 00 00 04 FF 01")>
    Public Sub BadFrameIsRefusedAndAskedForAgain(ByVal Frame As String)
        Using Dir As New TestFolder
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                Using Instrument As New StandIn("--model ovx")
                    Dim VI As frmOTDRVI = Open(Main, Instrument, "frmOTDRVI")
                    Assert.True(Marked(VI.PictureBox1, 0))
                    Assert.False(Instrument.Said("<- C8"))
                    Inject(Instrument, Bytes(Frame))
                    Assert.True(TestApp.WaitFor(Function() Instrument.Said("<- C8"), 5))
                    VI.Close()
                End Using
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    ''' <summary>A PAL 2 packet is loaded and acknowledged (20); an 'I' frame draws with it, its
    ''' pixels row-major from the top left, and a frame of fewer pixels leaves the rest as it was,
    ''' one of more stops at the screen's end.</summary>
    <Fact>
    Public Sub PaletteFrameDrawsItsPixelsFromTheTopLeft()
        Using Dir As New TestFolder
            Dim Main As frmMain = TestApp.Start(Dir.Path)
            Try
                Using Instrument As New StandIn("--model ovx")
                    Dim VI As frmOTDRVI = Open(Main, Instrument, "frmOTDRVI")
                    Assert.True(Marked(VI.PictureBox1, 0))
                    Dim Pal(3 + 1 + 768 - 1) As Byte
                    Bytes("50 41 4C 02 00 00 00 FA 00 00").CopyTo(Pal, 0)
                    Bytes("0A C8 1E").CopyTo(Pal, 4 + 9 * 3)
                    Inject(Instrument, Pal)
                    Assert.True(TestApp.WaitFor(Function() Instrument.Said("<- 20"), 5))
                    ' One pixel of entry 9, then 319 of entry 1: the top row only (sum 331 = 01 4B).
                    Inject(Instrument, Bytes("49 FF 01 4B 00 00 00 06 01 09 FF 01 40 01"))
                    Dim Shown = Function() DirectCast(VI.PictureBox1.Image, Bitmap)
                    Assert.True(TestApp.WaitFor(Function() Shown().GetPixel(0, 0).ToArgb = Color.FromArgb(10, 200, 30).ToArgb, 5))
                    Assert.Equal(Color.FromArgb(250, 0, 0).ToArgb, Shown().GetPixel(1, 0).ToArgb)
                    Assert.Equal(Color.FromArgb(250, 0, 0).ToArgb, Shown().GetPixel(319, 0).ToArgb)
                    Assert.True(Marked(VI.PictureBox1, 0))
                    Assert.False(Instrument.Said("<- C8"))
                    ' 302 runs of 255 pixels of entry 1 (77010, more than 320 x 240) stop at the screen's end.
                    Inject(Instrument, Bytes("46 00 00 02 5C").Concat(Enumerable.Repeat(Bytes("FF 01"), 302).SelectMany(Function(r) r)).ToArray)
                    Assert.True(TestApp.WaitFor(Function() Shown().GetPixel(0, 239).ToArgb = Color.FromArgb(250, 0, 0).ToArgb, 5))
                    Assert.Equal(Color.FromArgb(250, 0, 0).ToArgb, Shown().GetPixel(319, 239).ToArgb)
                    VI.Close()
                End Using
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

End Class
