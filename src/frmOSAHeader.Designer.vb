<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOSAHeader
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
        Me.lblDump = New System.Windows.Forms.Label
        Me.Cancel = New System.Windows.Forms.Button
        Me.Label14 = New System.Windows.Forms.Label
        Me.txtModelNumber = New System.Windows.Forms.TextBox
        Me.lblFiberID = New System.Windows.Forms.Label
        Me.txtFiberID = New System.Windows.Forms.TextBox
        Me.SaveChanges = New System.Windows.Forms.Button
        Me.Label12 = New System.Windows.Forms.Label
        Me.txtLocationFrom = New System.Windows.Forms.TextBox
        Me.txtheadernotes = New System.Windows.Forms.TextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.txtCustomer = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtFiberType = New System.Windows.Forms.TextBox
        Me.txtCableId = New System.Windows.Forms.TextBox
        Me.txtTestDate = New System.Windows.Forms.TextBox
        Me.txtJobNumber = New System.Windows.Forms.TextBox
        Me.txtCableType = New System.Windows.Forms.TextBox
        Me.txtLocationTo = New System.Windows.Forms.TextBox
        Me.txtOperator = New System.Windows.Forms.TextBox
        Me.txtSerialNumber = New System.Windows.Forms.TextBox
        Me.txtCompanyName = New System.Windows.Forms.TextBox
        Me.Label11 = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'lblDump
        '
        Me.lblDump.AutoSize = True
        Me.lblDump.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDump.Location = New System.Drawing.Point(122, 245)
        Me.lblDump.Name = "lblDump"
        Me.lblDump.Size = New System.Drawing.Size(461, 16)
        Me.lblDump.TabIndex = 114
        Me.lblDump.Text = "* Fiber ID Will Be Replaced By Memory Location in Multiple Trace Download"
        '
        'Cancel
        '
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel.Location = New System.Drawing.Point(430, 272)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(143, 28)
        Me.Cancel.TabIndex = 99
        Me.Cancel.Text = "Cancel"
        Me.Cancel.UseVisualStyleBackColor = True
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label14.Location = New System.Drawing.Point(78, 142)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(100, 16)
        Me.Label14.TabIndex = 113
        Me.Label14.Text = "Model Number:"
        '
        'txtModelNumber
        '
        Me.txtModelNumber.Location = New System.Drawing.Point(180, 141)
        Me.txtModelNumber.MaxLength = 50
        Me.txtModelNumber.Name = "txtModelNumber"
        Me.txtModelNumber.Size = New System.Drawing.Size(177, 20)
        Me.txtModelNumber.TabIndex = 89
        '
        'lblFiberID
        '
        Me.lblFiberID.AutoSize = True
        Me.lblFiberID.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFiberID.Location = New System.Drawing.Point(409, 64)
        Me.lblFiberID.Name = "lblFiberID"
        Me.lblFiberID.Size = New System.Drawing.Size(66, 16)
        Me.lblFiberID.TabIndex = 112
        Me.lblFiberID.Text = "* Fiber ID:"
        Me.lblFiberID.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtFiberID
        '
        Me.txtFiberID.Location = New System.Drawing.Point(481, 63)
        Me.txtFiberID.MaxLength = 50
        Me.txtFiberID.Name = "txtFiberID"
        Me.txtFiberID.Size = New System.Drawing.Size(177, 20)
        Me.txtFiberID.TabIndex = 92
        '
        'SaveChanges
        '
        Me.SaveChanges.Location = New System.Drawing.Point(125, 272)
        Me.SaveChanges.Name = "SaveChanges"
        Me.SaveChanges.Size = New System.Drawing.Size(143, 28)
        Me.SaveChanges.TabIndex = 98
        Me.SaveChanges.Text = "Save Changes"
        Me.SaveChanges.UseVisualStyleBackColor = True
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.Location = New System.Drawing.Point(379, 142)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(96, 16)
        Me.Label12.TabIndex = 111
        Me.Label12.Text = "Location From:"
        '
        'txtLocationFrom
        '
        Me.txtLocationFrom.Location = New System.Drawing.Point(481, 141)
        Me.txtLocationFrom.MaxLength = 50
        Me.txtLocationFrom.Name = "txtLocationFrom"
        Me.txtLocationFrom.Size = New System.Drawing.Size(177, 20)
        Me.txtLocationFrom.TabIndex = 95
        '
        'txtheadernotes
        '
        Me.txtheadernotes.Location = New System.Drawing.Point(180, 193)
        Me.txtheadernotes.MaxLength = 500
        Me.txtheadernotes.Multiline = True
        Me.txtheadernotes.Name = "txtheadernotes"
        Me.txtheadernotes.Size = New System.Drawing.Size(478, 40)
        Me.txtheadernotes.TabIndex = 97
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(78, 194)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(96, 16)
        Me.Label5.TabIndex = 110
        Me.Label5.Text = "Header Notes:"
        '
        'txtCustomer
        '
        Me.txtCustomer.Location = New System.Drawing.Point(180, 89)
        Me.txtCustomer.MaxLength = 50
        Me.txtCustomer.Name = "txtCustomer"
        Me.txtCustomer.Size = New System.Drawing.Size(177, 20)
        Me.txtCustomer.TabIndex = 87
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(106, 90)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(68, 16)
        Me.Label1.TabIndex = 109
        Me.Label1.Text = "Customer:"
        '
        'txtFiberType
        '
        Me.txtFiberType.Location = New System.Drawing.Point(481, 89)
        Me.txtFiberType.MaxLength = 50
        Me.txtFiberType.Name = "txtFiberType"
        Me.txtFiberType.Size = New System.Drawing.Size(177, 20)
        Me.txtFiberType.TabIndex = 93
        '
        'txtCableId
        '
        Me.txtCableId.Location = New System.Drawing.Point(481, 37)
        Me.txtCableId.MaxLength = 50
        Me.txtCableId.Name = "txtCableId"
        Me.txtCableId.Size = New System.Drawing.Size(177, 20)
        Me.txtCableId.TabIndex = 91
        '
        'txtTestDate
        '
        Me.txtTestDate.Location = New System.Drawing.Point(180, 63)
        Me.txtTestDate.MaxLength = 50
        Me.txtTestDate.Name = "txtTestDate"
        Me.txtTestDate.Size = New System.Drawing.Size(177, 20)
        Me.txtTestDate.TabIndex = 86
        '
        'txtJobNumber
        '
        Me.txtJobNumber.Location = New System.Drawing.Point(180, 11)
        Me.txtJobNumber.MaxLength = 50
        Me.txtJobNumber.Name = "txtJobNumber"
        Me.txtJobNumber.Size = New System.Drawing.Size(177, 20)
        Me.txtJobNumber.TabIndex = 84
        '
        'txtCableType
        '
        Me.txtCableType.Location = New System.Drawing.Point(481, 115)
        Me.txtCableType.MaxLength = 50
        Me.txtCableType.Name = "txtCableType"
        Me.txtCableType.Size = New System.Drawing.Size(177, 20)
        Me.txtCableType.TabIndex = 94
        '
        'txtLocationTo
        '
        Me.txtLocationTo.Location = New System.Drawing.Point(481, 167)
        Me.txtLocationTo.MaxLength = 50
        Me.txtLocationTo.Name = "txtLocationTo"
        Me.txtLocationTo.Size = New System.Drawing.Size(177, 20)
        Me.txtLocationTo.TabIndex = 96
        '
        'txtOperator
        '
        Me.txtOperator.Location = New System.Drawing.Point(481, 11)
        Me.txtOperator.MaxLength = 50
        Me.txtOperator.Name = "txtOperator"
        Me.txtOperator.Size = New System.Drawing.Size(177, 20)
        Me.txtOperator.TabIndex = 90
        '
        'txtSerialNumber
        '
        Me.txtSerialNumber.Location = New System.Drawing.Point(180, 115)
        Me.txtSerialNumber.MaxLength = 50
        Me.txtSerialNumber.Name = "txtSerialNumber"
        Me.txtSerialNumber.Size = New System.Drawing.Size(177, 20)
        Me.txtSerialNumber.TabIndex = 88
        '
        'txtCompanyName
        '
        Me.txtCompanyName.Location = New System.Drawing.Point(180, 37)
        Me.txtCompanyName.MaxLength = 50
        Me.txtCompanyName.Name = "txtCompanyName"
        Me.txtCompanyName.Size = New System.Drawing.Size(177, 20)
        Me.txtCompanyName.TabIndex = 85
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.Location = New System.Drawing.Point(396, 116)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(79, 16)
        Me.Label11.TabIndex = 108
        Me.Label11.Text = "CableType:"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(398, 90)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(77, 16)
        Me.Label10.TabIndex = 107
        Me.Label10.Text = "Fiber Type:"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(412, 38)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(63, 16)
        Me.Label9.TabIndex = 106
        Me.Label9.Text = "Cable ID:"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(393, 168)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(82, 16)
        Me.Label8.TabIndex = 105
        Me.Label8.Text = "Location To:"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(411, 12)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(64, 16)
        Me.Label7.TabIndex = 104
        Me.Label7.Text = "Operator:"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(104, 64)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(70, 16)
        Me.Label6.TabIndex = 103
        Me.Label6.Text = "Test Date:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(77, 116)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(97, 16)
        Me.Label4.TabIndex = 102
        Me.Label4.Text = "Serial Number:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(17, 12)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(157, 16)
        Me.Label3.TabIndex = 101
        Me.Label3.Text = "Job Number/Description:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(65, 38)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(109, 16)
        Me.Label2.TabIndex = 100
        Me.Label2.Text = "Company Name:"
        '
        'frmOSAHeader
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel
        Me.ClientSize = New System.Drawing.Size(674, 311)
        Me.Controls.Add(Me.lblDump)
        Me.Controls.Add(Me.Cancel)
        Me.Controls.Add(Me.Label14)
        Me.Controls.Add(Me.txtModelNumber)
        Me.Controls.Add(Me.lblFiberID)
        Me.Controls.Add(Me.txtFiberID)
        Me.Controls.Add(Me.SaveChanges)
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
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmOSAHeader"
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Header Information"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblDump As System.Windows.Forms.Label
    Friend WithEvents Cancel As System.Windows.Forms.Button
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents txtModelNumber As System.Windows.Forms.TextBox
    Friend WithEvents lblFiberID As System.Windows.Forms.Label
    Friend WithEvents txtFiberID As System.Windows.Forms.TextBox
    Friend WithEvents SaveChanges As System.Windows.Forms.Button
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents txtLocationFrom As System.Windows.Forms.TextBox
    Friend WithEvents txtheadernotes As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtCustomer As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtFiberType As System.Windows.Forms.TextBox
    Friend WithEvents txtCableId As System.Windows.Forms.TextBox
    Friend WithEvents txtTestDate As System.Windows.Forms.TextBox
    Friend WithEvents txtJobNumber As System.Windows.Forms.TextBox
    Friend WithEvents txtCableType As System.Windows.Forms.TextBox
    Friend WithEvents txtLocationTo As System.Windows.Forms.TextBox
    Friend WithEvents txtOperator As System.Windows.Forms.TextBox
    Friend WithEvents txtSerialNumber As System.Windows.Forms.TextBox
    Friend WithEvents txtCompanyName As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
End Class
