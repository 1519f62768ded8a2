' Loads LTS calibration tables into DataGridView1, downloads a fresh table from the connected
' instrument into a text file, and handles the grid's scrolling, column, view, print and edit
' controls. LTS_TreeViewAfterSelect reads the selected file and chooses a loader. Files that start
' with a known header go to the fixed-format loaders. Any other file is parsed as the text format
' that LTS_Download writes: a '<Fn.k>' tag line, then wavelength, calibration and source lines.
' Both loaders put dBm text in the wavelength cells and the relative dB text in each cell's Tag,
' then set the wavelength buttons, whose handlers show or hide columns 0 to 5. LTS_Download runs
' on a worker thread and reaches the form only through Invoke, and edits to column 6 are written
' back into the selected file.
Imports System.IO
Imports System.IO.Ports
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Threading
Imports ZedGraph
Imports CodersLab.Windows.Controls
Imports System.Xml.XPath
Imports Ionic
Imports Ionic.Zip

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ' ################################################### LIGHT TRACE SOURCE CONFIGURATION PROGRAM #########################################################
#Region "LIGHT TRACE SOURCE CONFIGURATION PROGRAM"
    ''' <summary>
    ''' Reads a binary layout: 11 characters, a UInt32, then four laser records, each passed through
    ''' EndianSwap where it is multi-byte. Each record takes seven bytes: Int16 wavelength, Int16
    ''' calibration, Int16 output and a one-byte Boolean. Each laser with a listed wavelength gets
    ''' its own row, headed by its slot number 1 to 4, so two lasers on the same wavelength give two
    ''' rows rather than one.
    ''' </summary>
    Public Sub LTS_Load7000AFile(ByRef node As TreeNode)
        Dim FileSize As Long = New FileInfo(node.Name).Length
        Dim ColumnToWriteTo As String
        Dim DisplayVal As String
        Dim TagVal As String
        Dim CalValue As Double
        Dim SourceValue As Double
        Dim LaserWaveLength As Integer

        ' A file of exactly 56 bytes goes to the 5000-A loader instead, even when
        ' LTS_TreeViewAfterSelect sent it here because of its header.
        If FileSize = 56 Then LTS_Load5000AFile(node) : Exit Sub

        ' The file is opened read-only and shared, so it may be read-only or held open elsewhere
        ' while it loads.
        Using bw As New BinaryReader(File.Open(node.Name, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))

        Dim manufacturer() As Char = bw.ReadChars(11)
        Dim year As UInt32 = EndianSwap(bw.ReadUInt32())
        Dim Laser1_WaveLength As Int16 = EndianSwap(bw.ReadInt16())
        Dim Laser1_Cal As Int16 = EndianSwap(bw.ReadInt16())
        Dim Laser1_Output As Int16 = EndianSwap(bw.ReadInt16())
        Dim Laser1_Valid As Boolean = bw.ReadBoolean()
        Dim Laser2_WaveLength As Int16 = EndianSwap(bw.ReadInt16())
        Dim Laser2_Cal As Int16 = EndianSwap(bw.ReadInt16())
        Dim Laser2_Output As Int16 = EndianSwap(bw.ReadInt16())
        Dim Laser2_Valid As Boolean = bw.ReadBoolean()
        Dim Laser3_WaveLength As Int16 = EndianSwap(bw.ReadInt16())
        Dim Laser3_Cal As Int16 = EndianSwap(bw.ReadInt16())
        Dim Laser3_Output As Int16 = EndianSwap(bw.ReadInt16())
        Dim Laser3_Valid As Boolean = bw.ReadBoolean()
        Dim Laser4_WaveLength As Int16 = EndianSwap(bw.ReadInt16())
        Dim Laser4_Cal As Int16 = EndianSwap(bw.ReadInt16())
        Dim Laser4_Output As Int16 = EndianSwap(bw.ReadInt16())
        Dim Laser4_Valid As Boolean = bw.ReadBoolean()

        ' These flags record which wavelengths appear, so the check buttons can be set once after
        ' the loop.
        Dim c850_Found As Boolean = False
        Dim c1300_Found As Boolean = False
        Dim c1310_Found As Boolean = False
        Dim c1490_Found As Boolean = False
        Dim c1550_Found As Boolean = False
        Dim c1625_Found As Boolean = False

        DataGridView1.SuspendLayout()
        DataGridView1.Rows.Clear()
        DataGridView1.Columns(6).Visible = False 'At the top of the LTS load routine, to disble the extra column holding the original LTS values
        For rowCount As Integer = 1 To 4
            Dim RowValue As String = rowCount.ToString
            If rowCount = 1 Then
                LaserWaveLength = Laser1_WaveLength
                ' Stored values are hundredths, e.g. a stored -350 becomes -3.5 dBm.
                CalValue = Laser1_Cal / 100
                SourceValue = Laser1_Output / 100
            ElseIf rowCount = 2 Then
                LaserWaveLength = Laser2_WaveLength
                CalValue = Laser2_Cal / 100
                SourceValue = Laser2_Output / 100
            ElseIf rowCount = 3 Then
                LaserWaveLength = Laser3_WaveLength
                CalValue = Laser3_Cal / 100
                SourceValue = Laser3_Output / 100
            ElseIf rowCount = 4 Then
                LaserWaveLength = Laser4_WaveLength
                CalValue = Laser4_Cal / 100
                SourceValue = Laser4_Output / 100
            End If

            ' Only these six wavelengths have columns. Any other value, including 0 in an unused
            ' slot, skips the laser without adding a row.
            If LaserWaveLength = 850 Then
                c850_Found = True
                ColumnToWriteTo = "c850"
            ElseIf LaserWaveLength = 1300 Then
                c1300_Found = True
                ColumnToWriteTo = "c1300"
            ElseIf LaserWaveLength = 1310 Then
                c1310_Found = True
                ColumnToWriteTo = "c1310"
            ElseIf LaserWaveLength = 1490 Then
                c1490_Found = True
                ColumnToWriteTo = "c1490"
            ElseIf LaserWaveLength = 1550 Then
                c1550_Found = True
                ColumnToWriteTo = "c1550"
            ElseIf LaserWaveLength = 1625 Then
                c1625_Found = True
                ColumnToWriteTo = "c1625"
            Else
                Continue For
            End If

            DataGridView1.Rows.Add()
            ' The new row stays hidden until its cells are filled and is shown again below.
            DataGridView1.Rows(DataGridView1.Rows.Count - 1).Visible = False

            ' -327.68 is the smallest Int16 (-32768) divided by 100 and marks a missing reading,
            ' so both the shown text and the Tag become dashes.
            If CalValue = -327.68 Or CalValue = 327.68 Then
                DisplayVal = "-----------------"
                TagVal = "-----------------"
            Else
                ' The '00.00' pattern pads to two integer digits and two decimals, and
                ' non-negative values get an explicit plus sign, e.g. 3.5 shows as '+03.50 dBm'
                ' and -3.5 as '-03.50 dBm'.
                If CalValue >= 0 Then
                    DisplayVal = "+" & Format(CalValue, "00.00").ToString & " dBm"
                Else
                    DisplayVal = Format(CalValue, "00.00").ToString & " dBm"
                End If

                ' The Tag holds calibration minus source output. When the source reading is
                ' missing, the calibration alone is used, written with ToString rather than the
                ' '00.00' pattern, e.g. '-3.5 dB'.
                If SourceValue = -327.68 Then
                    If CalValue >= 0 Then
                        TagVal = "+" & CalValue.ToString & " dB"
                    Else
                        TagVal = CalValue.ToString & " dB"
                    End If
                Else
                    ' Worked example: calibration -3.5 and source -5.25 give 1.75, stored as
                    ' '+01.75 dB'.
                    If CalValue - SourceValue >= 0 Then
                        TagVal = "+" & Format(CalValue - SourceValue, "00.00").ToString & " dB"
                    Else
                        TagVal = Format(CalValue - SourceValue, "00.00").ToString & " dB"
                    End If
                End If
            End If

            DataGridView1.Rows(DataGridView1.Rows.Count - 1).Visible = True
            ' The header is the laser slot here, whereas the text format uses the file position.
            DataGridView1.Rows(DataGridView1.Rows.Count - 1).HeaderCell.Value = rowCount.ToString
            DataGridView1.Rows(DataGridView1.Rows.Count - 1).Cells(ColumnToWriteTo).Value = DisplayVal      'Write the laser power measured at the over the air setting to the datagrid
            DataGridView1.Rows(DataGridView1.Rows.Count - 1).Cells(ColumnToWriteTo).Tag = TagVal            'Write the calibration value as a tag in the datagrid cell
        Next

        ' Setting CheckState raises CheckStateChanged, so the column handlers further down show
        ' only the columns for the wavelengths found.
        If c850_Found Then
            TSB_LTS_chk850.CheckState = CheckState.Checked
        Else
            TSB_LTS_chk850.CheckState = CheckState.Unchecked
        End If
        If c1300_Found Then
            TSB_LTS_chk1300.CheckState = CheckState.Checked
        Else
            TSB_LTS_chk1300.CheckState = CheckState.Unchecked
        End If
        If c1310_Found Then
            TSB_LTS_chk1310.CheckState = CheckState.Checked
        Else
            TSB_LTS_chk1310.CheckState = CheckState.Unchecked
        End If
        If c1490_Found Then
            TSB_LTS_chk1490.CheckState = CheckState.Checked
        Else
            TSB_LTS_chk1490.CheckState = CheckState.Unchecked
        End If
        If c1550_Found Then
            TSB_LTS_chk1550.CheckState = CheckState.Checked
        Else
            TSB_LTS_chk1550.CheckState = CheckState.Unchecked
        End If
        If c1625_Found Then
            TSB_LTS_chk1625.CheckState = CheckState.Checked
        Else
            TSB_LTS_chk1625.CheckState = CheckState.Unchecked
        End If
        DataGridView1.ResumeLayout()
        End Using
    End Sub
    ''' <summary>
    ''' Handles a tree selection by reading the whole file as text. The start of the file decides
    ''' which loader runs. A file without a known header must contain a '&lt;F' tag and is then
    ''' parsed here, one section per tag.
    ''' </summary>
    Public Sub LTS_TreeViewAfterSelect(ByVal e As System.Windows.Forms.TreeViewEventArgs)
        Dim node As TreeNode = e.Node
        Dim fileLoc As String = node.Name
        If File.Exists(fileLoc) = False Then Return 'Make sure the file is exists
        Dim c850_Found As Boolean = False
        Dim c1300_Found As Boolean = False
        Dim c1310_Found As Boolean = False
        Dim c1490_Found As Boolean = False
        Dim c1550_Found As Boolean = False
        Dim c1625_Found As Boolean = False
        Dim fileData As String = ""

        Try
            Dim objReader As StreamReader = New StreamReader(fileLoc)
            fileData = objReader.ReadToEnd
            objReader.Close()
        Catch Ex As Exception
            ' A read failure empties the grid and reports the error, so no rows from the previous
            ' file stay on screen.
            DataGridView1.Rows.Clear()
            MessageBox.Show(Ex.Message, "Error", MessageBoxButtons.OK)
            Exit Sub
        End Try

        ' The header must sit at position 0, so a text file that only contains one of these
        ' strings later on is not sent to the wrong loader.
        If fileData.IndexOf("5000_A_LTS") = 0 Then LTS_Load5000AFile(node) : Exit Sub
        If fileData.IndexOf("7000_A_LTS") = 0 Then LTS_Load7000AFile(node) : Exit Sub

        ' This check returns before the grid is cleared, so a rejected file leaves the previous
        ' rows visible.
        If fileData.IndexOf("<F") = -1 Then
            MessageBox.Show("The selected file is not a valid LTS file." + vbNewLine + vbNewLine + "Files from other instrument brands or models may have the same "".lts"" extension but will not work with this software.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim str() As String = fileData.Split(vbNewLine)         'Process the file into an array of words before tokenizing
        Dim CurrentRow As Integer = -1
        Dim DisplayVal As String
        Dim TagVal As String
        Dim ColumnToWriteTo As String
        Dim FilePosition As Integer
        Dim CalValue As Double
        Dim SourceValue As Double
        Dim LaserWaveLength As Integer

        DataGridView1.SuspendLayout()
        DataGridView1.Rows.Clear()      'Reset the grid
        DataGridView1.Columns(6).Visible = True  'Enable the extra column holding the original LTS values
        For i As Integer = 0 To str.Length - 1
            ' Each tag line starts a section, and the three lines after it must be wavelength,
            ' calibration and source, in the order LTS_Download writes them.
            If str(i).IndexOf("<F") > -1 Then
                ' The position is the number between '<F' and the first '.', e.g. '<F12.3>' gives
                ' 12. A closing tag '</F12.3>' has '/' after its '<', so it never passes the
                ' IndexOf test.
                Dim FileSelect As String = str(i).Substring(str(i).IndexOf("<F") + 2)
                FileSelect = FileSelect.Split(".")(0)
                FilePosition = Convert.ToUInt16(FileSelect)
                ' The three numbers are converted together, so a single failed conversion sends
                ' the whole section to the original-text path.
                Try
                    LaserWaveLength = Convert.ToInt16(str(i + 1))
                    CalValue = Convert.ToDouble(str(i + 2))               'Read values one at a time from the LTS file
                    SourceValue = Convert.ToDouble(str(i + 3))
                Catch Ex As Exception
                    ' A section whose three lines after the tag are not all numbers is taken as
                    ' original LTS text. Its first line goes into column 6 of the row whose header
                    ' equals the position number.
                    Dim OriginalLTS As String = str(i + 1)
                    Dim indexSTR As String = str(i).Substring(3)
                    indexSTR = indexSTR.Split(".")(0)
                    ' Any line feed at the start of the line is removed before the text is shown.
                    OriginalLTS = OriginalLTS.TrimStart(vbLf)
                    ' The row has to exist already with that header text. An original-text section
                    ' therefore only shows if a numeric section for the same position came before
                    ' it in the file; otherwise its text is dropped. Writing column 6 also raises
                    ' CellValueChanged, which rewrites the selected file.
                    For Each row As DataGridViewRow In DataGridView1.Rows
                        If row.HeaderCell.Value IsNot Nothing AndAlso row.HeaderCell.Value.ToString = FilePosition.ToString Then
                            row.Cells(6).Value = OriginalLTS
                            Exit For
                        End If
                    Next
                    Continue For
                End Try

                ' An unlisted wavelength skips the section without adding a row or changing which
                ' row is current.
                If LaserWaveLength = 850 Then
                    c850_Found = True
                    ColumnToWriteTo = "c850"
                ElseIf LaserWaveLength = 1300 Then
                    c1300_Found = True
                    ColumnToWriteTo = "c1300"
                ElseIf LaserWaveLength = 1310 Then
                    c1310_Found = True
                    ColumnToWriteTo = "c1310"
                ElseIf LaserWaveLength = 1490 Then
                    c1490_Found = True
                    ColumnToWriteTo = "c1490"
                ElseIf LaserWaveLength = 1550 Then
                    c1550_Found = True
                    ColumnToWriteTo = "c1550"
                ElseIf LaserWaveLength = 1625 Then
                    c1625_Found = True
                    ColumnToWriteTo = "c1625"
                Else
                    Continue For
                End If

                ' Consecutive sections with the same position share one row. For example, '<F3.1>'
                ' at 850 followed by '<F3.2>' at 1310 fills c850 and c1310 of a single row headed
                ' 3. The same position appearing again after a different one starts a new row.
                If FilePosition <> CurrentRow Then
                    DataGridView1.Rows.Add()                                    'Insert a new row of data in the datagrid
                    DataGridView1.Rows(DataGridView1.Rows.Count - 1).Visible = False     'Temporarily hide the row to stop the datagrid from flickering
                End If

                If CalValue = -327.68 Then      '-327.68 is an error value returned by the laser in some cases.
                    DisplayVal = "-----------------"
                    TagVal = "-----------------"
                Else
                    If CalValue >= 0 Then
                        DisplayVal = "+" & Format(CalValue, "00.00").ToString & " dBm"
                    Else
                        DisplayVal = Format(CalValue, "00.00").ToString & " dBm"
                    End If

                    If SourceValue = -327.68 Then      '-327.68 is an error value returned by the laser in some cases.
                        If CalValue >= 0 Then
                            TagVal = "+" & CalValue.ToString & " dB"
                        Else
                            TagVal = CalValue.ToString & " dB"
                        End If
                    Else
                        If CalValue - SourceValue >= 0 Then
                            TagVal = "+" & Format(CalValue - SourceValue, "00.00").ToString & " dB"
                        Else
                            TagVal = Format(CalValue - SourceValue, "00.00").ToString & " dB"
                        End If
                    End If
                End If

                DataGridView1.Rows(DataGridView1.Rows.Count - 1).Visible = True
                DataGridView1.Rows(DataGridView1.Rows.Count - 1).HeaderCell.Value = FilePosition.ToString
                DataGridView1.Rows(DataGridView1.Rows.Count - 1).Cells(ColumnToWriteTo).Value = DisplayVal      'Write the laser power measured at the over the air setting to the datagrid
                DataGridView1.Rows(DataGridView1.Rows.Count - 1).Cells(ColumnToWriteTo).Tag = TagVal            'Write the calibration value as a tag in the datagrid cell

                ' This is updated only after a row has been written, so skipped or failed sections
                ' do not change which row the next section joins.
                CurrentRow = FilePosition
            End If
        Next
        ' As in the binary loader, these check states drive column visibility through the
        ' CheckStateChanged handlers.
        If c850_Found Then
            TSB_LTS_chk850.CheckState = CheckState.Checked
        Else
            TSB_LTS_chk850.CheckState = CheckState.Unchecked
        End If

        If c1300_Found Then
            TSB_LTS_chk1300.CheckState = CheckState.Checked
        Else
            TSB_LTS_chk1300.CheckState = CheckState.Unchecked
        End If

        If c1310_Found Then
            TSB_LTS_chk1310.CheckState = CheckState.Checked
        Else
            TSB_LTS_chk1310.CheckState = CheckState.Unchecked
        End If

        If c1490_Found Then
            TSB_LTS_chk1490.CheckState = CheckState.Checked
        Else
            TSB_LTS_chk1490.CheckState = CheckState.Unchecked
        End If

        If c1550_Found Then
            TSB_LTS_chk1550.CheckState = CheckState.Checked
        Else
            TSB_LTS_chk1550.CheckState = CheckState.Unchecked
        End If

        If c1625_Found Then
            TSB_LTS_chk1625.CheckState = CheckState.Checked
        Else
            TSB_LTS_chk1625.CheckState = CheckState.Unchecked
        End If

        DataGridView1.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Builds a text LTS file from the table stored in the instrument. It first picks the target
    ''' folder: the selected node if that is a folder, else the selected node's parent if that is a
    ''' folder, else the configured default directory when nothing usable is selected.
    ''' </summary>
    Public Sub LTS_Download()
        'This sub is executed from a separate thread

        'Find the current directory
        Dim loc As String
        If TreeView1.SelectedNodes.Count = 0 Then
            loc = My.Settings.FileDirectory
        ElseIf System.IO.Directory.Exists(TreeView1.SelectedNodes(0).Name) Then
            loc = TreeView1.SelectedNodes(0).Name
        ElseIf System.IO.Directory.Exists(TreeView1.SelectedNodes(0).Parent.Name) Then
            loc = TreeView1.SelectedNodes(0).Parent.Name
        Else
            loc = My.Settings.FileDirectory
        End If

        ' The name is built from the current month, day, year, hour and minute without zero
        ' padding. A second download in the same minute gets the same name, and the new
        ' StreamWriter replaces that file.
        Dim filename As String
        ' The writer ends lines with CRLF, which matches the vbNewLine split in
        ' LTS_TreeViewAfterSelect.
        Dim sw As StreamWriter
        Dim BytePosition As Integer = 0
        ' One 24-byte array per file position, 10000 arrays in all.
        Dim LTSBuffer(9999)() As Byte 'Buffers to hold all the LTS file data bytes
        Dim LTSBufferPos As Integer = 0
        Dim value1 As Int16
        Dim value2 As Int16
        Dim unit1 As UInt16
        Dim validFlag As Boolean = False

        'LTS file name
        filename = Now.Month.ToString & "-" & Now.Day.ToString & "-" & Now.Year.ToString & " " & Now.Hour.ToString & "-" & Now.Minute.ToString & ".lts" 'Record the current date and time

        'LTS file header
        sw = New StreamWriter(loc & "\" & filename) With {.NewLine = vbCrLf}

        'Write all the LTS data to memory---------------------------
        'The laser stores LTS values for up to 10000 file positions
        'Each LTS value is 24 bytes
        'There are as many as 10000 file positions
        'Total 24 * 10000 = 240000 bytes
        SerialPortData.Remove(0)
        SerialPortData.Remove(0)
        SerialPortData.Remove(0)
        ' Calls GetNewBytes until 240000 bytes (10000 positions of 24 bytes) have arrived. The
        ' loop itself has no time limit.
        While SerialPortData.GetWriteIndex < 240000
            GetNewBytes(False)
            ' The tooltip is updated through Invoke because this code runs on a worker thread. The
            ' percentage is WriteIndex over 240000, e.g. 60000 bytes received shows 25%.
            Me.Invoke(New UpdateConnectionToolTip_Delegate(AddressOf UpdateConnectionToolTip), "LTS file download in progress... " & Convert.ToInt16(SerialPortData.WriteIndex / 240000 * 100).ToString & "%", TSB_ConnectionStatus.Bounds.X - 180, TSB_ConnectionStatus.Bounds.Y + 30)
        End While


        'Loop through all possible file positions
        For ltsIndex As Integer = 0 To 9999
            validFlag = False

            'File Position X Wavelength : Each file position can have 1 out of 5 possible wavelengths
            '********** Wavelength 1 ************************************ 
            LTSBuffer(ltsIndex) = SerialPortData.Read(BytePosition, 24) 'Read all the buffer data for the particular file position
            BytePosition += 24 'Each LTS entry is a total of 24 bytes
            ' Each 24-byte record holds four 6-byte slots: wavelength, calibration and source,
            ' each a 16-bit value assembled high byte first.
            unit1 = LTSBuffer(ltsIndex)(0)
            unit1 = unit1 << 8
            unit1 = unit1 Or LTSBuffer(ltsIndex)(1)
            value1 = LTSBuffer(ltsIndex)(2)
            ' Shifting a 16-bit value discards the bits pushed past 16, so negative readings come
            ' through. For example, a high byte of 0xFE and a low byte of 0xA2 give -350, which is
            ' written as -3.5.
            value1 = value1 << 8
            value1 = value1 Or LTSBuffer(ltsIndex)(3)
            value2 = LTSBuffer(ltsIndex)(4)
            value2 = value2 << 8
            value2 = value2 Or LTSBuffer(ltsIndex)(5)
            ' A wavelength of 0 marks an empty slot and writes nothing. Otherwise the section is
            ' the tag, the wavelength, calibration and source as hundredths, the closing tag and a
            ' blank line, e.g. '<F12.1>', '850', '-3.5', '-5.25', '</F12.1>'.
            If unit1 > 0 Then
                sw.WriteLine("<F" & ltsIndex.ToString & ".1>")
                sw.WriteLine(unit1.ToString)
                sw.WriteLine((value1 / 100).ToString)
                sw.WriteLine((value2 / 100).ToString)
                sw.WriteLine("</F" & ltsIndex.ToString & ".1>")
                sw.WriteLine()
                validFlag = True
            End If

            '********** Wavelength 2 ************************************ 
            unit1 = LTSBuffer(ltsIndex)(6)
            ' Slot 2 uses bytes 6 to 11 of the record and is decoded the same way as slot 1.
            unit1 = unit1 << 8
            unit1 = unit1 Or LTSBuffer(ltsIndex)(7)
            value1 = LTSBuffer(ltsIndex)(8)
            value1 = value1 << 8
            value1 = value1 Or LTSBuffer(ltsIndex)(9)
            value2 = LTSBuffer(ltsIndex)(10)
            value2 = value2 << 8
            value2 = value2 Or LTSBuffer(ltsIndex)(11)
            If unit1 > 0 Then
                ' The number after the dot is the slot, so one position can produce up to four
                ' consecutive sections, which the loader merges into a single row.
                sw.WriteLine("<F" & ltsIndex.ToString & ".2>")
                sw.WriteLine(unit1.ToString)
                sw.WriteLine((value1 / 100).ToString)
                sw.WriteLine((value2 / 100).ToString)
                sw.WriteLine("</F" & ltsIndex.ToString & ".2>")
                sw.WriteLine()
                validFlag = True
            End If

            '********** Wavelength 3 ************************************ 
            unit1 = LTSBuffer(ltsIndex)(12)
            ' Slot 3 uses bytes 12 to 17.
            unit1 = unit1 << 8
            unit1 = unit1 Or LTSBuffer(ltsIndex)(13)
            value1 = LTSBuffer(ltsIndex)(14)
            value1 = value1 << 8
            value1 = value1 Or LTSBuffer(ltsIndex)(15)
            value2 = LTSBuffer(ltsIndex)(16)
            value2 = value2 << 8
            value2 = value2 Or LTSBuffer(ltsIndex)(17)
            If unit1 > 0 Then
                sw.WriteLine("<F" & ltsIndex.ToString & ".3>")
                sw.WriteLine(unit1.ToString)
                sw.WriteLine((value1 / 100).ToString)
                sw.WriteLine((value2 / 100).ToString)
                sw.WriteLine("</F" & ltsIndex.ToString & ".3>")
                sw.WriteLine()
                validFlag = True
            End If

            '********** Wavelength 4 ************************************ 
            unit1 = LTSBuffer(ltsIndex)(18)
            ' Slot 4 uses bytes 18 to 23, the last bytes of the record.
            unit1 = unit1 << 8
            unit1 = unit1 Or LTSBuffer(ltsIndex)(19)
            value1 = LTSBuffer(ltsIndex)(20)
            value1 = value1 << 8
            value1 = value1 Or LTSBuffer(ltsIndex)(21)
            value2 = LTSBuffer(ltsIndex)(22)
            value2 = value2 << 8
            value2 = value2 Or LTSBuffer(ltsIndex)(23)
            If unit1 > 0 Then
                sw.WriteLine("<F" & ltsIndex.ToString & ".4>")
                sw.WriteLine(unit1.ToString)
                sw.WriteLine((value1 / 100).ToString)
                sw.WriteLine((value2 / 100).ToString)
                sw.WriteLine("</F" & ltsIndex.ToString & ".4>")
                sw.WriteLine()
                validFlag = True
            End If
        Next
        ' Closing flushes the remaining buffered lines to the file before the selection is
        ' refreshed.
        sw.Close() 'Close the file

        'Set the selected file to this file
        Me.Invoke(New MethodInvoker(AddressOf LTS_ReselectNodes))

        ' This runs only after every position has been written, and it goes through Invoke like
        ' the progress updates.
        Me.Invoke(New UpdateConnectionToolTip_Delegate(AddressOf UpdateConnectionToolTip), "LTS file download complete!", TSB_ConnectionStatus.Bounds.X - 110, TSB_ConnectionStatus.Bounds.Y + 30)
    End Sub

    ''' <summary>
    ''' Copies the selected nodes into a list first, because the collection is emptied before the
    ''' nodes are added back. The result is the same selection again, in its former order.
    ''' LTS_Download invokes this on the UI thread.
    ''' </summary>
    Private Sub LTS_ReselectNodes()
        Dim SelectedNodesTemp As New List(Of TreeNode)
        For Each node As TreeNode In TreeView1.SelectedNodes
            SelectedNodesTemp.Add(node)
        Next
        TreeView1.SelectedNodes.Clear()
        For Each node As TreeNode In SelectedNodesTemp
            TreeView1.SelectedNodes.Add(node)
        Next
    End Sub

    ''' <summary>
    ''' Scrolls the grid to the row number typed in the jump box. Text that is not a number turns
    ''' the box red. A number equal to the first shown row is ignored; that is the case when
    ''' LTS_Scroll writes the box, so the two handlers do not trigger each other in a loop.
    ''' </summary>
    Public Sub LTS_JumpTo(ByVal sedner As Object, ByVal e As System.EventArgs) Handles TSB_LTS_JumpToTextBox.TextChanged
        Dim index As Integer
        Try
            index = Convert.ToInt32(TSB_LTS_JumpToTextBox.Text)
            If index = DataGridView1.FirstDisplayedScrollingRowIndex Then 'If this value changed because of a scroll event, then ignore the change
                Exit Sub
            Else
                TSB_LTS_JumpToTextBox.BackColor = Color.White
                'Scroll to the index value text box
                Try
                    ' A row index the grid rejects throws here, and the view stays where it is
                    ' with the box white.
                    DataGridView1.FirstDisplayedScrollingRowIndex = index
                Catch ex As Exception ' The row always stays at the last position rather then moving beyond it down. This is to ignore that
                    Exit Sub
                End Try
            End If
        Catch ex As Exception
            TSB_LTS_JumpToTextBox.BackColor = Color.Red
        End Try
    End Sub
    ''' <summary>
    ''' Copies the first shown row index into the jump box after each scroll. Setting the text
    ''' raises TextChanged, and LTS_JumpTo then finds a match and returns. While the box is empty or
    ''' holds a non-number, the conversion throws and the box is left as it is.
    ''' </summary>
    Public Sub LTS_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles DataGridView1.Scroll
        Dim index As Object
        Try
            index = Convert.ToInt32(TSB_LTS_JumpToTextBox.Text)
            If index = DataGridView1.FirstDisplayedScrollingRowIndex Then ' Only change the location when the scoll value has changed
                Exit Sub
            Else
                TSB_LTS_JumpToTextBox.Text = DataGridView1.FirstDisplayedScrollingRowIndex.ToString ' Set the value to be the current position, see above.
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Each of these six handlers ties one wavelength button to one column by index, 0 for 850
    ''' through 5 for 1625. They run both on user clicks and when the loaders set CheckState.
    ''' </summary>
    Public Sub LTS_chk850_Click(ByVal Sender As Object, ByVal e As System.EventArgs) Handles TSB_LTS_chk850.CheckStateChanged
        DataGridView1.Columns(0).Visible = TSB_LTS_chk850.Checked
    End Sub
    Public Sub LTS_chk1300_Click(ByVal Sender As Object, ByVal e As System.EventArgs) Handles TSB_LTS_chk1300.CheckStateChanged
        DataGridView1.Columns(1).Visible = TSB_LTS_chk1300.Checked
    End Sub
    Public Sub LTS_chk1310_Click(ByVal Sender As Object, ByVal e As System.EventArgs) Handles TSB_LTS_chk1310.CheckStateChanged
        DataGridView1.Columns(2).Visible = TSB_LTS_chk1310.Checked
    End Sub
    Public Sub LTS_chk1490_Click(ByVal Sender As Object, ByVal e As System.EventArgs) Handles TSB_LTS_chk1490.CheckStateChanged
        DataGridView1.Columns(3).Visible = TSB_LTS_chk1490.Checked
    End Sub
    Public Sub LTS_chk1550_Click(ByVal Sender As Object, ByVal e As System.EventArgs) Handles TSB_LTS_chk1550.CheckStateChanged
        DataGridView1.Columns(4).Visible = TSB_LTS_chk1550.Checked
    End Sub
    Public Sub LTS_chk1625_Click(ByVal Sender As Object, ByVal e As System.EventArgs) Handles TSB_LTS_chk1625.CheckStateChanged
        DataGridView1.Columns(5).Visible = TSB_LTS_chk1625.Checked
    End Sub
    ''' <summary>
    ''' The button text names the view in use. Clicking while it reads 'Absolute (dBm)' switches to
    ''' the relative dB view and relabels the button, and the next click switches back.
    ''' </summary>
    Public Sub LTS_ViewButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSB_LTS_ViewButton.Click
        If TSB_LTS_ViewButton.Text = "Absolute (dBm)" Then
            TSB_LTS_ViewButton.Text = "Relative (dB)"
            LTS_SetView_dB()
        Else
            TSB_LTS_ViewButton.Text = "Absolute (dBm)"
            LTS_SetView_dBm()
        End If
    End Sub
    ''' <summary>
    ''' ShowDialog blocks until the preview closes, so the print document is disposed only after the
    ''' user is done with it.
    ''' </summary>
    Public Sub LTS_PrintPreview()
        Dim clsPrint As New clsPrintLTSNew()
        PrintPreviewDialog1.Document = clsPrint.printdocument1
        PrintPreviewDialog1.ShowDialog()
        clsPrint.printdocument1.Dispose()
    End Sub
    ''' <summary>
    ''' Prints with the document's own settings unless DifferentSettings is True, in which case
    ''' PrintSettings replaces them.
    ''' </summary>
    Private Sub LTS_Print(Optional ByVal DifferentSettings As Boolean = False, Optional ByVal PrintSettings As Printing.PrinterSettings = Nothing)
        Dim clsPrint As New clsPrintLTSNew()
        If DifferentSettings = True Then
            clsPrint.printdocument1.PrinterSettings = PrintSettings
        End If
        clsPrint.printdocument1.Print()
        clsPrint.printdocument1.Dispose()
    End Sub
    ''' <summary>
    ''' Writes an edited column 6 value back into the selected file, via MySetParam, as the
    ''' '&lt;Fn.C&gt;' section for that row's position. Edits in columns 0 to 5 return at once, and
    ''' so does a row with an empty or missing header. Column 6 values set by
    ''' LTS_TreeViewAfterSelect during a load also reach this handler.
    ''' </summary>
    Public Sub CellValueChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DataGridView1.CellValueChanged
        If e.ColumnIndex < 6 Then Exit Sub         'Update the LTS file if the cell value is changed
        If TreeView1.SelectedNodes.Count < 1 Then Exit Sub
        Dim filestring As String
        Dim FilePos As Object
        Dim NewLTSValue As String

        'Get the LTS file data
        Try
            ' The whole file is read here and rewritten in full below. When several nodes are
            ' selected, only the first is used as the file.
            Dim objReader As StreamReader = New StreamReader(TreeView1.SelectedNodes(0).Name)
            filestring = objReader.ReadToEnd
            objReader.Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK)
            Exit Sub
        End Try
        FilePos = DataGridView1.Rows(e.RowIndex).HeaderCell.Value 'Find the particular file position header to be changes
        If FilePos = "" Then Exit Sub

        NewLTSValue = DataGridView1.Rows(e.RowIndex).Cells(6).Value
        ' The start marker includes the CRLF that precedes the tag, e.g. position 12 gives CRLF +
        ' '<F12.C>' with '</F12.C>' as the end marker.
        filestring = MySetParam(filestring, vbCrLf + "<F" + FilePos.ToString() + ".C>", NewLTSValue, "</F" + FilePos.ToString() + ".C>")

        'Write the LTS file data
        Try
            ' False overwrites instead of appending, so the returned string becomes the entire
            ' file.
            Dim objWriter As New StreamWriter(TreeView1.SelectedNodes(0).Name, False)
            objWriter.Write(filestring)
            objWriter.Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the main menu from scratch on each call, so repeated calls do not duplicate items.
    ''' The firmware-update and resource-file items appear only while a connection is open to one of
    ''' the listed instrument model strings.
    ''' </summary>
    Public Sub Scope_DrawMenuBar()
        'Draw the picture setup menu bar
        MainMenu.Items.Clear()

        Menu_File.DropDownItems.Clear()
        Menu_File.DropDownItems.Add(Menu_File_Refresh)
        Menu_File.DropDownItems.Add(Menu_File_Open)
        Menu_File.DropDownItems.Add(Seperator1)
        Menu_File.DropDownItems.Add(Menu_File_Print)
        Menu_File.DropDownItems.Add(Menu_File_PrintPreview)
        Menu_File.DropDownItems.Add(Seperator3)
        Menu_File.DropDownItems.Add(Menu_File_Exit)

        MainMenu.Items.Add(Menu_File)

        Menu_Help.DropDownItems.Clear()
        Menu_Help.DropDownItems.Add(Menu_Help_Tutorial)
        Menu_Help.DropDownItems.Add(Menu_Help_Upload)

        If Connection.Connected = True And (Connection.InstrumentModel = "FTE 7000-A (OTDR)" Or Connection.InstrumentModel = "OFT-3 v2 (OTDR)" Or Connection.InstrumentModel = "OTR-700 (OTDR)" Or Connection.InstrumentModel = "OVR Bobcat II (OTDR)" Or Connection.InstrumentModel = "FTE 7000-A" Or Connection.InstrumentModel = "OFT-3 v2" Or Connection.InstrumentModel = "OTR-700" Or Connection.InstrumentModel = "OVR Bobcat II" Or Connection.InstrumentModel = "FTE-8100 (OSA)" Or Connection.InstrumentModel = "FIS OSR-80 (OSA)" Or Connection.InstrumentModel = "OFT DWDM-2 (OSA)" Or Connection.InstrumentModel = "??? (8100 OSA)" Or Connection.InstrumentModel = "FTE-5100-A" Or Connection.InstrumentModel = "FTE 5000-A" Or Connection.InstrumentModel = "OV4") Then
            Menu_Help.DropDownItems.Add(Menu_Help_7000AFirmwareUpdate)
            Menu_Help.DropDownItems.Add(Menu_Help_LoadResourceFiles)
        End If
        Menu_Help.DropDownItems.Add(Seperator4)
        Menu_Help.DropDownItems.Add(Menu_Help_About)

        MainMenu.Items.Add(Menu_Help)
        Me.BackColor = Color.LightCyan
    End Sub
    ''' <summary>
    ''' Nothing is cleared here, unlike in Scope_DrawMenuBar, so these buttons are added after any
    ''' items the strip already holds.
    ''' </summary>
    Public Sub Scope_DrawToolBar()

        'Draws the display toolbar buttons on the top of the screen
        MainToolStrip.Items.Add(TSB_Open)
        MainToolStrip.Items.Add(TSB_Print)
        MainToolStrip.Items.Add(TSB_PrintPreview)
        MainToolStrip.Items.Add(New ToolStripSeparator())
        MainToolStrip.Items.Add(TSB_ConnectionStatus)
    End Sub

#End Region

End Class
