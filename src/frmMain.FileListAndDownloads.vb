Imports System.IO

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " ***Variables***"

    Private d As ArrayList


#End Region

#Region " ***Functions***"

    Delegate Sub SynchCallBack()

    Public Sub UpdateFileList(ByVal ParentNode As TreeNode, ByVal TypeExt As String)

        Dim FileList() As String, FolderList() As String

        Try

            'remove folders that no longer exist (over a copy, as removing a node shifts the live collection)
            For Each n As TreeNode In ParentNode.Nodes.Cast(Of TreeNode).ToArray
                If Directory.Exists(n.Name) Then
                    'This folder still exists.  Does it have a valid directory to be a member of the OTDR tree?  If not, remove it
                    If ProbeForValidFiles(n.Name, TypeExt) Then
                        UpdateFileList(n, TypeExt)
                    Else
                        Try
                            n.Remove()
                        Catch handledexception As Exception

                        End Try
                    End If
                ElseIf Not (File.Exists(n.Name)) Then
                    'The original file doesn't exist at all anymore, remove it
                    If n.Parent Is Nothing Then
                        Try
                            n.Remove()
                        Catch handledexception As Exception

                        End Try
                        Continue For
                    End If
                    'Workaround for the error "A TreeNode cannot be its own parent or child" thrown when the parent is null but not set to null
                    If n.Parent.Parent Is Nothing Then
                        Try
                            n.Remove()
                        Catch handledexception As Exception

                        End Try
                        Continue For
                    End If

                    If n.Parent.Nodes.Count = 1 Then
                        'This is the only remaining trace node under it's parent so the parent folder needs removal as well
                        Try
                            n.Parent.Remove()
                        Catch handledexception As Exception

                        End Try
                        Continue For
                    Else
                        Try
                            n.Remove()
                        Catch handledexception As Exception

                        End Try
                    End If
                End If
            Next

            FolderList = Directory.GetDirectories(ParentNode.Name)
            'add subfolders
            FileList = Directory.GetFiles(ParentNode.Name)
            For Each sfilename As String In FolderList
                Dim bFound As Boolean = False
                For Each nselectednode As TreeNode In ParentNode.Nodes
                    If String.Compare(sfilename, nselectednode.Name) = 0 Then
                        'Found matching filename so we don't need to add anything
                        bFound = True
                        Exit For
                    End If
                Next
                If bFound Then Continue For

                Try
                    If ProbeForValidFiles(sfilename, TypeExt) Then
                        AddNewFolder(sfilename, ParentNode, TypeExt)
                        TreeNodesModified.Add(ParentNode)
                    End If
                Catch handledexception As Exception

                End Try
            Next

            For Each sfilename As String In FileList
                'add files
                Dim bFound As Boolean = False
                If Not (ExtensionEquals(sfilename, TypeExt)) Then Continue For
                For Each nselectednode As TreeNode In ParentNode.Nodes
                    If String.Compare(sfilename, nselectednode.Name) = 0 Then
                        'Found matching filename so we don't need to add anything
                        bFound = True
                        Exit For
                    End If
                Next
                If bFound Then Continue For

                If ExtensionEquals(sfilename, "###") Then

                    'This is a new file extension from the OVX instrument that saves both the scope image and the LTS data
                    'First check to see this is a data file the first time time around and add the .TRC file
                    'We insert a .TRC to the end of the file name so it is distinguished from the initial file name

                    If Not (System.IO.File.Exists(sfilename & ".TRC")) Then

                        Dim fileData(8447) As Byte

                        Dim binaryReader As BinaryReader = New BinaryReader(New System.IO.FileStream(sfilename, _
                                                                       System.IO.FileMode.Open))
                        fileData = binaryReader.ReadBytes(8448)
                        binaryReader.Close()

                        SaveOTDRFileFromOVXInstrumentFile(sfilename & ".TRC", fileData)
                        'We don't want to invoke this because it will cause threads to wait for the function to execute since this form falls under the UI thread 
                        'The other threads in this call fall under a different control's UI thread according to our design

                    End If

                ElseIf ExtensionEquals(sfilename.ToUpper, ".LTS") Then

                    'Inspect the file for tags for the event file format.  Only if tags exist should we add the file to the tree
                    'This inspection method is required because this LTS extension is also shared with the script runner utility which uses a different file format

                    Dim fileReader As System.IO.StreamReader
                    Dim sFileString As String

                    fileReader = New System.IO.StreamReader(sfilename)
                    sFileString = fileReader.ReadToEnd()
                    fileReader.Close()

                    If sFileString.IndexOf("<F") <> -1 Then
                        TreeView1.Invoke(New TreeViewNodesAddIndirect_Delegate(AddressOf TreeViewNodesAddIndirect), ParentNode, _
                            System.IO.Path.GetFullPath(sfilename), _
                            System.IO.Path.GetFileName(sfilename), _
                            12)

                        TreeNodesModified.Add(ParentNode)
                    End If

                Else
                    TreeView1.Invoke(New TreeViewNodesAddIndirect_Delegate(AddressOf TreeViewNodesAddIndirect), ParentNode, _
                System.IO.Path.GetFullPath(sfilename), System.IO.Path.GetFileName(sfilename), 12)

                    TreeNodesModified.Add(ParentNode)
                End If
            Next

        Catch ex As Exception
            MessageBox.Show("Error: " + ex.Message)
        End Try

    End Sub

    Public Sub AddNewFolder(ByVal FolderPath As String, ByVal ParentNode As TreeNode, ByVal TypeExt As String)

        Dim FileList() As String, FolderList() As String

        FolderList = Directory.GetDirectories(FolderPath)
        FileList = Directory.GetFiles(FolderPath)
        ParentNode = TreeView1.Invoke(New TreeViewNodesAddIndirect_Delegate(AddressOf TreeViewNodesAddIndirect), ParentNode, _
            System.IO.Path.GetFullPath(FolderPath), System.IO.Path.GetFileNameWithoutExtension(FolderPath), 10)

        For Each sfilename As String In FolderList
            If ProbeForValidFiles(sfilename, TypeExt) Then AddNewFolder(sfilename, ParentNode, TypeExt)
        Next

        For Each sfilename As String In FileList

            If Not (ExtensionEquals(sfilename, TypeExt)) Then Continue For

            If ExtensionEquals(sfilename, "###") Then

                'This is a new file extension from the OVX instrument that saves both the scope image and the LTS data
                'First check to see this is a data file the first time time around and add the .TRC file
                'We insert a .TRC to the end of the file name so it is distinguished from the initial file name

                If Not (System.IO.File.Exists(sfilename & ".TRC")) Then

                    Dim fileData(8447) As Byte

                    Dim binaryReader As BinaryReader = New BinaryReader(New System.IO.FileStream(sfilename, _
                                                                                                 System.IO.FileMode.Open))
                    fileData = binaryReader.ReadBytes(8448)
                    binaryReader.Close()

                    SaveOTDRFileFromOVXInstrumentFile(sfilename & ".TRC", fileData)
                    'We don't want to invoke this because it will cause threads to wait for the function to execute since this form falls under the UI thread 
                    'The other threads in this call fall under a different control's UI thread according to our design

                End If

            ElseIf ExtensionEquals(sfilename.ToUpper, ".LTS") Then

                'Inspect the file for tags for the event file format.  Only if tags exist should we add the file to the tree
                'This inspection method is required because this LTS extension is also shared with the script runner utility which uses a different file format

                Dim fileReader As System.IO.StreamReader
                Dim sFileString As String

                fileReader = New System.IO.StreamReader(sfilename)
                sFileString = fileReader.ReadToEnd()
                fileReader.Close()

                If sFileString.IndexOf("<F") <> -1 Then TreeView1.Invoke(New TreeViewNodesAddIndirect_Delegate(AddressOf TreeViewNodesAddIndirect), ParentNode, _
                    System.IO.Path.GetFullPath(sfilename), System.IO.Path.GetFileName(sfilename), 12)
            Else
                TreeView1.Invoke(New TreeViewNodesAddIndirect_Delegate(AddressOf TreeViewNodesAddIndirect), ParentNode, _
                System.IO.Path.GetFullPath(sfilename), System.IO.Path.GetFileName(sfilename), 12)
            End If
        Next

    End Sub


    Public Function ProbeForValidFiles(ByVal FolderPath As String, ByVal TypeExt As String) As Boolean

        Dim FileList() As String, FolderList() As String

        FolderList = Directory.GetDirectories(FolderPath)
        FileList = Directory.GetFiles(FolderPath)

        If FolderList.Length = 0 And FileList.Length = 0 Then
            Return False
        End If

        If FolderList.Length > 0 Then

            For Each sfilename As String In FolderList
                If ProbeForValidFiles(sfilename, TypeExt) Then
                    Return True
                End If
            Next

        End If

        If FileList.Length > 0 Then
            For Each sfilename As String In FileList
                If ExtensionEquals(sfilename, TypeExt) Then

                    If ExtensionEquals(sfilename.ToUpper, ".LTS") Then

                        'Inspect the file for tags for the event file format.  Only if tags exist should we add the file to the tree
                        'This inspection method is required because this LTS extension is also shared with the script runner utility which uses a different file format

                        Dim fileReader As System.IO.StreamReader
                        Dim sFileString As String

                        fileReader = New System.IO.StreamReader(sfilename)
                        sFileString = fileReader.ReadToEnd()
                        fileReader.Close()

                        If sFileString.IndexOf("<F") <> -1 Then Return True

                    Else

                        Return True

                    End If
                End If
            Next
            'If we get here then there are no valid subfolders OR files
            Return False
        End If


    End Function

    Private Function IsPathInsideFolder(ByVal TargetPath As String, ByVal FolderPath As String) As Boolean

        Try
            Dim baseFull As String = Path.GetFullPath(FolderPath + "\")
            Dim targetFull As String = Path.GetFullPath(TargetPath).TrimEnd(Path.DirectorySeparatorChar)
            Return targetFull.Length > baseFull.Length AndAlso _
                targetFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try

    End Function

    Function IsInAlphaOrder(ByVal Object1 As TreeNode, _
                            ByVal Object2 As TreeNode) As Boolean

        Dim bObject1Folder As Boolean = IO.Directory.Exists(Object1.Name)
        Dim bObject2Folder As Boolean = IO.Directory.Exists(Object2.Name)

        If bObject1Folder = True And bObject2Folder = False Then Return True
        If bObject1Folder = False And bObject2Folder = True Then Return False

        If String.Compare(Object1.Text, _
                          Object2.Text, StringComparison.OrdinalIgnoreCase) _
                          <= 0 Then Return True Else Return False

    End Function

    Function IsInTimestampOrder(ByVal Object1, _
                                ByVal Object2)

        Dim sObject1 As String
        Dim sObject2 As String

        Dim bObject1Folder As Boolean = IO.Directory.Exists(Object1.Name)
        Dim bObject2Folder As Boolean = IO.Directory.Exists(Object2.Name)

        If bObject1Folder = True And bObject2Folder = False Then Return True
        If bObject1Folder = False And bObject2Folder = True Then Return False

        Dim fileReader As System.IO.StreamReader

        fileReader = New System.IO.StreamReader(Convert.ToString(Object1.Name))
        sObject1 = fileReader.ReadToEnd()
        fileReader.Close()

        fileReader = New System.IO.StreamReader(Convert.ToString(Object2.Name))
        sObject2 = fileReader.ReadToEnd()
        fileReader.Close()

        Dim StartTest As Date
        Dim EndTest As Date

        StartTest = Date.Parse(MyGetParam(sObject1, "[TimeStamp]", "[/TimeStamp]"))
        EndTest = Date.Parse(MyGetParam(sObject2, "[TimeStamp]", "[/TimeStamp]"))

        If Date.Compare(StartTest, EndTest) > 0 Then Return True Else Return False

    End Function

    Sub AddLinkedNodes(ByVal Trace As TraceFile)

        'In addition to the file format revision of the trace, we now link a scope image of the acquisition
        'To see if this is available, we are checking for the existence of this tag in the header of the file

        If Trace.FileString.IndexOf("[scope]") > 0 Then

            'The scope information exists.  Add a child node and pair it to this parent node

            Dim SubNode As New TreeNode("[Scope Image]")

            SubNode.ImageIndex = 13
            SubNode.SelectedImageIndex = 13

            Trace.Node.Nodes.Add(SubNode)
            Trace.Node.Collapse()

        End If

        If Trace.FileString.IndexOf("[LTS]") > 0 Then

            'The LTS data exists.  Add a child node and pair it to this parent node

            Dim SubNode As New TreeNode("[LTS Data]")

            SubNode.ImageIndex = 14
            SubNode.SelectedImageIndex = 14

            Trace.Node.Nodes.Add(SubNode)
            Trace.Node.Collapse()

        End If

    End Sub

    Public Sub Download5000ALTSFile()

        Dim lenStr(1) As Byte
        Dim lenInt As Integer
        Dim binLen As Integer
        Dim lenBin(1) As Byte
        Dim fileName As String
        Dim filePath As String
        Dim fileDir As String
        Dim bin As Integer
        Dim chr As Byte

        Me.Invoke(New UpdateConnectionToolTip_Delegate2(AddressOf UpdateConnectionToolTip2), "Downloading LTS file", TSB_ConnectionStatus.Bounds.X, TSB_ConnectionStatus.Bounds.Y + 30, 60000)

        If TreeView1.SelectedNodes.Count = 0 Then
            fileDir = My.Settings.FileDirectory
        Else
            If Directory.Exists(TreeView1.SelectedNodes(0).Name) = True Then
                fileDir = TreeView1.SelectedNodes(0).Name
            Else
                If TreeView1.SelectedNodes(0).Parent Is Nothing Then
                    fileDir = My.Settings.FileDirectory
                Else
                    If Directory.Exists(TreeView1.SelectedNodes(0).Parent.Name) = True Then
                        fileDir = TreeView1.SelectedNodes(0).Parent.Name
                    Else
                        fileDir = My.Settings.FileDirectory
                    End If
                End If
            End If
        End If

        ' first step is to read the length of the name, confident that we already have at least 2 bytes
        lenInt = CInt(SerialPortData.Read(0))
        SerialPortData.Remove(0, 0)
        Array.Resize(lenStr, lenInt)
        ' next step is to read the name itself
        While SerialPortData.GetWriteIndex < lenInt + 4
            Me.GetNewBytes(False)
        End While
        For bin = 0 To lenInt - 1
            chr = CByte(SerialPortData.Read(bin))
            If chr = 0 Then Exit For
            lenStr(bin) = chr
        Next

        SerialPortData.Remove(0, CUInt(lenInt - 1))
        lenInt = bin ' this could have been on the way to an early termination

        ' third step on the way is to find out how long the string is going to be and read it
        binLen = CInt(SerialPortData.Read(0))
        binLen <<= 8
        binLen = binLen Or SerialPortData.Read(1)
        binLen <<= 8
        binLen = binLen Or SerialPortData.Read(2)
        binLen <<= 8
        binLen = binLen Or SerialPortData.Read(3)

        SerialPortData.Remove(0, 3)

        Array.Resize(lenBin, binLen)
        While SerialPortData.GetWriteIndex < binLen
            GetNewBytes(False)
        End While
        For bin = 0 To binLen - 1
            lenBin(bin) = SerialPortData.Read(bin)
        Next
        SerialPortData.Remove(0, CUInt(binLen - 1))

        Array.Resize(lenStr, lenInt)

        fileName = System.Text.Encoding.ASCII.GetString(lenStr)

        filePath = fileDir + "\" + fileName + ".lts"
        Me.Invoke(New HideConnectionToolTip_Delegate(AddressOf HideConnectionToolTip))

        Try
            If Not IsPathInsideFolder(filePath, fileDir) Then
                Throw New IOException("Invalid file name: " + fileName)
            End If
            File.WriteAllBytes(filePath, lenBin)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Public Sub Download5100SCPFile()

        Dim lenStr(1) As Byte
        Dim lenInt As Integer
        Dim binLen As Integer
        Dim lenBin(1) As Byte
        Dim fileName As String
        Dim filePath As String
        Dim fileDir As String
        Dim idx As Integer
        Dim red, grn, blu As Byte

        Me.Invoke(New UpdateConnectionToolTip_Delegate2(AddressOf UpdateConnectionToolTip2), "Downloading Scope file", TSB_ConnectionStatus.Bounds.X, TSB_ConnectionStatus.Bounds.Y + 30, 60000)

        If TreeView1.SelectedNodes.Count = 0 Then
            fileDir = My.Settings.FileDirectory
        Else
            If Directory.Exists(TreeView1.SelectedNodes(0).Name) = True Then
                fileDir = TreeView1.SelectedNodes(0).Name
            Else
                If TreeView1.SelectedNodes(0).Parent Is Nothing Then
                    fileDir = My.Settings.FileDirectory
                Else
                    If Directory.Exists(TreeView1.SelectedNodes(0).Parent.Name) = True Then
                        fileDir = TreeView1.SelectedNodes(0).Parent.Name
                    Else
                        fileDir = My.Settings.FileDirectory
                    End If
                End If
            End If
        End If

        ' first step is to read the length of the name, confident that we already have at least 2 bytes
        lenInt = CInt(SerialPortData.Read(0))
        SerialPortData.Remove(0, 0)
        Array.Resize(lenStr, lenInt)
        ' next step is to read the name itself
        While SerialPortData.GetWriteIndex < lenInt + 4
            Me.GetNewBytes(False)
        End While
        For idx = 0 To lenInt - 1
            Dim chr = CByte(SerialPortData.Read(idx))
            If chr = 0 Then Exit For
            lenStr(idx) = chr
        Next

        SerialPortData.Remove(0, CUInt(lenInt - 1))
        lenInt = idx ' this could have been on the way to an early termination

        ' third step on the way is to find out how long the string is going to be and read it
        binLen = CInt(SerialPortData.Read(0))
        binLen <<= 8
        binLen = binLen Or SerialPortData.Read(1)
        binLen <<= 8
        binLen = binLen Or SerialPortData.Read(2)
        binLen <<= 8
        binLen = binLen Or SerialPortData.Read(3)

        SerialPortData.Remove(0, 3)

        Array.Resize(lenBin, binLen)
        While SerialPortData.GetWriteIndex < binLen
            GetNewBytes(False)
        End While
        For idx = 0 To binLen - 1
            lenBin(idx) = SerialPortData.Read(idx)
        Next

        SerialPortData.Remove(0, CUInt(binLen - 1))

        Array.Resize(lenStr, lenInt)
        fileName = System.Text.Encoding.ASCII.GetString(lenStr)

        filePath = fileDir + "\" + fileName + ".bmp"
        Me.Invoke(New HideConnectionToolTip_Delegate(AddressOf HideConnectionToolTip))

        ' assemble bitmap
        Dim bmp As New Bitmap(240, 200, Imaging.PixelFormat.Format24bppRgb)

        For idx = 0 To CInt(binLen - 1)
            Dim x, y As Integer
            y = CInt(Math.Floor((idx) / 3 / 240))
            x = CInt(((idx) / 3 - y * 240))
            red = CByte(lenBin(idx))
            idx = idx + 1
            grn = CByte(lenBin(idx))
            idx = idx + 1
            blu = CByte(lenBin(idx))
            Dim color = System.Drawing.Color.FromArgb(255, red, grn, blu)
            bmp.SetPixel(CInt(x), CInt(y), color)
        Next

        Try
            If Not IsPathInsideFolder(filePath, fileDir) Then
                Throw New IOException("Invalid file name: " + fileName)
            End If
            bmp.Save(filePath.Replace("\"c, Path.DirectorySeparatorChar), System.Drawing.Imaging.ImageFormat.Bmp)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Public Sub Download7000APJTFile()

        Dim lenStr(1) As Byte
        Dim lenInt As Integer
        Dim idx As Integer
        Dim chr As Byte
        Dim projectDir As String
        Dim fileDir As String

        If TreeView1.SelectedNodes.Count = 0 Then
            fileDir = My.Settings.FileDirectory
        Else
            If Directory.Exists(TreeView1.SelectedNodes(0).Name) = True Then
                fileDir = TreeView1.SelectedNodes(0).Name
            Else
                If TreeView1.SelectedNodes(0).Parent Is Nothing Then
                    fileDir = My.Settings.FileDirectory
                Else
                    If Directory.Exists(TreeView1.SelectedNodes(0).Parent.Name) = True Then
                        fileDir = TreeView1.SelectedNodes(0).Parent.Name
                    Else
                        fileDir = My.Settings.FileDirectory
                    End If
                End If
            End If
        End If

        Me.Invoke(New UpdateConnectionToolTip_Delegate(AddressOf UpdateConnectionToolTip), "Starting project download", TSB_ConnectionStatus.Bounds.X, TSB_ConnectionStatus.Bounds.Y + 30)

        ' first step is to read the length of the name, confident that we already have at least 2 bytes
        lenInt = CInt(SerialPortData.Read(0))
        SerialPortData.Remove(0, 0)
        Array.Resize(lenStr, lenInt)
        ' next step is to read the name itself
        While SerialPortData.GetWriteIndex < lenInt
            Me.GetNewBytes(False)
        End While
        For idx = 0 To lenInt - 1
            chr = CByte(SerialPortData.Read(idx))
            If chr = 0 Then Exit For
            lenStr(idx) = chr
        Next

        SerialPortData.Remove(0, CUInt(lenInt - 1))
        lenInt = idx ' this could have been on the way to an early termination

        Array.Resize(lenStr, lenInt)

        projectDir = fileDir + "\" + System.Text.Encoding.ASCII.GetString(lenStr) + "\"
        If Not IsPathInsideFolder(projectDir, fileDir) Then
            MessageBox.Show("Invalid project name: " + System.Text.Encoding.ASCII.GetString(lenStr), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        System.IO.Directory.CreateDirectory(projectDir)
        My.Settings.FileDirectory = projectDir

        TreeView1.SelectedNodes.Clear()

    End Sub

    Public Sub Download7000ASORFile()

        Dim lenStr(1) As Byte
        Dim lenInt As Integer
        Dim binLen As Integer
        Dim lenBin(1) As Byte
        Dim fileName As String
        Dim filePath As String
        Dim fileDir As String
        Dim bin As Integer
        Dim chr As Byte

        Me.Invoke(New UpdateConnectionToolTip_Delegate2(AddressOf UpdateConnectionToolTip2), "Downloading trace", TSB_ConnectionStatus.Bounds.X, TSB_ConnectionStatus.Bounds.Y + 30, 60000)

        If TreeView1.SelectedNodes.Count = 0 Then
            fileDir = My.Settings.FileDirectory
        Else
            If Directory.Exists(TreeView1.SelectedNodes(0).Name) = True Then
                fileDir = TreeView1.SelectedNodes(0).Name
            Else
                If TreeView1.SelectedNodes(0).Parent Is Nothing Then
                    fileDir = My.Settings.FileDirectory
                Else
                    If Directory.Exists(TreeView1.SelectedNodes(0).Parent.Name) = True Then
                        fileDir = TreeView1.SelectedNodes(0).Parent.Name
                    Else
                        fileDir = My.Settings.FileDirectory
                    End If
                End If
            End If
        End If

        ' first step is to read the length of the name, confident that we already have at least 2 bytes
        lenInt = CInt(SerialPortData.Read(0))
        SerialPortData.Remove(0, 0)
        Array.Resize(lenStr, lenInt)
        ' next step is to read the name itself
        While SerialPortData.GetWriteIndex < lenInt + 4
            Me.GetNewBytes(False)
        End While
        For bin = 0 To lenInt - 1
            chr = CByte(SerialPortData.Read(bin))
            If chr = 0 Then Exit For
            lenStr(bin) = chr
        Next

        SerialPortData.Remove(0, CUInt(lenInt - 1))
        lenInt = bin ' this could have been on the way to an early termination

        ' third step on the way is to find out how long the string is going to be and read it
        binLen = CInt(SerialPortData.Read(0))
        binLen <<= 8
        binLen = binLen Or SerialPortData.Read(1)
        binLen <<= 8
        binLen = binLen Or SerialPortData.Read(2)
        binLen <<= 8
        binLen = binLen Or SerialPortData.Read(3)

        ' subtract 41 for the PJT header needed to convert it to an SOR file
        binLen = binLen - 41
        SerialPortData.Remove(0, 3)

        Array.Resize(lenBin, binLen)
        While SerialPortData.GetWriteIndex < binLen
            GetNewBytes(False)
        End While
        For bin = 0 To binLen - 1
            lenBin(bin) = SerialPortData.Read(bin)
        Next
        SerialPortData.Remove(0, CUInt(binLen - 1))

        Array.Resize(lenStr, lenInt)

        fileName = System.Text.Encoding.ASCII.GetString(lenStr)

        filePath = fileDir + "\" + fileName + ".sor"
        Me.Invoke(New HideConnectionToolTip_Delegate(AddressOf HideConnectionToolTip))

        Try
            If Not IsPathInsideFolder(filePath, fileDir) Then
                Throw New IOException("Invalid file name: " + fileName)
            End If
            File.WriteAllBytes(filePath, lenBin)

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

End Class
