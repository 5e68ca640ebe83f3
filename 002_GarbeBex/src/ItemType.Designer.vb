<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ItemType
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
        Me.CmdOK = New System.Windows.Forms.Button()
        Me.CmdCancel = New System.Windows.Forms.Button()
        Me.ChkDontAsk = New System.Windows.Forms.CheckBox()
        Me.OptAutomation = New System.Windows.Forms.RadioButton()
        Me.OptCustom = New System.Windows.Forms.RadioButton()
        Me.OptCSOption = New System.Windows.Forms.RadioButton()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'CmdOK
        '
        Me.CmdOK.Location = New System.Drawing.Point(19, 191)
        Me.CmdOK.Name = "CmdOK"
        Me.CmdOK.Size = New System.Drawing.Size(110, 39)
        Me.CmdOK.TabIndex = 0
        Me.CmdOK.Text = "OK"
        Me.CmdOK.UseVisualStyleBackColor = True
        '
        'CmdCancel
        '
        Me.CmdCancel.Location = New System.Drawing.Point(162, 193)
        Me.CmdCancel.Name = "CmdCancel"
        Me.CmdCancel.Size = New System.Drawing.Size(100, 36)
        Me.CmdCancel.TabIndex = 1
        Me.CmdCancel.Text = "Cancel"
        Me.CmdCancel.UseVisualStyleBackColor = True
        '
        'ChkDontAsk
        '
        Me.ChkDontAsk.AutoSize = True
        Me.ChkDontAsk.Location = New System.Drawing.Point(19, 150)
        Me.ChkDontAsk.Name = "ChkDontAsk"
        Me.ChkDontAsk.Size = New System.Drawing.Size(146, 20)
        Me.ChkDontAsk.TabIndex = 2
        Me.ChkDontAsk.Text = "Don't Ask me Again"
        Me.ChkDontAsk.UseVisualStyleBackColor = True
        '
        'OptAutomation
        '
        Me.OptAutomation.AutoSize = True
        Me.OptAutomation.Checked = True
        Me.OptAutomation.Location = New System.Drawing.Point(27, 21)
        Me.OptAutomation.Name = "OptAutomation"
        Me.OptAutomation.Size = New System.Drawing.Size(206, 25)
        Me.OptAutomation.TabIndex = 3
        Me.OptAutomation.TabStop = True
        Me.OptAutomation.Text = "Third Party Component"
        Me.OptAutomation.UseVisualStyleBackColor = True
        '
        'OptCustom
        '
        Me.OptCustom.AutoSize = True
        Me.OptCustom.Location = New System.Drawing.Point(27, 47)
        Me.OptCustom.Name = "OptCustom"
        Me.OptCustom.Size = New System.Drawing.Size(199, 20)
        Me.OptCustom.TabIndex = 4
        Me.OptCustom.Text = "Custom Solution  Component"
        Me.OptCustom.UseVisualStyleBackColor = True
        '
        'OptCSOption
        '
        Me.OptCSOption.AutoSize = True
        Me.OptCSOption.Location = New System.Drawing.Point(27, 73)
        Me.OptCSOption.Name = "OptCSOption"
        Me.OptCSOption.Size = New System.Drawing.Size(166, 20)
        Me.OptCSOption.TabIndex = 5
        Me.OptCSOption.Text = "Custom Solution Option"
        Me.OptCSOption.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.OptAutomation)
        Me.GroupBox1.Controls.Add(Me.OptCSOption)
        Me.GroupBox1.Controls.Add(Me.OptCustom)
        Me.GroupBox1.Location = New System.Drawing.Point(19, 31)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(243, 111)
        Me.GroupBox1.TabIndex = 6
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Item Type"
        '
        'ItemType
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(302, 246)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.ChkDontAsk)
        Me.Controls.Add(Me.CmdCancel)
        Me.Controls.Add(Me.CmdOK)
        Me.Name = "ItemType"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "ItemType"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents CmdOK As Button
    Friend WithEvents CmdCancel As Button
    Friend WithEvents ChkDontAsk As CheckBox
    Friend WithEvents OptCustom As RadioButton
    Friend WithEvents OptCSOption As RadioButton
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents OptAutomation As RadioButton
End Class
