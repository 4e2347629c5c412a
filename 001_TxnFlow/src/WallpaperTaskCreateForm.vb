' A dialog that creates wallpaper tasks for several members of one team. Picking a team fills a
' checklist with its members. The first checked member's wallpapers fill the wallpaper combo, and
' the selected wallpaper drives the preview. Uploading compresses an image and stores it for that
' same member, then reloads the list. Confirming maps the chosen wallpaper by name onto each
' checked member's own wallpapers and creates one task per match, all with the same start time and
' optional end time.
Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' 壁纸事务新建器：选一个团队里的多个目标用户；以第一个目标用户的壁纸列表供选择；
''' 统一的“开始时间/结束时间”；每个目标用户会收到各自的一份同名壁纸事务。
''' </summary>
Public Class WallpaperTaskCreateForm

    ''' <summary>
    ''' The auth service is used only to list team members. The session supplies the team list and
    ''' the creator's user id for each task.
    ''' </summary>
    Private ReadOnly _auth As AuthService
    Private ReadOnly _session As UserSession

    Public Sub New(auth As AuthService, session As UserSession)
        _auth = auth : _session = session
        Text = "新建壁纸事务"
        Font = UiTheme.BaseFont
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(650, 500)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        BackColor = Color.White
        Icon = UiTheme.LoadAppIcon()

        Dim teamLabel As New Label With {.Text = "团队", .Location = New Point(20, 20), .AutoSize = True}
        _teamBox = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(70, 16), .Width = 220, .DisplayMember = "Name"}
        ' Nothing is selected yet; the Shown handler below picks the first team.
        _teamBox.Items.AddRange(_session.Teams.Cast(Of Object).ToArray())
        AddHandler _teamBox.SelectedIndexChanged, AddressOf TeamChanged
        Controls.Add(teamLabel) : Controls.Add(_teamBox)

        Dim targetLabel As New Label With {.Text = "目标用户（可多选）", .Location = New Point(20, 60), .AutoSize = True}
        _targets = New CheckedListBox With {.Location = New Point(20, 84), .Size = New Size(260, 150), .CheckOnClick = True, .DisplayMember = "DisplayName"}
        ' ItemCheck fires before the item's checked state changes, so reading CheckedItems here
        ' would see the old state. BeginInvoke runs LoadWalls after the change has been applied.
        AddHandler _targets.ItemCheck, Sub() BeginInvoke(New Action(AddressOf LoadWalls))
        Controls.Add(targetLabel) : Controls.Add(_targets)

        Dim wallLabel As New Label With {.Text = "壁纸", .Location = New Point(300, 60), .AutoSize = True}
        _wallBox = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(300, 84), .Width = 320, .DisplayMember = "Name"}
        AddHandler _wallBox.SelectedIndexChanged, AddressOf WallChanged
        Controls.Add(wallLabel) : Controls.Add(_wallBox)

        _preview = New PictureBox With {.Location = New Point(300, 120), .Size = New Size(320, 150), .SizeMode = PictureBoxSizeMode.Zoom, .BorderStyle = BorderStyle.FixedSingle}
        Controls.Add(_preview)

        Dim btnUp As New Button With {.Text = "上传壁纸", .Location = New Point(300, 280), .Width = 120, .Height = 32}
        AddHandler btnUp.Click, AddressOf UploadClicked
        Controls.Add(btnUp)

        Dim dueLabel As New Label With {.Text = "开始时间", .Location = New Point(20, 300), .AutoSize = True}
        _due = New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy-MM-dd HH:mm", .Location = New Point(90, 296), .Width = 200}
        ' Start defaults to five minutes from now and end to one day from now. The end value only
        ' counts while the checkbox is ticked.
        _due.Value = DateTime.Now.AddMinutes(5)
        _endCheck = New CheckBox With {.Text = "结束时间", .Location = New Point(20, 340), .AutoSize = True}
        _end = New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy-MM-dd HH:mm", .Location = New Point(90, 336), .Width = 200, .Enabled = False}
        _end.Value = DateTime.Now.AddDays(1)
        ' When the box is unticked, CreateClicked passes Nothing as the end time.
        AddHandler _endCheck.CheckedChanged, Sub() _end.Enabled = _endCheck.Checked
        Controls.Add(dueLabel) : Controls.Add(_due) : Controls.Add(_endCheck) : Controls.Add(_end)

        Dim ok As New Button With {.Text = "确定", .Location = New Point(430, 410), .Width = 85, .Height = 34}
        Dim cancel As New Button With {.Text = "取消", .DialogResult = DialogResult.Cancel, .Location = New Point(530, 410), .Width = 85, .Height = 34}
        AddHandler ok.Click, AddressOf CreateClicked
        AcceptButton = ok : CancelButton = cancel
        Controls.Add(ok) : Controls.Add(cancel)

        ' Setting SelectedIndex raises SelectedIndexChanged, so the first team's members load once
        ' the dialog is visible. With no teams, the dialog stays empty.
        AddHandler Shown, Sub()
                              If _teamBox.Items.Count > 0 Then
                                  _teamBox.SelectedIndex = 0
                              End If
                          End Sub
    End Sub

    ''' <summary>
    ''' Scales the image to fit within 1920x1080 and never enlarges it. For example, 3840x2160 gives
    ''' scale 0.5 and becomes 1920x1080, while 4000x1000 gives min(0.48, 1.08) = 0.48 and becomes
    ''' 1920x480. The result is then re-encoded as JPEG at falling quality until it fits the size
    ''' limit. Undecodable input makes Image.FromStream throw, and UploadClicked reports the error.
    ''' </summary>
    Private Shared Function Compress(bytes As Byte()) As Byte()
        Using input As New MemoryStream(bytes)
            Using sourceImage As Image = Image.FromStream(input)
                Dim scale = Math.Min(1.0, Math.Min(1920.0 / sourceImage.Width, 1080.0 / sourceImage.Height))
                Dim w = Math.Max(1, CInt(sourceImage.Width * scale))
                Dim h = Math.Max(1, CInt(sourceImage.Height * scale))
                Using bmp As New Bitmap(w, h)
                    Using g = Graphics.FromImage(bmp)
                        g.InterpolationMode = Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
                        g.DrawImage(sourceImage, 0, 0, w, h)
                    End Using
                    ' Tries qualities 85, 70, 55 and 40, and returns the first result that is
                    ' small enough.
                    For q = 85 To 40 Step -15
                        Using ms As New MemoryStream()
                            Dim enc = ImageCodecInfo.GetImageEncoders().First(Function(x) x.MimeType = "image/jpeg")
                            Using ep As New EncoderParameters(1)
                                ep.Param(0) = New EncoderParameter(Encoder.Quality, q)
                                bmp.Save(ms, enc, ep)
                            End Using
                            ' The limit is 2 MiB (2,097,152 bytes).
                            If ms.Length <= 2 * 1024 * 1024 Then
                                Return ms.ToArray()
                            End If
                        End Using
                    Next
                End Using
            End Using
        End Using
        ' Reached only when even quality 40 exceeds the limit.
        Throw New InvalidOperationException("图片压缩失败。")
    End Function

    Private Async Sub TeamChanged(sender As Object, e As EventArgs)
        If _teamBox.SelectedItem Is Nothing Then Return
        Try
            Dim t = DirectCast(_teamBox.SelectedItem, TeamInfo)
            Dim members = Await _auth.ListTeamMembersAsync(t.Id)
            ' A later team change may have been answered first. This older answer is dropped.
            If _teamBox.SelectedItem IsNot t Then Return
            ' Members are added unchecked, so the LoadWalls call below finds no checked user and
            ' clears the wallpaper combo and preview.
            _targets.Items.Clear()
            For Each m In members : _targets.Items.Add(m, False) : Next
            LoadWalls()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Async Sub LoadWalls()
        ' Only the first checked member in list order supplies the wallpaper list, even when
        ' several are checked.
        Dim u = _targets.CheckedItems.Cast(Of UserInfo)().FirstOrDefault()
        If u Is Nothing Then
            ' The old image is taken before the PictureBox is cleared and disposed only
            ' afterwards, so the control never displays a disposed image.
            Dim old = _preview.Image
            _wallBox.DataSource = Nothing : _preview.Image = Nothing
            old?.Dispose()
            Return
        End If
        Try
            Dim walls = Await WallpaperRepository.ListAsync(u.Id)
            ' A later check may have been answered first. This older answer is dropped.
            If _targets.CheckedItems.Cast(Of UserInfo)().FirstOrDefault() IsNot u Then Return
            _wallBox.DataSource = Nothing
            ' Binding a new list can raise SelectedIndexChanged, so WallChanged may run here as
            ' well as after the explicit selection below.
            _wallBox.DataSource = walls
            _wallBox.DisplayMember = "Name"
            ' Selecting index 0 raises WallChanged, which loads the preview. An empty list leaves
            ' nothing selected and the preview unchanged.
            If walls.Count > 0 Then _wallBox.SelectedIndex = 0
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Async Sub WallChanged(sender As Object, e As EventArgs)
        If _wallBox.SelectedItem Is Nothing Then Return
        Dim wall = DirectCast(_wallBox.SelectedItem, WallpaperInfo)
        Try
            Dim data = Await WallpaperRepository.GetDataAsync(wall.Id)
            ' A later selection may have been loaded first. This older result is dropped.
            If _wallBox.SelectedItem IsNot wall Then Return
            Using ms As New MemoryStream(data)
                Using img As Image = Image.FromStream(ms)
                    Dim old = _preview.Image
                    ' The pixels are copied into a new Bitmap because an image from
                    ' Image.FromStream needs its stream to stay open, and both are disposed when
                    ' the Using blocks end.
                    _preview.Image = New Bitmap(img)
                    old?.Dispose()
                End Using
            End Using
        Catch
            ' A wallpaper that cannot be fetched or decoded empties the preview.
            If _wallBox.SelectedItem Is wall Then
                Dim old = _preview.Image
                _preview.Image = Nothing
                old?.Dispose()
            End If
        End Try
    End Sub

    Private Async Sub UploadClicked(sender As Object, e As EventArgs)
        ' Uploads always go to the first checked member, the same member whose wallpapers are
        ' listed.
        Dim u = _targets.CheckedItems.Cast(Of UserInfo)().FirstOrDefault()
        If u Is Nothing Then
            MessageBox.Show(Me, "请先勾选目标用户。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Using ofd As New OpenFileDialog()
            ofd.Filter = "图片|*.jpg;*.jpeg;*.png;*.bmp"
            If ofd.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                Dim bytes = Compress(File.ReadAllBytes(ofd.FileName))
                ' The stored name is the original file name. The content type is always JPEG
                ' because Compress re-encodes every image.
                Await WallpaperRepository.UploadAsync(u.Id, Path.GetFileName(ofd.FileName), bytes, "image/jpeg")
                ' Reloads the list so the new upload appears. If the checked member changed during
                ' the upload, LoadWalls follows the current one.
                LoadWalls()
            Catch ex As Exception
                MessageBox.Show(Me, "上传失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    Private Async Sub CreateClicked(sender As Object, e As EventArgs)
        If _teamBox.SelectedItem Is Nothing OrElse _targets.CheckedItems.Count = 0 OrElse _wallBox.SelectedItem Is Nothing Then
            MessageBox.Show(Me, "请选择团队、目标用户和壁纸。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The button stays disabled while the per-user awaits run, so a second click cannot create
        ' duplicate tasks.
        Dim okButton = DirectCast(sender, Button)
        okButton.Enabled = False
        Try
            Dim team = DirectCast(_teamBox.SelectedItem, TeamInfo)
            Dim wall = DirectCast(_wallBox.SelectedItem, WallpaperInfo)
            Dim endTime As DateTime? = If(_endCheck.Checked, CType(_end.Value, DateTime?), Nothing)
            Dim created As Integer = 0
            ' Members are handled one at a time. A failure partway through leaves the tasks
            ' already created in place and reports the error.
            For Each o In _targets.CheckedItems
                Dim u = DirectCast(o, UserInfo)
                Dim walls = Await WallpaperRepository.ListAsync(u.Id)
                ' Each member gets their own wallpaper with the same name as the one chosen from
                ' the first member's list. If names repeat, the first match is used. Members with
                ' no such wallpaper are skipped silently.
                Dim matched = walls.FirstOrDefault(Function(x) x.Name = wall.Name)
                If matched Is Nothing Then Continue For
                Await WallpaperRepository.CreateTaskAsync(team.OrgId, team.Id, _session.UserId, u.Id, matched.Id, _due.Value, endTime)
                created += 1
            Next
            ' The dialog counts as failed only when no checked member had a match. Any partial
            ' success closes it with OK.
            If created = 0 Then Throw New InvalidOperationException("所选用户都没有同名壁纸。")
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show(Me, "创建失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' Runs on success too, after Close, as well as on every failure.
            okButton.Enabled = True
        End Try
    End Sub
End Class
