''' <summary>
''' 管理员给用户分配团队：勾选团队 = 邀请加入（需用户同意）；取消勾选 = 移除。
''' </summary>
Public Class UserTeamsForm
    Inherits DpiForm

    Private ReadOnly _auth As AuthService
    Private ReadOnly _session As UserSession
    Private ReadOnly _user As UserInfo
    Private _list As CheckedListBox
    Private _errorLabel As Label
    Private _saveButton As Button
    ''' <summary>
    ''' Set while SaveClicked runs. Because an Async Sub hands control back at its first Await, a
    ''' second click or Enter press could start another save; the guard at the top of SaveClicked
    ''' blocks that.
    ''' </summary>
    Private _busy As Boolean

    Public Sub New(auth As AuthService, session As UserSession, user As UserInfo)
        _auth = auth
        _session = session
        _user = user
        InitializeUi()
    End Sub

    Private Sub InitializeUi()
        SuspendLayout()
        AutoScaleMode = AutoScaleMode.None
        Text = "邀请加入团队"
        Font = UiTheme.BaseFont
        BackColor = Color.White
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(460, 480)
        Icon = UiTheme.LoadAppIcon()

        Dim title As New Label() With {
            .Text = $"邀请加入团队：{_user.DisplayName}（{_user.Username}）",
            .Font = UiTheme.TitleFont,
            .ForeColor = UiTheme.TextPrimary,
            .AutoSize = True,
            .Location = New Point(24, 18)
        }

        Dim hint As New Label() With {
            .Text = "勾选团队会发送邀请，需要用户同意后才加入；取消勾选会移除成员。",
            .ForeColor = UiTheme.TextMuted,
            .Font = UiTheme.SmallFont,
            .AutoSize = False,
            .Location = New Point(26, 58),
            .Size = New Size(410, 38)
        }

        _list = New CheckedListBox() With {
            .Location = New Point(24, 104),
            .Size = New Size(410, 280),
            .CheckOnClick = True,
            .Font = UiTheme.BaseFont,
            .IntegralHeight = False
        }

        _errorLabel = New Label() With {
            .ForeColor = UiTheme.Danger,
            .Font = UiTheme.SmallFont,
            .AutoSize = False,
            .Location = New Point(26, 392),
            .Size = New Size(410, 22)
        }

        ' With RightToLeft flow, the first control added sits rightmost, so Cancel ends up on the
        ' right and the save button to its left.
        Dim buttonsPanel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Bottom,
            .FlowDirection = FlowDirection.RightToLeft,
            .Height = 56,
            .Padding = New Padding(20, 8, 20, 10)
        }

        Dim cancelBtn As New Button() With {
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
        AddHandler _saveButton.Click, AddressOf SaveClicked

        buttonsPanel.Controls.Add(cancelBtn)
        buttonsPanel.Controls.Add(_saveButton)

        Controls.Add(title)
        Controls.Add(hint)
        Controls.Add(_list)
        Controls.Add(_errorLabel)
        Controls.Add(buttonsPanel)
        ' Pressing Enter runs SaveClicked, which is also guarded by _busy.
        AcceptButton = _saveButton

        ' The list is filled in FormShown after the dialog is displayed, not in the constructor.
        AddHandler Shown, AddressOf FormShown
        ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Compares the ticked teams with the user's memberships and turns the difference into
    ''' invitations and removals. Example: listed teams 1, 2 and 3; user is in 2, 3 and unlisted 9;
    ''' ticked 1 and 2. The memberships narrow to {2,3}, the ticks give {1,2}, team 1 is invited,
    ''' team 3 is removed, and 9 is not touched.
    ''' </summary>
    Private Async Sub SaveClicked(sender As Object, e As EventArgs)
        If _busy Then Return
        _busy = True
        _saveButton.Enabled = False
        Try
            ' Memberships are fetched again here, not taken from the load in FormShown, so changes
            ' made since the dialog opened are included.
            Dim teams = Await _auth.GetUserTeamsAsync(_user.Id)
            Dim currentIds = New HashSet(Of Long)(teams.Select(Function(t) t.Id))
            ' Only listed teams can be unticked, so a membership in a team missing from the list is
            ' left as it is.
            currentIds.IntersectWith(_list.Items.Cast(Of TeamInfo)().Select(Function(t) t.Id))
            Dim desiredIds = New HashSet(Of Long)()
            For Each item In _list.CheckedItems
                desiredIds.Add(CType(item, TeamInfo).Id)
            Next

            Dim invited = 0
            Dim removed = 0
            Dim failure As String = Nothing
            ' 勾选但还不是成员 -> 发送邀请
            For Each id In desiredIds
                If currentIds.Contains(id) Then Continue For
                Await _auth.InviteUserToTeamAsync(_session.UserId, id, _user.Id)
                invited += 1
            Next
            ' 不再勾选的成员 -> 移除
            For Each id In currentIds
                If desiredIds.Contains(id) Then Continue For
                ' A failed removal is not counted, so the reported figure covers successful
                ' removals only. The last failure goes to the label and the dialog stays open.
                Try
                    Await _auth.RemoveTeamMemberAsync(_session.UserId, id, _user.Id)
                    removed += 1
                Catch ex As Exception
                    failure = ex.Message
                End Try
            Next
            ' Invitations sent before a removal failed are not rolled back, and the success
            ' message is not shown.
            If failure IsNot Nothing Then
                _errorLabel.Text = "保存失败：" & failure
                Return
            End If

            ' The counts cover only this save. A team that was already ticked and already a member
            ' counts in neither figure.
            MessageBox.Show(Me, $"已发送 {invited} 个邀请，等待对方同意；移除 {removed} 个团队。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            _errorLabel.Text = "保存失败：" & ex.Message
        Finally
            ' Runs on every path, including after Close(), so the button is usable again after any
            ' error.
            _busy = False
            _saveButton.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Fills the list with the teams returned for the current admin. Each team is ticked when the
    ''' user already belongs to it, so the initial ticks mirror current membership and an untouched
    ''' save changes nothing.
    ''' </summary>
    Private Async Sub FormShown(sender As Object, e As EventArgs)
        _saveButton.Enabled = False
        Try
            ' 加载所有可选团队
            Dim allTeams = Await _auth.ListTeamsForAdminAsync(_session.UserId, Nothing)
            ' 加载用户当前所在的团队
            Dim userTeams = Await _auth.GetUserTeamsAsync(_user.Id)
            Dim currentIds = New HashSet(Of Long)(userTeams.Select(Function(t) t.Id))

            For Each team As TeamInfo In allTeams
                ' Add returns the new item's index, and SetItemChecked needs that index.
                Dim idx = _list.Items.Add(team)
                If currentIds.Contains(team.Id) Then
                    _list.SetItemChecked(idx, True)
                End If
            Next
            ' An empty list is reported but still leaves Save enabled. Saving then affects no
            ' membership, because the intersection in SaveClicked is empty.
            If _list.Items.Count = 0 Then
                _errorLabel.Text = "您还没有创建团队，请先在「团队管理」中新建团队。"
            End If
            ' Save stays off after a failed load, when the list may hold only part of the teams.
            _saveButton.Enabled = True
        Catch ex As Exception
            _errorLabel.Text = "加载失败：" & ex.Message
        End Try
    End Sub
End Class
