<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTelcordiaHeader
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTelcordiaHeader))
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.txtOperator = New System.Windows.Forms.TextBox
        Me.txtLocationTo = New System.Windows.Forms.TextBox
        Me.txtCableType = New System.Windows.Forms.TextBox
        Me.txtTestDate = New System.Windows.Forms.TextBox
        Me.txtCableId = New System.Windows.Forms.TextBox
        Me.txtFiberType = New System.Windows.Forms.TextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.txtheadernotes = New System.Windows.Forms.TextBox
        Me.txtLocationFrom = New System.Windows.Forms.TextBox
        Me.Label12 = New System.Windows.Forms.Label
        Me.btnSaveChanges = New System.Windows.Forms.Button
        Me.txtFiberID = New System.Windows.Forms.TextBox
        Me.lblFiberID = New System.Windows.Forms.Label
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnApplyToDirectory = New System.Windows.Forms.Button
        Me.btnApplyToChecked = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(47, 42)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(70, 16)
        Me.Label6.TabIndex = 23
        Me.Label6.Text = "Test Date:"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(53, 13)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(64, 16)
        Me.Label7.TabIndex = 24
        Me.Label7.Text = "Operator:"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(336, 98)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(82, 16)
        Me.Label8.TabIndex = 25
        Me.Label8.Text = "Location To:"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(54, 71)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(63, 16)
        Me.Label9.TabIndex = 26
        Me.Label9.Text = "Cable ID:"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(341, 16)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(77, 16)
        Me.Label10.TabIndex = 27
        Me.Label10.Text = "Fiber Type:"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.Location = New System.Drawing.Point(339, 42)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(79, 16)
        Me.Label11.TabIndex = 28
        Me.Label11.Text = "CableType:"
        '
        'txtOperator
        '
        Me.txtOperator.Location = New System.Drawing.Point(123, 9)
        Me.txtOperator.MaxLength = 255
        Me.txtOperator.Name = "txtOperator"
        Me.txtOperator.Size = New System.Drawing.Size(177, 20)
        Me.txtOperator.TabIndex = 7
        '
        'txtLocationTo
        '
        Me.txtLocationTo.Location = New System.Drawing.Point(424, 94)
        Me.txtLocationTo.MaxLength = 255
        Me.txtLocationTo.Name = "txtLocationTo"
        Me.txtLocationTo.Size = New System.Drawing.Size(177, 20)
        Me.txtLocationTo.TabIndex = 13
        '
        'txtCableType
        '
        Me.txtCableType.Location = New System.Drawing.Point(424, 38)
        Me.txtCableType.MaxLength = 255
        Me.txtCableType.Name = "txtCableType"
        Me.txtCableType.Size = New System.Drawing.Size(177, 20)
        Me.txtCableType.TabIndex = 11
        '
        'txtTestDate
        '
        Me.txtTestDate.Enabled = False
        Me.txtTestDate.Location = New System.Drawing.Point(123, 38)
        Me.txtTestDate.MaxLength = 255
        Me.txtTestDate.Name = "txtTestDate"
        Me.txtTestDate.Size = New System.Drawing.Size(177, 20)
        Me.txtTestDate.TabIndex = 3
        '
        'txtCableId
        '
        Me.txtCableId.Location = New System.Drawing.Point(123, 67)
        Me.txtCableId.MaxLength = 255
        Me.txtCableId.Name = "txtCableId"
        Me.txtCableId.Size = New System.Drawing.Size(177, 20)
        Me.txtCableId.TabIndex = 8
        '
        'txtFiberType
        '
        Me.txtFiberType.Location = New System.Drawing.Point(424, 12)
        Me.txtFiberType.MaxLength = 255
        Me.txtFiberType.Name = "txtFiberType"
        Me.txtFiberType.Size = New System.Drawing.Size(177, 20)
        Me.txtFiberType.TabIndex = 10
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(70, 134)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(47, 16)
        Me.Label5.TabIndex = 42
        Me.Label5.Text = "Notes:"
        '
        'txtheadernotes
        '
        Me.txtheadernotes.Location = New System.Drawing.Point(123, 133)
        Me.txtheadernotes.MaxLength = 65535
        Me.txtheadernotes.Multiline = True
        Me.txtheadernotes.Name = "txtheadernotes"
        Me.txtheadernotes.Size = New System.Drawing.Size(478, 92)
        Me.txtheadernotes.TabIndex = 14
        '
        'txtLocationFrom
        '
        Me.txtLocationFrom.Location = New System.Drawing.Point(424, 67)
        Me.txtLocationFrom.MaxLength = 255
        Me.txtLocationFrom.Name = "txtLocationFrom"
        Me.txtLocationFrom.Size = New System.Drawing.Size(177, 20)
        Me.txtLocationFrom.TabIndex = 12
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.Location = New System.Drawing.Point(322, 71)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(96, 16)
        Me.Label12.TabIndex = 44
        Me.Label12.Text = "Location From:"
        '
        'btnSaveChanges
        '
        Me.btnSaveChanges.Location = New System.Drawing.Point(458, 243)
        Me.btnSaveChanges.Name = "btnSaveChanges"
        Me.btnSaveChanges.Size = New System.Drawing.Size(143, 28)
        Me.btnSaveChanges.TabIndex = 15
        Me.btnSaveChanges.Text = "Save"
        Me.btnSaveChanges.UseVisualStyleBackColor = True
        '
        'txtFiberID
        '
        Me.txtFiberID.Location = New System.Drawing.Point(123, 94)
        Me.txtFiberID.MaxLength = 255
        Me.txtFiberID.Name = "txtFiberID"
        Me.txtFiberID.Size = New System.Drawing.Size(177, 20)
        Me.txtFiberID.TabIndex = 9
        '
        'lblFiberID
        '
        Me.lblFiberID.AutoSize = True
        Me.lblFiberID.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFiberID.Location = New System.Drawing.Point(56, 98)
        Me.lblFiberID.Name = "lblFiberID"
        Me.lblFiberID.Size = New System.Drawing.Size(61, 16)
        Me.lblFiberID.TabIndex = 46
        Me.lblFiberID.Text = " Fiber ID:"
        Me.lblFiberID.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(309, 243)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(143, 28)
        Me.btnCancel.TabIndex = 17
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnApplyToDirectory
        '
        Me.btnApplyToDirectory.Location = New System.Drawing.Point(11, 243)
        Me.btnApplyToDirectory.Name = "btnApplyToDirectory"
        Me.btnApplyToDirectory.Size = New System.Drawing.Size(143, 28)
        Me.btnApplyToDirectory.TabIndex = 16
        Me.btnApplyToDirectory.Text = "Apply to Directory"
        Me.btnApplyToDirectory.UseVisualStyleBackColor = True
        '
        'btnApplyToChecked
        '
        Me.btnApplyToChecked.Location = New System.Drawing.Point(160, 243)
        Me.btnApplyToChecked.Name = "btnApplyToChecked"
        Me.btnApplyToChecked.Size = New System.Drawing.Size(143, 28)
        Me.btnApplyToChecked.TabIndex = 16
        Me.btnApplyToChecked.Text = "Apply to Selected"
        Me.btnApplyToChecked.UseVisualStyleBackColor = True
        '
        'frmTelcordiaHeader
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(624, 282)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnApplyToChecked)
        Me.Controls.Add(Me.btnApplyToDirectory)
        Me.Controls.Add(Me.lblFiberID)
        Me.Controls.Add(Me.txtFiberID)
        Me.Controls.Add(Me.btnSaveChanges)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.txtLocationFrom)
        Me.Controls.Add(Me.txtheadernotes)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtFiberType)
        Me.Controls.Add(Me.txtCableId)
        Me.Controls.Add(Me.txtTestDate)
        Me.Controls.Add(Me.txtCableType)
        Me.Controls.Add(Me.txtLocationTo)
        Me.Controls.Add(Me.txtOperator)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmTelcordiaHeader"
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Header Information"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents txtOperator As System.Windows.Forms.TextBox
    Friend WithEvents txtLocationTo As System.Windows.Forms.TextBox
    Friend WithEvents txtCableType As System.Windows.Forms.TextBox
    Friend WithEvents txtTestDate As System.Windows.Forms.TextBox
    Friend WithEvents txtCableId As System.Windows.Forms.TextBox
    Friend WithEvents txtFiberType As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtheadernotes As System.Windows.Forms.TextBox
    Friend WithEvents txtLocationFrom As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents btnSaveChanges As System.Windows.Forms.Button
    Friend WithEvents txtFiberID As System.Windows.Forms.TextBox
    Friend WithEvents lblFiberID As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnApplyToDirectory As System.Windows.Forms.Button
    Friend WithEvents btnApplyToChecked As System.Windows.Forms.Button
End Class
