' Reads a text file and shows absolute and relative readings for six wavelengths in a six-row
' grid. The file path is the Name of the parent of the first selected node in the main form's
' tree. Each value is cut out between a start tag and an end tag by GetParam, and its last three
' characters are dropped before numeric conversion. A third column gets the relative minus
' absolute difference when both values parsed. 9999 marks a number that is missing or did not
' convert.
Imports System.IO

Public Class frmLTSView

    Private Sub frmLTSView_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The rows must exist before their header cells are set and before LoadLTSDataFromFile
        ' writes to rows 0 to 5 by index; row order matches the wavelength order used there.
        DataGridView1.Rows.Add()
        DataGridView1.Rows.Add()
        DataGridView1.Rows.Add()
        DataGridView1.Rows.Add()
        DataGridView1.Rows.Add()
        DataGridView1.Rows.Add()
        DataGridView1.Rows.Item(0).HeaderCell.Value = "850"
        DataGridView1.Rows.Item(1).HeaderCell.Value = "1300"
        DataGridView1.Rows.Item(2).HeaderCell.Value = "1310"
        DataGridView1.Rows.Item(3).HeaderCell.Value = "1490"
        DataGridView1.Rows.Item(4).HeaderCell.Value = "1550"
        DataGridView1.Rows.Item(5).HeaderCell.Value = "1625"

        LoadLTSDataFromFile()
    End Sub

    Sub LoadLTSDataFromFile()
        Dim FileContents As String = ""
        Dim StartLocation As Integer = 0

        Try
            ' Any failure, such as no selected node, a node without a parent or an unreadable
            ' file, lands in the Catch; the message is shown and the grid rows stay blank.
            Dim FileStreamReader As StreamReader = New StreamReader(frmMain.TreeView1.SelectedNodes(0).Parent.Name)
            FileContents = FileStreamReader.ReadToEnd
            FileStreamReader.Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK)
            Exit Sub
        End Try

        ' The marker only decides whether to continue; the later tag searches scan the whole file,
        ' not from this position.
        StartLocation = FileContents.IndexOf("[LTS]")
        If StartLocation = -1 Then
            Exit Sub
        End If

        Dim Absolute850 As String = GetParam(FileContents, "[LTS:850:ABS]", "[/LTS:850:ABS]")
        Dim Absolute1300 As String = GetParam(FileContents, "[LTS:1300:ABS]", "[/LTS:1300:ABS]")
        Dim Absolute1310 As String = GetParam(FileContents, "[LTS:1310:ABS]", "[/LTS:1310:ABS]")
        Dim Absolute1490 As String = GetParam(FileContents, "[LTS:1490:ABS]", "[/LTS:1490:ABS]")
        Dim Absolute1550 As String = GetParam(FileContents, "[LTS:1550:ABS]", "[/LTS:1550:ABS]")
        Dim Absolute1625 As String = GetParam(FileContents, "[LTS:1625:ABS]", "[/LTS:1625:ABS]")
        Dim Relative850 As String = GetParam(FileContents, "[LTS:850:REL]", "[/LTS:850:REL]")
        Dim Relative1300 As String = GetParam(FileContents, "[LTS:1300:REL]", "[/LTS:1300:REL]")
        Dim Relative1310 As String = GetParam(FileContents, "[LTS:1310:REL]", "[/LTS:1310:REL]")
        Dim Relative1490 As String = GetParam(FileContents, "[LTS:1490:REL]", "[/LTS:1490:REL]")
        Dim Relative1550 As String = GetParam(FileContents, "[LTS:1550:REL]", "[/LTS:1550:REL]")
        Dim Relative1625 As String = GetParam(FileContents, "[LTS:1625:REL]", "[/LTS:1625:REL]")

        'dBm values
        Dim dBm850 As Double = 9999
        ' 9999 marks a value that is absent or did not parse. The Reference column is filled only
        ' when neither the absolute nor the relative value is 9999.
        Dim dBm1300 As Double = 9999
        Dim dBm1310 As Double = 9999
        Dim dBm1490 As Double = 9999
        Dim dBm1550 As Double = 9999
        Dim dBm1625 As Double = 9999
        Dim dBrel850 As Double = 9999
        Dim dBrel1300 As Double = 9999
        Dim dBrel1310 As Double = 9999
        Dim dBrel1490 As Double = 9999
        Dim dBrel1550 As Double = 9999
        Dim dBrel1625 As Double = 9999

        Try
            If Absolute850.Length > 0 Then
                ' Dropping the last three characters strips a three-character suffix before CDbl,
                ' which follows the current culture. Text shorter than three characters makes
                ' Substring throw, and the value stays 9999.
                dBm850 = CDbl(Absolute850.Substring(0, Absolute850.Length - 3))
            End If
        Catch
            dBm850 = 9999
        End Try
        Try
            If Absolute1300.Length > 0 Then
                dBm1300 = CDbl(Absolute1300.Substring(0, Absolute1300.Length - 3))
            End If
        Catch
            dBm1300 = 9999
        End Try
        Try
            If Absolute1310.Length > 0 Then
                dBm1310 = CDbl(Absolute1310.Substring(0, Absolute1310.Length - 3))
            End If
        Catch
            dBm1310 = 9999
        End Try
        Try
            If Absolute1490.Length > 0 Then
                dBm1490 = CDbl(Absolute1490.Substring(0, Absolute1490.Length - 3))
            End If
        Catch
            dBm1490 = 9999
        End Try
        Try
            If Absolute1550.Length > 0 Then
                dBm1550 = CDbl(Absolute1550.Substring(0, Absolute1550.Length - 3))
            End If
        Catch
            dBm1550 = 9999
        End Try
        Try
            If Absolute1625.Length > 0 Then
                dBm1625 = CDbl(Absolute1625.Substring(0, Absolute1625.Length - 3))
            End If
        Catch
            dBm1625 = 9999
        End Try
        Try
            If Relative850.Length > 0 Then
                ' If CDbl throws, dBrel850 keeps its initial 9999 because the assignment never
                ' completes.
                dBrel850 = CDbl(Relative850.Substring(0, Relative850.Length - 3))
            End If
        Catch
            dBm850 = 9999
        End Try
        Try
            If Relative1300.Length > 0 Then
                dBrel1300 = CDbl(Relative1300.Substring(0, Relative1300.Length - 3))
            End If
        Catch
            dBm1300 = 9999
        End Try
        Try
            If Relative1310.Length > 0 Then
                dBrel1310 = CDbl(Relative1310.Substring(0, Relative1310.Length - 3))
            End If
        Catch
            dBm1310 = 9999
        End Try
        Try
            If Relative1490.Length > 0 Then
                dBrel1490 = CDbl(Relative1490.Substring(0, Relative1490.Length - 3))
            End If
        Catch
            dBm1490 = 9999
        End Try
        Try
            If Relative1550.Length > 0 Then
                dBrel1550 = CDbl(Relative1550.Substring(0, Relative1550.Length - 3))
            End If
        Catch
            dBm1550 = 9999
        End Try
        Try
            If Relative1625.Length > 0 Then
                dBrel1625 = CDbl(Relative1625.Substring(0, Relative1625.Length - 3))
            End If
        Catch
            dBm1625 = 9999
        End Try

        ' The raw tag text, suffix included, is shown even when it failed to parse; a missing tag
        ' shows an empty cell.
        DataGridView1.Rows.Item(0).Cells.Item(0).Value = Absolute850
        DataGridView1.Rows.Item(0).Cells.Item(1).Value = Relative850
        If dBm850 <> 9999 AndAlso dBrel850 <> 9999 Then
            ' Example: absolute -20 and relative -5 give -5 - (-20) = 15, shown as "15 dBm". If
            ' either value is 9999, the cell is left unset, so a genuine reading of exactly 9999
            ' would look missing.
            DataGridView1.Rows.Item(0).Cells.Item(2).Value = (dBrel850 - dBm850).ToString() & " dBm"
        End If
        DataGridView1.Rows.Item(1).Cells.Item(0).Value = Absolute1300
        DataGridView1.Rows.Item(1).Cells.Item(1).Value = Relative1300
        If dBm1300 <> 9999 AndAlso dBrel1300 <> 9999 Then
            DataGridView1.Rows.Item(1).Cells.Item(2).Value = (dBrel1300 - dBm1300).ToString() & " dBm"
        End If

        DataGridView1.Rows.Item(2).Cells.Item(0).Value = Absolute1310
        DataGridView1.Rows.Item(2).Cells.Item(1).Value = Relative1310
        If dBm1310 <> 9999 AndAlso dBrel1310 <> 9999 Then
            DataGridView1.Rows.Item(2).Cells.Item(2).Value = (dBrel1310 - dBm1310).ToString() & " dBm"
        End If
        DataGridView1.Rows.Item(3).Cells.Item(0).Value = Absolute1490
        DataGridView1.Rows.Item(3).Cells.Item(1).Value = Relative1490
        If dBm1490 <> 9999 AndAlso dBrel1490 <> 9999 Then
            DataGridView1.Rows.Item(3).Cells.Item(2).Value = (dBrel1490 - dBm1490).ToString() & " dBm"
        End If
        DataGridView1.Rows.Item(4).Cells.Item(0).Value = Absolute1550
        DataGridView1.Rows.Item(4).Cells.Item(1).Value = Relative1550
        If dBm1550 <> 9999 AndAlso dBrel1550 <> 9999 Then
            DataGridView1.Rows.Item(4).Cells.Item(2).Value = (dBrel1550 - dBm1550).ToString() & " dBm"
        End If
        DataGridView1.Rows.Item(5).Cells.Item(0).Value = Absolute1625
        DataGridView1.Rows.Item(5).Cells.Item(1).Value = Relative1625
        If dBm1625 <> 9999 AndAlso dBrel1625 <> 9999 Then
            ' The last row follows the same pattern; a cell stays unset when either of its values
            ' is 9999.
            DataGridView1.Rows.Item(5).Cells.Item(2).Value = (dBrel1625 - dBm1625).ToString() & " dBm"
        End If

    End Sub

    ''' <summary>
    ''' Returns the text between the first StartKey and the first EndKey, both found by searching
    ''' from the start of text. Example: for "[A]5[/A]" with keys "[A]" and "[/A]", StartLocation
    ''' becomes 0 + 3 = 3 and EndLocation is 4, so the result is Substring(3, 1) = "5". Returns an
    ''' empty string when either key is absent.
    ''' </summary>
    Public Function GetParam(ByVal text As String, ByVal StartKey As String, ByVal EndKey As String) As String
        Dim StartLocation As Integer
        Dim EndLocation As Integer

        StartLocation = text.IndexOf(StartKey)
        If StartLocation = -1 Then
            Return ""
        End If
        StartLocation += StartKey.Length
        EndLocation = text.IndexOf(EndKey)

        If EndLocation = -1 Then
            Return ""
        End If
        ' An end key found before the start key's end yields an empty string instead of a
        ' negative-length Substring; adjacent tags yield an empty string through the Substring
        ' below.
        If (EndLocation - StartLocation) < 0 Then
            Return ""
        End If
        Return text.Substring(StartLocation, EndLocation - StartLocation)
    End Function

End Class
