' Sets the Windows desktop wallpaper to a user's first due wallpaper entry, but only when the
' saved settings enable it. The repository is cleaned up first, then queried for due entries and
' for the image bytes, which are cached in a wallpapers folder beside the app. The result reports
' whether the cached file content changed.
Imports System.IO
Imports System.Runtime.InteropServices

Public NotInheritable Class WallpaperService
    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function SystemParametersInfo(uAction As Integer,
                                                 uParam As Integer,
                                                 lpvParam As String,
                                                 fuWinIni As Integer) As Integer
    End Function

    Private Sub New()
    End Sub

    Public Shared Async Function ApplyLatestAsync(userId As Long) As Task(Of Boolean)
        If Not WallpaperSettings.Load().Enabled Then Return False

        Await WallpaperRepository.CleanupAsync()
        Dim tasks = Await WallpaperRepository.ListDueAsync(userId)
        If tasks.Count = 0 Then Return False

        Dim item = tasks(0)
        Dim data = Await WallpaperRepository.GetDataAsync(item.WallpaperId)
        Dim folder = Path.Combine(AppContext.BaseDirectory, "wallpapers")
        Directory.CreateDirectory(folder)
        Dim filePath = Path.Combine(folder, $"wallpaper_{userId}_{item.Id}.jpg")

        Dim changed = True
        If File.Exists(filePath) Then
            Try
                ' A failed read leaves changed True, so the file is rewritten.
                changed = Not File.ReadAllBytes(filePath).SequenceEqual(data)
            Catch
            End Try
        End If

        If changed Then File.WriteAllBytes(filePath, data)
        ' 0x14 sets the desktop wallpaper, and flags 1 and 2 save it to the user profile and
        ' broadcast the change; zero means failure.
        If SystemParametersInfo(&H14, 0, filePath, &H1 Or &H2) = 0 Then
            Throw New InvalidOperationException("Windows 拒绝设置桌面壁纸。")
        End If

        Return changed
    End Function
End Class
