''' <summary>
''' Lets the user edit the header fields stored as tagged text inside a trace file, and writes them
''' back to that file or to many files at once. Load reads the primary trace's file into the shared
''' frmMain.Header and copies it into the text boxes. Each TextChanged handler then writes its box
''' straight back into that same shared object. SaveHeader rewrites each header tag in a target file
''' from frmMain.Header, so all save buttons write whatever the boxes hold at that moment. A binary
''' block between [scope] and [/scope] is lifted out as raw bytes before the text is rewritten, and
''' is appended again afterwards so its bytes stay unchanged.
''' </summary>
Public Class frmOTDRHeader
    Dim FormMargin As Short = 45
    Public HeaderFile As String
    Private Sub frmHeader_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Any missing link in the chain from PrimaryTrace to its node name leaves the form open
        ' with empty boxes and frmMain.Header untouched.
        If (frmMain.PrimaryTrace Is Nothing) Then Exit Sub
        If frmMain.PrimaryTrace.Node Is Nothing Then Exit Sub
        If (frmMain.PrimaryTrace.Node.Name Is Nothing) Then Exit Sub
        ' ReadHeader must run before the boxes are filled, because FillHeaderTextBoxes copies from
        ' frmMain.Header rather than from the file.
        ReadHeader(frmMain.PrimaryTrace.Node.Name)
        FillHeaderTextBoxes()
    End Sub

    ''' <summary>
    ''' Setting each Text fires that box's TextChanged handler, which writes the same value back
    ''' into frmMain.Header, so filling leaves the header as it was.
    ''' </summary>
    Public Sub FillHeaderTextBoxes()
        'Fill header window elements
        txtJobNumber.Text = frmMain.Header.JobNumber
        txtCableId.Text = frmMain.Header.CableID
        txtCableType.Text = frmMain.Header.CableType
        txtCompanyName.Text = frmMain.Header.CompanyName
        txtCustomer.Text = frmMain.Header.Customer
        txtFiberID.Text = frmMain.Header.FiberID
        txtFiberType.Text = frmMain.Header.FiberType
        txtheadernotes.Text = frmMain.Header.Notes
        txtLocationFrom.Text = frmMain.Header.LocationFrom
        txtLocationTo.Text = frmMain.Header.LocationTo
        txtModelNumber.Text = frmMain.Header.ModelNumber
        txtOperator.Text = frmMain.Header.OperatorName
        txtSerialNumber.Text = frmMain.Header.SerialNumber
        txtTestDate.Text = frmMain.Header.TestDate
    End Sub

    Private Sub btnSaveChanges_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveChanges.Click
        If frmMain.PrimaryTrace IsNot Nothing AndAlso frmMain.PrimaryTrace.Node IsNot Nothing Then
            ' The form closes whether or not a save happened, so with no primary trace this button
            ' acts like Cancel.
            SaveHeader(frmMain.PrimaryTrace.Node.Name)
        End If
        Me.Close()
    End Sub

   
Private Sub btnApplyToDirectory_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnApplyToDirectory.Click
        If MessageBox.Show("Are you sure you want to apply this header info to all files in the same directory?", "Confirm Mass Header Change", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = Windows.Forms.DialogResult.No Then
            Exit Sub
        End If
        Try
            Dim TargetDirNode As System.Windows.Forms.TreeNode
            TargetDirNode = frmMain.PrimaryTrace.Node

            ' A node with no parent sits at the tree's top level, so its siblings are taken from
            ' TreeView1.Nodes instead of Parent.Nodes.
            If TargetDirNode.Parent Is Nothing Then
                For Each clsHeader As TreeNode In frmMain.TreeView1.Nodes
                    ' A node whose Name is not an existing file is skipped, so folder nodes are
                    ' passed over, and .sor files are excluded the same way.
                    If IO.File.Exists(clsHeader.Name) And Not clsHeader.Name.ToUpper.EndsWith(".SOR") Then
                        SaveHeader(clsHeader.Name)
                    End If
                Next
            Else
                For Each clsHeader As TreeNode In TargetDirNode.Parent.Nodes
                    If IO.File.Exists(clsHeader.Name) And Not clsHeader.Name.ToUpper.EndsWith(".SOR") Then
                        SaveHeader(clsHeader.Name)
                    End If
                Next
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK)
        End Try
        Me.Close()
    End Sub

    Private Sub btnApplyToChecked_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnApplyToChecked.Click
        Dim SelectedFiles As New Collection
        If MessageBox.Show("Are you sure you want to apply this header info to all selected files?", "Confirm Mass Header Change", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = Windows.Forms.DialogResult.No Then
            Exit Sub
        End If
        Try
            For Each node As TreeNode In frmMain.TreeView1.SelectedNodes
                ' Each selected node is keyed by its Name, and FindMarkedNodes is then handed the
                ' same collection, so the save loop below sees selected and marked nodes together.
                SelectedFiles.Add(node, node.Name)
                frmMain.FindMarkedNodes(node, SelectedFiles)
            Next
            ' Only nodes whose Name is an existing file path are saved, so folder nodes in the
            ' collection are passed over, and .sor files are left to the Telcordia header form.
            For Each node As TreeNode In SelectedFiles
                If IO.File.Exists(node.Name) And Not node.Name.ToUpper.EndsWith(".SOR") Then
                    SaveHeader(node.Name)
                End If
            Next
        Catch ex As Exception
        End Try
        Me.Close()
    End Sub

    Public Sub ReadHeader(ByVal FilePath As String)
        ' A missing file is reported and frmMain.Header keeps its earlier values.
        If Not IO.File.Exists(FilePath) Then
            MessageBox.Show("Could not read header data, the file could not be found: " & FilePath, "Error", MessageBoxButtons.OK)
            Exit Sub
        End If

        'read the entire file
        Dim trStream As IO.StreamReader
        Dim memoString As String = ""
        Try
            trStream = New IO.StreamReader(FilePath)
            ' The whole file is read as text; header tags are found by searching this string,
            ' wherever they sit in the file.
            memoString = trStream.ReadToEnd()
            trStream.Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK)
            Exit Sub
        End Try

        ' Each field is taken from between its opening and closing tag by MyGetParam, in the same
        ' tag pairs that SaveHeader writes.
        frmMain.Header.CableID = frmMain.MyGetParam(memoString, "[Header_CableID]", "[/Header_CableID]")
        frmMain.Header.CableType = frmMain.MyGetParam(memoString, "[Header_CableType]", "[/Header_CableType]")
        frmMain.Header.CompanyName = frmMain.MyGetParam(memoString, "[Header_CompanyName]", "[/Header_CompanyName]")
        frmMain.Header.Customer = frmMain.MyGetParam(memoString, "[Header_Customer]", "[/Header_Customer]")
        frmMain.Header.FiberID = frmMain.MyGetParam(memoString, "[Header_FiberID]", "[/Header_FiberID]")
        frmMain.Header.FiberType = frmMain.MyGetParam(memoString, "[Header_FiberType]", "[/Header_FiberType]")
        frmMain.Header.JobNumber = frmMain.MyGetParam(memoString, "[Header_JobNumber]", "[/Header_JobNumber]")
        frmMain.Header.LocationFrom = frmMain.MyGetParam(memoString, "[Header_LocationFrom]", "[/Header_LocationFrom]")
        frmMain.Header.LocationTo = frmMain.MyGetParam(memoString, "[Header_LocationTo]", "[/Header_LocationTo]")
        frmMain.Header.ModelNumber = frmMain.MyGetParam(memoString, "[Header_ModelNumber]", "[/Header_ModelNumber]")
        frmMain.Header.Notes = frmMain.MyGetParam(memoString, "[Header_Notes]", "[/Header_Notes]")
        frmMain.Header.OperatorName = frmMain.MyGetParam(memoString, "[Header_OperatorName]", "[/Header_OperatorName]")
        frmMain.Header.SerialNumber = frmMain.MyGetParam(memoString, "[Header_SerialNumber]", "[/Header_SerialNumber]")
        frmMain.Header.TestDate = frmMain.MyGetParam(memoString, "[Header_TestDate]", "[/Header_TestDate]")
    End Sub

    Public Sub SaveHeader(ByVal FilePath As String)
        Dim HasScope As String
        ' This buffer is only written back when the file has a [scope] section; in that case it is
        ' replaced by the bytes read at 153.
        Dim sfData(195414) As Byte
        If Not IO.File.Exists(FilePath) Then
            MessageBox.Show("Could not read header data, the file could not be found: " & FilePath, "Error", MessageBoxButtons.OK)
            Exit Sub
        End If

        'read the entire file
        Dim trtStream As IO.StreamReader
        Dim memoString As String = ""
        Try
            trtStream = New IO.StreamReader(FilePath)
            memoString = trtStream.ReadToEnd()
            trtStream.Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK)
            Exit Sub
        End Try

        ' The scope section is only handled specially when MyGetParam finds text between its tags;
        ' otherwise the whole file is treated as header text.
        HasScope = frmMain.MyGetParam(memoString, "[scope]", "[/scope]")
        If HasScope.Length > 0 Then
            Dim tmppos As Integer
            Dim biScope As IO.BinaryReader
            tmppos = memoString.IndexOf("[scope]")
            ' The 9 skips the 7 characters of "[scope]" plus the CR LF that WriteLine puts after
            ' it, so with the tag at byte 1000 the binary read starts at byte 1009. The byte
            ' offset of the tag is the UTF-8 byte length of the text before it.
            tmppos += 9
            ' The scope data is read again as raw bytes because the text read above decoded it as
            ' characters, and writing that string back would change the bytes.
            biScope = New System.IO.BinaryReader(System.IO.File.Open(FilePath, IO.FileMode.Open, IO.FileAccess.Read))
            ' If the 1000 characters before the tag include one two-byte UTF-8 character, the byte
            ' count is 1001 and reading starts at 1010, not 1009.
            biScope.BaseStream.Position = System.Text.Encoding.UTF8.GetByteCount(memoString.Substring(0, tmppos - 9)) + 9
            ' ReadBytes returns fewer than the requested count when the file ends sooner, and then
            ' only those bytes are written back.
            sfData = biScope.ReadBytes(195414)
            biScope.Close()
            ' Cutting the text at the tag keeps MySetParam away from the binary data and makes the
            ' text written at 177 end where the scope block is added back.
            memoString = memoString.Substring(0, tmppos - 9)
        End If


        'change data
        memoString = frmMain.MySetParam(memoString, "[Header_CableID]", frmMain.Header.CableID, "[/Header_CableID]")
        memoString = frmMain.MySetParam(memoString, "[Header_CableType]", frmMain.Header.CableType, "[/Header_CableType]")
        memoString = frmMain.MySetParam(memoString, "[Header_CompanyName]", frmMain.Header.CompanyName, "[/Header_CompanyName]")
        memoString = frmMain.MySetParam(memoString, "[Header_Customer]", frmMain.Header.Customer, "[/Header_Customer]")
        memoString = frmMain.MySetParam(memoString, "[Header_FiberID]", frmMain.Header.FiberID, "[/Header_FiberID]")
        memoString = frmMain.MySetParam(memoString, "[Header_FiberType]", frmMain.Header.FiberType, "[/Header_FiberType]")
        memoString = frmMain.MySetParam(memoString, "[Header_JobNumber]", frmMain.Header.JobNumber, "[/Header_JobNumber]")
        memoString = frmMain.MySetParam(memoString, "[Header_LocationFrom]", frmMain.Header.LocationFrom, "[/Header_LocationFrom]")
        memoString = frmMain.MySetParam(memoString, "[Header_LocationTo]", frmMain.Header.LocationTo, "[/Header_LocationTo]")
        memoString = frmMain.MySetParam(memoString, "[Header_ModelNumber]", frmMain.Header.ModelNumber, "[/Header_ModelNumber]")
        memoString = frmMain.MySetParam(memoString, "[Header_Notes]", frmMain.Header.Notes, "[/Header_Notes]")
        memoString = frmMain.MySetParam(memoString, "[Header_OperatorName]", frmMain.Header.OperatorName, "[/Header_OperatorName]")
        memoString = frmMain.MySetParam(memoString, "[Header_SerialNumber]", frmMain.Header.SerialNumber, "[/Header_SerialNumber]")
        memoString = frmMain.MySetParam(memoString, "[Header_TestDate]", frmMain.Header.TestDate, "[/Header_TestDate]")

        Try
            ' Opening with append False truncates the file, so the scope block is gone until the
            ' steps at 184 append it again. A StreamWriter built without an encoding writes UTF-8
            ' with no byte order mark, which keeps the byte offsets computed at 152 valid on the
            ' next save.
            Dim sw As New System.IO.StreamWriter(FilePath, False)
            sw.Write(memoString)
            sw.Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK)
            ' Leaving here skips re-adding the scope block, so a failed text write leaves the file
            ' without it.
            Exit Sub
        End Try

        If HasScope.Length > 0 Then
            Dim biNewScope As IO.BinaryWriter
            ' A CRLF line end is set explicitly so the tag line is always the 9 bytes that the
            ' read at 152 skips.
            Dim sw As New System.IO.StreamWriter(FilePath, True) With {.NewLine = vbCrLf}
            sw.BaseStream.Position = sw.BaseStream.Length
            sw.WriteLine("[scope]")
            sw.Close()
            ' Append mode places the raw bytes right after the tag line just written, with no
            ' encoding applied to them.
            biNewScope = New System.IO.BinaryWriter(System.IO.File.Open(FilePath, IO.FileMode.Append))
            biNewScope.Write(sfData)
            biNewScope.Close()
            sw = New System.IO.StreamWriter(FilePath, True) With {.NewLine = vbCrLf}
            ' The line break is written before the closing tag, so the closing tag sits on its own
            ' line after the binary data.
            sw.Write(ControlChars.NewLine)
            sw.WriteLine("[/scope]")
            sw.Close()
        End If

    End Sub
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' These handlers keep frmMain.Header in step with every keystroke, so the save buttons need
    ''' not read the boxes themselves; the shared header keeps the edited values even when the form
    ''' is closed with Cancel.
    ''' </summary>
    Private Sub txtJobNumber_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtJobNumber.TextChanged
        frmMain.Header.JobNumber = txtJobNumber.Text
    End Sub

    Private Sub txtCompanyName_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCompanyName.TextChanged
        frmMain.Header.CompanyName = txtCompanyName.Text
    End Sub

    Private Sub txtTestDate_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtTestDate.TextChanged
        frmMain.Header.TestDate = txtTestDate.Text
    End Sub

    Private Sub txtCustomer_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCustomer.TextChanged
        frmMain.Header.Customer = txtCustomer.Text
    End Sub

    Private Sub txtSerialNumber_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSerialNumber.TextChanged
        frmMain.Header.SerialNumber = txtSerialNumber.Text
    End Sub

    Private Sub txtModelNumber_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtModelNumber.TextChanged
        frmMain.Header.ModelNumber = txtModelNumber.Text
    End Sub

    Private Sub txtOperator_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtOperator.TextChanged
        frmMain.Header.OperatorName = txtOperator.Text
    End Sub

    Private Sub txtCableId_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCableId.TextChanged
        frmMain.Header.CableID = txtCableId.Text
    End Sub

    Private Sub txtFiberID_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFiberID.TextChanged
        frmMain.Header.FiberID = txtFiberID.Text
    End Sub

    Private Sub txtFiberType_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFiberType.TextChanged
        frmMain.Header.FiberType = txtFiberType.Text
    End Sub

    Private Sub txtCableType_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCableType.TextChanged
        frmMain.Header.CableType = txtCableType.Text
    End Sub

    Private Sub txtLocationFrom_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtLocationFrom.TextChanged
        frmMain.Header.LocationFrom = txtLocationFrom.Text
    End Sub

    Private Sub txtLocationTo_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtLocationTo.TextChanged
        frmMain.Header.LocationTo = txtLocationTo.Text
    End Sub

    Private Sub txtheadernotes_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtheadernotes.TextChanged
        frmMain.Header.Notes = txtheadernotes.Text
    End Sub


End Class
