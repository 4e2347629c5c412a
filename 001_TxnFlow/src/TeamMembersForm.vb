' Shows a dialog that lists assignable users in a checked list, with the team's current members
' ticked, and on save makes the team's membership match the ticks. FormShown fills the list from
' two service calls. SaveClicked reads the membership again, works out additions and removals as
' set differences and calls the service once per user. _busy and the disabled save button keep two
' saves from overlapping. A failed addition stops the whole save, while a failed removal lets the
' other removals go on.
Imports System.ComponentModel
Imports TxnFlow.Resources

Public Class TeamMembersForm
    Inherits DpiForm

    Private ReadOnly _auth As AuthService
    Private ReadOnly _session As UserSession
    Private ReadOnly _team As TeamInfo
    Private _list As CheckedListBox
    Private _errorLabel As Label
    Private _saveButton As Button
    ''' <summary>
    ''' An Async Sub returns to the message loop at its first Await, so a second click or an Enter
    ''' press could start another save while one is still running.
    ''' </summary>
    Private _busy As Boolean

    ''' <summary>
    ''' Only stores the dependencies and builds the controls. The list is not filled until the form
    ''' is shown.
    ''' </summary>
    Public Sub New(auth As AuthService, session As UserSession, teamItem As TeamInfo)
        _auth = auth
        _session = session
        _team = teamItem
        InitializeUi()
    End Sub

    Private Sub InitializeUi()
        SuspendLayout()
        ' With automatic scaling off, the fixed pixel positions and sizes below are used exactly
        ' as written.
        AutoScaleMode = AutoScaleMode.None
        Text = "团队成员"
        Font = UiTheme.BaseFont
        BackColor = Color.White
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(470, 500)
        Icon = UiTheme.LoadAppIcon()

        Dim titleLabel As New Label() With {
            .Text = $"团队成员：{_team.Name}",
            .Font = UiTheme.TitleFont,
            .ForeColor = UiTheme.TextPrimary,
            .AutoSize = True,
            .Location = New Point(24, 18)}

        Dim helpLabel As New Label() With {
            .Text = "勾选后直接加入团队；加入前必须已加入该组织。取消勾选移除成员。",
            .ForeColor = UiTheme.TextMuted,
            .Font = UiTheme.SmallFont,
            .AutoSize = False,
            .Location = New Point(26, 58),
            .Size = New Size(420, 38)}

        ' CheckOnClick lets a single click toggle a tick, and IntegralHeight False keeps the list
        ' at exactly 300 pixels high.
        _list = New CheckedListBox() With {
            .Location = New Point(24, 104),
            .Size = New Size(420, 300),
            .CheckOnClick = True,
            .Font = UiTheme.BaseFont,
            .IntegralHeight = False
        }

        _errorLabel = New Label() With {
            .ForeColor = UiTheme.Danger,
            .Font = UiTheme.SmallFont,
            .AutoSize = False,
            .Location = New Point(26, 414),
            .Size = New Size(420, 22)
        }

        ' Flowing right to left places the first control added, Cancel, at the right edge and Save
        ' to its left.
        Dim buttonPanel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Bottom,
            .FlowDirection = FlowDirection.RightToLeft,
            .Height = 56,
            .Padding = New Padding(20, 8, 20, 10)
        }
        ' Its DialogResult closes the dialog as Cancel without needing a click handler.
        Dim cancel As New Button() With {
            .Text = "取消",
            .Width = 86,
            .Height = 34,
            .FlatStyle = FlatStyle.System,
            .DialogResult = DialogResult.Cancel,
            .Margin = New Padding(10, 0, 0, 0)
        }
        _saveButton = New Button() With {
            .Text = "保存并邀请",
            .Width = 104,
            .Height = 34,
            .BackColor = UiTheme.Accent,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Margin = New Padding(0)
        }
        _saveButton.FlatAppearance.BorderSize = 0
        buttonPanel.Controls.Add(cancel)
        buttonPanel.Controls.Add(_saveButton)

        Controls.Add(titleLabel)
        Controls.Add(helpLabel)
        Controls.Add(_list)
        Controls.Add(_errorLabel)
        Controls.Add(buttonPanel)
        ' Save has no DialogResult of its own, so Enter runs SaveClicked without closing the form.
        ' The handler sets OK only when the save succeeds.
        AcceptButton = _saveButton
        AddHandler _saveButton.Click, AddressOf SaveClicked
        AddHandler Shown, AddressOf FormShown
        ResumeLayout(True)
    End Sub

    Private Async Sub SaveClicked(sender As Object, e As EventArgs)
        If _busy Then
            Return
        End If
        _busy = True
        _saveButton.Enabled = False
        Try
            ' Membership is read at save time rather than reused from the load, so the differences
            ' reflect changes made since the dialog opened.
            Dim currentIds = New HashSet(Of Long)(Await _auth.GetTeamMemberIdsAsync(_team.Id))
            ' Only listed users can be unticked, so members missing from the list stay in the team.
            currentIds.IntersectWith(_list.Items.Cast(Of UserInfo)().Select(Function(u) u.Id))
            Dim targetIds = New HashSet(Of Long)()
            For Each item As UserInfo In _list.CheckedItems
                targetIds.Add(item.Id)
            Next

            ' For example, with members {1,2,3}, listed users 1, 2 and 4, and ticks on 2 and 4:
            ' current becomes {1,2} and the target is {2,4}. User 4 is added, user 1 is removed
            ' and user 3 is left alone.
            Dim added = 0
            For Each userId In targetIds
                If currentIds.Contains(userId) Then
                    Continue For
                End If
                ' If this throws, the outer Catch ends the save. Additions already made stay made,
                ' and no removal is tried.
                Await _auth.AddTeamMemberDirectAsync(_session.UserId, _team.Id, userId)
                added += 1
            Next

            Dim removed = 0
            Dim failure As String = Nothing
            ' A failed removal doesn't stop the loop, so removed counts only the removals that
            ' succeeded. The last failure goes to the label and the dialog stays open.
            For Each userId In currentIds
                If targetIds.Contains(userId) Then
                    Continue For
                End If
                Try
                    Await _auth.RemoveTeamMemberAsync(_session.UserId, _team.Id, userId)
                    removed += 1
                Catch ex As Exception
                    failure = ex.Message
                End Try
            Next
            If failure IsNot Nothing Then
                _errorLabel.Text = $"保存失败：{failure}"
                ' Returning here skips the success message and Close. Finally still re-enables
                ' Save so the user can retry.
                Return
            End If

            MessageBox.Show(Me, $"已加入 {added} 个成员；移除 {removed} 个成员。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' The dialog is marked OK only after every add and removal has gone through.
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            _errorLabel.Text = $"保存失败：{ex.Message}"
        Finally
            ' Finally runs after the error Return and after Close alike.
            _busy = False
            _saveButton.Enabled = True
        End Try
    End Sub

    Private Async Sub FormShown(sender As Object, e As EventArgs)
        Try
            ' Save stays off while the list fills and after a failed load, so no save runs
            ' against a partly filled list.
            _saveButton.Enabled = False
            Dim users = Await _auth.ListAssignableUsersAsync(_session.UserId)
            Dim checkedIds = New HashSet(Of Long)(Await _auth.GetTeamMemberIdsAsync(_team.Id))
            For Each item As UserInfo In users
                ' Add returns the new item's index, which SetItemChecked needs. The list follows
                ' the order the service returns.
                Dim index = _list.Items.Add(item)
                If checkedIds.Contains(item.Id) Then
                    _list.SetItemChecked(index, True)
                End If
            Next
            ' Save is still enabled when the list is empty. A save then has nothing to add or
            ' remove, so it reports zero for both and closes.
            If _list.Items.Count = 0 Then
                _errorLabel.Text = "暂无可分配的用户，请先新增用户。"
            End If
            _saveButton.Enabled = True
        Catch ex As Exception
            _errorLabel.Text = $"加载失败：{ex.Message}"
        End Try
    End Sub
End Class
