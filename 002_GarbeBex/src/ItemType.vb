''' <summary>
''' Lets the user choose one of three item kinds, writing 1, 2 or 3 to Add_dev_item.OptionType, and
''' mirrors Globals.ThisAddIn.DontAsk in a checkbox. Load selects the first option and sets MYID to
''' 0, while Cancel sets MYID to -1. The form's position is saved to settings on each move and
''' restored on the next load.
''' </summary>
Public Class ItemType
    Private userPreferredLocation As Point? = Nothing

    Private Sub ItemType_Move(sender As Object, e As EventArgs) Handles Me.Move
        ' Minimized or maximized positions are never saved, so only a normal window's location is
        ' restored.
        If Me.WindowState <> FormWindowState.Normal Then Exit Sub
        My.Settings.ItemTypeFormLocationX = Me.Location.X
        My.Settings.ItemTypeFormLocationY = Me.Location.Y
        My.Settings.Save()
    End Sub
    Private Sub ChkDontAsk_CheckedChanged(sender As Object, e As EventArgs) Handles ChkDontAsk.CheckedChanged
        If ChkDontAsk.Checked = True Then
            Globals.ThisAddIn.DontAsk = True
        Else
            Globals.ThisAddIn.DontAsk = False
        End If


    End Sub
    Private Sub OptCustom_CheckedChanged(sender As Object, e As EventArgs) Handles OptCustom.CheckedChanged
        Add_dev_item.OptionType = 2
        ChkDontAsk.Checked = False
    End Sub

    Private Sub OptCSOption_CheckedChanged(sender As Object, e As EventArgs) Handles OptCSOption.CheckedChanged
        Add_dev_item.OptionType = 3
        ChkDontAsk.Checked = False
    End Sub
    Private Sub CmdOK_Click(sender As Object, e As EventArgs) Handles CmdOK.Click
        ' OptionType is recomputed from the checked button because CheckedChanged also fires for
        ' the button being unchecked.
        If OptAutomation.Checked Then Add_dev_item.OptionType = 1
        If OptCustom.Checked Then Add_dev_item.OptionType = 2
        If OptCSOption.Checked Then Add_dev_item.OptionType = 3

        Globals.ThisAddIn.DontAsk = ChkDontAsk.Checked
        Me.Close()
    End Sub

    Private Sub CmdCancel_Click(sender As Object, e As EventArgs) Handles CmdCancel.Click
        Add_dev_item.MYID = -1
        Me.Close()
    End Sub

    Private Sub OptAutomation_CheckedChanged(sender As Object, e As EventArgs) Handles OptAutomation.CheckedChanged
        Add_dev_item.OptionType = 1
        ChkDontAsk.Checked = False
    End Sub

    Private Sub ItemType_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Globals.ThisAddIn.DontAsk = True Then
            ChkDontAsk.Checked = True
        Else
            ChkDontAsk.Checked = False
        End If
        ' If this changes the selection, the OptAutomation handler also runs, which clears
        ' ChkDontAsk.
        OptAutomation.Checked = True
        Add_dev_item.MYID = 0
        ' A zero in either coordinate counts as no saved position, so a window saved at X=0 is
        ' centered instead.
        If My.Settings.ItemTypeFormLocationX <> 0 AndAlso My.Settings.ItemTypeFormLocationY <> 0 Then
            Me.StartPosition = FormStartPosition.Manual
            Me.Location = New Point(My.Settings.ItemTypeFormLocationX, My.Settings.ItemTypeFormLocationY)
        Else
            ' First-time use: center on Outlook window
            Me.StartPosition = FormStartPosition.CenterParent
        End If
    End Sub
End Class
