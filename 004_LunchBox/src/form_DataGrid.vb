''' <summary>
''' Shows the table it is given in a read-only grid; the grid is empty when there is no table yet.
''' </summary>
Public Class form_DataGrid
    Inherits Form

    Public Sub New(dt As DataTable)
        Dim grid As New DataGridView()
        grid.Dock = DockStyle.Fill
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.DataSource = dt
        Me.Controls.Add(grid)
        Me.Text = If(dt Is Nothing, "Excel Data", dt.TableName)
        Me.ClientSize = New Size(640, 400)
        Me.StartPosition = FormStartPosition.CenterScreen
    End Sub
End Class
