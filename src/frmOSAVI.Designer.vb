<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOSAVI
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmOSAVI))
        Me.VirtualScreen = New System.Windows.Forms.PictureBox
        Me.ComTimer = New System.Windows.Forms.Timer(Me.components)
        Me.Label1 = New System.Windows.Forms.Label
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip
        Me.ForceUpdateBtn = New System.Windows.Forms.ToolStripButton
        Me.ExitBtn = New System.Windows.Forms.ToolStripButton
        Me.DisconnectBtn = New System.Windows.Forms.ToolStripButton
        Me.SpeedMinus = New System.Windows.Forms.ToolStripButton
        Me.AutoMax = New System.Windows.Forms.ToolStripButton
        Me.SpeedPlus = New System.Windows.Forms.ToolStripButton
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        CType(Me.VirtualScreen, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ToolStrip1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'VirtualScreen
        '
        Me.VirtualScreen.BackColor = System.Drawing.Color.Black
        Me.VirtualScreen.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.VirtualScreen.ErrorImage = Nothing
        Me.VirtualScreen.InitialImage = Nothing
        Me.VirtualScreen.Location = New System.Drawing.Point(30, 58)
        Me.VirtualScreen.Name = "VirtualScreen"
        Me.VirtualScreen.Size = New System.Drawing.Size(322, 242)
        Me.VirtualScreen.TabIndex = 1
        Me.VirtualScreen.TabStop = False
        '
        'ComTimer
        '
        Me.ComTimer.Interval = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Label1.ForeColor = System.Drawing.Color.White
        Me.Label1.Location = New System.Drawing.Point(142, 586)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(95, 13)
        Me.Label1.TabIndex = 20
        Me.Label1.Text = "???ms @ ???kb/s"
        '
        'ToolStrip1
        '
        Me.ToolStrip1.AutoSize = False
        Me.ToolStrip1.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.ToolStrip1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ToolStrip1.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolStrip1.Font = New System.Drawing.Font("Tahoma", 8.0!)
        Me.ToolStrip1.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ForceUpdateBtn, Me.ExitBtn, Me.DisconnectBtn, Me.SpeedMinus, Me.AutoMax, Me.SpeedPlus})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 33)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.ToolStrip1.Size = New System.Drawing.Size(381, 27)
        Me.ToolStrip1.TabIndex = 21
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'ForceUpdateBtn
        '
        Me.ForceUpdateBtn.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ForceUpdateBtn.ForeColor = System.Drawing.Color.Red
        Me.ForceUpdateBtn.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ForceUpdateBtn.Margin = New System.Windows.Forms.Padding(0, 1, 70, 2)
        Me.ForceUpdateBtn.Name = "ForceUpdateBtn"
        Me.ForceUpdateBtn.Size = New System.Drawing.Size(82, 24)
        Me.ForceUpdateBtn.Text = "Update Screen"
        '
        'ExitBtn
        '
        Me.ExitBtn.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.ExitBtn.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ExitBtn.ForeColor = System.Drawing.Color.Red
        Me.ExitBtn.Image = CType(resources.GetObject("ExitBtn.Image"), System.Drawing.Image)
        Me.ExitBtn.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ExitBtn.Name = "ExitBtn"
        Me.ExitBtn.Size = New System.Drawing.Size(29, 24)
        Me.ExitBtn.Text = "Exit"
        '
        'DisconnectBtn
        '
        Me.DisconnectBtn.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.DisconnectBtn.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.DisconnectBtn.ForeColor = System.Drawing.Color.Red
        Me.DisconnectBtn.Image = CType(resources.GetObject("DisconnectBtn.Image"), System.Drawing.Image)
        Me.DisconnectBtn.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.DisconnectBtn.Name = "DisconnectBtn"
        Me.DisconnectBtn.Padding = New System.Windows.Forms.Padding(0, 0, 10, 0)
        Me.DisconnectBtn.Size = New System.Drawing.Size(73, 24)
        Me.DisconnectBtn.Text = "Disconnect"
        '
        'SpeedMinus
        '
        Me.SpeedMinus.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.SpeedMinus.ForeColor = System.Drawing.Color.Red
        Me.SpeedMinus.Image = CType(resources.GetObject("SpeedMinus.Image"), System.Drawing.Image)
        Me.SpeedMinus.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SpeedMinus.Name = "SpeedMinus"
        Me.SpeedMinus.Size = New System.Drawing.Size(23, 24)
        Me.SpeedMinus.Text = "-"
        '
        'AutoMax
        '
        Me.AutoMax.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.AutoMax.ForeColor = System.Drawing.Color.Red
        Me.AutoMax.Image = CType(resources.GetObject("AutoMax.Image"), System.Drawing.Image)
        Me.AutoMax.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.AutoMax.Name = "AutoMax"
        Me.AutoMax.Size = New System.Drawing.Size(49, 24)
        Me.AutoMax.Text = "??? kb/s"
        '
        'SpeedPlus
        '
        Me.SpeedPlus.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.SpeedPlus.ForeColor = System.Drawing.Color.Red
        Me.SpeedPlus.Image = CType(resources.GetObject("SpeedPlus.Image"), System.Drawing.Image)
        Me.SpeedPlus.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SpeedPlus.Name = "SpeedPlus"
        Me.SpeedPlus.Size = New System.Drawing.Size(23, 24)
        Me.SpeedPlus.Text = "+"
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.PictureBox1.Location = New System.Drawing.Point(0, 58)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(380, 3)
        Me.PictureBox1.TabIndex = 22
        Me.PictureBox1.TabStop = False
        '
        'frmOSAVI
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.ClientSize = New System.Drawing.Size(380, 600)
        Me.ControlBox = False
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.VirtualScreen)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.name = "frmOSAVI"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "OSA VI"
        Me.TopMost = True
        CType(Me.VirtualScreen, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents VirtualScreen As System.Windows.Forms.PictureBox
    Friend WithEvents ComTimer As System.Windows.Forms.Timer
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents ForceUpdateBtn As System.Windows.Forms.ToolStripButton
    Friend WithEvents ExitBtn As System.Windows.Forms.ToolStripButton
    Friend WithEvents DisconnectBtn As System.Windows.Forms.ToolStripButton
    Friend WithEvents AutoMax As System.Windows.Forms.ToolStripButton
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents SpeedPlus As System.Windows.Forms.ToolStripButton
    Friend WithEvents SpeedMinus As System.Windows.Forms.ToolStripButton
End Class
