' Reads and writes light-source/power-meter (LTS) readings held on the form's grid, and loads them
' from a binary 5000A file. The save routines read a trace file as text, set the binary block
' after a "[scope]" tag aside, rewrite the text with a new "[LTS]" section, then append the scope
' block again. The remove routine follows the same pattern but cuts the "[LTS]" section out
' instead. Each grid cell keeps one reading in Value and the other in Tag, and the two view
' methods swap them. The loader fills that grid from big-endian fields, using EndianSwap and
' dBmToWatt.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.IO.Ports
Imports CodersLab.Windows.Controls
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "LTS"

    ''' <summary>
    ''' Saves the selected grid row into the file behind PrimaryTrace's node, then marks that node
    ''' with an "[LTS Data]" child.
    ''' </summary>
    Sub LTS_CM_AssociateWithTrace_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LTS_CM_AssociateWithTrace.Click

        Dim FileText As String = ""
        Dim SearchStartPos As Integer = 1
        ' The fixed size only matters until ReadBytes replaces the array. When no scope tag is
        ' found, the array is never written back.
        Dim DataBlock(195414) As Byte
        Try
            Dim SR As IO.StreamReader
            ' The whole file is read as text so the tags can be found with string searches. The
            ' binary scope block is then re-read separately by byte position.
            SR = New IO.StreamReader(PrimaryTrace.Node.Name)
            FileText = SR.ReadToEnd()
            SR.Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK)
            Exit Sub
        End Try
        ' The returned text is only tested for length, to decide whether a scope block must be set
        ' aside and restored.
        Dim Scope As String = MyGetParam(FileText, "[scope]", "[/scope]")
        If Scope.Length > 0 Then
            Dim BR As BinaryReader
            Dim TempInt As Integer = FileText.IndexOf("[scope]")
            ' "[scope]" is seven characters and WriteLine adds a two-character CRLF after it, so
            ' the binary block starts nine bytes past the tag. The byte position of the tag is the
            ' UTF-8 byte length of the text before it.
            TempInt += 9

            BR = New BinaryReader(File.Open(PrimaryTrace.Node.Name, FileMode.Open, FileAccess.Read))

            BR.BaseStream.Position = System.Text.Encoding.UTF8.GetByteCount(FileText.Substring(0, TempInt - 9)) + 9
            ' ReadBytes returns fewer bytes if the file ends first. Whatever it returns is exactly
            ' what gets appended back later.
            DataBlock = BR.ReadBytes(195414)
            BR.Close()
            ' The text is cut just before "[scope]", so the text write below holds no binary data.
            ' The scope block is then rebuilt at the end of the file.
            FileText = FileText.Substring(0, TempInt - 9)
        End If
        ' The row is taken from the first selected cell, so at least one cell must be selected or
        ' this line throws.
        Dim Row As Integer = DataGridView1.SelectedCells(0).RowIndex

        ' Cell indexes 0 to 5 are taken as the 850, 1300, 1310, 1490, 1550 and 1625 nm columns, in
        ' that order.
        Dim LTS850ABS As String = DataGridView1.Rows(Row).Cells(0).Value
        Dim LTS850REL As String = DataGridView1.Rows(Row).Cells(0).Tag
        ' A power-unit tag (dBm or watts) means the grid is in loss view with the power reading held in the tag.
        ' The pair is swapped so ABS stays power and REL stays loss in either view.
        LTS_PowerFirst(LTS850ABS, LTS850REL)

        Dim LTS1300ABS As String = DataGridView1.Rows(Row).Cells(1).Value
        Dim LTS1300REL As String = DataGridView1.Rows(Row).Cells(1).Tag
        LTS_PowerFirst(LTS1300ABS, LTS1300REL)

        Dim LTS1310ABS As String = DataGridView1.Rows(Row).Cells(2).Value
        Dim LTS1310REL As String = DataGridView1.Rows(Row).Cells(2).Tag
        LTS_PowerFirst(LTS1310ABS, LTS1310REL)

        Dim LTS1490ABS As String = DataGridView1.Rows(Row).Cells(3).Value
        Dim LTS1490REL As String = DataGridView1.Rows(Row).Cells(3).Tag
        LTS_PowerFirst(LTS1490ABS, LTS1490REL)

        Dim LTS1550ABS As String = DataGridView1.Rows(Row).Cells(4).Value
        Dim LTS1550REL As String = DataGridView1.Rows(Row).Cells(4).Tag
        LTS_PowerFirst(LTS1550ABS, LTS1550REL)

        Dim LTS1625ABS As String = DataGridView1.Rows(Row).Cells(5).Value
        Dim LTS1625REL As String = DataGridView1.Rows(Row).Cells(5).Tag
        LTS_PowerFirst(LTS1625ABS, LTS1625REL)
        Dim s As String

        ' Twelve tagged lines are built, an ABS and a REL line for each wavelength. Every line but
        ' the last ends in CRLF.
        s = "[LTS:850:ABS]" & LTS850ABS & "[/LTS:850:ABS]" & vbCrLf
        s &= "[LTS:850:REL]" & LTS850REL & "[/LTS:850:REL]" & vbCrLf
        s &= "[LTS:1300:ABS]" & LTS1300ABS & "[/LTS:1300:ABS]" & vbCrLf
        s &= "[LTS:1300:REL]" & LTS1300REL & "[/LTS:1300:REL]" & vbCrLf
        s &= "[LTS:1310:ABS]" & LTS1310ABS & "[/LTS:1310:ABS]" & vbCrLf
        s &= "[LTS:1310:REL]" & LTS1310REL & "[/LTS:1310:REL]" & vbCrLf
        s &= "[LTS:1490:ABS]" & LTS1490ABS & "[/LTS:1490:ABS]" & vbCrLf
        s &= "[LTS:1490:REL]" & LTS1490REL & "[/LTS:1490:REL]" & vbCrLf
        s &= "[LTS:1550:ABS]" & LTS1550ABS & "[/LTS:1550:ABS]" & vbCrLf
        s &= "[LTS:1550:REL]" & LTS1550REL & "[/LTS:1550:REL]" & vbCrLf
        s &= "[LTS:1625:ABS]" & LTS1625ABS & "[/LTS:1625:ABS]" & vbCrLf
        s &= "[LTS:1625:REL]" & LTS1625REL & "[/LTS:1625:REL]"
        ' The new section goes to MySetParam together with the "[LTS]"/"[/LTS]" tags. It is
        ' applied to the text that was already cut before any scope block.
        FileText = MySetParam(FileText, "[LTS]", s, "[/LTS]")
        Try
            Dim SW As IO.StreamWriter
            ' Passing False truncates the file. This must happen before the scope block is
            ' appended, or the append would land after the old content.
            SW = New IO.StreamWriter(PrimaryTrace.Node.Name, False)
            SW.Write(FileText)
            SW.Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK)
            Exit Sub
        End Try
        If Scope.Length > 0 Then
            Dim SW As IO.StreamWriter
            'Rem here we are going to add the scope back to the file
            SW = New StreamWriter(PrimaryTrace.Node.Name, True)
            SW.BaseStream.Position = SW.BaseStream.Length
            ' WriteLine puts the seven-character tag and a CRLF before the data. This keeps the
            ' nine-byte offset that the reading code above adds on the next load.
            SW.WriteLine("[scope]")
            SW.Close()
            Dim BW As BinaryWriter
            ' FileMode.Append writes the raw bytes after the tag. Each writer is closed before the
            ' next opens the same file.
            BW = New BinaryWriter(File.Open(PrimaryTrace.Node.Name, FileMode.Append))
            BW.Write(DataBlock)
            BW.Close()
            SW = New StreamWriter(PrimaryTrace.Node.Name, True)
            ' A CRLF after the binary data, then the closing tag and its own line break, close the
            ' scope block.
            SW.Write(vbCrLf)
            SW.WriteLine("[/scope]")
            SW.Close()
        End If

        ' A child node is added only when none is present yet.
        Dim lts As New TreeNode("[LTS Data]")
        lts.ImageIndex = 14
        lts.SelectedImageIndex = 14
        Dim HasLTS As Boolean = False
        ' Existing children are matched by exact text, so repeated saves add only one marker node.
        For Each n As TreeNode In PrimaryTrace.Node.Nodes
            If n.Text = "[LTS Data]" Then HasLTS = True
        Next
        If Not HasLTS Then PrimaryTrace.Node.Nodes.Add(lts)

    End Sub

    ''' <summary>
    ''' Does the same save as the trace version, but into a .TRC file picked in a dialog, and adds
    ''' no tree node.
    ''' </summary>
    Sub LTS_CM_AssociateWithFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LTS_CM_AssociateWithFile.Click
        Dim FileText As String = ""
        Dim SearchStartPos As Integer = 1
        Dim DataBlock(195414) As Byte
        OpenFileDialog1.Title = "Select Trace File"
        OpenFileDialog1.FileName = "*.TRC"
        OpenFileDialog1.DefaultExt = ".TRC"
        OpenFileDialog1.Filter = "OTDR Trace File|*.TRC"
        OpenFileDialog1.InitialDirectory = My.Settings.FileDirectory

        Dim dr As DialogResult
        dr = OpenFileDialog1.ShowDialog()
        ' Cancelling the dialog leaves every file untouched.
        If dr <> Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If
        Dim FileName As String = OpenFileDialog1.FileName

        Try
            Dim SR As IO.StreamReader
            SR = New IO.StreamReader(FileName)
            FileText = SR.ReadToEnd()
            SR.Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK)
            Exit Sub
        End Try
        Dim Scope As String = MyGetParam(FileText, "[scope]", "[/scope]")
        If Scope.Length > 0 Then
            Dim BR As BinaryReader
            Dim TempInt As Integer = FileText.IndexOf("[scope]")
            TempInt += 9

            BR = New BinaryReader(File.Open(FileName, FileMode.Open, FileAccess.Read))

            BR.BaseStream.Position = System.Text.Encoding.UTF8.GetByteCount(FileText.Substring(0, TempInt - 9)) + 9
            DataBlock = BR.ReadBytes(195414)
            BR.Close()
            FileText = FileText.Substring(0, TempInt - 9)
        End If
        ' Uses the first selected cell's row, as the trace version does; an empty selection throws
        ' here.
        Dim Row As Integer = DataGridView1.SelectedCells(0).RowIndex

        ' The value and tag are put in power-first order, so ABS stays power and REL stays loss
        ' whichever view the grid shows.
        Dim LTS850ABS As String = DataGridView1.Rows(Row).Cells(0).Value
        Dim LTS850REL As String = DataGridView1.Rows(Row).Cells(0).Tag
        LTS_PowerFirst(LTS850ABS, LTS850REL)

        Dim LTS1300ABS As String = DataGridView1.Rows(Row).Cells(1).Value
        Dim LTS1300REL As String = DataGridView1.Rows(Row).Cells(1).Tag
        LTS_PowerFirst(LTS1300ABS, LTS1300REL)

        Dim LTS1310ABS As String = DataGridView1.Rows(Row).Cells(2).Value
        Dim LTS1310REL As String = DataGridView1.Rows(Row).Cells(2).Tag
        LTS_PowerFirst(LTS1310ABS, LTS1310REL)

        Dim LTS1490ABS As String = DataGridView1.Rows(Row).Cells(3).Value
        Dim LTS1490REL As String = DataGridView1.Rows(Row).Cells(3).Tag
        LTS_PowerFirst(LTS1490ABS, LTS1490REL)

        Dim LTS1550ABS As String = DataGridView1.Rows(Row).Cells(4).Value
        Dim LTS1550REL As String = DataGridView1.Rows(Row).Cells(4).Tag
        LTS_PowerFirst(LTS1550ABS, LTS1550REL)

        Dim LTS1625ABS As String = DataGridView1.Rows(Row).Cells(5).Value
        Dim LTS1625REL As String = DataGridView1.Rows(Row).Cells(5).Tag
        LTS_PowerFirst(LTS1625ABS, LTS1625REL)

        Dim s As String

        s = "[LTS:850:ABS]" & LTS850ABS & "[/LTS:850:ABS]" & vbCrLf
        s &= "[LTS:850:REL]" & LTS850REL & "[/LTS:850:REL]" & vbCrLf
        s &= "[LTS:1300:ABS]" & LTS1300ABS & "[/LTS:1300:ABS]" & vbCrLf
        s &= "[LTS:1300:REL]" & LTS1300REL & "[/LTS:1300:REL]" & vbCrLf
        s &= "[LTS:1310:ABS]" & LTS1310ABS & "[/LTS:1310:ABS]" & vbCrLf
        s &= "[LTS:1310:REL]" & LTS1310REL & "[/LTS:1310:REL]" & vbCrLf
        s &= "[LTS:1490:ABS]" & LTS1490ABS & "[/LTS:1490:ABS]" & vbCrLf
        s &= "[LTS:1490:REL]" & LTS1490REL & "[/LTS:1490:REL]" & vbCrLf
        s &= "[LTS:1550:ABS]" & LTS1550ABS & "[/LTS:1550:ABS]" & vbCrLf
        s &= "[LTS:1550:REL]" & LTS1550REL & "[/LTS:1550:REL]" & vbCrLf
        s &= "[LTS:1625:ABS]" & LTS1625ABS & "[/LTS:1625:ABS]" & vbCrLf
        s &= "[LTS:1625:REL]" & LTS1625REL & "[/LTS:1625:REL]"
        ' Only the text before any scope tag reaches MySetParam. The scope block is restored after
        ' the write below.
        FileText = MySetParam(FileText, "[LTS]", s, "[/LTS]")
        Try
            Dim SW As IO.StreamWriter
            ' The file is overwritten first and the scope block appended afterwards, the same
            ' order as the trace version.
            SW = New IO.StreamWriter(FileName, False)
            SW.Write(FileText)
            SW.Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK)
            Exit Sub
        End Try
        If Scope.Length > 0 Then
            Dim SW As IO.StreamWriter
            'Rem here we are going to add the scope back to the file
            SW = New StreamWriter(FileName, True)
            SW.BaseStream.Position = SW.BaseStream.Length
            SW.WriteLine("[scope]")
            SW.Close()
            Dim BW As BinaryWriter
            BW = New BinaryWriter(File.Open(FileName, FileMode.Append))
            BW.Write(DataBlock)
            BW.Close()
            SW = New StreamWriter(FileName, True)
            SW.Write(vbCrLf)
            SW.WriteLine("[/scope]")
            SW.Close()
        End If

    End Sub
    ''' <summary>
    ''' Strips the "[LTS]" section from the given file, keeping any scope block at the end, with the
    ''' same read, cut and re-append steps as the save handlers.
    ''' </summary>
    Sub RemoveLTSDataLink(ByVal filepath As String)
        Dim FileText As String = ""
        Dim SearchStartPos As Integer = 1
        Dim DataBlock(195414) As Byte
        Try
            Dim SR As IO.StreamReader
            SR = New IO.StreamReader(filepath)
            FileText = SR.ReadToEnd()
            SR.Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK)
            Exit Sub
        End Try
        Dim Scope As String = MyGetParam(FileText, "[scope]", "[/scope]")
        If Scope.Length > 0 Then
            Dim BR As BinaryReader
            Dim TempInt As Integer = FileText.IndexOf("[scope]")
            TempInt += 9

            BR = New BinaryReader(File.Open(filepath, FileMode.Open, FileAccess.Read))

            BR.BaseStream.Position = System.Text.Encoding.UTF8.GetByteCount(FileText.Substring(0, TempInt - 9)) + 9
            DataBlock = BR.ReadBytes(195414)
            BR.Close()
            FileText = FileText.Substring(0, TempInt - 9)
        End If

        ' Both tags must be in the text, and "[LTS]" must follow a two-character line break, for
        ' the removal below to cut the right span.
        Dim startLTS = FileText.IndexOf("[LTS]")
        Dim endLTS = FileText.IndexOf("[/LTS]")

        ' Example: with "[LTS]" at 100 and "[/LTS]" at 150, removal starts at 98 and takes 58
        ' characters. That covers the CRLF, everything up to 150, and the six characters of
        ' "[/LTS]".
        FileText = FileText.Remove(startLTS - 2, (endLTS - startLTS) + 8)

        Try
            Dim SW As IO.StreamWriter
            SW = New IO.StreamWriter(filepath, False)
            SW.Write(FileText)
            SW.Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK)
            Exit Sub
        End Try
        If Scope.Length > 0 Then
            Dim SW As IO.StreamWriter
            'Rem here we are going to add the scope back to the file
            SW = New StreamWriter(filepath, True)
            SW.BaseStream.Position = SW.BaseStream.Length
            SW.WriteLine("[scope]")
            SW.Close()
            Dim BW As BinaryWriter
            BW = New BinaryWriter(File.Open(filepath, FileMode.Append))
            BW.Write(DataBlock)
            BW.Close()
            SW = New StreamWriter(filepath, True)
            SW.Write(vbCrLf)
            SW.WriteLine("[/scope]")
            SW.Close()
        End If
    End Sub
    ''' <summary>
    ''' Switches the grid to loss view. Every cell whose Value shows a power unit trades Value and
    ''' Tag, so the loss text comes forward.
    ''' </summary>
    Public Sub LTS_SetView_dB()
        For Each row As DataGridViewRow In DataGridView1.Rows
            For Each cell As DataGridViewCell In row.Cells
                If cell.RowIndex >= 0 And cell.ColumnIndex >= 0 Then
                    ' Empty cells are skipped, since a Nothing value cannot be searched for units.
                    If cell.Value Is Nothing Then Continue For
                    Dim s As String = cell.Value
                    ' IndexOf must be above zero, so the unit must follow the number, as in
                    ' "-05.20 dBm".
                    If s.IndexOf("dBm") > 0 Or s.IndexOf("nW") > 0 Or s.IndexOf("uW") > 0 Or s.IndexOf("mW") > 0 Then
                        Dim Temp As String = DataGridView1.Rows(cell.RowIndex).Cells(cell.ColumnIndex).Value
                        DataGridView1.Rows(cell.RowIndex).Cells(cell.ColumnIndex).Value = DataGridView1.Rows(cell.RowIndex).Cells(cell.ColumnIndex).Tag
                        DataGridView1.Rows(cell.RowIndex).Cells(cell.ColumnIndex).Tag = Temp
                    End If
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Switches the grid back to power view. It is the reverse of LTS_SetView_dB and acts on cells
    ''' whose Value does not already show a power unit.
    ''' </summary>
    Public Sub LTS_SetView_dBm()
        For Each row As DataGridViewRow In DataGridView1.Rows
            For Each cell As DataGridViewCell In row.Cells
                If cell.RowIndex >= 0 And cell.ColumnIndex >= 0 Then
                    If cell.Value Is Nothing Then Continue For
                    Dim s As String = cell.Value
                    ' Cells already showing a power or ORL unit, or "N/A", are left alone, and every other cell
                    ' trades its value and tag.
                    If s.IndexOf("dBm") > 0 Or s.IndexOf("nW") > 0 Or s.IndexOf("uW") > 0 Or s.IndexOf("mW") > 0 Or s.IndexOf("ORL") > 0 Or s.IndexOf("N/A") > 0 Then Continue For
                    ' The current Value and Tag are exchanged through Temp, so calling this twice
                    ' restores the layout.
                    Dim Temp As String = DataGridView1.Rows(cell.RowIndex).Cells(cell.ColumnIndex).Value
                    DataGridView1.Rows(cell.RowIndex).Cells(cell.ColumnIndex).Value = DataGridView1.Rows(cell.RowIndex).Cells(cell.ColumnIndex).Tag
                    DataGridView1.Rows(cell.RowIndex).Cells(cell.ColumnIndex).Tag = Temp
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Orders a Value/Tag pair so that abs ends up holding the power text. Both strings are passed
    ''' ByRef, so the caller's variables are swapped in place.
    ''' </summary>
    Private Sub LTS_PowerFirst(ByRef abs As String, ByRef rel As String)
        ' A cell with no Tag has nothing to compare, so the pair is left as it is.
        If rel Is Nothing Then Exit Sub
        If rel.Contains("dBm") Or rel.Contains("nW") Or rel.Contains("uW") Or rel.Contains("mW") Then
            Dim Temp As String = abs
            abs = rel
            rel = Temp
        End If
    End Sub

