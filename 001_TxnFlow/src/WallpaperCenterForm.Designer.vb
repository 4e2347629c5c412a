Partial Class WallpaperCenterForm
    Inherits DpiForm

    Private _enabledCheck As CheckBox
    Private _wallGrid As DataGridView
    Private _preview As PictureBox
    Private _taskGrid As DataGridView
End Class
