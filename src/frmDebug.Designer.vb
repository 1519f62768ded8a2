<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmDebug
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
        Me.Button_DumpDataflash = New System.Windows.Forms.Button
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog
        Me.TextBox_DumpDataflash_From = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.TextBox_DumpDataflash_To = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'Button_DumpDataflash
        '
        Me.Button_DumpDataflash.Location = New System.Drawing.Point(13, 13)
        Me.Button_DumpDataflash.Name = "Button_DumpDataflash"
        Me.Button_DumpDataflash.Size = New System.Drawing.Size(95, 23)
        Me.Button_DumpDataflash.TabIndex = 0
        Me.Button_DumpDataflash.Text = "Dump Dataflash"
        Me.Button_DumpDataflash.UseVisualStyleBackColor = True
        '
        'TextBox_DumpDataflash_From
        '
        Me.TextBox_DumpDataflash_From.Location = New System.Drawing.Point(114, 15)
        Me.TextBox_DumpDataflash_From.Name = "TextBox_DumpDataflash_From"
        Me.TextBox_DumpDataflash_From.Size = New System.Drawing.Size(66, 20)
        Me.TextBox_DumpDataflash_From.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(186, 18)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(10, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "-"
        '
        'TextBox_DumpDataflash_To
        '
        Me.TextBox_DumpDataflash_To.Location = New System.Drawing.Point(202, 16)
        Me.TextBox_DumpDataflash_To.Name = "TextBox_DumpDataflash_To"
        Me.TextBox_DumpDataflash_To.Size = New System.Drawing.Size(70, 20)
        Me.TextBox_DumpDataflash_To.TabIndex = 3
        '
        'frmDebug
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(284, 262)
        Me.Controls.Add(Me.TextBox_DumpDataflash_To)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TextBox_DumpDataflash_From)
        Me.Controls.Add(Me.Button_DumpDataflash)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmDebug"
        Me.ShowIcon = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "DBG"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Button_DumpDataflash As System.Windows.Forms.Button
    Public WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents TextBox_DumpDataflash_From As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TextBox_DumpDataflash_To As System.Windows.Forms.TextBox
End Class
