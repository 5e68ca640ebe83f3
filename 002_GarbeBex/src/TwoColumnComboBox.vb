' Pairs an owner-drawn, list-only combo box with a borderless, topmost form holding a read-only
' DataGridView that serves as its popup list. SetDataSource binds one DataTable to both controls.
' Opening the combo positions and shows the form below it. A grid row click copies that row index
' into SelectedIndex, then hides the form through OnDropDownClosed.
Imports System.Windows.Forms
Imports System.Drawing
Namespace Control
Public Class TwoColumnComboBox
    Inherits ComboBox
    Private dgv As DataGridView
    Private dropDown As Form
    ''' <summary>
    ''' True only while dropDown.Show() runs, so a DropDownClosed raised during that call leaves the
    ''' popup visible.
    ''' </summary>
    Private showingDropDown As Boolean

    Public Sub New()
        Me.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList

        dgv = New DataGridView() With {
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AllowUserToResizeColumns = False,
            .AllowUserToResizeRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .ColumnHeadersVisible = False,
            .RowHeadersVisible = False,
            .ScrollBars = ScrollBars.Vertical
        }

        AddHandler dgv.CellClick, AddressOf Dgv_CellClick

        dropDown = New Form() With {
            .FormBorderStyle = FormBorderStyle.None,
            .StartPosition = FormStartPosition.Manual,
            .ShowInTaskbar = False,
            .TopMost = True
        }
        ' The form owns the grid, so disposing the form in Dispose also disposes the grid.
        dropDown.Controls.Add(dgv)
        ' Clicking outside hides the form, which is reused rather than closed.
        AddHandler dropDown.Deactivate, Sub(s, ev) dropDown.Hide()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso dropDown IsNot Nothing Then
            dropDown.Dispose()
            dropDown = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    Protected Overrides Sub OnDropDown(ByVal e As EventArgs)
        MyBase.OnDropDown(e)
        ' For example, a 150-pixel-wide combo at screen (100,50) with height 21 gets a 150x200
        ' popup at (100,71).
        Dim p As Rectangle = Me.RectangleToScreen(Me.ClientRectangle)
        dropDown.Location = New Point(p.X, p.Y + Me.Height)
        dropDown.Size = New Size(Me.Width, 200)
        dgv.Size = dropDown.ClientSize
        showingDropDown = True
        Try
            dropDown.Show()
        Finally
            showingDropDown = False
        End Try
    End Sub

    Protected Overrides Sub OnDropDownClosed(ByVal e As EventArgs)
        MyBase.OnDropDownClosed(e)
        If Not showingDropDown Then dropDown.Hide()
    End Sub

    Protected Overrides Sub OnDrawItem(e As DrawItemEventArgs)
        e.DrawBackground()

        If e.Index >= 0 Then
            Dim dataRow As DataRowView = TryCast(Me.Items(e.Index), DataRowView)

            ' Items that are not DataRowView get no text; ID 7 with Name "Bolt" draws as "7 -
            ' Bolt".
            If dataRow IsNot Nothing Then
                Dim idColumnValue As String = dataRow("ID").ToString()
                Dim nameColumnValue As String = dataRow("Name").ToString()

                Dim itemText As String = String.Format("{0} - {1}", idColumnValue, nameColumnValue)
                e.Graphics.DrawString(itemText, e.Font, Brushes.Black, e.Bounds)
            End If
        End If

        e.DrawFocusRectangle()
    End Sub

    Private Sub Dgv_CellClick(sender As Object, e As DataGridViewCellEventArgs)
        ' The row index becomes SelectedIndex directly, relying on the grid and the combo listing
        ' rows in the same order.
        If e.RowIndex >= 0 Then
            Me.SelectedIndex = e.RowIndex
            Me.Text = dgv.Rows(e.RowIndex).Cells("Name").Value.ToString()
            ' Show has already returned, so showingDropDown is False and the popup hides.
            OnDropDownClosed(EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' The table needs "ID" and "Name" columns, since drawing and clicks read them by name.
    ''' </summary>
    Public Sub SetDataSource(dataSource As DataTable)
        Me.DataSource = dataSource
        Me.DisplayMember = "Name"
        Me.ValueMember = "ID"
        dgv.DataSource = dataSource
    End Sub
End Class
End Namespace
