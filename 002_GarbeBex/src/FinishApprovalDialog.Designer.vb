Imports System.Windows.Forms

Partial Class FinishApprovalDialog
    Inherits Form

    Private WithEvents Grid As DataGridView
    Private WithEvents BtnApprove As Button
    Private WithEvents BtnReject As Button
    Private WithEvents BtnClose As Button

    Private Sub InitializeComponent()
        Me.Text = "Review Finish Date Changes"
        Me.Width = 900
        Me.Height = 500
        Me.StartPosition = FormStartPosition.CenterParent

        Grid = New DataGridView With {
            .Dock = DockStyle.Top,
            .Height = 350,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False,
            .AllowUserToAddRows = False
        }

        BtnApprove = New Button With {.Text = "Approve Selected", .Width = 150, .Top = 360, .Left = 20}
        BtnReject = New Button With {.Text = "Reject Selected", .Width = 150, .Top = 360, .Left = 190}
        BtnClose = New Button With {.Text = "Close", .Width = 100, .Top = 360, .Left = 360}

        Me.Controls.Add(Grid)
        Me.Controls.Add(BtnApprove)
        Me.Controls.Add(BtnReject)
        Me.Controls.Add(BtnClose)
    End Sub
End Class
