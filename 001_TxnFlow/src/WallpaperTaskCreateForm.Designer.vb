Partial Class WallpaperTaskCreateForm
    Inherits Form

    Private _teamBox As ComboBox
    Private _targets As CheckedListBox
    Private _wallBox As ComboBox
    Private _preview As PictureBox
    Private _due As DateTimePicker
    Private _endCheck As CheckBox
    Private _end As DateTimePicker
End Class
