' Main form pieces read one measurement from the serial port as two status characters, adjust the
' event context menu to the selected trace, and watch key presses for a hidden debug sequence. A
' nested helper lists every file under a directory tree. A separate printing class renders the
' main form's DataGridView1 as a paged table. BeginPrint resets the page counter, row cursor and
' formats. PrintPage is then called once per page, resuming at the saved row cursor and drawing a
' header row, the rows that fit and a page-number footer. Option Strict Off lets the decoder
' compare Object values with string literals and lets the printer convert measured sizes to Int16
' implicitly.
Option Strict Off

Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports Ionic.Zip
Imports Microsoft.Win32
Imports ZedGraph


Partial Public Class frmMain
	Inherits System.Windows.Forms.Form


#Region " Varibles "

	''' <summary>
	''' DecodeStupidOldLTSFormatBytes reads one character at a time from this port, so it must be
	''' open before that method is called.
	''' </summary>
	Public WithEvents SerialPort1 As System.IO.Ports.SerialPort

#End Region

#Region " Delegates "

	Public Delegate Function AddNodeAsNodeIndirect_Delegate(ByVal ParentNode As System.Windows.Forms.TreeNode, ByVal Node As System.Windows.Forms.TreeNode) As Integer
	Public Delegate Sub GetLiveTrace_Delegate()
	Public Delegate Sub HDDMonitorThreadCompleteEventHandler()
	Public Delegate Sub HideConnectionToolTip_Delegate()
	Public Delegate Function TreeViewNodesAddIndirect_Delegate(ByVal ParentNode As System.Windows.Forms.TreeNode, ByVal path As String, ByVal name As String, ByVal IconIndex As Integer) As System.Windows.Forms.TreeNode
	Public Delegate Function TreeViewNodesAdd_Delegate(ByVal path As String, ByVal name As String, ByVal IconIndex As Integer) As System.Windows.Forms.TreeNode
	Public Delegate Sub UpdateConnectionToolTip_Delegate(ByVal Text As String, ByVal x As Integer, ByVal y As Integer)
	Public Delegate Sub UpdateConnectionToolTip_Delegate2(ByVal Text As String, ByVal x As Integer, ByVal y As Integer, ByVal Time As Integer)
	Public Delegate Sub UpdateScriptTextHighlight_Delegate(ByVal TextBoxToUpdate As Object, ByVal EndOfLineIndex As Integer, ByVal BeginningOfLineIndex As Integer)

#End Region

#Region "File count and path helper"
	Public Class FileHelper
		''' <summary>
		''' Walks the tree with an explicit stack instead of recursion, so deep trees cannot
		''' overflow the call stack. Because the stack is last-in-first-out, subdirectories are
		''' visited in reverse of the order GetDirectories returns them, and the result is not
		''' sorted.
		''' </summary>
		Public Shared Function GetFilesRecursive(ByVal initial As String) As List(Of String)
			' This list stores the results.
			Dim Result As New List(Of String)

			' This stack stores the directories to process.
			Dim Stack As New Stack(Of String)

			' Add the initial directory
			Stack.Push(initial)

			' Continue processing for each stacked directory
			Do While (Stack.Count > 0)
				' Get top directory string
				Dim dir As String = Stack.Pop

				' Any failure on one directory, such as access being denied, skips that directory
				' and everything below it. Files already added from it by GetFiles stay in the
				' result if only GetDirectories fails.
				Try
					' Add all immediate file paths
					Result.AddRange(Directory.GetFiles(dir, "*.*"))

					' Loop through all subdirectories and add them to the stack.
					Dim directoryName As String
					For Each directoryName In Directory.GetDirectories(dir)
						Stack.Push(directoryName)
					Next

				Catch ex As Exception
				End Try
			Loop

			' Return the list
			Return Result
		End Function
	End Class
#End Region

