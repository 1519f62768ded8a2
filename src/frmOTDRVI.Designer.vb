<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOTDRVI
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmOTDRVI))
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.ComTimer = New System.Windows.Forms.Timer(Me.components)
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip
        Me.ForceUpdateBtn = New System.Windows.Forms.ToolStripButton
        Me.ExitBtn = New System.Windows.Forms.ToolStripButton
        Me.DisconnectBtn = New System.Windows.Forms.ToolStripButton
        Me.AutoMax = New System.Windows.Forms.ToolStripButton
        Me.Label1 = New System.Windows.Forms.Label
        Me.SpeedPlus = New System.Windows.Forms.ToolStripButton
        Me.SpeedMinus = New System.Windows.Forms.ToolStripButton
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.Black
        Me.PictureBox1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PictureBox1.ErrorImage = Nothing
        Me.PictureBox1.InitialImage = Nothing
        Me.PictureBox1.Location = New System.Drawing.Point(30, 56)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(322, 242)
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'ComTimer
        '
        Me.ComTimer.Interval = 5
        '
        'ToolStrip1
        '
        Me.ToolStrip1.AutoSize = False
        Me.ToolStrip1.BackColor = System.Drawing.Color.FromArgb(CType(CType(145, Byte), Integer), CType(CType(132, Byte), Integer), CType(CType(110, Byte), Integer))
        Me.ToolStrip1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ToolStrip1.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolStrip1.Font = New System.Drawing.Font("Tahoma", 8.0!)
        Me.ToolStrip1.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ForceUpdateBtn, Me.SpeedMinus, Me.ExitBtn, Me.DisconnectBtn, Me.AutoMax, Me.SpeedPlus})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 32)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(380, 24)
        Me.ToolStrip1.TabIndex = 15
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'ForceUpdateBtn
        '
        Me.ForceUpdateBtn.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ForceUpdateBtn.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ForceUpdateBtn.Margin = New System.Windows.Forms.Padding(0, 1, 35, 2)
        Me.ForceUpdateBtn.Name = "ForceUpdateBtn"
        Me.ForceUpdateBtn.Size = New System.Drawing.Size(112, 21)
        Me.ForceUpdateBtn.Text = "Force Screen Update"
        '
        'ExitBtn
        '
        Me.ExitBtn.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.ExitBtn.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ExitBtn.Image = CType(resources.GetObject("ExitBtn.Image"), System.Drawing.Image)
        Me.ExitBtn.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ExitBtn.Name = "ExitBtn"
        Me.ExitBtn.Size = New System.Drawing.Size(29, 21)
        Me.ExitBtn.Text = "Exit"
        '
        'DisconnectBtn
        '
        Me.DisconnectBtn.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.DisconnectBtn.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.DisconnectBtn.Image = CType(resources.GetObject("DisconnectBtn.Image"), System.Drawing.Image)
        Me.DisconnectBtn.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.DisconnectBtn.Name = "DisconnectBtn"
        Me.DisconnectBtn.Padding = New System.Windows.Forms.Padding(0, 0, 10, 0)
        Me.DisconnectBtn.Size = New System.Drawing.Size(73, 21)
        Me.DisconnectBtn.Text = "Disconnect"
        '
        'AutoMax
        '
        Me.AutoMax.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.AutoMax.Image = CType(resources.GetObject("AutoMax.Image"), System.Drawing.Image)
        Me.AutoMax.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.AutoMax.Name = "AutoMax"
        Me.AutoMax.Size = New System.Drawing.Size(49, 21)
        Me.AutoMax.Text = "??? kb/s"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.FromArgb(CType(CType(145, Byte), Integer), CType(CType(132, Byte), Integer), CType(CType(110, Byte), Integer))
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Location = New System.Drawing.Point(147, 301)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(95, 13)
        Me.Label1.TabIndex = 19
        Me.Label1.Text = "???ms @ ???kb/s"
        '
        'SpeedPlus
        '
        Me.SpeedPlus.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.SpeedPlus.Image = CType(resources.GetObject("SpeedPlus.Image"), System.Drawing.Image)
        Me.SpeedPlus.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SpeedPlus.Name = "SpeedPlus"
        Me.SpeedPlus.Size = New System.Drawing.Size(23, 21)
        Me.SpeedPlus.Text = "+"
        '
        'SpeedMinus
        '
        Me.SpeedMinus.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.SpeedMinus.Image = CType(resources.GetObject("SpeedMinus.Image"), System.Drawing.Image)
        Me.SpeedMinus.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SpeedMinus.Name = "SpeedMinus"
        Me.SpeedMinus.Size = New System.Drawing.Size(23, 21)
        Me.SpeedMinus.Text = "-"
        '
        'frmVirtualScreen
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(379, 600)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.PictureBox1)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmVirtualScreen"
        Me.ShowIcon = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "OTDR Remote Control"
        Me.TopMost = True
        Me.TransparencyKey = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents ComTimer As System.Windows.Forms.Timer
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents ForceUpdateBtn As System.Windows.Forms.ToolStripButton
    Friend WithEvents DisconnectBtn As System.Windows.Forms.ToolStripButton
    Friend WithEvents ExitBtn As System.Windows.Forms.ToolStripButton
    Friend WithEvents AutoMax As System.Windows.Forms.ToolStripButton
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents SpeedMinus As System.Windows.Forms.ToolStripButton
    Friend WithEvents SpeedPlus As System.Windows.Forms.ToolStripButton

End Class
