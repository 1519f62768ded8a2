' Converts raw byte buffers from two kinds of instrument into a line-based text format, where each
' field sits between an opening tag such as [Wavelength] and its closing [/Wavelength], and
' manages the file tree in TreeView1. Both converters read big-endian 16-bit words and single-byte
' codes at fixed offsets, turn the codes into labels, write the fields in a fixed order and close
' the writer at the end. The tree helpers share one convention: a node's Name holds its full path,
' which DeleteNode uses to find files on disk and to match nodes against LoadedTraces.
' TreeViewNodesAddIndirect sets up that convention, UpdateFileList resets the roots, and
' DeleteNode saves changes through SaveTreeView.
Option Explicit On
Imports System.Security.Cryptography
Imports System.Xml
Imports CodersLab.Windows.Controls
Imports Ionic
Imports ZedGraph
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private ItemList As ArrayList
#Region "General Procedures"
    ''' <summary>
    ''' Reads the OVXA layout. Trace words start at byte 8, and the settings block sits a fixed
    ''' distance back from FileSize, so FileSize must be the count of valid bytes in FileData, not
    ''' just its capacity.
    ''' </summary>
    Public Sub SaveOTDRFileFromOVXAInstrumentFile(ByVal NewFilePath As String, ByVal FileData() As Byte, ByVal FileSize As Integer)
        ' An existing file is never overwritten; GetUniqueFilePath supplies another name before
        ' the writer opens it.
        If My.Computer.FileSystem.FileExists(NewFilePath) Then
            NewFilePath = GetUniqueFilePath(NewFilePath)
        End If
        Dim Avgs As Integer
        Dim CurrentAvg As Integer
        Dim ZeroOffset As Integer
        Dim NewFile As New IO.StreamWriter(NewFilePath, False) With {.NewLine = vbCrLf}
        Dim Name As String
        Dim NameArray(15) As Char
        ' The settings offsets below are relative to this pointer, which is 0x420 (1056) bytes
        ' before the end of the data; for example, FileSize 5000 puts it at 3944.
        Dim FilePtr As Integer = FileSize - &H420
        Dim Wavelength As Integer
        Dim IndexOfRefr As Integer
        Dim PulseWidth As String = ""
        Dim Range As String = ""
        Dim resolution As String = ""
        ' Bytes 4 to 7 form a big-endian 32-bit count, built by shifting in one byte at a time;
        ' bytes 00 00 03 E8 give 1000.
        Dim DataLength As Integer = FileData(4)
        DataLength <<= 8
        DataLength = DataLength Or FileData(5)
        DataLength <<= 8
        DataLength = DataLength Or FileData(6)
        DataLength <<= 8
        DataLength = DataLength Or FileData(7)

        Dim CurrentDateTime As DateTime
        Dim Value As Integer
        Dim Minute, Hour, Month, Day, Year As Integer
        Dim i As Integer
        Dim Note As String
        Dim NoteArray(99) As Char
        NewFile.WriteLine("[OVXA Trace File]")

        ' The name is at most 16 bytes and ends at the first zero byte. Shrinking the array there
        ' keeps trailing nulls out of the string, and a zero in the first byte leaves an empty
        ' name.
        For i = 0 To 15
            If FileData(FilePtr + i) = 0 Then
                Array.Resize(NameArray, i)
                Exit For
            End If
            NameArray(i) = ChrW(FileData(FilePtr + i))
        Next i
        Name = New String(NameArray)
        Name = Name.Trim()
        NewFile.WriteLine("[Name]")
        NewFile.WriteLine(Name)
        NewFile.WriteLine("[/Name]")

        ' Two-byte fields are big-endian: the high byte is shifted left 8 and then ORed with the
        ' low byte, so 0x05 0x1E yields 1310.
        Wavelength = FileData(FilePtr + 17)
        Wavelength <<= 8
        Wavelength = Wavelength Or FileData(FilePtr + 18)
        NewFile.WriteLine("[Wavelength]")
        NewFile.WriteLine(Wavelength)
        NewFile.WriteLine("[/Wavelength]")

        IndexOfRefr = FileData(FilePtr + 19)
        IndexOfRefr <<= 8
        IndexOfRefr = IndexOfRefr Or FileData(FilePtr + 20)
        NewFile.WriteLine("[IOR]")
        NewFile.WriteLine(IndexOfRefr)
        NewFile.WriteLine("[/IOR]")

        ' Codes 0 to 8 map to the labels below; any other code leaves PulseWidth empty, and an
        ' empty line is written.
        Value = FileData(FilePtr + 21)
        If Value = 0 Then
            PulseWidth = "5ns"
        End If
        If Value = 1 Then
            PulseWidth = "10ns"
        End If
        If Value = 2 Then
            PulseWidth = "30ns"
        End If
        If Value = 3 Then
            PulseWidth = "100ns"
        End If
        If Value = 4 Then
            PulseWidth = "300ns"
        End If
        If Value = 5 Then
            PulseWidth = "1000ns"
        End If
        If Value = 6 Then
            PulseWidth = "3000ns"
        End If
        If Value = 7 Then
            PulseWidth = "10000ns"
        End If
        If Value = 8 Then
            PulseWidth = "20000ns"
        End If
        NewFile.WriteLine("[PulseWidth]")
        NewFile.WriteLine(PulseWidth)
        NewFile.WriteLine("[/PulseWidth]")

        ' Codes 0 to 6 map to the labels in the order listed, so code 4 is 256km and code 5 is
        ' 128km; other codes write an empty line.
        Value = FileData(FilePtr + 22)
        If Value = 0 Then
            Range = "1km"
        End If
        If Value = 1 Then
            Range = "4km"
        End If
        If Value = 2 Then
            Range = "16km"
        End If
        If Value = 3 Then
            Range = "64km"
        End If
        If Value = 4 Then
            Range = "256km"
        End If
        If Value = 5 Then
            Range = "128km"
        End If
        If Value = 6 Then
            Range = "250m"
        End If
        NewFile.WriteLine("[Range]")
        NewFile.WriteLine(Range)
        NewFile.WriteLine("[/Range]")

        ' Only 0 and 1 are recognised; other values write an empty line.
        Value = FileData(FilePtr + 23)
        If Value = 0 Then
            resolution = "Low"
        End If
        If Value = 1 Then
            resolution = "High"
        End If
        NewFile.WriteLine("[Resolution]")
        NewFile.WriteLine(resolution)
        NewFile.WriteLine("[/Resolution]")

        Avgs = FileData(FilePtr + 24)
        Avgs <<= 8
        Avgs = Avgs Or FileData(FilePtr + 25)
        NewFile.WriteLine("[Averages]")
        NewFile.WriteLine(Avgs)
        NewFile.WriteLine("[/Averages]")

        CurrentAvg = FileData(FilePtr + 26)
        CurrentAvg <<= 8
        CurrentAvg = CurrentAvg Or FileData(FilePtr + 27)
        NewFile.WriteLine("[CurrentAverage]")
        NewFile.WriteLine(CurrentAvg)
        NewFile.WriteLine("[/CurrentAverage]")

        ' Bytes 28 and 29 of the block are skipped; the zero offset comes from bytes 30 and 31.
        ZeroOffset = FileData(FilePtr + 30)
        ZeroOffset <<= 8
        ZeroOffset = ZeroOffset Or FileData(FilePtr + 31)
        NewFile.WriteLine("[ZeroOffset]")
        NewFile.WriteLine(ZeroOffset)
        NewFile.WriteLine("[/ZeroOffset]")

        ' Date bytes are stored as minute, hour, year, month, day, whereas the OVX layout stores
        ' hour first.
        Minute = FileData(FilePtr + 32)
        Hour = FileData(FilePtr + 33)
        Year = FileData(FilePtr + 34)
        Month = FileData(FilePtr + 35)
        Day = FileData(FilePtr + 36)
        ' The string is built as month/day/year hour:minute, such as 3/15/24 14:5, and parsed with
        ' the invariant culture. Any combination that does not parse, for example a zero month,
        ' makes the timestamp fall back to the current local time instead of failing the save.
        Try
            CurrentDateTime = DateTime.Parse(Month.ToString & "/" & Day.ToString & "/" & Year.ToString & " " & Hour.ToString & ":" & Minute.ToString, System.Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            CurrentDateTime = Now
        End Try

        NewFile.WriteLine("[TimeStamp]")
        NewFile.WriteLine(CurrentDateTime)
        NewFile.WriteLine("[/TimeStamp]")

        NewFile.WriteLine("[TraceData]")
        ' The upper bound is inclusive, so DataLength + 1 words are written. Word i comes from
        ' bytes 2i+8 and 2i+9; for example, i = 0 reads bytes 8 and 9.
        For i = 0 To DataLength
            Value = FileData(i * 2 + 8)
            Value <<= 8
            Value = Value Or FileData(i * 2 + 9)
            NewFile.WriteLine(Value)
        Next i
        NewFile.WriteLine("[/TraceData]")

        ' The note is up to 100 bytes long, starts 100 bytes into the settings block and ends at
        ' the first 0xFF byte. Positions after that byte keep the array's default null characters.
        For i = 0 To 99
            If FileData(FilePtr + 100 + i) = &HFF Then
                NoteArray(i) = ChrW(0)
                Exit For
            End If
            NoteArray(i) = ChrW(FileData(FilePtr + 100 + i))
        Next i
        Note = New String(NoteArray)
        Note = Note.Trim()
        NewFile.WriteLine("[Header_Notes]")
        NewFile.WriteLine(Note)
        NewFile.WriteLine("[/Header_Notes]")
        NewFile.WriteLine("[/OVXA Trace File]")

        NewFile.Close()
    End Sub
    ''' <summary>
    ''' Reads the OVX layout, which has a fixed size: 4064 big-endian trace words, a 16-byte name at
    ''' 0x1FC0 and settings from 0x1FD0 onward. Unlike the OVXA path, an existing target file is
    ''' overwritten.
    ''' </summary>
    Public Sub SaveOTDRFileFromOVXInstrumentFile(ByVal NewFilePath As String, ByVal FileData() As Byte)
        Dim NXGNTrace As New NXGNTrace8k
        Dim NewFile As New IO.StreamWriter(NewFilePath, False) With {.NewLine = vbCrLf}
        Dim NameArray(15) As Byte
        Dim AsciiCodec As New System.Text.ASCIIEncoding
        Dim FiberId As String = "Error"
        Dim Name As String
        Dim CurrentDateTime As DateTime
        Dim TempW As UInt16
        Dim i, j As UInt16

        ' 4064 two-byte words fill bytes 0 to 0x1FBF, ending exactly where the name begins at
        ' 0x1FC0 (8128).
        For i = 0 To 4063
            TempW = FileData(i * 2)
            TempW <<= 8
            TempW = TempW Or FileData(i * 2 + 1)
            NXGNTrace.Data(i) = TempW
        Next i

        For i = 0 To 15
            NameArray(i) = FileData(i + &H1FC0)
        Next i
        ' All 16 bytes are decoded without stopping at a terminator, so any padding bytes end up
        ' in the written name.
        Name = AsciiCodec.GetString(NameArray)

        ' The fiber ID is the three characters after the first dot in the name; if there is no
        ' dot, it stays "Error".
        For i = 0 To 15
            If NameArray(i) = Asc(".") Then
                FiberId = ChrW(NameArray(i + 1)) & ChrW(NameArray(i + 2)) & ChrW(NameArray(i + 3))
                Exit For
            End If
        Next

        ' Two-byte settings are assembled high byte first, as in the OVXA path; adding the low
        ' byte after the shift gives the same result as ORing it.
        NXGNTrace.Laser = FileData(&H1FD0)
        NXGNTrace.Laser <<= 8
        NXGNTrace.Laser += FileData(&H1FD1)
        NXGNTrace.IOR = FileData(&H1FD2)
        NXGNTrace.IOR <<= 8
        NXGNTrace.IOR += FileData(&H1FD3)
        NXGNTrace.PulseWidth = FileData(&H1FD4)
        NXGNTrace.Range = FileData(&H1FD5)
        NXGNTrace.Averages = FileData(&H1FD6)
        NXGNTrace.Averages <<= 8
        NXGNTrace.Averages += FileData(&H1FD7)
        NXGNTrace.CurrentAverage = FileData(&H1FD8)
        NXGNTrace.CurrentAverage <<= 8
        NXGNTrace.CurrentAverage += FileData(&H1FD9)
        NXGNTrace.ZeroOffset = FileData(&H1FDA)
        NXGNTrace.ZeroOffset <<= 8
        NXGNTrace.ZeroOffset += FileData(&H1FDB)
        NXGNTrace.Hour = FileData(&H1FDC)
        NXGNTrace.Minute = FileData(&H1FDD)
        NXGNTrace.Month = FileData(&H1FDE)
        NXGNTrace.Day = FileData(&H1FDF)
        NXGNTrace.Year = FileData(&H1FE0)
        ' There is no fallback here, so a date that does not parse throws out of the method.
        CurrentDateTime = DateTime.Parse(NXGNTrace.Month.ToString & "/" & NXGNTrace.Day.ToString & "/" & NXGNTrace.Year.ToString & " " & NXGNTrace.Hour.ToString & ":" & NXGNTrace.Minute.ToString, System.Globalization.CultureInfo.InvariantCulture)

        ' Depending on the pulse-width and range codes, a tail of the trace ending at index 0xFDF
        ' (4063) is zeroed before writing. This is the last 32 points from 0xFC0, the last 8 from
        ' 0xFD8, the last 2 from 0xFDE or the last 386 from 0xE5E. Combinations not tested leave
        ' the data untouched.
        If NXGNTrace.PulseWidth = 0 And NXGNTrace.Range = 0 Then
            For j = &HFC0 To &HFDF
                NXGNTrace.Data(j) = 0
            Next j
        End If
        If (NXGNTrace.PulseWidth = 0 And NXGNTrace.Range = 1) Or (NXGNTrace.PulseWidth = 1 And NXGNTrace.Range = 0) Then
            For j = &HFD8 To &HFDF
                NXGNTrace.Data(j) = 0
            Next j
        End If
        If (NXGNTrace.PulseWidth = 1 And NXGNTrace.Range = 1) Or (NXGNTrace.PulseWidth = 2 And NXGNTrace.Range = 0) Then
            For j = &HFDE To &HFDF
                NXGNTrace.Data(j) = 0
            Next j
        End If
        If NXGNTrace.PulseWidth = 3 Or (NXGNTrace.PulseWidth = 2 And NXGNTrace.Range = 1) Then
            For j = &HE5E To &HFDF
                NXGNTrace.Data(j) = 0
            Next j
        End If

        NewFile.WriteLine("[TTI Trace File]")
        NewFile.WriteLine("[Name]")
        NewFile.WriteLine(Name)
        NewFile.WriteLine("[/Name]")
        NewFile.WriteLine("[Wavelength]")
        NewFile.WriteLine(CStr(NXGNTrace.Laser))
        NewFile.WriteLine("[/Wavelength]")
        NewFile.WriteLine("[IOR]")
        NewFile.WriteLine(CStr(NXGNTrace.IOR))
        NewFile.WriteLine("[/IOR]")

        ' Codes outside 0 to 3 write "Unknown".
        Dim pw As String = "Unknown"
        Select Case NXGNTrace.PulseWidth
            Case 0
                pw = "Short"
            Case 1
                pw = "Medium"
            Case 2
                pw = "Long"
            Case 3
                pw = "Extended"
        End Select
        NewFile.WriteLine("[PulseWidth]")
        NewFile.WriteLine(pw)
        NewFile.WriteLine("[/PulseWidth]")
        NewFile.WriteLine("[Range]")
        ' Only code 0 is written as Short; every other range code is written as Long.
        If NXGNTrace.Range = 0 Then
            NewFile.WriteLine("Short")
        Else
            NewFile.WriteLine("Long")
        End If
        NewFile.WriteLine("[/Range]")

        NewFile.WriteLine("[Averages]")
        NewFile.WriteLine(CStr(NXGNTrace.Averages))
        NewFile.WriteLine("[/Averages]")
        NewFile.WriteLine("[CurrentAverage]")
        NewFile.WriteLine(CStr(NXGNTrace.CurrentAverage))
        NewFile.WriteLine("[/CurrentAverage]")
        NewFile.WriteLine("[ZeroOffset]")
        NewFile.WriteLine(CStr(NXGNTrace.ZeroOffset))
        NewFile.WriteLine("[/ZeroOffset]")
        NewFile.WriteLine("[TimeStamp]")
        NewFile.WriteLine(CurrentDateTime)
        NewFile.WriteLine("[/TimeStamp]")

        NewFile.WriteLine("[TraceData]")
        For i = 0 To 4063
            NewFile.WriteLine(NXGNTrace.Data(i))
        Next i
        NewFile.WriteLine("[/TraceData]")

        NewFile.WriteLine("[Header_FiberID]")
        NewFile.WriteLine(FiberId)
        NewFile.WriteLine("[/Header_FiberID]")

        NewFile.Close()

    End Sub
    ''' <summary>
    ''' Rebuilds the tree with three roots that all use My.Settings.FileDirectory as key and tooltip
    ''' and share image 10, then selects the first root.
    ''' </summary>
    Public Sub UpdateFileList()
        TreeView1.Nodes.Clear()
        TreeView1.Nodes.Add(My.Settings.FileDirectory, "OTDR Files", 10, 10)
        TreeView1.Nodes.Add(My.Settings.FileDirectory, "OSA Files", 10, 10)
        TreeView1.Nodes.Add(My.Settings.FileDirectory, "LTS Files", 10, 10)
        TreeView1.Nodes(0).ToolTipText = My.Settings.FileDirectory
        TreeView1.Nodes(1).ToolTipText = My.Settings.FileDirectory
        TreeView1.Nodes(2).ToolTipText = My.Settings.FileDirectory
        TreeView1.SelectedNodes.Add(TreeView1.Nodes(0))
    End Sub
    ''' <summary>
    ''' Evaluates 100,000,000 / ((BRR + 1) * 8) in floating point and rounds with CInt. For example,
    ''' BRR 53 gives 100000000 / 432 = 231481.48, returned as 231481.
    ''' </summary>
    Public Function BRRToBaudRate(ByVal BRR As Integer) As Integer
        Return CInt(100000000 / ((BRR + 1) * 8))
    End Function
    ''' <summary>
    ''' GetExtension returns the dot with the extension, so only extensions of exactly three
    ''' characters pass the length test. CompareStr ".TRC" accepts any three-digit extension, .TRC
    ''' or .SOR, and "###" accepts three digits only. Any other value must match the upper-cased
    ''' extension exactly, so it must itself be upper case with a leading dot. For example,
    ''' "trace.007" matches both ".TRC" and "###".
    ''' </summary>
    Public Function ExtensionEquals(ByVal FilePath As String, ByVal CompareStr As String) As Boolean
        Dim Extension As String = IO.Path.GetExtension(FilePath).ToUpper
        If Extension.Length <> 4 Then Return False
        If CompareStr = ".TRC" Then
            If Char.IsDigit(Extension.Chars(1)) And Char.IsDigit(Extension.Chars(2)) And Char.IsDigit(Extension.Chars(3)) Then
                Return True
            ElseIf String.Compare(Extension, ".TRC") = 0 Then
                Return True
            ElseIf String.Compare(Extension, ".SOR") = 0 Then
                Return True
            Else
                Return False
            End If
        ElseIf CompareStr = "###" Then
            If Char.IsDigit(Extension.Chars(1)) And Char.IsDigit(Extension.Chars(2)) And Char.IsDigit(Extension.Chars(3)) Then
                Return True
            Else
                Return False
            End If
        Else
            If String.Compare(Extension, CompareStr) = 0 Then
                Return True
            Else
                Return False
            End If
        End If
    End Function
    ''' <summary>
    ''' Sets every node below treeNode to nodeChecked, depth first, while treeNode itself is left
    ''' unchanged.
    ''' </summary>
    Public Sub CheckAllChildNodes(ByVal treeNode As TreeNode, ByVal nodeChecked As Boolean)
        Dim node As TreeNode
        For Each node In treeNode.Nodes
            node.Checked = nodeChecked
            If node.Nodes.Count > 0 Then
                ' If the current node has child nodes, call the CheckAllChildNodes method recursively.
                Me.CheckAllChildNodes(node, nodeChecked)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Deletes the files or folders behind the selected nodes, skipping any node whose Name equals
    ''' the first root's. Because UpdateFileList gives all three roots the same Name, no root is
    ''' deleted. The selection is cleared before any prompt, so cancelling still deselects
    ''' everything.
    ''' </summary>
    Public Sub DeleteNode()
        Dim NonMarked As New Collection
        Dim Node As TreeNode
        Dim Response As DialogResult
        Dim SelectedNode As String
        Dim CompatableTraceFound As Boolean = False
        If TreeView1.SelectedNodes.Count = 0 Then Exit Sub
        For Each Node In TreeView1.SelectedNodes
            If Node.Name = TreeView1.Nodes(0).Name Then Continue For
            NonMarked.Add(Node, Nothing, Nothing, Nothing)
        Next
        TreeView1.SelectedNodes.Clear()
        If NonMarked.Count = 0 Then Exit Sub
        ' With several nodes, linked scope and LTS entries are skipped, as is any node whose Name
        ' matches a loaded trace's node. Files go to the recycle bin, and each failure offers
        ' Abort, Retry or Ignore. Abort stops the remaining deletions, but the tree is still
        ' saved. Nodes are not removed from the tree in this branch.
        If NonMarked.Count > 1 Then
            Response = MessageBox.Show("Delete all selected files?", "Warning", MessageBoxButtons.YesNo)
            If Response = Windows.Forms.DialogResult.No Then Exit Sub
            For Each Node In NonMarked
                If Node.Text = "[Scope Image]" Then Continue For
                If Node.Text = "[LTS Data]" Then Continue For
                CompatableTraceFound = False
                For Each Trace As TraceFile In LoadedTraces
                    If Trace.Node.Name <> Node.Name Then
                        Continue For
                    Else
                        CompatableTraceFound = True
                        Exit For
                    End If
                Next
                If CompatableTraceFound Then Continue For
                If IO.File.Exists(Node.Name) Then
                    Do
                        Try
                            ' Files go to the recycle bin here, while directories are removed
                            ' permanently. FileIO.FileSystem, not My.Computer.FileSystem: Mono's
                            ' proxy of this overload deletes a directory instead of the file.
                            FileIO.FileSystem.DeleteFile(Node.Name, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
                            Exit Do
                        Catch ex As Exception
                            Dim DlgResult As DialogResult = MessageBox.Show(ex.Message, "Error", MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Error)
                            If DlgResult = Windows.Forms.DialogResult.Abort Then Exit For
                            If DlgResult = Windows.Forms.DialogResult.Retry Then Continue Do
                            Exit Do
                        End Try
                    Loop
                ElseIf IO.Directory.Exists(Node.Name) Then
                    Do
                        Try
                            My.Computer.FileSystem.DeleteDirectory(Node.Name, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
                            Exit Do
                        Catch ex As Exception
                            Dim DlgResult As DialogResult = MessageBox.Show(ex.Message, "Error", MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Error)
                            If DlgResult = Windows.Forms.DialogResult.Abort Then Exit For
                            If DlgResult = Windows.Forms.DialogResult.Retry Then Continue Do
                            Exit Do
                        End Try
                    Loop
                End If
            Next
            NonMarked.Clear()
            SaveTreeView("FileListSave.xml")
            Exit Sub
        End If
        ' Collection is 1-based, so index 1 is the single selected node. Linked scope images and
        ' LTS data are unlinked from the parent trace node rather than deleted from disk.
        If (NonMarked(1).Text = "[Scope Image]") Then
            Response = MessageBox.Show("Really remove linked scope image from this trace?", "Are you sure?", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If Response = Windows.Forms.DialogResult.No Then Exit Sub
            Call RemoveScopeLink(NonMarked(1).Parent.Name)
            ScopeImage.Image = My.Resources.ScopeMsg
            NonMarked(1).Remove()
        ElseIf (NonMarked(1).Text = "[LTS Data]") Then
            Response = MessageBox.Show("Really remove linked LTS data from this trace?", "Are you sure?", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If Response = Windows.Forms.DialogResult.No Then Exit Sub
            Call RemoveLTSDataLink(NonMarked(1).Parent.Name)
            NonMarked(1).Remove()
        Else
            ' Here a loaded trace is matched by its FilePath, and a match cancels the delete
            ' without any message.
            SelectedNode = NonMarked(1).Name
            For Each Trace As TraceFile In LoadedTraces
                If Trace.FilePath = SelectedNode Then Exit Sub
            Next
            ' Deletion in this branch is permanent and shows all dialogs. Anything that is not an
            ' existing file is treated as a directory, so a missing path reaches DeleteDirectory
            ' and its error is shown.
            If IO.File.Exists(SelectedNode) Then
                Try
                    FileIO.FileSystem.DeleteFile(SelectedNode, FileIO.UIOption.AllDialogs, FileIO.RecycleOption.DeletePermanently)
                Catch ex As Exception
                    MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            Else
                Try
                    My.Computer.FileSystem.DeleteDirectory(SelectedNode, FileIO.UIOption.AllDialogs, FileIO.RecycleOption.DeletePermanently)
                Catch ex As Exception
                    MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
            ' The node is removed and the tree saved after either outcome of the delete above.
            NonMarked(1).Remove()
            SaveTreeView("FileListSave.xml")
        End If
    End Sub
    ''' <summary>
    ''' Adds each checked leaf below Node to List, keyed by its Name. A checked node with children
    ''' is not added itself, but its leaves are still searched. A duplicate key makes Collection.Add
    ''' throw, and the empty Catch then ends the scan of that node's children while outer levels
    ''' continue.
    ''' </summary>
    Public Sub FindMarkedNodes(ByVal Node As TreeNode, ByRef List As Collection)
        Dim CurrentNode As TreeNode
        Try
            For Each CurrentNode In Node.Nodes
                If CurrentNode.Nodes.Count <> 0 Then
                    Call FindMarkedNodes(CurrentNode, List)
                ElseIf CurrentNode.Checked Then
                    List.Add(CurrentNode, CurrentNode.Name, Nothing, Nothing)
                End If
            Next CurrentNode
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Creates a node whose Name and tooltip are the path, so later lookups and deletions work from
    ''' the path. Existing files get IconIndex; anything else gets image 10, the same image the
    ''' roots use.
    ''' </summary>
    Public Function TreeViewNodesAddIndirect(ByVal ParentNode As TreeNode, ByVal path As String, ByVal name As String, ByVal IconIndex As Integer) As TreeNode
        Dim NewNode As TreeNode = New TreeNode()
        Dim index As Integer
        Dim Root As TreeNode = GetRootNode(ParentNode)

        NewNode.Name = path
        NewNode.ToolTipText = path
        NewNode.Text = name
        If IO.File.Exists(path) Then
            NewNode.ImageIndex = IconIndex
            NewNode.SelectedImageIndex = IconIndex
        Else
            NewNode.ImageIndex = 10
            NewNode.SelectedImageIndex = 10
        End If
        If ParentNode.Nodes.Count = 0 Then
            index = ParentNode.Nodes.Add(NewNode)
            Return ParentNode.Nodes(index)
        Else
            ' The new node is inserted before the first child for which IsInAlphaOrder(NewNode,
            ' child) is true and is otherwise appended. Either way, the node returned is the one
            ' now at that position.
            For i As Integer = 0 To ParentNode.Nodes.Count - 1
                If IsInAlphaOrder(NewNode, ParentNode.Nodes(i)) Then
                    ParentNode.Nodes.Insert(i, NewNode)
                    Return ParentNode.Nodes(i)
                End If
            Next
            index = ParentNode.Nodes.Add(NewNode)
            Return ParentNode.Nodes(index)
        End If
    End Function
#End Region

End Class
