''' <summary>
''' The start-up splash that My.Application shows on its own thread until frmMain's first
''' MainLoadTimer tick closes it.
''' </summary>
Public Class SplashScreen
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Me.FormBorderStyle = FormBorderStyle.None
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ShowInTaskbar = False
        Me.ClientSize = New Size(400, 150)
        Me.BackColor = Color.White
        Dim Title As New Label
        Title.Dock = DockStyle.Fill
        Title.TextAlign = ContentAlignment.MiddleCenter
        Title.Font = New Font("Arial", 16, FontStyle.Bold)
        Title.Text = "WELSAVO Software Suite" & vbCrLf & "Version " & My.Application.Info.Version.ToString
        Me.Controls.Add(Title)
    End Sub

    ''' <summary>
    ''' The splash runs on its own thread, so a Close from frmMain is handed to that thread.
    ''' </summary>
    Public Shadows Sub Close()
        If Me.IsDisposed Then Exit Sub
        If Me.InvokeRequired Then
            Me.BeginInvoke(New MethodInvoker(AddressOf MyBase.Close))
        Else
            MyBase.Close()
        End If
    End Sub
End Class
