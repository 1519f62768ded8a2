Public Class frmMassRename

    Private Sub frmMassRename_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        tbFind.Text = ""
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim cols As New Collection
        Dim newname As String = tbReplace.Text

        If (InStr(newname, "\") Or InStr(newname, "/") Or InStr(newname, ":") Or InStr(newname, "*") Or InStr(newname, "?") Or InStr(newname, Chr(34)) Or InStr(newname, "<") Or InStr(newname, ">") Or InStr(newname, "|")) Then
            MessageBox.Show("Filenames cannot contain the characters" + vbLf + "/ \ : ? "" <> or |", "Invalid File Name", MessageBoxButtons.OK)
            Exit Sub
        End If

        For Each tn As TreeNode In frmMain.TreeView1.SelectedNodes
            Dim strExt As String = System.IO.Path.GetExtension(tn.Name)
            Dim strName As String = System.IO.Path.GetFileNameWithoutExtension(tn.Name)
            Dim strNewName As String = Replace(strName.ToLower(), tbFind.Text.ToLower(), newname) & strExt

            For Each tf As TraceFile In frmMain.LoadedTraces
                ' This file is an already loaded trace.  Leave the file alone
                If tn.Name = tf.Node.Name Then
                    strNewName = tn.Name
                    Exit For
                End If
            Next

            If System.IO.Path.GetFileName(tn.Name) <> System.IO.Path.GetFileName(strNewName) Then
                Try
                    My.Computer.FileSystem.RenameFile(tn.Name, strNewName)
                Catch ex As Exception
                    MessageBox.Show("Error Creating File:" & vbCrLf & vbCrLf & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If

        Next

        Me.Close()
    End Sub

End Class
