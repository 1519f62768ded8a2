''' <summary>
''' Shows batch conversion progress: the caller sets the bar's maximum with SetupProgressBar, then
''' calls UpdateFilename once per file; Cancel only sets CancelFlag, which the caller must poll.
''' </summary>
Public Class BatchConvertWaiting

    Public FileCount As Integer
    Public CancelFlag As Boolean = False

    Public Sub LoadForm(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ProgressBar.Minimum = 0
        ' With Maximum at 0, SetupProgressBar must run first, or the increment in UpdateFilename
        ' throws.
        ProgressBar.Maximum = 0
        ProgressBar.Value = 0
        Me.DoubleBuffered = True
    End Sub

    Public Sub SetupProgressBar(ByVal maximum As Integer)
        ProgressBar.Maximum = maximum
    End Sub

    Public Sub UpdateFilename(ByVal name As String)
        ' VB treats Nothing and an empty string alike here, so both skip the label update, but the
        ' bar still advances.
        If name <> Nothing Then
            Label1.Text = "Converting File: " + name
        End If
        ProgressBar.Value += 1
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        CancelFlag = True
    End Sub
End Class
