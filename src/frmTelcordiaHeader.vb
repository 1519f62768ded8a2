' Displays and edits the text header fields of trace files in the Telcordia .sor block layout, and
' writes them back to one file or to many. Each text box is mirrored into the shared
' frmMain.Header object by a TextChanged handler, and SaveHeader copies from that object into a
' freshly loaded TelcordiaFile, not from the boxes. The nested TelcordiaFile reads the whole file
' and uses the map block to cut it into per-block byte arrays. It then parses the blocks it
' understands, and on Save it repacks them, rebuilds the map, refreshes a Cksum block and
' overwrites the file. A Load that gets past the map checks must come before Save on the same
' object.
Imports System.IO


Public Class frmTelcordiaHeader
    Public HeaderFile As String
  
    ''' <summary>
    ''' Fills the form only when a primary trace, its tree node and a node name all exist and the
    ''' name is an existing path; otherwise the boxes and frmMain.Header stay as they are.
    ''' </summary>
    Private Sub frmHeader_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
       
        If frmMain.PrimaryTrace Is Nothing Then Exit Sub
        If frmMain.PrimaryTrace.Node Is Nothing Then Exit Sub
        If frmMain.PrimaryTrace.Node.Name Is Nothing Then Exit Sub
        If Not File.Exists(frmMain.PrimaryTrace.Node.Name) Then Exit Sub

        LoadHeader(frmMain.PrimaryTrace.Node.Name)
    End Sub
    ''' <summary>
    ''' Reads the file into a new TelcordiaFile, copies seven GenParams strings into frmMain.Header,
    ''' then shows Header in the boxes. FiberType is not taken from the file, so its box shows
    ''' whatever Header already held. Each Text assignment fires the matching TextChanged handler,
    ''' which writes the same value back into Header.
    ''' </summary>
    Public Sub LoadHeader(ByVal FilePath As String)


        Dim ct As New TelcordiaFile(FilePath)
        ct.Load()


        frmMain.Header.CableID = ct.GeneralParamsBlock.CableID
        frmMain.Header.FiberID = ct.GeneralParamsBlock.FiberID
        frmMain.Header.LocationFrom = ct.GeneralParamsBlock.OriginatingLocation
        frmMain.Header.LocationTo = ct.GeneralParamsBlock.TerminatingLocation
        frmMain.Header.CableType = ct.GeneralParamsBlock.CableCode
        frmMain.Header.OperatorName = ct.GeneralParamsBlock.Operator_
        frmMain.Header.Notes = ct.GeneralParamsBlock.Comment

        ' The date is taken only when its year is after 2013. If the TTI block is absent, or its
        ' parts make no valid date, DotNetDate keeps Date's default of year 1, so TestDate keeps
        ' its earlier value. For example, month 0 makes the Date constructor throw inside Parse,
        ' and DotNetDate is then set to Nothing.
        Try
            If ct.CustomBlock.DotNetDate.Year > 2013 Then
                frmMain.Header.TestDate = ct.CustomBlock.DotNetDate.ToString
            End If
        Catch ex As Exception

        End Try


        txtCableId.Text = frmMain.Header.CableID
        txtCableType.Text = frmMain.Header.CableType
        txtFiberID.Text = frmMain.Header.FiberID
        txtFiberType.Text = frmMain.Header.FiberType
        txtheadernotes.Text = frmMain.Header.Notes
        txtLocationFrom.Text = frmMain.Header.LocationFrom
        txtLocationTo.Text = frmMain.Header.LocationTo
        txtOperator.Text = frmMain.Header.OperatorName
        txtTestDate.Text = frmMain.Header.TestDate

        ct = Nothing
    End Sub
    ''' <summary>
    ''' Reloads the file from disk so that every block and every GenParams field not listed here
    ''' keeps its stored value, then overwrites seven strings from frmMain.Header and rewrites the
    ''' file. In a file with no GenParams block these values stay in memory only, because Save packs
    ''' and writes just the blocks whose Data is set.
    ''' </summary>
    Public Sub SaveHeader(ByVal FilePath As String)

        Dim ct As New TelcordiaFile(FilePath)
        ct.Load()

        ct.GeneralParamsBlock.CableID = frmMain.Header.CableID
        ct.GeneralParamsBlock.FiberID = frmMain.Header.FiberID
        ct.GeneralParamsBlock.OriginatingLocation = frmMain.Header.LocationFrom
        ct.GeneralParamsBlock.TerminatingLocation = frmMain.Header.LocationTo
        ct.GeneralParamsBlock.CableCode = frmMain.Header.CableType
        ct.GeneralParamsBlock.Operator_ = frmMain.Header.OperatorName
        ct.GeneralParamsBlock.Comment = frmMain.Header.Notes

        ' Save rewrites the whole file in place, and any exception from a Pack or from the file
        ' write reaches the caller.
        ct.Save()
        ct = Nothing
    End Sub
   
    Private Sub btnSaveChanges_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveChanges.Click

        ' The trace may be unloaded, or its file gone, since the form opened (Load then leaves
        ' the form empty), so both are checked here as in frmOTDRHeader.
        If frmMain.PrimaryTrace IsNot Nothing AndAlso frmMain.PrimaryTrace.Node IsNot Nothing Then
            If File.Exists(frmMain.PrimaryTrace.Node.Name) Then
                SaveHeader(frmMain.PrimaryTrace.Node.Name)
            Else
                MessageBox.Show("Could not read header data, the file could not be found: " & frmMain.PrimaryTrace.Node.Name, "Error", MessageBoxButtons.OK)
            End If
        End If
        ' The form closes whether or not a save happened, so a missing trace or node closes it
        ' without a message.
        Me.Close()

    End Sub
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click

        Me.Close()

    End Sub

    ''' <summary>
    ''' After confirmation, saves the current header into every existing .sor file among the primary
    ''' node's siblings, the primary file included.
    ''' </summary>
    Private Sub btnApplyToDirectory_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnApplyToDirectory.Click

        If MessageBox.Show("Are you sure you want to apply this header info to all files in the same directory?", "Confirm Mass Header Change", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = Windows.Forms.DialogResult.No Then
            Return
        End If

        Try
            ' A Nothing PrimaryTrace throws here, and the Catch shows the message before the form
            ' closes.
            Dim TempNode As TreeNode = frmMain.PrimaryTrace.Node

            ' A node without a parent is at top level, so its siblings are the tree's root nodes.
            If TempNode.Parent Is Nothing Then
                For Each node As TreeNode In frmMain.TreeView1.Nodes
                    ' Node names serve as file paths. ToUpper makes the extension test ignore
                    ' case, so .sor, .SOR and .Sor all match.
                    If File.Exists(node.Name) And node.Name.ToUpper.EndsWith(".SOR") Then
                        SaveHeader(node.Name)
                    End If

                Next
                ' Exit Try skips the sibling loop below and continues after End Try, where the
                ' form closes.
                Exit Try
            End If

            ' Files are saved one at a time. If one throws, the loop stops: files already saved
            ' keep the new header and the rest keep their old one.
            For Each node As TreeNode In TempNode.Parent.Nodes
                If File.Exists(node.Name) And node.Name.ToUpper.EndsWith(".SOR") Then
                    SaveHeader(node.Name)
                End If

            Next

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK)
        End Try

        Me.Close()


    End Sub
    ''' <summary>
    ''' Gathers the selected nodes, plus whatever frmMain.FindMarkedNodes adds for each of them,
    ''' into xxx, and only then saves the header into each collected existing .sor file.
    ''' </summary>
    Private Sub btnApplyToChecked_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnApplyToChecked.Click
        Dim xxx As New Collection

        If MessageBox.Show("Are you sure you want to apply this header info to all selected files?", "Confirm Mass Header Change", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = Windows.Forms.DialogResult.No Then
            Return
        End If

        Try
            For Each checkedNode As TreeNode In frmMain.TreeView1.SelectedNodes

                ' The node name is the collection key. A name that is already present makes Add
                ' throw, the Catch below shows its message, and then no file is saved.
                xxx.Add(checkedNode, checkedNode.Name)
                frmMain.FindMarkedNodes(checkedNode, xxx)
            Next

            ' Nodes whose names are not existing .sor files are passed over, so folder nodes and
            ' files of the OTDR header form in the collection are harmless.
            For Each node As TreeNode In xxx
                If File.Exists(node.Name) And node.Name.ToUpper.EndsWith(".SOR") Then
                    SaveHeader(node.Name)
                End If
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK)
        End Try

        Me.Close()


    End Sub
    ''' <summary>
    ''' Each TextChanged handler copies its box into the matching frmMain.Header field as the user
    ''' types, so Header holds the edited values that SaveHeader reads. TestDate, like FiberType,
    ''' goes only to Header, because SaveHeader writes neither into the file.
    ''' </summary>
    Private Sub txtTestDate_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtTestDate.TextChanged
        frmMain.Header.TestDate = txtTestDate.Text
    End Sub
    Private Sub txtOperator_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtOperator.TextChanged
        frmMain.Header.OperatorName = txtOperator.Text
    End Sub
    Private Sub txtCableId_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtCableId.TextChanged
        frmMain.Header.CableID = txtCableId.Text
    End Sub
    Private Sub txtFiberID_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtFiberID.TextChanged
        frmMain.Header.FiberID = txtFiberID.Text
    End Sub
    ''' <summary>
    ''' FiberType is kept in Header, but neither LoadHeader nor SaveHeader moves it between Header
    ''' and the file.
    ''' </summary>
    Private Sub txtFiberType_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtFiberType.TextChanged
        frmMain.Header.FiberType = txtFiberType.Text
    End Sub
    Private Sub txtCableType_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtCableType.TextChanged
        frmMain.Header.CableType = txtCableType.Text
    End Sub
    Private Sub txtLocationFrom_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtLocationFrom.TextChanged
        frmMain.Header.LocationFrom = txtLocationFrom.Text
    End Sub
    Private Sub txtLocationTo_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtLocationTo.TextChanged
        frmMain.Header.LocationTo = txtLocationTo.Text
    End Sub
    Private Sub txtheadernotes_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtheadernotes.TextChanged
        frmMain.Header.Notes = txtheadernotes.Text
    End Sub


    ''' <summary>
    ''' Holds a whole .sor file as bytes plus one object per block kind. Each block object owns its
    ''' own byte copy in Data, which is Nothing when the file has no such block. Load fills Data,
    ''' MapBlock.Parse splits it into those copies, and each block's Parse decodes its own copy;
    ''' Save runs the reverse.
    ''' </summary>
    Public Class TelcordiaFile
        Public FilePath As String
        ''' <summary>
        ''' Holds the whole file as read, and is replaced by the rebuilt file in Save.
        ''' MapBlock.Parse copies block bytes out of it, so it must be loaded before the map is
        ''' parsed.
        ''' </summary>
        Public Data As Byte()

        ''' <summary>
        ''' MapBlock receives Me so that its Parse can read the file bytes and fill the sibling
        ''' block objects.
        ''' </summary>
        Public MapBlock As New TelcordiaMapBlock(Me)
        Public GeneralParamsBlock As New TelcordiaGeneralParamsBlock
        Public SupplierParamsBlock As New TelcordiaSupplierParamsBlock
        Public FixedParamsBlock As New TelcordiaFixedParamsBlock
        Public KeyEventsBlock As New TelcordiaKeyEventsBlock
        Public LinkParamsBlock As New TelcordiaLinkParamsBlock
        Public DataPointsBlock As New TelcordiaDataPointsBlock
        Public CustomBlock As New TelcordiaCustomBlock
        Public Custom2Block As New TelcordiaCustom2Block
        ' Blocks that MapBlock.Parse names no field for (another maker's, Cksum), in file order:
        ' name, revision and bytes. Save writes them back after the others.
        Public OtherBlocks As New List(Of Tuple(Of String, UInt16, Byte()))

        Public Sub New(ByVal Path As String)
            FilePath = Path
        End Sub

        ''' <summary>
        ''' Reads all bytes, checks that the first string is "Map", takes the map length from bytes
        ''' 6 to 9, copies that many bytes into MapBlock.Data, then parses the map and each block it
        ''' filled. On a wrong first string, a file under 12 bytes, or a map length outside 12 to
        ''' the file length, it returns with every block's Data still Nothing, and a later Save then
        ''' throws in MapBlock.Pack.
        ''' </summary>
        Public Sub Load()

            Dim fs As New FileStream(FilePath, FileMode.Open, FileAccess.Read)
            ' ReDim Preserve on a Nothing array simply allocates it, and the bound is length - 1
            ' because VB array bounds are inclusive. A zero-length file gives an empty array, and
            ' the string read below then throws.
            ReDim Preserve Data(fs.Length - 1)
            fs.Read(Data, 0, fs.Length)
            fs.Close()

            'Verify this is the right format
            Dim s As String
            ' A literal index passed ByRef becomes a temporary, so the read starts at 0 and the
            ' helper's advance is thrown away.
            s = Parse_ReadString(Data, 0) 'should equal "Map"
            If s <> "Map" Then
                Exit Sub
            End If

            'Now load the map block which tells us where our data is stored within the file
            If Data.Length < 12 Then
                Exit Sub
            End If
            Dim MapLength As Integer
            ' This is a little-endian Int32 at offset 6, straight after "Map", its 0 and the
            ' 2-byte revision.
            MapLength = Parse_ReadInt32(Data, 6)
            ' These bounds keep the Array.Copy below inside the file bytes.
            If MapLength < 12 OrElse MapLength > Data.Length Then
                Exit Sub
            End If
            ReDim Preserve MapBlock.Data(MapLength - 1)
            Array.Copy(Data, 0, MapBlock.Data, 0, MapLength)
            MapBlock.Parse()

            ' A block is parsed only if the map gave it bytes. Blocks whose Parse is empty keep
            ' their raw Data, and Save writes it back.
            If Not GeneralParamsBlock.Data Is Nothing Then GeneralParamsBlock.Parse()
            If Not SupplierParamsBlock.Data Is Nothing Then SupplierParamsBlock.Parse()
            If Not FixedParamsBlock.Data Is Nothing Then FixedParamsBlock.Parse()
            If Not KeyEventsBlock.Data Is Nothing Then KeyEventsBlock.Parse()
            If Not LinkParamsBlock.Data Is Nothing Then LinkParamsBlock.Parse()
            If Not DataPointsBlock.Data Is Nothing Then DataPointsBlock.Parse()
            If Not CustomBlock.Data Is Nothing Then CustomBlock.Parse()
            If Not Custom2Block.Data Is Nothing Then Custom2Block.Parse()

        End Sub

        ''' <summary>
        ''' Packs every present block so that its Data holds the new bytes, then packs the map,
        ''' because its entries carry those lengths. It sums all lengths and lays the blocks out map
        ''' first, then in a fixed order ending with OtherBlocks. Last it refreshes the Cksum CRC
        ''' and overwrites the file. The written order follows this sequence rather than the order
        ''' read, and MapBlock.Pack lists entries in the same sequence, so a later Parse finds each
        ''' block at its running offset.
        ''' </summary>
        Public Sub Save()

            Dim NewTotalLength As Integer = 0
            Dim i As Integer = 0

            'When we save the map block happens last.  First we write all other blocks,
            'also updating the appropriate .Data variables and lengths
            If Not GeneralParamsBlock.Data Is Nothing Then GeneralParamsBlock.Pack()
            If Not SupplierParamsBlock.Data Is Nothing Then SupplierParamsBlock.Pack()
            If Not FixedParamsBlock.Data Is Nothing Then FixedParamsBlock.Pack()
            If Not KeyEventsBlock.Data Is Nothing Then KeyEventsBlock.Pack()
            If Not LinkParamsBlock.Data Is Nothing Then LinkParamsBlock.Pack()
            If Not DataPointsBlock.Data Is Nothing Then DataPointsBlock.Pack()
            If Not CustomBlock.Data Is Nothing Then CustomBlock.Pack()
            If Not Custom2Block.Data Is Nothing Then Custom2Block.Pack()

            'Then we write the map block last, which means the length of the final 
            'file will now be known.
            MapBlock.Pack()

            'So at this point we should know the total length of all blocks combined.  Use
            'this length to recreate the output byte array.
            NewTotalLength += MapBlock.Data.Length
            If Not GeneralParamsBlock.Data Is Nothing Then NewTotalLength += GeneralParamsBlock.Data.Length
            If Not SupplierParamsBlock.Data Is Nothing Then NewTotalLength += SupplierParamsBlock.Data.Length
            If Not FixedParamsBlock.Data Is Nothing Then NewTotalLength += FixedParamsBlock.Data.Length
            If Not KeyEventsBlock.Data Is Nothing Then NewTotalLength += KeyEventsBlock.Data.Length
            If Not LinkParamsBlock.Data Is Nothing Then NewTotalLength += LinkParamsBlock.Data.Length
            If Not DataPointsBlock.Data Is Nothing Then NewTotalLength += DataPointsBlock.Data.Length
            If Not CustomBlock.Data Is Nothing Then NewTotalLength += CustomBlock.Data.Length
            If Not Custom2Block.Data Is Nothing Then NewTotalLength += Custom2Block.Data.Length
            For Each b In OtherBlocks
                NewTotalLength += b.Item3.Length
            Next

            ' Data is zeroed and then resized. NewTotalLength equals the sum of the copies below,
            ' so they overwrite every byte.
            Array.Clear(Data, 0, Data.Length)
            ReDim Preserve Data(NewTotalLength - 1)

            ' i is the write offset, and each block follows the previous one in the same order as
            ' the map entries.
            Array.Copy(MapBlock.Data, 0, Data, i, MapBlock.Data.Length)
            i += MapBlock.Data.Length
            If Not GeneralParamsBlock.Data Is Nothing Then
                Array.Copy(GeneralParamsBlock.Data, 0, Data, i, GeneralParamsBlock.Data.Length)
                i += GeneralParamsBlock.Data.Length
            End If
            If Not SupplierParamsBlock.Data Is Nothing Then
                Array.Copy(SupplierParamsBlock.Data, 0, Data, i, SupplierParamsBlock.Data.Length)
                i += SupplierParamsBlock.Data.Length
            End If
            If Not FixedParamsBlock.Data Is Nothing Then
                Array.Copy(FixedParamsBlock.Data, 0, Data, i, FixedParamsBlock.Data.Length)
                i += FixedParamsBlock.Data.Length
            End If
            If Not KeyEventsBlock.Data Is Nothing Then
                Array.Copy(KeyEventsBlock.Data, 0, Data, i, KeyEventsBlock.Data.Length)
                i += KeyEventsBlock.Data.Length
            End If
            If Not LinkParamsBlock.Data Is Nothing Then
                Array.Copy(LinkParamsBlock.Data, 0, Data, i, LinkParamsBlock.Data.Length)
                i += LinkParamsBlock.Data.Length
            End If
            If Not DataPointsBlock.Data Is Nothing Then
                Array.Copy(DataPointsBlock.Data, 0, Data, i, DataPointsBlock.Data.Length)
                i += DataPointsBlock.Data.Length
            End If
            If Not CustomBlock.Data Is Nothing Then
                Array.Copy(CustomBlock.Data, 0, Data, i, CustomBlock.Data.Length)
                i += CustomBlock.Data.Length
            End If
            If Not Custom2Block.Data Is Nothing Then
                Array.Copy(Custom2Block.Data, 0, Data, i, Custom2Block.Data.Length)
                i += Custom2Block.Data.Length
            End If
            For Each b In OtherBlocks
                Array.Copy(b.Item3, 0, Data, i, b.Item3.Length)
                i += b.Item3.Length
                ' The Cksum block ends in the CRC-16 (CCITT, start FFFF) of every byte before it,
                ' which the blocks rewritten above change.
                If b.Item1 = "Cksum" AndAlso b.Item3.Length >= 2 Then
                    Dim Crc As Integer = &HFFFF
                    ' k stops at i - 3, the byte just before the two CRC bytes. Each byte enters
                    ' the high half, is shifted out bit by bit with the 1021 polynomial, and is
                    ' masked back to 16 bits.
                    For k As Integer = 0 To i - 3
                        Crc = Crc Xor (CInt(Data(k)) << 8)
                        For Bit As Integer = 1 To 8
                            Crc = If((Crc And &H8000) <> 0, (Crc << 1) Xor &H1021, Crc << 1) And &HFFFF
                        Next
                    Next
                    ' The CRC is stored low byte first. Blocks listed after Cksum in OtherBlocks
                    ' are not yet copied at this point, so they are not covered.
                    Data(i - 2) = Crc And 255
                    Data(i - 1) = Crc >> 8
                End If
            Next

            ' FileMode.Create truncates an existing file, so the new length replaces the old one
            ' even when it is shorter.
            Dim fs As New FileStream(FilePath, FileMode.Create, FileAccess.Write)
            fs.Write(Data, 0, Data.Length)
            fs.Close()

        End Sub

        ''' <summary>
        ''' Scans all events and returns the last one whose second code character is E in either
        ''' case, or whose first code character is 0 or 1 with reflectance 0; it returns Nothing
        ''' when none match. VB's And binds tighter than Or, so the reflectance test applies only to
        ''' the first-character case. For example, "0F…" with reflectance 0 followed by "1E…" with
        ''' reflectance -40 both match, and the second is returned. Events must have been parsed, or
        ''' Length throws.
        ''' </summary>
        Public Function GetLinkEvent() As TelcordiaKeyEventsBlock.TelcordiaKeyEvent
            Dim TheEvent As TelcordiaKeyEventsBlock.TelcordiaKeyEvent = Nothing

            For i As Integer = 0 To KeyEventsBlock.Events.Length - 1
                If Char.ToUpper(KeyEventsBlock.Events(i).EventCode(1)) = "E" Or _
                (KeyEventsBlock.Events(i).EventCode(0) = "1" Or KeyEventsBlock.Events(i).EventCode(0) = "0") _
                 And KeyEventsBlock.Events(i).EventReflectance = 0 Then
                    TheEvent = KeyEventsBlock.Events(i)
                End If
            Next

            Return TheEvent
        End Function

        ''' <summary>
        ''' Reads bytes up to a 0 byte, turning each byte into the character with that code, so
        ''' 0..255 map to U+0000..U+00FF. Index ends just past the terminator. If no 0 byte appears
        ''' before the array ends, Data(Index) throws.
        ''' </summary>
        Private Shared Function Parse_ReadString(ByRef Data As Byte(), ByRef Index As Integer) As String
            Dim s As String = ""
            Dim c As Char
            Do
                c = ChrW(Data(Index))
                Index += 1
                If c = ControlChars.NullChar Then
                    Exit Do
                End If
                s &= c
            Loop
            Return s
        End Function

        ''' <summary>
        ''' Reads one byte as one character, the inverse of Pack_WriteCharacter; no terminator is
        ''' expected.
        ''' </summary>
        Private Shared Function Parse_ReadCharacter(ByRef Data As Byte(), ByRef Index As Integer) As Char
            Dim c As Char
            c = ChrW(Data(Index))
            Index += 1
            Return c
        End Function

        ''' <summary>
        ''' Little-endian: the bytes 34 12 give &amp;H1234. VB shifts do not check overflow, so a
        ''' high byte above 127 wraps into a negative value; FE FF gives -2.
        ''' </summary>
        Private Shared Function Parse_ReadInt16(ByRef Data As Byte(), ByRef Index As Integer) As Int16
            Dim l As Int16
            l = Data(Index + 1)
            l = l << 8
            l = l Or Data(Index)
            Index += 2
            Return l
        End Function

        ''' <summary>
        ''' Uses the same byte order as Parse_ReadInt16 but reads the value unsigned, so FE FF gives
        ''' 65534.
        ''' </summary>
        Private Shared Function Parse_ReadUInt16(ByRef Data As Byte(), ByRef Index As Integer) As UInt16
            Dim l As UInt16
            l = Data(Index + 1)
            l = l << 8
            l = l Or Data(Index)
            Index += 2
            Return l
        End Function

        ''' <summary>
        ''' Reads four bytes, lowest first, so 01 00 00 00 gives 1. Index advances by 4 for the next
        ''' field.
        ''' </summary>
        Private Shared Function Parse_ReadInt32(ByRef Data As Byte(), ByRef Index As Integer) As Int32
            Dim l As Int32
            l = Data(Index + 3)
            l = l << 8
            l = l Or Data(Index + 2)
            l = l << 8
            l = l Or Data(Index + 1)
            l = l << 8
            l = l Or Data(Index)
            Index += 4
            Return l
        End Function

        Private Shared Function Parse_ReadUInt32(ByRef Data As Byte(), ByRef Index As Integer) As UInt32
            Dim l As UInt32
            l = Data(Index + 3)
            l = l << 8
            l = l Or Data(Index + 2)
            l = l << 8
            l = l Or Data(Index + 1)
            l = l << 8
            l = l Or Data(Index)
            Index += 4
            Return l
        End Function

        ''' <summary>
        ''' Writes one byte per character plus a terminating 0. A character above 255, which
        ''' one byte cannot hold (U+0141 of a Polish name, say), is written as "?".
        ''' Buffer sizes elsewhere count Length + 1 per string on the same basis.
        ''' </summary>
        Private Shared Sub Pack_WriteString(ByVal s As String, ByRef Data As Byte(), ByRef Index As Integer)
            Dim i As Integer
            For i = 0 To s.Length - 1
                Data(Index) = Convert.ToByte(If(AscW(s(i)) > 255, "?"c, s(i)))
                Index += 1
            Next
            Data(Index) = 0
            Index += 1
        End Sub

        ''' <summary>
        ''' Convert.ToByte throws OverflowException for a character above 255, whereas
        ''' Pack_WriteString substitutes "?" for such characters.
        ''' </summary>
        Private Shared Sub Pack_WriteCharacter(ByVal c As Char, ByRef Data As Byte(), ByRef Index As Integer)
            Data(Index) = Convert.ToByte(c)
            Index += 1
        End Sub

        ''' <summary>
        ''' Writes the lowest byte first, mirroring Parse_ReadInt16. The shift keeps the sign and
        ''' And 255 keeps only one byte, so -2 is written as FE FF.
        ''' </summary>
        Private Shared Sub Pack_WriteInt16(ByVal val As Int16, ByRef Data As Byte(), ByRef Index As Integer)
            Data(Index) = Convert.ToByte((val) And 255)
            Index += 1
            Data(Index) = Convert.ToByte((val >> 8) And 255)
            Index += 1
        End Sub

        Private Shared Sub Pack_WriteUInt16(ByVal val As UInt16, ByRef Data As Byte(), ByRef Index As Integer)
            Data(Index) = Convert.ToByte((val) And 255)
            Index += 1
            Data(Index) = Convert.ToByte((val >> 8) And 255)
            Index += 1
        End Sub

        ''' <summary>
        ''' Writes four bytes, lowest first, the inverse of Parse_ReadInt32; negative values come
        ''' out in two's complement.
        ''' </summary>
        Private Shared Sub Pack_WriteInt32(ByVal val As Integer, ByRef Data As Byte(), ByRef Index As Integer)
            Data(Index) = Convert.ToByte((val) And 255)
            Index += 1
            Data(Index) = Convert.ToByte((val >> 8) And 255)
            Index += 1
            Data(Index) = Convert.ToByte((val >> 16) And 255)
            Index += 1
            Data(Index) = Convert.ToByte((val >> 24) And 255)
            Index += 1
        End Sub

        ''' <summary>
        ''' Writes the same four bytes as Pack_WriteInt32. The parameter is an Integer, so a UInt32
        ''' argument is converted at the call.
        ''' </summary>
        Private Shared Sub Pack_WriteUInt32(ByVal val As Integer, ByRef Data As Byte(), ByRef Index As Integer)
            Data(Index) = Convert.ToByte((val) And 255)
            Index += 1
            Data(Index) = Convert.ToByte((val >> 8) And 255)
            Index += 1
            Data(Index) = Convert.ToByte((val >> 16) And 255)
            Index += 1
            Data(Index) = Convert.ToByte((val >> 24) And 255)
            Index += 1
        End Sub

        ''' <summary>
        ''' Holds the map block. Parse reads its entries and copies each listed block out of the
        ''' parent's bytes, and Pack rebuilds the entries from the blocks that are present in the
        ''' parent.
        ''' </summary>
        Public Class TelcordiaMapBlock
            Public Parent As TelcordiaFile
            Public Data As Byte()
            Public RevisionNumber As UInt16
            ''' <summary>
            ''' The count of entries includes the map's own, and it is stored at bytes 10-11.
            ''' </summary>
            Public NumberOfBlocks As Int16

            Public Sub New(ByVal p As TelcordiaFile)
                Parent = p
            End Sub

            Public Sub Parse()

                Dim Location As Integer = 0
                Dim TotalBlockLength As Integer = 0
                Dim s As String
                ' This local shadows the field of the same name, which is why the map entry is
                ' stored through Me.RevisionNumber.
                Dim RevisionNumber As UInt16
                Dim l As Integer

                ' Clearing first keeps a second Parse from adding the unknown blocks twice.
                Parent.OtherBlocks.Clear()
                'Read number of blocks (bytes 10-11)
                NumberOfBlocks = Parse_ReadInt16(Data, 10)

                ' Entries start at byte 0 with the map's own name, revision and length. Only that
                ' first entry is followed by the 2-byte count, which is skipped below.
                For i As Integer = 0 To NumberOfBlocks - 1

                    s = Parse_ReadString(Data, Location)
                    RevisionNumber = Parse_ReadUInt16(Data, Location)
                    l = Parse_ReadInt32(Data, Location)
                    'Skip number of blocks field
                    If i = 0 Then
                        Location += 2
                    End If

                    ' Comparing against Data.Length - l rather than adding avoids Integer
                    ' overflow. An entry that fails ends the loop, so that block and all later
                    ' ones stay Nothing.
                    If l < 0 OrElse TotalBlockLength > Parent.Data.Length - l Then
                        Exit For
                    End If

                    If s = "Map" Then
                        Me.RevisionNumber = RevisionNumber
                    ElseIf s = "GenParams" Then
                        Parent.GeneralParamsBlock.RevisionNumber = RevisionNumber
                        ' Data is sized to exactly l bytes and filled from the block's running
                        ' offset within the file.
                        ReDim Preserve Parent.GeneralParamsBlock.Data(l - 1)
                        Array.Copy(Parent.Data, TotalBlockLength, Parent.GeneralParamsBlock.Data, 0, l)
                    ElseIf s = "SupParams" Then
                        Parent.SupplierParamsBlock.RevisionNumber = RevisionNumber
                        ReDim Preserve Parent.SupplierParamsBlock.Data(l - 1)
                        Array.Copy(Parent.Data, TotalBlockLength, Parent.SupplierParamsBlock.Data, 0, l)
                    ElseIf s = "FxdParams" Then
                        Parent.FixedParamsBlock.RevisionNumber = RevisionNumber
                        ReDim Preserve Parent.FixedParamsBlock.Data(l - 1)
                        Array.Copy(Parent.Data, TotalBlockLength, Parent.FixedParamsBlock.Data, 0, l)
                    ElseIf s = "KeyEvents" Then
                        Parent.KeyEventsBlock.RevisionNumber = RevisionNumber
                        ReDim Preserve Parent.KeyEventsBlock.Data(l - 1)
                        Array.Copy(Parent.Data, TotalBlockLength, Parent.KeyEventsBlock.Data, 0, l)
                    ElseIf s = "LnkParams" Then
                        Parent.LinkParamsBlock.RevisionNumber = RevisionNumber
                        ReDim Preserve Parent.LinkParamsBlock.Data(l - 1)
                        Array.Copy(Parent.Data, TotalBlockLength, Parent.LinkParamsBlock.Data, 0, l)
                    ElseIf s = "DataPts" Then
                        Parent.DataPointsBlock.RevisionNumber = RevisionNumber
                        ReDim Preserve Parent.DataPointsBlock.Data(l - 1)
                        Array.Copy(Parent.Data, TotalBlockLength, Parent.DataPointsBlock.Data, 0, l)
                    ElseIf s = "TTI" Then
                        Parent.CustomBlock.RevisionNumber = RevisionNumber
                        ReDim Preserve Parent.CustomBlock.Data(l - 1)
                        Array.Copy(Parent.Data, TotalBlockLength, Parent.CustomBlock.Data, 0, l)
                    ElseIf s = "TT2" Then
                        Parent.Custom2Block.RevisionNumber = RevisionNumber
                        ReDim Preserve Parent.Custom2Block.Data(l - 1)
                        Array.Copy(Parent.Data, TotalBlockLength, Parent.Custom2Block.Data, 0, l)
                    Else
                        Dim Other(l - 1) As Byte
                        Array.Copy(Parent.Data, TotalBlockLength, Other, 0, l)
                        Parent.OtherBlocks.Add(Tuple.Create(s, RevisionNumber, Other))
                    End If

                    ' Blocks lie back to back in the same order as their map entries, so each
                    ' block starts where the previous one ends. The first entry is the map itself,
                    ' so GenParams begins at MapLength. A name matching none of the branches keeps
                    ' its bytes in OtherBlocks.
                    TotalBlockLength += l
                Next

            End Sub

            ''' <summary>
            ''' Rebuilds the map from whichever parent blocks have Data, using their current
            ''' lengths, so it must run after those blocks are packed. The size is 2 for the count
            ''' plus, for each entry, its name with the 0 and 6 bytes for revision and length. With
            ''' only GenParams present this is 2 + 4 + 10 + 6 × 2 = 28.
            ''' </summary>
            Public Sub Pack()

                Dim NewFileLength As Integer = 0
                Dim i As Integer = 0


                ' The map counts itself as the first entry.
                NumberOfBlocks = 1
                NewFileLength += 2
                NewFileLength += "Map".Length + 1

                If Not Parent.GeneralParamsBlock.Data Is Nothing Then
                    NewFileLength += "GenParams".Length + 1
                    NumberOfBlocks += 1
                End If
                If Not Parent.SupplierParamsBlock.Data Is Nothing Then
                    NewFileLength += "SupParams".Length + 1
                    NumberOfBlocks += 1
                End If
                If Not Parent.FixedParamsBlock.Data Is Nothing Then
                    NewFileLength += "FxdParams".Length + 1
                    NumberOfBlocks += 1
                End If
                If Not Parent.KeyEventsBlock.Data Is Nothing Then
                    NewFileLength += "KeyEvents".Length + 1
                    NumberOfBlocks += 1
                End If
                If Not Parent.LinkParamsBlock.Data Is Nothing Then
                    NewFileLength += "LnkParams".Length + 1
                    NumberOfBlocks += 1
                End If
                If Not Parent.DataPointsBlock.Data Is Nothing Then
                    NewFileLength += "DataPts".Length + 1
                    NumberOfBlocks += 1
                End If
                If Not Parent.CustomBlock.Data Is Nothing Then
                    NewFileLength += "TTI".Length + 1
                    NumberOfBlocks += 1
                End If
                If Not Parent.Custom2Block.Data Is Nothing Then
                    NewFileLength += "TT2".Length + 1
                    NumberOfBlocks += 1
                End If
                For Each b In Parent.OtherBlocks
                    NewFileLength += b.Item1.Length + 1
                    NumberOfBlocks += 1
                Next

                NewFileLength += 6 * NumberOfBlocks

                ' This needs Data from an earlier Parse, and a map that was never loaded leaves it
                ' Nothing. After the clear and resize, the writes below fill every byte.
                Array.Clear(Data, 0, Data.Length)
                ReDim Preserve Data(NewFileLength - 1)

                Pack_WriteString("Map", Data, i)
                Pack_WriteUInt16(RevisionNumber, Data, i)
                ' The map's own length field holds the map size, which Load reads back at offset
                ' 6.
                Pack_WriteInt32(NewFileLength, Data, i)
                Pack_WriteInt16(NumberOfBlocks, Data, i)

                If Not Parent.GeneralParamsBlock.Data Is Nothing Then
                    Pack_WriteString("GenParams", Data, i)
                    Pack_WriteUInt16(Parent.GeneralParamsBlock.RevisionNumber, Data, i)
                    Pack_WriteInt32(Parent.GeneralParamsBlock.Data.Length, Data, i)
                End If
                If Not Parent.SupplierParamsBlock.Data Is Nothing Then
                    Pack_WriteString("SupParams", Data, i)
                    Pack_WriteUInt16(Parent.SupplierParamsBlock.RevisionNumber, Data, i)
                    Pack_WriteInt32(Parent.SupplierParamsBlock.Data.Length, Data, i)
                End If
                If Not Parent.FixedParamsBlock.Data Is Nothing Then
                    Pack_WriteString("FxdParams", Data, i)
                    Pack_WriteUInt16(Parent.FixedParamsBlock.RevisionNumber, Data, i)
                    Pack_WriteInt32(Parent.FixedParamsBlock.Data.Length, Data, i)
                End If
                If Not Parent.KeyEventsBlock.Data Is Nothing Then
                    Pack_WriteString("KeyEvents", Data, i)
                    Pack_WriteUInt16(Parent.KeyEventsBlock.RevisionNumber, Data, i)
                    Pack_WriteInt32(Parent.KeyEventsBlock.Data.Length, Data, i)
                End If
                If Not Parent.LinkParamsBlock.Data Is Nothing Then
                    Pack_WriteString("LnkParams", Data, i)
                    Pack_WriteUInt16(Parent.LinkParamsBlock.RevisionNumber, Data, i)
                    Pack_WriteInt32(Parent.LinkParamsBlock.Data.Length, Data, i)
                End If
                If Not Parent.DataPointsBlock.Data Is Nothing Then
                    Pack_WriteString("DataPts", Data, i)
                    Pack_WriteUInt16(Parent.DataPointsBlock.RevisionNumber, Data, i)
                    Pack_WriteInt32(Parent.DataPointsBlock.Data.Length, Data, i)
                End If
                If Not Parent.CustomBlock.Data Is Nothing Then
                    Pack_WriteString("TTI", Data, i)
                    Pack_WriteUInt16(Parent.CustomBlock.RevisionNumber, Data, i)
                    Pack_WriteInt32(Parent.CustomBlock.Data.Length, Data, i)
                End If
                If Not Parent.Custom2Block.Data Is Nothing Then
                    Pack_WriteString("TT2", Data, i)
                    Pack_WriteUInt16(Parent.Custom2Block.RevisionNumber, Data, i)
                    Pack_WriteInt32(Parent.Custom2Block.Data.Length, Data, i)
                End If
                For Each b In Parent.OtherBlocks
                    Pack_WriteString(b.Item1, Data, i)
                    Pack_WriteUInt16(b.Item2, Data, i)
                    Pack_WriteInt32(b.Item3.Length, Data, i)
                Next

            End Sub

        End Class

        ''' <summary>
        ''' Decodes and re-encodes the GenParams block field by field in file order. Pack sizes and
        ''' writes exactly the sequence that Parse reads.
        ''' </summary>
        Public Class TelcordiaGeneralParamsBlock
            Public Data As Byte()

            Public RevisionNumber As UInt16
            Public BlockID As String
            Public LanguageCode As String
            Public CableID As String
            Public FiberID As String
            ''' <summary>
            ''' FiberType is read as an Int16 and kept as its decimal text, and Pack converts that
            ''' text back to Int16. It must therefore stay numeric text within Int16 range, or the
            ''' conversion throws.
            ''' </summary>
            Public FiberType As String
            Public NominalWavelength As Int16
            Public OriginatingLocation As String
            Public TerminatingLocation As String
            Public CableCode As String
            Public CurrentDataFlag As String
            Public UserOffset As Int32
            Public UserOffsetDistance As Int32
            Public Operator_ As String
            Public Comment As String

            ''' <summary>
            ''' A block whose ID is not GenParams leaves every field as it was.
            ''' </summary>
            Public Sub Parse()

                Dim Location As Integer = 0

                BlockID = Parse_ReadString(Data, Location)
                If BlockID <> "GenParams" Then
                    Exit Sub
                End If
                ' The code is two single-byte characters with no 0 terminator.
                LanguageCode = Parse_ReadCharacter(Data, Location)
                LanguageCode &= Parse_ReadCharacter(Data, Location)

                CableID = Parse_ReadString(Data, Location)

                FiberID = Parse_ReadString(Data, Location)
                FiberType = Parse_ReadInt16(Data, Location)
                NominalWavelength = Parse_ReadInt16(Data, Location)
                OriginatingLocation = Parse_ReadString(Data, Location)
                TerminatingLocation = Parse_ReadString(Data, Location)
                CableCode = Parse_ReadString(Data, Location)
                CurrentDataFlag = Parse_ReadCharacter(Data, Location)
                CurrentDataFlag &= Parse_ReadCharacter(Data, Location)
                UserOffset = Parse_ReadInt32(Data, Location)
                UserOffsetDistance = Parse_ReadInt32(Data, Location)
                Operator_ = Parse_ReadString(Data, Location)
                Comment = Parse_ReadString(Data, Location)

            End Sub

            ''' <summary>
            ''' 26 counts the fixed parts: "GenParams" with its 0 (10), two 2-character codes (4),
            ''' two Int16 (4) and two Int32 (8). Each string adds its length plus its terminator.
            ''' Every string field must be set, because .Length on Nothing throws, and a Parse that
            ''' stopped at a wrong ID leaves them Nothing.
            ''' </summary>
            Public Sub Pack()

                Dim i As Integer = 0
                Dim Length As Integer = 0

                Length += 26
                Length += CableID.Length + 1
                Length += FiberID.Length + 1
                Length += OriginatingLocation.Length + 1
                Length += TerminatingLocation.Length + 1
                Length += CableCode.Length + 1
                Length += Operator_.Length + 1
                Length += Comment.Length + 1

                ReDim Preserve Data(Length - 1)

                ' Codes shorter than two characters are replaced so that indexes 0 and 1 exist
                ' below. Only the first two characters of a longer code are written, which matches
                ' the 2 bytes counted in 26.
                If LanguageCode.Length < 2 Then LanguageCode = "EN"
                If CurrentDataFlag.Length < 2 Then CurrentDataFlag = "BC"

                Pack_WriteString("GenParams", Data, i)
                Pack_WriteCharacter(LanguageCode(0), Data, i)
                Pack_WriteCharacter(LanguageCode(1), Data, i)
                Pack_WriteString(CableID, Data, i)
                Pack_WriteString(FiberID, Data, i)
                Pack_WriteInt16(FiberType, Data, i)
                Pack_WriteInt16(NominalWavelength, Data, i)
                Pack_WriteString(OriginatingLocation, Data, i)
                Pack_WriteString(TerminatingLocation, Data, i)
                Pack_WriteString(CableCode, Data, i)
                Pack_WriteCharacter(CurrentDataFlag(0), Data, i)
                Pack_WriteCharacter(CurrentDataFlag(1), Data, i)
                Pack_WriteInt32(UserOffset, Data, i)
                Pack_WriteInt32(UserOffsetDistance, Data, i)
                Pack_WriteString(Operator_, Data, i)
                Pack_WriteString(Comment, Data, i)

            End Sub
        End Class

        ''' <summary>
        ''' Parse and Pack do nothing, so Data keeps the bytes read and Save writes them back
        ''' unchanged.
        ''' </summary>
        Public Class TelcordiaSupplierParamsBlock
            Public Data As Byte()

            Public RevisionNumber As UInt16

            Public Sub Parse()

            End Sub

            Public Sub Pack()

            End Sub
        End Class

        ''' <summary>
        ''' Parse and Pack do nothing, so Data keeps the bytes read and Save writes them back
        ''' unchanged.
        ''' </summary>
        Public Class TelcordiaFixedParamsBlock
            Public Data As Byte()

            Public RevisionNumber As UInt16

            Public Sub Parse()

            End Sub

            Public Sub Pack()

            End Sub

        End Class

        ''' <summary>
        ''' Holds the KeyEvents block: a count, that many fixed-size event records, then link-loss
        ''' and return-loss summary fields.
        ''' </summary>
        Public Class TelcordiaKeyEventsBlock
            Public Data As Byte()

            Public RevisionNumber As UInt16
            Public BlockID As String
            Public NumberOfEvents As Int16
            Public Events As TelcordiaKeyEvent()
            Public LinkLoss As Int32
            ''' <summary>
            ''' A bound of 1 declares two elements, at indexes 0 and 1.
            ''' </summary>
            Public LinkLossMarkerPositions(1) As Int32
            Public OpticalReturnLoss As UInt16
            Public OpticalReturnLossMarkerPositions(1) As Int32

            Public Sub Parse()

                Dim Location As Integer = 0

                BlockID = Parse_ReadString(Data, Location)
                If BlockID <> "KeyEvents" Then
                    Exit Sub
                End If
                NumberOfEvents = Parse_ReadInt16(Data, Location)
                ' Each event record is 55 bytes, so 3 events need 165 bytes after the count. A
                ' negative count, or a count whose records would run past the block, stops parsing
                ' with Events left as it was.
                If NumberOfEvents < 0 OrElse NumberOfEvents * 55 > Data.Length - Location Then
                    Exit Sub
                End If
                ' A count of 0 gives ReDim Events(-1), which is an empty array.
                ReDim Preserve Events(NumberOfEvents - 1)

                For i As Integer = 0 To NumberOfEvents - 1
                    Events(i) = New TelcordiaKeyEvent
                    Events(i).EventNumber = Parse_ReadInt16(Data, Location)
                    Events(i).EventPropagationTime = Parse_ReadInt32(Data, Location)
                    Events(i).AttenuationCoefficientLeadInFiber = Parse_ReadInt16(Data, Location)
                    Events(i).EventLoss = Parse_ReadInt16(Data, Location)
                    Events(i).EventReflectance = Parse_ReadInt32(Data, Location)
                    For j As Integer = 0 To 5
                        Events(i).EventCode(j) = Parse_ReadCharacter(Data, Location)
                    Next
                    For j As Integer = 0 To 1
                        Events(i).LossMeasurementTechnique(j) = Parse_ReadCharacter(Data, Location)
                    Next
                    For j As Integer = 0 To 4
                        Events(i).MarkerLocations(j) = Parse_ReadInt32(Data, Location)
                    Next
                    Events(i).PassFail = Parse_ReadCharacter(Data, Location)
                    Events(i).TwoPointLoss = Parse_ReadInt16(Data, Location)
                    Events(i).dBPerKm = Parse_ReadInt16(Data, Location)
                    Events(i).DataPointIndex = Parse_ReadUInt32(Data, Location)
                    Events(i).DistanceInKmX1000 = Parse_ReadInt32(Data, Location)
                Next

                LinkLoss = Parse_ReadInt32(Data, Location)
                For j As Integer = 0 To 1
                    LinkLossMarkerPositions(j) = Parse_ReadInt32(Data, Location)
                Next
                OpticalReturnLoss = Parse_ReadUInt16(Data, Location)
                For j As Integer = 0 To 1
                    OpticalReturnLossMarkerPositions(j) = Parse_ReadInt32(Data, Location)
                Next

            End Sub

            ''' <summary>
            ''' Returns a new array with a copy of e placed before index Position, and deep copies
            ''' of every existing event. Each step keeps one spare empty slot at the end, and the
            ''' ReDim after the loop trims it off. The loop runs one step past the last event, so
            ''' that a Position equal to the count appends e.
            ''' </summary>
            Public Sub Insert(ByVal Position As Integer, ByVal e As TelcordiaKeyEvent)
                Dim NewEvents(0) As TelcordiaKeyEvent
                For i As Integer = 0 To Events.Length
                    If i = Position Then
                        NewEvents(NewEvents.Length - 1) = New TelcordiaKeyEvent(e)
                        ReDim Preserve NewEvents(NewEvents.Length)
                    End If
                    If i = Events.Length Then Exit For
                    NewEvents(NewEvents.Length - 1) = New TelcordiaKeyEvent(Events(i))
                    ReDim Preserve NewEvents(NewEvents.Length)
                Next
                ReDim Preserve NewEvents(NewEvents.Length - 2)
                Events = NewEvents
                ' Pack uses NumberOfEvents, not Events.Length, for both its size and its loop, so
                ' the count must track the array.
                NumberOfEvents += 1
            End Sub

            ''' <summary>
            ''' 34 covers "KeyEvents" with its 0 (10), the count (2) and the trailing summary: link
            ''' loss (4), two markers (8), return loss (2) and two markers (8). An event is
            ''' 2+4+2+2+4, then 6 code, 2 technique and 20 marker bytes, then 1+2+2+4+4, which is
            ''' 55. Two events give 34 + 110 = 144.
            ''' </summary>
            Public Sub Pack()

                Dim i As Integer = 0
                Dim l As Integer
                Dim Length As Integer

                Length = 34 + (NumberOfEvents * 55)

                ReDim Preserve Data(Length - 1)

                Pack_WriteString("KeyEvents", Data, i)
                Pack_WriteInt16(NumberOfEvents, Data, i)

                For k As Integer = 0 To NumberOfEvents - 1
                    Pack_WriteInt16(Events(k).EventNumber, Data, i)
                    Pack_WriteInt32(Events(k).EventPropagationTime, Data, i)
                    Pack_WriteInt16(Events(k).AttenuationCoefficientLeadInFiber, Data, i)
                    Pack_WriteInt16(Events(k).EventLoss, Data, i)
                    Pack_WriteInt32(Events(k).EventReflectance, Data, i)
                    For l = 0 To 5
                        Pack_WriteCharacter(Events(k).EventCode(l), Data, i)
                    Next
                    For l = 0 To 1
                        Pack_WriteCharacter(Events(k).LossMeasurementTechnique(l), Data, i)
                    Next
                    For l = 0 To 4
                        Pack_WriteInt32(Events(k).MarkerLocations(l), Data, i)
                    Next
                    Pack_WriteCharacter(Events(k).PassFail, Data, i)
                    Pack_WriteInt16(Events(k).TwoPointLoss, Data, i)
                    Pack_WriteInt16(Events(k).dBPerKm, Data, i)
                    Pack_WriteUInt32(Events(k).DataPointIndex, Data, i)
                    ' DistanceInKmX1000 goes through the UInt32 writer, which lays down the same
                    ' four bytes as the Int32 writer.
                    Pack_WriteUInt32(Events(k).DistanceInKmX1000, Data, i)

                Next

                Pack_WriteInt32(LinkLoss, Data, i)
                For l = 0 To 1
                    Pack_WriteInt32(LinkLossMarkerPositions(l), Data, i)
                Next
                Pack_WriteUInt16(OpticalReturnLoss, Data, i)
                For l = 0 To 1
                    Pack_WriteInt32(OpticalReturnLossMarkerPositions(l), Data, i)
                Next

            End Sub

            ''' <summary>
            ''' Holds one 55-byte event record in memory. The fixed arrays hold 6, 2 and 5 elements.
            ''' </summary>
            Public Class TelcordiaKeyEvent
                Public EventNumber As Int16
                Public EventPropagationTime As Int32
                Public AttenuationCoefficientLeadInFiber As Int16
                Public EventLoss As Int16
                Public EventReflectance As Int32
                Public EventCode(5) As Char
                Public LossMeasurementTechnique(1) As Char
                Public MarkerLocations(4) As Integer
                Public PassFail As Char
                Public TwoPointLoss As Int16
                Public dBPerKm As Int16
                Public DataPointIndex As UInt32
                Public DistanceInKmX1000 As Int32

                Public Sub New()
                End Sub

                ''' <summary>
                ''' Copies each array element rather than the array references, so the copy and
                ''' CopyFrom share no array.
                ''' </summary>
                Public Sub New(ByVal CopyFrom As TelcordiaKeyEvent)
                    EventNumber = CopyFrom.EventNumber
                    EventPropagationTime = CopyFrom.EventPropagationTime
                    AttenuationCoefficientLeadInFiber = CopyFrom.AttenuationCoefficientLeadInFiber
                    EventLoss = CopyFrom.EventLoss
                    EventReflectance = CopyFrom.EventReflectance
                    EventCode(0) = CopyFrom.EventCode(0)
                    EventCode(1) = CopyFrom.EventCode(1)
                    EventCode(2) = CopyFrom.EventCode(2)
                    EventCode(3) = CopyFrom.EventCode(3)
                    EventCode(4) = CopyFrom.EventCode(4)
                    EventCode(5) = CopyFrom.EventCode(5)
                    LossMeasurementTechnique(0) = CopyFrom.LossMeasurementTechnique(0)
                    LossMeasurementTechnique(1) = CopyFrom.LossMeasurementTechnique(1)
                    MarkerLocations(0) = CopyFrom.MarkerLocations(0)
                    MarkerLocations(1) = CopyFrom.MarkerLocations(1)
                    MarkerLocations(2) = CopyFrom.MarkerLocations(2)
                    MarkerLocations(3) = CopyFrom.MarkerLocations(3)
                    MarkerLocations(4) = CopyFrom.MarkerLocations(4)
                    PassFail = CopyFrom.PassFail
                    TwoPointLoss = CopyFrom.TwoPointLoss
                    dBPerKm = CopyFrom.dBPerKm
                    DataPointIndex = CopyFrom.DataPointIndex
                    DistanceInKmX1000 = CopyFrom.DistanceInKmX1000
                End Sub

            End Class
        End Class

        ''' <summary>
        ''' Parse and Pack do nothing, so Data keeps the bytes read and Save writes them back
        ''' unchanged.
        ''' </summary>
        Public Class TelcordiaLinkParamsBlock
            Public Data As Byte()

            Public RevisionNumber As UInt16

            Public Sub Parse()
            End Sub
            Public Sub Pack()

            End Sub
        End Class

        ''' <summary>
        ''' Parse and Pack do nothing, so Data keeps the bytes read and Save writes them back
        ''' unchanged.
        ''' </summary>
        Public Class TelcordiaDataPointsBlock
            Public Data As Byte()

            Public RevisionNumber As UInt16

            Public Sub Parse()
            End Sub
            Public Sub Pack()

            End Sub
        End Class

        ''' <summary>
        ''' Decodes the TTI block into five UInt16 date parts and a Date built from them. Pack
        ''' writes the parts, not DotNetDate, so changing only DotNetDate leaves the file unchanged.
        ''' </summary>
        Public Class TelcordiaCustomBlock
            Public Data As Byte()

            Public RevisionNumber As UInt16
            Public BlockID As String
            ''' <summary>
            ''' These defaults remain when Parse stops at a wrong ID. Month 0 is not a month that
            ''' the Date constructor accepts.
            ''' </summary>
            Public Month As UInt16 = 0
            Public Day As UInt16 = 1
            Public Year As UInt16 = 1970
            Public Hour As UInt16 = 0
            Public Minute As UInt16 = 0
            Public DotNetDate As Date
            Public Sub Pack()

                Dim NewBlockLength As Integer = 0
                Dim i As Integer = 0

                ' 14 = "TTI" with its 0 (4) plus five UInt16 fields (10).
                NewBlockLength = 14 ' 3 + 8 + 2 + 1 should equal 14
                ReDim Preserve Data(NewBlockLength - 1)

                Pack_WriteString("TTI", Data, i)
                Pack_WriteUInt16(Month, Data, i) 'Month
                Pack_WriteUInt16(Day, Data, i) 'Day
                Pack_WriteUInt16(Year, Data, i) 'Year
                Pack_WriteUInt16(Hour, Data, i) 'Hour
                Pack_WriteUInt16(Minute, Data, i) 'Minute
            End Sub

            Public Sub Parse()

                Dim Location As Integer = 0

                BlockID = Parse_ReadString(Data, Location)
                If BlockID <> "TTI" Then
                    Exit Sub
                End If

                Month = Parse_ReadUInt16(Data, Location)
                Day = Parse_ReadUInt16(Data, Location)
                Year = Parse_ReadUInt16(Data, Location)
                Hour = Parse_ReadUInt16(Data, Location)
                Minute = Parse_ReadUInt16(Data, Location)
                ' Parts that make no valid date, such as month 0 or day 31 in month 4, make the
                ' constructor throw. DotNetDate is then set to Nothing, which for Date is
                ' Date.MinValue with year 1.
                Try
                    DotNetDate = New Date(Year, Month, Day, Hour, Minute, 0)
                Catch ex As ArgumentOutOfRangeException
                    DotNetDate = Nothing
                End Try
            End Sub

        End Class

        ''' <summary>
        ''' Holds the TT2 block: two thresholds after the ID, read and written as UInt16.
        ''' </summary>
        Public Class TelcordiaCustom2Block
            Public Data As Byte()

            Public RevisionNumber As UInt16
            Public BlockID As String
            Public ORLThresh As UInt16 = 0
            Public LinkThresh As UInt16 = 0

            Public Sub Parse()

                Dim Location As Integer = 0

                BlockID = Parse_ReadString(Data, Location)
                If BlockID <> "TT2" Then
                    Exit Sub
                End If

                ORLThresh = Parse_ReadUInt16(Data, Location)
                LinkThresh = Parse_ReadUInt16(Data, Location)

            End Sub

            Public Sub Pack()
                Dim NewBlockLength As Integer = 0
                Dim i As Integer = 0

                ' 8 = "TT2" with its 0 (4) plus two UInt16 (4).
                NewBlockLength = 8 ' 3 + 2 + 2 + 1 should equal 8

                ReDim Preserve Data(NewBlockLength - 1)

                Pack_WriteString("TT2", Data, i)
                Pack_WriteUInt16(ORLThresh, Data, i)
                Pack_WriteUInt16(LinkThresh, Data, i)
            End Sub

        End Class

    End Class
    

End Class
