<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UploadResourcesUI
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Button_Go = New System.Windows.Forms.Button()
        Me.TextBox_Instructions = New System.Windows.Forms.TextBox()
        Me.ProgressBar_Total = New System.Windows.Forms.ProgressBar()
        Me.ProgressBar_File = New System.Windows.Forms.ProgressBar()
        Me.TextBox_Status = New System.Windows.Forms.TextBox()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.SuspendLayout()
        '
        'Button_Go
        '
        Me.Button_Go.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button_Go.Location = New System.Drawing.Point(13, 69)
        Me.Button_Go.Name = "Button_Go"
        Me.Button_Go.Size = New System.Drawing.Size(285, 36)
        Me.Button_Go.TabIndex = 0
        Me.Button_Go.Text = "Select Resource File"
        Me.Button_Go.UseVisualStyleBackColor = True
        '
        'TextBox_Instructions
        '
        Me.TextBox_Instructions.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.TextBox_Instructions.Enabled = False
        Me.TextBox_Instructions.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBox_Instructions.Location = New System.Drawing.Point(13, 13)
        Me.TextBox_Instructions.Multiline = True
        Me.TextBox_Instructions.Name = "TextBox_Instructions"
        Me.TextBox_Instructions.Size = New System.Drawing.Size(285, 50)
        Me.TextBox_Instructions.TabIndex = 1
        Me.TextBox_Instructions.Text = "Click the button below and select the zip file provided to upgrade your instrumen" & _
    "ts resource files (icons, help texts, color palettes, fonts, etc)"
        '
        'ProgressBar_Total
        '
        Me.ProgressBar_Total.Location = New System.Drawing.Point(13, 173)
        Me.ProgressBar_Total.Name = "ProgressBar_Total"
        Me.ProgressBar_Total.Size = New System.Drawing.Size(285, 25)
        Me.ProgressBar_Total.Step = 1
        Me.ProgressBar_Total.TabIndex = 2
        '
        'ProgressBar_File
        '
        Me.ProgressBar_File.Location = New System.Drawing.Point(13, 142)
        Me.ProgressBar_File.Name = "ProgressBar_File"
        Me.ProgressBar_File.Size = New System.Drawing.Size(285, 25)
        Me.ProgressBar_File.Step = 1
        Me.ProgressBar_File.TabIndex = 3
        '
        'TextBox_Status
        '
        Me.TextBox_Status.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.TextBox_Status.Enabled = False
        Me.TextBox_Status.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBox_Status.Location = New System.Drawing.Point(13, 111)
        Me.TextBox_Status.Multiline = True
        Me.TextBox_Status.Name = "TextBox_Status"
        Me.TextBox_Status.Size = New System.Drawing.Size(285, 25)
        Me.TextBox_Status.TabIndex = 1
        Me.TextBox_Status.Text = "Waiting..."
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.Filter = "Resource File Archives (*.zip)|*.zip|All files (*.*)|*.*"
        Me.OpenFileDialog1.InitialDirectory = "c:\"
        '
        'UploadResourcesUI
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(310, 208)
        Me.Controls.Add(Me.ProgressBar_File)
        Me.Controls.Add(Me.ProgressBar_Total)
        Me.Controls.Add(Me.TextBox_Status)
        Me.Controls.Add(Me.TextBox_Instructions)
        Me.Controls.Add(Me.Button_Go)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "UploadResourcesUI"
        Me.ShowIcon = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Upload Resource Files"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Button_Go As System.Windows.Forms.Button
    Friend WithEvents TextBox_Instructions As System.Windows.Forms.TextBox
    Friend WithEvents ProgressBar_Total As System.Windows.Forms.ProgressBar
    Friend WithEvents ProgressBar_File As System.Windows.Forms.ProgressBar
    Friend WithEvents TextBox_Status As System.Windows.Forms.TextBox
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
End Class
