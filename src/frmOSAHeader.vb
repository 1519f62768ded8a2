''' <summary>
''' A dialog for viewing and editing the header fields of the main form's loaded file data. On load
''' it copies each HeaderData field into its text box. Saving copies the boxes back into HeaderData,
''' rewrites the header text at the tail of the file on disk, and closes the form. Cancel closes
''' without touching either. HeaderData is shared state owned by frmMain, so edits made here are
''' visible there once saved.
''' </summary>
Public Class frmOSAHeader

    Public MainEnabledOnEnter As Boolean = False

    Private Sub Header_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        LoadCells()
    End Sub

    ''' <summary>
    ''' Each text box is filled from the HeaderData field of the same meaning, except txtJobNumber,
    ''' which shows Description.
    ''' </summary>
    Private Sub LoadCells()
        txtCableId.Text = My.Forms.frmMain.OSAFileData.HeaderData.CableID
        txtCableType.Text = My.Forms.frmMain.OSAFileData.HeaderData.CableType
        txtCompanyName.Text = My.Forms.frmMain.OSAFileData.HeaderData.Company
        txtCustomer.Text = My.Forms.frmMain.OSAFileData.HeaderData.Customer
        txtFiberID.Text = My.Forms.frmMain.OSAFileData.HeaderData.FiberID
        txtFiberType.Text = My.Forms.frmMain.OSAFileData.HeaderData.FiberType
        txtheadernotes.Text = My.Forms.frmMain.OSAFileData.HeaderData.Notes
        txtJobNumber.Text = My.Forms.frmMain.OSAFileData.HeaderData.Description
        txtLocationFrom.Text = My.Forms.frmMain.OSAFileData.HeaderData.LocationFrom
        txtLocationTo.Text = My.Forms.frmMain.OSAFileData.HeaderData.LocationTo
        txtModelNumber.Text = My.Forms.frmMain.OSAFileData.HeaderData.Model
        txtOperator.Text = My.Forms.frmMain.OSAFileData.HeaderData.OperatorName
        txtSerialNumber.Text = My.Forms.frmMain.OSAFileData.HeaderData.Serial
        txtTestDate.Text = My.Forms.frmMain.OSAFileData.HeaderData.TestDate
    End Sub

    ''' <summary>
    ''' HeaderData is updated before SaveHeaderInfo is called, because SaveHeaderInfo writes from
    ''' HeaderData and not from the text boxes. Reversing the order would write the old values to
    ''' disk.
    ''' </summary>
    Private Sub SaveChanges_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SaveChanges.Click
        My.Forms.frmMain.OSAFileData.HeaderData.CableID = txtCableId.Text
        My.Forms.frmMain.OSAFileData.HeaderData.CableType = txtCableType.Text
        My.Forms.frmMain.OSAFileData.HeaderData.Company = txtCompanyName.Text
        My.Forms.frmMain.OSAFileData.HeaderData.Customer = txtCustomer.Text
        My.Forms.frmMain.OSAFileData.HeaderData.Description = txtJobNumber.Text
        My.Forms.frmMain.OSAFileData.HeaderData.FiberID = txtFiberID.Text
        My.Forms.frmMain.OSAFileData.HeaderData.FiberType = txtFiberType.Text
        My.Forms.frmMain.OSAFileData.HeaderData.LocationFrom = txtLocationFrom.Text
        My.Forms.frmMain.OSAFileData.HeaderData.LocationTo = txtLocationTo.Text
        My.Forms.frmMain.OSAFileData.HeaderData.Model = txtModelNumber.Text
        My.Forms.frmMain.OSAFileData.HeaderData.Notes = txtheadernotes.Text
        My.Forms.frmMain.OSAFileData.HeaderData.OperatorName = txtOperator.Text
        My.Forms.frmMain.OSAFileData.HeaderData.Serial = txtSerialNumber.Text
        My.Forms.frmMain.OSAFileData.HeaderData.TestDate = txtTestDate.Text
        SaveHeaderInfo()
        Close()
    End Sub

    Public Sub SaveHeaderInfo()
        ' The file at FilePath must already exist, because FileMode.Open throws if it does not.
        Dim fs As System.IO.FileStream = System.IO.File.Open(My.Forms.frmMain.OSAFileData.FilePath, System.IO.FileMode.Open, System.IO.FileAccess.ReadWrite)
        ' Truncating to 1056 bytes keeps the leading 1056 bytes and removes any header text
        ' written by an earlier save. Byte 170 then goes at offset 1056, so the file ends up
        ' exactly 1057 bytes long.
        fs.SetLength(1056)
        fs.Seek(1056, System.IO.SeekOrigin.Begin)
        fs.WriteByte(170)
        fs.Close()
        ' Opening with append set to True starts the writer at the end of the file, which is
        ' offset 1057, just after the marker byte. The Seek to 1057 lands on that same position.
        Dim sw As New System.IO.StreamWriter(My.Forms.frmMain.OSAFileData.FilePath, True)
        sw.BaseStream.Seek(1057, System.IO.SeekOrigin.Begin)
        ' Each field is written as one line, in a fixed order that differs from the order of the
        ' text boxes. Changing this order changes the layout that follows the marker byte.
        sw.WriteLine(My.Forms.frmMain.OSAFileData.HeaderData.CableID)
        sw.WriteLine(My.Forms.frmMain.OSAFileData.HeaderData.CableType)
        sw.WriteLine(My.Forms.frmMain.OSAFileData.HeaderData.Company)
        sw.WriteLine(My.Forms.frmMain.OSAFileData.HeaderData.Customer)
        sw.WriteLine(My.Forms.frmMain.OSAFileData.HeaderData.Description)
        sw.WriteLine(My.Forms.frmMain.OSAFileData.HeaderData.FiberID)
        sw.WriteLine(My.Forms.frmMain.OSAFileData.HeaderData.FiberType)
        sw.WriteLine(My.Forms.frmMain.OSAFileData.HeaderData.LocationFrom)
        sw.WriteLine(My.Forms.frmMain.OSAFileData.HeaderData.LocationTo)
        sw.WriteLine(My.Forms.frmMain.OSAFileData.HeaderData.Model)
        sw.WriteLine(My.Forms.frmMain.OSAFileData.HeaderData.Notes)
        sw.WriteLine(My.Forms.frmMain.OSAFileData.HeaderData.OperatorName)
        sw.WriteLine(My.Forms.frmMain.OSAFileData.HeaderData.Serial)
        sw.WriteLine(My.Forms.frmMain.OSAFileData.HeaderData.TestDate)
        sw.Close()
    End Sub

    ''' <summary>
    ''' Closing here leaves HeaderData and the file unchanged, and the text box edits are discarded.
    ''' </summary>
    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Cancel.Click
        Close()
    End Sub

    Private Sub Header_Closing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
    End Sub

End Class
