<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOTDRHeader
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmOTDRHeader))
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.txtCompanyName = New System.Windows.Forms.TextBox
        Me.txtSerialNumber = New System.Windows.Forms.TextBox
        Me.txtOperator = New System.Windows.Forms.TextBox
        Me.txtLocationTo = New System.Windows.Forms.TextBox
        Me.txtCableType = New System.Windows.Forms.TextBox
        Me.txtJobNumber = New System.Windows.Forms.TextBox
        Me.txtTestDate = New System.Windows.Forms.TextBox
        Me.txtCableId = New System.Windows.Forms.TextBox
        Me.txtFiberType = New System.Windows.Forms.TextBox
        Me.txtCustomer = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.txtheadernotes = New System.Windows.Forms.TextBox
        Me.txtLocationFrom = New System.Windows.Forms.TextBox
        Me.Label12 = New System.Windows.Forms.Label
        Me.btnSaveChanges = New System.Windows.Forms.Button
        Me.txtFiberID = New System.Windows.Forms.TextBox
        Me.lblFiberID = New System.Windows.Forms.Label
        Me.txtModelNumber = New System.Windows.Forms.TextBox
        Me.Label14 = New System.Windows.Forms.Label
        Me.btnApplyToDirectory = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnApplyToChecked = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(53, 42)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(109, 16)
        Me.Label2.TabIndex = 19
        Me.Label2.Text = "Company Name:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(5, 16)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(157, 16)
        Me.Label3.TabIndex = 20
        Me.Label3.Text = "Job Number/Description:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(65, 120)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(97, 16)
        Me.Label4.TabIndex = 21
        Me.Label4.Text = "Serial Number:"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(92, 68)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(70, 16)
        Me.Label6.TabIndex = 23
        Me.Label6.Text = "Test Date:"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(399, 16)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(64, 16)
        Me.Label7.TabIndex = 24
        Me.Label7.Text = "Operator:"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(381, 172)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(82, 16)
        Me.Label8.TabIndex = 25
        Me.Label8.Text = "Location To:"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(400, 42)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(63, 16)
        Me.Label9.TabIndex = 26
        Me.Label9.Text = "Cable ID:"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(386, 94)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(77, 16)
        Me.Label10.TabIndex = 27
        Me.Label10.Text = "Fiber Type:"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.Location = New System.Drawing.Point(384, 120)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(79, 16)
        Me.Label11.TabIndex = 28
        Me.Label11.Text = "CableType:"
        '
        'txtCompanyName
        '
        Me.txtCompanyName.Location = New System.Drawing.Point(168, 41)
        Me.txtCompanyName.MaxLength = 255
        Me.txtCompanyName.Name = "txtCompanyName"
        Me.txtCompanyName.Size = New System.Drawing.Size(177, 20)
        Me.txtCompanyName.TabIndex = 2
        '
        'txtSerialNumber
        '
        Me.txtSerialNumber.Location = New System.Drawing.Point(168, 119)
        Me.txtSerialNumber.MaxLength = 255
        Me.txtSerialNumber.Name = "txtSerialNumber"
        Me.txtSerialNumber.Size = New System.Drawing.Size(177, 20)
        Me.txtSerialNumber.TabIndex = 5
        '
        'txtOperator
        '
        Me.txtOperator.Location = New System.Drawing.Point(469, 15)
        Me.txtOperator.MaxLength = 255
        Me.txtOperator.Name = "txtOperator"
        Me.txtOperator.Size = New System.Drawing.Size(177, 20)
        Me.txtOperator.TabIndex = 7
        '
        'txtLocationTo
        '
        Me.txtLocationTo.Location = New System.Drawing.Point(469, 171)
        Me.txtLocationTo.MaxLength = 255
        Me.txtLocationTo.Name = "txtLocationTo"
        Me.txtLocationTo.Size = New System.Drawing.Size(177, 20)
        Me.txtLocationTo.TabIndex = 13
        '
        'txtCableType
        '
        Me.txtCableType.Location = New System.Drawing.Point(469, 119)
        Me.txtCableType.MaxLength = 255
        Me.txtCableType.Name = "txtCableType"
        Me.txtCableType.Size = New System.Drawing.Size(177, 20)
        Me.txtCableType.TabIndex = 11
        '
        'txtJobNumber
        '
        Me.txtJobNumber.Location = New System.Drawing.Point(168, 15)
        Me.txtJobNumber.MaxLength = 255
        Me.txtJobNumber.Name = "txtJobNumber"
        Me.txtJobNumber.Size = New System.Drawing.Size(177, 20)
        Me.txtJobNumber.TabIndex = 1
        '
        'txtTestDate
        '
        Me.txtTestDate.Location = New System.Drawing.Point(168, 67)
        Me.txtTestDate.MaxLength = 255
        Me.txtTestDate.Name = "txtTestDate"
        Me.txtTestDate.Size = New System.Drawing.Size(177, 20)
        Me.txtTestDate.TabIndex = 3
        '
        'txtCableId
        '
        Me.txtCableId.Location = New System.Drawing.Point(469, 41)
        Me.txtCableId.MaxLength = 255
        Me.txtCableId.Name = "txtCableId"
        Me.txtCableId.Size = New System.Drawing.Size(177, 20)
        Me.txtCableId.TabIndex = 8
        '
        'txtFiberType
        '
        Me.txtFiberType.Location = New System.Drawing.Point(469, 93)
        Me.txtFiberType.MaxLength = 255
        Me.txtFiberType.Name = "txtFiberType"
        Me.txtFiberType.Size = New System.Drawing.Size(177, 20)
        Me.txtFiberType.TabIndex = 10
        '
        'txtCustomer
        '
        Me.txtCustomer.Location = New System.Drawing.Point(168, 93)
        Me.txtCustomer.MaxLength = 255
        Me.txtCustomer.Name = "txtCustomer"
        Me.txtCustomer.Size = New System.Drawing.Size(177, 20)
        Me.txtCustomer.TabIndex = 4
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(94, 94)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(68, 16)
        Me.Label1.TabIndex = 41
        Me.Label1.Text = "Customer:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(66, 198)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(96, 16)
        Me.Label5.TabIndex = 42
        Me.Label5.Text = "Header Notes:"
        '
        'txtheadernotes
        '
        Me.txtheadernotes.Location = New System.Drawing.Point(168, 197)
        Me.txtheadernotes.MaxLength = 65535
        Me.txtheadernotes.Multiline = True
        Me.txtheadernotes.Name = "txtheadernotes"
        Me.txtheadernotes.Size = New System.Drawing.Size(478, 40)
        Me.txtheadernotes.TabIndex = 14
        '
        'txtLocationFrom
        '
        Me.txtLocationFrom.Location = New System.Drawing.Point(469, 145)
        Me.txtLocationFrom.MaxLength = 255
        Me.txtLocationFrom.Name = "txtLocationFrom"
        Me.txtLocationFrom.Size = New System.Drawing.Size(177, 20)
        Me.txtLocationFrom.TabIndex = 12
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.Location = New System.Drawing.Point(367, 146)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(96, 16)
        Me.Label12.TabIndex = 44
        Me.Label12.Text = "Location From:"
        '
        'btnSaveChanges
        '
        Me.btnSaveChanges.Location = New System.Drawing.Point(53, 243)
        Me.btnSaveChanges.Name = "btnSaveChanges"
        Me.btnSaveChanges.Size = New System.Drawing.Size(143, 28)
        Me.btnSaveChanges.TabIndex = 15
        Me.btnSaveChanges.Text = "Save Changes"
        Me.btnSaveChanges.UseVisualStyleBackColor = True
        '
        'txtFiberID
        '
        Me.txtFiberID.Location = New System.Drawing.Point(469, 67)
        Me.txtFiberID.MaxLength = 255
        Me.txtFiberID.Name = "txtFiberID"
        Me.txtFiberID.Size = New System.Drawing.Size(177, 20)
        Me.txtFiberID.TabIndex = 9
        '
        'lblFiberID
        '
        Me.lblFiberID.AutoSize = True
        Me.lblFiberID.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFiberID.Location = New System.Drawing.Point(402, 68)
        Me.lblFiberID.Name = "lblFiberID"
        Me.lblFiberID.Size = New System.Drawing.Size(61, 16)
        Me.lblFiberID.TabIndex = 46
        Me.lblFiberID.Text = " Fiber ID:"
        Me.lblFiberID.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtModelNumber
        '
        Me.txtModelNumber.Location = New System.Drawing.Point(168, 145)
        Me.txtModelNumber.MaxLength = 255
        Me.txtModelNumber.Name = "txtModelNumber"
        Me.txtModelNumber.Size = New System.Drawing.Size(177, 20)
        Me.txtModelNumber.TabIndex = 6
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label14.Location = New System.Drawing.Point(66, 146)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(100, 16)
        Me.Label14.TabIndex = 48
        Me.Label14.Text = "Model Number:"
        '
        'btnApplyToDirectory
        '
        Me.btnApplyToDirectory.Location = New System.Drawing.Point(202, 243)
        Me.btnApplyToDirectory.Name = "btnApplyToDirectory"
        Me.btnApplyToDirectory.Size = New System.Drawing.Size(143, 28)
        Me.btnApplyToDirectory.TabIndex = 16
        Me.btnApplyToDirectory.Text = "Apply to Directory"
        Me.btnApplyToDirectory.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(503, 243)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(143, 28)
        Me.btnCancel.TabIndex = 17
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnApplyToChecked
        '
        Me.btnApplyToChecked.Location = New System.Drawing.Point(351, 243)
        Me.btnApplyToChecked.Name = "btnApplyToChecked"
        Me.btnApplyToChecked.Size = New System.Drawing.Size(143, 28)
        Me.btnApplyToChecked.TabIndex = 16
        Me.btnApplyToChecked.Text = "Apply to Selected"
        Me.btnApplyToChecked.UseVisualStyleBackColor = True
        '
        'frmOTDRHeader
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(678, 281)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnApplyToChecked)
        Me.Controls.Add(Me.btnApplyToDirectory)
        Me.Controls.Add(Me.Label14)
        Me.Controls.Add(Me.txtModelNumber)
        Me.Controls.Add(Me.lblFiberID)
        Me.Controls.Add(Me.txtFiberID)
        Me.Controls.Add(Me.btnSaveChanges)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.txtLocationFrom)
        Me.Controls.Add(Me.txtheadernotes)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtCustomer)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtFiberType)
        Me.Controls.Add(Me.txtCableId)
        Me.Controls.Add(Me.txtTestDate)
        Me.Controls.Add(Me.txtJobNumber)
        Me.Controls.Add(Me.txtCableType)
        Me.Controls.Add(Me.txtLocationTo)
        Me.Controls.Add(Me.txtOperator)
        Me.Controls.Add(Me.txtSerialNumber)
        Me.Controls.Add(Me.txtCompanyName)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmOTDRHeader"
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Header Information"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents txtCompanyName As System.Windows.Forms.TextBox
    Friend WithEvents txtSerialNumber As System.Windows.Forms.TextBox
    Friend WithEvents txtOperator As System.Windows.Forms.TextBox
    Friend WithEvents txtLocationTo As System.Windows.Forms.TextBox
    Friend WithEvents txtCableType As System.Windows.Forms.TextBox
    Friend WithEvents txtJobNumber As System.Windows.Forms.TextBox
    Friend WithEvents txtTestDate As System.Windows.Forms.TextBox
    Friend WithEvents txtCableId As System.Windows.Forms.TextBox
    Friend WithEvents txtFiberType As System.Windows.Forms.TextBox
    Friend WithEvents txtCustomer As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtheadernotes As System.Windows.Forms.TextBox
    Friend WithEvents txtLocationFrom As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents btnSaveChanges As System.Windows.Forms.Button
    Friend WithEvents txtFiberID As System.Windows.Forms.TextBox
    Friend WithEvents lblFiberID As System.Windows.Forms.Label
    Friend WithEvents txtModelNumber As System.Windows.Forms.TextBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents btnApplyToDirectory As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnApplyToChecked As System.Windows.Forms.Button
End Class
