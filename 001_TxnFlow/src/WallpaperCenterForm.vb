' Provides a window for managing the current user's wallpapers and wallpaper tasks. One grid lists
' uploaded images with a preview, another lists tasks, and a checkbox stores whether this machine
' lets tasks change its desktop wallpaper. Uploads are shrunk and re-encoded as JPEG before going
' to WallpaperRepository. Task edits go through WallpaperTaskStore and may add new tasks for extra
' targets. Every change ends by reloading the affected grid from the stores rather than patching
' rows locally, and both grids are first filled only once the form is shown.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO

Public Class WallpaperCenterForm

    Private ReadOnly _auth As AuthService
    Private ReadOnly _session As UserSession
    ''' <summary>
    ''' Holds the list last bound to the wallpaper grid; LoadWallpapers replaces it wholesale on
    ''' each reload.
    ''' </summary>
    Private _wallpapers As New List(Of WallpaperInfo)

    Public Sub New(auth As AuthService, session As UserSession)
        _auth = auth
        _session = session
        Text = "更换壁纸"
        Font = UiTheme.BaseFont
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(900, 690)
        BackColor = Color.White
        Icon = UiTheme.LoadAppIcon()

        _enabledCheck = New CheckBox() With {.Text = "允许本机由壁纸事务更换桌面壁纸", .AutoSize = True, .Location = New Point(20, 16)}
        ' The checkbox starts from the stored setting and OnFormClosing writes it back, so a
        ' toggle is persisted only when the form closes.
        _enabledCheck.Checked = WallpaperSettings.Load().Enabled
        Controls.Add(_enabledCheck)

        Dim wallLabel As New Label() With {.Text = "我的壁纸", .Location = New Point(20, 54), .AutoSize = True, .Font = UiTheme.BoldFont}
        Controls.Add(wallLabel)
        _wallGrid = New DataGridView() With {.Location = New Point(20, 80), .Size = New Size(360, 150), .ReadOnly = True, .AllowUserToAddRows = False, .AutoGenerateColumns = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .BackgroundColor = Color.White, .RowHeadersVisible = False}
        _wallGrid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "壁纸名称", .DataPropertyName = "Name", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
        _wallGrid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "大小", .DataPropertyName = "SizeText", .Width = 80})
        ' Selecting a row fetches that wallpaper's image bytes for the preview box.
        AddHandler _wallGrid.SelectionChanged, AddressOf WallpaperSelected
        Controls.Add(_wallGrid)

        _preview = New PictureBox() With {.Location = New Point(400, 80), .Size = New Size(300, 150), .SizeMode = PictureBoxSizeMode.Zoom, .BorderStyle = BorderStyle.FixedSingle}
        Controls.Add(_preview)

        Dim uploadButton As New Button() With {.Text = "上传壁纸", .Location = New Point(720, 80), .Width = 100, .Height = 32}
        Dim deleteWallButton As New Button() With {.Text = "删除壁纸", .Location = New Point(720, 120), .Width = 100, .Height = 32}
        AddHandler uploadButton.Click, AddressOf UploadClicked
        AddHandler deleteWallButton.Click, AddressOf DeleteWallClicked
        Controls.Add(uploadButton)
        Controls.Add(deleteWallButton)

        Dim taskLabel As New Label() With {.Text = "壁纸事务", .Location = New Point(20, 250), .AutoSize = True, .Font = UiTheme.BoldFont}
        Controls.Add(taskLabel)

        Dim createButton As New Button() With {.Text = "新建壁纸事务", .Location = New Point(120, 242), .Width = 130, .Height = 32}
        Dim editButton As New Button() With {.Text = "修改壁纸事务", .Location = New Point(260, 242), .Width = 130, .Height = 32}
        Dim deleteTaskButton As New Button() With {.Text = "删除壁纸事务", .Location = New Point(400, 242), .Width = 130, .Height = 32}
        AddHandler createButton.Click, AddressOf CreateClicked
        AddHandler editButton.Click, AddressOf EditClicked
        AddHandler deleteTaskButton.Click, AddressOf DeleteTaskClicked
        ' Non-admins see the create button disabled; CreateClicked repeats the check, so the rule
        ' holds even if the button becomes enabled.
        If Not _session.IsAdmin Then createButton.Enabled = False
        Controls.Add(createButton)
        Controls.Add(editButton)
        Controls.Add(deleteTaskButton)

        _taskGrid = New DataGridView() With {.Location = New Point(20, 285), .Size = New Size(860, 380), .ReadOnly = True, .AllowUserToAddRows = False, .AutoGenerateColumns = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .BackgroundColor = Color.White, .RowHeadersVisible = False}
        _taskGrid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "团队", .DataPropertyName = "TeamName", .Width = 170})
        _taskGrid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "用户", .DataPropertyName = "TargetName", .Width = 140})
        _taskGrid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "壁纸", .DataPropertyName = "WallpaperName", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
        _taskGrid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "开始时间", .DataPropertyName = "DueText", .Width = 145})
        _taskGrid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "结束时间", .DataPropertyName = "EndText", .Width = 145})
        _taskGrid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "状态", .DataPropertyName = "Status", .Width = 80})
        Controls.Add(_taskGrid)

        ' Loading waits for Shown so the window is on screen, and can own any error message box,
        ' before the first repository calls start.
        AddHandler Shown, Sub(s, e)
                              LoadWallpapers()
                              RefreshTasks()
                          End Sub
    End Sub

    Private Sub CreateClicked(sender As Object, e As EventArgs)
        If Not _session.IsAdmin Then
            MessageBox.Show(Me, "只有管理员可以创建壁纸事务。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Using dialog As New WallpaperTaskCreateForm(_auth, _session)
            ' Both grids reload only when the dialog reports OK; a cancelled dialog leaves them as
            ' they were.
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                LoadWallpapers()
                RefreshTasks()
            End If
        End Using
    End Sub

    Private Sub EditClicked(sender As Object, e As EventArgs)
        ' Does nothing when no task row is current or the row isn't bound to a
        ' WallpaperTaskDisplay.
        If _taskGrid.CurrentRow Is Nothing Then Return
        Dim item = TryCast(_taskGrid.CurrentRow.DataBoundItem, WallpaperTaskDisplay)
        If item Is Nothing Then Return
        Using dialog As New WallpaperTaskModifyForm(_auth, _session, item)
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            ' UpdateTaskAsync reports its own errors and reloads the grids itself.
            UpdateTaskAsync(item, dialog)
        End Using
    End Sub

    Private Sub RefreshTasks()
        ' Lets callers start a task reload without awaiting it; RefreshTasksAsync reports its own
        ' errors.
        RefreshTasksAsync()
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Saving runs before the base call raises FormClosing, so it happens even if a handler
        ' then cancels the close.
        WallpaperSettings.Save(New WallpaperSettings() With {.Enabled = _enabledCheck.Checked})
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>
    ''' Scales an image to fit within 1920 by 1080 without enlarging it, then re-encodes it as JPEG
    ''' at falling quality until the result is at most 2 MiB, throwing if no quality level gets
    ''' there.
    ''' </summary>
    Private Shared Function Compress(bytes As Byte()) As Byte()
        Using input As New MemoryStream(bytes), sourceImage = Image.FromStream(input)
            ' For example 3840x2160 gives min(0.5, 0.5) = 0.5 and becomes 1920x1080, while
            ' 1000x800 gives min(1.92, 1.35), capped to 1.0, so it keeps its size.
            Dim ratio = Math.Min(1.0R, Math.Min(1920.0R / sourceImage.Width, 1080.0R / sourceImage.Height))
            ' Math.Max keeps each side at least one pixel for very thin images whose scaled side
            ' would round to zero.
            Dim scaledWidth = Math.Max(1, CInt(sourceImage.Width * ratio))
            Dim scaledHeight = Math.Max(1, CInt(sourceImage.Height * ratio))
            Using scaled As New Bitmap(scaledWidth, scaledHeight)
                Using canvas = Graphics.FromImage(scaled)
                    canvas.InterpolationMode = InterpolationMode.HighQualityBicubic
                    canvas.DrawImage(sourceImage, 0, 0, scaledWidth, scaledHeight)
                End Using
                ' Tries qualities 85, 70, 55 and 40 in turn, returning the first encoding of
                ' 2,097,152 bytes or less.
                For quality = 85 To 40 Step -15
                    Using output As New MemoryStream()
                        Dim codec = ImageCodecInfo.GetImageEncoders().First(Function(x) x.MimeType = "image/jpeg")
                        Using params As New EncoderParameters(1)
                            params.Param(0) = New EncoderParameter(Encoder.Quality, CLng(quality))
                            scaled.Save(output, codec, params)
                        End Using
                        If output.Length <= 2 * 1024 * 1024 Then Return output.ToArray()
                    End Using
                Next
            End Using
        End Using
        ' Reached only when even quality 40 exceeds the size limit.
        Throw New InvalidOperationException("图片压缩失败。")
    End Function

    Private Async Sub UploadClicked(sender As Object, e As EventArgs)
        Using dialog As New OpenFileDialog() With {.Filter = "图片|*.jpg;*.jpeg;*.png;*.bmp"}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' Every upload is sent as JPEG bytes whatever the chosen file's format, but keeps
                ' the original file name.
                Dim compressed = Compress(File.ReadAllBytes(dialog.FileName))
                Await WallpaperRepository.UploadAsync(_session.UserId, Path.GetFileName(dialog.FileName), compressed, "image/jpeg")
                ' The grid reloads only after a successful upload; a failure in reading,
                ' compressing or uploading goes to the warning below instead.
                LoadWallpapers()
            Catch ex As Exception
                MessageBox.Show(Me, "上传失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    Private Async Sub DeleteWallClicked(sender As Object, e As EventArgs)
        If _wallGrid.CurrentRow Is Nothing Then Return
        Dim item = TryCast(_wallGrid.CurrentRow.DataBoundItem, WallpaperInfo)
        If item Is Nothing Then Return
        Try
            ' Deletes by the bound row's Id for the current user, then reloads the list from the
            ' repository.
            Await WallpaperRepository.DeleteAsync(_session.UserId, item.Id)
            LoadWallpapers()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Applies a modify dialog's choices: the existing task is updated for the first selected
    ''' target, and each further target gets a new task using that user's wallpaper with the same
    ''' name as the chosen one.
    ''' </summary>
    Private Async Function UpdateTaskAsync(item As WallpaperTaskDisplay, dialog As WallpaperTaskModifyForm) As Task
        Try
            Dim targetIds = dialog.SelectedTargetIds
            ' With no targets selected nothing is changed and the grids are not reloaded.
            If targetIds.Count = 0 Then Return
            Await WallpaperTaskStore.UpdateAsync(_session.UserId, item.Id, dialog.SelectedTeamId, targetIds(0), dialog.SelectedWallpaperId, dialog.DueAt, dialog.EndAt)
            ' The chosen wallpaper Id comes from the first target's list, so its name is looked up
            ' there to match wallpapers of the other targets.
            Dim wallpaperName = (Await WallpaperRepository.ListAsync(targetIds(0))).FirstOrDefault(Function(x) x.Id = dialog.SelectedWallpaperId)?.Name
            ' Example: targets A, B and C with a wallpaper named sea chosen for A; B gets a new
            ' task only if B has a wallpaper named sea, and C likewise.
            For index = 1 To targetIds.Count - 1
                ' If the chosen wallpaper's name wasn't found, no further targets are processed.
                If String.IsNullOrWhiteSpace(wallpaperName) Then Exit For
                Dim otherWallpaper = (Await WallpaperRepository.ListAsync(targetIds(index))).FirstOrDefault(Function(x) x.Name = wallpaperName)
                ' Targets without a wallpaper of that name are skipped silently.
                If otherWallpaper Is Nothing Then Continue For
                Await WallpaperRepository.CreateTaskAsync(Nothing, dialog.SelectedTeamId, _session.UserId, targetIds(index), otherWallpaper.Id, dialog.DueAt, dialog.EndAt)
            Next
            LoadWallpapers()
            RefreshTasks()
        Catch ex As Exception
            MessageBox.Show(Me, "修改失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Function

    Private Async Sub DeleteTaskClicked(sender As Object, e As EventArgs)
        If _taskGrid.CurrentRow Is Nothing Then Return
        Dim item = TryCast(_taskGrid.CurrentRow.DataBoundItem, WallpaperTaskDisplay)
        If item Is Nothing Then Return
        Try
            Await WallpaperTaskStore.DeleteAsync(_session.UserId, item.Id)
            RefreshTasks()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Async Function RefreshTasksAsync() As Task
        Try
            ' Clearing DataSource first drops the old binding so the grid rebinds fully to the
            ' newly fetched list.
            _taskGrid.DataSource = Nothing
            _taskGrid.DataSource = Await WallpaperTaskStore.ListAsync(_session.UserId)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Function

    Private Async Sub LoadWallpapers()
        Try
            _wallpapers = Await WallpaperRepository.ListAsync(_session.UserId)
            _wallGrid.DataSource = Nothing
            _wallGrid.DataSource = _wallpapers
            ' Selection is cleared after rebinding so no wallpaper row appears chosen until the
            ' user picks one.
            _wallGrid.ClearSelection()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Async Sub WallpaperSelected(sender As Object, e As EventArgs)
        If _wallGrid.CurrentRow Is Nothing Then Return
        Dim item = TryCast(_wallGrid.CurrentRow.DataBoundItem, WallpaperInfo)
        If item Is Nothing Then Return
        Try
            Dim bytes = Await WallpaperRepository.GetDataAsync(item.Id)
            ' A later selection may have been loaded first. This older result is dropped.
            If _wallGrid.CurrentRow Is Nothing OrElse _wallGrid.CurrentRow.DataBoundItem IsNot item Then Return
            ' The image is copied into a new Bitmap so the preview doesn't depend on the memory
            ' stream, which is disposed at the end of this block.
            Using dataStream As New MemoryStream(bytes), loaded = Image.FromStream(dataStream)
                Dim oldImage = _preview.Image
                _preview.Image = New Bitmap(loaded)
                ' The previous image is disposed only after the box holds the new one, so the
                ' control never paints a disposed image.
                If oldImage IsNot Nothing Then oldImage.Dispose()
            End Using
        Catch
            ' On a failed fetch or decode the preview is cleared only if the failing row is still
            ' current, so a stale error can't blank a newer preview.
            If _wallGrid.CurrentRow Is Nothing OrElse _wallGrid.CurrentRow.DataBoundItem IsNot item Then Return
            Dim failedOld = _preview.Image
            _preview.Image = Nothing
            failedOld?.Dispose()
        End Try
    End Sub
End Class
