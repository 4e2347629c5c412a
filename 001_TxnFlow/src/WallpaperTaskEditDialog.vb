' A fixed-size modal dialog that collects a start time and an optional end time for a wallpaper
' task, prefilled from the constructor's optional arguments. The caller reads DueAt and EndAt
' after the dialog closes with OK. The checkbox decides both whether the end picker can be edited
' and whether EndAt returns a value.
Imports System.Drawing
Imports System.Windows.Forms

Public Class WallpaperTaskEditDialog
    Inherits Form

    Private _due As DateTimePicker
    Private _endCheck As CheckBox
    Private _end As DateTimePicker

    Public ReadOnly Property DueAt As Date
        Get
            Return _due.Value
        End Get
    End Property

    Public ReadOnly Property EndAt As Date?
        Get
            ' EndAt is Nothing whenever the box is unchecked, even though _end still holds a date;
            ' the CType gives both branches of If the type Date?, so Nothing stays Nothing instead
            ' of becoming Date.MinValue.
            Return If(_endCheck.Checked, CType(_end.Value, Date?), Nothing)
        End Get
    End Property

    Public Sub New(Optional due As Date? = Nothing, Optional endAt As Date? = Nothing)
        Text = "壁纸事务时间"
        Font = UiTheme.BaseFont
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(430, 200)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False
        BackColor = Color.White
        Icon = UiTheme.LoadAppIcon()

        Dim dueLabel As New Label() With {.Text = "开始时间", .Location = New Point(20, 22), .AutoSize = True}
        _due = New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy-MM-dd HH:mm",
                                         .Location = New Point(100, 18), .Width = 280}
        ' With no due value, the start defaults to five minutes from now; opened at 14:00, the
        ' picker shows 14:05.
        _due.Value = If(due.HasValue, due.Value, Date.Now.AddMinutes(5))

        _endCheck = New CheckBox() With {.Text = "设置结束时间", .Location = New Point(20, 68), .AutoSize = True}
        _end = New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy-MM-dd HH:mm",
                                         .Location = New Point(130, 64), .Width = 250, .Enabled = False}
        ' The end picker always gets a date, one day ahead if none was passed, so checking the box
        ' later shows a usable value.
        _end.Value = If(endAt.HasValue, endAt.Value, Date.Now.AddDays(1))
        _endCheck.Checked = endAt.HasValue
        ' This is needed because Checked was set before the CheckedChanged handler below existed,
        ' so the picker's Enabled state must be synced here.
        _end.Enabled = _endCheck.Checked
        AddHandler _endCheck.CheckedChanged, Sub(s, e) _end.Enabled = _endCheck.Checked

        ' Both buttons carry a DialogResult, so clicking either one closes the dialog without a
        ' Click handler.
        Dim btnYes As New Button() With {.Text = "确定", .DialogResult = DialogResult.OK, .Location = New Point(240, 135), .Width = 75}
        Dim btnNo As New Button() With {.Text = "取消", .DialogResult = DialogResult.Cancel, .Location = New Point(325, 135), .Width = 75}
        AcceptButton = btnYes : CancelButton = btnNo
        Controls.Add(dueLabel) : Controls.Add(_due) : Controls.Add(_endCheck) : Controls.Add(_end)
        Controls.Add(btnYes) : Controls.Add(btnNo)
    End Sub
End Class
