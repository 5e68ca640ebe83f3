Partial Class AiTaskSplitDialog
    Inherits System.Windows.Forms.Form

    Private ReadOnly _sourceCombo As System.Windows.Forms.ComboBox
    Private ReadOnly _aiCombo As System.Windows.Forms.ComboBox
    Private ReadOnly _qaPercentPicker As System.Windows.Forms.NumericUpDown
    Private ReadOnly _okButton As System.Windows.Forms.Button
    Private ReadOnly _cancelButton As System.Windows.Forms.Button

End Class