#Region " LED Control & Sections "

    ''' <summary>
    ''' ReadChar blocks until a character arrives, or throws TimeoutException if the port's
    ''' ReadTimeout expires. The two characters must arrive in order: the first carries three flags
    ''' and the second the wavelength and over-range state.
    ''' </summary>
    Public Function DecodeStupidOldLTSFormatBytes() As OldLTSFile
        Dim Response As Object = ChrW(SerialPort1.ReadChar())
		Dim Response2 As Object

		Dim Decoded As New OldLTSFile
		Decoded.Measurement(0) = New OldLTSFileMeasurement

		Decoded.Measurement(0).Valid = True

		' The eight letters "@" to "G" cover each combination of AutoTest, dBm and Positive once,
		' with AutoTest true for the last four. For example, "E" gives AutoTest True, dBm True,
		' Positive False.
		Select Case Response
			Case "@"
				Decoded.Measurement(0).AutoTest = False
				Decoded.Measurement(0).dBm = True
				Decoded.Measurement(0).Positive = True
			Case "A"
				Decoded.Measurement(0).AutoTest = False
				Decoded.Measurement(0).dBm = True
				Decoded.Measurement(0).Positive = False
			Case "B"
				Decoded.Measurement(0).AutoTest = False
				Decoded.Measurement(0).dBm = False
				Decoded.Measurement(0).Positive = True
			Case "C"
				Decoded.Measurement(0).AutoTest = False
				Decoded.Measurement(0).dBm = False
				Decoded.Measurement(0).Positive = False
			Case "D"
				Decoded.Measurement(0).AutoTest = True
				Decoded.Measurement(0).dBm = True
				Decoded.Measurement(0).Positive = True
			Case "E"
				Decoded.Measurement(0).AutoTest = True
				Decoded.Measurement(0).dBm = True
				Decoded.Measurement(0).Positive = False
			Case "F"
				Decoded.Measurement(0).AutoTest = True
				Decoded.Measurement(0).dBm = False
				Decoded.Measurement(0).Positive = True
			Case "G"
				Decoded.Measurement(0).AutoTest = True
				Decoded.Measurement(0).dBm = False
				Decoded.Measurement(0).Positive = False
			' An unknown first character returns at once, so the second character is never read
			' and stays in the port's buffer.
			Case Else
				Decoded.Measurement(0).Valid = False
				Return Decoded
		End Select


        ' "@" to "E" and "H" to "M" map to the same six wavelengths, without and with over range.
        ' For example, "K" gives 1490 with OverRange True. "F", "G" and any other character fall
        ' to Case Else.
        Response2 = ChrW(SerialPort1.ReadChar())
		Select Case Response2
			Case "@"
				Decoded.Measurement(0).Wavelength = 850
				Decoded.Measurement(0).OverRange = False
			Case "A"
				Decoded.Measurement(0).Wavelength = 1300
				Decoded.Measurement(0).OverRange = False
			Case "B"
				Decoded.Measurement(0).Wavelength = 1310
				Decoded.Measurement(0).OverRange = False
			Case "C"
				Decoded.Measurement(0).Wavelength = 1490
				Decoded.Measurement(0).OverRange = False
			Case "D"
				Decoded.Measurement(0).Wavelength = 1550
				Decoded.Measurement(0).OverRange = False
			Case "E"
				Decoded.Measurement(0).Wavelength = 1625
				Decoded.Measurement(0).OverRange = False
			Case "H"
				Decoded.Measurement(0).Wavelength = 850
				Decoded.Measurement(0).OverRange = True
			Case "I"
				Decoded.Measurement(0).Wavelength = 1300
				Decoded.Measurement(0).OverRange = True
			Case "J"
				Decoded.Measurement(0).Wavelength = 1310
				Decoded.Measurement(0).OverRange = True
			Case "K"
				Decoded.Measurement(0).Wavelength = 1490
				Decoded.Measurement(0).OverRange = True
			Case "L"
				Decoded.Measurement(0).Wavelength = 1550
				Decoded.Measurement(0).OverRange = True
			Case "M"
				Decoded.Measurement(0).Wavelength = 1625
				Decoded.Measurement(0).OverRange = True
			' The flags set from the first character are kept, but Valid marks the whole
			' measurement as unusable.
			Case Else
				Decoded.Measurement(0).Valid = False
		End Select

		Return Decoded
	End Function

#End Region

#Region " Event Context Menu "

	''' <summary>
	''' Menu items are addressed by position, so these indexes must follow the item order in the
	''' menu's designer. The branch is chosen by whether the primary trace's node name ends in SOR,
	''' ignoring case.
	''' </summary>
	Private Sub EventContextMenu_Opening(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles EventContextMenu.Opening
        If PrimaryTrace.Node.Name.ToUpper.EndsWith("SOR") = True Then
            EventContextMenu.Items.Item(2).Visible = True
            EventContextMenu.Items.Item(3).Visible = True
            EventContextMenu.Items.Item(4).Visible = False
            ' This branch does not touch the visibility of items 5 and 6, so they keep the state
            ' left by the previous opening.
            EventContextMenu.Items.Item(6).Text = "Refresh Splice Loss (all events)"
        Else
            EventContextMenu.Items.Item(2).Visible = False
            EventContextMenu.Items.Item(3).Visible = False
            EventContextMenu.Items.Item(4).Visible = True
            EventContextMenu.Items.Item(5).Visible = True
            EventContextMenu.Items.Item(6).Visible = True
            EventContextMenu.Items.Item(6).Text = "Refresh Analysis"
        End If

    End Sub
#End Region

#Region "Debug password"

	''' <summary>
	''' DebugPasswordCounter tracks progress through the keys d, b, g typed in sequence. Any other
	''' key, or a right key out of order, resets it to 0.
	''' </summary>
	Private Sub frmMain_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
		If e.KeyChar = "d" And DebugPasswordCounter = 0 Then
			DebugPasswordCounter = 1
		ElseIf e.KeyChar = "b" And DebugPasswordCounter = 1 Then
			DebugPasswordCounter = 2
		ElseIf e.KeyChar = "g" And DebugPasswordCounter = 2 Then
			' The counter resets after the third key even when no connection is open, so the whole
			' sequence must be typed again.
			If Connection.Connected = True Then frmDebug.Show()
			DebugPasswordCounter = 0
		Else
			DebugPasswordCounter = 0
		End If
	End Sub
#End Region

End Class

#Region "PrintDocument 1"
''' <summary>
''' Prints the main form's DataGridView1 through its default form instance. The fields hold state
''' that must survive between PrintPage calls, because each call draws only one page.
''' </summary>
Public Class clsPrintLTSNew
	Dim oStringFormat As StringFormat
	Dim oStringFormatComboBox As StringFormat
	Dim oButton As Button
	Dim oCheckbox As CheckBox
	Dim oComboBox As ComboBox

	Dim nTotalWidth As Int16
	Dim nRowPos As Int16
	Dim NewPage As Boolean
	Dim nPageNo As Int16
	Dim Header As String
	Dim sUserName As String

	Public WithEvents printdocument1 As New System.Drawing.Printing.PrintDocument

	Private Sub PrintDocument1_BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles printdocument1.BeginPrint

		oStringFormat = New StringFormat
		oStringFormat.Alignment = StringAlignment.Near
		oStringFormat.LineAlignment = StringAlignment.Center
		oStringFormat.Trimming = StringTrimming.EllipsisCharacter

		oStringFormatComboBox = New StringFormat
		oStringFormatComboBox.Alignment = StringAlignment.Center
		oStringFormatComboBox.LineAlignment = StringAlignment.Center
		oStringFormatComboBox.FormatFlags = StringFormatFlags.NoWrap
		oStringFormatComboBox.Trimming = StringTrimming.EllipsisCharacter

		oButton = New Button
		oCheckbox = New CheckBox
		oComboBox = New ComboBox

		nTotalWidth = 0

		For Each oColumn As DataGridViewColumn In frmMain.DataGridView1.Columns
			nTotalWidth += oColumn.Width
		Next

		nPageNo = 1
		NewPage = True
		nRowPos = 0

        ' Needs at least one selected tree node. Its path is reduced to the file name, which is
        ' drawn above the table on every page.
        Header = Path.GetFileName(frmMain.TreeView1.SelectedNodes(0).Name)

	End Sub

	''' <summary>
	''' Column positions and the shared row height are static, so they are measured once on page 1
	''' and reused on later pages. Only visible columns are stored, and i counts visible columns, so
	''' index i matches the stored lists.
	''' </summary>
	Private Sub PrintDocument1_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles printdocument1.PrintPage
		Static oColumnLefts As New ArrayList
		Static oColumnWidths As New ArrayList
		Static oColumnTypes As New ArrayList
		Static nHeight As Int16

		Dim nWidth, i, nRowsPerPage As Int16
		Dim nTop As Int16 = e.MarginBounds.Top
		' Columns start 20 units left of the left margin, and each next column starts where the
		' previous one ends.
		Dim nLeft As Int16 = e.MarginBounds.Left - 20
		Dim signX As Int16 = 25

        If nPageNo = 1 Then

            For Each oColumn As DataGridViewColumn In frmMain.DataGridView1.Columns

            'Code to hidden column in datagridview
            If oColumn.Visible = False Then

            Else

                'Code to hidden column in datagridview
                nWidth = CType(oColumn.Width, Int16)
                ' Every header and row uses one height: the last visible column's measured header
                ' height plus 11. The columns set no style of their own, so they inherit the grid's
                ' default cell style (read there: Mono's column InheritedStyle leaves it out).
                nHeight = e.Graphics.MeasureString(oColumn.HeaderText, frmMain.DataGridView1.DefaultCellStyle.Font, nWidth).Height + 11

                oColumnLefts.Add(nLeft)
                oColumnWidths.Add(nWidth)
                oColumnTypes.Add(oColumn.GetType)
                nLeft += nWidth

            End If

        Next

        End If

        Do While nRowPos < frmMain.DataGridView1.Rows.Count

            Dim oRow As DataGridViewRow = frmMain.DataGridView1.Rows(nRowPos)

            ' A row that would reach the bottom margin is not printed on this page. nRowPos is
            ' left unchanged, so the same row is printed first on the next page.
            If nTop + nHeight >= e.MarginBounds.Height + e.MarginBounds.Top Then

                DrawFooter(e, signX)
                NewPage = True
                nPageNo += 1
                e.HasMorePages = True
                Exit Sub

            Else

                ' The header row is drawn at the top margin on each new page. The file name is
                ' drawn above it: its measured height plus 13 above that margin.
                If NewPage Then

                    ' Draw Header

                    e.Graphics.DrawString(Header, New Font(frmMain.DataGridView1.Font, FontStyle.Bold), _
                      Brushes.Black, e.MarginBounds.Left, e.MarginBounds.Top - e.Graphics.MeasureString(Header, _
                      New Font(frmMain.DataGridView1.Font, FontStyle.Bold), e.MarginBounds.Width).Height - 13)

                    ' Draw Columns
                    nTop = e.MarginBounds.Top
                    i = 0
                    For Each oColumn As DataGridViewColumn In frmMain.DataGridView1.Columns

                        'Code to hidden column in datagridview
                        If oColumn.Visible = False Then

                        Else

                            'Code to hidden column in datagridview

                            e.Graphics.FillRectangle(New SolidBrush(Drawing.Color.LightGray), New Rectangle(oColumnLefts(i), nTop, oColumnWidths(i), nHeight))
                            e.Graphics.DrawRectangle(Pens.Black, New Rectangle(oColumnLefts(i), nTop, oColumnWidths(i), nHeight))

                            e.Graphics.DrawString(oColumn.HeaderText, frmMain.DataGridView1.DefaultCellStyle.Font, _
                              New SolidBrush(frmMain.DataGridView1.DefaultCellStyle.ForeColor), New RectangleF _
                             (oColumnLefts(i), nTop, oColumnWidths(i), nHeight), oStringFormatComboBox)

                            i += 1

                        End If

                    Next
                    NewPage = False
                End If

                ' Each row is moved down by one row height before drawing, so the first data row
                ' lands just below the header row.
                nTop += nHeight
                i = 0

                For Each oCell As DataGridViewCell In oRow.Cells
                    'Code to hidden column in datagridview
                    If oCell.OwningColumn.Visible = False Then

                    Else

                        'Code to hidden column in datagridview

                        Try
                            ' Any exception while drawing the text is ignored. The cell stays
                            ' blank, but its border is still drawn.
                            e.Graphics.DrawString(" " + oCell.Value, oCell.InheritedStyle.Font, New SolidBrush(oCell.InheritedStyle.ForeColor), New RectangleF(oColumnLefts(i), nTop, oColumnWidths(i), nHeight), oStringFormat)
                        Catch
                        End Try

                        e.Graphics.DrawRectangle(Pens.Black, New Rectangle(oColumnLefts(i), nTop, oColumnWidths(i), nHeight))

                        i += 1

                    End If

                Next

            End If

            ' signX starts at 25 and gains 1 for each printed row, and its value is what
            ' DrawFooter divides by.
            nRowPos += 1
            signX += 1

        Loop

        DrawFooter(e, signX)

        e.HasMorePages = False

    End Sub

    Private Sub DrawFooter(ByVal e As System.Drawing.Printing.PrintPageEventArgs, ByVal RowsPerPage As Int32)
        ' Total pages is the row count divided by the passed value, rounded up. For example, with
        ' 100 rows and a first page ending after 40 rows, the value is 65, giving "1 of 2". The
        ' text is centred horizontally 31 units below the bottom margin.
        Dim sPageNo As String = nPageNo.ToString + " of " + Math.Ceiling(frmMain.DataGridView1.Rows.Count / RowsPerPage).ToString

        ' Center  - Page No. Info
        e.Graphics.DrawString(sPageNo, frmMain.DataGridView1.Font, _
                              Brushes.Black, e.MarginBounds.Left + (e.MarginBounds.Width - e.Graphics.MeasureString(sPageNo, frmMain.DataGridView1.Font, e.MarginBounds.Width).Width) / 2, e.MarginBounds.Top + e.MarginBounds.Height + 31)

    End Sub

End Class
#End Region
