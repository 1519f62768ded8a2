Imports System.Drawing
Imports System.Drawing.Printing
Imports PriteNor

''' <summary>
''' Printing from the OTDR tab: Print, Print Preview and Print Batch, as the menu runs them. The
''' pages are drawn on bitmaps by a print controller put on the document while its dialog is open,
''' so nothing reaches the printer; Mono still wants one installed (cups-pdf, see .ci/run).
''' </summary>
Public Class PrintTests

    ''' <summary>
    ''' A TTI .TRC of a fibre falling 8 per point, with a reflection at point 200 (its row "-54.5 dB"),
    ''' a 0.6 dB splice at 400 and a reflective end at 700, then noise. It has no [EventTable], so
    ''' loading analyses it.
    ''' </summary>
    Private Shared Function Trace(ByVal Name As String) As String
        Dim Text As New System.Text.StringBuilder("[TTI Trace File]" & vbCrLf)
        Dim Tags() As String = {"Name", Name, "Wavelength", "1310", "IOR", "1468", "PulseWidth", "Short", "Range", "Long", _
                                "Averages", "100", "CurrentAverage", "100", "ZeroOffset", "0", "TimeStamp", "12/15/2026 10:00"}
        For i As Integer = 0 To Tags.Length - 1 Step 2
            Text.Append("[" & Tags(i) & "]" & vbCrLf & Tags(i + 1) & vbCrLf & "[/" & Tags(i) & "]" & vbCrLf)
        Next
        Text.Append("[TraceData]" & vbCrLf)
        For i As Integer = 0 To 999
            Text.Append(If(i < 700, 25000 - i * 8 - If(i >= 400, 600, 0) + If(i >= 697, 8000, 0) + If(i >= 200 And i < 203, 5000, 0), 1700 + (i * 37) Mod 600) & vbCrLf)
        Next
        Text.Append("[/TraceData]" & vbCrLf & "[Header_CompanyName]" & vbCrLf & "Co " & Name & vbCrLf & "[/Header_CompanyName]" & vbCrLf)
        Return Text.ToString
    End Function

    Private Shared Function StartWith(ByVal Dir As TestFolder, ByVal ParamArray Names() As String) As frmMain
        For Each Name As String In Names
            Dir.Write(Name, Trace(Name))
        Next
        Dim Main As frmMain = TestApp.Start(Dir.Path)
        Assert.True(TestApp.WaitFor(Function() Main.TreeView1.Nodes(0).Nodes.Count = Names.Length))
        Return Main
    End Function

    ''' <summary>Takes the printer's place: OK on the print dialog, with the pages kept as images.</summary>
    Private Shared Function PrintToImages(ByVal Main As frmMain, ByVal Pages As PrintController) As Action(Of Form)
        Return Sub(Dialog)
                   Main.PrintDialog1.Document.PrintController = Pages
                   DirectCast(Dialog.AcceptButton, Button).PerformClick()
               End Sub
    End Function

    ''' <summary>Counts red pixels (the first trace's curve and the failed splice row), or with Blue the blue ones (the second trace's curve).</summary>
    Private Shared Function ColouredPixels(ByVal Image As Bitmap, Optional ByVal Blue As Boolean = False) As Integer
        For x As Integer = 0 To Image.Width - 1 Step 2
            For y As Integer = 0 To Image.Height - 1 Step 2
                Dim c As Color = Image.GetPixel(x, y)
                If If(Blue, c.B, c.R) > 200 And c.G < 90 And If(Blue, c.R, c.B) < 90 Then ColouredPixels += 1
            Next
        Next
    End Function

    ''' <summary>
    ''' Draws each page on a page-sized bitmap and notes the company of the header printed on it.
    ''' </summary>
    Private Class ImagePages
        Inherits PrintController
        Public Main As frmMain
        Public ReadOnly Pages As New List(Of Bitmap)
        Public ReadOnly Names As New List(Of String)

        Public Overrides Function OnStartPage(ByVal document As PrintDocument, ByVal e As PrintPageEventArgs) As Graphics
            Pages.Add(New Bitmap(e.PageBounds.Width, e.PageBounds.Height))
            Dim Page As Graphics = Graphics.FromImage(Pages.Last)
            Page.Clear(Color.White)
            Return Page
        End Function

        Public Overrides Sub OnEndPage(ByVal document As PrintDocument, ByVal e As PrintPageEventArgs)
            Names.Add(Main.Header.CompanyName)
            e.Graphics.Dispose()
        End Sub
    End Class

    <Fact>
    Public Sub PrintSendsTheReportOfThePrimaryTraceWithItsGraph()
        Using Dir As New TestFolder
            Dim Main As frmMain = StartWith(Dir, "a_1550.TRC", "B_1310.TRC")
            Try
                OtdrTests.Open(Main, "a_1550.TRC")
                OtdrTests.Open(Main, "B_1310.TRC")
                Assert.Equal(2, Main.LoadedTraces.Count)
                Dim Printed As New ImagePages With {.Main = Main}
                Using New Dialogs With {.Other = PrintToImages(Main, Printed)}
                    Main.Menu_File_Print.PerformClick()
                End Using

                ' Page 1: header, thresholds, overview and the event table with its failed splice;
                ' page 2: the graph, taken from the graph control.
                Assert.Equal(2, Printed.Pages.Count)
                ' The first trace loaded stays the primary one.
                Assert.Equal("Co a_1550.TRC", Main.Header.CompanyName)
                Assert.True(ColouredPixels(Printed.Pages(0)) > 10)
                Assert.True(ColouredPixels(Printed.Pages(1)) > 100)
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub PreviewShowsTheReportAndItsPrintButtonPrintsItAgainWithTheGraph()
        Using Dir As New TestFolder
            Dim Main As frmMain = StartWith(Dir, "a_1550.TRC", "B_1310.TRC")
            Try
                OtdrTests.Open(Main, "a_1550.TRC")
                OtdrTests.Open(Main, "B_1310.TRC")
                Dim Shown As Integer
                Dim Printed As New ImagePages With {.Main = Main}
                Using New Dialogs With {.Other = Sub(Dialog)
                                                     Dim Preview As PrintPreviewDialog = DirectCast(Dialog, PrintPreviewDialog)
                                                     AddHandler Preview.Document.PrintPage, Sub() Shown += 1
                                                     Preview.PrintPreviewControl.InvalidatePreview()
                                                     TestApp.WaitFor(Function() Shown = 2, 10)
                                                     ' The preview's print button prints the same document again.
                                                     Preview.Document.PrintController = Printed
                                                     Preview.Document.Print()
                                                     Preview.Close()
                                                 End Sub}
                    Main.Menu_File_PrintPreview.PerformClick()
                End Using

                Assert.Equal(4, Shown)
                Assert.Equal(2, Printed.Pages.Count)
                Assert.True(ColouredPixels(Printed.Pages(1)) > 100)
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub PrintBatchPrintsOnePagePerSelectedTraceInPathOrder()
        Using Dir As New TestFolder
            Dim Main As frmMain = StartWith(Dir, "C_1625.TRC", "a_1550.TRC", "B_1310.TRC", "Z.TRC")
            Try
                ' A selected trace that is loaded is unloaded first, so each page loads its own; Z,
                ' loaded first and not selected, stays: each page's curve is the second (blue) one,
                ' drawn over Z's, and Z is primary again after the batch.
                OtdrTests.Open(Main, "Z.TRC")
                OtdrTests.Open(Main, "B_1310.TRC")
                ' Each page's table has a reflection row that carries its unit, as Z's does.
                Assert.Equal("-54.5 dB", Main.EventList.Items(0).SubItems(5).Text)
                Main.TreeView1.SelectedNodes.Clear()
                For Each Name As String In {"C_1625.TRC", "B_1310.TRC", "a_1550.TRC"}
                    Main.TreeView1.SelectedNodes.Add(OtdrTests.NodeOf(Main, Name))
                Next
                Dim Printed As New ImagePages With {.Main = Main}
                Using New Dialogs With {.Other = PrintToImages(Main, Printed)}
                    Main.Menu_File_PrintBatch.PerformClick()
                End Using

                Assert.Equal({"Co a_1550.TRC", "Co B_1310.TRC", "Co C_1625.TRC"}, Printed.Names.ToArray)
                For Each Page As Bitmap In Printed.Pages
                    Assert.True(ColouredPixels(Page, Blue:=True) > 80)
                Next
                ' Each trace is unloaded again after its page.
                Assert.Equal(1, Main.LoadedTraces.Count)
                Assert.Equal("Z.TRC", Main.PrimaryTrace.Node.Text)
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    ''' <summary>With no trace loaded, or no file selected, the menu shows an error and no print dialog.</summary>
    <Theory>
    <InlineData(0)>
    <InlineData(1)>
    <InlineData(2)>
    Public Sub NothingToPrintShowsAnErrorInsteadOfADialog(ByVal Item As Integer)
        Using Dir As New TestFolder
            Dim Main As frmMain = StartWith(Dir, "a_1550.TRC")
            Try
                Main.TreeView1.SelectedNodes.Clear()
                Dim Items() As ToolStripMenuItem = {Main.Menu_File_Print, Main.Menu_File_PrintPreview, Main.Menu_File_PrintBatch}
                Using Box As New Dialogs With {.Other = Sub(Dialog) Dialog.Close()}
                    Items(Item).PerformClick()
                    Assert.Equal({"Error"}, Box.Shown)
                End Using
            Finally
                TestApp.Close(Main)
            End Try
        End Using
    End Sub

    ''' <summary>The LTS grid of Print and of Print Batch: a wavelength without its relative value gets no reference.</summary>
    <Fact>
    Public Sub LtsReferenceIsLeftEmptyWithoutARelativeValue()
        Dim Lts As String = vbCrLf & "[LTS]" & vbCrLf & "[LTS:850:ABS]-20.50 dBm[/LTS:850:ABS]" & vbCrLf & "[LTS:850:REL][/LTS:850:REL]" & vbCrLf & _
                            "[LTS:1310:ABS]-10.00 dBm[/LTS:1310:ABS]" & vbCrLf & "[LTS:1310:REL]-07.50 dB[/LTS:1310:REL]" & vbCrLf & "[/LTS]"
        Dim Batch As New clsPrintOTDR With {.TraceData = Lts}
        Dim Print As New clsPrintOTDRNew With {.TraceData = Lts}
        Batch.GetLTSData()
        Print.GetLTSData()
        Assert.Equal({Nothing, "2.5 dBm", Nothing, "2.5 dBm"}, {Batch.Ref850, Batch.Ref1310, Print.Ref850, Print.Ref1310})
    End Sub

    <Theory>
    <InlineData("/d/a.TRC", "/d/B.TRC", -1)>
    <InlineData("/d/A.TRC", "/d/a.TRC", -1)>
    Public Sub PrintSorterOrdersPathsIgnoringCaseButKeepsCaseOnlyDifferencesApart(ByVal x As String, ByVal y As String, ByVal Sign As Integer)
        Assert.Equal(Sign, Math.Sign(New PrintSorter().Compare(x, y)))
    End Sub

End Class
