' Prints a batch of OTDR results, one page per entry in frmMain's BatchPrintNodeList, in list
' order. BeginPrint resets the page counter, and each PrintPage event selects and loads that
' entry's tree node, renders it with frmMain.CreatePageImage into an offscreen bitmap, and
' stretches that bitmap into the page margins. The counter is shared between the two handlers and
' decides both which entry prints and whether more pages follow.
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Windows.Forms


Public Class clsPrintOTDRBatch

    ''Create our report settings
    Private EventRowPosition As Short
    Private NewPage As Boolean
    Private PageNumber As Short
    Private NumPages As Short = 1
    Private TopMargin As Short
    Private BoxHeight As Integer
    Private EventWidth As Short
    Private EventWidthDiff As UShort
    Private EventImageList As ImageList
    Private PassFailWidthMod As UShort = 40
    Private TraceData As String
    Private HasLTSData As Boolean = False
    Private Abs850 As String
    Private Abs1300 As String
    Private Abs1310 As String
    Private Abs1490 As String
    Private Abs1550 As String
    Private Abs1625 As String
    Private Rel850 As String
    Private Rel1300 As String
    Private Rel1310 As String
    Private Rel1490 As String
    Private Rel1550 As String
    Private Rel1625 As String
    Private Ref850 As String
    Private Ref1300 As String
    Private Ref1310 As String
    Private Ref1490 As String
    Private Ref1550 As String
    Private Ref1625 As String
    Private PrintFont As New Font("Microsoft Sans Serif", 8.0, FontStyle.Regular, _
        GraphicsUnit.Point)
    Private BoldFont As New Font("Microsoft Sans Serif", 8.0, FontStyle.Bold, _
        GraphicsUnit.Point)
    Private PageNum As Integer

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below bind to this document's BeginPrint and
    ''' PrintPage events.
    ''' </summary>
    Public WithEvents PrintDocument As New PrintDocument()

    Public Sub PrintDocument_BeginPrint(ByVal sender As Object, _
       ByVal e As System.Drawing.Printing.PrintEventArgs) _
       Handles PrintDocument.BeginPrint

        ' Resetting here lets a reused PrintDocument start again from the first list entry on
        ' every print job.
        PageNum = 1

    End Sub

    Private Sub PrintDocument_PrintPage(ByVal sender As Object, _
       ByVal e As System.Drawing.Printing.PrintPageEventArgs _
       ) Handles PrintDocument.PrintPage
        Dim Key As String = CStr(My.Forms.frmMain.BatchPrintNodeList.GetKey(PageNum - 1))
        ' PageNum is 1-based while the list is 0-based, so page 1 prints entry 0.
        Dim TreeNode As TreeNode = CType(My.Forms.frmMain.BatchPrintNodeList.GetByIndex(PageNum - 1), TreeNode)
        My.Forms.frmMain.TreeView1.SelectedNodes.Clear()
        My.Forms.frmMain.TreeView1.SelectedNodes.Add(TreeNode)
        ' Loading the node, then selecting it as a click in the tree does, makes CreatePageImage
        ' draw this result: beside another loaded trace, loading alone leaves that one primary.
        My.Forms.frmMain.OTDR_TreeViewDoubleClick()
        My.Forms.frmMain.OTDR_TreeView_NodeSelect()
        ' 816 by 1056 keeps the 8.5:11 ratio of a letter page; SetResolution only changes the
        ' stored DPI, since DrawImage below scales to an explicit rectangle.
        Dim PrintImage As New Bitmap(816, 1056, Imaging.PixelFormat.Format24bppRgb)
        PrintImage.SetResolution(600, 600)
        Dim G As Graphics = Graphics.FromImage(PrintImage)
        ''Initialize it to white
        G.Clear(Color.White)
        ''Toss anti-aliasing cause this is ugly
        G.TextRenderingHint = Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit

        My.Forms.frmMain.CreatePageImage(G, 1, 1, 0)
        ''Reset the screen to the selected tree node
        My.Forms.frmMain.OTDR_TreeViewDoubleClick()

        ''Set these options for the best quality
        e.Graphics.InterpolationMode = _
            Drawing2D.InterpolationMode.HighQualityBicubic
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        e.Graphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
        e.Graphics.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
        ' The image starts 20 units above the top margin and ends at the bottom margin; with Top
        ' 100 and Bottom 1000 it covers y 80 with height 920.
        e.Graphics.DrawImage(PrintImage, e.MarginBounds.Left, e.MarginBounds.Top - 20, _
            e.MarginBounds.Right - e.MarginBounds.Left, e.MarginBounds.Bottom - (e.MarginBounds.Top - 20))

        PrintImage.Dispose()
        G.Dispose()

        ''Increment Page Counter
        PageNum += 1

        ' With 3 entries, after page 3 PageNum is 4, 3 > 3 is false, and printing stops.
        If My.Forms.frmMain.BatchPrintNodeList.Count > PageNum - 1 Then
            e.HasMorePages = True
        Else
            e.HasMorePages = False
        End If
    End Sub

End Class
