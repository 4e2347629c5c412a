' Stores the wallpaper on/off setting as JSON in a TxnFlow folder under local application data.
Imports System.IO
Imports System.Text.Json

Public NotInheritable Class WallpaperSettings
    Public Property Enabled As Boolean

    Private Shared ReadOnly Property SettingsPath As String
        Get
            Dim dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TxnFlow")
            ' The folder is created on every access, so both Load and Save can rely on it.
            Directory.CreateDirectory(dir)
            Return Path.Combine(dir, "wallpaper.json")
        End Get
    End Property

    Public Shared Function Load() As WallpaperSettings
        Try
            ' A missing file, or any read or parse failure, falls back to a new instance whose
            ' Enabled is False.
            If File.Exists(SettingsPath) Then Return JsonSerializer.Deserialize(Of WallpaperSettings)(File.ReadAllText(SettingsPath))
        Catch
        End Try
        Return New WallpaperSettings()
    End Function

    Public Shared Sub Save(value As WallpaperSettings)
        Try
            File.WriteAllText(SettingsPath, JsonSerializer.Serialize(value))
        Catch
        End Try
    End Sub
End Class
