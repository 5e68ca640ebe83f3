<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class CustomSolutionEntryForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.TxtCSDesc = New System.Windows.Forms.TextBox()
        Me.CancelCmd = New System.Windows.Forms.Button()
        Me.CmdOK = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.DocOptionbtn = New System.Windows.Forms.RadioButton()
        Me.SoftwareOption = New System.Windows.Forms.RadioButton()
        Me.HardwareOption = New System.Windows.Forms.RadioButton()
        Me.TxtPartNumber = New System.Windows.Forms.TextBox()
        Me.TxtModelID = New System.Windows.Forms.TextBox()
        Me.TxtLeadTime = New System.Windows.Forms.TextBox()
        Me.CheckBoxOption = New System.Windows.Forms.CheckBox()
        Me.TextBoxCost = New System.Windows.Forms.TextBox()
        Me.TextBoxOptionGroupName = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TxtCSDesc
        '
        Me.TxtCSDesc.BackColor = System.Drawing.SystemColors.Window
        Me.TxtCSDesc.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TxtCSDesc.Location = New System.Drawing.Point(12, 39)
        Me.TxtCSDesc.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.TxtCSDesc.MinimumSize = New System.Drawing.Size(432, 50)
        Me.TxtCSDesc.Multiline = True
        Me.TxtCSDesc.Name = "TxtCSDesc"
        Me.TxtCSDesc.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TxtCSDesc.Size = New System.Drawing.Size(439, 68)
        Me.TxtCSDesc.TabIndex = 22
        Me.TxtCSDesc.Text = "enter description"
        '
        'CancelCmd
        '
        Me.CancelCmd.Location = New System.Drawing.Point(277, 358)
        Me.CancelCmd.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.CancelCmd.Name = "CancelCmd"
        Me.CancelCmd.Size = New System.Drawing.Size(176, 37)
        Me.CancelCmd.TabIndex = 23
        Me.CancelCmd.Text = "Cancel"
        Me.CancelCmd.UseVisualStyleBackColor = True
        '
        'CmdOK
        '
        Me.CmdOK.Location = New System.Drawing.Point(15, 356)
        Me.CmdOK.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.CmdOK.Name = "CmdOK"
        Me.CmdOK.Size = New System.Drawing.Size(173, 39)
        Me.CmdOK.TabIndex = 24
        Me.CmdOK.Text = "OK"
        Me.CmdOK.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.DocOptionbtn)
        Me.GroupBox1.Controls.Add(Me.SoftwareOption)
        Me.GroupBox1.Controls.Add(Me.HardwareOption)
        Me.GroupBox1.Location = New System.Drawing.Point(269, 188)
        Me.GroupBox1.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Padding = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.GroupBox1.Size = New System.Drawing.Size(164, 149)
        Me.GroupBox1.TabIndex = 25
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Deliverable Type "
        '
        'DocOptionbtn
        '
        Me.DocOptionbtn.AutoSize = True
        Me.DocOptionbtn.Location = New System.Drawing.Point(27, 110)
        Me.DocOptionbtn.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.DocOptionbtn.Name = "DocOptionbtn"
        Me.DocOptionbtn.Size = New System.Drawing.Size(118, 20)
        Me.DocOptionbtn.TabIndex = 2
        Me.DocOptionbtn.Text = "Documentation"
        Me.DocOptionbtn.UseVisualStyleBackColor = True
        '
        'SoftwareOption
        '
        Me.SoftwareOption.AutoSize = True
        Me.SoftwareOption.Location = New System.Drawing.Point(27, 73)
        Me.SoftwareOption.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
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
        Me.HardwareOption.Location = New System.Drawing.Point(27, 38)
        Me.HardwareOption.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.HardwareOption.Name = "HardwareOption"
        Me.HardwareOption.Size = New System.Drawing.Size(87, 20)
        Me.HardwareOption.TabIndex = 0
        Me.HardwareOption.TabStop = True
        Me.HardwareOption.Text = "Hardware"
        Me.HardwareOption.UseVisualStyleBackColor = True
        '
        'TxtPartNumber
        '
        Me.TxtPartNumber.Location = New System.Drawing.Point(175, 123)
        Me.TxtPartNumber.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.TxtPartNumber.Name = "TxtPartNumber"
        Me.TxtPartNumber.Size = New System.Drawing.Size(259, 22)
        Me.TxtPartNumber.TabIndex = 26
        '
        'TxtModelID
        '
        Me.TxtModelID.Location = New System.Drawing.Point(97, 178)
        Me.TxtModelID.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.TxtModelID.Name = "TxtModelID"
        Me.TxtModelID.Size = New System.Drawing.Size(153, 22)
        Me.TxtModelID.TabIndex = 27
        '
        'TxtLeadTime
        '
        Me.TxtLeadTime.Enabled = False
        Me.TxtLeadTime.Location = New System.Drawing.Point(97, 235)
        Me.TxtLeadTime.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.TxtLeadTime.Name = "TxtLeadTime"
        Me.TxtLeadTime.Size = New System.Drawing.Size(79, 22)
        Me.TxtLeadTime.TabIndex = 28
        '
        'CheckBoxOption
        '
        Me.CheckBoxOption.AutoSize = True
        Me.CheckBoxOption.Location = New System.Drawing.Point(12, 270)
        Me.CheckBoxOption.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.CheckBoxOption.Name = "CheckBoxOption"
        Me.CheckBoxOption.Size = New System.Drawing.Size(68, 20)
        Me.CheckBoxOption.TabIndex = 30
        Me.CheckBoxOption.Text = "Option"
        Me.CheckBoxOption.UseVisualStyleBackColor = True
        '
        'TextBoxCost
        '
        Me.TextBoxCost.Enabled = False
        Me.TextBoxCost.Location = New System.Drawing.Point(97, 207)
        Me.TextBoxCost.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.TextBoxCost.Name = "TextBoxCost"
        Me.TextBoxCost.Size = New System.Drawing.Size(79, 22)
        Me.TextBoxCost.TabIndex = 31
        '
        'TextBoxOptionGroupName
        '
        Me.TextBoxOptionGroupName.Location = New System.Drawing.Point(175, 151)
        Me.TextBoxOptionGroupName.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.TextBoxOptionGroupName.Name = "TextBoxOptionGroupName"
        Me.TextBoxOptionGroupName.Size = New System.Drawing.Size(259, 22)
        Me.TextBoxOptionGroupName.TabIndex = 32
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(147, 16)
        Me.Label1.TabIndex = 33
        Me.Label1.Text = "Component Description"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(5, 154)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(126, 16)
        Me.Label2.TabIndex = 34
        Me.Label2.Text = "Option Group Name"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(5, 123)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(82, 16)
        Me.Label3.TabIndex = 35
        Me.Label3.Text = "Part Number"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(5, 182)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(61, 16)
        Me.Label4.TabIndex = 36
        Me.Label4.Text = "Model ID"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(5, 210)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(34, 16)
        Me.Label5.TabIndex = 37
        Me.Label5.Text = "Cost"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(5, 238)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(72, 16)
        Me.Label6.TabIndex = 38
        Me.Label6.Text = "Lead Time"
        '
        'CustomSolutionEntryForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(475, 412)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TextBoxOptionGroupName)
        Me.Controls.Add(Me.TextBoxCost)
        Me.Controls.Add(Me.CheckBoxOption)
        Me.Controls.Add(Me.TxtLeadTime)
        Me.Controls.Add(Me.TxtModelID)
        Me.Controls.Add(Me.TxtPartNumber)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.CmdOK)
        Me.Controls.Add(Me.CancelCmd)
        Me.Controls.Add(Me.TxtCSDesc)
        Me.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.Name = "CustomSolutionEntryForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "CustomSolutionEntryForm"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents TxtCSDesc As TextBox
    Friend WithEvents CancelCmd As Button
    Friend WithEvents CmdOK As Button
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents DocOptionbtn As RadioButton
    Friend WithEvents SoftwareOption As RadioButton
    Friend WithEvents HardwareOption As RadioButton
    Friend WithEvents TxtPartNumber As TextBox
    Friend WithEvents TxtModelID As TextBox
    Friend WithEvents TxtLeadTime As TextBox
    Friend WithEvents CheckBoxOption As CheckBox
    Friend WithEvents TextBoxCost As TextBox
    Friend WithEvents TextBoxOptionGroupName As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents Label6 As Label
End Class
