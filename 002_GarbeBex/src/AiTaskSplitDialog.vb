' A modal dialog that collects a source human-resource email, an AI resource email and a QA
' percentage. The constructor lays out fixed-position controls, then filters, de-duplicates and
' sorts both candidate lists and preselects the given defaults. Clicking OK runs
' ValidateSelection, which keeps the dialog open while either combo has no selection. After the
' dialog returns OK, callers read the three read-only properties.
Imports System.Windows.Forms

Public Class AiTaskSplitDialog

    ''' <summary>
    ''' Convert.ToString yields an empty string rather than Nothing when no item is selected.
    ''' </summary>
    Public ReadOnly Property SelectedSourceEmail As String
        Get
            Return Convert.ToString(_sourceCombo.SelectedItem)
        End Get
    End Property

    Public ReadOnly Property SelectedAiEmail As String
        Get
            Return Convert.ToString(_aiCombo.SelectedItem)
        End Get
    End Property

    ''' <summary>
    ''' Returns a fraction, not a percentage: a picker value of 25 gives 0.25, and the range is 0.05
    ''' to 0.95.
    ''' </summary>
    Public ReadOnly Property QaPercent As Double
        Get
            Return CDbl(_qaPercentPicker.Value) / 100.0
        End Get
    End Property

    Public Sub New(sourceCandidates As IEnumerable(Of String), aiCandidates As IEnumerable(Of String), defaultSource As String, defaultAi As String, defaultQaPercent As Integer)
        Text = "AI Task Split"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        Width = 520
        Height = 240

        Dim sourceLabel = New Label() With {
            .Text = "Current Human Resource Email:",
            .AutoSize = True,
            .Left = 16,
            .Top = 20
        }

        _sourceCombo = New ComboBox() With {
            .Left = 16,
            .Top = 42,
            .Width = 470,
            .DropDownStyle = ComboBoxStyle.DropDownList
        }

        Dim aiLabel = New Label() With {
            .Text = "AI Resource Email:",
            .AutoSize = True,
            .Left = 16,
            .Top = 76
        }

        _aiCombo = New ComboBox() With {
            .Left = 16,
            .Top = 98,
            .Width = 470,
            .DropDownStyle = ComboBoxStyle.DropDownList
        }

        Dim qaLabel = New Label() With {
            .Text = "QA effort retained on original task (%):",
            .AutoSize = True,
            .Left = 16,
            .Top = 132
        }

        ' The default is clamped before it is assigned, because a Value outside Minimum..Maximum
        ' would throw. For example, 120 becomes 95 and 0 becomes 5. It is not rounded to the
        ' 5-step increment, so 12 stays 12.
        _qaPercentPicker = New NumericUpDown() With {
            .Left = 320,
            .Top = 128,
            .Width = 80,
            .Minimum = 5D,
            .Maximum = 95D,
            .Increment = 5D,
            .Value = Math.Max(5, Math.Min(95, defaultQaPercent))
        }

        _okButton = New Button() With {
            .Text = "OK",
            .Left = 330,
            .Top = 166,
            .Width = 75,
            .DialogResult = DialogResult.OK
        }

        _cancelButton = New Button() With {
            .Text = "Cancel",
            .Left = 411,
            .Top = 166,
            .Width = 75,
            .DialogResult = DialogResult.Cancel
        }

        Controls.Add(sourceLabel)
        Controls.Add(_sourceCombo)
        Controls.Add(aiLabel)
        Controls.Add(_aiCombo)
        Controls.Add(qaLabel)
        Controls.Add(_qaPercentPicker)
        Controls.Add(_okButton)
        Controls.Add(_cancelButton)
        ' Because OK is the AcceptButton, pressing Enter also goes through the button's Click and
        ' therefore through ValidateSelection.
        AcceptButton = _okButton
        CancelButton = _cancelButton

        ' Blank entries are dropped and case-insensitive duplicates collapse to the first spelling
        ' seen, so "A@x" and "a@x" appear once. The remaining items are sorted with the default
        ' string comparer.
        Dim sourceItems = sourceCandidates.Where(Function(s) Not String.IsNullOrWhiteSpace(s)).Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(s) s).ToList()
        Dim aiItems = aiCandidates.Where(Function(s) Not String.IsNullOrWhiteSpace(s)).Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(s) s).ToList()

        For Each sourceItem As String In sourceItems
            _sourceCombo.Items.Add(sourceItem)
        Next

        For Each aiItem As String In aiItems
            _aiCombo.Items.Add(aiItem)
        Next

        ' With no candidates nothing is selected, so ValidateSelection later refuses OK.
        If _sourceCombo.Items.Count > 0 Then
            ' FindStringExact ignores case and returns -1 when the default is absent or not
            ' listed, so the first item is selected instead.
            Dim sourceIndex = Math.Max(0, _sourceCombo.FindStringExact(defaultSource))
            _sourceCombo.SelectedIndex = sourceIndex
        End If

        If _aiCombo.Items.Count > 0 Then
            Dim aiIndex = _aiCombo.FindStringExact(defaultAi)
            If aiIndex < 0 Then aiIndex = 0
            _aiCombo.SelectedIndex = aiIndex
        End If

        AddHandler _okButton.Click, AddressOf ValidateSelection
    End Sub

    ''' <summary>
    ''' The OK button's DialogResult would close the form after this handler; resetting the form's
    ''' DialogResult to None cancels that close so the user can correct the choice.
    ''' </summary>
    Private Sub ValidateSelection(sender As Object, e As EventArgs)
        If _sourceCombo.SelectedItem Is Nothing Then
            MessageBox.Show("Select a current human resource email.", "AI Task Split", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            DialogResult = DialogResult.None
            Return
        End If

        If _aiCombo.SelectedItem Is Nothing Then
            MessageBox.Show("Select an AI resource email.", "AI Task Split", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            DialogResult = DialogResult.None
            Return
        End If

    End Sub
End Class
