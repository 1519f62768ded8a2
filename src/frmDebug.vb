' Starts a dataflash dump from a debug form. The user picks a .bin target, whose path is kept in
' the shared FilePath, and the main form's serial port is sent one byte. The From and To text
' boxes copy their text into the shared AddressFrom and AddressTo strings on every edit.
Imports System.Runtime.InteropServices.Marshal
Imports System.IO
Imports System.IO.Ports
Public Class frmDebug
    Public Shared FilePath As String
    Public Shared AddressFrom As String
    Public Shared AddressTo As String

    Private Sub Button_DumpDataflash_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_DumpDataflash.Click
        SaveFileDialog1.Filter = "Binary File|*.bin"
        SaveFileDialog1.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        If SaveFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            FilePath = SaveFileDialog1.FileName
            ' This handler sends only the single byte: the addresses are not sent here, and
            ' nothing is written to FilePath.
            frmMain.SerialPort1.Write(New Byte() {60}, 0, 1) '60 = "<"
        End If
    End Sub

    '###################################################
    Private Sub TextBox_DumpDataflash_From_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox_DumpDataflash_From.TextChanged
        AddressFrom = TextBox_DumpDataflash_From.Text
    End Sub

    '###################################################
    Private Sub TextBox_DumpDataflash_To_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox_DumpDataflash_To.TextChanged
        AddressTo = TextBox_DumpDataflash_To.Text
    End Sub

End Class
