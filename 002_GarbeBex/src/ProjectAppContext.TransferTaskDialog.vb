Partial Public NotInheritable Class ProjectAppContext
    Partial Private Class TransferTaskDialog

        ''' <summary>
        ''' Cancel button: closes without a selection, so the caller transfers nothing.
        ''' </summary>
        Private Sub CancelDialog(ByVal sender As Object, ByVal e As EventArgs)
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
        End Sub
    End Class
End Class