#End Region
    ''' <summary>
    ''' Reverses the four bytes of a 32-bit value, so 0x12345678 becomes 0x78563412. The loader uses
    ''' this to turn the file's big-endian fields into native values.
    ''' </summary>
    Function EndianSwap(ByVal val As UInt32) As UInt32
        Dim LTS_swap As UInt32 = (val And &HFF)
        LTS_swap <<= 8
        LTS_swap = LTS_swap Or ((val >> 8) And &HFF)
        LTS_swap <<= 8
        LTS_swap = LTS_swap Or ((val >> 16) And &HFF)
        LTS_swap <<= 8
        LTS_swap = LTS_swap Or ((val >> 24) And &HFF)
        Return LTS_swap
    End Function
    ''' <summary>
    ''' Two-byte form: 0x1234 becomes 0x3412.
    ''' </summary>
    Function EndianSwap(ByVal val As UInt16) As UInt16
        Dim LTS_swap As UInt16 = (val And &HFF)
        LTS_swap <<= 8
        LTS_swap = LTS_swap Or ((val >> 8) And &HFF)
        Return LTS_swap
    End Function
    ''' <summary>
    ''' Signed form. Bytes FE 0C read little-endian give 0x0CFE, and swapping gives 0xFE0C, which is
    ''' -500. The loader then divides that by 100 to get -5.00.
    ''' </summary>
    Function EndianSwap(ByVal val As Int16) As Int16
        Dim LTS_swap As Int16 = (val And &HFF)
        LTS_swap <<= 8
        LTS_swap = LTS_swap Or ((val >> 8) And &HFF)
        Return LTS_swap
    End Function
    ''' <summary>
    ''' Converts dBm to power and picks a scale that matches the loader's unit thresholds. Below -40
    ''' the result is in nW, below -20 in uW, otherwise in mW.
    ''' </summary>
    Function dBmToWatt(ByVal val As Double) As Double
        Dim LTS_Watt As Double
        LTS_Watt = val / 10
        ' 10^(dBm/10) gives milliwatts. For example, -45 gives about 3.162E-05 mW, which times
        ' 1,000,000 is about 31.62 nW. -30 gives 0.001 mW, which times 1000 is 1 uW, and -10 stays
        ' 0.1 mW.
        LTS_Watt = 10 ^ LTS_Watt
        If val < -40 Then
            LTS_Watt = LTS_Watt * 1000000
        ElseIf val < -20 Then
            LTS_Watt = LTS_Watt * 1000
        End If
        Return LTS_Watt
    End Function
    ''' <summary>
    ''' Loads a 5000A file named by the node into a single grid row, one cell per wavelength found.
    ''' It also sets the six wavelength check buttons to match what was found.
    ''' </summary>
    Sub LTS_Load5000AFile(ByRef node As TreeNode)
        Dim LTS_ChanText As String, LTS_AbsText As String, LTS_RelText As String
        Dim LTS_Chan As Integer
        Dim LTS_Abs As Double, LTS_Rel As Double
        Dim LTS_ReadUnits As String, LTS_WriteUnits As String
        Dim LTS_use As Boolean
        ' FileShare.ReadWrite lets the file be opened while other handles hold it. The Finally
        ' block below closes the reader on every path.
        Dim br As New BinaryReader(File.Open(node.Name, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
        Try
        ' The 11 header characters are read and then unused. With the reader's default UTF-8
        ' decoding, ASCII characters take one byte each, which puts the next field at offset 0x0B.
        Dim filetype() As Char = br.ReadChars(11) 'this reads the first 11 items from the binary file.

        Dim LTS_Reserved2 As UInt32
        Dim LTS_ADBI As Boolean
        Dim LTS_RelChannel As UInt16
        Dim LTS_RelReference As Int16
        Dim LTS_RelStatus As Int16
        Dim LTS_RelEndStatus As Boolean
        Dim LTS_RelEndFlag As Boolean
        Dim LTS_RelEnableRef As Boolean
        Dim LTS_PwrChannel As UInt16
        Dim LTS_PwrReference As Int16
        Dim LTS_PwrStatus As Int16
        Dim LTS_PwrEndStatus As Boolean
        Dim LTS_PwrEndFlag As Boolean
        Dim LTS_PwrEnableRef As Boolean
        Dim LTS_OrlChannel As UInt16
        Dim LTS_OrlReference As Int16
        Dim LTS_OrlStatus As Int16
        Dim LTS_OrlEndStatus As Boolean
        Dim LTS_OrlEndFlag As Boolean
        Dim LTS_OrlEnableRef As Boolean
        Dim LTS_AuxChannel As UInt16
        Dim LTS_AuxReference As Int16
        Dim LTS_AuxStatus As Int16
        Dim LTS_AuxEndStatus As Boolean
        Dim LTS_AuxEndFlag As Boolean
        Dim LTS_AuxEnableRef As Boolean
        Dim LTS_Units() As Byte

        LTS_Reserved2 = EndianSwap(br.ReadUInt32()) 'offset 0x0Bh for Int32 data then swap bytes
        LTS_ADBI = br.ReadBoolean
        ' Each of the four channel blocks takes nine bytes: a UInt16 channel, two big-endian Int16
        ' readings and three flags. That makes 36 bytes after the flag byte at offset 15.
        LTS_RelChannel = EndianSwap(br.ReadUInt16())
        LTS_RelReference = EndianSwap(br.ReadInt16())
        LTS_RelStatus = EndianSwap(br.ReadInt16())
        LTS_RelEnableRef = br.ReadBoolean
        LTS_RelEndStatus = br.ReadBoolean
        LTS_RelEndFlag = br.ReadBoolean
        LTS_PwrChannel = EndianSwap(br.ReadUInt16())
        LTS_PwrReference = EndianSwap(br.ReadInt16())
        LTS_PwrStatus = EndianSwap(br.ReadInt16())
        LTS_PwrEnableRef = br.ReadBoolean
        LTS_PwrEndStatus = br.ReadBoolean
        LTS_PwrEndFlag = br.ReadBoolean
        LTS_OrlChannel = EndianSwap(br.ReadUInt16())
        LTS_OrlReference = EndianSwap(br.ReadInt16())
        LTS_OrlStatus = EndianSwap(br.ReadInt16())
        LTS_OrlEnableRef = br.ReadBoolean
        LTS_OrlEndStatus = br.ReadBoolean
        LTS_OrlEndFlag = br.ReadBoolean
        LTS_AuxChannel = EndianSwap(br.ReadUInt16())
        LTS_AuxReference = EndianSwap(br.ReadInt16())
        LTS_AuxStatus = EndianSwap(br.ReadInt16())
        LTS_AuxEnableRef = br.ReadBoolean
        LTS_AuxEndStatus = br.ReadBoolean
        LTS_AuxEndFlag = br.ReadBoolean

        ' Skipping ten bytes puts the units at offset 62, which is 11 + 4 + 1 + 36 + 10.
        br.ReadBytes(10)
        LTS_Units = br.ReadBytes(4)  'this reads the units
        ' A leading 'O' selects ORL units for every channel.
        If ChrW(LTS_Units(0)) = "O" Then
            LTS_WriteUnits = " ORL"
            LTS_ReadUnits = " ORL"
        Else
            ' When the ADBI flag is set, no units are chosen here. The loop picks nW, uW or mW for
            ' each channel instead.
            If Not LTS_ADBI Then
                LTS_WriteUnits = " dBm"
                LTS_ReadUnits = " dB"
            End If
        End If

        Dim LTS_850 As Boolean = False
        Dim LTS_1300 As Boolean = False
        Dim LTS_1310 As Boolean = False
        Dim LTS_1490 As Boolean = False
        Dim LTS_1550 As Boolean = False
        Dim LTS_1625 As Boolean = False

        DataGridView1.SuspendLayout()

        ' Clearing the rows and adding one leaves exactly one data row for this file, with column
        ' 6 hidden.
        DataGridView1.Rows.Clear()
        DataGridView1.Columns(6).Visible = False

        'added to add a row
        DataGridView1.Rows.Add()
        DataGridView1.Rows(DataGridView1.Rows.Count - 1).Visible = True
        DataGridView1.Rows(DataGridView1.Rows.Count - 1).HeaderCell.Value = "1"
        ' Cur picks the block in file order (Rel, Pwr, Orl, Aux). Its channel field decides which
        ' grid column the readings go to.
        For Cur As Integer = 1 To 4
            LTS_ChanText = Cur.ToString
            If Cur = 1 Then
                LTS_Chan = LTS_RelChannel
                ' Readings are stored in hundredths, so -520 becomes -5.20.
                LTS_Abs = LTS_RelReference / 100
                LTS_Rel = LTS_RelStatus / 100
                LTS_use = LTS_RelEnableRef
            ElseIf Cur = 2 Then
                LTS_Chan = LTS_PwrChannel
                LTS_Abs = LTS_PwrReference / 100
                LTS_Rel = LTS_PwrStatus / 100
                LTS_use = LTS_PwrEnableRef
            ElseIf Cur = 3 Then
                LTS_Chan = LTS_OrlChannel
                LTS_Abs = LTS_OrlReference / 100
                LTS_Rel = LTS_OrlStatus / 100
                LTS_use = LTS_OrlEnableRef
            Else
                LTS_Chan = LTS_AuxChannel
                LTS_Abs = LTS_AuxReference / 100
                LTS_Rel = LTS_AuxStatus / 100
                LTS_use = LTS_AuxEnableRef
            End If

            ' The dBm value is kept before any watt conversion, because the sentinel test and the
            ' loss subtraction both need dB values.
            Dim LTS_AbsDBm As Double = LTS_Abs
            If LTS_ADBI Then
                If LTS_Abs < -40 Then
                    LTS_WriteUnits = "nW"
                    LTS_ReadUnits = "nW"
                ElseIf LTS_Abs < -20 Then
                    LTS_WriteUnits = "uW"
                    LTS_ReadUnits = "uW"
                Else
                    LTS_WriteUnits = "mW"
                    LTS_ReadUnits = "mW"
                End If
                ' The unit chosen just above and dBmToWatt's scaling use the same -40 and -20
                ' thresholds, so the number and its label agree.
                LTS_Abs = dBmToWatt(LTS_Abs)
            End If

            ' Only these six wavelengths have columns. A block with any other channel value is
            ' skipped and leaves no cell.
            If LTS_Chan = 850 Then
                LTS_850 = True
                LTS_ChanText = "c850"
            ElseIf LTS_Chan = 1300 Then
                LTS_1300 = True
                LTS_ChanText = "c1300"
            ElseIf LTS_Chan = 1310 Then
                LTS_1310 = True
                LTS_ChanText = "c1310"
            ElseIf LTS_Chan = 1490 Then
                LTS_1490 = True
                LTS_ChanText = "c1490"
            ElseIf LTS_Chan = 1550 Then
                LTS_1550 = True
                LTS_ChanText = "c1550"
            ElseIf LTS_Chan = 1625 Then
                LTS_1625 = True
                LTS_ChanText = "c1625"
            Else
                Continue For
            End If

            ' The raw Int16 value -32768 divided by 100 gives -327.68. A reading equal to ±327.68
            ' is shown as dashes in both texts.
            If LTS_AbsDBm = -327.68 Or LTS_AbsDBm = 327.68 Then
                LTS_AbsText = "-----------------"
                LTS_RelText = "-----------------"
            Else
                If LTS_Abs >= 0 Then
                    ' The "00.00" format keeps at least two integer digits, so 3.5 becomes
                    ' "+03.50" and -5.2 becomes "-05.20".
                    LTS_AbsText = "+" & Format(LTS_Abs, "00.00").ToString & LTS_WriteUnits
                Else
                    LTS_AbsText = Format(LTS_Abs, "00.00").ToString & LTS_WriteUnits
                End If

                ' The loss text is "N/A" when its enable flag is off or the second reading is a
                ' sentinel. LTS_SetView_dBm relies on that text to leave such cells alone.
                If LTS_use = False Or LTS_Rel = -327.68 Or LTS_Rel = 327.68 Then
                    LTS_RelText = "N/A"
                Else
                    ' Loss is the first reading minus the second, both in dBm. For example, -5.20
                    ' minus -3.00 gives "-02.20 dB".
                    If (LTS_AbsDBm - LTS_Rel) >= 0 Then
                        LTS_RelText = "+" & Format(LTS_AbsDBm - LTS_Rel, "00.00").ToString & " dB"
                    Else
                        LTS_RelText = Format(LTS_AbsDBm - LTS_Rel, "00.00").ToString & " dB"
                    End If
                End If
            End If
            ' Cells are addressed by column name ("c850" and so on). The power text goes in Value
            ' and the loss text in Tag, so the grid starts in power view.
            DataGridView1.Rows(DataGridView1.Rows.Count - 1).Cells(LTS_ChanText).Value = LTS_AbsText
            DataGridView1.Rows(DataGridView1.Rows.Count - 1).Cells(LTS_ChanText).Tag = LTS_RelText
        Next
        ' Each wavelength's button is checked only if a block carried that channel, and it is
        ' cleared otherwise.
        If LTS_850 = True Then
            TSB_LTS_chk850.CheckState = CheckState.Checked
        Else
            TSB_LTS_chk850.CheckState = CheckState.Unchecked
        End If
        If LTS_1300 = True Then
            TSB_LTS_chk1300.CheckState = CheckState.Checked
        Else
            TSB_LTS_chk1300.CheckState = CheckState.Unchecked
        End If
        If LTS_1310 = True Then
            TSB_LTS_chk1310.CheckState = CheckState.Checked
        Else
            TSB_LTS_chk1310.CheckState = CheckState.Unchecked
        End If
        If LTS_1490 = True Then
            TSB_LTS_chk1490.CheckState = CheckState.Checked
        Else
            TSB_LTS_chk1490.CheckState = CheckState.Unchecked
        End If
        If LTS_1550 = True Then
            TSB_LTS_chk1550.CheckState = CheckState.Checked
        Else
            TSB_LTS_chk1550.CheckState = CheckState.Unchecked
        End If
        If LTS_1625 = True Then
            TSB_LTS_chk1625.CheckState = CheckState.Checked
        Else
            TSB_LTS_chk1625.CheckState = CheckState.Unchecked
        End If
        DataGridView1.ResumeLayout()
        Finally
        ' The reader is closed even when a read past the end of a short file throws.
        br.Close()
        End Try
    End Sub

End Class
