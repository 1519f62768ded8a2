Public Class frmAddEvent

    Private Sub frmAddEvent_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    '#### OK ######################################################################
    Public Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Dim tmpLoc As Double
        Dim tmpIndex As Integer

        Try
            ' Text is in kilometres, so 1245 m is entered as 1.245, a dotted decimal in any culture;
            ' other text is read in the current culture. Empty or non-numeric text throws here.
            If Not Double.TryParse(Location.Text, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, tmpLoc) Then tmpLoc = Convert.ToDouble(Location.Text)
        Catch ex As Exception
            MessageBox.Show("Location is invalid. Please enter a location in kilometers." & vbCrLf & vbCrLf & _
                            "Example:" & vbCrLf & _
                            "For an event at 1245 meters you would enter 1.245", _
                            "Input Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Leaves the dialog open so the entry can be corrected.
            Exit Sub
        End Try

        If cmbEventType.SelectedIndex < 0 Then
            MessageBox.Show("Please select an event type.", "Input Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' CShort throws on values above 32767.
        tmpIndex = frmMain.GetEventIndexFromDistance_Faster(tmpLoc)
        ' The type code is the combo's item position (Reflection=0 through "???"=5), so reordering
        ' the items changes the codes.
        frmMain.AddNewEvent(CShort(cmbEventType.SelectedIndex), CShort(tmpIndex))
        Me.Close()
    End Sub

    '#### Handler for enter keypress
    Sub EnterKeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles cmbEventType.KeyDown, MyBase.KeyDown
        ' If Pressed key is Enter
        If e.KeyCode = Keys.Enter Then
            ' Call sub that handles click event of button
            OK_Button_Click(sender, e)
        End If
    End Sub


    '#### Cancel ######################################################################
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.Close()
    End Sub
End Class
