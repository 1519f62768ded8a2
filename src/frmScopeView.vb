''' <summary>
''' Shows the scope image linked to a trace ([Scope Image] node, frmMain.ContextMenuActionsAndOtdrToolBar.vb and frmMain.TraceLoadUnload.vb).
''' </summary>
Public Class frmScopeView
    Inherits System.Windows.Forms.Form

    Friend WithEvents PictureBox1 As New PictureBox

    Public Sub New()
        Me.Text = "Scope Image"
        Me.ClientSize = New Size(480, 400)
        PictureBox1.Dock = DockStyle.Fill
        PictureBox1.SizeMode = PictureBoxSizeMode.Zoom
        Me.Controls.Add(PictureBox1)
    End Sub
End Class
