' A modal picker returns either one UserInfo from a supplied list or free text the user typed. The
' constructor copies the users into a list, and FilterList rebuilds the ListBox from that list
' once before showing and again on every search change. Accept is reached from OK, Enter or a
' double-click. It returns the highlighted user, setting SelectedUser and setting TypedText to its
' Username. Failing that, it returns only the trimmed search text and leaves SelectedUser as
' Nothing. Callers should check SelectedUser before falling back to TypedText.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq

''' <summary>用户搜索选择器：上方搜索框过滤，下方列表单选一个具体可搜索的用户。
''' 也接受直接输入的完整用户名。</summary>
Partial Public Class UserPickerForm

    Private ReadOnly _title As String
    Private ReadOnly _hint As String
    Private ReadOnly _users As List(Of UserInfo)

    ' 已选中的用户（在列表模式下）或 Nothing。
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SelectedUser As UserInfo
    ' 用户输入的原始文本（允许手动输入用户名直接提交）。
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property TypedText As String = ""

    Public Sub New(title As String, hint As String, users As IEnumerable(Of UserInfo))
        _title = title
        _hint = hint
        ' A Nothing sequence becomes an empty list. ToList snapshots the sequence, so later
        ' changes to the caller's source do not affect the picker.
        _users = If(users Is Nothing, New List(Of UserInfo)(), users.ToList())
        InitializeUi()
    End Sub

    Private Sub InitializeUi()
        SuspendLayout()
        AutoScaleMode = AutoScaleMode.None
        Text = _title
        Font = UiTheme.BaseFont
        BackColor = Color.White
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(470, 500)
        Icon = UiTheme.LoadAppIcon()

        Dim hintLabel As New Label() With {
            .Text = _hint,
            .Dock = DockStyle.Top,
            .Height = 54,
            .Padding = New Padding(22, 14, 22, 0),
            .ForeColor = UiTheme.TextMuted,
            .Font = UiTheme.SmallFont
        }

        Dim searchPanel As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 42,
            .Padding = New Padding(22, 2, 22, 8)
        }
        _search = New TextBox() With {
            .Dock = DockStyle.Fill,
            .Font = UiTheme.BaseFont
        }
        ' Every keystroke refilters, and the selection resets to the first match.
        AddHandler _search.TextChanged, Sub(s, e) FilterList()
        searchPanel.Controls.Add(_search)

        _list = New ListBox() With {
            .Dock = DockStyle.Fill,
            .Font = UiTheme.BaseFont,
            .IntegralHeight = False
        }
        ' Double-clicking with nothing selected falls through to the typed-text path in Accept.
        AddHandler _list.DoubleClick, Sub(s, e) Accept()

        _errorLabel = New Label() With {
            .Dock = DockStyle.Top,
            .Height = 26,
            .Padding = New Padding(22, 0, 22, 0),
            .ForeColor = UiTheme.Danger,
            .Font = UiTheme.SmallFont
        }

        Dim buttons As New FlowLayoutPanel() With {
            .Dock = DockStyle.Bottom,
            .FlowDirection = FlowDirection.RightToLeft,
            .Height = 54,
            .Padding = New Padding(22, 8, 22, 10)
        }
        Dim okButton As New Button() With {
            .Text = "确定",
            .Width = 86,
            .Height = 34,
            .BackColor = UiTheme.Accent,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Margin = New Padding(0)
        }
        okButton.FlatAppearance.BorderSize = 0
        Dim cancelButton As New Button() With {
            .Text = "取消",
            .Width = 86,
            .Height = 34,
            .FlatStyle = FlatStyle.System,
            .DialogResult = DialogResult.Cancel,
            .Margin = New Padding(10, 0, 0, 0)
        }
        AddHandler okButton.Click, Sub(s, e) Accept()
        buttons.Controls.Add(cancelButton)
        buttons.Controls.Add(okButton)

        ' The Fill-docked list is added first, so it takes whatever space remains after the Top
        ' and Bottom controls are laid out.
        Controls.Add(_list)
        Controls.Add(_errorLabel)
        Controls.Add(searchPanel)
        Controls.Add(hintLabel)
        Controls.Add(buttons)
        AcceptButton = okButton
        Me.CancelButton = cancelButton

        AddHandler Shown, Sub(s, e)
                              _search.Focus()
                          End Sub

        ' The search box is still empty here, so the initial list contains every user.
        FilterList()
        ResumeLayout(True)
    End Sub

    Private Sub FilterList()
        ' Matching is trimmed and case-insensitive on Username and DisplayName. The Id's string
        ' form is matched by plain containment, so the query "12" matches ids 12, 112 and 1203.
        Dim q = _search.Text.Trim()
        _list.BeginUpdate()
        _list.Items.Clear()
        For Each u In _users
            If q.Length = 0 OrElse u.Username.IndexOf(q, StringComparison.OrdinalIgnoreCase) >= 0 _
               OrElse u.DisplayName.IndexOf(q, StringComparison.OrdinalIgnoreCase) >= 0 _
               OrElse u.Id.ToString().Contains(q) Then
                _list.Items.Add(u)
            End If
        Next
        _list.EndUpdate()
        ' The first match is preselected, so pressing Enter accepts it without touching the list.
        If _list.Items.Count > 0 Then _list.SelectedIndex = 0
    End Sub

    Private Sub Accept()
        _errorLabel.Text = ""
        Dim typed = _search.Text.Trim()
        Dim chosen = TryCast(_list.SelectedItem, UserInfo)
        ' A selected item is used only if it also matches the current trimmed query. The test is
        ' the same one FilterList applies.
        If chosen IsNot Nothing AndAlso (typed.Length = 0 OrElse chosen.Username.IndexOf(typed, StringComparison.OrdinalIgnoreCase) >= 0 OrElse chosen.DisplayName.IndexOf(typed, StringComparison.OrdinalIgnoreCase) >= 0 OrElse chosen.Id.ToString().Contains(typed)) Then
            SelectedUser = chosen
            ' TypedText is set to the chosen Username, so a caller that reads only TypedText still
            ' gets the login name.
            TypedText = chosen.Username
            DialogResult = DialogResult.OK
            Close()
            Return
        End If
        ' No matching selection exists here, for example when a name not in the list is typed. The
        ' typed text is returned with OK, and SelectedUser stays Nothing.
        If typed.Length > 0 Then
            TypedText = typed
            DialogResult = DialogResult.OK
            Close()
            Return
        End If
        ' There is neither a selection nor typed text, so the dialog stays open.
        _errorLabel.Text = "请选择用户，或输入用户名/ID。"
    End Sub
End Class
