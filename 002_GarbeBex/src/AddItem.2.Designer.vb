<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AddItem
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
        Me.CancelCmd = New System.Windows.Forms.Button()
        Me.CreateCmd = New System.Windows.Forms.Button()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.NumericUpDown1 = New System.Windows.Forms.NumericUpDown()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.DocOptionbtn = New System.Windows.Forms.RadioButton()
        Me.SoftwareOption = New System.Windows.Forms.RadioButton()
        Me.HardwareOption = New System.Windows.Forms.RadioButton()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.CmbInstType = New System.Windows.Forms.ComboBox()
        Me.TxtIndexNum = New System.Windows.Forms.Label()
        Me.TxtName = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TxtDesc = New System.Windows.Forms.TextBox()
        Me.ComponentIDCMB = New Global.GarbeBex.Control.TwoColumnComboBox()
        Me.GroupBox4.SuspendLayout()
        CType(Me.NumericUpDown1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'CancelCmd
        '
        Me.CancelCmd.Location = New System.Drawing.Point(258, 503)
        Me.CancelCmd.Name = "CancelCmd"
        Me.CancelCmd.Size = New System.Drawing.Size(176, 37)
        Me.CancelCmd.TabIndex = 18
        Me.CancelCmd.Text = "Cancel"
        Me.CancelCmd.UseVisualStyleBackColor = True
        '
        'CreateCmd
        '
        Me.CreateCmd.Location = New System.Drawing.Point(20, 503)
        Me.CreateCmd.Name = "CreateCmd"
        Me.CreateCmd.Size = New System.Drawing.Size(177, 38)
        Me.CreateCmd.TabIndex = 17
        Me.CreateCmd.Text = "Create"
        Me.CreateCmd.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.NumericUpDown1)
        Me.GroupBox4.Location = New System.Drawing.Point(258, 345)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(146, 100)
        Me.GroupBox4.TabIndex = 16
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "QTY"
        '
        'NumericUpDown1
        '
        Me.NumericUpDown1.Location = New System.Drawing.Point(20, 38)
        Me.NumericUpDown1.Name = "NumericUpDown1"
        Me.NumericUpDown1.Size = New System.Drawing.Size(120, 22)
        Me.NumericUpDown1.TabIndex = 0
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.DocOptionbtn)
        Me.GroupBox3.Controls.Add(Me.SoftwareOption)
        Me.GroupBox3.Controls.Add(Me.HardwareOption)
        Me.GroupBox3.Enabled = False
        Me.GroupBox3.Location = New System.Drawing.Point(33, 345)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(164, 149)
        Me.GroupBox3.TabIndex = 15
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Deliverable Type "
        '
        'DocOptionbtn
        '
        Me.DocOptionbtn.AutoSize = True
        Me.DocOptionbtn.Location = New System.Drawing.Point(20, 110)
        Me.DocOptionbtn.Name = "DocOptionbtn"
        Me.DocOptionbtn.Size = New System.Drawing.Size(118, 20)
        Me.DocOptionbtn.TabIndex = 2
        Me.DocOptionbtn.Text = "Documentation"
        Me.DocOptionbtn.UseVisualStyleBackColor = True
        '
        'SoftwareOption
        '
        Me.SoftwareOption.AutoSize = True
        Me.SoftwareOption.Location = New System.Drawing.Point(21, 75)
        Me.SoftwareOption.Name = "SoftwareOption"
        Me.SoftwareOption.Size = New System.Drawing.Size(80, 20)
        Me.SoftwareOption.TabIndex = 1
        Me.SoftwareOption.Text = "Software"
        Me.SoftwareOption.UseVisualStyleBackColor = True
        '
        'HardwareOption
        '
        Me.HardwareOption.AutoSize = True
        Me.HardwareOption.Checked = True
        Me.HardwareOption.Location = New System.Drawing.Point(22, 38)
        Me.HardwareOption.Name = "HardwareOption"
        Me.HardwareOption.Size = New System.Drawing.Size(87, 20)
        Me.HardwareOption.TabIndex = 0
        Me.HardwareOption.TabStop = True
        Me.HardwareOption.Text = "Hardware"
        Me.HardwareOption.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.ComponentIDCMB)
        Me.GroupBox2.Location = New System.Drawing.Point(33, 162)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(439, 80)
        Me.GroupBox2.TabIndex = 14
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Select Item"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.CmbInstType)
        Me.GroupBox1.Location = New System.Drawing.Point(33, 57)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(439, 82)
        Me.GroupBox1.TabIndex = 13
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Select Item Group"
        '
        'CmbInstType
        '
        Me.CmbInstType.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.CmbInstType.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.CmbInstType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbInstType.FormattingEnabled = True
        Me.CmbInstType.Location = New System.Drawing.Point(34, 33)
        Me.CmbInstType.Name = "CmbInstType"
        Me.CmbInstType.Size = New System.Drawing.Size(389, 24)
        Me.CmbInstType.TabIndex = 0
        '
        'TxtIndexNum
        '
        Me.TxtIndexNum.AutoSize = True
        Me.TxtIndexNum.Location = New System.Drawing.Point(193, 23)
        Me.TxtIndexNum.Name = "TxtIndexNum"
        Me.TxtIndexNum.Size = New System.Drawing.Size(48, 16)
        Me.TxtIndexNum.TabIndex = 12
        Me.TxtIndexNum.Text = "Label2"
        '
        'TxtName
        '
        Me.TxtName.Enabled = False
        Me.TxtName.Location = New System.Drawing.Point(156, 20)
        Me.TxtName.Name = "TxtName"
        Me.TxtName.Size = New System.Drawing.Size(41, 22)
        Me.TxtName.TabIndex = 11
        Me.TxtName.Text = "CLIN"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(30, 23)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(105, 16)
        Me.Label1.TabIndex = 10
        Me.Label1.Text = "Last Deliverable"
        '
        'TxtDesc
        '
        Me.TxtDesc.BackColor = System.Drawing.SystemColors.Menu
        Me.TxtDesc.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TxtDesc.Enabled = False
        Me.TxtDesc.Location = New System.Drawing.Point(39, 259)
        Me.TxtDesc.MinimumSize = New System.Drawing.Size(432, 50)
        Me.TxtDesc.Multiline = True
        Me.TxtDesc.Name = "TxtDesc"
        Me.TxtDesc.Size = New System.Drawing.Size(432, 50)
        Me.TxtDesc.TabIndex = 19
        '
        'ComponentIDCMB
        '
        Me.ComponentIDCMB.Cursor = System.Windows.Forms.Cursors.Default
        Me.ComponentIDCMB.DisplayMember = "ID"
        Me.ComponentIDCMB.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComponentIDCMB.DropDownWidth = 30
        Me.ComponentIDCMB.FormattingEnabled = True
        Me.ComponentIDCMB.Location = New System.Drawing.Point(34, 29)
        Me.ComponentIDCMB.Name = "ComponentIDCMB"
        Me.ComponentIDCMB.Size = New System.Drawing.Size(389, 24)
        Me.ComponentIDCMB.TabIndex = 0
        Me.ComponentIDCMB.ValueMember = "ID"
        '
        'AddItem
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(500, 581)
        Me.Controls.Add(Me.TxtDesc)
        Me.Controls.Add(Me.CancelCmd)
        Me.Controls.Add(Me.CreateCmd)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.TxtIndexNum)
        Me.Controls.Add(Me.TxtName)
        Me.Controls.Add(Me.Label1)
        Me.Name = "AddItem"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "AddItem"
        Me.GroupBox4.ResumeLayout(False)
        CType(Me.NumericUpDown1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ComponentIDCMB As Global.GarbeBex.Control.TwoColumnComboBox
    Friend WithEvents CancelCmd As System.Windows.Forms.Button
    Friend WithEvents CreateCmd As System.Windows.Forms.Button
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents DocOptionbtn As System.Windows.Forms.RadioButton
    Friend WithEvents SoftwareOption As System.Windows.Forms.RadioButton
    Friend WithEvents HardwareOption As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents CmbInstType As System.Windows.Forms.ComboBox
    Friend WithEvents TxtIndexNum As System.Windows.Forms.Label
    Friend WithEvents TxtName As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TxtDesc As System.Windows.Forms.TextBox
    Friend WithEvents NumericUpDown1 As System.Windows.Forms.NumericUpDown
End Class
