<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ItemAddForm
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
        Me.Button3 = New System.Windows.Forms.Button()
        Me.CreateCmd = New System.Windows.Forms.Button()
        Me.ItemAddTabControl = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.ItemQtyNumericUpDown = New System.Windows.Forms.NumericUpDown()
        Me.ItemTypeGroupBox = New System.Windows.Forms.GroupBox()
        Me.DocOptionbtn = New System.Windows.Forms.RadioButton()
        Me.SoftwareOption = New System.Windows.Forms.RadioButton()
        Me.HardwareOption = New System.Windows.Forms.RadioButton()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.ItemCMB = New GarbeBex.Control.TwoColumnComboBox()
        Me.TxtDesc = New System.Windows.Forms.TextBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.OptionQtyNumericUpDown = New System.Windows.Forms.NumericUpDown()
        Me.OptionTypeGroupBox = New System.Windows.Forms.GroupBox()
        Me.DocumentationRadioButton = New System.Windows.Forms.RadioButton()
        Me.SoftwareRadioButton = New System.Windows.Forms.RadioButton()
        Me.HardwareRadioButton = New System.Windows.Forms.RadioButton()
        Me.GroupBox7 = New System.Windows.Forms.GroupBox()
        Me.OptionCMB = New GarbeBex.Control.TwoColumnComboBox()
        Me.GroupBox8 = New System.Windows.Forms.GroupBox()
        Me.OptionGroupComboBox = New System.Windows.Forms.ComboBox()
        Me.OptionTextBox = New System.Windows.Forms.TextBox()
        Me.TxtIndexNum = New System.Windows.Forms.Label()
        Me.TxtName = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ItemAddTabControl.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        CType(Me.ItemQtyNumericUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ItemTypeGroupBox.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        CType(Me.OptionQtyNumericUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.OptionTypeGroupBox.SuspendLayout()
        Me.GroupBox7.SuspendLayout()
        Me.GroupBox8.SuspendLayout()
        Me.SuspendLayout()
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(294, 688)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(176, 37)
        Me.Button3.TabIndex = 48
        Me.Button3.Text = "Cancel"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'CreateCmd
        '
        Me.CreateCmd.Location = New System.Drawing.Point(47, 687)
        Me.CreateCmd.Name = "CreateCmd"
        Me.CreateCmd.Size = New System.Drawing.Size(177, 38)
        Me.CreateCmd.TabIndex = 45
        Me.CreateCmd.Text = "Create"
        Me.CreateCmd.UseVisualStyleBackColor = True
        '
        'ItemAddTabControl
        '
        Me.ItemAddTabControl.Controls.Add(Me.TabPage1)
        Me.ItemAddTabControl.Controls.Add(Me.TabPage2)
        Me.ItemAddTabControl.Location = New System.Drawing.Point(28, 55)
        Me.ItemAddTabControl.Name = "ItemAddTabControl"
        Me.ItemAddTabControl.SelectedIndex = 0
        Me.ItemAddTabControl.Size = New System.Drawing.Size(472, 600)
        Me.ItemAddTabControl.TabIndex = 49
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.GroupBox4)
        Me.TabPage1.Controls.Add(Me.ItemTypeGroupBox)
        Me.TabPage1.Controls.Add(Me.GroupBox2)
        Me.TabPage1.Controls.Add(Me.TxtDesc)
        Me.TabPage1.Location = New System.Drawing.Point(4, 25)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(464, 571)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "TabPage1"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.ItemQtyNumericUpDown)
        Me.GroupBox4.Location = New System.Drawing.Point(262, 392)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(146, 100)
        Me.GroupBox4.TabIndex = 26
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "QTY"
        '
        'ItemQtyNumericUpDown
        '
        Me.ItemQtyNumericUpDown.Location = New System.Drawing.Point(20, 38)
        Me.ItemQtyNumericUpDown.Name = "ItemQtyNumericUpDown"
        Me.ItemQtyNumericUpDown.Size = New System.Drawing.Size(120, 22)
        Me.ItemQtyNumericUpDown.TabIndex = 0
        '
        'ItemTypeGroupBox
        '
        Me.ItemTypeGroupBox.Controls.Add(Me.DocOptionbtn)
        Me.ItemTypeGroupBox.Controls.Add(Me.SoftwareOption)
        Me.ItemTypeGroupBox.Controls.Add(Me.HardwareOption)
        Me.ItemTypeGroupBox.Enabled = False
        Me.ItemTypeGroupBox.Location = New System.Drawing.Point(15, 392)
        Me.ItemTypeGroupBox.Name = "ItemTypeGroupBox"
        Me.ItemTypeGroupBox.Size = New System.Drawing.Size(164, 149)
        Me.ItemTypeGroupBox.TabIndex = 25
        Me.ItemTypeGroupBox.TabStop = False
        Me.ItemTypeGroupBox.Text = "Deliverable Type "
        '
        'DocOptionbtn
        '
        Me.DocOptionbtn.AutoSize = True
        Me.DocOptionbtn.Location = New System.Drawing.Point(21, 111)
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
        Me.GroupBox2.Controls.Add(Me.ItemCMB)
        Me.GroupBox2.Location = New System.Drawing.Point(10, 28)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(423, 80)
        Me.GroupBox2.TabIndex = 24
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Select Item"
        '
        'ItemCMB
        '
        Me.ItemCMB.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ItemCMB.FormattingEnabled = True
        Me.ItemCMB.Location = New System.Drawing.Point(16, 30)
        Me.ItemCMB.Name = "ItemCMB"
        Me.ItemCMB.Size = New System.Drawing.Size(376, 24)
        Me.ItemCMB.TabIndex = 1
        '
        'TxtDesc
        '
        Me.TxtDesc.BackColor = System.Drawing.SystemColors.HighlightText
        Me.TxtDesc.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TxtDesc.Enabled = False
        Me.TxtDesc.Location = New System.Drawing.Point(16, 141)
        Me.TxtDesc.MinimumSize = New System.Drawing.Size(432, 50)
        Me.TxtDesc.Multiline = True
        Me.TxtDesc.Name = "TxtDesc"
        Me.TxtDesc.Size = New System.Drawing.Size(432, 223)
        Me.TxtDesc.TabIndex = 29
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.GroupBox5)
        Me.TabPage2.Controls.Add(Me.OptionTypeGroupBox)
        Me.TabPage2.Controls.Add(Me.GroupBox7)
        Me.TabPage2.Controls.Add(Me.GroupBox8)
        Me.TabPage2.Controls.Add(Me.OptionTextBox)
        Me.TabPage2.Location = New System.Drawing.Point(4, 25)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(464, 571)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "TabPage2"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.OptionQtyNumericUpDown)
        Me.GroupBox5.Location = New System.Drawing.Point(230, 362)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(146, 100)
        Me.GroupBox5.TabIndex = 33
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "QTY"
        '
        'OptionQtyNumericUpDown
        '
        Me.OptionQtyNumericUpDown.Location = New System.Drawing.Point(20, 38)
        Me.OptionQtyNumericUpDown.Name = "OptionQtyNumericUpDown"
        Me.OptionQtyNumericUpDown.Size = New System.Drawing.Size(120, 22)
        Me.OptionQtyNumericUpDown.TabIndex = 0
        '
        'OptionTypeGroupBox
        '
        Me.OptionTypeGroupBox.Controls.Add(Me.DocumentationRadioButton)
        Me.OptionTypeGroupBox.Controls.Add(Me.SoftwareRadioButton)
        Me.OptionTypeGroupBox.Controls.Add(Me.HardwareRadioButton)
        Me.OptionTypeGroupBox.Enabled = False
        Me.OptionTypeGroupBox.Location = New System.Drawing.Point(5, 362)
        Me.OptionTypeGroupBox.Name = "OptionTypeGroupBox"
        Me.OptionTypeGroupBox.Size = New System.Drawing.Size(164, 149)
        Me.OptionTypeGroupBox.TabIndex = 32
        Me.OptionTypeGroupBox.TabStop = False
        Me.OptionTypeGroupBox.Text = "Deliverable Type "
        '
        'DocumentationRadioButton
        '
        Me.DocumentationRadioButton.AutoSize = True
        Me.DocumentationRadioButton.Location = New System.Drawing.Point(22, 112)
        Me.DocumentationRadioButton.Name = "DocumentationRadioButton"
        Me.DocumentationRadioButton.Size = New System.Drawing.Size(118, 20)
        Me.DocumentationRadioButton.TabIndex = 2
        Me.DocumentationRadioButton.Text = "Documentation"
        Me.DocumentationRadioButton.UseVisualStyleBackColor = True
        '
        'SoftwareRadioButton
        '
        Me.SoftwareRadioButton.AutoSize = True
        Me.SoftwareRadioButton.Location = New System.Drawing.Point(21, 75)
        Me.SoftwareRadioButton.Name = "SoftwareRadioButton"
        Me.SoftwareRadioButton.Size = New System.Drawing.Size(80, 20)
        Me.SoftwareRadioButton.TabIndex = 1
        Me.SoftwareRadioButton.Text = "Software"
        Me.SoftwareRadioButton.UseVisualStyleBackColor = True
        '
        'HardwareRadioButton
        '
        Me.HardwareRadioButton.AutoSize = True
        Me.HardwareRadioButton.Checked = True
        Me.HardwareRadioButton.Location = New System.Drawing.Point(22, 38)
        Me.HardwareRadioButton.Name = "HardwareRadioButton"
        Me.HardwareRadioButton.Size = New System.Drawing.Size(87, 20)
        Me.HardwareRadioButton.TabIndex = 0
        Me.HardwareRadioButton.TabStop = True
        Me.HardwareRadioButton.Text = "Hardware"
        Me.HardwareRadioButton.UseVisualStyleBackColor = True
        '
        'GroupBox7
        '
        Me.GroupBox7.Controls.Add(Me.OptionCMB)
        Me.GroupBox7.Location = New System.Drawing.Point(10, 130)
        Me.GroupBox7.Name = "GroupBox7"
        Me.GroupBox7.Size = New System.Drawing.Size(418, 86)
        Me.GroupBox7.TabIndex = 31
        Me.GroupBox7.TabStop = False
        Me.GroupBox7.Text = "Select Option"
        '
        'OptionCMB
        '
        Me.OptionCMB.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.OptionCMB.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.OptionCMB.FormattingEnabled = True
        Me.OptionCMB.Location = New System.Drawing.Point(35, 36)
        Me.OptionCMB.Name = "OptionCMB"
        Me.OptionCMB.Size = New System.Drawing.Size(354, 23)
        Me.OptionCMB.TabIndex = 1
        '
        'GroupBox8
        '
        Me.GroupBox8.Controls.Add(Me.OptionGroupComboBox)
        Me.GroupBox8.Location = New System.Drawing.Point(11, 26)
        Me.GroupBox8.Name = "GroupBox8"
        Me.GroupBox8.Size = New System.Drawing.Size(418, 82)
        Me.GroupBox8.TabIndex = 30
        Me.GroupBox8.TabStop = False
        Me.GroupBox8.Text = "Select Option Group"
        '
        'OptionGroupComboBox
        '
        Me.OptionGroupComboBox.FormattingEnabled = True
        Me.OptionGroupComboBox.Location = New System.Drawing.Point(34, 33)
        Me.OptionGroupComboBox.Name = "OptionGroupComboBox"
        Me.OptionGroupComboBox.Size = New System.Drawing.Size(354, 24)
        Me.OptionGroupComboBox.TabIndex = 0
        '
        'OptionTextBox
        '
        Me.OptionTextBox.BackColor = System.Drawing.SystemColors.HighlightText
        Me.OptionTextBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.OptionTextBox.Enabled = False
        Me.OptionTextBox.Location = New System.Drawing.Point(11, 253)
        Me.OptionTextBox.MinimumSize = New System.Drawing.Size(432, 50)
        Me.OptionTextBox.Multiline = True
        Me.OptionTextBox.Name = "OptionTextBox"
        Me.OptionTextBox.Size = New System.Drawing.Size(447, 70)
        Me.OptionTextBox.TabIndex = 34
        '
        'TxtIndexNum
        '
        Me.TxtIndexNum.AutoSize = True
        Me.TxtIndexNum.Location = New System.Drawing.Point(217, 20)
        Me.TxtIndexNum.Name = "TxtIndexNum"
        Me.TxtIndexNum.Size = New System.Drawing.Size(48, 16)
        Me.TxtIndexNum.TabIndex = 22
        Me.TxtIndexNum.Text = "Label2"
        '
        'TxtName
        '
        Me.TxtName.Enabled = False
        Me.TxtName.Location = New System.Drawing.Point(170, 17)
        Me.TxtName.Name = "TxtName"
        Me.TxtName.Size = New System.Drawing.Size(41, 22)
        Me.TxtName.TabIndex = 21
        Me.TxtName.Text = "CLIN"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(44, 20)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(105, 16)
        Me.Label1.TabIndex = 20
        Me.Label1.Text = "Last Deliverable"
        '
        'ItemAddForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(528, 748)
        Me.Controls.Add(Me.ItemAddTabControl)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.CreateCmd)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TxtName)
        Me.Controls.Add(Me.TxtIndexNum)
        Me.Name = "ItemAddForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "ItemAddForm"
        Me.ItemAddTabControl.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        CType(Me.ItemQtyNumericUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ItemTypeGroupBox.ResumeLayout(False)
        Me.ItemTypeGroupBox.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.GroupBox5.ResumeLayout(False)
        CType(Me.OptionQtyNumericUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.OptionTypeGroupBox.ResumeLayout(False)
        Me.OptionTypeGroupBox.PerformLayout()
        Me.GroupBox7.ResumeLayout(False)
        Me.GroupBox8.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ItemCMB As GarbeBex.Control.TwoColumnComboBox
    Friend WithEvents OptionCMB As GarbeBex.Control.TwoColumnComboBox
    Friend WithEvents Button3 As Button
    Friend WithEvents CreateCmd As Button
    Friend WithEvents ItemAddTabControl As TabControl
    Friend WithEvents TabPage1 As TabPage
    Friend WithEvents TabPage2 As TabPage
    Friend WithEvents GroupBox4 As GroupBox
    Friend WithEvents ItemQtyNumericUpDown As NumericUpDown
    Friend WithEvents ItemTypeGroupBox As GroupBox
    Friend WithEvents DocOptionbtn As RadioButton
    Friend WithEvents SoftwareOption As RadioButton
    Friend WithEvents HardwareOption As RadioButton
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents TxtDesc As TextBox
    Friend WithEvents TxtIndexNum As Label
    Friend WithEvents TxtName As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents GroupBox5 As GroupBox
    Friend WithEvents OptionQtyNumericUpDown As NumericUpDown
    Friend WithEvents OptionTypeGroupBox As GroupBox
    Friend WithEvents DocumentationRadioButton As RadioButton
    Friend WithEvents SoftwareRadioButton As RadioButton
    Friend WithEvents HardwareRadioButton As RadioButton
    Friend WithEvents GroupBox7 As GroupBox
    Friend WithEvents GroupBox8 As GroupBox
    Friend WithEvents OptionGroupComboBox As ComboBox
    Friend WithEvents OptionTextBox As TextBox
End Class
