' A modal form that edits an existing wallpaper task: its team, one or more target users, the
' wallpaper, a start time and an optional end time, all prefilled from the given
' WallpaperTaskDisplay. When the form is shown, the task's team is selected, which triggers a
' chain. TeamChanged loads the team's members and checks the task's target. LoadWallsAsync then
' lists wallpapers for the first checked user and selects the task's wallpaper. WallChanged then
' fetches that wallpaper's bytes for the preview. Each async step re-checks the selection after
' its await and drops stale answers. The Selected* properties are filled only when Save passes
' validation.
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms

Public Class WallpaperTaskModifyForm
    Inherits Form

    Private ReadOnly _auth As AuthService
    Private ReadOnly _session As UserSession
    ''' <summary>
    ''' The edited task supplies the team, target user and wallpaper to preselect, plus the initial
    ''' times.
    ''' </summary>
    Private ReadOnly _task As WallpaperTaskDisplay
    Private _teamBox As ComboBox
    Private _targets As CheckedListBox
    Private _wallBox As ComboBox
    Private _preview As PictureBox
    Private _due As DateTimePicker
    Private _endCheck As CheckBox
    Private _end As DateTimePicker
    ''' <summary>
    ''' These three fields are written only by SaveClicked; before an accepted save they are 0, 0
    ''' and an empty list.
    ''' </summary>
    Private _selectedTeamId As Long
    Private _selectedWallpaperId As Long
    Private _targetIds As List(Of Long) = New List(Of Long)()

    Public ReadOnly Property SelectedTeamId As Long
        Get
            Return _selectedTeamId
        End Get
    End Property

    Public ReadOnly Property SelectedWallpaperId As Long
        Get
            Return _selectedWallpaperId
        End Get
    End Property

    ''' <summary>
    ''' This returns the field's own List instance, not a copy.
    ''' </summary>
    Public ReadOnly Property SelectedTargetIds As List(Of Long)
        Get
            Return _targetIds
        End Get
    End Property

    Public ReadOnly Property DueAt As Date
        Get
            Return _due.Value
        End Get
    End Property

    Public ReadOnly Property EndAt As Date?
        Get
            Return If(_endCheck.Checked, CType(_end.Value, Date?), Nothing)
        End Get
    End Property

    Public Sub New(auth As AuthService, session As UserSession, task As WallpaperTaskDisplay)
        _auth = auth : _session = session : _task = task
        Text = "修改壁纸事务"
        Font = UiTheme.BaseFont
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(620, 500)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False
        BackColor = Color.White
        Icon = UiTheme.LoadAppIcon()

        Dim teamLabel As New Label() With {.Text = "团队", .Location = New Point(20, 22), .AutoSize = True}
        _teamBox = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(90, 18), .Width = 220, .DisplayMember = "Name"}
        _teamBox.Items.AddRange(_session.Teams.Cast(Of Object)().ToArray())
        AddHandler _teamBox.SelectedIndexChanged, AddressOf TeamChanged
        Controls.Add(teamLabel) : Controls.Add(_teamBox)

        Dim targetLabel As New Label() With {.Text = "目标用户（可多选）", .Location = New Point(20, 62), .AutoSize = True}
        _targets = New CheckedListBox() With {.Location = New Point(20, 86), .Size = New Size(250, 150), .CheckOnClick = True, .DisplayMember = "DisplayName"}
        ' ItemCheck fires before the item's checked state changes, so CheckedItems would still
        ' show the old set here; BeginInvoke defers LoadWalls until after the change is applied.
        AddHandler _targets.ItemCheck, Sub(s, e) BeginInvoke(New Action(AddressOf LoadWalls))
        Controls.Add(targetLabel) : Controls.Add(_targets)

        Dim wallLabel As New Label() With {.Text = "壁纸", .Location = New Point(290, 62), .AutoSize = True}
        _wallBox = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(290, 86), .Width = 300, .DisplayMember = "Name"}
        AddHandler _wallBox.SelectedIndexChanged, AddressOf WallChanged
        Controls.Add(wallLabel) : Controls.Add(_wallBox)

        _preview = New PictureBox() With {.Location = New Point(290, 122), .Size = New Size(300, 150), .SizeMode = PictureBoxSizeMode.Zoom, .BorderStyle = BorderStyle.FixedSingle}
        Controls.Add(_preview)

        Dim dueLabel As New Label() With {.Text = "开始时间", .Location = New Point(20, 260), .AutoSize = True}
        _due = New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy-MM-dd HH:mm", .Location = New Point(90, 256), .Width = 200}
        _due.Value = task.DueAt

        _endCheck = New CheckBox() With {.Text = "结束时间", .Location = New Point(20, 305), .AutoSize = True}
        _endCheck.Checked = task.EndAt.HasValue
        ' Checked is set before the handler is attached, so Enabled is taken from it directly in
        ' the initializer.
        _end = New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy-MM-dd HH:mm", .Location = New Point(90, 301), .Width = 200, .Enabled = _endCheck.Checked}
        _end.Value = If(task.EndAt.HasValue, task.EndAt.Value, Date.Now.AddDays(1))
        AddHandler _endCheck.CheckedChanged, Sub(s, e) _end.Enabled = _endCheck.Checked
        Controls.Add(dueLabel) : Controls.Add(_due) : Controls.Add(_endCheck) : Controls.Add(_end)

        ' OK has no DialogResult, so the form stays open when validation fails; SaveClicked sets
        ' DialogResult itself on success.
        Dim ok As New Button() With {.Text = "确定", .Location = New Point(390, 410), .Width = 85, .Height = 32}
        Dim cancel As New Button() With {.Text = "取消", .DialogResult = DialogResult.Cancel, .Location = New Point(485, 410), .Width = 85, .Height = 32}
        AddHandler ok.Click, AddressOf SaveClicked
        AcceptButton = ok : CancelButton = cancel
        Controls.Add(ok) : Controls.Add(cancel)

        ' Team selection waits for Shown, and setting SelectedIndex fires TeamChanged. If TeamId
        ' is Nothing or matches no session team, the first team is used.
        AddHandler Shown, Sub(s, e)
                              ' The loop does not stop at a match, so with duplicate ids the last
                              ' matching index wins.
                              For i = 0 To _teamBox.Items.Count - 1
                                  Dim team = DirectCast(_teamBox.Items(i), TeamInfo)
                                  If task.TeamId.HasValue AndAlso team.Id = task.TeamId.Value Then
                                      _teamBox.SelectedIndex = i
                                  End If
                              Next
                              If _teamBox.SelectedIndex < 0 AndAlso _teamBox.Items.Count > 0 Then
                                  _teamBox.SelectedIndex = 0
                              End If
                          End Sub
    End Sub

    ''' <summary>
    ''' This wrapper lets LoadWallsAsync serve as an Action for BeginInvoke; the returned Task is
    ''' discarded, and errors are handled inside.
    ''' </summary>
    Private Sub LoadWalls()
        LoadWallsAsync()
    End Sub

    Private Sub SaveClicked(sender As Object, e As EventArgs)
        If _teamBox.SelectedItem Is Nothing OrElse _targets.CheckedItems.Count = 0 OrElse _wallBox.SelectedItem Is Nothing Then
            MessageBox.Show(Me, "请选择团队、用户和壁纸。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        _selectedTeamId = DirectCast(_teamBox.SelectedItem, TeamInfo).Id
        _selectedWallpaperId = DirectCast(_wallBox.SelectedItem, WallpaperInfo).Id
        ' Ids follow list order, not the order in which the boxes were checked.
        _targetIds = _targets.CheckedItems.Cast(Of UserInfo)().Select(Function(x) x.Id).ToList()
        DialogResult = DialogResult.OK
    End Sub

    Private Async Sub TeamChanged(sender As Object, e As EventArgs)
        Try
            If _teamBox.SelectedItem Is Nothing Then
                Return
            End If

            Dim team = CType(_teamBox.SelectedItem, TeamInfo)
            Dim members As List(Of UserInfo) = Await _auth.ListTeamMembersAsync(team.Id)
            ' A later team change may have been answered first. This older answer is dropped.
            If _teamBox.SelectedItem IsNot team Then Return
            _targets.Items.Clear()
            For Each member In members
                ' Only the task's current target user starts checked. Checked through
                ' SetItemChecked, which Mono draws; Items.Add(item, True) on a shown list it does not.
                _targets.SetItemChecked(_targets.Items.Add(member), member.Id = _task.TargetUserId)
            Next

            LoadWalls()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Async Function LoadWallsAsync() As Task
        ' Only the first checked user in list order decides the wallpapers; with users A and C
        ' checked, A's list is loaded.
        Dim target = _targets.CheckedItems.Cast(Of UserInfo)().FirstOrDefault()
        If target Is Nothing Then
            Return
        End If

        Try
            Dim walls As List(Of WallpaperInfo) = Await WallpaperRepository.ListAsync(target.Id)
            ' A later check may have been answered first. This older answer is dropped.
            If _targets.CheckedItems.Cast(Of UserInfo)().FirstOrDefault() IsNot target Then Return
            ' Clearing the DataSource first forces a fresh binding. Each binding can raise
            ' SelectedIndexChanged and start WallChanged for the first item; its stale-result
            ' check covers this.
            _wallBox.DataSource = Nothing
            _wallBox.DataSource = walls
            _wallBox.DisplayMember = "Name"
            ' There is no break here, so the last wallpaper whose Id matches is selected.
            For i = 0 To walls.Count - 1
                If walls(i).Id = _task.WallpaperId Then
                    _wallBox.SelectedIndex = i
                End If
            Next
            ' If the task's wallpaper is not in this user's list, the first wallpaper is chosen.
            ' An empty list leaves nothing selected, and Save then refuses.
            If _wallBox.SelectedIndex < 0 AndAlso walls.Count > 0 Then
                _wallBox.SelectedIndex = 0
            End If
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Function

    ''' <summary>
    ''' Any load or decode failure is not reported; it empties the preview.
    ''' </summary>
    Private Async Sub WallChanged(sender As Object, e As EventArgs)
        ' Ignore selection change events raised without a valid selection
        If _wallBox.SelectedItem Is Nothing Then
            Return
        End If

        Dim wall = DirectCast(_wallBox.SelectedItem, WallpaperInfo)
        Try
            ' Bytes are fetched per selection change, so quick switching can leave several fetches
            ' in flight.
            Dim data As Byte() = Await WallpaperRepository.GetDataAsync(wall.Id)
            ' A later selection may have been loaded first. This older result is dropped.
            If _wallBox.SelectedItem IsNot wall Then Return
            Using ms = New MemoryStream(data)
                Using source = Image.FromStream(ms)
                    Dim old = _preview.Image
                    ' Copying into a new Bitmap detaches the preview from the stream that is
                    ' disposed below. The old image is disposed only after the swap, so the
                    ' PictureBox never shows a disposed image.
                    _preview.Image = New Bitmap(source)
                    If old IsNot Nothing Then old.Dispose()
                End Using
            End Using
        Catch
            ' Only a failure for the still-selected wallpaper clears the preview, so an older
            ' failed load cannot wipe a newer image.
            If _wallBox.SelectedItem Is wall Then
                Dim old = _preview.Image
                _preview.Image = Nothing
                If old IsNot Nothing Then old.Dispose()
            End If
        End Try
    End Sub
End Class
