<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmManualConnect
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.PortSelectBox = New System.Windows.Forms.ComboBox()
        Me.BaudSelectBox = New System.Windows.Forms.TextBox()
        Me.ConnectButton = New System.Windows.Forms.Button()
        Me.StatusBox = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'PortSelectBox
        '
        Me.PortSelectBox.DropDownHeight = 140
        Me.PortSelectBox.DropDownWidth = 120
        Me.PortSelectBox.FormattingEnabled = True
        Me.PortSelectBox.IntegralHeight = False
        Me.PortSelectBox.Location = New System.Drawing.Point(118, 12)
        Me.PortSelectBox.Name = "PortSelectBox"
        Me.PortSelectBox.Size = New System.Drawing.Size(122, 21)
        Me.PortSelectBox.TabIndex = 0
        '
        'BaudSelectBox
        '
        Me.BaudSelectBox.Location = New System.Drawing.Point(118, 39)
        Me.BaudSelectBox.Name = "BaudSelectBox"
        Me.BaudSelectBox.Size = New System.Drawing.Size(122, 20)
        Me.BaudSelectBox.TabIndex = 1
        Me.BaudSelectBox.Text = "115200"
        '
        'ConnectButton
        '
        Me.ConnectButton.Location = New System.Drawing.Point(118, 65)
        Me.ConnectButton.Name = "ConnectButton"
        Me.ConnectButton.Size = New System.Drawing.Size(122, 23)
        Me.ConnectButton.TabIndex = 2
        Me.ConnectButton.Text = "Connect"
        Me.ConnectButton.UseVisualStyleBackColor = True
        '
        'StatusBox
        '
        Me.StatusBox.BackColor = System.Drawing.SystemColors.Window
        Me.StatusBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StatusBox.ForeColor = System.Drawing.SystemColors.WindowText
        Me.StatusBox.Location = New System.Drawing.Point(13, 94)
        Me.StatusBox.Multiline = True
        Me.StatusBox.Name = "StatusBox"
        Me.StatusBox.ReadOnly = True
        Me.StatusBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.StatusBox.Size = New System.Drawing.Size(227, 80)
        Me.StatusBox.TabIndex = 4
        Me.StatusBox.Text = "4 - Watch Status"
        Me.StatusBox.WordWrap = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(100, 13)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "1 - Select COM port"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 42)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(101, 13)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "2 - Enter Baud Rate"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 70)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(101, 13)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "3 - Attempt Connect"
        '
        'frmManualConnect
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(252, 186)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.StatusBox)
        Me.Controls.Add(Me.ConnectButton)
        Me.Controls.Add(Me.BaudSelectBox)
        Me.Controls.Add(Me.PortSelectBox)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(260, 220)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(260, 220)
        Me.Name = "frmManualConnect"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Manual Instrument Connection"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PortSelectBox As System.Windows.Forms.ComboBox
    Friend WithEvents BaudSelectBox As System.Windows.Forms.TextBox
    Friend WithEvents ConnectButton As System.Windows.Forms.Button
    Friend WithEvents StatusBox As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
End Class
