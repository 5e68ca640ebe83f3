<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TemplateSelectionForm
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
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.TemplateCSID = New System.Windows.Forms.ComboBox()
        Me.CancelCmd = New System.Windows.Forms.Button()
        Me.CreateCmd = New System.Windows.Forms.Button()
        Me.TxtCSDesc = New System.Windows.Forms.TextBox()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.TemplateCSID)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 29)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(439, 82)
        Me.GroupBox2.TabIndex = 6
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Select Component"
        '
        'TemplateCSID
        '
        Me.TemplateCSID.FormattingEnabled = True
        Me.TemplateCSID.Location = New System.Drawing.Point(34, 33)
        Me.TemplateCSID.Name = "TemplateCSID"
        Me.TemplateCSID.Size = New System.Drawing.Size(389, 24)
        Me.TemplateCSID.TabIndex = 0
        '
        'CancelCmd
        '
        Me.CancelCmd.Location = New System.Drawing.Point(275, 191)
        Me.CancelCmd.Name = "CancelCmd"
        Me.CancelCmd.Size = New System.Drawing.Size(176, 37)
        Me.CancelCmd.TabIndex = 8
        Me.CancelCmd.Text = "Cancel"
        Me.CancelCmd.UseVisualStyleBackColor = True
        '
        'CreateCmd
        '
        Me.CreateCmd.Location = New System.Drawing.Point(12, 191)
        Me.CreateCmd.Name = "CreateCmd"
        Me.CreateCmd.Size = New System.Drawing.Size(177, 38)
        Me.CreateCmd.TabIndex = 9
        Me.CreateCmd.Text = "Create"
        Me.CreateCmd.UseVisualStyleBackColor = True
        '
        'TxtCSDesc
        '
        Me.TxtCSDesc.BackColor = System.Drawing.SystemColors.Menu
        Me.TxtCSDesc.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TxtCSDesc.Enabled = False
        Me.TxtCSDesc.Location = New System.Drawing.Point(12, 117)
        Me.TxtCSDesc.MinimumSize = New System.Drawing.Size(432, 50)
        Me.TxtCSDesc.Multiline = True
        Me.TxtCSDesc.Name = "TxtCSDesc"
        Me.TxtCSDesc.Size = New System.Drawing.Size(439, 50)
        Me.TxtCSDesc.TabIndex = 21
        '
        'TemplateSelectionForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(473, 252)
        Me.Controls.Add(Me.TxtCSDesc)
        Me.Controls.Add(Me.CreateCmd)
        Me.Controls.Add(Me.CancelCmd)
        Me.Controls.Add(Me.GroupBox2)
        Me.Name = "TemplateSelectionForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Please Select Custom Item"
        Me.GroupBox2.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents TemplateCSID As System.Windows.Forms.ComboBox
    Friend WithEvents CancelCmd As System.Windows.Forms.Button
    Friend WithEvents CreateCmd As System.Windows.Forms.Button
    Friend WithEvents TxtCSDesc As TextBox
End Class
