<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTLSVI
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTLSVI))
        Me.VirtualScreen = New System.Windows.Forms.PictureBox
        Me.ToolStrip = New System.Windows.Forms.ToolStrip
        Me.Refresh = New System.Windows.Forms.ToolStripButton
        Me.SpeedMinus = New System.Windows.Forms.ToolStripButton
        Me.Connect = New System.Windows.Forms.ToolStripButton
        Me.SpeedLabel = New System.Windows.Forms.ToolStripButton
        Me.SpeedPlus = New System.Windows.Forms.ToolStripButton
        Me.COMTimer = New System.Windows.Forms.Timer(Me.components)
        Me.TimerLabel = New System.Windows.Forms.Label
        CType(Me.VirtualScreen, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ToolStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'VirtualScreen
        '
        Me.VirtualScreen.BackColor = System.Drawing.Color.Black
        Me.VirtualScreen.Location = New System.Drawing.Point(40, 75)
        Me.VirtualScreen.Name = "VirtualScreen"
        Me.VirtualScreen.Size = New System.Drawing.Size(320, 240)
        Me.VirtualScreen.TabIndex = 0
        Me.VirtualScreen.TabStop = False
        '
        'ToolStrip
        '
        Me.ToolStrip.AllowMerge = False
        Me.ToolStrip.AutoSize = False
        Me.ToolStrip.CanOverflow = False
        Me.ToolStrip.Font = New System.Drawing.Font("Tahoma", 8.25!)
        Me.ToolStrip.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ToolStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Refresh, Me.SpeedMinus, Me.Connect, Me.SpeedLabel, Me.SpeedPlus})
        Me.ToolStrip.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip.Name = "ToolStrip"
        Me.ToolStrip.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.ToolStrip.ShowItemToolTips = False
        Me.ToolStrip.Size = New System.Drawing.Size(394, 25)
        Me.ToolStrip.TabIndex = 1
        Me.ToolStrip.Text = "ToolStrip"
        '
        'Refresh
        '
        Me.Refresh.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.Refresh.Image = CType(resources.GetObject("Refresh.Image"), System.Drawing.Image)
        Me.Refresh.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.Refresh.Name = "Refresh"
        Me.Refresh.Size = New System.Drawing.Size(49, 22)
        Me.Refresh.Text = "Refresh"
        '
        'SpeedMinus
        '
        Me.SpeedMinus.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.SpeedMinus.Image = CType(resources.GetObject("SpeedMinus.Image"), System.Drawing.Image)
        Me.SpeedMinus.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SpeedMinus.Margin = New System.Windows.Forms.Padding(100, 1, 0, 2)
        Me.SpeedMinus.Name = "SpeedMinus"
        Me.SpeedMinus.Size = New System.Drawing.Size(23, 22)
        Me.SpeedMinus.Text = "-"
        '
        'Connect
        '
        Me.Connect.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.Connect.Checked = True
        Me.Connect.CheckOnClick = True
        Me.Connect.CheckState = System.Windows.Forms.CheckState.Checked
        Me.Connect.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.Connect.Image = CType(resources.GetObject("Connect.Image"), System.Drawing.Image)
        Me.Connect.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.Connect.Name = "Connect"
        Me.Connect.Size = New System.Drawing.Size(63, 22)
        Me.Connect.Text = "Disconnect"
        '
        'SpeedLabel
        '
        Me.SpeedLabel.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.SpeedLabel.Image = CType(resources.GetObject("SpeedLabel.Image"), System.Drawing.Image)
        Me.SpeedLabel.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SpeedLabel.Name = "SpeedLabel"
        Me.SpeedLabel.Size = New System.Drawing.Size(49, 22)
        Me.SpeedLabel.Text = "??? kb/s"
        '
        'SpeedPlus
        '
        Me.SpeedPlus.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.SpeedPlus.Image = CType(resources.GetObject("SpeedPlus.Image"), System.Drawing.Image)
        Me.SpeedPlus.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SpeedPlus.Name = "SpeedPlus"
        Me.SpeedPlus.Size = New System.Drawing.Size(23, 22)
        Me.SpeedPlus.Text = "+"
        '
        'COMTimer
        '
        Me.COMTimer.Interval = 1
        '
        'TimerLabel
        '
        Me.TimerLabel.AutoSize = True
        Me.TimerLabel.BackColor = System.Drawing.Color.FromArgb(CType(CType(236, Byte), Integer), CType(CType(233, Byte), Integer), CType(CType(216, Byte), Integer))
        Me.TimerLabel.Location = New System.Drawing.Point(185, 576)
        Me.TimerLabel.Name = "TimerLabel"
        Me.TimerLabel.Size = New System.Drawing.Size(38, 13)
        Me.TimerLabel.TabIndex = 2
        Me.TimerLabel.Text = "???ms"
        '
        'frmTLSVI
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.ClientSize = New System.Drawing.Size(394, 623)
        Me.Controls.Add(Me.TimerLabel)
        Me.Controls.Add(Me.ToolStrip)
        Me.Controls.Add(Me.VirtualScreen)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmTLSVI"
        Me.ShowIcon = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Tunable Laser Source"
        CType(Me.VirtualScreen, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ToolStrip.ResumeLayout(False)
        Me.ToolStrip.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents VirtualScreen As System.Windows.Forms.PictureBox
    Friend WithEvents ToolStrip As System.Windows.Forms.ToolStrip
    Friend WithEvents Connect As System.Windows.Forms.ToolStripButton
    Friend WithEvents COMTimer As System.Windows.Forms.Timer
    Friend WithEvents Refresh As System.Windows.Forms.ToolStripButton
    Friend WithEvents TimerLabel As System.Windows.Forms.Label
    Friend WithEvents SpeedLabel As System.Windows.Forms.ToolStripButton
    Friend WithEvents SpeedMinus As System.Windows.Forms.ToolStripButton
    Friend WithEvents SpeedPlus As System.Windows.Forms.ToolStripButton
End Class
