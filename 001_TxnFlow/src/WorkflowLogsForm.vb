''' <summary>
''' Shows a read-only grid of the log entries for one workflow instance, filled after the window
''' first appears. The constructor sets up the window and a docked grid. The Shown handler awaits
''' the repository's ListLogsAsync with the instance Id, binds the result and relabels the columns.
''' Any failure is reported in a warning message box.
''' </summary>
Public Class WorkflowLogsForm
    Inherits DpiForm

    Public Sub New(repo As WorkflowRepository, item As WorkflowInstanceInfo)
        Text = "流程日志 - " & item.Title
        Font = UiTheme.BaseFont
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(820, 480)
        BackColor = Color.White
        Icon = UiTheme.LoadAppIcon()

        Dim grid As New DataGridView With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .RowHeadersVisible = False,
            .BackgroundColor = Color.White
        }
        Controls.Add(grid)
        ' Loading in Shown lets the window paint before the query runs. Because this is an Async
        ' Sub, its exceptions cannot reach a caller, so the Try block is where they are handled.
        AddHandler Shown, Async Sub(s As Object, e As EventArgs)
                              Try
                                  grid.DataSource = Await repo.ListLogsAsync(item.Id)
                                  ' Columns("name") returns Nothing for a missing column, so each
                                  ' name below must exist whenever any columns were generated.
                                  If grid.Columns.Count > 0 Then
                                      grid.Columns("StepName").HeaderText = "步骤"
                                      grid.Columns("UserName").HeaderText = "操作人"
                                      grid.Columns("ActionText").HeaderText = "动作"
                                      grid.Columns("Note").HeaderText = "内容"
                                      grid.Columns("CreatedAt").HeaderText = "时间"
                                  End If
                              Catch ex As Exception
                                  MessageBox.Show(Me, ex.Message, "流程", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                              End Try
                          End Sub
    End Sub
End Class
