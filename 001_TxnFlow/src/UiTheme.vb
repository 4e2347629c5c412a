''' <summary>
''' Shared visual tokens so every dialog looks like part of one app: Microsoft YaHei UI (native ClearType
''' CJK, zero TTF shipping, full Chinese coverage), layered rounded surfaces, and calm severity colors.
''' </summary>
Public Module UiTheme
    Public ReadOnly BaseFont As New Font("Microsoft YaHei UI", 9.0F)
    Public ReadOnly SmallFont As New Font("Microsoft YaHei UI", 8.25F)
    Public ReadOnly BoldFont As New Font("Microsoft YaHei UI", 9.0F, FontStyle.Bold)
    Public ReadOnly TitleFont As New Font("Microsoft YaHei UI", 13.5F, FontStyle.Bold)

    Public ReadOnly Accent As Color = Color.FromArgb(31, 111, 235)
    Public ReadOnly AccentDark As Color = Color.FromArgb(13, 71, 161)
    Public ReadOnly Surface As Color = Color.FromArgb(246, 248, 251)
    Public ReadOnly Border As Color = Color.FromArgb(226, 230, 237)
    Public ReadOnly TextPrimary As Color = Color.FromArgb(33, 37, 41)
    Public ReadOnly TextMuted As Color = Color.FromArgb(108, 117, 125)
    Public ReadOnly Danger As Color = Color.FromArgb(200, 55, 55)
    Public ReadOnly Success As Color = Color.FromArgb(25, 135, 84)

    Public ReadOnly Light As New UiThemeBase With {.BgCard = Color.White, .BgInput = Color.FromArgb(248, 249, 251), .Primary = AccentDark, .Accent = Accent, .Success = Success, .Info = Color.FromArgb(13, 202, 240)}
    Public ReadOnly Dark As New UiThemeBase With {.BgCard = Color.FromArgb(36, 40, 47), .BgInput = Color.FromArgb(52, 58, 64), .Primary = Color.FromArgb(110, 168, 254), .Accent = Accent, .Success = Color.FromArgb(117, 183, 152), .Info = Color.FromArgb(110, 223, 246)}

    Public Function LoadAppIcon() As Icon
        Try
            Dim ico As Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
            If ico IsNot Nothing Then Return ico
        Catch
        End Try
        Return SystemIcons.Application
    End Function

    ''' <summary>
    ''' The hint a TextBox shows while it is empty (net48's TextBox has no
    ''' PlaceholderText): a grey label inside the box.
    ''' </summary>
    Public Sub SetPlaceholder(box As TextBox, hint As String)
        Dim cue As New Label With {.Text = hint, .ForeColor = TextMuted, .BackColor = box.BackColor, .AutoSize = True, .Cursor = Cursors.IBeam}
        AddHandler cue.Click, Sub() box.Focus()
        AddHandler box.TextChanged, Sub() cue.Visible = box.TextLength = 0
        box.Controls.Add(cue)
    End Sub

    Public Function PriorityColor(priority As Integer) As Color
        Select Case priority
            Case 1 : Return Danger
            Case 3 : Return TextMuted
            ' Any value other than 1 or 3, including out-of-range values, gets the amber
            ' colour.
            Case Else : Return Color.FromArgb(200, 120, 20)
        End Select
    End Function

End Module

''' <summary>The colour set of a control that can be drawn light or dark (UiTheme.Light, UiTheme.Dark).</summary>
Public NotInheritable Class UiThemeBase
    Public Property BgCard As Color
    Public Property BgInput As Color
    Public Property Primary As Color
    Public Property Accent As Color
    Public Property Success As Color
    Public Property Info As Color
End Class

''' <summary>
''' All dialogs inherit this. Scales the form for the current screen DPI itself in OnLoad, and once shown
''' keeps the form inside the screen's working area.
''' </summary>
Public Class DpiForm : Inherits Form

    Private _dpiScaled As Boolean

    Protected Overrides Sub OnLoad(e As EventArgs)
        ' MainForm skips the manual scaling here and only gets the base OnLoad.
        If TypeOf Me Is MainForm Then MyBase.OnLoad(e) : Return
        ' The flag is set before scaling, so a second OnLoad never scales the form twice.
        If Not _dpiScaled Then
            _dpiScaled = True
            ' At 144 DPI this gives 1.5; at 96 DPI it gives 1.0, and the 1.01 threshold leaves
            ' the form unscaled.
            Dim f As Single
            Using g = CreateGraphics()
                f = g.DpiX / 96.0F
            End Using
            If f > 1.01F Then Scale(New SizeF(f, f))
        End If
        MyBase.OnLoad(e)
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        Try
            Dim wa As Rectangle = Screen.FromControl(Me).WorkingArea
            If Bounds.Right > wa.Right OrElse Bounds.Bottom > wa.Bottom OrElse Bounds.Left < wa.Left OrElse Bounds.Top < wa.Top Then
                ' With the 40-pixel cut, centring leaves a 20-pixel margin on each side. For a
                ' 1080-high working area, the height is capped at 1040 and the top sits 20
                ' pixels down.
                Width = Math.Min(Width, wa.Width - 40)
                Height = Math.Min(Height, wa.Height - 40)
                Location = New Point(wa.Left + (wa.Width - Width) \ 2, wa.Top + (wa.Height - Height) \ 2)
            End If
            If FormBorderStyle = FormBorderStyle.FixedDialog Then
                Dim area As Rectangle = Screen.FromControl(Me).WorkingArea
                ' Never below 320, even on a very short working area.
                Dim maxHeight As Integer = Math.Max(320, area.Height - 60)
                ' A height of 0 asks for the natural content height at the current width.
                Dim pref As Size = GetPreferredSize(New Size(ClientSize.Width, 0))
                If pref.Height > ClientSize.Height Then
                    ClientSize = New Size(ClientSize.Width, Math.Min(pref.Height, maxHeight))
                End If
                ' Only vertical scrolling is enabled, because the width minimum stays 0.
                If pref.Height > maxHeight Then
                    AutoScroll = True
                    AutoScrollMinSize = New Size(0, pref.Height)
                End If
            End If
        Catch
        End Try
    End Sub

End Class
